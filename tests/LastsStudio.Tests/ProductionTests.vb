Imports Rhino.FileIO

''' <summary>
''' The production commands and the shared operation record, run through md_Plugin's dispatch
''' behind the licence gate.
''' </summary>
<Collection("PlugIn")>
Public Class ProductionTests

    ''' <summary>
    ''' Holding the injected fixture ties the class to the one shared "PlugIn" collection instance,
    ''' though the tests only call its shared helpers.
    ''' </summary>
    Private ReadOnly _Fixture As PlugInFixture

    Public Sub New(ivFixture As PlugInFixture)
        _Fixture = ivFixture
    End Sub

    ''' <summary>
    ''' A last document with an engraver (T1) and a drill (T2), the station "Mill A" (Fanuc) and a
    ''' square "square" at Z 10 and a vertical line "hole" from Z 10 down to 0.
    ''' </summary>
    Private Shared Function NewStationDocument() As RhinoDoc
        ' Builds on the fixture's last document, so bottom, body and side exist next to the square
        ' and the hole.
        Dim vDoc = PlugInFixture.NewLastDocument()
        vDoc.Objects.AddPolyline({New Point3d(0, 0, 10), New Point3d(20, 0, 10), New Point3d(20, 20, 10), New Point3d(0, 20, 10), New Point3d(0, 0, 10)}, New DocObjects.ObjectAttributes With {.Name = "square"})
        vDoc.Objects.AddLine(New Line(New Point3d(5, 5, 10), New Point3d(5, 5, 0)), New DocObjects.ObjectAttributes With {.Name = "hole"})
        ' The fields after Add are number, name, type, diameter, length, feed and spindle speed;
        ' for example, "Add 3 "Ball 6" ball 6 40 1200 15000" lists as "T3 Ball 6: ball D6 L40
        ' F1200 S15000". _Enter ends the loop.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsTools", "Add 1 Engraver engraver 1 20 600 18000 Add 2 Drill drill 5 60 100 3000 _Enter"))
        ' The station name is quoted because it has a space; the test at AddStation expects this
        ' station to become the current one.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsAddStation", """Mill A"" Fanuc"))
        Return vDoc
    End Function

    ''' <summary>
    ''' Calls AddOperation directly rather than through Run, so no prompts are answered; the only
    ''' parameter is Depth, and the source is found by object name.
    ''' </summary>
    Private Shared Function Engrave(ivDoc As RhinoDoc, ivTool As Integer, ivDepth As Double, ivSource As String) As Result
        Return md_Production.AddOperation(ivDoc, "Engraving", ivTool, New Dictionary(Of String, Double) From {{"Depth", ivDepth}}, {PlugInFixture.Named(ivDoc, ivSource).Id})
    End Function

    <Fact>
    Public Sub ProductionHub_OpensThePanelWhoseButtonsRunTheCommands()
        Dim vDoc = NewStationDocument()
        Assert.Equal(Result.Success, Engrave(vDoc, 1, 0.5, "square"))
        ' The panel is looked up by the control type's GUID; closing it first makes the visibility
        ' check prove that the command opened it.
        Dim vId = GetType(Lasts_Studio.uc_ProductionHub).GUID
        UI.Panels.ClosePanel(vId)
        Assert.Equal(Result.Success, PlugInFixture.Run("lsProductionHub", ""))
        Assert.True(UI.Panels.IsPanelVisible(vId))

        Dim vScripts As New List(Of String)
        ' Swaps in a recording script runner so the button clicks are captured instead of run; the
        ' old runner is put back after the Using block.
        Dim vRunner = HostUtils.ScriptRunner
        HostUtils.ScriptRunner = Function(s, e)
                                     vScripts.Add(s)
                                     Return True
                                 End Function
        Using vHub As New Lasts_Studio.uc_ProductionHub
            ' Exactly one root node is expected (the single station), and its first child is the
            ' engraving operation with its tool number.
            Dim vStation = vHub.Controls.OfType(Of System.Windows.Forms.TreeView).Single.Nodes.Cast(Of System.Windows.Forms.TreeNode).Single
            Assert.Equal("Mill A (Fanuc)", vStation.Text)
            Assert.Equal("Engraving 1 - T1", vStation.Nodes(0).Text)
            Dim vTools = vHub.Controls.OfType(Of System.Windows.Forms.ToolStrip).Single
            ' Buttons are found by their tooltip, which holds the command name; the second button
            ' sits in the drop-down's items.
            vTools.Items.OfType(Of System.Windows.Forms.ToolStripButton).First(Function(b) b.ToolTipText = "lsMOpsTools").PerformClick()
            vTools.Items.OfType(Of System.Windows.Forms.ToolStripDropDownButton).First.DropDownItems.Cast(Of System.Windows.Forms.ToolStripItem).First(Function(b) b.ToolTipText = "lsMOps2xEngraving").PerformClick()
        End Using
        HostUtils.ScriptRunner = vRunner
        ' Each click hands the runner its command name with a leading underscore, in click order.
        Assert.Equal({"_lsMOpsTools", "_lsMOps2xEngraving"}, vScripts)
    End Sub

    <Fact>
    Public Sub MOpsTools_AddsListsAndRemovesTools()
        Dim vDoc = PlugInFixture.NewLastDocument()
        Dim vPrinted As String = Nothing
        ' One answer string both adds the tool and lists the table; the List output is what
        ' vPrinted captures.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsTools", "Add 3 ""Ball 6"" ball 6 40 1200 15000 List _Enter", vPrinted))
        Assert.Contains("T3 Ball 6: ball D6 L40 F1200 S15000", vPrinted)
        ' Tool returns an XML element read through the @Type attribute axis; after Remove it
        ' returns Nothing.
        Assert.Equal("ball", md_Production.Tool(vDoc, 3).@Type)
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsTools", "Remove 3 _Enter"))
        Assert.Null(md_Production.Tool(vDoc, 3))
    End Sub

    <Fact>
    Public Sub AToolNumberThatDoesNotExistIsRefused()
        Dim vDoc = NewStationDocument()
        Dim vPrinted As String = Nothing
        Assert.Equal(Result.Failure, PlugInFixture.Run("lsMOpsTools", "Remove 9", vPrinted))
        Assert.Contains("Tool 9: no such tool in the tool table.", vPrinted)
        ' Engrave does not go through Run, so Printed is wrapped around it to capture the refusal
        ' message.
        vPrinted = PlugInFixture.Printed(Sub() Assert.Equal(Result.Failure, Engrave(vDoc, 9, 0.5, "square")))
        Assert.Contains("Tool 9: no such tool in the tool table.", vPrinted)
        Assert.Empty(md_Production.Operations(vDoc))
    End Sub

    <Fact>
    Public Sub MOpsWorkPlane_KeepsThePlaneForTheCurrentStation()
        Dim vDoc = NewStationDocument()
        ' Front's plane has its Z axis along -Y: ZAxis + YAxis has length 0 only when ZAxis is
        ' (0,-1,0). Both the document's plane and the station's stored WorkPlane are checked.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsMOpsWorkPlane", "Front"))
        Assert.Equal(0, (md_LastGeometry.WorkPlane(vDoc).ZAxis + Vector3d.YAxis).Length, 6)
        Assert.Equal(0, (md_Production.ParsePlane(md_Production.CurrentStation(vDoc).@WorkPlane).ZAxis + Vector3d.YAxis).Length, 6)
    End Sub

    <Fact>
    Public Sub AssignStock_IsTheLastsBoxPlusTheMarginOrAPickedObject()
        Dim vDoc = PlugInFixture.NewLastDocument()
        Dim vPrinted As String = Nothing
        ' The body box is 265 x 100 x 120; a margin of 5 on every side gives 275 x 110 x 130 with
        ' its minimum at (-5,-55,-5).
        Assert.Equal(Result.Success, PlugInFixture.Run("lsAssignStock", "Last body 5", vPrinted))
        Assert.Contains("Stock: 275.0 x 110.0 x 130.0", vPrinted)
        Assert.Equal("-5,-55,-5", md_Plugin.Store(vDoc).Element("Stock").@Min)
        ' A computed stock gets an object on the Stock layer. Picking an object instead stores
        ' that object's Id and leaves the layer empty.
        Assert.Single(PlugInFixture.OnLayer(vDoc, "Lasts Studio::Stock"))

        vDoc.Objects.AddMesh(Mesh.CreateFromBox(New BoundingBox(New Point3d(-10, -60, 0), New Point3d(280, 60, 140)), 1, 1, 1), New DocObjects.ObjectAttributes With {.Name = "block"})
        Assert.Equal(Result.Success, PlugInFixture.Run("lsAssignStock", "Object block"))
        Assert.Equal(PlugInFixture.Named(vDoc, "block").Id.ToString, md_Plugin.Store(vDoc).Element("Stock").@Object)
        Assert.Empty(PlugInFixture.OnLayer(vDoc, "Lasts Studio::Stock"))
    End Sub

    <Fact>
    Public Sub OptimizeStock_TurnsTheLastToTheSmallestBox()
        Dim vDoc = PlugInFixture.NewLastDocument()
        Dim vBody = PlugInFixture.Named(vDoc, "body")
        ' Turns the body 30° about Z around its own centre (132.5, 0, 60). The expected 60° brings
        ' the total to 90°, so the box is axis-aligned with its long side along Y: 100 x 265 x
        ' 120.
        vDoc.Objects.Transform(vBody.Id, Transform.Rotation(Math.PI / 6, Vector3d.ZAxis, New Point3d(132.5, 0, 60)), True)
        Dim vPrinted As String = Nothing
        Assert.Equal(Result.Success, PlugInFixture.Run("lsOptimizeStock", "body 5", vPrinted))
        Assert.Contains("Rotated by 60°", vPrinted)
        Assert.Contains("Stock: 100.0 x 265.0 x 120.0", vPrinted)
    End Sub

    <Fact>
    Public Sub AddStation_TakesTheNewOperations()
        Dim vDoc = NewStationDocument()
        Assert.Equal("Mill A", md_Plugin.Store(vDoc).Element("Stations").@Current)
        Assert.Equal(Result.Success, Engrave(vDoc, 1, 0.5, "square"))
        Dim vOperation = md_Production.CurrentStation(vDoc).Element("Operation")
        Assert.Equal("Engraving 1", vOperation.@Name)
        ' Parameters are stored as string attributes, so a depth of 0.5 reads back as "0.5".
        Assert.Equal("0.5", vOperation.Element("Parameters").@Depth)
        ' Toolpaths sit on Toolpaths::<station>::<operation>. The square at Z 10 cut 0.5 deep
        ' gives a minimum Z of 9.5, and its X span of 0 to 20 gives a maximum X of 20.
        Dim vPath = PlugInFixture.OnLayer(vDoc, "Lasts Studio::Toolpaths::Mill A::Engraving 1").Single.Geometry.GetBoundingBox(True)
        Assert.Equal(9.5, vPath.Min.Z, 6)
        Assert.Equal(20, vPath.Max.X, 6)
    End Sub

    <Fact>
    Public Sub Regenerate_FollowsTheMovedSourceCurve()
        Dim vDoc = NewStationDocument()
        Assert.Equal(Result.Success, Engrave(vDoc, 1, 0.5, "square"))
        ' Raising the square by 5 and regenerating from it should put the path at 15 - 0.5 = 14.5.
        vDoc.Objects.Transform(PlugInFixture.Named(vDoc, "square").Id, Transform.Translation(0, 0, 5), True)
        Assert.Equal(Result.Success, PlugInFixture.Run("lsRegenerate", "square _Enter"))
        Assert.Equal(14.5, PlugInFixture.OnLayer(vDoc, "Lasts Studio::Toolpaths::Mill A::Engraving 1").Single.Geometry.GetBoundingBox(True).Min.Z, 6)
    End Sub

    <Fact>
    Public Sub RegenerateAll_RemakesEveryOperation()
        Dim vDoc = NewStationDocument()
        Assert.Equal(Result.Success, Engrave(vDoc, 1, 0.5, "square"))
        Assert.Equal(Result.Success, Engrave(vDoc, 1, 1, "hole"))
        ' Deletes only the second operation's path, so the single path afterwards shows that
        ' RegenerateAll remade the missing one as well.
        For Each vPath In PlugInFixture.OnLayer(vDoc, "Lasts Studio::Toolpaths::Mill A::Engraving 2")
            vDoc.Objects.Delete(vPath, True)
        Next
        Dim vPrinted As String = Nothing
        Assert.Equal(Result.Success, PlugInFixture.Run("lsRegenerateAll", "", vPrinted))
        Assert.Contains("2 / 2 operations regenerated", vPrinted)
        Assert.Single(PlugInFixture.OnLayer(vDoc, "Lasts Studio::Toolpaths::Mill A::Engraving 2"))
    End Sub

    <Fact>
    Public Sub Post_WritesTheStationsProgram()
        Dim vDoc = NewStationDocument()
        Assert.Equal(Result.Success, Engrave(vDoc, 1, 0.5, "square"))
        Assert.Equal(Result.Success, Engrave(vDoc, 2, 0, "hole"))
        ' A fresh name per run keeps parallel or leftover files from colliding.
        Dim vFile = Path.Combine(Path.GetTempPath, $"ls_post_{Guid.NewGuid:N}.nc")
        Try
            Assert.Equal(Result.Success, PlugInFixture.Run("lsPost", $"""Mill A"" ""{vFile}"""))
            ' Strips the "N" sequence numbers up to the first space; lines such as "%", "O0001"
            ' and comments are kept as they are.
            Dim vLines = File.ReadAllLines(vFile).Select(Function(l) If(l.StartsWith("N"), l.Substring(l.IndexOf(" "c) + 1), l)).ToList
            ' Header and first operation: safe Z 15, tool change, spindle S18000 from T1's table
            ' entry, rapid to the square's corner, plunge to 10 - 0.5 = 9.5 at T1's feed of 600,
            ' then the first cut.
            Assert.Equal({"%", "O0001", "(Lasts Studio - Mill A)", "G21 G90 G17", "G0 Z15", "(Engraving 1)", "T1 M6", "S18000 M3", "G0 X0 Y0", "G1 Z9.5 F600", "G1 X20 Y0 Z9.5"}, vLines.Take(11))
            Assert.Contains("T2 M6", vLines)
            ' The drill operation is expected as a G81 cycle at the hole's X5 Y5 to the depth-0
            ' bottom Z0, with retract R15 and T2's feed of 100.
            Assert.Contains("G81 X5 Y5 Z0 R15 F100", vLines)
            ' The program must end by cancelling the cycle, retracting, stopping the spindle and
            ' ending with %.
            Assert.Equal({"G80", "G0 Z15", "M5", "M30", "%"}, vLines.Skip(vLines.Count - 5))
        Finally
            File.Delete(vFile)
        End Try
    End Sub

    <Fact>
    Public Sub TheProductionDataSurvivesSaveAndOpen()
        Dim vDoc = NewStationDocument()
        Assert.Equal(Result.Success, PlugInFixture.Run("lsAssignStock", "Last body 5"))
        Assert.Equal(Result.Success, Engrave(vDoc, 1, 0.5, "square"))
        ' vOpened is active before the hub is built, and the tree is read only after ReadDocument,
        ' so the station node must come from the data read back.
        Dim vOpened As New RhinoDoc
        HostUtils.SetActiveDoc(vOpened)
        Using vHub As New Lasts_Studio.uc_ProductionHub, vStream As New MemoryStream
            ' The test treats Nothing from WriteDocument and ReadDocument as success; the stream
            ' is rewound between them so the reader starts at the first byte.
            Assert.Null(md_Plugin.WriteDocument(vDoc, New BinaryArchiveWriter(vStream), New FileWriteOptions))
            vStream.Position = 0
            Assert.Null(md_Plugin.ReadDocument(vOpened, New BinaryArchiveReader(vStream), New FileReadOptions))
            Assert.Equal("Mill A (Fanuc)", vHub.Controls.OfType(Of System.Windows.Forms.TreeView).Single.Nodes(0).Text)
        End Using
        Assert.Equal("engraver", md_Production.Tool(vOpened, 1).@Type)
        Assert.Equal("-5,-55,-5", md_Plugin.Store(vOpened).Element("Stock").@Min)
        Assert.Equal("Engraving 1", md_Production.Operations(vOpened).Single.@Name)
        ' Comparing the whole station XML as a string checks every attribute and child at once.
        Assert.Equal(md_Production.CurrentStation(vDoc).ToString, md_Production.CurrentStation(vOpened).ToString)
    End Sub

End Class
