' Gathers shared helpers for Windows Forms: keeping windows inside the combined area of all
' screens, stripping characters from text boxes, sorting, comparing and editing ListView items and
' groups, searching TreeView nodes, drag-and-drop reordering, and hiding tab pages. Every Shared
' method wraps its work in a Try whose Catch swallows the exception, then falls through to a
' default such as Point.Empty, Nothing, False or -1, so a caller cannot tell a failure from a
' genuine default. ListView sort state lives in the column header text: ListView_SortByColumn
' reads a "> " or "< " prefix, and ListView_Sort rewrites it and installs the column comparer.
' TabManager keeps hidden pages between calls in a dictionary.
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class lib_Forms

#Region "Structures/Enumerations"

  ''' <summary>
  ''' Values are single bits so they combine with Or; for example Text Or Path is 10 and searches
  ''' both. Unset is 1 rather than 0, so it is a real bit, and TreeView_FindNode tests only Text,
  ''' Name and Path with HasFlag.
  ''' </summary>
  <Flags>
  Enum eNodeSearchLocations As Integer

    Unset = 1
    Text = 2
    Name = 4
    Path = 8

  End Enum

  ''' <summary>
  ''' Fields are declared in the order left, top, right, bottom to match the Win32 RECT that
  ''' GetWindowRect fills with screen coordinates; right and bottom are edges, so width is right -
  ''' left.
  ''' </summary>
  Structure RECT
    Dim left As Integer
    Dim top As Integer
    Dim right As Integer
    Dim bottom As Integer
  End Structure

#End Region

