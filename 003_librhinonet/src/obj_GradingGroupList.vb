' Keeps an ordered list of grading group items with index access, equality and validity checks,
' lookups by id, name or contained object id, and XML output; parsing and the list initialiser are
' in the partial part. The inner list exists only after ToDefault has run. Constructors that skip
' it or fail leave it Nothing, and members then either throw or return their failure value.
' Dispose releases only the instance's own handle and leaves the items in place.
Imports System.Reflection
Imports System.Xml.Linq
Imports [lib].net
Public Class obj_GradingGroupList
   Implements IDisposable

   Private _objlist As List(Of obj_GradingGroupItem)
   Private _disposed As Boolean = False
   Private _handle As Microsoft.Win32.SafeHandles.SafeFileHandle =
           New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)

#Region "Inizializations"
   ''' <summary>
   ''' Passing False leaves the inner list Nothing until ToDefault is called.
   ''' </summary>
   Public Sub New(Optional optToDefault As Boolean = True)
      Try
         If optToDefault Then ToDefault(Me)
      Catch
         _objlist = Nothing
      End Try
   End Sub
   ''' <summary>
   ''' Each source item goes through obj_GradingGroupItem's constructor that takes an item, instead
   ''' of being added as the same reference. A Nothing source leaves the list uncreated.
   ''' </summary>
   Public Sub New(ByVal ivItem As obj_GradingGroupList)
      Try
         If ivItem Is Nothing Then Exit Try
         ToDefault(Me)
         If ivItem.Count > 0 Then
            For i = 0 To ivItem.Count - 1
               Dim loItem As New obj_GradingGroupItem(ivItem.Item(i))
               _objlist.Add(loItem)
            Next
         End If
      Catch
         _objlist = Nothing
      End Try
   End Sub
#End Region

#Region "Dispose"
   ''' <summary>
   ''' Handle object destroy 
   ''' </summary>
   Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub
   ''' <summary>
   ''' Clean and remove this object from the memory
   ''' </summary>
   ''' <param name="disposing"></param>
   Protected Sub Dispose(disposing As Boolean)
      ' The flag makes repeated Dispose calls do nothing, and the handle is released only on the
      ' explicit disposing path.
      If Not Me._disposed Then
         If disposing Then
            Me._handle.Dispose()
         End If
         Me._disposed = True
      End If
   End Sub
#End Region

#Region "Properties"
   Default Public Property Item(ByVal index As Integer) As obj_GradingGroupItem
      Get
         ' A read outside the range returns Nothing instead of throwing.
         If index < 0 Or index > _objlist.Count - 1 Then Return Nothing
         Return _objlist(index)
      End Get
      Set(ByVal value As obj_GradingGroupItem)
         _objlist(index) = value
      End Set
   End Property
   Public ReadOnly Property Count() As Integer
      Get
         Return _objlist.Count
      End Get
   End Property
#End Region

