' Plain stand-in for the RhinoCommon API (not McNeel's code): command-line input. Every Get*
' class reads its answer from Rhino.Input.HostInput, a queue of tokens that the host fills with
' what was typed after the command name. An empty queue means the user cancelled.

Imports System.Globalization
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Rhino.Input

    Public Enum GetResult
        NoResult = 0
        Cancel = 1
        [Nothing] = 2
        [Option] = 3
        Number = 4
        Color = 5
        Undo = 6
        Miss = 7
        Point = 8
        Point2d = 9
        Line2d = 10
        Rectangle2d = 11
        [Object] = 12
        [String] = 13
        CustomMessage = 14
        Timeout = 15
        Circle = 16
        Plane = 17
        Cylinder = 18
        Sphere = 19
        Angle = 20
        Distance = 21
        Direction = 22
        Frame = 23
        ExitRhino = &HFFFFFFF
    End Enum

    ''' <summary>
    ''' The host's command-line answers. Tokens are separated by blanks; "double quotes" keep blanks.
    ''' A point is "x,y,z" (or "x,y"); an object is its id or "all" / "selected"; "_Enter" (or an
    ''' empty quoted token "") is the Enter key; an option is its name.
    ''' </summary>
    Public NotInheritable Class HostInput
        Private Shared ReadOnly _q As New Queue(Of String)
        Public Shared ReadOnly Property Tokens As Queue(Of String)
            Get
                Return _q
            End Get
        End Property
        ''' <summary>Appends the tokens of a typed line.</summary>
        Public Shared Sub Push(line As String)
            For Each t In Tokenize(line)
                _q.Enqueue(t)
            Next
        End Sub
        Public Shared Sub Clear()
            _q.Clear()
        End Sub
        Public Shared Function Tokenize(line As String) As List(Of String)
            Dim res As New List(Of String)
            If line Is Nothing Then Return res
            Dim i = 0
            While i < line.Length
                If Char.IsWhiteSpace(line(i)) Then i += 1 : Continue While
                If line(i) = """"c Then
                    Dim j = line.IndexOf(""""c, i + 1)
                    If j < 0 Then j = line.Length
                    res.Add(line.Substring(i + 1, j - i - 1))
                    i = j + 1
                Else
                    Dim j = i
                    While j < line.Length AndAlso Not Char.IsWhiteSpace(line(j))
                        j += 1
                    End While
                    res.Add(line.Substring(i, j - i))
                    i = j
                End If
            End While
            Return res
        End Function
        Friend Shared Function TryNext(ByRef token As String) As Boolean
            If _q.Count = 0 Then Return False
            token = _q.Dequeue()
            Return True
        End Function
        Friend Shared Function IsEnter(token As String) As Boolean
            Return token = "" OrElse String.Equals(token.TrimStart("_"c), "Enter", StringComparison.OrdinalIgnoreCase)
        End Function
        Friend Shared Function ParseDouble(token As String, ByRef value As Double) As Boolean
            Return Double.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, value)
        End Function
        Friend Shared Function ParsePoint(token As String, ByRef p As Point3d) As Boolean
            Dim parts = token.Split(","c)
            If parts.Length < 2 OrElse parts.Length > 3 Then Return False
            Dim x, y, z As Double
            If Not ParseDouble(parts(0), x) OrElse Not ParseDouble(parts(1), y) Then Return False
            If parts.Length = 3 AndAlso Not ParseDouble(parts(2), z) Then Return False
            p = New Point3d(x, y, z)
            Return True
        End Function
    End Class

    ''' <summary>One-call helpers over the Get classes.</summary>
    Public NotInheritable Class RhinoGet
        Private Shared Function ToResult(r As GetResult, ok As GetResult) As Result
            If r = ok Then Return Result.Success
            If r = GetResult.Nothing Then Return Result.Nothing
            Return Result.Cancel
        End Function
        Public Shared Function GetPoint(prompt As String, acceptNothing As Boolean, ByRef point As Point3d) As Result
            Using g As New Custom.GetPoint()
                g.SetCommandPrompt(prompt) : g.AcceptNothing(acceptNothing)
                Dim r = g.Get()
                If r = GetResult.Point Then point = g.Point()
                Return ToResult(r, GetResult.Point)
            End Using
        End Function
        Public Shared Function GetNumber(prompt As String, acceptNothing As Boolean, ByRef outputNumber As Double) As Result
            Using g As New Custom.GetNumber()
                g.SetCommandPrompt(prompt) : g.AcceptNothing(acceptNothing)
                Dim r = g.Get()
                If r = GetResult.Number Then outputNumber = g.Number()
                Return ToResult(r, GetResult.Number)
            End Using
        End Function
        Public Shared Function GetInteger(prompt As String, acceptNothing As Boolean, ByRef outputNumber As Integer) As Result
            Using g As New Custom.GetInteger()
                g.SetCommandPrompt(prompt) : g.AcceptNothing(acceptNothing)
                Dim r = g.Get()
                If r = GetResult.Number Then outputNumber = g.Number()
                Return ToResult(r, GetResult.Number)
            End Using
        End Function
        Public Shared Function GetString(prompt As String, acceptNothing As Boolean, ByRef outputString As String) As Result
            Using g As New Custom.GetString()
                g.SetCommandPrompt(prompt) : g.AcceptNothing(acceptNothing)
                Dim r = g.Get()
                If r = GetResult.String Then outputString = g.StringResult()
                Return ToResult(r, GetResult.String)
            End Using
        End Function
        Public Shared Function GetOneObject(prompt As String, acceptNothing As Boolean, filter As ObjectType, ByRef rhObject As ObjRef) As Result
            Using g As New Custom.GetObject()
                g.SetCommandPrompt(prompt) : g.AcceptNothing(acceptNothing) : g.GeometryFilter = filter
                Dim r = g.Get()
                If r = GetResult.Object Then rhObject = g.Object(0)
                Return ToResult(r, GetResult.Object)
            End Using
        End Function
        Public Shared Function GetMultipleObjects(prompt As String, acceptNothing As Boolean, filter As ObjectType, ByRef rhObjects As ObjRef()) As Result
            Using g As New Custom.GetObject()
                g.SetCommandPrompt(prompt) : g.AcceptNothing(acceptNothing) : g.GeometryFilter = filter
                Dim r = g.GetMultiple(1, 0)
                If r = GetResult.Object Then rhObjects = g.Objects()
                Return ToResult(r, GetResult.Object)
            End Using
        End Function
    End Class

End Namespace

Namespace Rhino.Input.Custom

    Public Delegate Function GetObjectGeometryFilter(rhObject As RhinoObject, geometry As GeometryBase, componentIndex As ComponentIndex) As Boolean

    Public Class CommandLineOption
        Friend Sub New(index As Integer, english As String, local As String)
            Me.Index = index : EnglishName = english : LocalName = local
        End Sub
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property EnglishName As String
        Public ReadOnly Property LocalName As String
    End Class

    Public Class OptionToggle
        Public Sub New(initialValue As Boolean, offValue As String, onValue As String)
            CurrentValue = initialValue : Me.OffValue = offValue : Me.OnValue = onValue
        End Sub
        Public Property CurrentValue As Boolean
        Friend ReadOnly OffValue, OnValue As String
    End Class

    Public Class OptionDouble
        Public Sub New(initialValue As Double)
            CurrentValue = initialValue
        End Sub
        Public Property CurrentValue As Double
    End Class

    Public Class OptionInteger
        Public Sub New(initialValue As Integer)
            CurrentValue = initialValue
        End Sub
        Public Property CurrentValue As Integer
    End Class

    Public MustInherit Class GetBaseClass
        Implements IDisposable

        Private ReadOnly _options As New List(Of CommandLineOption)
        Private ReadOnly _values As New Dictionary(Of Integer, Object)
        Private _prompt As String = ""
        Private _acceptNothing As Boolean
        Private _optionIndex As Integer = -1
        Protected _point As Point3d = Point3d.Unset
        Protected _number As Double = RhinoMath.UnsetValue
        Protected _string As String
        Protected _result As GetResult = GetResult.NoResult

        Public Sub SetCommandPrompt(prompt As String)
            _prompt = prompt
        End Sub
        Public Sub AcceptNothing(enable As Boolean)
            _acceptNothing = enable
        End Sub
        Public Function AddOption(englishName As String) As Integer
            Return AddOption(New UI.LocalizeStringPair(englishName, englishName))
        End Function
        ''' <summary>
        ''' englishValue is ignored here, so the option appears as its bare name; in RhinoCommon the
        ''' value is shown beside the option name on the command line.
        ''' </summary>
        Public Function AddOption(englishName As String, englishValue As String) As Integer
            Return AddOption(New UI.LocalizeStringPair(englishName, englishName))
        End Function
        ''' <summary>Adds an option; returns its index (1, 2, ...), as OptionIndex reports it.</summary>
        Public Function AddOption(optionName As UI.LocalizeStringPair) As Integer
            Dim idx = _options.Count + 1
            _options.Add(New CommandLineOption(idx, optionName.English, optionName.Local))
            Return idx
        End Function
        Public Function AddOptionToggle(englishName As String, ByRef toggleValue As OptionToggle) As Integer
            Dim i = AddOption(englishName)
            _values(i) = toggleValue
            Return i
        End Function
        Public Function AddOptionDouble(englishName As String, ByRef numberValue As OptionDouble) As Integer
            Dim i = AddOption(englishName)
            _values(i) = numberValue
            Return i
        End Function
        Public Function AddOptionInteger(englishName As String, ByRef intValue As OptionInteger) As Integer
            Dim i = AddOption(englishName)
            _values(i) = intValue
            Return i
        End Function
        Public Sub ClearCommandOptions()
            _options.Clear() : _values.Clear()
        End Sub
        Public Function OptionIndex() As Integer
            Return _optionIndex
        End Function
        Public Function [Option]() As CommandLineOption
            Return _options.FirstOrDefault(Function(o) o.Index = _optionIndex)
        End Function
        Public Function Point() As Point3d
            Return _point
        End Function
        Public Function Number() As Double
            Return _number
        End Function
        Public Function StringResult() As String
            Return _string
        End Function
        Public Function Result() As GetResult
            Return _result
        End Function
        Public Function CommandResult() As Result
            Select Case _result
                Case GetResult.Cancel, GetResult.NoResult : Return Commands.Result.Cancel
                Case GetResult.Nothing : Return Commands.Result.Nothing
                Case Else : Return Commands.Result.Success
            End Select
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>Reads tokens until one is understood; handles Enter and options.</summary>
        Protected Function ReadAnswer(understand As Func(Of String, GetResult)) As GetResult
            Dim tok As String = Nothing
            Do
                If Not HostInput.TryNext(tok) Then Return Finish(GetResult.Cancel)
                If HostInput.IsEnter(tok) Then Return Finish(OnEnter())
                If tok.StartsWith("_") AndAlso String.Equals(tok, "_Cancel", StringComparison.OrdinalIgnoreCase) Then Return Finish(GetResult.Cancel)
                Dim opt = FindOption(tok)
                If opt IsNot Nothing Then
                    _optionIndex = opt.Index
                    ReadOptionValue(opt.Index)
                    Return Finish(GetResult.Option)
                End If
                Dim r = understand(tok)
                If r <> GetResult.NoResult Then Return Finish(r)
                RhinoApp.WriteLine("Unknown answer """ & tok & """ to: " & _prompt)
            Loop
        End Function
        Protected Overridable Function OnEnter() As GetResult
            Return If(_acceptNothing, GetResult.Nothing, GetResult.Cancel)
        End Function
        Private Function Finish(r As GetResult) As GetResult
            _result = r
            Return r
        End Function
        Private Function FindOption(tok As String) As CommandLineOption
            Dim n = tok.TrimStart("_"c, "-"c)
            If n = "" Then Return Nothing
            Return _options.FirstOrDefault(Function(o) String.Equals(o.EnglishName, n, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(o.LocalName, n, StringComparison.OrdinalIgnoreCase))
        End Function
        Private Sub ReadOptionValue(index As Integer)
            Dim v As Object = Nothing
            If Not _values.TryGetValue(index, v) Then Return
            Dim tok As String = Nothing
            If TypeOf v Is OptionToggle Then
                Dim t = CType(v, OptionToggle)
                Dim peek = If(HostInput.Tokens.Count > 0, HostInput.Tokens.Peek(), "")
                Dim b As Boolean
                If String.Equals(peek, t.OnValue, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(peek, "Yes", StringComparison.OrdinalIgnoreCase) Then
                    HostInput.TryNext(tok) : t.CurrentValue = True
                ElseIf String.Equals(peek, t.OffValue, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(peek, "No", StringComparison.OrdinalIgnoreCase) Then
                    HostInput.TryNext(tok) : t.CurrentValue = False
                ElseIf Boolean.TryParse(peek, b) Then
                    HostInput.TryNext(tok) : t.CurrentValue = b
                Else
                    t.CurrentValue = Not t.CurrentValue
                End If
            ElseIf TypeOf v Is OptionDouble Then
                Dim d As Double
                If HostInput.TryNext(tok) AndAlso HostInput.ParseDouble(tok, d) Then CType(v, OptionDouble).CurrentValue = d
            ElseIf TypeOf v Is OptionInteger Then
                Dim d As Double
                If HostInput.TryNext(tok) AndAlso HostInput.ParseDouble(tok, d) Then CType(v, OptionInteger).CurrentValue = CInt(d)
            End If
        End Sub
    End Class

    Public Class GetOption
        Inherits GetBaseClass
        Public Function [Get]() As GetResult
            Return ReadAnswer(Function(t) GetResult.NoResult)
        End Function
    End Class

    Public Class GetString
        Inherits GetBaseClass
        Private _default As String
        Public Sub SetDefaultString(defaultValue As String)
            _default = defaultValue
        End Sub
        Protected Overrides Function OnEnter() As GetResult
            If _default IsNot Nothing Then _string = _default : Return GetResult.String
            Return MyBase.OnEnter()
        End Function
        Public Function [Get]() As GetResult
            Return ReadAnswer(Function(t)
                                  _string = t
                                  Return GetResult.String
                              End Function)
        End Function
        ''' <summary>
        ''' Here this is just Get, so it takes a single token, with blanks kept only inside double
        ''' quotes; in RhinoCommon GetLiteralString takes the whole typed line, spaces included.
        ''' </summary>
        Public Function GetLiteralString() As GetResult
            Return [Get]()
        End Function
    End Class

    Public Class GetNumber
        Inherits GetBaseClass
        Private _lower As Double = Double.NegativeInfinity, _upper As Double = Double.PositiveInfinity
        Private _default As Double? = Nothing
        Public Sub SetDefaultNumber(defaultNumber As Double)
            _default = defaultNumber
        End Sub
        ''' <summary>
        ''' strictlyGreaterThan is ignored, so a number equal to the limit is always accepted; in
        ''' RhinoCommon passing True rejects a number equal to the limit.
        ''' </summary>
        Public Sub SetLowerLimit(lowerLimit As Double, strictlyGreaterThan As Boolean)
            _lower = lowerLimit
        End Sub
        ''' <summary>
        ''' strictlyLessThan is ignored the same way, so the upper limit itself is always accepted,
        ''' unlike RhinoCommon with True.
        ''' </summary>
        Public Sub SetUpperLimit(upperLimit As Double, strictlyLessThan As Boolean)
            _upper = upperLimit
        End Sub
        Protected Overrides Function OnEnter() As GetResult
            If _default.HasValue Then _number = _default.Value : Return GetResult.Number
            Return MyBase.OnEnter()
        End Function
        Protected Function Understand(t As String, integral As Boolean) As GetResult
            Dim d As Double
            If Not HostInput.ParseDouble(t, d) Then Return GetResult.NoResult
            If integral AndAlso d <> Math.Round(d) Then Return GetResult.NoResult
            If d < _lower OrElse d > _upper Then Return GetResult.NoResult
            _number = d
            Return GetResult.Number
        End Function
        Public Function [Get]() As GetResult
            Return ReadAnswer(Function(t) Understand(t, False))
        End Function
    End Class

    Public Class GetInteger
        Inherits GetNumber
        Public Shadows Function Number() As Integer
            Return CInt(MyBase.Number())
        End Function
        Public Shadows Function [Get]() As GetResult
            Return ReadAnswer(Function(t) Understand(t, True))
        End Function
    End Class

    Public Class GetPointMouseEventArgs
        Inherits EventArgs
        Friend Sub New(viewport As Display.RhinoViewport, point As Point3d)
            Me.Viewport = viewport : Me.Point = point
        End Sub
        Public ReadOnly Property Viewport As Display.RhinoViewport
        Public ReadOnly Property Point As Point3d
    End Class

    Public Class GetPointDrawEventArgs
        Inherits Display.DrawEventArgs
        Friend Sub New(point As Point3d)
            CurrentPoint = point
        End Sub
        Public ReadOnly Property CurrentPoint As Point3d
    End Class

    Public Class GetPoint
        Inherits GetBaseClass
        Private _base As Point3d = Point3d.Unset
        Public Sub SetBasePoint(basePoint As Point3d, showDistanceInStatusBar As Boolean)
            _base = basePoint
        End Sub
        Public Sub PermitOrthoSnap(permit As Boolean)
        End Sub
        ''' <summary>
        ''' Does nothing in this stub, so typed points are used exactly as given; in RhinoCommon
        ''' Constrain limits the picked point to the plane.
        ''' </summary>
        Public Sub Constrain(plane As Plane, allowElevator As Boolean)
        End Sub
        ''' <summary>A typed point stands for a click: OnMouseMove, OnDynamicDraw and OnMouseDown run with it.
        ''' "@x,y,z" is relative to the base point.</summary>
        Public Function [Get]() As GetResult
            Return ReadAnswer(Function(t)
                                  Dim rel = t.StartsWith("@")
                                  Dim p As Point3d
                                  If Not HostInput.ParsePoint(If(rel, t.Substring(1), t), p) Then Return GetResult.NoResult
                                  If rel AndAlso _base.IsValid Then p = _base + New Vector3d(p)
                                  Dim vp = RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport
                                  Dim e As New GetPointMouseEventArgs(vp, p)
                                  OnMouseMove(e)
                                  OnDynamicDraw(New GetPointDrawEventArgs(p))
                                  OnMouseDown(e)
                                  _point = p
                                  Return GetResult.Point
                              End Function)
        End Function
        Protected Overridable Sub OnMouseMove(e As GetPointMouseEventArgs)
        End Sub
        Protected Overridable Sub OnMouseDown(e As GetPointMouseEventArgs)
        End Sub
        Protected Overridable Sub OnDynamicDraw(e As GetPointDrawEventArgs)
        End Sub
    End Class

    Public Class GetObject
        Inherits GetBaseClass
        Private ReadOnly _picked As New List(Of ObjRef)
        Private _filter As GetObjectGeometryFilter
        Public Property GeometryFilter As ObjectType = ObjectType.AnyObject
        ''' <summary>
        ''' GroupSelect, SubObjectSelect and DeselectAllBeforePostSelect are only stored here and
        ''' nothing reads them; in RhinoCommon GroupSelect, for one, makes picking a grouped object
        ''' pick the whole group.
        ''' </summary>
        Public Property GroupSelect As Boolean
        Public Property SubObjectSelect As Boolean = True
        Public Property DeselectAllBeforePostSelect As Boolean = True
        Public Property EnablePreSelect As Boolean = True
        Public Sub SetCustomGeometryFilter(filter As GetObjectGeometryFilter)
            _filter = filter
        End Sub
        ''' <summary>
        ''' This and EnableUnselectObjectsOnExit have empty bodies here: objects that Pick selects
        ''' stay selected after GetMultiple returns, whereas RhinoCommon unselects them on exit by
        ''' default.
        ''' </summary>
        Public Sub EnableClearObjectsOnEntry(enable As Boolean)
        End Sub
        Public Sub EnableUnselectObjectsOnExit(enable As Boolean)
        End Sub
        Public Sub EnablePreSelect2(enable As Boolean, ignoreUnacceptablePreselectedObjects As Boolean)
            EnablePreSelect = enable
        End Sub
        Public ReadOnly Property ObjectCount As Integer
            Get
                Return _picked.Count
            End Get
        End Property
        Public Function [Object](index As Integer) As ObjRef
            Return _picked(index)
        End Function
        Public Function Objects() As ObjRef()
            Return _picked.ToArray()
        End Function
        Private Function Accepts(o As RhinoObject) As Boolean
            If o Is Nothing OrElse Not o.IsSelectable Then Return False
            If (o.ObjectType And GeometryFilter) = 0 Then Return False
            Return _filter Is Nothing OrElse _filter(o, o.Geometry, ComponentIndex.Unset)
        End Function
        Private Sub Pick(o As RhinoObject)
            If _picked.Any(Function(r) r.Object() Is o) Then Return
            _picked.Add(New ObjRef(o))
            o.Select(True)
        End Sub
        Public Function [Get]() As GetResult
            Return GetMultiple(1, 1)
        End Function
        ''' <summary>Picks objects from ids, names, "all" or "selected" until Enter, the maximum (0 = no maximum) or the end of the queue.</summary>
        Public Function GetMultiple(minimumNumber As Integer, maximumNumber As Integer) As GetResult
            _picked.Clear()
            Dim doc = RhinoDoc.ActiveDoc
            If EnablePreSelect Then
                For Each o In doc.Objects.GetSelectedObjects(False, False)
                    If Accepts(o) Then Pick(o)
                Next
                If _picked.Count >= Math.Max(1, minimumNumber) Then _result = GetResult.Object : Return _result
                _picked.Clear()
            End If
            Do
                If HostInput.Tokens.Count = 0 AndAlso _picked.Count >= Math.Max(1, minimumNumber) Then Exit Do
                Dim r = ReadAnswer(Function(t)
                                       Dim id As Guid
                                       Dim found As IEnumerable(Of RhinoObject)
                                       If Guid.TryParse(t, id) Then
                                           found = {doc.Objects.FindId(id)}
                                       ElseIf String.Equals(t, "all", StringComparison.OrdinalIgnoreCase) Then
                                           found = doc.Objects
                                       ElseIf t.StartsWith("sel", StringComparison.OrdinalIgnoreCase) Then
                                           found = doc.Objects.GetSelectedObjects(False, False)
                                       Else
                                           ' The host stand-in also picks objects by their name.
                                           found = doc.Objects.Where(Function(o) String.Equals(o.Attributes.Name, t, StringComparison.OrdinalIgnoreCase)).ToList
                                           If Not found.Any Then Return GetResult.NoResult
                                       End If
                                       For Each o In found
                                           If Accepts(o) Then Pick(o)
                                       Next
                                       Return GetResult.Object
                                   End Function)
                If r = GetResult.Nothing AndAlso _picked.Count > 0 Then Exit Do
                If r <> GetResult.Object Then Return r
                If maximumNumber > 0 AndAlso _picked.Count >= maximumNumber Then Exit Do
            Loop
            If maximumNumber > 0 AndAlso _picked.Count > maximumNumber Then _picked.RemoveRange(maximumNumber, _picked.Count - maximumNumber)
            _result = If(_picked.Count >= Math.Max(1, minimumNumber), GetResult.Object, GetResult.Cancel)
            Return _result
        End Function
        Protected Overrides Function OnEnter() As GetResult
            If _picked.Count > 0 Then Return GetResult.Nothing
            Return MyBase.OnEnter()
        End Function
    End Class

End Namespace
