Imports ls.Core.md_Plugin
Imports [lib].rhino.net

''' <summary>
''' The Production Hub panel, registered by obj_Dockbar at load. Its Guid is the panel id. The tool
''' strip runs the hidden production commands; the tree lists the stations of the document, the
''' current one in bold, with their operations.
''' </summary>
<Runtime.InteropServices.Guid("3c5f4f0e-8a52-4d59-9f2e-6b1d2a7c9e41")>
Public Class uc_ProductionHub
    Inherits UserControl

    ''' <summary>
    ''' Caption and command of the buttons; a group's commands go in a drop-down.
    ''' </summary>
    Private Shared ReadOnly cSetup As String(,) = {{"Tools", "lsMOpsTools"}, {"Work plane", "lsMOpsWorkPlane"}, {"Stock", "lsAssignStock"},
                                                   {"Optimize stock", "lsOptimizeStock"}, {"Station", "lsAddStation"}}
    Private Shared ReadOnly cMachining As String(,) = {{"Profiling", "lsMOps2xProfiling"}, {"Pocketing", "lsMOps2xPocketing"}, {"Facing", "lsMOps2xFacing"},
                                                       {"Face top", "lsMOps2xFaceTop"}, {"Engraving", "lsMOps2xEngraving"}, {"Hole pocketing", "lsMOps2xHolePocketing"},
                                                       {"Hole profiling", "lsMOps2xHoleProfiling"}, {"Knife cutting", "lsMOps2xKnifeCutting"}, {"Sawing", "lsMOps2xSawing"},
                                                       {"Horizontal roughing", "lsMOps3xHorizontalRoughing"}, {"Parallel finishing", "lsMOps3xParallelFinishing"},
                                                       {"Projection pocketing", "lsMOps3xProjectionPocketing"}, {"Spiral machining", "lsMOps3xSpiralMachining"},
                                                       {"Drill holes", "lsMOpsHolesDrill"}, {"Tap holes", "lsMOpsHolesTap"}}
    Private Shared ReadOnly cRAndI As String(,) = {{"Fusion", "lsROpsFusion"}, {"Insert helicoids", "lsROpsInsertHelicoids"}, {"Laser engraving", "lsROpsLaserEngraving"},
                                                   {"Resurface", "lsROpsResurface"}, {"Saw cone top", "lsROpsSawConeTop"}, {"Screw plate", "lsROpsScrewPlate"},
                                                   {"Inspect", "lsIOpsInspect"}}
    Private Shared ReadOnly cOutput As String(,) = {{"Regenerate", "lsRegenerate"}, {"Regenerate all", "lsRegenerateAll"}, {"Post", "lsPost"}}

    ''' <summary>
    ''' The hubs on screen, refreshed when the production data changes.
    ''' </summary>
    Private Shared ReadOnly _Open As New List(Of uc_ProductionHub)
    Private ReadOnly _Tools As New ToolStrip With {.Dock = DockStyle.Top, .LayoutStyle = ToolStripLayoutStyle.Flow, .GripStyle = ToolStripGripStyle.Hidden}
    Private ReadOnly _List As New TreeView With {.Dock = DockStyle.Fill}

    Public Sub New()
        AddButtons(_Tools.Items, cSetup)
        _Tools.Items.Add(New ToolStripSeparator)
        For Each vGroup In {("Machining", cMachining), ("R and I", cRAndI)}
            Dim vDropDown As New ToolStripDropDownButton(T(vGroup.Item1))
            AddButtons(vDropDown.DropDownItems, vGroup.Item2, True)
            _Tools.Items.Add(vDropDown)
        Next
        _Tools.Items.Add(New ToolStripSeparator)
        AddButtons(_Tools.Items, cOutput)
        Controls.Add(_List)
        Controls.Add(_Tools)
        _Open.Add(Me)
        Fill(Rhino.RhinoDoc.ActiveDoc)
    End Sub

    ''' <summary>
    ''' Each button runs its command as a command line (lib_Tabs.CommandFromTab).
    ''' </summary>
    Private Sub AddButtons(ivItems As ToolStripItemCollection, ivButtons As String(,), Optional optMenu As Boolean = False)
        For i = 0 To ivButtons.GetLength(0) - 1
            Dim vCommand = ivButtons(i, 1)
            Dim vButton As ToolStripItem = If(optMenu, New ToolStripMenuItem(T(ivButtons(i, 0))), New ToolStripButton(T(ivButtons(i, 0))))
            vButton.ToolTipText = vCommand
            AddHandler vButton.Click, Sub(sender, e) lib_Tabs.CommandFromTab(sender, New List(Of String) From {$"_{vCommand}"})
            ivItems.Add(vButton)
        Next
    End Sub

    ''' <summary>
    ''' Shows the stations and operations of a document in every open hub.
    ''' </summary>
    Friend Shared Sub ShowStore(ivDoc As Rhino.RhinoDoc)
        For Each vHub In _Open
            vHub.Fill(ivDoc)
        Next
    End Sub

    Private Sub Fill(ivDoc As Rhino.RhinoDoc)
        Dim vStations = Store(ivDoc).Element("Stations")
        _List.BeginUpdate()
        _List.Nodes.Clear()
        For Each vStation In If(vStations?.Elements("Station"), Enumerable.Empty(Of XElement))
            Dim vNode = _List.Nodes.Add($"{vStation.@Name} ({vStation.@Post})")
            If vStation.@Name = vStations.@Current Then vNode.NodeFont = New Font(_List.Font, FontStyle.Bold)
            For Each vOperation In vStation.Elements("Operation")
                vNode.Nodes.Add($"{vOperation.@Name} - T{vOperation.@Tool}")
            Next
        Next
        _List.ExpandAll()
        _List.EndUpdate()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _Open.Remove(Me)
        MyBase.Dispose(disposing)
    End Sub

End Class
