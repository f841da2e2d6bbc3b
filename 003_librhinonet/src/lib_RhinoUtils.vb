' Small document helpers: a short label for a unit system, and a lookup of all objects whose name
' equals a string.
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports [lib].net

Public NotInheritable Class lib_RhinoUtils

    ''' <summary>
    ''' Labels ten metric and imperial units; any other unit system, such as None or custom units,
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function UnitsToShortString(ivUnits As UnitSystem) As String
        Try
            If ivUnits = UnitSystem.Microns Then Return "mic"
            If ivUnits = UnitSystem.Millimeters Then Return "mm"
            If ivUnits = UnitSystem.Centimeters Then Return "cm"
            If ivUnits = UnitSystem.Meters Then Return "m"
            If ivUnits = UnitSystem.Kilometers Then Return "km"
            If ivUnits = UnitSystem.Microinches Then Return "microinch(es)"
            If ivUnits = UnitSystem.Mils Then Return "mil(s)"
            If ivUnits = UnitSystem.Inches Then Return "in"
            If ivUnits = UnitSystem.Feet Then Return "ft"
            If ivUnits = UnitSystem.Miles Then Return "mi"
        Catch ex As Exception
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Scans objects of every type and skips unnamed ones. Names must match exactly, or, by
    ''' default, after uppercasing both sides. Returns an empty array when nothing matches and
    ''' Nothing on an exception, such as a Nothing search name when matching ignores case.
    ''' </summary>
    Public Shared Function FindByName(ivSearchName As String, Optional optCaseSensitive As Boolean = False) As RhinoObject()
        Try

            Dim r As New List(Of RhinoObject)

            Dim list = RhinoDoc.ActiveDoc.Objects.GetObjectList(ObjectType.AnyObject)
            If optCaseSensitive = False Then ivSearchName = ivSearchName.ToUpper
            For Each item In list
                If item.Name Is Nothing Then Continue For
                Dim s_name = item.Name
                If optCaseSensitive = False Then s_name = s_name.ToUpper
                If s_name = ivSearchName Then r.Add(item)
            Next

            Return r.ToArray
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

End Class
