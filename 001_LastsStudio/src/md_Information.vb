Imports Rhino
Imports Rhino.Commands
Imports [lib].net
Imports [lib].rhino.net
Imports ls.Core.md_Plugin

Namespace Global.ls.Core

    ''' <summary>
    ''' The information commands: lsAbout, lsHelp and lsOptions. They run without a licence.
    ''' </summary>
    Friend Module md_Information

        ''' <summary>
        ''' Prints the product, licence and update state; the LicenseTools option opens the licence
        ''' tools window.
        ''' </summary>
        Friend Function About() As Result
            RhinoApp.WriteLine($"{AppInfo.Name} {AppInfo.AppVersion}")
            RhinoApp.WriteLine(AppInfo.Copyright)
            RhinoApp.WriteLine(AppInfo.ProductHome.AbsoluteUri)
            RhinoApp.WriteLine($"{T("License")}: {License.ValidationState} - {License.UserInfo}")
            ' The expiration date is shown only when licence validation succeeded.
            If License.ValidationState = obj_License.eValidationState.Success Then RhinoApp.WriteLine($"{T("Expiration date")}: {License.Properties.ExpirationDate:yyyy-MM-dd}")
            RhinoApp.WriteLine($"{T("Last update check")}: {Updates.CheckResult} {Updates.LastVersion}")
            ' AskOption gives 0 for the LicenseTools option. Enter or any other result skips the
            ' window and ends the command.
            If AskOption("Press Enter to close", {"LicenseTools"}) = 0 Then
                ' The licence tools window is modal, and Using disposes it once it is closed.
                Using vForm As New wf_LicenseTools(AppInfo, Dictionary)
                    vForm.ShowDialog()
                End Using
            End If
            Return Result.Success
        End Function

        Friend Function Help() As Result
            OpenAddress(AppInfo.ProductHelp)
            Return Result.Success
        End Function

        ''' <summary>
        ''' Language, days between update checks and the grading systems folder, saved as
        ''' settings; Enter ends the command.
        ''' </summary>
        Friend Function Options() As Result
            Dim vSettings = Lasts_Studio.My.Settings
            ' The loop runs until Enter ends it. Each change is saved at the end of its pass, so a
            ' later Cancel or Failure still keeps the earlier changes.
            Do
                Select Case AskOption("Option to change (Enter to finish)", {"Language", "UpdateCheckDays", "GradingFolder"})
                    Case 0
                        If Dictionary.AvailableLCIDs Is Nothing Then RhinoApp.WriteLine(T("No dictionary is available.")) : Return Result.Failure
                        ' vLanguages is built in the same order as AvailableLCIDs. The index found
                        ' for the typed name therefore picks the matching LCID below.
                        Dim vLanguages = Dictionary.AvailableLCIDs.Select(Function(l) New UI.LocalizeStringPair(New Globalization.CultureInfo(l).Name, obj_Dictionary.LCIDToString(l))).ToArray
                        RhinoApp.WriteLine(String.Join(", ", vLanguages.Select(Function(l) $"{l.English} ({l.Local})")))
                        Dim vName As String = New Globalization.CultureInfo(Dictionary.ActiveLCID).Name
                        If Not AskString("Language", vName) Then Return Result.Cancel
                        Dim vIndex = lib_UI.IndexOfLocalizeString(vLanguages, vName)
                        If vIndex < 0 Then RhinoApp.WriteLine($"{T("Unknown language")}: {vName}") : Return Result.Failure
                        Dim vLCID = Dictionary.AvailableLCIDs(vIndex)
                        ' SetActiveLanguage returns error text or Nothing. The setting changes
                        ' only after the switch has succeeded.
                        Dim vError = Dictionary.SetActiveLanguage(vLCID)
                        If vError IsNot Nothing Then RhinoApp.WriteLine(vError) : Return Result.Failure
                        vSettings.Language = vLCID
                    Case 1
                        ' The value is read into a Double because AskNumber asks for one. Negative
                        ' input is clamped to 0, and CInt rounds, so -3 becomes 0 and 7.6 becomes
                        ' 8.
                        Dim vDays As Double = vSettings.UpdateCheckDays
                        If Not AskNumber("Days between update checks", vDays) Then Return Result.Cancel
                        vSettings.UpdateCheckDays = CInt(Math.Max(0, vDays))
                    Case 2
                        Dim vFolder = GradingFolder()
                        If Not AskString("Grading systems folder", vFolder) Then Return Result.Cancel
                        ' A folder that does not exist returns before Save, so the stored folder
                        ' stays as it was.
                        If Not IO.Directory.Exists(vFolder) Then RhinoApp.WriteLine($"{T("Folder not found")}: {vFolder}") : Return Result.Failure
                        vSettings.GradingFolder = vFolder
                    Case Else
                        Return Result.Success
                End Select
                vSettings.Save()
                ' The echo calls GradingFolder(), so an empty setting shows the default folder it
                ' resolves to.
                RhinoApp.WriteLine($"{T("Language")}: {New Globalization.CultureInfo(Dictionary.ActiveLCID).Name}, {T("Days between update checks")}: {vSettings.UpdateCheckDays}, {T("Grading systems folder")}: {GradingFolder()}")
            Loop
        End Function

        ''' <summary>
        ''' The grading systems folder: the setting, or the Grading folder beside the plug-in.
        ''' </summary>
        Friend Function GradingFolder() As String
            Dim vFolder = Lasts_Studio.My.Settings.GradingFolder
            ' An empty or whitespace-only setting falls back to the Grading folder under the
            ' plug-in's location. For example, "" or "  " both give that default path.
            Return If(String.IsNullOrWhiteSpace(vFolder), IO.Path.Combine(AppInfo.Location.FullName, "Grading"), vFolder)
        End Function

    End Module

End Namespace
