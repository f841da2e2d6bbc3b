''' <summary>
''' Loads a translation table from a semicolon-separated .csv or tab-separated .tsv file and maps
''' strings between English and one chosen language. The file's first non-comment row lists
''' cultures, and its first column must be English. Load finds the file and records its directory.
''' SetActiveLanguage must then be called to parse the header and fill two parallel lists, which Get
''' and ToEnglish search. Any failure in SetActiveLanguage resets the instance through
''' DefaultProperties and ToDefault, which leaves English active, so lookups return their input
''' unchanged.
''' </summary>
Public NotInheritable Class obj_Dictionary : Implements IDisposable

    ' Flag: Has Dispose already been called?
    Dim _disposed As Boolean = False

    ' Instantiate a SafeHandle instance.
    Dim _handle As Microsoft.Win32.SafeHandles.SafeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)

    ''' <summary>
    ''' Culture LCIDs read from the header row, in the order of its non-empty cells; the first must
    ''' equal DefaultLCID.
    ''' </summary>
    Dim _AvailableLCIDs As List(Of Integer)
    Dim _ActiveLCID As Integer
    ''' <summary>
    ''' Header column of the active language; 0 is the English column, and then lookups return their
    ''' input untranslated.
    ''' </summary>
    Dim _ActiveLCIDIndex As Integer
    Dim _DictionaryFile As IO.FileInfo
    ''' <summary>
    ''' Parallel to _Dictionary_Local: entry i of each list comes from the same data row, so both
    ''' lookups rely on equal ordering.
    ''' </summary>
    Dim _Dictionary_EN As List(Of String)
    Dim _Dictionary_Local As List(Of String)
    Dim _InitializationError As String
    Dim _ColumnSeparator As String
    ''' <summary>
    ''' Directory recorded by Load; SetActiveLanguage looks for the dictionary file there.
    ''' </summary>
    Dim _SearchPath As String

    ''' <summary>
    ''' 1033 is the LCID of English (United States); the first header column must resolve to it.
    ''' </summary>
    Public Shared DefaultLCID As Integer = 1033
    Public Shared DefaultFiles As String() = New String() {"dictionary.csv", "dictionary.tsv"}

    ''' <summary>
    ''' Private, so instances come only from Load or DefaultProperties; DefaultProperties passes
    ''' False because ToDefault calls DefaultProperties, and the default True would recurse without
    ''' end.
    ''' </summary>
    Private Sub New(Optional optToDefault As Boolean = True)
        If optToDefault Then
            Try
                ToDefault(Me)
            Catch ex As Exception
                GoTo Failed
            End Try
        End If
        Exit Sub
