' Holds one licence record (user, application name and type, major version, licence type, device
' id and three UTC dates) and moves it to and from a flat XML element. ToXElement and ToXML write
' the record under short element names together with the executing assembly's version. The two
' ParseXML overloads read that shape back and reject input whose version major is not 5 or whose
' required elements fail to parse. DefaultProperties and ToDefault share one set of blank values
' that the constructors apply. The conversion and check methods catch every exception and return
' False or Nothing instead of throwing.
Imports System.Reflection

''' <summary>
''' Licence definitions
''' </summary>
''' <remarks>
''' WARNING:
''' 1. NEVER CHANGE ENUM VALUES!!! (i.e. {eLicenseType.Subscription, eLicenseType.Perpetual})
''' 2. DEFAULT ENUM VALUES AS FOLLOW:
'''    eAppType: Unset = 0
'''    eLicenseType: Unset = 0 => MUST START WITH Unset = 0
''' </remarks>
<Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True)>
Public NotInheritable Class obj_LicenseProperties
    Implements IDisposable

#Region "Enums"

    ''' <summary>
    ''' Unset = 0 is what an unassigned field holds, and IsValid treats it as invalid. ToXElement
    ''' writes members by name through ToString, and ParseXML reads them back by name, so renaming a
    ''' member breaks parsing of XML already stored.
    ''' </summary>
    Public Enum eLicenseType
        Unset = 0
        Subscription = 1
        Perpetual = 2
        sa = 3
    End Enum

#End Region 'Enums

#Region "Dispose Interface implementation"

    'Dispose interface
    Private _disposed As Boolean = False
    ''' <summary>
    ''' This handle wraps IntPtr.Zero and owns it (second argument True). It is the only resource
    ''' Dispose(True) releases.
    ''' </summary>
    Private ReadOnly _handle As Microsoft.Win32.SafeHandles.SafeFileHandle =
        New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The _disposed flag makes repeated calls harmless. Only an explicit Dispose call passes True
    ''' and disposes the handle.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If _disposed Then Exit Sub

        If disposing Then
            _handle.Dispose()
        End If

        _disposed = True
    End Sub

#End Region 'Dispose Interface implementation

#Region "Properties"

    ''' <summary>
    ''' Backing fields. The constructors and ToDefault write some of them directly, bypassing the
    ''' setters.
    ''' </summary>
    Private _User As String
    Private _AppName As String
    Private _AppType As obj_AppInfo.eAppType
    Private _MajorVersion As Integer
    Private _Type As eLicenseType
    Private _DeviceId As String
    Private _ExpirationDate As Date
    Private _LastUsage As Date
    Private _LastSyncDate As Date

    Public Property User As String
        Get
            Return _User
        End Get
        Friend Set(value As String)
            _User = value
        End Set
    End Property

    Public Property AppName As String
        Get
            Return _AppName
        End Get
        Friend Set(value As String)
            _AppName = value
        End Set
    End Property

    Public Property AppType As obj_AppInfo.eAppType
        Get
            Return _AppType
        End Get
        Friend Set(value As obj_AppInfo.eAppType)
            _AppType = value
        End Set
    End Property

    Public Property MajorVersion As Integer
        Get
            Return _MajorVersion
        End Get
        Set(value As Integer)
            _MajorVersion = value
        End Set
    End Property

    Public Property Type As eLicenseType
        Get
            Return _Type
        End Get
        Friend Set(value As eLicenseType)
            _Type = value
        End Set
    End Property

    Friend Property DeviceId As String
        Get
            Return _DeviceId
        End Get
        Set(value As String)
            _DeviceId = value
        End Set
    End Property

    ''' <summary>
    ''' Every date setter stores the value converted to UTC, so the getter's ToUniversalTime leaves
    ''' it unchanged. A Date of Unspecified kind passed in is treated as local time and shifted.
    ''' </summary>
    Friend Property ExpirationDate As Date
        Get
            Return _ExpirationDate.ToUniversalTime
        End Get
        Set(value As Date)
            _ExpirationDate = value.ToUniversalTime
        End Set
    End Property

    Friend Property LastUsage As Date
        Get
            Return _LastUsage.ToUniversalTime
        End Get
        Set(value As Date)
            _LastUsage = value.ToUniversalTime
        End Set
    End Property

    Friend Property LastSyncDate As Date
        Get
            Return _LastSyncDate.ToUniversalTime
        End Get
        Set(value As Date)
            _LastSyncDate = value.ToUniversalTime
        End Set
    End Property

