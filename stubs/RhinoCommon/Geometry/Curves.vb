' Plain stand-in for the RhinoCommon API (not McNeel's code): curves. Line, polyline and NURBS
' curves evaluate exactly; lengths, closest points, divisions, intersections and offsets work on a
' dense polyline sample of the curve (a CAD kernel would solve them exactly).

Namespace Rhino.Geometry

    Public Enum CurveOrientation
        Undefined = 0
        Clockwise = -1
        CounterClockwise = 1
    End Enum

    Public Enum CurveEnd
        None = 0
        Start = 1
        [End] = 2
        Both = 3
    End Enum

    Public Enum CurveExtensionStyle
        Line = 0
        Arc = 1
        Smooth = 2
    End Enum

    <Flags>
    Public Enum CurveSimplifyOptions
        None = 0
        SplitAtFullyMultipleKnots = 1
        RebuildLines = 2
        RebuildArcs = 4
        RebuildRationals = 8
        AdjustG1 = 16
        Merge = 32
        All = 63
    End Enum

    Public Enum CurveOffsetCornerStyle
        None = 0
        Sharp = 1
        Round = 2
        Smooth = 3
        Chamfer = 4
    End Enum

    ''' <summary>Dense polyline sample of a curve with the curve parameter of each vertex.</summary>
    Friend NotInheritable Class CurveSampling
        Friend Pts() As Point3d
        Friend Ts() As Double
        Friend Cum() As Double

        Friend Sub New(pts As List(Of Point3d), ts As List(Of Double))
            Me.Pts = pts.ToArray() : Me.Ts = ts.ToArray()
            ReDim Cum(Me.Pts.Length - 1)
            For i = 1 To Me.Pts.Length - 1
                Cum(i) = Cum(i - 1) + Me.Pts(i - 1).DistanceTo(Me.Pts(i))
            Next
        End Sub
        Friend ReadOnly Property Length As Double
            Get
                Return If(Cum.Length = 0, 0, Cum(Cum.Length - 1))
            End Get
        End Property
        Friend Function Segment(t As Double) As Integer
            Dim lo = 0, hi = Ts.Length - 1
            If hi < 1 Then Return 0
            If t <= Ts(0) Then Return 0
            If t >= Ts(hi) Then Return hi - 1
            While hi - lo > 1
                Dim m = (lo + hi) \ 2
                If Ts(m) <= t Then lo = m Else hi = m
            End While
            Return lo
        End Function
        Friend Function LengthAt(t As Double) As Double
            If Pts.Length < 2 Then Return 0
            Dim i = Segment(t)
            Dim dt = Ts(i + 1) - Ts(i)
            Dim f = If(dt = 0, 0, Math.Max(0, Math.Min(1, (t - Ts(i)) / dt)))
            Return Cum(i) + f * (Cum(i + 1) - Cum(i))
        End Function
        Friend Function ParamAt(s As Double) As Double
            If Pts.Length < 2 Then Return Ts(0)
            If s <= 0 Then Return Ts(0)
            If s >= Length Then Return Ts(Ts.Length - 1)
            Dim lo = 0, hi = Cum.Length - 1
            While hi - lo > 1
                Dim m = (lo + hi) \ 2
                If Cum(m) <= s Then lo = m Else hi = m
            End While
            Dim dl = Cum(hi) - Cum(lo)
            Dim f = If(dl = 0, 0, (s - Cum(lo)) / dl)
            Return Ts(lo) + f * (Ts(hi) - Ts(lo))
        End Function
        Friend Function Closest(p As Point3d, ByRef seg As Integer, ByRef frac As Double) As Double
            Dim best = Double.MaxValue
            If Pts.Length = 1 Then seg = 0 : frac = 0 : Return Pts(0).DistanceTo(p)
            For i = 0 To Pts.Length - 2
                Dim ln As New Line(Pts(i), Pts(i + 1))
                Dim f = Math.Max(0, Math.Min(1, ln.ClosestParameter(p)))
                Dim d = ln.PointAt(f).DistanceToSquared(p)
                If d < best Then best = d : seg = i : frac = f
            Next
            Return Math.Sqrt(best)
        End Function
        Friend Function ParamOf(seg As Integer, frac As Double) As Double
            Return Ts(seg) + frac * (Ts(seg + 1) - Ts(seg))
        End Function
        Friend Function ToPlane(pl As Plane) As Point2d()
            Return Pts.Select(Function(q)
                                  Dim s, t As Double
                                  pl.ClosestParameter(q, s, t)
                                  Return New Point2d(s, t)
                              End Function).ToArray()
        End Function
    End Class

    Public MustInherit Class Curve
        Inherits GeometryBase

        Private _sampling As CurveSampling

        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.Curve
            End Get
        End Property
        Public MustOverride ReadOnly Property Domain As Interval
        Public MustOverride Function PointAt(t As Double) As Point3d
        ''' <summary>Fills a dense polyline sample with increasing parameters.</summary>
        Friend MustOverride Sub Sample(pts As List(Of Point3d), ts As List(Of Double))
        Protected MustOverride Function ReverseCore() As Boolean
        Protected MustOverride Function TransformCore(xform As Transform) As Boolean

        Friend ReadOnly Property S As CurveSampling
            Get
                If _sampling Is Nothing Then
                    Dim p As New List(Of Point3d), t As New List(Of Double)
                    Sample(p, t)
                    _sampling = New CurveSampling(p, t)
                End If
                Return _sampling
            End Get
        End Property
        Protected Sub Changed()
            _sampling = Nothing
        End Sub

        Public Overrides Function Transform(xform As Transform) As Boolean
            Dim old = _sampling
            Changed()
            If Not TransformCore(xform) Then Return False
            ' a motion or projection moves the sample with the curve (no stretch, so it stays dense)
            If old IsNot Nothing AndAlso GeoAlgo.NoStretch(xform) Then _sampling = New CurveSampling(old.Pts.Select(Function(p) xform * p).ToList(), old.Ts.ToList())
            Return True
        End Function
        Public Function Reverse() As Boolean
            Changed()
            Return ReverseCore()
        End Function
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                Dim d = Domain
                Return d.IsValid AndAlso d.T0 < d.T1 AndAlso S.Pts.All(Function(p) p.IsValid)
            End Get
        End Property
        ''' <summary>Box of the samples, each extreme moved to the vertex of a parabola through its neighbours on the exact curve.</summary>
        Friend Overrides Function ComputeBoundingBox() As BoundingBox
            Dim p = S.Pts, n = p.Length
            Dim b As New BoundingBox(p)
            If n < 3 OrElse TypeOf Me Is LineCurve OrElse TypeOf Me Is PolylineCurve Then Return b
            Dim closed = p(0).DistanceTo(p(n - 1)) <= 0.000000001 * Math.Max(1.0, b.Diagonal.Length), len = Domain.Length
            Dim ext(5) As Integer   ' index of min X, max X, min Y, max Y, min Z, max Z
            For i = 1 To n - 1
                If p(i).X < p(ext(0)).X Then ext(0) = i
                If p(i).X > p(ext(1)).X Then ext(1) = i
                If p(i).Y < p(ext(2)).Y Then ext(2) = i
                If p(i).Y > p(ext(3)).Y Then ext(3) = i
                If p(i).Z < p(ext(4)).Z Then ext(4) = i
                If p(i).Z > p(ext(5)).Z Then ext(5) = i
            Next
            For e = 0 To 5
                Dim i = ext(e), i0 = i - 1, i2 = i + 1, x0, x2 As Double
                If i = 0 OrElse i = n - 1 Then
                    If Not closed Then Continue For
                    i = 0 : i0 = n - 2 : i2 = 1 : x0 = S.Ts(n - 2) - len : x2 = S.Ts(1)
                Else
                    x0 = S.Ts(i0) : x2 = S.Ts(i2)
                End If
                Dim c = e \ 2
                Dim x1 = S.Ts(i), y0 = GeoAlgo.Coord(p(i0), c), y1 = GeoAlgo.Coord(p(i), c), y2 = GeoAlgo.Coord(p(i2), c)
                Dim den = (x1 - x0) * (y1 - y2) - (x1 - x2) * (y1 - y0)
                If den = 0 Then Continue For
                Dim t = Math.Max(x0, Math.Min(x2, x1 - 0.5 * ((x1 - x0) ^ 2 * (y1 - y2) - (x1 - x2) ^ 2 * (y1 - y0)) / den))
                b.Union(PointAt(If(t < Domain.T0, t + len, t)))
            Next
            Return b
        End Function

        Public Function DuplicateCurve() As Curve
            Return CType(Duplicate(), Curve)
        End Function
        Public ReadOnly Property PointAtStart As Point3d
            Get
                Return PointAt(Domain.T0)
            End Get
        End Property
        Public ReadOnly Property PointAtEnd As Point3d
            Get
                Return PointAt(Domain.T1)
            End Get
        End Property
        Public Overridable ReadOnly Property IsClosed As Boolean
            Get
                Dim a = PointAtStart, b = PointAtEnd
                Return S.Pts.Length > 2 AndAlso a.DistanceTo(b) <= 0.000000001 * Math.Max(1.0, GetBoundingBox(False).Diagonal.Length)
            End Get
        End Property
        Public Overridable Function TangentAt(t As Double) As Vector3d
            Dim d = Domain
            Dim h = (d.T1 - d.T0) * 0.000001
            Dim a = Math.Max(d.T0, t - h), b = Math.Min(d.T1, t + h)
            Dim v = PointAt(b) - PointAt(a)
            v.Unitize()
            Return v
        End Function
        Public ReadOnly Property TangentAtStart As Vector3d
            Get
                Return TangentAt(Domain.T0)
            End Get
        End Property
        Public ReadOnly Property TangentAtEnd As Vector3d
            Get
                Return TangentAt(Domain.T1)
            End Get
        End Property

#Region "Length"
        Public Function GetLength() As Double
            Return S.Length
        End Function
        Public Function GetLength(subdomain As Interval) As Double
            Return Math.Abs(S.LengthAt(subdomain.T1) - S.LengthAt(subdomain.T0))
        End Function
        Public Function LengthParameter(segmentLength As Double, ByRef t As Double) As Boolean
            Dim l = S.Length
            If segmentLength < -0.00000001 OrElse segmentLength > l + 0.00000001 Then Return False
            t = S.ParamAt(segmentLength)
            Return True
        End Function
        Public Function NormalizedLengthParameter(s As Double, ByRef t As Double) As Boolean
            Return LengthParameter(s * GetLength(), t)
        End Function
        Public Function PointAtLength(length As Double) As Point3d
            Return PointAt(S.ParamAt(length))
        End Function
        Public Function PointAtNormalizedLength(length As Double) As Point3d
            Return PointAt(S.ParamAt(length * S.Length))
        End Function
        Public Function DivideByCount(segmentCount As Integer, includeEnds As Boolean) As Double()
            Dim pts As Point3d() = Nothing
            Return DivideByCount(segmentCount, includeEnds, pts)
        End Function
        ''' <summary>Parameters (and points) that split the curve into segments of equal length.</summary>
        Public Function DivideByCount(segmentCount As Integer, includeEnds As Boolean, ByRef points As Point3d()) As Double()
            If segmentCount < 1 Then Return Nothing
            Dim l = S.Length, closed = IsClosed
            Dim ts As New List(Of Double)
            Dim last = If(closed, segmentCount - 1, segmentCount)
            For i = 0 To last
                If Not includeEnds AndAlso (i = 0 OrElse (i = segmentCount AndAlso Not closed)) Then Continue For
                ts.Add(If(i = segmentCount, Domain.T1, S.ParamAt(l * i / segmentCount)))
            Next
            points = ts.Select(Function(t) PointAt(t)).ToArray()
            Return ts.ToArray()
        End Function
        Public Function DivideByLength(segmentLength As Double, includeEnds As Boolean) As Double()
            If segmentLength <= 0 Then Return Nothing
            Dim l = S.Length
            Dim n = CInt(Math.Floor(l / segmentLength + 0.000000001))
            Dim ts As New List(Of Double)
            For i = If(includeEnds, 0, 1) To n
                If i * segmentLength >= l - 0.000000001 AndAlso Not includeEnds Then Exit For
                ts.Add(S.ParamAt(i * segmentLength))
            Next
            If includeEnds AndAlso Math.Abs(n * segmentLength - l) > 0.000000001 AndAlso Not IsClosed Then ts.Add(Domain.T1)
            Return ts.ToArray()
        End Function
        ''' <summary>Points along the curve whose straight distance to the previous one is the given distance.</summary>
        Public Function DivideEquidistant(distance As Double) As Point3d()
            If distance <= 0 Then Return Nothing
            Dim p = S.Pts
            Dim res As New List(Of Point3d) From {p(0)}
            Dim cur = p(0)
            Dim i = 0
            While i < p.Length - 1
                If p(i + 1).DistanceTo(cur) < distance Then
                    i += 1 : Continue While
                End If
                ' solve |a + f (b - a) - cur| = distance on segment i
                Dim a = p(i), d = p(i + 1) - p(i)
                Dim w = a - cur
                Dim qa = d * d, qb = 2 * (w * d), qc = w * w - distance * distance
                Dim disc = Math.Max(0, qb * qb - 4 * qa * qc)
                Dim f = (-qb + Math.Sqrt(disc)) / (2 * qa)
                f = Math.Max(0, Math.Min(1, f))
                cur = a + f * d
                res.Add(cur)
                p(i) = cur
            End While
            Changed()
            Return res.ToArray()
        End Function
#End Region

#Region "Closest points"
        Public Function ClosestPoint(testPoint As Point3d, ByRef t As Double) As Boolean
            If Not testPoint.IsValid Then Return False
            Dim seg As Integer, frac As Double
            S.Closest(testPoint, seg, frac)
            t = RefineClosest(testPoint, seg, frac)
            Return True
        End Function
        Public Function ClosestPoint(testPoint As Point3d, ByRef t As Double, maximumDistance As Double) As Boolean
            If Not ClosestPoint(testPoint, t) Then Return False
            Return maximumDistance <= 0 OrElse PointAt(t).DistanceTo(testPoint) <= maximumDistance
        End Function
        ''' <summary>Golden-section search of the exact curve around a sample segment.</summary>
        Private Function RefineClosest(p As Point3d, seg As Integer, frac As Double) As Double
            Dim t0 = S.ParamOf(seg, frac)
            If TypeOf Me Is LineCurve OrElse TypeOf Me Is PolylineCurve Then Return t0
            Dim tr = GeoAlgo.GoldenMin(Function(x) PointAt(x).DistanceToSquared(p), S.Ts(Math.Max(0, seg - 1)), S.Ts(Math.Min(S.Ts.Length - 1, seg + 2)))
            Return If(PointAt(tr).DistanceToSquared(p) <= PointAt(t0).DistanceToSquared(p), tr, t0)
        End Function
        Public Function ClosestPoints(otherCurve As Curve, ByRef pointOnThisCurve As Point3d, ByRef pointOnOtherCurve As Point3d) As Boolean
            If otherCurve Is Nothing Then Return False
            Dim ia, ib As Integer, fa, fb As Double
            Dim d = GeoAlgo.ClosestSegments(S.Pts, otherCurve.S.Pts, ia, fa, ib, fb)
            If d = Double.MaxValue Then Return False
            Dim ta = S.ParamOf(ia, fa), tb As Double
            ta = RefineGap(Function(p)
                               otherCurve.ClosestPoint(p, tb)
                               Return otherCurve.PointAt(tb)
                           End Function, ta)
            otherCurve.ClosestPoint(PointAt(ta), tb)
            pointOnThisCurve = PointAt(ta) : pointOnOtherCurve = otherCurve.PointAt(tb)
            Return True
        End Function
        Public Function ClosestPoints(geometry As IEnumerable(Of GeometryBase), ByRef pointOnCurve As Point3d, ByRef pointOnObject As Point3d, ByRef whichGeometry As Integer) As Boolean
            If geometry Is Nothing Then Return False
            Dim best = Double.MaxValue, found = False
            Dim i = -1
            For Each g In geometry
                i += 1
                Dim pc As Point3d, po As Point3d, ok = False
                If TypeOf g Is Curve Then
                    ok = ClosestPoints(CType(g, Curve), pc, po)
                ElseIf TypeOf g Is Point Then
                    po = CType(g, Point).Location
                    Dim t As Double
                    ok = ClosestPoint(po, t) : pc = PointAt(t)
                ElseIf TypeOf g Is PointCloud Then
                    For Each q In CType(g, PointCloud).GetPoints()
                        Dim t As Double
                        If ClosestPoint(q, t) AndAlso (Not ok OrElse PointAt(t).DistanceTo(q) < pc.DistanceTo(po)) Then pc = PointAt(t) : po = q : ok = True
                    Next
                Else
                    Dim m = GeoAlgo.MeshOf(g)
                    If m IsNot Nothing Then ok = GeoAlgo.CurveMeshClosest(Me, m, pc, po)
                    Dim brep = If(TryCast(g, Brep), TryCast(g, Surface)?.ToBrep())
                    If ok AndAlso brep IsNot Nothing Then
                        Dim t As Double
                        ClosestPoint(pc, t)
                        t = RefineGap(AddressOf brep.ClosestPoint, t)
                        pc = PointAt(t) : po = brep.ClosestPoint(pc)
                    End If
                End If
                If ok AndAlso pc.DistanceTo(po) < best Then
                    best = pc.DistanceTo(po) : pointOnCurve = pc : pointOnObject = po : whichGeometry = i : found = True
                End If
            Next
            Return found
        End Function
        ''' <summary>Golden-section search near t of the distance from this exact curve to a target given by its closest-point function.</summary>
        Private Function RefineGap(target As Func(Of Point3d, Point3d), t As Double) As Double
            Dim gap = Function(x As Double) PointAt(x).DistanceTo(target(PointAt(x)))
            Dim i = S.Segment(t)
            Dim tr = GeoAlgo.GoldenMin(gap, S.Ts(Math.Max(0, i - 1)), S.Ts(Math.Min(S.Ts.Length - 1, i + 2)))
            Return If(gap(tr) < gap(t), tr, t)
        End Function
        Public Shared Function GetDistancesBetweenCurves(curveA As Curve, curveB As Curve, tolerance As Double, ByRef maxDistance As Double, ByRef maxDistanceParameterA As Double, ByRef maxDistanceParameterB As Double, ByRef minDistance As Double, ByRef minDistanceParameterA As Double, ByRef minDistanceParameterB As Double) As Boolean
            If curveA Is Nothing OrElse curveB Is Nothing Then Return False
            ' The tolerance argument is not used in this stub. Distances come from a fixed sample
            ' of curveA instead.
            maxDistance = -1 : minDistance = Double.MaxValue
            Dim pts = curveA.S.Pts
            Dim n = Math.Max(pts.Length, 200)
            For i = 0 To n
                Dim ta = curveA.S.ParamAt(curveA.S.Length * i / n)
                Dim pa = curveA.PointAt(ta), tb As Double
                curveB.ClosestPoint(pa, tb)
                Dim d = pa.DistanceTo(curveB.PointAt(tb))
                If d > maxDistance Then maxDistance = d : maxDistanceParameterA = ta : maxDistanceParameterB = tb
                If d < minDistance Then minDistance = d : minDistanceParameterA = ta : minDistanceParameterB = tb
            Next
            Return True
        End Function
        Public Shared Function DoDirectionsMatch(curveA As Curve, curveB As Curve) As Boolean
            If curveA Is Nothing OrElse curveB Is Nothing Then Return False
            Dim n = 16, sum = 0.0
            For i = 0 To n
                Dim ta = curveA.S.ParamAt(curveA.S.Length * i / n), tb As Double
                curveB.ClosestPoint(curveA.PointAt(ta), tb)
                sum += curveA.TangentAt(ta) * curveB.TangentAt(tb)
            Next
            Return sum >= 0
        End Function
#End Region

#Region "Shape queries"
        Public Function IsLinear() As Boolean
            Return IsLinear(RhinoMath.ZeroTolerance)
        End Function
        Public Function IsLinear(tolerance As Double) As Boolean
            Dim ln As New Line(PointAtStart, PointAtEnd)
            If Not ln.IsValid Then Return False
            Dim tol = Math.Max(tolerance, 0.000000001 * ln.Length)
            Return S.Pts.All(Function(p) ln.DistanceTo(p, True) <= tol)
        End Function
        Public Overridable Function IsPolyline() As Boolean
            Return False
        End Function
        Public Overridable Function TryGetPolyline(ByRef polyline As Polyline) As Boolean
            If Not IsPolyline() Then Return False
            polyline = New Polyline(S.Pts)
            Return True
        End Function
        Public Function IsPlanar() As Boolean
            Return IsPlanar(RhinoMath.ZeroTolerance)
        End Function
        Public Function IsPlanar(tolerance As Double) As Boolean
            Dim pl As Plane
            Return TryGetPlane(pl, tolerance)
        End Function
        Public Function TryGetPlane(ByRef plane As Plane) As Boolean
            Return TryGetPlane(plane, RhinoMath.ZeroTolerance)
        End Function
        ''' <summary>Best-fit plane when every sample lies within tolerance of it; Z follows the turning sense.</summary>
        Public Function TryGetPlane(ByRef plane As Plane, tolerance As Double) As Boolean
            Dim pts = S.Pts
            Dim tol = Math.Max(tolerance, 0.0000000001 * Math.Max(1, GetBoundingBox(False).Diagonal.Length))
            Dim pl As Plane
            If Plane.FitPlaneToPoints(pts, pl) <> PlaneFitResult.Success Then
                If IsLinear(tol) Then
                    Dim dir = PointAtEnd - PointAtStart, perp As Vector3d
                    perp = Vector3d.CrossProduct(Vector3d.ZAxis, dir)
                    If perp.IsTiny(0.0000000001) Then perp = Vector3d.CrossProduct(Vector3d.XAxis, dir)
                    plane = New Plane(PointAtStart, dir, perp)
                    Return plane.IsValid
                End If
                Return False
            End If
            If pts.Any(Function(p) Math.Abs(pl.DistanceTo(p)) > tol) Then Return False
            If GeoAlgo.SignedArea(S.ToPlane(pl)) < 0 Then pl.Flip()
            pl.Origin = pl.ClosestPoint(PointAtStart)
            plane = pl
            Return True
        End Function
        Public Function ClosedCurveOrientation() As CurveOrientation
            Return ClosedCurveOrientation(Plane.WorldXY)
        End Function
        Public Function ClosedCurveOrientation(upDirection As Vector3d) As CurveOrientation
            Return ClosedCurveOrientation(New Plane(Point3d.Origin, upDirection))
        End Function
        Public Function ClosedCurveOrientation(plane As Plane) As CurveOrientation
            If Not IsClosed Then Return CurveOrientation.Undefined
            Dim a = GeoAlgo.SignedArea(S.ToPlane(plane))
            If a > 0 Then Return CurveOrientation.CounterClockwise
            If a < 0 Then Return CurveOrientation.Clockwise
            Return CurveOrientation.Undefined
        End Function
        Public Function IsCircle() As Boolean
            Return IsCircle(RhinoMath.ZeroTolerance)
        End Function
        Public Function IsCircle(tolerance As Double) As Boolean
            Dim c As Circle
            Return TryGetCircle(c, tolerance)
        End Function
        Public Function TryGetCircle(ByRef circle As Circle) As Boolean
            Return TryGetCircle(circle, RhinoMath.ZeroTolerance)
        End Function
        Public Function TryGetCircle(ByRef circle As Circle, tolerance As Double) As Boolean
            ' A polygon's corners may lie on a circle; it is no circle.
            If Not IsClosed OrElse IsPolyline() Then Return False
            Dim c As Circle
            If Not Circle.TryFitCircleToPoints(S.Pts, c) Then Return False
            Dim tol = Math.Max(tolerance, 0.000000001 * c.Radius)
            If S.Pts.Any(Function(p) Math.Abs(p.DistanceTo(c.Center) - c.Radius) > tol OrElse Math.Abs(c.Plane.DistanceTo(p)) > tol) Then Return False
            circle = c
            Return True
        End Function
        Public Function IsEllipse() As Boolean
            Return IsEllipse(RhinoMath.ZeroTolerance)
        End Function
        Public Function IsEllipse(tolerance As Double) As Boolean
            Dim e As Ellipse
            Return TryGetEllipse(e, tolerance)
        End Function
        Public Function TryGetEllipse(ByRef ellipse As Ellipse) As Boolean
            Return TryGetEllipse(ellipse, RhinoMath.ZeroTolerance)
        End Function
        Public Function TryGetEllipse(ByRef ellipse As Ellipse, tolerance As Double) As Boolean
            ' A polygon's corners may lie on an ellipse; it is no ellipse.
            If Not IsClosed OrElse IsPolyline() Then Return False
            Dim pl As Plane
            If Not TryGetPlane(pl, Math.Max(tolerance, 0.000001)) Then Return False
            Dim e As Ellipse
            If Not Ellipse.TryFit(S.Pts, pl, e) Then Return False
            Dim tol = Math.Max(tolerance, 0.0000001 * e.Radius1)
            If S.Pts.Any(Function(p) e.DistanceTo(p) > tol) Then Return False
            ellipse = e
            Return True
        End Function
