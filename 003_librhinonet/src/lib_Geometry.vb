Imports Rhino
Imports Rhino.Geometry

''' <summary>
''' Rhino General Geometry
''' </summary>
Public NotInheritable Class lib_Geometry

  Public Shared Function ClosestPointsBetweenInfiniteLines(ByVal ivLine1 As Line, ByVal ivLine2 As Line, ByRef iovPtOnLine1 As Point3d, ByRef iovPtOnLine2 As Point3d) As Boolean

    Try

      ' Reset first so every False return leaves both outputs Unset.
      iovPtOnLine1 = Point3d.Unset
      iovPtOnLine2 = Point3d.Unset
      ' Directions are not unitized, so sc and tc count whole line lengths: sc=1 lands on
      ' ivLine1.To.
      Dim u = ivLine1.Direction
      Dim v = ivLine2.Direction
      Dim w = ivLine1.From - ivLine2.From
      Dim a = u * u  ' always >= 0
      Dim b = u * v
      Dim c = v * v  ' always >= 0
      Dim d = u * w
      Dim e = v * w
      ' DD is |u|²|v|² - (u·v)². It is zero when the lines are parallel or a direction has zero
      ' length. For example, u=(1,0,0) and v=(0,1,0) give DD=1.
      Dim DD = a * c - b * b  ' always >= 0
      Dim sc, tc As Double

      ' compute the line parameters of the two closest points
      If System.Math.Abs(DD) < 2.3283064365386963E-10 Then
        Return False

      Else
        sc = (b * e - c * d) / DD
        tc = (a * e - b * d) / DD
      End If

      iovPtOnLine1 = ivLine1.From + sc * u   ' = L1(sc)
      iovPtOnLine2 = ivLine2.From + tc * v   ' = L2(tc)
      Return True

    Catch ex As Exception

    End Try

    Return False

  End Function

  ''' <summary>
  ''' Gets the farthest point on ivCurve from ivPoint.
  ''' </summary>
  Public Shared Function FarthestPoint(ByVal ivPoint As Point3d, ByVal ivCurve As Curve, ByVal ivToleranceMillimeters As Double) As Point3d

    Try

      If ivPoint.IsValid Then
        If ivCurve IsNot Nothing Then
          'Is the curve planar?
          Dim oPlane = Plane.Unset
          ' Only planar curves with the point in their plane are handled. Anything else returns
          ' Unset.
          If Not ivCurve.TryGetPlane(oPlane, ivToleranceMillimeters) Then
            oPlane = Plane.Unset
          End If

          If oPlane.IsValid Then
            'Ensure the point is in the plane.
            If Math.Abs(oPlane.DistanceTo(ivPoint)) <= ivToleranceMillimeters Then

              Dim oBox = ivCurve.GetBoundingBox(True)
              If oBox.IsValid Then
                ' Grow the box until it holds the point, so its diagonal is at least the distance
                ' from the point to any curve point.
                While Not oBox.Contains(ivPoint)
                  oBox.Inflate(oBox.Diagonal.Length)
                End While

                Dim oCircle As New Circle(oPlane, ivPoint, oBox.Diagonal.Length)
                Dim ptA, ptB As Point3d

                ' The circle centred on the point encloses the curve, so the curve point nearest
                ' the circle is the one farthest from the centre. ptA lies on the curve.
                If ivCurve.ClosestPoints(oCircle.ToNurbsCurve(), ptA, ptB) Then
                  Return ptA
                End If

              End If

            End If
          End If
        End If
      End If

    Catch ex As Exception

    End Try

    Return Point3d.Unset

  End Function

  ''' <summary>
  ''' Gets the farthest vertex of ivMesh from ivPoint.
  ''' </summary>
  Public Shared Function FarthestPoint(ByVal ivPoint As Point3d, ByVal ivMesh As Mesh, Optional ByRef iovFarthestDistance As Double = 0) As Point3d

    Try

      If ivPoint.IsValid Then
        If ivMesh IsNot Nothing Then

          ' Starting at Double.MinValue lets the first vertex always win. With no vertices the
          ' result is Unset and the distance stays Double.MinValue. Ties keep the earlier vertex.
          iovFarthestDistance = Double.MinValue
          Dim ptFarthest = Point3d.Unset

          For i As Integer = 0 To ivMesh.Vertices.Count - 1
            Dim distance = ivPoint.DistanceTo(ivMesh.Vertices(i))
            If distance > iovFarthestDistance Then
              ptFarthest = ivMesh.Vertices(i)
              iovFarthestDistance = distance
            End If
          Next

          Return ptFarthest

        End If
      End If

    Catch ex As Exception

    End Try

    Return Point3d.Unset

  End Function

  ''' <summary>
  ''' Get the line between the closest and farthest compare point of meshA from meshB.
  ''' </summary>
  Public Shared Function FarthestPoint(ByVal ivMeshA As Mesh, ByVal ivMeshB As Mesh) As Line

    Try

      If ivMeshA IsNot Nothing Then
        If ivMeshB IsNot Nothing Then

          'Build a bounding box that incorporates both A and B.
          Dim boxA = ivMeshA.GetBoundingBox(True)
          Dim boxB = ivMeshB.GetBoundingBox(True)

          Dim boxBoth = New BoundingBox(boxA.Min, boxA.Max)
          boxBoth.Union(boxB)

          'Start from a zero-length line at B's first vertex (a line between the first vertices could outlast every deviation)

          Dim lineC As New Line(ivMeshB.Vertices(0), ivMeshB.Vertices(0))


          For i As Integer = 0 To ivMeshB.Vertices.Count - 1
            'Compare each vertice of mesh "B"
            ' to the closest point of mesh "A"
            Dim Pc As Point3d
            ivMeshA.ClosestPoint(ivMeshB.Vertices(i), Pc, 0)

            'Closest point on mesh A (a sphere around Pc and its closest point to Pc, its own centre, gave an arbitrary point far from it)
            Dim pntA As Point3d = Pc

            ' Keeps the longest pair found, running from mesh A to the vertex of B.
            If ivMeshB.Vertices.Item(i).DistanceTo(pntA) > lineC.Length Then
              lineC = New Line(pntA, ivMeshB.Vertices(i))
            End If

          Next
          Return lineC

        End If
      End If

    Catch ex As Exception

    End Try

    Return Line.Unset

  End Function

  ''' <summary>
  ''' Note! Lines do not need to be planar.  The average of the start and end points is computed, the resulting line is thus planar.  This is the "average" of the line.
  ''' </summary>
  Public Shared Function LineAverage(ByVal ivLineList As List(Of Line)) As Line

    Try

      ' The Count is used as a Boolean, so an empty list returns Line.Unset.
      If ivLineList IsNot Nothing AndAlso ivLineList.Count Then

        'Collections
        Dim x0, y0, z0, x1, y1, z1 As New List(Of Double)

        For i As Integer = 0 To ivLineList.Count - 1
          x0.Add(ivLineList(i).FromX)
          y0.Add(ivLineList(i).FromY)
          z0.Add(ivLineList(i).FromZ)
          x1.Add(ivLineList(i).ToX)
          y1.Add(ivLineList(i).ToY)
          z1.Add(ivLineList(i).ToZ)
        Next

        ' Starts are averaged only with starts, so direction matters: (0,0,0)-(2,0,0) and
        ' (2,0,0)-(0,0,0) average to a zero-length line at (1,0,0).
        Dim sp = New Point3d(x0.Average, y0.Average, z0.Average)
        Dim ep = New Point3d(x1.Average, y1.Average, z1.Average)

        Return New Line(sp, ep)

      End If

    Catch ex As Exception

    End Try

    Return Line.Unset

  End Function

End Class
