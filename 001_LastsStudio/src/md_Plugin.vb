Imports Rhino
Imports Rhino.Commands
Imports Rhino.FileIO
Imports Rhino.Geometry
Imports Rhino.PlugIns
Imports [lib].net
Imports [lib].rhino.net

Namespace Global.ls.Core

    ''' <summary>
    ''' The plug-in's core, called by LastsStudioPlugin and by every command: the load sequence,
    ''' the per-document data store, help and the licence gate in front of the commands.
    ''' </summary>
    Public Module md_Plugin

        Friend Const cProductName As String = "Lasts Studio"
        ''' <summary>
        ''' The Rhino version the plug-in is built for: same major, minor not above the host's.
        ''' </summary>
        Friend ReadOnly cRhinoVersion As New Version(8, 0)
        ''' <summary>
        ''' These commands run without a valid licence.
        ''' </summary>
        Private ReadOnly cFreeCommands As String() = {"lsAbout", "lsHelp", "lsOptions"}

        Private _AppInfo As obj_AppInfo
        Private _Dictionary As obj_Dictionary = obj_Dictionary.DefaultProperties
        Private _License As obj_License
        Private _Updates As obj_AppUpdates
        Private _Dockbar As obj_Dockbar
        Private ReadOnly _Stores As New Dictionary(Of RhinoDoc, XElement)

        Friend ReadOnly Property AppInfo As obj_AppInfo
            Get
                Return _AppInfo
            End Get
        End Property
        Friend ReadOnly Property Dictionary As obj_Dictionary
            Get
                Return _Dictionary
            End Get
        End Property
        Friend ReadOnly Property License As obj_License
            Get
                Return _License
            End Get
        End Property
        Friend ReadOnly Property Updates As obj_AppUpdates
            Get
                Return _Updates
            End Get
        End Property

