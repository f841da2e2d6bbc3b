' Defines the hidden lsWrapConeTop command. Running it and opening its help both delegate to
' ls.Core.md_Plugin, passing EnglishName and Me.GetType.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System.Windows.Forms

''' <summary>
''' The fixed Guid identifies this command to Rhino. The Hidden style on the following line keeps it
''' out of autocomplete, so it is run by its full name or from scripts.
''' </summary>
<System.Runtime.InteropServices.Guid("51d28914-e7b9-4e89-a9ee-4ee03d587072")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_WrapConeTop
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_WrapConeTop
    Friend Shared ReadOnly Property Instance() As cmd_WrapConeTop
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsWrapConeTop"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
