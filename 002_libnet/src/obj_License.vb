' Validates a license for the running application against an encrypted license file in the app
' data folder, and falls back to a server download when that file is missing or outdated.
' UpdateState drives the check: it reads and decrypts the local file, parses it, runs
' ValidateProperties and then ValidateDateProperties, and on failure calls DownloadLicense, which
' writes a fresh local file before the loop retries. The outcome is published through UserAction,
' ValidationState and UserInfo, which callers read after the asynchronous run ends. A timer
' created in ToDefault re-downloads the license once the last sync is at least 24 hours old. Every
' step appends timestamped lines to one event log guarded by _logLock, which Command can return or
' clear.
Imports System.Runtime.CompilerServices
Imports System.IO

Public NotInheritable Class obj_License
    Implements IDisposable

    Friend Const cSyncInterval_MinHours As Integer = 24
    ''' <summary>
    ''' Offline days since LastSyncDate from which validation returns GracePeriod with a countdown
    ''' message instead of Ok.
    ''' </summary>
    Friend Const cNoSyncWarning_Maxdays As Integer = 10
    ''' <summary>
    ''' Offline days above which the license is refused until a sync. Together with the warning
    ''' limit, 10 to 15 offline days give grace and anything above 15 fails.
    ''' </summary>
    Friend Const cNoSyncExpiration_Maxdays As Integer = 15

    ''' <summary>
    ''' Declared WithEvents so _BackgroundWorker_Elapsed is attached through Handles. ToDefault
    ''' creates and starts it, and Dispose stops it.
    ''' </summary>
    Private WithEvents _BackgroundWorker As System.Timers.Timer
    ''' <summary>
    ''' Serialises access to _EventsLog between LogEvent, Command, ToDefault and the copy
    ''' constructor, because the timer handler can log from another thread.
    ''' </summary>
    Private ReadOnly _logLock As New Object
    Private _disposed As Boolean = False
    ''' <summary>
    ''' Machine identifier from GetMacAddress. ValidateProperties compares it with the license
    ''' DeviceId, and it is sent with every server request.
    ''' </summary>
    Private _CurrentDeviceId As String = Nothing

    Private _UserAction As eUserAction
    Private _ValidationState As eValidationState
    Private _UserInfo As String
    Private _Properties As obj_LicenseProperties
    Private _EventsLog As List(Of String)

    ''' <summary>
    ''' The four result properties below are publicly readable, but only code in this assembly can
    ''' set them. UpdateState and the validators write them through the backing fields.
    ''' </summary>
    Public Property UserAction As eUserAction
        Get
            Return _UserAction
        End Get
        Friend Set(value As eUserAction)
            _UserAction = value
        End Set
    End Property
    Public Property ValidationState As eValidationState
        Get
            Return _ValidationState
        End Get
        Friend Set(value As eValidationState)
            _ValidationState = value
        End Set
    End Property
    Public Property UserInfo As String
        Get
            Return _UserInfo
        End Get
        Friend Set(value As String)
            _UserInfo = value
        End Set
    End Property
    Public Property Properties As obj_LicenseProperties
        Get
            Return _Properties
        End Get
        Friend Set(value As obj_LicenseProperties)
            _Properties = value
        End Set
    End Property

    Friend Property AppInfo As obj_AppInfo
    Friend Property Dictionary As obj_Dictionary
    Friend Property CryptoService As obj_CryptoService
    ''' <summary>
    ''' Read anew on each access, so two reads within one validation can differ by a few
    ''' milliseconds.
    ''' </summary>
    Friend ReadOnly Property UTCTime As Date
        Get
            Return Date.UtcNow
        End Get
    End Property
    ''' <summary>
    ''' Returns the live list itself, which the copy constructor appends from.
    ''' </summary>
    Friend ReadOnly Property EventsLog As List(Of String)
        Get
            Return _EventsLog
        End Get
    End Property

    ''' <summary>
    ''' Runs a small command set from a list. Element 0 must be a Long of UTC ticks taken less than
    ''' 500 ms ago, and element 1 an action string matched case-insensitively. Any other shape, any
    ''' unknown action or any exception returns Nothing.
    ''' </summary>
    Public Function Command(ivArgs As List(Of Object)) As Object
        Try
            If ivArgs Is Nothing Then Exit Try
            If Not TypeOf ivArgs Is List(Of Object) Then Exit Try

            If ivArgs IsNot Nothing AndAlso ivArgs.Count >= 2 AndAlso ivArgs.Count > 0 AndAlso TypeOf ivArgs.Item(0) Is Long Then
                Dim lvTimestamp As Long = DirectCast(ivArgs(0), Long)
                ' Example: the caller passes Date.UtcNow.Ticks and this line runs 2,000,000 ticks
                ' later, which is 200 ms and is accepted. A timestamp in the future gives a
                ' negative value and is rejected.
                Dim lvMsElapsed As Double = TimeSpan.FromTicks(Date.UtcNow.Ticks - lvTimestamp).TotalMilliseconds
                If lvMsElapsed < 0 OrElse lvMsElapsed >= 500 Then Exit Try

                If TypeOf ivArgs.Item(1) Is String Then
                    Dim lvAction As String = DirectCast(ivArgs(1), String)

                    If lvAction.ToLower = "get log" Then
                        Dim lvResult As String = ""

                        SyncLock _logLock
                            ' Joined inside the lock so a concurrent LogEvent cannot change the
                            ' list while it is enumerated.
                            lvResult = String.Join(Environment.NewLine, _EventsLog)
                        End SyncLock

                        Return lvResult

                    ElseIf lvAction.ToLower = "clear log" Then
                        SyncLock _logLock
                            _EventsLog.Clear()
                        End SyncLock

                        Return True

                    ElseIf lvAction.ToLower = "upload file" Then
                        ' "upload file" needs four elements: timestamp, action, file name and raw
                        ' text.
                        If ivArgs.Count < 4 Then Exit Try
                        If Not TypeOf ivArgs.Item(2) Is String Then Exit Try
                        Dim lvFileName As String = DirectCast(ivArgs(2), String)
                        If Not TypeOf ivArgs.Item(3) Is String Then Exit Try
                        Dim lvRAWText As String = DirectCast(ivArgs(3), String)
                        ' The raw text is sent as Base64 of its UTF-8 bytes. For example "ab"
                        ' becomes the bytes 61 62, encoded as "YWI=".
                        Dim lvBase64Data As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(lvRAWText))

                        Return UploadFileToServer(lvFileName, lvBase64Data)
                    End If
                End If

            End If

        Catch ex As Exception
        End Try

        Return Nothing
    End Function

