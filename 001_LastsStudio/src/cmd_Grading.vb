' Defines the visible lsGrading command. Running it or asking for its help delegates to
' ls.Core.md_Plugin, which receives the command name and this class's type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("fdb10070-09a2-468c-b29d-3467544c6f27")>
<CommandStyle(Style.ScriptRunner)>
Public Class cmd_Grading
    Inherits Command

    Sub New()
        ' Saves the instance Rhino constructs so that other code can reach it through Instance.
        ' The property returns Nothing before that happens.
        _instance = Me
    End Sub

    Private Shared _instance As cmd_Grading
    Friend Shared ReadOnly Property Instance() As cmd_Grading
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsGrading"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
