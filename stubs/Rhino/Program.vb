' Plain stand-in for the Rhino host program (not McNeel's code). It loads the plug-in assembly,
' creates its PlugIn and every Command class as Rhino does, loads the plug-in, raises
' RhinoApp.Initialized and then reads command lines from standard input: a command name followed
' by the answers to its prompts, as a Rhino macro does. A leading "-" runs a command scripted, as
' in Rhino; a leading "_" is ignored. As in Rhino, the main thread runs the windows (panels,
' dialogs): a second thread reads the lines and hands each to the main thread to run. Host
' commands make geometry to work on and save and open the document file, whose plug-in data
' section is written and read by the plug-in.
Imports System.Reflection
Imports Rhino
Imports Rhino.Commands
Imports Rhino.FileIO
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Runtime

Module Program

    Private _PlugIn As PlugIns.PlugIn

    Function Main(args As String()) As Integer
        Dim vPath = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LastsStudio.dll"))
        Dim vAssembly = Assembly.LoadFrom(Path.GetFullPath(vPath))
        HostUtils.ScriptRunner = Function(script, echo) RunLine(script)

        ' Rhino creates the plug-in first, then one instance of every command class.
        Dim vTypes = vAssembly.GetExportedTypes.Where(Function(t) Not t.IsAbstract).ToList
        _PlugIn = CType(Activator.CreateInstance(vTypes.First(Function(t) GetType(PlugIns.PlugIn).IsAssignableFrom(t))), PlugIns.PlugIn)
        For Each vType In vTypes.Where(Function(t) GetType(Command).IsAssignableFrom(t))
            Activator.CreateInstance(vType)
        Next

        Dim vError As String = Nothing
        Dim vLoad = HostUtils.LoadPlugIn(_PlugIn, vError)
        Console.WriteLine($"Plug-in {_PlugIn.Name} {_PlugIn.Version}: {vLoad}{If(String.IsNullOrEmpty(vError), "", " - " & vError)}")
        Console.WriteLine($"{HostUtils.Commands.Count} commands")
        If vLoad <> PlugIns.LoadReturnCode.Success Then Return 1

        ' A control with a handle on the main thread, to hand the typed lines to that thread.
        Dim vMain As New Windows.Forms.Control
        Dim vHandle = vMain.Handle
        Dim vReader As New Threading.Thread(Sub() ReadLines(vMain)) With {.IsBackground = True}
        vMain.BeginInvoke(New Windows.Forms.MethodInvoker(Sub()
                                                              HostUtils.RaiseInitialized()
                                                              vReader.Start()
                                                          End Sub))
        Windows.Forms.Application.Run()
        HostUtils.ShutdownPlugIn(_PlugIn)
        Return 0
    End Function

    Private Sub ReadLines(ivMain As Windows.Forms.Control)
        Do
            Console.Write("Command: ")
            Dim vLine = Console.ReadLine()
            If vLine Is Nothing Then Exit Do
            Console.WriteLine(vLine)
            If CBool(ivMain.Invoke(New Func(Of Boolean)(Function() Not RunLine(vLine) AndAlso IsExit(vLine)))) Then Exit Do
        Loop
        ivMain.BeginInvoke(New Windows.Forms.MethodInvoker(AddressOf Windows.Forms.Application.ExitThread))
    End Sub

    Private Function IsExit(ivLine As String) As Boolean
        Return String.Equals(ivLine.Trim.TrimStart("_"c, "-"c), "Exit", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Runs one command line; the tokens after the name answer the command's prompts, and what the
    ''' command does not read is dropped.
    ''' </summary>
    Private Function RunLine(ivLine As String) As Boolean
        Dim vTokens = HostInput.Tokenize(ivLine)
        If vTokens.Count = 0 OrElse IsExit(ivLine) Then Return False
        HostInput.Clear()
        For Each vToken In vTokens.Skip(1)
            HostInput.Tokens.Enqueue(vToken)
        Next
        Try
            Dim vName = vTokens(0)
            Dim vCommand = HostUtils.FindCommand(vName)
            If vCommand IsNot Nothing Then
                Dim vResult = HostUtils.RunCommand(vCommand, RhinoDoc.ActiveDoc, If(vName.TrimStart("_"c).StartsWith("-"), RunMode.Scripted, RunMode.Interactive))
                Console.WriteLine($"{vCommand.EnglishName}: {vResult}")
                Return vResult = Result.Success
            End If
            Return HostCommand(vName.TrimStart("_"c, "-"c).ToLowerInvariant, vTokens.Skip(1).ToList)
        Catch ex As Exception
            Console.WriteLine($"Error: {ex.Message}")
            Return False
        Finally
            ' As in Rhino, objects picked by a command are not preselected for the next one.
            RhinoDoc.ActiveDoc.Objects.UnselectAll()
            HostInput.Clear()
        End Try
    End Function

    ''' <summary>
    ''' The host's own commands. A "name=..." token names the object that the command adds.
    ''' </summary>
    Private Function HostCommand(ivName As String, ivArgs As List(Of String)) As Boolean
        Dim vDoc = RhinoDoc.ActiveDoc
        Dim vAttributes As New DocObjects.ObjectAttributes
        Dim vNamed = ivArgs.FirstOrDefault(Function(a) a.StartsWith("name=", StringComparison.OrdinalIgnoreCase))
        If vNamed IsNot Nothing Then vAttributes.Name = vNamed.Substring(5) : ivArgs.Remove(vNamed)
        Dim vPoints = ivArgs.Select(Function(a) ParsePoint(a)).Where(Function(p) p.IsValid).ToList
        Dim vId As Guid = Guid.Empty
        Select Case ivName
            Case "point"
                vId = vDoc.Objects.AddPoint(vPoints(0), vAttributes)
            Case "polyline"
                If ivArgs.Any(Function(a) a.Equals("close", StringComparison.OrdinalIgnoreCase)) Then vPoints.Add(vPoints(0))
                vId = vDoc.Objects.AddCurve(New PolylineCurve(vPoints), vAttributes)
            Case "curve"
                vId = vDoc.Objects.AddCurve(NurbsCurve.Create(ivArgs.Any(Function(a) a.Equals("periodic", StringComparison.OrdinalIgnoreCase)), 3, vPoints), vAttributes)
            Case "box"
                vId = vDoc.Objects.AddMesh(Mesh.CreateFromBox(New BoundingBox(vPoints(0), vPoints(1)), 1, 1, 1), vAttributes)
            Case "help"
                ' A command's help, as F1 gives it in Rhino.
                Dim vCommand = HostUtils.FindCommand(If(ivArgs.FirstOrDefault, ""))
                If vCommand Is Nothing Then Console.WriteLine($"Unknown command: {ivArgs.FirstOrDefault}") : Return False
                HostUtils.CommandHelp(vCommand)
                Return True
            Case "import"
                ' A text geometry file: one host command per line, "#" starts a comment.
                For Each vLine In File.ReadAllLines(ivArgs(0)).Where(Function(l) l.Trim <> "" AndAlso Not l.TrimStart.StartsWith("#"))
                    RunLine(vLine)
                Next
                Return True
            Case "list"
                For Each vObject In vDoc.Objects
                    Dim vBox = vObject.Geometry.GetBoundingBox(True)
                    Console.WriteLine($"{vObject.Id} {vObject.ObjectType} '{vObject.Attributes.Name}' layer {vDoc.Layers(vObject.Attributes.LayerIndex).FullPath} box {Format(vBox.Min)} - {Format(vBox.Max)}")
                Next
                Return True
            Case "save"
                Using vStream = File.Create(ivArgs(0))
                    Dim vWriter As New BinaryArchiveWriter(vStream)
                    Dim vOptions As New FileWriteOptions
                    If HostUtils.ShouldCallWriteDocument(_PlugIn, vOptions) Then HostUtils.WriteDocument(_PlugIn, vDoc, vWriter, vOptions)
                    vWriter.Flush()
                End Using
                Console.WriteLine($"Saved {ivArgs(0)}")
                Return True
            Case "open"
                ' The document file holds the plug-in data; opening starts a new document.
                Dim vNew As New RhinoDoc With {.Path = Path.GetFullPath(ivArgs(0)), .Name = Path.GetFileName(ivArgs(0))}
                HostUtils.SetActiveDoc(vNew)
                Using vStream = File.OpenRead(ivArgs(0))
                    HostUtils.ReadDocument(_PlugIn, vNew, New BinaryArchiveReader(vStream), New FileReadOptions)
                End Using
                Console.WriteLine($"Opened {ivArgs(0)}")
                Return True
            Case Else
                Console.WriteLine($"Unknown command: {ivName}")
                Return False
        End Select
        Console.WriteLine($"Added {vId}")
        Return vId <> Guid.Empty
    End Function

    Private Function ParsePoint(ivText As String) As Point3d
        Dim vParts = ivText.Split(","c)
        Dim vValues(2) As Double
        If vParts.Length < 2 OrElse vParts.Length > 3 Then Return Point3d.Unset
        For i = 0 To vParts.Length - 1
            If Not Double.TryParse(vParts(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vValues(i)) Then Return Point3d.Unset
        Next
        Return New Point3d(vValues(0), vValues(1), vValues(2))
    End Function

    Private Function Format(ivPoint As Point3d) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.###},{1:0.###},{2:0.###}", ivPoint.X, ivPoint.Y, ivPoint.Z)
    End Function

End Module
