' Plain stand-in for the RhinoCommon API (not McNeel's code): plug-in and command base classes,
' the document archive, panels, and Rhino.Runtime.HostUtils, the few entry points through which
' the host stand-in (stubs/Rhino) drives plug-ins and commands.

Imports Rhino.Commands
Imports Rhino.FileIO
Imports Rhino.PlugIns

Namespace Rhino.PlugIns

    Public Enum LoadReturnCode
        Success = 1
        ErrorShowDialog = 0
        ErrorNoDialog = -1
    End Enum

    Public Enum PlugInLoadTime
        Disabled = 0
        AtStartup = 1
        WhenNeeded = 2
        WhenNeededIgnoreDockingBars = 6
        WhenNeededOrOptionsDialog = 10
        WhenNeededOrTabbedDockBar = 18
    End Enum

    Public MustInherit Class PlugIn
        Protected Sub New()
            Runtime.HostUtils._plugIns.Add(Me)
        End Sub
        Public Overridable ReadOnly Property LoadTime As PlugInLoadTime
            Get
                Return PlugInLoadTime.WhenNeeded
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return [GetType]().Assembly.GetName().Name
            End Get
        End Property
        Public ReadOnly Property Version As String
            Get
                Return [GetType]().Assembly.GetName().Version.ToString()
            End Get
        End Property
        Public ReadOnly Property Assembly As Reflection.Assembly
            Get
                Return [GetType]().Assembly
            End Get
        End Property
        Public ReadOnly Property Id As Guid
            Get
                Dim a = [GetType]().GetCustomAttributes(GetType(Global.System.Runtime.InteropServices.GuidAttribute), False)
                If a.Length > 0 Then Return New Guid(CType(a(0), Global.System.Runtime.InteropServices.GuidAttribute).Value)
                Return Guid.Empty
            End Get
        End Property
        Protected Friend Overridable Function OnLoad(ByRef errorMessage As String) As LoadReturnCode
            Return LoadReturnCode.Success
        End Function
        Protected Friend Overridable Sub OnShutdown()
        End Sub
        Protected Friend Overridable Sub ReadDocument(doc As RhinoDoc, archive As BinaryArchiveReader, options As FileReadOptions)
        End Sub
        Protected Friend Overridable Sub WriteDocument(doc As RhinoDoc, archive As BinaryArchiveWriter, options As FileWriteOptions)
        End Sub
        Protected Friend Overridable Function ShouldCallWriteDocument(options As FileWriteOptions) As Boolean
            Return False
        End Function
    End Class

End Namespace

