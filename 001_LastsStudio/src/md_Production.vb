Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports [lib].rhino.net
Imports ls.Core.md_Plugin

Namespace Global.ls.Core

    ''' <summary>
    ''' The production commands and the operation records. All of it lives in the document's data
    ''' store: Tools/Tool, WorkPlane, Stock and Stations/Station/Operation, where an operation keeps
    ''' its type, tool number, parameters (the attributes of its Parameters element) and source
    ''' object ids, and its station keeps the work plane and the post format.
    ''' </summary>
    Friend Module md_Production

        Friend ReadOnly cToolTypes As String() = {"flat", "ball", "drill", "tap", "saw", "knife", "engraver", "laser"}
        ''' <summary>
        ''' ISO writes plain blocks; Fanuc adds the % tape marks, a program number and block numbers.
        ''' </summary>
        Friend ReadOnly cPostFormats As String() = {"ISO", "Fanuc"}
        ''' <summary>
        ''' Longest chord of the polyline that stands for a curve in a toolpath (mm).
        ''' </summary>
        Private Const cChord As Double = 0.5
        ''' <summary>
        ''' Rapid moves run this far above the stock and the toolpaths; drilling cycles start this
        ''' far above the hole (mm).
        ''' </summary>
        Private Const cClearance As Double = 5
        Private ReadOnly cInvariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

