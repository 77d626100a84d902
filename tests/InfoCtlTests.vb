''' <summary>
''' Pins every InfoCtl getter to the TalroLio library's assembly attributes, so changing those
''' attributes means changing these strings; the folder is compared with the loaded assembly's
''' location.
''' </summary>
Public Class InfoCtlTests

    <Fact>
    Public Sub GettersGiveLibraryAssemblyInformation()
        Dim ctl As New TalroLio.InfoCtl()
        Assert.Equal("TalroLio", ctl.getTitle())
        Assert.Equal("1.0.0.0", ctl.getVersion())
        Assert.Equal("TalroLio", ctl.getProductName())
        Assert.Equal("Copyright (c) TalroLio developers", ctl.getCopyright())
        Assert.Equal("TalroLio", ctl.getCompanyName())
        Assert.Equal("COM-visible helper classes for scripts: files, assembly information and HTTP.", ctl.getDescription())
        Assert.Equal(Path.GetDirectoryName(GetType(TalroLio.InfoCtl).Assembly.Location), ctl.getDirectoryPath())
    End Sub

End Class