Namespace Rhino.Commands

    Public Enum Result
        Success = 0
        Cancel = 1
        [Nothing] = 2
        Failure = 3
        UnknownCommand = 4
        CancelModelessDialog = 5
        ExitRhino = &HFFFFFFF
    End Enum

    Public Enum RunMode
        Interactive = 0
        Scripted = 1
    End Enum

    <Flags>
    Public Enum Style
        None = 0
        Hidden = 1
        ScriptRunner = 2
        Transparent = 4
        DoNotRepeat = 8
        NotUndoable = 16
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class CommandStyleAttribute
        Inherits Attribute
        Public Sub New(styles As Style)
            Me.Styles = styles
        End Sub
        Public ReadOnly Property Styles As Style
    End Class

    Public MustInherit Class Command
        Protected Sub New()
            Runtime.HostUtils._commands.Add(Me)
        End Sub
        Public MustOverride ReadOnly Property EnglishName As String
        Public Overridable ReadOnly Property LocalName As String
            Get
                Return EnglishName
            End Get
        End Property
        Public ReadOnly Property Id As Guid
            Get
                Dim a = [GetType]().GetCustomAttributes(GetType(Global.System.Runtime.InteropServices.GuidAttribute), False)
                If a.Length > 0 Then Return New Guid(CType(a(0), Global.System.Runtime.InteropServices.GuidAttribute).Value)
                Return Guid.Empty
            End Get
        End Property
        ''' <summary>Styles from the class's CommandStyle attribute.</summary>
        Public ReadOnly Property Styles As Style
            Get
                Dim a = [GetType]().GetCustomAttributes(GetType(CommandStyleAttribute), True)
                Return If(a.Length > 0, CType(a(0), CommandStyleAttribute).Styles, Style.None)
            End Get
        End Property
        Protected Friend MustOverride Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Protected Friend Overridable Sub OnHelp()
        End Sub
    End Class

End Namespace

Namespace Rhino.FileIO

    Public Class FileReadOptions
        Public Property ImportMode As Boolean
        Public Property OpenMode As Boolean = True
        Public Property NewMode As Boolean
        Public Property InsertMode As Boolean
        Public Property ImportReferenceMode As Boolean
    End Class

    Public Class FileWriteOptions
        Public Property WriteGeometryOnly As Boolean
        Public Property WriteSelectedObjectsOnly As Boolean
        Public Property IncludeHistory As Boolean = True
        Public Property WriteUserData As Boolean = True
        Public Property SuppressDialogBoxes As Boolean = True
        Public Property FileVersion As Integer = 8
    End Class

    ''' <summary>Writes plug-in document data to a stream (public constructor for the host stand-in).</summary>
    Public Class BinaryArchiveWriter
        Private ReadOnly _w As IO.BinaryWriter
        Public Sub New(stream As IO.Stream)
            _w = New IO.BinaryWriter(stream, Text.Encoding.UTF8, True)
        End Sub
        ''' <summary>
        ''' Always 80 in this stub, whatever the archive holds; in RhinoCommon it reports the 3dm
        ''' version of the archive actually being written.
        ''' </summary>
        Public ReadOnly Property Archive3dmVersion As Integer
            Get
                Return 80
            End Get
        End Property
        Public Sub Write3dmChunkVersion(major As Integer, minor As Integer)
            _w.Write(major) : _w.Write(minor)
        End Sub
        ''' <summary>
        ''' Strings go out as a presence flag and then a BinaryWriter length-prefixed UTF-8 string,
        ''' a layout of this stub's own and not the openNURBS 3dm chunk format RhinoCommon writes,
        ''' so data from one cannot be read by the other.
        ''' </summary>
        Public Sub WriteString(value As String)
            _w.Write(value IsNot Nothing)
            If value IsNot Nothing Then _w.Write(value)
        End Sub
        Public Sub WriteInt(value As Integer)
            _w.Write(value)
        End Sub
        Public Sub WriteDouble(value As Double)
            _w.Write(value)
        End Sub
        Public Sub WriteBool(value As Boolean)
            _w.Write(value)
        End Sub
        Public Sub WriteGuid(value As Guid)
            _w.Write(value.ToByteArray())
        End Sub
        Public Sub WriteByteArray(value As IEnumerable(Of Byte))
            Dim b = If(value, Enumerable.Empty(Of Byte)()).ToArray()
            _w.Write(b.Length) : _w.Write(b)
        End Sub
        Public Sub WriteStringArray(value As IEnumerable(Of String))
            Dim a = If(value, Enumerable.Empty(Of String)()).ToArray()
            _w.Write(a.Length)
            For Each s In a
                WriteString(s)
            Next
        End Sub
        Public Sub Flush()
            _w.Flush()
        End Sub
    End Class

    ''' <summary>Reads back what BinaryArchiveWriter wrote; a read past the end sets ReadErrorOccured.</summary>
    Public Class BinaryArchiveReader
        Private ReadOnly _r As IO.BinaryReader
        Public Sub New(stream As IO.Stream)
            _r = New IO.BinaryReader(stream, Text.Encoding.UTF8, True)
        End Sub
        Public Property ReadErrorOccured As Boolean
        ''' <summary>
        ''' Fixed at 80 here as well, unlike RhinoCommon, where it is the version of the archive
        ''' being read.
        ''' </summary>
        Public ReadOnly Property Archive3dmVersion As Integer
            Get
                Return 80
            End Get
        End Property
        Private Function Guard(Of T)(f As Func(Of T)) As T
            Try
                Return f()
            Catch ex As IO.IOException
                ReadErrorOccured = True
                Return Nothing
            End Try
        End Function
        Public Sub Read3dmChunkVersion(ByRef major As Integer, ByRef minor As Integer)
            major = Guard(Function() _r.ReadInt32()) : minor = Guard(Function() _r.ReadInt32())
        End Sub
        Public Function ReadString() As String
            If Not Guard(Function() _r.ReadBoolean()) Then Return Nothing
            Return Guard(Function() _r.ReadString())
        End Function
        Public Function ReadInt() As Integer
            Return Guard(Function() _r.ReadInt32())
        End Function
        Public Function ReadDouble() As Double
            Return Guard(Function() _r.ReadDouble())
        End Function
        Public Function ReadBool() As Boolean
            Return Guard(Function() _r.ReadBoolean())
        End Function
        Public Function ReadGuid() As Guid
            Dim b = Guard(Function() _r.ReadBytes(16))
            If b Is Nothing OrElse b.Length <> 16 Then ReadErrorOccured = True : Return Guid.Empty
            Return New Guid(b)
        End Function
        Public Function ReadByteArray() As Byte()
            Dim n = ReadInt()
            If ReadErrorOccured Then Return Nothing
            Return Guard(Function() _r.ReadBytes(n))
        End Function
        Public Function ReadStringArray() As String()
            Dim n = ReadInt()
            If ReadErrorOccured Then Return Nothing
            Return Enumerable.Range(0, n).Select(Function(i) ReadString()).ToArray()
        End Function
    End Class