#Region "Load and shutdown"
        ''' <summary>
        ''' Runs the load sequence: host version, app info, dictionary, user agreement, licence,
        ''' update check in the background and the Production Hub panel. The first failed step
        ''' fills errorMessage.
        ''' </summary>
        Public Function OnLoad(ivPlugIn As PlugIn, ByRef errorMessage As String, optPanelIcon As Drawing.Icon) As LoadReturnCode
            Try
                Using vRequirements As New obj_SystemRequirements(cRhinoVersion)
                    If Not vRequirements.IsValid Then errorMessage = $"{cProductName} requires Rhino {cRhinoVersion.Major} (service release {cRhinoVersion.Minor} or later)." : Exit Try
                End Using

                Dim vAssembly = ivPlugIn.GetType.Assembly
                Dim vAppData = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), cProductName.Replace(" ", ""))
                IO.Directory.CreateDirectory(vAppData)
                If Not obj_AppInfo.TryParse(New String() {
                        $"Type={obj_AppInfo.eAppType.Commercial}",
                        $"Id={vAssembly.GetCustomAttributes(GetType(Global.System.Runtime.InteropServices.GuidAttribute), False).Cast(Of Global.System.Runtime.InteropServices.GuidAttribute).First.Value}",
                        $"Organization={vAssembly.GetCustomAttributes(GetType(Reflection.AssemblyCompanyAttribute), False).Cast(Of Reflection.AssemblyCompanyAttribute).First.Company}",
                        $"Name={cProductName}",
                        $"Copyright={vAssembly.GetCustomAttributes(GetType(Reflection.AssemblyCopyrightAttribute), False).Cast(Of Reflection.AssemblyCopyrightAttribute).First.Copyright}",
                        $"AppVersion={vAssembly.GetName.Version}",
                        $"Location={IO.Path.GetDirectoryName(vAssembly.Location)}",
                        $"AppData={vAppData}",
                        $"Website={Lasts_Studio.My.Settings.Website}"}, _AppInfo) OrElse Not _AppInfo.IsValid Then
                    errorMessage = "Invalid application information." : Exit Try
                End If

                ' Without a dictionary file the English texts are used.
                Dim vError As String = Nothing
                _Dictionary = If(obj_Dictionary.Load(vError, _AppInfo.Location), obj_Dictionary.DefaultProperties)
                _Dictionary.SetActiveLanguage(Lasts_Studio.My.Settings.Language)

                If Not Lasts_Studio.My.Settings.UserAgreementAccepted Then
                    Using vForm As New wf_UserAgreement(_AppInfo, _Dictionary, IO.File.ReadAllLines(IO.Path.Combine(_AppInfo.Location.FullName, "UserAgreement.txt")))
                        If vForm.ShowDialog() <> DialogResult.OK Then errorMessage = _Dictionary.Get("The user agreement was not accepted.") : Exit Try
                    End Using
                    Lasts_Studio.My.Settings.UserAgreementAccepted = True
                    Lasts_Studio.My.Settings.Save()
                End If

                If Not obj_License.TryParse(New List(Of Object) From {Date.UtcNow.Ticks, _AppInfo, _Dictionary}, _License) Then
                    errorMessage = _Dictionary.Get("Unable to validate the license.") : Exit Try
                End If
                _License.UpdateState()

                _Updates = New obj_AppUpdates(_AppInfo, _Dictionary)
                Dim vUpdates = _Updates
                Task.Run(Function() vUpdates.CheckUpdates(Lasts_Studio.My.Settings.UpdateCheckDays))

                _Dockbar = New obj_Dockbar(ivPlugIn, GetType(Lasts_Studio.uc_ProductionHub).GUID, obj_Dockbar.ePanelMode.Sibling, GetType(Lasts_Studio.uc_ProductionHub), _Dictionary.Get("Production Hub"), optPanelIcon)
                Return LoadReturnCode.Success

            Catch ex As Exception
                errorMessage = ex.Message
            End Try
            Return LoadReturnCode.ErrorShowDialog
        End Function

        Public Sub OnShutdown()
            _License?.Dispose()
            _Updates?.Dispose()
            _Dockbar?.Dispose()
            _License = Nothing
            _Updates = Nothing
            _Dockbar = Nothing
        End Sub
#End Region

#Region "Document data"
        ''' <summary>
        ''' The plug-in data of a document (lasts, grading, template, production), created empty on
        ''' first use and saved with the document.
        ''' </summary>
        Friend Function Store(ivDoc As RhinoDoc) As XElement
            Dim vStore As XElement = Nothing
            If Not _Stores.TryGetValue(ivDoc, vStore) Then
                vStore = New XElement("LastsStudio")
                _Stores(ivDoc) = vStore
            End If
            Return vStore
        End Function

        ''' <summary>
        ''' Returns Nothing on success, else the error text.
        ''' </summary>
        Public Function WriteDocument(doc As RhinoDoc, archive As BinaryArchiveWriter, options As FileWriteOptions) As String
            Try
                archive.WriteString(Store(doc).ToString(SaveOptions.DisableFormatting))
                Return Nothing
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing on success, else the error text.
        ''' </summary>
        Public Function ReadDocument(doc As RhinoDoc, archive As BinaryArchiveReader, options As FileReadOptions) As String
            Try
                _Stores(doc) = XElement.Parse(archive.ReadString())
                Lasts_Studio.uc_ProductionHub.ShowStore(doc)
                Return Nothing
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function
#End Region

#Region "Commands"
        ''' <summary>
        ''' Opens the help page of a command and prints its address.
        ''' </summary>
        Public Sub OnHelp(ivEnglishName As String, ivType As Type)
            OpenAddress(New Uri($"{_AppInfo.ProductHelp.AbsoluteUri}/{ivEnglishName.ToLower}"))
        End Sub

        ''' <summary>
        ''' Prints an address and opens it in the browser, where there is one.
        ''' </summary>
        Friend Sub OpenAddress(ivUri As Uri)
            RhinoApp.WriteLine(ivUri.AbsoluteUri)
            Try
                Process.Start(ivUri.AbsoluteUri)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' The licence gate: lsAbout, lsHelp and lsOptions always run, every other command only
        ''' while the licence is valid. A refusal prints the licence's message and, in an
        ''' interactive run, offers the registration.
        ''' </summary>
        Public Function RunCommand(ivEnglishName As String, doc As RhinoDoc, mode As RunMode, ivType As Type) As Result
            Try
                If Not cFreeCommands.Contains(ivEnglishName) AndAlso (_License Is Nothing OrElse _License.ValidationState <> obj_License.eValidationState.Success) Then
                    RhinoApp.WriteLine(If(_License?.UserInfo, _Dictionary.Get("Unable to validate the license.")))
                    If mode = RunMode.Interactive AndAlso _License?.UserAction = obj_License.eUserAction.RegistrationRequired Then
                        Using vForm As New wf_UserRegistration(_License)
                            vForm.ShowDialog()
                        End Using
                    End If
                    Return Result.Failure
                End If
                Return Dispatch(ivEnglishName, doc, mode)
            Catch ex As Exception
                RhinoApp.WriteLine(ex.Message)
            End Try
            Return Result.Failure
        End Function

        ''' <summary>
        ''' Runs a command's work by its English name, behind the licence gate.
        ''' </summary>
        Friend Function Dispatch(ivEnglishName As String, doc As RhinoDoc, mode As RunMode) As Result
            Select Case ivEnglishName
                Case "lsAbout" : Return md_Information.About()
                Case "lsHelp" : Return md_Information.Help()
                Case "lsOptions" : Return md_Information.Options()
                Case "lsCreateLast" : Return md_LastGeometry.CreateLast(doc)
                Case "lsOrientByBottom" : Return md_LastGeometry.OrientByBottom(doc)
                Case "lsBottomUnroll" : Return md_LastGeometry.BottomUnroll(doc)
                Case "lsBottomFlow" : Return md_LastGeometry.BottomFlow(doc)
                Case "lsSurfaceFromBottom" : Return md_LastGeometry.SurfaceFromBottom(doc)
                Case "lsCurveMorph" : Return md_LastGeometry.CurveMorph(doc)
                Case "lsProjectMorph" : Return md_LastGeometry.ProjectMorph(doc)
                Case "lsWrapConeTop" : Return md_LastGeometry.WrapConeTop(doc)
                Case "lsGrading" : Return md_Grading.Grading(doc)
                Case "lsLastTemplate" : Return md_Grading.LastTemplate(doc)
                Case "lsLastTemplateContinue" : Return md_Grading.LastTemplateContinue(doc)
                Case "lsImportTemplate" : Return md_Grading.ImportTemplate(doc)
                Case "lsExportTemplate" : Return md_Grading.ExportTemplate(doc)
                Case "lsProductionHub" : Return md_Production.ProductionHub(doc)
                Case "lsMOpsTools" : Return md_Production.MOpsTools(doc)
                Case "lsMOpsWorkPlane" : Return md_Production.MOpsWorkPlane(doc)
                Case "lsAssignStock" : Return md_Production.AssignStock(doc)
                Case "lsOptimizeStock" : Return md_Production.OptimizeStock(doc)
                Case "lsAddStation" : Return md_Production.AddStation(doc)
                Case "lsRegenerate" : Return md_Production.Regenerate(doc)
                Case "lsRegenerateAll" : Return md_Production.RegenerateAll(doc)
                Case "lsPost" : Return md_Production.Post(doc)
                Case "lsROpsFusion" : Return md_ROperations.ROpsFusion(doc)
                Case "lsROpsInsertHelicoids" : Return md_ROperations.ROpsInsertHelicoids(doc)
                Case "lsROpsLaserEngraving" : Return md_ROperations.ROpsLaserEngraving(doc)
                Case "lsROpsResurface" : Return md_ROperations.ROpsResurface(doc)
                Case "lsROpsSawConeTop" : Return md_ROperations.ROpsSawConeTop(doc)
                Case "lsROpsScrewPlate" : Return md_ROperations.ROpsScrewPlate(doc)
                Case "lsIOpsInspect" : Return md_ROperations.IOpsInspect(doc)
                Case "lsMOps2xProfiling" : Return md_Machining.MOps2xProfiling(doc)
                Case "lsMOps2xPocketing" : Return md_Machining.MOps2xPocketing(doc)
                Case "lsMOps2xFacing" : Return md_Machining.MOps2xFacing(doc)
                Case "lsMOps2xFaceTop" : Return md_Machining.MOps2xFaceTop(doc)
                Case "lsMOps2xEngraving" : Return md_Machining.MOps2xEngraving(doc)
                Case "lsMOps2xHolePocketing" : Return md_Machining.MOps2xHolePocketing(doc)
                Case "lsMOps2xHoleProfiling" : Return md_Machining.MOps2xHoleProfiling(doc)
                Case "lsMOps2xKnifeCutting" : Return md_Machining.MOps2xKnifeCutting(doc)
                Case "lsMOps2xSawing" : Return md_Machining.MOps2xSawing(doc)
                Case "lsMOps3xHorizontalRoughing" : Return md_Machining.MOps3xHorizontalRoughing(doc)
                Case "lsMOps3xParallelFinishing" : Return md_Machining.MOps3xParallelFinishing(doc)
                Case "lsMOps3xProjectionPocketing" : Return md_Machining.MOps3xProjectionPocketing(doc)
                Case "lsMOps3xSpiralMachining" : Return md_Machining.MOps3xSpiralMachining(doc)
                Case "lsMOpsHolesDrill" : Return md_Machining.MOpsHolesDrill(doc)
                Case "lsMOpsHolesTap" : Return md_Machining.MOpsHolesTap(doc)
                Case Else
                    RhinoApp.WriteLine($"{ivEnglishName}: {_Dictionary.Get("not available yet.")}")
                    Return Result.Failure
            End Select
        End Function
#End Region

#Region "Command helpers"
        ''' <summary>
        ''' A text for the user, in the active language.
        ''' </summary>
        Friend Function T(ivEnglish As String) As String
            Return _Dictionary.Get(ivEnglish)
        End Function

        ''' <summary>
        ''' Asks for objects of the given types; Nothing when the user cancels.
        ''' </summary>
        Friend Function PickObjects(ivPrompt As String, ivFilter As DocObjects.ObjectType, Optional optMultiple As Boolean = False) As List(Of DocObjects.RhinoObject)
            Using vGet As New Input.Custom.GetObject()
                vGet.SetCommandPrompt(T(ivPrompt))
                vGet.GeometryFilter = ivFilter
                Dim vResult = vGet.GetMultiple(1, If(optMultiple, 0, 1))
                ' Picked objects are not preselected for the next prompt.
                RhinoDoc.ActiveDoc.Objects.UnselectAll()
                If vResult <> Input.GetResult.Object Then Return Nothing
                Return vGet.Objects.Select(Function(r) r.Object).ToList
            End Using
        End Function

        ''' <summary>
        ''' Asks for one curve and hands back a copy. Cancel when the user cancels, Failure when a
        ''' closed curve is asked for and the picked one is open.
        ''' </summary>
        Friend Function PickCurve(ivPrompt As String, ByRef iovCurve As Curve, Optional optClosed As Boolean = False) As Result
            Dim vPicked = PickObjects(ivPrompt, DocObjects.ObjectType.Curve)
            If vPicked Is Nothing Then Return Result.Cancel
            iovCurve = CType(vPicked(0).Geometry, Curve).DuplicateCurve
            If optClosed AndAlso Not iovCurve.IsClosed Then RhinoApp.WriteLine(T("The curve must be closed.")) : Return Result.Failure
            Return Result.Success
        End Function

        ''' <summary>
        ''' Asks for a number; Enter takes the value given. False when the user cancels.
        ''' </summary>
        Friend Function AskNumber(ivPrompt As String, ByRef iovValue As Double) As Boolean
            Using vGet As New Input.Custom.GetNumber()
                vGet.SetCommandPrompt(T(ivPrompt))
                vGet.SetDefaultNumber(iovValue)
                If vGet.Get() <> Input.GetResult.Number Then Return False
                iovValue = vGet.Number
                Return True
            End Using
        End Function

        ''' <summary>
        ''' Asks for a text; Enter takes the value given. False when the user cancels.
        ''' </summary>
        Friend Function AskString(ivPrompt As String, ByRef iovValue As String) As Boolean
            Using vGet As New Input.Custom.GetString()
                vGet.SetCommandPrompt(T(ivPrompt))
                If iovValue IsNot Nothing Then vGet.SetDefaultString(iovValue)
                If vGet.Get() <> Input.GetResult.String Then Return False
                iovValue = vGet.StringResult
                Return True
            End Using
        End Function

        ''' <summary>
        ''' Asks for one of the options and returns its index; -1 when the user cancels or presses
        ''' Enter.
        ''' </summary>
        Friend Function AskOption(ivPrompt As String, ivOptions As String()) As Integer
            Using vGet As New Input.Custom.GetOption()
                vGet.SetCommandPrompt(T(ivPrompt))
                For Each vOption In ivOptions
                    vGet.AddOption(vOption)
                Next
                If vGet.Get() <> Input.GetResult.Option Then Return -1
                Return vGet.OptionIndex - 1
            End Using
        End Function

        ''' <summary>
        ''' Adds geometry to the document on a layer below "Lasts Studio".
        ''' </summary>
        Friend Function AddToLayer(ivDoc As RhinoDoc, ivGeometry As GeometryBase, ivLayerPath As String, Optional optName As String = Nothing) As Guid
            Dim vAttributes As New DocObjects.ObjectAttributes With {.LayerIndex = lib_Layers.IndexOf($"{cProductName}::{ivLayerPath}")}
            If optName IsNot Nothing Then vAttributes.Name = optName
            Return ivDoc.Objects.Add(ivGeometry, vAttributes)
        End Function

        ''' <summary>
        ''' The element of the document's data store with this name, created when missing.
        ''' </summary>
        Friend Function StoreElement(ivDoc As RhinoDoc, ivName As String) As XElement
            Dim vElement = Store(ivDoc).Element(ivName)
            If vElement Is Nothing Then vElement = New XElement(ivName) : Store(ivDoc).Add(vElement)
            Return vElement
        End Function

        Friend Function AngleTolerance(ivDoc As RhinoDoc) As Double
            Return RhinoMath.ToDegrees(ivDoc.ModelAngleToleranceRadians)
        End Function
#End Region

    End Module

End Namespace
