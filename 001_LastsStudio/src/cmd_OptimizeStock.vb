' Defines the hidden lsOptimizeStock command. Its execution and help requests are delegated to
' ls.Core.md_Plugin, together with the command name and concrete type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The fixed Guid identifies the command to Rhino. The Hidden style below keeps it out of
''' autocomplete, so it is reached only by its full name or through scripts.
''' </summary>
<System.Runtime.InteropServices.Guid("af1f7dd0-b56c-485b-a23f-a1f0241c6e88")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_OptimizeStock
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_OptimizeStock
    Friend Shared ReadOnly Property Instance() As cmd_OptimizeStock
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsOptimizeStock"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