End Namespace

Namespace Rhino.UI

    Public Structure LocalizeStringPair
        Public Sub New(english As String, local As String)
            Me.English = english : Me.Local = local
        End Sub
        Public ReadOnly Property English As String
        Public ReadOnly Property Local As String
        Public Overrides Function ToString() As String
            Return Local
        End Function
    End Structure

    Public NotInheritable Class PanelIds
        Public Shared ReadOnly Property Layers As New Guid("48f38818-f2dc-48c3-a4c0-7eba8b6e3dab")
        Public Shared ReadOnly Property ObjectProperties As New Guid("b7356c75-fb95-4d9d-a8c7-8ee373e174d5")
        Public Shared ReadOnly Property ContextHelp As New Guid("f9623ada-f212-4f0a-96a4-261b1f2bda87")
        Public Shared ReadOnly Property Display As New Guid("c4d01892-47e3-4dc9-aae3-f427690750c2")
        Public Shared ReadOnly Property Environment As New Guid("c29eb9b7-1543-4b4d-ad37-73b1132c840f")
        Public Shared ReadOnly Property GroundPlane As New Guid("b91fcacd-7161-4d70-b1c6-1a33ebc1d3ec")
        Public Shared ReadOnly Property Libraries As New Guid("37e0ea2f-018b-4bdb-ae05-96db9f37ad33")
        Public Shared ReadOnly Property LightManager As New Guid("b0fa419f-04ea-4988-a83f-1e529a828cde")
        Public Shared ReadOnly Property Materials As New Guid("8c51f490-8b31-4532-9ec2-b35feb9fbab9")
        Public Shared ReadOnly Property Notes As New Guid("d3e75d69-077f-4069-80c1-de27b0ec3f81")
        Public Shared ReadOnly Property Rendering As New Guid("45e034fa-2596-44d8-9b12-dbdda1c95fc0")
        Public Shared ReadOnly Property Sun As New Guid("1c57e380-4f8d-40ab-9f98-65ffbfac22e5")
        Public Shared ReadOnly Property Texture As New Guid("8e6f2cfd-e301-43fd-868d-0f7a2bc8c045")
    End Class

    ''' <summary>
    ''' Panel registry: a panel's id is its type's Guid attribute. Where the host runs a message loop,
    ''' an opened plug-in panel is created once and shown in a window of its own; elsewhere panels
    ''' are tracked, not drawn.
    ''' </summary>
    Public NotInheritable Class Panels
        Private Shared ReadOnly _types As New Dictionary(Of Guid, Type)
        Private Shared ReadOnly _captions As New Dictionary(Of Guid, String)
        Private Shared ReadOnly _open As New HashSet(Of Guid)
        Private Shared ReadOnly _builtIn As New HashSet(Of Guid) From {PanelIds.Layers, PanelIds.ObjectProperties}
        Private Shared ReadOnly _windows As New Dictionary(Of Guid, Windows.Forms.Form)

        ''' <summary>
        ''' The plugin and icon arguments are ignored here; in RhinoCommon the icon is shown on the
        ''' panel's tab and the panel is tied to the plug-in that registered it.
        ''' </summary>
        Public Shared Sub RegisterPanel(plugin As PlugIns.PlugIn, type As Type, caption As String, icon As Drawing.Icon)
            If type Is Nothing Then Throw New ArgumentNullException(NameOf(type))
            Dim id = type.GUID
            _types(id) = type : _captions(id) = caption
        End Sub
        Public Shared Function IsPanelVisible(panelId As Guid) As Boolean
            Return _open.Contains(panelId)
        End Function
        Public Shared Sub OpenPanel(panelId As Guid)
            If _types.ContainsKey(panelId) OrElse _builtIn.Contains(panelId) Then _open.Add(panelId) : Show(panelId)
        End Sub
        ''' <summary>Opens the panel as a tab beside an open sibling; False when the sibling isn't open.</summary>
        Public Shared Function OpenPanelAsSibling(panelId As Guid, siblingPanelId As Guid) As Boolean
            If Not _types.ContainsKey(panelId) OrElse Not _open.Contains(siblingPanelId) Then Return False
            _open.Add(panelId) : Show(panelId)
            Return True
        End Function
        Public Shared Sub ClosePanel(panelId As Guid)
            _open.Remove(panelId)
            If _windows.ContainsKey(panelId) Then _windows(panelId).Hide()
        End Sub
        Private Shared Sub Show(panelId As Guid)
            If Not Windows.Forms.Application.MessageLoop OrElse Not _types.ContainsKey(panelId) Then Return
            Dim w As Windows.Forms.Form = Nothing
            If Not _windows.TryGetValue(panelId, w) Then
                w = New Windows.Forms.Form With {.Text = _captions(panelId), .Width = 480, .Height = 600}
                Dim c = CType(Activator.CreateInstance(_types(panelId)), Windows.Forms.Control)
                c.Dock = Windows.Forms.DockStyle.Fill
                w.Controls.Add(c)
                ' Closing the window hides the panel, as ClosePanel does.
                AddHandler w.FormClosing, Sub(s, e) If e.CloseReason = Windows.Forms.CloseReason.UserClosing Then e.Cancel = True : ClosePanel(panelId)
                _windows(panelId) = w
            End If
            w.Show()
        End Sub
        ''' <summary>Type registered for a panel id (for the host stand-in), or Nothing.</summary>
        Public Shared Function GetPanelType(panelId As Guid) As Type
            Dim t As Type = Nothing
            _types.TryGetValue(panelId, t)
            Return t
        End Function
        Public Shared ReadOnly Property RegisteredPanelIds As Guid()
            Get
                Return _types.Keys.ToArray()
            End Get
        End Property
    End Class

End Namespace

Namespace Rhino.Runtime

    ''' <summary>
    ''' Entry points for the host stand-in (stubs/Rhino) only: plug-in code never calls these. They
    ''' let the host load and shut down plug-ins, run commands and their help, save and open plug-in
    ''' document data, raise RhinoApp.Initialized and answer RhinoApp.RunScript.
    ''' </summary>
    Public NotInheritable Class HostUtils
        Friend Shared ReadOnly _plugIns As New List(Of PlugIn)
        Friend Shared ReadOnly _commands As New List(Of Command)

        ''' <summary>Runs a script line for RhinoApp.RunScript: (script, echo) -> success.</summary>
        Public Shared Property ScriptRunner As Func(Of String, Boolean, Boolean)
        Public Shared ReadOnly Property PlugIns As IReadOnlyList(Of PlugIn)
            Get
                Return _plugIns
            End Get
        End Property
        ''' <summary>Every Command constructed so far (a Command registers itself when created).</summary>
        Public Shared ReadOnly Property Commands As IReadOnlyList(Of Command)
            Get
                Return _commands
            End Get
        End Property
        Public Shared Function FindCommand(englishName As String) As Command
            Dim n = If(englishName, "").TrimStart("_"c, "-"c)
            Return _commands.FirstOrDefault(Function(c) String.Equals(c.EnglishName, n, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Shared Sub SetRhinoVersion(version As Version)
            RhinoApp._version = version
        End Sub
        Public Shared Sub SetActiveDoc(doc As RhinoDoc)
            RhinoDoc.SetActive(doc)
        End Sub
        Public Shared Sub RaiseInitialized()
            RhinoApp.RaiseInitialized()
        End Sub
        Public Shared Function LoadPlugIn(plugIn As PlugIn, ByRef errorMessage As String) As LoadReturnCode
            Return plugIn.OnLoad(errorMessage)
        End Function
        Public Shared Sub ShutdownPlugIn(plugIn As PlugIn)
            plugIn.OnShutdown()
        End Sub
        Public Shared Function ShouldCallWriteDocument(plugIn As PlugIn, options As FileWriteOptions) As Boolean
            Return plugIn.ShouldCallWriteDocument(options)
        End Function
        Public Shared Sub WriteDocument(plugIn As PlugIn, doc As RhinoDoc, archive As BinaryArchiveWriter, options As FileWriteOptions)
            plugIn.WriteDocument(doc, archive, options)
        End Sub
        Public Shared Sub ReadDocument(plugIn As PlugIn, doc As RhinoDoc, archive As BinaryArchiveReader, options As FileReadOptions)
            plugIn.ReadDocument(doc, archive, options)
        End Sub
        Public Shared Function RunCommand(command As Command, doc As RhinoDoc, mode As RunMode) As Result
            Return command.RunCommand(doc, mode)
        End Function
        Public Shared Sub CommandHelp(command As Command)
            command.OnHelp()
        End Sub
    End Class

End Namespace
