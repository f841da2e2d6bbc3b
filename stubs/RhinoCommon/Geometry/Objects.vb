' Plain stand-in for the RhinoCommon API (not McNeel's code): geometry objects. Surfaces evaluate
' exactly (NURBS, extrusions) and are tessellated into meshes for intersections; a Brep is a list
' of faces (each a surface); meshes hold vertices and faces.

Namespace Rhino.Geometry

    ''' <summary>
    ''' Imitates RhinoCommon geometry types so the plug-in's code can run without Rhino. Every type
    ''' derives from GeometryBase, whose Translate, Rotate, Scale and transformed bounding box all
    ''' go through the overridable Transform and ComputeBoundingBox. Surfaces and Breps answer
    ''' bounding-box, planarity and intersection queries from a cached grid Mesh built from
    ''' GridParams and PointAt, which Transform or Changed clears. A Mesh drops its search tree
    ''' through Touch whenever its vertices or faces change. SpaceMorph.Morph writes moved points
    ''' straight into the internal point lists of curves, meshes and surfaces, and converts Brep
    ''' faces to NurbsSurface first.
    ''' </summary>
    Public MustInherit Class CommonObject
        Implements IDisposable
        ''' <summary>
        ''' Every object reports itself valid unless a subclass overrides this, and only Mesh and
        ''' Brep do here. RhinoCommon instead checks the object's actual data.
        ''' </summary>
        Public Overridable ReadOnly Property IsValid As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' The body is empty in this stub, so disposing frees nothing and the object stays usable.
        ''' In RhinoCommon, Dispose releases the underlying native object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class GeometryBase
        Inherits CommonObject

        Public Overridable ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.None
            End Get
        End Property
        ''' <summary>Applies the transform in place; False when the type can't be transformed.</summary>
        Public Overridable Function Transform(xform As Transform) As Boolean
            ' Classes that don't override this cannot be moved, rotated or scaled in this stub;
            ' Translate, Rotate and Scale then also return False. These include the data-less
            ' annotation, hatch and leader classes. In RhinoCommon, Transform also applies to
            ' annotations and hatches.
            Return False
        End Function
        Public Function Translate(translationVector As Vector3d) As Boolean
            Return Transform(Geometry.Transform.Translation(translationVector))
        End Function
        Public Function Rotate(angleRadians As Double, rotationAxis As Vector3d, rotationCenter As Point3d) As Boolean
            Return Transform(Geometry.Transform.Rotation(angleRadians, rotationAxis, rotationCenter))
        End Function
        Public Function Scale(scaleFactor As Double) As Boolean
            Return Transform(Geometry.Transform.Scale(Point3d.Origin, scaleFactor))
        End Function
        ''' <summary>
        ''' The accurate flag is ignored, so the box is always the one ComputeBoundingBox gives. For
        ''' surfaces and Breps, that box comes from the tessellation vertices. RhinoCommon uses the
        ''' flag to choose between a fast estimate and a tight box.
        ''' </summary>
        Public Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return ComputeBoundingBox()
        End Function
        Public Function GetBoundingBox(xform As Transform) As BoundingBox
            Dim d = Duplicate()
            d.Transform(xform)
            Return d.ComputeBoundingBox()
        End Function
        Friend Overridable Function ComputeBoundingBox() As BoundingBox
            Return BoundingBox.Empty
        End Function
        Public Overridable Function Duplicate() As GeometryBase
            Return CType(MemberwiseClone(), GeometryBase)
        End Function
    End Class

#Region "Simple objects"
    Public Class Point
        Inherits GeometryBase
        Public Sub New(location As Point3d)
            Me.Location = location
        End Sub
        Public Property Location As Point3d
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Point
            End Get
        End Property
        Public Overrides Function Transform(xform As Transform) As Boolean
            Location = xform * Location
            Return True
        End Function
        Friend Overrides Function ComputeBoundingBox() As BoundingBox
            Return New BoundingBox(Location, Location)
        End Function
    End Class

    Public Class PointCloud
        Inherits GeometryBase
        Private _pts As New List(Of Point3d)
        Public Sub New()
        End Sub
        Public Sub New(points As IEnumerable(Of Point3d))
            _pts.AddRange(points)
        End Sub
        Public Sub New(other As PointCloud)
            _pts.AddRange(other._pts)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _pts.Count
            End Get
        End Property
        Public Sub Add(point As Point3d)
            _pts.Add(point)
        End Sub
        Public Function GetPoints() As Point3d()
            Return _pts.ToArray()
        End Function
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.PointSet
            End Get
        End Property
        Public Overrides Function Transform(xform As Transform) As Boolean
            _pts = _pts.Select(Function(p) xform * p).ToList()
            Return True
        End Function
        Friend Overrides Function ComputeBoundingBox() As BoundingBox
            Return New BoundingBox(_pts)
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Return New PointCloud(Me)
        End Function
    End Class

    Public Class TextDot
        Inherits GeometryBase
        Public Sub New(text As String, location As Point3d)
            Me.Text = text : Point = location
        End Sub
        Public Property Text As String
        Public Property Point As Point3d
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.TextDot
            End Get
        End Property
        Public Overrides Function Transform(xform As Transform) As Boolean
            Point = xform * Point
            Return True
        End Function
        Friend Overrides Function ComputeBoundingBox() As BoundingBox
            Return New BoundingBox(Point, Point)
        End Function
    End Class

    ''' <summary>Types the plug-in only casts to; they carry no data in the stand-in.</summary>
    Public Class AnnotationBase
        Inherits GeometryBase
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Annotation
            End Get
        End Property
    End Class
    Public Class Leader
        Inherits AnnotationBase
    End Class
    Public Class Hatch
        Inherits GeometryBase
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Hatch
            End Get
        End Property
    End Class
    Public Class DetailView
        Inherits GeometryBase
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Detail
            End Get
        End Property
    End Class
    Public Class Light
        Inherits GeometryBase
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Light
            End Get
        End Property
    End Class
    Public Class InstanceReferenceGeometry
        Inherits GeometryBase
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.InstanceReference
            End Get
        End Property
    End Class
    Public Class MorphControl
        Inherits GeometryBase
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.MorphControl
            End Get
        End Property
    End Class
    Public Class BrepLoop
        Inherits GeometryBase
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.BrepLoop
            End Get
        End Property
    End Class
    Public Class Point3dGrid
        Inherits GeometryBase
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Grip
            End Get
        End Property
    End Class

    Public Class SubDToBrepOptions
        Public Shared ReadOnly Property [Default] As SubDToBrepOptions
            Get
                Return New SubDToBrepOptions()
            End Get
        End Property
    End Class

    ''' <summary>A SubD held as its control mesh; ToBrep turns the mesh faces into planar faces.</summary>
    Public Class SubD
        Inherits GeometryBase
        Private _mesh As Mesh
        Public Sub New()
            _mesh = New Mesh()
        End Sub
        Public Shared Function CreateFromMesh(mesh As Mesh) As SubD
            If mesh Is Nothing Then Return Nothing
            Return New SubD() With {._mesh = mesh.DuplicateMesh()}
        End Function
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.SubD
            End Get
        End Property
        Public Function ToBrep(options As SubDToBrepOptions) As Brep
            ' The options are ignored, and the result has one flat bilinear face per control-mesh
            ' face. RhinoCommon converts the smooth SubD limit surface instead.
            Return Brep.CreateFromMesh(_mesh, False)
        End Function
        Public Overrides Function Transform(xform As Transform) As Boolean
            Return _mesh.Transform(xform)
        End Function
        Friend Overrides Function ComputeBoundingBox() As BoundingBox
            Return _mesh.ComputeBoundingBox()
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Return CreateFromMesh(_mesh)
        End Function
    End Class
#End Region

#Region "Mesh"
    Public Structure MeshFace
        Public Sub New(a As Integer, b As Integer, c As Integer)
            Me.A = a : Me.B = b : Me.C = c : Me.D = c
        End Sub
        Public Sub New(a As Integer, b As Integer, c As Integer, d As Integer)
            Me.A = a : Me.B = b : Me.C = c : Me.D = d
        End Sub
        Public Property A As Integer
        Public Property B As Integer
        Public Property C As Integer
        Public Property D As Integer
        Public ReadOnly Property IsTriangle As Boolean
            Get
                Return C = D
            End Get
        End Property
        Public ReadOnly Property IsQuad As Boolean
            Get
                Return C <> D
            End Get
        End Property
    End Structure

    Public Class Mesh
        Inherits GeometryBase
        Friend ReadOnly _v As New List(Of Point3d)
        Friend ReadOnly _f As New List(Of MeshFace)
        Private _tree As MeshTree

        Public Sub New()
        End Sub
        Public ReadOnly Property Vertices As Collections.MeshVertexList
            Get
                Return New Collections.MeshVertexList(Me)
            End Get
        End Property
        Public ReadOnly Property Faces As Collections.MeshFaceList
            Get
                Return New Collections.MeshFaceList(Me)
            End Get
        End Property
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Mesh
            End Get
        End Property
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                Return _v.Count >= 3 AndAlso _f.Count > 0 AndAlso _f.All(Function(f) Math.Max(Math.Max(f.A, f.B), Math.Max(f.C, f.D)) < _v.Count)
            End Get
        End Property
        Friend Sub Touch()
            _tree = Nothing
        End Sub
        Friend ReadOnly Property Tree As MeshTree
            Get
                If _tree Is Nothing Then _tree = New MeshTree(Me)
                Return _tree
            End Get
        End Property
        Public Function DuplicateMesh() As Mesh
            Dim m As New Mesh()
            m._v.AddRange(_v) : m._f.AddRange(_f)
            Return m
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Return DuplicateMesh()
        End Function
        Public Sub Append(other As Mesh)
            If other Is Nothing Then Return
            Dim o = _v.Count
            _v.AddRange(other._v)
            For Each f In other._f
                _f.Add(New MeshFace(f.A + o, f.B + o, f.C + o, f.D + o))
            Next
            Touch()
        End Sub
        Public Overrides Function Transform(xform As Transform) As Boolean
            For i = 0 To _v.Count - 1
                _v(i) = xform * _v(i)
            Next
            Touch()
            Return True
        End Function
        Friend Overrides Function ComputeBoundingBox() As BoundingBox
            Return New BoundingBox(_v)
        End Function
        Public Function ClosestPoint(testPoint As Point3d) As Point3d
            Dim p As Point3d, n As Vector3d
            If Tree.Closest(testPoint, Double.MaxValue, p, n) < 0 Then Return Point3d.Unset
            Return p
        End Function
        ''' <summary>Index of the face holding the closest point, -1 when none lies within maximumDistance (0 = any).</summary>
        Public Function ClosestPoint(testPoint As Point3d, ByRef pointOnMesh As Point3d, maximumDistance As Double) As Integer
            Dim n As Vector3d
            Return ClosestPoint(testPoint, pointOnMesh, n, maximumDistance)
        End Function
        Public Function ClosestPoint(testPoint As Point3d, ByRef pointOnMesh As Point3d, ByRef normalAtPoint As Vector3d, maximumDistance As Double) As Integer
            Dim md = If(maximumDistance <= 0, Double.MaxValue, maximumDistance)
            Dim p As Point3d, n As Vector3d
            Dim fi = Tree.Closest(testPoint, md, p, n)
            If fi >= 0 Then pointOnMesh = p : normalAtPoint = n
            Return fi
        End Function
        Friend Function FaceNormal(index As Integer) As Vector3d
            Dim f = _f(index)
            Dim n = Vector3d.CrossProduct(_v(f.C) - _v(f.A), _v(f.D) - _v(f.B))
            If f.IsTriangle Then n = Vector3d.CrossProduct(_v(f.B) - _v(f.A), _v(f.C) - _v(f.A))
            n.Unitize()
            Return n
        End Function
        Public Shared Function CreateFromBox(box As BoundingBox, xCount As Integer, yCount As Integer, zCount As Integer) As Mesh
            If Not box.IsValid Then Return Nothing
            Dim m As New Mesh()
            Dim c = box.GetCorners()
            Dim quads(,) As Integer = {{0, 2, 3, 1}, {4, 5, 7, 6}, {0, 1, 5, 4}, {1, 3, 7, 5}, {3, 2, 6, 7}, {2, 0, 4, 6}}
            Dim counts(,) As Integer = {{yCount, xCount}, {xCount, yCount}, {xCount, zCount}, {yCount, zCount}, {xCount, zCount}, {yCount, zCount}}
            For q = 0 To 5
                Dim p0 = c(quads(q, 0)), p1 = c(quads(q, 1)), p3 = c(quads(q, 3))
                Dim nu = Math.Max(1, counts(q, 0)), nv = Math.Max(1, counts(q, 1))
                m.AddGrid(Function(u, v) p0 + u * (p1 - p0) + v * (p3 - p0), nu, nv)
            Next
            Return m
        End Function
        ''' <summary>Adds a (nu x nv) quad grid of a parametric patch on [0,1]x[0,1].</summary>
        Friend Sub AddGrid(f As Func(Of Double, Double, Point3d), nu As Integer, nv As Integer)
            Dim o = _v.Count
            For j = 0 To nv
                For i = 0 To nu
                    _v.Add(f(i / CDbl(nu), j / CDbl(nv)))
                Next
            Next
            For j = 0 To nv - 1
                For i = 0 To nu - 1
                    Dim a = o + j * (nu + 1) + i
                    _f.Add(New MeshFace(a, a + 1, a + nu + 2, a + nu + 1))
                Next
            Next
            Touch()
        End Sub
        ''' <summary>Cube of quads projected onto the sphere; each subdivision halves the quads.</summary>
        Public Shared Function CreateQuadSphere(sphere As Sphere, subdivisions As Integer) As Mesh
            If Not sphere.IsValid Then Return Nothing
            Dim n = CInt(2 ^ Math.Max(0, Math.Min(7, subdivisions)))
            Dim box = CreateFromBox(New BoundingBox(New Point3d(-1, -1, -1), New Point3d(1, 1, 1)), n, n, n)
            Dim m As New Mesh()
            Dim map As New Dictionary(Of String, Integer)
            Dim idx(box._v.Count - 1) As Integer
            For i = 0 To box._v.Count - 1
                Dim key = box._v(i).ToString()
                If Not map.TryGetValue(key, idx(i)) Then
                    Dim v As New Vector3d(box._v(i))
                    v.Unitize()
                    idx(i) = m._v.Count : map(key) = idx(i)
                    m._v.Add(sphere.EquatorialPlane.PointAt(v.X * sphere.Radius, v.Y * sphere.Radius, v.Z * sphere.Radius))
                End If
            Next
            For Each f In box._f
                m._f.Add(New MeshFace(idx(f.A), idx(f.B), idx(f.C), idx(f.D)))
            Next
            Return m
        End Function
        Public Shared Function CreateFromBrep(brep As Brep) As Mesh()
            If brep Is Nothing Then Return Nothing
            Return {brep.GetMesh()}
        End Function
        ''' <summary>One mesh of the meshes without the faces whose centre lies inside another of them: the union of closed meshes, to within the faces that cross.</summary>
        Public Shared Function CreateBooleanUnion(meshes As IEnumerable(Of Mesh)) As Mesh()
            Dim list = meshes.Where(Function(m) m IsNot Nothing).ToList()
            Dim r As New Mesh()
            For Each m In list
                Dim map As New Dictionary(Of Integer, Integer)
                Dim index = Function(i As Integer)
                                If Not map.ContainsKey(i) Then map(i) = r._v.Count : r._v.Add(m._v(i))
                                Return map(i)
                            End Function
                For Each f In m._f
                    Dim c = New Point3d((New Vector3d(m._v(f.A)) + New Vector3d(m._v(f.B)) + New Vector3d(m._v(f.C)) + If(f.IsQuad, New Vector3d(m._v(f.D)), Vector3d.Zero)) / If(f.IsQuad, 4, 3))
                    If list.Any(Function(x) x IsNot m AndAlso x.IsPointInside(c)) Then Continue For
                    r._f.Add(New MeshFace(index(f.A), index(f.B), index(f.C), index(f.D)))
                Next
            Next
            r.Touch()
            Return If(r._f.Count = 0, New Mesh() {}, {r})
        End Function
        ''' <summary>Ray parity: an odd number of crossings of a skew ray from the point.</summary>
        Friend Function IsPointInside(point As Point3d) As Boolean
            Dim far = point + New Vector3d(0.5773, 0.5779, 0.5767) * (ComputeBoundingBox().Diagonal.Length + point.DistanceTo(ComputeBoundingBox().Center) + 1)
            Dim ts = Tree.SegmentHits(point, far).Select(Function(h) h.Item1).OrderBy(Function(t) t).ToList()
            Return ts.Where(Function(t, i) i = 0 OrElse t - ts(i - 1) > 0.000000001).Count() Mod 2 = 1
        End Function
    End Class
