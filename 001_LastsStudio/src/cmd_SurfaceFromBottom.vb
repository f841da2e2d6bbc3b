' Defines the visible lsSurfaceFromBottom command. Its run and help requests go to
' ls.Core.md_Plugin, which is passed the command name and this class's concrete type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System.Windows.Forms

<System.Runtime.InteropServices.Guid("1c17ca70-f2b5-4349-9eb0-c4136d8b7529")>
<CommandStyle(Style.ScriptRunner)>
Public Class cmd_SurfaceFromBottom
    Inherits Command

    Sub New()
        ' Keeps the object Rhino constructs so that other code in the assembly can reach it
        ' through the Friend Instance property. That property returns Nothing before construction.
        _instance = Me
    End Sub

    Private Shared _instance As cmd_SurfaceFromBottom
    Friend Shared ReadOnly Property Instance() As cmd_SurfaceFromBottom
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsSurfaceFromBottom"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
