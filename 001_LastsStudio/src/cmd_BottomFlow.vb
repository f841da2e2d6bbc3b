' Defines the visible lsBottomFlow command. It sends its run and help requests to the shared
' ls.Core.md_Plugin entry points and identifies itself by EnglishName and Me.GetType.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("fd2f30a4-0135-46f8-8350-205811d0953c")>
<CommandStyle(Style.ScriptRunner)>
Public Class cmd_BottomFlow
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_BottomFlow
    Friend Shared ReadOnly Property Instance() As cmd_BottomFlow
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsBottomFlow"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        ' Returns whatever Result the shared handler produces, so success, cancel or failure is
        ' decided there and not in this class.
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
