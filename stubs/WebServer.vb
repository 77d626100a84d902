' Stand-in for the outside web server that HttpCtl talks to, not a real one: it listens on
' http://127.0.0.1:PORT/ with System.Net.HttpListener, serves GET of the files in one folder
' (404 when a file is missing) and writes the file part of a multipart/form-data POST into that
' folder under the filename the part names. Each request is kept in Requests and printed.
Public Class WebServer
    Implements IDisposable

    Public ReadOnly Requests As New List(Of ReceivedRequest)
    Private ReadOnly folder As String
    Private ReadOnly listener As New HttpListener()

    Public Sub New(ByVal port As Integer, ByVal folder As String)
        Me.folder = folder
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim worker As New Thread(AddressOf Serve)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub Serve()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                ' The listener was closed.
                Return
            End Try
            Answer(context)
        End While
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim response As HttpListenerResponse = context.Response
        Dim received As New ReceivedRequest With {
            .Method = request.HttpMethod, .Path = request.Url.AbsolutePath,
            .UserAgent = request.UserAgent, .Referer = request.Headers("Referer"),
            .Cookie = request.Headers("Cookie")}
        Dim body As Byte() = {}
        If request.HttpMethod = "POST" Then
            response.StatusCode = If(Receive(request, received), 200, 400)
        Else
            Dim name As String = Path.Combine(folder, Uri.UnescapeDataString(received.Path.TrimStart("/"c)))
            If File.Exists(name) Then
                body = File.ReadAllBytes(name)
            Else
                response.StatusCode = 404
            End If
        End If
        SyncLock Requests
            Requests.Add(received)
        End SyncLock
        Console.WriteLine(received)
        response.ContentLength64 = body.Length
        response.OutputStream.Write(body, 0, body.Length)
        response.Close()
    End Sub

    ' Reads the first part of a multipart/form-data body and writes its bytes into the folder.
    Private Function Receive(ByVal request As HttpListenerRequest, ByVal received As ReceivedRequest) As Boolean
        Dim boundary As Match = Regex.Match(If(request.ContentType, ""), "boundary=""?([^"";]+)")
        If Not boundary.Success Then
            Return False
        End If
        Dim body As Byte()
        Using buffer As New MemoryStream()
            request.InputStream.CopyTo(buffer)
            body = buffer.ToArray()
        End Using
        Dim headerEnd As Integer = IndexOf(body, vbCrLf & vbCrLf, 0)
        Dim dataEnd As Integer = IndexOf(body, vbCrLf & "--" & boundary.Groups(1).Value, headerEnd + 4)
        If headerEnd < 0 Or dataEnd < 0 Then
            Return False
        End If
        Dim headers As String = Encoding.UTF8.GetString(body, 0, headerEnd)
        received.FormName = Regex.Match(headers, "; name=""([^""]*)""").Groups(1).Value
        received.FileName = Regex.Match(headers, "filename=""([^""]*)""").Groups(1).Value
        received.ContentType = Regex.Match(headers, "Content-Type: ([^\r\n]*)").Groups(1).Value
        received.ByteCount = dataEnd - headerEnd - 4
        If received.FileName = "" Then
            Return False
        End If
        Using output As New FileStream(Path.Combine(folder, Path.GetFileName(received.FileName)), FileMode.Create)
            output.Write(body, headerEnd + 4, received.ByteCount)
        End Using
        Return True
    End Function

    Private Shared Function IndexOf(ByVal data As Byte(), ByVal text As String, ByVal start As Integer) As Integer
        Dim pattern As Byte() = Encoding.ASCII.GetBytes(text)
        For at As Integer = start To data.Length - pattern.Length
            Dim found As Boolean = True
            For i As Integer = 0 To pattern.Length - 1
                If data(at + i) <> pattern(i) Then
                    found = False
                    Exit For
                End If
            Next
            If found Then
                Return at
            End If
        Next
        Return -1
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub

End Class

' What one request brought: its headers and, for an upload, its file part.
Public Class ReceivedRequest
    Public Method, Path, UserAgent, Referer, Cookie, FormName, FileName, ContentType As String
    Public ByteCount As Integer

    Public Overrides Function ToString() As String
        Return String.Format("{0} {1} User-Agent={2} Referer={3} Cookie={4} name={5} filename={6} Content-Type={7} bytes={8}",
            Method, Path, UserAgent, Referer, Cookie, FormName, FileName, ContentType, ByteCount)
    End Function
End Class

Module Program
    ' Usage: mono WebServer.exe PORT FOLDER
    Sub Main(ByVal args As String())
        Using server As New WebServer(CInt(args(0)), args(1))
            Console.WriteLine("Stand-in web server on http://127.0.0.1:{0}/ for {1}", args(0), args(1))
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub
End Module
