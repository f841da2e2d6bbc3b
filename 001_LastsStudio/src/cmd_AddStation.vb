' Defines the hidden lsAddStation command. Its run and help requests go to the shared
' ls.Core.md_Plugin handlers, along with its name and concrete type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The fixed Guid identifies this command to Rhino. The Hidden style on the next line keeps it out
''' of command-line autocomplete, so it has to be typed in full or run from a script.
''' </summary>
<System.Runtime.InteropServices.Guid("a55debb0-7952-4d55-987e-bc4d7c2d92fe")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_AddStation
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_AddStation
    Friend Shared ReadOnly Property Instance() As cmd_AddStation
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsAddStation"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