#Region "Commands"
        ''' <summary>
        ''' Opens the Production Hub panel and shows the document's stations in it.
        ''' </summary>
        Friend Function ProductionHub(ivDoc As RhinoDoc) As Result
            Dim vId = GetType(Lasts_Studio.uc_ProductionHub).GUID
            UI.Panels.OpenPanel(vId)
            If Not UI.Panels.IsPanelVisible(vId) Then RhinoApp.WriteLine(T("The Production Hub panel is not registered.")) : Return Result.Failure
            Lasts_Studio.uc_ProductionHub.ShowStore(ivDoc)
            Return Result.Success
        End Function

        ''' <summary>
        ''' The tool table: adds (a number in use is replaced), lists and removes tools until Enter.
        ''' </summary>
        Friend Function MOpsTools(ivDoc As RhinoDoc) As Result
            Dim vTools = StoreElement(ivDoc, "Tools")
            Do
                Select Case AskOption("Tools (Enter to finish)", {"Add", "List", "Remove"})
                    Case 0
                        Dim vNumber As Double = vTools.Elements("Tool").Select(Function(x) CInt(x.Attribute("Number"))).DefaultIfEmpty(0).Max + 1
                        If Not AskNumber("Tool number", vNumber) Then Return Result.Cancel
                        Dim vName = $"Tool {CInt(vNumber)}"
                        If Not AskString("Tool name", vName) Then Return Result.Cancel
                        Dim vType = AskOption("Tool type", cToolTypes)
                        If vType < 0 Then Return Result.Cancel
                        Dim vDiameter As Double = 6, vLength As Double = 50, vFeed As Double = 1000, vSpeed As Double = 12000
                        If Not AskNumber("Diameter", vDiameter) OrElse Not AskNumber("Length", vLength) OrElse Not AskNumber("Feed (mm/min)", vFeed) OrElse Not AskNumber("Speed (rpm)", vSpeed) Then Return Result.Cancel
                        Tool(ivDoc, CInt(vNumber))?.Remove()
                        Dim vTool As New XElement("Tool", New XAttribute("Number", CInt(vNumber)), New XAttribute("Name", vName), New XAttribute("Type", cToolTypes(vType)),
                                                  New XAttribute("Diameter", vDiameter), New XAttribute("Length", vLength), New XAttribute("Feed", vFeed), New XAttribute("Speed", vSpeed))
                        vTools.Add(vTool)
                        RhinoApp.WriteLine(ToolText(vTool))
                    Case 1
                        If Not vTools.HasElements Then RhinoApp.WriteLine(T("The tool table is empty."))
                        For Each vTool In vTools.Elements("Tool").OrderBy(Function(x) CInt(x.Attribute("Number")))
                            RhinoApp.WriteLine(ToolText(vTool))
                        Next
                    Case 2
                        Dim vNumber As Double = 1
                        If Not AskNumber("Tool number", vNumber) Then Return Result.Cancel
                        Dim vTool = Tool(ivDoc, CInt(vNumber))
                        If vTool Is Nothing Then RhinoApp.WriteLine($"{T("Tool")} {CInt(vNumber)}: {T("no such tool in the tool table.")}") : Return Result.Failure
                        vTool.Remove()
                        RhinoApp.WriteLine($"{T("Tool")} {CInt(vNumber)} {T("removed")}")
                    Case Else
                        Return Result.Success
                End Select
            Loop
        End Function

        ''' <summary>
        ''' Sets the machining work plane; the current station takes it too.
        ''' </summary>
        Friend Function MOpsWorkPlane(ivDoc As RhinoDoc) As Result
            Dim vPlane = sel_Directions.CPlane_Select(Dictionary, ivDoc.ModelAbsoluteTolerance)
            If Not vPlane.IsValid Then Return Result.Cancel
            StoreElement(ivDoc, "WorkPlane").Value = PlaneText(vPlane)
            CurrentStation(ivDoc)?.SetAttributeValue("WorkPlane", PlaneText(vPlane))
            RhinoApp.WriteLine($"{T("Work plane")}: {T("origin")} {vPlane.Origin}, Z {vPlane.ZAxis}")
            Return Result.Success
        End Function

        ''' <summary>
        ''' The stock: a picked object, or the bounding box of the last plus a margin.
        ''' </summary>
        Friend Function AssignStock(ivDoc As RhinoDoc) As Result
            Dim vFrom = AskOption("Stock from", {"Object", "Last"})
            If vFrom < 0 Then Return Result.Cancel
            Dim vPicked = PickObjects(If(vFrom = 0, "Select the stock", "Select the last"), ObjectType.Mesh Or ObjectType.Brep Or ObjectType.Extrusion Or ObjectType.SubD)
            If vPicked Is Nothing Then Return Result.Cancel
            Dim vMargin As Double = 0
            If vFrom = 1 Then
                vMargin = 5
                If Not AskNumber("Margin", vMargin) Then Return Result.Cancel
            End If
            SetStock(ivDoc, vPicked(0), vFrom = 0, vMargin)
            Return Result.Success
        End Function

        ''' <summary>
        ''' Turns the last (and its bottom curve, when it is a registered last) about the work plane
        ''' Z through its centre to the angle, in steps, whose stock box is smallest, and makes that
        ''' box the stock with the margin of the stock before. A quarter turn only swaps the box's
        ''' sides, so the angles run from 0 to 90 degrees.
        ''' </summary>
        Friend Function OptimizeStock(ivDoc As RhinoDoc) As Result
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep Or ObjectType.SubD)
            If vLast Is Nothing Then Return Result.Cancel
            Dim vStep As Double = 5
            If Not AskNumber("Angle step (degrees)", vStep) Then Return Result.Cancel
            If vStep <= 0 Then RhinoApp.WriteLine(T("The angle step must be greater than 0.")) : Return Result.Failure

            Dim vPlane = md_LastGeometry.WorkPlane(ivDoc)
            Dim vToPlane = Transform.PlaneToPlane(vPlane, Plane.WorldXY)
            Dim vCenter = vLast(0).Geometry.GetBoundingBox(True).Center
            Dim vBestAngle As Double = 0, vBestArea = Double.MaxValue
            For i = 0 To CInt(Math.Ceiling(90 / vStep)) - 1
                Dim vBox = vLast(0).Geometry.GetBoundingBox(vToPlane * Transform.Rotation(RhinoMath.ToRadians(i * vStep), vPlane.ZAxis, vCenter))
                Dim vArea = (vBox.Max.X - vBox.Min.X) * (vBox.Max.Y - vBox.Min.Y)
                If vArea < vBestArea - ivDoc.ModelAbsoluteTolerance Then vBestArea = vArea : vBestAngle = i * vStep
            Next

            Dim vRotation = Transform.Rotation(RhinoMath.ToRadians(vBestAngle), vPlane.ZAxis, vCenter)
            Dim vBottom = md_LastGeometry.LastRecord(ivDoc, vLast(0).Id)?.@Bottom
            For Each vId In If(vBottom Is Nothing, {vLast(0).Id}, {vLast(0).Id, Guid.Parse(vBottom)})
                ivDoc.Objects.Transform(vId, vRotation, True)
            Next
            RhinoApp.WriteLine($"{T("Rotated by")} {vBestAngle:0.##}°")
            SetStock(ivDoc, ivDoc.Objects.FindId(vLast(0).Id), False, Value(Store(ivDoc).Element("Stock"), "Margin"))
            Return Result.Success
        End Function

        ''' <summary>
        ''' Adds a station with the machining work plane and a post format and makes it current; the
        ''' name of an existing station makes that one current again, with its work plane.
        ''' </summary>
        Friend Function AddStation(ivDoc As RhinoDoc) As Result
            Dim vStations = StoreElement(ivDoc, "Stations")
            Dim vName = $"Station {vStations.Elements("Station").Count + 1}"
            If Not AskString("Name of the station", vName) Then Return Result.Cancel
            If Not ModelComponent.IsValidComponentName(vName) Then RhinoApp.WriteLine($"{T("Invalid name")}: {vName}") : Return Result.Failure
            Dim vStation = Station(ivDoc, vName)
            If vStation Is Nothing Then
                Dim vPost = AskOption("Post format", cPostFormats)
                If vPost < 0 Then Return Result.Cancel
                vStation = NewStation(ivDoc, vName, cPostFormats(vPost))
            Else
                StoreElement(ivDoc, "WorkPlane").Value = vStation.@WorkPlane
                vStations.SetAttributeValue("Current", vName)
            End If
            RhinoApp.WriteLine($"{T("Current station")}: {vName} ({vStation.@Post}), {vStation.Elements("Operation").Count} {T("operations")}")
            Lasts_Studio.uc_ProductionHub.ShowStore(ivDoc)
            Return Result.Success
        End Function

        ''' <summary>
        ''' Recomputes the operations whose toolpaths or source objects are picked.
        ''' </summary>
        Friend Function Regenerate(ivDoc As RhinoDoc) As Result
            Dim vPicked = PickObjects("Select toolpaths or source objects", ObjectType.AnyObject, True)
            If vPicked Is Nothing Then Return Result.Cancel
            Dim vIds = vPicked.Select(Function(o) o.Id.ToString).ToList
            Dim vLayers = vPicked.Select(Function(o) ivDoc.Layers(o.Attributes.LayerIndex).FullPath).ToList
            Dim vOperations = Operations(ivDoc).Where(Function(x) vLayers.Contains(ToolpathLayer(x, True)) OrElse x.Elements("Source").Any(Function(s) vIds.Contains(s.@Id))).ToList
            If vOperations.Count = 0 Then RhinoApp.WriteLine(T("No operation uses the selected objects.")) : Return Result.Failure
            Return RegenerateOperations(ivDoc, vOperations)
        End Function

        Friend Function RegenerateAll(ivDoc As RhinoDoc) As Result
            Dim vOperations = Operations(ivDoc)
            If vOperations.Count = 0 Then RhinoApp.WriteLine(T("There are no operations.")) : Return Result.Failure
            Return RegenerateOperations(ivDoc, vOperations)
        End Function

        ''' <summary>
        ''' Writes the NC program of a station to a file (beside the document, else in the
        ''' documents folder, unless another is given).
        ''' </summary>
        Friend Function Post(ivDoc As RhinoDoc) As Result
            Dim vName = CurrentStation(ivDoc)?.@Name
            If Not AskString("Station to post", vName) Then Return Result.Cancel
            Dim vStation = Station(ivDoc, vName)
            If vStation Is Nothing Then RhinoApp.WriteLine($"{T("No such station")}: {vName}") : Return Result.Failure
            Dim vFolder = If(String.IsNullOrEmpty(ivDoc.Path), Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), IO.Path.GetDirectoryName(ivDoc.Path))
            Dim vFile = IO.Path.Combine(vFolder, $"{vName}.nc")
            If Not AskString("NC file", vFile) Then Return Result.Cancel
            Dim vProgram = NCProgram(ivDoc, vStation)
            Try
                IO.File.WriteAllLines(vFile, vProgram)
            Catch ex As Exception
                RhinoApp.WriteLine(ex.Message)
                Return Result.Failure
            End Try
            RhinoApp.WriteLine($"{vName}: {vProgram.Count} {T("lines written to")} {vFile}")
            Return Result.Success
        End Function
#End Region

#Region "Operations"
        ''' <summary>
        ''' Records an operation in the current station (a first station is made when there is none)
        ''' and computes its toolpaths. The record is dropped when the tool is not in the tool table
        ''' or no toolpath comes out.
        ''' </summary>
        Friend Function AddOperation(ivDoc As RhinoDoc, ivType As String, ivToolNumber As Integer, ivParameters As Dictionary(Of String, Double), ivSourceIds As IEnumerable(Of Guid)) As Result
            If Tool(ivDoc, ivToolNumber) Is Nothing Then RhinoApp.WriteLine($"{T("Tool")} {ivToolNumber}: {T("no such tool in the tool table.")}") : Return Result.Failure
            Dim vStation = CurrentStation(ivDoc)
            If vStation Is Nothing Then vStation = NewStation(ivDoc, $"Station {StoreElement(ivDoc, "Stations").Elements("Station").Count + 1}", cPostFormats(0))
            Dim vNumber = 1
            While vStation.Elements("Operation").Any(Function(x) x.@Name = $"{ivType} {vNumber}")
                vNumber += 1
            End While
            Dim vOperation As New XElement("Operation", New XAttribute("Name", $"{ivType} {vNumber}"), New XAttribute("Type", ivType), New XAttribute("Tool", ivToolNumber),
                                           New XElement("Parameters", ivParameters.Select(Function(p) New XAttribute(p.Key, p.Value))),
                                           ivSourceIds.Select(Function(i) New XElement("Source", New XAttribute("Id", i))))
            vStation.Add(vOperation)
            If RegenerateOperation(ivDoc, vOperation) < 0 Then vOperation.Remove() : Return Result.Failure
            Lasts_Studio.uc_ProductionHub.ShowStore(ivDoc)
            Return Result.Success
        End Function

        ''' <summary>
        ''' Computes an operation's toolpaths from its record and puts them on its toolpath layer in
        ''' place of the earlier ones. Returns how many there are, -1 when none could be made (the
        ''' reason is printed and the layer is left empty).
        ''' </summary>
        Friend Function RegenerateOperation(ivDoc As RhinoDoc, ivOperation As XElement) As Integer
            Dim vLayer = ToolpathLayer(ivOperation, False)
            Dim vIndex = ivDoc.Layers.FindByFullPath($"{cProductName}::{vLayer}", -1)
            If vIndex >= 0 Then
                For Each vObject In ivDoc.Objects.FindByLayer(ivDoc.Layers(vIndex))
                    ivDoc.Objects.Delete(vObject, True)
                Next
            End If

            Dim vName = $"{ivOperation.Parent.@Name}: {ivOperation.@Name}"
            Dim vTool = Tool(ivDoc, CInt(ivOperation.Attribute("Tool")))
            If vTool Is Nothing Then RhinoApp.WriteLine($"{vName}: {T("Tool")} {ivOperation.@Tool}: {T("no such tool in the tool table.")}") : Return -1
            Dim vSources = ivOperation.Elements("Source").Select(Function(x) ivDoc.Objects.FindId(Guid.Parse(x.@Id))).Where(Function(o) o IsNot Nothing).Select(Function(o) o.Geometry).ToList
            If vSources.Count = 0 AndAlso ivOperation.Elements("Source").Any Then RhinoApp.WriteLine($"{vName}: {T("its source objects are gone.")}") : Return -1
            Dim vParameters = ivOperation.Element("Parameters").Attributes.ToDictionary(Function(a) a.Name.LocalName, Function(a) CDbl(a))

            Dim vPaths = Toolpaths(ivDoc, ivOperation.@Type, vSources, ParsePlane(ivOperation.Parent.@WorkPlane), vTool, vParameters)
            If vPaths Is Nothing OrElse vPaths.Count = 0 Then RhinoApp.WriteLine($"{vName}: {T("no toolpath could be computed.")}") : Return -1
            For Each vPath In vPaths
                AddToLayer(ivDoc, New PolylineCurve(vPath), vLayer)
            Next
            RhinoApp.WriteLine($"{vName}: {vPaths.Count} {T("toolpaths")}")
            Return vPaths.Count
        End Function

        ''' <summary>
        ''' The operation types. Each type's function gets the source geometry, the station's work
        ''' plane, the tool and the parameters, and returns the toolpaths as polylines in world
        ''' coordinates (for drill and tap tools one polyline per hole, from its top to its bottom,
        ''' which lsPost writes as a cycle); Nothing or none when it fails.
        ''' </summary>
        Private Function Toolpaths(ivDoc As RhinoDoc, ivType As String, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Select Case ivType
                Case "Engraving" : Return EngravingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "Profiling" : Return md_Machining.ProfilingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "Pocketing" : Return md_Machining.PocketingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "Facing" : Return md_Machining.FacingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "FaceTop" : Return md_Machining.FaceTopPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "HolePocketing" : Return md_Machining.HolePocketingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "HoleProfiling" : Return md_Machining.HoleProfilingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "KnifeCutting" : Return md_Machining.KnifeCuttingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "Sawing" : Return md_Machining.SawingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "HorizontalRoughing" : Return md_Machining.HorizontalRoughingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "ParallelFinishing" : Return md_Machining.ParallelFinishingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "ProjectionPocketing" : Return md_Machining.ProjectionPocketingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "SpiralMachining" : Return md_Machining.SpiralMachiningPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "Drill" : Return md_Machining.HolePaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "Tap" : Return md_Machining.HolePaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case "Laser" : Return md_ROperations.LaserPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Case Else
                    RhinoApp.WriteLine($"{T("Unknown operation type")}: {ivType}")
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Engraving: each source curve, lowered by the parameter Depth along the work plane Z.
        ''' </summary>
        Friend Function EngravingPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vDepth As Double = 0
            ivParameters.TryGetValue("Depth", vDepth)
            Dim vDown = Transform.Translation(ivPlane.ZAxis * -vDepth)
            Return ivSources.OfType(Of Curve).Select(Function(c)
                                                        Dim vPath = ToPolyline(c)
                                                        vPath.Transform(vDown)
                                                        Return vPath
                                                    End Function).ToList
        End Function

        ''' <summary>
        ''' A curve as a polyline: its own vertices, else points no more than cChord apart.
        ''' </summary>
        Friend Function ToPolyline(ivCurve As Curve) As Polyline
            Dim vPolyline As Polyline = Nothing
            If ivCurve.TryGetPolyline(vPolyline) Then Return vPolyline
            Dim vPoints As Point3d() = Nothing
            ivCurve.DivideByCount(Math.Max(2, CInt(Math.Ceiling(ivCurve.GetLength / cChord))), True, vPoints)
            vPolyline = New Polyline(vPoints)
            If ivCurve.IsClosed Then vPolyline.Add(vPoints(0))
            Return vPolyline
        End Function

        ''' <summary>
        ''' The tool with this number in the tool table; Nothing if there is none.
        ''' </summary>
        Friend Function Tool(ivDoc As RhinoDoc, ivNumber As Integer) As XElement
            Return StoreElement(ivDoc, "Tools").Elements("Tool").FirstOrDefault(Function(x) CInt(x.Attribute("Number")) = ivNumber)
        End Function

        ''' <summary>
        ''' A number attribute of a store element (a tool, the stock); optDefault when it is missing.
        ''' </summary>
        Friend Function Value(ivElement As XElement, ivName As String, Optional optDefault As Double = 0) As Double
            Dim vAttribute = ivElement?.Attribute(ivName)
            Return If(vAttribute Is Nothing, optDefault, CDbl(vAttribute))
        End Function

        Friend Function Station(ivDoc As RhinoDoc, ivName As String) As XElement
            Return StoreElement(ivDoc, "Stations").Elements("Station").FirstOrDefault(Function(x) x.@Name = ivName)
        End Function

        ''' <summary>
        ''' The station new operations go to; Nothing before the first one.
        ''' </summary>
        Friend Function CurrentStation(ivDoc As RhinoDoc) As XElement
            Return Station(ivDoc, StoreElement(ivDoc, "Stations").@Current)
        End Function

        Friend Function Operations(ivDoc As RhinoDoc) As List(Of XElement)
            Return StoreElement(ivDoc, "Stations").Elements("Station").Elements("Operation").ToList
        End Function

        ''' <summary>
        ''' "Toolpaths::station::operation", below "Lasts Studio::" when ivFull.
        ''' </summary>
        Private Function ToolpathLayer(ivOperation As XElement, ivFull As Boolean) As String
            Return $"{If(ivFull, cProductName & "::", "")}Toolpaths::{ivOperation.Parent.@Name}::{ivOperation.@Name}"
        End Function

        ''' <summary>
        ''' A new station with the machining work plane, made current.
        ''' </summary>
        Private Function NewStation(ivDoc As RhinoDoc, ivName As String, ivPost As String) As XElement
            Dim vStations = StoreElement(ivDoc, "Stations")
            Dim vStation As New XElement("Station", New XAttribute("Name", ivName), New XAttribute("Post", ivPost), New XAttribute("WorkPlane", PlaneText(md_LastGeometry.WorkPlane(ivDoc))))
            vStations.Add(vStation)
            vStations.SetAttributeValue("Current", ivName)
            Return vStation
        End Function

        Private Function RegenerateOperations(ivDoc As RhinoDoc, ivOperations As List(Of XElement)) As Result
            Dim vFailed = ivOperations.Where(Function(o) RegenerateOperation(ivDoc, o) < 0).Count
            RhinoApp.WriteLine($"{ivOperations.Count - vFailed} / {ivOperations.Count} {T("operations regenerated")}")
            Return If(vFailed = 0, Result.Success, Result.Failure)
        End Function

        ''' <summary>
        ''' Keeps the stock: the box of the object in work plane coordinates grown by the margin. A
        ''' picked stock object is the stock itself; a box made from the last is drawn on the Stock
        ''' layer in place of the one before.
        ''' </summary>
        Private Sub SetStock(ivDoc As RhinoDoc, ivObject As RhinoObject, ivIsStock As Boolean, ivMargin As Double)
            Dim vPlane = md_LastGeometry.WorkPlane(ivDoc)
            Dim vBox = ivObject.Geometry.GetBoundingBox(Transform.PlaneToPlane(vPlane, Plane.WorldXY))
            vBox.Inflate(ivMargin)
            Dim vIndex = ivDoc.Layers.FindByFullPath($"{cProductName}::Stock", -1)
            If vIndex >= 0 Then
                For Each vObject In ivDoc.Objects.FindByLayer(ivDoc.Layers(vIndex)).Where(Function(o) o.Id <> ivObject.Id)
                    ivDoc.Objects.Delete(vObject, True)
                Next
            End If
            Dim vId = ivObject.Id
            If Not ivIsStock Then
                Dim vMesh = Mesh.CreateFromBox(vBox, 1, 1, 1)
                vMesh.Transform(Transform.PlaneToPlane(Plane.WorldXY, vPlane))
                vId = AddToLayer(ivDoc, vMesh, "Stock")
            End If
            Store(ivDoc).Element("Stock")?.Remove()
            Store(ivDoc).Add(New XElement("Stock", New XAttribute("Object", vId), New XAttribute("Margin", ivMargin),
                                          New XAttribute("Min", PointText(vBox.Min)), New XAttribute("Max", PointText(vBox.Max))))
            RhinoApp.WriteLine($"{T("Stock")}: {vBox.Max.X - vBox.Min.X:0.0} x {vBox.Max.Y - vBox.Min.Y:0.0} x {vBox.Max.Z - vBox.Min.Z:0.0}")
        End Sub

        Private Function ToolText(ivTool As XElement) As String
            Return $"T{ivTool.@Number} {ivTool.@Name}: {ivTool.@Type} D{Value(ivTool, "Diameter"):0.###} L{Value(ivTool, "Length"):0.###} F{Value(ivTool, "Feed"):0.###} S{Value(ivTool, "Speed"):0.###}"
        End Function

        ''' <summary>
        ''' A plane as the store keeps it (see md_LastGeometry.WorkPlane): origin, X axis, Y axis.
        ''' </summary>
        Friend Function PlaneText(ivPlane As Plane) As String
            Return String.Join(",", {ivPlane.Origin.X, ivPlane.Origin.Y, ivPlane.Origin.Z, ivPlane.XAxis.X, ivPlane.XAxis.Y, ivPlane.XAxis.Z,
                                     ivPlane.YAxis.X, ivPlane.YAxis.Y, ivPlane.YAxis.Z}.Select(Function(v) v.ToString("R", cInvariant)))
        End Function

        Friend Function ParsePlane(ivText As String) As Plane
            Dim vValues = ivText.Split(","c).Select(Function(v) Double.Parse(v, cInvariant)).ToArray
            Return New Plane(New Point3d(vValues(0), vValues(1), vValues(2)), New Vector3d(vValues(3), vValues(4), vValues(5)), New Vector3d(vValues(6), vValues(7), vValues(8)))
        End Function

        Private Function PointText(ivPoint As Point3d) As String
            Return String.Join(",", {ivPoint.X, ivPoint.Y, ivPoint.Z}.Select(Function(v) v.ToString("R", cInvariant)))
        End Function
