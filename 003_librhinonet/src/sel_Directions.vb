' Interactive pickers that return a construction plane or a direction, driven by a command-line
' option list whose labels come from the given dictionary. Each public function loops: it clears
' the selection, rebuilds the options and waits. A picked option either ends the loop with a
' result or, when a nested point or line pick is cancelled or empty, restarts the loop at a fresh
' option prompt. Point picks go through GetPoint, and direction picks go through GetVector, which
' uses gp_GetLine to show a rubber-band line from the start point. Each public call writes the
' shared tolerance field before any pick, because the object filter reads it during selection.
#Region "Imports"
Imports Rhino
#End Region

Public NotInheritable Class sel_Directions
#Region "0 Declarations - Global properties"
#Region "Class level - Private variables"
  ''' <summary>
  ''' Read by PlanarObject_SelectionFilter, which has no tolerance parameter of its own; each public
  ''' call overwrites it, so the latest caller's value applies.
  ''' </summary>
  Private Shared _ToleranceMillimeters As Double
#End Region
#End Region

#Region "1 - Public functions"
  ''' <summary>
  ''' The returned plane is not valid when the user presses Enter, cancels, or picks an object that
  ''' yields no plane.
  ''' </summary>
  Public Shared Function CPlane_Select(ivDictionary As [lib].net.obj_Dictionary,
                                       ivToleranceMillimeters As Double) As Geometry.Plane
    Dim plnCplane As Geometry.Plane = Geometry.Plane.Unset
    Try
#Region "Check"
      If ivDictionary Is Nothing Then Return Nothing
#End Region

