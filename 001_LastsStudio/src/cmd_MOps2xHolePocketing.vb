' Defines the hidden lsMOps2xHolePocketing command. Its run and help requests are forwarded to
' ls.Core.md_Plugin, together with its name and the type of this class.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom

<System.Runtime.InteropServices.Guid("36a75fb9-2ef6-44b4-a266-028201b5a326")>
<CommandStyle(Style.Hidden Or Style.ScriptRunner)>
Public Class cmd_MOps2xHolePocketing
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_MOps2xHolePocketing
    Friend Shared ReadOnly Property Instance() As cmd_MOps2xHolePocketing
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsMOps2xHolePocketing"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        ' The handler receives EnglishName and Me.GetType, and its returned Result becomes the
        ' command's outcome without any change here.
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