#End Region

#Region "Surfaces"
    Public MustInherit Class Surface
        Inherits GeometryBase
        Private _mesh As Mesh

        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Surface
            End Get
        End Property
        Public MustOverride Function Domain(direction As Integer) As Interval
        Public MustOverride Function PointAt(u As Double, v As Double) As Point3d
        ''' <summary>Parameters of the tessellation grid in each direction.</summary>
        Friend MustOverride Function GridParams(direction As Integer) As Double()
        Protected MustOverride Function TransformCore(xform As Transform) As Boolean

        Public Overrides Function Transform(xform As Transform) As Boolean
            _mesh = Nothing
            Return TransformCore(xform)
        End Function
        Protected Sub Changed()
            _mesh = Nothing
        End Sub
        ''' <summary>Grid tessellation used for intersections and closest points.</summary>
        Friend Function Tessellation() As Mesh
            If _mesh Is Nothing Then
                Dim us = GridParams(0), vs = GridParams(1)
                Dim m As New Mesh()
                For j = 0 To vs.Length - 1
                    For i = 0 To us.Length - 1
                        m._v.Add(PointAt(us(i), vs(j)))
                    Next
                Next
                Dim nu = us.Length
                For j = 0 To vs.Length - 2
                    For i = 0 To nu - 2
                        Dim a = j * nu + i
                        m._f.Add(New MeshFace(a, a + 1, a + nu + 1, a + nu))
                    Next
                Next
                _mesh = m
            End If
            Return _mesh
        End Function
        Friend Overrides Function ComputeBoundingBox() As BoundingBox
            Return Tessellation().ComputeBoundingBox()
        End Function
        Public Overridable Function NormalAt(u As Double, v As Double) As Vector3d
            Dim du = Domain(0), dv = Domain(1)
            Dim hu = du.Length * 0.000001, hv = dv.Length * 0.000001
            ' step inside the domain so poles and edges still give a normal
            Dim uu = Math.Max(du.Min + hu, Math.Min(du.Max - hu, u)), vv = Math.Max(dv.Min + hv, Math.Min(dv.Max - hv, v))
            Dim su = PointAt(uu + hu, vv) - PointAt(uu - hu, vv)
            Dim sv = PointAt(uu, vv + hv) - PointAt(uu, vv - hv)
            Dim n = Vector3d.CrossProduct(su, sv)
            If n.IsTiny(1.0E-20) Then
                uu = du.ParameterAt(0.5 + 0.999 * (du.NormalizedParameterAt(uu) - 0.5))
                vv = dv.ParameterAt(0.5 + 0.999 * (dv.NormalizedParameterAt(vv) - 0.5))
                n = Vector3d.CrossProduct(PointAt(uu + hu, vv) - PointAt(uu - hu, vv), PointAt(uu, vv + hv) - PointAt(uu, vv - hv))
            End If
            n.Unitize()
            Return n
        End Function
        ''' <summary>Grid search on the tessellation, then local pattern search on the exact surface.</summary>
        Public Function ClosestPoint(testPoint As Point3d, ByRef u As Double, ByRef v As Double) As Boolean
            If Not testPoint.IsValid Then Return False
            Dim us = GridParams(0), vs = GridParams(1)
            Dim best = Double.MaxValue, bi = 0, bj = 0
            Dim m = Tessellation()
            For j = 0 To vs.Length - 1
                For i = 0 To us.Length - 1
                    Dim d = m._v(j * us.Length + i).DistanceToSquared(testPoint)
                    If d < best Then best = d : bi = i : bj = j
                Next
            Next
            Dim cu = us(bi), cv = vs(bj)
            Dim su = (us(Math.Min(us.Length - 1, bi + 1)) - us(Math.Max(0, bi - 1))) / 2
            Dim sv = (vs(Math.Min(vs.Length - 1, bj + 1)) - vs(Math.Max(0, bj - 1))) / 2
            Dim du = Domain(0), dv = Domain(1)
            For k = 1 To 60
                Dim improved = False
                For Each o In {(1, 0), (-1, 0), (0, 1), (0, -1), (1, 1), (-1, -1), (1, -1), (-1, 1)}
                    Dim nu = Math.Max(du.Min, Math.Min(du.Max, cu + o.Item1 * su))
                    Dim nv = Math.Max(dv.Min, Math.Min(dv.Max, cv + o.Item2 * sv))
                    Dim d = PointAt(nu, nv).DistanceToSquared(testPoint)
                    If d < best Then best = d : cu = nu : cv = nv : improved = True
                Next
                If Not improved Then su /= 2 : sv /= 2
                If su < du.Length * 0.000000000001 AndAlso sv < dv.Length * 0.000000000001 Then Exit For
            Next
            u = cu : v = cv
            Return True
        End Function
        Public Function TryGetPlane(ByRef plane As Plane) As Boolean
            Return TryGetPlane(plane, RhinoMath.ZeroTolerance)
        End Function
        Public Function TryGetPlane(ByRef plane As Plane, tolerance As Double) As Boolean
            Dim pts = Tessellation()._v
            Dim pl As Plane
            If Plane.FitPlaneToPoints(pts, pl) <> PlaneFitResult.Success Then Return False
            Dim tol = Math.Max(tolerance, 0.0000000001 * Math.Max(1, ComputeBoundingBox().Diagonal.Length))
            If pts.Any(Function(p) Math.Abs(pl.DistanceTo(p)) > tol) Then Return False
            Dim um = Domain(0).Mid, vm = Domain(1).Mid
            If pl.ZAxis * NormalAt(um, vm) < 0 Then pl.Flip()
            pl.Origin = pl.ClosestPoint(PointAt(um, vm))
            plane = pl
            Return True
        End Function
        Public Function IsPlanar(tolerance As Double) As Boolean
            Dim pl As Plane
            Return TryGetPlane(pl, tolerance)
        End Function
        Public Overridable Function ToNurbsSurface() As NurbsSurface
            Return Rebuild(3, 3, Math.Max(4, Math.Min(GridParams(0).Length, 60)), Math.Max(4, Math.Min(GridParams(1).Length, 60)))
        End Function
        Public Function ToBrep() As Brep
            Return Brep.CreateFromSurface(Me)
        End Function
        ''' <summary>Least-squares NURBS fit (rows then columns) with the given degrees and point counts.</summary>
        Public Function Rebuild(uDegree As Integer, vDegree As Integer, uPointCount As Integer, vPointCount As Integer) As NurbsSurface
            If uPointCount < 2 OrElse vPointCount < 2 Then Return Nothing
            Dim pu = Math.Max(1, Math.Min(uDegree, uPointCount - 1)), pv = Math.Max(1, Math.Min(vDegree, vPointCount - 1))
            Dim du = Domain(0), dv = Domain(1)
            Dim mu = Math.Max(uPointCount * 4, 40), mv = Math.Max(vPointCount * 4, 40)
            Dim us = Enumerable.Range(0, mu + 1).Select(Function(i) du.ParameterAt(i / CDbl(mu))).ToList()
            Dim vs = Enumerable.Range(0, mv + 1).Select(Function(j) dv.ParameterAt(j / CDbl(mv))).ToList()
            Dim ku = NurbsCurve.UniformKnots(uPointCount, pu, du.T0, du.T1), kv = NurbsCurve.UniformKnots(vPointCount, pv, dv.T0, dv.T1)
            Dim rows(mv)() As Point3d
            For j = 0 To mv
                Dim jj = j
                rows(j) = NurbsCurve.LsqFit(us.Select(Function(u) PointAt(u, vs(jj))).ToList(), us, uPointCount, pu, ku)
                If rows(j) Is Nothing Then Return Nothing
            Next
            Dim cps(uPointCount - 1, vPointCount - 1) As Point3d, w(uPointCount - 1, vPointCount - 1) As Double
            For i = 0 To uPointCount - 1
                Dim ii = i
                Dim col = NurbsCurve.LsqFit(rows.Select(Function(r) r(ii)).ToList(), vs, vPointCount, pv, kv)
                If col Is Nothing Then Return Nothing
                For j = 0 To vPointCount - 1
                    cps(i, j) = col(j) : w(i, j) = 1
                Next
            Next
            Return New NurbsSurface(pu, pv, cps, w, ku, kv)
        End Function
        ''' <summary>Surface swept by a curve along a vector.</summary>
        Public Shared Function CreateExtrusion(profile As Curve, direction As Vector3d) As Surface
            If profile Is Nothing OrElse Not direction.IsValid OrElse direction.IsTiny(0) Then Return Nothing
            Return New Extrusion(profile, direction)
        End Function
    End Class

    Public Class NurbsSurface
        Inherits Surface
        Private _pu, _pv As Integer
        Private _p(,) As Point3d
        Private _w(,) As Double
        Private _ku(), _kv() As Double

        Friend Sub New(uDegree As Integer, vDegree As Integer, pts(,) As Point3d, w(,) As Double, ku() As Double, kv() As Double)
            _pu = uDegree : _pv = vDegree : _p = pts : _w = w : _ku = ku : _kv = kv
        End Sub
        ''' <summary>Ruled between two curves: straight lines join points at equal normalised lengths.</summary>
        Public Shared Function CreateRuledSurface(curveA As Curve, curveB As Curve) As NurbsSurface
            Dim n = 64
            Dim pts As New List(Of Point3d)
            For i = 0 To n
                pts.Add(curveA.PointAtNormalizedLength(i / n)) : pts.Add(curveB.PointAtNormalizedLength(i / n))
            Next
            Return CreateFromPoints(pts, n + 1, 2, 1, 1)
        End Function
        ''' <summary>Clamped uniform surface on a grid of control points (u index varies slowest).</summary>
        Public Shared Function CreateFromPoints(points As IEnumerable(Of Point3d), uCount As Integer, vCount As Integer, uDegree As Integer, vDegree As Integer) As NurbsSurface
            Dim pts = points.ToArray()
            If pts.Length <> uCount * vCount OrElse uCount < 2 OrElse vCount < 2 Then Return Nothing
            Dim pu = Math.Min(uDegree, uCount - 1), pv = Math.Min(vDegree, vCount - 1)
            Dim g(uCount - 1, vCount - 1) As Point3d, w(uCount - 1, vCount - 1) As Double
            For i = 0 To uCount - 1
                For j = 0 To vCount - 1
                    g(i, j) = pts(i * vCount + j) : w(i, j) = 1
                Next
            Next
            Return New NurbsSurface(pu, pv, g, w, NurbsCurve.UniformKnots(uCount, pu, 0, uCount - pu), NurbsCurve.UniformKnots(vCount, pv, 0, vCount - pv))
        End Function
        Public ReadOnly Property Degree(direction As Integer) As Integer
            Get
                Return If(direction = 0, _pu, _pv)
            End Get
        End Property
        Public ReadOnly Property PointCount(direction As Integer) As Integer
            Get
                Return _p.GetLength(direction)
            End Get
        End Property
        Public Overrides Function Domain(direction As Integer) As Interval
            Dim k = If(direction = 0, _ku, _kv), p = If(direction = 0, _pu, _pv), n = _p.GetLength(direction)
            Return New Interval(k(p), k(n))
        End Function
        Public Overrides Function PointAt(u As Double, v As Double) As Point3d
            Dim nu = _p.GetLength(0), nv = _p.GetLength(1)
            Dim su = NurbsCurve.FindSpan(_ku, nu, _pu, u), sv = NurbsCurve.FindSpan(_kv, nv, _pv, v)
            Dim bu = NurbsCurve.Basis(_ku, _pu, su, u), bv = NurbsCurve.Basis(_kv, _pv, sv, v)
            Dim x = 0.0, y = 0.0, z = 0.0, w = 0.0
            For a = 0 To _pu
                For b = 0 To _pv
                    Dim i = su - _pu + a, j = sv - _pv + b
                    Dim f = bu(a) * bv(b) * _w(i, j)
                    x += f * _p(i, j).X : y += f * _p(i, j).Y : z += f * _p(i, j).Z : w += f
                Next
            Next
            If w = 0 Then Return Point3d.Unset
            Return New Point3d(x / w, y / w, z / w)
        End Function
        Friend Overrides Function GridParams(direction As Integer) As Double()
            Dim k = If(direction = 0, _ku, _kv), p = If(direction = 0, _pu, _pv), n = _p.GetLength(direction)
            Dim res As New List(Of Double) From {k(p)}
            Dim per = If(p = 1, 1, Math.Max(2, Math.Min(16, 256 \ Math.Max(1, n - p))))
            For s = p To n - 1
                If k(s + 1) <= k(s) Then Continue For
                For j = 1 To per
                    res.Add(k(s) + (k(s + 1) - k(s)) * j / per)
                Next
            Next
            Return res.ToArray()
        End Function
        Protected Overrides Function TransformCore(xform As Transform) As Boolean
            For i = 0 To _p.GetLength(0) - 1
                For j = 0 To _p.GetLength(1) - 1
                    _p(i, j) = xform * _p(i, j)
                Next
            Next
            Return True
        End Function
        Friend Sub MorphPoints(f As Func(Of Point3d, Point3d))
            For i = 0 To _p.GetLength(0) - 1
                For j = 0 To _p.GetLength(1) - 1
                    _p(i, j) = f(_p(i, j))
                Next
            Next
            Changed()
        End Sub
        Public Overrides Function ToNurbsSurface() As NurbsSurface
            Return CType(Duplicate(), NurbsSurface)
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Return New NurbsSurface(_pu, _pv, CType(_p.Clone(), Point3d(,)), CType(_w.Clone(), Double(,)), CType(_ku.Clone(), Double()), CType(_kv.Clone(), Double()))
        End Function
    End Class

    ''' <summary>A profile curve swept along a vector: PointAt(u, v) = profile(u) + v * unit direction.</summary>
    Public Class Extrusion
        Inherits Surface
        Private _profile As Curve
        Private _dir As Vector3d

        Friend Sub New(profile As Curve, direction As Vector3d)
            _profile = profile.DuplicateCurve() : _dir = direction
        End Sub
        Public Shared Function Create(planarCurve As Curve, height As Double, cap As Boolean) As Extrusion
            Dim pl As Plane
            If planarCurve Is Nothing OrElse Not planarCurve.TryGetPlane(pl, 0.001) Then Return Nothing
            ' The cap argument is ignored, so the result is never capped. RhinoCommon caps a
            ' closed planar profile when cap is True.
            Return New Extrusion(planarCurve, pl.ZAxis * height)
        End Function
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Extrusion
            End Get
        End Property
        Public Overrides Function Domain(direction As Integer) As Interval
            Return If(direction = 0, _profile.Domain, New Interval(0, _dir.Length))
        End Function
        Public Overrides Function PointAt(u As Double, v As Double) As Point3d
            Return _profile.PointAt(u) + (v / _dir.Length) * _dir
        End Function
        Public Overrides Function NormalAt(u As Double, v As Double) As Vector3d
            Dim n = Vector3d.CrossProduct(_profile.TangentAt(u), _dir)
            n.Unitize()
            Return n
        End Function
        Friend Overrides Function GridParams(direction As Integer) As Double()
            If direction = 0 Then Return _profile.S.Ts
            Return {0, _dir.Length}
        End Function
        Protected Overrides Function TransformCore(xform As Transform) As Boolean
            Dim o = _profile.PointAtStart
            _dir = xform * (o + _dir) - xform * o
            Return _profile.Transform(xform)
        End Function
        Public Overrides Function ToNurbsSurface() As NurbsSurface
            Dim c = _profile.ToNurbsCurve()
            Dim n = c._p.Length
            Dim pts(n - 1, 1) As Point3d, w(n - 1, 1) As Double
            For i = 0 To n - 1
                pts(i, 0) = c._p(i) : pts(i, 1) = c._p(i) + _dir : w(i, 0) = c._w(i) : w(i, 1) = c._w(i)
            Next
            Return New NurbsSurface(c.Degree, 1, pts, w, c._k, {0, 0, _dir.Length, _dir.Length})
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Return New Extrusion(_profile, _dir)
        End Function
    End Class

    ''' <summary>A Brep face: a surface used as a face of a Brep.</summary>
    Public Class BrepFace
        Inherits Surface
        Friend _srf As Surface
        Friend Sub New(srf As Surface)
            _srf = srf
        End Sub
        Public Function UnderlyingSurface() As Surface
            Return _srf
        End Function
        Public Overrides Function Domain(direction As Integer) As Interval
            Return _srf.Domain(direction)
        End Function
        Public Overrides Function PointAt(u As Double, v As Double) As Point3d
            Return _srf.PointAt(u, v)
        End Function
        Public Overrides Function NormalAt(u As Double, v As Double) As Vector3d
            Return _srf.NormalAt(u, v)
        End Function
        Friend Overrides Function GridParams(direction As Integer) As Double()
            Return _srf.GridParams(direction)
        End Function
        Protected Overrides Function TransformCore(xform As Transform) As Boolean
            Return _srf.Transform(xform)
        End Function
        Public Overrides Function ToNurbsSurface() As NurbsSurface
            Return _srf.ToNurbsSurface()
        End Function
        Public Function DuplicateFace(duplicateMeshes As Boolean) As Brep
            ' duplicateMeshes is ignored in this stub. In RhinoCommon, it decides whether the
            ' face's cached meshes are copied with it.
            Return Brep.CreateFromSurface(_srf)
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Return New BrepFace(CType(_srf.Duplicate(), Surface))
        End Function
    End Class

    Public Class Brep
        Inherits GeometryBase
        Friend ReadOnly _faces As New List(Of BrepFace)
        Private _mesh As Mesh

        Public Sub New()
        End Sub
        Public ReadOnly Property Faces As Collections.BrepFaceList
            Get
                Return New Collections.BrepFaceList(Me)
            End Get
        End Property
        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Brep
            End Get
        End Property
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                ' This only checks that there is at least one face. RhinoCommon validates the full
                ' Brep topology of edges, trims and loops, which this Brep does not hold.
                Return _faces.Count > 0
            End Get
        End Property
        ''' <summary>All faces tessellated into one mesh.</summary>
        Friend Function GetMesh() As Mesh
            If _mesh Is Nothing Then
                Dim m As New Mesh()
                For Each f In _faces
                    m.Append(f.Tessellation())
                Next
                _mesh = m
            End If
            Return _mesh
        End Function
        Public Function DuplicateBrep() As Brep
            Dim b As New Brep()
            For Each f In _faces
                b._faces.Add(CType(f.Duplicate(), BrepFace))
            Next
            Return b
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Return DuplicateBrep()
        End Function
        Public Overrides Function Transform(xform As Transform) As Boolean
            _mesh = Nothing
            Return _faces.All(Function(f) f.Transform(xform))
        End Function
        Friend Overrides Function ComputeBoundingBox() As BoundingBox
            Return GetMesh().ComputeBoundingBox()
        End Function
        Public Function ClosestPoint(testPoint As Point3d) As Point3d
            Dim cp As Point3d, ci As ComponentIndex, s, t As Double, n As Vector3d
            If ClosestPoint(testPoint, cp, ci, s, t, 0, n) Then Return cp
            Return Point3d.Unset
        End Function
        Public Function ClosestPoint(testPoint As Point3d, ByRef closestPt As Point3d, ByRef ci As ComponentIndex, ByRef s As Double, ByRef t As Double, maximumDistance As Double, ByRef normal As Vector3d) As Boolean
            Dim best = Double.MaxValue, found = False
            For i = 0 To _faces.Count - 1
                Dim u, v As Double
                If Not _faces(i).ClosestPoint(testPoint, u, v) Then Continue For
                Dim p = _faces(i).PointAt(u, v)
                Dim d = p.DistanceTo(testPoint)
                If d < best AndAlso (maximumDistance <= 0 OrElse d <= maximumDistance) Then
                    best = d : closestPt = p : s = u : t = v : normal = _faces(i).NormalAt(u, v)
                    ' The component is always a face index in this stub. RhinoCommon can also
                    ' report an edge or a vertex when the closest point lies on one.
                    ci = New ComponentIndex(ComponentIndexType.BrepFace, i) : found = True
                End If
            Next
            Return found
        End Function
        Public Shared Function CreateFromSurface(surface As Surface) As Brep
            If surface Is Nothing Then Return Nothing
            Dim b As New Brep()
            b._faces.Add(New BrepFace(CType(surface.Duplicate(), Surface)))
            Return b
        End Function
        ''' <summary>One planar (bilinear) face per mesh face.</summary>
        Public Shared Function CreateFromMesh(mesh As Mesh, trimmedTriangles As Boolean) As Brep
            ' trimmedTriangles is ignored. A triangle, whose D equals C, becomes a bilinear patch
            ' whose corners g(1,1) and g(0,1) are both vertex C, giving one collapsed edge.
            ' RhinoCommon can instead make a trimmed planar face for it.
            If mesh Is Nothing OrElse mesh._f.Count = 0 Then Return Nothing
            Dim b As New Brep()
            For Each f In mesh._f
                Dim g(1, 1) As Point3d, w(1, 1) As Double
                g(0, 0) = mesh._v(f.A) : g(1, 0) = mesh._v(f.B) : g(1, 1) = mesh._v(f.C) : g(0, 1) = mesh._v(f.D)
                w(0, 0) = 1 : w(1, 0) = 1 : w(1, 1) = 1 : w(0, 1) = 1
                b._faces.Add(New BrepFace(New NurbsSurface(1, 1, g, w, {0, 0, 1, 1}, {0, 0, 1, 1})))
            Next
            Return b
        End Function
        ''' <summary>One brep of the faces of the breps whose centre lies inside none of the others (see Mesh.CreateBooleanUnion).</summary>
        Public Shared Function CreateBooleanUnion(breps As IEnumerable(Of Brep), tolerance As Double) As Brep()
            ' tolerance is ignored, and each face is kept or dropped whole according to where its
            ' parameter midpoint lies. A face that crosses another brep is therefore never split.
            ' RhinoCommon cuts faces along the intersection curves.
            Dim list = breps.Where(Function(x) x IsNot Nothing).ToList()
            Dim b As New Brep()
            For Each x In list
                For Each f In x.DuplicateBrep()._faces
                    Dim c = f.PointAt(f.Domain(0).Mid, f.Domain(1).Mid)
                    If Not list.Any(Function(y) y IsNot x AndAlso y.GetMesh().IsPointInside(c)) Then b._faces.Add(f)
                Next
            Next
            Return If(b._faces.Count = 0, New Brep() {}, {b})
        End Function
        Public Shared Function MergeBreps(brepsToMerge As IEnumerable(Of Brep), tolerance As Double) As Brep
            If brepsToMerge Is Nothing Then Return Nothing
            Dim b As New Brep()
            For Each x In brepsToMerge
                If x Is Nothing Then Return Nothing
                b._faces.AddRange(x.DuplicateBrep()._faces)
            Next
            Return If(b._faces.Count = 0, Nothing, b)
        End Function
    End Class