#Region "Get"
      _ToleranceMillimeters = ivToleranceMillimeters
      ' Continue Do jumps here and rebuilds the option getter, so a cancelled or empty sub-pick
      ' returns the user to the option list instead of ending the command.
      Do

        ' Clearing the selection on each pass keeps an object picked in an earlier pass from
        ' staying selected.
        RhinoDoc.ActiveDoc.Objects.UnselectAll()
        RhinoDoc.ActiveDoc.Views.Redraw()

        Dim gooCPlane As New Input.Custom.GetOption
        gooCPlane.AcceptNothing(True)
        gooCPlane.SetCommandPrompt(ivDictionary.Get("Select CPlane"))
        Dim idxC As Integer = gooCPlane.AddOption(New UI.LocalizeStringPair("CPlane", ivDictionary.Get("CPlane")))
        Dim idx3Point As Integer = gooCPlane.AddOption(New UI.LocalizeStringPair("3Point", ivDictionary.Get("3Point")))
        Dim idxObject As Integer = gooCPlane.AddOption(New UI.LocalizeStringPair("Object", ivDictionary.Get("Object")))
        Dim idxTop As Integer = gooCPlane.AddOption(New UI.LocalizeStringPair("Top", ivDictionary.Get("Top")))
        Dim idxBottom As Integer = gooCPlane.AddOption(New UI.LocalizeStringPair("Bottom", ivDictionary.Get("Bottom")))
        Dim idxFront As Integer = gooCPlane.AddOption(New UI.LocalizeStringPair("Front", ivDictionary.Get("Front")))
        Dim idxBack As Integer = gooCPlane.AddOption(New UI.LocalizeStringPair("Back", ivDictionary.Get("Back")))
        Dim idxRight As Integer = gooCPlane.AddOption(New UI.LocalizeStringPair("Right", ivDictionary.Get("Right")))
        Dim idxLeft As Integer = gooCPlane.AddOption(New UI.LocalizeStringPair("Left", ivDictionary.Get("Left")))

        ' An option index that matches no case falls out of the inner Select and asks again with
        ' the same getter; every other path leaves through Exit Do or Continue Do.
        While True

          Select Case gooCPlane.Get()

            Case Input.GetResult.Option
              Select Case gooCPlane.OptionIndex()

                Case idxC
                  plnCplane = RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.ConstructionPlane()
                  Exit Do

                Case idx3Point

                  Dim pt3d As New Geometry.Point3d
                  Dim gpRes As Input.GetResult = GetPoint(pt3d, ivDictionary.Get("CPlane origin"))
                  If gpRes = Input.GetResult.Cancel Then Continue Do
                  If gpRes = Input.GetResult.NoResult Then Continue Do

                  Dim lnZDir As New Geometry.Line
                  ' GetVector returns Direction on success, so only its Cancel and NoResult
                  ' results need checking; this first line sets the new plane's Z axis.
                  gpRes = GetVector(pt3d, lnZDir, "Z axis direction", ivToleranceMillimeters)
                  If gpRes = Input.GetResult.Cancel Then Continue Do
                  If gpRes = Input.GetResult.NoResult Then Continue Do

                  Dim lnXDir As New Geometry.Line
                  ' lnZDir.From equals pt3d, so both axes share the picked origin.
                  gpRes = GetVector(lnZDir.From, lnXDir, ivDictionary.Get("X axis direction"), ivToleranceMillimeters)
                  If gpRes = Input.GetResult.Cancel Then Continue Do
                  If gpRes = Input.GetResult.NoResult Then Continue Do

                  Dim pln As New Geometry.Plane(lnZDir.From, lnZDir.Direction, lnXDir.Direction)
                  ' The first plane takes the Z pick as X and the X pick (made perpendicular) as
                  ' Y; shifting the axes one step makes the Z pick the normal and the X pick the X
                  ' axis. Picking along world Z and then along world X gives pln axes Z, X, Y, and
                  ' the result is WorldXY.
                  plnCplane = New Geometry.Plane(pln.Origin, pln.YAxis, pln.ZAxis)
                  Exit Do

                Case idxObject
                  Dim goo As New Input.Custom.GetObject

                  goo.GroupSelect = True
                  goo.SubObjectSelect = False
                  goo.DeselectAllBeforePostSelect = False

                  ' The filter applies the same planarity tests as the branches below, using the
                  ' shared tolerance field set above.
                  goo.SetCustomGeometryFilter(AddressOf PlanarObject_SelectionFilter)

                  goo.EnableClearObjectsOnEntry(False)
                  goo.EnableUnselectObjectsOnExit(False)
                  goo.AcceptNothing(True)
                  goo.SetCommandPrompt(ivDictionary.Get("Select object"))

                  Dim res As Input.GetResult = goo.GetMultiple(1, 1)
                  If res = Input.GetResult.Object Then

                    Dim selObjRef As DocObjects.ObjRef = goo.Object(0)
                    Dim selObj As DocObjects.RhinoObject = selObjRef.Object()
                    If selObj Is Nothing Then Exit Do

                    If selObj.ObjectType = DocObjects.ObjectType.Curve Then
                      Dim plan As Geometry.Plane = Nothing

                      If lib_Cast.Curve(selObj).TryGetPlane(plan, ivToleranceMillimeters) Then
                        plnCplane = plan
                      End If

                    ElseIf selObj.ObjectType = DocObjects.ObjectType.Brep Then
                      Dim _Brep As Geometry.Brep = lib_Cast.Brep(selObj)
                      ' Only a single-face brep can define the plane, matching the filter;
                      ' otherwise the loop ends with plnCplane still Unset.
                      If _Brep.Faces.Count <> 1 Then Exit Do

                      Dim plan As Geometry.Plane = Nothing
                      If _Brep.Faces.Item(0).TryGetPlane(plan, ivToleranceMillimeters) Then
                        plnCplane = plan
                      End If

                    ElseIf selObj.ObjectType = DocObjects.ObjectType.Extrusion Then
                      Dim plan As Geometry.Plane = Nothing
                      If lib_Cast.Extrusion(selObj).ToNurbsSurface().TryGetPlane(plan, ivToleranceMillimeters) Then
                        plnCplane = plan
                      End If

                    ElseIf selObj.ObjectType = DocObjects.ObjectType.Surface Then
                      Dim plan As Geometry.Plane = Nothing
                      If lib_Cast.Surface(selObj).TryGetPlane(plan, ivToleranceMillimeters) Then
                        plnCplane = plan
                      End If

                    End If

                    ' Every selection outcome ends the loop; when no plane was found, plnCplane
                    ' stays Unset and the check below returns no valid plane.
                    Exit Do

                  ElseIf res = Input.GetResult.Cancel Then
                    Exit Do
                  Else
                    Exit Do
                  End If

                Case idxTop
                  plnCplane = Geometry.Plane.WorldXY
                  Exit Do

                Case idxBottom
                  ' Normal is XAxis × (-YAxis) = -Z, so the plane faces down.
                  Dim _Vector As Geometry.Vector3d = Geometry.Vector3d.YAxis
                  _Vector.Reverse()
                  plnCplane = New Geometry.Plane(Geometry.Point3d.Origin, Geometry.Vector3d.XAxis, _Vector)
                  Exit Do

                Case idxFront
                  ' Normal is XAxis × ZAxis = -Y.
                  plnCplane = New Geometry.Plane(Geometry.Point3d.Origin, Geometry.Vector3d.XAxis, Geometry.Vector3d.ZAxis)
                  Exit Do

                Case idxBack
                  Dim _Vector As Geometry.Vector3d = Geometry.Vector3d.XAxis
                  _Vector.Reverse()
                  ' Normal is (-XAxis) × ZAxis = +Y.
                  plnCplane = New Geometry.Plane(Geometry.Point3d.Origin, _Vector, Geometry.Vector3d.ZAxis)
                  Exit Do

                Case idxRight
                  ' Normal is YAxis × ZAxis = +X.
                  plnCplane = New Geometry.Plane(Geometry.Point3d.Origin, Geometry.Vector3d.YAxis, Geometry.Vector3d.ZAxis)
                  Exit Do

                Case idxLeft
                  Dim _Vector As Geometry.Vector3d = Geometry.Vector3d.YAxis
                  _Vector.Reverse()
                  ' Normal is (-YAxis) × ZAxis = -X.
                  plnCplane = New Geometry.Plane(Geometry.Point3d.Origin, _Vector, Geometry.Vector3d.ZAxis)
                  Exit Do

              End Select

            Case Input.GetResult.Nothing
              Exit Do

            Case Input.GetResult.Cancel
              Exit Do

            Case Else
              Exit Do

          End Select

        End While

      Loop
