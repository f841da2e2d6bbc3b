Imports Rhino.DocObjects
Imports Rhino.Geometry.Intersect
Imports Rhino.Runtime

''' <summary>
''' lib.rhino.net geometry jobs: the bottom outline analysis of lib_BottomCurve on a made-up foot, the
''' curve and point helpers of lib_Curve and lib_Geometry, casts, and the 3D jobs of lib_3d.
''' </summary>
Public Class GeometryTests
    ''' <summary>
    ''' Tol is passed as the distance tolerance and AngTol as the angle tolerance to the
    ''' lib_BottomCurve calls.
    ''' </summary>
    Private Const Tol As Double = 0.1
    Private Const AngTol As Double = 1.0

    ''' <summary>A right foot seen from above: heel at X = 0, toe tip near X = 259, arch and big toe on +Y.</summary>
    Private Shared Function FootOutline() As Curve
        ' Fifteen X,Y pairs used as control points of a closed degree-3 curve. The curve does not
        ' pass through them, so the tests measure its bounding box and do not use the raw extremes
        ' -2 and 264.
        Dim xy = {-2, 0, 0, -22, 15, -33, 60, -36, 120, -40, 170, -46, 220, -38, 252, -15, 264, 10, 245, 38, 190, 52, 130, 30, 70, 30, 15, 33, 0, 22}
        Return NurbsCurve.Create(True, 3, Enumerable.Range(0, xy.Length \ 2).Select(Function(i) New Point3d(xy(2 * i), xy(2 * i + 1), 0)))
    End Function

    ''' <summary>
    ''' Distance from p to its closest point on c, used to check that a result lies on the curve.
    ''' </summary>
    Private Shared Function Dist(c As Curve, p As Point3d) As Double
        Dim t As Double
        c.ClosestPoint(p, t)
        Return c.PointAt(t).DistanceTo(p)
    End Function

    ''' <summary>Midpoint of the outline's two crossings with the line X = x.</summary>
    Private Shared Function MidAcross(c As Curve, x As Double) As Point3d
        ' The vertical segment spans Y from -500 to 500, far wider than the outline, so any X
        ' inside the outline should give exactly two crossings.
        Dim hits = Intersection.CurveLine(c, New Line(New Point3d(x, -500, 0), New Point3d(x, 500, 0)), Tol, Tol)
        Assert.Equal(2, hits.Count)
        Return (hits(0).PointA + hits(1).PointA) / 2
    End Function

    ''' <summary>
    ''' Rotates a copy about an axis through the world origin, leaving the caller's curve unchanged.
    ''' </summary>
    Private Shared Function Rotated(c As Curve, degrees As Double, axis As Vector3d) As Curve
        Dim r = c.DuplicateCurve()
        r.Rotate(RhinoMath.ToRadians(degrees), axis, Point3d.Origin)
        Return r
    End Function

    Private Shared Function NewDoc() As RhinoDoc
        HostUtils.SetActiveDoc(New RhinoDoc())
        Return RhinoDoc.ActiveDoc
    End Function

