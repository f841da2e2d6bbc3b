' Defines the hidden lsOptions command. It hands both running and help over to ls.Core.md_Plugin,
' passing its EnglishName and runtime type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("e8975928-f4b6-44c8-b27f-af8beeaeef2b")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_Options
    Inherits Command

    Sub New()
        ' Publishes the object Rhino constructs through Instance. A second construction would
        ' replace the stored reference.
        _instance = Me
    End Sub

    Private Shared _instance As cmd_Options
    Friend Shared ReadOnly Property Instance() As cmd_Options
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsOptions"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
