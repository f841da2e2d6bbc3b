Imports Rhino
Imports Rhino.Commands
Imports Rhino.FileIO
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
            Try
                Dim vUri As New Uri($"{_AppInfo.ProductHelp.AbsoluteUri}/{ivEnglishName.ToLower}")
                RhinoApp.WriteLine(vUri.AbsoluteUri)
                Process.Start(vUri.AbsoluteUri)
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
                Case Else
                    RhinoApp.WriteLine($"{ivEnglishName}: {_Dictionary.Get("not available yet.")}")
                    Return Result.Failure
            End Select
        End Function
#End Region

    End Module

End Namespace
