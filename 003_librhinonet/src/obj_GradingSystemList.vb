' Holds an ordered list of grading-system items and supports lookup by Id or by name, copying,
' tolerance-based comparison, validation, XML round-tripping and bulk loading from a folder. The
' backing list exists only after ToDefault has run, and almost every member indexes it directly.
' ToXElement writes a root element named after the class, with a Version child and one wrapper
' element per item. ParseXML reads that same shape back. ParseDirectory parses matching files in
' parallel, then gathers the results in file order.
Imports rhinocommon = Rhino.Geometry
Imports [lib].net


Public NotInheritable Class obj_GradingSystemList
  Implements System.IDisposable


#Region "PrivateMembers"
  ''' <summary>
  ''' Backing store for the items. It is Nothing until ToDefault assigns it, and Count, Add, Clear
  ''' and the indexer throw NullReferenceException while it is Nothing.
  ''' </summary>
  Private _objlist As List(Of obj_GradingSystemItem)
  Private _disposed As Boolean = False
  ''' <summary>
  ''' Created around IntPtr.Zero with ownership; releasing it is the only work Dispose does.
  ''' </summary>
  Private _handle As Microsoft.Win32.SafeHandles.SafeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)
#End Region

#Region "Constructors"
  ''' <summary>
  ''' With optToDefault False, or if ToDefault throws, _objlist stays Nothing, so ToDefault must be
  ''' called before the list is used.
  ''' </summary>
  Public Sub New(Optional optToDefault As Boolean = True)
    Try
      If optToDefault = True Then
        obj_GradingSystemList.ToDefault(Me)
      End If
      Exit Sub
    Catch ex As Exception
    End Try
    _objlist = Nothing
  End Sub

  ''' <summary>
  ''' Builds a new item from each source item through its copy constructor, so the two lists share
  ''' no item references. A Nothing source leaves _objlist as Nothing.
  ''' </summary>
  Public Sub New(ivItem As obj_GradingSystemList)
    Try
      If ivItem IsNot Nothing Then
        obj_GradingSystemList.ToDefault(Me)
        If ivItem.Count > 0 Then
          For i As Integer = 0 To ivItem.Count - 1
            Dim ovItem As New obj_GradingSystemItem(ivItem(i))
            _objlist.Add(ovItem)
          Next
        End If
        Exit Sub
      End If
    Catch ex As Exception
    End Try
    _objlist = Nothing
  End Sub
#End Region

#Region "Implements IDisposable"
  ''' <summary>Do not make this method overridable. A derived class should not be able to override this method.</summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    ' Take this object off the finalization queue and prevent finalization code for this object from executing a second time.
    GC.SuppressFinalize(Me)
  End Sub

  ''' <param name="disposing">true to release both managed and unmanaged resources;
  ''' false to release only unmanaged resources.</param>
  Protected Sub Dispose(disposing As Boolean)
    ' The _disposed flag makes any later Dispose call do nothing.
    If _disposed = False Then
      If disposing Then
        _handle.Dispose()
        ' Free any other managed object here.
      End If

      ' Free any unmanaged objects here.
      _disposed = True
    End If
  End Sub
#End Region

