Imports System.Drawing

''' <summary>
''' The translation table and lib.net's helpers, where a rule or a branch can break.
''' </summary>
Public Class HelpersTests

    Private Shared Function NewFolder(ivPrefix As String) As DirectoryInfo
        ' A GUID suffix gives each call a folder of its own under the temp path.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath, ivPrefix & Guid.NewGuid.ToString("N")))
    End Function

    <Fact>
    Public Sub Dictionary_LoadsTheCsvAndSwitchesLanguage()
        Dim work = NewFolder("lsdict_")
        Try
            ' err starts as "old" to show that Load overwrites it.
            Dim err As String = "old"
            ' A missing file still yields a dictionary, with a message starting "Dictionary not
            ' found".
            Assert.NotNull(obj_Dictionary.Load(err, work))
            Assert.StartsWith("Dictionary not found", err)
            ' Lines starting with "//" and blank lines are skipped. The header gives the languages
            ' (LCID 1033, then culture names), and the text is written as UTF-16.
            File.WriteAllText(Path.Combine(work.FullName, "dictionary.csv"), String.Join(vbCrLf, {
                "// Lasts Studio", "", "1033;de-DE;fr-FR", "Heel height;Absatzh&#246;he;Hauteur du talon", "", "Toe spring;Spitzenhub;"}), System.Text.Encoding.Unicode)
            ' The file names are tried in turn; only the .csv exists here.
            Dim dictionary = obj_Dictionary.Load(err, work, {"dictionary.tsv", "dictionary.csv"})
            Assert.Null(err)
            ' SetActiveLanguage returns Nothing on success and a message otherwise.
            Assert.Null(dictionary.SetActiveLanguage(1031))
            ' The header order gives the LCIDs: 1033, then de-DE as 1031 and fr-FR as 1036.
            Assert.Equal({1033, 1031, 1036}, dictionary.AvailableLCIDs)
            ' Get matches the English key without regard to case, and HTML numeric entities in the
            ' cells are decoded.
            Assert.Equal("Absatzhöhe", dictionary.Get("heel HEIGHT"))
            Assert.Equal("Heel height", dictionary.ToEnglish("Absatzhöhe"))
            Assert.Equal("de", dictionary.ActiveISO)
            Assert.Equal(1031, obj_Dictionary.StringToLCID("de-DE"))
            Assert.Null(dictionary.SetActiveLanguage("fr-FR"))
            ' An empty French cell falls back to the English text.
            Assert.Equal({"Hauteur du talon", "Toe spring"}, dictionary.Get({"Heel height", "Toe spring"}))
            ' A language with no column gives a message, and the active language falls back to
            ' English 1033.
            Assert.StartsWith("Dictionary for Japanese", dictionary.SetActiveLanguage(1041))
            Assert.Equal(1033, dictionary.ActiveLCID)
            Assert.Equal("Heel height", dictionary.Get("Heel height"))
        Finally
            work.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub LocalizeString_FindsItemsInAComboBox()
        Using box As New ComboBox
            ' The box mixes a plain string with two localized items, the last with the tag 7.
            box.Items.AddRange({"plain", New obj_LocalizeString("Heel", "Absatz"), New obj_LocalizeString("Toe", "Spitze", 7)})
            ' ToString shows the local text.
            Assert.Equal("Absatz", box.Items(1).ToString)
            Assert.Equal(1, obj_LocalizeString.IndexOf(box, "Heel"))
            ' IndexOf compares the English text case-sensitively, unlike the dictionary's Get.
            Assert.Equal(-1, obj_LocalizeString.IndexOf(box, "heel"))
            Assert.Equal(2, obj_LocalizeString.IndexOfLocal(box, "Spitze"))
            ' The tag is found by its text.
            Assert.Equal(2, obj_LocalizeString.IndexOfTag(box, "7"))
            ' The copy constructor keeps the English text.
            Assert.Equal("Toe", New obj_LocalizeString(CType(box.Items(2), obj_LocalizeString)).English)
        End Using
    End Sub

    <Fact>
    Public Sub Parse_ReadsInvariantNumbersSuffixesAndColours()
        Dim s As Single, l As Long, d As Double, b As Boolean, c As Color
        ' The trailing line break is tolerated, and the period is read as the decimal point.
        Assert.True(lib_Parse.SingleTryParse("2.5" & vbCrLf, s))
        Assert.Equal(2.5F, s)
        Assert.True(lib_Parse.DoubleTryParse("-1.25", d))
        Assert.Equal(-1.25, d)
        ' The M suffix multiplies by a million: 4.1M gives 4,100,000.
        Assert.True(lib_Parse.LongTryParse("4.1M", l))
        Assert.Equal(4100000L, l)
        ' With a comma, only the part before it counts: "3,7" gives 3.
        Assert.True(lib_Parse.LongTryParse("3,7", l))
        Assert.Equal(3L, l)
        Assert.False(lib_Parse.BooleanTryParse("maybe", b))
        ' Even though the parse fails, b comes back True.
        Assert.True(b)
        ' Three parts give red, green and blue; four parts start with alpha, so "128;0;0;255" is
        ' alpha 128 and blue 255.
        Assert.True(lib_Parse.ColorTryParse("255, 0, 0", c))
        Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb, c.ToArgb)
        Assert.True(lib_Parse.ColorTryParse("128;0;0;255", c))
        Assert.Equal(Color.FromArgb(128, 0, 0, 255).ToArgb, c.ToArgb)
        ' A whole number is read as a packed ARGB value.
        Assert.True(lib_Parse.ColorTryParse("-16777216", c))
        Assert.Equal(Color.Black.ToArgb, c.ToArgb)
        Assert.Equal(Color.Red, lib_Parse.ColorParse("Red"))
        Assert.False(lib_Parse.ColorTryParse("notacolor", c))
    End Sub

    <Fact>
    Public Sub Math_ComputeDaysChecksBothValues()
        Assert.Equal(730.5, lib_Math.ComputeDays(10, 100, 121), 6)
        ' A NaN input gives NaN instead of a number.
        Assert.True(Double.IsNaN(lib_Math.ComputeDays(10, 100, Double.NaN)))
        ' Running on a task with a 10 s limit makes a loop that never ends fail the test instead
        ' of hanging it.
        Dim steps = Threading.Tasks.Task.Run(Function() lib_Math.GetSteps(0, 10, 20, 5))
        Assert.True(steps.Wait(10000))
        Assert.Equal({0.0}, steps.Result)
    End Sub

    <Fact>
    Public Sub Convert_ListsAndTextRoundTrip()
        Dim ids As New List(Of Guid) From {Guid.NewGuid, Guid.NewGuid}
        ' Lines that are not GUIDs are skipped, and the others keep their order.
        Assert.Equal(ids, lib_Convert.ToGuidList(ids(0).ToString & vbCrLf & "not a guid" & vbCrLf & ids(1).ToString))
        Assert.Equal(ids, lib_Convert.ToGuidList(lib_Convert.ToText(ids)))
        ' Two CRs in a row leave an empty item between "a" and "b".
        Assert.Equal({"a", "", "b"}, lib_Convert.ToStringList("a" & vbCr & vbCr & "b"))
        ' Each item is followed by Environment.NewLine, and an item that is only a line break is
        ' dropped.
        Assert.Equal("a" & Environment.NewLine & "b" & Environment.NewLine, lib_Convert.ToText(New List(Of String) From {"a", vbCrLf, "b"}))
        ' Bin2Hex and hex2bin undo each other, including for a tab.
        Assert.Equal("La" & vbTab & "sts", lib_Convert.hex2bin(lib_Convert.Bin2Hex("La" & vbTab & "sts")))
    End Sub

    <Fact>
    Public Sub Utils_FormatNumberTruncatesAndSplitsKeepQuotes()
        ' FormatNumber truncates rather than rounds: 1.236 gives 1.23, not 1.24.
        Assert.Equal("1.23", lib_Utils.FormatNumber(1.236, 2))
        ' Trailing zeros are padded by default; with the two False flags, "1.5" keeps no padding.
        Assert.Equal("1.500", lib_Utils.FormatNumber(1.5, 3))
        Assert.Equal("1.5", lib_Utils.FormatNumber(1.5, 3, False, False))
        Assert.Equal("-0.5", lib_Utils.FormatNumber(-0.5, 1))
        Assert.Equal("12", lib_Utils.FormatNumber(12.9, 0))
        ' A tiny value prints as "0.00" with no exponent, while NaN gives Nothing and 1E15 is
        ' written out in full.
        Assert.Equal("0.00", lib_Utils.FormatNumber(0.0000000000001, 2))
        Assert.Null(lib_Utils.FormatNumber(Double.NaN, 2))
        Assert.Equal("1000000000000000.00", lib_Utils.FormatNumber(1.0E+15, 2))
        ' Split_v2 keeps the quote marks in the piece, while Split strips them and keeps the empty
        ' field after the last comma.
        Assert.Equal({"a", "'b;c'", "d"}, lib_Utils.Split_v2("a;'b;c';d", ";", "'"))
        Assert.Equal({"a", "b,c", "d", ""}, lib_Utils.Split("a,""b,c"",d,", ","))
        ' Underscores become spaces, and an all-capital word keeps its case while the others are
        ' lowered.
        Assert.Equal("ALL items ready", lib_Utils.EnumToUserFriendlyReadable("ALL_Items_Ready"))
        Assert.Equal(AnchorStyles.Top Or AnchorStyles.Left, lib_Utils.EnumMerge(AnchorStyles.Top, AnchorStyles.Left))
    End Sub

    <Fact>
    Public Sub FileIO_WritesReadsAndMeasures()
        Dim work = NewFolder("lsfio_")
        Try
            Dim file = Path.Combine(work.FullName, "sub", "last.txt")
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            ' WriteTextFile returns Nothing on success; the next call appends in UTF-8.
            Assert.Null(lib_FileIO.WriteTextFile("Größe 42", file))
            Assert.Null(lib_FileIO.WriteTextFile(vbLf & "line 2", file, True, System.Text.Encoding.UTF8))
            Dim err As String = "old"
            ' The umlaut and ß survive, so the default write and the read agree on encoding.
            Assert.Equal("Größe 42" & vbLf & "line 2", lib_FileIO.ReadTextFile(file, err))
            Assert.Null(err)
            Assert.Equal({"Größe 42", "line 2"}, lib_FileIO.ReadTextFileByLine(file, err))
            ' A missing file gives Nothing and sets err.
            Assert.Null(lib_FileIO.ReadTextFile(Path.Combine(work.FullName, "none.txt"), err))
            Assert.NotNull(err)
            ' The size counts files in subfolders too; here the single file is all there is.
            Assert.Equal(New FileInfo(file).Length, lib_FileIO.GetDirectorySize(work.FullName))
            Assert.Equal("last.txt", lib_FileIO.GetFileName(file))
            ' GetPath cuts after the last backslash and keeps it. Text without one gives "", and a
            ' UNC path keeps its server and share.
            Assert.Equal("C:\dir\", lib_FileIO.GetPath("C:\dir\last.txt"))
            Assert.Equal("", lib_FileIO.GetPath("last.txt"))
            Assert.Equal("\\server\share\", lib_FileIO.GetPath("\\server\share\last.txt"))
            Assert.Equal("a,b", lib_FileIO.ToCSV(New List(Of String) From {"a", "b"}))
            ' ClearDirectory empties the folder but leaves the folder itself.
            lib_FileIO.ClearDirectory(work.FullName)
            Assert.True(work.Exists)
            Assert.Empty(work.GetFileSystemInfos)
        Finally
            work.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub Zip_PacksAFolderByNameAndDeletesIt()
        Dim work = NewFolder("lszipdir_")
        Try
            Dim input = work.CreateSubdirectory("lasts")
            File.WriteAllText(Path.Combine(input.FullName, "a.txt"), "A")
            File.WriteAllText(Path.Combine(input.FullName, "b.txt"), "B")
            ' A folder is packed under the folder's name and, with True, deleted afterwards.
            Dim archive = obj_Zip.CompressTo(input, work.CreateSubdirectory("out"), True)
            Assert.Equal("lasts.zip", archive.Name)
            Assert.False(Directory.Exists(input.FullName))
            Using zip As New ICSharpCode.SharpZipLib.Zip.ZipFile(archive.FullName)
                ' The entries sit at the archive's root, not under the folder's name.
                Assert.Equal({"a.txt", "b.txt"}, zip.Cast(Of ICSharpCode.SharpZipLib.Zip.ZipEntry).Select(Function(e) e.Name).OrderBy(Function(n) n))
            End Using
        Finally
            work.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub Graphics_ConvertsAndBlendsColours()
        Dim hue, saturation, value As Double
        ' Hue 30 at full saturation and value gives (255,128,0).
        Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb, lib_Graphics.HSVtoRGB(30, 1, 1).ToArgb)
        lib_Graphics.RGBtoHSV(Color.FromArgb(0, 128, 255), hue, saturation, value)
        ' The hue of (0,128,255) is about 209.9, and converting back gives the same colour.
        Assert.Equal(209.9, hue, 1)
        Assert.Equal(Color.FromArgb(0, 128, 255).ToArgb, lib_Graphics.HSVtoRGB(hue, saturation, value).ToArgb)
        ' BlinkColor moves 25% of the way to the second colour: 0 + 0.25*255 = 63.75 gives 64, and
        ' 255 - 63.75 = 191.25 gives 191.
        Assert.Equal(Color.FromArgb(64, 64, 64).ToArgb, lib_Graphics.BlinkColor(Color.Black, Color.White, 0.25).ToArgb)
        Assert.Equal(Color.FromArgb(191, 191, 191).ToArgb, lib_Graphics.BlinkColor(Color.White, Color.Black, 0.25).ToArgb)
        ' Bright yellow gets black and dark navy gets white.
        Assert.Equal(Color.Black, lib_Graphics.ContrastColor(Color.Yellow))
        Assert.Equal(Color.White, lib_Graphics.ContrastColor(Color.Navy))
        ' Each channel is added and then clamped to 0..255: A 200+100 gives 255, R 20-30 gives 0,
        ' G 0+10 gives 10, B 250+10 gives 255.
        Assert.Equal(Color.FromArgb(255, 0, 10, 255).ToArgb, lib_Graphics.ColorAddArgb(Color.FromArgb(200, 20, 0, 250), 100, -30, 10, 10).ToArgb)
        ' The gradient starts with the colour given.
        Assert.Equal(Color.Blue.ToArgb, lib_Graphics.CreateColorGradient(Color.Blue, 2)(0).ToArgb)
        ' Of 1000 random colours, at least 990 must be distinct.
        Assert.InRange(Enumerable.Range(0, 1000).Select(Function(i) lib_Graphics.RandomColor.ToArgb).Distinct.Count, 990, 1000)
    End Sub

    <Fact>
    Public Sub IconFactory_RendersSvgVariantsOnce()
        Dim svg = System.Text.Encoding.UTF8.GetBytes("<svg xmlns=""http://www.w3.org/2000/svg"" width=""16"" height=""16""><rect width=""16"" height=""16"" fill=""#FF0000""/></svg>")
        Try
            Dim regular = IconFactory.GetIcon(svg, "red", New Size(32, 32))
            Assert.Equal(New Size(32, 32), regular.Size)
            Assert.Equal(Color.Red.ToArgb, regular.GetPixel(16, 16).ToArgb)
            ' The same source, name and size return the cached bitmap itself.
            Assert.Same(regular, IconFactory.GetIcon(svg, "red", New Size(32, 32)))
            Dim faded = IconFactory.GetIcon(svg, "red", New Size(32, 32), IconFactory.eIconVariant.GrayScale Or IconFactory.eIconVariant.SemiTransparent)
            Dim pixel = faded.GetPixel(16, 16)
            ' GrayScale makes red and blue equal, and SemiTransparent brings alpha to about 100.
            Assert.Equal(pixel.R, pixel.B)
            Assert.InRange(CInt(pixel.R), 70, 82)
            Assert.InRange(CInt(pixel.A), 96, 108)
        Finally
            ' Clearing the cache keeps these bitmaps out of other tests.
            IconFactory.ClearCache()
        End Try
    End Sub

    <Fact>
    Public Sub Forms_SortsAListViewAndFiltersATextBox()
        Using list As New ListView With {.View = View.Details}, box As New TextBox With {.Text = "a1b2"}
            list.Columns.Add("Size")
            ' The control is created so that it has a handle before sorting.
            list.CreateControl()
            list.Items.AddRange({New ListViewItem("10"), New ListViewItem("9"), New ListViewItem("100")})
            ' Sizes sort as numbers (9, 10, 100), not as text, and the header gains the "> "
            ' marker. A second call on the same column reverses the order.
            Assert.Equal(SortOrder.Ascending, lib_Forms.ListView_SortByColumn(list, 0))
            Assert.Equal({"9", "10", "100"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            Assert.Equal("> Size", list.Columns(0).Text)
            Assert.Equal(SortOrder.Descending, lib_Forms.ListView_SortByColumn(list, 0))
            Assert.Equal({"100", "10", "9"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            ' Characters not in the allowed list are removed: "a1b2" becomes "12".
            lib_Forms.TextBox_FilterChars(box, "0123456789")
            Assert.Equal("12", box.Text)
            Dim culture = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                ' Sorting must leave the thread's culture as it found it.
                lib_Forms.ListView_SortByColumn(list, 0)
                Assert.Equal("de-DE", Threading.Thread.CurrentThread.CurrentCulture.Name)
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
            list.Location = New Point(0, 500)
            Assert.True(lib_Forms.ListView_ItemVisibleOrNext(0, list))
        End Using
        Using tree As New TreeView
            Dim root = tree.Nodes.Add("root"), child = root.Nodes.Add("child")
            tree.CreateControl()
            root.Expand()
            Dim at = tree.PointToScreen(New Point(child.Bounds.X + 2, child.Bounds.Y + 2))
            ' The root is dropped onto its own child, and the tree must still hold both nodes.
            lib_Forms.DragDrop_DragDrop(tree, New DragEventArgs(New DataObject(root), 0, at.X, at.Y, DragDropEffects.Move, DragDropEffects.Move))
            Assert.Equal(2, tree.GetNodeCount(True))
        End Using
    End Sub

    <Fact>
    Public Sub HtmlAndXml_FindElementsValuesAndSymbols()
        Dim html = "<p><a href=""x.zip"" id=""y"">get</a> <a href='z.zip'>more</a></p>"
        ' Both double-quoted and single-quoted attributes are found.
        Dim links = lib_HTML.GetElements("a", html)
        Assert.Equal(2, links.Count)
        Assert.Equal("x.zip", lib_HTML.GetPropertyValue("href", links(0)))
        Assert.Equal("z.zip", lib_HTML.GetPropertyValue("href", links(1)))
        Assert.Equal("more", lib_HTML.GetElementValue(links(1)))
        ' Numeric entities are decoded, including &#38; to "&".
        Assert.Equal("Größe & Weite", lib_HTML.HTMLNumberToSymbol("Gr&#246;&#223;e &#38; Weite"))
        Dim xml = "<r><a>1</a><A><a>2</a></A></r>"
        ' index is a cursor that each GetElement call moves past its match, so the calls read one
        ' after another.
        Dim index = 0
        Assert.Equal("1", lib_XML.GetElement(index, "a", xml))
        ' Given with brackets, the tag returns the whole element; without them, only the inner
        ' text is returned. Once past the last match, the result is Nothing.
        Assert.Equal("<a>2</a>", lib_XML.GetElement(index, "<a>", xml))
        Assert.Null(lib_XML.GetElement(index, "a", xml))
    End Sub

End Class
