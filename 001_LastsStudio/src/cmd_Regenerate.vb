' Hidden Rhino command lsRegenerate that forwards running and help to md_Plugin, passing its
' English name and its own runtime type.
Imports System
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.PlugIns
Imports Rhino.UI
Imports System.Windows.Forms
Imports ls.Core


''' <summary>
''' Rhino identifies the command by this GUID, so it must stay unique among the plug-in's commands
''' and unchanged.
''' </summary>
<System.Runtime.InteropServices.Guid("9e44498a-357a-42d2-859c-015f0ecaaa1a")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_Regenerate
  Inherits Command

  Private Shared _instance As cmd_Regenerate

  Public Sub New()
    _instance = Me
  End Sub

  Friend Shared ReadOnly Property Instance As cmd_Regenerate
    Get
      Return _instance
    End Get
  End Property

  Public Overrides ReadOnly Property EnglishName As String
    Get
      Return "lsRegenerate"
    End Get
  End Property

  Protected Overrides Sub OnHelp()
    md_Plugin.OnHelp(EnglishName, Me.GetType())
  End Sub

  Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
    Return md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType())
  End Function

End Class
