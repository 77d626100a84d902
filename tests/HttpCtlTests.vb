' Each test runs HttpCtl against the stand-in web server of stubs/ on a free port. The tests of
' this class share one xunit collection, so the certificate store and BrivonorIssuer that the
' certificate test changes are never seen by another HttpCtl test.
Public Class HttpCtlTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own new folder under the temp path; the stub serves files from
    ''' it and writes uploads into it, and Dispose deletes it with everything inside.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly server As Stubs.WebServer
    Private ReadOnly baseUri As String
    Private ReadOnly ctl As New TalroLio.HttpCtl()

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' Binding to port 0 makes the system pick an unused port, which is read back and released
        ' before the stub server listens on it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server = New Stubs.WebServer(port, folder)
        baseUri = "http://127.0.0.1:" & port & "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The listener is closed first so the stub's worker stops taking requests before the
        ' folder it serves from is removed.
        server.Dispose()
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub GetHTTPResponseDecodesPageAndSendsHeaders()
        ' The stub sends no Content-Type header, so the Shift_JIS page shows how HttpCtl decodes
        ' when setEncoding has not been called, and the UTF-8 page needs setEncoding("utf-8").
        File.WriteAllBytes(Path.Combine(folder, "sjis.html"), Encoding.GetEncoding("shift_jis").GetBytes("日本語のページ"))
        File.WriteAllBytes(Path.Combine(folder, "utf8.html"), Encoding.UTF8.GetBytes("ユニコードのページ"))

        ctl.setUri(baseUri & "sjis.html")
        Assert.Equal("日本語のページ", ctl.getHTTPResponse())
        ' With no setUserAgent call, HttpCtl sends this fixed Internet Explorer string.
        Assert.Equal("Mozilla/4.0 (compatible; MSIE 6.0; Windows XP)", server.Requests(0).UserAgent)

        ctl.setUri(baseUri & "utf8.html")
        ctl.setEncoding("utf-8")
        ctl.setUserAgent("TalroLio test")
        ctl.setRefer("http://127.0.0.1/from")
        ctl.setCookie("name=value")
        Assert.Equal("ユニコードのページ", ctl.getHTTPResponse())
        ' Requests keeps requests in arrival order, so index 1 is the second getHTTPResponse call.
        Dim received As Stubs.ReceivedRequest = server.Requests(1)
        Assert.Equal("TalroLio test", received.UserAgent)
        Assert.Equal("http://127.0.0.1/from", received.Referer)
        Assert.Equal("name=value", received.Cookie)
    End Sub

    <Fact>
    Public Sub GetHTTPResponseOfMissingPageIsEmpty()
        ctl.setUri(baseUri & "missing.html")
        ' The stub answers 404 for a missing file, and getHTTPResponse must give the empty string
        ' instead of throwing.
        Assert.Equal("", ctl.getHTTPResponse())
    End Sub

    <Fact>
    Public Sub SetEncodingWithUnknownNameThrows()
        Assert.ThrowsAny(Of ArgumentException)(Sub() ctl.setEncoding("no-such-encoding"))
    End Sub

    <Fact>
    Public Sub DownloadFileWritesServedBytes()
        ' All 256 byte values are served, so any text decoding or line-ending change during the
        ' download would alter the copy.
        Dim data As Byte() = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()
        File.WriteAllBytes(Path.Combine(folder, "data.bin"), data)
        Dim target As String = Path.Combine(folder, "copy.bin")
        ctl.setUri(baseUri & "data.bin")
        Assert.True(ctl.downloadFile(target))
        Assert.Equal(data, File.ReadAllBytes(target))
    End Sub

    <Fact>
    Public Sub DownloadFileOfMissingPageAnswersFalseAndLeavesNoFile()
        Dim target As String = Path.Combine(folder, "copy.bin")
        ' A stale file is put at the target first to show that a failed download removes it rather
        ' than leaving the old content.
        File.WriteAllText(target, "old")
        ctl.setUri(baseUri & "missing.bin")
        Assert.False(ctl.downloadFile(target))
        Assert.False(File.Exists(target))
    End Sub

    <Fact>
    Public Sub UploadFileSendsFileWithFormNameAndContentType()
        Dim local As String = Path.GetTempFileName()
        Dim data As Byte() = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray()
        File.WriteAllBytes(local, data)
        ctl.setUri(baseUri & "upload")
        ctl.setFileFormName("attachment")
        ctl.setContentType("application/x-test")
        Assert.True(ctl.uploadFile(local))
        ' The upload has let go of the file, so it can be written again at once.
        File.WriteAllBytes(local, data)
        File.Delete(local)

        ' Single fails unless exactly one request reached the server.
        Dim received As Stubs.ReceivedRequest = server.Requests.Single()
        Assert.Equal("attachment", received.FormName)
        Assert.Equal("application/x-test", received.ContentType)
        ' The stub stores the upload under the file name the part carries, which must be the local
        ' temp file's own name.
        Assert.Equal(Path.GetFileName(local), received.FileName)
        Assert.Equal(data, File.ReadAllBytes(Path.Combine(folder, received.FileName)))
    End Sub

    <Fact>
    Public Sub UploadFileOfMissingLocalFileAnswersFalse()
        ctl.setUri(baseUri & "upload")
        Assert.False(ctl.uploadFile(Path.Combine(folder, "missing.bin")))
        ' A missing local file must fail before any request is sent.
        Assert.Empty(server.Requests)
    End Sub

    <Fact>
    Public Sub ClientCertificateIsChosenByBrivonorIssuer()
        Dim cert As New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "test.pem"))
        Dim store As New X509Store(StoreLocation.CurrentUser)
        ' The earlier value is saved so the Finally block can put it back; a null value removes
        ' the variable again.
        Dim saved As String = Environment.GetEnvironmentVariable("BrivonorIssuer")
        store.Open(OpenFlags.ReadWrite)
        store.Add(cert)
        Dim local As String = Path.GetTempFileName()
        Try
            File.WriteAllText(Path.Combine(folder, "page.txt"), "page")
            Dim target As String = Path.Combine(folder, "copy.txt")
            ctl.setUri(baseUri & "page.txt")

            ' No certificate in the store has this issuer, so both calls must fail without any
            ' request reaching the server.
            Environment.SetEnvironmentVariable("BrivonorIssuer", "Another Issuer")
            Assert.False(ctl.downloadFile(target))
            Assert.False(ctl.uploadFile(local))
            Assert.Empty(server.Requests)

            ' Once the variable names the added certificate's issuer, both calls go through,
            ' giving one download request and one upload request.
            Environment.SetEnvironmentVariable("BrivonorIssuer", "TalroLio Test")
            Assert.True(ctl.downloadFile(target))
            Assert.True(ctl.uploadFile(local))
            Assert.Equal(2, server.Requests.Count)
        Finally
            Environment.SetEnvironmentVariable("BrivonorIssuer", saved)
            File.Delete(local)
            store.Remove(cert)
            store.Close()
        End Try
    End Sub

End Class
