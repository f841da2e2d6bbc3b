' Defines the visible lsOrientByBottom command. Running it and asking for its help both go to
' ls.Core.md_Plugin, with the command name and this class's type as arguments.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System.Windows.Forms

<System.Runtime.InteropServices.Guid("6de65404-7803-46db-9899-9e9664a70928")>
<CommandStyle(Style.ScriptRunner)>
Public Class cmd_OrientByBottom
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_OrientByBottom
    ''' <summary>
    ''' This accessor is Public rather than Friend, so code outside this assembly can reach the
    ''' stored command object. It returns Nothing until the constructor has run.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As cmd_OrientByBottom
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsOrientByBottom"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