#End Region 'Properties

#Region "Public methods"

    ''' <summary>
    ''' Returns False for a Nothing argument, on the first field that differs, or on any exception.
    ''' User and AppName compare ignoring case. A Nothing name equals an empty one, because VB
    ''' string comparison treats Nothing as "".
    ''' </summary>
    Friend Function IsEqual(ByRef iovOtherObj As obj_LicenseProperties, Optional optCheckUsage As Boolean = True) As Boolean
        Try
            If iovOtherObj Is Nothing Then Return False
            If (_User?.ToLower <> iovOtherObj.User?.ToLower) Then Return False
            If (_AppName?.ToLower <> iovOtherObj.AppName?.ToLower) Then Return False
            If _AppType <> iovOtherObj.AppType Then Return False
            If _MajorVersion <> iovOtherObj.MajorVersion Then Return False
            If _Type <> iovOtherObj.Type Then Return False
            If _DeviceId <> iovOtherObj.DeviceId Then Return False
            ' Dates match within 60 seconds. For example, 12:00:00 against 12:00:59 passes, but
            ' 12:00:00 against 12:01:01 fails.
            If Math.Abs((_ExpirationDate - iovOtherObj.ExpirationDate).TotalSeconds) > 60 Then Return False

            ' With optCheckUsage False, only the identity fields and the expiration date are
            ' compared, so usage and sync timestamps may drift.
            If optCheckUsage Then
                If Math.Abs((_LastUsage - iovOtherObj.LastUsage).TotalSeconds) > 60 Then Return False
                If Math.Abs((_LastSyncDate - iovOtherObj.LastSyncDate).TotalSeconds) > 60 Then Return False
            End If

            Return True
        Catch ex As Exception

        End Try

        Return False
    End Function

    ''' <summary>
    ''' A record is usable only with a non-blank user, app name and device id, and with both enum
    ''' types set to something other than Unset.
    ''' </summary>
    Friend Function IsValid() As Boolean
        Try
            If String.IsNullOrWhiteSpace(_User) Then Return False
            If String.IsNullOrWhiteSpace(_AppName) Then Return False
            If _AppType = obj_AppInfo.eAppType.Unset Then Return False
            If _MajorVersion < 0 Then Return False
            If _Type = eLicenseType.Unset Then Return False
            If String.IsNullOrWhiteSpace(_DeviceId) Then Return False

            Return True
        Catch ex As Exception

        End Try

        Return False
    End Function

#End Region 'Public methods

#Region "Helper Methods"

    ''' <summary>
    ''' Export license as XML
    ''' </summary>
    ''' <returns>Properties XML</returns>
    ''' <remarks></remarks>
    Friend Function ToXML() As String
        Try
            Dim lvXEl As XElement = ToXElement()

            Return lvXEl?.ToString
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Export license as XML
    ''' </summary>
    ''' <returns>Properties XElement</returns>
    ''' <remarks></remarks>
    Friend Function ToXElement() As XElement
        Try
            ' The "v" element carries the executing assembly's version. ParseXML later requires
            ' its major part to be 5.
            Dim xRoot As XElement = New XElement("root")
            xRoot.Add(New XElement("v",
                                   Assembly.GetExecutingAssembly.GetName.Version.ToString))

            ' k1, k2 and d1 are left out when blank. ParseXML then reads them back as Nothing, so
            ' a round trip turns an empty or whitespace value into Nothing.
            If Not String.IsNullOrWhiteSpace(_User) Then xRoot.Add(New XElement("k1", _User))
            If Not String.IsNullOrWhiteSpace(_AppName) Then xRoot.Add(New XElement("k2", _AppName))
            ' Enums are written by member name, for example "Perpetual", which ParseXML reads with
            ' a case-insensitive Enum.TryParse.
            xRoot.Add(New XElement("k3", _AppType.ToString))
            xRoot.Add(New XElement("k4", _MajorVersion.ToString))
            xRoot.Add(New XElement("k5", _Type.ToString))

            If Not String.IsNullOrWhiteSpace(_DeviceId) Then xRoot.Add(New XElement("d1", _DeviceId))
            ' All three dates are written in UTC.
            xRoot.Add(New XElement("t1", lib_Utils.FormatDate(_ExpirationDate.ToUniversalTime)))
            xRoot.Add(New XElement("t2", lib_Utils.FormatDate(_LastUsage.ToUniversalTime)))
            xRoot.Add(New XElement("t3", lib_Utils.FormatDate(_LastSyncDate.ToUniversalTime)))

            Return xRoot
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Parse XML to object
    ''' </summary>
    ''' <param name="ivNode">XML Node</param>
    ''' <param name="item">Destination object</param>
    ''' <returns>Is valid/successful</returns>
    ''' <remarks></remarks>
    Friend Shared Function ParseXML(ByVal ivNode As XElement,
                                    ByRef item As obj_LicenseProperties) As Boolean

        ' Any failure jumps to the catch and then to the lines that set item to Nothing. The
        ' caller therefore never receives a half-filled object.
        Try
            If ivNode Is Nothing Then Throw New Exception

            item = New obj_LicenseProperties

            Const lcRootNodeName As String = "root"

            ' Accepts either the root element itself, matched by name ignoring case, or the first
            ' descendant named exactly "root". For example, <wrap><root>…</root></wrap> also
            ' parses.
            Dim xRoot As XElement =
                    If(ivNode.Name.LocalName.Equals(lcRootNodeName,
                                                    StringComparison.OrdinalIgnoreCase),
                       ivNode,
                       ivNode.Descendants(lcRootNodeName).FirstOrDefault)
            If xRoot Is Nothing Then Throw New Exception

            ' The version element is mandatory. A missing, blank or unparsable value, or a major
            ' number other than 5, rejects the whole input.
            Dim lvStr As String = xRoot.Element("v")?.Value?.Trim
            Dim lvV As Version = Nothing
            If String.IsNullOrWhiteSpace(lvStr) OrElse
                    Not Version.TryParse(lvStr, lvV) Then Throw New Exception

            If lvV.Major <> 5 Then Throw New Exception


            ' k1, k2 and d1 are optional. A missing element gives Nothing through the
            ' null-conditional chain.
            lvStr = xRoot.Element("k1")?.Value?.Trim
            item.User = lvStr
            lvStr = xRoot.Element("k2")?.Value?.Trim
            item.AppName = lvStr
            lvStr = xRoot.Element("k3")?.Value?.Trim
            ' Passing the property ByRef makes VB copy the parsed value back through the Friend
            ' setter.
            If Not [Enum].TryParse(lvStr,
                                   True,
                                   item.AppType) Then Throw New Exception

            ' k3, k4, k5 and the three dates are required. A missing element passes Nothing to the
            ' TryParse call, which is expected to fail and reject the input.
            lvStr = xRoot.Element("k4")?.Value?.Trim
            If Not lib_Parse.IntegerTryParse(lvStr,
                                             item.MajorVersion) Then Throw New Exception


            lvStr = xRoot.Element("k5")?.Value?.Trim
            If Not [Enum].TryParse(lvStr,
                                   True,
                                   item.Type) Then Throw New Exception
            lvStr = xRoot.Element("d1")?.Value?.Trim
            item.DeviceId = lvStr

            'Dates
            lvStr = xRoot.Element("t1")?.Value?.Trim
            ' Dates go through the setters, so each parsed value is stored converted to UTC.
            If Not lib_Parse.DateTryParse(lvStr, item.ExpirationDate) Then Throw New Exception
            lvStr = xRoot.Element("t2")?.Value?.Trim
            If Not lib_Parse.DateTryParse(lvStr, item.LastUsage) Then Throw New Exception
            lvStr = xRoot.Element("t3")?.Value?.Trim
            If Not lib_Parse.DateTryParse(lvStr, item.LastSyncDate) Then Throw New Exception

            Return True
        Catch ex As Exception

        End Try

        item = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Parse XML to object
    ''' </summary>
    ''' <param name="ivXMLContent">XML content</param>
    ''' <param name="item">Destination object</param>
    ''' <returns>Is valid/successful</returns>
    ''' <remarks></remarks>
    Friend Shared Function ParseXML(ByVal ivXMLContent As String,
                                    ByRef item As obj_LicenseProperties) As Boolean

        ' Malformed XML makes XElement.Parse throw. That exception is caught here, so the overload
        ' only returns False.
        Try
            If String.IsNullOrWhiteSpace(ivXMLContent) Then Throw New Exception
            Return ParseXML(XElement.Parse(ivXMLContent), item)
        Catch ex As Exception

        End Try

        item = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Init with default values
    ''' </summary>
    ''' <returns>obj_LicenseProperties object with default values</returns>
    ''' <remarks></remarks>
    Friend Shared Function DefaultProperties() As obj_LicenseProperties
        ' Uses New(False) so that this constructor does not call ToDefault. ToDefault itself calls
        ' DefaultProperties, and the default constructor would recurse without end. MajorVersion =
        ' Nothing sets the Integer to 0.
        Return New obj_LicenseProperties(False) With {.User = Nothing,
                                                      .AppName = Nothing,
                                                      .AppType = obj_AppInfo.eAppType.Unset,
                                                      .MajorVersion = Nothing,
                                                      .Type = eLicenseType.Unset,
                                                      .DeviceId = Nothing,
                                                      .ExpirationDate = md_Util.Date_MinValue,
                                                      .LastUsage = md_Util.Date_MinValue,
                                                      .LastSyncDate = md_Util.Date_MinValue}
    End Function

    ''' <summary>
    ''' Recover default values from class
    ''' </summary>
    ''' <param name="item">Destination object</param>
    ''' <remarks></remarks>
    Friend Shared Sub ToDefault(ByRef item As obj_LicenseProperties)
        ' Resets each field through its setter to the values built by DefaultProperties. A Nothing
        ' item throws here, because this method has no catch.
        Dim item_default As obj_LicenseProperties = DefaultProperties()

        item.User = item_default.User
        item.AppName = item_default.AppName
        item.AppType = item_default.AppType
        item.MajorVersion = item_default.MajorVersion
        item.Type = item_default.Type
        item.DeviceId = item_default.DeviceId
        item.ExpirationDate = item_default.ExpirationDate
        item.LastUsage = item_default.LastUsage
        item.LastSyncDate = item_default.LastSyncDate
    End Sub

#End Region 'Helper Methods

#Region "Constructor"

    ''' <summary>
    ''' ToDefault runs by default. Passing False leaves every field at its type default, which
    ''' DefaultProperties relies on to avoid recursion.
    ''' </summary>
    Friend Sub New(Optional optToDefault As Boolean = True)
        Try
            If optToDefault Then ToDefault(Me)
        Catch ex As Exception
            ' On failure only AppName is cleared, which is enough to make IsValid return False.
            _AppName = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Copies every field from item after resetting to defaults. If item is Nothing, the throw
    ''' leaves AppName cleared, so the new object fails IsValid.
    ''' </summary>
    Friend Sub New(item As obj_LicenseProperties)
        Try
            If item Is Nothing Then Throw New Exception

            ToDefault(Me)

            _User = item.User
            _AppName = item.AppName
            _AppType = item.AppType
            _MajorVersion = item.MajorVersion
            _Type = item.Type
            _DeviceId = item.DeviceId
            ' These read through the getters, so the copied dates are already in UTC.
            _ExpirationDate = item.ExpirationDate
            _LastUsage = item.LastUsage
            _LastSyncDate = item.LastSyncDate
        Catch ex As Exception
            _AppName = Nothing
        End Try
    End Sub

#End Region 'Constructor

End Class