#End Region

#Region "Editing"
        Public Overridable Function ToNurbsCurve() As NurbsCurve
            Return NurbsCurve.CreateFromPolylinePoints(S.Pts, S.Ts)
        End Function
        ''' <summary>Least-squares fit of a clamped uniform NURBS with the given point count.</summary>
        Public Function Rebuild(pointCount As Integer, degree As Integer, preserveTangents As Boolean) As NurbsCurve
            Return NurbsCurve.Fit(Me, pointCount, degree, preserveTangents)
        End Function
        Public Overridable Function Trim(t0 As Double, t1 As Double) As Curve
            Dim d = Domain
            If t0 = t1 Then Return Nothing
            If t0 > t1 Then
                If Not IsClosed Then Return Nothing
                Dim a = Trim(t0, d.T1), b = Trim(d.T0, t1)
                If a Is Nothing Then Return b
                If b Is Nothing Then Return a
                Dim j = JoinCurves({a, b})
                Return If(j IsNot Nothing AndAlso j.Length > 0, j(0), Nothing)
            End If
            t0 = Math.Max(t0, d.T0) : t1 = Math.Min(t1, d.T1)
            If t1 - t0 <= 0 Then Return Nothing
            Return TrimCore(t0, t1)
        End Function
        Public Function Trim(domain As Interval) As Curve
            Return Trim(domain.T0, domain.T1)
        End Function
        ''' <summary>Sub-curve between two increasing parameters inside the domain.</summary>
        Friend Overridable Function TrimCore(t0 As Double, t1 As Double) As Curve
            Dim pts As New List(Of Point3d) From {PointAt(t0)}, ts As New List(Of Double) From {t0}
            For i = 0 To S.Ts.Length - 1
                If S.Ts(i) > t0 AndAlso S.Ts(i) < t1 Then pts.Add(S.Pts(i)) : ts.Add(S.Ts(i))
            Next
            pts.Add(PointAt(t1)) : ts.Add(t1)
            Return New PolylineCurve(pts, ts)
        End Function
        Public Function Split(t As Double) As Curve()
            Return Split({t})
        End Function
        Public Function Split(t As IEnumerable(Of Double)) As Curve()
            Dim d = Domain
            Dim ps = t.Where(Function(x) x > d.T0 AndAlso x < d.T1).Distinct().OrderBy(Function(x) x).ToList()
            If ps.Count = 0 Then Return Nothing
            Dim res As New List(Of Curve)
            If IsClosed Then
                If ps.Count = 1 Then
                    Dim seamed = DuplicateCurve()
                    seamed.ChangeClosedCurveSeam(ps(0))
                    Return {seamed}
                End If
                For i = 0 To ps.Count - 1
                    Dim c = Trim(ps(i), ps((i + 1) Mod ps.Count))
                    If c IsNot Nothing Then res.Add(c)
                Next
                ' Rhino keeps the piece that starts at the domain start first
                Dim last = res(res.Count - 1)
                res.RemoveAt(res.Count - 1) : res.Insert(0, last)
                Return res.ToArray()
            End If
            Dim bounds As New List(Of Double) From {d.T0}
            bounds.AddRange(ps) : bounds.Add(d.T1)
            For i = 0 To bounds.Count - 2
                Dim c = TrimCore(bounds(i), bounds(i + 1))
                If c IsNot Nothing Then res.Add(c)
            Next
            Return res.ToArray()
        End Function
        Public Function Split(cutter As Surface, tolerance As Double, angleToleranceRadians As Double) As Curve()
            If cutter Is Nothing Then Return Nothing
            Return SplitAtHits(Intersect.Intersection.CurveSurface(Me, cutter, tolerance, tolerance))
        End Function
        Public Function Split(cutter As Brep, tolerance As Double, angleToleranceRadians As Double) As Curve()
            If cutter Is Nothing Then Return Nothing
            Dim hits As New Intersect.CurveIntersections()
            For Each f In cutter.Faces
                For Each ev In Intersect.Intersection.CurveSurface(Me, f, tolerance, tolerance)
                    hits.Add(ev)
                Next
            Next
            Return SplitAtHits(hits)
        End Function
        Private Function SplitAtHits(hits As Intersect.CurveIntersections) As Curve()
            If hits Is Nothing OrElse hits.Count = 0 Then Return New Curve() {}
            Dim r = Split(hits.Select(Function(h) h.ParameterA))
            Return If(r, New Curve() {})
        End Function
        Public Function ChangeClosedCurveSeam(t As Double) As Boolean
            If Not IsClosed Then Return False
            Dim d = Domain
            If t <= d.T0 OrElse t >= d.T1 Then Return True
            Changed()
            Return ChangeSeamCore(t)
        End Function
        Friend MustOverride Function ChangeSeamCore(t As Double) As Boolean
        ''' <summary>Lengthens the curve at the chosen ends by straight tangent segments.</summary>
        Public Function Extend(side As CurveEnd, length As Double, style As CurveExtensionStyle) As Curve
            ' The style argument is ignored here: every extension is a straight tangent segment.
            ' RhinoCommon builds an arc or smooth extension for the Arc and Smooth styles.
            If length <= 0 OrElse IsClosed Then Return Nothing
            Dim parts As New List(Of Curve)
            If side = CurveEnd.Start OrElse side = CurveEnd.Both Then
                parts.Add(New LineCurve(PointAtStart - length * TangentAtStart, PointAtStart))
            End If
            parts.Add(DuplicateCurve())
            If side = CurveEnd.End OrElse side = CurveEnd.Both Then
                parts.Add(New LineCurve(PointAtEnd, PointAtEnd + length * TangentAtEnd))
            End If
            Dim j = JoinCurves(parts)
            Return If(j IsNot Nothing AndAlso j.Length = 1, j(0), Nothing)
        End Function
        Public Function Extend(t0 As Double, t1 As Double) As Curve
            Dim d = Domain
            Dim sl = Math.Max(0, d.T0 - t0) / d.Length * GetLength(), el = Math.Max(0, t1 - d.T1) / d.Length * GetLength()
            Dim c = DuplicateCurve()
            If sl > 0 Then c = c.Extend(CurveEnd.Start, sl, CurveExtensionStyle.Line)
            If c IsNot Nothing AndAlso el > 0 Then c = c.Extend(CurveEnd.End, el, CurveExtensionStyle.Line)
            Return c
        End Function
        Public Overridable Function RemoveShortSegments(tolerance As Double) As Boolean
            Return False
        End Function
        Public Function Simplify(options As CurveSimplifyOptions, distanceTolerance As Double, angleToleranceRadians As Double) As Curve
            ' The options and angle tolerance are ignored in this stub, which only tries a line, a
            ' circle or collapsing collinear polyline vertices. RhinoCommon applies the chosen
            ' CurveSimplifyOptions.
            If IsLinear(distanceTolerance) Then Return New LineCurve(PointAtStart, PointAtEnd)
            Dim c As Circle
            If TryGetCircle(c, distanceTolerance) Then Return c.ToNurbsCurve()
            If IsPolyline() Then
                Dim pl As Polyline = Nothing
                TryGetPolyline(pl)
                Dim n = pl.Count
                pl.CollapseCollinear(distanceTolerance)
                If pl.Count < n Then Return New PolylineCurve(pl)
            End If
            Return Nothing
        End Function
        ''' <summary>Offset in a plane by a distance; positive goes to tangent x plane normal (outside of a counterclockwise loop).</summary>
        Public Function Offset(plane As Plane, distance As Double, tolerance As Double, cornerStyle As CurveOffsetCornerStyle) As Curve()
            ' The tolerance and corner style are ignored, and the result is always one polyline
            ' through the offset samples. RhinoCommon honours the corner style and fits the offset
            ' within the tolerance.
            Dim r = GeoAlgo.OffsetPolyline(S.Pts, IsClosed, plane, distance)
            If r Is Nothing Then Return Nothing
            Return {New PolylineCurve(r)}
        End Function
        Public Function Offset(directionPoint As Point3d, normal As Vector3d, distance As Double, tolerance As Double, cornerStyle As CurveOffsetCornerStyle) As Curve()
            Dim pl As New Plane(PointAtStart, normal)
            Dim t As Double
            ClosestPoint(directionPoint, t)
            Dim side = Vector3d.CrossProduct(TangentAt(t), pl.ZAxis) * (directionPoint - PointAt(t))
            Return Offset(pl, If(side >= 0, Math.Abs(distance), -Math.Abs(distance)), tolerance, cornerStyle)
        End Function