#End Region

#Region "Post"
        ''' <summary>
        ''' The G-code of a station: for each operation a tool change and the spindle when the tool
        ''' changes, then its toolpaths in the station's work plane coordinates: drill and tap tools
        ''' make a G81 (G83 with a Peck parameter) or G84 cycle (feed = Pitch x speed when there is a
        ''' Pitch) of each hole along Z, every other toolpath G0 to its start and G1 along it, with
        ''' rapid moves at the clearance above the stock and all toolpaths. A laser tool runs at the
        ''' operation's Power (S) and Speed (feed).
        ''' </summary>
        Private Function NCProgram(ivDoc As RhinoDoc, ivStation As XElement) As List(Of String)
            Dim vToPlane = Transform.PlaneToPlane(ParsePlane(ivStation.@WorkPlane), Plane.WorldXY)
            Dim vPaths = ivStation.Elements("Operation").ToDictionary(Function(o) o, Function(o) PlacedToolpaths(ivDoc, o, vToPlane))
            Dim vTop = vPaths.Values.SelectMany(Function(l) l).SelectMany(Function(p) p).Select(Function(p) p.Z).DefaultIfEmpty(0).Max
            Dim vStockId As Guid
            Dim vStock = If(Guid.TryParse(Store(ivDoc).Element("Stock")?.@Object, vStockId), ivDoc.Objects.FindId(vStockId), Nothing)
            If vStock IsNot Nothing Then vTop = Math.Max(vTop, vStock.Geometry.GetBoundingBox(vToPlane).Max.Z)
            Dim vSafe = $"G0 Z{Nc(vTop + cClearance)}"

            Dim vLines As New List(Of String) From {$"({cProductName} - {ivStation.@Name})", "G21 G90 G17", vSafe}
            Dim vToolNumber = -1
            For Each vOperation In ivStation.Elements("Operation")
                vLines.Add($"({vOperation.@Name})")
                Dim vTool = Tool(ivDoc, CInt(vOperation.Attribute("Tool")))
                If vTool Is Nothing OrElse vPaths(vOperation).Count = 0 Then Continue For
                If CInt(vTool.Attribute("Number")) <> vToolNumber Then
                    vToolNumber = CInt(vTool.Attribute("Number"))
                    vLines.Add($"T{vToolNumber} M6")
                    vLines.Add($"S{Nc(Value(vTool, "Speed"))} M3")
                End If
                Dim vFeed = Value(vTool, "Feed")
                Dim vParameters = vOperation.Element("Parameters")
                Dim vCycle As String = Nothing
                Select Case vTool.@Type
                    Case "drill" : vCycle = If(Value(vParameters, "Peck") > 0, $"G83 Q{Nc(Value(vParameters, "Peck"))}", "G81")
                    Case "tap"
                        vCycle = "G84"
                        If Value(vParameters, "Pitch") > 0 Then vFeed = Value(vParameters, "Pitch") * Value(vTool, "Speed")
                    Case "laser"
                        vFeed = Value(vParameters, "Speed", vFeed)
                        vLines.Add($"S{Nc(Value(vParameters, "Power"))} M3")
                End Select
                Dim vInCycle = False
                For Each vPath In vPaths(vOperation)
                    If vCycle IsNot Nothing AndAlso vPath.Count = 2 AndAlso New Vector3d(vPath(1).X - vPath(0).X, vPath(1).Y - vPath(0).Y, 0).Length <= ivDoc.ModelAbsoluteTolerance Then
                        vLines.Add($"{vCycle} X{Nc(vPath(1).X)} Y{Nc(vPath(1).Y)} Z{Nc(vPath(1).Z)} R{Nc(vPath(0).Z + cClearance)} F{Nc(vFeed)}")
                        vInCycle = True
                        Continue For
                    End If
                    If vInCycle Then vLines.Add("G80") : vInCycle = False
                    ' A knife turns to the direction of each move (C, md_Machining.KnifeAngles).
                    Dim vC = If(vTool.@Type = "knife", md_Machining.KnifeAngles(vPath).Select(Function(a) $" C{Nc(a)}").ToList, vPath.Select(Function(p) "").ToList)
                    vLines.Add($"G0 X{Nc(vPath(0).X)} Y{Nc(vPath(0).Y)}{vC(0)}")
                    vLines.Add($"G1 Z{Nc(vPath(0).Z)} F{Nc(vFeed)}")
                    vLines.AddRange(vPath.Skip(1).Select(Function(p, i) $"G1 X{Nc(p.X)} Y{Nc(p.Y)} Z{Nc(p.Z)}{vC(i + 1)}"))
                    vLines.Add(vSafe)
                Next
                If vInCycle Then vLines.Add("G80") : vLines.Add(vSafe)
            Next
            vLines.Add("M5")
            vLines.Add("M30")
            If ivStation.@Post = "Fanuc" Then
                vLines = vLines.Select(Function(l, i) $"N{(i + 1) * 10} {l}").ToList
                vLines.Insert(0, $"O{ivStation.ElementsBeforeSelf("Station").Count + 1:0000}")
                vLines.Insert(0, "%")
                vLines.Add("%")
            End If
            Return vLines
        End Function

        ''' <summary>
        ''' The toolpaths on an operation's layer, transformed (to work plane coordinates).
        ''' </summary>
        Private Function PlacedToolpaths(ivDoc As RhinoDoc, ivOperation As XElement, ivTransform As Transform) As List(Of Polyline)
            Dim vIndex = ivDoc.Layers.FindByFullPath(ToolpathLayer(ivOperation, True), -1)
            If vIndex < 0 Then Return New List(Of Polyline)
            Dim vPaths As New List(Of Polyline)
            For Each vCurve In ivDoc.Objects.FindByLayer(ivDoc.Layers(vIndex)).Select(Function(o) o.Geometry).OfType(Of Curve)
                vPaths.Add(ToPolyline(vCurve))
                vPaths.Last.Transform(ivTransform)
            Next
            Return vPaths
        End Function

        ''' <summary>
        ''' A coordinate or value for the NC program: invariant, up to 3 decimals, no "-0".
        ''' </summary>
        Private Function Nc(ivValue As Double) As String
            Return (Math.Round(ivValue, 3) + 0.0).ToString("0.###", cInvariant)
        End Function
#End Region

    End Module

End Namespace
