''' <summary>
''' The R and I operations, run through md_Plugin's dispatch behind the licence gate, on the last
''' document of the fixture (body: the box 0,-50,0 - 265,50,120).
''' </summary>
<Collection("PlugIn")>
Public Class ROperationsTests

    ''' <summary>
    ''' Holding the injected fixture ties the class to the shared collection instance.
    ''' </summary>
    Private ReadOnly _Fixture As PlugInFixture

    Public Sub New(ivFixture As PlugInFixture)
        _Fixture = ivFixture
    End Sub

    <Fact>
    Public Sub ROpsFusion_UnitesTheBodiesIntoTheFirst()
        Dim vDoc = PlugInFixture.NewLastDocument()
        ' Two 100-unit cubes that overlap in a 50-unit corner; their union spans 0 to 150 on each
        ' axis, hence 150.0 x 150.0 x 150.0.
        Dim vA As New BoundingBox(New Point3d(0, 0, 0), New Point3d(100, 100, 100)), vB As New BoundingBox(New Point3d(50, 50, 50), New Point3d(150, 150, 150))
        vDoc.Objects.AddMesh(Mesh.CreateFromBox(vA, 10, 10, 10), New DocObjects.ObjectAttributes With {.Name = "a"})
        vDoc.Objects.AddMesh(Mesh.CreateFromBox(vB, 10, 10, 10), New DocObjects.ObjectAttributes With {.Name = "b"})
        Dim vPrinted As String = Nothing
        Assert.Equal(Result.Success, PlugInFixture.Run("lsROpsFusion", "a b _Enter", vPrinted))
        Assert.Contains("2 bodies joined into one: 150.0 x 150.0 x 150.0", vPrinted)
        ' The fused mesh replaces the geometry of "a", the first body picked, and "b" is removed.
        Dim vFused = CType(PlugInFixture.Named(vDoc, "a").Geometry, Mesh)
        ' Each box loses the 3 x 25 faces of 10 x 10 inside the other.
        Assert.Equal(2 * 600 - 2 * 75, vFused.Faces.Count)
        ' The strict inequalities count points on a box's faces as outside, so only vertices in
        ' either box's interior fail.
        Dim vInside = Function(b As BoundingBox, p As Point3d) p.X > b.Min.X AndAlso p.X < b.Max.X AndAlso p.Y > b.Min.Y AndAlso p.Y < b.Max.Y AndAlso p.Z > b.Min.Z AndAlso p.Z < b.Max.Z
        Assert.DoesNotContain(Enumerable.Range(0, vFused.Vertices.Count).Select(Function(i) CType(vFused.Vertices(i), Point3d)), Function(p) vInside(vA, p) OrElse vInside(vB, p))
        Assert.DoesNotContain(vDoc.Objects, Function(o) o.Attributes.Name = "b")
    End Sub

    <Fact>
    Public Sub ROpsInsertHelicoids_DrillsHolesSizedForTheInsert()
        Dim vDoc = PlugInFixture.NewLastDocument()
        ' The point lies on the body's top face at Z 120.
        vDoc.Objects.AddPoint(New Point3d(100, 10, 120), New DocObjects.ObjectAttributes With {.Name = "p"})
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsTools", "Add 1 ""Drill 5"" drill 5 60 120 3000 Add 2 ""Drill 6.3"" drill 6.3 80 150 2500 _Enter"))
        Dim vPrinted As String = Nothing
        ' The answers are the points, _Enter, the body, then 6, 1 and 9. The hole is expected from
        ' Z 120 down to 109, the 11.0 printed, using T2, whose 6.3 diameter matches the message.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsROpsInsertHelicoids", "p _Enter body 6 1 9", vPrinted))
        Assert.Contains("Insert M6 x 1.0: drill T2 D6.3, depth 11.0", vPrinted)
        Dim vOperation = md_Production.Operations(vDoc).Single
        Assert.Equal("Drill", vOperation.@Type)
        Assert.Equal("2", vOperation.@Tool)
        ' Without a station having been added, operations land under "Station 1".
        Dim vHole = PlugInFixture.OnLayer(vDoc, "Lasts Studio::Toolpaths::Station 1::Drill 1").Single.Geometry.GetBoundingBox(True)
        Assert.Equal(0, vHole.Min.DistanceTo(New Point3d(100, 10, 109)), 6)
        Assert.Equal(0, vHole.Max.DistanceTo(New Point3d(100, 10, 120)), 6)

        ' When the required drill size is not in the tool table, the command fails and names the
        ' size.
        Assert.Equal(Result.Failure, PlugInFixture.Run("lsROpsInsertHelicoids", "p _Enter body 10 1.5 15", vPrinted))
        Assert.Contains("The tool table has no drill of 10.38 mm for this insert.", vPrinted)
    End Sub

    <Fact>
    Public Sub ROpsLaserEngraving_MarksTheCurvesAtThePowerAndSpeed()
        Dim vDoc = PlugInFixture.NewLastDocument()
        vDoc.Objects.AddPolyline({New Point3d(100, -10, 120), New Point3d(130, 15, 120), New Point3d(160, -10, 120)}, New DocObjects.ObjectAttributes With {.Name = "logo"})
        ' A laser entry: diameter 0.1, length 0, feed 1500, spindle speed 0. The next answers pick
        ' tool 3, power 60 and speed 2400.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsTools", "Add 3 ""Laser 10W"" laser 0.1 0 1500 0 _Enter"))
        Assert.Equal(Result.Success, PlugInFixture.Run("lsROpsLaserEngraving", "logo _Enter 3 60 2400"))
        Dim vParameters = md_Production.Operations(vDoc).Single.Element("Parameters")
        Assert.Equal({"60", "2400"}, {vParameters.@Power, vParameters.@Speed})
        Dim vPath = PlugInFixture.OnLayer(vDoc, "Lasts Studio::Toolpaths::Station 1::Laser 1").Single.Geometry.GetBoundingBox(True)
        ' The path's minimum equals the logo's, so the path follows the curve at its own height of
        ' 120.
        Assert.Equal(PlugInFixture.Named(vDoc, "logo").Geometry.GetBoundingBox(True).Min, vPath.Min)
        Assert.Equal(120, vPath.Max.Z, 6)

        Dim vFile = Path.Combine(Path.GetTempPath, $"ls_laser_{Guid.NewGuid:N}.nc")
        ' In the program, power 60 appears as the spindle word S60, and speed 2400 replaces the
        ' tool's feed of 1500 as F2400.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsPost", $"""Station 1"" ""{vFile}"""))
        Dim vProgram = File.ReadAllLines(vFile)
        File.Delete(vFile)
        Assert.Contains("S60 M3", vProgram)
        Assert.Contains("G1 Z120 F2400", vProgram)
        Assert.Contains("G1 X160 Y-10 Z120", vProgram)
    End Sub

    <Fact>
    Public Sub ROpsResurface_RebuildsTheSurfaceSmoother()
        Dim vDoc = PlugInFixture.NewLastDocument()
        ' A gentle wave whose rows of control points go up and down by 0.4 mm in turn.
        Dim vPoints = From i In Enumerable.Range(0, 21) From j In Enumerable.Range(0, 21)
                      Select New Point3d(i * 10, -50 + j * 5, 100 + 10 * Math.Sin(i * 0.1) + If(i Mod 2 = 0, -0.4, 0.4))
        ' 21 x 21 control points with degree 3 in each direction.
        vDoc.Objects.Add(NurbsSurface.CreateFromPoints(vPoints, 21, 21, 3, 3), New DocObjects.ObjectAttributes With {.Name = "wavy"})
        Dim vBefore = Roughness(CType(PlugInFixture.Named(vDoc, "wavy").Geometry, Surface))
        Dim vPrinted As String = Nothing
        Assert.Equal(Result.Success, PlugInFixture.Run("lsROpsResurface", "wavy 5", vPrinted))
        Assert.Contains("Surface rebuilt with 5 x 5 control points, largest deviation", vPrinted)
        Dim vRebuilt = CType(PlugInFixture.Named(vDoc, "wavy").Geometry, NurbsSurface)
        Assert.Equal({5, 5}, {vRebuilt.PointCount(0), vRebuilt.PointCount(1)})
        ' Requires at least a threefold drop in roughness; the message shows both values when the
        ' assertion fails.
        Assert.True(Roughness(vRebuilt) < vBefore / 3, $"{Roughness(vRebuilt)} / {vBefore}")
    End Sub

    <Fact>
    Public Sub ROpsResurface_RebuildsEveryFaceOfABrep()
        ' Bottom surfaces of the outline at Z 0 and Z 130, joined into one brep of two faces.
        Dim vDoc = PlugInFixture.NewLastDocument()
        ' A copy of the outline raised 130 makes a second closed curve; each curve then becomes a
        ' flat face.
        Dim vTop = CType(PlugInFixture.Named(vDoc, "bottom").Geometry.Duplicate, Curve)
        vTop.Transform(Transform.Translation(0, 0, 130))
        vDoc.Objects.AddCurve(vTop, New DocObjects.ObjectAttributes With {.Name = "top"})
        Assert.Equal(Result.Success, PlugInFixture.Run("lsSurfaceFromBottom", "bottom"))
        Assert.Equal(Result.Success, PlugInFixture.Run("lsSurfaceFromBottom", "top"))
        ' Removing the four fixture and curve objects leaves only the two faces, so "all" fuses
        ' exactly those and Single finds the brep.
        For Each vName In {"bottom", "top", "body", "side"}
            vDoc.Objects.Delete(PlugInFixture.Named(vDoc, vName), True)
        Next
        Assert.Equal(Result.Success, PlugInFixture.Run("lsROpsFusion", "all"))
        Assert.Equal(Result.Success, PlugInFixture.Run("lsROpsResurface", "all 12"))
        Dim vBrep = CType(vDoc.Objects.Single.Geometry, Brep)
        Assert.Equal(2, vBrep.Faces.Count)
        ' Every face is rebuilt with the 12 control points asked for in its first direction.
        Assert.All(vBrep.Faces, Sub(f) Assert.Equal(12, f.ToNurbsSurface.PointCount(0)))
        Dim vBox = vBrep.GetBoundingBox(True)
        ' Rounded to 3 decimals, the rebuilt faces must stay at Z 0 and 130.
        Assert.Equal({0.0, 130.0}, {Math.Round(vBox.Min.Z, 3), Math.Round(vBox.Max.Z, 3)})
    End Sub

    ''' <summary>
    ''' The mean size of the second differences of Z along both directions of a 41 x 41 grid.
    ''' </summary>
    Private Shared Function Roughness(ivSurface As Surface) As Double
        ' Samples Z at fractions i/40 of each domain, i from 0 to 40, giving 41 points per side.
        Dim z = Function(i As Integer, j As Integer) ivSurface.PointAt(ivSurface.Domain(0).ParameterAt(i / 40), ivSurface.Domain(1).ParameterAt(j / 40)).Z
        ' Uses only inner points 1 to 39 so both neighbours exist. A straight run such as Z = 1,
        ' 2, 3 gives |1 - 4 + 3| = 0; a bump 1, 3, 1 gives 4. Halving averages the two directions.
        Return Enumerable.Range(1, 39).SelectMany(Function(i) Enumerable.Range(1, 39).Select(Function(j) Math.Abs(z(i - 1, j) - 2 * z(i, j) + z(i + 1, j)) + Math.Abs(z(i, j - 1) - 2 * z(i, j) + z(i, j + 1)))).Average / 2
    End Function

    <Fact>
    Public Sub ROpsSawConeTop_SawsAcrossTheSectionAtTheHeight()
        Dim vDoc = PlugInFixture.NewLastDocument()
        ' A saw 200 in diameter, so 100 in radius.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsTools", "Add 1 ""Saw 200"" saw 200 4 2000 3000 _Enter"))
        Dim vPrinted As String = Nothing
        ' A cut at height 100 with tool 1. The box's section there is 265 x 100, and the cut line
        ' runs along its middle at Y 0 from X 0 to 265.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsROpsSawConeTop", "body 100 1", vPrinted))
        Assert.Contains("Cone top cut at 100.0: section 265.0 x 100.0, cut 265.0", vPrinted)
        Dim vCut = CType(PlugInFixture.OnLayer(vDoc, "Lasts Studio::Saw cuts").Single.Geometry, Curve)
        Assert.Equal(0, vCut.PointAtStart.DistanceTo(New Point3d(0, 0, 100)), 6)
        Assert.Equal(0, vCut.PointAtEnd.DistanceTo(New Point3d(265, 0, 100)), 6)
        Assert.Equal("Sawing", md_Production.Operations(vDoc).Single.@Type)
        Dim vPath = PlugInFixture.OnLayer(vDoc, "Lasts Studio::Toolpaths::Station 1::Sawing 1").Single.Geometry.GetBoundingBox(True)
        ' The toolpath reaches past each end of the cut by the saw's radius: 0 - 100 = -100 and
        ' 265 + 100 = 365.
        Assert.Equal(-100, vPath.Min.X, 6)
        Assert.Equal(365, vPath.Max.X, 6)
        Assert.Equal(100, vPath.Max.Z, 6)
    End Sub

    <Fact>
    Public Sub ROpsScrewPlate_DrillsUpIntoTheBottomAlongItsMiddle()
        Dim vDoc = PlugInFixture.NewLastDocument()
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsTools", "Add 1 ""Drill 3"" drill 3 40 120 3000 _Enter"))
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsWorkPlane", "Bottom"))
        Dim vPrinted As String = Nothing
        ' The hole spacing of 38 to 40.001 and holes from Z 0 to 12 checked below line up with the
        ' answers 40 and 12.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsROpsScrewPlate", "bottom body 40 1 12", vPrinted))
        Assert.Contains("6 screw holes along the middle curve", vPrinted)
        Dim vBottom = CType(PlugInFixture.Named(vDoc, "bottom").Geometry, Curve)
        ' Sorting by X puts neighbouring holes next to each other for the spacing check.
        Dim vPoints = PlugInFixture.OnLayer(vDoc, "Lasts Studio::Screw plate").Select(Function(o) CType(o.Geometry, Point).Location).OrderBy(Function(p) p.X).ToList
        Assert.Equal(6, vPoints.Count)
        ' Inside the outline, away from its edge.
        Assert.All(vPoints, Sub(p)
                                Dim t As Double
                                vBottom.ClosestPoint(p, t)
                                ' Each point must lie 15 to 60 from the outline and within the
                                ' last's X range of 0 to 265.
                                Assert.InRange(p.DistanceTo(vBottom.PointAt(t)), 15, 60)
                                Assert.InRange(p.X, 0, 265)
                            End Sub)
        ' Skip(1) with an index pairs each point with the one before it.
        Assert.All(vPoints.Skip(1).Select(Function(p, i) p.DistanceTo(vPoints(i))), Sub(d) Assert.InRange(d, 38, 40.001))
        Dim vHoles = PlugInFixture.OnLayer(vDoc, "Lasts Studio::Toolpaths::Station 1::Drill 1").Select(Function(o) o.Geometry.GetBoundingBox(True)).ToList
        Assert.Equal(6, vHoles.Count)
        Assert.All(vHoles, Sub(b)
                               Assert.Equal(0, b.Min.Z, 6)
                               Assert.Equal(12, b.Max.Z, 6)
                           End Sub)
    End Sub

    <Fact>
    Public Sub IOpsInspect_MarksTheLargestDeviationFromTheReference()
        Dim vDoc = PlugInFixture.NewLastDocument()
        ' The reference is the body with its top 2 lower, at 118, so the largest deviation is 2,
        ' marked from 118 up to 120.
        vDoc.Objects.AddMesh(Mesh.CreateFromBox(New BoundingBox(New Point3d(0, -50, 0), New Point3d(265, 50, 118)), 1, 1, 1), New DocObjects.ObjectAttributes With {.Name = "reference"})
        Dim vPrinted As String = Nothing
        Assert.Equal(Result.Success, PlugInFixture.Run("lsIOpsInspect", "body reference", vPrinted))
        Assert.Contains("Largest deviation: 2 at", vPrinted)
        Dim vMark = CType(PlugInFixture.OnLayer(vDoc, "Lasts Studio::Inspect").Single.Geometry, Curve)
        Assert.Equal(118, vMark.PointAtStart.Z, 6)
        Assert.Equal(120, vMark.PointAtEnd.Z, 6)
        ' An identical reference: no deviation, no mark.
        vDoc.Objects.AddMesh(Mesh.CreateFromBox(New BoundingBox(New Point3d(0, -50, 0), New Point3d(265, 50, 120)), 1, 1, 1), New DocObjects.ObjectAttributes With {.Name = "same"})
        ' An identical reference adds no mark, so the layer still holds only the first one.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsIOpsInspect", "body same", vPrinted))
        Assert.Contains("Largest deviation: 0 at", vPrinted)
        Assert.Single(PlugInFixture.OnLayer(vDoc, "Lasts Studio::Inspect"))
    End Sub

    <Fact>
    Public Sub NothingSelectedIsRefusedAndChangesNothing()
        Dim vDoc = PlugInFixture.NewLastDocument()
        For Each vCommand In {"lsROpsFusion", "lsROpsInsertHelicoids", "lsROpsLaserEngraving", "lsROpsResurface", "lsROpsSawConeTop", "lsROpsScrewPlate", "lsIOpsInspect"}
            ' Empty answers leave each command with nothing picked; each must return Cancel.
            Assert.Equal(Result.Cancel, PlugInFixture.Run(vCommand, ""))
        Next
        ' 3 is the fixture's bottom, body and side, so no command added or removed anything.
        Assert.Equal(3, vDoc.Objects.Count)
        Assert.Empty(md_Production.Operations(vDoc))
    End Sub

End Class
