' Defines the hidden lsMOps2xFacing command. It hands its run and help requests to
' ls.Core.md_Plugin, passing EnglishName and its runtime type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The Guid gives the command a stable identity in Rhino. The Hidden flag below keeps it out of
''' autocomplete, so users or scripts must enter its full name.
''' </summary>
<System.Runtime.InteropServices.Guid("57a77f6b-d94d-4d28-8a8e-e6eb0dfe6c37")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOps2xFacing
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_MOps2xFacing
    Friend Shared ReadOnly Property Instance() As cmd_MOps2xFacing
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsMOps2xFacing"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
