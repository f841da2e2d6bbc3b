Imports Rhino.DocObjects
Imports Rhino.Runtime

' The host stand-in keeps one active document, one command line and one panel registry for the
' whole process: the tests of this assembly run one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' lib.rhino.net jobs on the document and the host: layers, objects by name, answers from the
''' command line, panels, the Rhino version check and commands run from a tab.
''' </summary>
Public Class DocumentTests

    ''' <summary>
    ''' Replaces the active document and empties the queued command-line input, so answers left over
    ''' from another test are never read.
    ''' </summary>
    Private Shared Function NewDoc() As RhinoDoc
        HostUtils.SetActiveDoc(New RhinoDoc())
        Rhino.Input.HostInput.Clear()
        Return RhinoDoc.ActiveDoc
    End Function

    ''' <summary>
    ''' Compares points within 1e-9 and puts both points in the failure message.
    ''' </summary>
    Private Shared Sub Near(expected As Point3d, actual As Point3d)
        Assert.True(expected.DistanceTo(actual) < 0.000000001, $"expected {expected}, got {actual}")
    End Sub

    <Fact>
    Public Sub Layers_PathsVisibilityLocksObjectsAndNuke()
        Dim doc = NewDoc()
        ' Looking up a full path creates the missing levels. With the Default layer that makes
        ' five layers: Default, Lasts, Left, Heel and Right.
        Dim heel = lib_Layers.IndexOf("Lasts::Left::Heel")
        Assert.Equal("Lasts::Left::Heel", doc.Layers(heel).FullPath)
        ' A second lookup of the same path must return the same index without adding a layer.
        Assert.Equal(heel, lib_Layers.IndexOf("Lasts::Left::Heel"))
        Dim left = lib_Layers.IndexOf("Lasts::Left"), lasts = lib_Layers.IndexOf("Lasts")
        Dim right = lib_Layers.IndexOf("Lasts::Right")
        Assert.Equal(5, doc.Layers.Count)
        ' The name is matched regardless of case, and the match is found two levels below the
        ' given parent.
        Assert.Same(doc.Layers(heel), lib_Layers.FindName("HEEL", doc.Layers(lasts)))
        ' With False as the third argument the same lookup must return Nothing.
        Assert.Null(lib_Layers.FindName("Heel", doc.Layers(lasts), False))

        ' Hiding a grandparent makes Heel count as invisible even though its own flag is
        ' unchanged. ForceVisibility must make it visible again.
        doc.Layers(lasts).IsVisible = False
        Assert.False(lib_Layers.IsVisible(heel))
        lib_Layers.ForceVisibility(heel)
        Assert.True(lib_Layers.IsVisible(heel))
        ' A locked parent locks Heel but not its sibling Right. Unlock must clear the lock that
        ' Heel inherits.
        doc.Layers(left).IsLocked = True
        Assert.True(lib_Layers.IsLocked(heel))
        Assert.False(lib_Layers.IsLocked(right))
        lib_Layers.Unlock(heel)
        Assert.False(lib_Layers.IsLocked(heel))

        ' One point each on Heel, Left and the default layer. Left alone holds one object, and two
        ' once sublayers are included.
        doc.Objects.AddPoint(New Point3d(1, 2, 3), New ObjectAttributes() With {.LayerIndex = heel})
        doc.Objects.AddPoint(New Point3d(4, 5, 6), New ObjectAttributes() With {.LayerIndex = left})
        doc.Objects.AddPoint(Point3d.Origin)
        Assert.Equal(1, lib_Layers.GetObjects(left).Count)
        Assert.Equal(2, lib_Layers.GetObjects(left, True).Count)
        ' Nuking Lasts removes its whole subtree and the objects on it, leaving only the point on
        ' Default and the Default layer.
        Assert.True(lib_Layers.Nuke(lasts))
        Assert.Equal(1, doc.Objects.Count)
        Assert.Equal(-1, doc.Layers.FindByFullPath("Lasts::Left", -1))
        Assert.Equal("Default", Assert.Single(doc.Layers).Name)
    End Sub

    <Fact>
    Public Sub RhinoUtils_UnitNamesAndObjectsByName()
        Dim doc = NewDoc()
        Assert.Equal("mm", lib_RhinoUtils.UnitsToShortString(UnitSystem.Millimeters))
        Assert.Equal("in", lib_RhinoUtils.UnitsToShortString(UnitSystem.Inches))
        ' Two names differ only by case, and one object has no name at all.
        For Each n In {"Heel", "heel", "Toe", Nothing}
            doc.Objects.AddPoint(Point3d.Origin, New ObjectAttributes() With {.Name = n})
        Next
        ' The default search ignores case, so both "Heel" and "heel" match. With True only the
        ' exact-case "heel" matches.
        Assert.Equal(2, lib_RhinoUtils.FindByName("HEEL").Length)
        Assert.Equal("heel", lib_RhinoUtils.FindByName("heel", True).Single().Name)
    End Sub

    <Fact>
    Public Sub Directions_ReadTheCommandLine()
        NewDoc()
        Dim dict = obj_Dictionary.DefaultProperties()
        ' Push queues command-line answers that the next prompts read in order.
        Rhino.Input.HostInput.Push("Front")
        ' The Front option gives a plane whose Z axis points toward -Y.
        Near(New Point3d(0, -1, 0), New Point3d(sel_Directions.CPlane_Select(dict, 0.1).ZAxis))
        ' 3Point: origin, then the Z direction, then the X direction (both dragged with gp_GetLine).
        Rhino.Input.HostInput.Push("3Point 1,2,3 1,2,8 6,2,3")
        Dim pln = sel_Directions.CPlane_Select(dict, 0.1)
        Near(New Point3d(1, 2, 3), pln.Origin)
        Near(New Point3d(1, 0, 0), New Point3d(pln.XAxis))
        Near(New Point3d(0, 0, 1), New Point3d(pln.ZAxis))
        ' The origin picked again as the Z direction gives no line: the options are asked again.
        Rhino.Input.HostInput.Push("3Point 1,2,3 1,2,3 Front")
        Near(New Point3d(0, -1, 0), New Point3d(sel_Directions.CPlane_Select(dict, 0.1).ZAxis))
        ' The vector runs from (1,1,0) to (1,4,0), giving (0,3,0), which is not normalized.
        Rhino.Input.HostInput.Push("2Point 1,1,0 1,4,0")
        Near(New Point3d(0, 3, 0), New Point3d(sel_Directions.Vector_Select(dict, 0.1)))
        Rhino.Input.HostInput.Push("_Cancel")
        ' Cancelling must return an invalid vector and not a zero-length one.
        Assert.False(sel_Directions.Vector_Select(dict, 0.1).IsValid)
    End Sub

    <Fact>
    Public Sub GetLine_DrawsFromItsStartAndRefusesALineShorterThanTheTolerance()
        NewDoc()
        ' Two points are queued, one for each Get call on the same getter.
        Rhino.Input.HostInput.Push("5,4,0 1.05,1,0")
        Using gp As New gp_GetLine(New Point3d(1, 1, 0), 0.1)
            Assert.Equal(Rhino.Input.GetResult.Point, gp.Get())
            ' The line starts at the constructor's point. From (1,1,0) to (5,4,0) the length is
            ' √(16+9) = 5.
            Assert.Equal(New Line(New Point3d(1, 1, 0), New Point3d(5, 4, 0)), gp.Line())
            Assert.True(gp.IsValid())
            Assert.Equal(5.0, gp.Distance(), 9)
            ' (1.05,1,0) lies 0.05 from the start, below the 0.1 tolerance, so the line is
            ' refused.
            gp.Get()
            Assert.False(gp.IsValid())
        End Using
        ' Constrained: the end is the point on the base line (the view looks down -Z).
        Rhino.Input.HostInput.Push("10,0,0")
        ' With the base line along (1,1,0), the pick (10,0,0) projects to (5,5,0), because its dot
        ' product with the unit direction is 10/√2.
        Using gp As New gp_GetLine(Point3d.Origin, New Vector3d(1, 1, 0), 0.1)
            Assert.Equal(Rhino.Input.GetResult.Point, gp.Get())
            Near(New Point3d(5, 5, 0), gp.Line().To)
        End Using
    End Sub

    ''' <summary>
    ''' The fixed GUID gives the panel type a stable id, which GetType(...).GUID reads below.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("5d2c1a9e-3f47-4b8e-9a61-0c7e2b4f8d13")>
    Public Class LastsPanel
    End Class

    <Fact>
    Public Sub Dockbar_RegistersThePanelAndOpensItWhenRhinoIsReady()
        Dim id = GetType(LastsPanel).GUID
        Rhino.UI.Panels.OpenPanel(Rhino.UI.PanelIds.Layers)
        ' The panel type is registered as soon as the bar is made, but it stays hidden until the
        ' host reports that it is initialized.
        Using bar As New obj_Dockbar(Nothing, id, obj_Dockbar.ePanelMode.Sibling, GetType(LastsPanel), "Lasts Studio", Nothing)
            Assert.Same(GetType(LastsPanel), Rhino.UI.Panels.GetPanelType(id))
            Assert.False(Rhino.UI.Panels.IsPanelVisible(id))
            HostUtils.RaiseInitialized()
            Assert.True(Rhino.UI.Panels.IsPanelVisible(id))
        End Using
    End Sub

    <Fact>
    Public Sub SystemRequirements_SameMajorAndNoHigherMinor()
        HostUtils.SetRhinoVersion(New Version(8, 4, 0, 0))
        Try
            ' With host version 8.4: 8.4 passes, and 8.0.12 passes with a lower minor. 8.5 fails
            ' with a higher minor, 7.0 fails with a different major, and no version fails.
            Assert.True(New obj_SystemRequirements(New Version(8, 4)).IsValid())
            Assert.True(New obj_SystemRequirements(New Version(8, 0, 12)).IsValid())
            Assert.False(New obj_SystemRequirements(New Version(8, 5)).IsValid())
            Assert.False(New obj_SystemRequirements(New Version(7, 0)).IsValid())
            Assert.False(New obj_SystemRequirements().IsValid())
        Finally
            ' Restores the version the other tests expect, even when an assertion fails.
            HostUtils.SetRhinoVersion(New Version(8, 0, 0, 0))
        End Try
    End Sub

    <Fact>
    Public Sub Tabs_RunTheCommandsOfATabThroughTheHost()
        Dim ran As New List(Of String)
        ' Records each script and reports success, so the test can check which commands ran and in
        ' what order.
        HostUtils.ScriptRunner = Function(script, echo)
                                     ran.Add(script)
                                     Return True
                                 End Function
        Try
            Using strip As New System.Windows.Forms.ToolStrip(), button As New System.Windows.Forms.ToolStripButton("Grade")
                strip.Items.Add(button)
                ' Nothing means the commands ran, each one passed to the host in list order. The
                ' strip must be enabled again afterwards.
                Assert.Null(lib_Tabs.CommandFromTab(button, New List(Of String) From {"_LsGrading", "-_LsExport _Enter"}))
                Assert.Equal({"_LsGrading", "-_LsExport _Enter"}, ran)
                Assert.True(strip.Enabled)
            End Using
            ' A sender that is not a tool strip item gives a non-null result and runs nothing, so
            ' the count stays at 2.
            Assert.NotNull(lib_Tabs.CommandFromTab(New Object(), New List(Of String) From {"_LsGrading"}))
            Assert.Equal(2, ran.Count)
        Finally
            HostUtils.ScriptRunner = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub UI_FindsALocalizedOptionInEitherLanguage()
        Dim pairs = {New Rhino.UI.LocalizeStringPair("Top", "Oben"), New Rhino.UI.LocalizeStringPair("Front", "Vorne")}
        ' The text matches either the English or the localized string of a pair, regardless of
        ' case. No match gives -1.
        Assert.Equal(1, lib_UI.IndexOfLocalizeString(pairs, "vorne"))
        Assert.Equal(1, lib_UI.IndexOfLocalizeString(pairs, "FRONT"))
        Assert.Equal(-1, lib_UI.IndexOfLocalizeString(pairs, "Left"))
    End Sub

End Class
