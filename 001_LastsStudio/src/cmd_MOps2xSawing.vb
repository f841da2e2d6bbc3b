' Defines the hidden lsMOps2xSawing command. Its execution and help requests are passed to
' ls.Core.md_Plugin, keyed by name and concrete type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The fixed Guid identifies the command to Rhino. The Hidden flag below keeps it out of
''' autocomplete, so it has to be typed in full or called from a script.
''' </summary>
<System.Runtime.InteropServices.Guid("193e6952-c37d-4d5f-8c20-0148e7f24fed")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOps2xSawing
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_MOps2xSawing
    Friend Shared ReadOnly Property Instance() As cmd_MOps2xSawing
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsMOps2xSawing"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
