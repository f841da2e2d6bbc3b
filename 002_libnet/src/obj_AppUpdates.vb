' Checks whether a newer release of the application exists and reports the answer as a combination
' of flags. It keeps the answer in a local manifest.xml under the app data folder. CheckUpdates
' reuses that manifest while its LastCheck stamp is younger than the given number of days and it
' still parses. Otherwise it probes connectivity and downloads a JSON array of releases from the
' update server. From that array it derives the latest version and the newest version sharing the
' current major, then rewrites the manifest. The constructor must receive valid inputs before
' CheckUpdates can use _AppInfo and _YakServer. ToXElement and ParseXML serialise the two versions
' in the manifest format.
Imports System.IO
Imports System.Net.Http
Imports System.Xml.Linq
Imports Microsoft.Win32.SafeHandles
Imports Newtonsoft.Json.Linq

Public NotInheritable Class obj_AppUpdates
    Implements IDisposable

#Region "Private Properties"
    Private ReadOnly _AppInfo As obj_AppInfo
    ''' <summary>
    ''' Update endpoint for this application, built once in the constructor from the UpdateServer
    ''' setting and the application name.
    ''' </summary>
    Private ReadOnly _YakServer As Uri
    Private ReadOnly _Dictionary As obj_Dictionary

#End Region

