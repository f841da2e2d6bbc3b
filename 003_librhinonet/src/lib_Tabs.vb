' Runs a list of Rhino command scripts for a UI sender, returning Nothing on success or the
' exception message on failure.
Imports Rhino
Imports Rhino.UI

Public NotInheritable Class lib_Tabs

    ''' <summary>
    ''' sender is late-bound; its Owner is disabled and re-enabled before the scripts run in list
    ''' order.
    ''' </summary>
    Public Shared Function CommandFromTab(sender As Object, ivCmds As List(Of String)) As String
        Try
            With sender
                .Owner.Enabled = False
                .Owner.Enabled = True

                For ccommand As Integer = 0 To ivCmds.Count - 1
                    RhinoApp.RunScript(ivCmds(ccommand), False)
                Next

                RhinoApp.SetFocusToMainWindow()
            End With
            Return Nothing
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
