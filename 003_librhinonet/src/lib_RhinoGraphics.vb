' Estimates the active view's physical size by dividing its pixel width and height by the screen
' DPI. Returns Point2d.Unset on any failure.
Imports Rhino
Imports Rhino.Geometry

Public NotInheritable Class lib_RhinoGraphics

    Public Shared Function ScreenSize(ivUnitSystem As UnitSystem) As Point2d
        Try

            Dim dimension = RhinoDoc.ActiveDoc.Views.ActiveView.ScreenRectangle
            Dim r_width As Integer = dimension.Width
            Dim r_height As Integer = dimension.Height

            Dim g = Drawing.Graphics.FromHwnd(IntPtr.Zero)
            Dim dpiX As Single = g.DpiX
            Dim dpiY As Single = g.DpiY

            Dim r As New Point2d
            ' Pixels over dots per inch give inches: 1920 px at 96 DPI is 20 in, or 508 mm once
            ' scaled for millimeters.
            r.X = r_width / dpiX
            r.Y = r_height / dpiY

            If ivUnitSystem <> UnitSystem.Inches Then
                r.X = r.X * RhinoMath.UnitScale(UnitSystem.Inches, ivUnitSystem)
                r.Y = r.Y * RhinoMath.UnitScale(UnitSystem.Inches, ivUnitSystem)
            End If

            Return r
        Catch ex As Exception
        End Try

        Return Point2d.Unset
    End Function

End Class
