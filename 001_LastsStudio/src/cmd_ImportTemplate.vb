' Defines the hidden lsImportTemplate command. Running it and opening its help both go to the
' shared ls.Core.md_Plugin handlers, identified by name and type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The fixed Guid identifies the command to Rhino. The Hidden style below leaves it out of
''' command-line autocomplete, so it is reached by typing the full name or through scripts.
''' </summary>
<System.Runtime.InteropServices.Guid("62b7f3a1-8947-4181-b41d-a9beb69b10d6")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_ImportTemplate
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_ImportTemplate
    Friend Shared ReadOnly Property Instance() As cmd_ImportTemplate
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsImportTemplate"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
