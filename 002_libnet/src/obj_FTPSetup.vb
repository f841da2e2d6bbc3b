''' <summary>
''' Holds one FTP connection setting (enabled flag, host, port, path, user, password) and moves it
''' to and from XML. Each constructor starts from the values of DefaultProperties through ToDefault.
''' When its input is rejected, a constructor leaves Host as Nothing instead of throwing. IsValid
''' and IsEqual judge the stored values. ToXElement writes them, encrypting User and Password when
''' an obj_CryptoService is given, and the shared ParseXML overloads read such XML back only when
''' its Version major number is 5. The validating, converting and parsing methods catch their own
''' exceptions and report failure as False or Nothing.
''' </summary>
Public Class obj_FTPSetup
    Implements IDisposable
    Private _disposed As Boolean = False
    ''' <summary>
    ''' Wraps a zero handle with ownership set; it is released only through Dispose(True).
    ''' </summary>
    Private _handle As Microsoft.Win32.SafeHandles.SafeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)
    ''' <summary>
    ''' With optToDefault False no defaults are applied, so fields keep type defaults (Nothing, 0,
    ''' False); DefaultProperties relies on this, since calling ToDefault there would recurse back
    ''' into DefaultProperties without end.
    ''' </summary>
    Public Sub New(Optional optToDefault As Boolean = True)
        Try
            If optToDefault = True Then ToDefault(Me)
            Exit Sub
        Catch ex As Exception
            '... nothing todo
        End Try
        ' Reached only if ToDefault threw, because Exit Sub skips this line on success.
        _Host = Nothing
    End Sub

    Public Sub New(item As obj_FTPSetup)
        Try
            ' A Nothing or invalid source skips ToDefault as well, so the new object keeps type
            ' defaults: Enabled False, Port 0, Host Nothing. Because Enabled is False, IsValid on
            ' such an object still returns True.
            If item Is Nothing OrElse Not item.IsValid() Then Throw New Exception

            ToDefault(Me)
            _Enabled = item.Enabled
            _Host = item.Host
            _Port = item.Port
            _Path = item.Path
            _User = item.User
            _Password = item.Password
            Exit Sub
        Catch ex As Exception
            '... nothing todo
        End Try
        _Host = Nothing
    End Sub

    Public Sub New(ivFTPHost As String, ivUser As String, ivPassword As String)
        Try
            ' A blank host rejects the whole input and leaves type defaults; an accepted host
            ' keeps the default Port 21 and the empty default Path.
            If String.IsNullOrWhiteSpace(ivFTPHost) Then Throw New Exception
            ToDefault(Me)
            _Host = ivFTPHost
            _User = ivUser
            _Password = ivPassword
            Exit Sub
        Catch ex As Exception
            '... nothing todo
        End Try
        _Host = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' disposing is True only when called from the public Dispose; _disposed makes repeated calls
    ''' do nothing.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                Me._handle.Dispose()
            End If
            Me._disposed = True
        End If
    End Sub

    Private _Enabled As Boolean
    Public Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property

    Private _Host As String
    Public Property Host As String
        Get
            Return _Host
        End Get
        Set(value As String)
            _Host = value
        End Set
    End Property

    Private _Port As Integer
    Public Property Port As Integer
        Get
            Return _Port
        End Get
        Set(value As Integer)
            _Port = value
        End Set
    End Property

    Private _Path As String
    Public Property Path As String
        Get
            Return _Path
        End Get
        Set(value As String)
            _Path = value
        End Set
    End Property

    Private _User As String
    Public Property User As String
        Get
            Return _User
        End Get
        Set(value As String)
            _User = value
        End Set
    End Property

    Private _Password As String
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    ''' <summary>
    ''' Compares each field in turn and throws at the first difference, which the Catch turns into
    ''' False; a Nothing argument also gives False. For strings, Nothing, empty and whitespace-only
    ''' count as the same blank value, and non-blank values are compared after ToLower, so "ABC"
    ''' matches "abc" and Nothing matches "  ". Enabled and Port must be exactly equal.
    ''' </summary>
    Public Function IsEqual(ByRef iovOtherObj As obj_FTPSetup) As Boolean
        Try
            If iovOtherObj Is Nothing Then Throw New Exception
            If _Enabled <> iovOtherObj.Enabled Then Throw New Exception
            ' Each string field gets three checks: blank against non-blank in each direction, then
            ' the case-insensitive comparison only when both are non-blank, which keeps ToLower
            ' from running on Nothing.
            If String.IsNullOrWhiteSpace(_Host) AndAlso Not String.IsNullOrWhiteSpace(iovOtherObj.Host) Then Throw New Exception
            If Not String.IsNullOrWhiteSpace(_Host) AndAlso String.IsNullOrWhiteSpace(iovOtherObj.Host) Then Throw New Exception
            If Not String.IsNullOrWhiteSpace(_Host) AndAlso Not String.IsNullOrWhiteSpace(iovOtherObj.Host) AndAlso _Host.ToLower <> iovOtherObj.Host.ToLower Then Throw New Exception
            If _Port <> iovOtherObj.Port Then Throw New Exception
            If String.IsNullOrWhiteSpace(_Path) AndAlso Not String.IsNullOrWhiteSpace(iovOtherObj.Path) Then Throw New Exception
            If Not String.IsNullOrWhiteSpace(_Path) AndAlso String.IsNullOrWhiteSpace(iovOtherObj.Path) Then Throw New Exception
            If Not String.IsNullOrWhiteSpace(_Path) AndAlso Not String.IsNullOrWhiteSpace(iovOtherObj.Path) AndAlso _Path.ToLower <> iovOtherObj.Path.ToLower Then Throw New Exception
            If String.IsNullOrWhiteSpace(_User) AndAlso Not String.IsNullOrWhiteSpace(iovOtherObj.User) Then Throw New Exception
            If Not String.IsNullOrWhiteSpace(_User) AndAlso String.IsNullOrWhiteSpace(iovOtherObj.User) Then Throw New Exception
            If Not String.IsNullOrWhiteSpace(_User) AndAlso Not String.IsNullOrWhiteSpace(iovOtherObj.User) AndAlso _User.ToLower <> iovOtherObj.User.ToLower Then Throw New Exception
            If String.IsNullOrWhiteSpace(_Password) AndAlso Not String.IsNullOrWhiteSpace(iovOtherObj.Password) Then Throw New Exception
            If Not String.IsNullOrWhiteSpace(_Password) AndAlso String.IsNullOrWhiteSpace(iovOtherObj.Password) Then Throw New Exception
            If Not String.IsNullOrWhiteSpace(_Password) AndAlso Not String.IsNullOrWhiteSpace(iovOtherObj.Password) AndAlso _Password.ToLower <> iovOtherObj.Password.ToLower Then Throw New Exception
            Return True
        Catch ex As Exception
            '...nothing todo
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A disabled setup is valid whatever its fields hold. When enabled, Host must be non-blank and
    ''' accepted by lib_Parse.UriTryParse or, failing that, lib_Parse.IPAddressTryParse, and Port
    ''' must be above zero, so Port 0 or -1 gives False.
    ''' </summary>
    Public Function IsValid() As Boolean
        Try
            If _Enabled Then
                If String.IsNullOrWhiteSpace(_Host) Then Throw New Exception
                Dim iTmpUri As System.Uri = Nothing
                If Not lib_Parse.UriTryParse(_Host, iTmpUri) Then
                    Dim iTmpIP As System.Net.IPAddress = Nothing
                    ' Returning False here and throwing elsewhere both end in False.
                    If Not lib_Parse.IPAddressTryParse(_Host, iTmpIP) Then Return False
                End If
                If _Port <= 0 Then Throw New Exception
            End If
            Return True
        Catch ex As Exception
            '...nothing todo
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when ToXElement returns Nothing or throws.
    ''' </summary>
    Public Function ToXML(ByRef iovCrypto As obj_CryptoService) As String
        Try
            Dim xmlResult As System.Xml.Linq.XElement = Me.ToXElement(iovCrypto) : If Not xmlResult Is Nothing Then Return xmlResult.ToString
        Catch ex As Exception
            '...nothing todo
        End Try
        Return Nothing
    End Function

    Public Function ToXElement(ByRef iovCrypto As obj_CryptoService) As System.Xml.Linq.XElement
        Try
            ' The root element takes the class name, which ParseXML looks for when reading back.
            Dim xmlResult As New System.Xml.Linq.XElement(Me.GetType.Name)
            ' The version written is this assembly's; ParseXML accepts only major version 5, so
            ' output from an assembly with another major number does not read back.
            xmlResult.Add(New System.Xml.Linq.XElement("Version", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString))
            xmlResult.Add(New System.Xml.Linq.XElement("Enabled", _Enabled.ToString))
            ' Blank Host and Path are omitted rather than written empty; ParseXML then reads them
            ' as Nothing, not the empty default.
            If Not String.IsNullOrWhiteSpace(_Host) Then xmlResult.Add(New System.Xml.Linq.XElement("Host", _Host))
            xmlResult.Add(New System.Xml.Linq.XElement("Port", _Port.ToString))

            If Not String.IsNullOrWhiteSpace(_Path) Then xmlResult.Add(New System.Xml.Linq.XElement("Path", _Path))

            ' Without a crypto service User and Password are written as plain text; with one, each
            ' is passed to EncryptData and the returned string is stored.
            If iovCrypto Is Nothing Then
                If Not String.IsNullOrWhiteSpace(_User) Then xmlResult.Add(New System.Xml.Linq.XElement("User", _User))
                If Not String.IsNullOrWhiteSpace(_Password) Then xmlResult.Add(New System.Xml.Linq.XElement("Password", _Password))
            Else
                Dim iCryptoMessage As String = Nothing
                If Not String.IsNullOrWhiteSpace(_User) Then
                    Dim sTmp As String = iovCrypto.EncryptData(_User, iCryptoMessage)
                    ' A non-blank message from EncryptData counts as failure; the throw makes the
                    ' whole method return Nothing instead of a partial element.
                    If Not String.IsNullOrWhiteSpace(iCryptoMessage) Then Throw New Exception(iCryptoMessage)
                    xmlResult.Add(New System.Xml.Linq.XElement("User", sTmp))
                End If
                If Not String.IsNullOrWhiteSpace(_Password) Then
                    Dim sTmp As String = iovCrypto.EncryptData(_Password, iCryptoMessage)
                    If Not String.IsNullOrWhiteSpace(iCryptoMessage) Then Throw New Exception(iCryptoMessage)
                    xmlResult.Add(New System.Xml.Linq.XElement("Password", sTmp))
                End If
            End If

            Return xmlResult
        Catch ex As Exception
            '...nothing todo
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' On success item is a new object filled from the XML and True is returned; on any failure
    ''' item is set to Nothing and False is returned, so callers must check the result before using
    ''' item.
    ''' </summary>
    Public Shared Function ParseXML(ivNode As System.Xml.Linq.XElement, ByRef item As obj_FTPSetup, iovCrypto As obj_CryptoService) As Boolean
        Try
            If ivNode Is Nothing Then Throw New Exception
            ' Starting from defaults only matters for fields not reassigned below; Host and Path
            ' are always reassigned, so missing ones become Nothing.
            item = New obj_FTPSetup(True)
            Dim sNodeExpected As String = item.GetType.Name
            ' The given node is used if its own name matches the class name ignoring case;
            ' otherwise the first descendant with that exact name is taken, and that search is
            ' case-sensitive.
            Dim nodeItem As System.Xml.Linq.XElement = If(ivNode.Name.LocalName.Equals(sNodeExpected, StringComparison.OrdinalIgnoreCase), ivNode, ivNode.Descendants(sNodeExpected).FirstOrDefault)
            If nodeItem Is Nothing Then Throw New Exception
            Dim sTmp As String = nodeItem.Element("Version")?.Value?.Trim : Dim versionRead As System.Version = Nothing : If String.IsNullOrWhiteSpace(sTmp) OrElse Not System.Version.TryParse(sTmp, versionRead) Then Throw New Exception
            If versionRead.Major = 5 Then
                ' Enabled and Port are passed as properties ByRef, and VB writes the out value
                ' back into the property after the call. Both are required, whereas Host and Path
                ' are optional.
                sTmp = nodeItem.Element("Enabled")?.Value?.Trim : If Not lib_Parse.BooleanTryParse(sTmp, item.Enabled) Then Throw New Exception
                sTmp = nodeItem.Element("Host")?.Value?.Trim : item.Host = sTmp
                sTmp = nodeItem.Element("Port")?.Value?.Trim : If Not lib_Parse.IntegerTryParse(sTmp, item.Port) Then Throw New Exception
                sTmp = nodeItem.Element("Path")?.Value?.Trim : item.Path = sTmp
                If iovCrypto Is Nothing Then
                    item.User = nodeItem.Element("User")?.Value.Trim
                    item.Password = nodeItem.Element("Password")?.Value.Trim
                Else
                    ' A blank user or password was not written, so a missing element is read as
                    ' Nothing, as above, and not decrypted.
                    Dim iCryptoMessage As String = Nothing
                    sTmp = nodeItem.Element("User")?.Value.Trim
                    ' The same message variable serves both decrypt calls, so each result is
                    ' checked straight after its own call.
                    Dim iTmpUser As String = If(sTmp Is Nothing, Nothing, iovCrypto.DecryptData(sTmp, iCryptoMessage)) : If Not String.IsNullOrWhiteSpace(iCryptoMessage) Then Throw New Exception(iCryptoMessage)
                    item.User = iTmpUser
                    sTmp = nodeItem.Element("Password")?.Value.Trim
                    Dim iTmpPassword As String = If(sTmp Is Nothing, Nothing, iovCrypto.DecryptData(sTmp, iCryptoMessage)) : If Not String.IsNullOrWhiteSpace(iCryptoMessage) Then Throw New Exception(iCryptoMessage)
                    item.Password = iTmpPassword
                End If
                Return True
            Else
                Throw New Exception
            End If
        Catch ex As Exception
            '... nothing todo
        End Try
        item = Nothing
        Return False
    End Function

    ''' <summary>
    ''' A blank string is rejected before parsing, and malformed XML makes XElement.Parse throw;
    ''' both give False with item Nothing.
    ''' </summary>
    Public Shared Function ParseXML(ivXMLContent As String, ByRef item As obj_FTPSetup, iovCrypto As obj_CryptoService) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivXMLContent) Then Throw New Exception
            Return ParseXML(System.Xml.Linq.XElement.Parse(ivXMLContent), item, iovCrypto)
        Catch ex As Exception
            '... nothing todo
        End Try
        item = Nothing
        Return False
    End Function

    Public Shared Function DefaultProperties() As obj_FTPSetup
        ' Enabled is True by default, with port 21 and empty strings rather than Nothing.
        Return New obj_FTPSetup(False) With {.Enabled = True, .Host = "", .Port = 21, .Path = "", .User = "", .Password = ""}
    End Function

    ''' <summary>
    ''' Overwrites every property of an existing object in place; ioItem must not be Nothing, and
    ''' the ByRef reference itself is never replaced.
    ''' </summary>
    Public Shared Sub ToDefault(ByRef ioItem As obj_FTPSetup)
        ' A fresh default object is built on each call, so no instance is shared between items.
        Dim defProp As obj_FTPSetup = obj_FTPSetup.DefaultProperties
        ioItem.Enabled = defProp.Enabled
        ioItem.Host = defProp.Host
        ioItem.Port = defProp.Port
        ioItem.Path = defProp.Path
        ioItem.User = defProp.User
        ioItem.Password = defProp.Password
    End Sub
End Class
