' Holds one grading setup (a grading type, base dimensions, per-step increments, a size range and
' a list of sized items) and converts it to and from CSV text and XML. Constructors and both
' parsers start from ToDefault, which copies the parts of a fresh DefaultProperties instance, and
' then replace parts with copies of the supplied or parsed values. ToCSV and ToXElement stamp the
' executing assembly's version into their output; ParseCSV and ParseXML read that version first
' and decode only the major versions they accept. Each public operation catches its own exceptions
' and reports failure as False, Nothing or an Unset grading type instead of throwing.
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports [lib].net

Public Class obj_GradingIO
    Implements IDisposable

    ''' <summary>
    ''' Guards Dispose(Boolean) so the handle is released at most once, however many times Dispose
    ''' is called.
    ''' </summary>
    Private _disposed As Boolean = False
    ''' <summary>
    ''' Owns a handle created around IntPtr.Zero with ownsHandle True; Dispose(True) is where it is
    ''' released.
    ''' </summary>
    Private _handle As SafeHandles.SafeFileHandle = New SafeHandles.SafeFileHandle(IntPtr.Zero, True)
#Region "CONSTRUCTORS / DESTRUCTORS"

    ''' <summary>
    ''' With optToDefault True every part is filled from DefaultProperties. DefaultProperties itself
    ''' passes False, so that ToDefault and this constructor do not call each other endlessly. Any
    ''' failure leaves GradingType Unset.
    ''' </summary>
    Public Sub New(Optional optToDefault As Boolean = True)
        MyBase.New()
        Try
            If optToDefault Then ToDefault(Me)
        Catch ex As Exception
            _GradingType = eGradingType.Unset
        End Try
    End Sub

    ''' <summary>
    ''' Deep copy: each non-null part of item is rebuilt through its own copy constructor, so later
    ''' edits to item's parts do not reach this instance. A part that is Nothing in item keeps the
    ''' default set by ToDefault. A null item throws before ToDefault runs, and the catch only sets
    ''' GradingType to Unset.
    ''' </summary>
    Public Sub New(item As obj_GradingIO)
        MyBase.New()
        Try
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            ToDefault(Me)

            _GradingType = item.GradingType

            If item.Dimensions IsNot Nothing Then _Dimensions = New LWH(item.Dimensions)
            If item.SizeRange IsNot Nothing Then _SizeRange = New obj_GradingRange(item.SizeRange)
            If item.Increments IsNot Nothing Then _Increments = New LWH(item.Increments)
            If item.SizeList IsNot Nothing Then _SizeList = New obj_SizeList(item.SizeList)
        Catch ex As Exception
            _GradingType = eGradingType.Unset
        End Try
    End Sub

    ''' <summary>
    ''' Builds a LengthWidthHeight grading from copies of the four parts. The null checks run before
    ''' ToDefault, so a null argument ends in the catch with GradingType Unset and the part fields
    ''' still at their initial Nothing.
    ''' </summary>
    Public Sub New(ivDimension As LWH,
                   ivSizeRange As obj_GradingRange,
                   ivIncrements As LWH,
                   ivSizeList As obj_SizeList)
        MyBase.New()
        Try
            If ivDimension Is Nothing Then Throw New ArgumentNullException(NameOf(ivDimension))
            If ivSizeRange Is Nothing Then Throw New ArgumentNullException(NameOf(ivSizeRange))
            If ivIncrements Is Nothing Then Throw New ArgumentNullException(NameOf(ivIncrements))
            If ivSizeList Is Nothing Then Throw New ArgumentNullException(NameOf(ivSizeList))

            ToDefault(Me)

            _GradingType = eGradingType.LengthWidthHeight
            If ivDimension IsNot Nothing Then _Dimensions = New LWH(ivDimension)
            If ivSizeRange IsNot Nothing Then _SizeRange = New obj_GradingRange(ivSizeRange)
            If ivIncrements IsNot Nothing Then _Increments = New LWH(ivIncrements)
            If ivSizeList IsNot Nothing Then _SizeList = New obj_SizeList(ivSizeList)
        Catch ex As Exception
            _GradingType = eGradingType.Unset
        End Try
    End Sub

    ''' <summary>
    ''' Same as the previous constructor, but the grading type comes from the caller instead of
    ''' being fixed to LengthWidthHeight.
    ''' </summary>
    Public Sub New(ivGradingType As eGradingType,
                   ivDimension As LWH,
                   ivSizeRange As obj_GradingRange,
                   ivIncrements As LWH,
                   ivSizeList As obj_SizeList)
        MyBase.New()
        Try
            If ivDimension Is Nothing Then Throw New ArgumentNullException(NameOf(ivDimension))
            If ivSizeRange Is Nothing Then Throw New ArgumentNullException(NameOf(ivSizeRange))
            If ivIncrements Is Nothing Then Throw New ArgumentNullException(NameOf(ivIncrements))
            If ivSizeList Is Nothing Then Throw New ArgumentNullException(NameOf(ivSizeList))

            ToDefault(Me)


            _GradingType = ivGradingType
            If ivDimension IsNot Nothing Then _Dimensions = New LWH(ivDimension)
            If ivSizeRange IsNot Nothing Then _SizeRange = New obj_GradingRange(ivSizeRange)
            If ivIncrements IsNot Nothing Then _Increments = New LWH(ivIncrements)
            If ivSizeList IsNot Nothing Then _SizeList = New obj_SizeList(ivSizeList)

        Catch ex As Exception
            GradingType = eGradingType.Unset
        End Try

    End Sub


    ''' <summary>
    ''' Releases the handle and tells the garbage collector that no finalizer work remains for this
    ''' instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' disposing is True only when called from Dispose(); with False the handle is left alone and
    ''' the object is only marked as disposed.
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


    ''' <summary>
    ''' The part fields are Protected, so derived classes reach them directly. The property setters
    ''' below store the given reference as is, unlike the constructors, which copy.
    ''' </summary>
    Protected _Dimensions As LWH
    Protected _SizeRange As obj_GradingRange
    Protected _Increments As LWH
    Protected _SizeList As obj_SizeList
    Private _GradingType As eGradingType

    ''' <summary>
    ''' Written by name in both CSV and XML output and parsed back ignoring case, so renaming a
    ''' member breaks files already written. Unset (0) is the value IsValid rejects.
    ''' </summary>
    Public Enum eGradingType
        Unset = 0
        BoundingBox = 1
        LengthWidthHeight = 2
        LengthBall = 3
    End Enum

