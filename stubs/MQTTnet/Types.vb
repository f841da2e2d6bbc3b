' Stand-in for the MQTTnet 3 client API (named in the project README): the options, messages, event arguments and
' results that obj_MQTT uses, with the MQTTnet 3 names and namespaces.

Namespace MQTTnet.Protocol
    ''' <summary>
    ''' Holds the MQTT client's options, messages, event arguments and results as plain data;
    ''' CreateMqttClient returns a Client.MqttClient, and MqttClientOptionsBuilder fills one options
    ''' object that Build returns. Unlike MQTTnet 3, the options keep server, port and credentials
    ''' as flat properties, where MQTTnet 3 keeps them in separate channel and credential objects.
    ''' </summary>
    Public Enum MqttQualityOfServiceLevel
        AtMostOnce = 0
        AtLeastOnce = 1
        ExactlyOnce = 2
    End Enum
End Namespace

Namespace MQTTnet
    Public Class MqttFactory
        Public Function CreateMqttClient() As Client.IMqttClient
            Return New Client.MqttClient()
        End Function
    End Class

    Public Class MqttApplicationMessage
        Public Property Topic As String
        Public Property Payload As Byte()
        Public Property QualityOfServiceLevel As Protocol.MqttQualityOfServiceLevel
        Public Property Retain As Boolean
    End Class

    Public Class MqttApplicationMessageReceivedEventArgs
        Public Sub New(clientId As String, applicationMessage As MqttApplicationMessage)
            Me.ClientId = clientId
            Me.ApplicationMessage = applicationMessage
        End Sub
        Public ReadOnly Property ClientId As String
        Public ReadOnly Property ApplicationMessage As MqttApplicationMessage
    End Class
End Namespace

Namespace MQTTnet.Client.Options
    Public Interface IMqttClientOptions
        ReadOnly Property ClientId As String
        ReadOnly Property Server As String
        ReadOnly Property Port As Integer
        ReadOnly Property UserName As String
        ReadOnly Property Password As String
        ReadOnly Property CleanSession As Boolean
        ReadOnly Property KeepAlivePeriod As TimeSpan
        ReadOnly Property CommunicationTimeout As TimeSpan
    End Interface

    Public Class MqttClientOptions
        Implements IMqttClientOptions
        Public Property ClientId As String = Guid.NewGuid().ToString("N") Implements IMqttClientOptions.ClientId
        Public Property Server As String Implements IMqttClientOptions.Server
        Public Property Port As Integer = 1883 Implements IMqttClientOptions.Port
        Public Property UserName As String Implements IMqttClientOptions.UserName
        Public Property Password As String Implements IMqttClientOptions.Password
        Public Property CleanSession As Boolean = True Implements IMqttClientOptions.CleanSession
        Public Property KeepAlivePeriod As TimeSpan = TimeSpan.FromSeconds(15) Implements IMqttClientOptions.KeepAlivePeriod
        Public Property CommunicationTimeout As TimeSpan = TimeSpan.FromSeconds(10) Implements IMqttClientOptions.CommunicationTimeout
    End Class

    Public Class MqttClientOptionsBuilder
        Private ReadOnly _options As New MqttClientOptions()

        Public Function WithClientId(value As String) As MqttClientOptionsBuilder
            _options.ClientId = value
            Return Me
        End Function

        ''' <summary>A missing port means 1883, the MQTT port.</summary>
        Public Function WithTcpServer(server As String, Optional port As Integer? = Nothing) As MqttClientOptionsBuilder
            _options.Server = server
            _options.Port = If(port, 1883)
            Return Me
        End Function

        Public Function WithCredentials(username As String, Optional password As String = Nothing) As MqttClientOptionsBuilder
            _options.UserName = username
            _options.Password = password
            Return Me
        End Function

        Public Function Build() As IMqttClientOptions
            If String.IsNullOrEmpty(_options.Server) Then Throw New InvalidOperationException("A TCP server must be set (WithTcpServer).")
            Return _options
        End Function
    End Class
End Namespace

Namespace MQTTnet.Client.Connecting
    ''' <summary>The CONNACK return codes of MQTT 3.1.1 (section 3.2.2.3).</summary>
    Public Enum MqttClientConnectResultCode
        ''' <summary>
        ''' Only Success has the same value as in MQTTnet 3, whose enum uses the MQTT 5 reason
        ''' codes, from 128 up, for failures.
        ''' </summary>
        Success = 0
        UnsupportedProtocolVersion = 1
        ClientIdentifierNotValid = 2
        ServerUnavailable = 3
        BadUserNameOrPassword = 4
        NotAuthorized = 5
    End Enum

    Public Class MqttClientAuthenticateResult
        Public Property ResultCode As MqttClientConnectResultCode
        Public Property IsSessionPresent As Boolean
    End Class

    Public Class MqttClientConnectedEventArgs
        Public Sub New(authenticateResult As MqttClientAuthenticateResult)
            Me.AuthenticateResult = authenticateResult
        End Sub
        Public ReadOnly Property AuthenticateResult As MqttClientAuthenticateResult
    End Class

    Public Class MqttConnectingFailedException
        Inherits Exception
        Public Sub New(resultCode As MqttClientConnectResultCode)
            MyBase.New("Connecting with MQTT server failed (" & resultCode.ToString() & ").")
            Me.ResultCode = resultCode
        End Sub
        Public ReadOnly Property ResultCode As MqttClientConnectResultCode
    End Class
End Namespace

Namespace MQTTnet.Client.Disconnecting
    Public Class MqttClientDisconnectedEventArgs
        Public Sub New(clientWasConnected As Boolean, exception As Exception)
            Me.ClientWasConnected = clientWasConnected
            Me.Exception = exception
        End Sub
        Public ReadOnly Property ClientWasConnected As Boolean
        ''' <summary>Nothing when the client itself disconnected.</summary>
        Public ReadOnly Property Exception As Exception
    End Class
End Namespace

Namespace MQTTnet.Client.Publishing
    Public Class MqttClientPublishResult
        ''' <summary>Nothing for QoS 0, which has no packet identifier.</summary>
        Public Property PacketIdentifier As UShort?
    End Class
End Namespace

Namespace MQTTnet.Client.Subscribing
    ''' <summary>
    ''' Holds a single code here, where MQTTnet 3 returns one result item with its own code for each
    ''' topic filter.
    ''' </summary>
    Public Class MqttClientSubscribeResult
        ''' <summary>The SUBACK return code: the granted QoS 0, 1 or 2, or &amp;H80 for a refusal.</summary>
        Public Property ResultCode As Byte
    End Class
End Namespace

Namespace MQTTnet.Client.Unsubscribing
    Public Class MqttClientUnsubscribeResult
        Public Property TopicFilters As String()
    End Class
End Namespace
