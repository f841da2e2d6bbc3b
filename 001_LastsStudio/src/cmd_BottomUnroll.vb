' Defines the visible lsBottomUnroll command. Running it and opening its help both go to
' ls.Core.md_Plugin, together with the command name and this class's type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

''' <summary>
''' The Guid ties this command's identity in Rhino to this class. Changing the Guid makes Rhino
''' treat it as a different command.
''' </summary>
<System.Runtime.InteropServices.Guid("8823a68c-122e-4926-b1da-6a4260258cff")>
<CommandStyle(Style.ScriptRunner)>
Public Class cmd_BottomUnroll
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_BottomUnroll
    Friend Shared ReadOnly Property Instance() As cmd_BottomUnroll
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsBottomUnroll"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