#Region "Construction/destruction"
    ''' <summary>
    ''' Builds bare instances that only hold the two versions; ParseXML and CheckUpdates use it, and
    ''' every other field stays Nothing.
    ''' </summary>
    Private Sub New()
    End Sub
    <System.Diagnostics.CodeAnalysis.SuppressMessage("", "IDE0059")>
    Public Sub New(ivAppInfo As obj_AppInfo, ivDictionary As obj_Dictionary)
        _EventsLog = New List(Of String)
        ' The reflected name of a constructor is ".ctor", so the log's first entry reads as the
        ' full type name followed by ".ctor".
        _EventsLog.Add("> " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Try
            ' The exception's text is kept as ErrorDescription, and on invalid input the instance
            ' is still built with _AppInfo, _YakServer and _Dictionary left Nothing.
            If ivAppInfo Is Nothing OrElse ivDictionary Is Nothing OrElse Not ivDictionary.IsValid Then Throw New Exception("Invalid input parameter.")
            _AppInfo = ivAppInfo
            ' Spaces become hyphens and the name is lowercased, then appended to the setting with
            ' no separator, so "My App" adds "my-app" directly after the setting's text.
            Dim name As String = _AppInfo.Name.Replace(" ", "-")
            _YakServer = New Uri($"{My.Settings.UpdateServer}{name.ToLower}")
            _Dictionary = ivDictionary
            ' Leaving here on success skips the reset below, which runs only after a failure and
            ' repeats the field's default.
            Return
        Catch ex As Exception
            _ErrorDescription = ex.Message
        End Try
        _LastSRVersion = Nothing
    End Sub

    Private _disposed As Boolean = False
    ''' <summary>
    ''' Owning SafeFileHandle over a zero pointer; releasing it is the only work Dispose(True) does.
    ''' </summary>
    Private ReadOnly _handle As New SafeFileHandle(IntPtr.Zero, True)
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls harmless: the handle is released once.
        If _disposed Then Return
        If disposing Then _handle.Dispose()
        ' Free any other managed objects here.

        _disposed = True
    End Sub
#End Region

#Region "Public properties"
    Private _LastSRVersion As Version = Nothing
    Public ReadOnly Property LastSRVersion As Version
        Get
            LastSRVersion = _LastSRVersion
        End Get
    End Property
    Private _LastVersion As Version
    Public ReadOnly Property LastVersion As Version
        Get
            LastVersion = _LastVersion
        End Get
    End Property
    Private _CheckUpdatesResult As eCheckUpdatesResult
    ''' <summary>
    ''' CheckUpdates sets a single value on failure; on success it adds one version flag (64 or 128)
    ''' and at most one SR flag (16 or 32), e.g. VersionUptodate + SRAvailable = 144.
    ''' </summary>
    <Flags>
    Public Enum eCheckUpdatesResult
        Unset = 0
        ''' <summary>
        ''' Networking unavailable
        ''' </summary>
        NoConnection = 1
        ''' <summary>
        ''' Server doesn't replies
        ''' </summary>
        ServerUnreachable = 2
        ''' <summary>
        ''' No file version detected
        ''' </summary>
        FileUnreachable = 4
        ''' <summary>
        ''' Unable to parse the buffered file
        ''' </summary>
        FileSyntaxError = 8
        ''' <summary>
        ''' SR version available
        ''' </summary>
        SRAvailable = 16
        ''' <summary>
        ''' SR version uptodate
        ''' </summary>
        SRUptodate = 32
        ''' <summary>
        ''' Last available version
        ''' </summary>
        VersionAvailable = 64
        ''' <summary>
        ''' Latest version uptodate
        ''' </summary>
        VersionUptodate = 128
        ReadyToUpdate = 256
    End Enum
    Public ReadOnly Property CheckResult As eCheckUpdatesResult
        Get
            CheckResult = _CheckUpdatesResult
        End Get
    End Property
    Private _ErrorDescription As String
    Public ReadOnly Property ErrorDescription As String
        Get
            ErrorDescription = _ErrorDescription
        End Get
    End Property
    Private _EventsLog As List(Of String)
    Public ReadOnly Property EventsLog As List(Of String)
        Get
            EventsLog = _EventsLog
        End Get
    End Property

    Public Enum eActionToUpdateResult
        Unset = 0
        DownloadUpdate = 1
        ''' <summary>
        ''' Takes the implicit next value, 2.
        ''' </summary>
        InstallUpdate
    End Enum

#End Region

#Region "Private methods"

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Both versions must be set and must survive a round trip through their string form; a Nothing
    ''' version throws on ToString and the catch turns that into False.
    ''' </summary>
    Public Function IsValid() As Boolean
        Try
            Dim tmpVersion As Version = Nothing
            If Not lib_Parse.VersionTryParse(_LastSRVersion.ToString, tmpVersion) Then Throw New Exception($"Error parsing property '{NameOf(_LastSRVersion)}'.")
            If Not lib_Parse.VersionTryParse(_LastVersion.ToString, tmpVersion) Then Throw New Exception($"Error parsing property '{NameOf(_LastVersion)}'.")

            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Shadows Function ToXML() As String
        Try
            Dim tmpNode = ToXElement()
            Return tmpNode?.ToString
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The Version child carries the version of the assembly holding this code, which ParseXML
    ''' later reads as the format version; versions that are Nothing are left out.
    ''' </summary>
    Public Function ToXElement() As XElement
        Try
            Dim tmpNode As XElement = New XElement(Me.GetType.Name)
            tmpNode.Add(New XElement(NameOf(Version), Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString))

            If _LastSRVersion IsNot Nothing Then tmpNode.Add(New XElement(NameOf(LastSRVersion), _LastSRVersion.ToString))
            If _LastVersion IsNot Nothing Then tmpNode.Add(New XElement(NameOf(LastVersion), _LastVersion.ToString))

            Return tmpNode
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Public Shared Function ParseXML(ivNode As XElement, ByRef item As obj_AppUpdates) As Boolean
        Try
            ' A Nothing node ends in the catch block either way, so the call returns False with
            ' item set to Nothing.
            If ivNode Is Nothing Then Throw New Exception($"Input '{ivNode.Name.LocalName}' node is nothing.")
            ' Being Shared inside the class, this method can write the new instance's private
            ' version fields directly.
            item = New obj_AppUpdates
            Dim propertyType As String = item.GetType.Name
            ' Accepts the element itself when its name matches the type name, ignoring case, e.g.
            ' the manifest root. Otherwise it takes the first descendant with exactly that name.
            Dim node As XElement = If(ivNode.Name.LocalName.Equals(propertyType, StringComparison.OrdinalIgnoreCase),
                ivNode,
                ivNode.Descendants(propertyType).FirstOrDefault)
            If node Is Nothing Then Throw New Exception($"Missing <{propertyType}> node.")

            ' check if custom type version is supported
            Dim versionText As String = node.Element(NameOf(Version))?.Value?.Trim
            Dim customTypeVersion As Version = Nothing
            If String.IsNullOrWhiteSpace(versionText) OrElse
                Not Version.TryParse(versionText, customTypeVersion) Then Throw New Exception($"Missing or wrong '{NameOf(Version)}' tag.")
            ' Any parseable Version tag is accepted; a major of 5 and every other major follow the
            ' same parsing and validation steps.
            If customTypeVersion.Major = 5 Then
                ' parsing node properties
                If Not lib_Parse.VersionTryParse(node.Element(NameOf(LastSRVersion))?.Value?.Trim, item._LastSRVersion) Then Throw New Exception($"Error parsing property '{NameOf(_LastSRVersion)}'.")
                If Not lib_Parse.VersionTryParse(node.Element(NameOf(LastVersion))?.Value?.Trim, item._LastVersion) Then Throw New Exception($"Error parsing property '{NameOf(_LastVersion)}'.")


                ' check if item is valid
                If Not item.IsValid Then Throw New Exception($"{propertyType} is not valid.")
                Return True
            Else
                ' parsing node properties
                If Not lib_Parse.VersionTryParse(node.Element(NameOf(LastSRVersion))?.Value?.Trim, item._LastSRVersion) Then Throw New Exception($"Error parsing property '{NameOf(_LastSRVersion)}'.")
                If Not lib_Parse.VersionTryParse(node.Element(NameOf(LastVersion))?.Value?.Trim, item._LastVersion) Then Throw New Exception($"Error parsing property '{NameOf(_LastVersion)}'.")


                ' check if item is valid
                If Not item.IsValid Then Throw New Exception($"{propertyType} is not valid.")
            End If
            Return True
        Catch ex As Exception
        End Try
        ' Any failure resets item, so the caller never receives a partly filled instance.
        item = Nothing
        Return False
    End Function
    Public Shared Function ParseXML(ivXMLContent As String, ByRef item As obj_AppUpdates) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivXMLContent) Then Throw New Exception($"Input xml is nothing.")
            ' Malformed XML makes XElement.Parse throw, which the catch turns into False.
            Return ParseXML(XElement.Parse(ivXMLContent), item)
        Catch ex As Exception
        End Try
        item = Nothing
        Return False
    End Function

    ''' <summary>
    ''' ivUpdateTimeSpan is measured in days. Error text and result are cleared first so nothing
    ''' from an earlier call carries over.
    ''' </summary>
    Public Async Function CheckUpdates(ivUpdateTimeSpan As Integer) As Task(Of Boolean)
        _EventsLog.Add(vbTab & "> " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)
        _ErrorDescription = Nothing
        _CheckUpdatesResult = eCheckUpdatesResult.Unset

        Try

            ' Awaiting an unfinished delay hands control back to the caller before the blocking
            ' file calls below.
            Await Task.Delay(10) ' 10 ms delay to start up thread.

            ' Check directory existence (should not happen)
            Dim tmpAppUpdateDirectory As String = Path.Combine(_AppInfo.AppData.FullName, "App")
            Dim tmpAppUpdateManifestFile As String = Path.Combine(tmpAppUpdateDirectory, "manifest.xml")
            ' The folder is created before any read, so a first run simply finds no manifest and
            ' goes to the server.
            If Not Directory.Exists(tmpAppUpdateDirectory) Then Directory.CreateDirectory(tmpAppUpdateDirectory)

            ' trying to read local manifest.xml file
            Dim tmpUpdates As obj_AppUpdates = Nothing
            If File.Exists(tmpAppUpdateManifestFile) Then
                Try
                    Dim xmlDoc As XDocument = XDocument.Load(tmpAppUpdateManifestFile)
                    Dim lastCheckElement As System.Xml.Linq.XElement = xmlDoc.Root.Element("LastCheck")

                    ' if <lastcheck> is missing, just ignore it.
                    If lastCheckElement IsNot Nothing AndAlso
                       Not String.IsNullOrEmpty(lastCheckElement.Value) Then
                        ' The stamp is written in the "s" format as UTC and parses back without a
                        ' zone, so subtracting it from UtcNow compares like with like. With a span
                        ' of 7, a check 3 days old reuses the manifest. A span of 0 never does,
                        ' unless the clock has gone back.
                        Dim lastCheckDate As DateTime = DateTime.Parse(lastCheckElement.Value)
                        Dim daysSinceLastCheck As Double = (DateTime.UtcNow - lastCheckDate).TotalDays

                        ' check if more than xx days have passed since the last specified version check
                        If daysSinceLastCheck < ivUpdateTimeSpan Then
                            ' the elapsed time since the last check hasn't exceeded xx days.
                            ' trying to parse tmpAppUpdateManifestFile
                            If Not ParseXML(xmlDoc.ToString, tmpUpdates) Then
                                _EventsLog.Add($"{vbTab}Unable to parse local XML.")
                                tmpUpdates = Nothing
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If

            ' if tmpUpdates is nothing, query the server (the file doesn't exists or the time has passed or the xml file is wrong)
            If tmpUpdates Is Nothing Then
                ' Without connectivity the server is not contacted and the result is NoConnection
                ' alone.
                If Not Await lib_Remote.IsInternetAvailableAsync(My.Settings.InternetProbeServer) Then
                    _CheckUpdatesResult = eCheckUpdatesResult.NoConnection
                    Return False
                End If
                ' updating local file with remote json file
                Dim tmpContent As String = Nothing
                Try
                    Using tmpHttpClient As New HttpClient
                        tmpContent = Await tmpHttpClient.GetStringAsync(_YakServer.AbsoluteUri)
                    End Using
                Catch ex As Exception
                    ' The result is set here, and the empty-content test below then ends the call
                    ' with False. An empty body returns False with the result still Unset.
                    _CheckUpdatesResult = eCheckUpdatesResult.ServerUnreachable
                End Try

                If String.IsNullOrEmpty(tmpContent) Then Return False

                ' parsing server json buffer file
                Dim remoteJsonFile As JArray = JArray.Parse(tmpContent)
                If remoteJsonFile.Count = 0 Then
                    _CheckUpdatesResult = eCheckUpdatesResult.FileUnreachable
                    Return False
                End If
                ' Element 0 is treated as the latest release, and the loop below relies on the
                ' same ordering by taking the first entry whose major equals the running
                ' version's.
                Dim latestVersion As String = remoteJsonFile(0)("version").ToString
                ' Falls back to the running version when no entry shares its major. Example: app
                ' 4.2.0 and versions ["5.1.0","4.3.1","4.2.0"] give latest 5.1.0 and SR 4.3.1.
                Dim tmpLastSRVersion As String = _AppInfo.AppVersion.ToString
                For i As Integer = 0 To remoteJsonFile.Count - 1
                    Dim v As String = remoteJsonFile(i)("version").ToString
                    Dim tmpVersion As Version = Nothing
                    If Version.TryParse(v, tmpVersion) AndAlso
                        tmpVersion.Major = _AppInfo.AppVersion.Major Then
                        tmpLastSRVersion = v
                        Exit For
                    End If
                Next

                tmpUpdates = New obj_AppUpdates
                If Not lib_Parse.VersionTryParse(tmpLastSRVersion, tmpUpdates._LastSRVersion) Then
                    _EventsLog.Add($"{vbTab}Unable to parse remote SR version.")
                    _ErrorDescription = "Server format error."
                    _CheckUpdatesResult = eCheckUpdatesResult.FileSyntaxError
                    Return False
                End If
                If Not lib_Parse.VersionTryParse(latestVersion, tmpUpdates._LastVersion) Then
                    _EventsLog.Add($"{vbTab}Unable to parse remote Version.")
                    _ErrorDescription = "Server format error."
                    _CheckUpdatesResult = eCheckUpdatesResult.FileSyntaxError
                    Return False
                End If

                ' The manifest is rewritten only after both versions parsed. The fresh LastCheck
                ' stamp lets calls within the span skip the server.
                Dim xmlNode As XElement = tmpUpdates.ToXElement
                xmlNode.Add(New XElement("LastCheck", DateTime.UtcNow.ToString("s")))
                xmlNode.Save(tmpAppUpdateManifestFile)

            End If

            _LastSRVersion = tmpUpdates.LastSRVersion
            _LastVersion = tmpUpdates.LastVersion


            ' Only majors are compared. In the example 5 > 4 gives VersionAvailable. A latest
            ' major below the running one is reported as FileSyntaxError, though both versions
            ' have already been stored.
            If _LastVersion.Major > _AppInfo.AppVersion.Major Then
                _CheckUpdatesResult = eCheckUpdatesResult.VersionAvailable
            ElseIf _LastVersion.Major = _AppInfo.AppVersion.Major Then
                _CheckUpdatesResult = eCheckUpdatesResult.VersionUptodate
            Else
                _CheckUpdatesResult = eCheckUpdatesResult.FileSyntaxError
                Return False
            End If


            ' An SR flag is added only when the SR major matches. In the example 4.3.1 > 4.2.0
            ' adds SRAvailable, for a total of 80. Adding equals a bitwise Or here because the
            ' version flag occupies a different bit.
            If _LastSRVersion.Major = _AppInfo.AppVersion.Major Then
                If _LastSRVersion > _AppInfo.AppVersion Then
                    _CheckUpdatesResult = CType(_CheckUpdatesResult + eCheckUpdatesResult.SRAvailable, eCheckUpdatesResult)
                Else
                    _CheckUpdatesResult = CType(_CheckUpdatesResult + eCheckUpdatesResult.SRUptodate, eCheckUpdatesResult)
                End If
            End If

            ' With the Flags attribute the text lists every set name, e.g. "VersionAvailable,
            ' SRAvailable".
            _EventsLog.Add($"{vbTab}{_CheckUpdatesResult.ToString}")

            Return True
        Catch ex As Exception
            ' Any unexpected exception, including one from a constructor that stored an
            ' ErrorDescription and left _AppInfo Nothing, is logged here and its message kept.
            _EventsLog.Add($"{vbTab}{System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.FullName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name}:Exception - {ex.Message}")
            _ErrorDescription = ex.Message
        End Try

        Return False
    End Function

#End Region

End Class
