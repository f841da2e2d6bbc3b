''' <summary>
''' The information and last geometry commands, run through md_Plugin's dispatch behind the
''' licence gate.
''' </summary>
<Collection("PlugIn")>
Public Class InformationAndLastTests

    Private ReadOnly _Fixture As PlugInFixture

    Public Sub New(ivFixture As PlugInFixture)
        _Fixture = ivFixture
    End Sub

    <Fact>
    Public Sub About_PrintsProductLicenceAndUpdateCheck()
        ' Waits until the licence answer has arrived, so that About prints the server's status and
        ' not an interim one.
        _Fixture.WaitForLicence()
        Dim vPrinted As String = Nothing
        Assert.Equal(Result.Success, PlugInFixture.Run("lsAbout", "", vPrinted))
        Assert.Contains("Lasts Studio 5.0.0.0", vPrinted)
        Assert.Contains("http://127.0.0.1:8181/lasts_studio", vPrinted)
        Assert.Contains("License: Unset - Registration required.", vPrinted)
        Assert.Contains("Last update check:", vPrinted)
    End Sub

    <Fact>
    Public Sub Help_PrintsTheProductHelpAddress()
        Dim vPrinted As String = Nothing
        Assert.Equal(Result.Success, PlugInFixture.Run("lsHelp", "", vPrinted))
        Assert.Contains("http://127.0.0.1:8181/lasts_studio/5/help", vPrinted)
    End Sub

    <Fact>
    Public Sub Options_SwitchLanguageAndKeepTheSettings()
        Dim vPrinted As String = Nothing
        Try
            ' Switches to German, sets the update check to every 3 days, and Enter closes the
            ' options.
            Assert.Equal(Result.Success, PlugInFixture.Run("lsOptions", "Language de-DE UpdateCheckDays 3 _Enter", vPrinted))
            ' 1031 is the Windows LCID of de-DE.
            Assert.Equal(1031, md_Plugin.Dictionary.ActiveLCID)
            Assert.Equal("Größe", md_Plugin.T("Size"))
            Assert.Equal("Gradiersystem", md_Plugin.T("Grading system"))
            Assert.Equal(3, Lasts_Studio.My.Settings.UpdateCheckDays)
            ' An unknown language code is refused. The message already comes out in German, so the
            ' switch takes effect at once.
            Assert.Equal(Result.Failure, PlugInFixture.Run("lsOptions", "Language xx-XX", vPrinted))
            Assert.Contains("Unbekannte Sprache: xx-XX", vPrinted)
        Finally
            ' The Finally block restores English and 7 days even if an assert fails, so other
            ' tests in the collection keep English messages and the default setting.
            PlugInFixture.Run("lsOptions", "Language en-US UpdateCheckDays 7 _Enter")
        End Try
        ' The restore is checked after the Finally block has run.
        Assert.Equal("Size", md_Plugin.T("Size"))
    End Sub

    <Fact>
    Public Sub CreateLast_KeepsTheLastInTheStoreOnItsLayer()
        ' The fresh document holds the fixture's named curves "bottom" and "side" and the mesh
        ' "body".
        Dim vDoc = PlugInFixture.NewLastDocument()
        Dim vPrinted As String = Nothing
        ' The arguments are the body, its bottom curve, the last's name and its size.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsCreateLast", "body bottom ""Derby 42"" 42", vPrinted))
        Dim vLast = md_Plugin.Store(vDoc).Element("Lasts").Element("Last")
        Assert.Equal("Derby 42", vLast.@Name)
        ' No side is given in the arguments, and the stored record reads "Right".
        Assert.Equal("Right", vLast.@Side)
        ' The store links the record to the body through the body's object id.
        Assert.Equal(PlugInFixture.Named(vDoc, "body").Id.ToString, vLast.@Id)
        ' The printed size comes from the body's box, 265 x 100 x 120, with one decimal each.
        Assert.Contains("LWH 265.0 x 100.0 x 120.0", vPrinted)
        ' Two objects end up on the sub-layer named after the last.
        Assert.Equal(2, PlugInFixture.OnLayer(vDoc, "Lasts Studio::Lasts::Derby 42").Count)
    End Sub

    <Fact>
    Public Sub CreateLast_RefusesAnOpenBottomCurve()
        Dim vDoc = PlugInFixture.NewLastDocument()
        Dim vPrinted As String = Nothing
        ' "side" is passed as the bottom curve. It is open, so the command is refused.
        Assert.Equal(Result.Failure, PlugInFixture.Run("lsCreateLast", "body side", vPrinted))
        Assert.Contains("The curve must be closed.", vPrinted)
        ' The ?. operator keeps the check valid when no Lasts element exists at all.
        Assert.Null(md_Plugin.Store(vDoc).Element("Lasts")?.Element("Last"))
    End Sub

    <Fact>
    Public Sub OrientByBottom_LaysTheBottomOnXYAlongX()
        Dim vDoc = PlugInFixture.NewLastDocument()
        ' The rightmost transform acts first: a 45° turn about Z, then a 30° tilt about X, then a
        ' shift of (20, 10, 15). This lifts the bottom out of the XY plane.
        Dim vMove = Transform.Translation(20, 10, 15) * Transform.Rotation(Math.PI / 6, Vector3d.XAxis, Point3d.Origin) * Transform.Rotation(Math.PI / 4, Point3d.Origin)
        For Each vObject In vDoc.Objects.ToList
            ' ToList takes a copy of the objects first, because transforming with deleteOriginal
            ' True replaces objects in the table being looped over.
            vDoc.Objects.Transform(vObject.Id, vMove, True)
        Next
        ' The arguments are the bottom curve, the body to carry along, Enter to end that
        ' selection, and the MiddleAxis option.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsOrientByBottom", "bottom body _Enter MiddleAxis"))
        Dim vBox = PlugInFixture.Named(vDoc, "bottom").Geometry.GetBoundingBox(True)
        ' A Z span of 0 at 1 decimal means the bottom lies flat on XY.
        Assert.Equal(0, vBox.Min.Z, 1)
        Assert.Equal(0, vBox.Max.Z, 1)
        ' The range allows for the chosen axis while still requiring the outline to lie along X.
        Assert.InRange(vBox.Max.X - vBox.Min.X, 250, 262)
        ' The body's top is back at Z 120, so it stands upright on the bottom.
        Assert.Equal(120, PlugInFixture.Named(vDoc, "body").Geometry.GetBoundingBox(True).Max.Z, 0)
    End Sub

    <Fact>
    Public Sub OrientByBottom_KeepsTheBodyUpWhenTheOutlineRunsTheOtherWay()
        ' The fixture's outline turned half round: toe toward -X, so the curve runs the other way.
        Dim vDoc As New RhinoDoc
        ' The new document is made active so the command works on it rather than on the fixture's
        ' document.
        HostUtils.SetActiveDoc(vDoc)
        ' The 12 control points are given as x, y pairs, with the toe toward -X.
        Dim xy = {0, 0, -15, 28, -60, 32, -120, 35, -180, 48, -235, 38, -262, 5, -250, -25, -200, -45, -140, -35, -80, -30, -20, -25}
        ' The 12 pairs build a closed NURBS curve of degree 3 in the XY plane.
        vDoc.Objects.AddCurve(NurbsCurve.Create(True, 3, Enumerable.Range(0, 12).Select(Function(i) New Point3d(xy(2 * i), xy(2 * i + 1), 0))), New DocObjects.ObjectAttributes With {.Name = "r180"})
        vDoc.Objects.AddMesh(Mesh.CreateFromBox(New BoundingBox(New Point3d(-265, -50, 0), New Point3d(0, 50, 120)), 1, 1, 1), New DocObjects.ObjectAttributes With {.Name = "body"})
        ' This case uses the HeelAxis option.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsOrientByBottom", "r180 body _Enter HeelAxis"))
        Dim vBox = PlugInFixture.Named(vDoc, "r180").Geometry.GetBoundingBox(True)
        ' After orienting, the outline runs along +X from about X 0 to about X 250.5. Both box
        ' corners are checked to 2 decimals.
        Assert.Equal(0, vBox.Min.DistanceTo(New Point3d(-0.002, -45.33, 0)), 2)
        Assert.Equal(0, vBox.Max.DistanceTo(New Point3d(250.488, 39.272, 0)), 2)
        Dim vBody = PlugInFixture.Named(vDoc, "body").Geometry.GetBoundingBox(True)
        ' Rounding both ends to 6 places shows the body spans Z 0 to 120 and was not turned upside
        ' down by the reversed outline.
        Assert.Equal({0.0, 120.0}, {Math.Round(vBody.Min.Z, 6), Math.Round(vBody.Max.Z, 6)})
    End Sub

    <Fact>
    Public Sub BottomUnroll_AddsAFlatOutlineAsLongAsTheSideView()
        Dim vDoc = PlugInFixture.NewLastDocument()
        Assert.Equal(Result.Success, PlugInFixture.Run("lsBottomUnroll", "bottom side"))
        ' Single fails the test unless the Unroll layer holds exactly one object.
        Dim vFlat = PlugInFixture.OnLayer(vDoc, "Lasts Studio::Unroll").Single.Geometry.GetBoundingBox(True)
        Dim vBottom = PlugInFixture.Named(vDoc, "bottom").Geometry.GetBoundingBox(True)
        ' The unrolled outline is longer than the bottom's plan length because the bottom's length
        ' is measured along the curved side view.
        Assert.True(vFlat.Max.X - vFlat.Min.X > vBottom.Max.X - vBottom.Min.X)
        ' The outline's width stays that of the bottom, checked to 0 decimals.
        Assert.Equal(vBottom.Max.Y - vBottom.Min.Y, vFlat.Max.Y - vFlat.Min.Y, 0)
        ' The flat outline is closed, so a bottom surface can be made of it.
        Dim vPrinted As String = Nothing
        ' The new outline is passed by its id as text, and the command has to accept it as closed.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsSurfaceFromBottom", PlugInFixture.OnLayer(vDoc, "Lasts Studio::Unroll").Single.Id.ToString, vPrinted))
        Assert.Contains("Bottom surface added", vPrinted)
    End Sub

    <Fact>
    Public Sub BottomFlow_CarriesAFlatLineOntoTheSideView()
        Dim vDoc = PlugInFixture.NewLastDocument()
        ' The line at Y 10 runs from X 5.744 to X 100, which makes it 94.256 long.
        vDoc.Objects.AddLine(New Line(New Point3d(5.744, 10, 0), New Point3d(100, 10, 0)), New DocObjects.ObjectAttributes With {.Name = "line"})
        Assert.Equal(Result.Success, PlugInFixture.Run("lsBottomFlow", "bottom side line"))
        Dim vFlowed = CType(PlugInFixture.OnLayer(vDoc, "Lasts Studio::Flow").Single.Geometry, Curve)
        Dim vSide = CType(PlugInFixture.Named(vDoc, "side").Geometry, Curve)
        Dim t As Double
        ' ClosestPoint returns the parameter t through its second argument, so the side view's
        ' height can be read at the flowed start.
        vSide.ClosestPoint(vFlowed.PointAtStart, t)
        Assert.Equal(10, vFlowed.PointAtStart.Y, 3)
        ' The flowed start takes the side view's Z at that spot, while Y stays 10.
        Assert.Equal(vSide.PointAt(t).Z, vFlowed.PointAtStart.Z, 1)
        ' The length is kept at 94.256 after the flow, checked to 0 decimals.
        Assert.Equal(94.256, vFlowed.GetLength, 0)
    End Sub

    <Fact>
    Public Sub SurfaceFromBottom_IsBoundedByTheBottomCurve()
        Dim vDoc = PlugInFixture.NewLastDocument()
        Assert.Equal(Result.Success, PlugInFixture.Run("lsSurfaceFromBottom", "bottom"))
        Dim vSurface = PlugInFixture.OnLayer(vDoc, "Lasts Studio::Bottom").Single.Geometry.GetBoundingBox(True)
        Dim vBottom = PlugInFixture.Named(vDoc, "bottom").Geometry.GetBoundingBox(True)
        ' The surface reaches the bottom curve's extent in X and Y.
        Assert.Equal(vBottom.Min.X, vSurface.Min.X, 0)
        Assert.Equal(vBottom.Max.Y, vSurface.Max.Y, 0)
        ' A polyline outline too (the README's rectangle).
        vDoc.Objects.AddPolyline({New Point3d(0, 0, 0), New Point3d(250, 0, 0), New Point3d(250, 90, 0), New Point3d(0, 90, 0), New Point3d(0, 0, 0)}, New DocObjects.ObjectAttributes With {.Name = "rectangle"})
        ' The closed 250 x 90 polyline is accepted as an outline just like the curve.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsSurfaceFromBottom", "rectangle"))
        ' Index 1 picks the second surface on the layer, the one just added for the rectangle.
        Dim vRectangle = PlugInFixture.OnLayer(vDoc, "Lasts Studio::Bottom")(1).Geometry.GetBoundingBox(True)
        ' The surface matches the rectangle's corners to 6 decimals, with no trimming or growth.
        Assert.Equal(0, vRectangle.Min.DistanceTo(New Point3d(0, 0, 0)), 6)
        Assert.Equal(0, vRectangle.Max.DistanceTo(New Point3d(250, 90, 0)), 6)
    End Sub

    <Fact>
    Public Sub CurveMorph_MovesPointsByTheDifferenceOfTheCurves()
        Dim vDoc = PlugInFixture.NewLastDocument()
        ' The point sits at X 50, where "from" runs straight along X and "to" rises to Z 20.
        vDoc.Objects.AddPoint(New Point3d(50, 5, 0), New DocObjects.ObjectAttributes With {.Name = "point"})
        vDoc.Objects.AddLine(New Line(New Point3d(0, 0, 0), New Point3d(100, 0, 0)), New DocObjects.ObjectAttributes With {.Name = "from"})
        vDoc.Objects.AddCurve(New PolylineCurve({New Point3d(0, 0, 0), New Point3d(50, 0, 20), New Point3d(100, 0, 0)}), New DocObjects.ObjectAttributes With {.Name = "to"})
        ' Enter ends the selection of objects to move, before the two curves are picked.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsCurveMorph", "point _Enter from to"))
        Dim vMoved = CType(PlugInFixture.Named(vDoc, "point").Geometry, Point).Location
        ' At X 50 the curves differ by (0, 0, 20), so the point moves from (50, 5, 0) to (50, 5,
        ' 20).
        Assert.Equal(New Point3d(50, 5, 20).DistanceTo(vMoved), 0, 1)
    End Sub

    <Fact>
    Public Sub ProjectMorph_DropsCurvesOntoTheLast()
        Dim vDoc = PlugInFixture.NewLastDocument()
        ' The line lies at Z 200, above the body's top face at Z 120.
        vDoc.Objects.AddLine(New Line(New Point3d(50, -20, 200), New Point3d(150, 20, 200)), New DocObjects.ObjectAttributes With {.Name = "line"})
        Assert.Equal(Result.Success, PlugInFixture.Run("lsProjectMorph", "line _Enter body"))
        Dim vProjected = PlugInFixture.OnLayer(vDoc, "Lasts Studio::Projected").Select(Function(o) o.Geometry.GetBoundingBox(True)).ToList
        ' At least one projected result lies flat at Z 120 on the top face, within 0.01.
        Assert.Contains(vProjected, Function(b) Math.Abs(b.Min.Z - 120) < 0.01 AndAlso Math.Abs(b.Max.Z - 120) < 0.01)
    End Sub

    <Fact>
    Public Sub WrapConeTop_KeepsTheDrapeAboveTheHeight()
        Dim vDoc = PlugInFixture.NewLastDocument()
        ' The drape is made at a height of 90.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsWrapConeTop", "body 90"))
        Dim vTop = PlugInFixture.OnLayer(vDoc, "Lasts Studio::Cone top").Single.Geometry.GetBoundingBox(True)
        ' Nothing lies below the given height, and the top reaches the body's top at 120.
        Assert.True(vTop.Min.Z >= 90)
        Assert.Equal(120, vTop.Max.Z, 0)
    End Sub

End Class
