' Defines the visible lsCurveMorph command. It hands both running and help over to
' ls.Core.md_Plugin, passing its EnglishName and Me.GetType.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("d23cbd92-f0f3-4ab5-bdba-bb80a94eae2d")>
<CommandStyle(Style.ScriptRunner)>
Public Class cmd_CurveMorph
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_CurveMorph
    Friend Shared ReadOnly Property Instance() As cmd_CurveMorph
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsCurveMorph"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        ' Passing Me.GetType rather than a fixed type means the shared handler receives
        ' cmd_CurveMorph, or a subclass if one is ever instantiated.
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
