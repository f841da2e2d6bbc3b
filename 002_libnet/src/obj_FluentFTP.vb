' Wraps a FluentFTP FtpClient around the settings held in an obj_FTPSetup and offers directory and
' file operations that report failure through a ByRef error string instead of throwing. Every
' remote operation first calls Connect, which reuses a connected client or builds a new one from
' Setup's host, user, password and port, so Setup must be filled before any remote call. File
' operations move the working directory to Setup.Path when it differs, while directory operations
' and renames strip a leading host prefix through RemoveHost. Dispose releases the client together
' with the handle.
Imports System.IO
Imports FluentFTP
Public Class obj_FluentFTP
    Implements IDisposable
    Private _disposed As Boolean = False
    Private _handle As Microsoft.Win32.SafeHandles.SafeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)
    ''' <summary>
    ''' Passing False leaves Setup as Nothing; DefaultProperties relies on this, because calling
    ''' ToDefault here would call DefaultProperties again and recurse without end.
    ''' </summary>
    Public Sub New(Optional optToDefault As Boolean = True)
        Try
            If optToDefault Then
                ToDefault(Me)
            End If
        Catch ex As Exception
            _Setup = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Copies another instance's settings into a new obj_FTPSetup. A Nothing item leaves Setup as
    ''' Nothing, and an item without Setup keeps the default setup. Any exception resets Setup to
    ''' Nothing.
    ''' </summary>
    Public Sub New(item As obj_FluentFTP)
        Try
            If item IsNot Nothing Then
                ToDefault(Me)
                If item.Setup IsNot Nothing Then _Setup = New obj_FTPSetup(item.Setup)
            End If
        Catch ex As Exception
            _Setup = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' A blank host leaves Setup as Nothing; otherwise Port and Path keep their default values and
    ''' only host and credentials are set.
    ''' </summary>
    Public Sub New(ivFTPHost As String, ivUser As String, ivPassword As String)
        Try
            If String.IsNullOrWhiteSpace(ivFTPHost) = False Then
                ToDefault(Me)
                _Setup.Host = ivFTPHost
                _Setup.User = ivUser
                _Setup.Password = ivPassword
            End If
        Catch ex As Exception
            _Setup = Nothing
        End Try
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' _disposed makes repeated calls harmless. On a single-line If, every colon-separated
    ''' statement belongs to the Then branch, so both releases depend on disposing.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If _disposed = False Then
            ' The handle and the client connection are released here, only on an explicit Dispose.
            If disposing Then _handle.Dispose() : _Connection?.Dispose()
            _disposed = True
        End If
    End Sub
    Public Property Setup As obj_FTPSetup = Nothing
    Public ReadOnly Property Connection As FtpClient = Nothing
    ''' <summary>
    ''' Compares only the Setup objects; if this instance has no Setup, the resulting exception is
    ''' swallowed and the result is False.
    ''' </summary>
    Public Function IsEqual(ByRef iovOtherObj As obj_FluentFTP) As Boolean
        Try
            If iovOtherObj IsNot Nothing Then If _Setup.IsEqual(iovOtherObj.Setup) Then Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    Public Function IsValid() As Boolean
        Try
            If _Setup IsNot Nothing Then If _Setup.IsValid = True Then Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds host, then Setup.Path, then the local file name. Host gains a trailing slash if
    ''' missing, and a Path of "/in" becomes "in/", so a file a.txt ends as Host + "/in/a.txt". A
    ''' string that Uri cannot parse returns Nothing.
    ''' </summary>
    Public Function ToRemoteLocation(ivLocalFile As FileInfo) As Uri
        Try
            If ivLocalFile IsNot Nothing Then
                Dim vURI As String = _Setup.Host
                If vURI.EndsWith("/") = False Then vURI += "/"
                If String.IsNullOrWhiteSpace(_Setup.Path) = False Then
                    Dim vPath As String = _Setup.Path + "/"
                    If vPath.StartsWith("/") Then vPath = vPath.Substring(1)
                    If vPath.EndsWith("/") = False Then vPath += "/"
                    vURI += vPath
                End If
                vURI += ivLocalFile.Name
                Return New Uri(vURI)
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The client is rebuilt only when absent or disconnected, and the stale one is disposed first.
    ''' A missing Setup or a connection failure yields False with the exception message.
    ''' </summary>
    Public Function Connect(ByRef iovErrDescription As String) As Boolean
        iovErrDescription = Nothing
        Try
            If _Connection Is Nothing OrElse _Connection.IsConnected = False Then
                _Connection?.Dispose()
                _Connection = New FtpClient(_Setup.Host, _Setup.User, _Setup.Password, _Setup.Port)
                _Connection.Connect()
            End If
            Return _Connection.IsConnected
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns False with no error text when there was no connected client, so callers can tell
    ''' "nothing to do" from a failure.
    ''' </summary>
    Public Function Disconnect(ByRef iovErrDescription As String) As Boolean
        iovErrDescription = Nothing
        Try
            If (_Connection IsNot Nothing AndAlso _Connection.IsConnected) Then
                _Connection.Disconnect()
                Return (_Connection.IsConnected = False)
            End If
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' DirectoryExists resets the error string, so text present after it returns False means the
    ''' check failed rather than the directory being missing. The create call's True argument also
    ''' creates missing parent directories, and the final DirectoryExists confirms the result.
    ''' </summary>
    Public Function DirectoryCreate(ByRef iovErrDescription As String, ivRemotePath As String) As Boolean
        iovErrDescription = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivRemotePath) = False AndAlso Connect(iovErrDescription) Then
                If DirectoryExists(iovErrDescription, ivRemotePath) = False Then
                    If String.IsNullOrWhiteSpace(iovErrDescription) = False Then Return False
                    RemoveHost(ivRemotePath)
                    _Connection.CreateDirectory(ivRemotePath, True)
                End If
                Return DirectoryExists(iovErrDescription, ivRemotePath)
            End If
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return False
    End Function
    Public Function DirectoryDelete(ByRef iovErrDescription As String, ivRemotePath As String) As Boolean
        iovErrDescription = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivRemotePath) = False AndAlso Connect(iovErrDescription) Then
                If DirectoryExists(iovErrDescription, ivRemotePath) Then
                    If String.IsNullOrWhiteSpace(iovErrDescription) = False Then Return False
                    RemoveHost(ivRemotePath)
                    ' Casting -1 sets every bit of the FtpListOption flags.
                    _Connection.DeleteDirectory(ivRemotePath, CType(-1, FtpListOption))
                End If
                ' Checks through the client directly, after the host prefix has been stripped from
                ' the path.
                Return (_Connection.DirectoryExists(ivRemotePath) = False)
            End If
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' RemoveHost rewrites only this method's copy of the path, since the parameter is ByVal.
    ''' </summary>
    Public Function DirectoryExists(ByRef iovErrDescription As String, ivRemotePath As String) As Boolean
        iovErrDescription = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivRemotePath) = False AndAlso Connect(iovErrDescription) Then
                RemoveHost(ivRemotePath)
                Return _Connection.DirectoryExists(ivRemotePath)
            End If
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The local target is the folder path plus "\" plus the remote name, and the remote name is
    ''' resolved relative to Setup.Path.
    ''' </summary>
    Public Function FileDownload(ByRef iovErrDescription As String, ivLocalFolder As DirectoryInfo, ivRemoteFile As String) As Boolean
        iovErrDescription = Nothing
        Try
            If ivLocalFolder IsNot Nothing AndAlso String.IsNullOrWhiteSpace(ivRemoteFile) = False AndAlso Connect(iovErrDescription) Then
                Dim vPath As String = _Connection.GetWorkingDirectory()
                If String.IsNullOrWhiteSpace(_Setup.Path) = False AndAlso vPath <> _Setup.Path Then _Connection.SetWorkingDirectory(_Setup.Path)
                Dim vLocalFile As New FileInfo(ivLocalFolder.FullName + "\" + ivRemoteFile)
                If vLocalFile.Exists Then
                    vLocalFile.Delete()
                    ' FileInfo caches Exists, so a fresh instance is needed to see that the delete
                    ' took effect.
                    vLocalFile = New FileInfo(vLocalFile.FullName)
                End If
                If vLocalFile.Exists Then Throw New Exception($"The file { vLocalFile.Name } cannot be deleted.")
                Dim vRet As FtpStatus = _Connection.DownloadFile(vLocalFile.FullName, ivRemoteFile, FtpLocalExists.Overwrite, FtpVerify.None, Nothing)
                ' Any non-success status becomes an exception whose message is the enum name, and
                ' it ends up in iovErrDescription.
                If vRet <> FtpStatus.Success Then Throw New Exception(vRet.ToString())
                Return True
            End If
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' An existing remote file is deleted before upload, and the upload is abandoned if that delete
    ''' reports an error.
    ''' </summary>
    Public Function FileUpload(ByRef iovErrDescription As String, ivLocalFile As FileInfo, ivRemoteFile As String) As Boolean
        iovErrDescription = Nothing
        Try
            If ivLocalFile IsNot Nothing AndAlso String.IsNullOrWhiteSpace(ivRemoteFile) = False AndAlso Connect(iovErrDescription) Then
                Dim vPath As String = _Connection.GetWorkingDirectory()
                If String.IsNullOrWhiteSpace(_Setup.Path) = False AndAlso vPath <> _Setup.Path Then _Connection.SetWorkingDirectory(_Setup.Path)
                If FileExists(iovErrDescription, ivRemoteFile) Then
                    ' The Boolean result is ignored; only the error string decides whether to
                    ' continue.
                    FileDelete(iovErrDescription, ivRemoteFile)
                    If String.IsNullOrWhiteSpace(iovErrDescription) = False Then Return False
                End If
                Dim vRet As FtpStatus = _Connection.UploadFile(ivLocalFile.FullName, ivRemoteFile, FtpRemoteExists.Overwrite, False, FtpVerify.None, Nothing)
                If vRet <> FtpStatus.Success Then Throw New Exception(vRet.ToString())
                Return True
            End If
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Success means a second FileExists no longer finds the file, so deleting a file that was
    ''' never there also returns True.
    ''' </summary>
    Public Function FileDelete(ByRef iovErrDescription As String, ivRemoteFile As String) As Boolean
        iovErrDescription = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivRemoteFile) = False AndAlso Connect(iovErrDescription) Then
                Dim vPath As String = _Connection.GetWorkingDirectory()
                If String.IsNullOrWhiteSpace(_Setup.Path) = False AndAlso vPath <> _Setup.Path Then _Connection.SetWorkingDirectory(_Setup.Path)
                If FileExists(iovErrDescription, ivRemoteFile) Then _Connection.DeleteFile(ivRemoteFile)
                Return (FileExists(iovErrDescription, ivRemoteFile) = False)
            End If
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Relative names resolve under Setup.Path, because the working directory is switched first and
    ''' then left switched for later calls.
    ''' </summary>
    Public Function FileExists(ByRef iovErrDescription As String, ivRemoteFile As String) As Boolean
        iovErrDescription = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivRemoteFile) = False AndAlso Connect(iovErrDescription) Then
                Dim vPath As String = _Connection.GetWorkingDirectory()
                If String.IsNullOrWhiteSpace(_Setup.Path) = False AndAlso vPath <> _Setup.Path Then _Connection.SetWorkingDirectory(_Setup.Path)
                Return _Connection.FileExists(ivRemoteFile)
            End If
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Both Uris are reduced to paths by stripping the host text from AbsoluteUri, which works only
    ''' when AbsoluteUri starts with Setup.Host. With FtpRemoteExists.Skip, an existing target is
    ''' not overwritten.
    ''' </summary>
    Public Function FileRename(ByRef iovErrDescription As String, ivRemoteOldFile As Uri, ivRemoteFile As Uri) As Boolean
        iovErrDescription = Nothing
        Try
            If ivRemoteOldFile IsNot Nothing AndAlso ivRemoteFile IsNot Nothing AndAlso Connect(iovErrDescription) Then
                Dim vOldFile As String = RemoveHost(ivRemoteOldFile.AbsoluteUri)
                Dim vNewFile As String = RemoveHost(ivRemoteFile.AbsoluteUri)
                Return _Connection.MoveFile(vOldFile, vNewFile, FtpRemoteExists.Skip)
            End If
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return False
    End Function
    Public Shared Function DefaultProperties() As obj_FluentFTP
        Return New obj_FluentFTP(False) With {
            .Setup = New obj_FTPSetup(True)
        }
    End Function
    ''' <summary>
    ''' Replaces the item's Setup with a fresh default obj_FTPSetup and drops any earlier settings.
    ''' </summary>
    Public Shared Sub ToDefault(ByRef item As obj_FluentFTP)
        Dim vDefault = DefaultProperties()
        item.Setup = vDefault.Setup
    End Sub
    Private Function RemoveHost(ByRef iovRemotePath As String) As String
        Try
            If String.IsNullOrWhiteSpace(iovRemotePath) = False Then
                Dim vRemotePath As String = iovRemotePath
                If vRemotePath.ToLower.StartsWith(_Setup.Host.ToLower) Then vRemotePath = vRemotePath.Substring(_Setup.Host.Length)
                iovRemotePath = vRemotePath
                Return vRemotePath
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
End Class