#Region "lib_BottomCurve"
    <Fact>
    Public Sub BottomCurve_AxesRunHeelToToeAndMachineMiddleStartsAtTheirCrossing()
        ' The tight bounding box gives the real heel and toe X, and len is its X extent.
        Dim f = FootOutline(), bb = f.GetBoundingBox(True), len = bb.Max.X - bb.Min.X
        Dim opt, heel, mid As Line
        Assert.True(lib_BottomCurve.OpticalAxis(f, opt, Tol, AngTol))
        Assert.True(lib_BottomCurve.HeelAxis(f, heel, Tol, AngTol))
        Assert.True(lib_BottomCurve.MachineMiddle(f, mid, Tol, AngTol))
        ' Every endpoint of the three lines must lie on the outline within Tol.
        For Each p In {opt.From, opt.To, heel.From, heel.To, mid.From, mid.To}
            Assert.InRange(Dist(f, p), 0, Tol)
        Next
        ' the optical axis joins the heel and toe extremes
        Assert.True(opt.From.X < bb.Min.X + 0.5 AndAlso opt.To.X > bb.Max.X - 0.5)
        ' the heel axis runs through the middle of the heel at an eighth and a quarter of the length
        Assert.InRange(heel.DistanceTo(MidAcross(f, bb.Min.X + len / 8), False), 0, 0.5)
        ' DistanceTo with False measures to the infinite line, so the heel axis only has to point
        ' through these midpoints.
        Assert.InRange(heel.DistanceTo(MidAcross(f, bb.Min.X + len / 4), False), 0, 0.5)
        Dim a, b As Double
        ' LineLine gives parameters on the infinite lines. The point at a on the heel axis is
        ' where the two axes cross, and the machine middle must pass through it.
        Assert.True(Intersection.LineLine(heel, opt, a, b))
        Assert.InRange(mid.DistanceTo(heel.PointAt(a), False), 0, Tol)
    End Sub

    <Fact>
    Public Sub BottomCurve_DirectionAndFootSideFollowTheOutline()
        Dim f = FootOutline()
        ' Heel to toe along +X gives X. Rotating by 180° gives XReversed and by 90° gives Y.
        Assert.Equal(eFootDirection.X, lib_BottomCurve.Direction(f, Tol))
        Assert.Equal(eFootDirection.XReversed, lib_BottomCurve.Direction(Rotated(f, 180, Vector3d.ZAxis), Tol))
        Assert.Equal(eFootDirection.Y, lib_BottomCurve.Direction(Rotated(f, 90, Vector3d.ZAxis), Tol))
        ' Rotation keeps the side. Mirroring in the ZX plane flips Y, which moves the arch to -Y
        ' and gives Left.
        Assert.Equal(eFootSide.Right, lib_BottomCurve.Foot(f, Tol))
        Assert.Equal(eFootSide.Right, lib_BottomCurve.Foot(Rotated(f, 180, Vector3d.ZAxis), Tol))
        Dim mirrored = f.DuplicateCurve()
        mirrored.Transform(Transform.Mirror(Plane.WorldZX))
        Assert.Equal(eFootSide.Left, lib_BottomCurve.Foot(mirrored, Tol))
    End Sub

    <Fact>
    Public Sub BottomCurve_QuadrantsAreHeelAndToeExtremesAndSplitThere()
        Dim f = FootOutline(), bb = f.GetBoundingBox(True)
        ' The two points come back in order: the heel extreme at minimum X first, then the toe
        ' extreme at maximum X.
        Dim q = lib_BottomCurve.GetXQuadrants(f, Tol)
        Assert.Equal(2, q.Count)
        Assert.InRange(q(0).X, bb.Min.X, bb.Min.X + Tol)
        Assert.InRange(q(1).X, bb.Max.X - Tol, bb.Max.X + Tol)
        Assert.InRange(Dist(f, q(0)) + Dist(f, q(1)), 0, Tol)
        Dim parts = lib_BottomCurve.SplitAtQuadrants(f, Tol, AngTol)
        Assert.Equal(2, parts.Count)
        ' Splitting loses no length. The sum is compared rounded to one decimal place.
        Assert.Equal(f.GetLength(), parts.Sum(Function(c) c.GetLength()), 1)
        For Each c In parts
            Assert.InRange(Math.Min(c.PointAtStart.DistanceTo(q(0)), c.PointAtStart.DistanceTo(q(1))), 0, Tol)
            Assert.InRange(Math.Min(c.PointAtEnd.DistanceTo(q(0)), c.PointAtEnd.DistanceTo(q(1))), 0, Tol)
            ' Each part runs from heel to toe along one side, so its ends are more than 200 apart
            ' and neither part is a short sliver.
            Assert.True(c.PointAtStart.DistanceTo(c.PointAtEnd) > 200)
        Next
    End Sub

    <Fact>
    Public Sub BottomCurve_MiddleCurveRunsFromTheHeelAxisToTheToe()
        Dim f = FootOutline()
        Dim heel As Line
        Assert.True(lib_BottomCurve.HeelAxis(f, heel, Tol, AngTol))
        Dim toe = lib_BottomCurve.GetXQuadrants(f, Tol)(1)
        Dim mc = lib_BottomCurve.MiddleCurve(f, 0, Tol, AngTol)
        ' The middle curve starts at the start of the heel axis and ends at the toe extreme.
        Assert.InRange(mc.PointAtStart.DistanceTo(heel.From), 0, Tol)
        Assert.InRange(mc.PointAtEnd.DistanceTo(toe), 0, Tol)
        ' straight along the heel axis at the heel, a straight line into the toe
        Assert.InRange(heel.DistanceTo(mc.PointAtLength(20), False), 0, Tol)
        ' The point 20 from the end lies on the segment from the point 40 from the end to the toe,
        ' so the last stretch is straight.
        Assert.InRange(New Line(mc.PointAtLength(mc.GetLength() - 40), toe).DistanceTo(mc.PointAtLength(mc.GetLength() - 20), True), 0, Tol)
    End Sub

    <Fact>
    Public Sub BottomCurve_TiltOrientLiesInATiltedOutline()
        ' Tilting by 5° about X moves the outline's plane normal by the same rotation, as computed
        ' into n.
        Dim f = Rotated(FootOutline(), 5, Vector3d.XAxis)
        Dim pl = lib_BottomCurve.TiltOrient(f, Tol)
        Assert.True(pl.IsValid)
        Dim n = Vector3d.ZAxis
        n.Transform(Transform.Rotation(RhinoMath.ToRadians(5), Vector3d.XAxis, Point3d.Origin))
        ' An absolute dot product near 1 accepts the normal in either direction.
        Assert.InRange(Math.Abs(pl.ZAxis * n), 0.99999, 1.00001)
        ' The plane's X axis must be almost perpendicular to world X, with an absolute dot product
        ' of at most 0.01.
        Assert.InRange(Math.Abs(pl.XAxis * Vector3d.XAxis), 0, 0.01)
        Assert.InRange(Math.Abs(pl.DistanceTo(f.PointAtNormalizedLength(0.3))), 0, Tol)
    End Sub

    <Fact>
    Public Sub BottomCurve_UnrollStretchesTheOutlineToTheSideViewLength()
        Dim f = FootOutline(), bb = f.GetBoundingBox(True)
        ' A side profile in the XZ plane running from X = -10 to 280, so it covers the outline's
        ' whole X range.
        Dim side = NurbsCurve.Create(False, 3, {New Point3d(-10, 0, 25), New Point3d(60, 0, 0), New Point3d(140, 0, 5), New Point3d(200, 0, 15), New Point3d(280, 0, 30)})
        ' Unroll changes its input curves: callers pass duplicates
        Dim flat = lib_BottomCurve.Unroll(f.DuplicateCurve(), side.DuplicateCurve(), 20, Tol, AngTol)
        ' These are the side curve's parameters where it crosses vertical planes at the heel and
        ' toe X of the outline.
        Dim t0 = Intersection.CurvePlane(side, New Plane(bb.Min, Vector3d.XAxis), Tol)(0).ParameterA
        Dim t1 = Intersection.CurvePlane(side, New Plane(bb.Max, Vector3d.XAxis), Tol)(0).ParameterA
        Dim fb = flat.GetBoundingBox(True)
        ' The flat outline's length must equal the side curve's arc length between heel and toe.
        ' Its width stays the outline's width, and both are compared rounded to whole units.
        Assert.Equal(side.GetLength(New Interval(t0, t1)), fb.Max.X - fb.Min.X, 0)
        Assert.Equal(bb.Max.Y - bb.Min.Y, fb.Max.Y - fb.Min.Y, 0)
        Assert.True(flat.IsPlanar(Tol))
    End Sub