#Region "Functions"
  Default Public Property Item(index As Integer) As obj_GradingSystemItem
    Get
      ' An out-of-range read returns Nothing, but Set has no such check, so an out-of-range write
      ' throws ArgumentOutOfRangeException.
      If index < 0 Or index > _objlist.Count - 1 Then
        Return Nothing
      End If
      Return _objlist(index)
    End Get
    Set(value As obj_GradingSystemItem)
      _objlist(index) = value
    End Set
  End Property

  Public ReadOnly Property Count As Integer
    Get
      Return _objlist.Count
    End Get
  End Property

  ''' <summary>
  ''' Compares items pairwise by position and passes the millimetre tolerance to each item's
  ''' IsEqual. A Nothing argument, a different count or any exception gives False, and the same
  ''' items in a different order can also give False.
  ''' </summary>
  Public Function IsEqual(iovOtherObj As obj_GradingSystemList, ivToleranceMillimeters As Double) As Boolean
    Try
      If iovOtherObj IsNot Nothing Then
        If _objlist.Count = iovOtherObj.Count Then
          For i As Integer = 0 To _objlist.Count - 1
            If _objlist(i).IsEqual(iovOtherObj(i), ivToleranceMillimeters) = False Then Return False
          Next
          Return True
        End If
      End If
    Catch ex As Exception
    End Try
    Return False
  End Function

  ''' <summary>
  ''' An empty list is valid. A list whose _objlist is Nothing throws inside the Try, and the Catch
  ''' turns that into False.
  ''' </summary>
  Public Function IsValid() As Boolean
    Try
      For i As Integer = 0 To _objlist.Count - 1
        If _objlist(i).IsValid = False Then Return False
      Next
      Return True
    Catch ex As Exception
    End Try
    Return False
  End Function

#Region "XML"
  Public Function ToXML(ivDecimalResolution As Int32) As String
    Try
      ' The null-conditional call returns Nothing when ToXElement failed, instead of throwing.
      Return ToXElement(ivDecimalResolution)?.ToString()
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  Public Function ToXElement(ivDecimalResolution As Int32) As System.Xml.Linq.XElement
    Try
      Dim ovRootNode As New System.Xml.Linq.XElement(Me.GetType.Name)

      ' Writes the executing assembly's version. ParseXML only accepts major version 5, so output
      ' from another major version will not read back.
      ovRootNode.Add(New System.Xml.Linq.XElement("Version", Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString))

      For i As Integer = 0 To Count - 1
        ' Wrapper names are one-based (item1, item2, …). An item whose ToXElement returns Nothing
        ' is skipped without renumbering, which leaves a gap, and that is harmless because
        ' ParseXML only checks the "item" prefix.
        Dim _name As String = "item" & (i + 1).ToString
        Dim _node As System.Xml.Linq.XElement = _objlist(i).ToXElement(ivDecimalResolution)
        If _node IsNot Nothing Then
          Dim rootNodeVar As New System.Xml.Linq.XElement(_name)
          rootNodeVar.Add(_node)
          ovRootNode.Add(rootNodeVar)
        End If
      Next

      Return ovRootNode
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

#End Region

#Region "Adding/Searching/Removing Layers"
  Public Function IndexOf(ivId As Guid) As Integer
    Try
      ' Guid.Empty is never searched for, so it always yields -1.
      If ivId <> Guid.Empty Then
        For i As Integer = 0 To _objlist.Count - 1
          If _objlist(i).Id = ivId Then Return i
        Next
      End If
    Catch ex As Exception
    End Try
    Return -1
  End Function

  Public Function IndexOf(ivName As String) As Integer
    Try
      If String.IsNullOrWhiteSpace(ivName) = False Then
        ' Both sides are upper-cased, so "Road" matches "ROAD". An item with a Nothing Name
        ' throws, and the Catch then returns -1.
        Dim _name As String = ivName.ToUpper
        For i As Integer = 0 To _objlist.Count - 1
          If _objlist(i).Name.ToUpper = _name Then Return i
        Next
      End If
    Catch ex As Exception
    End Try
    Return -1
  End Function

  Public Function RemoveAt(ivIndex As Integer) As Boolean
    Try
      ' Any index outside 0 to Count-1 gives False; an index equal to Count passes this check, but
      ' List.RemoveAt then throws and the Catch returns False.
      If ivIndex >= 0 AndAlso ivIndex <= _objlist.Count Then
        _objlist.RemoveAt(ivIndex)
        Return True
      End If
    Catch ex As Exception
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Stores the caller's reference as it is, with no copy and no null check, unlike UpdateAt.
  ''' </summary>
  Public Sub Add(ivItem As obj_GradingSystemItem)
    _objlist.Add(ivItem)
  End Sub

  Public Sub AddRange(ivItems As List(Of obj_GradingSystemItem))
    For i As Integer = 0 To ivItems.Count - 1
      _objlist.Add(ivItems(i))
    Next
  End Sub

