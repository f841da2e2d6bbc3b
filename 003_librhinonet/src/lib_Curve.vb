Imports Newtonsoft
Imports Rhino
Imports Rhino.Geometry

''' <summary>
'''  A class of curve ( Rhino.Geometry.Curve ) helper functions.
''' </summary>
Public NotInheritable Class lib_Curve

#Region "Retrieve & Evaluate Plane"
    ''' <summary>
    ''' Returns Plane.Unset on a Nothing or invalid curve, a tolerance that is zero or negative, any
    ''' exception, and a straight curve. Only a curve that is both polyline and linear skips
    ''' fitting, so a bent polyline still gets a plane.
    ''' </summary>
    Public Shared Function Plane(ivCrv As Global.Rhino.Geometry.Curve, ivToleranceMillimeters As Double) As Global.Rhino.Geometry.Plane
        Try
            If ivCrv Is Nothing Then Throw New Exception() With {.Source = "ivCrv"}
            If Not ivCrv.IsValid Then Throw New Exception() With {.Source = "ivCrv"}
            If ivToleranceMillimeters < Double.Epsilon Then Throw New Exception() With {.Source = "ivToleranceMillimeters"}

            Dim plOnH As Global.Rhino.Geometry.Plane = Global.Rhino.Geometry.Plane.Unset
            Dim crvPts() As Global.Rhino.Geometry.Point3d = Nothing

            'if polyline, don't process for curve plane, it's a corner plane
            If Not ivCrv.IsPolyline() OrElse Not ivCrv.IsLinear() Then

                ' When the curve is not planar within the tolerance, a plane is built through
                ' three of its points instead. Collinear or coincident points give an invalid
                ' plane, and the function then returns Unset.
                If Not ivCrv.TryGetPlane(plOnH, ivToleranceMillimeters) Then
                    If ivCrv.IsClosed Then
                        ' Three points equally spaced along the closed curve, the first at its
                        ' start. If division fails, crvPts stays Nothing, the indexing throws, and
                        ' Unset is returned.
                        ivCrv.DivideByCount(3, True, crvPts)
                        plOnH = New Global.Rhino.Geometry.Plane(crvPts(0), crvPts(1), crvPts(2))
                    Else
                        ' Midpoint by arc length, not by parameter.
                        Dim ptMid As Global.Rhino.Geometry.Point3d = ivCrv.PointAtNormalizedLength(0.5)
                        plOnH = New Global.Rhino.Geometry.Plane(ivCrv.PointAtStart, ivCrv.PointAtEnd, ptMid)
                    End If
                Else
                    'plOnH is properly assigned
                End If

                If plOnH.IsValid Then Return plOnH

            End If

        Catch ex As Exception
            Return Global.Rhino.Geometry.Plane.Unset
        End Try
        Return Global.Rhino.Geometry.Plane.Unset
    End Function

    ''' <summary>
    '''  Intersects a line through the point along the given axis with the curve.
    '''  Returns the closest hit, or all hits; an empty list if there are no hits.
    '''  Omit optional arguments for a world X, Y or Z line direction.
    ''' </summary>
    ''' <param name="ivCrv">Curve to intersect.</param>
    ''' <param name="ivPoint">Marker Point for the line from which to extend.</param>
    ''' <param name="ivAxis">Axis for direction of extend.</param>
    ''' <param name="ivGetClosest">True to get the hit closest to the point, otherwise get all hits.</param>
    ''' <param name="optProjectionPlane">Projection plane for the curve.</param>
    ''' <param name="optToleranceMillimeters">Intersection tolerance.</param>
    Public Shared Function ExtendToIntersect(ivCrv As Global.Rhino.Geometry.Curve, ivPoint As Global.Rhino.Geometry.Point3d, ivAxis As eAxisDirection, ivGetClosest As Boolean,
                                             Optional ByVal optProjectionPlane As Global.Rhino.Geometry.Plane = Nothing, Optional ByVal optToleranceMillimeters As Double = 0.01) As List(Of Global.Rhino.Geometry.Point3d)
        ' Returns Nothing on invalid input or any exception, including when no document is active,
        ' since the overlap tolerance is read from RhinoDoc.ActiveDoc. An empty list means the
        ' line missed the curve.
        Try
            If ivCrv Is Nothing Then Throw New Exception() With {.Source = "ivLine"}
            If Not ivCrv.IsValid Then Throw New Exception() With {.Source = "ivLine"}
            If Not ivPoint.IsValid Then Throw New Exception() With {.Source = "ivPoint"}
            If ivAxis = eAxisDirection.Unset Then Throw New Exception() With {.Source = "ivAxis"}

            Dim markerPoint As Global.Rhino.Geometry.Point3d
            Dim hits As New List(Of Global.Rhino.Geometry.Point3d)
            Dim bb As BoundingBox
            Dim line As New Line()
            ' The projection is applied to this duplicate only, so the caller's curve keeps its
            ' shape.
            Dim crv As Global.Rhino.Geometry.Curve = ivCrv.DuplicateCurve()

            ' The line runs from 10 units before the box minimum to 10 units past its maximum
            ' along the axis, through ivPoint's other two coordinates. It crosses the whole curve
            ' wherever ivPoint sits along that axis. Example: a box spanning X from 2 to 8 gives a
            ' line from X = -8 to X = 18.
            bb = ivCrv.GetBoundingBox(True)

            If ivAxis = eAxisDirection.X Then
                Dim minX As New Point3d(bb.Min.X - 10.0, ivPoint.Y, ivPoint.Z)
                Dim maxX As New Point3d(bb.Max.X + 10.0, ivPoint.Y, ivPoint.Z)
                line = New Line(minX, maxX)

            ElseIf ivAxis = eAxisDirection.Y Then
                Dim minY As New Point3d(ivPoint.X, bb.Min.Y - 10.0, ivPoint.Z)
                Dim maxY As New Point3d(ivPoint.X, bb.Max.Y + 10.0, ivPoint.Z)
                line = New Line(minY, maxY)

            Else
                ' Any axis other than X or Y is treated as Z.
                Dim minZ As New Point3d(ivPoint.X, ivPoint.Y, bb.Min.Z - 10.0)
                Dim maxZ As New Point3d(ivPoint.X, ivPoint.Y, bb.Max.Z + 10.0)
                line = New Line(minZ, maxZ)

            End If

            ' The optional plane defaults to Nothing, the default Plane value. Only a plane not
            ' equal to it triggers projection, and the bounding box above stays that of the
            ' unprojected curve.
            If optProjectionPlane <> Nothing Then
                Dim xForm As Transform
                xForm = Transform.PlanarProjection(optProjectionPlane)
                crv.Transform(xForm)
                line.Transform(xForm)
            End If

            Dim crvX As Global.Rhino.Geometry.Intersect.CurveIntersections
            crvX = Global.Rhino.Geometry.Intersect.Intersection.CurveCurve(line.ToNurbsCurve(), crv, optToleranceMillimeters, Global.Rhino.RhinoDoc.ActiveDoc.ModelAbsoluteTolerance)

            hits = New List(Of Geometry.Point3d)
            For i = 0 To crvX.Count - 1
                ' PointA lies on the line, the first curve passed to CurveCurve.
                hits.Add(crvX.Item(i).PointA)
            Next

            If hits.Count = 0 Then Return hits
            If Not ivGetClosest Then Return hits

            Dim minDistance As Double = Double.MaxValue
            Dim minIndex As Integer = 0

            ' Ties keep the first hit in intersection order.
            For i = 0 To hits.Count - 1
                Dim d As Double = ivPoint.DistanceTo(hits.Item(i))
                If d < minDistance Then
                    minDistance = d
                    minIndex = i
                End If
            Next

            markerPoint = New Point3d(hits.Item(minIndex))
            hits.Clear()

            hits.Add(markerPoint)

            Return hits

        Catch ex As Exception

        End Try

        Return Nothing
    End Function

#End Region

#Region "Transformations"

    ''' <summary>
    '''  Returns a rebuilt curve of the degree and control point count
    '''  to match the tolerance needed for the curve.
    ''' </summary>
    Public Shared Function RebuildWithTolerance(ivCrv As Global.Rhino.Geometry.Curve, ivToleranceMillimeters As Double, ivDegree As Integer) As Global.Rhino.Geometry.Curve
        ' Short segments are removed from ivCrv itself before any measuring, so the caller's curve
        ' changes. The bounds and every deviation below are taken against that changed curve.
        Try
            If ivCrv Is Nothing Then Throw New Exception() With {.Source = "ivCrv"}
            If Not ivCrv.IsValid Then Throw New Exception() With {.Source = "ivCrv"}
            If ivToleranceMillimeters < Double.Epsilon Then Throw New Exception() With {.Source = "ivTolerance"}
            If ivDegree < 0 Then Throw New Exception() With {.Source = "ivDegree"}

            'remove tiny segments
            ivCrv.RemoveShortSegments(ivToleranceMillimeters)

            Dim minPoints As Integer = ivDegree + 1
            Dim maxPoints As Integer = ivCrv.ToNurbsCurve.Points.Count

            ' If no rebuild passes the tolerance, this unrebuilt duplicate is what comes back.
            Dim returnCurve As Global.Rhino.Geometry.Curve = ivCrv.DuplicateCurve() 'Set to go, already the bestCurve
            Dim tryPoints As Integer = maxPoints
            Dim tryDeviation As Double = Double.MaxValue
            Dim bestDeviation As Double = Double.MaxValue

            For attempt As Integer = 0 To 14

                'rebuild with the current number of points to try
                Dim rebuildCrv As Global.Rhino.Geometry.Curve = ivCrv.Rebuild(tryPoints, ivDegree, ivCrv.IsClosed)

                'compare rebuildCrv and ivCrv
                If rebuildCrv IsNot Nothing Then
                    Dim maxDistance As Double = 0

                    Dim maxParamA As Double = 0
                    Dim maxParamB As Double = 0
                    Dim minDistance As Double = 0
                    Dim minParamA As Double = 0
                    Dim minParamB As Double = 0

                    ' When the library cannot measure the distance between the curves, a sampled
                    ' deviation from ivCrv to the rebuild is used instead.
                    If Global.Rhino.Geometry.Curve.GetDistancesBetweenCurves(ivCrv, rebuildCrv, ivToleranceMillimeters, maxDistance, maxParamA, maxParamB, minDistance, minParamA, minParamB) Then
                        tryDeviation = maxDistance
                    Else
                        tryDeviation = CalculateMaxDeviation(ivCrv, rebuildCrv)
                    End If

                    ' A passing rebuild becomes the result and lowers the upper bound. A failing
                    ' one raises the lower bound. A Nothing rebuild moves neither bound.
                    If tryDeviation <= ivToleranceMillimeters Then
                        returnCurve = rebuildCrv
                        bestDeviation = tryDeviation
                        maxPoints = tryPoints
                    Else
                        'accuracy failed
                        minPoints = tryPoints
                    End If

                Else
                    'rebuild failed to make a curve, consider increasing degree

                End If

                ' Binary search over the control point count, between degree + 1 and the input's
                ' count. Convert.ToInt32 rounds halves to even: (4 + 9) / 2 = 6.5 gives 6, and (4
                ' + 11) / 2 = 7.5 gives 8. The search ends once the next count is within one of
                ' the count just tried, or after 15 attempts.
                Dim testNumberOfPoints As Integer = Convert.ToInt32((minPoints + maxPoints) / 2)
                'midPoints to test between the lower and upper point counts
                If Math.Abs(testNumberOfPoints - tryPoints) <= 1 Then
                    Exit For
                Else
                    tryPoints = testNumberOfPoints
                End If
            Next

            'return best fit curve
            If bestDeviation > ivToleranceMillimeters Then

                ' Only when no rebuild passed the tolerance does a non-Nothing Simplify result
                ' replace the unrebuilt duplicate.
                Dim simplifyCrv As Global.Rhino.Geometry.Curve = ivCrv.Simplify(CurveSimplifyOptions.All, ivToleranceMillimeters, 0.1)
                If simplifyCrv IsNot Nothing Then
                    'This time rebuilding is better after simplify.
                    returnCurve = simplifyCrv

                Else
                    'No decision made to change rebuildCurve from simplify
                End If

            End If

            Return returnCurve

        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    '''  Finds the polyline corner that is most distant from all of the curves.
    ''' </summary>
    ''' <param name="ivCrvs">Curves to measure against.</param>
    ''' <param name="ivPolyline">Polyline whose corners are checked.</param>
    ''' <returns>A Corner index of the polyline point that is farthest away from any of the curves</returns>
    ''' <remarks>
    '''  The distance of a corner is its distance to the nearest of the curves.
    ''' </remarks>
    Public Shared Function FarthestCorner(ivCrvs As List(Of Global.Rhino.Geometry.Curve), ivPolyline As Global.Rhino.Geometry.Polyline, ByRef iovDistance As Double) As Integer
        ' Max-min search: each corner scores its distance to the nearest curve, and the highest
        ' score wins, ties keeping the earlier corner. Returns -1 for Nothing or empty input. A
        ' failed ClosestPoint ends the search and returns the best corner found before it, or -1,
        ' with iovDistance holding that corner's score.
        Dim farthestIndex As Integer = -1
        ' Starting at Double.MinValue makes the first corner always win the first comparison.
        iovDistance = Double.MinValue
        Try
            If ivCrvs Is Nothing OrElse ivCrvs.Count = 0 Then Throw New Exception() With {.Source = "ivCrvs"}
            If ivPolyline Is Nothing OrElse ivPolyline.Count = 0 Then Throw New Exception() With {.Source = "ivPolyline"}

            For i = 0 To ivPolyline.Count - 1

                Dim minDistance As Double = Double.MaxValue
                For j As Integer = 0 To ivCrvs.Count - 1
                    Dim closestCT As Double = 0
                    If ivCrvs(j).ClosestPoint(ivPolyline(i), closestCT) Then
                        Dim pt As Global.Rhino.Geometry.Point3d = ivCrvs(j).PointAt(closestCT)
                        Dim lineDistance As Double = pt.DistanceTo(ivPolyline(i))
                        If minDistance > lineDistance Then
                            minDistance = lineDistance
                        End If
                    Else
                        Throw New Exception()
                    End If
                Next

                'closest point on the polyline to any of the curves
                'compare that point's distance to the previous shortest point
                If minDistance > iovDistance Then
                    iovDistance = minDistance
                    farthestIndex = i
                Else
                    'That point is nearer then any other point found so far
                End If
            Next

        Catch ex As Exception

        End Try
        Return farthestIndex
    End Function

    ''' <summary>
    '''  Perfiorms an O(N^2) comparisson to find the farthest points
    '''  on this list of points. Then returns the indices of these two points.
    ''' </summary>
    Public Shared Function FarthestPoints(ivPoints As List(Of Global.Rhino.Geometry.Point3d), ByRef iovIndexA As Integer, ByRef iovIndexB As Integer) As Boolean
        ' Returns False with both indices -1 for Nothing, fewer than two points, or every pair
        ' coincident. Exactly two points return 0 and 1 without measuring, even if they coincide.
        Try
            If ivPoints Is Nothing OrElse ivPoints.Count <= 1 Then Throw New Exception() With {.Source = "ivPoints"}

            If ivPoints.Count = 2 Then
                'The first and only option
                iovIndexA = 0
                iovIndexB = 1
                Return True
            Else

                'Compare each point with every other point
                Dim maxDistance As Double = Double.MinValue
                ' Each unordered pair is measured once, with k always after i, so 5 points give 10
                ' pairs. Ties keep the first pair found.
                For i As Integer = 0 To ivPoints.Count - 1
                    Dim j As Integer = i + 1
                    For k As Integer = j To ivPoints.Count - 1
                        Dim d As Double = ivPoints(i).DistanceTo(ivPoints(k))
                        If d > maxDistance Then
                            maxDistance = d
                            iovIndexA = i
                            iovIndexB = k
                        End If
                    Next
                Next

                If maxDistance < Double.Epsilon Then
                    'The Points are coincide
                    Throw New Exception()
                End If

                Return True
            End If
        Catch ex As Exception

        End Try
        iovIndexA = -1
        iovIndexB = -1

        Return False
    End Function

    ''' <summary>
    '''  Given a point farthest away from a given curve, on any plane.
    ''' </summary>
    Public Shared Function FarthestPoint(ivPoint As Global.Rhino.Geometry.Point3d, ivCurve As Global.Rhino.Geometry.Curve, ivToleranceMillimeters As Double) As Global.Rhino.Geometry.Point3d

        ' Returns Point3d.Unset on an invalid point, a Nothing curve or any failure. A returned
        ' point always lies on ivCurve.
        Try
            If Not ivPoint.IsValid Then Throw New Exception() With {.Source = "ivPoint"}
            If ivCurve Is Nothing Then Throw New Exception() With {.Source = "ivCurve"}

            '---- First try: Get the max distance as a circle on the largest plane
            Dim crvPlane As Global.Rhino.Geometry.Plane = Global.Rhino.Geometry.Plane.Unset
            If Not ivCurve.TryGetPlane(crvPlane, ivToleranceMillimeters) Then
                'No decision made on crvPlane, reassigning just to get past an else statement
                crvPlane = Global.Rhino.Geometry.Plane.Unset
            Else
                'crvPlane is already assigned
            End If

            ' Point on the curve's plane: a circle around ivPoint whose radius is the diagonal of
            ' a box holding both the point and the curve lies outside the whole curve. The curve
            ' point closest to that circle is therefore the curve point farthest from ivPoint.
            If crvPlane.IsValid AndAlso Math.Abs(crvPlane.DistanceTo(ivPoint)) <= ivToleranceMillimeters Then
                Dim bB As Global.Rhino.Geometry.BoundingBox = ivCurve.GetBoundingBox(True)
                If Not bB.IsValid Then Throw New Exception() With {.Source = "BoundingBox"}
                ' Each pass grows the box by its own diagonal on every side, so the loop ends for
                ' any finite point.
                While Not bB.Contains(ivPoint)
                    bB.Inflate(bB.Diagonal.Length)
                End While
                Dim fullDistance As New Circle(crvPlane, ivPoint, bB.Diagonal.Length)
                Dim circlePoint As Global.Rhino.Geometry.Point3d, extremePoint As Global.Rhino.Geometry.Point3d
                ' The first out value lies on ivCurve, the second on the circle.
                If ivCurve.ClosestPoints(fullDistance.ToNurbsCurve, extremePoint, circlePoint) Then
                    Return extremePoint
                Else
                    Throw New Exception()
                End If
            End If

            '---- Otherwise the point is off the curve's plane
            '---- Still try to work with it by checking a huge radius
            Dim crvBox As Global.Rhino.Geometry.BoundingBox = ivCurve.GetBoundingBox(True)
            If Not crvBox.IsValid Then Return Global.Rhino.Geometry.Point3d.Unset
            While Not crvBox.Contains(ivPoint)
                crvBox.Inflate(crvBox.Diagonal.Length)
            End While

            ' Point off the plane: a sphere of twice the diagonal encloses the whole curve, so the
            ' curve point nearest its surface is the one farthest from ivPoint in space.
            Dim maxDistance As Double = crvBox.Diagonal.Length * 2
            Dim sphereLimited As New Global.Rhino.Geometry.Sphere(ivPoint, maxDistance)
            Dim sphereList As New List(Of Geometry.GeometryBase)
            sphereList.Add(sphereLimited.ToBrep)

            Dim sphereCrv As Global.Rhino.Geometry.Point3d, sphereInput As Global.Rhino.Geometry.Point3d, result As Integer
            If ivCurve.ClosestPoints(sphereList, sphereCrv, sphereInput, result) Then
                Return sphereCrv
            End If
        Catch ex As Exception

        End Try

        Return Global.Rhino.Geometry.Point3d.Unset
    End Function

    ''' <summary>
    '''  Returns a circle best fit through an out of order
    '''  list of points that was sorted to that circle for the most
    '''  balanced sequence of points.  This allows
    '''  for a flat plane to be built between the two.
    ''' </summary>
    ''' <remarks>
    '''  This works well when converging several chains of three points to one chain of 4.
    '''  Finds the start from the farthest point of the chain.
    ''' </remarks>
    Public Shared Function SortCircle(ivPts As List(Of Point3d)) As Circle
        ' Returns Circle.Unset for Nothing or fewer than three points, a failed fit, or any failed
        ' step. The circle's direction comes from the fit and is not controlled here.
        Try
            If ivPts Is Nothing OrElse ivPts.Count < 3 Then Throw New Exception() With {.Source = "ivPts"}

            '1, Find a best fit Input Circle for the given Set of Points
            Dim bestFitCircle As Circle
            Geometry.Circle.TryFitCircleToPoints(ivPts, bestFitCircle)
            If Not bestFitCircle.IsValid Then Throw New Exception()

            '2, Find the Most Distant Point on the Set from the input Circle
            '   This is done by breaking the input set of points into a Polyline.
            '   Then checks a list of all polyline points (their closest points on NurbsCurves) against a Polyline inscribing this Input Circle
            Dim pLine As New Geometry.Polyline(ivPts)
            ' The points are joined in the given order, so the distance test is against this path,
            ' not the bare points.
            Dim ptTest As New List(Of Global.Rhino.Geometry.Curve)
            ptTest.Add(pLine.ToNurbsCurve)

            'This step can use more polyline segments
            'since it's positions will still be on the input circle.
            Dim pLine2 As Geometry.Polyline = Polyline.CreateCircumscribedPolygon(bestFitCircle, 100)

            '2.5, Find the corner of the circle polygon farthest from the input points
            Dim d As Double
            ' FarthestCorner returns -1 on failure, which makes the indexing below throw, and the
            ' method returns Unset.
            Dim farthestIndex As Integer = FarthestCorner(ptTest, pLine2, d)

            '3, Find the Closest (t) Parameter of the Farthest Point Onto of Circle
            Dim c2 As Geometry.NurbsCurve = bestFitCircle.ToNurbsCurve
            Dim tDouble As Double
            If Not c2.ClosestPoint(pLine2(farthestIndex), tDouble) Then Throw New Exception()

            '4, Now set Circle as NurbsCurve, and move starting 'tDouble'
            If Not c2.ChangeClosedCurveSeam(tDouble) Then Throw New Exception()

            '5, Bring curve as circle back, with new start, continue
            c2.TryGetCircle(bestFitCircle)
            If Not bestFitCircle.IsValid Then Throw New Exception()

            'This is the Best Fit Circle With the Most Distant Point 
            'as a Starting Point. The curve direction is random
            Return bestFitCircle

        Catch ex As Exception

        End Try

        Return Global.Rhino.Geometry.Circle.Unset
    End Function

    ''' <summary>
    '''  Find a best fit Input Circle for the given Set of Points.
    ''' </summary>
    Public Shared Function SortCircle(ivPlines As List(Of Geometry.Polyline)) As Circle
        ' All vertices are pooled in list order, and a closed polyline adds its start point twice.
        ' An empty list ends in Unset, since fewer than three points remain.
        Try
            If ivPlines Is Nothing Then Throw New Exception()

            Dim combinePoints As New List(Of [Geometry].Point3d)
            For i As Integer = 0 To ivPlines.Count - 1
                combinePoints.AddRange(ivPlines(i))
            Next

            Return SortCircle(combinePoints)

        Catch ex As Exception

        End Try

        Return Global.Rhino.Geometry.Circle.Unset
    End Function

    ''' <summary>
    '''  Sorts a set of curves to accend around the circle from its start.
    '''  Curves are reversed to match the direction of the circle.
    ''' </summary>
    Public Shared Function PolarSort(ivCircle As Circle, ivCrvsToSort As List(Of Global.Rhino.Geometry.Curve)) As List(Of Global.Rhino.Geometry.Curve)
        ' Curves running against the circle are reversed in place, so the caller's curves change
        ' even when the method later returns Nothing. Returns Nothing on invalid input or any
        ' failure.
        Try
            If Not ivCircle.IsValid Then Throw New Exception() With {.Source = "ivCircle"}
            If ivCrvsToSort Is Nothing Then Throw New Exception() With {.Source = "ivCrvsToSort"}

            Dim circleCrvTParam As Double, startCrvTParam As Double
            Dim nurbsCircle As Global.Rhino.Geometry.NurbsCurve = ivCircle.ToNurbsCurve

            ' This is the parameter of the circle's own start point.
            If Not nurbsCircle.ClosestPoint(nurbsCircle.PointAtStart, startCrvTParam) Then Throw New Exception()

            Dim sorters As New List(Of ObjectSorter)
            For i As Integer = 0 To ivCrvsToSort.Count - 1

                'If the imput ivCrvsToSort item has a different direction from nurbsCircle
                'then turn the ivCrvsToSort object backwards
                If Not Global.Rhino.Geometry.Curve.DoDirectionsMatch(nurbsCircle, ivCrvsToSort(i)) Then
                    If Not ivCrvsToSort(i).Reverse() Then
                        'Could not reverse ivCrvsToSort. Return Nothing
                        Throw New Exception()
                    End If
                End If

                'Get the parameters on the input circle closest to the ivCrvsToSort start and end
                If Not nurbsCircle.ClosestPoint(ivCrvsToSort(i).PointAtStart, circleCrvTParam) Then Throw New Exception()

                'Get the distance from the circle's start parameter to the ivCrvsToSort start parameter
                Dim dx As Global.Rhino.Geometry.Interval
                Dim distance As Double

                ' The key is the signed arc length from the circle's start to the point. The start
                ' parameter may come back as either end of the closed domain, but either way keys
                ' rise in the circle's direction. On a circle of length 10, a point a quarter
                ' round scores 2.5 from the domain start or -7.5 from the domain end.
                If startCrvTParam > circleCrvTParam Then
                    dx = New Global.Rhino.Geometry.Interval(circleCrvTParam, startCrvTParam)
                    distance = -nurbsCircle.GetLength(dx)
                Else
                    dx = New Global.Rhino.Geometry.Interval(startCrvTParam, circleCrvTParam)
                    distance = nurbsCircle.GetLength(dx)
                End If

                'Store the distance value with the object
                Dim sorted As New ObjectSorter
                sorted.Object = ivCrvsToSort(i)
                sorted.SortValue = distance
                sorters.Add(sorted)
            Next

            'Sort the List
            sorters.Sort(Function(x, y) x.SortValue.CompareTo(y.SortValue))

            'This list is sorted by the curvature and startParameter of the closest point on ivNurbsCircle to curve.PointAtStart.  
            Dim returnCurve As New List(Of Global.Rhino.Geometry.Curve)
            ' List.Sort is not stable, so items with equal keys may come out in any order.
            For i As Integer = 0 To sorters.Count - 1
                Dim value As Global.Rhino.Geometry.Curve = CType(sorters(i).Object, Global.Rhino.Geometry.Curve)
                returnCurve.Add(value)
            Next

            Return returnCurve

        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    '''  Sorts a set of polylines to their closest start position
    '''  to the circle as point each.
    ''' </summary>
    Public Shared Function PolarSort(ivCircle As Circle, ivPLinesToSort As List(Of Global.Rhino.Geometry.Polyline)) As List(Of Global.Rhino.Geometry.Polyline)
        ' The polylines become new curves, so the reversal in the curve overload leaves the input
        ' untouched; the returned polylines follow the circle's direction. A curve that cannot be
        ' read back as a polyline is dropped, so the result may be shorter than the input.
        Try
            If Not ivCircle.IsValid Then Throw New Exception() With {.Source = "ivCircle"}
            If ivPLinesToSort Is Nothing Then Throw New Exception() With {.Source = "ivPLinesToSort"}

            Dim crvsToSort As New List(Of Global.Rhino.Geometry.Curve)
            For i = 0 To ivPLinesToSort.Count - 1
                Dim crv As Global.Rhino.Geometry.NurbsCurve = ivPLinesToSort(i).ToNurbsCurve()
                crvsToSort.Add(crv)
            Next

            Dim sortedCrvs As List(Of Global.Rhino.Geometry.Curve) = PolarSort(ivCircle, crvsToSort)
            If sortedCrvs Is Nothing Then Throw New Exception()

            Dim returnPls As New List(Of Global.Rhino.Geometry.Polyline)
            For i = 0 To sortedCrvs.Count - 1
                Dim pl As Global.Rhino.Geometry.Polyline = Nothing
                If sortedCrvs(i).TryGetPolyline(pl) Then returnPls.Add(pl)
            Next

            Return returnPls

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    '''  Sorts a set of points around the circle from its start.
    ''' </summary>
    Public Shared Function PolarSort(ivCircle As Circle, ivPtsToSort As List(Of Global.Rhino.Geometry.Point3d)) As List(Of Global.Rhino.Geometry.Point3d)
        Try
            If Not ivCircle.IsValid Then Throw New Exception() With {.Source = "ivCircle"}
            If ivPtsToSort Is Nothing Then Throw New Exception() With {.Source = "ivPtsToSort"}

            Dim circleCrvTParam As Double, startCrvTParam As Double
            Dim nurbsCircle As Global.Rhino.Geometry.NurbsCurve = ivCircle.ToNurbsCurve

            'We don't need the direction of the circle for anything.  
            'The ObjectSorter.SortValue will give the direction to get the distanceparam.
            Dim closeCheck As Boolean = nurbsCircle.ClosestPoint(nurbsCircle.PointAtStart, startCrvTParam)
            If Not closeCheck Then
                Return Nothing
            End If

            Dim sorters As New List(Of ObjectSorter)
            ' Each point is keyed by its closest circle point, so in-plane points at the same
            ' angle but different radii tie.
            For i As Integer = 0 To ivPtsToSort.Count - 1
                'Get the parameter on the input circle closest to the point
                If Not nurbsCircle.ClosestPoint(ivPtsToSort(i), circleCrvTParam) Then Throw New Exception()

                'Get the distance from the circle's start parameter to the point's parameter
                Dim dx As Global.Rhino.Geometry.Interval
                Dim distance As Double

                ' Same signed arc-length key as the curve overload, so ascending order follows the
                ' circle's direction.
                If startCrvTParam > circleCrvTParam Then
                    dx = New Global.Rhino.Geometry.Interval(circleCrvTParam, startCrvTParam)
                    distance = -nurbsCircle.GetLength(dx)
                Else
                    dx = New Global.Rhino.Geometry.Interval(startCrvTParam, circleCrvTParam)
                    distance = nurbsCircle.GetLength(dx)
                End If

                'Store the distance value with the object
                Dim sorted As New ObjectSorter
                ' The Point3d is boxed into the Object property and unboxed by CType below.
                sorted.Object = ivPtsToSort(i)
                sorted.SortValue = distance
                sorters.Add(sorted)
            Next

            'Sort the List
            sorters.Sort(Function(x, y) x.SortValue.CompareTo(y.SortValue))

            'This list is sorted by the distance along the circle from its start.  
            Dim returnPoints As New List(Of Global.Rhino.Geometry.Point3d)
            For i As Integer = 0 To sorters.Count - 1
                Dim value As Global.Rhino.Geometry.Point3d = CType(sorters(i).Object, Global.Rhino.Geometry.Point3d)
                returnPoints.Add(value)
            Next

            Return returnPoints

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    '''  Divides a curve by a total number of points variably increasing
    '''  from start to end. Recieves the point count to populate and the
    '''  percent of increase from 1st to 2nd.
    ''' </summary>
    Public Shared Function DivideByCountVariableLength(ivCurve As Global.Rhino.Geometry.Curve, ivPointsCount As Integer, ivIncreasePercent As Double) As List(Of Global.Rhino.Geometry.Point3d)
        ' Returns Nothing for a Nothing curve, fewer than two points or a failed evaluation.
        ' Otherwise it returns ivPointsCount points from start to end, spaced by arc length.
        Try
            If ivCurve Is Nothing Then Throw New Exception()
            If ivPointsCount < 2 Then Throw New Exception()

            Dim pointsCount As Integer = ivPointsCount - 1

            'total length of the curve
            Dim totalLength As Double = ivCurve.GetLength()

            'amount to increase
            Dim increase As Double = 1 + (ivIncreasePercent / 100)

            'ex:  
            '> add 1
            '> add 1.2 = increase^1   (1 * (1.2^1))
            '> add 1.44 = increase^2  (1 * (1.2^2))
            '> total = 3.64
            Dim divisors As New List(Of Double)
            Dim divisor As Double = 1
            Dim divisorSum As Double = 0

            For i As Integer = 0 To pointsCount - 1

                'add the running divisor to the total divisor sum
                divisors.Add(divisor)
                divisorSum += divisor

                'next divisor is multiplued out by (total or original length)*(increase^exponent)
                divisor *= increase
            Next

            ' Spacings are 1, r, r^2 and so on, scaled to fill the curve. Example: length 36.4, 4
            ' points, 20 percent gives weights 1, 1.2 and 1.44 summing to 3.64. The multiplier is
            ' 10, the spacings are 10, 12 and 14.4, and the points sit at lengths 0, 10, 22 and
            ' 36.4. A negative percent makes the spacing shrink instead.
            Dim multiplier As Double = totalLength / divisorSum

            Dim traverseLength As Double = 0 'running distance total
            Dim returnPoints As New List(Of Global.Rhino.Geometry.Point3d)
            returnPoints.Add(ivCurve.PointAtStart)

            For i As Integer = 0 To divisors.Count - 1

                'Mark the current progress distance
                traverseLength += divisors(i) * multiplier
                Dim pt As Global.Rhino.Geometry.Point3d

                ' Clamping at the ends keeps the lookup inside the curve when rounding carries the
                ' running total past its length.
                If traverseLength <= 0 Then
                    pt = ivCurve.PointAtStart
                ElseIf traverseLength >= totalLength Then
                    pt = ivCurve.PointAtEnd
                Else
                    pt = ivCurve.PointAtLength(traverseLength)
                End If

                If Not pt.IsValid Then Throw New Exception()
                returnPoints.Add(pt)
            Next

            Return returnPoints

        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    '''  Divides a curve by a total number of points variably increasing
    '''  from start to end. Recieves the point count to populate and the
    '''  minimum and maximum spacing.
    ''' </summary>
    Public Shared Function DivideByCountVariableLength(ivCurve As Global.Rhino.Geometry.Curve, ivPointsCount As Integer, ivMinSpacing As Double, ivMaxSpacing As Double) As List(Of Global.Rhino.Geometry.Point3d)
        ' Returns Nothing on a Nothing curve, fewer than two points, a non-positive spacing or a
        ' failed evaluation. A min above max gives shrinking spacing.
        Try
            If ivCurve Is Nothing Then Throw New Exception() With {.Source = "ivCurve"}
            If ivPointsCount < 2 Then Throw New Exception() With {.Source = "ivPointsCount"}
            If Not Global.lib.net.lib_Math.DoubleIsValid(ivMinSpacing) Then Throw New Exception() With {.Source = "ivMinSpacing"}
            If Not Global.lib.net.lib_Math.DoubleIsValid(ivMaxSpacing) Then Throw New Exception() With {.Source = "ivMaxSpacing"}
            If ivMinSpacing <= 0 OrElse ivMaxSpacing <= 0 Then Throw New Exception() With {.Source = "ivMinSpacing/ivMaxSpacing"}

            Dim pointsCount As Integer = ivPointsCount - 1

            Dim totalLength As Double = ivCurve.GetLength()

            ' Only the ratio of the spacings is kept; their sizes are scaled to the curve length.
            ' Example: 5 points with min 1 and max 8 give 4 spacings and increase 8^(1/3) = 2. The
            ' weights 1, 2, 4 and 8 sum to 15, so on a curve of length 30 the spacings are 2, 4, 8
            ' and 16.
            Dim spacingRatio As Double = ivMaxSpacing / ivMinSpacing

            ' Calculate the increase factor: increase^(pointsCount - 1) = spacingRatio
            ' => increase = spacingRatio^(1/(pointsCount - 1))
            Dim increase As Double = 1.0
            ' With two points there is a single spacing covering the whole curve, and the exponent
            ' 1/(pointsCount - 1) would divide by zero, so the factor stays 1.
            If pointsCount > 1 AndAlso spacingRatio <> 1.0 Then
                increase = spacingRatio ^ (1.0 / (pointsCount - 1))
            End If

            ' Generate the divisor weights so that the first spacing is min and
            ' each subsequent spacing increases until last spacing = max.
            Dim Weight As New List(Of Double)
            Dim Divisor As Double = 1
            Dim DivisorSum As Double = 0

            For i As Integer = 0 To pointsCount - 1
                Weight.Add(Divisor)
                DivisorSum += Divisor
                Divisor *= increase
            Next

            ' Scale factor to ensure the sum of spacings fits the curve's total length
            Dim multiplier As Double = totalLength / DivisorSum

            Dim traverseLength As Double = 0.0
            Dim returnPoints As New List(Of Global.Rhino.Geometry.Point3d)

            returnPoints.Add(ivCurve.PointAtStart)

            For i As Integer = 0 To Weight.Count - 1

                ' Increment traverseLength by the i-th "spacing" times the multiplier
                traverseLength += Weight(i) * multiplier
                Dim pt As Global.Rhino.Geometry.Point3d

                If traverseLength <= 0 Then
                    pt = ivCurve.PointAtStart
                ElseIf traverseLength >= totalLength Then
                    pt = ivCurve.PointAtEnd
                Else
                    pt = ivCurve.PointAtLength(traverseLength)
                End If

                If Not pt.IsValid Then Throw New Exception()

                returnPoints.Add(pt)
            Next

            Return returnPoints

        Catch ex As Exception
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Pairs an item with its sort key. Object holds either a curve or a boxed point.
    ''' </summary>
    Private Class ObjectSorter
        Friend Property [Object] As Object
        Friend Property SortValue As Double
    End Class

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' One-sided: it measures only from samples on crvA to crvB, so a part of crvB far from crvA is
    ''' not counted. With ends included, an open curve gives 101 samples and a closed one 100. If
    ''' division fails, samplePoints stays Nothing and the loop throws to the caller.
    ''' </summary>
    Private Shared Function CalculateMaxDeviation(crvA As Global.Rhino.Geometry.Curve, crvB As Global.Rhino.Geometry.Curve) As Double
        Dim maxDeviation As Double = 0
        Dim numSamples As Integer = 100
        Dim samplePoints() As Global.Rhino.Geometry.Point3d = Nothing
        crvA.DivideByCount(numSamples, True, samplePoints)
        For Each pt As Global.Rhino.Geometry.Point3d In samplePoints
            Dim closeParamOnCrvB As Double = 0
            crvB.ClosestPoint(pt, closeParamOnCrvB)
            Dim closeCrvBPt As Point3d = crvB.PointAt(closeParamOnCrvB)
            Dim deviation As Double = pt.DistanceTo(closeCrvBPt)
            If deviation > maxDeviation Then maxDeviation = deviation
        Next
        Return maxDeviation

    End Function
#End Region
End Class
