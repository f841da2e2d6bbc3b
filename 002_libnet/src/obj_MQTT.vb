' Wraps an MQTTnet client so callers connect, publish, subscribe and unsubscribe through
' task-returning methods and learn of outcomes through events rather than exceptions. ConnectAsync
' must run first: it builds the client, wires the received, connected and disconnected handlers,
' and sets the keep-alive flag that ClientDisconnected reads to choose between reconnecting and
' raising Disconnected. Every operation catches its own exceptions, stores the message in
' LastError and raises Error naming the failing task, but only when the message differs from the
' one already stored, so a repeating failure is reported once. A shared helper finds brokers by
' UDP broadcast.
Imports System.Net
Imports System.Net.Sockets
Imports MQTTnet
Imports MQTTnet.Protocol
Imports MQTTnet.Client.Connecting
Imports MQTTnet.Client.Options
Imports MQTTnet.Client.Disconnecting
Imports MQTTnet.Client

Public Class obj_MQTT
    Implements IDisposable

    ''' <summary>
    ''' True only after a successful ConnectAsync; Disconnect, Dispose and a repeated ConnectAsync
    ''' clear it before closing so the disconnected handler does not reconnect.
    ''' </summary>
    Private _KeepAlive As Boolean
    Private _Options As MqttClientOptionsBuilder
    Private _Client As MqttClient
    Private _Factory As MqttFactory = New MqttFactory()
    Private _disposed As Boolean = False
    Private _handle As Microsoft.Win32.SafeHandles.SafeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)

    ''' <summary>
    ''' A blank id is ignored, leaving ConnectAsync to generate a GUID on first connect, which is
    ''' then kept for later connects.
    ''' </summary>
    Public Sub New(Optional ByVal optClientId As String = Nothing)
        If Not String.IsNullOrWhiteSpace(optClientId) Then
            _ClientId = optClientId
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Runs once, as the _disposed flag makes later calls do nothing; clearing the keep-alive flag
    ''' before disconnecting makes ClientDisconnected raise Disconnected instead of reconnecting.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not (_disposed) Then
            If (disposing) Then
                _handle.Dispose()
                ' Closes the connection without starting a reconnect.
                _KeepAlive = False : _Client?.DisconnectAsync()
            End If
            _disposed = True
        End If
    End Sub

    Public ReadOnly Property Server As String
        Get
            Return _Server
        End Get
    End Property
    Private _Server As String

    Public ReadOnly Property Port As Integer
        Get
            Return _Port
        End Get
    End Property
    Private _Port As Integer

    Public ReadOnly Property User As String
        Get
            Return _User
        End Get
    End Property
    Private _User As String

    Public ReadOnly Property Password As String
        Get
            Return _Password
        End Get
    End Property
    Private _Password As String

    Public ReadOnly Property ClientId As String
        Get
            Return _ClientId
        End Get
    End Property
    Private _ClientId As String

    Public ReadOnly Property QOS As MqttQualityOfServiceLevel
        Get
            Return _QOS
        End Get
    End Property
    ''' <summary>
    ''' Defaults to ExactlyOnce and is used for both publishes and subscriptions; no member here
    ''' changes it.
    ''' </summary>
    Private _QOS As MqttQualityOfServiceLevel = MqttQualityOfServiceLevel.ExactlyOnce

    Public ReadOnly Property LastError As String
        Get
            Return _LastError
        End Get
    End Property
    ''' <summary>
    ''' Compared before raising Error, so the same message twice in a row, even from different
    ''' operations, is reported only once.
    ''' </summary>
    Private _LastError As String

    Public Event [Error](ByVal ovMessage As String, ByVal ovTask As eError)
    Public Event Connected()
    Public Event Disconnected()
    Public Event Received(ByVal ovTopic As String, ByVal ovPayload As String)
    ''' <summary>
    ''' Tells Error handlers which operation failed, one value per catching method.
    ''' </summary>
    Public Enum eError
        [Connect]
        [Disconnect]
        [Reconnect]
        [Publish]
        [Subscribe]
        [Unsubscribe]
    End Enum
    Public Function IsConnected() As Boolean
        Return _Client IsNot Nothing AndAlso _Client.IsConnected
    End Function
    ''' <summary>
    ''' Sends one ASCII broadcast to the address in the BroadcastAddress application setting on the
    ''' given port, then collects each reply as text until a receive waits ivTimeout seconds without
    ''' data. A non-positive timeout or port returns an empty list, and any failure returns whatever
    ''' was gathered so far. Example: ivTimeout 3 gives a 3000 ms receive timeout.
    ''' </summary>
    Public Shared Function DiscoverMqttBrokers(ByVal ivTimeout As Integer, ByVal ivPort As Integer) As List(Of String)
        Dim vList = New List(Of String)
        Try
            If ivTimeout > 0 AndAlso ivPort > 0 Then
                Using listener = New UdpClient()
                    listener.EnableBroadcast = True
                    Dim broadcastMessage As Byte() = System.Text.Encoding.ASCII.GetBytes("DISCOVER_MQTT_BROKER")
                    Dim RemoteEP = New IPEndPoint(IPAddress.Parse(My.Settings.BroadcastAddress), ivPort)
                    listener.Send(broadcastMessage, broadcastMessage.Length, RemoteEP)
                    listener.Client.ReceiveTimeout = ivTimeout * 1000
                    Try
                        ' The loop has no exit of its own; the SocketException thrown when a
                        ' receive times out ends it.
                        Do
                            ' Receive replaces RemoteEP with each reply's sender, so replies from
                            ' any host are taken; only the payload text is kept.
                            Dim recv = listener.Receive(RemoteEP)
                            Dim vValue = System.Text.Encoding.ASCII.GetString(recv)
                            vList.Add(vValue)
                        Loop
                    Catch vEx As SocketException

                    End Try
                End Using
            End If
        Catch vEx As Exception
        End Try
        Return vList
    End Function


    Private Sub MessageReceived(ByVal e As MqttApplicationMessageReceivedEventArgs)
        ' A message without payload reaches handlers as an empty string; otherwise the bytes are
        ' decoded as UTF-8.
        RaiseEvent Received(e.ApplicationMessage.Topic, If(e.ApplicationMessage.Payload Is Nothing, "", System.Text.Encoding.UTF8.GetString(e.ApplicationMessage.Payload)))
    End Sub

    Private Sub ClientDisconnected(ByVal e As MqttClientDisconnectedEventArgs)
        ' Only after a successful connect not since ended by Disconnect, Dispose or a new
        ' ConnectAsync does a drop start Reconnect; otherwise Disconnected is raised.
        If _KeepAlive Then
            Reconnect().GetAwaiter()
        Else
            RaiseEvent Disconnected()
        End If
    End Sub

    Private Sub ClientConnected(ByVal e As MqttClientConnectedEventArgs)
        RaiseEvent Connected()
    End Sub

    Public Async Function ConnectAsync(ByVal ivServer As String, ByVal ivPort As Integer, ByVal ivUser As String, ByVal ivPassword As String) As Task
        Try
            _Server = ivServer
            _Port = ivPort
            _User = ivUser
            _Password = ivPassword

            ' A client still connected from an earlier call is closed first, without a reconnect.
            If IsConnected() Then _KeepAlive = False : Await _Client.DisconnectAsync().ConfigureAwait(False)
            ' A fresh client is built on each call and its handlers wired before connecting, so
            ' this connect's own connected callback reaches ClientConnected.
            _Client = _Factory.CreateMqttClient()
            _Client.UseApplicationMessageReceivedHandler(AddressOf MessageReceived)
            _Client.UseDisconnectedHandler(AddressOf ClientDisconnected)
            _Client.UseConnectedHandler(AddressOf ClientConnected)

            _Options = New MqttClientOptionsBuilder()
            ' The generated id is stored, so later ConnectAsync calls reuse it.
            If String.IsNullOrWhiteSpace(_ClientId) Then _ClientId = Guid.NewGuid.ToString()
            _Options.WithClientId(_ClientId).WithTcpServer(_Server, _Port)
            ' Credentials are sent only when a user name is given; a password alone is not used.
            If Not String.IsNullOrWhiteSpace(_User) Then _Options.WithCredentials(_User, _Password)
            Await _Client.ConnectAsync(_Options.Build()).ConfigureAwait(False)
            ' Set only once the connect has succeeded, so a later drop then triggers a reconnect.
            _KeepAlive = True
        Catch ex As Exception
            If Not _LastError = ex.Message Then
                _LastError = ex.Message
                RaiseEvent [Error](ex.Message, eError.Connect)
            End If
        End Try
    End Function

    Public Async Function Disconnect() As Task
        Try
            _KeepAlive = False
            ' Because _KeepAlive is cleared first, the resulting disconnected callback raises
            ' Disconnected rather than reconnecting.
            Await _Client.DisconnectAsync().ConfigureAwait(False)
        Catch ex As Exception
            If Not _LastError = ex.Message Then
                _LastError = ex.Message
                RaiseEvent [Error](ex.Message, eError.Disconnect)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reconnects with the client's existing options; ClientDisconnected calls it after an
    ''' unexpected drop, and failures are reported as Reconnect errors.
    ''' </summary>
    Public Async Function Reconnect() As Task
        Try
            Await _Client.ReconnectAsync().ConfigureAwait(False)
        Catch ex As Exception
            If Not _LastError = ex.Message Then
                _LastError = ex.Message
                RaiseEvent [Error](ex.Message, eError.Reconnect)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the QOS level; if ConnectAsync has not yet created a client, the call fails and is
    ''' reported as a Publish error.
    ''' </summary>
    Public Async Function Publish(ByVal ivTopic As String, ByVal ivPayload As String) As Task
        Try
            Await _Client.PublishAsync(ivTopic, ivPayload, _QOS).ConfigureAwait(False)
        Catch ex As Exception
            If Not _LastError = ex.Message Then
                _LastError = ex.Message
                RaiseEvent [Error](ex.Message, eError.Publish)
            End If
        End Try
    End Function

    Public Async Function Subscribe(ByVal ivTopic As String) As Task
        Try
            Await _Client.SubscribeAsync(ivTopic, _QOS).ConfigureAwait(False)
        Catch ex As Exception
            If Not _LastError = ex.Message Then
                _LastError = ex.Message
                RaiseEvent [Error](ex.Message, eError.Subscribe)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Takes several topics in one call, unlike Subscribe, which takes one.
    ''' </summary>
    Public Async Function Unsubscribe(ByVal ivTopics() As String) As Task
        Try
            Await _Client.UnsubscribeAsync(ivTopics).ConfigureAwait(False)
        Catch ex As Exception
            If Not _LastError = ex.Message Then
                _LastError = ex.Message
                RaiseEvent [Error](ex.Message, eError.Unsubscribe)
            End If
        End Try
    End Function
End Class