#Region "API"

  ''' <summary>
  ''' Gives the outer bounds of a window in screen coordinates; the second FormToScreen,
  ''' ScreenToForm and ScreenFromWindow use it.
  ''' </summary>
  <DllImport("user32.dll")>
  Private Shared Function GetWindowRect(ByVal hwnd As IntPtr, ByRef lpRect As RECT) As Boolean
  End Function

  ''' <summary>
  ''' Used only by DragDrop_ScrollControl to send a scroll message to a control's window.
  ''' </summary>
  <DllImport("user32.dll")>
  Private Shared Function SendMessage(ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Object) As Integer
  End Function

#End Region

#Region "Forms"

  ''' <summary>
  ''' Clamps a proposed top-left corner so a window of ivSize stays inside the bounding rectangle of
  ''' all monitors. Because that rectangle is a union, a gap between monitors of different sizes
  ''' counts as inside, and a point in it is left unchanged. Returns Point.Empty if anything throws.
  ''' </summary>
  Public Shared Function FormToScreen(ivLocation As Point, ivSize As Size) As Point

    Try

      Dim aFormLocation As Point = New Point(ivLocation.X, ivLocation.Y)

      ' Seeds the union with the first entry of AllScreens and widens it by each other screen; two
      ' 1920x1080 screens side by side give a rectangle from 0,0 to 3840,1080.
      Dim SystemBounds As New Rectangle(Screen.AllScreens(0).Bounds.Location, Screen.AllScreens(0).Bounds.Size)

      For i As Integer = 1 To Screen.AllScreens.Count - 1

        Dim ScreenBounds As New Rectangle(Screen.AllScreens(i).Bounds.Location, Screen.AllScreens(i).Bounds.Size)
        SystemBounds = Rectangle.Union(SystemBounds, ScreenBounds)

      Next

      ' Use All screen Rectangle
      If aFormLocation.X < SystemBounds.Location.X Then aFormLocation.X = SystemBounds.Location.X
      If aFormLocation.Y < SystemBounds.Location.Y Then aFormLocation.Y = SystemBounds.Location.Y
      ' The right and bottom limits use the union's Right and Bottom. With one 1920x1080 screen at
      ' 0,0, a location of (1800,50) with size (300,200) becomes (1620,50). Because these checks
      ' run after the left and top checks, a form 2000 wide ends at X = -80.
      If aFormLocation.X + ivSize.Width > SystemBounds.Right Then aFormLocation.X = SystemBounds.Right - ivSize.Width
      If aFormLocation.Y + ivSize.Height > SystemBounds.Bottom Then aFormLocation.Y = SystemBounds.Bottom - ivSize.Height

      Return aFormLocation

    Catch ex As Exception

    End Try

    Return Point.Empty

  End Function

  ''' <summary>
  ''' Same clamping as the other overload, except ivLocation is taken as an offset from the owner
  ''' window's top-left corner; the result is in screen coordinates.
  ''' </summary>
  Public Shared Function FormToScreen(owner As IntPtr, ivLocation As Point, ivSize As Size) As Point

    Try

      ' Get The Owner Form Location
      Dim rect As New RECT
      GetWindowRect(owner, rect)

      ' With the owner at (100,200) and ivLocation (10,20), the unclamped screen position is
      ' (110,220).
      Dim aFormLocation As New Point(rect.left + ivLocation.X, rect.top + ivLocation.Y)

      Dim SystemBounds As New Rectangle(Screen.AllScreens(0).Bounds.Location, Screen.AllScreens(0).Bounds.Size)

      For i As Integer = 1 To Screen.AllScreens.Count - 1

        Dim ScreenBounds As New Rectangle(Screen.AllScreens(i).Bounds.Location, Screen.AllScreens(i).Bounds.Size)
        SystemBounds = Rectangle.Union(SystemBounds, ScreenBounds)

      Next

      ' Use All screen Rectangle
      If aFormLocation.X < SystemBounds.Location.X Then aFormLocation.X = SystemBounds.Location.X
      If aFormLocation.Y < SystemBounds.Location.Y Then aFormLocation.Y = SystemBounds.Location.Y
      If aFormLocation.X + ivSize.Width > SystemBounds.Right Then aFormLocation.X = SystemBounds.Right - ivSize.Width
      If aFormLocation.Y + ivSize.Height > SystemBounds.Bottom Then aFormLocation.Y = SystemBounds.Bottom - ivSize.Height

      Return aFormLocation

    Catch ex As Exception

    End Try

    Return Point.Empty

  End Function

  ''' <summary>
  ''' Reverses the offset step of FormToScreen: with the window at (100,50), the screen point
  ''' (130,70) becomes (30,20). A point exactly on the window's corner gives (0,0), which is also
  ''' the value returned on an exception.
  ''' </summary>
  Public Shared Function ScreenToForm(owner As IntPtr, ivLocation As Point) As Point

    Try
      Dim rect As New RECT
      GetWindowRect(owner, rect)
      Return New Point(ivLocation.X - rect.left, ivLocation.Y - rect.top)
    Catch e As Exception
    End Try

    Return Point.Empty

  End Function

  ''' <summary>
  ''' Rebuilds width and height from the edges, then Screen.FromRectangle picks the screen holding
  ''' the largest part of the window. Nothing is returned on an exception.
  ''' </summary>
  Public Shared Function ScreenFromWindow(owner As IntPtr) As Screen

    Try

      Dim rect As New RECT
      GetWindowRect(owner, rect)
      Return Screen.FromRectangle(New Rectangle(rect.left, rect.top, rect.right - rect.left, rect.bottom - rect.top))

    Catch e As Exception
    End Try

    Return Nothing

  End Function

#End Region

#Region "TextBox"

  ''' <summary>
  ''' Deletes every occurrence of each character in ivCharsToRemove, and does so only when at least
  ''' one is present, so the caret is not touched otherwise. A list of only whitespace returns
  ''' early, so spaces alone can never be stripped this way.
  ''' </summary>
  Public Shared Sub TextBox_RemoveChars(ByRef iovTextBox As TextBox, ivCharsToRemove As String)

    Try

      If iovTextBox Is Nothing Then Return
      If String.IsNullOrWhiteSpace(ivCharsToRemove) = True Then Return

      ' The string converts to a Char array, so each character of the list is matched on its own.
      If iovTextBox.Text.IndexOfAny(CType(ivCharsToRemove, Char())) >= 0 Then
        ' Steps one place back on the assumption that a single character was just typed before the
        ' caret and is being removed. For "12x" with the caret at 3 and "x" removed, the text
        ' becomes "12" and the caret goes to 2, right after the "2".
        Dim CaretPosition As Integer = iovTextBox.SelectionStart - 1
        ' In a multiline box each line is filtered on its own and Lines is written back, so the
        ' line breaks, which are not part of any line string, stay in place.
        If iovTextBox.Multiline = True Then
          Dim aLines As New List(Of String)
          For i As Integer = 0 To iovTextBox.Lines.Length - 1
            aLines.Add(lib_Utils.RemoveChars(iovTextBox.Lines(i), ivCharsToRemove))
          Next
          iovTextBox.Lines = aLines.ToArray
        Else
          iovTextBox.Text = lib_Utils.RemoveChars(iovTextBox.Text, ivCharsToRemove)
        End If
        ' Clears any selection. The caret is then clamped to the new length, and a caret of -1
        ' (SelectionStart was 0) leaves the position set by the text assignment.
        iovTextBox.SelectionLength = 0
        If CaretPosition > iovTextBox.Text.Length Then CaretPosition = iovTextBox.Text.Length
        If CaretPosition >= 0 Then iovTextBox.SelectionStart = CaretPosition
      End If

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Turns an allow-list into a removal list: every allowed character is erased from a copy of the
  ''' text, and whatever remains is passed to TextBox_RemoveChars. With allowed "0123456789" and
  ''' text "4a2b", the leftover "ab" is removed and "42" stays.
  ''' </summary>
  Public Shared Sub TextBox_FilterChars(ByRef iovTextBox As TextBox, ivAllowedChars As String)
    Try
      If iovTextBox Is Nothing Then Return
      If String.IsNullOrWhiteSpace(ivAllowedChars) = True Then Return

      Dim aChars As String = iovTextBox.Text
      For i As Integer = 0 To ivAllowedChars.Length - 1
        If aChars.IndexOf(ivAllowedChars(i)) >= 0 Then
          aChars = aChars.Replace(ivAllowedChars(i), "")
        End If
      Next

      ' When the leftover is only whitespace, nothing is removed: with digits allowed, "1 2" keeps
      ' its space.
      If String.IsNullOrWhiteSpace(aChars) = False Then
        TextBox_RemoveChars(iovTextBox, aChars)
      End If

    Catch ex As Exception

    End Try

  End Sub

#End Region

#Region "List View"

#Region "Structure"

  ''' <summary>
  ''' Comparer installed as ListView.ListViewItemSorter. It reads the text of one column from each
  ''' item and compares the two as numbers, then as dates, and otherwise as strings, in the chosen
  ''' order.
  ''' </summary>
  Private NotInheritable Class obj_ListViewColumnSorter

    Implements IComparer

    Private _ColumnNumber As Integer
    Private _SortOrder As SortOrder
    Private _ParseNumber As Boolean = False
    ''' <summary>
    ''' Read only when _ParseNumber is True, so the first constructor can leave it Nothing.
    ''' </summary>
    Private _NonNumericExpressions As List(Of String)

    Public Sub New(ByVal ivColumnNumber As Integer,
                   ByVal ivSortOrder As SortOrder)

      ' Initialize the column number and sort order.
      _ColumnNumber = ivColumnNumber
      _SortOrder = ivSortOrder
    End Sub

    Public Sub New(ByVal ivColumnNumber As Integer,
                   ByVal ivSortOrder As SortOrder,
                   ByVal ivParseNumber As Boolean,
                   ByVal ivNonNumericExpressions As List(Of String))

      ' Initialize the column number and sort order.
      _ColumnNumber = ivColumnNumber
      _SortOrder = ivSortOrder
      _ParseNumber = ivParseNumber
      _NonNumericExpressions = ivNonNumericExpressions
      ' Makes sure the list exists whenever parsing is on, so the IndexOf calls in Compare have
      ' something to search.
      If _ParseNumber = True AndAlso _NonNumericExpressions Is Nothing Then _NonNumericExpressions = New List(Of String)

    End Sub

    ''' <summary>
    ''' ListView.Sort calls this once per pair, so the culture is swapped and restored for every
    ''' comparison. Any exception, such as an argument that is not a ListViewItem, ends in the -1
    ''' below.
    ''' </summary>
    Public Function Compare(ByVal ivX As Object, ByVal ivY As Object) As Integer Implements IComparer.Compare

      ' Forces the calling thread's culture to en-US so that number-to-string conversion,
      ' IsNumeric, IsDate, DateTime.Parse and String.Compare all follow the same rules. The
      ' thread's own culture is put back once the comparison ends.
      Dim aCulture As Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
      If Not aCulture.Name = "en-US" Then
        System.Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
      End If

      Try

        ' Cast x and y to the ListViewItem type
        Dim aItemX As ListViewItem = CType(ivX, ListViewItem)
        Dim aItemY As ListViewItem = CType(ivY, ListViewItem)

        ' Get the sub-item values
        Dim aStringX As String
        ' An item with too few subitems compares as "". That is neither numeric nor a date, so the
        ' pair falls to the string branch, where "" sorts first in ascending order.
        If aItemX.SubItems.Count <= _ColumnNumber Then
          aStringX = ""
        Else
          aStringX = aItemX.SubItems(_ColumnNumber).Text
        End If

        Dim aStringY As String
        If aItemY.SubItems.Count <= _ColumnNumber Then
          aStringY = ""
        Else
          aStringY = aItemY.SubItems(_ColumnNumber).Text
        End If

        If _ParseNumber = True Then
          ' Cells listed in _NonNumericExpressions, matched exactly and with case, stay as text.
          ' Any other non-blank cell goes through lib_Math.GetNumber and, unless the result is
          ' NaN, is replaced by that number's en-US string. Both cells then reach IsNumeric in the
          ' same plain form.
          If String.IsNullOrWhiteSpace(aStringX) = False AndAlso _NonNumericExpressions.IndexOf(aStringX) < 0 Then
            Dim aNumberX As Double = lib_Math.GetNumber(aStringX)
            If Double.IsNaN(aNumberX) = False Then aStringX = aNumberX.ToString
          End If
          If String.IsNullOrWhiteSpace(aStringY) = False AndAlso _NonNumericExpressions.IndexOf(aStringY) < 0 Then
            Dim aNumberY As Double = lib_Math.GetNumber(aStringY)
            If Double.IsNaN(aNumberY) = False Then aStringY = aNumberY.ToString
          End If
        End If

        ' Compare them
        If _SortOrder = SortOrder.Ascending Then
          ' Both cells must pass IsNumeric, since And evaluates both sides, before Val compares
          ' them. "10" against "9" is then 10 against 9, which is positive, whereas String.Compare
          ' would put "10" first. A numeric cell against text such as "abc" goes to the string
          ' branch.
          If IsNumeric(aStringX) And IsNumeric(aStringY) Then
            Return Val(aStringX).CompareTo(Val(aStringY))
          ElseIf (IsDate(aStringX) And IsDate(aStringY)) Then
            Return DateTime.Parse(aStringX).CompareTo(DateTime.Parse(aStringY))
          Else
            Return String.Compare(aStringX, aStringY)
          End If
        Else
          ' The descending branch swaps the arguments in each comparison instead of negating the
          ' result.
          If IsNumeric(aStringX) And IsNumeric(aStringY) Then
            Return Val(aStringY).CompareTo(Val(aStringX))
          ElseIf (IsDate(aStringX) And IsDate(aStringY)) Then
            Return DateTime.Parse(aStringY).CompareTo(DateTime.Parse(aStringX))
          Else
            Return String.Compare(aStringY, aStringX)
          End If
        End If

      Catch ex As Exception

      Finally
        System.Threading.Thread.CurrentThread.CurrentCulture = aCulture
      End Try

      ' Reached only after an exception, and it places X before Y.
      Return -1

    End Function

  End Class

  ''' <summary>
  ''' Orders ListView groups by Header text with String.Compare under the current culture;
  ''' descending swaps the arguments.
  ''' </summary>
  Private NotInheritable Class obj_ListViewGroupSorter
    Implements IComparer(Of ListViewGroup)

    Private _SortOrder As SortOrder

    Public Sub New(ByVal ivSortOrder As SortOrder)
      _SortOrder = ivSortOrder
    End Sub

    Public Function Compare(ByVal ivFirstHeader As ListViewGroup,
                            ByVal ivSecondHeader As ListViewGroup) As Integer Implements IComparer(Of ListViewGroup).Compare

      If _SortOrder = SortOrder.Ascending Then
        Return String.Compare(ivFirstHeader.Header, ivSecondHeader.Header)
      Else
        Return String.Compare(ivSecondHeader.Header, ivFirstHeader.Header)
      End If

    End Function

  End Class

