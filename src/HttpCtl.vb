' Sends a file to, or fetches a file or text from, one configured URI over HTTP, using settings
' held in fields that must be set through the accessors before a call. uploadFile and downloadFile
' open the current user's certificate store and try each client certificate in turn, optionally
' filtered by an issuer environment variable, through private overloads that build one request per
' certificate; a secure-channel failure moves on to the next certificate. With an empty store a
' single request goes out without a client certificate. Web exceptions are written to the console
' and reported as False or an empty string, while file errors still propagate.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography.X509Certificates

<ComClass()> _
Public Class HttpCtl

    ''' <summary>
    ''' Default sent as the User-Agent header until setUserAgent replaces it.
    ''' </summary>
    Const DEF_USER_AGENT As String = "Mozilla/4.0 (compatible; MSIE 6.0; Windows XP)"
    ' User-Agent
    Private userAgent As String = DEF_USER_AGENT
    ' Refer
    Private refer As String
    ' Cookie
    Private cookie As String

    ' 文字コード
    Private encode As System.Text.Encoding = System.Text.Encoding.GetEncoding("SHIFT_JIS")

    ' HTTP URI
    Private URI As String

    ' ファイル POST 用のフォーム名
    Private fileFormName As String

    ' ファイル POST 用の Content-Type
    Private contentType As String

    ''' <summary>
    ''' Name of the environment variable whose value, when non-empty, limits the client certificates
    ''' tried to those whose issuer contains "CN=" followed by that value.
    ''' </summary>
    Private Const BRIVONOR_ISSUER As String = "BrivonorIssuer"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function getClassName() As String
        Dim className As String

        className = Me.GetType.FullName

        Return className
    End Function

    ' URI : 取得
    Public Function getUri() As String
        getUri = URI
    End Function
    ' URI : 設定
    Public Sub setUri(ByVal uri As String)
        Me.URI = uri
    End Sub

    ' User-Agent : 取得
    Public Function getUserAgent() As String
        getUserAgent = userAgent
    End Function
    ' User-Agent : 設定
    Public Sub setUserAgent(ByVal userAgent As String)
        Me.userAgent = userAgent
    End Sub

    ' Refer : 取得
    Public Function getRefer() As String
        getRefer = refer
    End Function
    ' Refer : 設定
    Public Sub setRefer(ByVal refer As String)
        Me.refer = refer
    End Sub

    ' Cookie : 取得
    Public Function getCookie() As String
        getCookie = cookie
    End Function
    ' Cookie : 設定
    Public Sub setCookie(ByVal cookie As String)
        Me.cookie = cookie
    End Sub

    ' 文字コード : 取得
    Public Function getEncode() As System.Text.Encoding
        getEncode = encode
    End Function
    ' 文字コード : 設定
    Public Sub setEncodeing(ByVal encode As System.Text.Encoding)
        Me.encode = encode
    End Sub
    ' 文字コード : 設定
    ' 設定できる encodeString は MSDN を参照の事。
    ' 設定できない場合は、例外が発生する。
    ' 
    ' Reference of available encoding name is listed in MSDN.
    ' If encodeString is not available, catch the exception.
    ' 
    Public Sub setEncoding(ByVal encodeString As String)
        ' The chosen encoding turns the multipart part header into bytes during uploads and
        ' decodes the body in getHTTPResponse; downloadFile copies raw bytes and does not use it.
        Me.encode = System.Text.Encoding.GetEncoding(encodeString)
    End Sub

    ' ファイル POST 用のフォーム名 : 取得
    Public Function getFileFormName() As String
        getFileFormName = fileFormName
    End Function
    ' ファイル POST 用のフォーム名 : 設定
    Public Sub setFileFormName(ByVal fileFormName As String)
        Me.fileFormName = fileFormName
    End Sub
    ' ファイル POST 用の Content-Type : 取得
    Public Function getContentType() As String
        getContentType = contentType
    End Function
    ' ファイル POST 用の Content-Type : 設定
    Public Sub setContentType(ByVal contentType As String)
        Me.contentType = contentType
    End Sub

    '
    ' ファイルのアップロード
    '
    Public Function uploadFile(ByVal fileName As String) As Boolean
        Dim success As Boolean = False

        ' A missing file returns False before the certificate store or the network is touched.
        If Not File.Exists(fileName) Then
            Return False
        End If

        Try
            '証明書の読み込み
            Dim store As New System.Security.Cryptography.X509Certificates.X509Store( _
                    StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadOnly)
            If store.Certificates.Count > 0 Then
                ' GetEnvironmentVariable gives Nothing when the variable is unset, and VB treats
                ' Nothing as equal to "", so an unset or empty variable lets every certificate
                ' through the filter.
                Dim envBrivonorIssuer As Object = _
                        System.Environment.GetEnvironmentVariable(BRIVONOR_ISSUER)
                For Each x As X509Certificate2 In store.Certificates
                    Console.WriteLine(x.ToString)
                    ' Example: with the variable set to Foo, an issuer "CN=Foo, O=Bar" is tried
                    ' and an issuer "CN=Baz" is skipped; if every certificate is skipped, success
                    ' stays False.
                    If envBrivonorIssuer <> "" And x.Issuer.IndexOf("CN=" & envBrivonorIssuer) < 0 Then
                        Continue For
                    End If
                    Try
                        ' The first certificate whose request completes without an exception ends
                        ' the loop. A SecureChannelFailure moves on to the next certificate, and
                        ' any other WebException is rethrown to the outer handler, which stops all
                        ' further attempts.
                        success = uploadFile(fileName, x)
                        Exit For
                    Catch ex As WebException
                        ' System.Net.WebExceptionStatusの値を調べます
                        If ex.Status = WebExceptionStatus.SecureChannelFailure Then
                            ' 証明書が期限切れ、失効した時、別の証明書を使用して再度通信を行う
                            Continue For
                        Else
                            ' Webの応答による例外以外のときは、再スロー
                            ' 証明書が正しくない時
                            Throw ex
                        End If
                    End Try
                Next
            Else
                ' An empty store means one attempt with no client certificate.
                success = uploadFile(fileName, Nothing)
            End If
            store.Close()
        Catch ex As WebException
            ' System.Net.WebExceptionStatusの値を調べます
            If ex.Status = WebExceptionStatus.ProtocolError Then
                ' HttpWebResponseを取得します
                Dim errorResponse As HttpWebResponse = _
                    DirectCast(ex.Response, HttpWebResponse)
                ' ProtocolError means the server answered with an error status; its URI and status
                ' are logged and the error response is closed so its connection is released.
                Console.WriteLine(errorResponse.ResponseUri)
                Console.WriteLine("{0}:{1}", errorResponse.StatusCode, _
                    errorResponse.StatusDescription)
                errorResponse.Close()
            Else
                Console.WriteLine(ex.Message)
            End If
        End Try
        ' False after any caught web exception, after a non-200 reply, or when no certificate was
        ' attempted.
        Return success
    End Function


    ''' <summary>
    ''' Builds and sends one multipart/form-data POST holding the file as its only part, with the
    ''' given client certificate or, when cer is Nothing, none. A WebException from sending goes to
    ''' the public uploadFile.
    ''' </summary>
    Private Function uploadFile(ByVal fileName As String, _
                                ByVal cer As X509Certificate2) As Boolean

        Dim success As Boolean = False
        ' The parsed Uri gives SetCookies the host and path that scope the cookie string.
        Dim base As New System.Uri(getUri)

        'バウンダリとする文字列を決定する。''文字列に特別な制約はない。
        Dim boundary As String = "----------" + System.DateTime.Now.Ticks.ToString("x")

        'HttpWebRequestの作成
        Dim request As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(getUri), System.Net.HttpWebRequest)
        'メソッドにPOSTを指定
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.Method = "POST"
        'User-Agent ヘッダーの設定
        request.UserAgent = getUserAgent()
        'Referer ヘッダー
        request.Referer = getRefer()
        ' Cookie の設定
        request.CookieContainer = New System.Net.CookieContainer()
        ' The cookie string is passed to SetCookies in Set-Cookie header form; Nothing or "" adds
        ' no cookies.
        If getCookie() <> "" Then
            request.CookieContainer.SetCookies(base, getCookie())
        End If
        '証明書検証用のハンドラを登録
        If ServicePointManager.ServerCertificateValidationCallback Is Nothing Then
            ' The callback is shared by the whole process, so it is installed only when none
            ' exists, and one set elsewhere stays in effect. ValidateCertificate accepts a server
            ' certificate only when it has no SSL policy errors.
            ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateCertificate)
        End If

        ' クライアント証明書
        Dim certificates As New X509Certificate2Collection()
        ' When cer is Nothing, ClientCertificates is left untouched, so no client certificate is
        ' offered.
        If Not IsNothing(cer) Then
            certificates.Add(cer)
            request.ClientCertificates = certificates
        End If

        '送信するファイル名からMIMEヘッダを作成する(文字列分)
        Dim sb As New System.Text.StringBuilder()
        ' Part header layout: --boundary, CRLF, the Content-Disposition line, CRLF, the
        ' Content-Type line, then a blank line. Example: form name "file" and path C:\tmp\a.txt
        ' give name="file"; filename="a.txt", because only the file name is sent.
        sb.Append("--")
        sb.Append(boundary)
        sb.Append(vbCrLf)
        sb.Append("Content-Disposition: form-data; name=""")
        sb.Append(getFileFormName())
        sb.Append("""; filename=""")
        sb.Append(System.IO.Path.GetFileName(fileName))
        sb.Append("""")
        sb.Append(vbCrLf)
        sb.Append("Content-Type: ")
        sb.Append(getContentType)
        sb.Append(vbCrLf)
        sb.Append(vbCrLf)
        Dim header As String = sb.ToString()
        ' The header is encoded with the configured encoding, so non-ASCII file names go out in
        ' that encoding. Its byte length, not its character count, feeds Content-Length. The
        ' closing footer is CRLF--boundary--CRLF in ASCII.
        Dim headerBytes As Byte() = getEncode().GetBytes(header)
        '送信するファイル名からMIMEヘッダを作成する(2進化データ分)
        Dim footerBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(vbCrLf & "--" & boundary & "--" & vbCrLf)
        '送信するファイル名を開く
        Dim fs As New System.IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read)
        ' Finally closes the file stream even when the request or response throws.
        Try
            '送信するデータの長さを計算する
            Dim contentLength As Long = headerBytes.Length + fs.Length + footerBytes.Length
            'Content-Lengthヘッダの設定
            request.ContentLength = contentLength


            ' ContentLength must be set before GetRequestStream and must equal the bytes written:
            ' for example, a 60-byte header, a 1000-byte file and a 40-byte footer give 1100.
            Dim stReq As System.IO.Stream = request.GetRequestStream()
            '送信するファイル名からMIMEヘッダを作成し、送信する
            stReq.Write(headerBytes, 0, headerBytes.Length)


            ''バッファ
            Dim buffer As Byte() = New Byte(fs.Length - 1) {}
            ' The buffer spans the whole file, so a single Read is used, and the write sends the
            ' readLength bytes it returned; an empty file gives an empty buffer and writes
            ' nothing.
            Dim readLength As Integer = 0

            readLength = fs.Read(buffer, 0, buffer.Length)
            stReq.Write(buffer, 0, readLength)


            '送信するファイル名からMIMEヘッダを作成し、送信する
            stReq.Write(footerBytes, 0, footerBytes.Length)

            ' GetResponse sends the request. An error status throws a ProtocolError WebException
            ' here, and only a 200 reply counts as success, so 201 or 204 return False.
            Dim response As HttpWebResponse = request.GetResponse
            Dim resStream As Stream = response.GetResponseStream
            Dim srRes As New StreamReader(resStream)
            Console.WriteLine("{0}:{1}", response.StatusCode, _
                    response.StatusDescription)
            If response.StatusCode = HttpStatusCode.OK Then
                success = True
            End If

            ' The body is read to the end and discarded before the reader and response are closed.
            srRes.ReadToEnd()
            srRes.Close()
            response.Close()

            stReq.Close()
        Finally
            fs.Close()
        End Try

        Return success
    End Function


    '
    ' ファイルのダウンロード
    '
    Public Function downloadFile(ByVal fileName As String) As Boolean
        Dim response As HttpWebResponse = Nothing
        Dim success As Boolean = False

        ' Deleting any existing file first means a failed or non-200 download leaves no file at
        ' fileName, which the final existence check relies on.
        If File.Exists(fileName) Then
            File.Delete(fileName)
        End If
        Try
            '証明書の読み込み
            Dim store As New System.Security.Cryptography.X509Certificates.X509Store( _
                    StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadOnly)
            If store.Certificates.Count > 0 Then
                Dim envBrivonorIssuer As Object = _
                        System.Environment.GetEnvironmentVariable(BRIVONOR_ISSUER)
                For Each x As X509Certificate2 In store.Certificates
                    Console.WriteLine(x.ToString)
                    If envBrivonorIssuer <> "" And x.Issuer.IndexOf("CN=" & envBrivonorIssuer) < 0 Then
                        Continue For
                    End If
                    Try
                        ' Same issuer filter and secure-channel retry as uploadFile; the first
                        ' response obtained without an exception is kept and must be closed here.
                        response = downloadFile(x)
                        Exit For
                    Catch ex As WebException
                        ' System.Net.WebExceptionStatusの値を調べます
                        If ex.Status = WebExceptionStatus.SecureChannelFailure Then
                            ' 証明書が期限切れ、失効した時、別の証明書を使用して再度通信を行う
                            Continue For
                        Else
                            ' Webの応答による例外以外のときは、再スロー
                            ' 証明書が正しくない時
                            Throw ex
                        End If
                    End Try
                Next
            Else
                ' A typed Nothing variable selects the certificate overload; a bare Nothing
                ' literal would be ambiguous with downloadFile(String).
                Dim noCer As X509Certificate2 = Nothing
                response = downloadFile(noCer)
            End If

            store.Close()

            ' response stays Nothing when every certificate was filtered out or failed with
            ' SecureChannelFailure.
            If IsNothing(response) Then
                Return False
            End If

            Console.WriteLine("{0}:{1}", response.StatusCode, _
                    response.StatusDescription)

            ' Only a 200 reply writes the file; any other success code leaves no file, so success
            ' ends up False.
            If response.StatusCode = HttpStatusCode.OK Then
                Dim resStream As Stream = response.GetResponseStream
                Dim fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)

                ' Copies the body one byte at a time: InlineAssignHelper stores each ReadByte
                ' result in data, and the loop stops at -1, which marks end of stream.
                Dim data As Integer
                Try
                    ' データを読み込む
                    While InlineAssignHelper(data, resStream.ReadByte()) <> -1
                        ' データ出力
                        fs.WriteByte(CByte(data))
                    End While
                Finally
                    ' ファイルクローズ
                    fs.Close()
                    ' ストリームのクロース
                    resStream.Close()
                End Try
            End If
            response.Close()

            ' ファイルの存在を確認
            If File.Exists(fileName) Then
                ' SetAttributes replaces all flags with Temporary. A 200 reply with an empty body
                ' still creates a zero-length file and returns True.
                File.SetAttributes(fileName, FileAttributes.Temporary)
                success = True
            Else
                success = False
            End If

        Catch ex As WebException
            ' System.Net.WebExceptionStatusの値を調べます
            If ex.Status = WebExceptionStatus.ProtocolError Then
                ' HttpWebResponseを取得します
                Dim errorResponse As HttpWebResponse = _
                    DirectCast(ex.Response, HttpWebResponse)
                Console.WriteLine(errorResponse.ResponseUri)
                Console.WriteLine("{0}:{1}", errorResponse.StatusCode, _
                    errorResponse.StatusDescription)
                errorResponse.Close()
            Else
                Console.WriteLine(ex.Message)
            End If
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Sends a GET with the same headers, cookies, validation callback and optional client
    ''' certificate as the upload path, and returns the unread response for the caller to consume
    ''' and close. WebExceptions propagate to the caller.
    ''' </summary>
    Private Function downloadFile(ByVal cer As X509Certificate2) As HttpWebResponse

        Dim response As HttpWebResponse = Nothing
        Dim base As New System.Uri(getUri)

        'HttpWebRequestの作成
        Dim request As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(getUri), System.Net.HttpWebRequest)
        'メソッドにGETを指定
        request.Method = "GET"
        'User-Agent ヘッダーの設定
        request.UserAgent = getUserAgent()
        'Referer ヘッダー
        request.Referer = getRefer()
        ' Cookie の設定
        request.CookieContainer = New System.Net.CookieContainer()
        If getCookie() <> "" Then
            request.CookieContainer.SetCookies(base, getCookie())
        End If
        '証明書検証用のハンドラを登録
        If ServicePointManager.ServerCertificateValidationCallback Is Nothing Then
            ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateCertificate)
        End If

        ' クライアント証明書
        Dim certificates As New X509Certificate2Collection()
        If Not IsNothing(cer) Then
            certificates.Add(cer)
            request.ClientCertificates = certificates
        End If

        response = request.GetResponse

        Return response
    End Function

    ''' <summary>
    ''' Sends a GET and returns the decoded body. Unlike the file methods, it offers no client
    ''' certificate and does not install the validation callback itself. Any WebException is logged
    ''' and yields "".
    ''' </summary>
    Public Function getHTTPResponse() As String
        Dim responseText As String = ""

        Dim base As New System.Uri(getUri)

        'HttpWebRequestの作成
        Dim request As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(getUri), System.Net.HttpWebRequest)
        'User-Agent ヘッダーの設定
        request.UserAgent = getUserAgent()
        'メソッドにGETを指定
        request.Method = "GET"
        'Referer ヘッダー
        request.Referer = getRefer()
        ' Cookie の設定
        request.CookieContainer = New System.Net.CookieContainer()
        If getCookie() <> "" Then
            request.CookieContainer.SetCookies(base, getCookie())
        End If

        Dim response As HttpWebResponse = Nothing

        Try
            'サーバーからの応答を受信する
            response = CType(request.GetResponse, System.Net.HttpWebResponse)
            Console.WriteLine("{0}:{1}", response.StatusCode, _
                    response.StatusDescription)

            'レスポンスデータを受信する
            Dim responseBase As Stream = response.GetResponseStream()
            ' The body is decoded with the configured encoding rather than any charset the server
            ' declares.
            Dim reader As New StreamReader(responseBase, encode)
            responseText = reader.ReadToEnd()

            'リソースを解放する
            response.Close()
            reader.Close()
            responseBase.Close()
        Catch ex As WebException
            ' System.Net.WebExceptionStatusの値を調べます
            If ex.Status = WebExceptionStatus.ProtocolError Then
                ' HttpWebResponseを取得します
                Dim errorResponse As HttpWebResponse = _
                    DirectCast(ex.Response, HttpWebResponse)
                Console.WriteLine(errorResponse.ResponseUri)
                Console.WriteLine("{0}:{1}", errorResponse.StatusCode, _
                    errorResponse.StatusDescription)
                errorResponse.Close()
            Else
                Console.WriteLine(ex.Message)
            End If
        End Try
        ' "" after a web error; the body of an error reply is never returned.
        Return responseText
    End Function


    '証明書の評価を行う
    Private Function ValidateCertificate(ByVal sender As Object, _
            ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, _
            ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
            ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) _
            As Boolean

        ' Any policy error, such as a name mismatch or a chain failure, rejects the server
        ' certificate. Once installed, this applies to HttpWebRequest connections across the
        ' process.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None

    End Function

    ''' <summary>
    ''' Lets a While condition assign and test in one expression: it sets target by reference and
    ''' returns the same value.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
End Class
