' Defines the hidden lsMOps2xPocketing command. Its run and help requests go to ls.Core.md_Plugin,
' accompanied by EnglishName and Me.GetType.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The Guid is this command's permanent identity in Rhino, and the Hidden style below keeps it out
''' of autocomplete. Changing the Guid would register it as a separate command.
''' </summary>
<System.Runtime.InteropServices.Guid("1a43c452-d43e-4559-abb3-e9e98ff1904c")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOps2xPocketing
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_MOps2xPocketing
    Friend Shared ReadOnly Property Instance() As cmd_MOps2xPocketing
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsMOps2xPocketing"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
