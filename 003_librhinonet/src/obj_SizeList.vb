Imports System.Xml.Linq
Imports System.Reflection
Imports [lib].net

''' <summary>
''' Ordered list of size entries. Every member except the constructors expects the inner list to
''' exist.
''' </summary>
Public Class obj_SizeList
  Implements IDisposable

#Region "Members"

  Private _objlist As List(Of obj_SizeItem)

#End Region

#Region "Constructors"

  ''' <summary>
  ''' Initializes a new instance of the <see cref="obj_SizeList"/> class.
  ''' </summary>
  '''<param name="optToDefault">Optional. Set properties to default on construct.</param>
  Public Sub New(Optional ByVal optToDefault As Boolean = True)
    ' With optToDefault False the inner list stays Nothing until ToDefault is called, and Count,
    ' Add and the other members throw until then.
    Try
      '
      If optToDefault Then Call ToDefault(Me)
      '
    Catch ex As Exception
      ' A failed construction leaves the inner list Nothing instead of half set up.
      _objlist = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' Create a new instance of the <see cref="obj_SizeList "/> class.
  ''' </summary>
  '''<param name="ivItem">An instance of this class to copy from.</param>
  Public Sub New(ByVal ivItem As obj_SizeList)
    ' Each entry is copied through the obj_SizeItem copy constructor, so edits to the new list
    ' never reach the source entries. Any failure leaves the inner list Nothing, not partly
    ' filled.
    Try
      '
      If ivItem Is Nothing Then Throw New Exception("Variable ivItem instance of class ""obj_SizeList"" is null or invalid.")
      '
      Call ToDefault(Me)
      '
      If ivItem.Count > 0 Then
        '
        For i = 0 To ivItem.Count - 1
          '
          Dim item As New obj_SizeItem(ivItem(i))
          _objlist.Add(item)
          '
        Next
        '
      End If
      '
    Catch ex As Exception
      _objlist = Nothing
    End Try
  End Sub

#End Region

#Region "Declarations"


#End Region

#Region "Jobs"

#Region "Code"

#Region "Interface"