#Disable Warning IDE0060 ' Quitar el parámetro no utilizado
    ''' <summary>
    ''' Checks the parsed license against the running app in a fixed order: type first, then app
    ''' name, app type and device id. Each mismatch deletes the local file and returns Cleaned when
    ''' the deletion worked, or Outdated when it did not. An exception returns Error.
    ''' </summary>
    Private Function ValidateProperties() As eValidationResult
        ' A call without a message logs only the timestamp and method name, which marks where this
        ' method's entries begin.
        LogEvent(Nothing)

        Try
            ' An "sa" license skips the app and device checks. UpdateState still runs the date
            ' checks on it afterwards.
            If _Properties.Type = obj_LicenseProperties.eLicenseType.sa Then
                LogEvent("License is sa. [OK]")
                _ValidationState = eValidationState.Success
                _UserInfo = _Dictionary.Get("The license is sa.")
                Return eValidationResult.Ok
            End If

            ' App Name ---------------------------------------------------------------
            If _AppInfo.Name.ToLower <> _Properties.AppName.ToLower Then
                LogEvent($"App name mismatch: Expected '{_AppInfo.Name}', found '{_Properties.AppName}'. [nOK]")
                Return If(CleanLicense(), eValidationResult.Cleaned, eValidationResult.Outdated)
            End If

            ' App Type ---------------------------------------------------------------
            If _AppInfo.Type <> _Properties.AppType Then
                LogEvent($"App Type mismatch: App is {_AppInfo.Type.ToString}, license is for {_Properties.AppType.ToString}. [nOK]")
                Return If(CleanLicense(), eValidationResult.Cleaned, eValidationResult.Outdated)
            End If

            ' DeviceId -----------------------------------------------------------------
            If _Properties.DeviceId <> _CurrentDeviceId Then
                LogEvent($"DeviceId mismatch: current is {_CurrentDeviceId} vs {_Properties.DeviceId}. [nOK]")
                Return If(CleanLicense(), eValidationResult.Cleaned, eValidationResult.Outdated)
            End If

            LogEvent("Hardware DeviceId match. [OK]")

            ' All Ok
            Return eValidationResult.Ok

        Catch ex As Exception
            LogEvent($"Runtime Error: {ex.Message}")
        End Try

        Return eValidationResult.Error
    End Function


    ''' <summary>
    ''' Date checks run in order: clock sanity, expiration, offline limit. LastUsage is written back
    ''' to disk only after all of them pass. The method returns Ok, GracePeriod, Outdated, Cleaned
    ''' or Error for UpdateState to act on.
    ''' </summary>
    Private Function ValidateDateProperties() As eValidationResult
