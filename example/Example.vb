' Does a script caller's part: creates TalroLio's classes with New, as a COM client would, and
' calls each of their jobs once, printing what comes back.
' Usage: mono Example.exe BASE_URI LOCAL_FILE
' BASE_URI is the stand-in web server of stubs/ (ending in /), whose folder holds index.html.
Module Program
    Sub Main(ByVal args As String())
        Dim files As New TalroLio.FileCtl()
        Dim info As New TalroLio.InfoCtl()
        Dim http As New TalroLio.HttpCtl()

        Console.WriteLine("Classes: {0}, {1}, {2}", files.getClassName(), info.getClassName(), http.getClassName())
        Console.WriteLine("Temporary folder: " & files.getTemporaryFolder())
        Console.WriteLine("Title: " & info.getTitle())
        Console.WriteLine("Version: " & info.getVersion())
        Console.WriteLine("Product: " & info.getProductName())
        Console.WriteLine("Copyright: " & info.getCopyright())
        Console.WriteLine("Company: " & info.getCompanyName())
        Console.WriteLine("Description: " & info.getDescription())
        Console.WriteLine("Folder: " & info.getDirectoryPath())

        http.setUri(args(0) & "index.html")
        Console.WriteLine("getHTTPResponse: " & http.getHTTPResponse())
        Dim downloaded As String = Path.Combine(files.getTemporaryFolder(), "TalroLio-example.html")
        Console.WriteLine("downloadFile: " & http.downloadFile(downloaded))

        http.setUri(args(0))
        http.setFileFormName("file")
        http.setContentType("application/octet-stream")
        Console.WriteLine("uploadFile: " & http.uploadFile(args(1)))

        files.setReadOnly(downloaded)
        Console.WriteLine("deleteFile: " & files.deleteFile(downloaded))
        Console.WriteLine("startProcess exit code: " & files.startProcess("/bin/sh", "-c ""exit 3"""))
    End Sub
End Module
