' Defines the visible lsHelp command. Like its siblings, it sends its run and help requests to
' ls.Core.md_Plugin with its name and runtime type.
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
<System.Runtime.InteropServices.Guid("68d56934-a9c3-4832-b431-518d25f093a0")>
<CommandStyle(Style.ScriptRunner)>
Public Class cmd_Help
    Inherits Command

    Sub New()
        _instance = Me
    End Sub

    Private Shared _instance As cmd_Help
    ''' <summary>
    ''' Unlike most of the commands here, this accessor is Public, so code outside the assembly can
    ''' read the stored instance.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As cmd_Help
        Get
            Return _instance
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "lsHelp"
        End Get
    End Property
    Protected Overrides Sub OnHelp()
        ls.Core.md_Plugin.OnHelp(EnglishName, Me.GetType)
    End Sub
    Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Return ls.Core.md_Plugin.RunCommand(EnglishName, doc, mode, Me.GetType)
    End Function
End Class
