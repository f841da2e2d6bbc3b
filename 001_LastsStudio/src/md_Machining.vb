Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect
Imports [lib].rhino.net
Imports ls.Core.md_Plugin
Imports ls.Core.md_Production

Namespace Global.ls.Core

    ''' <summary>
    ''' The machining operations: each command asks for its geometry, tool and depths and records
    ''' an operation (md_Production.AddOperation); each type's function computes its toolpaths from
    ''' the record (called by md_Production.Toolpaths). Depths run down the work plane Z from the
    ''' source curve, or from the last where it is dropped onto the last.
    ''' </summary>
    Friend Module md_Machining

        ''' <summary>
        ''' Spacing of the points that are dropped onto the last (mm).
        ''' </summary>
        Private Const cSample As Double = 1
        ''' <summary>
        ''' At a corner sharper than this (degrees) the knife lifts, turns and plunges again.
        ''' </summary>
        Private Const cKnifeTurn As Double = 30
        ''' <summary>
        ''' The prompts of the operation parameters asked as numbers.
        ''' </summary>
        Private ReadOnly cPrompts As New Dictionary(Of String, String) From {
            {"Depth", "Depth"}, {"StepDown", "Step-down"}, {"StepOver", "Step-over"}, {"Height", "Height"}, {"Peck", "Peck (0: none)"}, {"Pitch", "Pitch"}}

#Region "Commands"
        Friend Function MOps2xProfiling(ivDoc As RhinoDoc) As Result
            Dim vIds As List(Of Guid) = Nothing
            Dim vResult = PickSources("Select the closed curves to profile", ObjectType.Curve, True, vIds)
            If vResult <> Result.Success Then Return vResult
            Dim vSide = AskOption("Side", {"Outside", "Inside", "On"})
            If vSide < 0 Then Return Result.Cancel
            Return AskAndAdd(ivDoc, "Profiling", vIds, New Dictionary(Of String, Double) From {{"Side", {1, -1, 0}(vSide)}, {"Depth", 5}, {"StepDown", 1}})
        End Function

        Friend Function MOps2xPocketing(ivDoc As RhinoDoc) As Result
            Dim vIds As List(Of Guid) = Nothing
            Dim vResult = PickSources("Select the closed curves of the pockets", ObjectType.Curve, True, vIds)
            If vResult <> Result.Success Then Return vResult
            Return AskAndAdd(ivDoc, "Pocketing", vIds, New Dictionary(Of String, Double) From {{"StepOver", 2}, {"Depth", 5}, {"StepDown", 1}})
        End Function

        Friend Function MOps2xFacing(ivDoc As RhinoDoc) As Result
            Dim vIds As List(Of Guid) = Nothing
            Dim vResult = PickSources("Select the closed curves of the regions to face", ObjectType.Curve, True, vIds)
            If vResult <> Result.Success Then Return vResult
            Return AskAndAdd(ivDoc, "Facing", vIds, New Dictionary(Of String, Double) From {{"StepOver", 2}, {"Depth", 1}})
        End Function

        Friend Function MOps2xFaceTop(ivDoc As RhinoDoc) As Result
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            Dim vBox = vLast(0).Geometry.GetBoundingBox(Transform.PlaneToPlane(md_LastGeometry.WorkPlane(ivDoc), Plane.WorldXY))
            Return AskAndAdd(ivDoc, "FaceTop", {vLast(0).Id}, New Dictionary(Of String, Double) From {{"Height", vBox.Max.Z - 10}, {"StepOver", 2}, {"StepDown", 1}})
        End Function

        Friend Function MOps2xEngraving(ivDoc As RhinoDoc) As Result
            Dim vIds As List(Of Guid) = Nothing
            Dim vResult = PickSources("Select the curves to engrave", ObjectType.Curve, False, vIds)
            If vResult <> Result.Success Then Return vResult
            Return AskAndAdd(ivDoc, "Engraving", vIds, New Dictionary(Of String, Double) From {{"Depth", 0.5}})
        End Function

        Friend Function MOps2xHolePocketing(ivDoc As RhinoDoc) As Result
            Dim vIds As List(Of Guid) = Nothing
            Dim vResult = PickSources("Select the circles of the holes", ObjectType.Curve, True, vIds)
            If vResult <> Result.Success Then Return vResult
            Return AskAndAdd(ivDoc, "HolePocketing", vIds, New Dictionary(Of String, Double) From {{"StepOver", 2}, {"Depth", 5}, {"StepDown", 1}})
        End Function

        Friend Function MOps2xHoleProfiling(ivDoc As RhinoDoc) As Result
            Dim vIds As List(Of Guid) = Nothing
            Dim vResult = PickSources("Select the circles of the holes", ObjectType.Curve, True, vIds)
            If vResult <> Result.Success Then Return vResult
            Return AskAndAdd(ivDoc, "HoleProfiling", vIds, New Dictionary(Of String, Double) From {{"Depth", 5}, {"StepDown", 1}})
        End Function

        Friend Function MOps2xKnifeCutting(ivDoc As RhinoDoc) As Result
            Dim vIds As List(Of Guid) = Nothing
            Dim vResult = PickSources("Select the curves to cut", ObjectType.Curve, False, vIds)
            If vResult <> Result.Success Then Return vResult
            Return AskAndAdd(ivDoc, "KnifeCutting", vIds, New Dictionary(Of String, Double) From {{"Depth", 1}})
        End Function

        Friend Function MOps2xSawing(ivDoc As RhinoDoc) As Result
            Dim vIds As List(Of Guid) = Nothing
            Dim vResult = PickSources("Select the lines to saw along", ObjectType.Curve, False, vIds)
            If vResult <> Result.Success Then Return vResult
            Return AskAndAdd(ivDoc, "Sawing", vIds, New Dictionary(Of String, Double) From {{"Depth", 5}})
        End Function

        Friend Function MOps3xHorizontalRoughing(ivDoc As RhinoDoc) As Result
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            Return AskAndAdd(ivDoc, "HorizontalRoughing", {vLast(0).Id}, New Dictionary(Of String, Double) From {{"Depth", 50}, {"StepDown", 5}})
        End Function

        Friend Function MOps3xParallelFinishing(ivDoc As RhinoDoc) As Result
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            Return AskAndAdd(ivDoc, "ParallelFinishing", {vLast(0).Id}, New Dictionary(Of String, Double) From {{"StepOver", 1}})
        End Function

        Friend Function MOps3xProjectionPocketing(ivDoc As RhinoDoc) As Result
            Dim vIds As List(Of Guid) = Nothing
            Dim vResult = PickSources("Select the closed curves of the pockets", ObjectType.Curve, True, vIds)
            If vResult <> Result.Success Then Return vResult
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            vIds.Add(vLast(0).Id)
            Return AskAndAdd(ivDoc, "ProjectionPocketing", vIds, New Dictionary(Of String, Double) From {{"StepOver", 2}, {"Depth", 2}, {"StepDown", 1}})
        End Function

        Friend Function MOps3xSpiralMachining(ivDoc As RhinoDoc) As Result
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            Return AskAndAdd(ivDoc, "SpiralMachining", {vLast(0).Id}, New Dictionary(Of String, Double) From {{"StepOver", 1}})
        End Function

        Friend Function MOpsHolesDrill(ivDoc As RhinoDoc) As Result
            Return Holes(ivDoc, "Drill", New Dictionary(Of String, Double) From {{"Depth", 10}, {"Peck", 0}})
        End Function

        Friend Function MOpsHolesTap(ivDoc As RhinoDoc) As Result
            Return Holes(ivDoc, "Tap", New Dictionary(Of String, Double) From {{"Depth", 10}, {"Pitch", 1}})
        End Function

        ''' <summary>
        ''' Drilling and tapping: the holes (points or circles) and the last that gives their axes.
        ''' </summary>
        Private Function Holes(ivDoc As RhinoDoc, ivType As String, ivParameters As Dictionary(Of String, Double)) As Result
            Dim vIds As List(Of Guid) = Nothing
            Dim vResult = PickSources("Select the points or circles of the holes", ObjectType.Point Or ObjectType.Curve, False, vIds)
            If vResult <> Result.Success Then Return vResult
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            vIds.Add(vLast(0).Id)
            Return AskAndAdd(ivDoc, ivType, vIds, ivParameters)
        End Function

        ''' <summary>
        ''' Asks for the source objects; Failure when closed curves are asked for and one is open.
        ''' </summary>
        Private Function PickSources(ivPrompt As String, ivFilter As ObjectType, ivClosed As Boolean, ByRef iovIds As List(Of Guid)) As Result
            Dim vPicked = PickObjects(ivPrompt, ivFilter, True)
            If vPicked Is Nothing Then Return Result.Cancel
            If ivClosed AndAlso vPicked.Any(Function(o) Not CType(o.Geometry, Curve).IsClosed) Then RhinoApp.WriteLine(T("The curve must be closed.")) : Return Result.Failure
            iovIds = vPicked.Select(Function(o) o.Id).ToList
            Return Result.Success
        End Function

        ''' <summary>
        ''' Asks for the tool number and for each parameter that has a prompt (the values given are
        ''' the defaults), then records the operation.
        ''' </summary>
        Private Function AskAndAdd(ivDoc As RhinoDoc, ivType As String, ivSourceIds As IEnumerable(Of Guid), ivParameters As Dictionary(Of String, Double)) As Result
            Dim vTool As Double = 1
            If Not AskNumber("Tool number", vTool) Then Return Result.Cancel
            For Each vName In ivParameters.Keys.Where(Function(k) cPrompts.ContainsKey(k)).ToList
                Dim vValue = ivParameters(vName)
                If Not AskNumber(cPrompts(vName), vValue) Then Return Result.Cancel
                ivParameters(vName) = vValue
            Next
            Return AddOperation(ivDoc, ivType, CInt(vTool), ivParameters, ivSourceIds)
        End Function
#End Region

#Region "2x toolpaths"
        ''' <summary>
        ''' Profiling: each closed curve offset by the tool radius to the Side (1 outside, -1
        ''' inside, 0 on the curve), at every step-down to the Depth.
        ''' </summary>
        Friend Function ProfilingPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vPaths As New List(Of Polyline)
            For Each vCurve In ivSources.OfType(Of Curve)
                Dim vPath = OffsetClosed(vCurve, ivPlane, Parameter(ivParameters, "Side") * Value(ivTool, "Diameter") / 2)
                If vPath Is Nothing Then Continue For
                vPaths.AddRange(Levels(ivParameters).Select(Function(d) Lowered(vPath, ivPlane, d)))
            Next
            Return vPaths
        End Function

        ''' <summary>
        ''' Pocketing: the inward offsets of each closed curve at every step-down.
        ''' </summary>
        Friend Function PocketingPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vPaths As New List(Of Polyline)
            For Each vCurve In ivSources.OfType(Of Curve)
                Dim vRings = PocketRings(vCurve, ivPlane, Value(ivTool, "Diameter") / 2, Parameter(ivParameters, "StepOver"))
                For Each vLevel In Levels(ivParameters)
                    vPaths.AddRange(vRings.Select(Function(r) Lowered(r, ivPlane, vLevel)))
                Next
            Next
            Return vPaths
        End Function

        ''' <summary>
        ''' Facing: zig-zag passes over each closed region at the step-over, at the Depth.
        ''' </summary>
        Friend Function FacingPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Return ivSources.OfType(Of Curve).SelectMany(Function(c) ZigZag(ivDoc, c, ivPlane, Parameter(ivParameters, "StepOver"))).Select(Function(p) Lowered(p, ivPlane, Parameter(ivParameters, "Depth"))).ToList
        End Function

        ''' <summary>
        ''' Facing of the last's top: zig-zag passes over the last's box in the work plane, from its
        ''' top down to the Height (work plane Z) at every step-down.
        ''' </summary>
        Friend Function FaceTopPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vMesh = LastMesh(ivSources)
            If vMesh Is Nothing Then Return Nothing
            Dim vBox = vMesh.GetBoundingBox(Transform.PlaneToPlane(ivPlane, Plane.WorldXY))
            Dim vTop As New PolylineCurve({ivPlane.PointAt(vBox.Min.X, vBox.Min.Y, vBox.Max.Z), ivPlane.PointAt(vBox.Max.X, vBox.Min.Y, vBox.Max.Z),
                                           ivPlane.PointAt(vBox.Max.X, vBox.Max.Y, vBox.Max.Z), ivPlane.PointAt(vBox.Min.X, vBox.Max.Y, vBox.Max.Z), ivPlane.PointAt(vBox.Min.X, vBox.Min.Y, vBox.Max.Z)})
            Dim vPasses = ZigZag(ivDoc, vTop, ivPlane, Parameter(ivParameters, "StepOver"))
            Return Levels(vBox.Max.Z - Parameter(ivParameters, "Height"), Parameter(ivParameters, "StepDown")).SelectMany(Function(d) vPasses.Select(Function(p) Lowered(p, ivPlane, d))).ToList
        End Function

        ''' <summary>
        ''' Hole pocketing: in each circle, circles of its radius less the tool radius and then
        ''' every step-over smaller, at every step-down.
        ''' </summary>
        Friend Function HolePocketingPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vPaths As New List(Of Polyline)
            For Each vCircle In Circles(ivDoc, ivSources)
                Dim vRings As New List(Of Polyline)
                Dim vRadius = vCircle.Radius - Value(ivTool, "Diameter") / 2
                While vRadius > 0
                    vRings.Add(ToPolyline(New Circle(vCircle.Plane, vRadius).ToNurbsCurve))
                    If Parameter(ivParameters, "StepOver") <= 0 Then Exit While
                    vRadius -= Parameter(ivParameters, "StepOver")
                End While
                For Each vLevel In Levels(ivParameters)
                    vPaths.AddRange(vRings.Select(Function(r) Lowered(r, ivPlane, vLevel)))
                Next
            Next
            Return vPaths
        End Function

        ''' <summary>
        ''' Hole profiling: in each circle, the circle of its radius less the tool radius at every
        ''' step-down.
        ''' </summary>
        Friend Function HoleProfilingPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vPaths As New List(Of Polyline)
            For Each vCircle In Circles(ivDoc, ivSources).Where(Function(c) c.Radius > Value(ivTool, "Diameter") / 2)
                Dim vPath = ToPolyline(New Circle(vCircle.Plane, vCircle.Radius - Value(ivTool, "Diameter") / 2).ToNurbsCurve)
                vPaths.AddRange(Levels(ivParameters).Select(Function(d) Lowered(vPath, ivPlane, d)))
            Next
            Return vPaths
        End Function

        ''' <summary>
        ''' Knife cutting: each curve at the Depth, cut apart at its sharp corners so that the knife
        ''' lifts and turns there; lsPost gives the knife angle at each point (KnifeAngles).
        ''' </summary>
        Friend Function KnifeCuttingPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vPaths As New List(Of Polyline)
            For Each vPath In EngravingPaths(ivDoc, ivSources, ivPlane, ivTool, ivParameters)
                Dim vPiece As New Polyline({vPath(0)})
                For i = 1 To vPath.Count - 1
                    vPiece.Add(vPath(i))
                    If i < vPath.Count - 1 AndAlso Vector3d.VectorAngle(vPath(i) - vPath(i - 1), vPath(i + 1) - vPath(i)) > RhinoMath.ToRadians(cKnifeTurn) Then
                        vPaths.Add(vPiece)
                        vPiece = New Polyline({vPath(i)})
                    End If
                Next
                vPaths.Add(vPiece)
            Next
            Return vPaths
        End Function

        ''' <summary>
        ''' The knife's angle (degrees about Z from X) at each point of a toolpath in work plane
        ''' coordinates: the direction of the move to the point (at the first point, of the move
        ''' from it), each less than half a turn from the one before so the knife never spins round.
        ''' </summary>
        Friend Function KnifeAngles(ivPath As Polyline) As List(Of Double)
            Dim vAngles As New List(Of Double)
            For i = 0 To ivPath.Count - 1
                Dim vMove = If(i = 0, ivPath(1) - ivPath(0), ivPath(i) - ivPath(i - 1))
                Dim vAngle = RhinoMath.ToDegrees(Math.Atan2(vMove.Y, vMove.X))
                If i > 0 Then vAngle += 360 * Math.Round((vAngles(i - 1) - vAngle) / 360)
                vAngles.Add(vAngle)
            Next
            Return vAngles
        End Function

        ''' <summary>
        ''' Sawing: a straight cut from the start to the end of each curve at the Depth, lengthened
        ''' at both ends by the saw radius.
        ''' </summary>
        Friend Function SawingPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vRadius = Value(ivTool, "Diameter") / 2
            Return ivSources.OfType(Of Curve).Select(Function(c)
                                                        Dim vAlong = c.PointAtEnd - c.PointAtStart
                                                        vAlong.Unitize()
                                                        Return Lowered(New Polyline({c.PointAtStart - vAlong * vRadius, c.PointAtEnd + vAlong * vRadius}), ivPlane, Parameter(ivParameters, "Depth"))
                                                    End Function).ToList
        End Function
#End Region

#Region "3x toolpaths"
        ''' <summary>
        ''' Horizontal roughing: the sections of the last (lib_3d.ExtractSection) every step-down
        ''' from its top to the Depth, offset out by the tool radius, top to bottom.
        ''' </summary>
        Friend Function HorizontalRoughingPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vMesh = LastMesh(ivSources)
            If vMesh Is Nothing Then Return Nothing
            Dim vBox = vMesh.GetBoundingBox(Transform.PlaneToPlane(ivPlane, Plane.WorldXY))
            Dim vPaths As New List(Of Polyline)
            For Each vLevel In Levels(ivParameters)
                Dim vSection = LevelSection(ivDoc, vMesh, ivPlane, vBox, vBox.Max.Z - vLevel)
                If vSection Is Nothing Then Continue For
                If Not vSection.IsClosed Then vSection.Add(vSection(0))
                Dim vPath = OffsetClosed(New PolylineCurve(vSection), ivPlane, Value(ivTool, "Diameter") / 2)
                If vPath IsNot Nothing Then vPaths.Add(vPath)
            Next
            Return vPaths
        End Function

        ''' <summary>
        ''' Parallel finishing: lines along the work plane X at the step-over across the last,
        ''' dropped onto the last, each the other way from the one before.
        ''' </summary>
        Friend Function ParallelFinishingPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vMesh = LastMesh(ivSources)
            If vMesh Is Nothing Then Return Nothing
            Dim vBox = vMesh.GetBoundingBox(Transform.PlaneToPlane(ivPlane, Plane.WorldXY))
            Dim vRows = Count(vBox.Max.Y - vBox.Min.Y, Parameter(ivParameters, "StepOver"))
            Dim vSamples = Count(vBox.Max.X - vBox.Min.X, cSample)
            Dim vPaths As New List(Of Polyline)
            For i = 0 To vRows - 1
                Dim vY = vBox.Min.Y + (i + 0.5) * (vBox.Max.Y - vBox.Min.Y) / vRows
                Dim vPoints = Enumerable.Range(0, vSamples + 1).Select(Function(j) Drop(vMesh, ivPlane, vBox, ivPlane.PointAt(vBox.Min.X + j * (vBox.Max.X - vBox.Min.X) / vSamples, vY)))
                vPaths.AddRange(Runs(If(i Mod 2 = 0, vPoints, vPoints.Reverse)))
            Next
            Return vPaths
        End Function

        ''' <summary>
        ''' Projection pocketing: the pocketing paths of the closed curves dropped onto the last,
        ''' at every step-down below it.
        ''' </summary>
        Friend Function ProjectionPocketingPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vMesh = LastMesh(ivSources)
            If vMesh Is Nothing Then Return Nothing
            Dim vBox = vMesh.GetBoundingBox(Transform.PlaneToPlane(ivPlane, Plane.WorldXY))
            Dim vPaths As New List(Of Polyline)
            For Each vCurve In ivSources.OfType(Of Curve)
                Dim vDropped = PocketRings(vCurve, ivPlane, Value(ivTool, "Diameter") / 2, Parameter(ivParameters, "StepOver")).SelectMany(Function(r) Runs(Samples(New PolylineCurve(r)).Select(Function(p) Drop(vMesh, ivPlane, vBox, p)))).ToList
                For Each vLevel In Levels(ivParameters)
                    vPaths.AddRange(vDropped.Select(Function(r) Lowered(r, ivPlane, vLevel)))
                Next
            Next
            Return vPaths
        End Function

        ''' <summary>
        ''' Spiral machining: a spiral around the last's X axis (the work plane X through the
        ''' middle of the last) advancing at most the step-over a turn; each point is where its
        ''' radial line, coming from outside, meets the last.
        ''' </summary>
        Friend Function SpiralMachiningPaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vMesh = LastMesh(ivSources)
            If vMesh Is Nothing Then Return Nothing
            Dim vBox = vMesh.GetBoundingBox(Transform.PlaneToPlane(ivPlane, Plane.WorldXY))
            Dim vCenter = vBox.Center
            Dim vOutside = Math.Sqrt((vBox.Max.Y - vBox.Min.Y) ^ 2 + (vBox.Max.Z - vBox.Min.Z) ^ 2) / 2 + 1
            Dim vPerTurn = Count(2 * Math.PI * vOutside, cSample)
            Dim vCount = Count(vBox.Max.X - vBox.Min.X, Parameter(ivParameters, "StepOver")) * vPerTurn
            Return Runs(Enumerable.Range(1, vCount - 1).Select(Function(k)
                                                                   Dim vX = vBox.Min.X + k * (vBox.Max.X - vBox.Min.X) / vCount
                                                                   Dim vAngle = 2 * Math.PI * k / vPerTurn
                                                                   Return Hit(vMesh, ivPlane.PointAt(vX, vCenter.Y + vOutside * Math.Cos(vAngle), vCenter.Z + vOutside * Math.Sin(vAngle)), ivPlane.PointAt(vX, vCenter.Y, vCenter.Z))
                                                               End Function))
        End Function
#End Region

#Region "Holes"
        ''' <summary>
        ''' Drilling and tapping: one path per hole (a point or the centre of a circle) from its top
        ''' down its axis by the Depth. When a last is among the sources the top is the closest
        ''' point on it and the axis goes into it along its normal there (lib_3d.NormalAt), never up
        ''' the work plane Z; else the axis is the work plane's -Z. Peck (drill) and Pitch (tap) are
        ''' for lsPost.
        ''' </summary>
        Friend Function HolePaths(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase), ivPlane As Plane, ivTool As XElement, ivParameters As Dictionary(Of String, Double)) As List(Of Polyline)
            Dim vBodies = ivSources.Where(Function(g) TypeOf g Is Mesh OrElse TypeOf g Is Brep).ToList
            Dim vTops = ivSources.OfType(Of Geometry.Point).Select(Function(p) p.Location).Concat(Circles(ivDoc, ivSources).Select(Function(c) c.Center))
            Dim vPaths As New List(Of Polyline)
            For Each vPoint In vTops
                Dim vTop = vPoint, vAxis = -ivPlane.ZAxis
                If vBodies.Count > 0 Then
                    Dim vNormal = lib_3d.NormalAt(vPoint, vBodies, vTop, ivDoc.ModelAbsoluteTolerance)
                    If Not vNormal.IsValid Then Continue For
                    vAxis = If(vNormal * ivPlane.ZAxis < 0, vNormal, -vNormal)
                End If
                vPaths.Add(New Polyline({vTop, vTop + vAxis * Parameter(ivParameters, "Depth")}))
            Next
            Return vPaths
        End Function
