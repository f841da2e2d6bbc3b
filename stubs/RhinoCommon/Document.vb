' Plain stand-in for the RhinoCommon API (not McNeel's code): the document, its objects, layers
' and views.

Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.Geometry

Namespace Rhino

    ''' <summary>
    ''' Keeps a whole document in memory: RhinoDoc owns its layer, object, instance-definition and
    ''' view tables, each backed by a plain list, and objects refer to layers by index. Unlike
    ''' Rhino, deleted objects leave their list instead of being kept for undo, redraws and drawing
    ''' calls do nothing, and there is a single view with one viewport.
    ''' </summary>
    Public Class RhinoDoc
        Private Shared _active As RhinoDoc
        Private ReadOnly _objects As ObjectTable
        Private ReadOnly _layers As LayerTable
        Private ReadOnly _views As New ViewTable()
        Private ReadOnly _idefs As InstanceDefinitionTable

        ''' <summary>A new empty document with one default layer (used by the host stand-in).</summary>
        Public Sub New()
            _layers = New LayerTable(Me)
            _objects = New ObjectTable(Me)
            _idefs = New InstanceDefinitionTable(Me)
            _layers.Add(New Layer() With {.Name = "Default"})
        End Sub
        ''' <summary>The active document; created on first use when the host has set none.</summary>
        Public Shared ReadOnly Property ActiveDoc As RhinoDoc
            Get
                If _active Is Nothing Then _active = New RhinoDoc()
                Return _active
            End Get
        End Property
        Friend Shared Sub SetActive(doc As RhinoDoc)
            _active = doc
        End Sub
        Public Property Name As String = ""
        Public Property Path As String = ""
        Public Property Modified As Boolean
        Public Property ModelAbsoluteTolerance As Double = 0.001
        Public Property ModelAngleToleranceRadians As Double = Math.PI / 180
        Public Property ModelUnitSystem As UnitSystem = UnitSystem.Millimeters
        Public ReadOnly Property Objects As ObjectTable
            Get
                Return _objects
            End Get
        End Property
        Public ReadOnly Property Layers As LayerTable
            Get
                Return _layers
            End Get
        End Property
        Public ReadOnly Property Views As ViewTable
            Get
                Return _views
            End Get
        End Property
        Public ReadOnly Property InstanceDefinitions As InstanceDefinitionTable
            Get
                Return _idefs
            End Get
        End Property
    End Class

    Public NotInheritable Class RhinoApp
        Private Sub New()
        End Sub
        Public Shared Event Initialized As EventHandler
        Friend Shared Sub RaiseInitialized()
            RaiseEvent Initialized(Nothing, EventArgs.Empty)
        End Sub
        ''' <summary>
        ''' A fixed version, where a running Rhino reports its own build.
        ''' </summary>
        Friend Shared _version As New Version(8, 0, 0, 0)
        Public Shared ReadOnly Property Name As String
            Get
                Return "Rhinoceros " & _version.Major
            End Get
        End Property
        Public Shared ReadOnly Property Version As Version
            Get
                Return _version
            End Get
        End Property
        ''' <summary>
        ''' These Write and WriteLine methods print to the console, where Rhino writes to its
        ''' command-line history.
        ''' </summary>
        Public Shared Sub Write(message As String)
            Console.Write(message)
        End Sub
        Public Shared Sub Write(format As String, ParamArray args As Object())
            Console.Write(format, args)
        End Sub
        Public Shared Sub WriteLine()
            Console.WriteLine()
        End Sub
        Public Shared Sub WriteLine(message As String)
            Console.WriteLine(message)
        End Sub
        Public Shared Sub WriteLine(format As String, ParamArray args As Object())
            Console.WriteLine(format, args)
        End Sub
        ''' <summary>Runs a command line through the host (Runtime.HostUtils.ScriptRunner); False when no host runs it.</summary>
        Public Shared Function RunScript(script As String, echo As Boolean) As Boolean
            Dim r = Runtime.HostUtils.ScriptRunner
            If r Is Nothing Then Return False
            Return r(script, echo)
        End Function
        ''' <summary>
        ''' Does nothing here, where Rhino moves the keyboard focus to its main window.
        ''' </summary>
        Public Shared Sub SetFocusToMainWindow()
        End Sub
    End Class

End Namespace

Namespace Rhino.ApplicationSettings
    Public NotInheritable Class AppearanceSettings
        ''' <summary>
        ''' Setting these only stores the color; nothing on screen changes, as it would in Rhino.
        ''' </summary>
        Public Shared Property DefaultLayerColor As Drawing.Color = Drawing.Color.Black
        Public Shared Property TrackingColor As Drawing.Color = Drawing.Color.White
    End Class
