' Hidden, script-running Rhino command lsRegenerateAll that leaves all work to md_Plugin, passing
' it its English name and runtime type.
Imports System
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.PlugIns
Imports Rhino.UI
Imports System.Windows.Forms
Imports ls.Core


<System.Runtime.InteropServices.Guid("ccd7f8d0-e5fe-4e76-8a7d-ae6d9b84bab4")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_RegenerateAll
  Inherits Command

  Private Shared _instance As cmd_RegenerateAll

  Public Sub New()
    _instance = Me
  End Sub

  Friend Shared ReadOnly Property Instance As cmd_RegenerateAll
    Get
      Return _instance
    End Get
  End Property

  ''' <summary>
  ''' This name is typed at the prompt and is the key passed to md_Plugin for both running and help.
  ''' </summary>
  Public Overrides ReadOnly Property EnglishName As String
    Get
      Return "lsRegenerateAll"
    End Get
  End Property

  Protected Overrides Sub OnHelp()
    md_Plugin.OnHelp(EnglishName, Me.GetType())
  End Sub

  Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
    Return md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType())
  End Function

End Class