#Region "IDispose"

  Private _disposed As Boolean = False
  'Instantiate a SafeHandle instance.
  Private _handle As Microsoft.Win32.SafeHandles.SafeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)

  ''' <summary>
  ''' Implement IDisposable.
  ''' </summary>
  ''' <remarks>
  ''' Do not make this method virtual. A derived class should not be being allowed to override this method.
  ''' </remarks>
  Public Sub Dispose() Implements IDisposable.Dispose
    '
    'Dispose(disposing As Boolean) executes in two distinct scenarios.
    'If disposing equals true, the method has been called directly
    'or indirectly by a user's code. Managed and unmanaged resources
    'can be disposed.
    'If disposing equals false, the method has been called by the 
    'runtime from inside the finalizer and you should not reference 
    'other objects. Only unmanaged resources can be disposed.
    '
    Dispose(True)
    '
    'This object will be cleaned up by the Dispose method.
    'Therefore, you should call GC.SupressFinalize to
    'take this object off the finalization queue 
    'and prevent finalization code for this object
    'from executing a second time.
    GC.SuppressFinalize(Me)
    '
  End Sub

  ''' <summary>
  ''' Dispose(bool disposing) executes in two distinct scenarios.
  ''' If Disposing equals true, the method has been called directly
  ''' or indirectly by a user's code. Managed and unmanaged resources
  ''' can be disposed.
  ''' If disposing equals false, the method has been called by the 
  ''' runtime from inside the finalizer and you should not reference 
  ''' other objects. Only unmanaged resources can be disposed.
  ''' </summary>
  ''' <param name="disposing"></param>
  ''' <remarks></remarks>
  Protected Sub Dispose(ByVal disposing As Boolean)
    '
    'Check to see if Dispose has already been called.
    If Not Me._disposed Then
      '
      'If disposing equals true, dispose all managed
      'and unmanaged resources.
      If disposing Then
        '
        'Dispose managed resources.
        _handle.Dispose()
        '
      End If
      '
      'Note disposing has been done.
      _disposed = True
      '
    End If
    '
  End Sub

#End Region

#Region "Properties"

  Default Public Property Item(ByVal index As Integer) As obj_SizeItem
    Get
      ' An index outside 0 to Count - 1 reads as Nothing instead of throwing. The setter has no
      ' such check, so List throws ArgumentOutOfRangeException there, and it stores the given
      ' reference without copying it.
      If index < 0 Or index > _objlist.Count - 1 Then Return Nothing
      Return _objlist(index)
    End Get
    Set
      _objlist(index) = Value
    End Set
  End Property

  Public ReadOnly Property Count As Integer
    Get
      Return _objlist.Count
    End Get
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' Determines whether the items in the list are equal to the items in the other instance.
  ''' </summary>
  ''' <param name="iovOtherObj"></param>
  ''' <param name="ivToleranceMillimeters"></param>
  ''' <returns></returns>
  Public Function IsEqual(ByVal iovOtherObj As obj_SizeList, ByVal ivToleranceMillimeters As Double) As Boolean
    ' Entries are compared by position, so the same entries in a different order are not equal.
    ' Two empty lists are equal. Any exception, including one from a Nothing entry, yields False.
    Try
      '
      If iovOtherObj Is Nothing Then Throw New Exception("Mandatory variable iovOtherObj instance of class ""obj_SizeList"" is null.")
      '
      If _objlist.Count <> iovOtherObj.Count Then Throw New Exception("Property dimension do not match.")
      '
      For i = 0 To _objlist.Count - 1
        '
        If _objlist(i).IsEqual(iovOtherObj(i), ivToleranceMillimeters) = False Then Throw New Exception("Property value do not match.")
        '
      Next
      '
      Return True
      '
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' An empty list is valid because the loop never runs. A Nothing entry throws inside the loop and
  ''' yields False.
  ''' </summary>
  Public Function IsValid() As Boolean
    Try
      '
      For i = 0 To _objlist.Count - 1
        '
        If _objlist(i).IsValid = False Then Throw New Exception("Property items value are invalid.")
        '
      Next
      '
      Return True
      '
    Catch ex As Exception
      Return False
    End Try
  End Function

#Region "XML"

  Public Function ToXML(ByVal ivDecimalResolution As Integer) As String
    Try
      Dim xele As XElement = Me.ToXElement(ivDecimalResolution)
      Return xele?.ToString
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' The root tag is the runtime type name, and ParseXML looks for "obj_SizeList". The version
  ''' written is the executing assembly's version, and ParseXML reads only major version 5.
  ''' </summary>
  Public Function ToXElement(ByVal ivDecimalResolution As Integer) As XElement
    Try
      '
      Dim objlist As New XElement(Me.GetType.Name)
      '
      objlist.Add(New XElement("Version", Assembly.GetExecutingAssembly().GetName().Version.ToString))
      '
      For i = 0 To Count - 1
        '
        Dim ItemName As String = "item" + (i + 1).ToString
        ' Entries are numbered from 1 (item1, item2 and so on). An entry whose element comes back
        ' Nothing is skipped, leaving a gap in the numbering. Reading relies only on the "item"
        ' prefix, not on the numbers.
        Dim xele As XElement = _objlist(i).ToXElement(ivDecimalResolution)
        '
        If xele IsNot Nothing Then
          Dim item As New XElement(ItemName)
          item.Add(xele)
          objlist.Add(item)
        End If
        '
      Next
      '
      Return objlist
      '
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' The node itself is used when its name matches ignoring case. Otherwise the first descendant
  ''' with exactly that name and no namespace is used.
  ''' </summary>
  Public Shared Function ParseXML(ByVal ivNode As XElement, ByRef item As obj_SizeList) As Boolean
    Try
      If ivNode Is Nothing Then Throw New Exception("XElement passed is nothing.")
      '
      'new instance.
      item = New obj_SizeList
      Dim xcontainerName As String = item.GetType.Name
      '
      'Get the correct element.
      Dim xele = If(ivNode.Name.LocalName.Equals(xcontainerName, StringComparison.OrdinalIgnoreCase), ivNode, ivNode.Descendants(xcontainerName).FirstOrDefault)
      If xele Is Nothing Then Throw New Exception(String.Concat("XML Element not found in node. Tag: """, xcontainerName, """."))
      '
      Dim verxstr As String = xele.Element("Version")?.Value?.Trim
      Dim verx As Version = Nothing
      If String.IsNullOrWhiteSpace(verxstr) Then Throw New Exception(String.Concat("XML Element not found in node. Tag: ""Version""."))
      If Not Version.TryParse(verxstr, verx) Then Throw New Exception(String.Concat("XML Element version invalid."))
      '
      If verx.Major = 5 Then
        ' Entries that fail to parse are dropped without error, so the result can hold fewer
        ' entries than the XML.
        For Each xitem In xele.Elements.Where(Function(x) x.Name.LocalName.StartsWith("item", StringComparison.OrdinalIgnoreCase))
          Dim itemo As obj_SizeItem = Nothing
          If obj_SizeItem.ParseXML(xitem, itemo) Then Call item.Add(itemo)
        Next
        ' Only the entries that parsed are checked here, and an empty result passes.
        If item.IsValid = False Then Throw New Exception(String.Concat("Object is invalid."))
        '
        Return True
      Else
        Throw New Exception("XML Element version not supported.")
      End If
      '
    Catch ex As Exception
    End Try
    '
    item = Nothing
    Return False
  End Function

  ''' <summary>
  ''' Malformed XML makes XElement.Parse throw, which is caught and returns False.
  ''' </summary>
  Public Shared Function ParseXML(ByVal ivXMLContent As String, ByRef item As obj_SizeList) As Boolean
    Try
      '
      If String.IsNullOrWhiteSpace(ivXMLContent) Then Throw New Exception("Variable ivXMLContent instance of class ""String"" is null or invalid.")
      '
      Return obj_SizeList.ParseXML(XElement.Parse(ivXMLContent), item)
      '
    Catch ex As Exception
    End Try
    '
    item = Nothing
    Return False
  End Function

