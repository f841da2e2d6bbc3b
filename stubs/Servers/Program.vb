' Stands in for: nothing outside by itself; this is the start of the stand-in program for the
' outside servers lib.net (002_libnet) talks to, all on 127.0.0.1 only. It reads the arguments,
' starts the HTTP server (HttpServer.vb), the NTP server (NtpServer.vb) and, if asked, a bare TCP
' listener for the internet probe, prints one "ready" line and runs until killed or stdin closes.
'
'   mono Servers.exe [--port 8181] [--root <folder>] [--ntp-port 8123] [--probe-port 0] [--no-stdin]

Module Program

    Private Declare Function readlink Lib "libc" (path As String, buf As Byte(), size As IntPtr) As IntPtr

    Function Main(args As String()) As Integer
        Dim port As Integer = 8181, ntpPort As Integer = 8123, probePort As Integer = 0
        Dim root As String = Directory.GetCurrentDirectory()
        Dim watchStdin As Boolean = True
        Try
            Dim i As Integer = 0
            While i < args.Length
                Select Case args(i).ToLowerInvariant()
                    Case "--port" : i += 1 : port = Integer.Parse(args(i))
                    Case "--root" : i += 1 : root = args(i)
                    Case "--ntp-port" : i += 1 : ntpPort = Integer.Parse(args(i))
                    Case "--probe-port" : i += 1 : probePort = Integer.Parse(args(i))
                    Case "--no-stdin" : watchStdin = False
                    Case Else : Throw New ArgumentException("unknown argument " & args(i))
                End Select
                i += 1
            End While
        Catch ex As Exception
            Console.Error.WriteLine("error: " & ex.Message)
            Console.Error.WriteLine("usage: Servers.exe [--port 8181] [--root <folder>] [--ntp-port 8123] [--probe-port 0] [--no-stdin]")
            Return 2
        End Try
        root = Path.GetFullPath(root)
        If Not Directory.Exists(root) Then
            Console.Error.WriteLine("error: root folder not found: " & root)
            Return 2
        End If

        Try
            Dim http As New HttpServer(port, root)
            http.Start()
            Dim ntp As New NtpServer(ntpPort)
            ntp.Start()
            If probePort > 0 Then StartProbe(probePort)
        Catch ex As Exception
            Console.Error.WriteLine("error: " & ex.Message)
            Return 1
        End Try

        ' stdin from /dev/null (a shell's "&") reads end-of-file at once: do not treat that as "closed".
        If watchStdin AndAlso StdinIsDevNull() Then watchStdin = False
        Console.WriteLine($"ready http://127.0.0.1:{port}/ ntp udp 127.0.0.1:{ntpPort}" &
                          If(probePort > 0, $" probe tcp 127.0.0.1:{probePort}", "") & $" root {root}")
        Console.Out.Flush()

        If watchStdin Then
            While Console.In.ReadLine() IsNot Nothing
            End While
            Console.WriteLine("stdin closed, stopping")
            Return 0
        End If
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    ' lib_Remote.GetServerLatency falls back to a TCP connect on port 80 (443 for "https...")
    ' when the ping fails: accept and close, nothing more.
    Private Sub StartProbe(port As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Thread(Sub()
                                While True
                                    Try
                                        listener.AcceptTcpClient().Close()
                                    Catch
                                    End Try
                                End While
                            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Function StdinIsDevNull() As Boolean
        Try
            Dim buf(255) As Byte
            Dim n As Integer = readlink("/proc/self/fd/0", buf, New IntPtr(buf.Length)).ToInt32()
            Return n > 0 AndAlso Encoding.UTF8.GetString(buf, 0, n) = "/dev/null"
        Catch
            Return False
        End Try
    End Function

    ' One line per request on stdout, so a caller can see what the library sent.
    Private ReadOnly _LogLock As New Object
    Sub Log(text As String)
        SyncLock _LogLock
            Console.WriteLine($"{Date.Now:HH:mm:ss} {text}")
            Console.Out.Flush()
        End SyncLock
    End Sub

End Module

