' Keeps an ordered list of named variable items, each with a stored value and a computed runtime
' value, and resolves runtime values that reference other variables and embed {MATH:},
' {SUBSTRING:}, {FORMATNUMBER:} and {IF:} functions. UpdateRuntimeValues clears and recomputes
' every non-read-only item through UpdateRuntimeValue, which recurses into referenced items and
' uses _Resolving to stop cycles. ReplaceVariables then puts those runtime values into arbitrary
' text wherever [name] appears. ToXElement and ParseXML round-trip the list through XML tagged
' with the assembly version. Nearly every method catches all exceptions and returns a sentinel
' such as -1, False or Nothing instead of throwing.
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Public Class obj_RuntimeVariableList
  Implements IDisposable

#Region "Members"

  ''' <summary>
  ''' Item order is significant: Item, IndexOf, Add and AddOrUpdate all work with positions in this
  ''' list. It stays Nothing when the object is built with optToDefault False or when a constructor
  ''' fails, until ToDefault assigns a new list.
  ''' </summary>
  Private _objlist As List(Of obj_RuntimeVariableItem)
  ' The items UpdateRuntimeValue is resolving now, outermost first.
  Private ReadOnly _Resolving As New List(Of obj_RuntimeVariableItem)
  ''' <summary>
  ''' Makes repeated Dispose calls do nothing after the first.
  ''' </summary>
  Private _disposed As Boolean = False
  Private ReadOnly _handle As New SafeFileHandle(IntPtr.Zero, True)

#End Region

#Region "Constructor"

  ''' <summary>
  ''' With optToDefault False the list is not created, so Count, Add and the other members that
  ''' touch _objlist fail until ToDefault(Me) is called.
  ''' </summary>
  Public Sub New(Optional optToDefault As Boolean = True)
    Try
      If optToDefault Then ToDefault(Me)
      Exit Sub
    Catch ex As Exception
    End Try
    _objlist = Nothing
  End Sub

  ''' <summary>
  ''' Each source item is passed to obj_RuntimeVariableItem's own constructor, and the results are
  ''' added in the same order. A null source or any exception leaves _objlist Nothing.
  ''' </summary>
  Public Sub New(item As obj_RuntimeVariableList)
    Try
      If item Is Nothing Then Throw New ArgumentNullException

      ToDefault(Me)

      ' List items
      If item.Count > 0 Then
        For i As Integer = 0 To item.Count - 1
          Dim vCopy As New obj_RuntimeVariableItem(item(i))
          _objlist.Add(vCopy)
        Next
      End If

      Exit Sub
    Catch ex As Exception
    End Try
    _objlist = Nothing
  End Sub

#End Region

#Region "IDisposable implementation"

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  ''' <summary>
  ''' Only _handle is released; the item list and its items are left as they are.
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

#Region "Properties"

  ''' <summary>
  ''' Get returns Nothing for an out-of-range index instead of throwing. Set has no range check, so
  ''' List(Of T) raises ArgumentOutOfRangeException there.
  ''' </summary>
  Default Public Property Item(ByVal index As Integer) As obj_RuntimeVariableItem
    Get
      If index < 0 Or index > _objlist.Count - 1 Then
        Return Nothing
      Else
        Return _objlist(index)
      End If
    End Get
    Set(value As obj_RuntimeVariableItem)
      _objlist(index) = value
    End Set
  End Property

  ''' <summary>
  ''' Throws NullReferenceException when _objlist is Nothing; the methods that call it rely on their
  ''' catch blocks for that case.
  ''' </summary>
  Public ReadOnly Property Count() As Integer
    Get
      Return _objlist.Count
    End Get
  End Property

#End Region

