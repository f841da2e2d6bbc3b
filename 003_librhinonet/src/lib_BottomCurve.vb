' Works out axes, a centre line, a split and a tilt plane for a closed foot outline curve in
' Rhino, and flattens the outline along a side-view profile. Most methods copy the curve, make it
' counterclockwise, and use Direction to turn it about the origin so its wider end points toward
' +X. They then measure it with cut lines or vertical extrusions, whose crossings pass through
' GetIntersectPoints, and map the result back with the opposite turn or a tracked plane. HeelAxis
' calls OpticalAxis, and MachineMiddle calls both; MiddleCurve uses HeelAxis and GetXQuadrants,
' and SplitAtQuadrants uses GetXQuadrants. Each method catches its own exceptions and reports
' failure with Nothing, Unset, False or Plane.Unset.
Option Explicit On

Imports Rhino
Imports Rhino.Collections
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports Rhino.Geometry.Intersect

''' <summary>
''' All members are Shared and the class holds no fields, so calls share no state and can be made in
''' any order.
''' </summary>
Public NotInheritable Class lib_BottomCurve
#Region "calc methods"
    ' This function calculates a line based on the outline of the foot. It represents what historically was called the heel axis. This should not be used any more.
    Public Shared Function HeelAxis(ByVal ivBottomCurve As Curve,
                                    ByRef iovAxisLine As Line,
                                    ByVal ivToleranceMillimeters As Double,
                                    ByVal ivToleranceAngleDegrees As Double) As Boolean
        ' Returns True with iovAxisLine set to a chord of the outline, in the input's own frame.
        ' The chord runs through the midpoints of two cross-cuts taken at 1/8 and 1/4 of the
        ' outline's length from its low-X end, once the optical axis lies along +X. Every Exit Try
        ' and any exception fall through to the Line.Unset and False at the end.
        Try
            'check input
            If IsNothing(ivBottomCurve) = True OrElse
               ivBottomCurve.IsValid = False Then
                Exit Try
            End If

            ' Both tolerances must be positive; zero or negative values reject the call. The angle
            ' tolerance is only passed on to OpticalAxis.
            If ivToleranceMillimeters < (Double.Epsilon) Then
                Exit Try
            End If

            If ivToleranceAngleDegrees < (Double.Epsilon) Then
                Exit Try
            End If

            ' Works on a copy, so the caller's curve stays where it is. An open outline fails
            ' here.
            Dim bottomCurve As Curve = ivBottomCurve.DuplicateCurve
            'check curve
            If bottomCurve.IsClosed = False Then Exit Try

            'make curve perpendicular to world xy
            Dim worldPlane As Plane = Plane.WorldXY
            Dim curveBox As BoundingBox
            Dim transformObject As Transform
            Dim boundary As Plane
            ' A non-planar outline fails. When TryGetPlane cannot fit a plane, the plane from
            ' lib_Curve.Plane is used instead and must be valid.
            If bottomCurve.IsPlanar(ivToleranceMillimeters) Then
                If bottomCurve.TryGetPlane(boundary, ivToleranceMillimeters) = False Then
                    boundary = lib_Curve.Plane(bottomCurve, ivToleranceMillimeters)
                    If boundary.IsValid = False Then Exit Try
                End If
            Else
                Exit Try
            End If
            ' worldPlane starts as WorldXY and receives every rigid transform the copy receives,
            ' so at the end PlaneToPlane(worldPlane, WorldXY) undoes them all in one step. The
            ' planar projection is not applied to worldPlane; it only flattens the copy onto Z = 0
            ' after the plane mapping.
            transformObject = Transform.PlaneToPlane(boundary, Plane.WorldXY)
            bottomCurve.Transform(transformObject)
            worldPlane.Transform(transformObject)
            transformObject = Transform.PlanarProjection(Plane.WorldXY)
            bottomCurve.Transform(transformObject)
            ' Orientation is normalised to counterclockwise before any measuring; if Reverse
            ' fails, the call fails.
            If bottomCurve.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
                If bottomCurve.Reverse() = False Then Exit Try
            End If

            'we find the optical axis, the long axis of the foot, according to optical definition, the line between the most medial and highest point of the arch, perpendicular to the medial-lateral axis on the ground. This is also the line thru the two most extreme outline points of the foot.
            Dim optlength As Double
            Dim optangle As Double
            Dim opticalLine As Line
            ' OpticalAxis returns its line in the frame of the curve it is given, which here is
            ' the flattened copy, so opticalLine and bottomCurve can be used together directly.
            If OpticalAxis(bottomCurve, opticalLine, ivToleranceMillimeters, ivToleranceAngleDegrees) = False Then Exit Try
            'turn the optical axis to horizontal. This is important to find the heel axis
            'The reason: The position of the foot can be quite off. Normally the Metartars should be something like a quadrant too. It can be that they are mostly called toesout. In this case the widest line of foot is deemed to be towards the heel. That is not the case for all shoelasts and we need to exception handle it here.
            transformObject = Transform.Rotation(opticalLine.Direction, Vector3d.XAxis, Point3d.Origin)
            bottomCurve.Transform(transformObject)
            opticalLine.Transform(transformObject)
            worldPlane.Transform(transformObject)
            Dim footWidthLine As Line
            Dim footWidthPts As List(Of Point3d)
            Dim fromPoint As Point3d
            Dim toPoint As Point3d
            ' Each of the three passes cuts the outline in its current orientation and builds the
            ' line between the two cut midpoints. It then rotates everything by minus that line's
            ' angle to X, so the next pass cuts square to it. The pass count is fixed, with no
            ' convergence test.
            For count As Integer = 0 To 2
                curveBox = bottomCurve.GetBoundingBox(True)
                optlength = curveBox.Max.X - curveBox.Min.X
                'find the widest line 1/4
                footWidthLine = New Line(New Point3d(curveBox.Min.X + optlength / 8, curveBox.Min.Y - curveBox.Diagonal.Length, 0), New Point3d(curveBox.Min.X + optlength / 8, curveBox.Max.Y + curveBox.Diagonal.Length, 0))
                footWidthPts = GetIntersectPoints(Intersection.CurveCurve(footWidthLine.ToNurbsCurve(), bottomCurve, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
                'so intersection line and curve intersect on 2 points
                If footWidthPts.Count <> 2 Then Exit Try
                'this is the heel line all the way through the foot
                fromPoint = (footWidthPts(0) + footWidthPts(1)) / 2

                '2/4
                footWidthLine = New Line(New Point3d(curveBox.Min.X + optlength / 4, curveBox.Min.Y - curveBox.Diagonal.Length, 0), New Point3d(curveBox.Min.X + optlength / 4, curveBox.Max.Y + curveBox.Diagonal.Length, 0))
                footWidthPts = GetIntersectPoints(Intersection.CurveCurve(footWidthLine.ToNurbsCurve(), bottomCurve, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
                If footWidthPts.Count <> 2 Then Exit Try
                'this is the wide point of approx 1/4 line all the way through the foot
                toPoint = (footWidthPts(0) + footWidthPts(1)) / 2
                iovAxisLine = New Line(fromPoint, toPoint)
                ' VectorAngle with the WorldXY plane gives a signed angle from 0 to 2π, measured
                ' counterclockwise from +X. Rotating by its negative brings the from-to direction
                ' onto +X.
                optangle = Vector3d.VectorAngle(Vector3d.XAxis, (New Line(fromPoint, toPoint)).Direction, Global.Rhino.Geometry.Plane.WorldXY)
                transformObject = Transform.Rotation(-optangle, Vector3d.ZAxis, Point3d.Origin)
                bottomCurve.Transform(transformObject)
                ' The axis line is rotated with the curve, so after the loop it still lies in the
                ' curve's current frame.
                iovAxisLine.Transform(transformObject)
                worldPlane.Transform(transformObject)
            Next

            ' Extended by a box diagonal at both ends, which is more than the outline's largest
            ' extent. The line therefore crosses the outline fully, and the final ends come from
            ' the outline rather than from the line.
            iovAxisLine.Extend(curveBox.Diagonal.Length, curveBox.Diagonal.Length)

            'find the intersectionspoints with the curve
            footWidthPts = GetIntersectPoints(Intersection.CurveCurve(iovAxisLine.ToNurbsCurve(), bottomCurve, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
            'so intersection line and curve intersect on 2 points
            If footWidthPts.Count <> 2 Then Exit Try

            ' The result spans the outline wall to wall. The order of its ends follows the order
            ' of the crossings returned by GetIntersectPoints.
            iovAxisLine = New Line(footWidthPts(0), footWidthPts(1))
            ' Undoes the plane mapping and all three rotations recorded in worldPlane, returning
            ' the chord to the caller's frame.
            transformObject = Transform.PlaneToPlane(worldPlane, Plane.WorldXY)
            iovAxisLine.Transform(transformObject)

            Return True
        Catch ex As Exception
        End Try
        ' Reached after any Exit Try or exception. The ByRef line is reset so a failed call never
        ' hands back a partly built axis.
        iovAxisLine = Line.Unset
        Return False
    End Function

    'The Optical Axis is simply the longest line you can effectuate that is perpendicular to the medial-lateral axis. This is chosen because the foot is most stable on the optical axis so the foot usually is placed on the shoe last at that position.
    Public Shared Function OpticalAxis(ByVal ivBottomCurve As Curve,
                                       ByRef iovAxisLine As Line,
                                       ByVal ivToleranceMillimeters As Double,
                                       ByVal ivToleranceAngleDegrees As Double) As Boolean
        ' Both start at 0, so the first measured X extent always becomes the first candidate.
        Dim optlength As Double
        Dim optangle As Double
        ' Returns True with iovAxisLine joining the two points GetXQuadrants finds, mapped back to
        ' the caller's frame. Those points are taken once the outline is turned to the angle with
        ' the greatest X extent and made to point along +X. Failure sets Line.Unset and returns
        ' False.
        Try
            'check input
            If IsNothing(ivBottomCurve) = True OrElse
           ivBottomCurve.IsValid = False Then
                Exit Try
            End If

            If ivToleranceMillimeters < (Double.Epsilon) Then
                Exit Try
            End If

            If ivToleranceAngleDegrees < (Double.Epsilon) Then
                Exit Try
            End If

            Dim footCrvNew As Curve
            Dim bbox As BoundingBox
            Dim tr As Transform

            Dim bnd As Plane


            ' Copy, so the caller's curve is untouched; open outlines are rejected.
            footCrvNew = ivBottomCurve.DuplicateCurve
            If footCrvNew.IsClosed = False Then Exit Try

            'make curve perpendicular to world xy
            Dim worldPlane As Plane = Plane.WorldXY
            ' A non-planar outline fails. The plane from lib_Curve.Plane is used when TryGetPlane
            ' cannot fit one.
            If footCrvNew.IsPlanar(ivToleranceMillimeters) Then
                If footCrvNew.TryGetPlane(bnd, ivToleranceMillimeters) = False Then
                    bnd = lib_Curve.Plane(footCrvNew, ivToleranceMillimeters)
                End If
            Else
                Exit Try
            End If
            ' worldPlane records the plane mapping and the later rotations, so
            ' PlaneToPlane(worldPlane, WorldXY) at the end returns the axis to the input frame. No
            ' planar projection is applied to this copy.
            tr = Transform.PlaneToPlane(bnd, Plane.WorldXY)
            footCrvNew.Transform(tr)
            worldPlane.Transform(tr)
            If footCrvNew.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
                If footCrvNew.Reverse() = False Then Exit Try
            End If


            'check how far we should turn the curve
            ivToleranceAngleDegrees = ivToleranceAngleDegrees / 10
            ' Each pass adds one more step of rotation, so at pass iLoopAng the copy is turned by
            ' iLoopAng degrees in total. The angle with the largest X extent wins; on a tie the
            ' earlier angle is kept, because the test is strictly greater.
            For iLoopAng As Double = ivToleranceAngleDegrees To 360 Step ivToleranceAngleDegrees
                'rotate it
                tr = Transform.Rotation(RhinoMath.ToRadians(ivToleranceAngleDegrees), Vector3d.ZAxis, Point3d.Origin)
                footCrvNew.Transform(tr)

                bbox = footCrvNew.GetBoundingBox(True)
                If bbox.Max.X - bbox.Min.X > optlength Then
                    optlength = bbox.Max.X - bbox.Min.X
                    optangle = iLoopAng
                End If
            Next

            ' The sweep rotations add up to a full turn when 360 is a whole multiple of the step,
            ' which leaves the copy at its start. One further turn by optangle then sets the
            ' widest orientation, and only this turn needs recording in worldPlane.
            tr = Transform.Rotation(RhinoMath.ToRadians(optangle), Vector3d.ZAxis, Point3d.Origin)
            footCrvNew.Transform(tr)
            worldPlane.Transform(tr)

            'find the direction the foot is pointing
            Dim footDirection As eFootDirection
            footDirection = lib_BottomCurve.Direction(footCrvNew, ivToleranceMillimeters)
            ' After the sweep the long extent lies along X, so Unset, Y or YReversed counts as
            ' failure. XReversed is fixed by a half turn, so the end Direction rates wider points
            ' toward +X.
            If footDirection = eFootDirection.Unset Or footDirection = eFootDirection.Y Or footDirection = eFootDirection.YReversed Then
                Exit Try
            End If
            If footDirection = eFootDirection.XReversed Then
                tr = Transform.Rotation(RhinoMath.ToRadians(180), Vector3d.ZAxis, Point3d.Origin)
                footCrvNew.Transform(tr)
                worldPlane.Transform(tr)
            End If

            Dim points As List(Of Point3d)
            ' GetXQuadrants undoes its own internal turn, so the two points come back in this
            ' copy's frame, ordered by rising X in GetXQuadrants' +X frame.
            points = GetXQuadrants(footCrvNew, ivToleranceMillimeters)
            If IsNothing(points) = True OrElse
               points.Count <> 2 Then
                Exit Try
            End If

            'this is the optical axis
            iovAxisLine = New Line(points(0), points(1))

            'now we transform it back from the world xy plane to where it was
            tr = Transform.PlaneToPlane(worldPlane, Plane.WorldXY)
            ' Maps the axis from the turned, plane-aligned frame back to the input curve's frame.
            iovAxisLine.Transform(tr)

            Return True
        Catch ex As Exception
        End Try
        iovAxisLine = Line.Unset
        Return False
    End Function

    'This is the other common axis definition. The heel axis originates at the 5th metatarsal and end at the 1st metatarsal. This axis is not used any more. But you can simply move over from it to the machine middle of the foot.
    Public Shared Function MachineMiddle(ByVal ivBottomCurve As Curve,
                                         ByRef iovAxisLine As Line,
                                         ByVal ivToleranceMillimeters As Double,
                                         ByVal ivToleranceAngleDegrees As Double) As Boolean
        Dim heelLine As Line
        Dim opticalLine As Line
        ' Returns True with iovAxisLine set to a chord of the outline through two points. The
        ' first is where the heel and optical axes cross; the second is the midpoint between the
        ' centres of two cuts near the outline's Y limits. Because the function returns Boolean,
        ' each Return Nothing returns False; on those paths and on exceptions, iovAxisLine keeps
        ' the value the caller passed in.
        Try
            'check input
            If IsNothing(ivBottomCurve) = True OrElse
           ivBottomCurve.IsValid = False Then
                Return Nothing
            End If

            If ivToleranceMillimeters < (Double.Epsilon) Then
                Return Nothing
            End If

            If ivToleranceAngleDegrees < (Double.Epsilon) Then
                Return Nothing
            End If

            Dim lnXAxis As Line
            Dim point1 As Point3d
            Dim point2 As Point3d

            Dim dAngle As Double

            ' Works on a copy; an open outline returns False.
            Dim bottomCurve As Curve = ivBottomCurve.DuplicateCurve
            'check curve
            If bottomCurve.IsClosed = False Then Return Nothing

            'make curve perpendicular to world xy
            Dim worldPlane As Plane = Plane.WorldXY
            Dim curveBox As BoundingBox
            Dim boundary As Plane

            ' A non-planar outline fails. The plane from lib_Curve.Plane stands in when
            ' TryGetPlane fails.
            If bottomCurve.IsPlanar(ivToleranceMillimeters) Then
                If bottomCurve.TryGetPlane(boundary, ivToleranceMillimeters) = False Then
                    boundary = lib_Curve.Plane(bottomCurve, ivToleranceMillimeters)
                End If
            Else
                Return Nothing
            End If
            ' The mapping is mirrored on worldPlane so the final chord can be mapped back. No
            ' planar projection is applied to this copy, though HeelAxis projects its own copy.
            Dim planeTransform As Transform = Transform.PlaneToPlane(boundary, Plane.WorldXY)
            bottomCurve.Transform(planeTransform)
            worldPlane.Transform(planeTransform)
            If bottomCurve.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
                If bottomCurve.Reverse() = False Then Return Nothing
            End If

            ' Both axes are computed on the same copy, and each comes back in that copy's frame,
            ' so the two can be intersected directly.
            If HeelAxis(bottomCurve, heelLine, ivToleranceMillimeters, ivToleranceAngleDegrees) = False Then Return Nothing

            If OpticalAxis(bottomCurve, opticalLine, ivToleranceMillimeters, ivToleranceAngleDegrees) = False Then Return Nothing

            'intersection point optical axis and heelaxis
            Dim crossingpoint As Point3d
            Dim footCrvInt As List(Of Point3d)
            ' The axes are finite segments here. Exactly one crossing is required, so axes that
            ' meet outside both segments, or that overlap (overlap events are dropped), make the
            ' method fail.
            footCrvInt = GetIntersectPoints(Intersection.CurveCurve(heelLine.ToNurbsCurve, opticalLine.ToNurbsCurve, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)

            If IsNothing(footCrvInt) = True OrElse
           footCrvInt.Count <> 1 Then
                Return Nothing
            End If

            'the crossingpoint can now be used as the rotating point
            crossingpoint = footCrvInt(0)


            'construct a line between the optical and the heel axis
            Dim optotheelaxis As New Line(heelLine.To, opticalLine.To)
            Dim linebetweenaxis As New Line(crossingpoint, (optotheelaxis.From + optotheelaxis.To) / 2)
            dAngle = RhinoMath.ToDegrees(Vector3d.VectorAngle(linebetweenaxis.Direction, Vector3d.XAxis))

            Dim transformObject As Transform
            'transform to x=0
            transformObject = Transform.Rotation(linebetweenaxis.Direction, Vector3d.XAxis, Point3d.Origin)
            bottomCurve.Transform(transformObject)
            heelLine.Transform(transformObject)
            opticalLine.Transform(transformObject)
            crossingpoint.Transform(transformObject)
            linebetweenaxis.Transform(transformObject)

            worldPlane.Transform(transformObject)
            curveBox = bottomCurve.GetBoundingBox(True)
            'find the points through which to draw a vertical line, first find the two intersection points.
            lnXAxis = New Line(New Point3d(curveBox.Min.X - curveBox.Diagonal.Length, curveBox.Max.Y - ivToleranceMillimeters * 10, 0), New Point3d(curveBox.Max.X + curveBox.Diagonal.Length, curveBox.Max.Y - ivToleranceMillimeters * 10, 0))
            footCrvInt = GetIntersectPoints(Intersection.CurveCurve(lnXAxis.ToNurbsCurve, bottomCurve, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
            If IsNothing(footCrvInt) = True Then Return Nothing
            If footCrvInt.Count = 1 Then
                point1 = footCrvInt(0)
            ElseIf footCrvInt.Count = 2 Then
                'if the contour of the foot is shaped as a normal distribution then 
                'this takes the rough middle between the two extremities
                point1 = (footCrvInt(0) + footCrvInt(1)) / 2
            Else
                Return Nothing
            End If

            '2
            curveBox = bottomCurve.GetBoundingBox(True)
            ' Same cut 10 tolerances above Min.Y, giving point2 by the same one-or-two rule.
            lnXAxis = New Line(New Point3d(curveBox.Min.X - curveBox.Diagonal.Length, curveBox.Min.Y + ivToleranceMillimeters * 10, 0), New Point3d(curveBox.Max.X + curveBox.Diagonal.Length, curveBox.Min.Y + ivToleranceMillimeters * 10, 0))
            footCrvInt = GetIntersectPoints(Intersection.CurveCurve(lnXAxis.ToNurbsCurve, bottomCurve, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
            If IsNothing(footCrvInt) = True Then Return Nothing
            If footCrvInt.Count = 1 Then
                point2 = footCrvInt(0)
            ElseIf footCrvInt.Count = 2 Then
                'if the contour of the foot is shaped as a normal distribution then 
                'this takes the rough middle between the two extremities
                point2 = (footCrvInt(0) + footCrvInt(1)) / 2
            Else
                Return Nothing
            End If

            '3
            lnXAxis = New Line(point1, point2)

            'this should then be the same point as optical.to
            Dim halfpointXline As Point3d = (lnXAxis.From + lnXAxis.To) / 2

            ' If crossingpoint and halfpointXline coincide, the line is invalid and the method
            ' fails.
            lnXAxis = New Line(crossingpoint, halfpointXline)
            If lnXAxis.IsValid = False Then Return Nothing

            curveBox = bottomCurve.GetBoundingBox(True)
            ' Extended by a box diagonal each way so it passes through the whole outline. Exactly
            ' two crossings with the outline give the result's ends.
            If lnXAxis.Extend(curveBox.Diagonal.Length, curveBox.Diagonal.Length) = False Then Return Nothing

            footCrvInt = GetIntersectPoints(Intersection.CurveCurve(lnXAxis.ToNurbsCurve, bottomCurve, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
            'so intersection line and curve intersect on 2 points
            If footCrvInt.Count <> 2 Then Return Nothing

            iovAxisLine = New Line(footCrvInt(0), footCrvInt(1))
            'transform back to the original plane
            planeTransform = Transform.PlaneToPlane(worldPlane, Global.Rhino.Geometry.Plane.WorldXY)
            iovAxisLine.Transform(planeTransform)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the plane through the two crossings of the cut near the maximum X and the midpoint
    ''' of the two crossings near the minimum X, so it follows the outline's tilt; its normal
    ''' points up (+Z) whichever way the outline runs. The outline is not turned by Direction, so
    ''' it has to lie lengthwise along world X already. Failures return Plane.Unset.
    ''' </summary>
    Public Shared Function TiltOrient(ByVal ivBottomCurve As Curve, ByVal ivToleranceMillimeters As Double) As Plane
        Dim orientPlane As Plane
        Dim forefootLine As Line
        Dim heelHeightExtrusion As Surface
        Dim forefootHeightExtrusion As Surface
        Dim footCrvInt As List(Of Point3d)
        Dim footCrvIntLine As Line
        Dim heelCrvIntLine As Line
        Dim extrusionDirection As Vector3d

        Try
            'check input
            If IsNothing(ivBottomCurve) = True OrElse
           ivBottomCurve.IsValid = False Then
                Return Plane.Unset
            End If

            If ivToleranceMillimeters < (Double.Epsilon) Then
                Return Plane.Unset
            End If

            ' The copy is only reoriented counterclockwise, and a failed Reverse returns
            ' Plane.Unset. No planar projection is applied, so the outline's heights are used as
            ' given.
            Dim footCrv As Curve = ivBottomCurve.DuplicateCurve
            If footCrv.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
                If footCrv.Reverse() = False Then Return Plane.Unset
            End If

            Dim curveBox As BoundingBox = footCrv.GetBoundingBox(True)
            ' Inflating by 10 tolerances in all three directions lets the cut lines reach past the
            ' outline in Y and start below its lowest point. It also makes the extrusions taller
            ' than the outline's Z range by 20 tolerances.
            curveBox.Inflate(ivToleranceMillimeters * 10)

            ' Cut position at one sixth of the inflated X extent from Min.X. Example: outline X
            ' from 0 to 300 with tolerance 0.1 gives a box from -1 to 301, a cut at X = 49.33, and
            ' the other cut at 301 - 50.33 = 250.67.
            Dim point1 As Point3d = New Point3d(curveBox.Min.X + (((curveBox.Max.X) - (curveBox.Min.X)) / 6), curveBox.Min.Y, curveBox.Min.Z)
            Dim point2 As Point3d = New Point3d(curveBox.Min.X + (((curveBox.Max.X) - (curveBox.Min.X)) / 6), curveBox.Max.Y, curveBox.Min.Z)

            'get the intersection that forms the forefoot tilt line 
            forefootLine = New Line(point1, point2)
            ' The vertical extrusion spans the inflated Z range, so the cross-section wall catches
            ' the outline's crossings at any height. A flat cut line at Min.Z would pass under a
            ' tilted or raised outline.
            extrusionDirection = New Vector3d(0, 0, ((curveBox.Max.Z) - (curveBox.Min.Z)))

            forefootHeightExtrusion = Surface.CreateExtrusion(forefootLine.ToNurbsCurve(), extrusionDirection)

            footCrvInt = GetIntersectPoints(Intersection.CurveSurface(footCrv, forefootHeightExtrusion, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)

            ' Exactly two crossings are needed on each wall. These two are only averaged, so their
            ' order does not matter.
            If footCrvInt.Count <> 2 Then Return Plane.Unset

            footCrvIntLine = New Line(footCrvInt(0), footCrvInt(1))

            Dim heelpoint1 As Point3d = New Point3d(curveBox.Max.X - (((curveBox.Max.X) - (curveBox.Min.X)) / 6), curveBox.Min.Y, curveBox.Min.Z)
            Dim heelpoint2 As Point3d = New Point3d(curveBox.Max.X - (((curveBox.Max.X) - (curveBox.Min.X)) / 6), curveBox.Max.Y, curveBox.Min.Z)

            'get the intersection that forms the heel tilt line
            Dim heelLine As Line = New Line(heelpoint1, heelpoint2)

            heelHeightExtrusion = Surface.CreateExtrusion(heelLine.ToNurbsCurve(), extrusionDirection)

            footCrvInt = GetIntersectPoints(Intersection.CurveSurface(footCrv, heelHeightExtrusion, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)

            If footCrvInt.Count <> 2 Then Return Plane.Unset
            ' Crossings by rising Y, whatever way the curve runs, so the normal points up (+Z).
            If footCrvInt(0).Y > footCrvInt(1).Y Then footCrvInt.Reverse()

            heelCrvIntLine = New Line(footCrvInt(0), footCrvInt(1))

            'create the orientatation Plane
            orientPlane = New Plane(heelCrvIntLine.From, heelCrvIntLine.To, (((footCrvIntLine.From) + (footCrvIntLine.To)) / 2))

            Return orientPlane
        Catch ex As Exception
            Return Plane.Unset
        End Try
    End Function

    Public Shared Function Direction(ByVal ivBottomCurve As Curve, ByVal ivToleranceMillimeters As Double) As eFootDirection
        Dim backupCrv As Curve
        Dim bbox As BoundingBox
        Dim bboxCopy As BoundingBox

        Dim transformationObject As Transform

        Dim cutLine As Line
        Dim point1 As Point3d
        Dim point2 As Point3d
        Dim footCrvInt As List(Of Point3d)
        Dim intDist As Double

        ' Judges which way the outline's wider end points. It cuts the plan view across its longer
        ' box side at 1/4 and 3/4, measures each cut's width, and names the axis and the sign of
        ' the wider cut's end. Anything other than two crossings per cut, or any exception, gives
        ' Unset.
        Try
            'check input
            If IsNothing(ivBottomCurve) = True OrElse
               ivBottomCurve.IsValid = False Then
                Return eFootDirection.Unset
            End If

            ' A tolerance of zero or below gives Unset.
            If ivToleranceMillimeters <= 0 Then
                Return eFootDirection.Unset
            End If

            backupCrv = ivBottomCurve.DuplicateCurve
            ' The copy is flattened onto world XY, so a tilted or raised outline is judged by its
            ' plan view.
            transformationObject = Transform.PlanarProjection(Plane.WorldXY)
            backupCrv.Transform(transformationObject)
            bbox = backupCrv.GetBoundingBox(True)
            bboxCopy = backupCrv.GetBoundingBox(True)
            ' bboxCopy is grown by 10 units and only supplies the cut lines' ends, so they reach
            ' past the outline. The cut positions come from the tight box.
            bboxCopy.Inflate(10)

            ' The longer box side decides the axis; equal sides go to the Y branch.
            If ((bbox.Max.X) - (bbox.Min.X)) > ((bbox.Max.Y) - (bbox.Min.Y)) Then
                ' Example: X from 0 to 280 and Y from 0 to 100 give cuts at X = 70 and X = 210.
                ' Widths of 60 at the first and 95 at the second make the result X, because the
                ' Max.X end is wider.
                point1 = New Point3d(bbox.Min.X + (((bbox.Max.X) - (bbox.Min.X)) / 4), bboxCopy.Min.Y, 0)
                point2 = New Point3d(bbox.Min.X + (((bbox.Max.X) - (bbox.Min.X)) / 4), bboxCopy.Max.Y, 0)
                cutLine = New Line(point1, point2)
                footCrvInt = GetIntersectPoints(Intersection.CurveCurve(cutLine.ToNurbsCurve(), backupCrv, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
                If footCrvInt.Count <> 2 Then Return eFootDirection.Unset
                ' The cut's width is the distance between its two crossings.
                intDist = footCrvInt(0).DistanceTo(footCrvInt(footCrvInt.Count - 1))

                point1 = New Point3d(bbox.Max.X - (((bbox.Max.X) - (bbox.Min.X)) / 4), bboxCopy.Min.Y, 0)
                point2 = New Point3d(bbox.Max.X - (((bbox.Max.X) - (bbox.Min.X)) / 4), bboxCopy.Max.Y, 0)
                cutLine = New Line(point1, point2)
                footCrvInt = GetIntersectPoints(Intersection.CurveCurve(cutLine.ToNurbsCurve(), backupCrv, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
                If footCrvInt.Count <> 2 Then Return eFootDirection.Unset

                ' A wider cut near Max.X gives X; equal widths fall to XReversed.
                If footCrvInt(0).DistanceTo(footCrvInt(footCrvInt.Count - 1)) > intDist Then
                    Return eFootDirection.X
                Else
                    Return eFootDirection.XReversed
                End If

            Else
                ' Same test across Y, with horizontal cuts at 1/4 and 3/4 of the Y extent. A wider
                ' cut near Max.Y gives Y, and equal widths give YReversed.
                point1 = New Point3d(bboxCopy.Min.X, bbox.Min.Y + (((bbox.Max.Y) - (bbox.Min.Y)) / 4), 0)
                point2 = New Point3d(bboxCopy.Max.X, bbox.Min.Y + (((bbox.Max.Y) - (bbox.Min.Y)) / 4), 0)
                cutLine = New Line(point1, point2)
                footCrvInt = GetIntersectPoints(Intersection.CurveCurve(cutLine.ToNurbsCurve(), backupCrv, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
                If footCrvInt.Count <> 2 Then Return eFootDirection.Unset
                intDist = footCrvInt(0).DistanceTo(footCrvInt(footCrvInt.Count - 1))

                point1 = New Point3d(bboxCopy.Min.X, bbox.Max.Y - (((bbox.Max.Y) - (bbox.Min.Y)) / 4), 0)
                point2 = New Point3d(bboxCopy.Max.X, bbox.Max.Y - (((bbox.Max.Y) - (bbox.Min.Y)) / 4), 0)
                cutLine = New Line(point1, point2)
                footCrvInt = GetIntersectPoints(Intersection.CurveCurve(cutLine.ToNurbsCurve(), backupCrv, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
                If footCrvInt.Count <> 2 Then Return eFootDirection.Unset

                If footCrvInt(0).DistanceTo(footCrvInt(footCrvInt.Count - 1)) > intDist Then
                    Return eFootDirection.Y
                Else
                    Return eFootDirection.YReversed
                End If

            End If

        Catch ex As Exception
            Return eFootDirection.Unset
        End Try
    End Function

    Public Shared Function MiddleCurve(ByVal ivBottomCurve As Curve, ByVal ivExtend As Double, ByVal ivToleranceMillimeters As Double, ByVal ivToleranceAngleDegrees As Double, Optional ByVal OptLine As Line = Nothing) As Curve
        Dim heelLine As Line
        Dim footDirection As eFootDirection
        Dim minDist As Double
        Dim maxDist As Double
        Dim filletRadius As Double
        ' Builds a centre line for the outline. Simple shapes get a straight line: a circle, an
        ' ellipse, or a four-sided polyline with matching opposite sides. Any other outline gets a
        ' half heel line, a fillet arc and a line out to the higher-X quadrant point, joined into
        ' one curve. ivExtend lengthens the ends, and Nothing marks failure.
        Try
            'check input
            If IsNothing(ivBottomCurve) = True OrElse
           ivBottomCurve.IsValid = False Then
                Return Nothing
            End If

            If ivToleranceMillimeters < (Double.Epsilon) Then
                Return Nothing
            End If

            If ivToleranceAngleDegrees < (Double.Epsilon) Then
                Return Nothing
            End If

            ' Copy reoriented counterclockwise; the input is not changed.
            Dim footCrv As Curve = ivBottomCurve.DuplicateCurve
            If footCrv.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
                If footCrv.Reverse() = False Then Return Nothing
            End If


            Dim curveBox As BoundingBox
            Dim transformObject As Transform

            'special cases start here
            If footCrv.IsCircle() = True Then
                curveBox = footCrv.GetBoundingBox(True)
                heelLine = New Line(New Point3d(curveBox.Min.X, curveBox.Center.Y, 0), New Point3d(curveBox.Max.X, curveBox.Center.Y, 0))
                heelLine.Extend(ivExtend, ivExtend)
                Return heelLine.ToNurbsCurve
            ElseIf footCrv.IsEllipse() = True Then
                Dim heelellipse As Global.Rhino.Geometry.Ellipse
                Dim rotationplane As Plane
                heelellipse = New Global.Rhino.Geometry.Ellipse()
                footCrv.TryGetEllipse(heelellipse)
                If heelellipse.IsValid = False Then Return Nothing
                rotationplane = heelellipse.Plane
                transformObject = Transform.Rotation(rotationplane.XAxis, Vector3d.XAxis, Point3d.Origin)
                footCrv.Transform(transformObject)
                curveBox = footCrv.GetBoundingBox(True)
                heelLine = New Line(New Point3d(curveBox.Min.X, curveBox.Center.Y, 0), New Point3d(curveBox.Max.X, curveBox.Center.Y, 0))
                heelLine.Extend(ivExtend, ivExtend)
                transformObject = Transform.Rotation(Vector3d.XAxis, rotationplane.XAxis, Point3d.Origin)
                heelLine.Transform(transformObject)
                Return heelLine.ToNurbsCurve
            ElseIf footCrv.IsPolyline() = True Then
                Dim footPolyline As Polyline = Nothing
                footCrv.TryGetPolyline(footPolyline)
                If footPolyline.IsValid = False Then Return Nothing
                Dim segments() As Line
                Dim diag1 As Double
                Dim diag2 As Double
                segments = footPolyline.GetSegments()
                ' Only a four-segment polyline whose opposite sides match within tolerance, such
                ' as a parallelogram or rectangle, is handled here. Any other polyline continues
                ' to the general method.
                If segments.Length = 4 Then
                    diag1 = segments(0).Length - segments(2).Length
                    If diag1 < 0 Then diag1 = diag1 * -1
                    If diag1 <= ivToleranceMillimeters Then
                        diag2 = segments(1).Length - segments(3).Length
                        If diag2 < 0 Then diag2 = diag2 * -1
                        If diag2 <= ivToleranceMillimeters Then
                            If segments(0).Length > segments(1).Length Then
                                heelLine = New Line(segments(1).PointAt(0.5), segments(3).PointAt(0.5))
                            Else
                                heelLine = New Line(segments(0).PointAt(0.5), segments(2).PointAt(0.5))
                            End If

                            heelLine.Extend(ivExtend, ivExtend)
                            Return heelLine.ToNurbsCurve
                        End If
                    End If
                End If
            End If
            'special cases end here

            'find the general direction the foot points to
            footDirection = lib_BottomCurve.Direction(footCrv, ivToleranceMillimeters)
            If footDirection = eFootDirection.Unset Then Return Nothing

            If footDirection = eFootDirection.X Then
            ElseIf footDirection = eFootDirection.XReversed Then
                transformObject = Transform.Rotation(RhinoMath.ToRadians(180), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformObject)
            ElseIf footDirection = eFootDirection.Y Then
                transformObject = Transform.Rotation(RhinoMath.ToRadians(-90), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformObject)
            ElseIf footDirection = eFootDirection.YReversed Then
                transformObject = Transform.Rotation(RhinoMath.ToRadians(90), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformObject)
            End If

            'project the foot to the world xy plane
            transformObject = Transform.PlanarProjection(Plane.WorldXY)
            footCrv.Transform(transformObject)

            'if no line was handed over then try to get the heel axis
            If OptLine = Nothing Then
                If HeelAxis(footCrv, heelLine, ivToleranceMillimeters, ivToleranceAngleDegrees) = False Then Return Nothing
            Else
                heelLine = New Line(OptLine.From, OptLine.To)
            End If

            'find the widest quadrants to make the heelaxis
            Dim intersectPoints As List(Of Point3d)
            ' The quadrant points come back ordered by rising X in this +X frame.
            ' intersectPoints(1), the higher-X point, becomes the far end of basicLine.
            intersectPoints = GetXQuadrants(footCrv, ivToleranceMillimeters)
            If IsNothing(intersectPoints) = True OrElse
               intersectPoints.Count <> 2 Then
                Return Nothing
            End If
            Dim basicLine As Line = New Line((heelLine.From + heelLine.To) / 2, intersectPoints(1))
            'now we know on which side is the heel
            minDist = intersectPoints(0).DistanceTo(heelLine.From)
            maxDist = intersectPoints(0).DistanceTo(heelLine.To)
            If maxDist > minDist Then
                heelLine = New Line(heelLine.From, (heelLine.From + heelLine.To) / 2)
            Else
                heelLine = New Line(heelLine.To, (heelLine.From + heelLine.To) / 2)
            End If

            'so we have the shape of the heel axis, now we need to construct a line from toe to heel
            Dim circleBaseLine As Circle = New Circle(heelLine.To, basicLine.Length / 2)
            intersectPoints = GetIntersectPoints(Intersection.CurveCurve(heelLine.ToNurbsCurve(), circleBaseLine.ToNurbsCurve, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
            If intersectPoints.Count <> 1 Then Return Nothing
            Dim heelLine1Param1 As Double
            heelLine.ToNurbsCurve.ClosestPoint(intersectPoints(0), heelLine1Param1)
            intersectPoints = GetIntersectPoints(Intersection.CurveCurve(basicLine.ToNurbsCurve, circleBaseLine.ToNurbsCurve, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
            If intersectPoints.Count <> 1 Then Return Nothing
            Dim heelLine1Param2 As Double
            basicLine.ToNurbsCurve.ClosestPoint(intersectPoints(0), heelLine1Param2)
            ' The fillet radius grows by a tenth of basicLine per try, so the first try is 0.6 of
            ' its length. The loop stops once the arc's start falls within half of heelLine from
            ' heelLine.From, or its end within half of basicLine from basicLine.To. Larger radii
            ' push both tangent points away from the corner. Example: a basicLine of 200 tries
            ' radii 120, 140, 160 and so on.
            filletRadius = basicLine.Length / 2
            Dim heelFillet As Arc
            Do
                filletRadius += (basicLine.Length / 10)
                heelFillet = Curve.CreateFillet(heelLine.ToNurbsCurve(), basicLine.ToNurbsCurve(), filletRadius, heelLine1Param1, heelLine1Param2)

                If heelFillet.StartPoint.DistanceTo(heelLine.From) <= heelLine.Length / 2 Then Exit Do
            Loop While heelFillet.EndPoint.DistanceTo(basicLine.To) > basicLine.Length / 2

            Dim centreLine As List(Of Curve) = New List(Of Curve)

            ' The heel half is trimmed to the fillet start and basicLine now starts at the fillet
            ' end, so the three pieces meet end to end. JoinCurves must give exactly one curve.
            heelLine = New Line(heelLine.From, heelFillet.StartPoint)
            centreLine.Add(heelLine.ToNurbsCurve)
            centreLine.Add(heelFillet.ToNurbsCurve)
            basicLine = New Line(heelFillet.EndPoint, basicLine.To)
            centreLine.Add(basicLine.ToNurbsCurve)

            Dim joincurve() As Curve

            joincurve = Curve.JoinCurves(centreLine)
            If joincurve.Length <> 1 Then Return Nothing

            Dim cresultcrv As Curve = joincurve(0).DuplicateCurve

            'now we can extend the new middle line at both ends if needed
            If ivExtend > ivToleranceMillimeters Then
                cresultcrv = cresultcrv.Extend(CurveEnd.Both, ivExtend, CurveExtensionStyle.Line)
            End If

            ' The opposite turn to the one applied earlier returns the centre line to the
            ' outline's original heading. The line stays in world XY.
            If footDirection = eFootDirection.X Then
            ElseIf footDirection = eFootDirection.XReversed Then
                transformObject = Transform.Rotation(RhinoMath.ToRadians(-180), Vector3d.ZAxis, Point3d.Origin)
                cresultcrv.Transform(transformObject)
            ElseIf footDirection = eFootDirection.Y Then
                transformObject = Transform.Rotation(RhinoMath.ToRadians(90), Vector3d.ZAxis, Point3d.Origin)
                cresultcrv.Transform(transformObject)
            ElseIf footDirection = eFootDirection.YReversed Then
                transformObject = Transform.Rotation(RhinoMath.ToRadians(-90), Vector3d.ZAxis, Point3d.Origin)
                cresultcrv.Transform(transformObject)
            End If

            Return cresultcrv

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetXQuadrants(ByVal ivBottomCurve As Curve, ByVal ivToleranceMillimeters As Double) As List(Of Point3d)
        Dim footCrv As Curve
        Dim footCrvInt As List(Of Point3d)
        Dim slicedFootCrvInt As List(Of Point3d)
        Dim cutLine As Line
        Dim footDirection As eFootDirection

        ' Finds two quadrant points on the outline. After turning the copy toward +X, it gets one
        ' point near each X end through lib_Curve.ExtendToIntersect and raises a vertical wall
        ' through both. The wall's two crossings with the outline are ordered by X in the turned
        ' frame, then turned back. The points lie on the unflattened copy, and Nothing marks
        ' failure.
        Try
            'check input
            If IsNothing(ivBottomCurve) = True OrElse
               ivBottomCurve.IsValid = False Then
                Return Nothing
            End If

            If ivToleranceMillimeters < (Double.Epsilon) Then
                Return Nothing
            End If

            Dim slicedFootCrv As Curve
            Dim point1 As Point3d
            Dim point2 As Point3d
            Dim extrusionDirection As Vector3d
            Dim extrusion As Surface
            Dim curveBox As BoundingBox
            Dim Quadrants As New List(Of Point3d)
            Dim transformationObject As Transform

            Dim maxrun As Integer = 0

            footCrv = ivBottomCurve.DuplicateCurve
            If footCrv.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
                If footCrv.Reverse() = False Then Return Nothing
            End If

            ' Unset fails. Otherwise the copy is turned by a multiple of 90 degrees so its wider
            ' end points toward +X, and the turn is undone on the result.
            footDirection = lib_BottomCurve.Direction(footCrv, ivToleranceMillimeters)
            If footDirection = eFootDirection.Unset Then Return Nothing
            If footDirection = eFootDirection.X Then
            ElseIf footDirection = eFootDirection.XReversed Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(180), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformationObject)
            ElseIf footDirection = eFootDirection.Y Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(-90), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformationObject)
            ElseIf footDirection = eFootDirection.YReversed Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(90), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformationObject)
            End If

            Do
                ' Each pass rebuilds the flattened copy from footCrv, so a seam moved on the first
                ' pass carries into the retry.
                slicedFootCrv = footCrv.DuplicateCurve
                transformationObject = Transform.PlanarProjection(Plane.WorldXY)
                slicedFootCrv.Transform(transformationObject)
                curveBox = footCrv.GetBoundingBox(True)
                ' Vertical cut 10 tolerances inside Min.X, reaching 10 units past both Y limits.
                ' Example: tolerance 0.1 and Min.X 0 put it at X = 1.
                cutLine = New Line(New Point3d(curveBox.Min.X + ivToleranceMillimeters * 10, curveBox.Max.Y + 10, 0), New Point3d(curveBox.Min.X + ivToleranceMillimeters * 10, curveBox.Min.Y - 10, 0))
                footCrvInt = GetIntersectPoints(Intersection.CurveCurve(cutLine.ToNurbsCurve(), slicedFootCrv, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
                If IsNothing(footCrvInt) = True OrElse footCrvInt.Count <> 2 Then Return Nothing
                '
                slicedFootCrvInt = lib_Curve.ExtendToIntersect(slicedFootCrv, (footCrvInt(0) + footCrvInt(1)) / 2, eAxisDirection.X, True, Plane.WorldXY, 0.01)
                If slicedFootCrvInt.Count <> 1 Then Return Nothing
                point1 = New Point3d(slicedFootCrvInt(0).X, slicedFootCrvInt(0).Y, curveBox.Min.Z - ivToleranceMillimeters)

                ' Same step 10 tolerances inside Max.X, giving point2.
                cutLine = New Line(New Point3d(curveBox.Max.X - ivToleranceMillimeters * 10, curveBox.Max.Y + 10, 0), New Point3d(curveBox.Max.X - ivToleranceMillimeters * 10, curveBox.Min.Y - 10, 0))
                footCrvInt = GetIntersectPoints(Intersection.CurveCurve(cutLine.ToNurbsCurve(), slicedFootCrv, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
                If footCrvInt.Count <> 2 Then Return Nothing
                '
                slicedFootCrvInt = lib_Curve.ExtendToIntersect(slicedFootCrv, (footCrvInt(0) + footCrvInt(1)) / 2, eAxisDirection.X, True, Plane.WorldXY, 0.01)
                If slicedFootCrvInt.Count <> 1 Then Return Nothing
                point2 = New Point3d(slicedFootCrvInt(0).X, slicedFootCrvInt(0).Y, curveBox.Min.Z - ivToleranceMillimeters)

                'define an extrusion across the foot from point1 and point2 to see where we cut the curve
                cutLine = New Line(point1, point2)
                ' The line between the two points is lengthened by 10 tolerances at each end and
                ' raised as a wall one box diagonal high, covering the outline's whole height. The
                ' wall's crossings with the unflattened copy are the result.
                cutLine.Extend(ivToleranceMillimeters * 10, ivToleranceMillimeters * 10)
                extrusionDirection = New Vector3d(0, 0, curveBox.Diagonal.Length)
                extrusion = Surface.CreateExtrusion(cutLine.ToNurbsCurve(), extrusionDirection)
                footCrvInt = GetIntersectPoints(Intersection.CurveSurface(footCrv, extrusion, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)

                ' More than two crossings on the first pass move the seam to the point at half the
                ' curve's length and retry once. A second miss, or fewer than two crossings,
                ' returns Nothing.
                If footCrvInt.Count <> 2 Then
                    'each foot point should be 2 point
                    'if there are more than 2 then the toecap probably is drawn in an Alpha manner
                    If footCrvInt.Count > 2 AndAlso maxrun = 0 Then
                        'shift the seam
                        point1 = footCrv.PointAtNormalizedLength(0.5)
                        Dim point1Param As Double
                        footCrv.ClosestPoint(point1, point1Param)
                        footCrv.ChangeClosedCurveSeam(point1Param)
                        maxrun += 1
                    Else
                        Return Nothing
                    End If
                Else
                    Exit Do
                End If
            Loop

            ' Ordered by rising X in the turned frame, so index 0 is always the lower-X point
            ' there.
            If footCrvInt(0).X > footCrvInt(1).X Then
                Quadrants.Add(footCrvInt(1))
                Quadrants.Add(footCrvInt(0))
            Else
                Quadrants.Add(footCrvInt(0))
                Quadrants.Add(footCrvInt(1))
            End If

            ' The opposite turn returns both points to the input's frame.
            If footDirection = eFootDirection.X Then
            ElseIf footDirection = eFootDirection.XReversed Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(-180), Vector3d.ZAxis, Point3d.Origin)
                Quadrants(0) = transformationObject * Quadrants(0)
                Quadrants(1) = transformationObject * Quadrants(1)
            ElseIf footDirection = eFootDirection.Y Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(90), Vector3d.ZAxis, Point3d.Origin)
                Quadrants(0) = transformationObject * Quadrants(0)
                Quadrants(1) = transformationObject * Quadrants(1)
            ElseIf footDirection = eFootDirection.YReversed Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(-90), Vector3d.ZAxis, Point3d.Origin)
                Quadrants(0) = transformationObject * Quadrants(0)
                Quadrants(1) = transformationObject * Quadrants(1)
            End If

            Return Quadrants

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function SplitAtQuadrants(ByVal ivBottomCurve As Curve, ByVal ivToleranceMillimeters As Double, ByVal ivToleranceAngleDegrees As Double) As List(Of Curve)
        Dim footCrv As Curve
        Dim footDirection As eFootDirection
        ' Cuts the outline in two with a vertical wall through its two quadrant points and returns
        ' the pieces in the input frame. Split must give exactly two pieces; otherwise the result
        ' is Nothing.
        Try
            'check input
            If IsNothing(ivBottomCurve) = True OrElse
           ivBottomCurve.IsValid = False Then
                Return Nothing
            End If

            If ivToleranceMillimeters < (Double.Epsilon) Then
                Return Nothing
            End If

            If ivToleranceAngleDegrees < (Double.Epsilon) Then
                Return Nothing
            End If

            Dim point1 As Point3d
            Dim point2 As Point3d
            Dim point1Param As Double
            Dim extrusionDirection As New Vector3d
            Dim cutLine As Line
            Dim footCrvInt As List(Of Point3d)
            Dim splitFootCrv() As Curve
            Dim extrusion As Brep
            Dim heelForefootCrvs As New List(Of Curve)
            Dim transformationObject As Transform
            Dim curveBox As BoundingBox

            footCrv = ivBottomCurve.DuplicateCurve
            If footCrv.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
                If footCrv.Reverse() = False Then Return Nothing
            End If

            ' The copy is turned by a multiple of 90 degrees so its wider end points toward +X;
            ' Unset fails.
            footDirection = lib_BottomCurve.Direction(footCrv, ivToleranceMillimeters)
            If footDirection = eFootDirection.Unset Then Return Nothing
            If footDirection = eFootDirection.X Then
            ElseIf footDirection = eFootDirection.XReversed Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(180), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformationObject)
            ElseIf footDirection = eFootDirection.Y Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(-90), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformationObject)
            ElseIf footDirection = eFootDirection.YReversed Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(90), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformationObject)
            End If

            ' The seam moves to the outline point closest to the box centre, taken at Z = 0.
            curveBox = footCrv.GetBoundingBox(True)
            point1 = New Point3d(curveBox.Center.X, curveBox.Center.Y, 0)
            footCrv.ClosestPoint(point1, point1Param)
            'change the start of the foot curve so it isn't through the quadrants
            'many methods don't work anymore if the curve isn't closed, they seem to cut themself twice
            'this hopefully prevents this
            footCrv.ChangeClosedCurveSeam(point1Param)

            'project foot to have correct quadrants
            transformationObject = Transform.PlanarProjection(Plane.WorldXY)
            ' Quadrants are found on a flattened copy. GetXQuadrants undoes its own turn, so the
            ' points are in this turned frame, and only their X and Y are kept.
            Dim footCrvCopy As Curve = footCrv.DuplicateCurve
            footCrvCopy.Transform(transformationObject)
            footCrvInt = GetXQuadrants(footCrvCopy, ivToleranceMillimeters)
            If (IsNothing(footCrvInt) = True) OrElse (footCrvInt.Count <> 2) Then Return Nothing
            ' Inflating the box by 100 units puts the wall base below the outline and makes the
            ' wall's height the inflated diagonal, so it covers the outline's full height.
            curveBox.Inflate(100)
            point1 = New Point3d(footCrvInt(0).X, footCrvInt(0).Y, curveBox.Min.Z - (ivToleranceMillimeters * 10))
            point2 = New Point3d(footCrvInt(1).X, footCrvInt(1).Y, curveBox.Min.Z - (ivToleranceMillimeters * 10))
            cutLine = New Line(point1, point2)

            ' Lengthened by 100 tolerances each way so the wall runs past the outline. Example:
            ' tolerance 0.1 adds 10 units at each end.
            cutLine.Extend(ivToleranceMillimeters * 100, ivToleranceMillimeters * 100)
            Dim intersectLine As NurbsCurve = cutLine.ToNurbsCurve()
            extrusionDirection = New Vector3d(0, 0, curveBox.Diagonal.Length)

            extrusion = Surface.CreateExtrusion(intersectLine, extrusionDirection).ToBrep()

            If IsNothing(extrusion) = True Then Return Nothing

            splitFootCrv = Nothing
            ' The unflattened, reseamed copy is split by the wall as a Brep; the angle tolerance
            ' is converted to radians for Split.
            splitFootCrv = footCrv.Split(extrusion, ivToleranceMillimeters, RhinoMath.ToRadians(ivToleranceAngleDegrees))
            If IsNothing(splitFootCrv) = True OrElse
               splitFootCrv.Length <> 2 Then
                Return Nothing
            End If

            heelForefootCrvs.Clear()
            heelForefootCrvs.Add(splitFootCrv(0))
            heelForefootCrvs.Add(splitFootCrv(1))

            ' The opposite turn returns both pieces to the input's heading; their order is the
            ' order Split returned.
            If footDirection = eFootDirection.X Then
            ElseIf footDirection = eFootDirection.XReversed Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(-180), Vector3d.ZAxis, Point3d.Origin)
                heelForefootCrvs(0).Transform(transformationObject)
                heelForefootCrvs(1).Transform(transformationObject)
            ElseIf footDirection = eFootDirection.Y Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(90), Vector3d.ZAxis, Point3d.Origin)
                heelForefootCrvs(0).Transform(transformationObject)
                heelForefootCrvs(1).Transform(transformationObject)
            ElseIf footDirection = eFootDirection.YReversed Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(-90), Vector3d.ZAxis, Point3d.Origin)
                heelForefootCrvs(0).Transform(transformationObject)
                heelForefootCrvs(1).Transform(transformationObject)
            End If

            Return heelForefootCrvs

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function Foot(ByVal ivBottomCurve As Curve, ByVal ivToleranceMillimeters As Double) As eFootSide
        Dim point1 As Point3d
        Dim point2 As Point3d
        Dim leftDist As Double
        Dim rightDist As Double
        Dim footCrv As Curve
        Dim footDirection As eFootDirection
        Dim transformationObject As Transform

        ' Decides left or right from the plan view. With the outline turned toward +X and
        ' flattened, a cut at one sixth of its length from Min.X measures the gaps from each Y
        ' limit to the outline. A larger gap on the Min.Y side gives Left; otherwise the result is
        ' Right.
        Try
            'check input
            If IsNothing(ivBottomCurve) = True OrElse
               ivBottomCurve.IsValid = False Then
                Return eFootSide.Unset
            End If

            If ivToleranceMillimeters < (Double.Epsilon) Then
                Return eFootSide.Unset
            End If

            footCrv = ivBottomCurve.DuplicateCurve
            If footCrv.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
                If footCrv.Reverse() = False Then Return eFootSide.Unset
            End If

            footDirection = lib_BottomCurve.Direction(footCrv, ivToleranceMillimeters)
            If footDirection = eFootDirection.Unset Then Return eFootSide.Unset
            If footDirection = eFootDirection.X Then
            ElseIf footDirection = eFootDirection.XReversed Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(180), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformationObject)
            ElseIf footDirection = eFootDirection.Y Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(-90), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformationObject)
            ElseIf footDirection = eFootDirection.YReversed Then
                transformationObject = Transform.Rotation(RhinoMath.ToRadians(90), Vector3d.ZAxis, Point3d.Origin)
                footCrv.Transform(transformationObject)
            End If

            Dim footCrvNew As Curve
            footCrvNew = footCrv.DuplicateCurve

            transformationObject = Transform.PlanarProjection(Plane.WorldXY)
            footCrv.Transform(transformationObject)

            Dim curveBox As BoundingBox
            curveBox = footCrv.GetBoundingBox(True)
            Dim lineOptVar As Double
            lineOptVar = curveBox.Max.X - curveBox.Min.X
            Dim cutLine As Line
            ' The cut runs from Min.Y to Max.Y at one sixth of the X extent. Example: X from 0 to
            ' 270 puts it at X = 45.
            cutLine = New Line(New Point3d(curveBox.Min.X + (lineOptVar / 6), curveBox.Min.Y, 0), New Point3d(curveBox.Min.X + (lineOptVar / 6), curveBox.Max.Y, 0))

            Dim footCrvInt As List(Of Point3d)
            footCrvInt = GetIntersectPoints(Intersection.CurveCurve(cutLine.ToNurbsCurve(), footCrv, ivToleranceMillimeters, ivToleranceMillimeters), ivToleranceMillimeters)
            If footCrvInt.Count <> 2 Then Return eFootSide.Unset

            ' leftDist measures from the Min.Y end to the first crossing, and rightDist from the
            ' Max.Y end to the second. Example: Y from 0 to 100 with crossings at 30 and 90 gives
            ' 30 and 10, so Left. Equal gaps give Right.
            leftDist = cutLine.From.DistanceTo(footCrvInt(0))
            rightDist = cutLine.To.DistanceTo(footCrvInt(1))

            If leftDist > rightDist Then
                Return eFootSide.Left
            Else
                Return eFootSide.Right
            End If
        Catch ex As Exception
            Return eFootSide.Unset
        End Try
    End Function

    Public Shared Function Unroll(ByVal ivBottomCurve As Curve, ByVal ivSideView As Curve, ByVal ivRebuildVPoints As Integer, ByVal ivToleranceMillimeters As Double, ByVal ivToleranceAngleDegrees As Double) As Curve
        ' Flattens the bottom outline along a side-view profile. Both curves are turned into a
        ' shared frame, and the side view is trimmed to the outline's X range and extruded across
        ' it as a curved sheet. The outline is projected onto that sheet and morphed onto a flat
        ' sheet as long as the trimmed profile. The result then goes back to the side view's
        ' original plane, and Nothing marks failure.
        Try
            'check input
            If IsNothing(ivBottomCurve) = True OrElse
           ivBottomCurve.IsValid = False Then
                Return Nothing
            End If

            If IsNothing(ivSideView) = True OrElse
           ivSideView.IsValid = False Then
                Return Nothing
            End If

            If ivToleranceMillimeters < (Double.Epsilon) Then
                Return Nothing
            End If

            If ivToleranceAngleDegrees < (Double.Epsilon) Then
                Return Nothing
            End If

            ' Unlike the other curve methods here, the inputs are not copied. Reverse and the
            ' Transform calls below change the caller's curve objects, because ByVal only copies
            ' the reference. Later reassignments of ivBottomCurve and ivSideView only replace the
            ' local variables.
            If ivBottomCurve.ClosedCurveOrientation(Plane.WorldXY) <> CurveOrientation.CounterClockwise Then
                If ivBottomCurve.Reverse() = False Then Return Nothing
            End If

            Dim sideViewPlane As Plane
            ' The side view must be planar, and its plane sets the frame. writablePlane copies it
            ' and takes every later rigid transform, so PlaneToPlane(writablePlane, sideViewPlane)
            ' can undo them all at the end.
            If ivSideView.TryGetPlane(sideViewPlane, ivToleranceMillimeters) = False Then Return Nothing

            Dim writablePlane As Plane
            writablePlane = New Plane(sideViewPlane)

            Dim footDirection As eFootDirection
            Dim transform1 As Transform
            ' vectorX is the side view's X axis flattened onto world XY and then carried by the
            ' plane mapping. It becomes the direction turned onto world X.
            Dim vectorX As Vector3d = New Vector3d(sideViewPlane.XAxis)

            transform1 = Transform.PlanarProjection(Plane.WorldXY)
            vectorX.Transform(transform1)

            transform1 = Transform.PlaneToPlane(sideViewPlane, Plane.WorldXY)
            ivBottomCurve.Transform(transform1)
            ivSideView.Transform(transform1)
            writablePlane.Transform(transform1)
            vectorX.Transform(transform1)

            transform1 = Transform.Rotation(vectorX, Vector3d.XAxis, Point3d.Origin)
            ivBottomCurve.Transform(transform1)
            ivSideView.Transform(transform1)
            writablePlane.Transform(transform1)

            ' A quarter turn about world X stands the side view, which now lies in world XY,
            ' upright in world ZX. The projection then removes any remaining Y spread, so the
            ' profile sits at Y = 0.
            transform1 = Transform.Rotation(RhinoMath.ToRadians(90), Vector3d.XAxis, Point3d.Origin)
            ivBottomCurve.Transform(transform1)
            ivSideView.Transform(transform1)
            writablePlane.Transform(transform1)

            transform1 = Transform.PlanarProjection(Plane.WorldZX)
            ivSideView.Transform(transform1)

            'Under this line we have both curves in one plane, next is to make both curves identical in X dimension and place them on 0
            'After that we split ivSideview at both max x directions so we have two curves with one on y=0 and the other on y=max
            'The one on y=0 is extruded in Z direction while the othe is extruded in -Z direction and we intersect each extrusion with ivSideview
            'We replace ivSideview by either on of the result curves. After that we rebuild the extruded ivSideview so the resulting curve has enough controlpoints for the intersection with ivBottomcurve
            'The intersection curve is then rebuild to the given amount of controlpoints
            'This changes the curve itself, but most of all the size of the curve along the fontal (y) axis depends on the bounding box diagonal and might no longer be a flat line
            'So we rebuild that too.
            'In the next step we morph ivBottomcurve between the original extrusion and the new (sideview based extrusion)
            'The morphed curve then is either rotated and moved back to the original plane (that was saved with writablePlane earlier) or rotated to world xy and moved to 0,0,0
            footDirection = lib_BottomCurve.Direction(ivBottomCurve, ivToleranceMillimeters)
            If footDirection = eFootDirection.Unset Then Return Nothing
            ' Transform.Rotation(angle, center) turns about world Z. The outline is turned so its
            ' wider end points toward +X, and both curves and writablePlane take the same turn.
            If footDirection = eFootDirection.X Then
                transform1 = Transform.Rotation(0, Point3d.Origin)
            ElseIf footDirection = eFootDirection.XReversed Then
                transform1 = Transform.Rotation(RhinoMath.ToRadians(180), Point3d.Origin)
            ElseIf footDirection = eFootDirection.Y Then
                transform1 = Transform.Rotation(RhinoMath.ToRadians(-90), Point3d.Origin)
            ElseIf footDirection = eFootDirection.YReversed Then
                transform1 = Transform.Rotation(RhinoMath.ToRadians(90), Point3d.Origin)
            End If

            ivBottomCurve.Transform(transform1)
            ivSideView.Transform(transform1)
            writablePlane.Transform(transform1)

            Dim boundingBoxBottomCurve As BoundingBox
            Dim boundingBoxSideView As BoundingBox
            boundingBoxBottomCurve = ivBottomCurve.GetBoundingBox(True)
            boundingBoxSideView = ivSideView.GetBoundingBox(True)

            ' The side view must cover the outline's whole X range, or the two cuts below could
            ' not trim it. It is then shifted along Y by the outline's Min.Y.
            If (boundingBoxSideView.Min.X > boundingBoxBottomCurve.Min.X) Or (boundingBoxBottomCurve.Max.X > boundingBoxSideView.Max.X) Then
                Return Nothing
            Else
                transform1 = Transform.Translation(0, boundingBoxBottomCurve.Min.Y, 0)
                ivSideView.Transform(transform1)
                boundingBoxSideView = ivSideView.GetBoundingBox(True)
            End If

            'three extrusions are made to divide ivSideview
            If ivSideView.PointAtStart.X > ivSideView.PointAtEnd.X Then
                'the sideview curve has to have the same direction than the foot
                ivSideView.Reverse()
            End If

            ' First cut: a vertical sheet at the outline's Min.X, 2 tolerances wider than the
            ' outline on each side in Y. It starts 2 tolerances below the side view and is 4
            ' tolerances taller. With the side view running toward +X, piece 1 of the split is the
            ' part past Min.X.
            Dim point1 As Point3d = New Point3d(boundingBoxBottomCurve.Min.X, boundingBoxBottomCurve.Min.Y - ivToleranceMillimeters * 2, boundingBoxSideView.Min.Z - ivToleranceMillimeters * 2)

            Dim point2 As Point3d = New Point3d(point1.X, boundingBoxBottomCurve.Max.Y + ivToleranceMillimeters * 2, point1.Z)
            Dim cutLine As Line = New Line(point1, point2)
            Dim extrusionDirection As New Vector3d(0, 0, boundingBoxSideView.Max.Z - boundingBoxSideView.Min.Z + ivToleranceMillimeters * 4)
            Dim extrusion As Surface = Surface.CreateExtrusion(cutLine.ToNurbsCurve(), extrusionDirection)
            Dim splitSideviewCrvs() As Curve = ivSideView.Split(extrusion, ivToleranceMillimeters, RhinoMath.ToRadians(ivToleranceAngleDegrees))
            If (IsNothing(splitSideviewCrvs) = True) OrElse (splitSideviewCrvs.Length <> 2) Then Return Nothing

            ivSideView = splitSideviewCrvs(1).DuplicateCurve

            ' The second cut at Max.X keeps piece 0, the part before it, so the profile now spans
            ' the outline's X range. Example: a side view from X 0 to 320 and an outline from X 10
            ' to 300 leave the profile from 10 to 300.
            point1 = New Point3d(boundingBoxBottomCurve.Max.X, boundingBoxBottomCurve.Min.Y - ivToleranceMillimeters * 2, boundingBoxSideView.Min.Z - ivToleranceMillimeters * 2)
            point2 = New Point3d(point1.X, boundingBoxBottomCurve.Max.Y + ivToleranceMillimeters * 2, point1.Z)
            cutLine = New Line(point1, point2)
            extrusionDirection = New Vector3d(0, 0, boundingBoxSideView.Max.Z - boundingBoxSideView.Min.Z + ivToleranceMillimeters * 4)
            extrusion = Surface.CreateExtrusion(cutLine.ToNurbsCurve(), extrusionDirection)
            splitSideviewCrvs = ivSideView.Split(extrusion, ivToleranceMillimeters, RhinoMath.ToRadians(ivToleranceAngleDegrees))
            If (IsNothing(splitSideviewCrvs) = True) OrElse (splitSideviewCrvs.Length <> 2) Then Return Nothing
            ivSideView = splitSideviewCrvs(0).DuplicateCurve

            'rebuild mainly to have enough controlpoints
            Dim rebuildSideview As NurbsCurve = ivSideView.Rebuild(ivRebuildVPoints, 3, True)
            extrusionDirection = New Vector3d(0, boundingBoxBottomCurve.Max.Y - boundingBoxBottomCurve.Min.Y, 0)
            extrusion = Surface.CreateExtrusion(rebuildSideview, extrusionDirection)
            'rebuild the extrusion to have enough controlpoints and pretty directions
            extrusion = extrusion.Rebuild(3, 3, 5, ivRebuildVPoints)
            'project the curve to the bottomsurface
            'for this we have to place the extrusion always at the correct position
            splitSideviewCrvs = Curve.ProjectToBrep(ivBottomCurve, extrusion.ToBrep(), Vector3d.ZAxis, ivToleranceMillimeters)
            If (IsNothing(splitSideviewCrvs) = True) OrElse (splitSideviewCrvs.Length <> 1) Then Return Nothing
            ivBottomCurve = splitSideviewCrvs(0).DuplicateCurve

            'make the final extrusion where the projection would bend the contours
            'only if the orientation of bottom and side match to have the correct direction
            point1 = New Point3d(boundingBoxBottomCurve.Min.X, boundingBoxBottomCurve.Min.Y, 0)
            point2 = New Point3d(boundingBoxBottomCurve.Min.X + ivSideView.GetLength(), boundingBoxBottomCurve.Min.Y, 0)
            cutLine = New Line(point1, point2)
            Dim lineAlter As Surface = Surface.CreateExtrusion(cutLine.ToNurbsCurve().Rebuild(ivRebuildVPoints, 3, True), extrusionDirection)
            lineAlter = lineAlter.Rebuild(3, 3, 5, ivRebuildVPoints)

            'morph the crv only along z, so curvature in z direction is moved
            'first morph on original shape
            Dim morphdefinition As Global.Rhino.Geometry.Morphs.SporphSpaceMorph = New Global.Rhino.Geometry.Morphs.SporphSpaceMorph(extrusion, lineAlter)
            morphdefinition.PreserveStructure = False
            Dim morphedGeometry As GeometryBase
            morphedGeometry = ivBottomCurve.Duplicate
            morphdefinition.Morph(morphedGeometry)
            morphdefinition.Dispose()
            Dim newCrv As Curve
            ' TryCast gives Nothing if the morph result is not a Curve. The next Transform call
            ' then throws, and the Catch returns Nothing.
            newCrv = TryCast(morphedGeometry, Curve)

            'Back to original plane
            transform1 = Transform.PlaneToPlane(writablePlane, sideViewPlane)
            newCrv.Transform(transform1)
            extrusion.Transform(transform1)
            ivSideView.Transform(transform1)
            ' Shift along world Z so the result's start height equals the trimmed profile's start
            ' height.
            transform1 = Transform.Translation(0, 0, ivSideView.PointAtStart.Z - newCrv.PointAtStart.Z)
            newCrv.Transform(transform1)

            Return newCrv
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "private methods"
    Private Shared Function GetIntersectPoints(ByVal ivCrvInt As CurveIntersections, ByVal ivToleranceMillimeters As Double) As List(Of Point3d)
        ' Turns Rhino intersection events into a point list. Only point events are kept, taking
        ' PointA, the point on the first argument of the intersection call, and overlap events are
        ' dropped. Points closer than the tolerance are then merged, keeping the earlier one, so a
        ' crossing reported twice counts once. A Nothing input gives Nothing.
        Try
            Dim lstIntPts As List(Of Point3d) = New List(Of Point3d)
            If IsNothing(ivCrvInt) = True Then Return Nothing
            For i As Integer = 0 To ivCrvInt.Count - 1
                If ivCrvInt(i).IsPoint Then
                    lstIntPts.Add(ivCrvInt(i).PointA)
                End If
            Next
            'delete duplicate entries
Restart:
            ' After each removal the scan restarts from the top, because the indices have shifted.
            ' Example: points at X = 0, 0.05 and 10 with tolerance 0.1 lose the 0.05 point,
            ' leaving two.
            For iLoopOuter As Integer = 0 To lstIntPts.Count - 1
                For iLoopInner As Integer = iLoopOuter + 1 To lstIntPts.Count - 1
                    If lstIntPts(iLoopOuter).DistanceTo(lstIntPts(iLoopInner)) < ivToleranceMillimeters Then
                        lstIntPts.RemoveAt(iLoopInner)
                        GoTo Restart
                    End If
                Next
            Next

            Return lstIntPts
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

End Class
