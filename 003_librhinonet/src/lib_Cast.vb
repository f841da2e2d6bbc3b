' Turns Rhino document objects or bare geometry into specific geometry types, in most cases
' returning an independent duplicate that the caller can change without touching the source. Most
' conversions come as a pair of overloads: one reads a RhinoObject's Geometry, and the other takes
' a GeometryBase directly. Both try a TryCast to the target type and return Nothing when the input
' is Nothing, the type does not match, or any exception is thrown. A few functions differ.
' InstanceReference and SubD hand back the cast object itself rather than a copy.
' InstanceDefinition searches the active document's table. Line and Point3d return structures. The
' functions share no state, so they can be called in any order.
Imports System.Runtime.InteropServices
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' Holds only shared functions and cannot be inherited, so it works as a static helper with no
''' instance state; every function catches all exceptions and reports failure by returning Nothing.
''' </summary>
Public NotInheritable Class lib_Cast

    ''' <summary>
    ''' Accepts any AnnotationBase subclass and returns a duplicate; the Leader function below
    ''' relies on this overload and then narrows the result.
    ''' </summary>
    Public Shared Function Annotation(ByVal ivRhObj As RhinoObject) As AnnotationBase
        Try
            If ivRhObj IsNot Nothing Then
                ' TryCast yields Nothing instead of throwing when the geometry is of another type,
                ' which lets control fall through to the final Return Nothing.
                Dim aB As AnnotationBase = TryCast(ivRhObj.Geometry, AnnotationBase)
                If aB IsNot Nothing Then Return aB.Duplicate()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the same test as the RhinoObject overload, for geometry that is already held outside a
    ''' document object.
    ''' </summary>
    Public Shared Function Annotation(ByVal ivGeoObj As GeometryBase) As AnnotationBase
        Try
            If ivGeoObj IsNot Nothing Then
                Dim aB As AnnotationBase = TryCast(ivGeoObj, AnnotationBase)
                If aB IsNot Nothing Then Return aB.Duplicate()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a copy made by DuplicateBrep, so changes to the result do not reach the geometry
    ''' owned by the document object.
    ''' </summary>
    Public Shared Function Brep(ByVal ivRhObj As RhinoObject) As Brep
        Try
            If ivRhObj IsNot Nothing Then
                Dim brp As Brep = TryCast(ivRhObj.Geometry, Brep)
                If brp IsNot Nothing Then Return brp.DuplicateBrep()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function Brep(ByVal ivGeoObj As GeometryBase) As Brep
        Try
            If ivGeoObj IsNot Nothing Then
                Dim brp As Brep = TryCast(ivGeoObj, Brep)
                If brp IsNot Nothing Then Return brp.DuplicateBrep()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns each surface into its own brep and then joins them with MergeBreps at the given
    ''' tolerance; for example, three surfaces produce three breps, which come back as one merged
    ''' brep.
    ''' </summary>
    Public Shared Function Brep(ByVal ivSrfList As List(Of Surface), ByVal ivToleranceMillimeters As Double) As Brep
        Try
            ' A Nothing list skips the whole block and returns Nothing.
            If ivSrfList IsNot Nothing Then
                Dim brps As New List(Of Global.Rhino.Geometry.Brep)

                Dim tmpBrp As Brep

                For i% = 0 To ivSrfList.Count - 1

                    tmpBrp = Global.Rhino.Geometry.Brep.CreateFromSurface(ivSrfList(i%))

                    ' If any one surface cannot become a brep, the whole call aborts with Nothing,
                    ' so a partial merge is never returned.
                    If tmpBrp Is Nothing Then Return Nothing

                    brps.Add(tmpBrp)

                Next

                ' The tolerance is passed through unchanged; if the merge yields Nothing, the
                ' DuplicateBrep call below throws and the catch turns that into a Nothing result.
                tmpBrp = Global.Rhino.Geometry.Brep.MergeBreps(brps, ivToleranceMillimeters)

                Return tmpBrp.DuplicateBrep()
            End If
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Succeeds only when the object's geometry is itself a BrepLoop, and returns a duplicate of
    ''' it.
    ''' </summary>
    Public Shared Function BrepLoop(ByVal ivRhObj As RhinoObject) As BrepLoop
        Try
            If ivRhObj IsNot Nothing Then
                Dim o As BrepLoop = TryCast(ivRhObj.Geometry, BrepLoop)
                If o IsNot Nothing Then Return o.Duplicate()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function BrepLoop(ByVal ivGeoObj As GeometryBase) As BrepLoop
        Try
            If ivGeoObj IsNot Nothing Then
                Dim o As BrepLoop = TryCast(ivGeoObj, BrepLoop)
                If o IsNot Nothing Then Return o.Duplicate()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Any Curve subclass passes the TryCast; the duplicate is returned typed as the base Curve.
    ''' </summary>
    Public Shared Function Curve(ByVal ivRhObj As RhinoObject) As Global.Rhino.Geometry.Curve
        Try
            If ivRhObj IsNot Nothing Then
                Dim crv As Global.Rhino.Geometry.Curve = TryCast(ivRhObj.Geometry, Global.Rhino.Geometry.Curve)
                If crv IsNot Nothing Then Return crv.DuplicateCurve()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function Curve(ByVal ivGeoObj As GeometryBase) As Global.Rhino.Geometry.Curve
        Try
            If ivGeoObj IsNot Nothing Then
                Dim crv As Global.Rhino.Geometry.Curve = TryCast(ivGeoObj, Global.Rhino.Geometry.Curve)
                If crv IsNot Nothing Then Return crv.DuplicateCurve()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps the polyline in a new PolylineCurve and returns a further duplicate of it; with no
    ''' null test here, a failing constructor ends in the catch and the result is Nothing.
    ''' </summary>
    Public Shared Function Curve(ByVal ivPolyline As Polyline) As Global.Rhino.Geometry.Curve

        Try
            Dim pL As New Global.Rhino.Geometry.PolylineCurve(ivPolyline)
            Return pL.DuplicateCurve()

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns a duplicate of DetailView geometry, or Nothing for any other kind.
    ''' </summary>
    Public Shared Function Detail(ByVal ivRhObj As RhinoObject) As DetailView
        Try
            If ivRhObj IsNot Nothing Then
                Dim o As DetailView = TryCast(ivRhObj.Geometry, DetailView)
                If o IsNot Nothing Then Return o.Duplicate()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function Detail(ByVal ivGeoObj As GeometryBase) As DetailView
        Try
            If ivGeoObj IsNot Nothing Then
                Dim o As DetailView = TryCast(ivGeoObj, DetailView)
                If o IsNot Nothing Then Return o.Duplicate()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Only geometry that already is an Extrusion passes; no conversion from other types is
    ''' attempted.
    ''' </summary>
    Public Shared Function Extrusion(ByVal ivRhObj As RhinoObject) As Extrusion
        Try
            If ivRhObj IsNot Nothing Then
                Dim xtr As Extrusion = TryCast(ivRhObj.Geometry, Extrusion)
                If xtr IsNot Nothing Then Return xtr.Duplicate()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function Extrusion(ByVal ivGeoObj As GeometryBase) As Extrusion
        Try
            If ivGeoObj IsNot Nothing Then
                Dim xtr As Extrusion = TryCast(ivGeoObj, Extrusion)
                If xtr IsNot Nothing Then Return xtr.Duplicate()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Performs no type test, so whatever geometry the object holds is duplicated; the result is
    ''' Nothing only for a Nothing object, absent geometry, or a thrown exception.
    ''' </summary>
    Public Shared Function GeometryBase(ByVal ivRhObj As RhinoObject) As GeometryBase
        Try
            If ivRhObj IsNot Nothing Then
                Dim grp As GeometryBase = ivRhObj.Geometry
                If grp IsNot Nothing Then Return grp.Duplicate()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a duplicate only when the object's geometry is a Point3dGrid.
    ''' </summary>
    Public Shared Function Grip(ByVal ivRhObj As RhinoObject) As Point3dGrid
        Try
            If ivRhObj IsNot Nothing Then
                Dim o As Point3dGrid = TryCast(ivRhObj.Geometry, Point3dGrid)
                If o IsNot Nothing Then Return o.Duplicate()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function Grip(ByVal ivGeoObj As GeometryBase) As Point3dGrid
        Try
            If ivGeoObj IsNot Nothing Then
                Dim o As Point3dGrid = TryCast(ivGeoObj, Point3dGrid)
                If o IsNot Nothing Then Return o.Duplicate()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a duplicate of Hatch geometry, leaving the document's hatch untouched.
    ''' </summary>
    Public Shared Function Hatch(ByVal ivRhObj As RhinoObject) As Hatch
        Try
            If ivRhObj IsNot Nothing Then
                Dim htc As Hatch = TryCast(ivRhObj.Geometry, Hatch)
                If htc IsNot Nothing Then Return htc.Duplicate()
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Shared Function Hatch(ByVal ivGeoObj As GeometryBase) As Hatch
        Try
            If ivGeoObj IsNot Nothing Then
                Dim htc As Hatch = TryCast(ivGeoObj, Hatch)
                If htc IsNot Nothing Then Return htc.Duplicate()
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the other functions, looks the object up in a document table instead of casting its
    ''' geometry, and the result is the table's own entry.
    ''' </summary>
    Public Shared Function InstanceDefinition(ByVal ivRhObj As RhinoObject) As InstanceDefinition
        Try

            If ivRhObj IsNot Nothing Then
                ' Only objects flagged as instance definition geometry are searched for; any other
                ' object returns Nothing without a scan.
                If ivRhObj.IsInstanceDefinitionGeometry Then

                    ' Uses the active document's table whatever document the object came from; if
                    ' no document is active, the resulting exception is caught and Nothing is
                    ' returned.
                    Dim iDfs As InstanceDefinitionTable = RhinoDoc.ActiveDoc.InstanceDefinitions

                    For Each iU As InstanceDefinition In iDfs
                        ' Matches the definition whose geometry holds an object of equal Id and
                        ' returns the table's own definition object, not a copy. The first match wins.
                        If iU.GetObjects().Any(Function(iO) iO.Id = ivRhObj.Id) Then Return iU

                    Next
                End If
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the cast geometry itself rather than a duplicate, so the result is the same object
    ''' the document object holds.
    ''' </summary>
    Public Shared Function InstanceReference(ByVal ivRhObj As RhinoObject) As InstanceReferenceGeometry
        Try
            If ivRhObj IsNot Nothing Then
                Dim irf As InstanceReferenceGeometry = TryCast(ivRhObj.Geometry, InstanceReferenceGeometry)
                If irf IsNot Nothing Then Return irf
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function InstanceReference(ByVal ivGeoObj As GeometryBase) As InstanceReferenceGeometry
        Try
            If ivGeoObj IsNot Nothing Then
                Dim irf As InstanceReferenceGeometry = TryCast(ivGeoObj, InstanceReferenceGeometry)
                If irf IsNot Nothing Then Return irf
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reuses Annotation, so the leader it returns is already a duplicate rather than the
    ''' document's own geometry.
    ''' </summary>
    Public Shared Function Leader(ByVal ivRhObj As RhinoObject) As Leader
        Try
            Dim leadr As AnnotationBase = Annotation(ivRhObj)

            If leadr IsNot Nothing Then
                ' CType throws when the annotation is not a Leader; the catch turns that into
                ' Nothing, so non-leaders end the same way a failed TryCast would.
                Dim lD As Leader = CType(leadr, Leader)
                If lD IsNot Nothing Then Return lD
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Duplicate is written without parentheses, which Visual Basic treats as the same call.
    ''' </summary>
    Public Shared Function Light(ByVal ivRhObj As RhinoObject) As Light
        Try
            If ivRhObj IsNot Nothing Then
                Dim lgt As Light = TryCast(ivRhObj.Geometry, Light)
                If lgt IsNot Nothing Then Return lgt.Duplicate
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function Light(ByVal ivGeoObj As GeometryBase) As Light
        Try
            If ivGeoObj IsNot Nothing Then
                Dim lgt As Light = TryCast(ivGeoObj, Light)
                If lgt IsNot Nothing Then Return lgt.Duplicate
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts only an open curve whose polyline form has exactly two points. For example, an open
    ''' straight curve from (0,0,0) to (5,0,0) gives a two-point polyline and a Line between those
    ''' points. A two-segment polyline has three points and returns Nothing.
    ''' </summary>
    Public Shared Function Line(ByVal ivRhObj As RhinoObject) As Global.Rhino.Geometry.Line
        Try
            If ivRhObj IsNot Nothing Then
                Dim crv As Global.Rhino.Geometry.Curve = TryCast(ivRhObj.Geometry, Global.Rhino.Geometry.Curve)

                ' Closed curves are rejected before the polyline test, so a closed shape never
                ' reaches TryGetPolyline.
                If crv Is Nothing OrElse crv.IsClosed Then Return Nothing

                Dim pln As Polyline = Nothing

                If Not crv.TryGetPolyline(pln) OrElse pln.Count <> 2 Then Return Nothing

                Return New Global.Rhino.Geometry.Line(pln(0), pln(1))
            End If
        Catch ex As Exception

        End Try
        ' Line is a structure, so Return Nothing gives its default value, with both endpoints at
        ' the origin.
        Return Nothing
    End Function

    ''' <summary>
    ''' DuplicateMesh gives the caller a separate mesh, so editing it leaves the document object
    ''' unchanged.
    ''' </summary>
    Public Shared Function Mesh(ByVal ivRhObj As RhinoObject) As Mesh
        Try
            If ivRhObj IsNot Nothing Then
                Dim obj As Mesh = TryCast(ivRhObj.Geometry, Mesh)
                If obj IsNot Nothing Then Return obj.DuplicateMesh()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function Mesh(ByVal ivGeoObj As GeometryBase) As Mesh
        Try
            If ivGeoObj IsNot Nothing Then
                Dim obj As Mesh = TryCast(ivGeoObj, Mesh)
                If obj IsNot Nothing Then Return obj.DuplicateMesh()
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a duplicate only when the geometry is a MorphControl.
    ''' </summary>
    Public Shared Function MorphControl(ByVal ivRhObj As RhinoObject) As MorphControl
        Try
            If ivRhObj IsNot Nothing Then
                Dim ob As MorphControl = TryCast(ivRhObj.Geometry, MorphControl)
                If ob IsNot Nothing Then Return ob.Duplicate
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function MorphControl(ByVal ivGeoObj As GeometryBase) As MorphControl
        Try
            If ivGeoObj IsNot Nothing Then
                Dim ob As MorphControl = TryCast(ivGeoObj, MorphControl)
                If ob IsNot Nothing Then Return ob.Duplicate
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps the object in a new ObjRef instead of copying its geometry, so the result points at
    ''' the same document object.
    ''' </summary>
    Public Shared Function ObjRef(ByVal ivRhObj As RhinoObject) As ObjRef
        Try
            If ivRhObj IsNot Nothing Then
                Dim ob As New ObjRef(ivRhObj)
                If ob IsNot Nothing Then Return ob
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the point's Location by value; because Point3d is a structure, Return Nothing gives
    ''' its default with all coordinates zero, so a non-point object yields the origin.
    ''' </summary>
    Public Shared Function Point3d(ByVal ivRhObj As RhinoObject) As Point3d
        Try
            If ivRhObj IsNot Nothing Then
                Dim pt3dObj As Point = TryCast(ivRhObj.Geometry, Point)
                If pt3dObj IsNot Nothing Then Return pt3dObj.Location
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function Point3d(ByVal ivGeoObj As GeometryBase) As Point3d
        Try
            If ivGeoObj IsNot Nothing Then
                Dim pt3dObj As Point = TryCast(ivGeoObj, Point)
                If pt3dObj IsNot Nothing Then Return pt3dObj.Location
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies through the PointCloud copy constructor, giving a new cloud that the caller can
    ''' change apart from the source.
    ''' </summary>
    Public Shared Function PointSet(ByVal ivRhObj As RhinoObject) As PointCloud
        Try
            If ivRhObj IsNot Nothing Then
                Dim obj As PointCloud = TryCast(ivRhObj.Geometry, PointCloud)
                If obj IsNot Nothing Then Return New PointCloud(obj)
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function PointSet(ByVal ivGeoObj As GeometryBase) As PointCloud
        Try
            If ivGeoObj IsNot Nothing Then
                Dim obj As PointCloud = TryCast(ivGeoObj, PointCloud)
                If obj IsNot Nothing Then Return New PointCloud(obj)
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Like InstanceReference, returns the cast object itself, not a duplicate, so the caller
    ''' shares the geometry with its source.
    ''' </summary>
    Public Shared Function SubD(ByVal ivRhObj As RhinoObject) As SubD
        Try
            If ivRhObj IsNot Nothing Then
                Dim sbD As SubD = TryCast(ivRhObj.Geometry, SubD)
                If sbD IsNot Nothing Then Return sbD
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Shared Function SubD(ByVal ivGeoObj As GeometryBase) As SubD
        Try
            If ivGeoObj IsNot Nothing Then
                Dim sbD As SubD = TryCast(ivGeoObj, SubD)
                If sbD IsNot Nothing Then Return sbD
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Any Surface subclass passes the cast, and a duplicate is returned.
    ''' </summary>
    Public Shared Function Surface(ByVal ivRhObj As RhinoObject) As Surface
        Try
            If ivRhObj IsNot Nothing Then
                Dim srf As Surface = TryCast(ivRhObj.Geometry, Surface)
                If srf IsNot Nothing Then Return srf.Duplicate
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function Surface(ByVal ivGeoObj As GeometryBase) As Surface
        Try
            If ivGeoObj IsNot Nothing Then
                Dim srf As Surface = TryCast(ivGeoObj, Surface)
                If srf IsNot Nothing Then Return srf.Duplicate
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a fresh dot from only the source's text and location, so other settings on the source
    ''' dot are not carried into the result.
    ''' </summary>
    Public Shared Function TextDot(ByVal ivRhObj As RhinoObject) As TextDot
        Try
            If ivRhObj IsNot Nothing Then
                Dim obj As TextDot = TryCast(ivRhObj.Geometry, TextDot)
                If obj IsNot Nothing Then Return New TextDot(obj.Text, obj.Point)
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same text-and-location rebuild as the RhinoObject overload, for bare geometry.
    ''' </summary>
    Public Shared Function TextDot(ByVal ivGeoObj As GeometryBase) As TextDot
        Try
            If ivGeoObj IsNot Nothing Then
                Dim obj As TextDot = TryCast(ivGeoObj, TextDot)
                If obj IsNot Nothing Then Return New TextDot(obj.Text, obj.Point)
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

End Class