#End Region

#Region "Check results"
      RhinoDoc.ActiveDoc.Objects.UnselectAll()
      RhinoDoc.ActiveDoc.Views.Redraw()
      If Not plnCplane.IsValid Then Return Nothing
#End Region

#Region "Return results"
      Return plnCplane
#End Region

    Catch
    End Try
    Return Geometry.Plane.Unset
  End Function
  ''' <summary>
  ''' Unlike CPlane_Select, cancelling the option prompt returns Unset at once without clearing the
  ''' selection or redrawing; Enter ends the loop and also yields Unset.
  ''' </summary>
  Public Shared Function Vector_Select(ivDictionary As [lib].net.obj_Dictionary,
                                       ivToleranceMillimeters As Double) As Geometry.Vector3d
    Dim _Vector As Geometry.Vector3d = Geometry.Vector3d.Unset
    Try
#Region "Check"
      If ivDictionary Is Nothing Then Return Geometry.Vector3d.Unset

#End Region

#Region "Get"
      _ToleranceMillimeters = ivToleranceMillimeters
      Do

        RhinoDoc.ActiveDoc.Objects.UnselectAll()
        RhinoDoc.ActiveDoc.Views.Redraw()

        Dim gooVector As New Input.Custom.GetOption
        gooVector.AcceptNothing(True)
        gooVector.SetCommandPrompt(ivDictionary.Get("Select direction"))
        Dim id2Point As Integer = gooVector.AddOption(New UI.LocalizeStringPair("2Point", ivDictionary.Get("2Point")))
        Dim idxXAxis As Integer = gooVector.AddOption(New UI.LocalizeStringPair("XAxis", ivDictionary.Get("XAxis")))
        Dim idxYAxis As Integer = gooVector.AddOption(New UI.LocalizeStringPair("YAxis", ivDictionary.Get("YAxis")))
        Dim idxZAxis As Integer = gooVector.AddOption(New UI.LocalizeStringPair("ZAxis", ivDictionary.Get("ZAxis")))

        Dim lnLine As Geometry.Line
        While True

          Select Case gooVector.Get()

            Case Input.GetResult.Option
              Select Case gooVector.OptionIndex()
                Case id2Point
                  Dim pt3d As Geometry.Point3d = Geometry.Point3d.Unset
                  Dim gpRes As Input.GetResult = GetPoint(pt3d, ivDictionary.Get("Start of direction"))
                  ' A cancelled or empty start pick restarts the loop at the option prompt.
                  If gpRes = Input.GetResult.NoResult Then Continue Do
                  If gpRes = Input.GetResult.Cancel Then Continue Do

                  lnLine = Geometry.Line.Unset
                  gpRes = GetVector(pt3d, lnLine, "End of direction", ivToleranceMillimeters)
                  If gpRes = Input.GetResult.NoResult Then Continue Do
                  If gpRes = Input.GetResult.Cancel Then Continue Do

                  ' The vector is not unitized: picking from (0,0,0) to (3,4,0) returns (3,4,0),
                  ' with length 5.
                  _Vector = lnLine.Direction
                  Exit Do

                Case idxXAxis
                  _Vector = Geometry.Vector3d.XAxis
                  Exit Do

                Case idxYAxis
                  _Vector = Geometry.Vector3d.YAxis
                  Exit Do

                Case idxZAxis
                  _Vector = Geometry.Vector3d.ZAxis
                  Exit Do

              End Select

            Case Input.GetResult.Nothing
              Exit Do

            Case Input.GetResult.Cancel
              Return Geometry.Vector3d.Unset

            Case Else
              Return Geometry.Vector3d.Unset

          End Select

        End While

      Loop

#End Region

#Region "Check results"
      RhinoDoc.ActiveDoc.Objects.UnselectAll()
      RhinoDoc.ActiveDoc.Views.Redraw()
      If Not _Vector.IsValid Then Return Geometry.Vector3d.Unset
