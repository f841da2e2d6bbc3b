' Defines the hidden lsExportTemplate command. It sends its run and help requests to
' ls.Core.md_Plugin, with its name and concrete type as the identifying arguments.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The Guid is this command's stable identity in Rhino. The Hidden style on the next line means it
''' does not appear in autocomplete, although it can still be invoked by its full name.
''' </summary>
<System.Runtime.InteropServices.Guid("78c693a2-c903-4a9e-b9a8-e602b337fff3")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_ExportTemplate
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_ExportTemplate
    Friend Shared ReadOnly Property Instance() As cmd_ExportTemplate
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsExportTemplate"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
