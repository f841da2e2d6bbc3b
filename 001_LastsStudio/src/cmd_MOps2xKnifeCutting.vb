' Defines the hidden lsMOps2xKnifeCutting command. Running it and opening its help both pass its
' name and concrete type to the ls.Core.md_Plugin handlers.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("8f156b7e-4cc8-4e01-a7ea-7765aaa5b08c")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOps2xKnifeCutting
    Inherits Command

    Sub New()
        ' Makes the object Rhino constructs available through the shared Instance property. That
        ' property returns Nothing before construction.
        _instance = Me
    End Sub

    Private Shared _instance As cmd_MOps2xKnifeCutting
    Friend Shared ReadOnly Property Instance() As cmd_MOps2xKnifeCutting
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsMOps2xKnifeCutting"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
