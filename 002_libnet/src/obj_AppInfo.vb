Public NotInheritable Class obj_AppInfo
    Implements IDisposable

    Public Enum eAppType
        Unset = 0
        Free = 1
        Beta = 2
        Commercial = 3
    End Enum

#Region "PROPERTIES"

    Private _disposed As Boolean = False
    ''' <summary>
    ''' Wraps a zero pointer with ownership set; it is released only through Dispose(True).
    ''' </summary>
    Private _handle As Microsoft.Win32.SafeHandles.SafeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)

    ''' <summary>
    ''' INTERNAL USE ONLY
    ''' </summary>
    Private _Type As eAppType

    ''' <summary>
    ''' INTERNAL USE ONLY - THE INSTANCE BEING USED LIKE IF IT WAS A "SINGLETON".
    '''     READ ONLY
    ''' </summary>
    Private _Id As Guid

    ''' <summary>
    ''' READ/WRITE
    ''' </summary>
    Private _Organization As String

    ''' <summary>
    ''' INTERNAL USE ONLY
    ''' </summary>
    Private _Name As String

    ''' <summary>
    ''' INTERNAL USE ONLY
    ''' </summary>
    Private _Copyright As String

    ''' <summary>
    ''' INTERNAL USE ONLY
    ''' </summary>
    Private _AppVersion As Version

    ''' <summary>
    ''' INTERNAL USE ONLY
    ''' </summary>
    Private _Location As IO.DirectoryInfo

    ''' <summary>
    ''' INTERNAL USE ONLY
    ''' </summary>
    Private _AppData As IO.DirectoryInfo

    ''' <summary>
    ''' INTERNAL USE ONLY
    ''' </summary>
    Private _Website As Uri
#End Region

#Region "NEW, IMPLEMENT EQUALS, CLEANUP, DISPOSE"
    ''' <summary>
    ''' Constructor Za TEST
    ''' </summary>
    ''' <param name="optToDefault">INTERNAL USE ONLY
    ''' </param>
    Friend Sub New(Optional ByVal optToDefault As Boolean = True)
        Try
            ' With False the fields keep their language defaults (Unset, Guid.Empty, Nothing),
            ' which match what ToDefault would assign anyway.
            If (optToDefault) Then
                ToDefault(Me)
            End If
        Catch ex As Exception
            ' If defaulting throws, Type is forced to Unset so IsValid reports the instance as
            ' unusable.
            _Type = eAppType.Unset
        End Try
    End Sub

    ''' <summary>
    ''' INTERNAL USE ONLY
    ''' </summary>
    Friend Sub New(item As obj_AppInfo)
        Try
            ' A Nothing source is not an error: the new instance keeps its language defaults and
            ' nothing is thrown.
            If (item IsNot Nothing) Then
                ToDefault(Me)

                ' Guid and enum values copy by value and strings are immutable, so only the
                ' Version, DirectoryInfo and Uri fields below need rebuilding to give the copy its
                ' own objects.
                _Type = item.Type
                _Id = item.Id

                _Organization = item.Organization
                _Name = item.Name
                _Copyright = item.Copyright

                If (item.AppVersion IsNot Nothing) Then
                    ' Rebuilt from its text, so "1.2.3" yields a separate Version with the same
                    ' three components.
                    _AppVersion = New System.Version(item.AppVersion.ToString)
                End If

                If (item.Location IsNot Nothing) Then
                    _Location = New System.IO.DirectoryInfo(item.Location.FullName)
                End If

                If (item.AppData IsNot Nothing) Then
                    _AppData = New System.IO.DirectoryInfo(item.AppData.FullName)
                End If

                If (item.Website IsNot Nothing) Then
                    _Website = New System.Uri(item.Website.AbsoluteUri)
                End If
            End If
        Catch ex As Exception
            ' Fields copied before the failure stay in place, but Unset makes IsValid return False
            ' for the partial copy.
            _Type = eAppType.Unset
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The _disposed flag makes repeat calls do nothing; with disposing False the handle is left
    ''' alone but the instance is still marked disposed.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _handle.Dispose()
            End If
            _disposed = True
        End If
    End Sub

#End Region

