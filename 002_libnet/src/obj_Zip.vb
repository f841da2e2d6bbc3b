' Wraps SharpZipLib to pack a single file, or the top-level files of a directory, into a maximally
' compressed zip in an output directory, and to unpack a zip into one flat directory. Both
' CompressTo overloads follow the same path. They validate and refresh the inputs, create the
' output directory if needed, replace any existing zip of the same name and stream each file into
' its own entry. They then optionally delete the input and return the zip's FileInfo only if it
' exists afterwards. Every exception is swallowed and reported as Nothing, or as False from
' DecompressTo.
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip

Public Class obj_Zip
    Public Shared Function CompressTo(ByVal ivInputFile As IO.FileInfo, ivOutputDirectory As IO.DirectoryInfo, ivDeleteInput As Boolean) As IO.FileInfo
        Try
            If ivInputFile Is Nothing Then
                Return Nothing
            End If

            ' Refresh makes Exists reflect the disk now rather than the state captured when the
            ' FileInfo was created.
            ivInputFile.Refresh()
            If Not ivInputFile.Exists Then
                Return Nothing
            End If

            If ivOutputDirectory Is Nothing Then
                Return Nothing
            End If

            ivOutputDirectory.Refresh()
            If Not ivOutputDirectory.Exists Then
                ivOutputDirectory.Create()
            End If

            ' Strips the extension, so "report.txt" gives "report.zip"; a name without an
            ' extension is kept whole.
            Dim lvZipFileName As String = ivInputFile.Name.Substring(0, ivInputFile.Name.Length - ivInputFile.Extension.Length) & ".zip"
            Dim lvOZipInfo As New IO.FileInfo(ivOutputDirectory.FullName & IO.Path.DirectorySeparatorChar & lvZipFileName)
            ' An existing zip with that name is replaced rather than appended to.
            If lvOZipInfo.Exists Then
                lvOZipInfo.Delete()
            End If


            Dim lvOZipStream As New ZipOutputStream(IO.File.Create(lvOZipInfo.FullName))
            Try
                ' Level 9 selects the strongest deflate compression.
                lvOZipStream.SetLevel(9)

                ' The VB upper bound 4096 makes a 4097-byte array, reused as the copy buffer.
                Dim buffer As Byte() = New Byte(4096) {}

                Dim lvFileStream As IO.FileStream = IO.File.OpenRead(ivInputFile.FullName)
                Try
                    Dim lvZipEntry As New ZipEntry(ivInputFile.Name)
                    lvZipEntry.DateTime = DateTime.Now
                    ' The length is set before PutNextEntry so the entry header records it.
                    lvZipEntry.Size = lvFileStream.Length
                    lvOZipStream.PutNextEntry(lvZipEntry)
                    StreamUtils.Copy(lvFileStream, lvOZipStream, buffer)
                Finally
                    lvFileStream.Close()
                End Try

                ' Finish writes the central directory; without it the archive cannot be listed or
                ' extracted.
                lvOZipStream.Finish()
                lvFileStream.Dispose()
            Finally
                lvOZipStream.Dispose()
            End Try

            ' The input is deleted only after the archive was written; any earlier exception skips
            ' straight to Return Nothing and leaves the input in place.
            If ivDeleteInput Then
                ivInputFile.Delete()
            End If

            lvOZipInfo.Refresh()
            If lvOZipInfo.Exists Then
                Return lvOZipInfo
            End If

        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    Public Shared Function CompressTo(ivInputDirectory As IO.DirectoryInfo, ivOutputDirectory As IO.DirectoryInfo, ivDeleteInput As Boolean) As IO.FileInfo
        Try
            If ivInputDirectory Is Nothing Then
                Return Nothing
            End If
            ivInputDirectory.Refresh()
            If Not ivInputDirectory.Exists Then
                Return Nothing
            End If

            If ivOutputDirectory Is Nothing Then
                Return Nothing
            End If
            ivOutputDirectory.Refresh()
            If Not ivOutputDirectory.Exists Then
                ivOutputDirectory.Create()
            End If

            ' Only files directly in the directory are listed; subfolders are not archived, and an
            ' empty directory gives a zip with no entries.
            Dim lvFiles As String() = IO.Directory.GetFiles(ivInputDirectory.FullName)

            ' The zip is named after the directory, so C:\data\logs produces logs.zip in the
            ' output directory.
            Dim lvOZipInfo As New IO.FileInfo(ivOutputDirectory.FullName & "\" & ivInputDirectory.Name & ".zip")
            If lvOZipInfo.Exists Then
                lvOZipInfo.Delete()
            End If

            Dim lvOZipStream As New ZipOutputStream(IO.File.Create(lvOZipInfo.FullName))
            Try
                lvOZipStream.SetLevel(9)

                Dim buffer As Byte() = New Byte(4096) {}
                For Each filename As String In lvFiles
                    Dim lvFileStream As IO.FileStream = IO.File.OpenRead(filename)
                    Try
                        ' Makes entry names relative to the input directory, e.g.
                        ' C:\data\logs\a.txt is stored as a.txt.
                        If filename.StartsWith(ivInputDirectory.FullName & IO.Path.DirectorySeparatorChar) Then
                            filename = filename.Substring((ivInputDirectory.FullName & IO.Path.DirectorySeparatorChar).Length, filename.Length - (ivInputDirectory.FullName & IO.Path.DirectorySeparatorChar).Length)
                        End If

                        Dim lvZipEntry As New ZipEntry(filename)
                        lvZipEntry.DateTime = DateTime.Now
                        lvZipEntry.Size = lvFileStream.Length
                        lvOZipStream.PutNextEntry(lvZipEntry)
                        StreamUtils.Copy(lvFileStream, lvOZipStream, buffer)
                    Finally
                        lvFileStream.Close()
                    End Try
                Next
                lvOZipStream.Finish()
            Finally
                lvOZipStream.Close()
            End Try
            ' The whole input directory, subfolders included, is removed only after the archive
            ' stream is closed.
            If ivDeleteInput Then ivInputDirectory.Delete(True)

            lvOZipInfo.Refresh()
            If lvOZipInfo.Exists Then
                Return lvOZipInfo
            End If

        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    Public Shared Function DecompressTo(ByVal ivZipFile As String, ByVal ivOutputDirectory As IO.DirectoryInfo) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivZipFile) Then
                ' Nothing in a Boolean function means False.
                Return Nothing
            End If

            If ivOutputDirectory Is Nothing Then
                Return Nothing
            End If

            If Not New IO.FileInfo(ivZipFile).Exists Then
                Return Nothing
            End If

            ' The output directory is not created here; if it is missing, File.Create throws and
            ' the method returns False.
            Using lvZipFile As New ZipFile(ivZipFile)
                For Each zipEntry As ZipEntry In lvZipFile
                    If Not zipEntry.IsFile Then
                        Continue For
                    End If

                    Console.WriteLine("Extracting {0}", zipEntry.Name)
                    Dim lvZipInputStream As IO.Stream = lvZipFile.GetInputStream(zipEntry)
                    Using lvZipInputStream
                        ' Folder parts are dropped after backslashes are normalised, so
                        ' "sub/x.txt" and "sub\x.txt" both become "x.txt", and a later entry with
                        ' the same name overwrites an earlier one.
                        Dim lvFileName As String = IO.Path.GetFileName(zipEntry.Name.Replace("\"c, "/"c))
                        Dim lvBasePath As String = IO.Path.GetFullPath(ivOutputDirectory.FullName).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                        Dim lvTargetPath As String = IO.Path.GetFullPath(lvBasePath & lvFileName)
                        ' Skips entries with no file name or whose resolved path does not land
                        ' strictly inside the output directory, so every written file stays within
                        ' it.
                        If String.IsNullOrEmpty(lvFileName) OrElse Not lvTargetPath.StartsWith(lvBasePath, StringComparison.OrdinalIgnoreCase) OrElse lvTargetPath.Length <= lvBasePath.Length Then
                            Continue For
                        End If

                        ' File.Create truncates any existing file of that name.
                        Using lvOutputStream As IO.FileStream = IO.File.Create(lvTargetPath)
                            lvZipInputStream.CopyTo(lvOutputStream)
                        End Using
                    End Using
                Next
            End Using


            ' True means the loop completed, even if some entries were skipped.
            Return True
        Catch ex As Exception
        End Try

        Return Nothing
    End Function


End Class
