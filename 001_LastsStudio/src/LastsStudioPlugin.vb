' Rhino plug-in entry point that hands loading, shutdown and document reading and writing to
' md_Plugin, showing any failure in a message box instead of letting it escape to Rhino. OnLoad
' fixes the thread culture before delegating. ReadDocument and WriteDocument treat a non-blank
' string from md_Plugin as an error message. ShouldCallWriteDocument limits WriteDocument to full
' saves.
Imports System
Imports System.Threading
Imports System.Globalization
Imports Rhino
Imports Rhino.Commands
Imports Rhino.FileIO
Imports Rhino.Geometry
Imports Rhino.PlugIns
Imports Rhino.UI
Imports System.Windows.Forms
Imports ls.Core

Public Class LastsStudioPlugin
  Inherits Rhino.PlugIns.PlugIn

  Sub New()
    ' Instance stays Nothing until Rhino constructs the plug-in.
    _instance = Me
  End Sub

  Private Shared _instance As LastsStudioPlugin
  Public Shared ReadOnly Property Instance As LastsStudioPlugin
    Get
      Return _instance
    End Get
  End Property

  Public Overrides ReadOnly Property LoadTime As PlugInLoadTime
    Get
      ' AtStartup makes Rhino load the plug-in when Rhino starts, not when one of its commands is
      ' first used.
      Return PlugInLoadTime.AtStartup
    End Get
  End Property

  Protected Overrides Function OnLoad(ByRef errorMessage As String) As LoadReturnCode
    Try
      ' Invariant culture gives number formatting and parsing on this thread the same decimal
      ' separator whatever the user's locale.
      Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
      Dim result = md_Plugin.OnLoad(Me, errorMessage, Nothing)

      ' Any code other than Success is rethrown, so the Catch shows errorMessage and returns
      ' ErrorShowDialog.
      If Not result = LoadReturnCode.Success Then Throw New Exception(errorMessage)
      Return LoadReturnCode.Success

    Catch ex As Exception
      MessageBox.Show(ex.Message, Rhino.RhinoApp.Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      Return LoadReturnCode.ErrorShowDialog
    End Try
  End Function

  Protected Overrides Function ShouldCallWriteDocument(options As FileWriteOptions) As Boolean
    ' Exports of geometry only or of selected objects return False, so Rhino skips WriteDocument
    ' for them.
    Return Not options.WriteGeometryOnly AndAlso Not options.WriteSelectedObjectsOnly
  End Function

  Protected Overrides Sub OnShutdown()
    Try
      md_Plugin.OnShutdown()
      ' If md_Plugin.OnShutdown throws, MyBase.OnShutdown is skipped.
      MyBase.OnShutdown()
    Catch ex As Exception
      MessageBox.Show(ex.Message, Rhino.RhinoApp.Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Try
  End Sub

  Protected Overrides Sub ReadDocument(doc As RhinoDoc, archive As BinaryArchiveReader, options As FileReadOptions)
    Try
      Dim result = md_Plugin.ReadDocument(doc, archive, options)
      ' Nothing or blank text means success; an error is shown and swallowed, so Rhino carries on
      ' opening the file.
      If Not String.IsNullOrWhiteSpace(result) Then Throw New Exception(result)

    Catch ex As Exception
      MessageBox.Show(ex.Message, Rhino.RhinoApp.Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Try

  End Sub

  Protected Overrides Sub WriteDocument(doc As RhinoDoc, archive As BinaryArchiveWriter, options As FileWriteOptions)
    Try
      Dim result = md_Plugin.WriteDocument(doc, archive, options)
      If Not String.IsNullOrWhiteSpace(result) Then Throw New Exception(result)

    Catch ex As Exception
      MessageBox.Show(ex.Message, Rhino.RhinoApp.Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Try
  End Sub

End Class