#End Region

    Public MustInherit Class SpaceMorph
        Public Property PreserveStructure As Boolean
        ''' <summary>
        ''' Morph never reads Tolerance or QuickPreview in this stub, so they have no effect. In
        ''' RhinoCommon, Tolerance sets the fitting accuracy for morphed surfaces and Breps, and
        ''' QuickPreview trades accuracy for speed.
        ''' </summary>
        Public Property Tolerance As Double = 0.001
        Public Property QuickPreview As Boolean
        Public MustOverride Function MorphPoint(point As Point3d) As Point3d
        ''' <summary>Moves the geometry's points (control points when PreserveStructure, else a dense sample).</summary>
        Public Function Morph(geometry As GeometryBase) As Boolean
            If geometry Is Nothing Then Return False
            Select Case True
                Case TypeOf geometry Is Point
                    Dim p = CType(geometry, Point)
                    p.Location = MorphPoint(p.Location)
                Case TypeOf geometry Is NurbsCurve
                    Dim c = CType(geometry, NurbsCurve)
                    If PreserveStructure Then
                        For i = 0 To c._p.Length - 1
                            c._p(i) = MorphPoint(c._p(i))
                        Next
                        c.Touch()
                    Else
                        Dim s = c.S
                        c.CopyFrom(NurbsCurve.CreateFromPolylinePoints(Densify(c).Select(Function(q) MorphPoint(q)).ToList(), Nothing))
                        c.SetDomain(New Interval(s.Ts(0), s.Ts(s.Ts.Length - 1)))
                    End If
                Case TypeOf geometry Is PolylineCurve
                    Dim c = CType(geometry, PolylineCurve)
                    For i = 0 To c.PointCount - 1
                        c.SetPoint(i, MorphPoint(c.Point(i)))
                    Next
                Case TypeOf geometry Is LineCurve
                    Dim c = CType(geometry, LineCurve)
                    c.Line = New Line(MorphPoint(c.Line.From), MorphPoint(c.Line.To))
                Case TypeOf geometry Is PolyCurve
                    Dim c = CType(geometry, PolyCurve)
                    For i = 0 To c.SegmentCount - 1
                        Morph(c.SegmentCurve(i))
                    Next
                Case TypeOf geometry Is Mesh
                    Dim m = CType(geometry, Mesh)
                    For i = 0 To m._v.Count - 1
                        m._v(i) = MorphPoint(m._v(i))
                    Next
                    m.Touch()
                Case TypeOf geometry Is NurbsSurface
                    CType(geometry, NurbsSurface).MorphPoints(AddressOf MorphPoint)
                Case TypeOf geometry Is Brep
                    Dim b = CType(geometry, Brep)
                    For i = 0 To b._faces.Count - 1
                        If Not TypeOf b._faces(i)._srf Is NurbsSurface Then b._faces(i)._srf = b._faces(i)._srf.ToNurbsSurface()
                        CType(b._faces(i)._srf, NurbsSurface).MorphPoints(AddressOf MorphPoint)
                    Next
                    b.Transform(Transform.Identity)
                Case Else
                    Return False
            End Select
            Return True
        End Function
        Private Function Densify(c As Curve) As List(Of Point3d)
            Dim n = Math.Max(c.S.Pts.Length, 200)
            Dim l = c.GetLength()
            Return Enumerable.Range(0, n + 1).Select(Function(i) c.PointAt(c.S.ParamAt(l * i / n))).ToList()
        End Function
    End Class