#End Region

#Region "Static constructors"
        ''' <summary>Joins curves whose ends meet (within a small tolerance), reversing pieces when needed.</summary>
        Public Shared Function JoinCurves(inputCurves As IEnumerable(Of Curve)) As Curve()
            Return JoinCurves(inputCurves, 0.001)
        End Function
        Public Shared Function JoinCurves(inputCurves As IEnumerable(Of Curve), joinTolerance As Double) As Curve()
            If inputCurves Is Nothing Then Return Nothing
            Dim pool = inputCurves.Where(Function(c) c IsNot Nothing).Select(Function(c) c.DuplicateCurve()).ToList()
            Dim res As New List(Of Curve)
            Dim tol = Math.Max(joinTolerance, 0.000000001)
            While pool.Count > 0
                Dim chain As New List(Of Curve) From {pool(0)}
                pool.RemoveAt(0)
                Dim grown = True
                While grown AndAlso Not (chain.Count > 1 AndAlso chain(0).PointAtStart.DistanceTo(chain(chain.Count - 1).PointAtEnd) <= tol)
                    grown = False
                    For i = 0 To pool.Count - 1
                        Dim c = pool(i)
                        Dim e = chain(chain.Count - 1).PointAtEnd, s = chain(0).PointAtStart
                        If c.PointAtStart.DistanceTo(e) <= tol Then
                            chain.Add(c)
                        ElseIf c.PointAtEnd.DistanceTo(e) <= tol Then
                            c.Reverse() : chain.Add(c)
                        ElseIf c.PointAtEnd.DistanceTo(s) <= tol Then
                            chain.Insert(0, c)
                        ElseIf c.PointAtStart.DistanceTo(s) <= tol Then
                            c.Reverse() : chain.Insert(0, c)
                        Else
                            Continue For
                        End If
                        pool.RemoveAt(i) : grown = True
                        Exit For
                    Next
                End While
                res.Add(If(chain.Count = 1, chain(0), PolyCurve.Concatenate(chain)))
            End While
            Return res.ToArray()
        End Function
        ''' <summary>Projects a curve onto a Brep along a direction (sampled; one curve per continuous run).</summary>
        Public Shared Function ProjectToBrep(curve As Curve, brep As Brep, direction As Vector3d, tolerance As Double) As Curve()
            If curve Is Nothing OrElse brep Is Nothing Then Return Nothing
            Dim m = brep.GetMesh()
            If m Is Nothing Then Return Nothing
            Dim runs As New List(Of List(Of Point3d))
            Dim cur As List(Of Point3d) = Nothing
            Dim n = Math.Max(curve.S.Pts.Length, 64)
            For i = 0 To n
                Dim p = curve.PointAt(curve.S.ParamAt(curve.S.Length * i / n))
                Dim hit As Point3d
                If GeoAlgo.RayMeshNearest(m, p, direction, hit) OrElse GeoAlgo.RayMeshNear(m, p, direction, tolerance, hit) Then
                    If cur Is Nothing Then cur = New List(Of Point3d) : runs.Add(cur)
                    cur.Add(hit)
                Else
                    cur = Nothing
                End If
            Next
            If runs.Count > 1 AndAlso curve.IsClosed AndAlso runs(0)(0).DistanceTo(runs(runs.Count - 1).Last()) < tolerance Then
                runs(runs.Count - 1).AddRange(runs(0).Skip(1)) : runs.RemoveAt(0)
            End If
            Return runs.Where(Function(r) r.Count > 1).Select(Function(r) CType(NurbsCurve.CreateFromPolylinePoints(r, Nothing), Curve)).ToArray()
        End Function
        ''' <summary>Arc of the given radius tangent to both curves near the base parameters.</summary>
        Public Shared Function CreateFillet(curve0 As Curve, curve1 As Curve, radius As Double, t0Base As Double, t1Base As Double) As Arc
            If curve0 Is Nothing OrElse curve1 Is Nothing OrElse radius <= 0 Then Return Arc.Unset
            Dim p0 = curve0.PointAt(t0Base), p1 = curve1.PointAt(t1Base)
            Dim pl As Plane
            If Not New Plane(p0, curve0.TangentAt(t0Base), curve1.TangentAt(t1Base)).IsValid Then Return Arc.Unset
            pl = New Plane(p0, curve0.TangentAt(t0Base), curve1.TangentAt(t1Base))
            ' Offset both curves toward each other and iterate on the centre.
            Dim ta = t0Base, tb = t1Base
            Dim c As Point3d = Point3d.Unset
            For k = 1 To 50
                Dim pa = curve0.PointAt(ta), pb = curve1.PointAt(tb)
                Dim na = Vector3d.CrossProduct(pl.ZAxis, curve0.TangentAt(ta)), nb = Vector3d.CrossProduct(pl.ZAxis, curve1.TangentAt(tb))
                If na * (pb - pa) < 0 Then na = -na
                If nb * (pa - pb) < 0 Then nb = -nb
                Dim la As New Line(pa + radius * na, curve0.TangentAt(ta), 1), lb As New Line(pb + radius * nb, curve1.TangentAt(tb), 1)
                Dim sa, sb As Double
                If Not Intersect.Intersection.LineLine(la, lb, sa, sb) Then Return Arc.Unset
                Dim nc = la.PointAt(sa)
                curve0.ClosestPoint(nc, ta) : curve1.ClosestPoint(nc, tb)
                If c.IsValid AndAlso c.DistanceTo(nc) < 0.0000001 Then c = nc : Exit For
                c = nc
            Next
            Dim q0 = curve0.PointAt(ta), q1 = curve1.PointAt(tb)
            Dim mid = c + radius * GeoAlgo.Unit((q0 - c) + (q1 - c))
            Return New Arc(q0, mid, q1)
        End Function
#End Region
    End Class

    Public Class LineCurve
        Inherits Curve
        Private _line As Line
        Private _dom As Interval

        Public Sub New(line As Line)
            _line = line : _dom = New Interval(0, line.Length)
        End Sub
        Public Sub New(from As Point3d, [to] As Point3d)
            Me.New(New Line(from, [to]))
        End Sub
        Public Sub New(line As Line, t0 As Double, t1 As Double)
            _line = line : _dom = New Interval(t0, t1)
        End Sub
        Public Property Line As Line
            Get
                Return _line
            End Get
            Set(value As Line)
                _line = value : Changed()
            End Set
        End Property
        Public Overrides ReadOnly Property Domain As Interval
            Get
                Return _dom
            End Get
        End Property
        Public Overrides Function PointAt(t As Double) As Point3d
            Return _line.PointAt(_dom.NormalizedParameterAt(t))
        End Function
        Friend Overrides Sub Sample(pts As List(Of Point3d), ts As List(Of Double))
            pts.Add(_line.From) : pts.Add(_line.To) : ts.Add(_dom.T0) : ts.Add(_dom.T1)
        End Sub
        Protected Overrides Function ReverseCore() As Boolean
            _line.Flip()
            _dom = New Interval(-_dom.T1, -_dom.T0)
            Return True
        End Function
        Protected Overrides Function TransformCore(xform As Transform) As Boolean
            Return _line.Transform(xform)
        End Function
        Friend Overrides Function TrimCore(t0 As Double, t1 As Double) As Curve
            Return New LineCurve(New Line(PointAt(t0), PointAt(t1)), t0, t1)
        End Function
        Friend Overrides Function ChangeSeamCore(t As Double) As Boolean
            Return False
        End Function
        Public Overrides Function IsPolyline() As Boolean
            Return True
        End Function
        Public Overrides Function ToNurbsCurve() As NurbsCurve
            Dim n = NurbsCurve.CreateFromLine(_line)
            n.SetDomain(_dom)
            Return n
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Return New LineCurve(_line, _dom.T0, _dom.T1)
        End Function
    End Class

    Public Class PolylineCurve
        Inherits Curve
        Private _pts As List(Of Point3d)
        Private _ts As List(Of Double)

        Public Sub New()
            _pts = New List(Of Point3d) : _ts = New List(Of Double)
        End Sub
        Public Sub New(points As IEnumerable(Of Point3d))
            _pts = points.ToList()
            _ts = Enumerable.Range(0, _pts.Count).Select(Function(i) CDbl(i)).ToList()
        End Sub
        Public Sub New(polyline As Polyline)
            Me.New(CType(polyline, IEnumerable(Of Point3d)))
        End Sub
        Friend Sub New(points As IEnumerable(Of Point3d), params As IEnumerable(Of Double))
            _pts = points.ToList() : _ts = params.ToList()
        End Sub
        Public ReadOnly Property PointCount As Integer
            Get
                Return _pts.Count
            End Get
        End Property
        Public Function Point(index As Integer) As Point3d
            Return _pts(index)
        End Function
        Public Sub SetPoint(index As Integer, point As Point3d)
            _pts(index) = point : Changed()
        End Sub
        Public Function ToPolyline() As Polyline
            Return New Polyline(_pts)
        End Function
        Public Overrides ReadOnly Property Domain As Interval
            Get
                If _ts.Count = 0 Then Return Interval.Unset
                Return New Interval(_ts(0), _ts(_ts.Count - 1))
            End Get
        End Property
        Public Overrides Function PointAt(t As Double) As Point3d
            If _pts.Count = 0 Then Return Point3d.Unset
            If _pts.Count = 1 Then Return _pts(0)
            Dim i = S.Segment(t)
            Dim dt = _ts(i + 1) - _ts(i)
            Dim f = If(dt = 0, 0, (t - _ts(i)) / dt)
            Return _pts(i) + f * (_pts(i + 1) - _pts(i))
        End Function
        Friend Overrides Sub Sample(pts As List(Of Point3d), ts As List(Of Double))
            pts.AddRange(_pts) : ts.AddRange(_ts)
        End Sub
        Protected Overrides Function ReverseCore() As Boolean
            _pts.Reverse()
            _ts = _ts.Select(Function(t) -t).Reverse().ToList()
            Return True
        End Function
        Protected Overrides Function TransformCore(xform As Transform) As Boolean
            For i = 0 To _pts.Count - 1
                _pts(i) = xform * _pts(i)
            Next
            Return True
        End Function
        Friend Overrides Function ChangeSeamCore(t As Double) As Boolean
            Dim a = TrimCore(Domain.T0, t), b = TrimCore(t, Domain.T1)
            Dim pa = DirectCast(a, PolylineCurve), pb = DirectCast(b, PolylineCurve)
            Dim shift = Domain.Length
            Dim np = pb._pts.ToList(), nt = pb._ts.ToList()
            For i = 1 To pa._pts.Count - 1
                np.Add(pa._pts(i)) : nt.Add(pa._ts(i) + shift)
            Next
            _pts = np : _ts = nt : Changed()
            Return True
        End Function
        Public Overrides Function IsPolyline() As Boolean
            Return True
        End Function
        Public Overrides Function RemoveShortSegments(tolerance As Double) As Boolean
            Dim n = _pts.Count
            For i = _pts.Count - 1 To 1 Step -1
                If _pts.Count > 2 AndAlso _pts(i).DistanceTo(_pts(i - 1)) <= tolerance Then
                    Dim keep = If(i = _pts.Count - 1, i - 1, i)
                    _pts.RemoveAt(keep) : _ts.RemoveAt(keep)
                End If
            Next
            Changed()
            Return _pts.Count < n
        End Function
        Public Overrides Function ToNurbsCurve() As NurbsCurve
            Return NurbsCurve.CreateFromPolylinePoints(_pts, _ts)
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Return New PolylineCurve(_pts, _ts)
        End Function
    End Class

    ''' <summary>Segments joined end to end; segment i covers its own domain shifted to follow the previous one.</summary>
    Public Class PolyCurve
        Inherits Curve
        Private ReadOnly _segs As New List(Of Curve)
        Private ReadOnly _starts As New List(Of Double)

        Public Sub New()
        End Sub
        Public ReadOnly Property SegmentCount As Integer
            Get
                Return _segs.Count
            End Get
        End Property
        Public Function SegmentCurve(index As Integer) As Curve
            Return _segs(index)
        End Function
        Public Function Explode() As Curve()
            Return _segs.Select(Function(c) c.DuplicateCurve()).ToArray()
        End Function
        Public Function Append(curve As Curve) As Boolean
            If curve Is Nothing Then Return False
            _starts.Add(If(_segs.Count = 0, curve.Domain.T0, _starts.Last() + _segs.Last().Domain.Length))
            _segs.Add(curve.DuplicateCurve())
            Changed()
            Return True
        End Function
        ''' <summary>Joins a chain: degree-1 chains become one polyline, others a NURBS or a polycurve.</summary>
        Friend Shared Function Concatenate(chain As List(Of Curve)) As Curve
            If chain.All(Function(c) c.IsPolyline()) Then
                Dim pts As New List(Of Point3d)
                For Each c In chain
                    Dim p = c.S.Pts
                    pts.AddRange(If(pts.Count = 0, p, p.Skip(1)))
                Next
                If chain(0).PointAtStart.DistanceTo(chain.Last().PointAtEnd) < 0.001 Then pts(pts.Count - 1) = pts(0)
                Return New PolylineCurve(pts)
            End If
            Dim nurbs = chain.Select(Function(c) c.ToNurbsCurve()).ToList()
            Dim j = NurbsCurve.Concatenate(nurbs)
            If j IsNot Nothing Then Return j
            Dim pc As New PolyCurve()
            For Each c In chain
                pc.Append(c)
            Next
            Return pc
        End Function
        Private Function Locate(t As Double, ByRef local As Double) As Integer
            Dim i = _segs.Count - 1
            While i > 0 AndAlso t < _starts(i)
                i -= 1
            End While
            local = _segs(i).Domain.T0 + (t - _starts(i))
            Return i
        End Function
        Public Overrides ReadOnly Property Domain As Interval
            Get
                If _segs.Count = 0 Then Return Interval.Unset
                Return New Interval(_starts(0), _starts.Last() + _segs.Last().Domain.Length)
            End Get
        End Property
        Public Overrides Function PointAt(t As Double) As Point3d
            If _segs.Count = 0 Then Return Point3d.Unset
            Dim lt As Double
            Dim i = Locate(t, lt)
            Return _segs(i).PointAt(lt)
        End Function
        Friend Overrides Sub Sample(pts As List(Of Point3d), ts As List(Of Double))
            For i = 0 To _segs.Count - 1
                Dim s = _segs(i).S
                For k = If(i = 0, 0, 1) To s.Pts.Length - 1
                    pts.Add(s.Pts(k)) : ts.Add(_starts(i) + (s.Ts(k) - _segs(i).Domain.T0))
                Next
            Next
        End Sub
        Protected Overrides Function ReverseCore() As Boolean
            Dim d = Domain
            Dim segs = _segs.ToList()
            segs.Reverse()
            _segs.Clear() : _starts.Clear()
            For Each c In segs
                c.Reverse()
                _starts.Add(If(_segs.Count = 0, -d.T1, _starts.Last() + _segs.Last().Domain.Length))
                _segs.Add(c)
            Next
            Return True
        End Function
        Protected Overrides Function TransformCore(xform As Transform) As Boolean
            Return _segs.All(Function(c) c.Transform(xform))
        End Function
        Friend Overrides Function ChangeSeamCore(t As Double) As Boolean
            Dim a = TrimCore(Domain.T0, t), b = TrimCore(t, Domain.T1)
            _segs.Clear() : _starts.Clear()
            Dim pc As New PolylineCurve(b.S.Pts.Concat(a.S.Pts.Skip(1)))
            Append(pc)
            Return True
        End Function
        Public Overrides Function IsPolyline() As Boolean
            Return _segs.All(Function(c) c.IsPolyline())
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Dim r As New PolyCurve()
            For i = 0 To _segs.Count - 1
                r._segs.Add(_segs(i).DuplicateCurve()) : r._starts.Add(_starts(i))
            Next
            Return r
        End Function
    End Class

    ''' <summary>
    ''' ArcCurve derives from NurbsCurve in this stub, so TypeOf tests for NurbsCurve succeed on it.
    ''' RhinoCommon derives ArcCurve directly from Curve.
    ''' </summary>
    Public Class ArcCurve
        Inherits NurbsCurve
        Private _arc As Arc
        Public Sub New(arc As Arc)
            MyBase.New(arc.ToNurbsCurve())
            _arc = arc
        End Sub
        Public Sub New(circle As Circle)
            Me.New(New Arc(circle, 2 * Math.PI))
        End Sub
        Public ReadOnly Property Arc As Arc
            Get
                Return _arc
            End Get
        End Property
        Public ReadOnly Property Radius As Double
            Get
                Return _arc.Radius
            End Get
        End Property
        Protected Overrides Function TransformCore(xform As Transform) As Boolean
            Dim o = _arc.Plane.Origin
            Dim sc = (xform * (o + _arc.Plane.XAxis)).DistanceTo(xform * o)
            Dim pl = _arc.Plane
            pl.Transform(xform)
            _arc = New Arc(pl, _arc.Radius * sc, _arc.Angle)
            Return MyBase.TransformCore(xform)
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Dim r = New ArcCurve(_arc)
            r.CopyFrom(Me)
            Return r
        End Function
    End Class

End Namespace
