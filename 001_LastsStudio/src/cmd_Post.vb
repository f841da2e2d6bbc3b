' Hidden Rhino command lsPost that does nothing itself, handing RunCommand and OnHelp to md_Plugin
' with its English name and type.
Imports System
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.PlugIns
Imports Rhino.UI
Imports System.Windows.Forms
Imports ls.Core


<System.Runtime.InteropServices.Guid("25c0a426-6d65-45f9-92c1-8266c74f425d")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_Post
  Inherits Command

  Private Shared _instance As cmd_Post

  Public Sub New()
    _instance = Me
  End Sub

  Friend Shared ReadOnly Property Instance As cmd_Post
    Get
      Return _instance
    End Get
  End Property

  ''' <summary>
  ''' Typed at the Rhino prompt and passed to md_Plugin; both uses read this one string.
  ''' </summary>
  Public Overrides ReadOnly Property EnglishName As String
    Get
      Return "lsPost"
    End Get
  End Property

  Protected Overrides Sub OnHelp()
    md_Plugin.OnHelp(EnglishName, Me.GetType())
  End Sub

  Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
    Return md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType())
  End Function

End Class
