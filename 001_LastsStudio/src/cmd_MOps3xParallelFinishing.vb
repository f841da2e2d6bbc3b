' Defines the hidden lsMOps3xParallelFinishing command. It forwards its run and help requests to
' ls.Core.md_Plugin, passing EnglishName and Me.GetType.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The Guid gives this command a stable identity in Rhino. The Hidden style on the next line
''' excludes it from autocomplete while leaving it runnable by its full name.
''' </summary>
<System.Runtime.InteropServices.Guid("d48e39e2-a34e-48c7-92bf-b54c93ab0283")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOps3xParallelFinishing
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_MOps3xParallelFinishing
    Friend Shared ReadOnly Property Instance() As cmd_MOps3xParallelFinishing
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsMOps3xParallelFinishing"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
