' Registers a Rhino dockable panel at construction and opens it when Rhino raises its Initialized
' event. The constructor stores the panel id and mode that the event handler later reads. In
' Sibling mode the handler tries to dock the panel beside a fixed sequence of built-in panels
' before falling back to opening it on its own.
Imports Microsoft.Win32
Imports Rhino
Imports Rhino.UI

Public NotInheritable Class obj_Dockbar

    Implements IDisposable

    Private _PanelId As Guid
    Private _PanelMode As ePanelMode

    Public Sub New(ivPlugIn As PlugIns.PlugIn, ivPanelId As System.Guid, ivPanelMode As ePanelMode, ivType As Type, ivCaption As String, ivIcon As System.Drawing.Icon)
        Try
            ' The id is copied through its string form; registration and the Initialized handler
            ' happen only if that parse succeeds, while the mode is stored either way.
            If Guid.TryParse(ivPanelId.ToString, _PanelId) Then
                Panels.RegisterPanel(ivPlugIn, ivType, ivCaption, ivIcon)
                AddHandler RhinoApp.Initialized, AddressOf RhinoApp_Initialized
            End If
            _PanelMode = ivPanelMode
        Catch ex As Exception

        End Try
    End Sub

    Public Enum ePanelMode
        Unset
        Normal
        Sibling
    End Enum

#Region "IDisposable Support "
    Private _disposed As Boolean = False        ' To detect redundant calls
    Private _handle As SafeHandles.SafeFileHandle = New SafeHandles.SafeFileHandle(IntPtr.Zero, True)

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _handle.Dispose()
            End If
            _disposed = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Does nothing when the panel is already visible. Sibling mode stops at the first built-in
    ''' panel that accepts the new one, Layers first and Texture last; Normal and Unset modes, or a
    ''' Sibling attempt that no candidate accepted, open the panel with OpenPanel.
    ''' </summary>
    Private Sub RhinoApp_Initialized(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim iBool As Boolean = Panels.IsPanelVisible(_PanelId)
            If Not iBool Then
                If _PanelMode = ePanelMode.Sibling Then
                    iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.Layers)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.ObjectProperties)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.ContextHelp)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.Display)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.Environment)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.GroundPlane)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.Libraries)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.LightManager)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.Materials)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.Notes)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.Rendering)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.Sun)
                    If Not iBool Then iBool = Panels.OpenPanelAsSibling(_PanelId, PanelIds.Texture)
                End If
                If Not iBool Then Panels.OpenPanel(_PanelId)
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