#End Region

#Region "lib_Curve, lib_Geometry"
    <Fact>
    Public Sub Curve_PlaneAndExtendToIntersect()
        ' The outline is tilted 20° about Y, and the fitted plane's normal must follow the same
        ' rotation.
        Dim pl = lib_Curve.Plane(Rotated(FootOutline(), 20, Vector3d.YAxis), Tol)
        Dim n = Vector3d.ZAxis
        n.Transform(Transform.Rotation(RhinoMath.ToRadians(20), Vector3d.YAxis, Point3d.Origin))
        Assert.InRange(Math.Abs(pl.ZAxis * n), 0.99999, 1.00001)
        Dim c = New Circle(10).ToNurbsCurve()
        ' A circle of radius 10 at the origin, crossed from (3,4) along X, is hit at X =
        ' ±√(100−16) = ±√84.
        Assert.Equal(2, lib_Curve.ExtendToIntersect(c, New Point3d(3, 4, 0), eAxisDirection.X, False).Count)
        ' With True only one point comes back. (√84, 4, 0) is both the hit on the +X side and the
        ' nearer one, 6.2 away against 12.2.
        Dim near = lib_Curve.ExtendToIntersect(c, New Point3d(3, 4, 0), eAxisDirection.X, True).Single()
        Assert.InRange(near.DistanceTo(New Point3d(Math.Sqrt(84), 4, 0)), 0, 0.001)
        ' The point's Z of 7 is dropped into WorldXY. From (0,-3) the hits are Y = 10, 13 away,
        ' and Y = -10, 7 away, and -10 is expected.
        Dim below = lib_Curve.ExtendToIntersect(c, New Point3d(0, -3, 7), eAxisDirection.Y, True, Plane.WorldXY).Single()
        Assert.InRange(below.DistanceTo(New Point3d(0, -10, 0)), 0, 0.001)
    End Sub

    <Fact>
    Public Sub Curve_FarthestPointsCornersAndPairs()
        Dim c = New Circle(10).ToNurbsCurve()
        Assert.InRange(lib_Curve.FarthestPoint(New Point3d(3, 0, 0), c, Tol).DistanceTo(New Point3d(-10, 0, 0)), 0, 0.01)
        ' Unlike the lib_Geometry version below, an off-plane point still gives a result here,
        ' with a looser tolerance.
        Assert.InRange(lib_Curve.FarthestPoint(New Point3d(0, 4, -6), c, Tol).DistanceTo(New Point3d(0, -10, 0)), 0, 0.1)
        ' The corner (20,30,0) is the one farthest from the origin.
        Dim square As New Polyline({New Point3d(-20, -20, 0), New Point3d(20, -20, 0), New Point3d(20, 30, 0), New Point3d(-20, 20, 0)})
        Dim d As Double
        ' Index 2 is (20,30). Its distance beyond the circle is √1300 − 10 ≈ 26.06.
        Assert.Equal(2, lib_Curve.FarthestCorner(New List(Of Curve) From {c}, square, d))
        Assert.Equal(New Point3d(20, 30, 0).DistanceTo(Point3d.Origin) - 10, d, 3)
        Dim ia, ib As Integer
        Assert.True(lib_Curve.FarthestPoints(square.ToList(), ia, ib))
        ' Corners 0 and 2 are √4100 ≈ 64.0 apart. Corners 1 and 3 are only √3200 ≈ 56.6 apart.
        Assert.Equal({0, 2}, {ia, ib})
    End Sub

    <Fact>
    Public Sub Geometry_ClosestAndFarthestPointsAndAverageLine()
        Dim pa, pb As Point3d
        Assert.True(lib_Geometry.ClosestPointsBetweenInfiniteLines(New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)), New Line(New Point3d(5, 3, 2), New Point3d(5, 4, 2)), pa, pb))
        ' The X axis and the line x = 5, z = 2 along Y are closest at (5,0,0) and (5,0,2).
        Assert.InRange(pa.DistanceTo(New Point3d(5, 0, 0)) + pb.DistanceTo(New Point3d(5, 0, 2)), 0, 0.000000001)
        Dim c = New Circle(10).ToNurbsCurve()
        Assert.InRange(lib_Geometry.FarthestPoint(New Point3d(0, 3, 0), c, Tol).DistanceTo(New Point3d(0, -10, 0)), 0, 0.01)
        ' A point 5 below the circle's plane gives an invalid point here, unlike
        ' lib_Curve.FarthestPoint.
        Assert.False(lib_Geometry.FarthestPoint(New Point3d(0, 3, -5), c, Tol).IsValid)
        Dim box = Mesh.CreateFromBox(New BoundingBox(New Point3d(0, 0, 0), New Point3d(10, 20, 30)), 1, 1, 1)
        Dim far As Double
        ' The farthest corner from (1,2,3) is (10,20,30), at √(81+324+729) = √1134 ≈ 33.7.
        Assert.Equal(New Point3d(10, 20, 30), lib_Geometry.FarthestPoint(New Point3d(1, 2, 3), box, far))
        Assert.Equal(New Point3d(9, 18, 27).DistanceTo(Point3d.Origin), far, 9)
        ' Mesh to mesh: the longest gap from a vertex of the second mesh to the first.
        Dim gap = lib_Geometry.FarthestPoint(box, Mesh.CreateFromBox(New BoundingBox(New Point3d(8, 18, 28), New Point3d(12, 22, 32)), 1, 1, 1))
        Assert.InRange(gap.From.DistanceTo(New Point3d(10, 20, 30)) + gap.To.DistanceTo(New Point3d(12, 22, 32)), 0, 0.000001)
        Dim avg = lib_Geometry.LineAverage(New List(Of Line) From {New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)), New Line(New Point3d(0, 2, 4), New Point3d(10, 2, 0))})
        ' The endpoints are averaged in pairs: (0,0,0) with (0,2,4) gives (0,1,2), and (10,0,0)
        ' with (10,2,0) gives (10,1,0).
        Assert.Equal(New Line(New Point3d(0, 1, 2), New Point3d(10, 1, 0)), avg)
    End Sub

    <Fact>
    Public Sub Curve_SortCircleAndPolarSort()
        Dim circle As New Circle(New Point3d(5, 5, 0), 3)
        Dim angles = {200, 20, 290, 110, 45, 160}
        ' The points lie on a circle of radius 3 around (5,5) and are given in scrambled angle
        ' order.
        Dim pts = angles.Select(Function(a) circle.PointAt(RhinoMath.ToRadians(a))).ToList()
        Dim fit = lib_Curve.SortCircle(pts)
        Assert.InRange(fit.Center.DistanceTo(circle.Center), 0, 0.000001)
        Assert.Equal(3, fit.Radius, 6)
        Dim sorted = lib_Curve.PolarSort(circle, pts)
        ' PolarSort orders the points by their angle on the circle, starting from its zero angle.
        Assert.Equal({20, 45, 110, 160, 200, 290}.Select(Function(a) circle.PointAt(RhinoMath.ToRadians(a))), sorted)
        Dim late = New Arc(circle, New Interval(RhinoMath.ToRadians(200), RhinoMath.ToRadians(250))).ToNurbsCurve()
        Dim early = New Arc(circle, New Interval(RhinoMath.ToRadians(30), RhinoMath.ToRadians(80))).ToNurbsCurve()
        early.Reverse()
        ' The arc at 30°–80° comes first, and Assert.Same shows it is the same object. Its start
        ' is back at 30°, so the reversed arc is turned round in place.
        Dim curves = lib_Curve.PolarSort(circle, New List(Of Curve) From {late, early})
        Assert.Same(early, curves(0))
        Assert.InRange(early.PointAtStart.DistanceTo(circle.PointAt(RhinoMath.ToRadians(30))), 0, 0.000001)
    End Sub

    <Fact>
    Public Sub Curve_DivideByGrowingSpacingAndRebuildWithinTolerance()
        Dim p = lib_Curve.DivideByCountVariableLength(New LineCurve(New Point3d(0, 0, 0), New Point3d(36.4, 0, 0)), 4, 20.0)
        ' The expected gaps are 10, 12 and 14.4, each 1.2 times the one before, adding up to 36.4.
        Assert.Equal({0, 10, 22, 36.4}, p.Select(Function(q) Math.Round(q.X, 9)))
        p = lib_Curve.DivideByCountVariableLength(New LineCurve(New Point3d(0, 0, 0), New Point3d(0, 30, 0)), 5, 1.0, 8.0)
        ' Here the gaps are 2, 4, 8 and 16, each double the one before, adding up to 30.
        Assert.Equal({0.0, 2, 6, 14, 30}, p.Select(Function(q) Math.Round(q.Y, 9)))
        Dim wave As New PolylineCurve(Enumerable.Range(0, 101).Select(Function(i) New Point3d(i, 5 * Math.Sin(i / 10.0), 0)))
        ' A sine wave sampled at 101 vertices. The degree-3 rebuild must use 4 to 40 control
        ' points and stay within Tol of every vertex.
        Dim rebuilt = lib_Curve.RebuildWithTolerance(wave.DuplicateCurve(), Tol, 3)
        Assert.InRange(rebuilt.ToNurbsCurve().Points.Count, 4, 40)
        Assert.InRange(Enumerable.Range(0, 101).Max(Function(i) Dist(rebuilt, wave.PointAt(i))), 0, Tol)
        ' Flat, then bending: a rebuild within tolerance is kept though the last one tried is not.
        Dim bend As New PolylineCurve(Enumerable.Range(0, 101).Select(Function(i) New Point3d(i, If(i < 50, 0, 5 - 5 * Math.Cos((i - 50) / 10.0)), 0)))
        ' The curve is flat up to X = 50 and then bends upward. The degree-3 result shows that a
        ' rebuild within tolerance is returned.
        Assert.Equal(3, lib_Curve.RebuildWithTolerance(bend, Tol, 3).ToNurbsCurve().Degree)
    End Sub
