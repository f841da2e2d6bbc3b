' Provides shared geometry helpers for a Rhino plug-in: draping a quad sphere mesh onto mixed
' geometry, creating cage-edit morph controls through scripted commands, finding the nearest
' surface normal, and extracting a sorted section polyline from a mesh. None of the methods keeps
' state between calls. They report failure by returning Nothing or Vector3d.Unset instead of
' throwing. The two cage methods drive the active document: they change its selection and redraw
' state, run CageEdit, and then find the new morph control by comparing object IDs from before and
' after the command.
Imports [lib].net
Imports Newtonsoft.Json
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports Rhino.Geometry.Intersect
Imports System.Linq

''' <summary>
''' Holds only Shared functions, so callers use it without creating an instance.
''' </summary>
Public NotInheritable Class lib_3d

  ''' <summary>
  ''' Makes a sphere mesh accurately draped on a set of objects.
  ''' </summary>
  ''' <param name="iv3DObjs">Input geometry.</param>
  ''' <param name="ivSubDivisions">A interger between 0 and 4 that specifies the level of subdivision.</param>
  ''' <param name="ivToleranceMillimeters">The search tolerance in millimeters. Keep it less than one millimeter.</param>
  ''' <returns>A draped sphere mesh.</returns>
  Public Shared Function DrapeSphere(ByVal iv3DObjs As List(Of GeometryBase),
                                      ByVal ivSubDivisions As Integer,
                                      ByVal ivToleranceMillimeters As Double) As Mesh
    Try
      'To avoid accumulated error, I deal with brep and mesh separately.
      '1. Work with brep

      If iv3DObjs Is Nothing OrElse iv3DObjs.Count = 0 Then GoTo Err_Exit
      ' The subdivision level is clamped into 0..8 before it reaches CreateQuadSphere, so -1
      ' becomes 0 and 12 becomes 8.
      If ivSubDivisions < 0 Then ivSubDivisions = 0
      If ivSubDivisions > 8 Then ivSubDivisions = 8
      Dim vClosest As Point3d, vHits As Point3d()
      ' The union of all bounding boxes sets the sphere's centre and radius, with the radius being
      ' half the diagonal, so the sphere encloses every input; a box from (0,0,0) to (2,2,2) gives
      ' centre (1,1,1) and radius about 1.732.
      Dim vCenterBox As BoundingBox = iv3DObjs.Item(0).GetBoundingBox(True)
      For i As Integer = 1 To iv3DObjs.Count - 1
        Dim vBox As BoundingBox = iv3DObjs.Item(i).GetBoundingBox(True)
        vCenterBox.Union(vBox)
      Next
      Dim vOrigBreps As New List(Of Brep)
      Dim vOrigMeshes As New List(Of Mesh)
      ' Brep, SubD, Surface and Extrusion inputs all become Breps and meshes are kept apart; any
      ' other object type is dropped here and only affects the sphere's size through its bounding
      ' box.
      For i As Integer = 0 To iv3DObjs.Count - 1
        If iv3DObjs.Item(i).ObjectType = ObjectType.Brep Then
          Dim vBrep As Brep = lib_Cast.Brep(iv3DObjs.Item(i))
          vOrigBreps.Add(vBrep)
        ElseIf iv3DObjs.Item(i).ObjectType = ObjectType.SubD Then
          Dim vBrep As Brep = lib_Cast.SubD(iv3DObjs.Item(i)).ToBrep(SubDToBrepOptions.Default)
          vOrigBreps.Add(vBrep)
        ElseIf iv3DObjs.Item(i).ObjectType = ObjectType.Surface Then
          Dim vSrf As Surface = lib_Cast.Surface(iv3DObjs.Item(i))
          vOrigBreps.Add(vSrf.ToBrep())
        ElseIf iv3DObjs.Item(i).ObjectType = ObjectType.Extrusion Then
          Dim vNurbSrf As NurbsSurface = lib_Cast.Extrusion(iv3DObjs.Item(i)).ToNurbsSurface
          vOrigBreps.Add(vNurbSrf.ToBrep)
        ElseIf iv3DObjs.Item(i).ObjectType = ObjectType.Mesh Then
          vOrigMeshes.Add(lib_Cast.Mesh(iv3DObjs.Item(i)))
        End If
      Next
      ' The vertices of this sphere are moved in place one by one below, so the returned mesh
      ' keeps the sphere's topology.
      Dim vSphere As Mesh = Mesh.CreateQuadSphere(
                        New Sphere(vCenterBox.Center, vCenterBox.Diagonal.Length / 2), ivSubDivisions)
      Dim vLine As Line
      For i As Integer = 0 To vSphere.Vertices.Count - 1
        ' The line runs from the vertex through the centre and is then extended by a full diagonal
        ' at both ends, so it crosses all geometry; its From point lies one diagonal outside the
        ' vertex, on the vertex's side.
        vLine = New Line(vSphere.Vertices(i), vCenterBox.Center)
        vLine.Extend(vCenterBox.Diagonal.Length, vCenterBox.Diagonal.Length)
        Dim vPtList As New List(Of Point3d)
        '1. Intersect the mesh
        For j As Integer = 0 To vOrigMeshes.Count - 1
          ' Every crossing of the line with each input mesh is collected; Nothing is passed
          ' because face indices are not needed.
          vHits = Intersect.Intersection.MeshLine(vOrigMeshes.Item(j), vLine, Nothing)
          If vHits IsNot Nothing AndAlso vHits.Length > 0 Then
            For k As Integer = 0 To vHits.Length - 1
              vPtList.Add(vHits(k))
            Next
          End If
        Next
        '2. Intersect the brep
        Dim vCenter As New List(Of Point3d) From {vCenterBox.Center}

        ' For the Breps, the box centre is projected along the line's direction within the given
        ' tolerance, and the resulting hits join the mesh hits in one list.
        vHits = Intersect.Intersection.ProjectPointsToBreps(
                                    vOrigBreps, vCenter,
                                    vLine.Direction, ivToleranceMillimeters)

        If vHits IsNot Nothing AndAlso vHits.Length > 0 Then
          For k As Integer = 0 To vHits.Length - 1
            vPtList.Add(vHits(k))
          Next
        End If
        ' The hit nearest to the line's From point wins, which is the outermost surface on this
        ' vertex's side; with hits at distances 5 and 8 from From, the one at 5 is used.
        If vPtList.Count > 0 Then
          Dim vDistToBegin As Double, vDistBest As Double = Double.MaxValue
          vClosest = Point3d.Unset
          For k As Integer = 0 To vPtList.Count - 1
            vDistToBegin = vLine.From.DistanceTo(vPtList.Item(k))
            If vDistBest > vDistToBegin Then
              vDistBest = vDistToBegin
              vClosest = New Point3d(vPtList.Item(k))
            End If
          Next
          ' If any single vertex finds no usable hit, the whole result is Nothing, so the input
          ' must surround the box centre in every direction the sphere's vertices point.
          If vClosest.IsValid Then
            ' Mesh vertices are single precision, so the double-precision hit is narrowed with
            ' CSng on each axis.
            vSphere.Vertices.Item(i) = New Point3f(CSng(vClosest.X), CSng(vClosest.Y), CSng(vClosest.Z))
          Else
            GoTo Err_Exit
          End If
        Else
          GoTo Err_Exit
        End If
      Next
      Return vSphere
    Catch ex As Exception
      ' Any exception from the intersection calls also ends in the Nothing result.
      GoTo Err_Exit
    End Try