End Namespace

Namespace Rhino.DocObjects

    <Flags>
    Public Enum ObjectType As UInteger
        None = 0
        Point = 1
        PointSet = 2
        Curve = 4
        Surface = 8
        Brep = &H10
        Mesh = &H20
        Light = &H100
        Annotation = &H200
        InstanceDefinition = &H800
        InstanceReference = &H1000
        TextDot = &H2000
        Grip = &H4000
        Detail = &H8000
        Hatch = &H10000
        MorphControl = &H20000
        SubD = &H40000
        BrepLoop = &H80000
        PolysrfFilter = &H200000
        EdgeFilter = &H400000
        PolyedgeFilter = &H800000
        MeshVertex = &H1000000
        MeshEdge = &H2000000
        MeshFace = &H4000000
        Cage = &H8000000
        Phantom = &H10000000
        ClipPlane = &H20000000
        Extrusion = &H40000000
        AnyObject = &HFFFFFFFFUI
    End Enum

    Public Enum ObjectColorSource
        ColorFromLayer = 0
        ColorFromObject = 1
        ColorFromMaterial = 2
        ColorFromParent = 3
    End Enum

    Public Class ModelComponent
        Public Overridable Property Id As Guid = Guid.NewGuid()
        Public Overridable Property Name As String = ""
        Public Property Index As Integer = -1
        Public Shared ReadOnly Property NamePathSeparator As String
            Get
                Return "::"
            End Get
        End Property
        ''' <summary>Not empty, no path separator, no leading/trailing blanks, no control characters.</summary>
        Public Shared Function IsValidComponentName(name As String) As Boolean
            If String.IsNullOrWhiteSpace(name) Then Return False
            If name.Trim() <> name Then Return False
            If name.Contains(NamePathSeparator) Then Return False
            Return Not name.Any(Function(c) Char.IsControl(c) OrElse c = "{"c OrElse c = "}"c OrElse c = "["c OrElse c = "]"c)
        End Function
    End Class

    Public Class Layer
        Inherits ModelComponent
        Friend _doc As RhinoDoc
        Public Property Color As Drawing.Color = Drawing.Color.Black
        Public Property IsVisible As Boolean = True
        Public Property IsLocked As Boolean
        Public Property ParentLayerId As Guid = Guid.Empty
        Public Property IsDeleted As Boolean
        Public ReadOnly Property FullPath As String
            Get
                If ParentLayerId = Guid.Empty OrElse _doc Is Nothing Then Return Name
                Dim parent = _doc.Layers.FindId(ParentLayerId)
                Return If(parent Is Nothing, Name, parent.FullPath & NamePathSeparator & Name)
            End Get
        End Property
        Public Function GetChildren() As Layer()
            If _doc Is Nothing Then Return Nothing
            Dim r = _doc.Layers.Where(Function(l) l.ParentLayerId = Id).ToArray()
            Return If(r.Length = 0, Nothing, r)
        End Function
    End Class

    Public Class InstanceDefinition
        Inherits ModelComponent
        Friend _objects As RhinoObject() = {}
        ''' <summary>The objects of the definition's geometry (kept out of the document's object table).</summary>
        Public Function GetObjects() As RhinoObject()
            Return _objects
        End Function
    End Class

    Public Class ObjectAttributes
        Public Property LayerIndex As Integer
        Public Property ColorSource As ObjectColorSource = ObjectColorSource.ColorFromLayer
        Public Property ObjectColor As Drawing.Color = Drawing.Color.Black
        Public Property Name As String = ""
        Public Property Visible As Boolean = True
        Public Function Duplicate() As ObjectAttributes
            Return CType(MemberwiseClone(), ObjectAttributes)
        End Function
    End Class

    Public Class RhinoObject
        Inherits ModelComponent
        Friend _doc As RhinoDoc
        Friend _geometry As GeometryBase
        Friend _selected As Boolean
        Friend _hidden As Boolean
        Friend _locked As Boolean
        Friend _idefGeometry As Boolean
        Friend Sub New(doc As RhinoDoc, geometry As GeometryBase, attributes As ObjectAttributes)
            _doc = doc : _geometry = geometry
            Me.Attributes = If(attributes, New ObjectAttributes() With {.LayerIndex = doc.Layers.CurrentLayerIndex})
        End Sub
        Public ReadOnly Property Geometry As GeometryBase
            Get
                Return _geometry
            End Get
        End Property
        Public Property Attributes As ObjectAttributes
        ''' <summary>The object's name is its attributes' name, as in Rhino.</summary>
        Public Overrides Property Name As String
            Get
                Return Attributes?.Name
            End Get
            Set(value As String)
                If Attributes IsNot Nothing Then Attributes.Name = value
            End Set
        End Property
        Public ReadOnly Property Document As RhinoDoc
            Get
                Return _doc
            End Get
        End Property
        Public ReadOnly Property ObjectType As ObjectType
            Get
                Return If(_geometry Is Nothing, ObjectType.None, _geometry.ObjectType)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _geometry IsNot Nothing AndAlso _geometry.IsValid
            End Get
        End Property
        Public ReadOnly Property IsInstanceDefinitionGeometry As Boolean
            Get
                Return _idefGeometry
            End Get
        End Property
        ''' <summary>
        ''' Only the object's own hidden and locked flags count; in Rhino, objects on a hidden or
        ''' locked layer cannot be selected either.
        ''' </summary>
        Public ReadOnly Property IsSelectable As Boolean
            Get
                Return Not _hidden AndAlso Not _locked
            End Get
        End Property
        Public ReadOnly Property IsHidden As Boolean
            Get
                Return _hidden
            End Get
        End Property
        Public ReadOnly Property IsLocked As Boolean
            Get
                Return _locked
            End Get
        End Property
        ''' <summary>Selects or unselects; returns 1 when selected, 0 when not.</summary>
        Public Function [Select]([on] As Boolean) As Integer
            _selected = [on] AndAlso IsSelectable
            Return If(_selected, 1, 0)
        End Function
        ''' <summary>
        ''' Gives only 0 or 1 and ignores checkSubObjects; Rhino also returns other values for
        ''' highlighted and sub-object selection.
        ''' </summary>
        Public Function IsSelected(checkSubObjects As Boolean) As Integer
            Return If(_selected, 1, 0)
        End Function
        ''' <summary>
        ''' Always returns True and does nothing; edits to Attributes already act on the object
        ''' itself here, while Rhino needs this call to store edits to Attributes or Geometry.
        ''' </summary>
        Public Function CommitChanges() As Boolean
            Return True
        End Function
    End Class

    Public Class ObjRef
        Private ReadOnly _obj As RhinoObject
        Public Sub New(rhinoObject As RhinoObject)
            _obj = rhinoObject
        End Sub
        Public Sub New(id As Guid)
            _obj = RhinoDoc.ActiveDoc.Objects.FindId(id)
        End Sub
        Public Function [Object]() As RhinoObject
            Return _obj
        End Function
        Public ReadOnly Property ObjectId As Guid
            Get
                Return If(_obj Is Nothing, Guid.Empty, _obj.Id)
            End Get
        End Property
        Public Function Geometry() As GeometryBase
            Return _obj?.Geometry
        End Function
        Public Function Curve() As Curve
            Return TryCast(Geometry(), Curve)
        End Function
        Public Function Brep() As Brep
            Dim g = Geometry()
            If TypeOf g Is Surface Then Return CType(g, Surface).ToBrep()
            Return TryCast(g, Brep)
        End Function
        Public Function Surface() As Surface
            Return TryCast(Geometry(), Surface)
        End Function
        Public Function Mesh() As Mesh
            Return TryCast(Geometry(), Mesh)
        End Function
        Public Function Point() As Point
            Return TryCast(Geometry(), Point)
        End Function
    End Class

