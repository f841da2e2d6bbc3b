' Defines the visible lsProductionHub command. It delegates its run and help requests to
' ls.Core.md_Plugin, identified by EnglishName and Me.GetType.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The Guid ties this command's identity in Rhino to this class. Without the Hidden style, the
''' command appears in command-line autocomplete.
''' </summary>
<System.Runtime.InteropServices.Guid("3e4fb6fe-68c1-4dd6-90a2-c449026f88bd")>
<CommandStyle(Style.ScriptRunner)>
Public Class cmd_ProductionHub
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_ProductionHub
    Friend Shared ReadOnly Property Instance() As cmd_ProductionHub
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsProductionHub"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