#End Region

  ''' <summary>
  ''' Replaces the slot with a fresh copy of the argument, so the caller's object is not shared; the
  ''' ByRef argument is never reassigned.
  ''' </summary>
  Public Function UpdateAt(ivIndex As Integer, ByRef iovUpdatedItem As obj_GradingSystemItem) As Boolean
    Try
      If ivIndex >= 0 AndAlso ivIndex <= _objlist.Count - 1 Then
        If iovUpdatedItem IsNot Nothing Then
          _objlist(ivIndex) = New obj_GradingSystemItem(iovUpdatedItem)
          Return True
        End If
      End If
    Catch ex As Exception
    End Try
    Return False
  End Function

  Public Sub Clear()
    _objlist.Clear()
  End Sub

  ''' <summary>
  ''' Tries the plain name first, then appends a counter and rescans the whole list each time,
  ''' comparing without regard to case. Example: with "Road" and "Road (2)" present, counter 1 gives
  ''' "Road" (taken), 2 gives "Road (2)" (taken), and 3 returns "Road (3)".
  ''' </summary>
  Public Function GetUnusedName(ivString As String) As String
    Try
      Dim _temp As String
      Dim _counter As Integer = 0

Rename:
      _counter += 1

      If _counter = 1 Then
        _temp = ivString
      Else
        _temp = ivString & " (" & _counter.ToString & ")"
      End If

      For i As Integer = 0 To _objlist.Count - 1
        If _objlist(i).Name.ToUpper = _temp.ToUpper Then
          GoTo Rename
        End If
      Next

      Return _temp
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  Public Function GetGroups() As List(Of String)
    Try
      Dim ovList As New List(Of String)
      For i As Integer = 0 To _objlist.Count - 1
        ' Collects distinct groups in order of first appearance. List.IndexOf uses ordinal,
        ' case-sensitive string equality, so "A" and "a" are both kept.
        If ovList.IndexOf(_objlist(i).Group) < 0 Then ovList.Add(_objlist(i).Group)
      Next
      Return ovList
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

#End Region

#Region "Import/Export function"

#Region "ParseXML from String"
  Public Shared Function ParseXML(ivNode As System.Xml.Linq.XElement,
                                  ByRef item As obj_GradingSystemList) As Boolean
    Try

      If ivNode IsNot Nothing Then
        ' The result list is created before any checks run; on every failure path the Catch path
        ' sets item back to Nothing.
        item = New obj_GradingSystemList(True)

        Dim _name As String = item.GetType.Name

        ' Matching the node itself ignores case, but the Descendants lookup needs an exact,
        ' namespace-free name.
        Dim parentNode As System.Xml.Linq.XElement = If(ivNode.Name.LocalName.Equals(_name, StringComparison.OrdinalIgnoreCase), ivNode, ivNode.Descendants(_name).FirstOrDefault)
        If parentNode IsNot Nothing Then
          Dim _VersionString As String = parentNode.Element("Version")?.Value?.Trim
          Dim _Version As Version = Nothing
          If String.IsNullOrWhiteSpace(_VersionString) = False Then
            If Version.TryParse(_VersionString, _Version) = True Then
              If _Version.Major = 5 Then
                ' Item nodes that fail to parse are skipped silently; only the IsValid check
                ' afterwards can reject the whole list.
                For Each itemNode As System.Xml.Linq.XElement In parentNode.Elements.Where(Function(x) x.Name.LocalName.StartsWith("item", StringComparison.OrdinalIgnoreCase))
                  Dim _operationItem As obj_GradingSystemItem = Nothing
                  If obj_GradingSystemItem.ParseXML(itemNode, _operationItem) Then
                    item.Add(_operationItem)
                  End If
                Next
                ' Exit Try jumps past the Catch to the lines that set item to Nothing and return
                ' False.
                If item.IsValid = False Then Exit Try
                Return True
              End If
            End If
          End If
        End If
      End If
    Catch ex As Exception
    End Try
    item = Nothing
    Return False
  End Function

  Public Shared Function ParseXML(ivXMLContent As String, ByRef item As obj_GradingSystemList) As Boolean
    Try
      If String.IsNullOrWhiteSpace(ivXMLContent) = False Then
        ' XElement.Parse throws on malformed XML, and the Catch turns that into a False result
        ' with item set to Nothing.
        Return obj_GradingSystemList.ParseXML(System.Xml.Linq.XElement.Parse(ivXMLContent), item)
      End If
    Catch ex As Exception
    End Try
    item = Nothing
    Return False
  End Function
#End Region


  Public Shared Function ParseDirectory(ivDirectoryPath As System.IO.DirectoryInfo,
                                        ivSilent As Boolean,
                                        ivDictionary As [lib].net.obj_Dictionary) As obj_GradingSystemList

    ' The caller always gets a list, which may be empty, even when the folder is missing or
    ' loading stops early.
    Dim outList As New obj_GradingSystemList(True)
    Try
      If ivDirectoryPath IsNot Nothing Then
        ivDirectoryPath.Refresh()
        If ivDirectoryPath.Exists Then

          Dim taskList As New List(Of Object)
          Dim _files As System.IO.FileInfo() = ivDirectoryPath.GetFiles("*" & obj_GradingSystemItem.FileExtension)
          For Each _file In _files
            ' Every task is started before any is awaited, so the files are parsed concurrently on
            ' the thread pool.
            Dim newTask As System.Threading.Tasks.Task(Of obj_GradingSystemItem) = System.Threading.Tasks.Task.Factory.StartNew(Of obj_GradingSystemItem)(Function() obj_GradingSystemItem.ParseFile(_file))
            taskList.Add(newTask)
          Next

          '  wait for completion and display results
          For i As Integer = 0 To taskList.Count - 1
            If ivSilent = False Then
              ' Write leaves the line open so that " Done." or " Failed." finishes it.
              Global.Rhino.RhinoApp.Write(String.Format(ivDictionary.Get("Loading file '{0}'."), _files(i).Name))
            End If
            ' If ParseFile threw, Wait raises an AggregateException. The outer Catch then ends the
            ' loop, and only the items gathered so far are returned.
            taskList(i).Wait()
            If (taskList(i).Result IsNot Nothing AndAlso TypeOf (taskList(i).Result) Is obj_GradingSystemItem) Then
              Dim loadedItem As obj_GradingSystemItem = taskList(i).Result
              If loadedItem.IsValid AndAlso outList.IndexOf(loadedItem.Id) < 0 Then
                outList.Add(loadedItem)
                If ivSilent = False Then
                  Global.Rhino.RhinoApp.WriteLine(ivDictionary.Get(" Done."))
                End If
                taskList(i).Dispose()
                Continue For
              End If
            End If
            If ivSilent = False Then
              Global.Rhino.RhinoApp.WriteLine(ivDictionary.Get(" Failed."))
            End If
            taskList(i).Dispose()
          Next
        End If
      End If
    Catch ex As Exception
    End Try
    Return outList
  End Function

  ''' <summary>
  ''' Replaces any existing list with an empty one, discarding its items; a Nothing argument throws.
  ''' </summary>
  Public Shared Sub ToDefault(ByRef item As obj_GradingSystemList)
    item._objlist = New List(Of obj_GradingSystemItem)
  End Sub
#End Region

End Class