#End Region

  ''' <summary>
  ''' Cycles a column through three states read from its header prefix. Clicking "Name" gives "&gt;
  ''' Name" and Ascending, again gives "&lt; Name" and Descending, and again gives "Name" and None,
  ''' which ListView_Sort turns into an ascending text sort on column 0. None is also returned when
  ''' the list or index is invalid.
  ''' </summary>
  Public Shared Function ListView_SortByColumn(ByRef iovListView As ListView, ivColumnIndex As Integer, Optional optParseNumber As Boolean = False, Optional optNonNumericExpressions As List(Of String) = Nothing) As SortOrder

    Dim aSortOrder As SortOrder = SortOrder.None

    Try

      If iovListView Is Nothing Then GoTo TheExit
      If ivColumnIndex < 0 OrElse ivColumnIndex > iovListView.Columns.Count - 1 Then GoTo TheExit

      ' Get the new sort order.
      If iovListView.Columns.Item(ivColumnIndex).Text.StartsWith("> ") = True Then
        aSortOrder = SortOrder.Descending
      ElseIf iovListView.Columns.Item(ivColumnIndex).Text.StartsWith("< ") = True Then
        aSortOrder = SortOrder.None
      Else
        aSortOrder = SortOrder.Ascending
      End If

      ListView_Sort(iovListView, ivColumnIndex, aSortOrder, optParseNumber, optNonNumericExpressions)

    Catch ex As Exception

    End Try