Failed:
        ' If the reset fails, the English list is cleared so Get and ToEnglish fall back to
        ' returning their input.
        _Dictionary_EN = Nothing
    End Sub

    ' Public implementation of Dispose pattern callable by consumers.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' Protected implementation of Dispose pattern.
    Protected Sub Dispose(disposing As Boolean)
        ' Repeat calls do nothing.
        If _disposed Then Return
        If disposing Then
            ' Free any other managed objects here.
            _handle.Dispose()
        End If

        _disposed = True
    End Sub

    Public ReadOnly Property AvailableLCIDs As List(Of Integer)
        Get
            Return _AvailableLCIDs
        End Get
    End Property
    Public ReadOnly Property ActiveLCID As Integer
        Get
            Return _ActiveLCID
        End Get
    End Property

    Public ReadOnly Property ActiveLCIDIndex As Integer
        Get
            Return _ActiveLCIDIndex
        End Get
    End Property

    Public ReadOnly Property DictionaryFile As IO.FileInfo
        Get
            Return _DictionaryFile
        End Get
    End Property

    Public ReadOnly Property Dictionary_EN As List(Of String)
        Get
            Return _Dictionary_EN
        End Get
    End Property

    Public ReadOnly Property Dictionary_Local As List(Of String)
        Get
            Return _Dictionary_Local
        End Get
    End Property

    Public ReadOnly Property InitializationError As String
        Get
            Return _InitializationError
        End Get
    End Property

    Friend Function IsValid() As Boolean
        Return True
    End Function

    Public Function SetActiveLanguage(ivLanguageLCID As Integer) As String
        Dim errors As String = Nothing
        Dim _CultureInfo As Globalization.CultureInfo
        Try
            Dim headerIDX As Integer = -1
            ' The file is resolved again from _SearchPath using the fixed names dictionary.csv,
            ' then dictionary.tsv, regardless of which names Load was given.
            _DictionaryFile = New IO.FileInfo(_SearchPath & "\dictionary.csv")
            If _DictionaryFile.Exists = False Then
                _DictionaryFile = New IO.FileInfo(_SearchPath & "\dictionary.tsv")
            End If
            If _DictionaryFile.Exists Then
                ' The separator follows the extension: a semicolon for .csv, a tab for .tsv.
                If _DictionaryFile.Extension = ".csv" Then
                    _ColumnSeparator = Convert.ToString(";"c)
                ElseIf _DictionaryFile.Extension = ".tsv" Then
                    _ColumnSeparator = Convert.ToString(vbTab)
                End If
                ' The file is read as UTF-16 (Encoding.Unicode).
                Dim sR As New IO.StreamReader(_DictionaryFile.FullName, System.Text.Encoding.Unicode)
                Dim content As String = sR.ReadToEnd : sR.Dispose()
                Dim _Lines() As String = content.Split(Environment.NewLine, StringSplitOptions.None)
                ' At least two lines are required: the header plus one more.
                If _Lines Is Nothing OrElse _Lines.Length < 2 Then
                    Throw New Exception("Dictionary file invalid header.")
                End If
                For Thr As Integer = 0 To _Lines.Length - 1
                    _Lines(Thr) = lib_HTML.HTMLNumberToSymbol(_Lines(Thr).Trim)
                Next
                _AvailableLCIDs = New List(Of Integer) : Dim _HeaderCells() As String = Nothing
                For hR As Integer = 0 To _Lines.Length - 1
                    ' The header is the first line that is not blank and does not start with "//"
                    ' or "'"; the lines above it are ignored.
                    If String.IsNullOrWhiteSpace(_Lines(hR)) OrElse _Lines(hR).StartsWith("//") OrElse _Lines(hR).StartsWith("'") Then Continue For
                    _HeaderCells = _Lines(hR).Split(Char.Parse(_ColumnSeparator), StringSplitOptions.None)
                    If _HeaderCells Is Nothing OrElse _HeaderCells.Length <= 0 Then
                        Exit For
                    End If
                    For hC As Integer = 0 To _HeaderCells.Length - 1
                        _HeaderCells(hC) = _HeaderCells(hC).Trim()
                        ' Empty header cells are skipped and add no entry to _AvailableLCIDs.
                        If _HeaderCells(hC).Length > 0 Then
                            ' A header cell may be a numeric LCID or a culture name; for example,
                            ' "1033;de-DE;1036" yields LCIDs 1033, 1031 and 1036. An unrecognised
                            ' culture makes CultureInfo throw, and that becomes the returned
                            ' error.
                            If lib_Math.IsInteger(_HeaderCells(hC)) Then
                                _CultureInfo = New Globalization.CultureInfo(CInt(_HeaderCells(hC)))
                            Else
                                _CultureInfo = New Globalization.CultureInfo(_HeaderCells(hC))
                            End If
                            _AvailableLCIDs.Add(_CultureInfo.LCID)
                        End If
                    Next : headerIDX = hR : Exit For
                Next
                If _AvailableLCIDs.Count = 0 Then
                    Throw New Exception("Dictionary file invalid header.")
                Else
                    ' Column 0 must be English because Get and ToEnglish treat it as the source
                    ' text.
                    If _AvailableLCIDs.Item(0) <> DefaultLCID Then
                        Throw New Exception("Dictionary file invalid header.")
                    End If
                    ' With the header above, requesting 1031 gives _ActiveLCIDIndex 1.
                    If _AvailableLCIDs.IndexOf(ivLanguageLCID) >= 0 Then
                        _ActiveLCIDIndex = _AvailableLCIDs.IndexOf(ivLanguageLCID)
                        _ActiveLCID = ivLanguageLCID
                    Else
                        ' The culture is built only to name it in the message; an LCID that is not
                        ' a valid culture throws here instead.
                        Dim _Chk As New Globalization.CultureInfo(ivLanguageLCID)
                        Throw New Exception("Dictionary for " & _Chk.EnglishName & " not found.")
                    End If
                    _Dictionary_EN = New List(Of String) : _Dictionary_Local = New List(Of String)
                    Dim _Cells() As String = Nothing
                    For Thr As Integer = headerIDX + 1 To _Lines.Length - 1
                        If String.IsNullOrWhiteSpace(_Lines(Thr)) Then Continue For
                        If _Lines(Thr).StartsWith("//") Or _Lines(Thr).StartsWith("'") Then Continue For
                        _Cells = _Lines(Thr).Split(Char.Parse(_ColumnSeparator), StringSplitOptions.None)
                        If Not _Cells Is Nothing Then
                            ' A row is kept only if it has a cell at the active index and both
                            ' that cell and the English cell are non-empty. With index 1,
                            ' "Save;Speichern;Enregistrer" adds "Save" and "Speichern", while
                            ' "Save;;Enregistrer" is dropped.
                            If _Cells.Length - 1 >= _ActiveLCIDIndex AndAlso (_Cells(0).Length > 0 And _Cells(_ActiveLCIDIndex).Length > 0) Then
                                _Dictionary_EN.Add(_Cells(0))
                                _Dictionary_Local.Add(_Cells(_ActiveLCIDIndex))
                            End If
                        End If
                    Next
                End If
            Else
                _DictionaryFile = Nothing : Throw New Exception("Dictionary file not found.")
            End If
            ' Nothing signals success; a non-Nothing result is the error text.
            Return Nothing
        Catch ex As Exception
            errors = ex.Message
        End Try
        ' Any failure resets the lists and the active language through ToDefault, so the instance
        ' is back to English with no entries; _SearchPath and _DictionaryFile are not touched by
        ' that reset.
        ToDefault(Me) : Return errors
    End Function

    Public Function SetActiveLanguage(ivLanguageISO As String) As String
        Dim errors As String = Nothing
        Dim _CultureInfo As Globalization.CultureInfo
        Try
            ' Converts a culture name such as "de-DE" to its LCID and delegates; an unrecognised
            ' name is caught and also resets the instance to defaults.
            _CultureInfo = New Globalization.CultureInfo(ivLanguageISO)
            Return SetActiveLanguage(_CultureInfo.LCID)
        Catch ex As Exception
            errors = ex.Message
        End Try
        ToDefault(Me) : Return errors
    End Function

    ''' <summary>
    ''' Matching is a case-insensitive linear search using ToLower, so the first row whose English
    ''' text matches wins; with the header example and index 1, Get("save") returns "Speichern".
    ''' </summary>
    Public Function [Get](ivEnglishString As String) As String
        Dim desired As String = ivEnglishString
        Try
            ' The input comes back unchanged when no lists exist, English is active, no row
            ' matches, or an exception occurs, such as with a Nothing argument.
            If _Dictionary_EN Is Nothing Then Return desired
            If _Dictionary_Local Is Nothing Then Return desired
            If Not _ActiveLCIDIndex = 0 Then
                Dim _l As String = ivEnglishString.ToLower
                For dE As Integer = 0 To _Dictionary_EN.Count - 1
                    If _Dictionary_EN.Item(dE).ToLower = _l Then
                        desired = _Dictionary_Local.Item(dE) : Exit For
                    End If
                Next
            End If
            Return desired
        Catch ex As Exception
        End Try
        Return desired
    End Function

    ''' <summary>
    ''' Translates each element with the single-string Get; a Nothing array yields Nothing.
    ''' </summary>
    Public Function [Get](ivEnglishString As String()) As String()
        Try
            Dim translated As String() = New String(0 To (ivEnglishString.Length - 1)) {}
            For iV As Integer = 0 To translated.Length - 1
                translated(iV) = [Get](ivEnglishString(iV))
            Next : Return translated
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reverse of Get: searches the local column and returns the English text from the same row;
    ''' the first match wins here too.
    ''' </summary>
    Public Function ToEnglish(ivLocalString As String) As String
        Dim desired As String = ivLocalString
        Try
            If _Dictionary_EN Is Nothing Then Return desired
            If _Dictionary_Local Is Nothing Then Return desired
            If Not _ActiveLCIDIndex = 0 Then
                Dim _l As String = ivLocalString.ToLower
                For dL As Integer = 0 To _Dictionary_Local.Count - 1
                    If _Dictionary_Local.Item(dL).ToLower = _l Then
                        desired = _Dictionary_EN.Item(dL) : Exit For
                    End If
                Next
            End If : Return desired
        Catch ex As Exception
        End Try : Return desired
    End Function

    Public Function ActiveISO() As String
        Try
            ' Gives the two-letter language code of the active culture, for example "de" for 1031,
            ' or Nothing if the LCID is not a valid culture.
            Dim _ActCulture As New Globalization.CultureInfo(_ActiveLCID)
            Return _ActCulture.TwoLetterISOLanguageName
        Catch ex As Exception
        End Try : Return Nothing
    End Function

    ''' <summary>
    ''' Builds the reset state: English active at index 0 and no lists, so lookups pass text through
    ''' unchanged.
    ''' </summary>
    Public Shared Function DefaultProperties() As obj_Dictionary
        Dim newProperty As New obj_Dictionary(optToDefault:=False)
        With newProperty
            ._AvailableLCIDs = Nothing
            ._ActiveLCID = DefaultLCID
            ._ActiveLCIDIndex = 0
            ._Dictionary_EN = Nothing
            ._Dictionary_Local = Nothing
            ._InitializationError = Nothing
        End With
        Return newProperty
    End Function

    ''' <summary>
    ''' Copies the default state field by field into an existing instance instead of replacing it;
    ''' _SearchPath, _DictionaryFile and _ColumnSeparator keep their values.
    ''' </summary>
    Public Shared Sub ToDefault(ByRef item As obj_Dictionary)
        With DefaultProperties()
            item._AvailableLCIDs = .AvailableLCIDs
            item._ActiveLCID = .ActiveLCID
            item._ActiveLCIDIndex = .ActiveLCIDIndex
            item._Dictionary_EN = .Dictionary_EN
            item._Dictionary_Local = .Dictionary_Local
            item._InitializationError = .InitializationError
        End With
    End Sub

    ''' <summary>
    ''' Only locates the dictionary and records its directory; no language is parsed, so callers
    ''' must follow with SetActiveLanguage before Get translates anything.
    ''' </summary>
    Public Shared Function Load(ByRef iovErrorDescription As String,
                                ivDirectory As IO.DirectoryInfo,
                                Optional optLanguageFiles As String() = Nothing) As obj_Dictionary
        iovErrorDescription = Nothing
        Try
            If optLanguageFiles Is Nothing OrElse optLanguageFiles.Length = 0 Then
                optLanguageFiles = DefaultFiles
            End If
            ' A Nothing directory leaves through Exit Try and returns Nothing with no error
            ' description.
            If ivDirectory Is Nothing Then Exit Try
            Dim newDictionary As obj_Dictionary = DefaultProperties()
            Dim dictionaryFile As IO.FileInfo = Nothing
            ' Tries the names in order and stops at the first file that exists.
            For aI As Integer = 0 To optLanguageFiles.Length - 1
                If lib_Parse.FileInfoTryParse(IO.Path.Combine(ivDirectory.FullName, optLanguageFiles(aI)), dictionaryFile) AndAlso dictionaryFile.Exists Then Exit For
            Next
            If dictionaryFile Is Nothing OrElse Not dictionaryFile.Exists Then
                ' When no file exists, a default instance is still returned along with the error
                ' text, while the exception path returns Nothing.
                iovErrorDescription = String.Format("Dictionary not found at '{0}'", ivDirectory.FullName) : Return newDictionary
            Else
                If dictionaryFile.Extension = ".csv" Then
                    newDictionary._ColumnSeparator = Convert.ToString(";"c)
                ElseIf dictionaryFile.Extension = ".tsv" Then
                    newDictionary._ColumnSeparator = Convert.ToString(vbTab)
                End If
                ' The read surfaces an unreadable file: if it sets an error description, a default
                ' instance without _SearchPath is returned.
                lib_FileIO.ReadTextFile(dictionaryFile.FullName, iovErrorDescription)
                If Not String.IsNullOrWhiteSpace(iovErrorDescription) Then
                    Return newDictionary
                End If
                newDictionary._SearchPath = ivDirectory.FullName : newDictionary._DictionaryFile = dictionaryFile : Return newDictionary
            End If
        Catch ex As Exception
            iovErrorDescription = ex.Message
        End Try : Return Nothing
    End Function

    ''' <summary>
    ''' Returns the culture's native name, or Nothing for an invalid LCID.
    ''' </summary>
    Public Shared Function LCIDToString(ivLCID As Integer) As String
        Try
            Dim tmpNewCultureInfo As New Globalization.CultureInfo(ivLCID)
            Return tmpNewCultureInfo.NativeName
        Catch ex As Exception
        End Try : Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 instead of throwing when the name is not a recognised culture.
    ''' </summary>
    Public Shared Function StringToLCID(ivName As String) As Integer
        Try
            Dim tmpNewCultureInfo As New Globalization.CultureInfo(ivName)
            Return tmpNewCultureInfo.LCID
        Catch ex As Exception
        End Try : Return 0
    End Function

End Class
