' Hidden Rhino command lsROpsLaserEngraving that forwards running and help to md_Plugin, naming
' itself by English name and runtime type.
Imports System
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.PlugIns
Imports Rhino.UI
Imports System.Windows.Forms
Imports ls.Core


''' <summary>
''' Rhino keys the command by this GUID; Hidden keeps it out of autocomplete, and ScriptRunner
''' allows RhinoApp.RunScript.
''' </summary>
<System.Runtime.InteropServices.Guid("6f5a670f-fe9b-4e6f-9a12-a48fb833a842")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_ROpsLaserEngraving
  Inherits Command

  Private Shared _instance As cmd_ROpsLaserEngraving

  Public Sub New()
    _instance = Me
  End Sub

  Friend Shared ReadOnly Property Instance As cmd_ROpsLaserEngraving
    Get
      Return _instance
    End Get
  End Property

  Public Overrides ReadOnly Property EnglishName As String
    Get
      Return "lsROpsLaserEngraving"
    End Get
  End Property

  Protected Overrides Sub OnHelp()
    md_Plugin.OnHelp(EnglishName, Me.GetType())
  End Sub

  Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
    Return md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType())
  End Function

End Class
