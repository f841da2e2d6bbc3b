' Defines the hidden lsCreateLast command. Its execution and help requests go to
' ls.Core.md_Plugin, keyed by the command name and the runtime type of this class.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The Guid fixes the command's identity, and the Hidden flag below keeps it out of autocomplete.
''' The ScriptRunner flag lets code running under the command call Rhino scripts.
''' </summary>
<System.Runtime.InteropServices.Guid("fb5aa0f6-a721-4b6f-bfdf-0d8c8b2dbd15")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_CreateLast
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_CreateLast
    Friend Shared ReadOnly Property Instance() As cmd_CreateLast
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsCreateLast"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