#End Region

#Region "Array"

  ''' <summary>
  ''' Returns the first match. Copies made with the obj_SizeItem copy constructor share their
  ''' source's Id. Guid.Empty always gives -1, even when an entry has that Id.
  ''' </summary>
  Public Function IndexOf(ivId As Guid) As Integer
    Try
      '
      If ivId = Guid.Empty Then Throw New Exception("Mandatory variable ivId instance of class ""Guid"" is null.")
      '
      For i = 0 To _objlist.Count - 1
        '
        If _objlist(i).Id = ivId Then Return i
        '
      Next
      '
    Catch ex As Exception

    End Try
    '
    Return -1
    '
  End Function

  ''' <summary>
  ''' Sizes match when their text at optDecimalResolution decimals is identical, so rounding in
  ''' FormatNumber decides the match, not a numeric tolerance.
  ''' </summary>
  Public Function IndexOf(ivSize As Double, Optional ByVal optDecimalResolution As Integer = 2) As Integer
    Try
      '
      If lib_Math.DoubleIsValid(ivSize) = False Then Throw New Exception("Mandatory variable ivSize instance of class ""Double"" is null or invalid.")
      '
      Dim size As String = lib_Utils.FormatNumber(ivSize, optDecimalResolution, False, True)
      '
      For i = 0 To _objlist.Count - 1
        '
        If lib_Utils.FormatNumber(_objlist(i).Size, optDecimalResolution, False, True) = size Then Return i
        '
      Next
      '
    Catch ex As Exception

    End Try
    '
    Return -1
    '
  End Function

  ''' <summary>
  ''' Remove item at.
  ''' </summary>
  ''' <param name="ivIndex"></param>
  ''' <returns></returns>
  Public Function RemoveAt(ByVal ivIndex As Integer) As Boolean
    ' An index equal to Count passes this check, but List.RemoveAt then throws. That exception is
    ' caught, so the result is still False.
    Try
      '
      If ivIndex < 0 OrElse ivIndex > _objlist.Count Then Throw New Exception("Mandatory variable ivIndex instance of class ""Integer"" value is invalid.")
      '
      Call _objlist.RemoveAt(ivIndex)
      '
      Return True
      '
    Catch ex As Exception
    End Try
    '
    Return False
    '
  End Function

  ''' <summary>
  ''' Add item to the end of list.
  ''' </summary>
  ''' <param name="ivItem"></param>
  Public Sub Add(ByVal ivItem As obj_SizeItem)
    '
    Call _objlist.Add(ivItem)
    '
  End Sub

  ''' <summary>
  ''' Adds the elements of the specified collection to the end of the list.
  ''' </summary>
  ''' <param name="ivItems"></param>
  Public Sub AddRange(ByVal ivItems As List(Of obj_SizeItem))
    '
    For i = 0 To ivItems.Count - 1
      ' References are added as they are. Nothing is copied or validated, and a Nothing argument
      ' throws without being caught.
      Call _objlist.Add(ivItems(i))
    Next
    '
  End Sub

  ''' <summary>
  ''' Invalid item, or item does not exists will result in fuction returning False and overwrite will not occur.
  ''' </summary>
  ''' <param name="ivIndex"></param>
  ''' <param name="iovUpdatedItem"></param>
  ''' <returns></returns>
  Public Function UpdateAt(ByVal ivIndex As Integer, ByRef iovUpdatedItem As obj_SizeItem) As Boolean
    ' A copy is stored, so later changes to the caller's object do not reach the list. The ByRef
    ' argument is never reassigned.
    Try
      '
      If ivIndex < 0 OrElse ivIndex > _objlist.Count - 1 Then Throw New Exception("Mandatory variable ivIndex instance of class ""Integer"" value is invalid.")
      If iovUpdatedItem Is Nothing Then Throw New Exception("Variable iovUpdatedItem instance of class ""obj_SizeItem"" is null.")
      '
      _objlist(ivIndex) = New obj_SizeItem(iovUpdatedItem)
      '
      Return True
      '
    Catch ex As Exception
    End Try
    '
    Return False
    '
  End Function

  ''' <summary>
  ''' Removes all Elements from the list.
  ''' </summary>
  Public Sub Clear()
    '
    Call _objlist.Clear()
    '
  End Sub

#End Region

#End Region

#Region "Shared"

  ''' <summary>
  ''' Replaces the inner list with an empty one and drops any existing entries. Only the field is
  ''' set; the ByRef reference itself is not replaced.
  ''' </summary>
  Public Shared Sub ToDefault(ByRef item As obj_SizeList)
    '
    'Create new instance.
    '
    item._objlist = New List(Of obj_SizeItem)
    '
  End Sub

#End Region

#End Region

#Region "Regions"


#End Region

#End Region

#End Region

End Class
