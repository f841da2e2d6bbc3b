Imports System.Net
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

''' <summary>
''' All members are Shared and send every request through the one _Client instance, so its
''' settings apply to all calls.
''' </summary>
Public Class lib_Remote

    Private Shared ReadOnly _Handler As New HttpClientHandler
    Private Shared ReadOnly _Client As New HttpClient
    ' Cache
    Private Shared _lastCheckTime As DateTime = DateTime.MinValue
    Private Shared _lastInternetStatus As Boolean = False

    ''' <summary>
    ''' PostRequest and both DownloadFile overloads report their outcome with these values.
    ''' </summary>
    Public Enum eDownloadResult
        Unset
        [Error]
        Cancel
        NoConnection
        ServerUnreachable
        FileUnreachable
        DownloadFailed
        FileIOError
        Success
    End Enum

    ''' <summary>
    ''' A shared constructor runs once before the first use of any member, and the protocol
    ''' setting it changes is process-wide.
    ''' </summary>
    Shared Sub New()
        ' Allgemeinen Bereich auf Tls 1.2 setzen
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' Extrahiert die Domain aus einer E-Mail-Adresse oder einer URL.
    ''' </summary>
    ''' <param name="vDomainCandidate">Die E-Mail-Adresse oder URL, aus der die Domain extrahiert werden soll.</param>
    ''' <returns>Gibt die Domain als String zurück, oder Nothing, wenn keine gefunden wurde.</returns>
    Public Shared Function GetDomain(vDomainCandidate As String) As String
        Try
            If Not String.IsNullOrEmpty(vDomainCandidate) Then

                If vDomainCandidate.Contains("@") Then ' Potentielle Email-Adresse
                    Dim vMailAddress As Mail.MailAddress = Nothing
                    ' Parse und Vergleich der E-Mail-Domains
                    If Not lib_Parse.EmailTryParse(vDomainCandidate, vMailAddress) Then
                        Return Nothing
                    Else
                        Return vMailAddress.Host
                    End If
                Else ' Potentielle URL
                    Dim uriResult As Uri = Nothing
                    If lib_Parse.UriTryParse(vDomainCandidate, uriResult) Then
                        Return uriResult.Host
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        ' Empty input, a parse failure and any exception all end here with Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Updates cache
    ''' </summary>
    ''' <param name="ivStatus"></param>
    ''' <returns></returns>
    Private Shared Function UpdateCache(ivStatus As Boolean) As Boolean
        ' Both True and False are stored with the local time, so a negative result is also
        ' reused for 15 seconds. Returning the status lets callers write Return
        ' UpdateCache(x).
        _lastInternetStatus = ivStatus
        _lastCheckTime = DateTime.Now
        Return ivStatus
    End Function

    ''' <summary>
    ''' Konvertiert Bytes in das signifikanteste Einheitenwort.
    ''' </summary>
    ''' <param name="ivBytes"></param>
    ''' <returns>Die resultierende Zeichenfolge.</returns>
    Public Shared Function BytesToWord(ivBytes As Double) As String
        ' Zero and negative sizes both read "0 Bytes".
        If ivBytes <= 0 Then Return "0 Bytes"
        Try
            Dim units As String() = {"Bytes", "KB", "MB", "GB", "TB", "PB", "EB", "ZB", "YB"}
            ' Log base 1024 picks the unit. For example, 1536 gives log 1.06, index 1 and
            ' "1.50 KB", while 500 gives index 0 and "500 Bytes" without decimals.
            Dim index As Integer = Math.Floor(Math.Log(ivBytes, 1024))
            ' Sizes beyond YB stay in YB with a larger number.
            index = Math.Min(index, units.Length - 1)
            Dim convertedValue As Double = ivBytes / Math.Pow(1024, index)
            Dim formatted As String = If(index = 0, "0", "0.00")
            Return $"{convertedValue.ToString(formatted)} {units(index)}"
        Catch
            ' Values between 0 and 1 give a negative index, so units(-1) throws and this
            ' branch returns the raw number.
            Return ivBytes.ToString & " Bytes"
        End Try
    End Function

    ''' <summary>
    ''' Retrieves the current public IP
    ''' </summary>
    ''' <param name="ivTimeoutMs">Timeout: 2500 - 15000 ms recommended.</param>
    ''' <returns></returns>
    Public Shared Function GetPublicIP(ivTimeoutMs As Integer) As IPAddress
        ' Blocks the calling thread until the lookup finishes or the timeout elapses.
        Return GetPublicIPAsync(ivTimeoutMs).GetAwaiter.GetResult
    End Function

    ''' <summary>
    ''' Ruft die aktuelle Zeit von einem NTP-Server ab. Ermittelt die IP Adresse(n) eines Domainnamens und versucht es bei allen Adressen.
    ''' </summary>
    ''' <returns>Die aktuelle Zeit als DateTime-Objekt.</returns>
    Public Shared Function GetNtpTime(Optional optNTPServers As List(Of String) = Nothing) As DateTime
        Try
            ' Wenn Server Nothing ist, initialisiere mit Standardserver
            If optNTPServers Is Nothing OrElse optNTPServers.Count = 0 Then
                ' A missing or empty list falls back to these public pools, tried in this
                ' order.
                optNTPServers = My.Settings.NtpServers.Split(";"c).ToList
            End If

            ' Buffer (48 Bytes) (siehe https://en.wikipedia.org/wiki/Network_Time_Protocol)
            Dim NTPData() As Byte = New Byte(47) {}
            NTPData(0) = &H1B  '00011011 - NTP VN 3 und Mode 3.

            ' DNS-Auflösung für aktuellen Server
            For Each sNtpServer As String In optNTPServers
                Try
                    ' Alle Netzwerkadressen durchlaufen
                    For Each ip In Dns.GetHostAddresses(sNtpServer)
                        If ip.AddressFamily = AddressFamily.InterNetwork Then
                            Try
                                ' Port 123 is the standard NTP port. Only IPv4 addresses are
                                ' tried, and the first address that answers supplies the
                                ' result.
                                Dim saEndPoint As New IPEndPoint(ip, My.Settings.NtpPort)

                                Using socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                                    socket.Connect(saEndPoint)
                                    ' Connect on a UDP socket sends nothing, so setting the
                                    ' timeout afterwards still covers Receive. A timeout
                                    ' raises SocketException, and the next address is tried.
                                    socket.ReceiveTimeout = 3000
                                    ' Senden und Empfangen
                                    socket.Send(NTPData)
                                    socket.Receive(NTPData)
                                End Using ' Socket wird automatisch geschlossen

                                ' Extrahieren der Anzahl von Sekunden (Offset 40) und Sekundenbruchteilen (Offset 44)
                                Dim intPart As UInteger = SwapEndianness(BitConverter.ToUInt32(NTPData, 40))
                                Dim fractPart As UInteger = SwapEndianness(BitConverter.ToUInt32(NTPData, 44))

                                ' Die eigentliche Zeit berechnen (ms)
                                Dim milliseconds As Long = (CLng(intPart) * 1000) + ((CLng(fractPart) * 1000) \ &H100000000L)

                                ' Die NTP-Zeit ist die Anzahl der Sekunden seit 1.1.1900 UTC. Konvertiere nach DateTime und füge Zeitstempel hinzu.
                                Return (New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)).AddMilliseconds(milliseconds)
                            Catch ex As SocketException
                                ' Swallow
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    ' Swallow
                End Try
            Next
        Catch ex As Exception
            ' Swallow
        End Try
        ' Nothing for a DateTime is DateTime.MinValue, so callers must treat that value as "no
        ' server answered".
        Return Nothing
    End Function

    Private Shared Function SwapEndianness(x As UInteger) As UInteger
        ' The masks are Long, so the shifts run in 64 bits without overflow before narrowing
        ' back to UInteger. For example, &H11223344 becomes &H44332211.
        Return CType(((x And &HFFL) << 24) Or ((x And &HFF00L) << 8) Or ((x And &HFF0000L) >> 8) Or ((x And &HFF000000L) >> 24), UInteger)
    End Function

    ''' <summary>
    ''' Executes an HTTP POST and returns the result based on the specified Type.
    ''' </summary>
    ''' <typeparam name="T">The desired return type. String will default to ReadAsStringAsync. Byte() will default to ReadAsByteArrayAsync. Error otherwise.</typeparam>
    ''' <param name="ivUrl">The URL to call.</param>
    ''' <param name="ivPostData">Data to POST</param>
    ''' <param name="ivTimeoutMs">Task timeout in milliseconds.</param>
    ''' <param name="ovResponse">The resulting content</param>
    Public Shared Function PostRequest(Of T)(ivUrl As String, ivPostData As Dictionary(Of String, String), ivTimeoutMs As Integer, ByRef ovResponse As T) As eDownloadResult
        Try
            ' Parameter check
            If String.IsNullOrWhiteSpace(ivUrl) Then Throw New ArgumentException("ivUrl = Nothing")
            If ivPostData Is Nothing Then Throw New ArgumentException("ivPostData = Nothing")
            ' Zero or negative timeouts fall back to 30 seconds.
            If ivTimeoutMs <= 0 Then ivTimeoutMs = 30000

            ' Request-Inhalte vorbereiten
            Dim vRequestContent As New FormUrlEncodedContent(ivPostData)

            ' Cancellation-Token mit Timeout erstellen
            Using vCts As New Threading.CancellationTokenSource(TimeSpan.FromMilliseconds(ivTimeoutMs))

                ' Task.Run starts PostAsync on the thread pool, so blocking on Result does not
                ' wait for the caller's synchronization context to resume it. Result wraps a
                ' failure in the AggregateException the catch below reads.
                Dim response As HttpResponseMessage = Task.Run(Function() _Client.PostAsync(ivUrl, vRequestContent, vCts.Token)).Result

                Using response
                    ' A 404 returns before the body is read and leaves ovResponse unchanged.
                    ' Other error statuses still fill ovResponse and then return Error.
                    If response.StatusCode = HttpStatusCode.NotFound Then Return eDownloadResult.FileUnreachable
                    If GetType(T) Is GetType(String) Then
                        ovResponse = DirectCast(CObj(response.Content.ReadAsStringAsync.GetAwaiter.GetResult), T)
                    ElseIf GetType(T) Is GetType(Byte()) Then
                        ovResponse = DirectCast(CObj(response.Content.ReadAsByteArrayAsync.GetAwaiter.GetResult), T)
                    Else
                        ' Any T other than String or Byte() leaves ovResponse unchanged and
                        ' falls through to Error.
                        Exit Try
                    End If
                    Return If(response.IsSuccessStatusCode, eDownloadResult.Success, eDownloadResult.Error)
                End Using
            End Using
        Catch ex As AggregateException
            Dim vInnerException As Exception = ex.InnerException
            If TypeOf vInnerException Is Threading.Tasks.TaskCanceledException OrElse TypeOf vInnerException Is OperationCanceledException Then
                ' Task was cancelled due to timeout
                Return eDownloadResult.DownloadFailed
            ElseIf TypeOf vInnerException Is HttpRequestException Then
                ' Connection failed
                Return eDownloadResult.ServerUnreachable
            End If
        Catch ex As Exception
        End Try
        Return eDownloadResult.Error
    End Function

    ''' <summary>
    ''' Prüft, ob eine Internetverbindung verfügbar ist.
    ''' </summary>
    ''' <param name="optServer"></param>
    ''' <returns></returns>
    Public Shared Async Function IsInternetAvailableAsync(Optional optServer As String = "1.1.1.1") As Task(Of Boolean)
        Try
            ' Cached result if checked within the last 15 seconds
            Dim vTimeDiff = (DateTime.Now - _lastCheckTime).TotalSeconds
            ' A negative difference, as when the system clock moves back, forces a fresh
            ' check. The initial MinValue guarantees the first call always checks.
            If vTimeDiff >= 0 AndAlso vTimeDiff < 15 Then
                Return _lastInternetStatus
            End If

            ' No network connection
            If Not NetworkInterface.GetIsNetworkAvailable Then Return UpdateCache(False)

            ' Currently connected?
            Dim isConnected As Boolean = False
            ' A non-loopback interface that is up counts as connected. Loopback is always up
            ' and says nothing about outside access.
            Dim networkInterfaces() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces
            For i As Integer = 0 To networkInterfaces.Length - 1
                Dim ni As NetworkInterface = networkInterfaces(i)
                If (ni.OperationalStatus = OperationalStatus.Up) AndAlso (ni.NetworkInterfaceType <> NetworkInterfaceType.Loopback) Then
                    isConnected = True
                    Exit For
                End If
            Next
            If Not isConnected Then Return UpdateCache(False)

            ' Check target latency
            Dim vLatency As Long = Await GetServerLatency(optServer, 2000)
            ' -1 means no DNS resolution
            Return UpdateCache(vLatency >= 0)
        Catch ex As Exception
        End Try
        ' Any exception counts as offline and is cached like a real result.
        Return UpdateCache(False)
    End Function

    ''' <summary>
    ''' Validates a user against a given server location.
    ''' </summary>
    ''' <param name="ivServerPage">Post endpoint</param>
    ''' <param name="ivUser">username</param>
    ''' <param name="ivPassword">password</param>
    Public Shared Async Function ValidateUser(ivServerPage As String, ivUser As String, ivPassword As String) As Task(Of Boolean)
        Try
            ' Parameter check
            If String.IsNullOrWhiteSpace(ivServerPage) Then Throw New ArgumentException("ivServerPage = Nothing")
            If String.IsNullOrWhiteSpace(ivUser) Then Throw New ArgumentException("ivUser = Nothing")
            If String.IsNullOrWhiteSpace(ivPassword) Then Throw New ArgumentException("ivPassword = Nothing")

            ' Prepare request
            Dim postData As New Dictionary(Of String, String) From {
                {"Username", ivUser},
                {"Password", ivPassword}
            }
            ' The server must read the form fields "Username" and "Password".
            Dim postContent = New FormUrlEncodedContent(postData)

            ' Send request
            Try
                Using cts As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(5))
                    Dim response As HttpResponseMessage = Await _Client.PostAsync(ivServerPage, postContent, cts.Token)
                    ' Only a 2xx status counts as valid credentials. A 5-second timeout,
                    ' connection errors and empty arguments all return False.
                    If response.IsSuccessStatusCode Then
                        Return True
                    Else
                        ' Error
                        Return False
                    End If
                End Using
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Retrieves the current public IP
    ''' </summary>
    ''' <param name="ivTimeoutMs">Timeout: 2500 - 15000 ms recommended.</param>
    ''' <returns></returns>
    Private Shared Async Function GetPublicIPAsync(ivTimeoutMs As Integer) As Task(Of IPAddress)
        Try
            ' ConfigureAwait(False) on the awaits below lets GetPublicIP block on GetResult
            ' without needing the caller's context.
            Using cts As New Threading.CancellationTokenSource(TimeSpan.FromMilliseconds(ivTimeoutMs))
                ' Request
                Dim response As HttpResponseMessage = Await _Client.GetAsync(My.Settings.PublicIPServer, cts.Token).ConfigureAwait(False)
                ' A non-success status throws here and is swallowed. Nothing therefore covers
                ' timeout, HTTP error and unparsable text alike.
                response.EnsureSuccessStatusCode()
                ' Result
                Dim vIPString As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                ' Parse and return the IP address
                Dim vIPAddress As IPAddress = Nothing
                ' Trim drops surrounding whitespace, such as a trailing newline, before
                ' parsing.
                If IPAddress.TryParse(vIPString.Trim, vIPAddress) Then
                    Return vIPAddress
                End If
            End Using
        Catch ex As OperationCanceledException
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Downloads a remote file.
    ''' </summary>
    ''' <param name="ivRemoteFile">Determines the path of the remote file.</param>
    ''' <param name="ivLocalDirectory">The local directory to save the file to.</param>
    ''' <returns>Fail-Flag, Result.</returns>
    Public Shared Async Function DownloadFile(ivRemoteFile As Uri, ivLocalDirectory As IO.DirectoryInfo) As Task(Of eDownloadResult)
        Dim vResult As eDownloadResult = eDownloadResult.Error

        Try
            ' Parameter check
            If ivRemoteFile Is Nothing Then Throw New ArgumentException("ivRemoteFile = Nothing")
            If ivLocalDirectory Is Nothing Then Throw New ArgumentException("ivLocalDirectory = Nothing")

            ' Check internet connection
            If Not Await IsInternetAvailableAsync(My.Settings.InternetProbeServer) Then Return eDownloadResult.NoConnection

            ' Übergeordneten Ordner erstellen falls nicht vorhanden
            If Not ivLocalDirectory.Exists Then
                ' This runs after the connection check, so an offline call creates no
                ' directory.
                ivLocalDirectory.Create()
                ivLocalDirectory.Refresh()
            End If

            ' Create content file with path to save
            Dim remoteFile As String = ivRemoteFile.Segments.Last.Trim("/"c)
            ' The last URL segment becomes the local name, so ".../files/a.zip" is saved as
            ' "a.zip" in ivLocalDirectory.
            Dim vFilePathAndName As String = IO.Path.Combine(ivLocalDirectory.FullName, remoteFile)
            Dim vLocalFileInfo As IO.FileInfo = New IO.FileInfo(vFilePathAndName)

            ' Delete existing file
            If vLocalFileInfo.Exists Then
                Try
                    ' The old file is removed before downloading, so a failed download leaves
                    ' no earlier copy behind.
                    vLocalFileInfo.Delete()
                Catch ex As Exception
                    vResult = eDownloadResult.FileIOError
                End Try
            End If
            ' Check if Deletion was successful
            vLocalFileInfo.Refresh()
            ' A failed delete is detected here and returns FileIOError before any transfer
            ' starts.
            If vLocalFileInfo.Exists Then Return eDownloadResult.FileIOError

            ' Download and save
            Try
                ' This overload passes no token, so only the client's own Timeout bounds the
                ' request. The whole file is held in memory before it is written.
                Dim vContent As Byte() = Await _Client.GetByteArrayAsync(ivRemoteFile)
                IO.File.WriteAllBytes(vLocalFileInfo.FullName, vContent)
                Return eDownloadResult.Success
            Catch ex2 As HttpRequestException
                Return eDownloadResult.DownloadFailed
            Catch ex3 As IO.IOException
                Return eDownloadResult.FileIOError
            Catch ex As Exception
                Return eDownloadResult.DownloadFailed
            End Try

        Catch ex As Exception
            Return eDownloadResult.Error
        End Try
    End Function

    ''' <summary>
    ''' Downloads a remote file.
    ''' </summary>
    ''' <param name="ivRemoteFile">Determines the path of the remote file.</param>
    ''' <returns>Fail-Flag, Result.</returns>
    Public Shared Async Function DownloadFile(ivRemoteFile As String, ivTimeoutMs As Integer) As Task(Of (eDownloadResult, Byte()))
        Try
            ' Prepare
            If String.IsNullOrWhiteSpace(ivRemoteFile) Then Throw New ArgumentException("ivRemoteFile = Nothing")
            ' Zero or negative timeouts fall back to 5 seconds, as in FileExists and
            ' GetServerLatency.
            If ivTimeoutMs <= 0 Then ivTimeoutMs = 5000

            ' Data fetch
            Using cts As New Threading.CancellationTokenSource(TimeSpan.FromMilliseconds(ivTimeoutMs))
                Try
                    Dim vContent As Byte() = Await _Client.GetByteArrayAsync(ivRemoteFile, cts.Token)
                    ' Result
                    Return (eDownloadResult.Success, vContent)
                Catch ex As OperationCanceledException
                    ' Timeouts and other failures both yield DownloadFailed with no bytes.
                    Return (eDownloadResult.DownloadFailed, Nothing)
                Catch ex As Exception
                    Return (eDownloadResult.DownloadFailed, Nothing)
                End Try
            End Using
        Catch ex As Exception
        End Try
        ' Reached only when the argument check throws.
        Return (eDownloadResult.Error, Nothing)
    End Function

    ''' <summary>
    ''' Checks if a remote file exists.
    ''' </summary>
    ''' <param name="ivRemoteFile"></param>
    ''' <param name="ivTimeoutMs"></param>
    ''' <returns></returns>
    Public Shared Async Function FileExists(ivRemoteFile As String, ivTimeoutMs As Integer) As Task(Of Boolean)
        Try
            ' Prepare
            If String.IsNullOrWhiteSpace(ivRemoteFile) Then Throw New ArgumentException("ivRemoteFile = Nothing")
            If ivTimeoutMs <= 0 Then ivTimeoutMs = 5000

            ' Data fetch
            Using cts As New Threading.CancellationTokenSource(TimeSpan.FromMilliseconds(ivTimeoutMs))
                ' HEAD fetches headers only, so a server that rejects HEAD reports the file as
                ' missing.
                Using headRequest As New HttpRequestMessage(HttpMethod.Head, ivRemoteFile)
                    Try
                        Using response As HttpResponseMessage = Await _Client.SendAsync(headRequest, cts.Token)
                            ' Only a 2xx status counts as existing. A timeout or a connection
                            ' failure also returns False.
                            Return response.IsSuccessStatusCode
                        End Using
                    Catch ex As OperationCanceledException
                        Return False
                    Catch ex As Exception
                        Return False
                    End Try
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks the latency to a server (host) in milliseconds. If the server is unreachable or the DNS can't be resolved -1 is returned.
    ''' </summary>
    ''' <param name="ivHost">The host you want to check. Example: example.com</param>
    ''' <param name="ivTimeoutMs">Timeout in ms. 5s are recommended (5000 ms)</param>
    ''' <returns></returns>
    Public Shared Async Function GetServerLatency(ivHost As String, ivTimeoutMs As Integer) As Task(Of Long)
        Try
            ' Prepare
            If String.IsNullOrWhiteSpace(ivHost) Then Throw New ArgumentException("ivHost = Nothing")
            If ivTimeoutMs <= 0 Then ivTimeoutMs = 5000

            ' Latency via ping
            Try
                Using vPingReceiver As New Ping
                    Dim pingInput As String = If(ivHost.Contains("://"), New Uri(ivHost).Host, ivHost)
                    Dim pingResult As PingReply = Await vPingReceiver.SendPingAsync(pingInput, ivTimeoutMs)
                    Select Case pingResult.Status
                        Case IPStatus.Success
                            Return pingResult.RoundtripTime
                        ' A non-success ping status or a ping exception, for example when ICMP
                        ' is blocked, falls through to the TCP check.
                        Case Else ' Try TCP
                    End Select
                End Using
            Catch ex As Exception
            End Try

            ' Latency via TCP
            Try
                ' The stopwatch starts before ConnectAsync, so the measured time includes name
                ' resolution and connection setup.
                Dim sw As Stopwatch = Stopwatch.StartNew()
                Using client As New TcpClient()
                    ' Choose HTTPS or HTTP
                    Dim vHost As String = If(ivHost.Contains("://"), New Uri(ivHost).Host, ivHost)
                    ' Port 443 is chosen only when the text starts with "https". A bare host
                    ' name is probed on port 80.
                    Dim port As Integer = If(ivHost.StartsWith("https"), 443, 80)

                    ' Connect task
                    Dim connectTask As Task = client.ConnectAsync(vHost, port)

                    ' Timeout Task
                    Dim timeoutTask As Task = Task.Delay(ivTimeoutMs)

                    ' Either connect or exceed the timeout first
                    Dim completedTask As Task = Await Task.WhenAny(connectTask, timeoutTask)
                    ' A connect that faults, or one that loses the race to the delay, ends in
                    ' -1.
                    If completedTask Is connectTask AndAlso connectTask.Status = TaskStatus.RanToCompletion Then
                        sw.Stop()
                        Return sw.ElapsedMilliseconds
                    End If
                End Using
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
        ' -1 is the single failure value: an empty host, a DNS failure, a refused connection
        ' or a timeout all return it.
        Return -1
    End Function

End Class
