' Holds a named grading group (an id, an origin point, a list of member object ids and scale info)
' and round-trips it through XML. The parameterless and copy constructors fill every property
' through ToDefault, which builds its values through DefaultProperties. ToXElement writes the
' executing assembly's version beside the data. ParseXML reads that version back and accepts only
' major version 5. Failures are swallowed throughout and show up as Guid.Empty ids, False or
' Nothing.
Imports System.Xml.Linq
Imports [lib].net
Imports Newtonsoft.Json
Imports Rhino.Geometry

Public Class obj_GradingGroupItem
  Implements IDisposable

  Private _disposed As Boolean = False
  ''' <summary>
  ''' Disposed in Dispose(True). It is not otherwise read in this class.
  ''' </summary>
  Dim _handle As Microsoft.Win32.SafeHandles.SafeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)
  ''' <summary>
  ''' DefaultProperties passes False here. That stops ToDefault from calling back into this
  ''' constructor without end.
  ''' </summary>
  Public Sub New(Optional optToDefault As Boolean = True)
    Try
      If optToDefault Then ToDefault(Me)
    Catch ex As Exception
      _Id = Guid.Empty
    End Try
  End Sub

  ''' <summary>
  ''' ToDefault runs first, so the item gets its own fresh Objects list before AddRange copies the
  ''' ids in. The source's list is therefore never shared. Any exception leaves Id as Guid.Empty,
  ''' which makes IsValid return False.
  ''' </summary>
  Public Sub New(item As obj_GradingGroupItem)
    Try
      If item Is Nothing Then Throw New Exception
      ToDefault(Me)
      _Id = item.Id
      _Name = item.Name
      If item.Origin.IsValid Then
        _Origin = New Point3d(item.Origin)
      End If

      If item.Objects IsNot Nothing AndAlso item.Objects.Count > 0 Then
        _Objects.AddRange(item.Objects)
      End If

      If item.ScaleInfo IsNot Nothing Then
        _ScaleInfo = New obj_GroupScaleInfo(item.ScaleInfo)
      End If
    Catch ex As Exception
      _Id = Guid.Empty
    End Try
  End Sub

  Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  Protected Sub Dispose(disposing As Boolean)
    If Not _disposed Then
      If disposing Then
        _handle.Dispose()
      End If
      _disposed = True
    End If
  End Sub

  Public Property Id As Guid
  Public Property Name As String
  Public Property Origin As Point3d
  Public Property Objects As List(Of Guid)
  Public Property ScaleInfo As obj_GroupScaleInfo


  ''' <summary>
  ''' Compares name without case, origin distance, the object ids and the scale info, but not Id.
  ''' For example, with the 0.01 tolerance, origins (0,0,0) and (0,0,0.005) are 0.005 apart, so they
  ''' match. Any exception, such as a Nothing name or list, yields False.
  ''' </summary>
  Public Function IsEqual(ByRef iovOtherObj As obj_GradingGroupItem, Optional optToleranceMillimeters As Double = 0.01) As Boolean
    Try
      If iovOtherObj Is Nothing Then Return False
      If Not _Name.ToUpper = iovOtherObj.Name.ToUpper Then Return False
      If _Origin.DistanceTo(iovOtherObj.Origin) > optToleranceMillimeters Then Return False


      ' Order is ignored. Equal counts plus each of our ids being found in the other list counts
      ' as a match.
      If _Objects.Count <> iovOtherObj.Objects.Count Then Return False
      For eachObject As Integer = 0 To _Objects.Count - 1 Step 1
        If iovOtherObj.Objects.IndexOf(_Objects(eachObject)) < 0 Then Return False
      Next

      If Not _ScaleInfo.IsEqual(iovOtherObj.ScaleInfo, optToleranceMillimeters) Then Return False

      Return True
    Catch ex As Exception

    End Try
    Return False
  End Function

  ''' <summary>
  ''' An item needs a non-empty Id, a name, a valid origin, at least one object and valid scale
  ''' info. ParseXML relies on this check as its final gate.
  ''' </summary>
  Public Overloads Function IsValid() As Boolean
    Try
      If _Id = Guid.Empty Then Return False
      If String.IsNullOrWhiteSpace(_Name) Then Return False
      If Not _Origin.IsValid Then Return False
      If _Objects Is Nothing Then Return False
      If _Objects.Count = 0 Then Return False

      If _ScaleInfo Is Nothing OrElse Not _ScaleInfo.IsValid Then Return False

      Return True
    Catch ex As Exception

    End Try
    Return False
  End Function


  Friend Overloads Function ToXML(ivDecimalResolution As Integer) As String
    Try
      Dim root As XElement = ToXElement(ivDecimalResolution)
      Return root?.ToString
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  Friend Overloads Function ToXElement(ivDecimalResolution As Integer) As XElement
    Try
      ' The element name is the runtime type name. ParseXML searches for the same name.
      Dim root As New XElement(Me.GetType.Name)
      root.Add(New XElement("Version", System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString()))

      root.Add(New XElement("Id", _Id.ToString))
      If Not String.IsNullOrWhiteSpace(_Name) Then
        root.Add(New XElement("Name", _Name))
      End If
      If _Origin.IsValid Then
        ' The origin is stored as JSON text inside the element, and ParseXML deserializes it with
        ' the same library.
        root.Add(New XElement("Origin", JsonConvert.SerializeObject(_Origin)))
      End If
      If _Objects IsNot Nothing AndAlso _Objects.Count > 0 Then
        root.Add(New XElement("Objects", lib_Convert.ToText(_Objects)))
      End If

      If _ScaleInfo IsNot Nothing AndAlso _ScaleInfo.IsValid Then
        root.Add(New XElement("ScaleInfo", _ScaleInfo.ToXElement(ivDecimalResolution)))
      End If

      Return root
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Accepts either the item element itself or any ancestor of it. The first matching descendant is
  ''' used. On any failure the item is set to Nothing and the function returns Nothing, which a
  ''' Boolean caller sees as False.
  ''' </summary>
  Friend Overloads Shared Function ParseXML(ivNode As XElement, ByRef item As obj_GradingGroupItem) As Boolean
    Try

      If ivNode Is Nothing Then Throw New Exception

      item = New obj_GradingGroupItem()
      Dim objectName As String = item.GetType.Name
      Dim dataNode As XElement = If(ivNode.Name.LocalName.Equals(objectName, StringComparison.OrdinalIgnoreCase), ivNode, ivNode.Descendants(objectName).FirstOrDefault())
      If dataNode Is Nothing Then Throw New Exception
      Dim sVersion As String = dataNode.Element("Version")?.Value?.Trim
      Dim oVersion As Version = Nothing
      If String.IsNullOrWhiteSpace(sVersion) OrElse Not Version.TryParse(sVersion, oVersion) Then Throw New Exception
      ' Only major version 5 is read. Any other version falls through to the throw below.
      If oVersion.Major = 5 Then
        Dim sTemp As String = dataNode.Element("Id")?.Value?.Trim

        If Not lib_Parse.GuidTryParse(sTemp, item.Id) Then Throw New Exception
        item.Name = dataNode.Element("Name")?.Value?.Trim
        If String.IsNullOrWhiteSpace(item.Name) Then Throw New Exception
        sTemp = dataNode.Element("Origin")?.Value?.Trim
        If String.IsNullOrWhiteSpace(sTemp) Then Throw New Exception
        item.Origin = JsonConvert.DeserializeObject(Of Point3d)(sTemp)
        sTemp = dataNode.Element("Objects")?.Value?.Trim
        item.Objects = lib_Convert.ToGuidList(sTemp)
        If item.Objects Is Nothing Then Throw New Exception
        ' The scale info parser writes straight into item.ScaleInfo by reference.
        If Not obj_GroupScaleInfo.ParseXML(dataNode.Element("ScaleInfo"), item.ScaleInfo) Then Throw New Exception
        If Not item.IsValid Then Throw New Exception
        Return True
      End If
      Throw New Exception
    Catch ex As Exception
    End Try
    item = Nothing
    Return Nothing
  End Function



  Friend Overloads Shared Function ParseXML(ivXMLContent As String, ByRef item As obj_GradingGroupItem) As Boolean
    Try
      If String.IsNullOrWhiteSpace(ivXMLContent) Then Throw New Exception
      Return ParseXML(XElement.Parse(ivXMLContent), item)
    Catch ex As Exception
    End Try
    item = Nothing
    Return Nothing
  End Function


  Public Overloads Shared Function DefaultProperties() As obj_GradingGroupItem
    ' Name is left Nothing, so a default item fails IsValid until a name is assigned.
    Return New obj_GradingGroupItem(False) With {.Id = Guid.NewGuid, .Name = Nothing, .Origin = Point3d.Origin, .Objects = New List(Of Guid), .ScaleInfo = New obj_GroupScaleInfo(True)}
  End Function

  ''' <summary>
  ''' Copies each default value onto the given item, so every call gets a new Id and a new empty
  ''' Objects list.
  ''' </summary>
  Public Overloads Shared Sub ToDefault(ByRef item As obj_GradingGroupItem)
    Dim temp As obj_GradingGroupItem = DefaultProperties()
    item.Id = temp.Id
    item.Name = temp.Name
    item.Origin = temp.Origin
    item.Objects = temp.Objects
    item.ScaleInfo = temp.ScaleInfo
  End Sub


End Class
