' Plain stand-in for the RhinoCommon API (not McNeel's code): intersections, worked out on the
' curves' polyline samples and on triangle meshes (surfaces and Breps are tessellated first).

Namespace Rhino.Geometry.Intersect

    Public Enum IntersectionEventType
        Point = 1
        Overlap = 2
    End Enum

    Public Class IntersectionEvent
        Public Property PointA As Point3d
        Public Property PointB As Point3d
        Public Property ParameterA As Double
        Public Property ParameterB As Double
        ''' <summary>
        ''' IsPoint starts True and nothing in this stub sets it False, so IsOverlap is always false
        ''' and OverlapA/OverlapB stay unset. RhinoCommon reports curve overlaps as their own
        ''' events, with IsOverlap true and both overlap intervals filled.
        ''' </summary>
        Public Property IsPoint As Boolean = True
        Public ReadOnly Property IsOverlap As Boolean
            Get
                Return Not IsPoint
            End Get
        End Property
        Public Property OverlapA As Interval
        Public Property OverlapB As Interval
        ''' <summary>Surface parameters of PointB for curve-surface events.</summary>
        Public Sub SurfacePointParameter(ByRef u As Double, ByRef v As Double)
            u = _u : v = _v
        End Sub
        Friend _u, _v As Double
    End Class

    Public Class CurveIntersections
        Implements IEnumerable(Of IntersectionEvent)
        Private ReadOnly _ev As New List(Of IntersectionEvent)
        Friend Sub New()
        End Sub
        Friend Sub Add(e As IntersectionEvent)
            _ev.Add(e)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _ev.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As IntersectionEvent
            Get
                Return _ev(index)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of IntersectionEvent) Implements IEnumerable(Of IntersectionEvent).GetEnumerator
            Return _ev.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        ''' <summary>
        ''' The body is empty here, so nothing is released. In RhinoCommon, CurveIntersections is
        ''' IDisposable, and Dispose frees the native list of events behind it.
        ''' </summary>
        Public Sub Dispose()
        End Sub
    End Class

    Public NotInheritable Class Intersection

        ''' <summary>Closest parameters of two infinite lines; False when they are parallel.</summary>
        Public Shared Function LineLine(lineA As Line, lineB As Line, ByRef a As Double, ByRef b As Double) As Boolean
            Dim d1 = lineA.Direction, d2 = lineB.Direction, r = lineA.From - lineB.From
            Dim aa = d1 * d1, bb = d1 * d2, cc = d2 * d2, dd = d1 * r, ee = d2 * r
            Dim den = aa * cc - bb * bb
            If aa = 0 OrElse cc = 0 OrElse Math.Abs(den) <= 0.000000000001 * aa * cc Then Return False
            a = (bb * ee - cc * dd) / den
            b = (aa * ee - bb * dd) / den
            Return True
        End Function
        Public Shared Function LineLine(lineA As Line, lineB As Line, ByRef a As Double, ByRef b As Double, tolerance As Double, finiteSegments As Boolean) As Boolean
            If Not LineLine(lineA, lineB, a, b) Then Return False
            If finiteSegments Then
                a = Math.Max(0, Math.Min(1, a)) : b = Math.Max(0, Math.Min(1, b))
            End If
            Return tolerance <= 0 OrElse lineA.PointAt(a).DistanceTo(lineB.PointAt(b)) <= tolerance
        End Function
        Public Shared Function LinePlane(line As Line, plane As Plane, ByRef lineParameter As Double) As Boolean
            Dim d = line.Direction * plane.ZAxis
            If Math.Abs(d) < 1.0E-300 Then Return False
            lineParameter = -plane.DistanceTo(line.From) / d
            Return True
        End Function

        ''' <summary>Crossings of the curve samples with the plane, refined by bisection on the exact curve.</summary>
        Public Shared Function CurvePlane(curve As Curve, plane As Plane, tolerance As Double) As CurveIntersections
            If curve Is Nothing Then Return Nothing
            Dim res As New CurveIntersections()
            Dim s = curve.S
            Dim lastT = Double.NaN
            For i = 0 To s.Pts.Length - 2
                Dim d0 = plane.DistanceTo(s.Pts(i)), d1 = plane.DistanceTo(s.Pts(i + 1))
                If (d0 > 0 AndAlso d1 > 0) OrElse (d0 < 0 AndAlso d1 < 0) Then Continue For
                ' A sample segment that lies wholly in the plane is skipped, so a curve lying in
                ' the plane gives no event here. RhinoCommon's CurvePlane reports such a stretch
                ' as an overlap event.
                If d0 = 0 AndAlso d1 = 0 Then Continue For
                Dim t = GeoAlgo.Bisect(Function(x) plane.DistanceTo(curve.PointAt(x)), s.Ts(i), s.Ts(i + 1), d0)
                Dim p = curve.PointAt(t)
                If Not Double.IsNaN(lastT) AndAlso curve.PointAt(lastT).DistanceTo(p) <= Math.Max(tolerance, 0.000000001) Then Continue For
                If curve.IsClosed AndAlso res.Count > 0 AndAlso res(0).PointA.DistanceTo(p) <= Math.Max(tolerance, 0.000000001) Then Continue For
                lastT = t
                Dim s2, t2 As Double
                plane.ClosestParameter(p, s2, t2)
                res.Add(New IntersectionEvent With {.PointA = p, .PointB = plane.ClosestPoint(p), .ParameterA = t, ._u = s2, ._v = t2})
            Next
            Return res
        End Function

        ''' <summary>Points where the curves come within tolerance, refined on the exact curves.</summary>
        Public Shared Function CurveCurve(curveA As Curve, curveB As Curve, tolerance As Double, overlapTolerance As Double) As CurveIntersections
            If curveA Is Nothing OrElse curveB Is Nothing Then Return Nothing
            Dim res As New CurveIntersections()
            Dim tol = Math.Max(tolerance, 0.000000001)
            Dim pa = curveA.S.Pts, pb = curveB.S.Pts
            Dim hits As New List(Of Tuple(Of Double, Double, Double))
            For Each pr In GeoAlgo.CandidatePairs(pa, pb, tol)
                Dim i = pr.Item1, j = pr.Item2
                Dim s, t As Double
                Dim d = GeoAlgo.SegSeg(pa(i), pa(i + 1), pb(j), pb(j + 1), s, t)
                If d <= tol Then hits.Add(Tuple.Create(curveA.S.ParamOf(i, s), curveB.S.ParamOf(j, t), d))
            Next
            hits.Sort(Function(x, y) x.Item1.CompareTo(y.Item1))
            Dim kept As New List(Of Tuple(Of Double, Double))
            For Each h In hits
                Dim ta = h.Item1, tb = h.Item2
                For k = 1 To 8
                    Dim nb As Double, na As Double
                    curveB.ClosestPoint(curveA.PointAt(ta), nb)
                    curveA.ClosestPoint(curveB.PointAt(nb), na)
                    If curveA.PointAt(na).DistanceTo(curveB.PointAt(nb)) <= curveA.PointAt(ta).DistanceTo(curveB.PointAt(tb)) Then ta = na : tb = nb
                Next
                ' Newton steps to the closest points of the two tangent lines: the projections above crawl where the curves cross at a small angle.
                For k = 1 To 20
                    Dim xA = curveA.PointAt(ta), xB = curveB.PointAt(tb)
                    Dim hA = curveA.Domain.Length * 0.000001, hB = curveB.Domain.Length * 0.000001
                    Dim dA = (curveA.PointAt(ta + hA) - curveA.PointAt(ta - hA)) / (2 * hA), dB = (curveB.PointAt(tb + hB) - curveB.PointAt(tb - hB)) / (2 * hB)
                    Dim r = xA - xB, a = dA * dA, b = dA * dB, e = dB * dB, c = dA * r, f = dB * r, den = a * e - b * b
                    If den <= 0.000000000001 * a * e Then Exit For
                    Dim na = Math.Max(curveA.Domain.Min, Math.Min(curveA.Domain.Max, ta + (b * f - c * e) / den)), nb = Math.Max(curveB.Domain.Min, Math.Min(curveB.Domain.Max, tb + (a * f - b * c) / den))
                    If curveA.PointAt(na).DistanceTo(curveB.PointAt(nb)) >= xA.DistanceTo(xB) Then Exit For
                    ta = na : tb = nb
                Next
                Dim p = curveA.PointAt(ta)
                If kept.Any(Function(q) curveA.PointAt(q.Item1).DistanceTo(p) <= tol) Then Continue For
                kept.Add(Tuple.Create(ta, tb))
            Next
            For Each k In kept
                res.Add(New IntersectionEvent With {.PointA = curveA.PointAt(k.Item1), .PointB = curveB.PointAt(k.Item2), .ParameterA = k.Item1, .ParameterB = k.Item2})
            Next
            Return res
        End Function
        Public Shared Function CurveLine(curve As Curve, line As Line, tolerance As Double, overlapTolerance As Double) As CurveIntersections
            Return CurveCurve(curve, New LineCurve(line), tolerance, overlapTolerance)
        End Function

        ''' <summary>Crossings of the curve samples with the surface tessellation, refined by bisection on the exact curve and surface.</summary>
        Public Shared Function CurveSurface(curve As Curve, surface As Surface, tolerance As Double, overlapTolerance As Double) As CurveIntersections
            If curve Is Nothing OrElse surface Is Nothing Then Return Nothing
            Dim res As New CurveIntersections()
            Dim m = surface.Tessellation()
            Dim s = curve.S
            Dim tol = Math.Max(tolerance, 0.000000001)
            For i = 0 To s.Pts.Length - 2
                For Each h In m.Tree.SegmentHits(s.Pts(i), s.Pts(i + 1))
                    Dim t = RefineOnSurface(curve, surface, s.Ts(i), s.Ts(i + 1), s.ParamOf(i, h.Item1))
                    Dim p = curve.PointAt(t)
                    If res.Any(Function(e) e.PointA.DistanceTo(p) <= tol) Then Continue For
                    Dim u, v As Double
                    surface.ClosestPoint(p, u, v)
                    res.Add(New IntersectionEvent With {.PointA = p, .PointB = surface.PointAt(u, v), .ParameterA = t, ._u = u, ._v = v})
                Next
            Next
            Dim sorted = res.OrderBy(Function(e) e.ParameterA).ToList()
            Dim r2 As New CurveIntersections()
            For Each e In sorted
                r2.Add(e)
            Next
            Return r2
        End Function
        ''' <summary>Bisection on [a, b] of the curve's signed distance to the surface (along the normal at its closest point); t when it keeps its sign there.</summary>
        Private Shared Function RefineOnSurface(curve As Curve, surface As Surface, a As Double, b As Double, t As Double) As Double
            Dim f = Function(x As Double) As Double
                        Dim p = curve.PointAt(x), u, v As Double
                        surface.ClosestPoint(p, u, v)
                        Return (p - surface.PointAt(u, v)) * surface.NormalAt(u, v)
                    End Function
            Dim fa = f(a), fb = f(b)
            If (fa > 0 AndAlso fb > 0) OrElse (fa < 0 AndAlso fb < 0) Then Return t
            If fa = 0 OrElse fb = 0 Then Return If(fa = 0, a, b)
            Return GeoAlgo.Bisect(f, a, b, fa)
        End Function
        Public Shared Function CurveBrep(curve As Curve, brep As Brep, tolerance As Double, ByRef overlapCurves As Curve(), ByRef intersectionPoints As Point3d()) As Boolean
            ' overlapCurves always comes back empty in this stub, even when the curve lies on a
            ' face, and only points are collected. RhinoCommon fills overlapCurves with the parts
            ' of the curve that lie on the Brep.
            overlapCurves = New Curve() {}
            intersectionPoints = New Point3d() {}
            If curve Is Nothing OrElse brep Is Nothing Then Return False
            Dim pts As New List(Of Point3d)
            For Each f In brep.Faces
                For Each e In CurveSurface(curve, f, tolerance, tolerance)
                    If Not pts.Any(Function(q) q.DistanceTo(e.PointA) <= tolerance) Then pts.Add(e.PointA)
                Next
            Next
            intersectionPoints = pts.ToArray()
            Return True
        End Function

        ''' <summary>Points where the finite line crosses the mesh, in order along the line.</summary>
        Public Shared Function MeshLine(mesh As Mesh, line As Line, ByRef faceIds As Integer()) As Point3d()
            faceIds = New Integer() {}
            If mesh Is Nothing Then Return Nothing
            Dim hits = mesh.Tree.SegmentHits(line.From, line.To).OrderBy(Function(h) h.Item1).ToList()
            faceIds = hits.Select(Function(h) h.Item2).ToArray()
            Return hits.Select(Function(h) line.PointAt(h.Item1)).ToArray()
        End Function
        Public Shared Function MeshLine(mesh As Mesh, line As Line) As Point3d()
            Dim ids As Integer() = Nothing
            Return MeshLine(mesh, line, ids)
        End Function

        ''' <summary>Section polylines of a mesh by a plane.</summary>
        Public Shared Function MeshPlane(mesh As Mesh, plane As Plane) As Polyline()
            If mesh Is Nothing Then Return Nothing
            Dim segs As New List(Of Tuple(Of Point3d, Point3d))
            For Each tri In GeoAlgo.Triangles(mesh)
                Dim seg = GeoAlgo.TrianglePlane(tri.Item1, tri.Item2, tri.Item3, plane)
                If seg IsNot Nothing Then segs.Add(seg)
            Next
            Dim r = GeoAlgo.Chain(segs, Math.Max(0.000001, mesh.ComputeBoundingBox().Diagonal.Length * 0.000000001))
            Return If(r.Count = 0, Nothing, r.ToArray())
        End Function

        ''' <summary>Intersection polylines of two meshes (triangle-triangle segments, chained).</summary>
        Public Shared Function MeshMeshAccurate(meshA As Mesh, meshB As Mesh, tolerance As Double) As Polyline()
            If meshA Is Nothing OrElse meshB Is Nothing Then Return Nothing
            Dim segs As New List(Of Tuple(Of Point3d, Point3d))
            Dim trisB = GeoAlgo.Triangles(meshB).ToList()
            For Each ta In GeoAlgo.Triangles(meshA)
                Dim bb As New BoundingBox({ta.Item1, ta.Item2, ta.Item3})
                For Each fi In meshB.Tree.FacesNear(bb, tolerance)
                    For Each tb In GeoAlgo.FaceTriangles(meshB, fi)
                        Dim seg = GeoAlgo.TriTri(ta.Item1, ta.Item2, ta.Item3, tb.Item1, tb.Item2, tb.Item3)
                        If seg IsNot Nothing AndAlso seg.Item1.DistanceTo(seg.Item2) > 0 Then segs.Add(seg)
                    Next
                Next
            Next
            Dim r = GeoAlgo.Chain(segs, Math.Max(tolerance, 0.000001))
            Return If(r.Count = 0, Nothing, r.ToArray())
        End Function

        ''' <summary>Hits of the lines through each point (along direction) with the Breps.</summary>
        Public Shared Function ProjectPointsToBreps(breps As IEnumerable(Of Brep), points As IEnumerable(Of Point3d), direction As Vector3d, tolerance As Double) As Point3d()
            If breps Is Nothing OrElse points Is Nothing Then Return Nothing
            Dim res As New List(Of Point3d)
            Dim d = direction
            If Not d.Unitize() Then Return Nothing
            For Each b In breps
                If b Is Nothing Then Continue For
                Dim m = b.GetMesh()
                Dim big = m.ComputeBoundingBox().Diagonal.Length * 2 + 1
                For Each p In points
                    For Each h In m.Tree.SegmentHits(p - big * d, p + big * d)
                        Dim q = (p - big * d) + h.Item1 * (2 * big) * d
                        If Not res.Any(Function(x) x.DistanceTo(q) <= tolerance) Then res.Add(q)
                    Next
                Next
            Next
            Return res.ToArray()
        End Function
    End Class

End Namespace

Namespace Rhino.Geometry

    ''' <summary>Bounding-box tree over a mesh's triangles for closest points and segment hits.</summary>
    Friend NotInheritable Class MeshTree
        Private ReadOnly _m As Mesh
        Private ReadOnly _tris As New List(Of Tuple(Of Point3d, Point3d, Point3d, Integer))
        Private ReadOnly _root As Node

        Private Class Node
            Friend Box As BoundingBox
            Friend Left, Right As Node
            Friend Items As List(Of Integer)
        End Class

        Friend Sub New(m As Mesh)
            _m = m
            For fi = 0 To m._f.Count - 1
                For Each t In GeoAlgo.FaceTriangles(m, fi)
                    _tris.Add(Tuple.Create(t.Item1, t.Item2, t.Item3, fi))
                Next
            Next
            If _tris.Count > 0 Then _root = Build(Enumerable.Range(0, _tris.Count).ToList())
        End Sub
        Private Function TriBox(i As Integer) As BoundingBox
            Return New BoundingBox({_tris(i).Item1, _tris(i).Item2, _tris(i).Item3})
        End Function
        Private Function Build(items As List(Of Integer)) As Node
            Dim n As New Node()
            n.Box = BoundingBox.Empty
            For Each i In items
                n.Box.Union(TriBox(i))
            Next
            If items.Count <= 8 Then n.Items = items : Return n
            Dim d = n.Box.Diagonal
            Dim axis = If(d.X >= d.Y AndAlso d.X >= d.Z, 0, If(d.Y >= d.Z, 1, 2))
            Dim key = Function(i As Integer)
                          Dim c = TriBox(i).Center
                          Return If(axis = 0, c.X, If(axis = 1, c.Y, c.Z))
                      End Function
            Dim sorted = items.OrderBy(key).ToList()
            Dim h = sorted.Count \ 2
            n.Left = Build(sorted.Take(h).ToList()) : n.Right = Build(sorted.Skip(h).ToList())
            Return n
        End Function
        Private Shared Function BoxDist(b As BoundingBox, p As Point3d) As Double
            Return b.ClosestPoint(p).DistanceTo(p)
        End Function
        ''' <summary>Face index of the closest point (or -1 beyond maxDist).</summary>
        Friend Function Closest(p As Point3d, maxDist As Double, ByRef pt As Point3d, ByRef normal As Vector3d) As Integer
            If _root Is Nothing Then Return -1
            Dim best = maxDist, bi = -1
            Dim stack As New Stack(Of Node)
            stack.Push(_root)
            While stack.Count > 0
                Dim n = stack.Pop()
                If BoxDist(n.Box, p) > best Then Continue While
                If n.Items IsNot Nothing Then
                    For Each i In n.Items
                        Dim q = GeoAlgo.ClosestOnTriangle(p, _tris(i).Item1, _tris(i).Item2, _tris(i).Item3)
                        Dim d = q.DistanceTo(p)
                        If d <= best Then best = d : bi = i : pt = q
                    Next
                Else
                    Dim a = n.Left, b = n.Right
                    If BoxDist(a.Box, p) < BoxDist(b.Box, p) Then
                        stack.Push(b) : stack.Push(a)
                    Else
                        stack.Push(a) : stack.Push(b)
                    End If
                End If
            End While
            If bi < 0 Then Return -1
            Dim t = _tris(bi)
            normal = Vector3d.CrossProduct(t.Item2 - t.Item1, t.Item3 - t.Item1)
            normal.Unitize()
            Return t.Item4
        End Function
        ''' <summary>(segment parameter 0..1, face index) for each triangle the segment crosses.</summary>
        Friend Function SegmentHits(a As Point3d, b As Point3d) As List(Of Tuple(Of Double, Integer))
            Dim res As New List(Of Tuple(Of Double, Integer))
            If _root Is Nothing Then Return res
            Dim sb As New BoundingBox({a, b})
            Dim stack As New Stack(Of Node)
            stack.Push(_root)
            While stack.Count > 0
                Dim n = stack.Pop()
                If Not n.Box.Intersects(sb, 0.000000001) Then Continue While
                If n.Items IsNot Nothing Then
                    For Each i In n.Items
                        Dim t As Double
                        If GeoAlgo.SegTri(a, b, _tris(i).Item1, _tris(i).Item2, _tris(i).Item3, t) Then
                            If Not res.Any(Function(r) Math.Abs(r.Item1 - t) < 0.000000001) Then res.Add(Tuple.Create(t, _tris(i).Item4))
                        End If
                    Next
                Else
                    stack.Push(n.Left) : stack.Push(n.Right)
                End If
            End While
            Return res
        End Function
        Friend Function FacesNear(box As BoundingBox, tol As Double) As IEnumerable(Of Integer)
            Dim res As New HashSet(Of Integer)
            If _root Is Nothing Then Return res
            Dim stack As New Stack(Of Node)
            stack.Push(_root)
            While stack.Count > 0
                Dim n = stack.Pop()
                If Not n.Box.Intersects(box, tol) Then Continue While
                If n.Items IsNot Nothing Then
                    For Each i In n.Items
                        If TriBox(i).Intersects(box, tol) Then res.Add(_tris(i).Item4)
                    Next
                Else
                    stack.Push(n.Left) : stack.Push(n.Right)
                End If
            End While
            Return res
        End Function
    End Class

    Friend NotInheritable Class GeoAlgo
        ''' <summary>Sixty halvings of [a, b], each keeping the half where f changes sign (fa = f(a)); the middle of what is left.</summary>
        Friend Shared Function Bisect(f As Func(Of Double, Double), a As Double, b As Double, fa As Double) As Double
            For k = 1 To 60
                Dim m = 0.5 * (a + b), fm = f(m)
                If (fa <= 0 AndAlso fm <= 0) OrElse (fa >= 0 AndAlso fm >= 0) Then a = m : fa = fm Else b = m
            Next
            Return 0.5 * (a + b)
        End Function
        ''' <summary>Golden-section search of [a, b] for the least f in sixty steps; the middle of what is left.</summary>
        Friend Shared Function GoldenMin(f As Func(Of Double, Double), a As Double, b As Double) As Double
            Dim g = (Math.Sqrt(5) - 1) / 2
            Dim c = b - g * (b - a), d = a + g * (b - a), fc = f(c), fd = f(d)
            For k = 1 To 60
                If fc < fd Then
                    b = d : d = c : fd = fc : c = b - g * (b - a) : fc = f(c)
                Else
                    a = c : c = d : fc = fd : d = a + g * (b - a) : fd = f(d)
                End If
            Next
            Return 0.5 * (a + b)
        End Function
        ''' <summary>Affine and no longer along any axis: rotations, translations, projections.</summary>
        Friend Shared Function NoStretch(x As Transform) As Boolean
            If x(3, 0) <> 0 OrElse x(3, 1) <> 0 OrElse x(3, 2) <> 0 OrElse x(3, 3) <> 1 Then Return False
            Return Enumerable.Range(0, 3).All(Function(j) New Vector3d(x(0, j), x(1, j), x(2, j)).Length <= 1.000000001)
        End Function
        Friend Shared Function Coord(p As Point3d, axis As Integer) As Double
            Return If(axis = 0, p.X, If(axis = 1, p.Y, p.Z))
        End Function
        Friend Shared Function Unit(v As Vector3d) As Vector3d
            v.Unitize()
            Return v
        End Function
        Friend Shared Function SignedArea(p() As Point2d) As Double
            Dim a = 0.0
            For i = 0 To p.Length - 1
                Dim j = (i + 1) Mod p.Length
                a += p(i).X * p(j).Y - p(j).X * p(i).Y
            Next
            Return a / 2
        End Function
        Friend Shared Function MeshOf(g As GeometryBase) As Mesh
            If TypeOf g Is Mesh Then Return CType(g, Mesh)
            If TypeOf g Is Brep Then Return CType(g, Brep).GetMesh()
            If TypeOf g Is Surface Then Return CType(g, Surface).Tessellation()
            Return Nothing
        End Function
        Friend Shared Function FaceTriangles(m As Mesh, fi As Integer) As IEnumerable(Of Tuple(Of Point3d, Point3d, Point3d))
            Dim f = m._f(fi)
            Dim r As New List(Of Tuple(Of Point3d, Point3d, Point3d)) From {Tuple.Create(m._v(f.A), m._v(f.B), m._v(f.C))}
            If f.IsQuad Then r.Add(Tuple.Create(m._v(f.A), m._v(f.C), m._v(f.D)))
            Return r
        End Function
        Friend Shared Iterator Function Triangles(m As Mesh) As IEnumerable(Of Tuple(Of Point3d, Point3d, Point3d))
            For fi = 0 To m._f.Count - 1
                For Each t In FaceTriangles(m, fi)
                    Yield t
                Next
            Next
        End Function
        ''' <summary>Closest point on a triangle (region tests on the barycentric coordinates).</summary>
        Friend Shared Function ClosestOnTriangle(p As Point3d, a As Point3d, b As Point3d, c As Point3d) As Point3d
            Dim ab = b - a, ac = c - a, ap = p - a
            Dim d1 = ab * ap, d2 = ac * ap
            If d1 <= 0 AndAlso d2 <= 0 Then Return a
            Dim bp = p - b
            Dim d3 = ab * bp, d4 = ac * bp
            If d3 >= 0 AndAlso d4 <= d3 Then Return b
            Dim vc = d1 * d4 - d3 * d2
            If vc <= 0 AndAlso d1 >= 0 AndAlso d3 <= 0 Then Return a + (d1 / (d1 - d3)) * ab
            Dim cp = p - c
            Dim d5 = ab * cp, d6 = ac * cp
            If d6 >= 0 AndAlso d5 <= d6 Then Return c
            Dim vb = d5 * d2 - d1 * d6
            If vb <= 0 AndAlso d2 >= 0 AndAlso d6 <= 0 Then Return a + (d2 / (d2 - d6)) * ac
            Dim va = d3 * d6 - d5 * d4
            If va <= 0 AndAlso (d4 - d3) >= 0 AndAlso (d5 - d6) >= 0 Then Return b + ((d4 - d3) / ((d4 - d3) + (d5 - d6))) * (c - b)
            Dim den = 1 / (va + vb + vc)
            Return a + (vb * den) * ab + (vc * den) * ac
        End Function
        ''' <summary>Segment a-b against a triangle; t is the parameter along the segment.</summary>
        Friend Shared Function SegTri(a As Point3d, b As Point3d, v0 As Point3d, v1 As Point3d, v2 As Point3d, ByRef t As Double) As Boolean
            Dim d = b - a, e1 = v1 - v0, e2 = v2 - v0
            Dim h = Vector3d.CrossProduct(d, e2)
            Dim det = e1 * h
            Dim scale = Math.Max(1.0E-300, d.Length * e1.Length * e2.Length)
            If Math.Abs(det) <= 0.000000000001 * scale Then Return False
            Dim f = 1 / det, s = a - v0
            Dim u = f * (s * h)
            If u < -0.000000001 OrElse u > 1.000000001 Then Return False
            Dim q = Vector3d.CrossProduct(s, e1)
            Dim v = f * (d * q)
            If v < -0.000000001 OrElse u + v > 1.000000001 Then Return False
            t = f * (e2 * q)
            Return t >= -0.000000001 AndAlso t <= 1.000000001
        End Function
        ''' <summary>Distance between segments p1-q1 and p2-q2 with the closest parameters.</summary>
        Friend Shared Function SegSeg(p1 As Point3d, q1 As Point3d, p2 As Point3d, q2 As Point3d, ByRef s As Double, ByRef t As Double) As Double
            Dim d1 = q1 - p1, d2 = q2 - p2, r = p1 - p2
            Dim a = d1 * d1, e = d2 * d2, f = d2 * r
            If a <= 1.0E-300 AndAlso e <= 1.0E-300 Then
                s = 0 : t = 0
            ElseIf a <= 1.0E-300 Then
                s = 0 : t = Math.Max(0, Math.Min(1, f / e))
            Else
                Dim c = d1 * r
                If e <= 1.0E-300 Then
                    t = 0 : s = Math.Max(0, Math.Min(1, -c / a))
                Else
                    Dim b = d1 * d2, den = a * e - b * b
                    s = If(den > 0, Math.Max(0, Math.Min(1, (b * f - c * e) / den)), 0)
                    t = (b * s + f) / e
                    If t < 0 Then
                        t = 0 : s = Math.Max(0, Math.Min(1, -c / a))
                    ElseIf t > 1 Then
                        t = 1 : s = Math.Max(0, Math.Min(1, (b - c) / a))
                    End If
                End If
            End If
            Return (p1 + s * d1).DistanceTo(p2 + t * d2)
        End Function
        ''' <summary>Segment index pairs whose chunk boxes come within tol.</summary>
        Friend Shared Iterator Function CandidatePairs(pa() As Point3d, pb() As Point3d, tol As Double) As IEnumerable(Of Tuple(Of Integer, Integer))
            Const C As Integer = 16
            Dim boxes = Function(p() As Point3d)
                            Dim l As New List(Of BoundingBox)
                            For i = 0 To p.Length - 2 Step C
                                l.Add(New BoundingBox(p.Skip(i).Take(C + 1)))
                            Next
                            Return l
                        End Function
            Dim ba = boxes(pa), bb = boxes(pb)
            For i = 0 To ba.Count - 1
                For j = 0 To bb.Count - 1
                    If Not ba(i).Intersects(bb(j), tol) Then Continue For
                    For si = i * C To Math.Min(pa.Length - 2, i * C + C - 1)
                        For sj = j * C To Math.Min(pb.Length - 2, j * C + C - 1)
                            Yield Tuple.Create(si, sj)
                        Next
                    Next
                Next
            Next
        End Function
        Friend Shared Function ClosestSegments(pa() As Point3d, pb() As Point3d, ByRef ia As Integer, ByRef fa As Double, ByRef ib As Integer, ByRef fb As Double) As Double
            Dim best = Double.MaxValue
            If pa.Length < 2 OrElse pb.Length < 2 Then Return best
            For i = 0 To pa.Length - 2
                For j = 0 To pb.Length - 2
                    Dim s, t As Double
                    Dim d = SegSeg(pa(i), pa(i + 1), pb(j), pb(j + 1), s, t)
                    If d < best Then best = d : ia = i : fa = s : ib = j : fb = t
                Next
            Next
            Return best
        End Function
        Friend Shared Function CurveMeshClosest(c As Curve, m As Mesh, ByRef pc As Point3d, ByRef pm As Point3d) As Boolean
            Dim best = Double.MaxValue
            For Each p In c.S.Pts
                Dim q As Point3d, n As Vector3d
                If m.Tree.Closest(p, best, q, n) >= 0 Then best = p.DistanceTo(q) : pc = p : pm = q
            Next
            Return best < Double.MaxValue
        End Function
        ''' <summary>Nearest hit of the line through p along +/-dir with the mesh.</summary>
        Friend Shared Function RayMeshNearest(m As Mesh, p As Point3d, dir As Vector3d, ByRef hit As Point3d) As Boolean
            Dim d = dir
            If Not d.Unitize() Then Return False
            Dim big = m.ComputeBoundingBox().Diagonal.Length + p.DistanceTo(m.ComputeBoundingBox().Center) + 1
            Dim a = p - big * d, b = p + big * d
            Dim hits = m.Tree.SegmentHits(a, b)
            If hits.Count = 0 Then Return False
            Dim best = hits.OrderBy(Function(h) Math.Abs(h.Item1 - 0.5)).First()
            hit = a + best.Item1 * (b - a)
            Return True
        End Function
        ''' <summary>A hit of a ray moved sideways by the tolerance, for points on the mesh's edge.</summary>
        Friend Shared Function RayMeshNear(m As Mesh, p As Point3d, dir As Vector3d, tol As Double, ByRef hit As Point3d) As Boolean
            Dim e1 As Vector3d
            If tol <= 0 OrElse Not e1.PerpendicularTo(dir) OrElse Not e1.Unitize() Then Return False
            Dim e2 = Unit(Vector3d.CrossProduct(dir, e1))
            For k = 0 To 7
                If RayMeshNearest(m, p + tol * (Math.Cos(k * Math.PI / 4) * e1 + Math.Sin(k * Math.PI / 4) * e2), dir, hit) Then Return True
            Next
            Return False
        End Function
        Friend Shared Function TrianglePlane(a As Point3d, b As Point3d, c As Point3d, pl As Plane) As Tuple(Of Point3d, Point3d)
            Dim pts() As Point3d = {a, b, c}
            Dim d() As Double = {pl.DistanceTo(a), pl.DistanceTo(b), pl.DistanceTo(c)}
            Dim res As New List(Of Point3d)
            For i = 0 To 2
                Dim j = (i + 1) Mod 3
                Dim si = d(i) >= 0, sj = d(j) >= 0
                If si <> sj Then res.Add(pts(i) + (d(i) / (d(i) - d(j))) * (pts(j) - pts(i)))
            Next
            If res.Count <> 2 Then Return Nothing
            Return Tuple.Create(res(0), res(1))
        End Function
        ''' <summary>Intersection segment of two triangles (the overlap of each triangle's cut by the other's plane).</summary>
        Friend Shared Function TriTri(a0 As Point3d, a1 As Point3d, a2 As Point3d, b0 As Point3d, b1 As Point3d, b2 As Point3d) As Tuple(Of Point3d, Point3d)
            Dim na = Vector3d.CrossProduct(a1 - a0, a2 - a0), nb = Vector3d.CrossProduct(b1 - b0, b2 - b0)
            If Not na.Unitize() OrElse Not nb.Unitize() Then Return Nothing
            Dim dir = Vector3d.CrossProduct(na, nb)
            If dir.Length < 0.000000001 Then Return Nothing
            Dim sa = TrianglePlane(a0, a1, a2, New Plane(b0, nb))
            Dim sb = TrianglePlane(b0, b1, b2, New Plane(a0, na))
            If sa Is Nothing OrElse sb Is Nothing Then Return Nothing
            Dim o = sa.Item1
            Dim ta0 = 0.0, ta1 = (sa.Item2 - o) * dir, tb0 = (sb.Item1 - o) * dir, tb1 = (sb.Item2 - o) * dir
            Dim lo = Math.Max(Math.Min(ta0, ta1), Math.Min(tb0, tb1)), hi = Math.Min(Math.Max(ta0, ta1), Math.Max(tb0, tb1))
            If hi <= lo Then Return Nothing
            Dim l2 = dir * dir
            Return Tuple.Create(o + (lo / l2) * dir, o + (hi / l2) * dir)
        End Function
        ''' <summary>Chains segments sharing end points (within tol) into polylines.</summary>
        Friend Shared Function Chain(segs As List(Of Tuple(Of Point3d, Point3d)), tol As Double) As List(Of Polyline)
            Dim key = Function(p As Point3d) String.Format("{0}|{1}|{2}", Math.Round(p.X / tol), Math.Round(p.Y / tol), Math.Round(p.Z / tol))
            Dim ends As New Dictionary(Of String, List(Of Integer))
            For i = 0 To segs.Count - 1
                For Each p In {segs(i).Item1, segs(i).Item2}
                    Dim k = key(p)
                    If Not ends.ContainsKey(k) Then ends(k) = New List(Of Integer)
                    ends(k).Add(i)
                Next
            Next
            Dim used(segs.Count - 1) As Boolean
            Dim res As New List(Of Polyline)
            Dim nextSeg = Function(p As Point3d) As Integer
                              Dim l As List(Of Integer) = Nothing
                              If ends.TryGetValue(key(p), l) Then
                                  For Each i In l
                                      If Not used(i) Then Return i
                                  Next
                              End If
                              Return -1
                          End Function
            For i = 0 To segs.Count - 1
                If used(i) Then Continue For
                used(i) = True
                Dim pts As New LinkedList(Of Point3d)
                pts.AddLast(segs(i).Item1) : pts.AddLast(segs(i).Item2)
                For dirn = 0 To 1
                    Do
                        Dim tip = If(dirn = 0, pts.Last.Value, pts.First.Value)
                        Dim j = nextSeg(tip)
                        If j < 0 Then Exit Do
                        used(j) = True
                        Dim other = If(key(segs(j).Item1) = key(tip), segs(j).Item2, segs(j).Item1)
                        If dirn = 0 Then pts.AddLast(other) Else pts.AddFirst(other)
                    Loop
                Next
                Dim pl As New Polyline(pts)
                pl.RemoveNearlyEqualSubsequentPoints(tol * 0.01)
                If pl.Count > 2 AndAlso pl(0).DistanceTo(pl(pl.Count - 1)) <= tol Then pl(pl.Count - 1) = pl(0)
                If pl.Count >= 2 Then res.Add(pl)
            Next
            Return res
        End Function
        ''' <summary>Planar offset of a polyline: each edge moved along (tangent x normal), corners mitred,
        ''' edges that turn back removed. Nothing when a closed loop collapses.</summary>
        Friend Shared Function OffsetPolyline(pts3 As IList(Of Point3d), closed As Boolean, pl As Plane, dist As Double) As List(Of Point3d)
            Dim p As New List(Of Point2d)
            For Each q In pts3
                Dim s, t As Double
                pl.ClosestParameter(q, s, t)
                If p.Count = 0 OrElse p.Last().DistanceTo(New Point2d(s, t)) > 0.000000001 Then p.Add(New Point2d(s, t))
            Next
            If closed AndAlso p.Count > 1 AndAlso p(0).DistanceTo(p.Last()) < 0.000000001 Then p.RemoveAt(p.Count - 1)
            If p.Count < 2 Then Return Nothing
            Dim segs As New List(Of Tuple(Of Point2d, Point2d, Point2d, Point2d))   ' offset a, b, original a, b
            Dim n = If(closed, p.Count, p.Count - 1)
            For i = 0 To n - 1
                Dim a = p(i), b = p((i + 1) Mod p.Count)
                Dim dx = b.X - a.X, dy = b.Y - a.Y, l = Math.Sqrt(dx * dx + dy * dy)
                Dim ox = dy / l * dist, oy = -dx / l * dist
                segs.Add(Tuple.Create(New Point2d(a.X + ox, a.Y + oy), New Point2d(b.X + ox, b.Y + oy), a, b))
            Next
            Dim res As List(Of Point2d) = Nothing
            For pass = 1 To 50
                res = New List(Of Point2d)
                Dim m = segs.Count
                For i = 0 To m - 1
                    If Not closed AndAlso i = 0 Then res.Add(segs(0).Item1) : Continue For
                    Dim s0 = segs((i - 1 + m) Mod m), s1 = segs(i)
                    res.Add(LineX(s0.Item1, s0.Item2, s1.Item1, s1.Item2))
                Next
                If Not closed Then res.Add(segs(m - 1).Item2)
                ' drop edges whose offset runs against the original direction
                Dim keep As New List(Of Tuple(Of Point2d, Point2d, Point2d, Point2d))
                For i = 0 To m - 1
                    Dim a = res(i), b = If(closed, res((i + 1) Mod m), res(i + 1))
                    Dim o = segs(i)
                    Dim dot = (b.X - a.X) * (o.Item4.X - o.Item3.X) + (b.Y - a.Y) * (o.Item4.Y - o.Item3.Y)
                    If dot > 0 Then keep.Add(o)
                Next
                If keep.Count = m Then Exit For
                If keep.Count < If(closed, 3, 1) Then Return Nothing
                segs = keep
            Next
            If closed Then
                Dim a0 = SignedArea(p.ToArray()), a1 = SignedArea(res.ToArray())
                If Math.Sign(a0) <> Math.Sign(a1) Then Return Nothing
                res.Add(res(0))
            End If
            Return res.Select(Function(q) pl.PointAt(q.X, q.Y)).ToList()
        End Function
        Private Shared Function LineX(a As Point2d, b As Point2d, c As Point2d, d As Point2d) As Point2d
            Dim r1x = b.X - a.X, r1y = b.Y - a.Y, r2x = d.X - c.X, r2y = d.Y - c.Y
            Dim den = r1x * r2y - r1y * r2x
            If Math.Abs(den) < 0.000000000001 * (Math.Abs(r1x) + Math.Abs(r1y)) * (Math.Abs(r2x) + Math.Abs(r2y)) Then Return New Point2d(0.5 * (b.X + c.X), 0.5 * (b.Y + c.Y))
            Dim t = ((c.X - a.X) * r2y - (c.Y - a.Y) * r2x) / den
            Return New Point2d(a.X + t * r1x, a.Y + t * r1y)
        End Function
    End Class

End Namespace