#End Region

#Region "lib_Cast, lib_3d"
    <Fact>
    Public Sub Cast_CopiesOfTheRightTypeOrNothing()
        Dim doc = NewDoc()
        Dim ln = doc.Objects.FindId(doc.Objects.AddLine(New Line(New Point3d(0, 0, 0), New Point3d(5, 0, 0))))
        Dim bent = doc.Objects.FindId(doc.Objects.AddPolyline({New Point3d(0, 0, 0), New Point3d(5, 0, 0), New Point3d(5, 5, 0)}))
        Assert.Equal(New Line(New Point3d(0, 0, 0), New Point3d(5, 0, 0)), lib_Cast.Line(ln))
        ' A polyline with a corner is no line, so the cast gives an invalid line.
        Assert.False(lib_Cast.Line(bent).IsValid)
        Dim copy = lib_Cast.Curve(ln)
        ' Moving the cast curve leaves the document object at Z = 0, so the cast returned a copy.
        copy.Translate(New Vector3d(0, 0, 1))
        Assert.Equal(0.0, CType(ln.Geometry, Curve).PointAtStart.Z)
        Assert.Null(lib_Cast.Mesh(ln))
        Assert.Equal(New Point3d(5, 5, 0), lib_Cast.Curve(New Polyline({New Point3d(0, 0, 0), New Point3d(5, 0, 0), New Point3d(5, 5, 0)})).PointAtEnd)
        Dim s1 = Surface.CreateExtrusion(CType(ln.Geometry, Curve), New Vector3d(0, 0, 3)), s2 = Surface.CreateExtrusion(CType(bent.Geometry, Curve), New Vector3d(0, 0, 1))
        ' The two extrusions, which share the first segment, must come back as one brep with two
        ' faces.
        Assert.Equal(2, lib_Cast.Brep(New List(Of Surface) From {s1, s2}, Tol).Faces.Count)
        ' An object of a block's geometry gives the block's definition.
        doc.InstanceDefinitions.Add("Heel", "", Point3d.Origin, {New LineCurve(New Point3d(0, 0, 0), New Point3d(5, 0, 0))})
        Dim def = doc.InstanceDefinitions.Single()
        Assert.Same(def, lib_Cast.InstanceDefinition(def.GetObjects()(0)))
    End Sub

    <Fact>
    Public Sub Drape_SphereWrapsTheOutermostOfMeshAndBrep()
        ' Box corners reach √75 ≈ 8.66, beyond the sphere of radius 6, while the box faces at 5
        ' lie inside it. The drape must rest on whichever surface is outermost.
        Dim box = Mesh.CreateFromBox(New BoundingBox(New Point3d(-5, -5, -5), New Point3d(5, 5, 5)), 1, 1, 1)
        Dim ball = New Sphere(Point3d.Origin, 6).ToBrep()
        Dim drape = lib_3d.DrapeSphere(New List(Of GeometryBase) From {box, ball}, 2, 0.01)
        ' The drape has as many vertices as a quad sphere of density 2.
        Assert.Equal(Mesh.CreateQuadSphere(New Sphere(Point3d.Origin, 1), 2).Vertices.Count, drape.Vertices.Count)
        For Each v In drape.Vertices
            ' edge is the largest absolute coordinate, which equals 5 on the box surface. Every
            ' vertex must be at radius 6 or more and at edge 5 or more, and it must touch one of
            ' the two objects.
            Dim r = New Point3d(v).DistanceTo(Point3d.Origin), edge = Math.Max(Math.Abs(v.X), Math.Max(Math.Abs(v.Y), Math.Abs(v.Z)))
            Assert.True(r >= 6 - 0.05 AndAlso edge >= 5 - 0.001, $"{v} lies inside")
            Assert.True(Math.Abs(r - 6) < 0.05 OrElse Math.Abs(edge - 5) < 0.001, $"{v} is off both objects")
        Next
    End Sub

    <Fact>
    Public Sub NormalAt_NearestObjectGivesPointAndNormal()
        NewDoc()
        Dim objs As New List(Of GeometryBase) From {Mesh.CreateFromBox(New BoundingBox(New Point3d(0, 0, 0), New Point3d(10, 10, 10)), 2, 2, 2), New Sphere(New Point3d(30, 0, 5), 5).ToBrep()}
        Dim p As Point3d
        ' The nearest object to (4,6,12) is the box's top face at (4,6,10), where the normal is
        ' +Z.
        Dim n = lib_3d.NormalAt(New Point3d(4, 6, 12), objs, p, Tol)
        Assert.InRange(p.DistanceTo(New Point3d(4, 6, 10)), 0, 0.000001)
        Assert.InRange(n * Vector3d.ZAxis, 0.999999, 1)
        ' (38,6,5) is (8,6,0) from the sphere's center, 10 away. The nearest point is the center
        ' plus 5·(0.8,0.6,0), which is (34,3,5), with that unit vector as the normal.
        n = lib_3d.NormalAt(New Point3d(38, 6, 5), objs, p, Tol)
        Assert.InRange(p.DistanceTo(New Point3d(34, 3, 5)), 0, 0.01)
        Assert.InRange(n * New Vector3d(0.8, 0.6, 0), 0.9999, 1)
    End Sub

    <Fact>
    Public Sub ExtractSection_GoesRoundTheCutInOrder()
        ' A quad-sphere mesh of radius 10 is cut by a square at Z = 3.
        Dim last = Mesh.CreateQuadSphere(New Sphere(Point3d.Origin, 10), 3)
        Dim cutter As New Mesh()
        For Each xy In {(-20, -20), (20, -20), (20, 20), (-20, 20)}
            cutter.Vertices.Add(xy.Item1, xy.Item2, 3)
        Next
        cutter.Faces.AddFace(0, 1, 2, 3)
        Dim section = lib_3d.ExtractSection(last, cutter, 0.01)
        Assert.InRange(section.Count, 16, 1000)
        Dim turn = 0.0
        For i = 0 To section.Count - 1
            Assert.Equal(3, section(i).Z, 6)
            ' On the true sphere the cut has radius √(100−9) = √91 ≈ 9.54. The mesh facets lie
            ' inside the sphere, hence the lower bound of 9.3.
            Assert.InRange(New Point3d(section(i).X, section(i).Y, 0).DistanceTo(Point3d.Origin), 9.3, Math.Sqrt(91) + 0.000001)
            ' Each step's angle in WorldXY runs from 0 to 2π, so a step backwards would add almost
            ' 2π. A single turn in one direction adds up to just under 2π, because the step from
            ' the last point back to the first is not counted.
            If i > 0 Then turn += Vector3d.VectorAngle(New Vector3d(section(i - 1)), New Vector3d(section(i)), Plane.WorldXY) Mod (2 * Math.PI)
        Next
        Assert.True(turn < 2 * Math.PI, "the points go round once")
        Assert.True(turn > 1.8 * Math.PI, "the points go round once")
    End Sub

    <Fact>
    Public Sub Cage_ScriptsTheCageEditAndReturnsTheNewCage()
        Dim doc = NewDoc()
        Dim scripts As New List(Of String)
        ' Stands in for the host: a CageEdit script fails when nothing is selected and otherwise
        ' adds one morph control object.
        HostUtils.ScriptRunner = Function(script, echo)
                                     scripts.Add(script)
                                     ' the host cages the selected objects
                                     If Not script.Contains("_CageEdit") Then Return True
                                     If Not doc.Objects.Any(Function(o) o.IsSelected(False) > 0) Then Return False
                                     doc.Objects.Add(New MorphControl())
                                     Return True
                                 End Function
        Try
            Dim foot = doc.Objects.FindId(doc.Objects.AddCurve(FootOutline()))
            Dim box = New BoundingBox(New Point3d(0, -45.25, 0), New Point3d(260, 50, 80))
            ' The result must be a new morph control made by a CageEdit that ran with the foot
            ' selected.
            Dim flat = lib_3d.CageRectangle_Script(New List(Of RhinoObject) From {foot}, True, box, New Point2d(4, 2), 1)
            Assert.Equal(ObjectType.MorphControl, flat.ObjectType)
            ' Z is flattened to 0 for the rectangle, and -45.25 appears with one decimal as -45.2.
            ' Four U points go with degree 3 and two V points with degree 1.
            Assert.Contains("_Deformation=_Accurate _Rectangle 0.0,-45.2,0.0 260.0,50.0,0.0 _UPointCount=4 _VPointCount=2 _UDegree=3 _VDegree=1", scripts.Last())
            Dim cage = lib_3d.CageBoundingBox_Script(New List(Of RhinoObject) From {foot}, False, box, New Point3d(3, 1, 5), 0)
            Assert.Equal(ObjectType.MorphControl, cage.ObjectType)
            Assert.NotEqual(flat.Id, cage.Id)
            ' The expected degrees are one less than each count, capped at 3, so 5 Z points give
            ' degree 3. A Y count of 1 is expected as 2.
            Assert.Contains("_XPointCount=3 _YPointCount=2 _ZPointCount=5 _XDegree=2 _YDegree=1 _ZDegree=3", scripts.Last())
            ' The foot must be deselected once both cage scripts have run.
            Assert.Equal(0, foot.IsSelected(False))
        Finally
            ' Clears the runner so later tests do not record into this test's list.
            HostUtils.ScriptRunner = Nothing
        End Try
    End Sub
#End Region

End Class