End Namespace

Namespace Rhino.DocObjects.Tables

    Public Class LayerTable
        Implements IEnumerable(Of Layer)
        Private ReadOnly _doc As RhinoDoc
        Private ReadOnly _list As New List(Of Layer)
        Friend Sub New(doc As RhinoDoc)
            _doc = doc
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Layer
            Get
                Return _list(index)
            End Get
        End Property
        ''' <summary>
        ''' Settable here with no check, where RhinoCommon makes it read-only and
        ''' SetCurrentLayerIndex changes it.
        ''' </summary>
        Public Property CurrentLayerIndex As Integer
        Public ReadOnly Property CurrentLayer As Layer
            Get
                Return _list(CurrentLayerIndex)
            End Get
        End Property
        ''' <summary>Adds a layer; -1 when its name is invalid or taken under the same parent.</summary>
        Public Function Add(layer As Layer) As Integer
            If layer Is Nothing OrElse Not ModelComponent.IsValidComponentName(layer.Name) Then Return -1
            If _list.Any(Function(l) Not l.IsDeleted AndAlso l.ParentLayerId = layer.ParentLayerId AndAlso String.Equals(l.Name, layer.Name, StringComparison.OrdinalIgnoreCase)) Then Return -1
            Dim nl = New Layer() With {.Name = layer.Name, .Color = layer.Color, .IsVisible = layer.IsVisible, .IsLocked = layer.IsLocked, .ParentLayerId = layer.ParentLayerId}
            If layer.Id <> Guid.Empty AndAlso FindId(layer.Id) Is Nothing Then nl.Id = layer.Id
            nl.Index = _list.Count : nl._doc = _doc
            _list.Add(nl)
            Return nl.Index
        End Function
        Public Function Add(layerName As String, layerColor As Drawing.Color) As Integer
            Return Add(New Layer() With {.Name = layerName, .Color = layerColor})
        End Function
        Public Function FindIndex(index As Integer) As Layer
            If index < 0 OrElse index >= _list.Count OrElse _list(index).IsDeleted Then Return Nothing
            Return _list(index)
        End Function
        Public Function FindId(id As Guid) As Layer
            Return _list.FirstOrDefault(Function(l) l.Id = id AndAlso Not l.IsDeleted)
        End Function
        Public Function FindName(layerName As String) As Layer
            Return _list.FirstOrDefault(Function(l) Not l.IsDeleted AndAlso String.Equals(l.Name, layerName, StringComparison.OrdinalIgnoreCase))
        End Function
        ''' <summary>Index of the layer with the full path "Parent::Child", or notFoundReturnValue.</summary>
        Public Function FindByFullPath(layerPath As String, notFoundReturnValue As Integer) As Integer
            Dim l = _list.FirstOrDefault(Function(x) Not x.IsDeleted AndAlso String.Equals(x.FullPath, layerPath, StringComparison.OrdinalIgnoreCase))
            Return If(l Is Nothing, notFoundReturnValue, l.Index)
        End Function
        ''' <summary>Deletes a layer with its sub-layers and objects; never the current or the last layer.</summary>
        Public Function Delete(layer As Layer, quiet As Boolean) As Boolean
            If layer Is Nothing OrElse layer.IsDeleted Then Return False
            If layer.Index = CurrentLayerIndex OrElse _list.Where(Function(l) Not l.IsDeleted).Count() <= 1 Then Return False
            For Each c In If(layer.GetChildren(), New Layer() {})
                If Not Delete(c, quiet) Then Return False
            Next
            ' The layer's objects are deleted along with it, where RhinoCommon's Delete fails when
            ' the layer still holds active geometry.
            For Each o In _doc.Objects.FindByLayer(layer)
                _doc.Objects.Delete(o, True)
            Next
            layer.IsDeleted = True
            Return True
        End Function
        Public Function Delete(layerIndex As Integer, quiet As Boolean) As Boolean
            Return Delete(FindIndex(layerIndex), quiet)
        End Function
        Public Function SetCurrentLayerIndex(layerIndex As Integer, quiet As Boolean) As Boolean
            If FindIndex(layerIndex) Is Nothing Then Return False
            CurrentLayerIndex = layerIndex
            Return True
        End Function
        Public Function GetEnumerator() As IEnumerator(Of Layer) Implements IEnumerable(Of Layer).GetEnumerator
            Return _list.Where(Function(l) Not l.IsDeleted).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class InstanceDefinitionTable
        Implements IEnumerable(Of InstanceDefinition)
        Private ReadOnly _doc As RhinoDoc
        Private ReadOnly _list As New List(Of InstanceDefinition)
        Friend Sub New(doc As RhinoDoc)
            _doc = doc
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property
        ''' <summary>Adds a definition holding copies of the geometry; returns its index.</summary>
        Public Function Add(name As String, description As String, basePoint As Point3d, geometry As IEnumerable(Of GeometryBase)) As Integer
            ' The description and base point are ignored, so the copied geometry keeps its place;
            ' Rhino stores the description and uses the base point as the definition's origin.
            Dim d As New InstanceDefinition() With {.Name = name, .Index = _list.Count}
            d._objects = geometry.Select(Function(g) New RhinoObject(_doc, g.Duplicate(), Nothing) With {._idefGeometry = True}).ToArray()
            _list.Add(d)
            Return d.Index
        End Function
        Public Function GetEnumerator() As IEnumerator(Of InstanceDefinition) Implements IEnumerable(Of InstanceDefinition).GetEnumerator
            Return _list.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ObjectTable
        Implements IEnumerable(Of RhinoObject)
        Private ReadOnly _doc As RhinoDoc
        Private ReadOnly _list As New List(Of RhinoObject)
        Friend Sub New(doc As RhinoDoc)
            _doc = doc
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property
        ''' <summary>Adds a copy of the geometry (as Rhino does); returns the new object's id.</summary>
        Public Function Add(geometry As GeometryBase, attributes As ObjectAttributes) As Guid
            If geometry Is Nothing Then Return Guid.Empty
            Dim o As New RhinoObject(_doc, geometry.Duplicate(), attributes?.Duplicate())
            o.Index = _list.Count
            _list.Add(o)
            _doc.Modified = True
            Return o.Id
        End Function
        Public Function Add(geometry As GeometryBase) As Guid
            Return Add(geometry, Nothing)
        End Function
        Public Function AddPoint(point As Point3d) As Guid
            Return Add(New Point(point))
        End Function
        Public Function AddPoint(point As Point3d, attributes As ObjectAttributes) As Guid
            Return Add(New Point(point), attributes)
        End Function
        Public Function AddLine(line As Line) As Guid
            Return Add(New LineCurve(line))
        End Function
        Public Function AddLine(line As Line, attributes As ObjectAttributes) As Guid
            Return Add(New LineCurve(line), attributes)
        End Function
        Public Function AddPolyline(points As IEnumerable(Of Point3d)) As Guid
            Return Add(New PolylineCurve(points))
        End Function
        Public Function AddPolyline(points As IEnumerable(Of Point3d), attributes As ObjectAttributes) As Guid
            Return Add(New PolylineCurve(points), attributes)
        End Function
        Public Function AddCurve(curve As Curve) As Guid
            Return Add(curve)
        End Function
        Public Function AddCurve(curve As Curve, attributes As ObjectAttributes) As Guid
            Return Add(curve, attributes)
        End Function
        Public Function AddCircle(circle As Circle) As Guid
            Return Add(New ArcCurve(circle))
        End Function
        Public Function AddSurface(surface As Surface) As Guid
            Return Add(surface)
        End Function
        Public Function AddBrep(brep As Brep) As Guid
            Return Add(brep)
        End Function
        Public Function AddBrep(brep As Brep, attributes As ObjectAttributes) As Guid
            Return Add(brep, attributes)
        End Function
        Public Function AddMesh(mesh As Mesh) As Guid
            Return Add(mesh)
        End Function
        Public Function AddMesh(mesh As Mesh, attributes As ObjectAttributes) As Guid
            Return Add(mesh, attributes)
        End Function
        Public Function AddTextDot(text As String, location As Point3d) As Guid
            Return Add(New TextDot(text, location))
        End Function
        Public Function FindId(id As Guid) As RhinoObject
            Return _list.FirstOrDefault(Function(o) o.Id = id)
        End Function
        Public Function Find(id As Guid) As RhinoObject
            Return FindId(id)
        End Function
        Public Function FindGeometry(id As Guid) As GeometryBase
            Return FindId(id)?.Geometry
        End Function
        Public Function ModifyAttributes(obj As RhinoObject, newAttributes As ObjectAttributes, quiet As Boolean) As Boolean
            If obj Is Nothing OrElse Not _list.Contains(obj) Then Return False
            obj.Attributes = newAttributes.Duplicate()
            Return True
        End Function
        ''' <summary>Replaces an object's geometry, keeping its id and attributes.</summary>
        Public Function Replace(objectId As Guid, geometry As GeometryBase) As Boolean
            Dim o = FindId(objectId)
            If o Is Nothing OrElse geometry Is Nothing Then Return False
            o._geometry = geometry.Duplicate()
            Return True
        End Function
        Public Function Transform(objectId As Guid, xform As Geometry.Transform, deleteOriginal As Boolean) As Guid
            Dim o = FindId(objectId)
            If o Is Nothing Then Return Guid.Empty
            Dim g = o.Geometry.Duplicate()
            If Not g.Transform(xform) Then Return Guid.Empty
            If deleteOriginal Then
                o._geometry = g
                Return o.Id
            End If
            Return Add(g, o.Attributes)
        End Function
        Public Function Delete(obj As RhinoObject, quiet As Boolean) As Boolean
            If obj Is Nothing OrElse Not _list.Contains(obj) Then Return False
            ' The object is removed from the list outright, where Rhino keeps deleted objects so
            ' that undo can restore them.
            _list.Remove(obj)
            _doc.Modified = True
            Return True
        End Function
        Public Function Delete(objectId As Guid, quiet As Boolean) As Boolean
            Return Delete(FindId(objectId), quiet)
        End Function
        Public Function [Select](objectId As Guid) As Boolean
            Dim o = FindId(objectId)
            Return o IsNot Nothing AndAlso o.Select(True) = 1
        End Function
        Public Function UnselectAll() As Integer
            Dim n = _list.Where(Function(o) o._selected).Count()
            For Each o In _list
                o._selected = False
            Next
            Return n
        End Function
        Public Function GetSelectedObjects(includeLights As Boolean, includeGrips As Boolean) As IEnumerable(Of RhinoObject)
            Return _list.Where(Function(o) o._selected).ToList()
        End Function
        Public Function Show(obj As RhinoObject, ignoreLayerMode As Boolean) As Boolean
            If obj Is Nothing Then Return False
            obj._hidden = False
            Return True
        End Function
        Public Function Hide(obj As RhinoObject, ignoreLayerMode As Boolean) As Boolean
            If obj Is Nothing Then Return False
            obj._hidden = True : obj._selected = False
            Return True
        End Function
        Public Function Lock(obj As RhinoObject, ignoreLayerMode As Boolean) As Boolean
            If obj Is Nothing Then Return False
            obj._locked = True : obj._selected = False
            Return True
        End Function
        Public Function Unlock(obj As RhinoObject, ignoreLayerMode As Boolean) As Boolean
            If obj Is Nothing Then Return False
            obj._locked = False
            Return True
        End Function
        Public Function FindByLayer(layer As Layer) As RhinoObject()
            If layer Is Nothing Then Return New RhinoObject() {}
            Return _list.Where(Function(o) o.Attributes.LayerIndex = layer.Index).ToArray()
        End Function
        Public Function FindByObjectType(typeFilter As ObjectType) As RhinoObject()
            Return GetObjectList(typeFilter).ToArray()
        End Function
        Public Function GetObjectList(typeFilter As ObjectType) As IEnumerable(Of RhinoObject)
            Return _list.Where(Function(o) (o.ObjectType And typeFilter) <> 0).ToList()
        End Function
        Public Function GetEnumerator() As IEnumerator(Of RhinoObject) Implements IEnumerable(Of RhinoObject).GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ViewTable
        Implements IEnumerable(Of Display.RhinoView)
        Private ReadOnly _view As New Display.RhinoView()
        Public ReadOnly Property ActiveView As Display.RhinoView
            Get
                Return _view
            End Get
        End Property
        Public Property RedrawEnabled As Boolean = True
        ''' <summary>
        ''' Does nothing, as RhinoView.Redraw does, since no view is drawn here; Rhino redraws its
        ''' views.
        ''' </summary>
        Public Sub Redraw()
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of Display.RhinoView) Implements IEnumerable(Of Display.RhinoView).GetEnumerator
            Return New List(Of Display.RhinoView) From {_view}.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Rhino.Display

    Public Class RhinoViewport
        ''' <summary>
        ''' IsParallelProjection and CameraDirection can be set here, where RhinoCommon makes them
        ''' read-only; ChangeToParallelProjection only sets the flag and ignores symmetricFrustum.
        ''' </summary>
        Public Property IsParallelProjection As Boolean = True
        Public Property CameraDirection As Vector3d = New Vector3d(0, 0, -1)
        Private _cplane As Plane = Plane.WorldXY
        Public Function ChangeToParallelProjection(symmetricFrustum As Boolean) As Boolean
            IsParallelProjection = True
            Return True
        End Function
        Public Function ConstructionPlane() As Plane
            Return _cplane
        End Function
        Public Sub SetConstructionPlane(plane As Plane)
            _cplane = plane
        End Sub
        Public Property Name As String = "Top"
    End Class

    Public Class RhinoView
        Private ReadOnly _vp As New RhinoViewport()
        Public ReadOnly Property ActiveViewport As RhinoViewport
            Get
                Return _vp
            End Get
        End Property
        Public ReadOnly Property MainViewport As RhinoViewport
            Get
                Return _vp
            End Get
        End Property
        ''' <summary>
        ''' A fixed 1280 by 800 rectangle that code may overwrite; in Rhino it is read-only and
        ''' follows the view's window.
        ''' </summary>
        Public Property ScreenRectangle As Drawing.Rectangle = New Drawing.Rectangle(0, 0, 1280, 800)
        Public Sub Redraw()
        End Sub
    End Class

    ''' <summary>Drawing calls are accepted and dropped (no screen in the stand-in).</summary>
    Public Class DisplayPipeline
        Public Sub DrawLine(line As Line, color As Drawing.Color)
        End Sub
        Public Sub DrawLine(line As Line, color As Drawing.Color, thickness As Integer)
        End Sub
        Public Sub DrawArrow(line As Line, color As Drawing.Color)
        End Sub
        Public Sub DrawPoint(point As Point3d, color As Drawing.Color)
        End Sub
        Public Sub DrawCurve(curve As Curve, color As Drawing.Color)
        End Sub
    End Class

    Public Class DrawEventArgs
        Inherits EventArgs
        Private ReadOnly _dp As New DisplayPipeline()
        Public ReadOnly Property Display As DisplayPipeline
            Get
                Return _dp
            End Get
        End Property
    End Class

End Namespace
