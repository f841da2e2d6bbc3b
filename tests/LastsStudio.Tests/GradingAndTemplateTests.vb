''' <summary>
''' Grading and last templates, run through md_Plugin's dispatch behind the licence gate on the
''' last "Derby 42" (body 265 x 100 x 120).
''' </summary>
<Collection("PlugIn")>
Public Class GradingAndTemplateTests

    Private ReadOnly _Fixture As PlugInFixture

    Public Sub New(ivFixture As PlugInFixture)
        _Fixture = ivFixture
    End Sub

    ''' <summary>
    ''' Every caller starts from this last, so the grading and template expectations use its body of
    ''' 265 x 100 x 120 and its size 42 as the base. The assert stops the test at once if the last
    ''' cannot be registered.
    ''' </summary>
    Private Shared Function NewLast() As RhinoDoc
        Dim vDoc = PlugInFixture.NewLastDocument()
        Assert.Equal(Result.Success, PlugInFixture.Run("lsCreateLast", "body bottom ""Derby 42"" 42"))
        Return vDoc
    End Function

    ''' <summary>
    ''' The bounding box is computed with accuracy on (True), so its extents give the body's length,
    ''' width and height directly.
    ''' </summary>
    Private Shared Function BodySize(ivDoc As RhinoDoc) As Vector3d
        Dim vBox = PlugInFixture.Named(ivDoc, "body").Geometry.GetBoundingBox(True)
        Return vBox.Max - vBox.Min
    End Function

    ''' <summary>
    ''' Reads the template back the way the plug-in stores it, as the Template element of the
    ''' document's store. The assert fails the test if that element cannot be parsed into a variable
    ''' list.
    ''' </summary>
    Private Shared Function StoredTemplate(ivDoc As RhinoDoc) As [lib].net.obj_RuntimeVariableList
        Dim vList As [lib].net.obj_RuntimeVariableList = Nothing
        ' ParseXML fills vList by reference and returns whether parsing succeeded.
        Assert.True([lib].net.obj_RuntimeVariableList.ParseXML(md_Plugin.Store(ivDoc).Element("Template"), vList))
        Return vList
    End Function

    <Fact>
    Public Sub Grading_CopiesFollowTheSystemIncrements()
        Dim vDoc = NewLast()
        ' The "N" GUID format makes a unique name of bare hex digits. Each run then writes its own
        ' file, which the Finally block removes even when an assert fails.
        Dim vCsv = Path.Combine(Path.GetTempPath, $"ls_sizes_{Guid.NewGuid:N}.csv")
        Try
            ' The last is graded with the system "Paris point" in length, width and height, from
            ' base size 42 over sizes 40 to 44 in steps of 1. The sizes are also exported to the
            ' CSV file.
            Assert.Equal(Result.Success, PlugInFixture.Run("lsGrading", $"body System ""Paris point"" LengthWidthHeight 42 40 44 1 ExportCSV ""{vCsv}"""))
            ' The system file is read from the grading folder, so the expected sizes follow its
            ' increments rather than fixed numbers.
            Dim vSystem = [lib].rhino.net.obj_GradingSystemItem.ParseFile(New FileInfo(Path.Combine(md_Information.GradingFolder(), "Paris point.gsi.xml")))
            ' The base size 42 has no copy, so only the other four sizes are checked.
            For Each vSize In {40, 41, 43, 44}
                Dim vCopies = PlugInFixture.OnLayer(vDoc, $"Lasts Studio::Grading::Derby 42::{vSize}")
                ' Each size layer holds two objects, and the mesh among them is the one measured.
                Assert.Equal(2, vCopies.Count)
                Dim vBox = vCopies.First(Function(o) TypeOf o.Geometry Is Mesh).Geometry.GetBoundingBox(True)
                ' Length grows linearly from the base. For size 44 the expected length is 265 + 2
                ' × the length increment, and for size 40 two increments are taken off. The check
                ' uses 2 decimal places.
                Assert.Equal(265 + (vSize - 42) * vSystem.Increments.Length, vBox.Max.X - vBox.Min.X, 2)
                Assert.Equal(100 + (vSize - 42) * vSystem.Increments.Width, vBox.Max.Y - vBox.Min.Y, 2)
            Next
            ' There is one group per graded copy, so four groups for the four sizes other than 42.
            Assert.Equal(4, md_Grading.GradingGroups(vDoc).Count)
            Dim vIO As [lib].rhino.net.obj_GradingIO = Nothing
            Assert.True([lib].rhino.net.obj_GradingIO.ParseCSV(File.ReadAllText(vCsv), vIO))
            ' The CSV lists all five sizes, 40 to 44, including the base.
            Assert.Equal(5, vIO.SizeList.Count)
        Finally
            File.Delete(vCsv)
        End Try
    End Sub

    <Fact>
    Public Sub Grading_RefusesARangeOutsideTheSystem()
        Dim vDoc = NewLast()
        Dim vPrinted As String = Nothing
        ' A lower bound of 10 falls outside the system, so the command fails before grading.
        Assert.Equal(Result.Failure, PlugInFixture.Run("lsGrading", "body System ""Paris point"" LengthWidthHeight 42 10 44 1", vPrinted))
        Assert.Contains("The size range lies outside the grading system Paris point", vPrinted)
        ' The object count stays that of the freshly created last, so a refused range adds no
        ' copies.
        Assert.Equal(3, vDoc.Objects.Count)
    End Sub

    <Fact>
    Public Sub LastTemplate_StoresTheValuesGivenAndPauses()
        Dim vDoc = NewLast()
        ' Size 43 is entered, and Pause stops the template before its measures are asked.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsLastTemplate", "body 43 Pause"))
        Dim vElement = md_Plugin.Store(vDoc).Element("Template")
        ' After the pause the stored Next attribute reads "1", the point from which
        ' lsLastTemplateContinue carries on.
        Assert.Equal("1", vElement.@Next)
        Dim vList = StoredTemplate(vDoc)
        Assert.Equal("43", vList(vList.IndexOf("size")).Value)
        ' ref_length is not typed in. It holds the body's measured length, 265.
        Assert.Equal("265", vList(vList.IndexOf("ref_length")).Value)
        ' Read back, the variables keep their ids.
        Assert.Equal(vElement.Descendants("Id").First.Value, vList(0).Id.ToString)
    End Sub

    <Fact>
    Public Sub LastTemplate_RefusesAnUnknownVariable()
        Dim vDoc = NewLast()
        Dim vPrinted As String = Nothing
        ' The formula names [girth], which is not a template variable. The command therefore fails
        ' and stores no Template element.
        Assert.Equal(Result.Failure, PlugInFixture.Run("lsLastTemplate", "body _Enter ""{MATH:[girth]*0.3}""", vPrinted))
        Assert.Contains("Unknown variable: [girth]", vPrinted)
        Assert.Null(md_Plugin.Store(vDoc).Element("Template"))
    End Sub

    <Fact>
    Public Sub LastTemplateContinue_ScalesTheLastToTheMeasures()
        Dim vDoc = NewLast()
        Assert.Equal(Result.Success, PlugInFixture.Run("lsLastTemplate", "body 43 Pause"))
        ' The first and last Enter accept the offered values, and 104 is typed for the width.
        Assert.Equal(Result.Success, PlugInFixture.Run("lsLastTemplateContinue", "_Enter 104 _Enter"))
        Dim vSize = BodySize(vDoc)
        ' Length and height scale by 43/42: 265 × 43 / 42 ≈ 271.310 and 120 × 43 / 42 ≈ 122.857.
        ' Width is set outright to 104.
        Assert.Equal(265 * 43 / 42, vSize.X, 3)
        Assert.Equal(104, vSize.Y, 3)
        Assert.Equal(120 * 43 / 42, vSize.Z, 3)
        ' The last's record in the store takes the new size, so later commands see 43.
        Assert.Equal("43", md_LastGeometry.LastRecord(vDoc, PlugInFixture.Named(vDoc, "body").Id).@Size)
    End Sub

    <Fact>
    Public Sub ExportAndImportTemplate_CarryTheTemplateThroughAZip()
        Dim vZip = Path.Combine(Path.GetTempPath, $"ls_template_{Guid.NewGuid:N}.zip")
        Try
            ' The first document's template holds size 44 and width 90, and the export writes it
            ' to the zip.
            NewLast()
            Assert.Equal(Result.Success, PlugInFixture.Run("lsLastTemplate", "body 44 _Enter 90 _Enter"))
            Assert.Equal(Result.Success, PlugInFixture.Run("lsExportTemplate", $"""{vZip}"""))
            ' The import targets a second, fresh last, so the values can only have come through
            ' the zip.
            Dim vDoc = NewLast()
            Assert.Equal(Result.Success, PlugInFixture.Run("lsImportTemplate", $"""{vZip}"" body"))
            Dim vList = StoredTemplate(vDoc)
            Assert.Equal("44", vList(vList.IndexOf("size")).Value)
            Assert.Equal("90", vList(vList.IndexOf("width")).Value)
            ' Four Enters accept the imported values. Length scales to 265 × 44 / 42 ≈ 277.619 and
            ' width becomes 90.
            Assert.Equal(Result.Success, PlugInFixture.Run("lsLastTemplateContinue", "_Enter _Enter _Enter _Enter"))
            Assert.Equal(265 * 44 / 42, BodySize(vDoc).X, 3)
            Assert.Equal(90, BodySize(vDoc).Y, 3)
        Finally
            File.Delete(vZip)
        End Try
    End Sub

End Class
