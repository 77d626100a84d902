' Groups small file and process helpers behind a COM-visible class: temp-folder lookup, forced
' deletion, read-only marking and running a program to completion.
Imports System.IO

<ComClass()> _
Public Class FileCtl

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function getClassName() As String
        Dim className As String

        className = Me.GetType.FullName

        Return className
    End Function

    ' テンポラリフォルダ
    ' Returns the path of the temporary folder.
    Public Function getTemporaryFolder() As String
        Return Path.GetTempPath()
    End Function

    ' ファイル削除
    Public Function deleteFile(ByVal fileName As String) As Boolean
        Try
            ' Resetting attributes to Normal lets a read-only file be deleted; any failure,
            ' including a missing file, returns False instead of throwing.
            File.SetAttributes(fileName, FileAttributes.Normal)
            File.Delete(fileName)
        Catch ex As System.Exception
            Return False
        End Try

        Return True
    End Function

    ' 読み取り専用設定
    Public Sub setReadOnly(ByVal fileName As String)
        File.SetAttributes(fileName, FileAttributes.ReadOnly)
    End Sub


    ' プログラムの実行
    Public Function startProcess(ByVal prgName As String, ByVal argv As String) As Integer
        Dim cmd As Process

        cmd = Process.Start(prgName, argv)
        Using cmd
            ' Blocks the caller until the program exits so that its exit code can be returned.
            cmd.WaitForExit()

            Return cmd.ExitCode
        End Using
    End Function

End Class