#Region "IsEqual/IsValid"
   ''' <summary>
   ''' Compares item by item in order and passes the tolerance down, so a reordered list is not
   ''' equal.
   ''' </summary>
   Public Function IsEqual(iovOtherObj As obj_GradingGroupList, ivToleranceMillimeters As Double) As Boolean
      Try
         If iovOtherObj Is Nothing Then Exit Try

         If _objlist.Count <> iovOtherObj.Count Then Exit Try

         For i = 0 To _objlist.Count() - 1
            If Not _objlist(i).IsEqual(iovOtherObj.Item(i), ivToleranceMillimeters) Then
               Exit Try
            End If
         Next
         Return True
      Catch
      End Try
      Return False
   End Function
   ''' <summary>
   ''' An empty list counts as valid; a Nothing list throws, and the Catch turns that into False.
   ''' </summary>
   Public Function IsValid() As Boolean
      Try
         For i = 0 To _objlist.Count - 1
            If Not _objlist(i).IsValid Then
               Exit Try
            End If
         Next
         Return True
      Catch
      End Try
      Return False
   End Function
#End Region

#Region "Xml Management"
   Public Function ToXML(ByVal ivDecimalResolution As Integer) As String

      Try
         Dim loXEle As XElement = Me.ToXElement(ivDecimalResolution)
         Return loXEle?.ToString()
      Catch
         'Do nothing All variables are already set
      End Try
      Return Nothing
   End Function
   Public Function ToXElement(ByVal ivDecimalResolution As Integer) As XElement
      Try
         ' The root element is named after the runtime type, which is the name ParseXML looks for.
         Dim loXEle As New XElement(Me.GetType.Name)

         '-- Add version attribute element
         loXEle.Add(New XElement("Version", Assembly.GetExecutingAssembly().GetName().Version.ToString()))

         'Add Items
         For drLoop As Integer = 0 To Me.Count - 1
            ' Wrappers are numbered from 1. An item whose XElement is Nothing is skipped but still
            ' uses up its number, so the numbering can have gaps.
            Dim lvXEleName As String = "item" & (drLoop + 1).ToString
            Dim loXEleItem As XElement = _objlist.Item(drLoop).ToXElement(ivDecimalResolution)
            If loXEleItem IsNot Nothing Then
               Dim loXEleItem1 As XElement = New XElement(lvXEleName)
               loXEleItem1.Add(loXEleItem)
               loXEle.Add(loXEleItem1)
            End If
         Next drLoop

         Return loXEle
      Catch
      End Try
      Return Nothing
   End Function
#End Region

#Region "Add"
   Public Sub Add(ByVal ivItem As obj_GradingGroupItem)
      _objlist.Add(ivItem)
   End Sub
   Public Sub AddRange(ByVal ivItems As List(Of obj_GradingGroupItem))
      For i = 0 To ivItems.Count - 1
         _objlist.Add(ivItems(i))
      Next

   End Sub
#End Region

#Region "Update"
   Public Function UpdateAt(ivIndex As Integer, ByRef iovUpdatedItem As obj_GradingGroupItem) As Boolean
      Try
         If ivIndex < 0 OrElse ivIndex > _objlist.Count - 1 Then Exit Try
         If iovUpdatedItem Is Nothing Then Exit Try
         ' The stored item is built from the one passed in, not the passed reference itself.
         _objlist(ivIndex) = New obj_GradingGroupItem(iovUpdatedItem)
         Return True
      Catch
      End Try
      Return False
   End Function
   Public Sub Clear()
         _objlist.Clear()
   End Sub
#End Region

#Region "Remove"
   Public Function RemoveAt(ivIndex As Integer) As Boolean
         Try
            If ivIndex < 0 OrElse ivIndex > _objlist.Count Then Exit Try
            _objlist.RemoveAt(ivIndex)
            Return True
         Catch
         End Try
         Return False
   End Function
#End Region

#Region "IndexOf"
   Public Function IndexOf(ivId As System.Guid) As Integer
      Try
         ' An empty Guid is rejected outright, so it never matches an item.
         If ivId = Guid.Empty Then Exit Try
         For i = 0 To _objlist.Count - 1
            If _objlist(i).Id = ivId Then Return i
         Next
      Catch
      End Try
      Return -1
   End Function
   Public Function IndexOf(ivName As String) As Integer
      Try
         If String.IsNullOrWhiteSpace(ivName) Then Exit Try
         ' Both names are upper-cased for a case-insensitive match. An item with a Nothing name
         ' throws, and the result becomes -1.
         Dim lvName As String = ivName.ToUpper
         For i = 0 To _objlist.Count - 1
            If _objlist(i).Name.ToUpper = lvName Then Return i
         Next
      Catch
      End Try
      Return -1
   End Function
   ''' <summary>
   ''' Returns the pair {group index, object index} for the first group that contains the object, or
   ''' Nothing when none does.
   ''' </summary>
   Public Function IndexOfObject(ivObjectId As System.Guid) As Integer()
      Try
         If ivObjectId = Guid.Empty Then Exit Try

         For i = 0 To _objlist.Count - 1
            For u = 0 To _objlist(i).Objects.Count - 1
               If _objlist(i).Objects(u) = ivObjectId Then Return {i, u}
            Next
         Next
      Catch
      End Try
      Return Nothing
   End Function
#End Region

End Class
