''' <summary>
''' The machining operations, run through md_Plugin's dispatch behind the licence gate: each
''' toolpath checked against its input.
''' </summary>
<Collection("PlugIn")>
Public Class MachiningTests

    ''' <summary>
    ''' The shared fixture is handed in by the xUnit collection "PlugIn".
    ''' </summary>
    Private ReadOnly _Fixture As PlugInFixture

    Public Sub New(ivFixture As PlugInFixture)
        _Fixture = ivFixture
    End Sub

    ''' <summary>
    ''' A last document ("body" is the box 0,-50,0 - 265,50,120) with a 40 mm square "square" at
    ''' Z 10, the tools T1 flat 6, T2 drill 5, T3 tap 6, T4 saw 100, T5 knife, T6 engraver 1 and
    ''' the station "Mill M".
    ''' </summary>
    Private Shared Function NewMachiningDocument() As RhinoDoc
        Dim vDoc = PlugInFixture.NewLastDocument()
        vDoc.Objects.AddPolyline({New Point3d(0, 0, 10), New Point3d(40, 0, 10), New Point3d(40, 40, 10), New Point3d(0, 40, 10), New Point3d(0, 0, 10)}, New DocObjects.ObjectAttributes With {.Name = "square"})
        ' Each Add gives a number, a name, a type and four values. The post output later shows
        ' T1's 1000 as the feed F1000 and its 12000 as the spindle speed S12000, and T2's 100 as
        ' the drill feed F100.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsTools", "Add 1 Flat flat 6 50 1000 12000 Add 2 Drill drill 5 60 100 3000 Add 3 Tap tap 6 60 100 500 " &
                                                                      "Add 4 Saw saw 100 10 800 3000 Add 5 Knife knife 10 30 2000 0 Add 6 Engraver engraver 1 20 600 18000 _Enter"))
        ' Toolpath layers are grouped under this station's name, and lsPost writes the station's
        ' program.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsAddStation", """Mill M"" ISO"))
        Return vDoc
    End Function

    Private Shared Function AddCircle(ivDoc As RhinoDoc, ivName As String, ivCenter As Point3d, ivRadius As Double) As Guid
        ' The circle lies in a plane parallel to XY through the centre, and its id is returned.
        Return ivDoc.Objects.AddCurve(New ArcCurve(New Circle(ivCenter, ivRadius)), New DocObjects.ObjectAttributes With {.Name = ivName})
    End Function

    ''' <summary>
    ''' The toolpaths of an operation of the station "Mill M".
    ''' </summary>
    Private Shared Function Paths(ivDoc As RhinoDoc, ivOperation As String) As List(Of Polyline)
        ' Each curve on the operation's layer is turned into a polyline, and the list keeps the
        ' layer's object order.
        Return PlugInFixture.OnLayer(ivDoc, $"Lasts Studio::Toolpaths::Mill M::{ivOperation}").Select(Function(o) md_Production.ToPolyline(CType(o.Geometry, Curve))).ToList
    End Function

    Private Shared Function Box(ivPath As Polyline) As BoundingBox
        Return New BoundingBox(ivPath)
    End Function

    <Fact>
    Public Sub Profiling_ASquareOutsideIsTheSquareGrownByTheToolRadiusAtEachStepDown()
        Dim vDoc = NewMachiningDocument()
        ' The square is profiled outside with tool 1. The values 2 and 1 give two passes below the
        ' square's Z 10, at 9 and 8.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps2xProfiling", "square _Enter Outside 1 2 1"))
        Dim vPaths = Paths(vDoc, "Profiling 1")
        Assert.Equal({9.0, 8.0}, vPaths.Select(Function(p) Math.Round(p(0).Z, 6)))
        For Each vPath In vPaths
            ' The 6 mm flat tool has radius 3, so the 40 mm square grows to 40 + 2 × 3 = 46 and
            ' its lower edge moves to Y -3.
            Assert.Equal(46, Box(vPath).Max.X - Box(vPath).Min.X, 6)
            Assert.Equal(-3, Box(vPath).Min.Y, 6)
        Next
    End Sub

    <Fact>
    Public Sub Pocketing_OffsetsInwardAtTheStepOverUntilNoneRemain()
        Dim vDoc = NewMachiningDocument()
        ' The first ring is offset inward by the tool radius, giving 40 − 6 = 34 wide. Each
        ' further ring shrinks by 2 × 5, giving 24, 14 and 4. The next would be −6, so the pocket
        ' stops.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps2xPocketing", "square _Enter 1 5 1 1"))
        Dim vPaths = Paths(vDoc, "Pocketing 1")
        Assert.Equal({34.0, 24.0, 14.0, 4.0}, vPaths.Select(Function(p) Math.Round(Box(p).Max.X - Box(p).Min.X, 6)))
        Assert.All(vPaths, Sub(p) Assert.Equal(9, p(0).Z, 6))
    End Sub

    <Fact>
    Public Sub Pocketing_AnOpenCurveIsRefused()
        Dim vDoc = NewMachiningDocument()
        vDoc.Objects.AddPolyline({New Point3d(0, 0, 10), New Point3d(40, 0, 10), New Point3d(40, 40, 10)}, New DocObjects.ObjectAttributes With {.Name = "open"})
        Dim vPrinted As String = Nothing
        ' An open curve is refused, and no operation is recorded.
        Assert.Equal(Result.Failure, PlugInFixture.Run("lsMOps2xPocketing", "open _Enter 1 5 1 1", vPrinted))
        Assert.Contains("The curve must be closed.", vPrinted)
        Assert.Empty(md_Production.Operations(vDoc))
    End Sub

    <Fact>
    Public Sub Facing_ZigZagsOverTheRegionAtTheStepOver()
        Dim vDoc = NewMachiningDocument()
        ' Rows run every 5 in Y from half a step in, 2.5 to 37.5, which gives 8 rows for the 40 mm
        ' square. Each row has two points.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps2xFacing", "square _Enter 1 5 1"))
        Dim vPath = Paths(vDoc, "Facing 1").Single
        Assert.Equal({2.5, 2.5, 7.5, 7.5, 12.5, 12.5, 17.5, 17.5, 22.5, 22.5, 27.5, 27.5, 32.5, 32.5, 37.5, 37.5}, vPath.Select(Function(p) Math.Round(p.Y, 6)))
        ' Row directions alternate, 0 to 40 and then 40 to 0, which makes the zigzag.
        Assert.Equal({0.0, 40.0, 40.0, 0.0}, vPath.Take(4).Select(Function(p) Math.Round(p.X, 6)))
        Assert.All(vPath, Sub(p) Assert.Equal(9, p.Z, 6))
    End Sub

    <Fact>
    Public Sub FaceTop_FacesTheLastsTopDownToTheHeight()
        Dim vDoc = NewMachiningDocument()
        ' Tool 1 faces from the top at 120 down to 110 in steps of 5, giving passes at 115 and
        ' 110. The width of 50 spans Y −25 to 25.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps2xFaceTop", "body 1 110 50 5"))
        Dim vPaths = Paths(vDoc, "FaceTop 1")
        Assert.Equal({115.0, 110.0}, vPaths.Select(Function(p) Math.Round(p(0).Z, 6)))
        ' Every pass crosses the whole body length, X 0 to 265.
        Assert.All(vPaths, Sub(p) Assert.Equal({0.0, 265.0, 265.0, 0.0}, p.Select(Function(q) Math.Round(q.X, 6))))
        Assert.Equal({-25.0, -25.0, 25.0, 25.0}, vPaths(0).Select(Function(p) Math.Round(p.Y, 6)))
    End Sub

    <Fact>
    Public Sub Engraving_FollowsTheCurveAtTheEngravingDepth()
        Dim vDoc = NewMachiningDocument()
        ' The engraver is tool 6, with a depth of 0.5 below Z 10. The path follows the square
        ' itself without offset, so its width stays 40.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps2xEngraving", "square _Enter 6 0.5"))
        Dim vPath = Paths(vDoc, "Engraving 1").Single
        Assert.Equal(40, Box(vPath).Max.X - Box(vPath).Min.X, 6)
        Assert.All(vPath, Sub(p) Assert.Equal(9.5, p.Z, 6))
    End Sub

    <Fact>
    Public Sub HolePocketing_CirclesInwardFromTheRadiusLessTheToolRadius()
        Dim vDoc = NewMachiningDocument()
        AddCircle(vDoc, "hole", New Point3d(100, 0, 10), 10)
        ' A hole of radius 10 with tool 1 of radius 3 gives a first circle of radius 7. Circles
        ' then shrink by 2 to 5, 3 and 1, all at Z 9.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps2xHolePocketing", "hole _Enter 1 2 1 1"))
        Dim vPaths = Paths(vDoc, "HolePocketing 1")
        Assert.Equal({7.0, 5.0, 3.0, 1.0}, vPaths.Select(Function(p) Math.Round(p.Max(Function(q) q.DistanceTo(New Point3d(100, 0, 9))), 6)))
        ' Equal largest and smallest distance from the centre means each path is a circle about
        ' (100, 0, 9).
        Assert.All(vPaths, Sub(p) Assert.Equal(p.Max(Function(q) q.DistanceTo(New Point3d(100, 0, 9))), p.Min(Function(q) q.DistanceTo(New Point3d(100, 0, 9))), 6))
    End Sub

    <Fact>
    Public Sub HoleProfiling_TheCircleLessTheToolRadiusAtEachStepDown()
        Dim vDoc = NewMachiningDocument()
        AddCircle(vDoc, "hole", New Point3d(100, 0, 10), 10)
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps2xHoleProfiling", "hole _Enter 1 3 1"))
        Dim vPaths = Paths(vDoc, "HoleProfiling 1")
        ' Three step-downs of 1 below Z 10 give passes at 9, 8 and 7.
        Assert.Equal({9.0, 8.0, 7.0}, vPaths.Select(Function(p) Math.Round(p(0).Z, 6)))
        ' In plan every point lies at 10 − 3 = 7 from the hole's centre.
        Assert.All(vPaths, Sub(p) Assert.All(p, Sub(q) Assert.Equal(7, New Point3d(q.X, q.Y, 0).DistanceTo(New Point3d(100, 0, 0)), 6)))
        ' A square is no hole.
        Assert.Equal(Result.Failure, PlugInFixture.Run("lsMOps2xHoleProfiling", "square _Enter 1 3 1"))
    End Sub

    <Fact>
    Public Sub KnifeCutting_TurnsTheKnifeToEachSideOfTheSquare()
        Dim vDoc = NewMachiningDocument()
        ' The knife is tool 5, with 1 as the last value. The square yields four paths, one per
        ' side.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps2xKnifeCutting", "square _Enter 5 1"))
        Assert.Equal(4, Paths(vDoc, "KnifeCutting 1").Count)
        Dim vFile = Path.Combine(Path.GetTempPath, $"ls_knife_{Guid.NewGuid:N}.nc")
        Try
            Assert.Equal(Result.Success, PlugInFixture.Run("lsPost", $"""Mill M"" ""{vFile}"""))
            Dim vLines = File.ReadAllLines(vFile)
            ' Each rapid move turns the C axis to the side's direction: 0 along +X, 90 along +Y,
            ' 180 along −X and −90 along −Y.
            Assert.Equal({"G0 X0 Y0 C0", "G0 X40 Y0 C90", "G0 X40 Y40 C180", "G0 X0 Y40 C-90"}, vLines.Where(Function(l) l.Contains(" C")).Where(Function(l) l.StartsWith("G0")))
            ' The cut along the second side is at Z 9 with C 90.
            Assert.Contains("G1 X40 Y40 Z9 C90", vLines)
        Finally
            File.Delete(vFile)
        End Try
    End Sub

    <Fact>
    Public Sub Sawing_CutsAlongTheLineLengthenedByTheSawRadius()
        Dim vDoc = NewMachiningDocument()
        vDoc.Objects.AddLine(New Line(New Point3d(0, 0, 10), New Point3d(100, 0, 10)), New DocObjects.ObjectAttributes With {.Name = "cut"})
        ' The saw is tool 4, with a diameter of 100 and a radius of 50, cutting at Z 5.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps2xSawing", "cut _Enter 4 5"))
        Dim vPath = Paths(vDoc, "Sawing 1").Single
        ' The 100 mm line is lengthened by the saw's radius of 50 at each end, to run from X −50
        ' to 150.
        Assert.Equal(0, vPath(0).DistanceTo(New Point3d(-50, 0, 5)), 6)
        Assert.Equal(0, vPath(1).DistanceTo(New Point3d(150, 0, 5)), 6)
    End Sub

    <Fact>
    Public Sub HorizontalRoughing_SectionsOfTheLastOffsetOutTopToBottom()
        Dim vDoc = NewMachiningDocument()
        ' From the top at 120 in steps of 30 down to 60, the sections are at 90 and 60.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps3xHorizontalRoughing", "body 1 60 30"))
        Dim vPaths = Paths(vDoc, "HorizontalRoughing 1")
        Assert.Equal({90.0, 60.0}, vPaths.Select(Function(p) Math.Round(p(0).Z, 6)))
        For Each vPath In vPaths
            ' Each section is the 265 x 100 body outline offset by the tool radius of 3. That
            ' gives X from −3 to 268 and a width of 106.
            Assert.Equal(-3, Box(vPath).Min.X, 6)
            Assert.Equal(268, Box(vPath).Max.X, 6)
            Assert.Equal(106, Box(vPath).Max.Y - Box(vPath).Min.Y, 6)
        Next
    End Sub

    <Fact>
    Public Sub ParallelFinishing_LinesAtTheStepOverDroppedOntoTheLast()
        Dim vDoc = NewMachiningDocument()
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps3xParallelFinishing", "body 1 20"))
        Dim vPaths = Paths(vDoc, "ParallelFinishing 1")
        ' Lines every 20 in Y across the body's ±50 width give Y −40, −20, 0, 20 and 40.
        Assert.Equal({-40.0, -20.0, 0.0, 20.0, 40.0}, vPaths.Select(Function(p) Math.Round(p(0).Y, 6)))
        ' Each point sits on the body's top face at 120.
        Assert.All(vPaths, Sub(p) Assert.All(p, Sub(q) Assert.Equal(120, q.Z, 6)))
        Assert.True(Box(vPaths(0)).Max.X - Box(vPaths(0)).Min.X > 260)
        ' The second line runs in −X, the reverse of the first.
        Assert.True(vPaths(1)(0).X > vPaths(1)(1).X)
    End Sub

    <Fact>
    Public Sub ProjectionPocketing_ThePocketDroppedOntoTheLast()
        Dim vDoc = NewMachiningDocument()
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps3xProjectionPocketing", "square _Enter body 1 5 1 1"))
        Dim vPaths = Paths(vDoc, "ProjectionPocketing 1")
        Assert.Equal({34.0, 24.0, 14.0, 4.0}, vPaths.Select(Function(p) Math.Round(Box(p).Max.X - Box(p).Min.X, 6)))
        ' The rings match those of the flat pocket but lie at 119, one below the top face.
        Assert.All(vPaths, Sub(p) Assert.All(p, Sub(q) Assert.Equal(119, q.Z, 6)))
    End Sub

    <Fact>
    Public Sub SpiralMachining_EveryPointLiesOnTheLast()
        Dim vDoc = NewMachiningDocument()
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps3xSpiralMachining", "body 1 20"))
        Dim vPoints = Paths(vDoc, "SpiralMachining 1").SelectMany(Function(p) p).ToList
        ' Every point lies on a face of the body: a side at |Y| = 50, the bottom at Z 0 or the top
        ' at Z 120.
        Assert.All(vPoints, Sub(p) Assert.True(Math.Abs(Math.Abs(p.Y) - 50) < 0.000001 OrElse Math.Abs(p.Z) < 0.000001 OrElse Math.Abs(p.Z - 120) < 0.000001, p.ToString))
        Assert.True(vPoints.Min(Function(p) p.X) < 1 AndAlso vPoints.Max(Function(p) p.X) > 264)
        ' Fourteen turns: the spiral crosses the top's centre line once a turn.
        Assert.Equal(14, vPoints.Zip(vPoints.Skip(1), Function(a, b) Math.Abs(a.Z - 120) < 0.000001 AndAlso a.Y > 0 AndAlso b.Y <= 0).Count(Function(x) x))
    End Sub

    <Fact>
    Public Sub HolesDrill_DrillsDownTheLastsNormalFromItsSurface()
        Dim vDoc = NewMachiningDocument()
        ' The spot sits above the top face at Z 130.
        vDoc.Objects.AddPoint(New Point3d(50, 0, 130), New DocObjects.ObjectAttributes With {.Name = "spot"})
        ' Tool 2 with a depth of 10 starts where the spot meets the top, at (50, 0, 120). It
        ' drills down the top's normal to Z 110.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsHolesDrill", "spot _Enter body 2 10 0"))
        Dim vPath = Paths(vDoc, "Drill 1").Single
        Assert.Equal(0, vPath(0).DistanceTo(New Point3d(50, 0, 120)), 6)
        Assert.Equal(0, vPath(1).DistanceTo(New Point3d(50, 0, 110)), 6)
    End Sub

    <Fact>
    Public Sub HolesTap_TapsACircleOnTheLastsSide()
        Dim vDoc = NewMachiningDocument()
        ' The circle of radius 3 lies on the body's side face at Y 50, with its normal along Y.
        vDoc.Objects.AddCurve(New ArcCurve(New Circle(New Plane(New Point3d(100, 50, 60), Vector3d.YAxis), 3)), New DocObjects.ObjectAttributes With {.Name = "thread"})
        ' The values 3, 8 and 1 give tool 3, a depth of 8 and a pitch of 1, and the pitch is kept
        ' in the operation's parameters.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsHolesTap", "thread _Enter body 3 8 1"))
        Dim vOperation = md_Production.Operations(vDoc).Single
        Assert.Equal("1", vOperation.Element("Parameters").@Pitch)
        Dim vPath = Paths(vDoc, "Tap 1").Single
        Assert.Equal(0, vPath(0).DistanceTo(New Point3d(100, 50, 60)), 6)
        ' The tap path runs from the circle's centre inward along −Y by 8, to Y 42.
        Assert.Equal(0, vPath(1).DistanceTo(New Point3d(100, 42, 60)), 6)
    End Sub

    <Fact>
    Public Sub MachiningRecords_AreRegeneratedAndPosted()
        Dim vDoc = NewMachiningDocument()
        vDoc.Objects.AddPoint(New Point3d(50, 0, 130), New DocObjects.ObjectAttributes With {.Name = "spot"})
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOps2xProfiling", "square _Enter Outside 1 1 1"))
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsHolesDrill", "spot _Enter body 2 10 0"))
        ' Moving the spot by 10 in X after the operations exist tests that regeneration re-reads
        ' the inputs.
        vDoc.Objects.Transform(PlugInFixture.Named(vDoc, "spot").Id, Transform.Translation(10, 0, 0), True)
        Dim vPrinted As String = Nothing
        Assert.Equal(Result.Success, PlugInFixture.Run("lsRegenerateAll", "", vPrinted))
        ' Both recorded operations are regenerated.
        Assert.Contains("2 / 2 operations regenerated", vPrinted)
        Dim vFile = Path.Combine(Path.GetTempPath, $"ls_mill_{Guid.NewGuid:N}.nc")
        Try
            Assert.Equal(Result.Success, PlugInFixture.Run("lsPost", $"""Mill M"" ""{vFile}"""))
            Dim vLines = File.ReadAllLines(vFile)
            ' The profiling block in order: its name, the tool change to T1, the spindle at 12000,
            ' a rapid move to the outside corner (−3, −3), the plunge to Z 9 at feed 1000, and the
            ' first cut to X 43.
            Assert.Equal({"(Profiling 1)", "T1 M6", "S12000 M3", "G0 X-3 Y-3", "G1 Z9 F1000", "G1 X43 Y-3 Z9"}, vLines.SkipWhile(Function(l) l <> "(Profiling 1)").Take(6))
            Assert.Contains("T2 M6", vLines)
            ' The drilling cycle G81 lands at X 60, so the post used the moved spot.
            Assert.Contains("G81 X60 Y0 Z110 R125 F100", vLines)
        Finally
            File.Delete(vFile)
        End Try
    End Sub

End Class
