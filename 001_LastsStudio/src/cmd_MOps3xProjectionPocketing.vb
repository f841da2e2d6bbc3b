' Hidden, script-running Rhino command lsMOps3xProjectionPocketing whose work is all done by
' md_Plugin; RunCommand returns whatever Result md_Plugin gives, and OnHelp forwards the same name
' and type.
Imports System
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.PlugIns
Imports Rhino.UI
Imports System.Windows.Forms
Imports ls.Core


''' <summary>
''' Hidden keeps the command out of autocomplete lists; ScriptRunner lets it run scripts through
''' RhinoApp.RunScript.
''' </summary>
<System.Runtime.InteropServices.Guid("331f3b51-8fb7-4241-a431-9ead5b187ead")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOps3xProjectionPocketing
  Inherits Command

  Private Shared _instance As cmd_MOps3xProjectionPocketing

  Public Sub New()
    _instance = Me
  End Sub

  Friend Shared ReadOnly Property Instance As cmd_MOps3xProjectionPocketing
    Get
      Return _instance
    End Get
  End Property

  Public Overrides ReadOnly Property EnglishName As String
    Get
      Return "lsMOps3xProjectionPocketing"
    End Get
  End Property

  Protected Overrides Sub OnHelp()
    md_Plugin.OnHelp(EnglishName, Me.GetType())
  End Sub

  Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
    Return md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType())
  End Function

End Class