#End Region

#Region "Return results"
      Return _Vector
#End Region

    Catch
    End Try
    Return Geometry.Vector3d.Unset
  End Function
#End Region

#Region "2 - Private functions"
  ''' <summary>
  ''' Custom filter for the object pick: curves, single-face breps, extrusions and surfaces pass
  ''' only when they are planar within the shared tolerance, and any other type or an exception
  ''' rejects the object.
  ''' </summary>
  Private Shared Function PlanarObject_SelectionFilter(ivRhObj As DocObjects.RhinoObject,
                                                       geometry As Geometry.GeometryBase,
                                                       componentIndex As Geometry.ComponentIndex) As Boolean
    Try
      If ivRhObj.ObjectType = DocObjects.ObjectType.Curve Then
        Dim plan As Geometry.Plane = Nothing
        Return lib_Cast.Curve(ivRhObj).TryGetPlane(plan, _ToleranceMillimeters)
      ElseIf ivRhObj.ObjectType = DocObjects.ObjectType.Brep Then
        Dim _Brep As Geometry.Brep = lib_Cast.Brep(ivRhObj)
        If _Brep.Faces.Count <> 1 Then Return False
        Dim plan As Geometry.Plane = Nothing
        Return _Brep.Faces.Item(0).TryGetPlane(plan, _ToleranceMillimeters)
      ElseIf ivRhObj.ObjectType = DocObjects.ObjectType.Extrusion Then
        Dim plan As Geometry.Plane = Nothing
        Return lib_Cast.Extrusion(ivRhObj).ToNurbsSurface().TryGetPlane(plan, _ToleranceMillimeters)
      ElseIf ivRhObj.ObjectType = DocObjects.ObjectType.Surface Then
        Dim plan As Geometry.Plane = Nothing
        Return lib_Cast.Surface(ivRhObj).TryGetPlane(plan, _ToleranceMillimeters)
      End If
    Catch

    End Try
    Return False
  End Function
  ''' <summary>
  ''' Returns Point with ioPt3d set on a valid pick, and Cancel for other getter results; Enter, an
  ''' invalid point or an error yields NoResult with ioPt3d reset to Unset.
  ''' </summary>
  Private Shared Function GetPoint(ByRef ioPt3d As Geometry.Point3d,
                                   ivPrompt As String) As Input.GetResult
    Dim res As Input.GetResult = Input.GetResult.NoResult
    Try
      Dim gp As New Input.Custom.GetPoint
      gp.SetCommandPrompt(ivPrompt)

      Dim gpRes As Input.GetResult = gp.Get()
      If gpRes = Input.GetResult.Nothing Then Exit Try
      If gpRes = Input.GetResult.Point Then
        ioPt3d = gp.Point
        If Not ioPt3d.IsValid Then Exit Try

        res = Input.GetResult.Point
      Else
        res = Input.GetResult.Cancel
      End If

      gp.Dispose()

      Return res
    Catch
    End Try
    ioPt3d = Geometry.Point3d.Unset
    Return Input.GetResult.NoResult
  End Function
  ''' <summary>
  ''' Returns Direction when a valid line is picked, and Cancel for other results. Enter with
  ''' nothing, no line (the start picked again) or an error gives NoResult with the line reset to
  ''' Unset, as GetPoint does.
  ''' </summary>
  Private Shared Function GetVector(ivStartPoint As Geometry.Point3d,
                                    ByRef ioLine As Geometry.Line,
                                    ivPrompt As String,
                                    ivToleranceMillimeters As Double) As Input.GetResult
    Dim res As Input.GetResult = Input.GetResult.Nothing
    Try

      ' The two-argument constructor leaves the direction free, so the rubber band follows the
      ' cursor with ortho snap allowed.
      Dim gp As New gp_GetLine(ivStartPoint, ivToleranceMillimeters)

      gp.SetCommandPrompt(ivPrompt)
      Dim gpRes As Input.GetResult = gp.Get()
      If gpRes = Input.GetResult.Nothing Then Exit Try
      If gpRes = Input.GetResult.Point Then
        ' The line is rebuilt from the picked point rather than taken from the getter's own line,
        ' so it starts exactly at ivStartPoint.
        ioLine = New Geometry.Line(ivStartPoint, gp.Point)
        If Not ioLine.IsValid Then Exit Try

        res = Input.GetResult.Direction
      Else
        res = Input.GetResult.Cancel
      End If

      gp.Dispose()

      Return res

    Catch
    End Try
    ioLine = Geometry.Line.Unset
    Return Input.GetResult.NoResult
  End Function
#End Region

#Region "3 - Event triggers"
#End Region

End Class