#Enable Warning IDE0060 ' Quitar el parámetro no utilizado
        LogEvent(Nothing)

        Try
            ' Security Check -----------------------------------------------------------
            If _Properties.LastUsage.ToUniversalTime > UTCTime Then
                LogEvent("Clock manipulation detected (LastUsage). [nOK]")
                Return If(CleanLicense(), eValidationResult.Cleaned, eValidationResult.Outdated)
            End If

            ' Security Check -----------------------------------------------------------
            Dim lvDaysOffline As Double = (UTCTime - _Properties.LastSyncDate).TotalDays
            If lvDaysOffline < 0 Then
                LogEvent("Clock manipulation detected (LastSyncDate). [nOK]")
                Return If(CleanLicense(), eValidationResult.Cleaned, eValidationResult.Outdated)
            End If

            ' License Expiration -------------------------------------------------------
            Dim lvDaysToExpiration As Double = (_Properties.ExpirationDate - UTCTime).TotalDays
            ' Positive remainders are rounded up: 3.2 days left shows as 4. A value between -1 and
            ' 0 stays negative and counts as expired, while exactly 0 does not.
            If lvDaysToExpiration > 0 Then lvDaysToExpiration = Math.Ceiling(lvDaysToExpiration)
            ' On expiry the file is kept, and ValidationState stays at the Unset value UpdateState
            ' set before validating.
            If lvDaysToExpiration < 0 Then
                LogEvent($"License expired on {_Properties.ExpirationDate:yyyy/MM/dd HH:mm:ss}. [nOK]")
                _UserAction = eUserAction.UserAction
                _UserInfo = _Dictionary.Get("The license has expired.")
                Return eValidationResult.Outdated
            End If

            ' Too many days offline ----------------------------------------------------
            If lvDaysOffline > cNoSyncExpiration_Maxdays Then
                LogEvent($"Too many days offline: {lvDaysOffline}. [nOK]")
                _UserAction = eUserAction.UserAction
                _ValidationState = eValidationState.Unset
                _UserInfo = _Dictionary.Get("Internet connection required.")
                Return eValidationResult.Outdated
            End If

            ' Everything Ok ------------------------------------------------------------

            ' Update usage date, for storing it later
            _Properties.LastUsage = UTCTime

            Dim lvEventsLog As List(Of String) = Nothing
            ' A failed save returns Error, and the save's own messages are copied into this log.
            If Not SaveLocalLicense(_Properties, lvEventsLog) Then
                LogMethodEvents(lvEventsLog) : Return eValidationResult.Error
            Else
                LogEvent("Local usage timestamp updated [OK]")
            End If

            ' Message the expiration time if less than 10 days to NoSync expiration
            Dim lvDaysLeftToNoSync As Double = cNoSyncExpiration_Maxdays - lvDaysOffline
            If lvDaysLeftToNoSync > 0 Then lvDaysLeftToNoSync = Math.Ceiling(lvDaysLeftToNoSync)

            ' Reached only with at most 15 offline days, so this branch covers 10 through 15 days
            ' inclusive.
            If lvDaysOffline >= cNoSyncWarning_Maxdays Then
                _UserAction = eUserAction.UserAction
                _ValidationState = eValidationState.Success
                _UserInfo = String.Format(_Dictionary.Get("Offline mode: {0} days left. Internet required."), lvDaysLeftToNoSync)
                Return eValidationResult.GracePeriod
            End If

            ' Show expiration message if license type is subscription
            _ValidationState = eValidationState.Success
            _UserAction = eUserAction.None
            ' Subscription licenses and Beta apps also show the rounded day count, for example "4
            ' days remaining". Only the first sentence goes through the dictionary.
            If _Properties.Type = obj_LicenseProperties.eLicenseType.Subscription OrElse _AppInfo.Type = obj_AppInfo.eAppType.Beta Then
                _UserInfo = _Dictionary.Get("The license is valid.") & " " & String.Format("{0} days remaining.", lvDaysToExpiration)
            Else
                _UserInfo = _Dictionary.Get("The license is valid.")
            End If

            ' Final Message
            Return eValidationResult.Ok

        Catch ex As Exception
            LogEvent($"Runtime Error: {ex.Message}")
        End Try

        Return eValidationResult.Error
    End Function

    ''' <summary>
    ''' Deletes the local license file. It returns True when no file remains afterwards, including
    ''' when none existed or the location could not be resolved. Only an exception leads to False,
    ''' and then the state is reset to require user action.
    ''' </summary>
    Private Function CleanLicense() As Boolean
#Disable Warning IDE0060 ' Quitar el parámetro no utilizado
        LogEvent(Nothing)

        Try
            LogEvent("Attempting to delete local license...")
            Dim lvLocalFile As FileInfo = LocalLocation()
            If lvLocalFile IsNot Nothing AndAlso lvLocalFile.Exists Then
                ' Si el archivo es de solo lectura, lo convertimos a escritura
                If lvLocalFile.IsReadOnly Then lvLocalFile.IsReadOnly = False

                ' Eliminar el archivo
                lvLocalFile.Delete()
                ' FileInfo caches its state, so Refresh is needed for the Exists check below to
                ' see the deletion.
                lvLocalFile.Refresh()
                LogEvent("Local license file deleted successfully. [OK]")
            Else
                LogEvent("Local license file not found. Nothing to delete. [OK]")
            End If
            If lvLocalFile Is Nothing OrElse Not lvLocalFile.Exists Then Return True

        Catch ex As Exception
            LogEvent($"Runtime Error: {ex.Message}")
        End Try

        _UserAction = eUserAction.UserAction
        _ValidationState = eValidationState.Unset
        Return False
    End Function

    ''' <summary>
    ''' Builds the path to license.lic in the app data folder and clears the read-only flag if it is
    ''' set, so later deletes and writes can proceed. It returns Nothing when the path cannot be
    ''' built, for example when _AppInfo is Nothing.
    ''' </summary>
    Friend Function LocalLocation() As FileInfo
        Try
            Dim lvFileInfo As New FileInfo(IO.Path.Combine(_AppInfo.AppData.FullName, "license.lic"))
            If lvFileInfo.Exists AndAlso lvFileInfo.IsReadOnly Then
                lvFileInfo.IsReadOnly = False
                lvFileInfo.Refresh()
            End If

            Return lvFileInfo
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Serialises the properties to XML, encrypts them with TryEncode and replaces the local file.
    ''' iovEvents is always reset to a new list. Empty XML, an encryption error or a write error
    ''' returns False without a message; only exceptions add one.
    ''' </summary>
    Friend Function SaveLocalLicense(ByRef iovProperties As obj_LicenseProperties, ByRef iovEvents As List(Of String)) As Boolean
        iovEvents = New List(Of String)
        Try
            Dim lvXmlText As String = iovProperties.ToXML
            If String.IsNullOrWhiteSpace(lvXmlText) Then Exit Try
            Dim lvErrorInfo As String = Nothing
            Dim lvEncodedText As String = TryEncode(lvXmlText, lvErrorInfo)
            If Not String.IsNullOrWhiteSpace(lvErrorInfo) Then Exit Try
            Dim lvLicenseFile As FileInfo = LocalLocation()

            ' Creates the folder on first use. Any previous file is removed before the new content
            ' is written.
            If Not lvLicenseFile.Directory.Exists Then lvLicenseFile.Directory.Create()
            If lvLicenseFile.Exists Then lvLicenseFile.Delete()

            lvErrorInfo = lib_FileIO.WriteTextFile(lvEncodedText, lvLicenseFile)
            If Not String.IsNullOrWhiteSpace(lvErrorInfo) Then Exit Try

            Return True

        Catch ex As Exception
            iovEvents.Add($"Runtime Error: {ex.Message}")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Writes text that is already encoded, as received, without decrypting or checking it. Empty
    ''' input and write errors are reported in iovEvents.
    ''' </summary>
    Friend Function SaveServerLicense(ivEncodedText As String, ByRef iovEvents As List(Of String)) As Boolean
        iovEvents = New List(Of String)
        Try
            If String.IsNullOrWhiteSpace(ivEncodedText) Then iovEvents.Add("No license data provided.") : Return False

            Dim lvLicenseFile As FileInfo = LocalLocation()
            If Not lvLicenseFile.Directory.Exists Then lvLicenseFile.Directory.Create()
            If lvLicenseFile.Exists Then lvLicenseFile.Delete()

            Dim lvErrorInfo As String = lib_FileIO.WriteTextFile(ivEncodedText, lvLicenseFile)
            If Not String.IsNullOrWhiteSpace(lvErrorInfo) Then iovEvents.Add(lvErrorInfo) : Return False

            Return True

        Catch ex As Exception
            iovEvents.Add($"Runtime Error: {ex.Message}")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Reads and decrypts the local file. FileNotFound is kept separate from Error so UpdateState
    ''' can tell a missing file from a damaged one. On Success, iovFileContent holds the decrypted
    ''' XML.
    ''' </summary>
    Private Function ReadLocalLicense(ByRef iovFileContent As String, ByRef iovEvents As List(Of String)) As eReadResult
        iovEvents = New List(Of String)

        Try
            Dim lvLicenseFile As FileInfo = LocalLocation()

            If Not lvLicenseFile.Exists Then
                iovEvents.Add($"File '{lvLicenseFile.Name}' not found. [nOK]")
                Return eReadResult.FileNotFound
            End If

            Dim lvErrorInfo As String = Nothing
            Dim lvEncodedText As String = lib_FileIO.ReadTextFile(lvLicenseFile.FullName, lvErrorInfo)
            If Not String.IsNullOrWhiteSpace(lvErrorInfo) OrElse String.IsNullOrWhiteSpace(lvEncodedText) Then
                iovEvents.Add($"Unable to read the file '{lvLicenseFile.Name}'. [nOK]")
                Exit Try
            End If

            ' Convert the encoded license to XML
            lvErrorInfo = Nothing
            ' The out value is assigned even when decoding fails. TryDecode returns Nothing on an
            ' exception, and the caller only uses the content on Success.
            iovFileContent = TryDecode(lvEncodedText, lvErrorInfo)
            If Not String.IsNullOrWhiteSpace(lvErrorInfo) OrElse String.IsNullOrWhiteSpace(iovFileContent) Then
                iovEvents.Add($"Unable to decode the file '{lvLicenseFile.Name}'. [nOK]")
                Exit Try
            End If

            Return eReadResult.Success

        Catch ex As Exception
            iovEvents.Add($"Runtime Error: {ex.Message} [nOK]")
        End Try

        Return eReadResult.Error
    End Function


    ''' <summary>
    ''' Posts a FILE_DOWNLOAD request to action.php under the product files address with a 10 second
    ''' timeout, then decrypts the reply. A "LICENSE_NOT_FOUND" reply maps to FileUnreachable, which
    ''' DownloadLicense turns into FileNotFound.
    ''' </summary>
    Private Function DownloadLicenseFromRemoteServer(ByRef iovFileContent As String, ByRef iovEvents As List(Of String)) As lib_Remote.eDownloadResult
        iovEvents = New List(Of String)
        Try
            If _AppInfo.ProductFiles() Is Nothing Then Return lib_Remote.eDownloadResult.Error

            ' TrimEnd prevents a double slash: ".../files/" and ".../files" both become
            ' ".../files/action.php".
            Dim lvUrl As String = _AppInfo.ProductFiles().AbsoluteUri.TrimEnd("/"c) & "/action.php"

            Dim lvFields As New Dictionary(Of String, String) From {
                {"Action", "FILE_DOWNLOAD"},
                {"AccessId", _AppInfo.Id.ToString()},
                {"Timestamp", Date.UtcNow.Ticks.ToString()},
                {"DeviceId", _CurrentDeviceId},
                {"FileName", "license.lic"}
            }

            Dim lvServerResponse As String = Nothing
            Dim lvResult As lib_Remote.eDownloadResult = lib_Remote.PostRequest(Of String)(lvUrl, lvFields, 10000, lvServerResponse)

            If lvResult <> lib_Remote.eDownloadResult.Success Then
                iovEvents.Add($"Server response: {lvResult.ToString} [nOK]")
                Return lvResult
            End If

            ' A Nothing reply becomes an empty string, so the comparison and Trim below cannot
            ' throw.
            Dim lvContent As String = If(lvServerResponse, "").Trim()

            ' Caso especial: el servidor indica que no hay licencia
            If lvContent = "LICENSE_NOT_FOUND" Then
                iovEvents.Add("Nenhuma licença encontrada no servidor.")
                Return lib_Remote.eDownloadResult.FileUnreachable
            End If

            Dim lvErrorDescription As String = Nothing
            ' descodificamos con el servicio de la clase → logs + retorno consistente
            iovFileContent = TryDecode(lvContent, lvErrorDescription)

            ' Only the decode error decides failure. The logged excerpt is cut to 100 characters
            ' plus "..." to keep the log short.
            If Not String.IsNullOrWhiteSpace(lvErrorDescription) Then
                Dim snippet As String = If(lvContent.Length > 100, lvContent.Substring(0, 100) & "...", lvContent)
                iovEvents.Add($"Decode Error. Server replied: {snippet}")
                Return lib_Remote.eDownloadResult.Error
            End If


            Return lib_Remote.eDownloadResult.Success

        Catch ex As Exception
            iovEvents.Add($"Runtime Error: {ex.Message}")
        End Try

        Return lib_Remote.eDownloadResult.Error
    End Function

    ''' <summary>
    ''' Uploads Base64 data as FILE_UPLOAD, tagged with the license user and device. It returns True
    ''' only when the post succeeds and the reply contains "FILE_UPLOADED". No internet or any
    ''' exception returns False.
    ''' </summary>
    Friend Function UploadFileToServer(ivFileName As String, ivBase64Data As String) As Boolean
        Try
            ' Verificar internet antes de intentar
            If Task.Run(Function() lib_Remote.IsInternetAvailableAsync(My.Settings.InternetProbeServer)).GetAwaiter().GetResult() Then
                ' The Email field is sent empty when no license properties are loaded.
                Dim lvCorreo As String = If(_Properties IsNot Nothing, _Properties.User, "")
                Dim lvUrl As String = _AppInfo.ProductFiles().AbsoluteUri.TrimEnd("/"c) & "/action.php"
                Dim lvFields As New Dictionary(Of String, String) From {
            {"Action", "FILE_UPLOAD"},
            {"AccessId", _AppInfo.Id.ToString()},
            {"Timestamp", Date.UtcNow.Ticks.ToString()},
            {"Email", lvCorreo},
            {"DeviceId", _CurrentDeviceId},
            {"FileName", ivFileName},
            {"FileData", ivBase64Data}
        }

                Dim serverResponse As String = Nothing
                Dim lvResult As lib_Remote.eDownloadResult = lib_Remote.PostRequest(Of String)(lvUrl, lvFields, 10000, serverResponse)

                ' A Nothing reply makes Contains throw, and the Catch turns that into False.
                If lvResult = lib_Remote.eDownloadResult.Success AndAlso serverResponse.Contains("FILE_UPLOADED") Then
                    Return True
                End If
            End If
        Catch
            ' Silencioso
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Decrypts with the shared crypto service, creating it on first use from the app id and name.
    ''' TryEncode uses the same key, so local files round-trip. Empty input sets "Text is empty" as
    ''' the error and returns Nothing.
    ''' </summary>
    Friend Function TryDecode(ivText As String, ByRef iovErrorDescription As String) As String
        Try
            If String.IsNullOrWhiteSpace(ivText) Then Throw New ArgumentException("Text is empty")
            iovErrorDescription = Nothing
            If _CryptoService Is Nothing Then
                _CryptoService = New obj_CryptoService(_AppInfo.Id.ToString(), _AppInfo.Name)
            End If

            Return _CryptoService.DecryptData(ivText, iovErrorDescription)

        Catch ex As Exception
            iovErrorDescription = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Mirrors TryDecode for encryption. The error description is cleared only after the
    ''' empty-input check.
    ''' </summary>
    Friend Function TryEncode(ivText As String, ByRef iovErrorDescription As String) As String
        Try
            If String.IsNullOrWhiteSpace(ivText) Then Throw New ArgumentException("Text is empty")
            iovErrorDescription = Nothing
            If _CryptoService Is Nothing Then
                _CryptoService = New obj_CryptoService(_AppInfo.Id.ToString(), _AppInfo.Name)
            End If

            Return _CryptoService.EncryptData(ivText, iovErrorDescription)

        Catch ex As Exception
            iovErrorDescription = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Downloads, parses and stores the server license, returning Updated only when all three
    ''' succeed. The parsed properties are re-encrypted through SaveLocalLicense rather than writing
    ''' the server text as is.
    ''' </summary>
    Private Function DownloadLicense(ByRef iovEvents As List(Of String)) As eDownloadLicenseResult
        iovEvents = New List(Of String)
        Try
            Dim lvEvents As List(Of String) = Nothing
            Dim lvFileContent As String = Nothing
            Dim lvResult As lib_Remote.eDownloadResult = DownloadLicenseFromRemoteServer(lvFileContent, lvEvents)
            ' Safe to AddRange: the callee assigns a new list to its events argument before
            ' anything else.
            iovEvents.AddRange(lvEvents)

            If lvResult = lib_Remote.eDownloadResult.FileUnreachable Then Return eDownloadLicenseResult.FileNotFound
            If lvResult <> lib_Remote.eDownloadResult.Success Then Return eDownloadLicenseResult.Error

            Dim lvLicenseProperties As obj_LicenseProperties = Nothing
            If obj_LicenseProperties.ParseXML(lvFileContent, lvLicenseProperties) Then
                lvEvents = Nothing
                If SaveLocalLicense(lvLicenseProperties, lvEvents) Then Return eDownloadLicenseResult.Updated
            End If

        Catch ex As Exception
            iovEvents.Add($"Runtime Error: {ex.Message}")
        End Try

        Return eDownloadLicenseResult.Error
    End Function


    Private Enum eDownloadLicenseResult
        [Error]
        FileNotFound
        Updated
    End Enum
    Private Enum eReadResult
        [Error]
        FileNotFound
        Success
    End Enum
    ''' <summary>
    ''' Cleaned means the local file was deleted and UpdateState may retry, while Outdated keeps the
    ''' file.
    ''' </summary>
    Private Enum eValidationResult
        [Error]
        Ok
        GracePeriod
        Outdated
        Cleaned
    End Enum

    ''' <summary>
    ''' Values are numbered explicitly, so the numbers callers compare stay fixed.
    ''' </summary>
    Public Enum eUserAction
        None = 0
        RegistrationRequired = 1
        UserAction = 3
    End Enum
    Public Enum eValidationState
        Unset = 0
        Success = 1
    End Enum

    ''' <summary>
    ''' With the default True, ToDefault fills defaults and starts the timer. A failure leaves
    ''' _AppInfo as Nothing.
    ''' </summary>
    Friend Sub New(Optional optToDefault As Boolean = True)
        Try
            If optToDefault = True Then ToDefault(Me)
        Catch ex As Exception
            _AppInfo = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Copy constructor. AppInfo, Properties and CryptoService are rebuilt through their own
    ''' constructors, the dictionary is shared by reference, and log lines are appended. A Nothing
    ''' item or any failure leaves _AppInfo as Nothing.
    ''' </summary>
    Friend Sub New(item As obj_License)
        Try
            ' If Nothing provided → create broken license
            If item Is Nothing Then Throw New Exception()

            ' Base initialization from default
            ToDefault(Me)

            ' Recover each property 
            _ValidationState = item.ValidationState
            _UserInfo = item.UserInfo
            _CurrentDeviceId = item._CurrentDeviceId

            If item.AppInfo IsNot Nothing Then
                _AppInfo = New obj_AppInfo(item.AppInfo)
            End If
            If item.Properties IsNot Nothing Then
                _Properties = New obj_LicenseProperties(item.Properties)
            End If
            _Dictionary = item.Dictionary
            If item.CryptoService IsNot Nothing Then
                _CryptoService = New obj_CryptoService(item.CryptoService.Password, item.CryptoService.Salt)
            End If

            If item.EventsLog IsNot Nothing AndAlso item.EventsLog.Count > 0 Then
                SyncLock _logLock
                    ' ToDefault has already given this instance a new, empty list, so the copied
                    ' lines become its whole log.
                    _EventsLog.AddRange(item.EventsLog)
                End SyncLock
            End If

        Catch
            _AppInfo = Nothing
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Disposes the owned members and stops the timer. The _disposed flag makes repeated calls do
    ''' nothing.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                If _AppInfo IsNot Nothing Then _AppInfo.Dispose()
                If _Properties IsNot Nothing Then _Properties.Dispose()
                If _Dictionary IsNot Nothing Then _Dictionary.Dispose()
                If _CryptoService IsNot Nothing Then _CryptoService.Dispose()
                If _BackgroundWorker IsNot Nothing Then
                    _BackgroundWorker.Stop()
                    _BackgroundWorker.Dispose()
                End If
            End If
            _disposed = True
        End If
    End Sub


    ''' <summary>
    ''' Builds a license either by copying an existing obj_License or from a list of UTC ticks, an
    ''' obj_AppInfo and an obj_Dictionary. The ticks must be less than 500 ms old. On failure item
    ''' is set to Nothing and False is returned.
    ''' </summary>
    Public Shared Function TryParse(ivArgs As Object, ByRef item As obj_License) As Boolean
        Try
            If ivArgs Is Nothing Then Exit Try
            Select Case True
                Case TypeOf ivArgs Is obj_License
                    item = New obj_License(CType(ivArgs, obj_License))
                    Return True

                Case TypeOf ivArgs Is List(Of Object)
                    Dim lvInputArray As List(Of Object) = CType(ivArgs, List(Of Object))
                    If lvInputArray Is Nothing OrElse lvInputArray.Count < 3 Then Exit Try
                    'Primary key check
                    If Not TypeOf lvInputArray(0) Is Long Then Exit Try
                    Dim lvTimestamp As Long = DirectCast(lvInputArray(0), Long)
                    Dim lvMsElapsed As Double = TimeSpan.FromTicks(Date.UtcNow.Ticks - lvTimestamp).TotalMilliseconds
                    If lvMsElapsed >= 500 Then Exit Try

                    ' The instance is created before the remaining type checks. If one of them
                    ' fails, Exit Try reaches the end, where item is reset to Nothing.
                    item = New obj_License(True)

                    If Not TypeOf lvInputArray.Item(1) Is obj_AppInfo Then Exit Try
                    item.AppInfo = New obj_AppInfo(DirectCast(lvInputArray.Item(1), obj_AppInfo))
                    If Not TypeOf lvInputArray.Item(2) Is obj_Dictionary Then Exit Try
                    item.Dictionary = ivArgs(2)
                    ' Keyed from the copied app id and name, the same key TryDecode and TryEncode
                    ' would create.
                    item.CryptoService = New obj_CryptoService(item.AppInfo.Id.ToString, item.AppInfo.Name)

                    item._CurrentDeviceId = GetMacAddress()
                    item.ValidationState = eValidationState.Unset
                    ' Starts in the failure state until UpdateState has run.
                    item.UserInfo = item.Dictionary.Get("Unable to validate the license.")
                    Return True
            End Select
        Catch
        End Try

        item = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Returns the first physical address that is not empty, among interfaces that are neither
    ''' loopback nor tunnel, in the order GetAllNetworkInterfaces lists them.
    ''' PhysicalAddress.ToString gives bare hex digits such as "001A2B3C4D5E". The machine name is
    ''' the fallback.
    ''' </summary>
    Friend Shared Function GetMacAddress() As String
        Try
            Dim lvNetworkInterfaces As System.Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces

            For Each lvInterface As System.Net.NetworkInformation.NetworkInterface In lvNetworkInterfaces
                If lvInterface.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback AndAlso
                lvInterface.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Tunnel Then

                    Dim lvMacAddress As String = lvInterface.GetPhysicalAddress().ToString()

                    If Not String.IsNullOrWhiteSpace(lvMacAddress) Then
                        Return lvMacAddress
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        Return Environment.MachineName()
    End Function

    ''' <summary>
    ''' Built with False so the constructor neither calls ToDefault again nor starts a timer.
    ''' </summary>
    Friend Shared Function DefaultProperties() As obj_License
        Dim x As New obj_License(False) With {
            .ValidationState = eValidationState.Unset,
            .UserInfo = "",
            .Properties = New obj_LicenseProperties(True),
            .AppInfo = New obj_AppInfo(True),
            .Dictionary = Nothing,
            .CryptoService = Nothing,
            ._EventsLog = New List(Of String)
        }
        Return x
    End Function
    ''' <summary>
    ''' Copies the default values onto the item, replaces its log list under the lock, and starts a
    ''' new auto-reset timer. The timer first fires after 5 s, and the handler then switches it to
    ''' hourly.
    ''' </summary>
    Friend Shared Sub ToDefault(ByRef item As obj_License)
        Dim default_object As obj_License = obj_License.DefaultProperties
        item.ValidationState = default_object.ValidationState
        item.UserInfo = default_object.UserInfo
        item.Properties = default_object.Properties
        item.AppInfo = default_object.AppInfo
        item.Dictionary = default_object.Dictionary
        item.CryptoService = default_object.CryptoService

        SyncLock item._logLock
            item._EventsLog = default_object.EventsLog
        End SyncLock

        ' Background worker ------------------------------------------------------
        item._BackgroundWorker = New System.Timers.Timer(5000)
        item._BackgroundWorker.AutoReset = True
        item._BackgroundWorker.Start()
    End Sub

    ''' <summary>
    ''' Async Sub, so callers cannot await it. It returns at the first Await, and the result
    ''' properties settle later. Each loop pass resets to the failure state, validates the local
    ''' file and otherwise syncs with the server. Continue Do retries after a cleaned file or a
    ''' fresh download, up to 3 attempts, and every other path ends at Exit Do.
    ''' </summary>
    Public Async Sub UpdateState()
        ' Add empty line
        _EventsLog.Add("")
        LogEvent(Nothing)

        ' Mandatory estructs...
        If _CryptoService Is Nothing Then _CryptoService = New obj_CryptoService(_AppInfo.Id.ToString, _AppInfo.Name)
        If String.IsNullOrWhiteSpace(_CurrentDeviceId) Then _CurrentDeviceId = GetMacAddress()

        Dim lvAttemp As Integer = 0
        Do
            lvAttemp += 1

            ' license reset
            _UserAction = eUserAction.UserAction
            _ValidationState = eValidationState.Unset
            _UserInfo = _Dictionary.Get("Unable to validate the license.")
            ' Cleared on every pass so a previous attempt's properties are never validated again.
            _Properties = New obj_LicenseProperties(True)

            Try
                ' Check _AppInfo ------------------------------------------
                LogEvent("Checking app information...")
                If Not _AppInfo.IsValid Then
                    LogEvent("AppInfo.IsValid = False")
                    Exit Try
                End If

                ' Check Local license -------------------------------------
                LogEvent("Retrieving local licence...")
                Dim lvFileContent As String = Nothing
                Dim lvEvents As List(Of String) = Nothing
                Dim lvResult As eReadResult = ReadLocalLicense(lvFileContent, lvEvents)
                LogMethodEvents(lvEvents)

                ' Validate Local properties -------------------------------
                If lvResult = eReadResult.Success Then
                    LogEvent("Local license found. [OK]")

                    ' Could a valid license be read?
                    Dim lvLicenseProperties As obj_LicenseProperties = Nothing
                    If obj_LicenseProperties.ParseXML(lvFileContent, lvLicenseProperties) Then
                        _Properties = lvLicenseProperties
                        Select Case ValidateProperties()
                            Case eValidationResult.Ok
                                LogEvent("Local properties validated. [OK]")

                                ' Date checks run only after the app and device checks return Ok.
                                ' An Ok result ends the run, while GracePeriod and Outdated fall
                                ' through to the remote sync below.
                                Select Case ValidateDateProperties()
                                    Case eValidationResult.Ok
                                        LogEvent("The license is valid and ready to use. [OK]")
                                        _ValidationState = eValidationState.Success
                                        Exit Try
                                    Case eValidationResult.GracePeriod
                                        LogEvent("The license maybe valid and by grace, ready to use. [OK]")
                                        ' A grace result counts as success but still tries a
                                        ' server sync so LastSyncDate can be refreshed.
                                        _ValidationState = eValidationState.Success
                                    Case eValidationResult.Cleaned
                                        LogEvent("The license was cleanned. [nOK]")
                                        If lvAttemp >= 3 Then Exit Try
                                        Continue Do
                                    Case eValidationResult.Outdated
                                        LogEvent("The license is expired. Try remote recovery...")
                                End Select

                            ' Clean a fake license
                            Case eValidationResult.Cleaned
                                LogEvent("The license was cleanned. [nOK]")
                                If lvAttemp >= 3 Then Exit Try
                                Continue Do

                            ' Outdated here means the file could not be deleted, so no download is
                            ' tried. An Error result matches no case and falls through to the
                            ' remote sync.
                            Case eValidationResult.Outdated
                                LogEvent("The license is suspended or invalid. [nOK]")
                                Exit Try
                        End Select
                    Else
                        LogEvent("Local license XML parsing failed.")
                    End If
                Else
                    LogEvent("Local license defective or not found. [nOK]")
                End If

                ' Check Remote license and sync -------------------------------
                LogEvent("Attempting to sync remote license...")

                ' Code after this Await runs once the probe completes.
                Dim lvHasInternet As Boolean = Await lib_Remote.IsInternetAvailableAsync(My.Settings.InternetProbeServer)
                If lvHasInternet Then
                    Dim lvDownloadEvents As List(Of String) = Nothing
                    Dim DownloadResult As eDownloadLicenseResult = DownloadLicense(lvDownloadEvents)
                    LogMethodEvents(lvDownloadEvents)

                    Select Case DownloadResult
                        Case eDownloadLicenseResult.Updated
                            ' Successfuly updated, try reload.
                            If lvAttemp < 3 Then Continue Do
                        Case eDownloadLicenseResult.Error
                            ' Program error, file access denied or something happened
                            _UserAction = eUserAction.UserAction
                            LogEvent("Server error or invalid parameters.")
                        Case Else
                            ' The license does not exist, no connection to server
                            _UserAction = eUserAction.RegistrationRequired
                            _UserInfo = _Dictionary.Get("Registration required.") & " " & _Dictionary.Get("Click here to register.")
                            LogEvent("No connection to server or license missing.")
                    End Select
                Else
                    ' With no internet, the message changes only when no file existed. A file that
                    ' failed validation keeps the message the validator set.
                    If lvResult = eReadResult.FileNotFound Then
                        _UserAction = eUserAction.UserAction
                        _UserInfo = _Dictionary.Get("Internet connection required.")
                    End If
                End If

            Catch ex As Exception
                LogEvent($"Runtime Error: {ex.Message}")
            End Try

            Exit Do

        Loop

        ' Closing diagnostic lines, logged whatever the outcome.
        If _AppInfo IsNot Nothing Then LogEvent($"AppInfo: {_AppInfo.Name} {_AppInfo.AppVersion}")
        If _Properties IsNot Nothing Then LogEvent($"Type: {_Properties.Type}")

    End Sub

    ''' <summary>
    ''' Timer handler. On its first tick it switches the interval to one hour. When the last sync is
    ''' 24 hours old or more and internet is available, it downloads the license to disk without
    ''' reloading the properties in memory. Example: a LastSyncDate 30 hours ago triggers a
    ''' download.
    ''' </summary>
    Private Async Sub _BackgroundWorker_Elapsed(sender As Object, e As EventArgs) Handles _BackgroundWorker.Elapsed
        LogEvent(Nothing)

        Try
            ' Keep standar Period.
            If _BackgroundWorker.Interval <> 3600000 Then _BackgroundWorker.Interval = 3600000

            If _CryptoService Is Nothing Then _CryptoService = New obj_CryptoService(_AppInfo.Id.ToString, _AppInfo.Name)

            Dim lvDaysOffline As TimeSpan = UTCTime - _Properties.LastSyncDate
            Select Case True
                Case lvDaysOffline.TotalHours >= 24
                    ' Try to remote sync
                    Dim lvHasInternet As Boolean = Await lib_Remote.IsInternetAvailableAsync(My.Settings.InternetProbeServer)
                    If lvHasInternet Then
                        ' Sync to download 'Last Sync' from Server.
                        Dim lvEvents As List(Of String) = Nothing
                        DownloadLicense(lvEvents)
                        LogMethodEvents(lvEvents)
                    End If
            End Select
        Catch ex As Exception
            LogEvent($"Runtime Error: {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Appends a line of the form "[yyyy-MM-dd HH:mm:ss.fff]&lt;tab&gt;[Method]&lt;tab&gt;message"
    ''' under the lock. CallerMemberName supplies the method name, and the timestamp uses local
    ''' time, unlike the UTC used for validation.
    ''' </summary>
    Private Sub LogEvent(Optional ivMessage As String = Nothing,
                         <CallerMemberName> Optional ivMethodName As String = "")
        If String.IsNullOrWhiteSpace(ivMethodName) Then Exit Sub
        Dim lvTimeStamp As String = $"[{Date.Now:yyyy-MM-dd HH:mm:ss.fff}]"

        SyncLock _logLock
            Dim lvLineNew As String
            Dim lvCallName As String = $"[{ivMethodName.ToString}]"
            If String.IsNullOrWhiteSpace(ivMessage) Then
                lvLineNew = lvTimeStamp & vbTab & lvCallName
                _EventsLog.Add(lvLineNew)
            Else
                lvLineNew = lvTimeStamp & vbTab & lvCallName & vbTab & ivMessage
                _EventsLog.Add(lvLineNew)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Forwards each collected line under this method's own caller name, so messages returned by
    ''' ReadLocalLicense show up as [UpdateState].
    ''' </summary>
    Private Sub LogMethodEvents(Optional ivMessages As List(Of String) = Nothing,
                    <CallerMemberName> Optional ivMethodName As String = "")
        If ivMessages IsNot Nothing Then
            For Each lvMessageLine As String In ivMessages
                LogEvent(lvMessageLine, ivMethodName)
            Next
        End If
    End Sub

End Class
