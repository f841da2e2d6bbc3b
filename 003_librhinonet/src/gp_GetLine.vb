' Rubber-band point getter that draws a line from a fixed start point to the cursor while the user
' picks the end point. Each mouse move rebuilds the shared _ThisLine field, and a mouse down runs
' the same update first. The line goes either straight to the cursor or, when a direction vector
' was given, to the point on that direction nearest the cursor's view ray. Dynamic drawing shows
' it in the tracking color, or in red while IsValid fails.
Imports Rhino

Public NotInheritable Class gp_GetLine
  Inherits Input.Custom.GetPoint

  Private _StartPt As Geometry.Point3d
  Private _ThisLine As Geometry.Line
  ''' <summary>
  ''' Stays Unset unless the three-argument constructor sets it; OnMouseMove and IsValid test it to
  ''' choose between free and constrained mode.
  ''' </summary>
  Private _Vector As Geometry.Vector3d = Geometry.Vector3d.Unset
  ''' <summary>
  ''' Minimum accepted line length in IsValid; OnMouseMove scales it by 1000 to size its two helper
  ''' lines.
  ''' </summary>
  Private _ToleranceMillimeters As Double

  'properties
  'Thickness, showarrow, match direction
  Private _Thickness As Integer
  Private _ShowArrow As Boolean
  Private _MatchDirection As Boolean

  Public Sub New(ivStartPt As Geometry.Point3d,
                 ivToleranceMillimeters As Double)
    Try
      ' InitializeMe resets _StartPt and _ThisLine to Unset, so it must run before the start point
      ' is stored; any failure leaves _StartPt Unset, which makes IsValid return False.
      InitializeMe()

      _StartPt = New Geometry.Point3d(ivStartPt)
      _ToleranceMillimeters = ivToleranceMillimeters
      SetBasePoint(_StartPt, True)
      PermitOrthoSnap(True)

    Catch ex As Exception
      _StartPt = Geometry.Point3d.Unset
    End Try
  End Sub
  Public Sub New(ivStartPt As Geometry.Point3d,
                 ivVector As Geometry.Vector3d,
                 ivToleranceMillimeters As Double)
    Try
      InitializeMe()

      _StartPt = New Geometry.Point3d(ivStartPt)
      _Vector = ivVector
      _ToleranceMillimeters = ivToleranceMillimeters
      SetBasePoint(_StartPt, True)
      ' Ortho snap stays off in this mode, because OnMouseMove already holds the end point on the
      ' vector.
      PermitOrthoSnap(False)

    Catch ex As Exception
      _StartPt = Geometry.Point3d.Unset
    End Try
  End Sub

  Protected Overloads Overrides Sub OnMouseDown(e As Input.Custom.GetPointMouseEventArgs)
    Try
      ' Refreshes _ThisLine at the click position, so the line read after Get matches the click
      ' rather than the last move.
      OnMouseMove(e)
    Catch

    End Try
    MyBase.OnMouseDown(e)
  End Sub
  Protected Overloads Overrides Sub OnMouseMove(e As Input.Custom.GetPointMouseEventArgs)
    Try
      If _Vector.IsValid Then
        'line on infinite line
        Dim lnBase As New Geometry.Line(_StartPt, _Vector, _ToleranceMillimeters * 1000)

        ' This line through the cursor along the camera direction is the cursor's view ray, and
        ' its closest point on the base line, both taken as infinite, gives the end. In a top view
        ' with vector (1,0,0) from the origin, a cursor at (4,3) ends the line at (4,0,0).
        Dim lnOnviewplane As New Geometry.Line(e.Point,
                                               e.Viewport.CameraDirection,
                                               _ToleranceMillimeters * 1000)

        Dim ptOnBaseLine As Geometry.Point3d = Geometry.Point3d.Unset
        Dim ptOnViewLine As Geometry.Point3d = Geometry.Point3d.Unset
        'get on the vector closest point from line from that intersection point
        If lib_Geometry.ClosestPointsBetweenInfiniteLines(lnBase,
                                                          lnOnviewplane,
                                                          ptOnBaseLine,
                                                          ptOnViewLine) Then
          ' Only the point on the base line (the first, of lnBase) is used, so the end stays on the vector.
          _ThisLine = New Geometry.Line(_StartPt, ptOnBaseLine)
        Else
          _ThisLine = Geometry.Line.Unset
        End If
      Else
        _ThisLine = New Geometry.Line(_StartPt, e.Point)
      End If
    Catch

    End Try
    MyBase.OnMouseMove(e)
  End Sub
  Protected Overloads Overrides Sub OnDynamicDraw(e As Input.Custom.GetPointDrawEventArgs)
    Try
      If Not RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.IsParallelProjection Then RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.ChangeToParallelProjection(True)

      If _ThisLine.IsValid Then
        Dim col As System.Drawing.Color = ApplicationSettings.AppearanceSettings.TrackingColor
        ' Red marks a line that IsValid rejects: too short, or more than 90 degrees away from the
        ' vector when MatchDirection is on.
        If Not IsValid() Then col = Drawing.Color.Red

        If _ShowArrow = True Then
          e.Display.DrawArrow(_ThisLine, col)
        Else
          e.Display.DrawLine(_ThisLine, col, _Thickness)
        End If
      End If

    Catch

    End Try
    MyBase.OnDynamicDraw(e)
  End Sub

  Public Property Thickness As Integer
    Get
      Return _Thickness
    End Get
    Set(value As Integer)
      _Thickness = value
    End Set
  End Property
  Public Property ShowArrow As Boolean
    Get
      Return _ShowArrow
    End Get
    Set(value As Boolean)
      _ShowArrow = value
    End Set
  End Property
  Public Property MatchDirection As Boolean
    Get
      Return _MatchDirection
    End Get
    Set(value As Boolean)
      _MatchDirection = value
    End Set
  End Property


  Public Function IsValid() As Boolean
    Try
      'punt niet goed
      If Not _StartPt.IsValid Then Return False
      'geen rechten
      If _ThisLine.IsValid = False Then Return False
      'verkeerde vector
      If Not _ThisLine.IsValid Then Return False
      'kleiner als tolerance
      If _ThisLine.Length < _ToleranceMillimeters Then Return False
      'verkeerde zin en device op true
      If _Vector.IsValid AndAlso _MatchDirection AndAlso
         Geometry.Vector3d.VectorAngle(_ThisLine.Direction, _Vector) > (Math.PI / 2) Then Return False

      Return True
    Catch

    End Try
    Return False
  End Function
  Public Function Line() As Geometry.Line
    Try

      Return _ThisLine

    Catch

    End Try
    Return Geometry.Line.Unset
  End Function
  Public Function Vector() As Geometry.Vector3d
    Try

      ' The direction is not unit length: it runs from start to end, so its length equals the line
      ' length.
      Return _ThisLine.Direction

    Catch

    End Try
    Return Geometry.Vector3d.Unset
  End Function
  Public Function Distance() As Double
    Try

      ' Only after a successful Get; the distance is measured to the picked Point, and NaN is
      ' returned otherwise.
      If CommandResult() = Commands.Result.Success Then
        Return _StartPt.DistanceTo(Point)
      End If

    Catch

    End Try
    Return Double.NaN
  End Function


#Region "help functions"
  Private Sub InitializeMe()
    If Not RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.IsParallelProjection Then RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.ChangeToParallelProjection(True)

    _StartPt = Geometry.Point3d.Unset
    _ThisLine = Geometry.Line.Unset

    _Thickness = 1
    _ShowArrow = False
    _MatchDirection = False
  End Sub
#End Region

End Class
