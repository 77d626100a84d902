''' <summary>
''' Checks FileCtl's jobs against the platform directly: the temp path must match Path.GetTempPath,
''' a read-only file must still be deleted, a missing file must give False rather than throw, and a
''' shell's exit status must come back unchanged from startProcess.
''' </summary>
Public Class FileCtlTests

    <Fact>
    Public Sub GetClassNameGivesEachClassFullName()
        Assert.Equal("TalroLio.FileCtl", New TalroLio.FileCtl().getClassName())
        Assert.Equal("TalroLio.InfoCtl", New TalroLio.InfoCtl().getClassName())
        Assert.Equal("TalroLio.HttpCtl", New TalroLio.HttpCtl().getClassName())
    End Sub

    <Fact>
    Public Sub GetTemporaryFolderGivesSystemTempPath()
        Assert.Equal(Path.GetTempPath(), New TalroLio.FileCtl().getTemporaryFolder())
    End Sub

    <Fact>
    Public Sub SetReadOnlyThenDeleteFileRemovesIt()
        Dim ctl As New TalroLio.FileCtl()
        ' GetTempFileName creates an empty file, so setReadOnly and deleteFile act on a file that
        ' really exists.
        Dim name As String = Path.GetTempFileName()
        ctl.setReadOnly(name)
        Assert.True(New FileInfo(name).IsReadOnly)
        Assert.True(ctl.deleteFile(name))
        Assert.False(File.Exists(name))
    End Sub

    <Fact>
    Public Sub DeleteFileOfMissingFileAnswersFalse()
        Dim name As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Assert.False(New TalroLio.FileCtl().deleteFile(name))
    End Sub

    <Fact>
    Public Sub StartProcessReturnsExitCode()
        ' The shell exits with status 3, so a returned 0 would show that the exit code was not
        ' passed through.
        Assert.Equal(3, New TalroLio.FileCtl().startProcess("/bin/sh", "-c ""exit 3"""))
    End Sub

End Class
