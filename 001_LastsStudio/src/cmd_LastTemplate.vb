' Defines the hidden lsLastTemplate command. Its run and help requests go to ls.Core.md_Plugin,
' along with EnglishName and this class's concrete type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("edd181bf-121c-4302-9f11-7d5b09ce83cd")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_LastTemplate
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_LastTemplate
    Friend Shared ReadOnly Property Instance() As cmd_LastTemplate
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsLastTemplate"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        ' The Result comes straight from the shared handler, so whether the command succeeds, is
        ' cancelled or fails is decided there.
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
