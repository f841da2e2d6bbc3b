' Defines the hidden lsAssignStock command. It does no work of its own: running it and asking for
' its help both go to ls.Core.md_Plugin.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("45a50f0e-a8b7-44d7-ae64-d1bf532d0877")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_AssignStock
    Inherits Command

    Sub New()
        ' Publishes this object through the shared Instance property. A later construction would
        ' replace the stored reference.
        _instance = Me
    End Sub

    Private Shared _instance As cmd_AssignStock
    Friend Shared ReadOnly Property Instance() As cmd_AssignStock
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsAssignStock"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