TheExit:

    Return aSortOrder

  End Function

  Public Shared Sub ListView_Sort(ByRef iovListView As ListView,
                                  ivColumnIndex As Integer,
                                  ivSortOrder As SortOrder,
                                  Optional optParseNumber As Boolean = False,
                                  Optional optNonNumericExpressions As List(Of String) = Nothing)

    Try

      If iovListView Is Nothing Then Return
      If ivColumnIndex < 0 OrElse ivColumnIndex > iovListView.Columns.Count - 1 Then Return

      ' Strips the marker from every column before adding the new one, so only one header carries
      ' a marker and a repeated click on the same column never stacks prefixes.
      For i As Integer = 0 To iovListView.Columns.Count - 1
        If iovListView.Columns.Item(i).Text.StartsWith("> ") = True OrElse iovListView.Columns.Item(i).Text.StartsWith("< ") = True Then
          iovListView.Columns.Item(i).Text = iovListView.Columns.Item(i).Text.Substring(2)
        End If
      Next

      If ivSortOrder = SortOrder.Ascending Then
        iovListView.Columns.Item(ivColumnIndex).Text = "> " & iovListView.Columns.Item(ivColumnIndex).Text
      ElseIf ivSortOrder = SortOrder.Descending Then
        iovListView.Columns.Item(ivColumnIndex).Text = "< " & iovListView.Columns.Item(ivColumnIndex).Text
      Else
        ' For None no marker is added and the list is re-sorted by column 0 as text; turning
        ' parsing off also makes the expression list have no effect.
        ivSortOrder = SortOrder.Ascending
        ivColumnIndex = 0
        optParseNumber = False
      End If

      ' Each call builds a new comparer holding the column, order and parsing options, so earlier
      ' settings do not carry over.
      iovListView.ListViewItemSorter = New obj_ListViewColumnSorter(ivColumnIndex, ivSortOrder, optParseNumber, optNonNumericExpressions)
      iovListView.Sort()

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Compares headers by position and without case, ignoring one leading sort marker on either
  ''' side, so "&gt; Name" equals "name". Only Text is compared. Nothing on either side or a count
  ''' mismatch gives False.
  ''' </summary>
  Public Shared Function ListView_ColumnsEquals(ByRef iovListviewColumns As ListView.ColumnHeaderCollection,
                                                ByRef iovOtherColumns As List(Of ColumnHeader)) As Boolean

    Try

      If iovListviewColumns Is Nothing Then GoTo TheError
      If iovOtherColumns Is Nothing Then GoTo TheError
      If iovListviewColumns.Count <> iovOtherColumns.Count Then GoTo TheError

      For i As Integer = 0 To iovListviewColumns.Count - 1
        Dim aColumnTextA As String = iovListviewColumns.Item(i).Text
        If aColumnTextA.StartsWith("> ") = True Then
          aColumnTextA = aColumnTextA.Substring(2)
        ElseIf aColumnTextA.StartsWith("< ") = True Then
          aColumnTextA = aColumnTextA.Substring(2)
        End If
        Dim aColumnTextB As String = iovOtherColumns.Item(i).Text
        If aColumnTextB.StartsWith("> ") = True Then
          aColumnTextB = aColumnTextB.Substring(2)
        ElseIf aColumnTextB.StartsWith("< ") = True Then
          aColumnTextB = aColumnTextB.Substring(2)
        End If
        If aColumnTextA.ToLower <> aColumnTextB.ToLower Then GoTo TheError
      Next

      Return True

    Catch ex As Exception

    End Try

TheError:

    Return False

  End Function

  ''' <summary>
  ''' Reorders the groups by header text: copies them, clears the collection, sorts the copy and
  ''' adds it back, with BeginUpdate and EndUpdate around the changes to hold off repainting. A
  ''' Nothing list throws and is swallowed.
  ''' </summary>
  Public Shared Sub ListView_GroupClick(ByRef iovListView As ListView, ivSortOrder As SortOrder)

    Try

      Dim aItems As List(Of ListViewGroup) = iovListView.Groups.Cast(Of ListViewGroup).ToList

      iovListView.BeginUpdate()
      iovListView.Groups.Clear()
      aItems.Sort(New obj_ListViewGroupSorter(ivSortOrder))
      iovListView.Groups.AddRange(aItems.ToArray)
      iovListView.EndUpdate()

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Headers must match in order and with case, so groups "A","B" against the list "B","A" give
  ''' False.
  ''' </summary>
  Public Shared Function ListView_GroupsIsEqual(ByRef iovGroups As ListViewGroupCollection, ivHeaders As List(Of String)) As Boolean

    Try

      If iovGroups Is Nothing Then GoTo TheError
      If ivHeaders Is Nothing Then GoTo TheError
      If iovGroups.Count <> ivHeaders.Count Then GoTo TheError

      For i As Integer = 0 To iovGroups.Count - 1
        If iovGroups(i).Header <> ivHeaders(i) Then GoTo TheError
      Next

      Return True

    Catch ex As Exception
      GoTo TheError
    End Try

TheError:

    Return False

  End Function

  ''' <summary>
  ''' Returns the index of the first group whose header matches; when optCaseSensitive is False both
  ''' sides are lower-cased first. A blank or whitespace header returns -1 without searching.
  ''' </summary>
  Public Shared Function ListView_GroupIndexOf(ByRef iovGroups As ListViewGroupCollection, ivHeader As String, Optional optCaseSensitive As Boolean = True) As Integer

    Try

      If iovGroups Is Nothing Then GoTo TheError
      If String.IsNullOrWhiteSpace(ivHeader) Then GoTo TheError

      If optCaseSensitive = False Then ivHeader = ivHeader.ToLower

      For i As Integer = 0 To iovGroups.Count - 1
        Dim aHeader As String = iovGroups(i).Header
        If optCaseSensitive = False Then aHeader = aHeader.ToLower
        If aHeader = ivHeader Then Return i
      Next

    Catch ex As Exception

    End Try

