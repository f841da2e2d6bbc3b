' Defines the hidden lsMOps3xHorizontalRoughing command. Both running it and asking for its help
' are delegated to ls.Core.md_Plugin, which receives the command name and this class's type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("8111d8be-834b-47b1-a345-da18a3ae5f09")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOps3xHorizontalRoughing
    Inherits Command

    Sub New()
        ' Stores the object Rhino creates so that Instance can return it. Until then the shared
        ' field stays Nothing, and so does Instance.
        _instance = Me
    End Sub

    Private Shared _instance As cmd_MOps3xHorizontalRoughing
    Friend Shared ReadOnly Property Instance() As cmd_MOps3xHorizontalRoughing
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsMOps3xHorizontalRoughing"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
