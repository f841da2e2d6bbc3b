' Plain stand-in for the RhinoCommon API (not McNeel's code): NURBS curves (exact rational
' evaluation, knot insertion for trims), polylines, circles, arcs, ellipses and spheres.

Namespace Rhino.Geometry

    Public Class NurbsCurve
        Inherits Curve

        Friend _deg As Integer
        Friend _p() As Point3d
        Friend _w() As Double
        Friend _k() As Double   ' full clamped knot vector, length n + degree + 1

        Public Sub New(degree As Integer, pointCount As Integer)
            _deg = degree
            ReDim _p(pointCount - 1) : ReDim _w(pointCount - 1)
            For i = 0 To pointCount - 1
                _w(i) = 1
            Next
            _k = UniformKnots(pointCount, degree, 0, Math.Max(1, pointCount - degree))
        End Sub
        Public Sub New(other As NurbsCurve)
            CopyFrom(other)
        End Sub
        Friend Sub New(degree As Integer, pts() As Point3d, w() As Double, k() As Double)
            _deg = degree : _p = pts : _w = w : _k = k
        End Sub
        Friend Sub CopyFrom(other As NurbsCurve)
            _deg = other._deg : _p = CType(other._p.Clone(), Point3d()) : _w = CType(other._w.Clone(), Double()) : _k = CType(other._k.Clone(), Double())
            Changed()
        End Sub

        Public ReadOnly Property Degree As Integer
            Get
                Return _deg
            End Get
        End Property
        Public ReadOnly Property Order As Integer
            Get
                Return _deg + 1
            End Get
        End Property
        Public ReadOnly Property IsRational As Boolean
            Get
                Return _w.Any(Function(x) x <> 1.0)
            End Get
        End Property
        Public ReadOnly Property Points As Collections.NurbsCurvePointList
            Get
                Return New Collections.NurbsCurvePointList(Me)
            End Get
        End Property
        Public ReadOnly Property Knots As Collections.NurbsCurveKnotList
            Get
                Return New Collections.NurbsCurveKnotList(Me)
            End Get
        End Property
        Friend Sub Touch()
            Changed()
        End Sub

#Region "Constructors"
        Friend Shared Function UniformKnots(n As Integer, p As Integer, t0 As Double, t1 As Double) As Double()
            Dim k(n + p) As Double
            Dim spans = Math.Max(1, n - p)
            For i = 0 To n + p
                If i <= p Then
                    k(i) = t0
                ElseIf i >= n Then
                    k(i) = t1
                Else
                    k(i) = t0 + (t1 - t0) * (i - p) / spans
                End If
            Next
            Return k
        End Function
        ''' <summary>Clamped uniform NURBS on the given control points; periodic: the closed smooth curve on
        ''' them (wrapped points and uniform knots), stored clamped at its seam.</summary>
        Public Shared Function Create(periodic As Boolean, degree As Integer, points As IEnumerable(Of Point3d)) As NurbsCurve
            Dim pts = points.ToArray()
            If pts.Length < 2 Then Return Nothing
            Dim p = Math.Max(1, Math.Min(degree, pts.Length - 1))
            If periodic AndAlso pts.Length > 2 Then
                Dim n = pts.Length, q = pts.Concat(pts.Take(p)).ToArray()
                Dim c As New NurbsCurve(p, q, Enumerable.Repeat(1.0, q.Length).ToArray(), Enumerable.Range(0, n + 2 * p + 1).Select(Function(i) CDbl(i - p)).ToArray())
                For Each u In {0.0, CDbl(n)}
                    While c.Multiplicity(u) < p
                        c.InsertKnot(u)
                    End While
                Next
                ' the seam point is the control point before the first 0 knot; the end one before the last n knot
                Dim r0 = Array.IndexOf(c._k, 0.0), e = Array.LastIndexOf(c._k, CDbl(n))
                Return New NurbsCurve(p, c._p.Skip(r0 - 1).Take(e - p - r0 + 2).ToArray(), c._w.Skip(r0 - 1).Take(e - p - r0 + 2).ToArray(),
                                      {0.0}.Concat(c._k.Skip(r0).Take(e - r0 + 1)).Concat({CDbl(n)}).ToArray())
            End If
            Dim w = Enumerable.Repeat(1.0, pts.Length).ToArray()
            Return New NurbsCurve(p, pts, w, UniformKnots(pts.Length, p, 0, pts.Length - p))
        End Function
        Public Shared Function CreateFromLine(line As Line) As NurbsCurve
            Return New NurbsCurve(1, {line.From, line.To}, {1.0, 1.0}, {0, 0, line.Length, line.Length})
        End Function
        Public Shared Function CreateFromCircle(circle As Circle) As NurbsCurve
            Return CreateFromArc(New Arc(circle, 2 * Math.PI))
        End Function
        ''' <summary>Exact rational quadratic arc, one Bezier piece per quarter turn or less.</summary>
        Public Shared Function CreateFromArc(arc As Arc) As NurbsCurve
            Dim th = arc.Angle
            Dim nseg = Math.Max(1, CInt(Math.Ceiling(th / (Math.PI / 2) - 0.000000001)))
            Dim dth = th / nseg, wm = Math.Cos(dth / 2)
            Dim pts(2 * nseg) As Point3d, w(2 * nseg) As Double, k(2 * nseg + 3) As Double
            Dim pl = arc.Plane, r = arc.Radius, a0 = arc.StartAngle
            For j = 0 To nseg
                Dim a = a0 + j * dth
                pts(2 * j) = pl.PointAt(r * Math.Cos(a), r * Math.Sin(a)) : w(2 * j) = 1
                If j < nseg Then
                    Dim am = a + dth / 2, rm = r / wm
                    pts(2 * j + 1) = pl.PointAt(rm * Math.Cos(am), rm * Math.Sin(am)) : w(2 * j + 1) = wm
                End If
            Next
            k(0) = a0 : k(1) = a0 : k(2) = a0
            For j = 1 To nseg - 1
                k(2 * j + 1) = a0 + j * dth : k(2 * j + 2) = a0 + j * dth
            Next
            k(2 * nseg + 1) = a0 + th : k(2 * nseg + 2) = a0 + th : k(2 * nseg + 3) = a0 + th
            Return New NurbsCurve(2, pts, w, k)
        End Function
        ''' <summary>Degree-1 NURBS through the points (knots are the given parameters or 0..n-1).</summary>
        Friend Shared Function CreateFromPolylinePoints(pts As IList(Of Point3d), ts As IList(Of Double)) As NurbsCurve
            Dim n = pts.Count
            If n < 2 Then Return Nothing
            Dim k(n + 1) As Double
            For i = 0 To n - 1
                k(i + 1) = If(ts Is Nothing, i, ts(i))
            Next
            k(0) = k(1) : k(n + 1) = k(n)
            Return New NurbsCurve(1, pts.ToArray(), Enumerable.Repeat(1.0, n).ToArray(), k)
        End Function
        Friend Sub SetDomain(d As Interval)
            Dim o = Domain
            If o.Length = 0 Then Return
            For i = 0 To _k.Length - 1
                _k(i) = d.T0 + (_k(i) - o.T0) / o.Length * d.Length
            Next
            Changed()
        End Sub
#End Region

#Region "Evaluation"
        Public Overrides ReadOnly Property Domain As Interval
            Get
                Return New Interval(_k(_deg), _k(_p.Length))
            End Get
        End Property
        Friend Shared Function FindSpan(k() As Double, n As Integer, p As Integer, u As Double) As Integer
            If u >= k(n) Then
                Dim s = n - 1
                While s > p AndAlso k(s) >= k(n)
                    s -= 1
                End While
                Return s
            End If
            If u <= k(p) Then
                Dim s = p
                While s < n - 1 AndAlso k(s + 1) <= k(p)
                    s += 1
                End While
                Return s
            End If
            Dim lo = p, hi = n
            While hi - lo > 1
                Dim m = (lo + hi) \ 2
                If u < k(m) Then hi = m Else lo = m
            End While
            Return lo
        End Function
        Friend Shared Function Basis(k() As Double, p As Integer, span As Integer, u As Double) As Double()
            Dim N(p) As Double, left(p) As Double, right(p) As Double
            N(0) = 1
            For j = 1 To p
                left(j) = u - k(span + 1 - j) : right(j) = k(span + j) - u
                Dim saved = 0.0
                For r = 0 To j - 1
                    Dim den = right(r + 1) + left(j - r)
                    Dim tmp = If(den = 0, 0, N(r) / den)
                    N(r) = saved + right(r + 1) * tmp
                    saved = left(j - r) * tmp
                Next
                N(j) = saved
            Next
            Return N
        End Function
        Public Overrides Function PointAt(t As Double) As Point3d
            Dim n = _p.Length
            Dim span = FindSpan(_k, n, _deg, t)
            Dim Nb = Basis(_k, _deg, span, t)
            Dim x = 0.0, y = 0.0, z = 0.0, w = 0.0
            For j = 0 To _deg
                Dim i = span - _deg + j
                Dim f = Nb(j) * _w(i)
                x += f * _p(i).X : y += f * _p(i).Y : z += f * _p(i).Z : w += f
            Next
            If w = 0 Then Return Point3d.Unset
            Return New Point3d(x / w, y / w, z / w)
        End Function
        Friend Overrides Sub Sample(pts As List(Of Point3d), ts As List(Of Double))
            Dim n = _p.Length
            Dim t0 = _k(_deg), t1 = _k(n)
            pts.Add(PointAt(t0)) : ts.Add(t0)
            For sp = _deg To n - 1
                Dim a = _k(sp), b = _k(sp + 1)
                If b <= a Then Continue For
                Dim cnt = 1
                If _deg > 1 Then
                    Dim poly = 0.0
                    For i = sp - _deg To sp - 1
                        poly += _p(i).DistanceTo(_p(i + 1))
                    Next
                    cnt = CInt(Math.Max(8, Math.Min(64, Math.Ceiling(poly / 0.5))))
                End If
                For j = 1 To cnt
                    Dim t = a + (b - a) * j / cnt
                    pts.Add(PointAt(t)) : ts.Add(t)
                Next
            Next
        End Sub
#End Region

#Region "Editing"
        Protected Overrides Function ReverseCore() As Boolean
            Array.Reverse(_p) : Array.Reverse(_w)
            Dim a = _k(0), b = _k(_k.Length - 1)
            Dim nk = _k.Select(Function(x) a + b - x).Reverse().ToArray()
            ' Rhino negates the domain on reverse
            For i = 0 To nk.Length - 1
                nk(i) = nk(i) - a - b
            Next
            _k = nk
            Return True
        End Function
        Protected Overrides Function TransformCore(xform As Transform) As Boolean
            For i = 0 To _p.Length - 1
                _p(i) = xform * _p(i)
            Next
            Return True
        End Function
        ''' <summary>Boehm knot insertion in homogeneous coordinates.</summary>
        Friend Sub InsertKnot(u As Double)
            Dim n = _p.Length, p = _deg
            Dim k = FindSpan(_k, n, p, u)
            Dim np(n) As Point3d, nw(n) As Double, nk(n + p + 1) As Double
            For i = 0 To k
                nk(i) = _k(i)
            Next
            nk(k + 1) = u
            For i = k + 1 To n + p
                nk(i + 1) = _k(i)
            Next
            For i = 0 To n
                If i <= k - p Then
                    np(i) = _p(i) : nw(i) = _w(i)
                ElseIf i >= k + 1 Then
                    np(i) = _p(i - 1) : nw(i) = _w(i - 1)
                Else
                    Dim den = _k(i + p) - _k(i)
                    Dim a = If(den = 0, 0, (u - _k(i)) / den)
                    Dim w0 = _w(i - 1), w1 = _w(i)
                    Dim w = (1 - a) * w0 + a * w1
                    Dim h = (1 - a) * w0 * New Vector3d(_p(i - 1)) + a * w1 * New Vector3d(_p(i))
                    np(i) = New Point3d(h / w) : nw(i) = w
                End If
            Next
            _p = np : _w = nw : _k = nk
            Changed()
        End Sub
        Private Function Multiplicity(u As Double) As Integer
            Return _k.Count(Function(x) x = u)
        End Function
        ''' <summary>Splits at an interior parameter into two exact pieces.</summary>
        Friend Function SplitAt(u As Double, ByRef left As NurbsCurve, ByRef right As NurbsCurve) As Boolean
            Dim d = Domain
            If u <= d.T0 OrElse u >= d.T1 Then Return False
            Dim c As New NurbsCurve(Me)
            While c.Multiplicity(u) < c._deg
                c.InsertKnot(u)
            End While
            Dim p = c._deg
            Dim r = Array.LastIndexOf(c._k, u)
            Dim idx = r - p
            left = New NurbsCurve(p, c._p.Take(idx + 1).ToArray(), c._w.Take(idx + 1).ToArray(), c._k.Take(r + 1).Concat({u}).ToArray())
            right = New NurbsCurve(p, c._p.Skip(idx).ToArray(), c._w.Skip(idx).ToArray(), {u}.Concat(c._k.Skip(r - p + 1)).ToArray())
            Return True
        End Function
        Friend Overrides Function TrimCore(t0 As Double, t1 As Double) As Curve
            Dim cur As NurbsCurve = New NurbsCurve(Me), l As NurbsCurve = Nothing, r As NurbsCurve = Nothing
            If cur.SplitAt(t1, l, r) Then cur = l
            If cur.SplitAt(t0, l, r) Then cur = r
            Return cur
        End Function
        Friend Overrides Function ChangeSeamCore(t As Double) As Boolean
            Dim l As NurbsCurve = Nothing, r As NurbsCurve = Nothing
            If Not SplitAt(t, l, r) Then Return False
            Dim j = Concatenate(New List(Of NurbsCurve) From {r, l})
            If j Is Nothing Then Return False
            CopyFrom(j)
            Return True
        End Function
        ''' <summary>Same curve at a higher degree, for degree-1 curves only (each segment as a Bezier).</summary>
        Private Function ElevateLinear(p As Integer) As NurbsCurve
            If _deg = p Then Return Me
            If _deg <> 1 Then Return Nothing
            Dim pts As New List(Of Point3d), ws As New List(Of Double), ks As New List(Of Double)
            Dim n = _p.Length
            ks.AddRange(Enumerable.Repeat(_k(1), p + 1))
            pts.Add(_p(0)) : ws.Add(1)
            For i = 0 To n - 2
                For j = 1 To p
                    pts.Add(_p(i) + (_p(i + 1) - _p(i)) * (j / CDbl(p))) : ws.Add(1)
                Next
                If i < n - 2 Then ks.AddRange(Enumerable.Repeat(_k(i + 2), p))
            Next
            ks.AddRange(Enumerable.Repeat(_k(n), p + 1))
            Return New NurbsCurve(p, pts.ToArray(), ws.ToArray(), ks.ToArray())
        End Function
        ''' <summary>Joins NURBS pieces end to start into one (Nothing if their degrees can't be matched).</summary>
        Friend Shared Function Concatenate(list As List(Of NurbsCurve)) As NurbsCurve
            If list.Any(Function(c) c Is Nothing) Then Return Nothing
            Dim p = list.Max(Function(c) c._deg)
            Dim el = list.Select(Function(c) c.ElevateLinear(p)).ToList()
            If el.Any(Function(c) c Is Nothing) Then Return Nothing
            Dim pts As New List(Of Point3d)(el(0)._p), ws As New List(Of Double)(el(0)._w), ks As New List(Of Double)(el(0)._k)
            For Each c In el.Skip(1)
                Dim endT = ks.Last()
                ks.RemoveAt(ks.Count - 1)
                Dim shift = endT - c._k(0)
                Dim f = ws.Last() / c._w(0)
                For i = 1 To c._p.Length - 1
                    pts.Add(c._p(i)) : ws.Add(c._w(i) * f)
                Next
                For i = p + 1 To c._k.Length - 1
                    ks.Add(c._k(i) + shift)
                Next
            Next
            Return New NurbsCurve(p, pts.ToArray(), ws.ToArray(), ks.ToArray())
        End Function
        ''' <summary>Least-squares fit with both ends held (Curve.Rebuild).</summary>
        Friend Shared Function Fit(curve As Curve, pointCount As Integer, degree As Integer, preserveTangents As Boolean) As NurbsCurve
            If curve Is Nothing OrElse pointCount < 2 Then Return Nothing
            Dim p = Math.Max(1, Math.Min(degree, pointCount - 1))
            Dim m = Math.Max(pointCount * 4, 200)
            Dim d = curve.Domain
            Dim q As New List(Of Point3d), us As New List(Of Double)
            Dim l = curve.GetLength()
            For i = 0 To m
                q.Add(curve.PointAt(curve.S.ParamAt(l * i / m)))
                us.Add(d.ParameterAt(i / CDbl(m)))
            Next
            Dim k = UniformKnots(pointCount, p, d.T0, d.T1)
            Dim cps = LsqFit(q, us, pointCount, p, k)
            If cps Is Nothing Then Return Nothing
            Return New NurbsCurve(p, cps, Enumerable.Repeat(1.0, pointCount).ToArray(), k)
        End Function
        Friend Shared Function LsqFit(q As IList(Of Point3d), us As IList(Of Double), n As Integer, p As Integer, k() As Double) As Point3d()
            Dim cps(n - 1) As Point3d
            cps(0) = q(0) : cps(n - 1) = q(q.Count - 1)
            If n = 2 Then Return cps
            Dim ni = n - 2
            Dim ata(ni - 1, ni - 1) As Double, atb(ni - 1, 2) As Double
            For r = 1 To q.Count - 2
                Dim span = FindSpan(k, n, p, us(r))
                Dim Nb = Basis(k, p, span, us(r))
                Dim full(n - 1) As Double
                For j = 0 To p
                    full(span - p + j) = Nb(j)
                Next
                Dim rx = q(r).X - full(0) * cps(0).X - full(n - 1) * cps(n - 1).X
                Dim ry = q(r).Y - full(0) * cps(0).Y - full(n - 1) * cps(n - 1).Y
                Dim rz = q(r).Z - full(0) * cps(0).Z - full(n - 1) * cps(n - 1).Z
                For a = Math.Max(1, span - p) To Math.Min(n - 2, span)
                    atb(a - 1, 0) += full(a) * rx : atb(a - 1, 1) += full(a) * ry : atb(a - 1, 2) += full(a) * rz
                    For b = Math.Max(1, span - p) To Math.Min(n - 2, span)
                        ata(a - 1, b - 1) += full(a) * full(b)
                    Next
                Next
            Next
            For a = 0 To ni - 1
                ata(a, a) += 0.000000000001
            Next
            Dim x = GeoUtil.Solve(ata, atb)
            If x Is Nothing Then Return Nothing
            For a = 0 To ni - 1
                cps(a + 1) = New Point3d(x(a, 0), x(a, 1), x(a, 2))
            Next
            Return cps
        End Function
#End Region

        Public Overrides Function IsPolyline() As Boolean
            Return _deg = 1
        End Function
        Public Overrides Function ToNurbsCurve() As NurbsCurve
            Return New NurbsCurve(Me)
        End Function
        Public Overrides Function Duplicate() As GeometryBase
            Return New NurbsCurve(Me)
        End Function
    End Class

    ''' <summary>List type used by Rhino for points and polylines.</summary>
    Public Class Point3dList
        Inherits Global.Rhino.Collections.RhinoList(Of Point3d)
        Public Sub New()
        End Sub
        Public Sub New(collection As IEnumerable(Of Point3d))
            MyBase.New(collection)
        End Sub
        Public ReadOnly Property BoundingBox As BoundingBox
            Get
                Return New BoundingBox(Me)
            End Get
        End Property
        Public Function ClosestIndex(testPoint As Point3d) As Integer
            Dim best = -1, bd = Double.MaxValue
            For i = 0 To Count - 1
                Dim d = Me(i).DistanceToSquared(testPoint)
                If d < bd Then bd = d : best = i
            Next
            Return best
        End Function
        Public Sub Transform(xform As Transform)
            For i = 0 To Count - 1
                Me(i) = xform * Me(i)
            Next
        End Sub
    End Class

    Public Class Polyline
        Inherits Point3dList
        Public Sub New()
        End Sub
        Public Sub New(collection As IEnumerable(Of Point3d))
            MyBase.New(collection)
        End Sub
        Public ReadOnly Property IsValid As Boolean
            Get
                ' The only zero-length check here is on the total length, so a valid-looking
                ' polyline can still contain a repeated point in the middle. RhinoCommon's
                ' Polyline.IsValid also rejects any zero-length segment.
                Return Count >= 2 AndAlso Length > 0 AndAlso Me.All(Function(p) p.IsValid)
            End Get
        End Property
        Public ReadOnly Property IsClosed As Boolean
            Get
                Return Count > 2 AndAlso Me(0).DistanceTo(Me(Count - 1)) <= RhinoMath.ZeroTolerance
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Dim l = 0.0
                For i = 1 To Count - 1
                    l += Me(i - 1).DistanceTo(Me(i))
                Next
                Return l
            End Get
        End Property
        Public ReadOnly Property SegmentCount As Integer
            Get
                Return Math.Max(0, Count - 1)
            End Get
        End Property
        Public Function SegmentAt(index As Integer) As Line
            Return New Line(Me(index), Me(index + 1))
        End Function
        Public Function GetSegments() As Line()
            Return Enumerable.Range(0, SegmentCount).Select(Function(i) SegmentAt(i)).ToArray()
        End Function
        Public Function PointAt(t As Double) As Point3d
            If Count = 0 Then Return Point3d.Unset
            Dim i = CInt(Math.Max(0, Math.Min(Count - 2, Math.Floor(t))))
            If Count = 1 Then Return Me(0)
            Return SegmentAt(i).PointAt(t - i)
        End Function
        Public Function ClosestPoint(testPoint As Point3d) As Point3d
            Dim best = Point3d.Unset, bd = Double.MaxValue
            For Each s In GetSegments()
                Dim q = s.ClosestPoint(testPoint, True)
                If q.DistanceTo(testPoint) < bd Then bd = q.DistanceTo(testPoint) : best = q
            Next
            Return best
        End Function
        Public Function RemoveNearlyEqualSubsequentPoints(tolerance As Double) As Integer
            Dim removed = 0
            Dim i = 1
            While i < Count
                If Me(i).DistanceTo(Me(i - 1)) <= tolerance Then
                    RemoveAt(i) : removed += 1
                Else
                    i += 1
                End If
            End While
            Return removed
        End Function
        Friend Sub CollapseCollinear(tolerance As Double)
            Dim i = 1
            While i < Count - 1
                If New Line(Me(i - 1), Me(i + 1)).DistanceTo(Me(i), True) <= tolerance Then RemoveAt(i) Else i += 1
            End While
        End Sub
        Public Function ToNurbsCurve() As NurbsCurve
            Return NurbsCurve.CreateFromPolylinePoints(Me, Nothing)
        End Function
        Public Function ToPolylineCurve() As PolylineCurve
            Return New PolylineCurve(Me)
        End Function
        Public Function Duplicate() As Polyline
            Return New Polyline(Me)
        End Function
        ''' <summary>Regular polygon whose edges touch the circle.</summary>
        Public Shared Function CreateCircumscribedPolygon(circle As Circle, sideCount As Integer) As Polyline
            If sideCount < 3 OrElse Not circle.IsValid Then Return Nothing
            Dim r = circle.Radius / Math.Cos(Math.PI / sideCount)
            Return RegularPolygon(circle, r, sideCount)
        End Function
        Public Shared Function CreateInscribedPolygon(circle As Circle, sideCount As Integer) As Polyline
            If sideCount < 3 OrElse Not circle.IsValid Then Return Nothing
            Return RegularPolygon(circle, circle.Radius, sideCount)
        End Function
        Private Shared Function RegularPolygon(c As Circle, r As Double, n As Integer) As Polyline
            Dim pl As New Polyline()
            For i = 0 To n
                Dim a = 2 * Math.PI * (i Mod n) / n
                pl.Add(c.Plane.PointAt(r * Math.Cos(a), r * Math.Sin(a)))
            Next
            Return pl
        End Function
    End Class

    Public Structure Circle
        Private _plane As Plane
        Private _r As Double
        Private Sub Assign(c As Circle)
            _plane = c.Plane : _r = c.Radius
        End Sub
        Public Sub New(radius As Double)
            Me.New(Plane.WorldXY, radius)
        End Sub
        Public Sub New(center As Point3d, radius As Double)
            Me.New(New Plane(center, Vector3d.XAxis, Vector3d.YAxis), radius)
        End Sub
        Public Sub New(plane As Plane, radius As Double)
            _plane = plane : _r = radius
        End Sub
        Public Sub New(plane As Plane, center As Point3d, radius As Double)
            _plane = plane : _plane.Origin = center : _r = radius
        End Sub
        ''' <summary>Circle through three points.</summary>
        Public Sub New(point1 As Point3d, point2 As Point3d, point3 As Point3d)
            Dim a = point1 - point3, b = point2 - point3
            Dim axb = Vector3d.CrossProduct(a, b)
            Dim l2 = axb * axb
            If l2 = 0 Then
                Assign(Unset) : Return
            End If
            Dim c = point3 + Vector3d.CrossProduct((a * a) * b - (b * b) * a, axb) / (2 * l2)
            _plane = New Plane(c, point1 - c, point2 - c)
            _r = c.DistanceTo(point1)
        End Sub
        Public Shared ReadOnly Property Unset As Circle
            Get
                Return New Circle(Plane.Unset, RhinoMath.UnsetValue)
            End Get
        End Property
        Public Property Plane As Plane
            Get
                Return _plane
            End Get
            Set(value As Plane)
                _plane = value
            End Set
        End Property
        Public Property Radius As Double
            Get
                Return _r
            End Get
            Set(value As Double)
                _r = value
            End Set
        End Property
        Public Property Center As Point3d
            Get
                Return _plane.Origin
            End Get
            Set(value As Point3d)
                _plane.Origin = value
            End Set
        End Property
        Public ReadOnly Property Normal As Vector3d
            Get
                Return _plane.ZAxis
            End Get
        End Property
        Public ReadOnly Property Diameter As Double
            Get
                Return 2 * _r
            End Get
        End Property
        Public ReadOnly Property Circumference As Double
            Get
                Return 2 * Math.PI * _r
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(_r) AndAlso _r > 0 AndAlso _plane.IsValid
            End Get
        End Property
        Public Function PointAt(t As Double) As Point3d
            Return _plane.PointAt(_r * Math.Cos(t), _r * Math.Sin(t))
        End Function
        Public Function TangentAt(t As Double) As Vector3d
            Return -Math.Sin(t) * _plane.XAxis + Math.Cos(t) * _plane.YAxis
        End Function
        Public Function ClosestParameter(testPoint As Point3d, ByRef t As Double) As Boolean
            Dim s, u As Double
            _plane.ClosestParameter(testPoint, s, u)
            If s = 0 AndAlso u = 0 Then t = 0 : Return False
            t = Math.Atan2(u, s)
            If t < 0 Then t += 2 * Math.PI
            Return True
        End Function
        Public Function ClosestPoint(testPoint As Point3d) As Point3d
            Dim t As Double
            ClosestParameter(testPoint, t)
            Return PointAt(t)
        End Function
        Public Function Transform(xform As Transform) As Boolean
            Dim o = _plane.Origin
            Dim sc = (xform * (o + _plane.XAxis)).DistanceTo(xform * o)
            If Not _plane.Transform(xform) Then Return False
            _r *= sc
            Return True
        End Function
        Public Function ToNurbsCurve() As NurbsCurve
            If Not IsValid Then Return Nothing
            Return NurbsCurve.CreateFromCircle(Me)
        End Function
        ''' <summary>Least-squares circle in the best-fit plane of the points.</summary>
        Public Shared Function TryFitCircleToPoints(points As IEnumerable(Of Point3d), ByRef circle As Circle) As Boolean
            Dim pts = points?.ToList()
            If pts Is Nothing OrElse pts.Count < 3 Then Return False
            Dim pl As Plane
            If Plane.FitPlaneToPoints(pts, pl) <> PlaneFitResult.Success Then Return False
            Dim a(2, 2) As Double, b(2, 0) As Double
            For Each p In pts
                Dim x, y As Double
                pl.ClosestParameter(p, x, y)
                Dim row() As Double = {x, y, 1}, rhs = -(x * x + y * y)
                For i = 0 To 2
                    For j = 0 To 2
                        a(i, j) += row(i) * row(j)
                    Next
                    b(i, 0) += row(i) * rhs
                Next
            Next
            Dim s = GeoUtil.Solve(a, b)
            If s Is Nothing Then Return False
            Dim cx = -s(0, 0) / 2, cy = -s(1, 0) / 2
            Dim r2 = cx * cx + cy * cy - s(2, 0)
            If r2 <= 0 Then Return False
            pl.Origin = pl.PointAt(cx, cy)
            circle = New Circle(pl, Math.Sqrt(r2))
            Return circle.IsValid
        End Function
    End Structure

    Public Structure Arc
        Private _plane As Plane
        Private _r As Double
        Private _a0, _a1 As Double
        Private Sub Assign(a As Arc)
            _plane = a.Plane : _r = a.Radius : _a0 = a.StartAngle : _a1 = a.EndAngle
        End Sub
        Public Sub New(circle As Circle, angleRadians As Double)
            _plane = circle.Plane : _r = circle.Radius : _a0 = 0 : _a1 = angleRadians
        End Sub
        Public Sub New(circle As Circle, angleIntervalRadians As Interval)
            _plane = circle.Plane : _r = circle.Radius : _a0 = angleIntervalRadians.T0 : _a1 = angleIntervalRadians.T1
        End Sub
        Public Sub New(plane As Plane, radius As Double, angleRadians As Double)
            _plane = plane : _r = radius : _a0 = 0 : _a1 = angleRadians
        End Sub
        Public Sub New(plane As Plane, center As Point3d, radius As Double, angleRadians As Double)
            _plane = plane : _plane.Origin = center : _r = radius : _a0 = 0 : _a1 = angleRadians
        End Sub
        ''' <summary>Arc from start through a middle point to an end point.</summary>
        Public Sub New(startPoint As Point3d, pointOnInterior As Point3d, endPoint As Point3d)
            Dim c As New Circle(startPoint, pointOnInterior, endPoint)
            If Not c.IsValid Then
                Assign(Unset) : Return
            End If
            Dim pl As New Plane(c.Center, startPoint - c.Center, pointOnInterior - c.Center)
            _plane = pl : _r = c.Radius : _a0 = 0
            Dim t As Double
            Dim c2 As New Circle(pl, _r)
            c2.ClosestParameter(endPoint, t)
            _a1 = If(t <= 0, 2 * Math.PI, t)
        End Sub
        Public Shared ReadOnly Property Unset As Arc
            Get
                Return New Arc(Plane.Unset, RhinoMath.UnsetValue, RhinoMath.UnsetValue)
            End Get
        End Property
        Public ReadOnly Property Plane As Plane
            Get
                Return _plane
            End Get
        End Property
        Public ReadOnly Property Radius As Double
            Get
                Return _r
            End Get
        End Property
        Public ReadOnly Property Center As Point3d
            Get
                Return _plane.Origin
            End Get
        End Property
        Public ReadOnly Property StartAngle As Double
            Get
                Return _a0
            End Get
        End Property
        Public ReadOnly Property EndAngle As Double
            Get
                Return _a1
            End Get
        End Property
        Public ReadOnly Property Angle As Double
            Get
                Return _a1 - _a0
            End Get
        End Property
        Public ReadOnly Property AngleDomain As Interval
            Get
                Return New Interval(_a0, _a1)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _plane.IsValid AndAlso RhinoMath.IsValidDouble(_r) AndAlso _r > 0 AndAlso Angle > 0 AndAlso Angle <= 2 * Math.PI + 0.000000001
            End Get
        End Property
        Public ReadOnly Property IsCircle As Boolean
            Get
                Return Math.Abs(Angle - 2 * Math.PI) < 0.000000001
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return _r * Angle
            End Get
        End Property
        Public Function PointAt(t As Double) As Point3d
            Return _plane.PointAt(_r * Math.Cos(t), _r * Math.Sin(t))
        End Function
        Public ReadOnly Property StartPoint As Point3d
            Get
                Return PointAt(_a0)
            End Get
        End Property
        Public ReadOnly Property MidPoint As Point3d
            Get
                Return PointAt(0.5 * (_a0 + _a1))
            End Get
        End Property
        Public ReadOnly Property EndPoint As Point3d
            Get
                Return PointAt(_a1)
            End Get
        End Property
        Public Function TangentAt(t As Double) As Vector3d
            Return -Math.Sin(t) * _plane.XAxis + Math.Cos(t) * _plane.YAxis
        End Function
        Public Function Transform(xform As Transform) As Boolean
            Dim c As New Circle(_plane, _r)
            If Not c.Transform(xform) Then Return False
            _plane = c.Plane : _r = c.Radius
            Return True
        End Function
        Public Function ToNurbsCurve() As NurbsCurve
            If Not IsValid Then Return Nothing
            Return NurbsCurve.CreateFromArc(Me)
        End Function
    End Structure

    Public Structure Ellipse
        Private _plane As Plane
        Private _r1, _r2 As Double
        Public Sub New(plane As Plane, radius1 As Double, radius2 As Double)
            _plane = plane : _r1 = radius1 : _r2 = radius2
        End Sub
        Public Property Plane As Plane
            Get
                Return _plane
            End Get
            Set(value As Plane)
                _plane = value
            End Set
        End Property
        Public Property Radius1 As Double
            Get
                Return _r1
            End Get
            Set(value As Double)
                _r1 = value
            End Set
        End Property
        Public Property Radius2 As Double
            Get
                Return _r2
            End Get
            Set(value As Double)
                _r2 = value
            End Set
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _plane.IsValid AndAlso _r1 > 0 AndAlso _r2 > 0 AndAlso RhinoMath.IsValidDouble(_r1) AndAlso RhinoMath.IsValidDouble(_r2)
            End Get
        End Property
        Public Function PointAt(t As Double) As Point3d
            Return _plane.PointAt(_r1 * Math.Cos(t), _r2 * Math.Sin(t))
        End Function
        Public Function ToNurbsCurve() As NurbsCurve
            If Not IsValid Then Return Nothing
            Dim c = New Circle(Plane.WorldXY, 1).ToNurbsCurve()
            Dim toPl = Transform.PlaneToPlane(Plane.WorldXY, _plane) * Transform.Scale(Plane.WorldXY, _r1, _r2, 1)
            c.Transform(toPl)
            Return c
        End Function
        Friend Function DistanceTo(p As Point3d) As Double
            Dim best = Double.MaxValue, bt = 0.0
            For i = 0 To 359
                Dim t = i * Math.PI / 180
                Dim d = PointAt(t).DistanceTo(p)
                If d < best Then best = d : bt = t
            Next
            Dim a = bt - Math.PI / 180, b = bt + Math.PI / 180
            For k = 1 To 40
                Dim m1 = a + (b - a) / 3, m2 = b - (b - a) / 3
                If PointAt(m1).DistanceTo(p) < PointAt(m2).DistanceTo(p) Then b = m2 Else a = m1
            Next
            Return Math.Min(best, PointAt(0.5 * (a + b)).DistanceTo(p))
        End Function
        ''' <summary>Least-squares conic in the plane, accepted when it is an ellipse.</summary>
        Friend Shared Function TryFit(pts As IEnumerable(Of Point3d), pl As Plane, ByRef e As Ellipse) As Boolean
            Dim c As Point3d = New Point3d(pts.Average(Function(p) p.X), pts.Average(Function(p) p.Y), pts.Average(Function(p) p.Z))
            pl.Origin = pl.ClosestPoint(c)
            Dim m(4, 4) As Double, r(4, 0) As Double
            For Each p In pts
                Dim x, y As Double
                pl.ClosestParameter(p, x, y)
                Dim row() As Double = {x * x, x * y, y * y, x, y}
                For i = 0 To 4
                    For j = 0 To 4
                        m(i, j) += row(i) * row(j)
                    Next
                    r(i, 0) += row(i)
                Next
            Next
            Dim s = GeoUtil.Solve(m, r)
            If s Is Nothing Then Return False
            Dim A = s(0, 0), B = s(1, 0), Cc = s(2, 0), D = s(3, 0), E2 = s(4, 0)
            Dim det = 4 * A * Cc - B * B
            If det <= 0 Then Return False
            Dim xc = (B * E2 - 2 * Cc * D) / det, yc = (B * D - 2 * A * E2) / det
            Dim f = A * xc * xc + B * xc * yc + Cc * yc * yc + D * xc + E2 * yc - 1
            Dim theta = 0.5 * Math.Atan2(B, A - Cc)
            Dim ct = Math.Cos(theta), st = Math.Sin(theta)
            Dim l1 = A * ct * ct + B * ct * st + Cc * st * st
            Dim l2 = A * st * st - B * ct * st + Cc * ct * ct
            If -f / l1 <= 0 OrElse -f / l2 <= 0 Then Return False
            Dim r1 = Math.Sqrt(-f / l1), r2 = Math.Sqrt(-f / l2)
            Dim xa = ct * pl.XAxis + st * pl.YAxis, ya = -st * pl.XAxis + ct * pl.YAxis
            If r2 > r1 Then
                Dim t = r1 : r1 = r2 : r2 = t
                Dim v = xa : xa = ya : ya = -v
            End If
            e = New Ellipse(New Plane(pl.PointAt(xc, yc), xa, ya), r1, r2)
            Return e.IsValid
        End Function
    End Structure

    Public Structure Sphere
        Private _plane As Plane
        Private _r As Double
        Public Sub New(center As Point3d, radius As Double)
            _plane = New Plane(center, Vector3d.XAxis, Vector3d.YAxis) : _r = radius
        End Sub
        Public Sub New(equatorialPlane As Plane, radius As Double)
            _plane = equatorialPlane : _r = radius
        End Sub
        Public Property Center As Point3d
            Get
                Return _plane.Origin
            End Get
            Set(value As Point3d)
                _plane.Origin = value
            End Set
        End Property
        Public Property Radius As Double
            Get
                Return _r
            End Get
            Set(value As Double)
                _r = value
            End Set
        End Property
        Public ReadOnly Property EquatorialPlane As Plane
            Get
                Return _plane
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _plane.IsValid AndAlso RhinoMath.IsValidDouble(_r) AndAlso _r > 0
            End Get
        End Property
        Public Function ClosestPoint(testPoint As Point3d) As Point3d
            Dim v = testPoint - Center
            If Not v.Unitize() Then v = _plane.XAxis
            Return Center + _r * v
        End Function
        ''' <summary>Exact rational sphere: a quarter-arc circle swept by a half-circle meridian.</summary>
        Public Function ToNurbsSurface() As NurbsSurface
            If Not IsValid Then Return Nothing
            Dim circ = New Circle(Plane.WorldXY, 1).ToNurbsCurve()
            ' meridian from south pole (-Z) to north pole (+Z), radius coordinate >= 0
            Dim merPts As New List(Of Point3d), merW As New List(Of Double)
            Dim m2 = New Arc(New Plane(Point3d.Origin, -Vector3d.YAxis, Vector3d.XAxis), 1, Math.PI).ToNurbsCurve()
            merPts.AddRange(m2._p) : merW.AddRange(m2._w)
            Dim nu = circ._p.Length, nv = merPts.Count
            Dim pts(nu - 1, nv - 1) As Point3d, w(nu - 1, nv - 1) As Double
            For i = 0 To nu - 1
                For j = 0 To nv - 1
                    Dim rr = merPts(j).X, zz = merPts(j).Y
                    pts(i, j) = New Point3d(circ._p(i).X * rr, circ._p(i).Y * rr, zz)
                    w(i, j) = circ._w(i) * merW(j)
                Next
            Next
            Dim s As New NurbsSurface(2, 2, pts, w, circ._k, m2._k)
            s.Transform(Transform.PlaneToPlane(Plane.WorldXY, _plane) * Transform.Scale(Point3d.Origin, _r))
            Return s
        End Function
        Public Function ToBrep() As Brep
            Return Brep.CreateFromSurface(ToNurbsSurface())
        End Function
    End Structure

End Namespace

Namespace Rhino.Geometry.Collections

    Public Class NurbsCurvePointList
        Implements IEnumerable(Of ControlPoint)
        Private ReadOnly _c As NurbsCurve
        Friend Sub New(c As NurbsCurve)
            _c = c
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _c._p.Length
            End Get
        End Property
        Default Public Property Item(index As Integer) As ControlPoint
            Get
                Return New ControlPoint(_c._p(index), _c._w(index))
            End Get
            Set(value As ControlPoint)
                _c._p(index) = value.Location : _c._w(index) = value.Weight : _c.Touch()
            End Set
        End Property
        Public Function SetPoint(index As Integer, point As Point3d) As Boolean
            _c._p(index) = point : _c.Touch()
            Return True
        End Function
        Public Function SetPoint(index As Integer, point As Point3d, weight As Double) As Boolean
            _c._p(index) = point : _c._w(index) = weight : _c.Touch()
            Return True
        End Function
        Public Function GetPoint(index As Integer, ByRef point As Point3d) As Boolean
            point = _c._p(index)
            Return True
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ControlPoint) Implements IEnumerable(Of ControlPoint).GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) Item(i)).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Knots in Rhino's convention (without the two outermost clamping knots).</summary>
    Public Class NurbsCurveKnotList
        Implements IEnumerable(Of Double)
        Private ReadOnly _c As NurbsCurve
        Friend Sub New(c As NurbsCurve)
            _c = c
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _c._k.Length - 2
            End Get
        End Property
        ''' <summary>
        ''' This indexer is read-only in the stub, so knots can't be edited through it.
        ''' RhinoCommon's NurbsCurveKnotList indexer also has a setter.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As Double
            Get
                Return _c._k(index + 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of Double) Implements IEnumerable(Of Double).GetEnumerator
            Return _c._k.Skip(1).Take(Count).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Rhino.Collections

    Public Class RhinoList(Of T)
        Inherits List(Of T)
        Public Sub New()
        End Sub
        Public Sub New(collection As IEnumerable(Of T))
            MyBase.New(collection)
        End Sub
        Public ReadOnly Property First As T
            Get
                Return If(Count > 0, Me(0), Nothing)
            End Get
        End Property
        Public ReadOnly Property Last As T
            Get
                Return If(Count > 0, Me(Count - 1), Nothing)
            End Get
        End Property
    End Class

End Namespace