#Region "Functions"

  ''' <summary>
  ''' Compares items position by position using each item's IsEqual, so the same items in a
  ''' different order are unequal. A null argument returns False through the catch.
  ''' </summary>
  Public Function IsEqual(ByRef iovOtherObj As obj_RuntimeVariableList) As Boolean
    Try
      If iovOtherObj Is Nothing Then Throw New ArgumentNullException
      If Me.Count <> iovOtherObj.Count Then Return False

      For i As Integer = 0 To Me.Count - 1
        If Not Me(i).IsEqual(iovOtherObj(i)) Then Return False
      Next

      Return True
    Catch ex As Exception
    End Try
    Return False
  End Function

  ''' <summary>
  ''' The caller's list is passed ByRef and created when missing, so the messages reach the caller.
  ''' The result is True only when the list is empty at the end; a list that already holds entries
  ''' makes the result False even when every item is valid.
  ''' </summary>
  Public Function IsValid(Optional ByRef optErrorDescription As List(Of String) = Nothing) As Boolean

    Try
      If optErrorDescription Is Nothing Then optErrorDescription = New List(Of String)

      If _objlist Is Nothing Then Throw New ArgumentNullException

      For i As Integer = 0 To _objlist.Count - 1
        If Not _objlist(i).IsValid Then optErrorDescription.Add($"The variable '{_objlist(i).Name}' is not valid.")
      Next

      Return (optErrorDescription.Count = 0)
    Catch ex As Exception
    End Try
    Return False
  End Function

  Public Function ToXML() As String
    Try
      Dim vXEl = ToXElement()
      If vXEl Is Nothing Then Return Nothing
      Return vXEl.ToString
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  Public Function ToXElement() As XElement
    Try
      ' The root is named after the runtime type, which is the element name ParseXML searches for.
      Dim vRoot As New XElement(Me.GetType().Name)

      ' Version
      vRoot.Add(New XElement("Version", Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()))

      ' List items
      For i As Integer = 0 To Count - 1
        ' Children are numbered item1, item2 and so on from one. ParseXML accepts any child whose
        ' name starts with "item", ignoring case.
        vRoot.Add(New XElement("item" & (i + 1).ToString, _objlist(i).ToXElement))
      Next

      Return vRoot
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns the first item with this Id, or -1 if there is none or the list is Nothing.
  ''' </summary>
  Friend Function IndexOf(ivId As Guid) As Integer

    Try
      For v As Integer = 0 To _objlist.Count - 1
        If ivId = _objlist(v).Id Then Return v
      Next
    Catch ex As Exception
    End Try
    Return -1

  End Function

  ''' <summary>
  ''' One leading "[" and one trailing "]" are stripped, so "[Total]", "Total" and "[Total" all find
  ''' Total. Matching ignores case and the first match wins. A blank name returns -1.
  ''' </summary>
  Public Function IndexOf(ivName As String) As Integer

    Try
      If String.IsNullOrWhiteSpace(ivName) Then Throw New ArgumentNullException
      If ivName.StartsWith("[") Then ivName = ivName.Substring(1, ivName.Length - 1)
      If ivName.EndsWith("]") Then ivName = ivName.Substring(0, ivName.Length - 1)

      For v As Integer = 0 To _objlist.Count - 1
        If ivName.ToUpper = _objlist(v).Name.ToUpper Then Return v
      Next

    Catch ex As Exception
    End Try

    Return -1

  End Function

  ''' <summary>
  ''' Finds another item with the same name, ignoring case, by skipping any item whose Id equals
  ''' ivIdToIgnore. Unlike the one-argument form, brackets are not stripped. A null name throws
  ''' inside the Try and gives -1.
  ''' </summary>
  Public Function IndexOf(ByVal ivName As String, ByVal ivIdToIgnore As Guid) As Integer

    Try
      For v As Integer = 0 To _objlist.Count - 1
        If ivName.ToUpper = _objlist(v).Name.ToUpper Then
          If ivIdToIgnore.ToString.ToUpper <> _objlist(v).Id.ToString.ToUpper Then
            Return v
          End If
        End If
      Next
    Catch ex As Exception
    End Try
    Return -1

  End Function

  ''' <summary>
  ''' Duplicates are detected by Id, not by name. If an item with the same Id is already present,
  ''' its index is returned and nothing is added, so two items with different Ids may share a name.
  ''' </summary>
  Public Function Add(ivItem As obj_RuntimeVariableItem) As Integer
    Try
      If ivItem Is Nothing Then Throw New ArgumentNullException()
      Dim vVarId As Integer = Me.IndexOf(ivItem.Id)
      If vVarId >= 0 Then Return vVarId
      _objlist.Add(ivItem)
      Return _objlist.Count - 1
    Catch ex As Exception
    End Try
    Return -1
  End Function

  ''' <summary>
  ''' A blank name returns -1 before any item is built; everything else is handled by the item
  ''' overload.
  ''' </summary>
  Public Function AddOrUpdate(ByVal ivName As String, ByVal ivValue As String, ByVal ivIsReadOnly As Boolean) As Integer
    Try
      If String.IsNullOrWhiteSpace(ivName) Then Throw New ArgumentNullException

      Dim obj As New obj_RuntimeVariableItem(ivName, ivValue, ivIsReadOnly)
      Return AddOrUpdate(obj)

    Catch ex As Exception
    End Try
    Return -1
  End Function

  ''' <summary>
  ''' Matches by name through IndexOf(String), ignoring case and brackets. On a match, only Value
  ''' and RuntimeValue are copied into the existing item, which keeps its Id, IsReadOnly flag and
  ''' identity, and the passed item is discarded. Otherwise the passed instance itself is appended.
  ''' A null item gives -1.
  ''' </summary>
  Public Function AddOrUpdate(ivItem As obj_RuntimeVariableItem) As Integer

    Try
      Dim vId As Integer = Me.IndexOf(ivItem.Name)
      If vId >= 0 Then
        _objlist(vId).Value = ivItem.Value
        _objlist(vId).RuntimeValue = ivItem.RuntimeValue
      Else
        _objlist.Add(ivItem)
        vId = _objlist.Count - 1
      End If

      Return vId
    Catch ex As Exception
    End Try
    Return -1
  End Function

  ''' <summary>
  ''' Removes the first item that List(Of T).Remove finds equal. This call is outside any Try.
  ''' </summary>
  Public Sub Remove(ivItem As obj_RuntimeVariableItem)
    _objlist.Remove(ivItem)
  End Sub

  ''' <summary>
  ''' Returns False instead of throwing for an index outside 0 to Count - 1.
  ''' </summary>
  Public Function RemoveAt(ByVal ivIndex As Integer) As Boolean
    Try
      If ivIndex < 0 OrElse ivIndex >= _objlist.Count Then Throw New ArgumentOutOfRangeException

      _objlist.RemoveAt(ivIndex)

      Return True
    Catch ex As Exception
    End Try
    Return False
  End Function

  Public Sub Clear()
    _objlist.Clear()
  End Sub

  ''' <summary>
  ''' Returns the names in list order, each wrapped as "[name]", in the form ReplaceVariables looks
  ''' for.
  ''' </summary>
  Public Function GetList() As List(Of String)
    Try
      Dim vNames As New List(Of String)

      For i As Integer = 0 To Count - 1
        vNames.Add("[" & Me(i).Name & "]")
      Next

      Return vNames
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Matching is case-sensitive. An empty search text matches every item because IndexOf("") is 0,
  ''' and a null one throws inside the Try and returns Nothing.
  ''' </summary>
  Public Function GetList(ivTextInVariableName As String) As List(Of obj_RuntimeVariableItem)
    Try
      Dim vItems As New List(Of obj_RuntimeVariableItem)

      For i As Integer = 0 To Count - 1
        If Me(i).Name.IndexOf(ivTextInVariableName) >= 0 Then vItems.Add(Me(i))
      Next

      Return vItems
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' The clearing pass must run first, because UpdateRuntimeValue recomputes a referenced item only
  ''' when its runtime value is blank; otherwise stale values would be reused. Read-only items keep
  ''' their runtime value and are never recomputed here.
  ''' </summary>
  Public Sub UpdateRuntimeValues()
    Try

      ' Clean runtime values
      For v As Integer = 0 To _objlist.Count - 1
        If Not _objlist(v).IsReadOnly Then _objlist(v).RuntimeValue = Nothing
      Next

      ' Compute runtime values
      For v As Integer = 0 To _objlist.Count - 1
        If Not _objlist(v).IsReadOnly Then UpdateRuntimeValue(_objlist(v))
      Next

    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Starts from Value and applies two phases in order: first variable references, then functions,
  ''' so function arguments already contain the substituted values. The item stays in _Resolving for
  ''' the whole call, and nested calls for the items it refers to are made while it is there.
  ''' </summary>
  Public Sub UpdateRuntimeValue(ByRef item As obj_RuntimeVariableItem)

    Try
      item.RuntimeValue = item.Value
      _Resolving.Add(item)

      Dim vNextVar As String
      Dim vId As Integer

      ' Each pass resolves one reference. Unknown names, and names still being resolved (a
      ' variable that refers to itself, directly or through others), are replaced by an empty
      ' string, so every pass removes a reference and the loop ends.
      While True
        vNextVar = obj_RuntimeVariableItem.ExtractVariable(item.RuntimeValue)
        If String.IsNullOrWhiteSpace(vNextVar) Then Exit While
        vId = IndexOf(vNextVar)
        ' A referenced item that is still being resolved counts as unknown here and is replaced
        ' with an empty string.
        If vId >= 0 AndAlso Not _Resolving.Contains(_objlist(vId)) Then
          If String.IsNullOrWhiteSpace(_objlist(vId).RuntimeValue) Then UpdateRuntimeValue(_objlist(vId))
          ' If the referenced value still contains a reference after the first attempt, it is
          ' resolved again, and the next pass sees the same name and takes the replace branch. A
          ' read-only item in this state throws, which ends this item's resolution with its value
          ' only partly substituted.
          If Not String.IsNullOrWhiteSpace(obj_RuntimeVariableItem.ExtractVariable(_objlist(vId).RuntimeValue)) Then
            If _objlist(vId).IsReadOnly Then Throw New NotImplementedException
            UpdateRuntimeValue(_objlist(vId))
          Else
            ' Every occurrence of the extracted text is replaced at once, so a name used several
            ' times costs only one pass.
            item.RuntimeValue = item.RuntimeValue.Replace(vNextVar, _objlist(vId).RuntimeValue)
          End If
        Else
          item.RuntimeValue = item.RuntimeValue.Replace(vNextVar, "")
        End If
      End While

      Dim vNextFct As String
      vNextVar = Nothing
      While True
        vNextFct = obj_RuntimeVariableItem.ExtractFunction(item.RuntimeValue)
        If String.IsNullOrWhiteSpace(vNextFct) Then Exit While

        Dim vRet As String = ""
        Dim vSplFctParams As String()
        ' The first and last characters of the function text (its braces) are dropped, and the
        ' rest is split at ':' into the function name and its argument text.
        vSplFctParams = Split_v2(vNextFct.Substring(1, vNextFct.Length - 2), ":", "'")
        ' If the split returns Nothing, the comparison is Nothing and counts as False. Any part
        ' count other than two skips straight to NextFunction.
        If vSplFctParams?.Length = 2 Then
          If vNextFct.ToUpper.StartsWith("{MATH:") Then
            Dim vRes As Double = ComputeExpression(vSplFctParams(1))
            If Not DoubleIsValid(vRes) Then GoTo NextFunction
            ' Formatted with the invariant culture, so the decimal separator is always '.'.
            vRet = vRes.ToString(Globalization.CultureInfo.InvariantCulture)
            item.RuntimeValue = item.RuntimeValue.Replace(vNextFct, vRet)
            Continue While
          ElseIf vNextFct.ToUpper.StartsWith("{SUBSTRING:") Then
            Dim fParams = Split_v2(vSplFctParams(1), ",", "'")
            ' The arguments are text, start, an optional length and an optional pad. Fewer than
            ' two or more than four sends the call to NextFunction, which removes it.
            If fParams Is Nothing OrElse fParams.Length < 2 OrElse fParams.Length > 4 Then GoTo NextFunction
            For i As Integer = 0 To fParams.Length - 1
              If fParams(i).StartsWith("'") AndAlso fParams(i).EndsWith("'") Then fParams(i) = fParams(i).Substring(1, fParams(i).Length - 2)
            Next
            Dim vStart As Integer = 0
            If fParams.Length >= 2 AndAlso Not IntegerTryParse(fParams(1), vStart) Then GoTo NextFunction
            Dim vLength As Integer = 0
            If fParams.Length >= 3 AndAlso Not IntegerTryParse(fParams(2), vLength) Then GoTo NextFunction
            Dim vPad As String = Nothing
            If fParams.Length >= 4 Then vPad = fParams(3)
            Do
              ' Pad text is appended to the right until start + length fits. With '7',0,3,'0' the
              ' text grows "7" to "70" to "700" and the result is "700". A whitespace-only pad
              ' counts as no pad.
              If String.IsNullOrWhiteSpace(vPad) OrElse vStart + vLength <= fParams(0).Length Then Exit Do
              fParams(0) &= vPad
            Loop

            ' A length of 0 or none returns everything from start onward. A start or length
            ' outside the padded text makes Substring throw, which ends resolution of the whole
            ' item.
            If vLength > 0 Then
              vRet = fParams(0).Substring(vStart, vLength)
            Else
              vRet = fParams(0).Substring(vStart)
            End If
            item.RuntimeValue = item.RuntimeValue.Replace(vNextFct, vRet)
            Continue While
          ElseIf vNextFct.ToUpper.StartsWith("{FORMATNUMBER:") Then
            Dim fParams = Split_v2(vSplFctParams(1), ",", "'")
            ' Exactly four arguments are required: number, width, decimals and the decimal
            ' separator that replaces '.'.
            If fParams Is Nothing OrElse fParams.Length <> 4 Then GoTo NextFunction
            For i As Integer = 0 To fParams.Length - 1
              If fParams(i).StartsWith("'") AndAlso fParams(i).EndsWith("'") Then fParams(i) = fParams(i).Substring(1, fParams(i).Length - 2)
            Next

            Dim vNumber As Double
            Dim vWidth As Integer
            Dim vDecimals As Integer
            If Not DoubleTryParse(fParams(0), vNumber) OrElse Not IntegerTryParse(fParams(1), vWidth) OrElse Not IntegerTryParse(fParams(2), vDecimals) Then GoTo NextFunction
            vRet = lib_Utils.FormatNumber(vNumber, vDecimals, False, True)
            ' A width of zero or less leaves the integer part as formatted.
            If vWidth > 0 Then
              ' The integer part is the text before '.'. It is cut to its last vWidth digits or
              ' left-padded with zeros. With width 3, "12345.6" becomes "345.6" and "7.50"
              ' becomes "007.50".
              Do
                Dim spl() As String = Split_v2(vRet, ".", "'")
                If spl Is Nothing OrElse spl.Length = 0 Then GoTo NextFunction
                If spl(0).Length > vWidth Then
                  vRet = spl(0).Substring(spl(0).Length - vWidth, vWidth)
                  If spl.Length = 2 Then vRet &= "." & spl(1)
                  Exit Do
                ElseIf spl(0).Length >= vWidth Then
                  Exit Do
                Else
                  vRet = "0" & vRet
                End If
              Loop
            End If
            If vRet.IndexOf(".") >= 0 Then vRet = vRet.Replace(".", fParams(3))
            item.RuntimeValue = item.RuntimeValue.Replace(vNextFct, vRet)
            Continue While
          ElseIf vNextFct.ToUpper.StartsWith("{IF:") Then
            ' Clauses are separated by ';' and each has the form left operator right,result. When
            ' several clauses are true the last one wins, because each true clause overwrites
            ' vRet. With "{IF:7>5,'big';ELSE,'small'}" the first clause sets "big" and ELSE is
            ' skipped; with 3 in place of 7 the result is "small".
            Dim fParams = Split_v2(vSplFctParams(1), ";", "'")
            If fParams Is Nothing OrElse fParams.Length = 0 Then GoTo NextFunction
            For i As Integer = 0 To fParams.Length - 1
              If fParams(i).StartsWith("'") AndAlso fParams(i).EndsWith("'") Then fParams(i) = fParams(i).Substring(1, fParams(i).Length - 2)
            Next
            For i As Integer = 0 To fParams.Length - 1
              ' ELSE is recognised only as the final clause and applies only when no earlier
              ' clause produced a non-blank result.
              If i = fParams.Length - 1 AndAlso fParams(i).ToUpper.StartsWith("ELSE,") Then
                If String.IsNullOrWhiteSpace(vRet) Then
                  Dim vElseParts As String() = Split_v2(fParams(i), ",", "'")
                  If vElseParts Is Nothing OrElse vElseParts.Length <> 2 Then GoTo NextFunction
                  vRet = vElseParts(1)
                End If
              Else
                Dim vOperator As String = Nothing
                ' Two-character operators are checked before single ones so ">=" is not split on
                ' ">". An alternate spelling is rewritten to the one it stands for, which the split
                ' below looks for.
                If fParams(i).IndexOf("<>") >= 0 Then
                  vOperator = "<>"
                ElseIf fParams(i).IndexOf("><") >= 0 Then
                  vOperator = "<>" : fParams(i) = fParams(i).Replace("><", "<>")
                ElseIf fParams(i).IndexOf("|=") >= 0 Then
                  vOperator = "<>" : fParams(i) = fParams(i).Replace("|=", "<>")
                ElseIf fParams(i).IndexOf("=!") >= 0 Then
                  vOperator = "<>" : fParams(i) = fParams(i).Replace("=!", "<>")
                ElseIf fParams(i).IndexOf(">=") >= 0 Then
                  vOperator = ">="
                ElseIf fParams(i).IndexOf("=>") >= 0 Then
                  vOperator = ">=" : fParams(i) = fParams(i).Replace("=>", ">=")
                ElseIf fParams(i).IndexOf("<=") >= 0 Then
                  vOperator = "<="
                ElseIf fParams(i).IndexOf("=<") >= 0 Then
                  vOperator = "<=" : fParams(i) = fParams(i).Replace("=<", "<=")
                ElseIf fParams(i).IndexOf(">") >= 0 Then
                  vOperator = ">"
                ElseIf fParams(i).IndexOf("<") >= 0 Then
                  vOperator = "<"
                ElseIf fParams(i).IndexOf("=") >= 0 Then
                  vOperator = "="
                End If
                If String.IsNullOrWhiteSpace(vOperator) Then GoTo NextFunction
                ' After the rewrites above, the clause is split at the canonical operator into the
                ' left side and "right,result".
                Dim vSides As String() = Split_v2(fParams(i), vOperator, "'")
                If vSides Is Nothing OrElse vSides.Length <> 2 Then GoTo NextFunction

                For ii As Integer = 0 To vSides.Length - 1
                  If vSides(ii).StartsWith("'") AndAlso vSides(ii).EndsWith("'") Then vSides(ii) = vSides(ii).Substring(1, vSides(ii).Length - 2)
                Next

                Dim vRightAndResult() As String = Split_v2(vSides(1), ",", "'")
                If vRightAndResult Is Nothing OrElse vRightAndResult.Length <> 2 Then GoTo NextFunction
                For ii As Integer = 0 To vRightAndResult.Length - 1
                  If vRightAndResult(ii).StartsWith("'") AndAlso vRightAndResult(ii).EndsWith("'") Then vRightAndResult(ii) = vRightAndResult(ii).Substring(1, vRightAndResult(ii).Length - 2)
                Next

                Dim vLeftNumber As Double = 0
                If Not DoubleTryParse(vSides(0), vLeftNumber) Then vLeftNumber = Double.NaN
                Dim vRightNumber As Double = 0
                If Not DoubleTryParse(vRightAndResult(0), vRightNumber) Then vRightNumber = Double.NaN
                Dim vIsOk As Boolean = False

                ' If either side does not parse as a valid number, only = and <> are tested, as
                ' case-insensitive text comparisons. The ordering operators then leave vIsOk False
                ' without jumping to NextFunction.
                If Not DoubleIsValid(vLeftNumber) OrElse Not DoubleIsValid(vRightNumber) Then
                  If vOperator = "=" Then
                    vIsOk = (vSides(0).ToUpper = vRightAndResult(0).ToUpper)
                  ElseIf vOperator = "<>" Then
                    vIsOk = (vSides(0).ToUpper <> vRightAndResult(0).ToUpper)
                  End If
                Else
                  If vOperator = "=" Then
                    vIsOk = vLeftNumber = vRightNumber
                  ElseIf vOperator = "<>" Then
                    vIsOk = vLeftNumber <> vRightNumber
                  ElseIf vOperator = ">" Then
                    vIsOk = vLeftNumber > vRightNumber
                  ElseIf vOperator = "<" Then
                    vIsOk = vLeftNumber < vRightNumber
                  ElseIf vOperator = ">=" Then
                    vIsOk = vLeftNumber >= vRightNumber
                  ElseIf vOperator = "<=" Then
                    vIsOk = vLeftNumber <= vRightNumber
                  Else
                    GoTo NextFunction
                  End If
                End If

                If vIsOk Then
                  vRet = vRightAndResult(1)
                End If
              End If

            Next
            item.RuntimeValue = item.RuntimeValue.Replace(vNextFct, vRet)
            Continue While
          Else
            ' An unrecognised function name throws. The outer catch ends this item's resolution
            ' and leaves the function text in its runtime value.
            Throw New NotImplementedException
          End If
        End If

NextFunction:
        ' Every failed function is replaced here with vRet in upper case. vRet is empty for most
        ' failures, so the function text disappears and the loop can always move on. In an IF, an
        ' earlier true clause can leave a non-empty result.
        item.RuntimeValue = item.RuntimeValue.Replace(vNextFct, vRet.ToUpper)
      End While

      Exit Sub
    Catch ex As Exception
    Finally
      ' Runs even after an exception. Without it, the item would stay in _Resolving and every
      ' later reference to it would be replaced with an empty string.
      _Resolving.Remove(item)
    End Try
  End Sub

  Public Function ReplaceVariables(ByRef ivText As String) As Integer
    Dim vCount As Integer = 0
    Try
      ' One name is replaced per pass and the scan restarts, so values that themselves contain
      ' [name] are expanded too; a value's own [name] is dropped from it, as UpdateRuntimeValue
      ' does. The loop ends only when no [name] remains. The count is the number of names
      ' replaced, not occurrences, and matching here is case-sensitive.
      Do
        Dim vFound As Boolean = False
        For v As Integer = 0 To _objlist.Count - 1
          If ivText.IndexOf("[" & _objlist(v).Name & "]") >= 0 Then
            ' A Nothing runtime value inserts an empty string. The values come from RuntimeValue,
            ' so UpdateRuntimeValues has to run first for them to be current.
            ivText = ivText.Replace("[" & _objlist(v).Name & "]", If(_objlist(v).RuntimeValue, "").Replace("[" & _objlist(v).Name & "]", ""))
            vCount += 1
            vFound = True
            Exit For
          End If
        Next
        If Not vFound Then Exit Do
      Loop
    Catch ex As Exception
    End Try
    Return vCount
  End Function

#End Region

#Region "Shared"

  ''' <summary>
  ''' Accepts either the list element itself or the first descendant with its name. Items whose own
  ''' ParseXML fails are skipped without error, and Add drops any whose Id is already present. Any
  ''' other failure sets item to Nothing and returns False.
  ''' </summary>
  Public Shared Function ParseXML(ByVal ivNode As XElement, ByRef item As obj_RuntimeVariableList) As Boolean
    Try
      Try
        If ivNode Is Nothing Then Throw New ArgumentNullException
        item = New obj_RuntimeVariableList(True)

        Dim vConfName As String = item.GetType().Name
        ' The root name is compared without case, but Descendants matches the XName exactly, so a
        ' nested element must have exactly the type name's casing.
        Dim vNode = If(ivNode.Name.LocalName.Equals(vConfName, StringComparison.OrdinalIgnoreCase), ivNode, ivNode.Descendants(vConfName).FirstOrDefault())
        If vNode Is Nothing Then Throw New ArgumentNullException

        Dim vVersionString = vNode.Element("Version")?.Value?.Trim()
        Dim vVersion As Version = Nothing
        If String.IsNullOrWhiteSpace(vVersionString) OrElse Not Version.TryParse(vVersionString, vVersion) Then
          Throw New ArgumentNullException
        End If
        ' Only documents whose Version has major number 5 are read; any other version throws and
        ' the parse fails.
        If vVersion.Major = 5 Then
          For Each vItem In vNode.Elements().Where(Function(x) x.Name.LocalName.StartsWith("item", StringComparison.OrdinalIgnoreCase))
            Dim vObj As obj_RuntimeVariableItem = Nothing
            If obj_RuntimeVariableItem.ParseXML(vItem, vObj) Then item.Add(vObj)
          Next
        Else
          Throw New NotImplementedException
        End If

        Return True
      Catch ex As Exception
      End Try

      item = Nothing
      Return False
    Catch ex As Exception
    End Try
    item = Nothing
    Return False
  End Function

  ''' <summary>
  ''' Replaces the list with a new empty one, so every item the object held is dropped from it. A
  ''' null argument throws here because there is no Try.
  ''' </summary>
  Public Shared Sub ToDefault(ByRef item As obj_RuntimeVariableList)
    item._objlist = New List(Of obj_RuntimeVariableItem)

  End Sub

  ''' <summary>
  ''' Writes one "name : value : runtime value" line per item. An empty list returns Nothing,
  ''' because vText is never assigned.
  ''' </summary>
  Public Function DebugList() As String
    Try
      Dim vText As String = Nothing
      For i As Integer = 0 To _objlist.Count - 1
        vText &= _objlist(i).Name & " : " & _objlist(i).Value & " : " & _objlist(i).RuntimeValue & Environment.NewLine
      Next
      Return vText
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

#End Region

End Class
