' Stands in for: the web servers lib.net talks to over HTTP, on http://127.0.0.1:<port>/ only.
'   - any path ending in /action.php    the licence/registration server (LicenceServer.vb)
'   - GET /versions/<package>            the update server yak.rhino3d.com (UpdateServer.vb)
'   - GET / and GET /ip                  api.ipify.org: the caller's address as plain text
'   - POST /validate                     lib_Remote.ValidateUser's page: fields Username, Password,
'                                        checked against <root>/users.txt ("user:password" lines)
'   - POST /echo                         a page for lib_Remote.PostRequest: answers the posted fields
'   - GET/HEAD /<path>                   plain files from the root folder (obj_Download,
'                                        lib_Remote.DownloadFile/FileExists), with Content-Length

Public Class HttpServer

    Private ReadOnly _Listener As New HttpListener
    Private ReadOnly _Root As String
    Private ReadOnly _Licence As LicenceServer
    Private ReadOnly _Updates As UpdateServer

    Public Sub New(port As Integer, root As String)
        _Root = root
        _Licence = New LicenceServer()
        _Updates = New UpdateServer(root)
        _Listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        _Listener.Prefixes.Add($"http://localhost:{port}/")  ' same loopback socket, Host "localhost"
    End Sub

    Public Sub Start()
        _Listener.Start()
        Dim t As New Thread(AddressOf Loop_)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Loop_()
        While _Listener.IsListening
            Try
                Dim ctx As HttpListenerContext = _Listener.GetContext()
                ThreadPool.QueueUserWorkItem(Sub() Handle(ctx))
            Catch ex As ThreadAbortException
                Exit While
            Catch ex As Exception
                Log("listener: " & ex.Message)
            End Try
        End While
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req As HttpListenerRequest = ctx.Request
        Dim method As String = req.HttpMethod.ToUpperInvariant()
        Dim path As String = Uri.UnescapeDataString(req.Url.AbsolutePath)
        Dim status As Integer = 200, note As String = ""
        Try
            If path.EndsWith("/action.php", StringComparison.OrdinalIgnoreCase) Then
                If method <> "POST" Then
                    status = Reply(ctx, 405, "POST_REQUIRED")
                Else
                    Dim form = ReadForm(req)
                    Dim answer As String = _Licence.Answer(form, note)
                    status = Reply(ctx, If(answer = "UNKNOWN_ACTION", 400, 200), answer)
                    note &= " -> " & answer
                End If

            ElseIf path.StartsWith("/versions/", StringComparison.OrdinalIgnoreCase) AndAlso (method = "GET" OrElse method = "HEAD") Then
                Dim json As String = _Updates.VersionsJson(path.Substring("/versions/".Length).Trim("/"c))
                If json Is Nothing Then
                    status = Reply(ctx, 404, "package not found")
                Else
                    status = Reply(ctx, 200, json, "application/json")
                End If

            ElseIf (path = "/" OrElse path.Equals("/ip", StringComparison.OrdinalIgnoreCase)) AndAlso (method = "GET" OrElse method = "HEAD") Then
                ' This stub answers with the address of the incoming connection, while
                ' api.ipify.org answers with the caller's public internet address; because the
                ' listener takes only loopback prefixes, the text sent here is always a loopback
                ' address.
                status = Reply(ctx, 200, req.RemoteEndPoint.Address.ToString())

            ElseIf path.Equals("/validate", StringComparison.OrdinalIgnoreCase) AndAlso method = "POST" Then
                Dim form = ReadForm(req)
                Dim user As String = Field(form, "Username")
                note = "Username=" & user
                If CheckUser(user, Field(form, "Password")) Then
                    status = Reply(ctx, 200, "USER_VALID")
                Else
                    status = Reply(ctx, 401, "USER_INVALID")
                End If

            ElseIf path.Equals("/echo", StringComparison.OrdinalIgnoreCase) AndAlso method = "POST" Then
                Dim form = ReadForm(req)
                status = Reply(ctx, 200, String.Join(vbLf, form.Select(Function(kv) kv.Key & "=" & kv.Value)))

            ElseIf method = "GET" OrElse method = "HEAD" Then
                status = ServeFile(ctx, path)

            Else
                status = Reply(ctx, If(method = "POST", 404, 405), "not here")
            End If
        Catch ex As Exception
            note &= " error: " & ex.Message
            Try
                status = Reply(ctx, 500, "SERVER_ERROR")
            Catch
            End Try
        End Try
        Log($"http {method} {path} {status}{If(note = "", "", " " & note.Trim())}")
    End Sub

    ' Form body (application/x-www-form-urlencoded, as FormUrlEncodedContent sends it), in order.
    Private Shared Function ReadForm(req As HttpListenerRequest) As List(Of KeyValuePair(Of String, String))
        Dim text As String
        Using r As New StreamReader(req.InputStream, Encoding.UTF8)
            text = r.ReadToEnd()
        End Using
        Dim result As New List(Of KeyValuePair(Of String, String))
        For Each part As String In text.Split("&"c)
            If part = "" Then Continue For
            Dim eq As Integer = part.IndexOf("="c)
            Dim k As String = If(eq < 0, part, part.Substring(0, eq))
            Dim v As String = If(eq < 0, "", part.Substring(eq + 1))
            result.Add(New KeyValuePair(Of String, String)(Decode(k), Decode(v)))
        Next
        Return result
    End Function

    Private Shared Function Decode(s As String) As String
        Return Uri.UnescapeDataString(s.Replace("+", " "))
    End Function

    Friend Shared Function Field(form As List(Of KeyValuePair(Of String, String)), name As String) As String
        For Each kv In form
            If kv.Key.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return kv.Value
        Next
        Return ""
    End Function

    ' <root>/users.txt: one "user:password" per line, "#" starts a comment; the user name
    ' ignores case, the password does not. No file means no valid user.
    Private Function CheckUser(user As String, password As String) As Boolean
        Dim file As String = Path.Combine(_Root, "users.txt")
        If user = "" OrElse password = "" OrElse Not IO.File.Exists(file) Then Return False
        For Each line As String In IO.File.ReadAllLines(file)
            If line.TrimStart().StartsWith("#") Then Continue For
            Dim c As Integer = line.IndexOf(":"c)
            If c <= 0 Then Continue For
            If line.Substring(0, c).Trim().Equals(user, StringComparison.OrdinalIgnoreCase) AndAlso
               line.Substring(c + 1) = password Then Return True
        Next
        Return False
    End Function

    Private Function ServeFile(ctx As HttpListenerContext, urlPath As String) As Integer
        Dim full As String = Path.GetFullPath(Path.Combine(_Root, urlPath.TrimStart("/"c)))
        Dim rootWithSep As String = _Root.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        If Not full.StartsWith(rootWithSep, StringComparison.Ordinal) OrElse Not File.Exists(full) Then
            Return Reply(ctx, 404, "not found")
        End If
        Dim res As HttpListenerResponse = ctx.Response
        res.StatusCode = 200
        res.ContentType = ContentTypeOf(full)
        Using fs As New FileStream(full, FileMode.Open, FileAccess.Read, FileShare.Read)
            res.ContentLength64 = fs.Length
            If ctx.Request.HttpMethod.ToUpperInvariant() <> "HEAD" Then fs.CopyTo(res.OutputStream)
        End Using
        res.Close()
        Return 200
    End Function

    Private Shared Function ContentTypeOf(file As String) As String
        Select Case Path.GetExtension(file).ToLowerInvariant()
            Case ".txt", ".lic" : Return "text/plain; charset=utf-8"
            Case ".json" : Return "application/json"
            Case ".xml" : Return "application/xml"
            Case ".htm", ".html" : Return "text/html; charset=utf-8"
            Case ".zip", ".yak" : Return "application/zip"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    Private Shared Function Reply(ctx As HttpListenerContext, status As Integer, text As String, Optional contentType As String = "text/plain; charset=utf-8") As Integer
        Dim res As HttpListenerResponse = ctx.Response
        Dim data As Byte() = Encoding.UTF8.GetBytes(text)
        res.StatusCode = status
        res.ContentType = contentType
        res.ContentLength64 = data.Length
        If ctx.Request.HttpMethod.ToUpperInvariant() <> "HEAD" Then res.OutputStream.Write(data, 0, data.Length)
        res.Close()
        Return status
    End Function

End Class

