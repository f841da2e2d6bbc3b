Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Win32.SafeHandles
''' <summary>
''' This is a Generic container to setup the core database layout.
''' </summary>
Public NotInheritable Class obj_DatabaseSetup
    Implements IDisposable
    Private _disposed As Boolean = False
    Private ReadOnly _handle As SafeFileHandle = New SafeFileHandle(IntPtr.Zero, True)


#Region "public methods"
    ''' <summary>
    ''' Creates a database object with current property values.
    ''' </summary>
    ''' <param name="optToDefault">To set default values after init.</param>
    Sub New(Optional optToDefault As Boolean = True)
        'create a default object to work with.
        Try
            ' With the defaults, a new object has Server "localhost", server login, and no User,
            ' Password, Database or Table. IsValid stays False until Database and Table are set.
            If optToDefault Then
                Call ToDefault(Me)
            End If
        Catch ex As Exception
            'On any error we set a generic object
            Me._Enabled = True
            ' An enabled object with Unset connection fails IsValid, which marks a failed
            ' construction. Fields set before the failure keep their values.
            Me._ConnectionType = eDBConnectionType.Unset
        End Try
    End Sub

    ''' <summary>
    ''' Creates a database object based on a copy of the given object.
    ''' </summary>
    ''' <param name="item"></param>
    Sub New(item As obj_DatabaseSetup)
        'create a default object to work with.
        Try
            ' A Nothing source ends in the Catch and gives the Unset fallback.
            If item Is Nothing Then Throw New ArgumentNullException

            'first we initialize default values
            Call ToDefault(Me)

            'copy the basic properties
            Me._Enabled = item.Enabled
            Me._ConnectionType = item.ConnectionType

            ' Only the fields of the chosen connection type are copied; the rest keep the defaults
            ' from ToDefault. For example, a copied File setup has Server "localhost" whatever the
            ' source held.
            Select Case Me._ConnectionType
                Case eDBConnectionType.Unset
                    'nothing to do here
                Case eDBConnectionType.File
                    Me._File = item.File
                    Me._Database = item.Database
                    Me._Table = item.Table
                Case eDBConnectionType.Server
                    Me._Server = item.Server
                    Me._Database = item.Database
                    Me._Table = item.Table
            End Select

            ' The login type is copied for every connection type, including Unset.
            Me._AuthenticationType = item.AuthenticationType
            ' For Unset or Windows login, User and Password stay Nothing from the defaults.
            Select Case Me._AuthenticationType
                Case eDBAuthenticationType.Unset
                    'nothing to do here
                Case eDBAuthenticationType.Windows
                    'nothing to do here
                Case eDBAuthenticationType.Server
                    'on server authentification we copy the user data
                    Me._User = item.User
                    Me._Password = item.Password
            End Select
        Catch ex As Exception
            'On any error we set a generic object
            Me._Enabled = True
            Me._ConnectionType = eDBConnectionType.Unset
        End Try
    End Sub
    ''' <summary>
    ''' Creates a database object with a given local database
    ''' </summary>
    ''' <param name="ivDatabaseFile"></param>
    Sub New(ivDatabaseFile As FileInfo)
        'create a default object to work with.
        Try
            ' A Nothing file gives the Unset fallback.
            If ivDatabaseFile Is Nothing Then Throw New ArgumentNullException
            Call ToDefault(Me)
            Me._Enabled = True
            Me._ConnectionType = eDBConnectionType.File
            ' A separate FileInfo is built from the full path, so the stored instance is not the
            ' caller's object.
            Me._File = New FileInfo(ivDatabaseFile.FullName)
            ' Database and Table stay Nothing, so IsValid is False until both are set.
            Me._AuthenticationType = eDBAuthenticationType.Windows
        Catch ex As Exception
            'On any error we set a generic object
            Me._Enabled = True
            Me._ConnectionType = eDBConnectionType.Unset
        End Try
    End Sub
    ''' <summary>
    ''' Creates a database object with a given local database
    ''' </summary>
    ''' <param name="ivDatabaseFile"></param>
    ''' <param name="ivUser"></param>
    ''' <param name="ivPassword"></param>
    Sub New(ivDatabaseFile As FileInfo, ivUser As String, ivPassword As String)
        'create a default object to work with.
        Try
            If ivDatabaseFile Is Nothing Then Throw New ArgumentNullException
            Call ToDefault(Me)
            Me._Enabled = True
            Me._ConnectionType = eDBConnectionType.File
            Me._File = New FileInfo(ivDatabaseFile.FullName)
            Me._AuthenticationType = eDBAuthenticationType.Server
            Me._User = ivUser
            Me._Password = ivPassword
        Catch ex As Exception
            'On any error we set a generic object
            Me._Enabled = True
            Me._ConnectionType = eDBConnectionType.Unset
        End Try
    End Sub

    ''' <summary>
    ''' Creates a database object with a given server adress
    ''' </summary>
    ''' <param name="ivDatabaseServer"></param>
    Sub New(ivDatabaseServer As String)
        'create a default object to work with.
        Try
            ' A blank or whitespace server name gives the Unset fallback.
            If String.IsNullOrWhiteSpace(ivDatabaseServer) Then Throw New ArgumentNullException
            Call ToDefault(Me)
            Me._Enabled = True
            Me._ConnectionType = eDBConnectionType.Server
            Me._Server = ivDatabaseServer
            Me._AuthenticationType = eDBAuthenticationType.Windows
        Catch ex As Exception
            'On any error we set a generic object
            Me._Enabled = True
            Me._ConnectionType = eDBConnectionType.Unset
        End Try
    End Sub
    ''' <summary>
    ''' Creates a database object with a given server adress
    ''' </summary>
    ''' <param name="ivDatabaseServer"></param>
    ''' <param name="ivUser"></param>
    ''' <param name="ivPassword"></param>
    Sub New(ivDatabaseServer As String, ivUser As String, ivPassword As String)
        'create a default object to work with.
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseServer) Then Throw New ArgumentNullException
            Call ToDefault(Me)
            Me._Enabled = True
            Me._ConnectionType = eDBConnectionType.Server
            Me._Server = ivDatabaseServer
            Me._AuthenticationType = eDBAuthenticationType.Server
            Me._User = ivUser
            Me._Password = ivPassword
        Catch ex As Exception
            'On any error we set a generic object
            Me._Enabled = True
            Me._ConnectionType = eDBConnectionType.Unset
        End Try
    End Sub

    ''' <summary>
    ''' Dispose resources used by this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Call Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Sub Dispose(disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                Me._handle.Dispose()
                ' Free any other managed objects here.
            End If

            ' Free any unmanaged objects here.
            Me._disposed = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' These are auto-properties. The class reads and writes their backing fields (_Enabled, _File
    ''' and so on) directly, so turning them into explicit properties changes those references.
    ''' </summary>
    Public Property Enabled As Boolean
    Public Property ConnectionType As eDBConnectionType

    Public Property File As FileInfo
    Public Property Server As String
    Public Property AuthenticationType As eDBAuthenticationType
    Public Property User As String
    Public Property Password As String
    Public Property Database As String
    Public Property Table As String

    Public Overloads Function IsEqual(ByRef iovOtherObj As obj_DatabaseSetup) As Boolean
        Try
            'non valid objects are never equal
            If iovOtherObj Is Nothing Then Return False
            'compare all needed properties
            If Not Me._Enabled = iovOtherObj.Enabled Then Return False
            ' After this line both sides share one connection type, so the checks below switch on
            ' this instance only.
            If Not Me._ConnectionType = iovOtherObj.ConnectionType Then Return False
            Select Case Me._ConnectionType
                Case eDBConnectionType.Unset
                    'nothing to check here
                Case eDBConnectionType.File
                    ' Both File values must be Nothing, or both set.
                    If Not (Me._File Is Nothing) = (iovOtherObj.File Is Nothing) Then Return False
                    ' The paths are compared without regard to case.
                    If Not (Me._File Is Nothing OrElse iovOtherObj.File Is Nothing) AndAlso
                        Not Me._File.FullName.ToLower = iovOtherObj.File.FullName.ToLower Then Return False
                    If Not Me._Table = iovOtherObj.Table Then Return False
                Case eDBConnectionType.Server
                    If Not Me._Server = iovOtherObj.Server Then Return False
                    If Not Me._Database = iovOtherObj.Database Then Return False
                    If Not Me._Table = iovOtherObj.Table Then Return False
            End Select
            ' An Unset connection skips the login checks, so two Unset setups with different
            ' logins compare equal.
            Select Case Me._ConnectionType
                Case eDBConnectionType.Unset
                    'nothing to check here
                Case Else
                    If Not Me._AuthenticationType = iovOtherObj.AuthenticationType Then Return False
                    Select Case Me._AuthenticationType
                        Case eDBAuthenticationType.Unset
                            'nothing to check here
                        Case eDBAuthenticationType.Windows
                            'nothing to check here
                        Case eDBAuthenticationType.Server
                            If Not Me._User = iovOtherObj.User Then Return False
                            ' The password is compared as stored in memory, not encrypted.
                            If Not Me._Password = iovOtherObj.Password Then Return False
                    End Select
            End Select

            'OK, here all values are equal
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' returns true if the current instance is valid for usage
    ''' </summary>
    ''' <returns></returns>
    Public Function IsValid() As Boolean
        Try
            ' A disabled setup passes whatever its fields hold.
            If Not Me._Enabled Then Return True 'disabled objects are always valid
            Select Case Me._ConnectionType
                Case eDBConnectionType.Unset
                    Return False 'should be set
                Case eDBConnectionType.File
                    If Me._File Is Nothing Then Return False
                    If String.IsNullOrWhiteSpace(Me._Database) Then Return False
                    If String.IsNullOrWhiteSpace(Me._Table) Then Return False
                Case eDBConnectionType.Server
                    If String.IsNullOrWhiteSpace(Me._Server) Then Return False
                    If String.IsNullOrWhiteSpace(Me._Database) Then Return False
                    If String.IsNullOrWhiteSpace(Me._Table) Then Return False
            End Select

            ' Login fields are not checked, so a server login without User or Password still
            ' passes.
            Return True 'all needed parts are valid if we get here
        Catch ex As Exception
            Return False
        End Try
    End Function

    'import export
    ''' <summary>
    ''' Creates a xml content of this object
    ''' </summary>
    ''' <returns></returns>
    Public Function ToXML(ByRef iovCrypto As obj_CryptoService) As String
        Try
            Dim lvRoot As XElement = Me.ToXElement(iovCrypto)
            If lvRoot IsNot Nothing Then
                Return lvRoot.ToString
            End If
            ' Nothing means ToXElement failed; no partial XML is returned.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the current object as XElement
    ''' </summary>
    ''' <returns></returns>
    Public Function ToXElement(ByRef iovCrypto As obj_CryptoService) As XElement
        Try
            Dim lvError As String = Nothing
            ' The root name is the type name, which ParseXML looks for.
            Dim lvRoot As XElement = New XElement(Me.GetType.Name)

            ' ParseXML accepts only major version 5. XML written by an assembly with another major
            ' version cannot be read back.
            lvRoot.Add(New XElement("Version", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString))
            lvRoot.Add(New XElement("Enabled", Me._Enabled.ToString))
            ' The enum name is written, and it is read back by a case-sensitive Enum.TryParse.
            lvRoot.Add(New XElement("ConnectionType", Me._ConnectionType.ToString))
            ' Only the fields of the current connection type are written, and blank ones are left
            ' out.
            If Me._ConnectionType = eDBConnectionType.File Then
                If Me._File IsNot Nothing Then lvRoot.Add(New XElement("File", Me._File.FullName))
                If Not String.IsNullOrWhiteSpace(Me._Database) Then lvRoot.Add(New XElement("Database", Me._Database))
                If Not String.IsNullOrWhiteSpace(Me._Table) Then lvRoot.Add(New XElement("Table", Me._Table))
            ElseIf Me._ConnectionType = eDBConnectionType.Server Then
                If Not String.IsNullOrWhiteSpace(Me._Server) Then lvRoot.Add(New XElement("Server", Me._Server))
                If Not String.IsNullOrWhiteSpace(Me._Database) Then lvRoot.Add(New XElement("Database", Me._Database))
                If Not String.IsNullOrWhiteSpace(Me._Table) Then lvRoot.Add(New XElement("Table", Me._Table))
            End If
            lvRoot.Add(New XElement("AuthenticationType", Me._AuthenticationType.ToString))
            If Me._AuthenticationType = eDBAuthenticationType.Server Then
                ' Without a crypto service, User and Password are written as plain text.
                If iovCrypto Is Nothing Then
                    If Not String.IsNullOrWhiteSpace(Me._User) Then lvRoot.Add(New XElement("User", Me._User))
                    If Not String.IsNullOrWhiteSpace(Me._Password) Then lvRoot.Add(New XElement("Password", Me._Password))
                Else
                    lvError = Nothing
                    If Not String.IsNullOrWhiteSpace(Me._User) Then
                        Dim lvUserValue As String = iovCrypto.EncryptData(Me._User, lvError)
                        ' Any error text from encrypting aborts the whole export, and the Catch
                        ' returns Nothing.
                        If Not String.IsNullOrWhiteSpace(lvError) Then Throw New Exception(lvError)
                        lvRoot.Add(New XElement("User", lvUserValue))
                    End If
                    If Not String.IsNullOrWhiteSpace(Me._Password) Then
                        Dim lvPasswordValue As String = iovCrypto.EncryptData(Me._Password, lvError)
                        If Not String.IsNullOrWhiteSpace(lvError) Then Throw New Exception(lvError)
                        lvRoot.Add(New XElement("Password", lvPasswordValue))
                    End If
                End If
            End If
            Return lvRoot
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Imports a node
    ''' </summary>
    ''' <param name="ivNode"></param>
    ''' <param name="item"></param>
    ''' <returns></returns>
    Public Shared Function ParseXML(ivNode As XElement, ByRef item As obj_DatabaseSetup, ByRef iovCrypto As obj_CryptoService) As Boolean
        Try
            If ivNode IsNot Nothing Then
                Dim lvElement As XElement = Nothing
                ' Starts from the default values, so fields that the XML does not cover keep them.
                ' For example, a File setup keeps Server "localhost".
                item = New obj_DatabaseSetup
                Dim lvObjectName As String = item.GetType.Name
                ' Takes the node itself if its name matches (ignoring case). Otherwise it takes
                ' the first descendant with exactly this name.
                lvElement = If(ivNode.Name.LocalName.Equals(lvObjectName, StringComparison.OrdinalIgnoreCase), ivNode, ivNode.Descendants(lvObjectName).FirstOrDefault)
                If lvElement IsNot Nothing Then
                    Dim lvVersionValue As String = lvElement.Element("Version")?.Value?.Trim
                    Dim lvVersion As Version = Nothing
                    ' A missing or unparsable Version fails the import.
                    If String.IsNullOrWhiteSpace(lvVersionValue) OrElse Not Version.TryParse(lvVersionValue, lvVersion) Then Throw New Exception
                    Select Case lvVersion.Major
                        Case 5
                            Dim lvValue As String = lvElement.Element("Enabled")?.Value?.Trim
                            If Not lib_Parse.BooleanTryParse(lvValue, item.Enabled) Then Throw New Exception
                            ' If the element is missing, the null-conditional chain yields
                            ' Nothing, which the check below rejects.
                            lvValue = lvElement.Element("ConnectionType")?.Value.Trim
                            ' Enum names must match in case: "Server" parses, "server" does not.
                            If String.IsNullOrWhiteSpace(lvValue) OrElse Not [Enum].TryParse(lvValue, item.ConnectionType) Then Throw New Exception
                            Select Case item.ConnectionType
                                Case eDBConnectionType.Unset
                                    'nothing to do here
                                Case eDBConnectionType.File
                                    lvValue = lvElement.Element("File")?.Value.Trim
                                    If Not lib_Parse.FileInfoTryParse(lvValue, item.File) Then Throw New Exception
                                    item.Database = lvElement.Element("Database")?.Value.Trim
                                    If String.IsNullOrWhiteSpace(item.Database) Then Throw New Exception
                                    item.Table = lvElement.Element("Table")?.Value.Trim
                                    If String.IsNullOrWhiteSpace(item.Table) Then Throw New Exception
                                Case eDBConnectionType.Server
                                    item.Server = lvElement.Element("Server")?.Value.Trim
                                    If String.IsNullOrWhiteSpace(item.Server) Then Throw New Exception
                                    item.Database = lvElement.Element("Database")?.Value.Trim
                                    If String.IsNullOrWhiteSpace(item.Database) Then Throw New Exception
                                    item.Table = lvElement.Element("Table")?.Value.Trim
                                    If String.IsNullOrWhiteSpace(item.Table) Then Throw New Exception
                            End Select
                            lvValue = lvElement.Element("AuthenticationType")?.Value.Trim
                            ' A missing AuthenticationType gives Nothing, which TryParse rejects.
                            If Not [Enum].TryParse(lvValue, item.AuthenticationType) Then Throw New Exception
                            Select Case item.AuthenticationType
                                Case eDBAuthenticationType.Unset
                                    'nothing to do here
                                Case eDBAuthenticationType.Windows
                                    'nothing to do here
                                Case eDBAuthenticationType.Server
                                    ' The crypto argument must match the one given to ToXElement.
                                    ' Plain values read with a crypto service are passed to
                                    ' DecryptData, and encrypted values read without one end up as
                                    ' ciphertext in User and Password.
                                    If iovCrypto IsNot Nothing Then
                                        'we expect that the values for user/password are encrypted
                                        Dim lvError As String = Nothing
                                        lvValue = lvElement.Element("User")?.Value.Trim
                                        item.User = iovCrypto.DecryptData(lvValue, lvError)
                                        If Not String.IsNullOrWhiteSpace(lvError) Then Throw New Exception(lvError)
                                        lvValue = lvElement.Element("Password")?.Value.Trim
                                        item.Password = iovCrypto.DecryptData(lvValue, lvError)
                                        If Not String.IsNullOrWhiteSpace(lvError) Then Throw New Exception(lvError)
                                    Else
                                        item.User = lvElement.Element("User")?.Value.Trim
                                        item.Password = lvElement.Element("Password")?.Value.Trim
                                    End If
                            End Select
                        Case Else
                            ' Any other major version is caught below and reported as False.
                            Throw New NotSupportedException
                            'currently no other version exist
                    End Select
                    Return True
                End If
            End If
        Catch ex As Exception
            'error on parsing of value
        End Try
        ' Every failure path, including a Nothing node or no matching element, hands back Nothing
        ' rather than a partly filled item.
        item = Nothing
        Return False
    End Function
    ''' <summary>
    ''' Imports a node
    ''' </summary>
    ''' <param name="ivXMLContent"></param>
    ''' <param name="item"></param>
    ''' <returns></returns>
    Public Shared Function ParseXML(ivXMLContent As String, ByRef item As obj_DatabaseSetup, ByRef iovCrypto As obj_CryptoService) As Boolean
        Try
            If Not String.IsNullOrWhiteSpace(ivXMLContent) Then
                ' Malformed XML throws in XElement.Parse and ends as False with item set to
                ' Nothing.
                Return obj_DatabaseSetup.ParseXML(XElement.Parse(ivXMLContent), item, iovCrypto)
            End If
        Catch ex As Exception
            'error on parsing
        End Try
        item = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Returns the default properties of this class
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function DefaultProperties() As obj_DatabaseSetup
        ' optToDefault must stay False here. The default constructor calls ToDefault, which calls
        ' this method, so True would recurse without end.
        Dim lvResult As New obj_DatabaseSetup(optToDefault:=False)
        With lvResult
            .Enabled = True
            .ConnectionType = eDBConnectionType.Server
            .File = Nothing
            .Server = "localhost"
            .AuthenticationType = eDBAuthenticationType.Server
            .User = Nothing
            .Password = Nothing
            .Database = Nothing
            .Table = Nothing
        End With
        Return lvResult
    End Function
    ''' <summary>
    ''' Set the values of the given instance to default values
    ''' </summary>
    ''' <param name="item"></param>
    Friend Shared Sub ToDefault(ByRef item As obj_DatabaseSetup)
        ' Each call builds a fresh defaults object, so callers never share one instance.
        With obj_DatabaseSetup.DefaultProperties
            item.Enabled = .Enabled
            item.ConnectionType = .ConnectionType

            item.File = .File
            item.Server = .Server
            item.AuthenticationType = .AuthenticationType
            item.User = .User
            item.Password = .Password
            item.Database = .Database
            item.Table = .Table
        End With
    End Sub

    ''' <summary>
    ''' Unset is value 0, the value a field of this type holds before anything is assigned.
    ''' </summary>
    Public Enum eDBAuthenticationType
        Unset
        Windows
        Server
    End Enum
    Public Enum eDBConnectionType
        Unset
        File
        Server
    End Enum
End Class
