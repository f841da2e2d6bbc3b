' Defines the visible lsProjectMorph command. Both execution and help are forwarded to
' ls.Core.md_Plugin, along with its name and runtime type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("3cdfe143-67cb-4db8-93d0-fa606e0172da")>
<CommandStyle(Style.ScriptRunner)>
Public Class cmd_ProjectMorph
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_ProjectMorph
    Friend Shared ReadOnly Property Instance() As cmd_ProjectMorph
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsProjectMorph"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        ' The Result returned by the shared handler is passed back to Rhino unchanged, so this
        ' class adds no outcome logic of its own.
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