Err_Exit:
    Return Nothing
  End Function

  ''' <summary>
  ''' Runs Rhino's CageEdit with a rectangular cage over the captive objects and returns the morph
  ''' control object that the command created, or Nothing if anything fails or no new control can be
  ''' found.
  ''' </summary>
  Public Shared Function CageRectangle_Script(ByVal ivCaptiveObjs As List(Of RhinoObject),
                                              ByVal ivAccurateDeformation As Boolean,
                                              ByVal vBBox As BoundingBox,
                                              ByVal ivPointCount As Point2d,
                                              ByVal ivDecimalResolution As Integer) As RhinoObject

    ' Redraw is turned off and the selection cleared so that CageEdit acts only on the captive
    ' objects selected below; both exit paths turn redraw back on.
    RhinoDoc.ActiveDoc.Views.RedrawEnabled = False
    RhinoDoc.ActiveDoc.Objects.UnselectAll()

    Try
      ' The X and Y of ivPointCount are the control point counts in U and V, and the box corners
      ' give the rectangle's two corners.
      If ivCaptiveObjs Is Nothing OrElse ivCaptiveObjs.Count = 0 Then GoTo Err_Exit
      If Not vBBox.IsValid Then GoTo Err_Exit
      If Not ivPointCount.IsValid Then GoTo Err_Exit
      If ivDecimalResolution < 0 Then ivDecimalResolution = 0

      ' The trailing space in each option string is required because the pieces are concatenated
      ' straight into one command line.
      Dim vDeformation As String = "_Deformation=_Fast "
      If ivAccurateDeformation Then vDeformation = "_Deformation=_Accurate "
      ' Each corner is written as "x,y,z" text, with coordinates formatted using
      ' ivDecimalResolution, so that it can be typed into the command line.
      Dim vx1 As String = [lib].net.lib_Utils.FormatNumber(vBBox.Min.X, ivDecimalResolution, False, True)
      Dim vy1 As String = [lib].net.lib_Utils.FormatNumber(vBBox.Min.Y, ivDecimalResolution, False, True)
      Dim vz1 As String = [lib].net.lib_Utils.FormatNumber(vBBox.Min.Z, ivDecimalResolution, False, True)
      Dim vMin As String = vx1 & "," & vy1 & "," & vz1
      Dim vx2 As String = [lib].net.lib_Utils.FormatNumber(vBBox.Max.X, ivDecimalResolution, False, True)
      Dim vy2 As String = [lib].net.lib_Utils.FormatNumber(vBBox.Max.Y, ivDecimalResolution, False, True)
      Dim vMax As String = vx2 & "," & vy2 & "," & vz1


      ' Counts below 2 are raised to 2 and then formatted with zero decimals, so the command
      ' always receives whole-number text.
      If ivPointCount.X < 2 Then ivPointCount.X = 2
      Dim vUCount As String = [lib].net.lib_Utils.FormatNumber(ivPointCount.X, 0, False, True)
      If ivPointCount.Y < 2 Then ivPointCount.Y = 2
      Dim vVCount As String = [lib].net.lib_Utils.FormatNumber(ivPointCount.Y, 0, False, True)

      ' The degree follows the count: count 2 gives degree 1, count 3 gives degree 2, and any
      ' other count text gives degree 3, so the degree stays below the point count; count 5 gives
      ' degree 3.
      Dim vUDegree As String
      If vUCount = "2" Then
        vUDegree = "1"
      ElseIf vUCount = "3" Then
        vUDegree = "2"
      Else
        vUDegree = "3"
      End If

      Dim vVDegree As String
      If vVCount = "2" Then
        vVDegree = "1"
      ElseIf vVCount = "3" Then
        vVDegree = "2"
      Else
        vVDegree = "3"
      End If

      ' This snapshot of the morph controls that already exist lets the search after the command
      ' tell the new cage apart from older ones.
      Dim vAllObjsInDoc() As RhinoObject = RhinoDoc.ActiveDoc.Objects.FindByObjectType(ObjectType.MorphControl)

      For i As Integer = 0 To ivCaptiveObjs.Count - 1
        ivCaptiveObjs.Item(i).Select(True)
      Next

      ' The "!-" prefix cancels any running command and uses the command-line form without
      ' dialogs; setting the World Top construction plane makes the typed coordinates world
      ' coordinates.
      Dim vBool As Boolean = RhinoApp.RunScript("!-_CPlane _World _Top", False)
      If Not vBool Then GoTo Err_Exit
      'Top View is better, because if the deformation is accurate, HT-03 axial plane will work better.
      vBool = RhinoApp.RunScript("!-_CageEdit " & vDeformation &
                                          "_Rectangle " & vMin & " " & vMax &
                                          " _UPointCount=" & vUCount & " _VPointCount=" & vVCount &
                                          " _UDegree=" & vUDegree & " _VDegree=" & vVDegree &
                             " _Enter _Global", False)

      ' RunScript returning True only means the script ran, not that a cage was made, so the ID
      ' search below can still leave vNewBox as Nothing.
      If Not vBool Then GoTo Err_Exit
      Dim vNewBoxes() As RhinoObject

      Dim vNewBox As RhinoObject = Nothing

      ' The first morph control whose upper-cased ID text is not in the snapshot is taken as the
      ' new cage; if several appeared, only the first in FindByObjectType order is returned.
      vNewBoxes = RhinoDoc.ActiveDoc.Objects.FindByObjectType(ObjectType.MorphControl)
      For i As Integer = 0 To vNewBoxes.Length - 1
        Dim vFound As Boolean = False
        For j As Integer = 0 To vAllObjsInDoc.Length - 1
          If vNewBoxes(i).Id.ToString.ToUpper = vAllObjsInDoc(j).Id.ToString.ToUpper Then
            vFound = True
            Exit For
          End If
        Next
        If Not vFound Then
          vNewBox = vNewBoxes(i)
          Exit For
        End If
      Next

      ' The captive objects are deselected only on this success path; on failure they can stay
      ' selected.
      For i As Integer = 0 To ivCaptiveObjs.Count - 1
        ivCaptiveObjs.Item(i).Select(False)
      Next
      RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
      Return vNewBox
    Catch ex As Exception
      GoTo Err_Exit
    End Try
Err_Exit:
    ' Redraw is restored here too, so an early exit never leaves the viewports frozen.
    RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
    Return Nothing
  End Function

  ''' <summary>
  ''' Works like CageRectangle_Script, but asks CageEdit for a world-aligned bounding-box cage with
  ''' point counts and degrees along X, Y and Z, taken from the coordinates of ivPointCount.
  ''' </summary>
  Public Shared Function CageBoundingBox_Script(ByVal ivCaptiveObjs As List(Of RhinoObject),
                                                ByVal ivAccurateDeformation As Boolean,
                                                ByVal vBBox As BoundingBox,
                                                ByVal ivPointCount As Point3d,
                                                ByVal ivDecimalResolution As Integer) As RhinoObject

    ' Redraw is suspended and the selection cleared so that only the captive objects selected
    ' below are caged.
    RhinoDoc.ActiveDoc.Views.RedrawEnabled = False
    RhinoDoc.ActiveDoc.Objects.UnselectAll()

    Try
      If ivCaptiveObjs Is Nothing OrElse ivCaptiveObjs.Count = 0 Then GoTo Err_Exit
      If Not vBBox.IsValid Then GoTo Err_Exit
      If Not ivPointCount.IsValid Then GoTo Err_Exit
      If ivDecimalResolution < 0 Then ivDecimalResolution = 0

      Dim vDeformation As String = "_Deformation=_Fast "
      If ivAccurateDeformation Then vDeformation = "_Deformation=_Accurate "
      Dim vx1 As String = [lib].net.lib_Utils.FormatNumber(vBBox.Min.X, ivDecimalResolution, False, True)
      Dim vy1 As String = [lib].net.lib_Utils.FormatNumber(vBBox.Min.Y, ivDecimalResolution, False, True)
      Dim vz1 As String = [lib].net.lib_Utils.FormatNumber(vBBox.Min.Z, ivDecimalResolution, False, True)
      Dim vMin As String = vx1 & "," & vy1 & "," & vz1
      Dim vx2 As String = [lib].net.lib_Utils.FormatNumber(vBBox.Max.X, ivDecimalResolution, False, True)
      Dim vy2 As String = [lib].net.lib_Utils.FormatNumber(vBBox.Max.Y, ivDecimalResolution, False, True)
      Dim vMax As String = vx2 & "," & vy2 & "," & vz1

      ' Each axis count below 2 is raised to 2 and formatted as a whole number, matching the
      ' rectangle variant's rule.
      If ivPointCount.X < 2 Then ivPointCount.X = 2
      Dim vXCount As String = [lib].net.lib_Utils.FormatNumber(ivPointCount.X, 0, False, True)
      If ivPointCount.Y < 2 Then ivPointCount.Y = 2
      Dim vYCount As String = [lib].net.lib_Utils.FormatNumber(ivPointCount.Y, 0, False, True)
      If ivPointCount.Z < 2 Then ivPointCount.Z = 2
      Dim vZCount As String = [lib].net.lib_Utils.FormatNumber(ivPointCount.Z, 0, False, True)

      ' Each axis gets its degree by the same mapping, for example X count 3 gives X degree 2 and
      ' a Z count of 6 gives Z degree 3.
      Dim vXDegree As String
      If vXCount = "2" Then
        vXDegree = "1"
      ElseIf vXCount = "3" Then
        vXDegree = "2"
      Else
        vXDegree = "3"
      End If

      Dim vYDegree As String
      If vYCount = "2" Then
        vYDegree = "1"
      ElseIf vYCount = "3" Then
        vYDegree = "2"
      Else
        vYDegree = "3"
      End If

      Dim vZDegree As String
      If vZCount = "2" Then
        vZDegree = "1"
      ElseIf vZCount = "3" Then
        vZDegree = "2"
      Else
        vZDegree = "3"
      End If

      ' Morph controls present before the command are recorded so that the new one can be found
      ' afterwards by its ID.
      Dim vAllObjsInDoc() As RhinoObject = RhinoDoc.ActiveDoc.Objects.FindByObjectType(ObjectType.MorphControl)

      For i As Integer = 0 To ivCaptiveObjs.Count - 1
        ivCaptiveObjs.Item(i).Select(True)
      Next

      ' World Top CPlane is set first; if that script fails, nothing is caged and the method
      ' returns Nothing.
      Dim vBool As Boolean = RhinoApp.RunScript("!-_CPlane _World _Top", False)
      If Not vBool Then GoTo Err_Exit
      'Top View is better, because if the deformation is accurate, HT-03 axial plane will work better.
      vBool = RhinoApp.RunScript("!-_CageEdit " & vDeformation &
                         "_BoundingBox _World " &
                                          " _XPointCount=" & vXCount & " _YPointCount=" & vYCount &
                                          " _ZPointCount=" & vZCount &
                                          " _XDegree=" & vXDegree & " _YDegree=" & vYDegree &
                                          " _ZDegree=" & vZDegree &
                             " _Enter _Global", False)

      ' A False result from CageEdit stops here; on success the new control is still located by
      ' the ID difference below.
      If Not vBool Then GoTo Err_Exit
      Dim vNewBoxes() As RhinoObject

      Dim vNewBox As RhinoObject = Nothing

      ' An existing cage is never returned because its ID is in the snapshot; only an ID that was
      ' not present before counts.
      vNewBoxes = RhinoDoc.ActiveDoc.Objects.FindByObjectType(ObjectType.MorphControl)
      For i As Integer = 0 To vNewBoxes.Length - 1
        Dim vFound As Boolean = False
        For j As Integer = 0 To vAllObjsInDoc.Length - 1
          If vNewBoxes(i).Id.ToString.ToUpper = vAllObjsInDoc(j).Id.ToString.ToUpper Then
            vFound = True
            Exit For
          End If
        Next
        If Not vFound Then
          vNewBox = vNewBoxes(i)
          Exit For
        End If
      Next

      For i As Integer = 0 To ivCaptiveObjs.Count - 1
        ivCaptiveObjs.Item(i).Select(False)
      Next
      RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
      Return vNewBox
    Catch ex As Exception
      GoTo Err_Exit
    End Try
Err_Exit:
    RhinoDoc.ActiveDoc.Views.RedrawEnabled = True
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns the closest sutiable normal on one of the objects to the point at the given location.
  ''' </summary>
  ''' <param name="ivPtLocation">The point to search.</param>
  ''' <param name="iv3DObjs">A list of 3D objects to search.</param>
  ''' <param name="iovPtOnObj">The projected point on the closest object.</param>
  ''' <param name="ivToleranceMillimeters">The threshold to end the search.</param>
  ''' <returns>The normal.</returns>
  Public Shared Function NormalAt(ByVal ivPtLocation As Point3d,
                                  ByVal iv3DObjs As List(Of GeometryBase),
                                  ByRef iovPtOnObj As Point3d,
                                  ByVal ivToleranceMillimeters As Double) As Vector3d
    Try
      ' A tolerance below Double.Epsilon, including zero or a negative value, is rejected. These
      ' early exits return before iovPtOnObj is touched.
      If Not ivPtLocation.IsValid Then GoTo ErrorExit
      If iv3DObjs Is Nothing OrElse iv3DObjs.Count = 0 Then GoTo ErrorExit
      If ivToleranceMillimeters < Double.Epsilon Then GoTo ErrorExit
      'It is kind of generic, if an object is a brep or mesh, and you are interested the point.
      'It is not robust, but should works for concave objects.
      iovPtOnObj = Point3d.Unset
      Dim vDistanceBest As Double = Double.MaxValue, vClosestPt As Point3d = Point3d.Unset
      Dim vNormalBest As Vector3d = Vector3d.Unset
      Dim vU As Double, vV As Double
      Dim vClosestSrf As Surface
      Dim vClosestBrep As Brep

      Dim vAttr As New ObjectAttributes With {
        .ColorSource = ObjectColorSource.ColorFromObject,
        .LayerIndex = RhinoDoc.ActiveDoc.Layers.CurrentLayerIndex
      }

      ' Each object yields its nearest point and a normal there, and an object replaces the
      ' current best only when it is strictly closer; on equal distances the earlier object is
      ' kept.
      For iMain As Integer = 0 To iv3DObjs.Count - 1
        If iv3DObjs(iMain).ObjectType = ObjectType.Brep Or iv3DObjs(iMain).ObjectType = ObjectType.SubD Then
          If iv3DObjs(iMain).ObjectType = ObjectType.SubD Then
            vClosestBrep = lib_Cast.SubD(iv3DObjs(iMain)).ToBrep(SubDToBrepOptions.Default)
          Else
            vClosestBrep = lib_Cast.Brep(iv3DObjs(iMain))
          End If
          Dim vCPt As Point3d
          Dim vIndex As ComponentIndex
          Dim vDefNoUse As Vector3d
          ' A maximum distance of 0.0 means the search has no distance limit; the component index
          ' tells whether the closest point lies inside a face or on an edge or vertex.
          If vClosestBrep.ClosestPoint(ivPtLocation, vCPt, vIndex, vU, vV, 0.0, vDefNoUse) Then
            Dim vD As Double = ivPtLocation.DistanceTo(vCPt)
            If vDistanceBest > vD Then
              ' On an edge or vertex the normal is ambiguous, so the normals of all faces that
              ' reach the point within tolerance are averaged; faces with normals (1,0,0) and
              ' (0,1,0) give (0.5,0.5,0), which later unitizes to about (0.707,0.707,0).
              If vIndex.ComponentIndexType <> ComponentIndexType.BrepFace Then
                Dim vVecList As New List(Of Vector3d)
                For iSrf As Integer = 0 To vClosestBrep.Faces.Count - 1
                  vClosestSrf = vClosestBrep.Faces(iSrf).ToNurbsSurface
                  If vClosestSrf.ClosestPoint(vCPt, vU, vV) Then
                    Dim vP2 As Point3d = vClosestSrf.PointAt(vU, vV)
                    Dim vN2 As Vector3d = vClosestSrf.NormalAt(vU, vV)
                    If vCPt.DistanceTo(vP2) <= ivToleranceMillimeters Then vVecList.Add(vN2)
                  End If
                Next
                ' If no face passes the tolerance test, this Brep is skipped and does not update
                ' the best distance.
                If vVecList.Count > 0 Then
                  Dim vVec As New Vector3d(0, 0, 0)
                  For iVec As Integer = 0 To vVecList.Count - 1
                    vVec.X = vVec.X + vVecList(iVec).X
                    vVec.Y = vVec.Y + vVecList(iVec).Y
                    vVec.Z = vVec.Z + vVecList(iVec).Z
                  Next
                  vNormalBest.X = vVec.X / vVecList.Count
                  vNormalBest.Y = vVec.Y / vVecList.Count
                  vNormalBest.Z = vVec.Z / vVecList.Count

                  vDistanceBest = vD
                  vClosestPt = New Point3d(vCPt)
                End If
              Else
                ' For a face hit, the face's NURBS surface is queried again from the original
                ' location, and its own distance decides whether it replaces the current best.
                vClosestSrf = vClosestBrep.Faces(vIndex.Index).ToNurbsSurface
                If vClosestSrf.ClosestPoint(ivPtLocation, vU, vV) Then
                  Dim vP2 As Point3d = vClosestSrf.PointAt(vU, vV)
                  Dim vD2 As Double = ivPtLocation.DistanceTo(vP2)
                  If vDistanceBest > vD2 Then
                    vDistanceBest = vD2
                    vNormalBest = vClosestSrf.NormalAt(vU, vV)
                    vClosestPt = New Point3d(vP2)
                  End If
                End If
              End If
            End If
          End If
        ElseIf iv3DObjs(iMain).ObjectType = ObjectType.Surface Or iv3DObjs(iMain).ObjectType = ObjectType.Extrusion Then
          ' Extrusions are converted to a NURBS surface so that they share the surface path with
          ' plain surfaces.
          If iv3DObjs(iMain).ObjectType = ObjectType.Extrusion Then
            vClosestSrf = lib_Cast.Extrusion(iv3DObjs(iMain)).ToNurbsSurface
          Else
            vClosestSrf = lib_Cast.Surface(iv3DObjs(iMain))
          End If
          If vClosestSrf.ClosestPoint(ivPtLocation, vU, vV) Then
            Dim vP2 As Point3d = vClosestSrf.PointAt(vU, vV)
            Dim vD As Double = ivPtLocation.DistanceTo(vP2)
            If vDistanceBest > vD Then
              vDistanceBest = vD
              vNormalBest = vClosestSrf.NormalAt(vU, vV)
              vClosestPt = New Point3d(vP2)
            End If
          End If
        ElseIf iv3DObjs(iMain).ObjectType = ObjectType.Mesh Then
          Dim vClosestMesh As Mesh = lib_Cast.Mesh(iv3DObjs(iMain))
          Dim vMeshPt As Point3d
          Dim vMeshNormal As Vector3d
          ' Mesh.ClosestPoint returns a face index, negative on failure, and also gives the mesh
          ' normal at the closest point; 0 means no distance limit.
          If vClosestMesh.ClosestPoint(ivPtLocation, vMeshPt, vMeshNormal, 0) >= 0 Then
            Dim vD As Double = ivPtLocation.DistanceTo(vMeshPt)
            If vDistanceBest > vD Then
              vDistanceBest = vD
              vNormalBest = New Vector3d(vMeshNormal)
              vClosestPt = New Point3d(vMeshPt)
            End If
          End If
        End If
      Next

      ' If no object produced both a point and a normal, the result is Vector3d.Unset.
      If Not vClosestPt.IsValid OrElse Not vNormalBest.IsValid Then GoTo ErrorExit
      ' Averaged edge normals can be shorter than one, so unitizing gives every returned normal
      ' length 1.
      vNormalBest.Unitize()
      iovPtOnObj = New Point3d(vClosestPt)
      Return vNormalBest
    Catch ex As Exception
      GoTo ErrorExit
    End Try
ErrorExit:
    Return Vector3d.Unset
  End Function

  ''' <summary>
  ''' Builds an ordered section polyline where ivSectionShape cuts ivObject: a plane is fitted to
  ''' the shape's vertices, vCircle is built from the object's cut by that plane, and the accurate
  ''' mesh-mesh crossing points are sorted around vCircle. Those points can optionally be clipped
  ''' between two rails and resampled to a control step.
  ''' </summary>
  Public Shared Function ExtractSection(ByVal ivObject As Mesh,
                                              ByVal ivSectionShape As Mesh,
                                              ByVal ivToleranceMillimeters As Double,
                                              Optional ByVal optControlStep As Double = Double.NaN,
                                              Optional optRailA As Curve = Nothing,
                                              Optional optRailB As Curve = Nothing,
                                              Optional optBlendDistance As Double = Double.NaN) As Polyline

    Try
      If ivObject Is Nothing Then GoTo Err_Exit
      If ivSectionShape Is Nothing Then GoTo Err_Exit

      ' Rails are used only as a pair, and then a valid blend distance is required; a single rail
      ' is ignored.
      If optRailA IsNot Nothing AndAlso optRailB IsNot Nothing AndAlso Not [lib].net.lib_Math.DoubleIsValid(optBlendDistance) Then GoTo Err_Exit

      Dim vSectionShapePts As New List(Of Point3d)
      For i As Integer = 0 To ivSectionShape.Vertices.Count - 1
        vSectionShapePts.Add(ivSectionShape.Vertices(i))
      Next
      Dim vPlane As Plane

      ' All section-shape vertices take part in the plane fit, and a failed fit returns Nothing.
      If Plane.FitPlaneToPoints(vSectionShapePts, vPlane) <> PlaneFitResult.Success Then GoTo Err_Exit


      ' The points from all polylines of the plane cut are merged only to build vCircle, which
      ' then serves as the reference for clipping and ordering.
      Dim vHits As Polyline() = Intersection.MeshPlane(ivObject, vPlane)
      Dim vOnePlane As New List(Of Point3d)
      For i As Integer = 0 To vHits.Length - 1
        vOnePlane.AddRange(vHits(i))
      Next

      Dim vCircle As Circle = lib_Curve.SortCircle(vOnePlane)
      ' The actual section points come from the accurate intersection of the two meshes, not from
      ' the plane cut.
      Dim vCircleMeshs As Polyline() = Intersection.MeshMeshAccurate(ivObject, ivSectionShape, ivToleranceMillimeters)
      Dim vPtList As New List(Of Point3d)
      For i As Integer = 0 To vCircleMeshs.Length - 1
        vPtList.AddRange(vCircleMeshs(i))
      Next

      If optRailA IsNot Nothing AndAlso optRailB IsNot Nothing Then 'This is part of a sweep1 brep.

        ' The section shape is turned into a Brep so that each rail can be intersected with it,
        ' and each rail must cross it exactly once or the method fails.
        Dim vInputShapeBrep As Brep = Brep.CreateFromMesh(ivSectionShape, False)
        If vInputShapeBrep Is Nothing Then GoTo Err_Exit

        Dim vCrvOut() As Curve = Nothing
        Dim vPtOutA() As Point3d = Nothing
        Intersection.CurveBrep(optRailA, vInputShapeBrep, ivToleranceMillimeters, vCrvOut, vPtOutA)
        If vPtOutA Is Nothing OrElse vPtOutA.Length <> 1 Then GoTo Err_Exit
        Dim vIPtA As Point3d = vPtOutA(0)
        Dim vPtOutB() As Point3d = Nothing
        Intersection.CurveBrep(optRailB, vInputShapeBrep, ivToleranceMillimeters, vCrvOut, vPtOutB)
        If vPtOutB Is Nothing OrElse vPtOutB.Length <> 1 Then GoTo Err_Exit
        Dim vIPtB As Point3d = vPtOutB(0)

        ' Both rail hits are placed on vCircle by parameter, and points whose parameter lies
        ' between the smaller and larger value are kept, which is the arc that does not cross the
        ' circle's seam.
        Dim vNurb As NurbsCurve = vCircle.ToNurbsCurve
        Dim vT1 As Double
        If Not vNurb.ClosestPoint(vIPtA, vT1) Then GoTo Err_Exit
        Dim vT2 As Double
        If Not vNurb.ClosestPoint(vIPtB, vT2) Then GoTo Err_Exit
        Dim vTA As Double = Math.Min(vT1, vT2)
        Dim vTB As Double = Math.Max(vT1, vT2)

        Dim vSortedList As New List(Of Point3d)
        For Each vP As Point3d In vPtList
          Dim vTx As Double
          If vNurb.ClosestPoint(vP, vTx) Then
            If vTx >= vTA AndAlso vTx <= vTB Then
              ' With a positive blend distance, points closer than it to either rail hit are
              ' dropped; with a blend distance of 2, a point 1.5 from vIPtA is removed.
              If optBlendDistance > Double.Epsilon Then
                Dim vDA As Double = vP.DistanceTo(vIPtA)
                Dim vDB As Double = vP.DistanceTo(vIPtB)
                If vDA > optBlendDistance AndAlso vDB > optBlendDistance Then
                  vSortedList.Add(vP)
                End If
              Else
                vSortedList.Add(vP)
              End If
            End If
          End If
        Next
        vPtList = New List(Of Point3d)
        vPtList.AddRange(vSortedList)
        ' The two rail hits are added back as points, and the polar sort below places them in
        ' order with the rest.
        vPtList.Add(vIPtA)
        vPtList.Add(vIPtB)

      End If

      ' Fewer than three ordered points cannot form a useful section, so that case returns
      ' Nothing.
      Dim vList As List(Of Point3d) = lib_Curve.PolarSort(vCircle, vPtList)
      If vList Is Nothing OrElse vList.Count < 3 Then GoTo Err_Exit

      ' Resampling uses the absolute step. With rails, the first and last sorted points are set
      ' aside so that smoothing does not move them, and they are re-added unchanged around the
      ' refined points.
      If [lib].net.lib_Math.DoubleIsValid(optControlStep) Then
        optControlStep = Math.Abs(optControlStep)
        Dim vRefine As New List(Of Point3d)
        vRefine.AddRange(vList)
        If optRailA IsNot Nothing AndAlso optRailB IsNot Nothing Then
          vRefine.RemoveAt(0)
          vRefine.RemoveAt(vRefine.Count - 1)
        End If
        Dim vCrv As Curve = New PolylineCurve(vRefine)
        Dim vLength As Double = vCrv.GetLength
        ' The piece count is the length divided by the step and rounded up, with at least 1; a
        ' length of 10 and a step of 3 give 4 pieces, and a step length of 10/8 = 1.25 is trimmed
        ' from each end.
        Dim vCount As Integer = CInt(Math.Ceiling(vLength / optControlStep))
        If vCount < 1 Then vCount = 1
        Dim vStepLength As Double = vLength / (vCount * 2)
        Dim vStartParameter As Double = 0
        If Not vCrv.LengthParameter(vStepLength, vStartParameter) Then GoTo Err_Exit
        Dim vEndParameter As Double = 0
        vCrv.LengthParameter(vLength - vStepLength, vEndParameter)
        Dim vTrimCurve As Curve = vCrv.Trim(vStartParameter, vEndParameter)
        If vTrimCurve Is Nothing Then GoTo Err_Exit
        Dim vCp As NurbsCurvePointList = vTrimCurve.ToNurbsCurve.Points

        ' The trimmed curve's control points form a new polyline, which is cut into vCount equal
        ' pieces.
        vCrv = New PolylineCurve(vCp.Select(Function(p) p.Location))
        Dim vBreaks() As Double = vCrv.DivideByCount(vCount, False)
        Dim vSplit() As Curve = vCrv.Split(vBreaks)
        If vSplit Is Nothing OrElse vSplit.Length = 0 Then GoTo Err_Exit
        Dim vRefined As New List(Of Point3d)

        If optRailA IsNot Nothing AndAlso optRailB IsNot Nothing Then
          vRefined.Add(vList(0))
        End If

        ' The end points of the untrimmed list are kept so that the smoothed section does not
        ' shrink at its ends.
        vRefined.Add(vRefine(0))
        For Each vS As Curve In vSplit
          ' Each piece is replaced by the average of points spaced a ninth of its length apart,
          ' which smooths out noise in the intersection points.
          Dim vPList As Point3d() = vS.DivideEquidistant(vS.GetLength / 9)
          Dim vX As Double = 0, vY As Double = 0, vZ As Double = 0
          For Each p As Point3d In vPList
            vX = vX + p.X
            vY = vY + p.Y
            vZ = vZ + p.Z
          Next
          vRefined.Add(New Point3d(vX / vPList.Count, vY / vPList.Count, vZ / vPList.Count))
        Next
        vRefined.Add(vRefine(vRefine.Count - 1))

        If optRailA IsNot Nothing AndAlso optRailB IsNot Nothing Then
          vRefined.Add(vList(vList.Count - 1))
        End If

        vList = New List(Of Point3d)
        vList.AddRange(vRefined)
      End If

      Dim vShapePolyline As New Polyline(vList)

      ' Near-duplicate neighbours are removed within a tenth of the control step when resampling
      ' was used, or within the tolerance otherwise; a step of 3 merges points closer than 0.3.
      If [lib].net.lib_Math.DoubleIsValid(optControlStep) Then
        vShapePolyline.RemoveNearlyEqualSubsequentPoints(optControlStep / 10)
      Else
        vShapePolyline.RemoveNearlyEqualSubsequentPoints(ivToleranceMillimeters)
      End If
      Return vShapePolyline
    Catch ex As Exception
      GoTo Err_Exit
    End Try
Err_Exit:
    Return Nothing
  End Function

End Class
