Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports [lib].net
Imports [lib].rhino.net
Imports ls.Core.md_Plugin

Namespace Global.ls.Core

    ''' <summary>
    ''' Grading and last templates: graded copies of a last per size, and the template of a
    ''' last's measures that scales it to new ones.
    ''' </summary>
    Friend Module md_Grading

        ''' <summary>
        ''' Millimetres: dimensions at or below it are not graded, and scale factors are fitted to
        ''' it.
        ''' </summary>
        Private Const cTolerance As Double = 0.1
        ''' <summary>
        ''' The template's measures, asked in this order and applied to the last. The last's own
        ''' measures are the same names with "ref_" in front.
        ''' </summary>
        Private ReadOnly cMeasures As String() = {"size", "length", "width", "height"}

        ''' <summary>
        ''' Asks for a last made by lsCreateLast; Failure when the picked body is not one.
        ''' </summary>
        Private Function PickLast(ivDoc As RhinoDoc, ByRef iovBody As RhinoObject, ByRef iovRecord As XElement) As Result
            Dim vPicked = PickObjects("Select the last", ObjectType.Mesh Or ObjectType.Brep Or ObjectType.SubD)
            If vPicked Is Nothing Then Return Result.Cancel
            iovBody = vPicked(0)
            iovRecord = md_LastGeometry.LastRecord(ivDoc, iovBody.Id)
            If iovRecord Is Nothing Then RhinoApp.WriteLine(T("This is not a last: register it with lsCreateLast.")) : Return Result.Failure
            Return Result.Success
        End Function

        Private Function Num(ivValue As Double) As String
            Return ivValue.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The last's point that stays in place when it is scaled: the heel end of its bottom,
        ''' in the middle of its width.
        ''' </summary>
        Private Function ScalePlane(ivBody As RhinoObject) As Plane
            Dim vBox = ivBody.Geometry.GetBoundingBox(True)
            Return New Plane(New Point3d(vBox.Min.X, (vBox.Min.Y + vBox.Max.Y) / 2, vBox.Min.Z), Vector3d.XAxis, Vector3d.YAxis)
        End Function

#Region "Grading"
        ''' <summary>
        ''' Grades a last by a grading system of the grading folder or by a CSV file of sizes: one
        ''' scaled copy of the last (body and bottom) per size of the range, each on its own layer
        ''' and recorded as a grading group; the sizes can be exported as CSV.
        ''' </summary>
        Friend Function Grading(ivDoc As RhinoDoc) As Result
            Dim vBody As RhinoObject = Nothing
            Dim vRecord As XElement = Nothing
            Dim vPick = PickLast(ivDoc, vBody, vRecord)
            If vPick <> Result.Success Then Return vPick
            Dim vName = vRecord.@Name
            Dim vLWH As LWH = Nothing
            LWH.ParseXML(vRecord, vLWH)
            Dim vRange As New obj_GradingRange With {.Reference = CType(vRecord.Attribute("Size"), Double)}

            Dim vSystem As obj_GradingSystemItem = Nothing
            Dim vCSV As obj_GradingIO = Nothing
            Dim vType As obj_GradingIO.eGradingType
            Select Case AskOption("Grade by", {"System", "CSV"})
                Case 0
                    Dim vSystems = obj_GradingSystemList.ParseDirectory(New IO.DirectoryInfo(md_Information.GradingFolder()), True, Dictionary)
                    If vSystems.Count = 0 Then RhinoApp.WriteLine($"{T("No grading system in")} {md_Information.GradingFolder()}") : Return Result.Failure
                    Dim vNames = Enumerable.Range(0, vSystems.Count).Select(Function(i) vSystems(i).Name).ToList
                    RhinoApp.WriteLine($"{T("Grading systems")}: {String.Join(", ", vNames)}")
                    Dim vSystemName = vNames(0)
                    If Not AskString("Grading system", vSystemName) Then Return Result.Cancel
                    If vSystems.IndexOf(vSystemName) < 0 Then RhinoApp.WriteLine($"{T("Unknown grading system")}: {vSystemName}") : Return Result.Failure
                    vSystem = vSystems(vSystems.IndexOf(vSystemName))
                    Select Case AskOption("Grading method", {obj_GradingIO.eGradingType.LengthWidthHeight.ToString, obj_GradingIO.eGradingType.LengthBall.ToString})
                        Case 0 : vType = obj_GradingIO.eGradingType.LengthWidthHeight
                        Case 1 : vType = obj_GradingIO.eGradingType.LengthBall
                        Case Else : Return Result.Cancel
                    End Select
                Case 1
                    Dim vFile As String = Nothing
                    If Not AskString("CSV file", vFile) Then Return Result.Cancel
                    If Not IO.File.Exists(vFile) OrElse Not obj_GradingIO.ParseCSV(IO.File.ReadAllText(vFile), vCSV) Then RhinoApp.WriteLine($"{T("Not a grading CSV file")}: {vFile}") : Return Result.Failure
                    vType = vCSV.GradingType
                    vRange = New obj_GradingRange(vRange.Reference, vCSV.SizeRange.Start, vCSV.SizeRange.End, vCSV.SizeRange.Step)
                Case Else
                    Return Result.Cancel
            End Select

            ' By length and ball the graded measures are the lengths of the bottom length and
            ' ball girth curves, else the last's length, width and height.
            Dim vDimensions = vLWH
            Dim vCurves As New List(Of RhinoObject)
            If vType = obj_GradingIO.eGradingType.LengthBall Then
                For Each vPrompt In {"Select the bottom length curve", "Select the ball girth curve"}
                    Dim vCurve = PickObjects(vPrompt, ObjectType.Curve)
                    If vCurve Is Nothing Then Return Result.Cancel
                    vCurves.Add(vCurve(0))
                Next
                vDimensions = New LWH(CType(vCurves(0).Geometry, Curve).GetLength, CType(vCurves(1).Geometry, Curve).GetLength, vLWH.Height)
            End If

            Dim vReference = vRange.Reference, vStart = vRange.Start, vEnd = vRange.End, vStep = vRange.Step
            If Not AskNumber("Reference size", vReference) OrElse Not AskNumber("First size", vStart) OrElse
               Not AskNumber("Last size", vEnd) OrElse Not AskNumber("Size step", vStep) Then Return Result.Cancel
            vRange = New obj_GradingRange(vReference, vStart, vEnd, vStep)
            If Not vRange.IsValid Then RhinoApp.WriteLine($"{T("Invalid size range")}: {vRange.ToString(2)}") : Return Result.Failure
            If vSystem IsNot Nothing AndAlso ({vReference, vStart, vEnd}.Min < vSystem.Minimum OrElse {vReference, vStart, vEnd}.Max > vSystem.Maximum) Then
                RhinoApp.WriteLine($"{T("The size range lies outside the grading system")} {vSystem.Name} ({Num(vSystem.Minimum)} - {Num(vSystem.Maximum)})")
                Return Result.Failure
            End If

            Dim vIncrements = If(vCSV?.Increments, New LWH(0, 0, 0))
            Dim vSizes As obj_SizeList
            If vSystem IsNot Nothing AndAlso vSystem.Type = obj_GradingSystemItem.eType.Constant Then
                vIncrements = vSystem.Increments
                vSizes = lib_Grading.Grading_Compute(vRange, vDimensions, vIncrements, cTolerance)
            Else
                vSizes = lib_Grading.Grading_Compute(vRange, vDimensions, If(vSystem?.Sizes, vCSV.SizeList), cTolerance)
            End If
            If vSizes Is Nothing Then RhinoApp.WriteLine($"{T("No sizes for the range")} {vRange.ToString(2)}") : Return Result.Failure

            For i = 0 To vSizes.Count - 1
                Dim vDimension = vSizes(i).Dimensions
                If vType = obj_GradingIO.eGradingType.LengthBall Then
                    vSizes(i).Factors = lib_Grading.Grading_ComputeScaleFactors(vCurves(0), vDimension.Length, vCurves(1), vDimension.Width, cTolerance)
                    If Not vSizes(i).Factors.IsValid Then RhinoApp.WriteLine($"{T("No scale factors for size")} {Num(vSizes(i).Size)}") : Return Result.Failure
                Else
                    Dim vRatio = Function(a As Double, b As Double) If(b <= cTolerance, 1, a / b)
                    vSizes(i).Factors = New LWH(vRatio(vDimension.Length, vDimensions.Length), vRatio(vDimension.Width, vDimensions.Width), vRatio(vDimension.Height, vDimensions.Height))
                End If
            Next

            ' The last itself is the reference size; every other size gets a copy.
            Dim vPlane = ScalePlane(vBody)
            Dim vBottom = ivDoc.Objects.FindId(New Guid(vRecord.@Bottom))
            Dim vGroups = GradingGroups(ivDoc)
            For i = 0 To vSizes.Count - 1
                If vSizes(i).Size = vRange.Reference Then Continue For
                Dim vFactors = vSizes(i).Factors
                Dim vTransform = Transform.Scale(vPlane, vFactors.Length, vFactors.Width, vFactors.Height)
                Dim vIds As New List(Of Guid)
                For Each vObject In {vBody, vBottom}.Where(Function(o) o IsNot Nothing)
                    Dim vCopy = vObject.Geometry.Duplicate
                    vCopy.Transform(vTransform)
                    vIds.Add(AddToLayer(ivDoc, vCopy, $"Grading::{vName}::{Num(vSizes(i).Size)}"))
                Next
                Dim vGroup As New obj_GradingGroupItem With {.Name = $"{vName}::{Num(vSizes(i).Size)}", .Origin = vPlane.Origin, .Objects = vIds,
                                                             .ScaleInfo = New obj_GroupScaleInfo(obj_GroupScaleInfo.eScaleType.Custom, vFactors.Length)}
                ' Grading a size again replaces its group and the copies it recorded.
                Dim vOld = vGroups.IndexOf(vGroup.Name)
                If vOld >= 0 Then
                    vGroups(vOld).Objects.ForEach(Sub(id) ivDoc.Objects.Delete(id, True))
                    vGroups.UpdateAt(vOld, vGroup)
                Else
                    vGroups.Add(vGroup)
                End If
                Dim vBox = ivDoc.Objects.FindId(vIds(0)).Geometry.GetBoundingBox(True)
                RhinoApp.WriteLine($"{T("Size")} {Num(vSizes(i).Size)}: LWH {vBox.Max.X - vBox.Min.X:0.0} x {vBox.Max.Y - vBox.Min.Y:0.0} x {vBox.Max.Z - vBox.Min.Z:0.0}, {T("scale")} {vFactors.Length:0.0000} x {vFactors.Width:0.0000} x {vFactors.Height:0.0000}")
            Next
            Dim vElement = StoreElement(ivDoc, "Grading")
            vElement.RemoveAll()
            vElement.Add(vGroups.ToXElement(3))
            RhinoApp.WriteLine($"{vSizes.Count - 1} {T("graded copies on")} {cProductName}::Grading::{vName}")

            Dim vCSVFile As String = Nothing
            If AskOption("Press Enter to finish", {"ExportCSV"}) = 0 AndAlso AskString("CSV file", vCSVFile) Then
                Using vIO As New obj_GradingIO(vType, vDimensions, vRange, vIncrements, vSizes)
                    IO.File.WriteAllText(vCSVFile, vIO.ToCSV(3, ";"))
                End Using
                RhinoApp.WriteLine($"{T("Sizes exported to")} {IO.Path.GetFullPath(vCSVFile)}")
            End If
            Return Result.Success
        End Function

        ''' <summary>
        ''' The grading groups kept in the document's data store.
        ''' </summary>
        Friend Function GradingGroups(ivDoc As RhinoDoc) As obj_GradingGroupList
            Dim vGroups As obj_GradingGroupList = Nothing
            If obj_GradingGroupList.ParseXML(StoreElement(ivDoc, "Grading"), vGroups) Then Return vGroups
            Return New obj_GradingGroupList
        End Function
#End Region

#Region "Templates"
        ''' <summary>
        ''' Builds the template of a last: its measures (ref_size, ref_length, ...) and the new
        ''' ones, which follow the size by default. Asks the new values and stores the template;
        ''' Pause stores it with the values still to ask.
        ''' </summary>
        Friend Function LastTemplate(ivDoc As RhinoDoc) As Result
            Dim vBody As RhinoObject = Nothing
            Dim vRecord As XElement = Nothing
            Dim vPick = PickLast(ivDoc, vBody, vRecord)
            If vPick <> Result.Success Then Return vPick

            Dim vList As New obj_RuntimeVariableList
            SetLastMeasures(vList, vRecord)
            vList.AddOrUpdate("size", "[ref_size]", False)
            vList.AddOrUpdate("length", "{MATH:[ref_length]*[size]/[ref_size]}", False)
            vList.AddOrUpdate("width", "{MATH:[ref_width]*[length]/[ref_length]}", False)
            vList.AddOrUpdate("height", "{MATH:[ref_height]*[length]/[ref_length]}", False)
            Return AskAndStore(ivDoc, vList, vBody.Id, 0, False)
        End Function

        ''' <summary>
        ''' Resumes the stored template: asks the values still to ask, evaluates them and scales
        ''' the last to the measures.
        ''' </summary>
        Friend Function LastTemplateContinue(ivDoc As RhinoDoc) As Result
            Dim vList As obj_RuntimeVariableList = Nothing
            Dim vElement = StoredTemplate(ivDoc, vList)
            If vElement Is Nothing Then Return Result.Failure
            Dim vBody = ivDoc.Objects.FindId(New Guid(vElement.@Last))
            If vBody Is Nothing OrElse md_LastGeometry.LastRecord(ivDoc, vBody.Id) Is Nothing Then RhinoApp.WriteLine(T("The last of the template is not in the document.")) : Return Result.Failure
            Return AskAndStore(ivDoc, vList, vBody.Id, CInt(vElement.@Next), True)
        End Function

        ''' <summary>
        ''' Asks the values from ivNext on, evaluates and stores the template; once every value is
        ''' given and ivApply is set, scales the last to the measures and records them.
        ''' </summary>
        Private Function AskAndStore(ivDoc As RhinoDoc, ivList As obj_RuntimeVariableList, ivLastId As Guid, ivNext As Integer, ivApply As Boolean) As Result
            Dim vNext = ivNext
            Dim vResult = AskValues(ivList, vNext)
            If vResult <> Result.Success Then Return vResult
            ivList.UpdateRuntimeValues()
            Dim vValues = cMeasures.Select(Function(m) ivList(ivList.IndexOf(m)).RuntimeValue).ToArray
            RhinoApp.WriteLine(String.Join(", ", cMeasures.Select(Function(m, i) $"[{m}] = {vValues(i)}")))

            If ivApply AndAlso vNext = cMeasures.Length Then
                Dim vMeasures(cMeasures.Length - 1) As Double
                For i = 0 To cMeasures.Length - 1
                    If Not lib_Parse.DoubleTryParse(vValues(i), vMeasures(i)) OrElse vMeasures(i) <= 0 Then
                        RhinoApp.WriteLine($"{T("Not a measure")}: [{cMeasures(i)}] = {vValues(i)}") : Return Result.Failure
                    End If
                Next
                Dim vBody = ivDoc.Objects.FindId(ivLastId)
                Dim vRecord = md_LastGeometry.LastRecord(ivDoc, ivLastId)
                Dim vBox = vBody.Geometry.GetBoundingBox(True)
                Dim vTransform = Transform.Scale(ScalePlane(vBody), vMeasures(1) / (vBox.Max.X - vBox.Min.X), vMeasures(2) / (vBox.Max.Y - vBox.Min.Y), vMeasures(3) / (vBox.Max.Z - vBox.Min.Z))
                For Each vId In {ivLastId, New Guid(vRecord.@Bottom)}
                    ivDoc.Objects.Transform(vId, vTransform, True)
                Next
                Dim vLWH As New LWH(vMeasures(1), vMeasures(2), vMeasures(3))
                vRecord.SetAttributeValue("Size", vMeasures(0))
                vRecord.Element(vLWH.GetType.Name)?.Remove()
                vRecord.Add(vLWH.ToXElement(3))
                RhinoApp.WriteLine($"{vRecord.@Name}: {T("Size")} {Num(vMeasures(0))}, LWH {vLWH.Length:0.0} x {vLWH.Width:0.0} x {vLWH.Height:0.0}")
            ElseIf vNext < cMeasures.Length Then
                RhinoApp.WriteLine($"{T("Template stored: lsLastTemplateContinue asks from")} [{cMeasures(vNext)}]")
            Else
                RhinoApp.WriteLine(T("Template stored: lsLastTemplateContinue applies it."))
            End If

            StoreTemplate(ivDoc, ivList, ivLastId, vNext)
            Return Result.Success
        End Function

        ''' <summary>
        ''' Keeps the template in the document's data store with its last and the index of the
        ''' measure to ask next.
        ''' </summary>
        Private Sub StoreTemplate(ivDoc As RhinoDoc, ivList As obj_RuntimeVariableList, ivLastId As Guid, ivNext As Integer)
            Dim vElement = StoreElement(ivDoc, "Template")
            vElement.RemoveAll()
            vElement.SetAttributeValue("Last", ivLastId)
            vElement.SetAttributeValue("Next", ivNext)
            vElement.Add(ivList.ToXElement)
        End Sub

        ''' <summary>
        ''' The last's own measures, from its record, as read-only variables.
        ''' </summary>
        Private Sub SetLastMeasures(ivList As obj_RuntimeVariableList, ivRecord As XElement)
            Dim vLWH As LWH = Nothing
            LWH.ParseXML(ivRecord, vLWH)
            Dim vValues = {CType(ivRecord.Attribute("Size"), Double), vLWH.Length, vLWH.Width, vLWH.Height}
            For i = 0 To cMeasures.Length - 1
                ivList.AddOrUpdate($"ref_{cMeasures(i)}", Num(vValues(i)), True)
            Next
        End Sub

        ''' <summary>
        ''' Asks the measures' values from iovNext on; Enter keeps a value, the Pause option stops
        ''' with iovNext at the value to ask next.
        ''' </summary>
        Private Function AskValues(ivList As obj_RuntimeVariableList, ByRef iovNext As Integer) As Result
            While iovNext < cMeasures.Length
                Dim vIndex = ivList.IndexOf(cMeasures(iovNext))
                If vIndex < 0 Then RhinoApp.WriteLine($"{T("Unknown variable")}: [{cMeasures(iovNext)}]") : Return Result.Failure
                Dim vItem = ivList(vIndex)
                Using vGet As New Input.Custom.GetString()
                    vGet.SetCommandPrompt($"{T("Value of")} [{vItem.Name}]")
                    vGet.SetDefaultString(vItem.Value)
                    vGet.AddOption("Pause")
                    Select Case vGet.Get()
                        Case Input.GetResult.Option : Return Result.Success
                        Case Input.GetResult.String
                        Case Else : Return Result.Cancel
                    End Select
                    If Not ReferencesValid(ivList, vItem.Name, vGet.StringResult) Then Return Result.Failure
                    vItem.Value = vGet.StringResult
                End Using
                iovNext += 1
            End While
            Return Result.Success
        End Function

        ''' <summary>
        ''' True when every [variable] of the value, and of the values it refers to, is in the
        ''' template and none leads back to ivName (its evaluation would never end); else prints
        ''' why.
        ''' </summary>
        Private Function ReferencesValid(ivList As obj_RuntimeVariableList, ivName As String, ivValue As String) As Boolean
            Dim vSeen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim vOpen As New Stack(Of String)
            vOpen.Push(ivValue)
            While vOpen.Count > 0
                For Each vMatch As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(vOpen.Pop, "\[[^\[\]]+\]")
                    Dim vIndex = ivList.IndexOf(vMatch.Value)
                    If vIndex < 0 Then RhinoApp.WriteLine($"{T("Unknown variable")}: {vMatch.Value}") : Return False
                    If String.Equals(ivList(vIndex).Name, ivName, StringComparison.OrdinalIgnoreCase) Then RhinoApp.WriteLine($"{T("The value refers back to")} [{ivName}]") : Return False
                    If vSeen.Add(ivList(vIndex).Name) Then vOpen.Push(ivList(vIndex).Value)
                Next
            End While
            Return True
        End Function

        ''' <summary>
        ''' The stored template element and its variables; Nothing, with a message, when no
        ''' template is stored.
        ''' </summary>
        Private Function StoredTemplate(ivDoc As RhinoDoc, ByRef iovList As obj_RuntimeVariableList) As XElement
            Dim vElement = Store(ivDoc).Element("Template")
            If vElement Is Nothing OrElse Not obj_RuntimeVariableList.ParseXML(vElement, iovList) Then
                RhinoApp.WriteLine(T("No template is stored: run lsLastTemplate or lsImportTemplate first."))
                Return Nothing
            End If
            Return vElement
        End Function

        ''' <summary>
        ''' Writes the stored template to an XML file, or packed in a .zip.
        ''' </summary>
        Friend Function ExportTemplate(ivDoc As RhinoDoc) As Result
            Dim vList As obj_RuntimeVariableList = Nothing
            If StoredTemplate(ivDoc, vList) Is Nothing Then Return Result.Failure
            Dim vFile As String = Nothing
            If Not AskString("Template file", vFile) Then Return Result.Cancel
            vFile = IO.Path.GetFullPath(vFile)
            If IO.Path.GetExtension(vFile).Equals(".zip", StringComparison.OrdinalIgnoreCase) Then
                ' obj_Zip names the archive after the file it packs.
                Dim vFolder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N")))
                Dim vXml As New IO.FileInfo(IO.Path.Combine(vFolder.FullName, IO.Path.GetFileNameWithoutExtension(vFile) & ".xml"))
                IO.File.WriteAllText(vXml.FullName, vList.ToXML)
                Dim vZip = obj_Zip.CompressTo(vXml, New IO.DirectoryInfo(IO.Path.GetDirectoryName(vFile)), True)
                vFolder.Delete(True)
                If vZip Is Nothing Then RhinoApp.WriteLine($"{T("The file could not be written")}: {vFile}") : Return Result.Failure
            Else
                IO.File.WriteAllText(vFile, vList.ToXML)
            End If
            RhinoApp.WriteLine($"{T("Template exported to")} {vFile}")
            Return Result.Success
        End Function

        ''' <summary>
        ''' Reads a template from an XML file (or the XML file in a .zip) for a picked last: the
        ''' last's measures replace the file's, and lsLastTemplateContinue asks every value.
        ''' </summary>
        Friend Function ImportTemplate(ivDoc As RhinoDoc) As Result
            Dim vFile As String = Nothing
            If Not AskString("Template file", vFile) Then Return Result.Cancel
            Dim vList As obj_RuntimeVariableList = Nothing
            Try
                Dim vText As String = Nothing
                If IO.Path.GetExtension(vFile).Equals(".zip", StringComparison.OrdinalIgnoreCase) Then
                    Dim vFolder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N")))
                    If obj_Zip.DecompressTo(vFile, vFolder) Then vText = IO.File.ReadAllText(vFolder.GetFiles("*.xml").First.FullName)
                    vFolder.Delete(True)
                Else
                    vText = IO.File.ReadAllText(vFile)
                End If
                obj_RuntimeVariableList.ParseXML(XElement.Parse(vText), vList)
            Catch ex As Exception
            End Try
            If vList Is Nothing Then RhinoApp.WriteLine($"{T("Not a template file")}: {vFile}") : Return Result.Failure

            Dim vBody As RhinoObject = Nothing
            Dim vRecord As XElement = Nothing
            Dim vPick = PickLast(ivDoc, vBody, vRecord)
            If vPick <> Result.Success Then Return vPick
            SetLastMeasures(vList, vRecord)
            For i = 0 To vList.Count - 1
                If Not ReferencesValid(vList, vList(i).Name, vList(i).Value) Then Return Result.Failure
            Next
            StoreTemplate(ivDoc, vList, vBody.Id, 0)
            RhinoApp.WriteLine($"{vList.Count} {T("variables imported: lsLastTemplateContinue asks their values.")}")
            Return Result.Success
        End Function
#End Region

    End Module

End Namespace
