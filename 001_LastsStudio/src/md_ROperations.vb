Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports [lib].rhino.net
Imports ls.Core.md_Plugin

Namespace Global.ls.Core

    ''' <summary>
    ''' The R (repair and finishing) and I (inspection) operations. Those that make toolpaths
    ''' record an operation through md_Production.AddOperation.
    ''' </summary>
    Friend Module md_ROperations

        ''' <summary>
        ''' Fuses the selected bodies into the first one (its id, layer and last record stay): a
        ''' boolean union of the breps, else of all of them as meshes.
        ''' </summary>
        Friend Function ROpsFusion(ivDoc As RhinoDoc) As Result
            Dim vBodies = PickObjects("Select the bodies to join", ObjectType.Mesh Or ObjectType.Brep, True)
            If vBodies Is Nothing Then Return Result.Cancel
            If vBodies.Count < 2 Then RhinoApp.WriteLine(T("Select at least two bodies.")) : Return Result.Failure
            Dim vFused As GeometryBase()
            If vBodies.All(Function(o) TypeOf o.Geometry Is Brep) Then
                vFused = Brep.CreateBooleanUnion(vBodies.Select(Function(o) CType(o.Geometry, Brep)), ivDoc.ModelAbsoluteTolerance)
            Else
                vFused = Mesh.CreateBooleanUnion(vBodies.Select(Function(o) md_Machining.BodyMesh(o.Geometry)))
            End If
            If vFused Is Nothing OrElse vFused.Length <> 1 OrElse Not ivDoc.Objects.Replace(vBodies(0).Id, vFused(0)) Then RhinoApp.WriteLine(T("The bodies could not be joined into one.")) : Return Result.Failure
            For Each vBody In vBodies.Skip(1)
                ivDoc.Objects.Delete(vBody, True)
            Next
            Dim vBox = vFused(0).GetBoundingBox(True)
            RhinoApp.WriteLine($"{vBodies.Count} {T("bodies joined into one")}: {vBox.Max.X - vBox.Min.X:0.0} x {vBox.Max.Y - vBox.Min.Y:0.0} x {vBox.Max.Z - vBox.Min.Z:0.0}")
            Return Result.Success
        End Function

        ''' <summary>
        ''' Drills the holes for helicoil inserts at the picked points (on the last, along its
        ''' normal: a "Drill" operation). The drill is the one in the tool table nearest to the
        ''' thread diameter plus a quarter of the pitch (M6 x 1: 6.3), within 0.1 mm; the hole is as
        ''' deep as the insert plus two pitches for the lead of the tap.
        ''' </summary>
        Friend Function ROpsInsertHelicoids(ivDoc As RhinoDoc) As Result
            Dim vPoints = PickObjects("Select the points of the inserts", ObjectType.Point, True)
            If vPoints Is Nothing Then Return Result.Cancel
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            Dim vThread As Double = 6, vPitch As Double = 1
            If Not AskNumber("Thread diameter of the insert", vThread) OrElse Not AskNumber("Pitch", vPitch) Then Return Result.Cancel
            Dim vLength = 1.5 * vThread
            If Not AskNumber("Length of the insert", vLength) Then Return Result.Cancel

            Dim vSize = vThread + vPitch / 4
            Dim vDrill = StoreElement(ivDoc, "Tools").Elements("Tool").Where(Function(x) x.@Type = "drill").OrderBy(Function(x) Math.Abs(md_Production.Value(x, "Diameter") - vSize)).FirstOrDefault
            If vDrill Is Nothing OrElse Math.Abs(md_Production.Value(vDrill, "Diameter") - vSize) > 0.1 Then RhinoApp.WriteLine($"{T("The tool table has no drill of")} {vSize:0.0#} mm {T("for this insert.")}") : Return Result.Failure
            RhinoApp.WriteLine($"{T("Insert")} M{vThread:0.#} x {vPitch:0.0#}: {T("drill")} T{vDrill.@Number} D{md_Production.Value(vDrill, "Diameter"):0.0#}, {T("depth")} {vLength + 2 * vPitch:0.0#}")
            Return md_Production.AddOperation(ivDoc, "Drill", CInt(vDrill.Attribute("Number")), New Dictionary(Of String, Double) From {{"Depth", vLength + 2 * vPitch}, {"Peck", 0}},
                                              vPoints.Select(Function(o) o.Id).Concat({vLast(0).Id}))
        End Function

        ''' <summary>
        ''' A laser operation along the selected curves at a power and a speed.
        ''' </summary>
        Friend Function ROpsLaserEngraving(ivDoc As RhinoDoc) As Result
            Dim vCurves = PickObjects("Select the curves to engrave", ObjectType.Curve, True)
            If vCurves Is Nothing Then Return Result.Cancel
            Dim vTool As Double = 1, vPower As Double = 50, vSpeed As Double = 1000
            If Not AskNumber("Tool number", vTool) OrElse Not AskNumber("Power (%)", vPower) OrElse Not AskNumber("Speed (mm/min)", vSpeed) Then Return Result.Cancel
            Return md_Production.AddOperation(ivDoc, "Laser", CInt(vTool), New Dictionary(Of String, Double) From {{"Power", vPower}, {"Speed", vSpeed}}, vCurves.Select(Function(o) o.Id))
        End Function

        ''' <summary>
        ''' Laser: the source curves themselves; the beam marks the surface, so there is no depth.
        ''' </summary>
        Friend Function LaserPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Return ivSources.OfType(Of Curve).Select(Function(c) md_Production.ToPolyline(c)).ToList
        End Function

        ''' <summary>
        ''' Rebuilds the selected surface (or every face of the brep) in place as a cubic surface
        ''' with the given number of control points (fewer make it smoother), and prints how far it
        ''' moved (largest distance of an 11 x 11 sample of each old one).
        ''' </summary>
        Friend Function ROpsResurface(ivDoc As RhinoDoc) As Result
            Dim vPicked = PickObjects("Select the surface to rebuild", ObjectType.Surface Or ObjectType.Brep)
            If vPicked Is Nothing Then Return Result.Cancel
            Dim vBrep = TryCast(vPicked(0).Geometry, Brep)
            Dim vSurfaces = If(vBrep?.Faces.Cast(Of Surface).ToList, New List(Of Surface) From {CType(vPicked(0).Geometry, Surface)})
            Dim vPoints As Double = 8
            If Not AskNumber("Control points in each direction", vPoints) Then Return Result.Cancel
            Dim vRebuilt = vSurfaces.Select(Function(s) s.Rebuild(3, 3, CInt(vPoints), CInt(vPoints))).ToList
            If vRebuilt.Contains(Nothing) Then RhinoApp.WriteLine(T("The surface could not be rebuilt.")) : Return Result.Failure

            Dim vDeviation As Double = 0
            For k = 0 To vSurfaces.Count - 1
                Dim vSurface = vSurfaces(k)
                For i = 0 To 10
                    For j = 0 To 10
                        Dim vPoint = vSurface.PointAt(vSurface.Domain(0).ParameterAt(i / 10), vSurface.Domain(1).ParameterAt(j / 10))
                        Dim u, v As Double
                        If vRebuilt(k).ClosestPoint(vPoint, u, v) Then vDeviation = Math.Max(vDeviation, vPoint.DistanceTo(vRebuilt(k).PointAt(u, v)))
                    Next
                Next
            Next
            ' A brep keeps every face, each rebuilt; a surface becomes the rebuilt surface.
            ivDoc.Objects.Replace(vPicked(0).Id, If(vBrep Is Nothing, CType(vRebuilt(0), GeometryBase), lib_Cast.Brep(vRebuilt.Cast(Of Surface).ToList, ivDoc.ModelAbsoluteTolerance)))
            RhinoApp.WriteLine($"{T("Surface rebuilt with")} {CInt(vPoints)} x {CInt(vPoints)} {T("control points, largest deviation")} {vDeviation:0.###}")
            Return Result.Success
        End Function

        ''' <summary>
        ''' A saw cut across the cone top at a height (work plane Z): the section of the last there
        ''' (lib_3d.ExtractSection) and the line through its middle along its longer side, added on
        ''' the "Saw cuts" layer and sawn at that height (a "Sawing" operation).
        ''' </summary>
        Friend Function ROpsSawConeTop(ivDoc As RhinoDoc) As Result
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            Dim vPlane = md_LastGeometry.WorkPlane(ivDoc)
            Dim vToPlane = Transform.PlaneToPlane(vPlane, Plane.WorldXY)
            Dim vBox = vLast(0).Geometry.GetBoundingBox(vToPlane)
            Dim vHeight = vBox.Max.Z - 10, vTool As Double = 1
            If Not AskNumber("Height of the cut", vHeight) OrElse Not AskNumber("Tool number", vTool) Then Return Result.Cancel

            Dim vSection = md_Machining.LevelSection(ivDoc, md_Machining.BodyMesh(vLast(0).Geometry), vPlane, vBox, vHeight)
            If vSection Is Nothing Then RhinoApp.WriteLine(T("The last has no section at that height.")) : Return Result.Failure

            Dim vSectionBox = New PolylineCurve(vSection).GetBoundingBox(vToPlane)
            Dim vCenter = vSectionBox.Center
            Dim vCut = If(vSectionBox.Max.X - vSectionBox.Min.X >= vSectionBox.Max.Y - vSectionBox.Min.Y,
                          New Line(vPlane.PointAt(vSectionBox.Min.X, vCenter.Y, vHeight), vPlane.PointAt(vSectionBox.Max.X, vCenter.Y, vHeight)),
                          New Line(vPlane.PointAt(vCenter.X, vSectionBox.Min.Y, vHeight), vPlane.PointAt(vCenter.X, vSectionBox.Max.Y, vHeight)))
            RhinoApp.WriteLine($"{T("Cone top cut at")} {vHeight:0.0#}: {T("section")} {vSectionBox.Max.X - vSectionBox.Min.X:0.0} x {vSectionBox.Max.Y - vSectionBox.Min.Y:0.0}, {T("cut")} {vCut.Length:0.0}")
            Dim vId = AddToLayer(ivDoc, New LineCurve(vCut), "Saw cuts")
            Dim vResult = md_Production.AddOperation(ivDoc, "Sawing", CInt(vTool), New Dictionary(Of String, Double) From {{"Depth", 0}}, {vId})
            If vResult <> Result.Success Then ivDoc.Objects.Delete(vId, True)
            Return vResult
        End Function

        ''' <summary>
        ''' Screw holes for the bottom plate along the middle curve of the bottom
        ''' (lib_BottomCurve.MiddleCurve) at the spacing, centred on it and at least half a spacing
        ''' from its ends: points on the "Screw plate" layer, drilled into the last along its normal
        ''' (a "Drill" operation).
        ''' </summary>
        Friend Function ROpsScrewPlate(ivDoc As RhinoDoc) As Result
            Dim vBottom As Curve = Nothing
            Dim vBottomResult = PickCurve("Select the bottom curve", vBottom, True)
            If vBottomResult <> Result.Success Then Return vBottomResult
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            Dim vSpacing As Double = 30, vTool As Double = 1, vDepth As Double = 10
            If Not AskNumber("Spacing", vSpacing) OrElse Not AskNumber("Tool number", vTool) OrElse Not AskNumber("Depth", vDepth) Then Return Result.Cancel
            If vSpacing <= 0 Then RhinoApp.WriteLine(T("The spacing must be greater than 0.")) : Return Result.Failure
            Dim vMiddle = lib_BottomCurve.MiddleCurve(vBottom, 0, ivDoc.ModelAbsoluteTolerance, AngleTolerance(ivDoc))
            If vMiddle Is Nothing Then RhinoApp.WriteLine(T("The middle curve of the bottom could not be found.")) : Return Result.Failure

            Dim vLength = vMiddle.GetLength
            Dim vCount = CInt(Math.Floor(vLength / vSpacing))
            Dim vIds As New List(Of Guid)
            For i = 0 To vCount - 1
                vIds.Add(AddToLayer(ivDoc, New Point(vMiddle.PointAtLength((vLength - (vCount - 1) * vSpacing) / 2 + i * vSpacing)), "Screw plate"))
            Next
            RhinoApp.WriteLine($"{vCount} {T("screw holes along the middle curve")} ({vLength:0.0})")
            Dim vResult = md_Production.AddOperation(ivDoc, "Drill", CInt(vTool), New Dictionary(Of String, Double) From {{"Depth", vDepth}, {"Peck", 0}}, vIds.Concat({vLast(0).Id}))
            If vResult <> Result.Success Then vIds.ForEach(Sub(i) ivDoc.Objects.Delete(i, True))
            Return vResult
        End Function

        ''' <summary>
        ''' Compares the last with a reference: the largest distance of a vertex of the last from
        ''' the reference, drawn as a line from the reference to that vertex (none when it is 0).
        ''' </summary>
        Friend Function IOpsInspect(ivDoc As RhinoDoc) As Result
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            Dim vReference = PickObjects("Select the reference", ObjectType.Mesh Or ObjectType.Brep)
            If vReference Is Nothing Then Return Result.Cancel
            Dim vLine = lib_Geometry.FarthestPoint(md_Machining.BodyMesh(vReference(0).Geometry), md_Machining.BodyMesh(vLast(0).Geometry))
            If Not vLine.From.IsValid Then RhinoApp.WriteLine(T("The last could not be compared with the reference.")) : Return Result.Failure
            ' An identical reference gives a zero-long line: deviation 0, nothing to mark.
            If vLine.IsValid Then AddToLayer(ivDoc, New LineCurve(vLine), "Inspect")
            RhinoApp.WriteLine($"{T("Largest deviation")}: {vLine.Length:0.###} {T("at")} {vLine.To.X:0.###}, {vLine.To.Y:0.###}, {vLine.To.Z:0.###}")
            Return Result.Success
        End Function

    End Module

End Namespace
