' Stand-in for the MQTTnet 3 client API (named in the project README): IMqttClient and MqttClient, a real MQTT 3.1.1
' client over TCP written from the OASIS MQTT 3.1.1 specification. MQTTnet 3 offers the Use...Handler,
' DisconnectAsync(), ReconnectAsync(), PublishAsync(topic, payload, qos), SubscribeAsync(topic, qos) and
' UnsubscribeAsync(topics) forms as extension methods; here they are members of the client.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports MQTTnet.Client.Connecting
Imports MQTTnet.Client.Disconnecting
Imports MQTTnet.Client.Options
Imports MQTTnet.Client.Publishing
Imports MQTTnet.Client.Subscribing
Imports MQTTnet.Client.Unsubscribing
Imports MQTTnet.Protocol

Namespace MQTTnet.Client
    Public Interface IMqttClient
        ReadOnly Property IsConnected As Boolean
        ReadOnly Property Options As IMqttClientOptions
        Function UseApplicationMessageReceivedHandler(handler As Action(Of MqttApplicationMessageReceivedEventArgs)) As IMqttClient
        Function UseConnectedHandler(handler As Action(Of MqttClientConnectedEventArgs)) As IMqttClient
        Function UseDisconnectedHandler(handler As Action(Of MqttClientDisconnectedEventArgs)) As IMqttClient
        Function ConnectAsync(options As IMqttClientOptions) As Task(Of MqttClientAuthenticateResult)
        Function ReconnectAsync() As Task(Of MqttClientAuthenticateResult)
        Function DisconnectAsync() As Task
        Function PublishAsync(topic As String, payload As String, qos As MqttQualityOfServiceLevel) As Task(Of MqttClientPublishResult)
        Function SubscribeAsync(topic As String, qos As MqttQualityOfServiceLevel) As Task(Of MqttClientSubscribeResult)
        Function UnsubscribeAsync(ParamArray topicFilters As String()) As Task(Of MqttClientUnsubscribeResult)
    End Interface

    Public Class MqttClient
        Implements IMqttClient

        ' Control packet types (MQTT 3.1.1 section 2.2.1).
        Private Const CONNACK As Integer = 2, PUBLISH As Integer = 3, PUBACK As Integer = 4, PUBREC As Integer = 5,
            PUBREL As Integer = 6, PUBCOMP As Integer = 7, SUBACK As Integer = 9, UNSUBACK As Integer = 11, PINGRESP As Integer = 13

        ''' <summary>One network connection: its loops stop and its waits fail once it is closed.</summary>
        Private NotInheritable Class Session
            Public Tcp As TcpClient
            Public Stream As NetworkStream
            Public ReadOnly Cts As New CancellationTokenSource()
            Public ReadOnly WriteLock As New SemaphoreSlim(1, 1)
            Public LastSent As DateTime = DateTime.UtcNow
            Public LastReceived As DateTime = DateTime.UtcNow
            Public Closed As Integer
        End Class

        Private Structure Incoming
            Public Type As Integer
            Public Flags As Integer
            Public Body As Byte()
        End Structure

        Private _session As Session
        Private _packetId As Integer
        Private ReadOnly _pending As New Dictionary(Of Integer, TaskCompletionSource(Of Byte()))
        Private ReadOnly _inboundQos2 As New HashSet(Of Integer)
        Private _onMessage As Action(Of MqttApplicationMessageReceivedEventArgs)
        Private _onConnected As Action(Of MqttClientConnectedEventArgs)
        Private _onDisconnected As Action(Of MqttClientDisconnectedEventArgs)

        Public ReadOnly Property Options As IMqttClientOptions Implements IMqttClient.Options

        Public ReadOnly Property IsConnected As Boolean Implements IMqttClient.IsConnected
            Get
                Dim s = _session
                Return s IsNot Nothing AndAlso s.Closed = 0
            End Get
        End Property

        Public Function UseApplicationMessageReceivedHandler(handler As Action(Of MqttApplicationMessageReceivedEventArgs)) As IMqttClient Implements IMqttClient.UseApplicationMessageReceivedHandler
            _onMessage = handler
            Return Me
        End Function

        Public Function UseConnectedHandler(handler As Action(Of MqttClientConnectedEventArgs)) As IMqttClient Implements IMqttClient.UseConnectedHandler
            _onConnected = handler
            Return Me
        End Function

        ''' <summary>As in MQTTnet 3, the handler also runs after a failed connect (ClientWasConnected False).</summary>
        Public Function UseDisconnectedHandler(handler As Action(Of MqttClientDisconnectedEventArgs)) As IMqttClient Implements IMqttClient.UseDisconnectedHandler
            _onDisconnected = handler
            Return Me
        End Function

        ''' <summary>CONNECT, then waits for CONNACK; throws MqttConnectingFailedException when the server refuses.</summary>
        Public Async Function ConnectAsync(options As IMqttClientOptions) As Task(Of MqttClientAuthenticateResult) Implements IMqttClient.ConnectAsync
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            If IsConnected Then Throw New InvalidOperationException("It is not allowed to connect with a server after the connection is established.")
            _Options = options
            Dim s As New Session()
            Dim result As MqttClientAuthenticateResult
            Try
                ' No TLS or WebSocket connection is ever opened in this stub, only a plain socket
                ' to Server and Port; MQTTnet can also connect over TLS or WebSocket, chosen by
                ' its channel options.
                s.Tcp = Await OpenAsync(options)
                s.Stream = s.Tcp.GetStream()
                Dim flags = If(options.CleanSession, 2, 0)
                Dim payload As New List(Of Byte()) From {Str(options.ClientId)}
                If options.UserName IsNot Nothing Then
                    flags = flags Or &H80
                    payload.Add(Str(options.UserName))
                    If options.Password IsNot Nothing Then
                        flags = flags Or &H40
                        payload.Add(Str(options.Password))
                    End If
                End If
                ' The CONNECT written here always carries protocol level 4 (MQTT 3.1.1) and never
                ' a will message; MQTTnet can also speak MQTT 3.1.0 and 5.0 and can send a will
                ' message when the options set one.
                payload.InsertRange(0, {Str("MQTT"), New Byte() {4, CByte(flags)}, U16(CInt(options.KeepAlivePeriod.TotalSeconds))})
                Await SendAsync(s, Packet(&H10, payload.ToArray()))
                Dim reading = ReadPacketAsync(s.Stream)
                If Await Task.WhenAny(reading, Task.Delay(options.CommunicationTimeout)) IsNot reading Then
                    Throw New TimeoutException("The MQTT server did not answer CONNECT in time.")
                End If
                Dim answer = Await reading
                If answer.Type <> CONNACK OrElse answer.Body.Length <> 2 Then Throw New IOException("The MQTT server did not answer CONNECT with CONNACK.")
                result = New MqttClientAuthenticateResult With {.IsSessionPresent = (answer.Body(0) And 1) = 1, .ResultCode = answer.Body(1)}
                If result.ResultCode <> MqttClientConnectResultCode.Success Then Throw New MqttConnectingFailedException(result.ResultCode)
            Catch ex As Exception
                s.Closed = 1
                Close(s, ex)
                Raise(_onDisconnected, New MqttClientDisconnectedEventArgs(False, ex))
                Throw
            End Try
            SyncLock _pending
                If options.CleanSession Then _inboundQos2.Clear()
            End SyncLock
            _session = s
            Dim receiving = Task.Run(Function() ReceiveLoopAsync(s))
            Dim pinging = Task.Run(Function() KeepAliveLoopAsync(s))
            Raise(_onConnected, New MqttClientConnectedEventArgs(result))
            Return result
        End Function

        ''' <summary>Connects again with the options of the last ConnectAsync.</summary>
        Public Async Function ReconnectAsync() As Task(Of MqttClientAuthenticateResult) Implements IMqttClient.ReconnectAsync
            If _Options Is Nothing Then Throw New InvalidOperationException("The client must be connected once before it can reconnect.")
            Return Await ConnectAsync(_Options)
        End Function

        ''' <summary>Sends DISCONNECT and closes the connection; does nothing when not connected.</summary>
        Public Async Function DisconnectAsync() As Task Implements IMqttClient.DisconnectAsync
            Dim s = _session
            If s Is Nothing OrElse Interlocked.Exchange(s.Closed, 1) = 1 Then Return
            Try
                Await SendAsync(s, New Byte() {&HE0, 0})
            Catch ex As Exception
                ' The connection is closed below either way.
            End Try
            Close(s, Nothing)
            Raise(_onDisconnected, New MqttClientDisconnectedEventArgs(True, Nothing))
        End Function

        ''' <summary>Publishes the UTF-8 payload; QoS 1 waits for PUBACK, QoS 2 for PUBREC then (after PUBREL) PUBCOMP.</summary>
        Public Async Function PublishAsync(topic As String, payload As String, qos As MqttQualityOfServiceLevel) As Task(Of MqttClientPublishResult) Implements IMqttClient.PublishAsync
            If String.IsNullOrEmpty(topic) OrElse topic.IndexOfAny({"+"c, "#"c}) >= 0 Then Throw New ArgumentException("A topic to publish to must not be empty nor hold a wildcard.", NameOf(topic))
            If qos < MqttQualityOfServiceLevel.AtMostOnce OrElse qos > MqttQualityOfServiceLevel.ExactlyOnce Then Throw New ArgumentOutOfRangeException(NameOf(qos))
            Dim s = Current()
            Dim data = If(payload Is Nothing, New Byte() {}, Encoding.UTF8.GetBytes(payload))
            Dim header = &H30 Or (CInt(qos) << 1)
            If qos = MqttQualityOfServiceLevel.AtMostOnce Then
                Await SendAsync(s, Packet(header, Str(topic), data))
                Return New MqttClientPublishResult()
            End If
            Dim id = NextId()
            Await ExchangeAsync(s, Packet(header, Str(topic), U16(id), data), If(qos = MqttQualityOfServiceLevel.AtLeastOnce, PUBACK, PUBREC), id)
            If qos = MqttQualityOfServiceLevel.ExactlyOnce Then Await ExchangeAsync(s, Packet(&H62, U16(id)), PUBCOMP, id)
            Return New MqttClientPublishResult With {.PacketIdentifier = CUShort(id)}
        End Function

        ''' <summary>Subscribes to one topic filter and returns the server's SUBACK return code.</summary>
        Public Async Function SubscribeAsync(topic As String, qos As MqttQualityOfServiceLevel) As Task(Of MqttClientSubscribeResult) Implements IMqttClient.SubscribeAsync
            If String.IsNullOrEmpty(topic) Then Throw New ArgumentException("The topic filter must not be empty.", NameOf(topic))
            Dim s = Current()
            Dim id = NextId()
            Dim granted = Await ExchangeAsync(s, Packet(&H82, U16(id), Str(topic), New Byte() {CByte(qos)}), SUBACK, id)
            Return New MqttClientSubscribeResult With {.ResultCode = granted(2)}
        End Function

        Public Async Function UnsubscribeAsync(ParamArray topicFilters As String()) As Task(Of MqttClientUnsubscribeResult) Implements IMqttClient.UnsubscribeAsync
            If topicFilters Is Nothing OrElse topicFilters.Length = 0 Then Throw New ArgumentException("At least one topic filter must be given.", NameOf(topicFilters))
            Dim s = Current()
            Dim id = NextId()
            Dim parts = {U16(id)}.Concat(topicFilters.Select(AddressOf Str)).ToArray()
            Await ExchangeAsync(s, Packet(&HA2, parts), UNSUBACK, id)
            Return New MqttClientUnsubscribeResult With {.TopicFilters = topicFilters}
        End Function

        Private Function Current() As Session
            Dim s = _session
            If s Is Nothing OrElse s.Closed <> 0 Then Throw New InvalidOperationException("The client is not connected.")
            Return s
        End Function

        Private Function NextId() As Integer
            SyncLock _pending
                _packetId = _packetId Mod 65535 + 1
                Return _packetId
            End SyncLock
        End Function

        Private Shared Async Function OpenAsync(o As IMqttClientOptions) As Task(Of TcpClient)
            Dim last As Exception = Nothing
            For Each address In Await Dns.GetHostAddressesAsync(o.Server)
                Dim tcp As New TcpClient(address.AddressFamily)
                Try
                    Dim connecting = tcp.ConnectAsync(address, o.Port)
                    If Await Task.WhenAny(connecting, Task.Delay(o.CommunicationTimeout)) IsNot connecting Then
                        Throw New TimeoutException("Connecting to " & o.Server & ":" & o.Port & " timed out.")
                    End If
                    Await connecting
                    tcp.NoDelay = True
                    Return tcp
                Catch ex As Exception
                    tcp.Close()
                    last = ex
                End Try
            Next
            Throw If(last, New IOException("No address found for " & o.Server & "."))
        End Function

        ''' <summary>Sends a packet and waits (CommunicationTimeout at most) for the answer of the given type and packet id.</summary>
        Private Async Function ExchangeAsync(s As Session, packet As Byte(), answer As Integer, id As Integer) As Task(Of Byte())
            Dim key = (answer << 16) Or id
            Dim waiting As New TaskCompletionSource(Of Byte())(TaskCreationOptions.RunContinuationsAsynchronously)
            SyncLock _pending
                _pending(key) = waiting
            End SyncLock
            Try
                Await SendAsync(s, packet)
                If Await Task.WhenAny(waiting.Task, Task.Delay(_Options.CommunicationTimeout)) IsNot waiting.Task Then
                    Throw New TimeoutException("The MQTT server did not answer in time.")
                End If
                Return Await waiting.Task
            Finally
                SyncLock _pending
                    _pending.Remove(key)
                End SyncLock
            End Try
        End Function

        Private Shared Async Function SendAsync(s As Session, packet As Byte()) As Task
            Await s.WriteLock.WaitAsync()
            Try
                Await s.Stream.WriteAsync(packet, 0, packet.Length)
                s.LastSent = DateTime.UtcNow
            Finally
                s.WriteLock.Release()
            End Try
        End Function

        Private Async Function ReceiveLoopAsync(s As Session) As Task
            Try
                Do
                    Dim p = Await ReadPacketAsync(s.Stream)
                    s.LastReceived = DateTime.UtcNow
                    Select Case p.Type
                        Case PUBLISH
                            Await ReceivePublishAsync(s, p)
                        Case PUBACK, PUBREC, PUBCOMP, SUBACK, UNSUBACK
                            Dim waiting As TaskCompletionSource(Of Byte()) = Nothing
                            SyncLock _pending
                                _pending.TryGetValue((p.Type << 16) Or PacketId(p.Body, 0), waiting)
                            End SyncLock
                            If waiting IsNot Nothing Then waiting.TrySetResult(p.Body)
                        Case PUBREL
                            Dim id = PacketId(p.Body, 0)
                            SyncLock _pending
                                _inboundQos2.Remove(id)
                            End SyncLock
                            Await SendAsync(s, Packet(&H70, U16(id)))
                        Case PINGRESP
                        Case Else
                            Throw New IOException("The MQTT server sent an unexpected packet of type " & p.Type & ".")
                    End Select
                Loop
            Catch ex As Exception
                Drop(s, ex)
            End Try
        End Function

        ''' <summary>Hands the message on once; QoS 1 answers PUBACK, QoS 2 PUBREC (a repeated id is not handed on again before PUBREL).</summary>
        Private Async Function ReceivePublishAsync(s As Session, p As Incoming) As Task
            Dim qos = (p.Flags >> 1) And 3
            Dim topicLength = PacketId(p.Body, 0)
            Dim offset = 2 + topicLength
            Dim id = 0
            If qos > 0 Then
                id = PacketId(p.Body, offset)
                offset += 2
            End If
            Dim message As New MqttApplicationMessage With {
                .Topic = Encoding.UTF8.GetString(p.Body, 2, topicLength),
                .Payload = p.Body.Skip(offset).ToArray(),
                .QualityOfServiceLevel = CType(qos, MqttQualityOfServiceLevel),
                .Retain = (p.Flags And 1) = 1}
            Dim isNew = True
            If qos = 2 Then
                SyncLock _pending
                    isNew = _inboundQos2.Add(id)
                End SyncLock
            End If
            If isNew Then Raise(_onMessage, New MqttApplicationMessageReceivedEventArgs(_Options.ClientId, message))
            If qos = 1 Then Await SendAsync(s, Packet(&H40, U16(id)))
            If qos = 2 Then Await SendAsync(s, Packet(&H50, U16(id)))
        End Function

        ''' <summary>Sends PINGREQ after half the keep-alive period without sending; drops the connection when the server
        ''' has sent nothing for the keep-alive period plus the communication timeout.</summary>
        Private Async Function KeepAliveLoopAsync(s As Session) As Task
            Dim period = _Options.KeepAlivePeriod
            If period <= TimeSpan.Zero Then Return
            Try
                Do
                    Await Task.Delay(TimeSpan.FromMilliseconds(Math.Max(100, period.TotalMilliseconds / 4)), s.Cts.Token)
                    If DateTime.UtcNow - s.LastReceived > period + _Options.CommunicationTimeout Then
                        Throw New TimeoutException("The MQTT server stopped answering PINGREQ.")
                    End If
                    If DateTime.UtcNow - s.LastSent >= TimeSpan.FromTicks(period.Ticks \ 2) Then Await SendAsync(s, New Byte() {&HC0, 0})
                Loop
            Catch ex As OperationCanceledException
            Catch ex As Exception
                Drop(s, ex)
            End Try
        End Function

        ''' <summary>A lost connection: closes it once and runs the disconnected handler.</summary>
        Private Sub Drop(s As Session, ex As Exception)
            If Interlocked.Exchange(s.Closed, 1) = 1 Then Return
            Close(s, ex)
            Raise(_onDisconnected, New MqttClientDisconnectedEventArgs(True, ex))
        End Sub

        Private Sub Close(s As Session, ex As Exception)
            s.Cts.Cancel()
            If s.Tcp IsNot Nothing Then s.Tcp.Close()
            Dim waiting As TaskCompletionSource(Of Byte())()
            SyncLock _pending
                waiting = _pending.Values.ToArray()
            End SyncLock
            For Each w In waiting
                w.TrySetException(New IOException("The MQTT connection was closed.", ex))
            Next
        End Sub

        Private Shared Sub Raise(Of T)(handler As Action(Of T), e As T)
            If handler Is Nothing Then Return
            Try
                handler(e)
            Catch
                ' As in MQTTnet, a failing handler does not stop the client.
            End Try
        End Sub

        Private Shared Async Function ReadPacketAsync(stream As Stream) As Task(Of Incoming)
            Dim head = (Await ReadExactAsync(stream, 1))(0)
            Dim length = 0, multiplier = 1
            Do
                Dim digit = (Await ReadExactAsync(stream, 1))(0)
                length += (digit And 127) * multiplier
                If (digit And 128) = 0 Then Exit Do
                multiplier *= 128
                If multiplier > 128 * 128 * 128 Then Throw New IOException("Malformed remaining length.")
            Loop
            Return New Incoming With {.Type = head >> 4, .Flags = head And 15, .Body = Await ReadExactAsync(stream, length)}
        End Function

        Private Shared Async Function ReadExactAsync(stream As Stream, count As Integer) As Task(Of Byte())
            Dim buffer(count - 1) As Byte
            Dim done = 0
            While done < count
                Dim n = Await stream.ReadAsync(buffer, done, count - done)
                If n = 0 Then Throw New EndOfStreamException("The MQTT server closed the connection.")
                done += n
            End While
            Return buffer
        End Function

        ''' <summary>Fixed header (type and flags, remaining length as 7-bit groups), then the parts.</summary>
        Private Shared Function Packet(header As Integer, ParamArray parts As Byte()()) As Byte()
            Dim length = parts.Sum(Function(part) part.Length)
            Dim ms As New MemoryStream()
            ms.WriteByte(CByte(header))
            Do
                Dim digit = length Mod 128
                length \= 128
                ms.WriteByte(CByte(If(length > 0, digit Or 128, digit)))
            Loop While length > 0
            For Each part In parts
                ms.Write(part, 0, part.Length)
            Next
            Return ms.ToArray()
        End Function

        ''' <summary>A UTF-8 string with its two-byte length.</summary>
        Private Shared Function Str(value As String) As Byte()
            Dim bytes = Encoding.UTF8.GetBytes(If(value, ""))
            If bytes.Length > 65535 Then Throw New ArgumentException("An MQTT string holds 65535 bytes at most.")
            Return U16(bytes.Length).Concat(bytes).ToArray()
        End Function

        Private Shared Function U16(value As Integer) As Byte()
            Return New Byte() {CByte(value >> 8), CByte(value And 255)}
        End Function

        Private Shared Function PacketId(body As Byte(), offset As Integer) As Integer
            Return (CInt(body(offset)) << 8) Or body(offset + 1)
        End Function
    End Class
End Namespace