#Region "PROPERTIES"

    Public Property GradingType As eGradingType
        Get
            Return _GradingType
        End Get
        Set(value As eGradingType)
            _GradingType = value
        End Set
    End Property

    Public Property Dimensions As LWH
        Get
            Return _Dimensions
        End Get
        Set(value As LWH)
            _Dimensions = value
        End Set
    End Property

    Public Property SizeRange As obj_GradingRange
        Get
            Return _SizeRange
        End Get
        Set(value As obj_GradingRange)
            _SizeRange = value
        End Set
    End Property

    Public Property Increments As LWH
        Get
            Return _Increments
        End Get
        Set(value As LWH)
            _Increments = value
        End Set
    End Property

    Public Property SizeList As obj_SizeList
        Get
            Return _SizeList
        End Get
        Set(value As obj_SizeList)
            _SizeList = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Compares the grading type exactly and each part through its own IsEqual with the same
    ''' millimetre tolerance, stopping at the first mismatch. A part that is Nothing on this
    ''' instance raises an exception, which is caught and reported as not equal. iovOtherObj is
    ''' passed ByRef but never reassigned here.
    ''' </summary>
    Public Function IsEqual(ByRef iovOtherObj As obj_GradingIO, Optional optToleranceMillimeters As Double = 0.01) As Boolean
        Try
            If iovOtherObj Is Nothing Then Return False
            If GradingType <> iovOtherObj.GradingType Then Return False
            If Not Dimensions.IsEqual(iovOtherObj.Dimensions, optToleranceMillimeters) Then Return False
            If Not SizeRange.IsEqual(iovOtherObj.SizeRange, optToleranceMillimeters) Then Return False
            If Not Increments.IsEqual(iovOtherObj.Increments, optToleranceMillimeters) Then Return False
            If Not SizeList.IsEqual(iovOtherObj.SizeList, optToleranceMillimeters) Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Valid only when a grading type is chosen and all four parts report themselves valid; a
    ''' Nothing part throws and yields False. ParseXML uses this as its final check, while ParseCSV
    ''' does not call it.
    ''' </summary>
    Public Function IsValid() As Boolean
        Try
            If GradingType = eGradingType.Unset Then Return False

            If Not Dimensions.IsValid Then Return False
            If Not SizeRange.IsValid Then Return False
            If Not Increments.IsValid Then Return False
            If Not SizeList.IsValid Then Return False

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one row per part, each starting with the key ParseCSV searches for: Version,
    ''' GradingType, Dimensions (L, W, H), Increments (L, W, H), SizeRange (reference, start, end,
    ''' step), and one obj_SizeItem row per list entry (enabled, size, L, W, H). Lengths use
    ''' ivDecimalResolution, while sizes and the range always use 2 decimals. Returns Nothing if any
    ''' part is Nothing or formatting fails.
    ''' </summary>
    Public Function ToCSV(ivDecimalResolution As Integer, Optional optSeparator As String = ",") As String
        Try


            ' ParseCSV takes its separator from the Version row, so it uses optSeparator too.
            Dim lvResult As String = $"Version{optSeparator}{Assembly.GetExecutingAssembly.GetName().Version.ToString()}{Environment.NewLine}"

            ' The enum is written by name, e.g. LengthWidthHeight, and ParseCSV reads it back with
            ' Enum.TryParse.
            lvResult &= $"GradingType{optSeparator}{GradingType.ToString}{Environment.NewLine}"

            lvResult &= $"Dimensions{optSeparator}{lib_Utils.FormatNumber(Dimensions.Length, ivDecimalResolution, False, True)}{optSeparator}{lib_Utils.FormatNumber(Dimensions.Width, ivDecimalResolution, False, True)}{optSeparator}{lib_Utils.FormatNumber(Dimensions.Height, ivDecimalResolution, False, True)}{Environment.NewLine}"

            lvResult &= $"Increments{optSeparator}{lib_Utils.FormatNumber(Increments.Length, ivDecimalResolution, False, True)}{optSeparator}{lib_Utils.FormatNumber(Increments.Width, ivDecimalResolution, False, True)}{optSeparator}{lib_Utils.FormatNumber(Increments.Height, ivDecimalResolution, False, True)}{Environment.NewLine}"

            lvResult &= $"SizeRange{optSeparator}{lib_Utils.FormatNumber(SizeRange.Reference, 2, False, True)}{optSeparator}{lib_Utils.FormatNumber(SizeRange.Start, 2, False, True)}{optSeparator}{lib_Utils.FormatNumber(SizeRange.End, 2, False, True)}{optSeparator}{lib_Utils.FormatNumber(SizeRange.Step, 2, False, True)}{Environment.NewLine}"

            ' Each item row has six tokens. ParseCSV accepts such a row from five tokens on and
            ' treats a missing height as 0.
            For y As Integer = 0 To _SizeList.Count - 1
                lvResult &= $"obj_SizeItem{optSeparator}{_SizeList(y).Enabled.ToString}{optSeparator}{lib_Utils.FormatNumber(_SizeList(y).Size, 2, False, True)}{optSeparator}{lib_Utils.FormatNumber(_SizeList(y).Dimensions.Length, ivDecimalResolution, False, True)}{optSeparator}{lib_Utils.FormatNumber(_SizeList(y).Dimensions.Width, ivDecimalResolution, False, True)}{optSeparator}{lib_Utils.FormatNumber(_SizeList(y).Dimensions.Height, ivDecimalResolution, False, True)}{Environment.NewLine}"
            Next

            Return lvResult
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when ToXElement fails, through the null-conditional call.
    ''' </summary>
    Public Function ToXML(ivDecimalResolution As Integer) As String
        Try
            Dim lvNode As XElement = ToXElement(ivDecimalResolution)
            Return lvNode?.ToString
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The root element is named after the runtime type, which for this class is obj_GradingIO, the
    ''' name ParseXML looks for. A part that is Nothing or not valid is left out, so the element
    ''' read back for it is Nothing. The version comes from the executing assembly and ParseXML
    ''' accepts major version 5 only, so this output reads back only while the assembly's major
    ''' version is 5.
    ''' </summary>
    Public Function ToXElement(ivDecimalResolution As Integer) As XElement
        Try
            Dim lvRoot As XElement = New XElement(Me.GetType.Name)


            lvRoot.Add(New XElement("Version", Assembly.GetExecutingAssembly.GetName().Version.ToString))
            lvRoot.Add(New XElement("GradingType", _GradingType.ToString))

            If _Dimensions IsNot Nothing AndAlso _Dimensions.IsValid Then lvRoot.Add(New XElement("Dimensions", _Dimensions.ToXElement(ivDecimalResolution)))
            If _Increments IsNot Nothing AndAlso _Increments.IsValid Then lvRoot.Add(New XElement("Increments", _Increments.ToXElement(ivDecimalResolution)))
            If _SizeRange IsNot Nothing AndAlso _SizeRange.IsValid Then lvRoot.Add(New XElement("SizeRange", _SizeRange.ToXElement(ivDecimalResolution)))
            If _SizeList IsNot Nothing AndAlso _SizeList.IsValid Then lvRoot.Add(New XElement("SizeList", _SizeList.ToXElement(ivDecimalResolution)))

            Return lvRoot
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True with a new item on success. On any failure item is set to Nothing and the
    ''' result is False, so callers must test the return value before using item. Rows are found by
    ''' their leading key, so their order in the text does not matter, and for each single-value key
    ''' only the first matching row is used.
    ''' </summary>
    Public Shared Function ParseCSV(ivFileContent As String, ByRef item As obj_GradingIO) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivFileContent) Then Throw New ArgumentNullException(NameOf(ivFileContent))
            item = New obj_GradingIO(True)

            Dim lvSplitCharSeparator As Char
            Dim lvTokens() As String
            Dim lvVersionRowIndex As Integer
            Dim lvFileRows() As String

            lvFileRows = ivFileContent.Split(Environment.NewLine)
            If lvFileRows Is Nothing OrElse lvFileRows.Length < 1 Then Throw New Exception("Invalid file")

            ' Trimming removes whitespace around each row, including any stray line-break
            ' character, so the StartsWith checks below match from the row's first character.
            For i As Integer = 0 To lvFileRows.Length - 1
                lvFileRows(i) = lvFileRows(i).Trim
            Next

            'determine separator
            lvSplitCharSeparator = Nothing
            For asciiChar As Integer = 32 To 128
                lvSplitCharSeparator = Strings.Chr(asciiChar)
                lvTokens = lvFileRows(0).Split(lvSplitCharSeparator)
                If lvTokens IsNot Nothing AndAlso lvTokens.Length >= 2 AndAlso lvTokens(0) = "Version" Then
                    Exit For
                End If
                lvSplitCharSeparator = Nothing
            Next
            ' Nothing for a Char is Chr(0), which the loop never tries, so this fires only when no
            ' character from 32 to 128 produced a Version first token.
            If lvSplitCharSeparator = Nothing Then Throw New Exception("Csv separator can not be determined")
            lvVersionRowIndex = -1
            ' The detection above already required row 0 to start with Version and the separator,
            ' so this search stops at index 0.
            For y As Integer = 0 To lvFileRows.Count - 1
                If lvFileRows(y).StartsWith("Version" & lvSplitCharSeparator.ToString) Then
                    lvVersionRowIndex = y
                    Exit For
                End If
            Next
            If lvVersionRowIndex < 0 Then Throw New Exception("Version row not found")

            lvTokens = lvFileRows(lvVersionRowIndex).Split(lvSplitCharSeparator)
            If lvTokens Is Nothing OrElse lvTokens.Length < 2 Then Throw New Exception("Version row is not in correct format")


            Dim lvVersion As Version = Nothing
            ' The literal CSV v2 marker is treated as the current assembly version, so it passes
            ' the major check below only while that major is 5 or lower.
            If lvTokens(1) = "CSV v2" Then
                lvVersion = Assembly.GetExecutingAssembly.GetName().Version
            Else
                Version.TryParse(lvTokens(1), lvVersion)
            End If

            If lvVersion Is Nothing Then Throw New Exception("Version is not in correct format")

            ' Every major version up to 5 is decoded with the same layout. A newer major skips
            ' this block and falls through to item = Nothing and False.
            If lvVersion.Major <= 5 Then
                'v2 = Ver 5.0

                'grad type
                lvVersionRowIndex = -1
                For y As Integer = 0 To lvFileRows.Count - 1
                    If lvFileRows(y).StartsWith("GradingType" & lvSplitCharSeparator.ToString()) Then
                        lvVersionRowIndex = y
                        Exit For
                    End If
                Next
                If lvVersionRowIndex < 0 Then Throw New Exception("Grading item type row not found")

                lvTokens = lvFileRows(lvVersionRowIndex).Split(lvSplitCharSeparator)
                If lvTokens Is Nothing OrElse lvTokens.Length < 2 Then Throw New Exception("Grading item type row is not in correct format")
                ' The property is passed ByRef, so VB writes the parsed value back into
                ' item.GradingType after the call; matching ignores case.
                If Not [Enum].TryParse(lvTokens(1), True, item.GradingType) Then Throw New Exception("Grading item type invalid format")

                'dimension
                lvVersionRowIndex = -1
                For y As Integer = 0 To lvFileRows.Count - 1
                    If lvFileRows(y).StartsWith("Dimensions" & lvSplitCharSeparator.ToString()) Then
                        lvVersionRowIndex = y
                        Exit For
                    End If
                Next
                If lvVersionRowIndex < 0 Then Throw New Exception("obj_Grading.Dimensions not found")

                lvTokens = lvFileRows(lvVersionRowIndex).Split(lvSplitCharSeparator)
                If lvTokens Is Nothing OrElse lvTokens.Length < 3 Then Throw New Exception("obj_Grading.Dimensions row is not in correct format")
                Dim dblValue1 As Double
                Dim dblValue2 As Double
                Dim dblValue3 As Double
                If Not lib_Parse.DoubleTryParse(lvTokens(1), dblValue1) Then Throw New Exception("obj_Grading.Dimensions base item row is not in correct format (Length)")
                If Not lib_Parse.DoubleTryParse(lvTokens(2), dblValue2) Then Throw New Exception("obj_Grading.Dimensions row is not in correct format (Width)")
                ' Height is optional: a row with only length and width, or with an unparsable
                ' third value, gets height 0. For example, Dimensions;120;80 gives LWH(120, 80,
                ' 0), assuming both numbers parse.
                If lvTokens.Length < 4 OrElse Not lib_Parse.DoubleTryParse(lvTokens(3), dblValue3) Then dblValue3 = 0

                item.Dimensions = New LWH(dblValue1, dblValue2, dblValue3)


                'increments
                lvVersionRowIndex = -1
                For y As Integer = 0 To lvFileRows.Count - 1
                    If lvFileRows(y).StartsWith("Increments" & lvSplitCharSeparator.ToString()) Then
                        lvVersionRowIndex = y
                        Exit For
                    End If
                Next
                If lvVersionRowIndex < 0 Then Throw New Exception("obj_Grading.Increments not found")

                ' Same rules as Dimensions: at least length and width are required, and height
                ' defaults to 0.
                lvTokens = lvFileRows(lvVersionRowIndex).Split(lvSplitCharSeparator)
                If lvTokens Is Nothing OrElse lvTokens.Length < 3 Then Throw New Exception("obj_Grading.Increments row is not in correct format")
                If Not lib_Parse.DoubleTryParse(lvTokens(1), dblValue1) Then Throw New Exception("obj_Grading.Increments base item row is not in correct format (Length)")
                If Not lib_Parse.DoubleTryParse(lvTokens(2), dblValue2) Then Throw New Exception("obj_Grading.Increments row is not in correct format (Width)")
                If lvTokens.Length < 4 OrElse Not lib_Parse.DoubleTryParse(lvTokens(3), dblValue3) Then dblValue3 = 0

                item.Increments = New LWH(dblValue1, dblValue2, dblValue3)


                'sizerange
                lvVersionRowIndex = -1
                For y As Integer = 0 To lvFileRows.Count - 1
                    If lvFileRows(y).StartsWith("SizeRange" & lvSplitCharSeparator.ToString()) Then
                        lvVersionRowIndex = y
                        Exit For
                    End If
                Next
                If lvVersionRowIndex < 0 Then Throw New Exception("obj_Grading.SizeRange not found")

                lvTokens = lvFileRows(lvVersionRowIndex).Split(lvSplitCharSeparator)
                ' All four range values are required, so the row needs at least five tokens,
                ' counting the key.
                If lvTokens Is Nothing OrElse lvTokens.Length < 5 Then Throw New Exception("obj_Grading.SizeRange row is not in correct format")

                Dim dblRefSize As Double
                Dim dblStartSize As Double
                Dim dblEndSize As Double
                Dim dblStep As Double

                If Not lib_Parse.DoubleTryParse(lvTokens(1), dblRefSize) Then Throw New Exception("obj_Grading.SizeRange base item row is not in correct format (Ref size)")
                If Not lib_Parse.DoubleTryParse(lvTokens(2), dblStartSize) Then Throw New Exception("obj_Grading.SizeRange base item row is not in correct format (start size)")
                If Not lib_Parse.DoubleTryParse(lvTokens(3), dblEndSize) Then Throw New Exception("obj_Grading.SizeRange base item row is not in correct format (end size)")
                If Not lib_Parse.DoubleTryParse(lvTokens(4), dblStep) Then Throw New Exception("obj_Grading.SizeRange base item row is not in correct format (step)")

                item.SizeRange = New obj_GradingRange(dblRefSize, dblStartSize, dblEndSize, dblStep)


                'sizelist
                Dim lvSizeList As obj_SizeList = New obj_SizeList(True)

                ' Unlike the single-value rows, every obj_SizeItem row is read, in text order. A
                ' row with fewer than five tokens, or whose enabled flag, size, length or width
                ' does not parse, is skipped without error.
                For y As Integer = 0 To lvFileRows.Length - 1
                    If lvFileRows(y).StartsWith("obj_SizeItem" & lvSplitCharSeparator.ToString()) Then

                        lvTokens = lvFileRows(y).Split(lvSplitCharSeparator)

                        If lvTokens IsNot Nothing And lvTokens.Length >= 5 Then

                            Dim si As New obj_SizeItem(True)

                            ' The AndAlso chain stops at the first failed parse, so a partly
                            ' parsed item is never added to the list.
                            If lib_Parse.BooleanTryParse(lvTokens(1), si.Enabled) AndAlso
                                lib_Parse.DoubleTryParse(lvTokens(2), si.Size) AndAlso
                                lib_Parse.DoubleTryParse(lvTokens(3), si.Dimensions.Length) AndAlso
                                lib_Parse.DoubleTryParse(lvTokens(4), si.Dimensions.Width) Then
                                ' dblValue3 still holds a value from earlier rows, so it is always
                                ' reassigned here: the parsed height, or 0 when the sixth token is
                                ' missing or unparsable.
                                If lvTokens.Length < 6 OrElse Not lib_Parse.DoubleTryParse(lvTokens(5), dblValue3) Then dblValue3 = 0

                                si.Dimensions.Height = dblValue3
                                lvSizeList.Add(si)
                            End If

                        End If

                    End If
                Next

                ' At least one usable size row is required; otherwise the whole parse fails.
                If lvSizeList.Count = 0 Then Throw New Exception("obj_SizeList list is not valid")

                ' Stores a copy built from the collected list rather than the working list itself.
                item.SizeList = New obj_SizeList(lvSizeList)

                Return True
            End If

            item = Nothing
            Return False
        Catch ex As Exception
            item = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts either the obj_GradingIO element itself, with its name compared ignoring case, or
    ''' any element containing one, taking the first descendant with exactly that name. Only major
    ''' version 5 is decoded. Each part is delegated to its own ParseXML, and the result must pass
    ''' IsValid. On failure item becomes Nothing and False is returned.
    ''' </summary>
    Public Shared Function ParseXML(ivNode As XElement, ByRef item As obj_GradingIO) As Boolean
        Try
            If ivNode Is Nothing Then Throw New ArgumentNullException(NameOf(ivNode))

            item = New obj_GradingIO(True)
            Dim lvName As String = item.GetType.Name
            Dim lvNode As XElement = If(ivNode.Name.LocalName.Equals(lvName, StringComparison.OrdinalIgnoreCase), ivNode, ivNode.Descendants(lvName).FirstOrDefault)
            If lvNode Is Nothing Then Throw New ArgumentNullException(NameOf(lvNode))

            ' The null-conditional chain turns a missing Version element into Nothing, which the
            ' next check rejects.
            Dim lvVersionValue As String = lvNode.Element("Version")?.Value?.Trim
            Dim lvVersion As Version = Nothing
            If String.IsNullOrWhiteSpace(lvVersionValue) OrElse Not Version.TryParse(lvVersionValue, lvVersion) Then Throw New Exception("invalid version")

            ' New Version(5, 0).Major is 5. Unlike ParseCSV, older majors and the CSV v2 marker
            ' are not accepted here.
            If lvVersion.Major = New Version(5, 0).Major Then
                Dim lvGradingTypeString As String = lvNode.Element("GradingType")?.Value?.Trim
                If String.IsNullOrWhiteSpace(lvGradingTypeString) OrElse
                    Not [Enum].TryParse(lvGradingTypeString, True, item.GradingType) Then Throw New Exception("invalid gradingtype")

                ' The properties are passed ByRef, so each part parser's result is written back
                ' into item.
                If Not LWH.ParseXML(lvNode.Element("Dimensions"), item.Dimensions) Then Throw New Exception("invalid dimensions")

                If Not LWH.ParseXML(lvNode.Element("Increments"), item.Increments) Then Throw New Exception("invalid dimensions")

                If Not obj_GradingRange.ParseXML(lvNode.Element("SizeRange"), item.SizeRange) Then Throw New Exception("invalid size range")
                If Not obj_SizeList.ParseXML(lvNode.Element("SizeList"), item.SizeList) Then Throw New Exception("invalid sizelist")

                If Not item.IsValid Then Throw New Exception("invalid data")

                Return True
            Else
                Throw New Exception("unsupported version")
            End If

        Catch ex As Exception
            item = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' XElement.Parse throws on malformed text; the exception is caught and reported as False with
    ''' item set to Nothing.
    ''' </summary>
    Public Shared Function ParseXML(ivXMLContent As String,
                                    ByRef item As obj_GradingIO) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivXMLContent) Then Throw New ArgumentNullException(NameOf(ivXMLContent))
            Return ParseXML(XElement.Parse(ivXMLContent), item)
        Catch ex As Exception
            item = Nothing
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Passes False to the constructor because the True path calls ToDefault, which calls this
    ''' function again, so True here would recurse without end. Each call builds new range and list
    ''' instances.
    ''' </summary>
    Public Shared Function DefaultProperties() As obj_GradingIO
        Return New obj_GradingIO(False) With {
                .GradingType = eGradingType.Unset,
                .Dimensions = LWH.Unset,
                .SizeRange = New obj_GradingRange(True),
                .Increments = LWH.Unset,
                .SizeList = New obj_SizeList(True)
                }
    End Function
    ''' <summary>
    ''' Assigns the parts of a newly built default instance, so each call gives item its own range
    ''' and list objects instead of sharing them. item must not be Nothing; the constructors pass
    ''' Me.
    ''' </summary>
    Public Shared Sub ToDefault(ByRef item As obj_GradingIO)
        'assign current default properties value
        Dim lvDefaultValues As obj_GradingIO = DefaultProperties()
        item.GradingType = lvDefaultValues.GradingType
        item.Dimensions = lvDefaultValues.Dimensions
        item.SizeRange = lvDefaultValues.SizeRange
        item.Increments = lvDefaultValues.Increments
        item.SizeList = lvDefaultValues.SizeList
    End Sub

End Class
