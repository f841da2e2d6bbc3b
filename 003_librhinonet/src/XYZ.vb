' Holds a mutable 3D coordinate triple and converts it to and from Rhino Point3d values, formatted
' strings and XML. Every value constructor first resets the fields to zero through ToDefault,
' which takes its zero template from DefaultProperties. That template is built with optToDefault
' False; without that flag the two would call each other without end. Most members report failure
' without throwing: constructors set X to NaN, conversions return Nothing, NaN or Point3d.Unset,
' and parsers return False with the output set to Nothing. ToXElement and ParseXML form a round
' trip keyed on the type name and a Version child element.
Imports Newtonsoft.Json
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports [lib].net
Imports Rhino
Imports Rhino.Geometry

Public NotInheritable Class XYZ

    Implements IDisposable

    <JsonIgnore()> Private _disposed As Boolean = False
    ''' <summary>
    ''' The handle wraps IntPtr.Zero and is owned by this instance; JsonIgnore keeps it and the
    ''' disposed flag out of Json.NET serialization.
    ''' </summary>
    <JsonIgnore()> Private _handle As SafeHandles.SafeFileHandle = New SafeHandles.SafeFileHandle(IntPtr.Zero, True)
    Private _X As Double
    Private _Y As Double
    Private _Z As Double

    ''' <summary>
    ''' With optToDefault False the fields keep their .NET default of zero and ToDefault is skipped;
    ''' DefaultProperties relies on this.
    ''' </summary>
    Public Sub New(Optional optToDefault As Boolean = True)
        Try
            If optToDefault Then ToDefault(Me)
        Catch ex As Exception
            _X = Double.NaN
        End Try
    End Sub
    Public Sub New(item As XYZ)
        Try
            ' A Nothing item is caught below, so the result has X = NaN while Y and Z keep their
            ' field default of zero, because the throw comes before ToDefault and the copy.
            If item Is Nothing Then Throw New Exception
            ToDefault(Me)

            _X = item.X
            _Y = item.Y
            _Z = item.Z
        Catch
            _X = Double.NaN
        End Try
    End Sub
    Public Sub New(ivX As Double, ivY As Double, ivZ As Double)
        Try
            ' The zeros set here are overwritten at once by the arguments; NaN arguments are
            ' stored as given, which is how Unset builds its instance.
            ToDefault(Me)

            _X = ivX
            _Y = ivY
            _Z = ivZ
        Catch
            _X = Double.NaN
        End Try
    End Sub
    Public Sub New(ivPoint3d As Point3d)
        Try
            ToDefault(Me)

            _X = ivPoint3d.X
            _Y = ivPoint3d.Y
            _Z = ivPoint3d.Z
        Catch
            _X = Double.NaN
        End Try
    End Sub
    Public Sub New(ivVector3d As Vector3d)
        Try
            ToDefault(Me)

            _X = ivVector3d.X
            _Y = ivVector3d.Y
            _Z = ivVector3d.Z
        Catch
            _X = Double.NaN
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Return ToString(cDefaultDecimalResolution)
    End Function
    ''' <summary>
    ''' Joins the three formatted coordinates with apostrophes; the apostrophe is one of the
    ''' separators TryParse(String) tries, after comma, semicolon and colon. Any exception from
    ''' lib_Utils.FormatNumber yields Nothing.
    ''' </summary>
    Public Overloads Function ToString(ivDecimalResolution As Integer) As String
        Try
            Return lib_Utils.FormatNumber(_X, ivDecimalResolution, False, True) & "'" &
                   lib_Utils.FormatNumber(_Y, ivDecimalResolution, False, True) & "'" &
                   lib_Utils.FormatNumber(_Z, ivDecimalResolution, False, True)
        Catch
            Return Nothing
        End Try
    End Function
    Public Function ToStringArray() As String()
        Return ToStringArray(cDefaultDecimalResolution)
    End Function
    ''' <summary>
    ''' Same formatting as ToString, returned as three strings in X, Y, Z order, the order
    ''' TryParse(String(), XYZ) reads them.
    ''' </summary>
    Public Function ToStringArray(ivDecimalResolution As Integer) As String()
        Try
            Return {lib_Utils.FormatNumber(_X, ivDecimalResolution, False, True),
                    lib_Utils.FormatNumber(_Y, ivDecimalResolution, False, True),
                    lib_Utils.FormatNumber(_Z, ivDecimalResolution, False, True)}
        Catch
            Return Nothing
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' The _disposed flag makes repeated calls harmless; the handle is released only on the first
    ''' call and only when disposing is True.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _handle.Dispose()
            End If
            _disposed = True
        End If
    End Sub

    Public Property X As Double
        Get
            Return _X
        End Get
        Set(value As Double)
            _X = value
        End Set
    End Property
    Public Property Y As Double
        Get
            Return _Y
        End Get
        Set(value As Double)
            _Y = value
        End Set
    End Property
    Public Property Z As Double
        Get
            Return _Z
        End Get
        Set(value As Double)
            _Z = value
        End Set
    End Property

    ''' <summary>
    ''' The other point must exist and both must agree on Point3d validity; then they are equal when
    ''' the distance is not greater than the tolerance, so (0,0,0) against (0,0,0.01) with the
    ''' default 0.01 gives True, while (0,0,0.011) gives False. iovOtherObj is ByRef but only read.
    ''' </summary>
    Public Function IsEqual(ByRef iovOtherObj As XYZ, Optional optToleranceMillimeters As Double = 0.01) As Boolean
        Try
            If iovOtherObj Is Nothing Then Throw New Exception
            ' Point3d here is this class's own function, so validity is judged on a freshly built
            ' Rhino point, not through lib_Math.DoubleIsValid as IsValid does.
            Dim Me_isSet As Boolean = Point3d.IsValid
            Dim iov_IsSet As Boolean = iovOtherObj.Point3d.IsValid
            If Me_isSet <> iov_IsSet Then Throw New Exception
            If iovOtherObj.Point3d.DistanceTo(Point3d) > optToleranceMillimeters Then Throw New Exception
            Return True
        Catch
        End Try
        Return False
    End Function
    Public Function IsValid() As Boolean
        Try
            ' Each coordinate must pass lib_Math.DoubleIsValid; the first failing one ends the
            ' check with False.
            If Not lib_Math.DoubleIsValid(_X) Then Throw New Exception
            If Not lib_Math.DoubleIsValid(_Y) Then Throw New Exception
            If Not lib_Math.DoubleIsValid(_Z) Then Throw New Exception
            Return True
        Catch
            Return False
        End Try
    End Function
    Public Function ToXML(ivDecimalResolution As Integer) As String
        Try
            Dim oElement As XElement = ToXElement(ivDecimalResolution)
            If oElement Is Nothing = False Then Return oElement.ToString
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The root takes the runtime type name and a Version child holding the executing assembly's
    ''' version; ParseXML later accepts only major 5. Coordinates failing DoubleIsValid are left
    ''' out, and since ParseXML needs all three, such an element does not parse back.
    ''' </summary>
    Public Function ToXElement(ivDecimalResolution As Integer) As XElement
        Try
            Dim oRoot As XElement = New XElement(Me.GetType.Name)
            oRoot.Add(New XElement("Version", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString))
            If lib_Math.DoubleIsValid(_X) Then oRoot.Add(New XElement("X", lib_Utils.FormatNumber(_X, ivDecimalResolution, False, True)))
            If lib_Math.DoubleIsValid(_Y) Then oRoot.Add(New XElement("Y", lib_Utils.FormatNumber(_Y, ivDecimalResolution, False, True)))
            If lib_Math.DoubleIsValid(_Z) Then oRoot.Add(New XElement("Z", lib_Utils.FormatNumber(_Z, ivDecimalResolution, False, True)))

            Return oRoot
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Built fresh on each call; IsEqual and DistanceTo test its IsValid to catch unusable
    ''' coordinates.
    ''' </summary>
    Public Function Point3d() As Point3d
        Try
            Return New Point3d(_X, _Y, _Z)
        Catch
        End Try
        Return Geometry.Point3d.Unset
    End Function
    ''' <summary>
    ''' Returns NaN instead of throwing when the other point is Nothing, fails IsValid, or either
    ''' side converts to an invalid Point3d.
    ''' </summary>
    Public Function DistanceTo(item As XYZ) As Double
        Try
            If item Is Nothing OrElse item.IsValid = False Then Throw New Exception
            Dim meP As Point3d = Point3d()
            If meP.IsValid = False Then Throw New Exception
            Dim itemP As Point3d = item.Point3d()
            If itemP.IsValid = False Then Throw New Exception
            Return meP.DistanceTo(itemP)
        Catch
        End Try
        Return Double.NaN
    End Function
    ''' <summary>
    ''' An invalid argument or an invalid own point gives NaN.
    ''' </summary>
    Public Function DistanceTo(item As Point3d) As Double
        Try
            If item.IsValid = False Then Throw New Exception
            Dim meP As Point3d = Point3d()
            If meP.IsValid = False Then Throw New Exception
            Return meP.DistanceTo(item)
        Catch
        End Try
        Return Double.NaN
    End Function
    ''' <summary>
    ''' Comma is the first separator TryParse(String) tries, so this form takes the shortest path
    ''' back through it.
    ''' </summary>
    Public Function ToCommandLineString(ivDecimalResolution As Integer) As String
        Try
            Dim xStr As String = lib_Utils.FormatNumber(_X, ivDecimalResolution, False, True)
            Dim yStr As String = lib_Utils.FormatNumber(_Y, ivDecimalResolution, False, True)
            Dim zStr As String = lib_Utils.FormatNumber(_Z, ivDecimalResolution, False, True)

            Return xStr & "," & yStr & "," & zStr
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Negates each coordinate in place, mirroring through the origin; NaN stays NaN.
    ''' </summary>
    Public Sub Reverse()
        _X = -_X
        _Y = -_Y
        _Z = -_Z
    End Sub
    ''' <summary>
    ''' A Transform equal to Nothing, the structure's default value, or one that is not valid leaves
    ''' the coordinates untouched; otherwise the point is transformed as a Point3d and copied back,
    ''' and exceptions are swallowed.
    ''' </summary>
    Public Sub Transform(ivTransform As Transform)
        Try
            If ivTransform = Nothing OrElse ivTransform.IsValid = False Then Return
            Dim oPoint As Point3d = New Point3d(_X, _Y, _Z)
            oPoint.Transform(ivTransform)
            _X = oPoint.X
            _Y = oPoint.Y
            _Z = oPoint.Z
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each access builds a new instance, so changing a returned object never affects later
    ''' callers; Origin behaves the same.
    ''' </summary>
    Public Shared ReadOnly Property Unset As XYZ
        Get
            Return New XYZ(Double.NaN, Double.NaN, Double.NaN)
        End Get
    End Property
    Public Shared ReadOnly Property Origin As XYZ
        Get
            Return New XYZ(0, 0, 0)
        End Get
    End Property

    ''' <summary>
    ''' Separators are tried in order comma, semicolon, colon, apostrophe, tilde, then the platform
    ''' newline, moving on only while a split does not give exactly three parts. Empty parts are
    ''' kept, so "1,,3" stays a three-part comma split and reaches number parsing with an empty
    ''' middle part instead of trying the next separator.
    ''' </summary>
    Public Shared Function TryParse(ivString As String, ByRef item As XYZ) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivString) Then Throw New Exception

            item = New XYZ

            Dim xyzArray() As String = ivString.Split(Char.Parse(","), System.StringSplitOptions.None)
            If xyzArray Is Nothing OrElse xyzArray.Length <> 3 Then xyzArray = ivString.Split(Char.Parse(";"), System.StringSplitOptions.None)
            If xyzArray Is Nothing OrElse xyzArray.Length <> 3 Then xyzArray = ivString.Split(Char.Parse(":"), System.StringSplitOptions.None)
            If xyzArray Is Nothing OrElse xyzArray.Length <> 3 Then xyzArray = ivString.Split(Char.Parse("'"), System.StringSplitOptions.None)
            If xyzArray Is Nothing OrElse xyzArray.Length <> 3 Then xyzArray = ivString.Split("~", System.StringSplitOptions.None)
            If xyzArray Is Nothing OrElse xyzArray.Length <> 3 Then xyzArray = ivString.Split(System.Environment.NewLine, System.StringSplitOptions.None)
            ' Only the final newline split may pass with more than three parts, e.g. four numbers
            ' on four lines, whose first three are used; "1 2 3" matches no separator and fails
            ' here.
            If xyzArray Is Nothing OrElse xyzArray.Length < 3 Then Throw New Exception
            ' Trimming lets "1, 2, 3" parse despite the spaces after the commas.
            For xyzIndex As Integer = 0 To xyzArray.Length - 1
                xyzArray(xyzIndex) = xyzArray(xyzIndex).Trim
            Next

            Return TryParse(xyzArray, item)

        Catch
            item = Nothing
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Entries past the third are ignored. item.X, item.Y and item.Z are properties passed ByRef,
    ''' so VB copies each parsed value back into the property when DoubleTryParse returns.
    ''' </summary>
    Public Shared Function TryParse(ivArray() As String, ByRef item As XYZ) As Boolean
        Try
            If ivArray Is Nothing Then Throw New Exception
            item = New XYZ
            If ivArray.Length < 3 Then Throw New Exception
            If Not lib_Parse.DoubleTryParse(ivArray(0), item.X) Then Throw New Exception
            If Not lib_Parse.DoubleTryParse(ivArray(1), item.Y) Then Throw New Exception
            If Not lib_Parse.DoubleTryParse(ivArray(2), item.Z) Then Throw New Exception
            Return True
        Catch
            item = Nothing
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses into locals and builds the result only after all three succeed; any blank or
    ''' unparsable part leaves item as Nothing.
    ''' </summary>
    Public Shared Function TryParse(ivX As String, ivY As String, ivZ As String, ByRef item As XYZ) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivX) Then Throw New Exception
            If String.IsNullOrWhiteSpace(ivY) Then Throw New Exception
            If String.IsNullOrWhiteSpace(ivZ) Then Throw New Exception
            item = New XYZ
            Dim oX As Double
            If Not lib_Parse.DoubleTryParse(ivX, oX) Then Throw New Exception
            Dim oY As Double
            If Not lib_Parse.DoubleTryParse(ivY, oY) Then Throw New Exception
            Dim oZ As Double
            If Not lib_Parse.DoubleTryParse(ivZ, oZ) Then Throw New Exception
            item = New XYZ(oX, oY, oZ)
            Return True
        Catch
            item = Nothing
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Accepts the element itself when its name matches the type name case-insensitively, else the
    ''' first descendant named exactly after the type, as Descendants compares names
    ''' case-sensitively. Only Version major 5 is read; X, Y and Z must all parse and the result
    ''' must pass IsValid, otherwise item becomes Nothing.
    ''' </summary>
    Public Shared Function ParseXML(ivNode As XElement, ByRef item As XYZ) As Boolean
        Try
            If ivNode Is Nothing Then Throw New Exception
            item = New XYZ
            Dim sMyName As String = item.GetType.Name

            Dim oNode As XElement = If(ivNode.Name.LocalName.Equals(sMyName, StringComparison.OrdinalIgnoreCase),
                                       ivNode,
                                       ivNode.Descendants(sMyName).FirstOrDefault
                                       )
            If oNode Is Nothing Then Throw New Exception

            ' Null-conditional reads turn a missing Version element into Nothing, which the next
            ' check treats as failure.
            Dim oVerStr As String = oNode.Element("Version")?.Value?.Trim
            Dim oVer As System.Version = Nothing
            If String.IsNullOrWhiteSpace(oVerStr) OrElse System.Version.TryParse(oVerStr, oVer) = False Then Throw New Exception

            If oVer.Major = 5 Then
                Dim oxStr As String = oNode.Element("X")?.Value?.Trim
                If lib_Parse.DoubleTryParse(oxStr, item.X) = False Then Throw New Exception

                Dim oyStr As String = oNode.Element("Y")?.Value?.Trim
                If lib_Parse.DoubleTryParse(oyStr, item.Y) = False Then Throw New Exception

                Dim ozStr As String = oNode.Element("Z")?.Value?.Trim
                If lib_Parse.DoubleTryParse(ozStr, item.Z) = False Then Throw New Exception

                If Not item.IsValid Then Throw New Exception

                Return True
            Else
                Throw New Exception
            End If
        Catch ex As Exception

        End Try
        item = Nothing
        Return False
    End Function
    ''' <summary>
    ''' XElement.Parse throws on malformed text; that is caught here and reported as False.
    ''' </summary>
    Public Shared Function ParseXML(ivXMLContent As String, ByRef item As XYZ) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivXMLContent) Then Throw New Exception
            Return ParseXML(XElement.Parse(ivXMLContent), item)
        Catch
        End Try
        item = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Passing False to the constructor is what keeps ToDefault and DefaultProperties from calling
    ''' each other without end.
    ''' </summary>
    Public Shared Function DefaultProperties() As XYZ
        Return New XYZ(False) With {
            .X = 0,
            .Y = 0,
            .Z = 0
        }
    End Function
    ''' <summary>
    ''' Copies the zero template into an existing instance; item must not be Nothing, or the
    ''' property sets throw.
    ''' </summary>
    Public Shared Sub ToDefault(ByRef item As XYZ)
        Dim oDefault As XYZ = XYZ.DefaultProperties

        item.X = oDefault.X
        item.Y = oDefault.Y
        item.Z = oDefault.Z
    End Sub

End Class
