' Defines the hidden lsMOps2xFaceTop command. Both running it and asking for its help go to
' ls.Core.md_Plugin, identified by the command's name and concrete type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("2dba09e8-081f-4717-913f-e89a30be8d96")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOps2xFaceTop
    Inherits Command

    Sub New()
        ' Records the object Rhino constructs in the shared field. Instance returns Nothing until
        ' this constructor has run.
        _instance = Me
    End Sub

    Private Shared _instance As cmd_MOps2xFaceTop
    Friend Shared ReadOnly Property Instance() As cmd_MOps2xFaceTop
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsMOps2xFaceTop"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
