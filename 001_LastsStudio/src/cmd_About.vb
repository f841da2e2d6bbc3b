' Defines the lsAbout command for Rhino. Running the command or asking for its help passes the
' command name and this class's runtime type to ls.Core.md_Plugin, which handles both.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
<System.Runtime.InteropServices.Guid("63fb2a24-d68a-4714-8145-721f890be0c1")>
<CommandStyle(Style.ScriptRunner)>
Public Class cmd_About
    Inherits Command

    Sub New()
        ' Stores the object Rhino creates so that Instance can return it. Until this constructor
        ' runs, Instance returns Nothing.
        _instance = Me
    End Sub

    Private Shared _instance As cmd_About
    Public Shared ReadOnly Property Instance() As cmd_About
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsAbout"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
