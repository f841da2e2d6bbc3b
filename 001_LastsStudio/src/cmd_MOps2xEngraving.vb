' Defines the hidden lsMOps2xEngraving command. Its execution and help requests are delegated to
' ls.Core.md_Plugin, which is passed the command name and Me.GetType.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The fixed Guid is the command's identity in Rhino. The Hidden style on the following line
''' excludes it from command-line autocomplete, but it can still be run by its full name.
''' </summary>
<System.Runtime.InteropServices.Guid("27e35f42-8f05-4fee-80ac-d8595da610fa")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOps2xEngraving
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_MOps2xEngraving
    Friend Shared ReadOnly Property Instance() As cmd_MOps2xEngraving
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsMOps2xEngraving"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
