' Defines the hidden lsMOps2xHoleProfiling command. It delegates both execution and help to
' ls.Core.md_Plugin, identified by its command name and runtime type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The fixed Guid identifies this command to Rhino. The Hidden style below removes it from
''' autocomplete while leaving it runnable by its full name or from scripts.
''' </summary>
<System.Runtime.InteropServices.Guid("21181e99-393e-4b73-9560-42ebfc8ea5a5")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOps2xHoleProfiling
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_MOps2xHoleProfiling
    Friend Shared ReadOnly Property Instance() As cmd_MOps2xHoleProfiling
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsMOps2xHoleProfiling"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
