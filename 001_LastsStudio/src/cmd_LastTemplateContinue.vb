' Defines the hidden lsLastTemplateContinue command. It performs no work itself and sends both
' running and help to ls.Core.md_Plugin, together with its name and runtime type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The Guid identifies this command to Rhino, and the Hidden style below keeps it out of
''' autocomplete. Changing the Guid would register it as a new command.
''' </summary>
<System.Runtime.InteropServices.Guid("4f4c222d-42b4-43b6-8ede-250ce68d7418")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_LastTemplateContinue
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_LastTemplateContinue
    Friend Shared ReadOnly Property Instance() As cmd_LastTemplateContinue
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsLastTemplateContinue"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
