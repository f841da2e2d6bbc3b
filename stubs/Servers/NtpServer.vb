' Stands in for: the NTP pools lib_Remote.GetNtpTime asks (pool.ntp.org, time.google.com,
' time.windows.com, UDP port 123). It sends 48 bytes (first byte &H1B) and reads the transmit
' timestamp of the reply: seconds since 1900-01-01 UTC at offset 40 and the fraction at 44, both
' big-endian. This server answers each request of 48 bytes or more on 127.0.0.1:<ntp-port> with
' the current UTC time as a version 3 (the client's version) server reply (mode 4, stratum 1).

Public Class NtpServer

    Private ReadOnly _Client As UdpClient
    Private ReadOnly _Port As Integer
    Private Shared ReadOnly Epoch As New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    Public Sub New(port As Integer)
        _Port = port
        _Client = New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
    End Sub

    Public Sub Start()
        Dim t As New Thread(AddressOf Loop_)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Loop_()
        While True
            Try
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim request As Byte() = _Client.Receive(from)
                Dim received As Date = Date.UtcNow
                If request.Length < 48 Then Continue While
                Dim reply(47) As Byte
                Dim version As Integer = (request(0) >> 3) And 7
                If version = 0 Then version = 3
                reply(0) = CByte((version << 3) Or 4)   ' LI 0, VN as asked, mode 4 (server)
                reply(1) = 1                             ' stratum 1
                reply(2) = request(2)                    ' poll
                reply(3) = &HEC                          ' precision about 2^-20 s
                Encoding.ASCII.GetBytes("LOCL").CopyTo(reply, 12)  ' reference id
                WriteStamp(reply, 16, received)          ' reference
                Array.Copy(request, 40, reply, 24, 8)    ' originate = the client's transmit
                WriteStamp(reply, 32, received)          ' receive
                Dim sent As Date = Date.UtcNow
                WriteStamp(reply, 40, sent)              ' transmit (what GetNtpTime reads)
                _Client.Send(reply, reply.Length, from)
                Log($"ntp {from} -> {sent:yyyy-MM-ddTHH:mm:ss.fffZ}")
            Catch ex As ObjectDisposedException
                Exit While
            Catch ex As ThreadAbortException
                Exit While
            Catch ex As Exception
                Log("ntp: " & ex.Message)
            End Try
        End While
    End Sub

    Private Shared Sub WriteStamp(buf As Byte(), offset As Integer, time As Date)
        Dim ticks As Long = (time - Epoch).Ticks
        Dim seconds As ULong = CULng(ticks \ TimeSpan.TicksPerSecond)
        Dim fraction As ULong = CULng((ticks Mod TimeSpan.TicksPerSecond) * 4294967296L \ TimeSpan.TicksPerSecond)
        For i As Integer = 0 To 3
            buf(offset + i) = CByte((seconds >> (24 - 8 * i)) And &HFFUL)
            buf(offset + 4 + i) = CByte((fraction >> (24 - 8 * i)) And &HFFUL)
        Next
    End Sub

End Class