#End Region

#Region "Toolpath maths"
        ''' <summary>
        ''' A parameter of the operation; 0 when it is missing.
        ''' </summary>
        Private Function Parameter(ivParameters As Dictionary(Of String, Double), ivName As String) As Double
            Dim vValue As Double = 0
            ivParameters.TryGetValue(ivName, vValue)
            Return vValue
        End Function

        ''' <summary>
        ''' How many steps of at most ivStep cover ivLength (at least one; one when there is no step).
        ''' </summary>
        Private Function Count(ivLength As Double, ivStep As Double) As Integer
            Return If(ivStep > 0, Math.Max(1, CInt(Math.Ceiling(ivLength / ivStep - 0.000001))), 1)
        End Function

        ''' <summary>
        ''' The depths of the passes: every step-down, the last one at the depth.
        ''' </summary>
        Private Function Levels(ivDepth As Double, ivStepDown As Double) As List(Of Double)
            Dim vCount = Count(ivDepth, ivStepDown)
            Return Enumerable.Range(1, vCount).Select(Function(i) If(i = vCount, ivDepth, i * ivStepDown)).ToList
        End Function

        Private Function Levels(ivParameters As Dictionary(Of String, Double)) As List(Of Double)
            Return Levels(Parameter(ivParameters, "Depth"), Parameter(ivParameters, "StepDown"))
        End Function

        ''' <summary>
        ''' A copy of the path moved down the work plane Z by ivDepth.
        ''' </summary>
        Private Function Lowered(ivPath As Polyline, ivPlane As Plane, ivDepth As Double) As Polyline
            Dim vPath As New Polyline(ivPath)
            vPath.Transform(Transform.Translation(ivPlane.ZAxis * -ivDepth))
            Return vPath
        End Function

        ''' <summary>
        ''' A closed curve offset in the work plane through its start, outward by a positive
        ''' distance and inward by a negative one; Nothing when nothing is left of it.
        ''' </summary>
        Private Function OffsetClosed(ivCurve As Curve, ivPlane As Plane, ivDistance As Double) As Polyline
            If ivDistance = 0 Then Return ToPolyline(ivCurve)
            Dim vPlane As New Plane(ivCurve.PointAtStart, ivPlane.XAxis, ivPlane.YAxis)
            Dim vSign = If(ivCurve.ClosedCurveOrientation(vPlane) = CurveOrientation.Clockwise, -1, 1)
            Dim vOffset = ivCurve.Offset(vPlane, vSign * ivDistance, RhinoDoc.ActiveDoc.ModelAbsoluteTolerance, CurveOffsetCornerStyle.Sharp)
            If vOffset Is Nothing OrElse vOffset.Length = 0 Then Return Nothing
            Return ToPolyline(vOffset(0))
        End Function

        ''' <summary>
        ''' The inward offsets of a closed curve: by the tool radius, then every step-over further,
        ''' until none is left.
        ''' </summary>
        Private Function PocketRings(ivCurve As Curve, ivPlane As Plane, ivRadius As Double, ivStepOver As Double) As List(Of Polyline)
            Dim vRings As New List(Of Polyline)
            Dim vRing = OffsetClosed(ivCurve, ivPlane, -ivRadius)
            While vRing IsNot Nothing
                vRings.Add(vRing)
                If ivStepOver <= 0 Then Exit While
                vRing = OffsetClosed(ivCurve, ivPlane, -ivRadius - vRings.Count * ivStepOver)
            End While
            Return vRings
        End Function

        ''' <summary>
        ''' Passes along the work plane X over a closed region, at most the step-over apart and each
        ''' the other way from the one before; passes that cross the region in one piece are joined
        ''' into one zig-zag.
        ''' </summary>
        Private Function ZigZag(ivDoc As RhinoDoc, ivRegion As Curve, ivPlane As Plane, ivStepOver As Double) As List(Of Polyline)
            Dim vPlane As New Plane(ivRegion.PointAtStart, ivPlane.XAxis, ivPlane.YAxis)
            Dim vBox = ivRegion.GetBoundingBox(Transform.PlaneToPlane(vPlane, Plane.WorldXY))
            Dim vRows = Count(vBox.Max.Y - vBox.Min.Y, ivStepOver)
            Dim vPaths As New List(Of Polyline)
            Dim vZigZag As Polyline = Nothing
            For i = 0 To vRows - 1
                Dim vY = vBox.Min.Y + (i + 0.5) * (vBox.Max.Y - vBox.Min.Y) / vRows
                Dim vLine As New Line(vPlane.PointAt(vBox.Min.X - 1, vY), vPlane.PointAt(vBox.Max.X + 1, vY))
                If i Mod 2 = 1 Then vLine.Flip()
                Dim vCrossings = Intersection.CurveLine(ivRegion, vLine, ivDoc.ModelAbsoluteTolerance, ivDoc.ModelAbsoluteTolerance).Select(Function(e) e.PointB).OrderBy(Function(p) p.DistanceTo(vLine.From)).ToList
                Dim vPasses = Enumerable.Range(0, vCrossings.Count \ 2).Select(Function(k) New Polyline({vCrossings(2 * k), vCrossings(2 * k + 1)})).ToList
                If vPasses.Count = 1 AndAlso vZigZag IsNot Nothing Then
                    vZigZag.AddRange(vPasses(0))
                Else
                    vPaths.AddRange(vPasses)
                    vZigZag = If(vPasses.Count = 1, vPasses(0), Nothing)
                End If
            Next
            Return vPaths
        End Function

        ''' <summary>
        ''' The circles among the source curves.
        ''' </summary>
        Private Function Circles(ivDoc As RhinoDoc, ivSources As List(Of GeometryBase)) As List(Of Circle)
            Dim vCircles As New List(Of Circle)
            For Each vCurve In ivSources.OfType(Of Curve)
                Dim vCircle As Circle
                If vCurve.TryGetCircle(vCircle, ivDoc.ModelAbsoluteTolerance) Then vCircles.Add(vCircle)
            Next
            Return vCircles
        End Function

        ''' <summary>
        ''' The last among the sources as one mesh; Nothing when there is none.
        ''' </summary>
        Private Function LastMesh(ivSources As List(Of GeometryBase)) As Mesh
            Dim vBody As GeometryBase = ivSources.OfType(Of Mesh).FirstOrDefault
            If vBody Is Nothing Then vBody = ivSources.OfType(Of Brep).FirstOrDefault
            Return If(vBody Is Nothing, Nothing, BodyMesh(vBody))
        End Function

        ''' <summary>
        ''' A mesh body as it is, a brep as one mesh of its faces.
        ''' </summary>
        Friend Function BodyMesh(ivGeometry As GeometryBase) As Mesh
            If TypeOf ivGeometry Is Mesh Then Return CType(ivGeometry, Mesh)
            Dim vMesh As New Mesh
            For Each vPart In Mesh.CreateFromBrep(CType(ivGeometry, Brep))
                vMesh.Append(vPart)
            Next
            Return vMesh
        End Function

        ''' <summary>
        ''' The section of the last at a height over the plane (lib_3d.ExtractSection, cut with a
        ''' square in that height's plane around the box); Nothing where the last has none.
        ''' </summary>
        Friend Function LevelSection(ivDoc As RhinoDoc, ivMesh As Mesh, ivPlane As Plane, ivBox As BoundingBox, ivZ As Double) As Polyline
            Dim vShape As New Mesh
            For Each vCorner In {New Point2d(ivBox.Min.X - 1, ivBox.Min.Y - 1), New Point2d(ivBox.Max.X + 1, ivBox.Min.Y - 1), New Point2d(ivBox.Max.X + 1, ivBox.Max.Y + 1), New Point2d(ivBox.Min.X - 1, ivBox.Max.Y + 1)}
                vShape.Vertices.Add(ivPlane.PointAt(vCorner.X, vCorner.Y, ivZ))
            Next
            vShape.Faces.AddFace(0, 1, 2, 3)
            Return lib_3d.ExtractSection(ivMesh, vShape, ivDoc.ModelAbsoluteTolerance)
        End Function

        ''' <summary>
        ''' Points along a curve no more than cSample apart.
        ''' </summary>
        Private Function Samples(ivCurve As Curve) As List(Of Point3d)
            Dim vPoints As Point3d() = Nothing
            ivCurve.DivideByCount(Count(ivCurve.GetLength, cSample), True, vPoints)
            Dim vSamples = vPoints.ToList
            If ivCurve.IsClosed Then vSamples.Add(vPoints(0))
            Return vSamples
        End Function

        ''' <summary>
        ''' The first point where the segment from ivFrom to ivTo meets the mesh; Unset when it
        ''' misses.
        ''' </summary>
        Private Function Hit(ivMesh As Mesh, ivFrom As Point3d, ivTo As Point3d) As Point3d
            Dim vHits = Intersection.MeshLine(ivMesh, New Line(ivFrom, ivTo))
            Return If(vHits Is Nothing OrElse vHits.Length = 0, Point3d.Unset, vHits(0))
        End Function

        ''' <summary>
        ''' The point dropped down the work plane Z onto the last (ivBox: its box in work plane
        ''' coordinates); Unset where it misses.
        ''' </summary>
        Private Function Drop(ivMesh As Mesh, ivPlane As Plane, ivBox As BoundingBox, ivPoint As Point3d) As Point3d
            Dim vU, vV As Double
            ivPlane.ClosestParameter(ivPoint, vU, vV)
            Return Hit(ivMesh, ivPlane.PointAt(vU, vV, ivBox.Max.Z + 1), ivPlane.PointAt(vU, vV, ivBox.Min.Z - 1))
        End Function

        ''' <summary>
        ''' The runs of valid points as polylines (an Unset point ends a run); single points are
        ''' dropped.
        ''' </summary>
        Private Function Runs(ivPoints As IEnumerable(Of Point3d)) As List(Of Polyline)
            Dim vRuns As New List(Of Polyline)
            Dim vRun As Polyline = Nothing
            For Each vPoint In ivPoints
                If Not vPoint.IsValid Then vRun = Nothing : Continue For
                If vRun Is Nothing Then vRun = New Polyline : vRuns.Add(vRun)
                vRun.Add(vPoint)
            Next
            Return vRuns.Where(Function(r) r.Count > 1).ToList
        End Function
#End Region

    End Module

End Namespace
