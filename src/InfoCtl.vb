<ComClass()> _
Public Class InfoCtl

    ' クラス名
    Public Function getClassName() As String
        Dim className As String

        ' Me.GetType gives the runtime type, so a derived class reports its own full name,
        ' namespace included.
        className = Me.GetType.FullName

        Return className
    End Function

    ' タイトル
    Public Function getTitle() As String
        Dim title As String

        ' Each getter below returns the matching value from My.Application.Info, which comes
        ' from assembly attributes set at build time.
        title = My.Application.Info.Title

        Return title
    End Function

    ' バージョン
    Public Function getVersion() As String
        Dim version As String

        ' Version.ToString joins the version parts with dots, for example 1.2.0.0.
        version = My.Application.Info.Version.ToString

        Return version
    End Function

    ' 製品名
    Public Function getProductName() As String
        Dim productName As String

        productName = My.Application.Info.ProductName

        Return productName
    End Function

    Public Function getCopyright() As String
        Dim copyright As String

        copyright = My.Application.Info.Copyright

        Return copyright
    End Function

    ' 会社名
    Public Function getCompanyName() As String
        Dim companyName As String

        companyName = My.Application.Info.CompanyName

        Return companyName
    End Function

    Public Function getDescription() As String
        Dim description As String

        description = My.Application.Info.Description

        Return description
    End Function

    Public Function getDirectoryPath() As String
        Dim directoryPath As String

        directoryPath = My.Application.Info.DirectoryPath

        Return directoryPath
    End Function

End Class