#Region "METHODS"

    ''' <summary>
    '''     INTERNAL USE ONLY - DEFAULTS:
    ''' </summary>
    Public Property Type() As eAppType
        Get
            Return _Type
        End Get
        Friend Set
            _Type = Value
        End Set
    End Property

    ''' <summary>
    '''     READ ONLY - THE INSTANCE BEING USED LIKE IF IT WAS A "SINGLETON".
    '''     READ ONLY INTERNAL USE ONLY - DEFAULTS:
    ''' </summary>
    Public Property Id() As Guid
        Get
            Return _Id
        End Get
        Friend Set
            _Id = Value
        End Set
    End Property

    ''' <summary>
    '''     READ/WRITE - DEFAULTS:
    ''' </summary>
    Public Property Organization() As String
        Get
            Return _Organization
        End Get
        Set
            _Organization = value
        End Set
    End Property

    ''' <summary>
    '''     INTERNAL USE ONLY - DEFAULTS:
    ''' </summary>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Friend Set
            _Name = value
        End Set
    End Property

    ''' <summary>
    '''     INTERNAL USE ONLY - DEFAULTS:
    ''' </summary>
    Public Property Copyright() As String
        Get
            Return _Copyright
        End Get
        Friend Set
            _Copyright = value
        End Set
    End Property

    ''' <summary>
    '''     INTERNAL USE ONLY - DEFAULTS:
    ''' </summary>
    Public Property AppVersion() As Version
        Get
            Return _AppVersion
        End Get
        Friend Set
            _AppVersion = value
        End Set
    End Property

    ''' <summary>
    '''     INTERNAL USE ONLY - DEFAULTS:
    ''' </summary>
    Public Property Location() As IO.DirectoryInfo
        Get
            Return _Location
        End Get
        Friend Set
            _Location = value
        End Set
    End Property

    ''' <summary>
    '''     INTERNAL USE ONLY - DEFAULTS:
    ''' </summary>
    Public Property AppData() As IO.DirectoryInfo
        Get
            Return _AppData
        End Get
        Friend Set
            _AppData = value
        End Set
    End Property

    ''' <summary>
    '''     INTERNAL USE ONLY - DEFAULTS:
    ''' </summary>
    Public Property Website() As Uri
        Get
            Return _Website
        End Get
        Friend Set
            _Website = value
        End Set
    End Property

    Public Function IsValid() As Boolean
        Try
            If (_Type = eAppType.Unset) Then Return False
            If (_Id = Guid.Empty) Then Return False
            If (String.IsNullOrWhiteSpace(_Organization)) Then Return False
            If (String.IsNullOrWhiteSpace(_Name)) Then Return False
            If (_AppVersion Is Nothing) Then Return False
            If (_Location Is Nothing) Then Return False
            If (_AppData Is Nothing) Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    '''     INTERNAL USE ONLY
    ''' </summary>
    Public Function ProductHome() As Uri
        ' Spaces become underscores and the name is lowercased, so "My Tool" becomes "my_tool";
        ' throws if Name or Website is Nothing.
        Dim app_product As String = _Name.Replace(" ", "_").ToLower()

        ' Every trailing slash is removed so the joined URL never contains "//" between the site
        ' and the product segment.
        Dim sProductWebsite As String = _Website.AbsoluteUri.TrimEnd("/"c)
        Return New Uri($"{sProductWebsite}/{app_product}")
    End Function

    ''' <summary>
    '''     INTERNAL USE ONLY
    ''' </summary>
    Public Function ProductVersion() As Uri
        Dim sWebsite = ProductHome()
        ' Only the major number is appended, so version 2.5.1 adds "/2" after the product segment;
        ' the whole URL is then lowercased, including any mixed-case path in Website.
        Return New Uri($"{sWebsite.AbsoluteUri}/{_AppVersion.Major.ToString}".ToLower())
    End Function

    ''' <summary>
    '''     INTERNAL USE ONLY
    ''' </summary>
    Public Function ProductHelp() As Uri
        Dim sWebsite = ProductVersion()
        ' Help and Files are sibling segments under the same version URL.
        Return New Uri($"{sWebsite.AbsoluteUri}/help".ToLower())
    End Function

    ''' <summary>
    '''     INTERNAL USE ONLY
    ''' </summary>
    Public Function ProductFiles() As Uri
        Dim sWebsite = ProductVersion()
        Return New Uri($"{sWebsite.AbsoluteUri}/files".ToLower())
    End Function

    ''' <summary>
    '''     LOCAL USE ONLY - RETURNS ITEM AS XML
    ''' </summary>
    Friend Function ToXML() As String
        Try
            ' ToXElement returns Nothing on failure, and the null-conditional turns that into
            ' Nothing here rather than an exception.
            Return ToXElement()?.ToString
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''     LOCAL USE ONLY - RETURNS ITEM AS XELEMENT
    ''' </summary>
    Friend Function ToXElement() As XElement
        Try
            ' The root element takes the runtime type name, so it reads "obj_AppInfo".
            Dim output = New XElement(Me.GetType.Name)

            ' Records the version of the executing assembly, not AppVersion, so the XML shows
            ' which library build wrote it.
            output.Add(New XElement("Version", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString))

            ' Id and Type are always written, even as an empty Guid or Unset; the fields below are
            ' omitted when blank or Nothing, so a missing element means an unset value.
            output.Add(New XElement(NameOf(obj_AppInfo.Id), _Id.ToString))
            output.Add(New XElement(NameOf(obj_AppInfo.Type), _Type.ToString))

            ' Element names come from NameOf, so they match the keys TryParse accepts once
            ' lowercased.
            If (Not String.IsNullOrWhiteSpace(_Organization)) Then output.Add(New XElement(NameOf(obj_AppInfo.Organization), _Organization))
            If (Not String.IsNullOrWhiteSpace(_Name)) Then output.Add(New XElement(NameOf(obj_AppInfo.Name), _Name))
            If (Not String.IsNullOrWhiteSpace(_Copyright)) Then output.Add(New XElement(NameOf(obj_AppInfo.Copyright), _Copyright))

            If (_AppVersion IsNot Nothing) Then output.Add(New XElement(NameOf(obj_AppInfo.AppVersion), _AppVersion.ToString))
            If (_Location IsNot Nothing) Then output.Add(New XElement(NameOf(obj_AppInfo.Location), _Location.FullName))
            If (_AppData IsNot Nothing) Then output.Add(New XElement(NameOf(obj_AppInfo.AppData), _AppData.FullName))
            If (_Website IsNot Nothing) Then output.Add(New XElement(NameOf(obj_AppInfo.Website), _Website.AbsoluteUri))

            Return output
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function TryParse(ivArgs As Object, ByRef item As obj_AppInfo) As Boolean
        Try
            ' The throw is caught below, so a Nothing argument ends with item set to Nothing and a
            ' False result.
            If (ivArgs Is Nothing) Then Throw New ArgumentException("ivArgs = Nothing")

            If (TypeOf ivArgs Is obj_AppInfo) Then
                Dim value As obj_AppInfo = ivArgs
                ' A deep copy is returned rather than the same reference, so later changes to item
                ' leave the source untouched.
                item = New obj_AppInfo(value)
                Return True
            End If

            If (TypeOf ivArgs Is Array) Then
                '   Array input handler
                Dim value As Array = ivArgs
                ' Starts from defaults; the result is True whatever the entries contained, so
                ' callers should still check IsValid.
                item = New obj_AppInfo(True)

                For index = 0 To (value.Length - 1)
                    '   Process each item in the array
                    Dim iItem As String() = value(index).Split("="c, 2)

                    ' Splitting with a count of 2 keeps any further "=" in the value, so
                    ' "Name=a=b" gives key "name" and value "a=b"; entries without "=" are
                    ' skipped.
                    If (iItem.Length >= 2) Then
                        ' Only the key is lowercased and nothing is trimmed, so "APPVERSION=1.0"
                        ' matches but " name=x" does not; a later duplicate key overwrites an
                        ' earlier one.
                        Dim key = iItem(0).ToLower
                        Dim iVal = iItem(1)

                        Select Case key
                            ' Case-insensitive, and numeric text such as "3" is also accepted; on
                            ' failure the out argument is reset to Unset.
                            Case NameOf(obj_AppInfo.Type).ToLower : [Enum].TryParse(Of eAppType)(iVal, True, item._Type)
                            Case NameOf(obj_AppInfo.Id).ToLower : lib_Parse.GuidTryParse(iVal, item._Id)
                            Case NameOf(obj_AppInfo.Organization).ToLower : item._Organization = iVal
                            Case NameOf(obj_AppInfo.Name).ToLower : item._Name = iVal
                            Case NameOf(obj_AppInfo.Copyright).ToLower : item._Copyright = iVal
                            Case NameOf(obj_AppInfo.AppVersion).ToLower : lib_Parse.VersionTryParse(iVal, item._AppVersion)
                            Case NameOf(obj_AppInfo.Location).ToLower : lib_Parse.DirectoryInfoTryParse(iVal, item._Location)
                            Case NameOf(obj_AppInfo.AppData).ToLower : lib_Parse.DirectoryInfoTryParse(iVal, item._AppData)
                            Case NameOf(obj_AppInfo.Website).ToLower : lib_Parse.UriTryParse(iVal, item._Website)
                        End Select
                    End If
                Next

                Return True
            End If
        Catch ex As Exception
        End Try
        ' Reached on any exception and also when the input is neither an obj_AppInfo nor an Array,
        ' since neither branch matched.
        item = Nothing
        Return False
    End Function

    Friend Shared Function DefaultProperties() As obj_AppInfo
        ' Must pass False: True would call ToDefault, which calls DefaultProperties again,
        ' recursing without end.
        Dim result = New obj_AppInfo(False)
        With result
            ._Type = eAppType.Unset
            ._Id = Guid.Empty

            ._Organization = Nothing
            ._Name = Nothing
            ._Copyright = Nothing

            ._AppVersion = Nothing
            ._Location = Nothing
            ._AppData = Nothing
            ._Website = Nothing
        End With

        Return result
    End Function

    ''' <summary>
    ''' Only fields are changed, not the reference, and a new defaults object is built on each call;
    ''' every field is overwritten, including optional ones.
    ''' </summary>
    Friend Shared Sub ToDefault(ByRef item As obj_AppInfo)
        Dim defaults = DefaultProperties()

        With item
            ._Type = defaults.Type
            ._Id = defaults.Id

            ._Organization = defaults.Organization
            ._Name = defaults.Name
            ._Copyright = defaults.Copyright

            ._AppVersion = defaults.AppVersion
            ._Location = defaults.Location
            ._AppData = defaults.AppData
            ._Website = defaults.Website
        End With
    End Sub
#End Region

End Class