End Namespace

Namespace Rhino.Geometry.Morphs

    ''' <summary>Maps a point near surface0 (parameters and normal height) to the same normalised parameters on surface1.</summary>
    Public Class SporphSpaceMorph
        Inherits SpaceMorph
        Implements IDisposable
        Private ReadOnly _s0, _s1 As Surface
        Public Sub New(surface0 As Surface, surface1 As Surface)
            _s0 = surface0 : _s1 = surface1
        End Sub
        Public Overrides Function MorphPoint(point As Point3d) As Point3d
            Dim u, v As Double
            If Not _s0.ClosestPoint(point, u, v) Then Return point
            Dim h = (point - _s0.PointAt(u, v)) * _s0.NormalAt(u, v)
            Dim u1 = _s1.Domain(0).ParameterAt(_s0.Domain(0).NormalizedParameterAt(u))
            Dim v1 = _s1.Domain(1).ParameterAt(_s0.Domain(1).NormalizedParameterAt(v))
            Return _s1.PointAt(u1, v1) + h * _s1.NormalAt(u1, v1)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Rhino.Geometry.Collections

    Public Class MeshVertexList
        Implements IEnumerable(Of Point3f)
        Private ReadOnly _m As Mesh
        Friend Sub New(m As Mesh)
            _m = m
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _m._v.Count
            End Get
        End Property
        Default Public Property Item(index As Integer) As Point3f
            Get
                Return CType(_m._v(index), Point3f)
            End Get
            Set(value As Point3f)
                _m._v(index) = value : _m.Touch()
            End Set
        End Property
        Public Function Add(x As Double, y As Double, z As Double) As Integer
            _m._v.Add(New Point3d(x, y, z)) : _m.Touch()
            Return _m._v.Count - 1
        End Function
        Public Function Add(vertex As Point3d) As Integer
            Return Add(vertex.X, vertex.Y, vertex.Z)
        End Function
        Public Function SetVertex(index As Integer, vertex As Point3d) As Boolean
            _m._v(index) = vertex : _m.Touch()
            Return True
        End Function
        Public Function Point3dAt(index As Integer) As Point3d
            Return _m._v(index)
        End Function
        Public Function ToPoint3dArray() As Point3d()
            Return _m._v.ToArray()
        End Function
        Public Function GetEnumerator() As IEnumerator(Of Point3f) Implements IEnumerable(Of Point3f).GetEnumerator
            Return _m._v.Select(Function(p) CType(p, Point3f)).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class MeshFaceList
        Implements IEnumerable(Of MeshFace)
        Private ReadOnly _m As Mesh
        Friend Sub New(m As Mesh)
            _m = m
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _m._f.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As MeshFace
            Get
                Return _m._f(index)
            End Get
        End Property
        Public Function AddFace(face As MeshFace) As Integer
            _m._f.Add(face) : _m.Touch()
            Return _m._f.Count - 1
        End Function
        Public Function AddFace(a As Integer, b As Integer, c As Integer) As Integer
            Return AddFace(New MeshFace(a, b, c))
        End Function
        Public Function AddFace(a As Integer, b As Integer, c As Integer, d As Integer) As Integer
            Return AddFace(New MeshFace(a, b, c, d))
        End Function
        Public Function GetEnumerator() As IEnumerator(Of MeshFace) Implements IEnumerable(Of MeshFace).GetEnumerator
            Return _m._f.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BrepFaceList
        Implements IEnumerable(Of BrepFace)
        Private ReadOnly _b As Brep
        Friend Sub New(b As Brep)
            _b = b
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _b._faces.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As BrepFace
            Get
                Return _b._faces(index)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of BrepFace) Implements IEnumerable(Of BrepFace).GetEnumerator
            Return _b._faces.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
