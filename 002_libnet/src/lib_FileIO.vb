Imports System.Security.AccessControl
Imports System.IO
Imports System.Text

''' <summary>
''' Shared helpers that report failure through return values (Nothing, False, 0 or an exception
''' message) instead of throwing. The Try block in each method turns exceptions into these
''' values.
''' </summary>
Public Class lib_FileIO

#Region "Text-File IO"
    ''' <summary>
    ''' The name checks below use Path.GetInvalidFileNameChars, not this list.
    ''' </summary>
    Public Const FileInvalidChars As String = "*<>|\/:"

    ''' <summary>
    ''' read the content of a text-file
    ''' </summary>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <param name="iovErrorDescription">returns error description or null if successful</param>
    ''' <returns>text file's content</returns>
    Public Shared Function ReadTextFile(ivFilePath As IO.FileInfo, ByRef iovErrorDescription As String) As String
        ' Reading FullName on a Nothing FileInfo throws here, outside the error-description
        ' contract. The path was resolved when the FileInfo was created, not against the
        ' current directory at read time.
        Return ReadTextFile(ivFilePath.FullName, Encoding.UTF8, iovErrorDescription)
    End Function

    ''' <summary>
    ''' read the content of a text-file
    ''' </summary>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <param name="iovErrorDescription">returns error description or null if successful</param>
    ''' <returns>text file's content</returns>
    Public Shared Function ReadTextFile(ivFilePath As String, ByRef iovErrorDescription As String) As String
        Return ReadTextFile(ivFilePath, Encoding.UTF8, iovErrorDescription)
    End Function

    ''' <summary>
    ''' read the content of a text-file
    ''' </summary>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <param name="ivEncoding">text encoding (default UTF8)</param>
    ''' <param name="iovErrorDescription">returns error description or null if successful</param>
    ''' <returns>text file's content or null in case of error</returns>
    Public Shared Function ReadTextFile(ivFilePath As String, ivEncoding As Encoding, ByRef iovErrorDescription As String) As String
        ' Cleared first so that a message left in the caller's variable by an earlier call
        ' never survives a successful read.
        iovErrorDescription = vbNullString
        Try
            ' This StreamReader constructor detects byte order marks. A file that starts with
            ' a UTF-8 or UTF-16 BOM is decoded by that mark, and ivEncoding applies only to
            ' files without one.
            Dim sr As New StreamReader(ivFilePath, ivEncoding)
            Dim text As String = sr.ReadToEnd()
            sr.Close()
            Return text
        Catch ex As Exception
            iovErrorDescription = ex.Message
        End Try
        ' Reached only after an exception. An empty file returns "" rather than Nothing, so
        ' callers can tell the two apart.
        Return Nothing
    End Function


    ''' <summary>
    ''' read the content of a text-file into a string-list
    ''' </summary>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <param name="iovErrorDescription">returns error description or null if successful</param>
    ''' <returns>text file's content, line by line</returns>
    Public Shared Function ReadTextFileByLine(ivFilePath As IO.FileInfo, ByRef iovErrorDescription As String) As List(Of String)
        Return ReadTextFileByLine(ivFilePath.FullName, Encoding.UTF8, iovErrorDescription)
    End Function

    ''' <summary>
    ''' read the content of a text-file into a string-list
    ''' </summary>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <param name="iovErrorDescription">returns error description or null if successful</param>
    ''' <returns>text file's content, line by line</returns>
    Public Shared Function ReadTextFileByLine(ivFilePath As String, ByRef iovErrorDescription As String) As List(Of String)
        Return ReadTextFileByLine(ivFilePath, Encoding.UTF8, iovErrorDescription)
    End Function

    ''' <summary>
    ''' read the content of a text-file into a string-list
    ''' </summary>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <param name="ivEncoding">text encoding (default UTF8)</param>
    ''' <param name="iovErrorDescription">returns error description or null if successful</param>
    ''' <returns>text file's content, line by line or null in case of error</returns>
    Public Shared Function ReadTextFileByLine(ivFilePath As String, ivEncoding As Encoding, ByRef iovErrorDescription As String) As List(Of String)
        iovErrorDescription = vbNullString
        Try
            Dim rv As New List(Of String)
            ' Using closes the file even when ReadLine throws part way through.
            Using objReader As New System.IO.StreamReader(ivFilePath, ivEncoding)
                ' ReadLine splits on CR, LF or CRLF and drops the terminator. A final line
                ' break adds no empty entry, so "a\r\nb\r\n" gives two items and an empty file
                ' gives an empty list.
                Dim sLine As String = objReader.ReadLine()
                While Not sLine Is Nothing
                    rv.Add(sLine)
                    sLine = objReader.ReadLine()
                End While
            End Using
            Return rv
        Catch ex As Exception
            iovErrorDescription = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' write the content of a string to a text-file
    ''' </summary>
    ''' <param name="ivFileContent">file's content</param>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <returns>null if successful, exception message in case of error</returns>
    Public Shared Function WriteTextFile(ivFileContent As String, ivFilePath As IO.FileInfo) As String
        ' Always overwrites, never appends.
        Return WriteTextFile(ivFileContent, ivFilePath.FullName, False, Encoding.UTF8)
    End Function


    ''' <summary>
    ''' write the content of a string to a text-file
    ''' </summary>
    ''' <param name="ivFileContent">file's content</param>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <returns>null if successful, exception message in case of error</returns>
    Public Shared Function WriteTextFile(ivFileContent As String, ivFilePath As String) As String
        Return WriteTextFile(ivFileContent, ivFilePath, False, Encoding.UTF8)
    End Function

    ''' <summary>
    ''' write the content of a string to a text-file
    ''' </summary>
    ''' <param name="ivFileContent">file's content</param>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <param name="ivAppend">true = append to existing file, false = create a new file or overwrite existing file</param>
    ''' <param name="ivEncoding">text encoding (default UTF8)</param>
    ''' <returns>null if successful, exception message in case of error</returns>
    Public Shared Function WriteTextFile(ivFileContent As String, ivFilePath As String, ivAppend As Boolean, ivEncoding As Text.Encoding) As String
        Try
            ' When the stream starts at offset 0, StreamWriter writes the encoding's preamble.
            ' Encoding.UTF8 has one, so "abc" becomes 6 bytes (3 BOM + 3 text). When appending
            ' to a non-empty file, the preamble is skipped.
            Dim sw As New StreamWriter(ivFilePath, ivAppend, ivEncoding)
            sw.Write(ivFileContent)
            sw.Close()
            Return Nothing
        Catch ex As Exception
            ' Success is signalled by Nothing and failure by the message, the reverse of the
            ' Boolean methods below.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' write a line-separated string list to a text-file
    ''' </summary>
    ''' <param name="ivFileContent">file's content, line by line</param>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <returns>null if successful, exception message in case of error</returns>
    Public Shared Function WriteTextFileByLine(ivFileContent As ArrayList, ivFilePath As String) As String
        Return WriteTextFileByLine(ivFileContent, ivFilePath, False, Encoding.UTF8)
    End Function

    ''' <summary>
    ''' write a line-separated string list to a text-file
    ''' </summary>
    ''' <param name="ivFileContent">file's content, line by line</param>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <param name="ivAppend">true = append to existing file, false = create a new file or overwrite existing file</param>
    ''' <param name="ivEncoding">text encoding (default UTF8)</param>
    ''' <returns>null if successful, exception message in case of error</returns>
    Public Shared Function WriteTextFileByLine(ivFileContent As ArrayList, ivFilePath As String, ivAppend As Boolean, ivEncoding As Text.Encoding) As String
        Try
            Dim sw As New StreamWriter(ivFilePath, ivAppend, ivEncoding)
            ' Every item, the last included, is followed by Environment.NewLine, so the file
            ' ends with a line break.
            For i As Integer = 0 To ivFileContent.Count - 1
                ' Items are Object, so WriteLine(Object) writes each one's ToString, and a
                ' Nothing item becomes an empty line.
                sw.WriteLine(ivFileContent.Item(i))
            Next
            sw.Close()
            Return Nothing
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' write a line-separated string list to a text-file
    ''' </summary>
    ''' <param name="ivFileContent">file's content, line by line</param>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <returns>null if successful, exception message in case of error</returns>
    Public Shared Function WriteTextFileByLine(ivFileContent As List(Of String), ivFilePath As String) As String
        Return WriteTextFileByLine(ivFileContent, ivFilePath, False, Encoding.UTF8)
    End Function

    ''' <summary>
    ''' write a line-separated string list to a text-file
    ''' </summary>
    ''' <param name="ivFileContent">file's content, line by line</param>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <returns>null if successful, exception message in case of error</returns>
    Public Shared Function WriteTextFileByLine(ivFileContent As List(Of String), ivFilePath As IO.FileInfo) As String
        Return WriteTextFileByLine(ivFileContent, ivFilePath.FullName, False, Encoding.UTF8)
    End Function

    ''' <summary>
    ''' write a line-separated string list to a text-file
    ''' </summary>
    ''' <param name="ivFileContent">file's content, line by line</param>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <param name="ivAppend">true = append to existing file, false = create a new file or overwrite existing file</param>
    ''' <param name="ivEncoding">text encoding (default UTF8)</param>
    ''' <returns>null if successful, exception message in case of error</returns>
    Public Shared Function WriteTextFileByLine(ivFileContent As List(Of String), ivFilePath As String, ivAppend As Boolean, ivEncoding As Text.Encoding) As String
        Try
            Dim sw As New StreamWriter(ivFilePath, ivAppend, ivEncoding)
            For i As Integer = 0 To ivFileContent.Count - 1
                ' Same per-line rule as the ArrayList version; a Nothing string writes an
                ' empty line.
                sw.WriteLine(ivFileContent.Item(i))
            Next
            sw.Close()
            Return Nothing
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

#End Region

#Region "file information"
    ''' <summary>
    ''' get a file's name from its path
    ''' </summary>
    ''' <param name="ivFilePath">file path (or file name if current Environment.CurrentDirectory is set to file's directory)</param>
    ''' <returns>file's name or error description (starting with "!Error" in case of error)</returns>
    Public Shared Function GetFileName(ivFilePath As String) As String
        Try
            ' Backslash wins: forward slashes are only tried when no backslash is present, so
            ' "a/b\c/d.txt" yields "c/d.txt". A path ending in a separator yields "".
            Dim pfad() As String = ivFilePath.Split(Char.Parse("\"), StringSplitOptions.None)
            If (pfad.Length = 1) Then pfad = ivFilePath.Split(Char.Parse("/"), StringSplitOptions.None)
            Return pfad(pfad.Length - 1)
        Catch ex As Exception
            ' Failures, such as a Nothing path, return the bare exception message in place of
            ' a name.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' get a file's path 
    ''' </summary>
    ''' <param name="ivFilePath">file path (or file name but no path)</param>
    ''' <returns>file's path (if ivFilePath is a file name only an empty string as path can be returned or null in case of error)</returns>
    Public Shared Function GetPath(ivFilePath As String) As String
        Try

            Dim pfad() As String
            Dim sp As String

            ' Forward slash is checked first here, the opposite priority to GetFileName.
            If (ivFilePath.IndexOf("/") >= 0) Then
                sp = "/"
                pfad = ivFilePath.Split(Char.Parse(sp), StringSplitOptions.None)
            ElseIf (ivFilePath.IndexOf("\") >= 0) Then
                sp = "\"
                pfad = ivFilePath.Split(Char.Parse(sp), StringSplitOptions.None)
            Else
                ' A string with no separator is treated as backslash-separated, so a lone
                ' "%NAME%" can still be expanded below.
                sp = "\"
                ReDim pfad(0)
                pfad(0) = ivFilePath
            End If
            Dim _path As String = ""
            For i As Integer = 0 To pfad.Length - 1
                ' Only the first segment is expanded, and only with backslash separators.
                ' Every "%" is stripped before lookup, so "%TEMP%\x" looks up TEMP. An
                ' undefined variable yields Nothing, which the concatenation below turns into
                ' "".
                If i = 0 And sp = "\" And pfad(i).IndexOf("%") >= 0 Then 'Umgebungsvariable
                    _path = Environment.GetEnvironmentVariable(pfad(i).Replace("%", ""))
                    ' A lone variable segment returns its value without a trailing separator,
                    ' or Nothing if the variable is undefined.
                    If pfad.Length = 1 Then Return _path
                ElseIf i = pfad.Length - 1 Then
                    ' The last segment is the file name, so a bare file name gives "".
                    Exit For
                Else
                    _path = _path & pfad(i)
                End If
                ' Every folder segment gets a separator appended, so the result ends with one.
                _path = _path & sp
            Next
            ' Collapses doubled separators, such as those produced when a variable's value
            ' already ends in one. Replace makes a single pass, so three backslashes become
            ' two. A leading "\\" of a network share is kept.
            _path = _path.Replace("//", "/")
            _path = If(_path.StartsWith("\\"), "\", "") & _path.Replace("\\", "\")

            Return _path

        Catch
        End Try
        ' Reached only after an exception, e.g. a Nothing path.
        Return Nothing
    End Function

    ''' <summary>
    ''' set an environment variable, variables set by this method can be accessed using %variable% syntax within a file path
    ''' </summary>
    ''' <param name="ivVariable">variable name</param>
    ''' <param name="ivValue">variable value</param>
    Public Shared Sub SetEnvironmentVariable(ivVariable As String, ivValue As String)
        ' Process scope: visible to this process and to children started afterwards, and never
        ' persisted.
        Environment.SetEnvironmentVariable(ivVariable, ivValue, EnvironmentVariableTarget.Process)
    End Sub

    ''' <summary>
    ''' try to cast ivFilePath string to FileInfo to check validity
    ''' </summary>
    ''' <param name="ivFilePath">file path or name</param>
    ''' <returns>true if ivFilePath is a valid path, false if not</returns>
    Public Shared Function IsValidPath(ivFilePath As String) As Boolean
        Try
            ' Only the constructor's exceptions count; the file need not exist. The
            ' constructor accepts strings with "/" or "\", so True here does not imply
            ' IsValidFileName is True.
            Dim fi As New FileInfo(ivFilePath)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' alternative validation method: check a file name's validity
    ''' </summary>
    ''' <param name="ivFileName">file name to check validity for</param>
    ''' <returns>true if ivFilePath is a valid path, false if not</returns>
    Public Shared Function IsValidFileName(ivFileName As String) As Boolean
        Try
            If (String.IsNullOrWhiteSpace(ivFileName)) Then
                Return False
            End If

            ' The set is platform-dependent. It contains "/" everywhere and also "\" on
            ' Windows, so any path with a folder part returns False.
            Dim invalidChars = Path.GetInvalidFileNameChars()
            For Each tvChar In invalidChars
                If (ivFileName.IndexOf(tvChar) >= 0) Then
                    Return False
                End If
            Next

            Return True

        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' remove invalid characters from ivFielName
    ''' </summary>
    ''' <param name="ivFileName">input file name</param>
    ''' <returns>output file name (with invalid chars removed)</returns>
    Public Shared Function FixPath(ivFileName As String) As String
        Try
            ' Blank input returns vbNullString, which is Nothing.
            If (String.IsNullOrWhiteSpace(ivFileName)) Then
                Return vbNullString
            End If

            Dim tvFileName As String = ivFileName
            Dim invalidChars = Path.GetInvalidFileNameChars()
            For Each tvChar In invalidChars
                ' Invalid characters are removed, not replaced, so on Windows "a:b?.txt"
                ' becomes "ab.txt". Trim then strips only leading and trailing spaces. Input
                ' made only of invalid characters returns "", not Nothing.
                tvFileName = tvFileName.Replace(tvChar, String.Empty)
            Next

            Return Trim(tvFileName)

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' get a device's 32-bit serial number
    ''' </summary>
    ''' <param name="ivDrive">drive to get serial number for</param>
    ''' <returns>32-bit serial number as hex-string (starting with "!Error" in case of error)</returns>
    Public Shared Function GetDriveSerialNumber(ivDrive As String) As String
        Try
            Dim SerialNumber As Integer
            ' Late-bound COM through the Windows Scripting runtime. This needs Option Strict
            ' Off, and any failure to create the object ends in the Catch.
            Dim objFso = CreateObject("Scripting.FileSystemObject")
            ' GetDriveName reduces a full path such as "C:\data\x.txt" to its drive part "C:".
            Dim objDrive = objFso.GetDrive(objFso.GetDriveName(ivDrive))

            If objDrive.IsReady Then
                SerialNumber = objDrive.SerialNumber
            Else
                ' -1 marks a drive that is not ready and is formatted as "FFFFFFFF" below.
                SerialNumber = -1
            End If
            objDrive = Nothing
            ' "X2" pads to at least two hex digits and prints negative values as 32-bit two's
            ' complement: 10 gives "0A", -1 gives "FFFFFFFF".
            Return SerialNumber.ToString("X2")

        Catch ex As Exception
        End Try
        ' Any exception returns Nothing, not a "!Error" text.
        Return vbNullString
    End Function

    ''' <summary>
    ''' add access rights to a file
    ''' </summary>
    ''' <param name="ivFileInfo">file to set access rights for</param>
    ''' <param name="ivAccount">account name to set access rights for</param>
    ''' <param name="ivRights">access rights</param>
    ''' <param name="ivControlType">access control type</param>
    ''' <returns>true if successful, false in case of error</returns>
    Public Shared Function AddFileSecurity(ivFileInfo As FileInfo, ivAccount As String, ivRights As FileSystemRights, ivControlType As AccessControlType) As Boolean
        Try
            ' This is a read-modify-write of the existing ACL: current rules are loaded, one
            ' rule is merged in, and the whole ACL is written back, so rules for other
            ' accounts survive. An account name that cannot be resolved to a SID throws, which
            ' returns False.
            If (ivFileInfo Is Nothing) OrElse Not (ivFileInfo.Exists) Then
                Return False
            End If

            If (String.IsNullOrWhiteSpace(ivAccount)) Then
                Return False
            End If

            'create security information object
            Dim tvFileSecurity As FileSecurity = ivFileInfo.GetAccessControl()
            'create access rule object
            Dim tvFileSystemAccessRule As FileSystemAccessRule = New FileSystemAccessRule(ivAccount, ivRights, ivControlType)
            'set access rule in security information
            tvFileSecurity.AddAccessRule(tvFileSystemAccessRule)
            'add security information to file
            ivFileInfo.SetAccessControl(tvFileSecurity)

            ' True means the ACL was written back to the file.
            Return True

        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' remove access rights from a file
    ''' </summary>
    ''' <param name="ivFileInfo">file to remove access rights from</param>
    ''' <param name="ivAccount">account name to remove access rights from</param>
    ''' <param name="ivRights">access rights</param>
    ''' <param name="ivControlType">access control type</param>
    ''' <returns>true if successful, false in case of error</returns>
    Public Shared Function RemoveFileSecurity(ivFileInfo As FileInfo, ivAccount As String, ivRights As FileSystemRights, ivControlType As AccessControlType) As Boolean
        Try
            If (ivFileInfo Is Nothing) OrElse Not (ivFileInfo.Exists) Then
                Return False
            End If

            If (String.IsNullOrWhiteSpace(ivAccount)) Then
                Return False
            End If

            'create security information object
            Dim tvFileSecurity As FileSecurity = ivFileInfo.GetAccessControl()
            'create access rule object
            Dim tvFileSystemAccessRule As FileSystemAccessRule = New FileSystemAccessRule(ivAccount, ivRights, ivControlType)
            'remove access rule in security information
            tvFileSecurity.RemoveAccessRule(tvFileSystemAccessRule)
            'set security information back to file
            ivFileInfo.SetAccessControl(tvFileSecurity)

            ' RemoveAccessRule's Boolean result is not checked, so True is returned even when
            ' no matching rule existed.
            Return True

        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' add access rights to a directory
    ''' </summary>
    ''' <param name="ivDirInfo">directory to set access rights for</param>
    ''' <param name="ivAccount">account name to set access rights for</param>
    ''' <param name="ivRights">access rights</param>
    ''' <param name="ivControlType">access control type</param>
    ''' <returns>true if successful, false in case of error</returns>
    Public Shared Function AddDirectorySecurity(ivDirInfo As DirectoryInfo, ivAccount As String, ivRights As FileSystemRights, ivControlType As AccessControlType) As Boolean
        Try
            ' With ObjectInherit and ContainerInherit and no propagation flags, the rule
            ' applies to the folder itself and is inherited by its files and subfolders.
            If (ivDirInfo Is Nothing) OrElse Not (ivDirInfo.Exists) Then
                Return False
            End If

            If (String.IsNullOrWhiteSpace(ivAccount)) Then
                Return False
            End If

            'create security information object
            Dim tvFileSecurity As DirectorySecurity = ivDirInfo.GetAccessControl()
            'create access rule object
            Dim tvFileSystemAccessRule As FileSystemAccessRule = New FileSystemAccessRule(ivAccount, ivRights, InheritanceFlags.ObjectInherit Or InheritanceFlags.ContainerInherit, PropagationFlags.None, ivControlType)
            'set access rule in security information
            tvFileSecurity.AddAccessRule(tvFileSystemAccessRule)
            'add security information to directory
            ivDirInfo.SetAccessControl(tvFileSecurity)

            Return True

        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' remove access rights from a directory
    ''' </summary>
    ''' <param name="ivDirInfo">directory to remove access rights from</param>
    ''' <param name="ivAccount">account name to remove access rights from</param>
    ''' <param name="ivRights">access rights</param>
    ''' <param name="ivControlType">access control type</param>
    ''' <returns>true if successful, false in case of error</returns>
    Public Shared Function RemoveDirectorySecurity(ivDirInfo As DirectoryInfo, ivAccount As String, ivRights As FileSystemRights, ivControlType As AccessControlType) As Boolean
        Try
            ' The rule to remove is built with the same inheritance flags as in
            ' AddDirectorySecurity.
            If (ivDirInfo Is Nothing) OrElse Not (ivDirInfo.Exists) Then
                Return False
            End If

            If (String.IsNullOrWhiteSpace(ivAccount)) Then
                Return False
            End If

            'create security information object
            Dim tvFileSecurity As DirectorySecurity = ivDirInfo.GetAccessControl()
            'create access rule object
            Dim tvFileSystemAccessRule As FileSystemAccessRule = New FileSystemAccessRule(ivAccount, ivRights, InheritanceFlags.ObjectInherit Or InheritanceFlags.ContainerInherit, PropagationFlags.None, ivControlType)
            'remove access rule in security information
            tvFileSecurity.RemoveAccessRule(tvFileSystemAccessRule)
            'set security information back to directory
            ivDirInfo.SetAccessControl(tvFileSecurity)

            Return True

        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' calculate disk usage for a drive
    ''' </summary>
    ''' <param name="iovDriveInfo">drive to calculate disk usage for</param>
    ''' <returns>disk usage for the drive in %</returns>
    Public Shared Function GetDiskUsage(ByRef iovDriveInfo As DriveInfo) As Double
        Try
            If (iovDriveInfo Is Nothing) Then
                ' A Nothing drive returns 0.0, the same value as an empty drive.
                Return 0.0
            End If

            Dim tvTotalSize As Long = iovDriveInfo.TotalSize
            Dim tvTotalFreeSpace As Long = iovDriveInfo.TotalFreeSpace
            ' Long / Long yields Double: 500 GB total with 125 GB free gives 75.0.
            ' TotalFreeSpace ignores per-user quotas, unlike AvailableFreeSpace. A zero
            ' TotalSize gives NaN rather than an exception.
            Return ((tvTotalSize - tvTotalFreeSpace) / tvTotalSize) * 100.0

        Catch ex As Exception

        End Try
        ' Nothing converts to 0.0 for a Double, so a failure, such as a drive that is not
        ' ready, also reads as 0 percent.
        Return Nothing
    End Function

    ''' <summary>
    ''' clear directory's content (not the directory itself)
    ''' </summary>
    ''' <param name="ivDirectoryPath">directory to be cleared</param>
    Public Shared Sub ClearDirectory(ivDirectoryPath As String)
        Try
            ' A blank path does nothing. A missing directory throws in GetFiles and is
            ' swallowed by the outer Try.
            If (String.IsNullOrWhiteSpace(ivDirectoryPath)) Then
                Return
            End If

            Dim tvDirectoryInfo As DirectoryInfo = New DirectoryInfo(ivDirectoryPath)

            'delete files (independent of the directory structure)
            For Each tvFile As FileInfo In tvDirectoryInfo.GetFiles()
                ' Each delete has its own Try, so one locked or read-only file does not stop
                ' the rest; such entries are silently left behind.
                Try
                    tvFile.Delete()

                Catch ex As Exception

                End Try
            Next

            'delete directories (recursive)
            For Each tvDirectory As DirectoryInfo In tvDirectoryInfo.GetDirectories()
                Try
                    ' Recursive delete. If something inside cannot be deleted, this folder is
                    ' left partly emptied and the loop moves on.
                    tvDirectory.Delete(True)

                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' get directory's size including its sub-directories
    ''' </summary>
    ''' <param name="ivDirectoryPath">directory to get its size</param>
    ''' <returns>directory's size, value in bytes or null in case of error</returns>
    Public Shared Function GetDirectorySize(ivDirectoryPath As String) As Long
        Try
            If (String.IsNullOrWhiteSpace(ivDirectoryPath)) Then
                ' Nothing on a Long is 0, so blank input, errors and an empty folder all
                ' return 0.
                Return Nothing
            End If

            'variables
            Dim tvSize As Long = 0
            Dim tvDirectoryInfo As DirectoryInfo = New DirectoryInfo(ivDirectoryPath)

            'calculate size of all files
            For Each tvFile As FileInfo In tvDirectoryInfo.GetFiles()
                tvSize += tvFile.Length
            Next

            'calculate sub-directories (recursive)
            For Each tvDirInfo As DirectoryInfo In tvDirectoryInfo.GetDirectories()
                ' Each subfolder call has its own Try, so an unreadable subfolder counts as 0
                ' while its siblings still add up.
                tvSize += GetDirectorySize(tvDirInfo.FullName)
            Next

            'return result
            Return tvSize

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' create a CSV string of a string-list
    ''' </summary>
    ''' <param name="sl">string-list to create CSV string from</param>
    ''' <param name="optSeparator">separator, default ","</param>
    ''' <returns>CSV string</returns>
    Public Shared Function ToCSV(sl As List(Of String), Optional optSeparator As String = ",") As String
        Try
            If (sl Is Nothing) Then
                Return Nothing
            End If

            ' Items are joined without quoting or escaping, so an item containing the
            ' separator cannot be told apart from two items.
            Dim csv As String = Nothing
            For i As Integer = 0 To sl.Count - 1
                csv &= sl.Item(i) & optSeparator
            Next
            ' A non-empty list always leaves exactly one trailing separator, e.g. "a","b"
            ' gives "a,b," and then "a,b". For an empty list csv is still Nothing, EndsWith
            ' throws, and the Catch returns Nothing instead of "".
            If (csv.EndsWith(optSeparator)) Then
                csv = csv.Substring(0, csv.Length - optSeparator.Length)
            End If
            Return csv

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

#End Region

End Class
