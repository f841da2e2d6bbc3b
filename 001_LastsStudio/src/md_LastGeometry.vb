Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports [lib].rhino.net
Imports ls.Core.md_Plugin

Namespace Global.ls.Core

    ''' <summary>
    ''' The last geometry commands. Library functions that change their input get copies.
    ''' </summary>
    Friend Module md_LastGeometry

        ''' <summary>
        ''' Control points of the side view strip when a bottom is unrolled.
        ''' </summary>
        Private Const cRebuildPoints As Integer = 30
        ''' <summary>
        ''' Points taken along a curve that is morphed or flowed.
        ''' </summary>
        Private Const cSamples As Integer = 200

        ''' <summary>
        ''' The stored record of a last, found by the id of its body; Nothing if it is not a last.
        ''' </summary>
        Friend Function LastRecord(ivDoc As RhinoDoc, ivBodyId As Guid) As XElement
            ' The Id attribute is compared with the body id's string form; FirstOrDefault yields
            ' Nothing when no Last element carries that id, and the callers rely on that with ?.
            ' or a Nothing check.
            Return StoreElement(ivDoc, "Lasts").Elements("Last").FirstOrDefault(Function(x) x.@Id = ivBodyId.ToString)
        End Function

        ''' <summary>
        ''' Registers a body and its bottom curve as a last: name, size, foot side and the length,
        ''' width and height of its bounding box; both go to the last's layer.
        ''' </summary>
        Friend Function CreateLast(ivDoc As RhinoDoc) As Result
            ' Only the first picked object of each pick is used below, both for its geometry and
            ' for its id.
            Dim vBody = PickObjects("Select the last body", ObjectType.Mesh Or ObjectType.Brep Or ObjectType.SubD)
            If vBody Is Nothing Then Return Result.Cancel
            Dim vBottom = PickObjects("Select the bottom curve", ObjectType.Curve)
            If vBottom Is Nothing Then Return Result.Cancel
            Dim vBottomCurve = CType(vBottom(0).Geometry, Curve)
            ' The closed check comes before any prompt or document change, so an open curve ends
            ' the command with nothing modified.
            If Not vBottomCurve.IsClosed Then RhinoApp.WriteLine(T("The curve must be closed.")) : Return Result.Failure
            Dim vLasts = StoreElement(ivDoc, "Lasts")
            ' The proposed name counts every child element of the Lasts store plus one: with two
            ' records stored it offers "Last 3".
            Dim vName = $"Last {vLasts.Elements.Count + 1}"
            If Not AskString("Name of the last", vName) Then Return Result.Cancel
            Dim vSize As Double = 40
            If Not AskNumber("Size", vSize) Then Return Result.Cancel

            ' Foot gets a duplicate, so the picked curve in the document is never changed by the
            ' library call.
            Dim vSide = lib_BottomCurve.Foot(vBottomCurve.DuplicateCurve, ivDoc.ModelAbsoluteTolerance)
            If vSide = eFootSide.Unset Then RhinoApp.WriteLine(T("The foot side could not be found.")) : Return Result.Failure
            ' The box is taken along world X, Y and Z, so the length, width and height mean the
            ' last's own dimensions only when it already lies along X, as OrientByBottom leaves
            ' it.
            Dim vBox = vBody(0).Geometry.GetBoundingBox(True)
            Dim vLWH As New LWH(vBox.Max.X - vBox.Min.X, vBox.Max.Y - vBox.Min.Y, vBox.Max.Z - vBox.Min.Z)

            ' The layer path nests under the product and the last's name, so two lasts given the
            ' same name end up on one layer.
            Dim vLayer = lib_Layers.IndexOf($"{cProductName}::Lasts::{vName}")
            For Each vObject In {vBody(0), vBottom(0)}
                Dim vAttributes = vObject.Attributes.Duplicate
                vAttributes.LayerIndex = vLayer
                ivDoc.Objects.ModifyAttributes(vObject, vAttributes, True)
            Next
            ' Any record for this body is removed before the new one is added, so there is at most
            ' one record per body id and registering the body again replaces its bottom, name,
            ' size and side.
            LastRecord(ivDoc, vBody(0).Id)?.Remove()
            vLasts.Add(New XElement("Last", New XAttribute("Id", vBody(0).Id), New XAttribute("Bottom", vBottom(0).Id),
                                    New XAttribute("Name", vName), New XAttribute("Size", vSize), New XAttribute("Side", vSide), vLWH.ToXElement(3)))
            RhinoApp.WriteLine($"{vName}: {T("Size")} {vSize}, {T(vSide.ToString)}, LWH {vLWH.Length:0.0} x {vLWH.Width:0.0} x {vLWH.Height:0.0}")
            Return Result.Success
        End Function

        ''' <summary>
        ''' Moves objects so that the bottom lies on world XY with the chosen axis along +X, its
        ''' start at the origin.
        ''' </summary>
        Friend Function OrientByBottom(ivDoc As RhinoDoc) As Result
            Dim vBottom = PickObjects("Select the bottom curve", ObjectType.Curve)
            If vBottom Is Nothing Then Return Result.Cancel
            Dim vBottomCurve = CType(vBottom(0).Geometry, Curve)
            If Not vBottomCurve.IsClosed Then RhinoApp.WriteLine(T("The curve must be closed.")) : Return Result.Failure
            Dim vObjects = PickObjects("Select the objects to orient", ObjectType.AnyObject, True)
            If vObjects Is Nothing Then Return Result.Cancel
            ' The chosen index is shifted by one before it is cast to eAxisType; a negative index
            ' from a cancelled prompt stays at or below zero and ends the command.
            Dim vAxisType = AskOption("Axis", {eAxisType.HeelAxis.ToString, eAxisType.OpticalAxis.ToString, eAxisType.MiddleAxis.ToString}) + 1
            If vAxisType <= 0 Then Return Result.Cancel

            Dim vTolerance = ivDoc.ModelAbsoluteTolerance
            Dim vPlane = lib_BottomCurve.TiltOrient(vBottomCurve.DuplicateCurve, vTolerance)
            Dim vAxis As Line
            Dim vFound As Boolean
            ' Each branch gets its own duplicate of the curve, and the third option, MiddleAxis,
            ' falls to Case Else.
            Select Case CType(vAxisType, eAxisType)
                Case eAxisType.HeelAxis : vFound = lib_BottomCurve.HeelAxis(vBottomCurve.DuplicateCurve, vAxis, vTolerance, AngleTolerance(ivDoc))
                Case eAxisType.OpticalAxis : vFound = lib_BottomCurve.OpticalAxis(vBottomCurve.DuplicateCurve, vAxis, vTolerance, AngleTolerance(ivDoc))
                Case Else : vFound = lib_BottomCurve.MachineMiddle(vBottomCurve.DuplicateCurve, vAxis, vTolerance, AngleTolerance(ivDoc))
            End Select
            ' The plane and the axis must both be found; nothing in the document has moved yet, so
            ' a failure leaves it unchanged.
            If Not vPlane.IsValid OrElse Not vFound Then RhinoApp.WriteLine(T("The axis could not be found.")) : Return Result.Failure

            Dim vTransform = Transform.PlaneToPlane(vPlane, Plane.WorldXY)
            ' The axis is first carried into the tilted-to-XY frame so that its direction and
            ' start can be used to build the rest of the transform.
            vAxis.Transform(vTransform)
            Dim vDirection = vAxis.Direction
            ' Zeroing Z flattens the direction into XY, so the rotation to +X is a turn about a
            ' vertical axis through the axis start: a direction of (0, 1, 0.2) becomes (0, 1, 0)
            ' and is turned by -90 degrees about Z.
            vDirection.Z = 0
            ' Transforms apply right to left: the plane-to-plane move first, then the turn about
            ' the axis start, then the shift that puts that start at the origin.
            vTransform = Transform.Translation(Point3d.Origin - vAxis.From) * Transform.Rotation(vDirection, Vector3d.XAxis, vAxis.From) * vTransform
            ' A transformed copy is kept only to report the foot side in the final position.
            Dim vOriented = vBottomCurve.DuplicateCurve
            vOriented.Transform(vTransform)
            ' Union adds the bottom curve even when it was not picked among the objects and drops
            ' duplicate ids, so no object is transformed twice.
            For Each vId In vObjects.Select(Function(o) o.Id).Union({vBottom(0).Id}).ToList
                ivDoc.Objects.Transform(vId, vTransform, True)
            Next
            ' The axis length is unchanged by the rigid plane-to-plane move, so the printed value
            ' is the axis length on the bottom.
            RhinoApp.WriteLine($"{T(lib_BottomCurve.Foot(vOriented, vTolerance).ToString)}, {T(CType(vAxisType, eAxisType).ToString)} {vAxis.Length:0.0}")
            Return Result.Success
        End Function

        ''' <summary>
        ''' Unrolls the bottom along its side view and adds the flat outline.
        ''' </summary>
        Friend Function BottomUnroll(ivDoc As RhinoDoc) As Result
            Dim vBottom As Curve = Nothing
            Dim vBottomResult = PickCurve("Select the bottom curve", vBottom, True)
            If vBottomResult <> Result.Success Then Return vBottomResult
            Dim vSideView As Curve = Nothing
            Dim vSideViewResult = PickCurve("Select the side view curve", vSideView)
            If vSideViewResult <> Result.Success Then Return vSideViewResult
            ' cRebuildPoints sets the control points of the side view strip; a Nothing result ends
            ' the command as a failure with nothing added.
            Dim vFlat = lib_BottomCurve.Unroll(vBottom, vSideView, cRebuildPoints, ivDoc.ModelAbsoluteTolerance, AngleTolerance(ivDoc))
            If vFlat Is Nothing Then RhinoApp.WriteLine(T("The bottom could not be unrolled.")) : Return Result.Failure
            AddToLayer(ivDoc, vFlat, "Unroll")
            ' The printed length is the X extent of the flat outline's box.
            Dim vBox = vFlat.GetBoundingBox(True)
            RhinoApp.WriteLine($"{T("Unrolled length")}: {vBox.Max.X - vBox.Min.X:0.0}")
            Return Result.Success
        End Function

        ''' <summary>
        ''' Carries curves drawn on the flat outline back onto the bottom: a point at a length
        ''' along the flat strip goes to the side view's point at the same arc length, keeping its
        ''' width. The last lies as lsOrientByBottom leaves it: bottom along X, side view in a
        ''' vertical plane along X.
        ''' </summary>
        Friend Function BottomFlow(ivDoc As RhinoDoc) As Result
            Dim vBottom As Curve = Nothing
            Dim vBottomResult = PickCurve("Select the bottom curve", vBottom, True)
            If vBottomResult <> Result.Success Then Return vBottomResult
            Dim vSideView As Curve = Nothing
            Dim vSideViewResult = PickCurve("Select the side view curve", vSideView)
            If vSideViewResult <> Result.Success Then Return vSideViewResult
            Dim vCurves = PickObjects("Select the curves on the flat outline", ObjectType.Curve, True)
            If vCurves Is Nothing Then Return Result.Cancel

            ' The flat strip is measured from the bottom's smallest X, the point at which arc
            ' length along the strip is zero.
            Dim vMinX = vBottom.GetBoundingBox(True).Min.X
            ' Reversing makes arc length along the side view grow with X, matching the strip's
            ' direction.
            If vSideView.PointAtStart.X > vSideView.PointAtEnd.X Then vSideView.Reverse()
            ' The plane is normal to X through the bottom's lowest X; its first crossing with the
            ' side view marks where the bottom begins on it.
            Dim vHits = Intersect.Intersection.CurvePlane(vSideView, New Plane(New Point3d(vMinX, 0, 0), Vector3d.XAxis), ivDoc.ModelAbsoluteTolerance)
            If vHits Is Nothing OrElse vHits.Count = 0 Then RhinoApp.WriteLine(T("The side view does not cover the bottom.")) : Return Result.Failure
            ' vStart is the side view's arc length from its start up to that crossing, so that
            ' flat X = vMinX lands on the crossing point.
            Dim vStart = vSideView.GetLength(New Interval(vSideView.Domain.Min, vHits(0).ParameterA))

            For Each vObject In vCurves
                Dim vPoints As Point3d() = Nothing
                ' Each curve is divided into cSamples segments, the ends included, so every flowed
                ' curve becomes a polyline of 201 points.
                CType(vObject.Geometry, Curve).DivideByCount(cSamples, True, vPoints)
                Dim vFlowed = vPoints.Select(Function(p)
                                                 ' A flat point at X = vMinX + 50, Y = 8 goes to the
                                                 ' side view point at arc length vStart + 50, taking
                                                 ' its X and Z and keeping Y = 8.
                                                 Dim q = vSideView.PointAtLength(vStart + p.X - vMinX)
                                                 Return New Point3d(q.X, p.Y, q.Z)
                                             End Function)
                ' The flowed copy is added as a new polyline; the source curves stay where they
                ' are.
                AddToLayer(ivDoc, New PolylineCurve(vFlowed), "Flow")
            Next
            RhinoApp.WriteLine($"{vCurves.Count} {T("curves flowed onto the bottom")}")
            Return Result.Success
        End Function

        ''' <summary>
        ''' The bottom surface: a ruled surface between the heel and forefoot halves of the bottom
        ''' curve, so that its edge is the bottom curve.
        ''' </summary>
        Friend Function SurfaceFromBottom(ivDoc As RhinoDoc) As Result
            Dim vBottom As Curve = Nothing
            Dim vBottomResult = PickCurve("Select the bottom curve", vBottom, True)
            If vBottomResult <> Result.Success Then Return vBottomResult
            Dim vHalves = lib_BottomCurve.SplitAtQuadrants(vBottom, ivDoc.ModelAbsoluteTolerance, AngleTolerance(ivDoc))
            If vHalves Is Nothing Then RhinoApp.WriteLine(T("The bottom curve could not be split at its quadrants.")) : Return Result.Failure
            ' A ruled surface joins its two curves start to start; the halves of a closed curve
            ' run A to B and then B back to A, so reversing the second makes both run A to B and
            ' the rulings join matching ends.
            vHalves(1).Reverse()
            ' A Nothing brep from the cast ends the command as a failure before anything is added.
            Dim vBrep = lib_Cast.Brep(New List(Of Surface) From {NurbsSurface.CreateRuledSurface(vHalves(0), vHalves(1))}, ivDoc.ModelAbsoluteTolerance)
            If vBrep Is Nothing Then RhinoApp.WriteLine(T("The bottom surface could not be made.")) : Return Result.Failure
            AddToLayer(ivDoc, vBrep, "Bottom")
            RhinoApp.WriteLine($"{T("Bottom surface added, edge length")}: {vBottom.GetLength:0.0}")
            Return Result.Success
        End Function

        ''' <summary>
        ''' Moves each point of the objects by the difference between the target and the reference
        ''' curve at the normalised length of its closest point on the reference.
        ''' </summary>
        Friend Function CurveMorph(ivDoc As RhinoDoc) As Result
            Dim vObjects = PickObjects("Select the objects to morph", ObjectType.Curve Or ObjectType.Point Or ObjectType.Mesh, True)
            If vObjects Is Nothing Then Return Result.Cancel
            Dim vReference As Curve = Nothing
            Dim vReferenceResult = PickCurve("Select the reference curve", vReference)
            If vReferenceResult <> Result.Success Then Return vReferenceResult
            Dim vTarget As Curve = Nothing
            Dim vTargetResult = PickCurve("Select the target curve", vTarget)
            If vTargetResult <> Result.Success Then Return vTargetResult
            ' The reference length is computed once, outside the lambda, and every point reuses
            ' it.
            Dim vReferenceLength = vReference.GetLength

            ' A point whose closest reference point lies 30 along a reference 100 long gets s =
            ' 0.3 and moves by the target point minus the reference point at 30% of their lengths.
            Dim vMove = Function(p As Point3d) As Point3d
                            Dim t As Double
                            vReference.ClosestPoint(p, t)
                            Dim s = vReference.GetLength(New Interval(vReference.Domain.Min, t)) / vReferenceLength
                            Return p + (vTarget.PointAtNormalizedLength(s) - vReference.PointAtNormalizedLength(s))
                        End Function
            For Each vObject In vObjects
                ' The geometry is duplicated, so the object's own geometry is not changed in
                ' place.
                Dim vGeometry = vObject.Geometry.Duplicate
                Select Case True
                    Case TypeOf vGeometry Is Curve
                        Dim vPoints As Point3d() = Nothing
                        ' Curves are replaced by polylines through 201 sampled points, so the
                        ' morphed curve follows the source only at those samples.
                        CType(vGeometry, Curve).DivideByCount(cSamples, True, vPoints)
                        vGeometry = New PolylineCurve(vPoints.Select(vMove))
                    Case TypeOf vGeometry Is Point
                        CType(vGeometry, Point).Location = vMove(CType(vGeometry, Point).Location)
                    Case TypeOf vGeometry Is Mesh
                        Dim vVertices = CType(vGeometry, Mesh).Vertices
                        ' Every vertex moves and the faces keep their vertex indices, so the mesh
                        ' topology is unchanged.
                        For i = 0 To vVertices.Count - 1
                            vVertices.SetVertex(i, vMove(vVertices(i)))
                        Next
                End Select
                ' Replace keeps the object's id, so its record and references stay valid.
                ivDoc.Objects.Replace(vObject.Id, vGeometry)
            Next
            RhinoApp.WriteLine($"{vObjects.Count} {T("objects morphed")}")
            Return Result.Success
        End Function

        ''' <summary>
        ''' Projects curves onto the last along the work plane's Z (world Z without a work plane).
        ''' </summary>
        Friend Function ProjectMorph(ivDoc As RhinoDoc) As Result
            Dim vCurves = PickObjects("Select the curves to project", ObjectType.Curve, True)
            If vCurves Is Nothing Then Return Result.Cancel
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            ' A brep is used as it is; a mesh is converted to a brep so that Curve.ProjectToBrep
            ' can take it.
            Dim vBrep = If(TryCast(vLast(0).Geometry, Brep), Brep.CreateFromMesh(TryCast(vLast(0).Geometry, Mesh), False))

            Dim vCount As Integer = 0
            For Each vCurve In vCurves
                ' Each curve may project to several pieces, and each piece is added and counted on
                ' its own.
                For Each vProjected In Curve.ProjectToBrep(CType(vCurve.Geometry, Curve), vBrep, WorkPlane(ivDoc).ZAxis, ivDoc.ModelAbsoluteTolerance)
                    AddToLayer(ivDoc, vProjected, "Projected")
                    vCount += 1
                Next
            Next
            ' Failure only when no curve produced any piece; the pieces already added stay in the
            ' document.
            If vCount = 0 Then RhinoApp.WriteLine(T("No curve meets the last.")) : Return Result.Failure
            RhinoApp.WriteLine($"{vCount} {T("curves projected")}")
            Return Result.Success
        End Function

        ''' <summary>
        ''' The machining work plane kept in the document's data (world XY until one is set).
        ''' </summary>
        Friend Function WorkPlane(ivDoc As RhinoDoc) As Plane
            Dim vElement = Store(ivDoc).Element("WorkPlane")
            ' Without a stored element the world XY plane is returned, so every caller always gets
            ' a plane.
            If vElement Is Nothing Then Return Plane.WorldXY
            Return md_Production.ParsePlane(vElement.Value)
        End Function

        ''' <summary>
        ''' Drapes a mesh over the last and keeps the part above the height of the cone top.
        ''' </summary>
        Friend Function WrapConeTop(ivDoc As RhinoDoc) As Result
            Dim vLast = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep)
            If vLast Is Nothing Then Return Result.Cancel
            Dim vBox = vLast(0).Geometry.GetBoundingBox(True)
            ' The default lies a quarter of the box height below its top: a box from Z 0 to 120
            ' proposes 90.
            Dim vHeight = vBox.Max.Z - (vBox.Max.Z - vBox.Min.Z) / 4
            If Not AskNumber("Height of the cone top", vHeight) Then Return Result.Cancel

            Dim vDrape = lib_3d.DrapeSphere(New List(Of GeometryBase) From {vLast(0).Geometry}, 3, ivDoc.ModelAbsoluteTolerance)
            If vDrape Is Nothing Then RhinoApp.WriteLine(T("The last could not be draped.")) : Return Result.Failure
            Dim vTop As New Mesh
            For Each vFace In vDrape.Faces
                ' The four corner indices of each face are read, A to D, in order.
                Dim vCorners = {vFace.A, vFace.B, vFace.C, vFace.D}.Select(Function(i) vDrape.Vertices(i)).ToList
                ' A face is kept only when all its corners are at or above the height; faces that
                ' cross it are dropped.
                If vCorners.Min(Function(p) p.Z) < vHeight Then Continue For
                ' Each kept face adds its own four vertices at the current end of the list, so
                ' neighbouring faces in the new mesh share no vertices.
                Dim vFirst = vTop.Vertices.Count
                vCorners.ForEach(Sub(p) vTop.Vertices.Add(p))
                vTop.Faces.AddFace(vFirst, vFirst + 1, vFirst + 2, vFirst + 3)
            Next
            ' An empty result ends the command as a failure before anything is added to the
            ' document.
            If vTop.Faces.Count = 0 Then RhinoApp.WriteLine(T("Nothing of the last lies above that height.")) : Return Result.Failure
            AddToLayer(ivDoc, vTop, "Cone top")
            RhinoApp.WriteLine($"{T("Cone top")}: {vTop.Faces.Count} {T("faces")}")
            Return Result.Success
        End Function

    End Module

End Namespace
