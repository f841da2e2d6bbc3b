' Defines the hidden lsMOpsWorkPlane command. Running it and opening its help both go to
' ls.Core.md_Plugin, identified by its name and runtime type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("2aeac1d0-4532-4ea9-a010-4a566bf5b129")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOpsWorkPlane
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_MOpsWorkPlane
    Friend Shared ReadOnly Property Instance() As cmd_MOpsWorkPlane
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsMOpsWorkPlane"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        ' The shared handler decides the Result, so success, cancellation or failure of the
        ' command is determined there rather than in this class.
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