TheError:

    Return -1

  End Function

  ''' <summary>
  ''' Compares what an item shows: every subitem text (the item's own text is subitem 0), tooltip,
  ''' check state, font name, style and size, colours, group header and ImageKey. Tag, Name and
  ''' ImageIndex are not compared.
  ''' </summary>
  Public Shared Function ListView_ItemsEquals(ByRef iovListViewItemA As ListViewItem, ByRef iovListViewItemB As ListViewItem) As Boolean

    Try

      If iovListViewItemA Is Nothing Then GoTo TheError
      If iovListViewItemB Is Nothing Then GoTo TheError
      If iovListViewItemA.SubItems.Count <> iovListViewItemB.SubItems.Count Then GoTo TheError

      For i As Integer = 0 To iovListViewItemA.SubItems.Count - 1
        If iovListViewItemA.SubItems(i).Text <> iovListViewItemB.SubItems(i).Text Then GoTo TheError
      Next

      If iovListViewItemA.ToolTipText <> iovListViewItemB.ToolTipText Then GoTo TheError

      If (iovListViewItemA.Checked <> iovListViewItemB.Checked) Then GoTo TheError

      If iovListViewItemA.Font.Name <> iovListViewItemB.Font.Name OrElse iovListViewItemA.Font.Style <> iovListViewItemB.Font.Style Then GoTo TheError
      If iovListViewItemA.Font.Size <> iovListViewItemB.Font.Size Then GoTo TheError

      ' ToArgb compares colours by value, so Color.Red and Color.FromArgb(255, 255, 0, 0) count as
      ' equal.
      If iovListViewItemA.ForeColor.ToArgb <> iovListViewItemB.ForeColor.ToArgb Then GoTo TheError
      If iovListViewItemA.BackColor.ToArgb <> iovListViewItemB.BackColor.ToArgb Then GoTo TheError

      ' Two items without a group are equal here, an item with a group never equals one without,
      ' and two grouped items are compared by header text.
      If iovListViewItemA.Group Is Nothing AndAlso iovListViewItemB.Group IsNot Nothing Then GoTo TheError
      If iovListViewItemA.Group IsNot Nothing AndAlso iovListViewItemB.Group Is Nothing Then GoTo TheError
      If iovListViewItemA.Group IsNot Nothing AndAlso iovListViewItemB.Group IsNot Nothing AndAlso iovListViewItemA.Group.Header <> iovListViewItemB.Group.Header Then GoTo TheError

      If iovListViewItemA.ImageKey <> iovListViewItemB.ImageKey Then GoTo TheError

      Return True

    Catch ex As Exception

    End Try

TheError:

    Return False

  End Function

  ''' <summary>
  ''' Item bounds are in client coordinates, so any overlap with the client area counts and a partly
  ''' scrolled item is reported as visible.
  ''' </summary>
  Public Shared Function ListView_ItemVisible(ivItemIndex As Integer, ByRef ioListView As ListView) As Boolean

    Try

      If ioListView Is Nothing Then GoTo TheError
      If (ivItemIndex < 0) OrElse (ivItemIndex > ioListView.Items.Count - 1) Then GoTo TheError
      Return Not (Rectangle.Intersect(ioListView.Items(ivItemIndex).Bounds, ioListView.ClientRectangle).IsEmpty)

    Catch ex As Exception

    End Try

TheError:
    Return False

  End Function

  ''' <summary>
  ''' Like ListView_ItemVisible, but the test area reaches 1.5 item heights below the control. A
  ''' list 200 high with items 17 high gives 200 + 25.5, rounded to 226, so an item starting just
  ''' under the visible edge still counts.
  ''' </summary>
  Public Shared Function ListView_ItemVisibleOrNext(ivItemIndex As Integer, ByRef ioListView As ListView) As Boolean

    Try

      If ioListView Is Nothing Then GoTo TheError
      If (ivItemIndex < 0) OrElse (ivItemIndex > ioListView.Items.Count - 1) Then GoTo TheError

      ' Size, not ClientSize, is used, so the border and scroll bars also count toward the height.
      Dim aSize As New Size(ioListView.Size.Width, CType(ioListView.Size.Height + (ioListView.Items(ivItemIndex).Bounds.Height * 1.5), Integer))
      Dim aBounds As New Rectangle(ioListView.ClientRectangle.Location, aSize)
      Dim aIntersect As Rectangle = Rectangle.Intersect(ioListView.Items(ivItemIndex).Bounds, aBounds)
      Return Not aIntersect.IsEmpty

    Catch ex As Exception

    End Try

TheError:

    Return False

  End Function

  ''' <summary>
  ''' Removes the first selected item, then selects the item that took its index, or the new last
  ''' item. Deleting index 4 of 5 leaves 4 items, so the index drops to 3.
  ''' </summary>
  Public Shared Sub ListView_ItemDelete(ByRef iovListView As ListView)

    Try

      If iovListView Is Nothing Then Return
      If iovListView.SelectedItems.Count <= 0 Then Return

      Dim aIdx As Integer = iovListView.SelectedItems(0).Index
      iovListView.SelectedItems(0).Remove()
      If iovListView.Items.Count = 0 Then Return
      If aIdx > iovListView.Items.Count - 1 Then aIdx -= 1
      iovListView.Items(aIdx).Selected = True

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Moves the first selected item up one place by removing it and inserting the same instance one
  ''' index earlier; an item already at the top is left in place.
  ''' </summary>
  Public Shared Sub ListView_ItemMoveUp(ByRef ioListView As ListView)
    Try

      If ioListView Is Nothing Then Return
      If ioListView.SelectedItems.Count <= 0 Then Return
      If ioListView.SelectedItems(0).Index = 0 Then Return

      Dim aIdx As Integer = ioListView.SelectedItems(0).Index
      Dim aItem As ListViewItem = ioListView.SelectedItems(0)
      ioListView.SelectedItems(0).Remove()
      ioListView.Items.Insert(aIdx - 1, aItem)

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Mirror of ListView_ItemMoveUp. An item at index 2 of 5 is removed and inserted at 3, so it now
  ''' follows the item that was below it; the last item is left in place.
  ''' </summary>
  Public Shared Sub ListView_ItemMoveDown(ByRef iovListView As ListView)
    Try

      If iovListView Is Nothing Then Return
      If iovListView.SelectedItems.Count <= 0 Then Return
      If iovListView.SelectedItems(0).Index = (iovListView.Items.Count - 1) Then Return

      Dim aIdx As Integer = iovListView.SelectedItems(0).Index
      Dim aItem As ListViewItem = iovListView.SelectedItems(0)
      iovListView.SelectedItems(0).Remove()
      iovListView.Items.Insert(aIdx + 1, aItem)

    Catch ex As Exception

    End Try

  End Sub

#End Region

#Region "Listview clipboard"

  ''' <summary>
  ''' Copies tab-separated text to the clipboard: a header row of column texts, plus "Tag" if asked,
  ''' then one row per item. Only the selected items are copied when any are selected, and all items
  ''' otherwise. TrimEnd drops the trailing tab and also any trailing whitespace in a row's last
  ''' cell.
  ''' </summary>
  Public Shared Sub Listview_ToClipboard(ivListview As ListView, Optional optIncludeTag As Boolean = False)

    Try

      If ivListview Is Nothing Then Return
      If ivListview.Items.Count = 0 Then Return

      ' Starts as Nothing; the VB & operator treats Nothing as an empty string.
      Dim aData As String = Nothing
      For Each aCol As ColumnHeader In ivListview.Columns
        aData &= aCol.Text & vbTab
      Next
      If optIncludeTag = True Then aData &= "Tag" & vbTab

      aData = aData.TrimEnd
      aData &= Environment.NewLine

      If ivListview.SelectedItems.Count = 0 Then
        For Each aItem As ListViewItem In ivListview.Items
          For Each aSubItem As ListViewItem.ListViewSubItem In aItem.SubItems
            aData &= aSubItem.Text & vbTab
          Next
          If optIncludeTag = True Then
            ' Every exported item needs a Tag here; a Tag of Nothing throws, the Catch takes it
            ' and the clipboard is left unchanged.
            aData &= aItem.Tag.ToString & vbTab
          End If
          aData = aData.TrimEnd
          aData &= Environment.NewLine
        Next
      Else
        For Each aItem As ListViewItem In ivListview.SelectedItems
          For Each aSubItem As ListViewItem.ListViewSubItem In aItem.SubItems
            aData &= aSubItem.Text & vbTab
          Next
          If optIncludeTag = True Then
            aData &= aItem.Tag.ToString & vbTab
          End If
          aData = aData.TrimEnd
          aData &= Environment.NewLine
        Next
      End If

      Clipboard.SetText(aData)

    Catch ex As Exception

    End Try

  End Sub

#End Region

#Region "Check Boxes"

  ''' <summary>
  ''' Treats any point with X at most 18 as on the check box, checking no Y value. Point.Empty
  ''' returns False, so (0,0) is False while (0,5) is True.
  ''' </summary>
  Public Shared Function Listview_IsOnCheckBox(ivMouseLocation As Point) As Boolean

    Try
      If ivMouseLocation.IsEmpty = False AndAlso ivMouseLocation.X <= 18 Then Return True
    Catch ex As Exception
    End Try

    Return False

  End Function

#End Region

#Region "TreeView"

  ''' <summary>
  ''' Returns True when no node below ivTreeNode, at any depth, has Text equal to ivKeywords
  ''' ignoring case. The text of ivTreeNode itself is not checked. Nothing or blank keywords also
  ''' give False.
  ''' </summary>
  Public Shared Function TreeView_IsNewItem(ivTreeNode As TreeNode, ivKeywords As String) As Boolean

    Try

      If ivTreeNode Is Nothing Then GoTo TheError
      If String.IsNullOrWhiteSpace(ivKeywords) = True Then GoTo TheError

      For iTreeNodes As Integer = 0 To ivTreeNode.Nodes.Count - 1
        ' A child with children is searched below first; its own text is tested on the next line.
        If ivTreeNode.Nodes(iTreeNodes).Nodes.Count > 0 AndAlso TreeView_IsNewItem(ivTreeNode.Nodes(iTreeNodes), ivKeywords) = False Then GoTo TheError
        If ivTreeNode.Nodes(iTreeNodes).Text.ToUpper = ivKeywords.ToUpper Then GoTo TheError
      Next

      Return True

    Catch ex As Exception

    End Try

TheError:

    Return False

  End Function

  ''' <summary>
  ''' Depth-first search that returns the first match. When ivLookChildrens is True a node's
  ''' children are searched before the node itself, so a descendant wins over its ancestor. Text,
  ''' Name and FullPath are tried in that order. optExactWord needs the whole string to be equal,
  ''' otherwise a substring is enough; optMatchCase False upper-cases both sides, so "item" finds
  ''' "My Item".
  ''' </summary>
  Public Shared Function TreeView_FindNode(ivTreeNodeCol As TreeNodeCollection, ivKeywords As String, ivLookChildrens As Boolean, Optional optMatchCase As Boolean = False, Optional optExactWord As Boolean = False, Optional optSearchLocations As eNodeSearchLocations = eNodeSearchLocations.Text) As TreeNode

    Try

      If ivTreeNodeCol Is Nothing Then GoTo TheError
      If String.IsNullOrWhiteSpace(ivKeywords) Then GoTo TheError

      For iTreeNodes As Integer = 0 To ivTreeNodeCol.Count - 1

        If ivLookChildrens = True AndAlso ivTreeNodeCol.Item(iTreeNodes).Nodes.Count > 0 Then
          For iChildrenNodes As Integer = 0 To ivTreeNodeCol.Item(iTreeNodes).Nodes.Count - 1
            Dim aFoundNode As TreeNode = TreeView_FindNode(ivTreeNodeCol.Item(iTreeNodes).Nodes, ivKeywords, ivLookChildrens, optMatchCase, optExactWord, optSearchLocations)
            If aFoundNode IsNot Nothing Then Return aFoundNode
          Next
        End If

        If optSearchLocations.HasFlag(eNodeSearchLocations.Text) = True Then
          If optMatchCase = True Then
            If optExactWord = True Then
              If ivTreeNodeCol.Item(iTreeNodes).Text = ivKeywords Then Return ivTreeNodeCol.Item(iTreeNodes)
            Else
              If ivTreeNodeCol.Item(iTreeNodes).Text.IndexOf(ivKeywords) >= 0 Then Return ivTreeNodeCol.Item(iTreeNodes)
            End If
          Else
            If optExactWord = True Then
              If ivTreeNodeCol.Item(iTreeNodes).Text.ToUpper = ivKeywords.ToUpper Then Return ivTreeNodeCol.Item(iTreeNodes)
            Else
              If ivTreeNodeCol.Item(iTreeNodes).Text.ToUpper.IndexOf(ivKeywords.ToUpper) >= 0 Then Return ivTreeNodeCol.Item(iTreeNodes)
            End If
          End If
        End If

        If optSearchLocations.HasFlag(eNodeSearchLocations.Name) = True Then
          If optMatchCase = True Then
            If optExactWord = True Then
              If ivTreeNodeCol.Item(iTreeNodes).Name = ivKeywords Then Return ivTreeNodeCol.Item(iTreeNodes)
            Else
              If ivTreeNodeCol.Item(iTreeNodes).Name.IndexOf(ivKeywords) >= 0 Then Return ivTreeNodeCol.Item(iTreeNodes)
            End If
          Else
            If optExactWord = True Then
              If ivTreeNodeCol.Item(iTreeNodes).Name.ToUpper = ivKeywords.ToUpper Then Return ivTreeNodeCol.Item(iTreeNodes)
            Else
              If ivTreeNodeCol.Item(iTreeNodes).Name.ToUpper.IndexOf(ivKeywords.ToUpper) >= 0 Then Return ivTreeNodeCol.Item(iTreeNodes)
            End If
          End If
        End If

        ' FullPath joins the ancestors' texts, so a substring search by path also matches every
        ' descendant of a node whose text matches, and with child-first order such a descendant is
        ' returned before that node.
        If optSearchLocations.HasFlag(eNodeSearchLocations.Path) = True Then
          If optMatchCase = True Then
            If optExactWord = True Then
              If ivTreeNodeCol.Item(iTreeNodes).FullPath = ivKeywords Then Return ivTreeNodeCol.Item(iTreeNodes)
            Else
              If ivTreeNodeCol.Item(iTreeNodes).FullPath.IndexOf(ivKeywords) >= 0 Then Return ivTreeNodeCol.Item(iTreeNodes)
            End If
          Else
            If optExactWord = True Then
              If ivTreeNodeCol.Item(iTreeNodes).FullPath.ToUpper = ivKeywords.ToUpper Then Return ivTreeNodeCol.Item(iTreeNodes)
            Else
              If ivTreeNodeCol.Item(iTreeNodes).FullPath.ToUpper.IndexOf(ivKeywords.ToUpper) >= 0 Then Return ivTreeNodeCol.Item(iTreeNodes)
            End If
          End If
        End If

      Next

    Catch ex As Exception

    End Try

TheError:

    Return Nothing

  End Function

  ''' <summary>
  ''' Searches the whole subtree in pre-order, each node before its children, for a node whose
  ''' FullPath equals ivPath ignoring case.
  ''' </summary>
  Public Shared Function TreeView_FindNode(ivTreeNodes As TreeNodeCollection, ivPath As String) As TreeNode

    Try

      If ivTreeNodes Is Nothing Then GoTo TheError
      If String.IsNullOrWhiteSpace(ivPath) Then GoTo TheError

      For iTreeNode As Integer = 0 To ivTreeNodes.Count - 1

        If ivTreeNodes(iTreeNode).FullPath.ToLower = ivPath.ToLower Then Return ivTreeNodes(iTreeNode)

        Dim aFoundNode As TreeNode = TreeView_FindNode(ivTreeNodes(iTreeNode).Nodes, ivPath)

        If aFoundNode IsNot Nothing Then Return aFoundNode

      Next

    Catch ex As Exception

    End Try

TheError:

    Return Nothing

  End Function

  ''' <summary>
  ''' Walks every nested child control looking for one with focus; ivControl itself is not checked.
  ''' aControl is typed Object, so .focused is bound at run time and its casing does not matter.
  ''' </summary>
  Public Shared Function TreeView_IsAnyChildrenFocused(ivControl As Control) As Boolean

    Try

      If ivControl Is Nothing Then GoTo TheError

      For Each aControl As Object In ivControl.Controls

        If aControl.focused = True Then Return True

        If TreeView_IsAnyChildrenFocused(aControl) = True Then Return True

      Next

    Catch ex As Exception

    End Try

TheError:

    Return False

  End Function

#End Region

#Region "Drag Drop"

  ''' <summary>
  ''' Scrolls the list one line while a drag hovers near its top or bottom edge. DragEventArgs X and
  ''' Y are screen coordinates, hence PointToClient.
  ''' </summary>
  Public Shared Sub DragDrop_DragOver(ivListView As ListView, ivE As DragEventArgs)
    Try

      If ivListView Is Nothing Then Return
      If ivE Is Nothing Then Return

      Dim aTargetPoint As Point = New Point(ivE.X, ivE.Y)
      ' Retrieve the client coordinates of the drop location.
      Dim aTargetPointClient As Point = ivListView.PointToClient(aTargetPoint)

      Dim aHeaderHeight As Integer = 0
      ' In Details view the header height is taken as 1.5 times the font height, so the top zone
      ' starts below the column headers.
      If ivListView.View = View.Details Then
        aHeaderHeight = CType(ivListView.Font.Height * 1.5, Integer)
      End If

      ' With a 13-pixel font in Details view, the header is 19.5 rounded to 20, and 6.5 + 20
      ' rounds to 26, so Y up to 26 scrolls up. In a client area 200 high, Y of 194 or more
      ' scrolls down, because 193.5 is compared unrounded.
      If aTargetPointClient.Y <= CType((ivListView.Font.Height / 2) + aHeaderHeight, Integer) Then
        DragDrop_ScrollControl(ivListView, 0)
      ElseIf aTargetPointClient.Y >= ivListView.ClientSize.Height - (ivListView.Font.Height / 2) Then
        DragDrop_ScrollControl(ivListView, 1)
      End If

    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Moves the dragged item to the drop target by inserting a clone at the target's index and then
  ''' removing the original. Dragging index 1 onto index 4 leaves the clone at 3, just above the
  ''' target. The data must be stored under the ListViewItem type name. Dropping on empty space
  ''' gives a Nothing target, whose Index throws, so nothing moves.
  ''' </summary>
  Public Shared Sub DragDrop_DragDrop(ivListView As ListView, ivE As DragEventArgs)
    Try

      If ivListView Is Nothing Then Return
      If ivE Is Nothing Then Return

      Dim aTargetPointClient As Point = ivListView.PointToClient(New Point(ivE.X, ivE.Y))
      Dim aTargetItem As ListViewItem = ivListView.GetItemAt(aTargetPointClient.X, aTargetPointClient.Y)
      Dim aDraggedItem As ListViewItem = CType(ivE.Data.GetData("System.Windows.Forms.ListViewItem"), ListViewItem)

      ' Insert the item in the specified location.
      If ivListView.Items.IndexOf(aTargetItem) = ivListView.Items.IndexOf(aDraggedItem) Then Return
      If ivListView.Items.Insert(aTargetItem.Index, CType(aDraggedItem.Clone, ListViewItem)) IsNot Nothing Then

        ' Delete the item from its original location.
        aDraggedItem.Remove()

      End If
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Makes the dragged node, with its cloned subtree, the last child of the node under the pointer,
  ''' then removes the original. Dropping on empty space gives a Nothing target, which throws at
  ''' Nodes.Add, so nothing moves.
  ''' </summary>
  Public Shared Sub DragDrop_DragDrop(ivTreeView As TreeView, ivE As DragEventArgs)
    Try

      If ivTreeView Is Nothing Then Return
      If ivE Is Nothing Then Return

      ' client coordinates of the drop location.
      Dim aTargetPointClient As Point = ivTreeView.PointToClient(New Point(ivE.X, ivE.Y))
      Dim aTargetNode As TreeNode = ivTreeView.GetNodeAt(aTargetPointClient)
      Dim aDraggedNode As TreeNode = CType(ivE.Data.GetData("System.Windows.Forms.TreeNode"), TreeNode)
      ' A drop onto the dragged node itself or onto one of its descendants is ignored.
      Dim aParentNode As TreeNode = aTargetNode
      While aParentNode IsNot Nothing
        If aParentNode Is aDraggedNode Then Return
        aParentNode = aParentNode.Parent
      End While
      Dim aClonedNode As TreeNode = CType(aDraggedNode.Clone, TreeNode)
      aTargetNode.Nodes.Add(aClonedNode)
      If aClonedNode IsNot Nothing Then

        ' Remove Node
        aDraggedNode.Remove()

      End If
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Sends &amp;H115, the Win32 WM_VSCROLL message, with iovDirection as the scroll code; the
  ''' callers here pass 0 for one line up and 1 for one line down.
  ''' </summary>
  Public Shared Sub DragDrop_ScrollControl(ByRef iovControl As Control, ByRef iovDirection As Integer)

    Try
      If iovControl Is Nothing Then Return
      SendMessage(iovControl.Handle.ToInt32, &H115, iovDirection, vbNull)
    Catch ex As Exception

    End Try

  End Sub

#End Region

#Region "Tabs"

  ''' <summary>
  ''' Hides tab pages by removing them from the TabControl and keeping them keyed by the owning
  ''' form's Name and then the page's Name, so ShowTab can add the same instance back. Forms with
  ''' the same Name share entries, and a page with the same name replaces the stored one. Nothing
  ''' here catches exceptions, so a control on no form throws on FindForm.Name to the caller.
  ''' </summary>
  Public Class TabManager

    Private hiddenTabs As New Dictionary(Of String, Dictionary(Of String, TabPage))()

    Public Sub HideTab(tabControl As TabControl, tabPage As TabPage)

      If tabControl.TabPages.Contains(tabPage) Then
        Dim aFormName As String = tabControl.FindForm.Name
        If hiddenTabs.ContainsKey(aFormName) = False Then hiddenTabs(aFormName) = New Dictionary(Of String, TabPage)()
        hiddenTabs(aFormName)(tabPage.Name) = tabPage ' Store the TabPage for restoration
        tabControl.TabPages.Remove(tabPage) ' Hide the TabPage
      End If

    End Sub

    ''' <summary>
    ''' Only the page's Name is used; the stored instance is what gets added back. Add appends, so
    ''' the page returns at the end of the tabs rather than at its old position.
    ''' </summary>
    Public Sub ShowTab(tabControl As TabControl, tabPage As TabPage)

      Dim aFormName As String = tabControl.FindForm.Name

      If hiddenTabs.ContainsKey(aFormName) AndAlso hiddenTabs(aFormName).ContainsKey(tabPage.Name) Then
        tabControl.TabPages.Add(hiddenTabs(aFormName)(tabPage.Name)) ' Restore the hidden TabPage
        hiddenTabs(aFormName).Remove(tabPage.Name) ' Remove the stored TabPage from the dictionary
      End If

    End Sub

    ''' <summary>
    ''' Only creates the form's inner dictionary; HideTab creates it on demand as well, so this call
    ''' is optional.
    ''' </summary>
    Public Sub InitializeTabs(tabControl As TabControl)
      ' Initialize hiddenTabs dictionary for the given TabControl
      Dim aFormName As String = tabControl.FindForm.Name
      If hiddenTabs.ContainsKey(aFormName) = False Then hiddenTabs(aFormName) = New Dictionary(Of String, TabPage)()
    End Sub

  End Class

#End Region

  ''' <summary>
  ''' Wraps a raw window handle as an IWin32Window so it can be passed where Windows Forms expects
  ''' an owner, such as Form.Show or MessageBox.Show. The handle is stored as given.
  ''' </summary>
  Public Class IntPtrToIWin32Window
    Implements IWin32Window

    Private _hwnd As IntPtr

    Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
      Get
        Return _hwnd
      End Get
    End Property

    Public Sub New(ByVal Handle As IntPtr)
      _hwnd = Handle
    End Sub

  End Class

End Class
