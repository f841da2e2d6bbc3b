' Plain stand-in for the RhinoCommon API (not McNeel's code): points, vectors, intervals, planes,
' transforms, lines and bounding boxes, with exact closed-form maths.

Namespace Rhino

    ''' <summary>
    ''' Mutable value types for points, vectors, intervals, planes, 4x4 transforms, lines and
    ''' bounding boxes, all built on the unset sentinel and finiteness test in RhinoMath that every
    ''' IsValid check uses. A Transform is applied through its multiply operators, and the Transform
    ''' methods of Point3d, Vector3d, Plane, Line and BoundingBox call those operators; BoundingBox
    ''' maps its eight corners and rebuilds a box around them. Plane constructors build orthonormal
    ''' frames from Vector3d Unitize, PerpendicularTo and CrossProduct. FitPlaneToPoints takes the
    ''' eigenvectors of the points' scatter matrix, which GeoUtil.Jacobi3 computes. Because these
    ''' are structures, methods such as Unitize change only the copy they are called on.
    ''' </summary>
    Public NotInheritable Class RhinoMath
        Public Const UnsetValue As Double = -1.23432101234321E+308
        Public Const UnsetSingle As Single = -1.234321E+38F
        Public Const ZeroTolerance As Double = 0.000000000001
        Public Const SqrtEpsilon As Double = 0.000000014901161193847656
        Public Const DefaultAngleTolerance As Double = Math.PI / 180.0

        Public Shared Function ToRadians(degrees As Double) As Double
            Return degrees * Math.PI / 180.0
        End Function
        Public Shared Function ToDegrees(radians As Double) As Double
            Return radians * 180.0 / Math.PI
        End Function
        Public Shared Function IsValidDouble(x As Double) As Boolean
            Return x <> UnsetValue AndAlso Not Double.IsNaN(x) AndAlso Not Double.IsInfinity(x)
        End Function
        Public Shared Function Clamp(value As Double, bound1 As Double, bound2 As Double) As Double
            Dim lo = Math.Min(bound1, bound2), hi = Math.Max(bound1, bound2)
            Return Math.Max(lo, Math.Min(hi, value))
        End Function

        ''' <summary>Factor that converts a length in unit system "from" to unit system "to".</summary>
        Public Shared Function UnitScale(from As UnitSystem, [to] As UnitSystem) As Double
            Dim a = MetersPerUnit(from), b = MetersPerUnit([to])
            If a <= 0 OrElse b <= 0 Then Return 1.0
            Return a / b
        End Function
        Friend Shared Function MetersPerUnit(u As UnitSystem) As Double
            Select Case u
                Case UnitSystem.Angstroms : Return 0.0000000001
                Case UnitSystem.Nanometers : Return 0.000000001
                Case UnitSystem.Microns : Return 0.000001
                Case UnitSystem.Millimeters : Return 0.001
                Case UnitSystem.Centimeters : Return 0.01
                Case UnitSystem.Decimeters : Return 0.1
                Case UnitSystem.Meters : Return 1.0
                Case UnitSystem.Dekameters : Return 10.0
                Case UnitSystem.Hectometers : Return 100.0
                Case UnitSystem.Kilometers : Return 1000.0
                Case UnitSystem.Megameters : Return 1000000.0
                Case UnitSystem.Gigameters : Return 1000000000.0
                Case UnitSystem.Microinches : Return 0.0000000254
                Case UnitSystem.Mils : Return 0.0000254
                Case UnitSystem.Inches : Return 0.0254
                Case UnitSystem.Feet : Return 0.3048
                Case UnitSystem.Yards : Return 0.9144
                Case UnitSystem.Miles : Return 1609.344
                Case UnitSystem.PrinterPoints : Return 0.0254 / 72.0
                Case UnitSystem.PrinterPicas : Return 0.0254 / 6.0
                Case UnitSystem.NauticalMiles : Return 1852.0
                Case UnitSystem.AstronomicalUnits : Return 149597870700.0
                Case UnitSystem.LightYears : Return 9460730472580800.0
                Case UnitSystem.Parsecs : Return 3.0856775814913674E+16
                Case Else : Return 0
            End Select
        End Function
    End Class

    Public Enum UnitSystem
        None = 0
        Angstroms = 12
        Nanometers = 13
        Microns = 1
        Millimeters = 2
        Centimeters = 3
        Decimeters = 14
        Meters = 4
        Dekameters = 15
        Hectometers = 16
        Kilometers = 5
        Megameters = 17
        Gigameters = 18
        Microinches = 6
        Mils = 7
        Inches = 8
        Feet = 9
        Yards = 19
        Miles = 10
        PrinterPoints = 20
        PrinterPicas = 21
        NauticalMiles = 22
        AstronomicalUnits = 23
        LightYears = 24
        Parsecs = 25
        CustomUnits = 11
        Unset = 255
    End Enum

End Namespace

Namespace Rhino.Geometry

    Public Structure Point3d
        Private _x, _y, _z As Double
        Private Sub Assign(p As Point3d)
            _x = p.X : _y = p.Y : _z = p.Z
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub
        Public Sub New(point As Point3d)
            _x = point.X : _y = point.Y : _z = point.Z
        End Sub
        Public Sub New(vector As Vector3d)
            _x = vector.X : _y = vector.Y : _z = vector.Z
        End Sub
        Public Sub New(point As Point3f)
            _x = point.X : _y = point.Y : _z = point.Z
        End Sub
        Public Property X As Double
            Get
                Return _x
            End Get
            Set(value As Double)
                _x = value
            End Set
        End Property
        Public Property Y As Double
            Get
                Return _y
            End Get
            Set(value As Double)
                _y = value
            End Set
        End Property
        Public Property Z As Double
            Get
                Return _z
            End Get
            Set(value As Double)
                _z = value
            End Set
        End Property
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property Unset As Point3d
            Get
                Return New Point3d(RhinoMath.UnsetValue, RhinoMath.UnsetValue, RhinoMath.UnsetValue)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(_x) AndAlso RhinoMath.IsValidDouble(_y) AndAlso RhinoMath.IsValidDouble(_z)
            End Get
        End Property
        Public Function DistanceTo(other As Point3d) As Double
            Return Math.Sqrt(DistanceToSquared(other))
        End Function
        Public Function DistanceToSquared(other As Point3d) As Double
            Dim dx = other.X - _x, dy = other.Y - _y, dz = other.Z - _z
            Return dx * dx + dy * dy + dz * dz
        End Function
        Public Sub Transform(xform As Transform)
            Assign(xform * Me)
        End Sub
        Public Function EpsilonEquals(other As Point3d, epsilon As Double) As Boolean
            Return Math.Abs(_x - other.X) <= epsilon AndAlso Math.Abs(_y - other.Y) <= epsilon AndAlso Math.Abs(_z - other.Z) <= epsilon
        End Function
        Public Shared Function Add(a As Point3d, b As Vector3d) As Point3d
            Return a + b
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", _x, _y, _z)
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point3d AndAlso Me = DirectCast(obj, Point3d)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 2) Xor (_z.GetHashCode() >> 2)
        End Function
        Public Shared Operator +(point As Point3d, other As Point3d) As Point3d
            Return New Point3d(point.X + other.X, point.Y + other.Y, point.Z + other.Z)
        End Operator
        Public Shared Operator +(point As Point3d, vector As Vector3d) As Point3d
            Return New Point3d(point.X + vector.X, point.Y + vector.Y, point.Z + vector.Z)
        End Operator
        Public Shared Operator -(point As Point3d, vector As Vector3d) As Point3d
            Return New Point3d(point.X - vector.X, point.Y - vector.Y, point.Z - vector.Z)
        End Operator
        Public Shared Operator -(point As Point3d, other As Point3d) As Vector3d
            Return New Vector3d(point.X - other.X, point.Y - other.Y, point.Z - other.Z)
        End Operator
        Public Shared Operator -(point As Point3d) As Point3d
            Return New Point3d(-point.X, -point.Y, -point.Z)
        End Operator
        Public Shared Operator *(point As Point3d, t As Double) As Point3d
            Return New Point3d(point.X * t, point.Y * t, point.Z * t)
        End Operator
        Public Shared Operator *(t As Double, point As Point3d) As Point3d
            Return New Point3d(point.X * t, point.Y * t, point.Z * t)
        End Operator
        Public Shared Operator /(point As Point3d, t As Double) As Point3d
            Return New Point3d(point.X / t, point.Y / t, point.Z / t)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Shared Widening Operator CType(point As Point3f) As Point3d
            Return New Point3d(point.X, point.Y, point.Z)
        End Operator
        Public Shared Narrowing Operator CType(point As Point3d) As Vector3d
            Return New Vector3d(point.X, point.Y, point.Z)
        End Operator
    End Structure

    Public Structure Point3f
        Private _x, _y, _z As Single
        Public Sub New(x As Single, y As Single, z As Single)
            _x = x : _y = y : _z = z
        End Sub
        Public Property X As Single
            Get
                Return _x
            End Get
            Set(value As Single)
                _x = value
            End Set
        End Property
        Public Property Y As Single
            Get
                Return _y
            End Get
            Set(value As Single)
                _y = value
            End Set
        End Property
        Public Property Z As Single
            Get
                Return _z
            End Get
            Set(value As Single)
                _z = value
            End Set
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                ' Only X is compared with UnsetSingle here, so a Y or Z equal to UnsetSingle still
                ' passes, whereas RhinoCommon's Point3f.IsValid checks each of the three
                ' coordinates against the single-precision unset value.
                Return RhinoMath.IsValidDouble(_x) AndAlso RhinoMath.IsValidDouble(_y) AndAlso RhinoMath.IsValidDouble(_z) AndAlso _x <> RhinoMath.UnsetSingle
            End Get
        End Property
        Public Function DistanceTo(other As Point3f) As Double
            Dim dx As Double = other.X - _x, dy As Double = other.Y - _y, dz As Double = other.Z - _z
            Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", _x, _y, _z)
        End Function
        Public Shared Narrowing Operator CType(point As Point3d) As Point3f
            Return New Point3f(CSng(point.X), CSng(point.Y), CSng(point.Z))
        End Operator
    End Structure

    Public Structure Point2d
        Private _x, _y As Double
        Public Sub New(x As Double, y As Double)
            _x = x : _y = y
        End Sub
        Public Property X As Double
            Get
                Return _x
            End Get
            Set(value As Double)
                _x = value
            End Set
        End Property
        Public Property Y As Double
            Get
                Return _y
            End Get
            Set(value As Double)
                _y = value
            End Set
        End Property
        Public Shared ReadOnly Property Unset As Point2d
            Get
                Return New Point2d(RhinoMath.UnsetValue, RhinoMath.UnsetValue)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(_x) AndAlso RhinoMath.IsValidDouble(_y)
            End Get
        End Property
        Public Function DistanceTo(other As Point2d) As Double
            Return Math.Sqrt((other.X - _x) ^ 2 + (other.Y - _y) ^ 2)
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1}", _x, _y)
        End Function
    End Structure

    Public Structure Vector3d
        Private _x, _y, _z As Double
        Private Sub Assign(p As Vector3d)
            _x = p.X : _y = p.Y : _z = p.Z
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub
        Public Sub New(vector As Vector3d)
            _x = vector.X : _y = vector.Y : _z = vector.Z
        End Sub
        Public Sub New(point As Point3d)
            _x = point.X : _y = point.Y : _z = point.Z
        End Sub
        Public Property X As Double
            Get
                Return _x
            End Get
            Set(value As Double)
                _x = value
            End Set
        End Property
        Public Property Y As Double
            Get
                Return _y
            End Get
            Set(value As Double)
                _y = value
            End Set
        End Property
        Public Property Z As Double
            Get
                Return _z
            End Get
            Set(value As Double)
                _z = value
            End Set
        End Property
        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
        Public Shared ReadOnly Property Zero As Vector3d
            Get
                Return New Vector3d(0, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property Unset As Vector3d
            Get
                Return New Vector3d(RhinoMath.UnsetValue, RhinoMath.UnsetValue, RhinoMath.UnsetValue)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(_x) AndAlso RhinoMath.IsValidDouble(_y) AndAlso RhinoMath.IsValidDouble(_z)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_x * _x + _y * _y + _z * _z)
            End Get
        End Property
        Public ReadOnly Property SquareLength As Double
            Get
                Return _x * _x + _y * _y + _z * _z
            End Get
        End Property
        Public ReadOnly Property IsZero As Boolean
            Get
                Return _x = 0 AndAlso _y = 0 AndAlso _z = 0
            End Get
        End Property
        Public Function IsTiny(Optional tolerance As Double = RhinoMath.ZeroTolerance) As Boolean
            Return Math.Abs(_x) <= tolerance AndAlso Math.Abs(_y) <= tolerance AndAlso Math.Abs(_z) <= tolerance
        End Function
        Public Function Unitize() As Boolean
            Dim l = Length
            If Not IsValid OrElse l <= 0 Then Return False
            _x /= l : _y /= l : _z /= l
            Return True
        End Function
        Public Function Reverse() As Boolean
            If Not IsValid Then Return False
            _x = -_x : _y = -_y : _z = -_z
            Return True
        End Function
        Public Sub Transform(transformation As Transform)
            Assign(transformation * Me)
        End Sub
        ''' <summary>Sets this vector to one perpendicular to the given vector.</summary>
        Public Function PerpendicularTo(other As Vector3d) As Boolean
            Dim ax = Math.Abs(other.X), ay = Math.Abs(other.Y), az = Math.Abs(other.Z)
            If other.IsTiny(0) Then Return False
            If ax <= ay AndAlso ax <= az Then
                Assign(New Vector3d(0, -other.Z, other.Y))
            ElseIf ay <= az Then
                Assign(New Vector3d(-other.Z, 0, other.X))
            Else
                Assign(New Vector3d(-other.Y, other.X, 0))
            End If
            Return True
        End Function
        ''' <summary>1 parallel, -1 anti-parallel, 0 neither (angle tolerance in radians).</summary>
        Public Function IsParallelTo(other As Vector3d, Optional angleTolerance As Double = RhinoMath.DefaultAngleTolerance) As Integer
            Dim a = VectorAngle(Me, other)
            If a = RhinoMath.UnsetValue Then Return 0
            If a <= angleTolerance Then Return 1
            If Math.PI - a <= angleTolerance Then Return -1
            Return 0
        End Function
        Public Shared Function CrossProduct(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function
        ''' <summary>Angle between two vectors, 0..pi radians; Unset when either is zero.</summary>
        Public Shared Function VectorAngle(a As Vector3d, b As Vector3d) As Double
            If Not a.Unitize() OrElse Not b.Unitize() Then Return RhinoMath.UnsetValue
            Dim d = a * b
            If d > 1.0 Then d = 1.0
            If d < -1.0 Then d = -1.0
            Return Math.Acos(d)
        End Function
        ''' <summary>Counterclockwise angle from a to b measured in the plane, 0..2pi radians.</summary>
        Public Shared Function VectorAngle(a As Vector3d, b As Vector3d, plane As Plane) As Double
            Dim ax = a * plane.XAxis, ay = a * plane.YAxis
            Dim bx = b * plane.XAxis, by = b * plane.YAxis
            If (ax = 0 AndAlso ay = 0) OrElse (bx = 0 AndAlso by = 0) Then Return RhinoMath.UnsetValue
            Dim ang = Math.Atan2(ax * by - ay * bx, ax * bx + ay * by)
            If ang < 0 Then ang += 2 * Math.PI
            Return ang
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", _x, _y, _z)
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Vector3d AndAlso Me = DirectCast(obj, Vector3d)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _x.GetHashCode() Xor (_y.GetHashCode() << 2) Xor (_z.GetHashCode() >> 2)
        End Function
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return New Vector3d(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator *(a As Vector3d, b As Vector3d) As Double
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Operator
        Public Shared Operator *(t As Double, vector As Vector3d) As Vector3d
            Return New Vector3d(vector.X * t, vector.Y * t, vector.Z * t)
        End Operator
        Public Shared Operator *(vector As Vector3d, t As Double) As Vector3d
            Return New Vector3d(vector.X * t, vector.Y * t, vector.Z * t)
        End Operator
        Public Shared Operator /(vector As Vector3d, t As Double) As Vector3d
            Return New Vector3d(vector.X / t, vector.Y / t, vector.Z / t)
        End Operator
        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a = b
        End Operator
        Public Shared Narrowing Operator CType(vector As Vector3d) As Point3d
            Return New Point3d(vector.X, vector.Y, vector.Z)
        End Operator
    End Structure

    Public Structure Interval
        Private _t0, _t1 As Double
        Public Sub New(t0 As Double, t1 As Double)
            _t0 = t0 : _t1 = t1
        End Sub
        Public Property T0 As Double
            Get
                Return _t0
            End Get
            Set(value As Double)
                _t0 = value
            End Set
        End Property
        Public Property T1 As Double
            Get
                Return _t1
            End Get
            Set(value As Double)
                _t1 = value
            End Set
        End Property
        Public Shared ReadOnly Property Unset As Interval
            Get
                Return New Interval(RhinoMath.UnsetValue, RhinoMath.UnsetValue)
            End Get
        End Property
        Public ReadOnly Property Min As Double
            Get
                Return Math.Min(_t0, _t1)
            End Get
        End Property
        Public ReadOnly Property Max As Double
            Get
                Return Math.Max(_t0, _t1)
            End Get
        End Property
        Public ReadOnly Property Mid As Double
            Get
                Return 0.5 * (_t0 + _t1)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return _t1 - _t0
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return RhinoMath.IsValidDouble(_t0) AndAlso RhinoMath.IsValidDouble(_t1)
            End Get
        End Property
        Public ReadOnly Property IsIncreasing As Boolean
            Get
                Return IsValid AndAlso _t0 < _t1
            End Get
        End Property
        Public Function ParameterAt(normalizedParameter As Double) As Double
            Return _t0 + normalizedParameter * (_t1 - _t0)
        End Function
        Public Function NormalizedParameterAt(intervalParameter As Double) As Double
            If _t1 = _t0 Then Return 0
            Return (intervalParameter - _t0) / (_t1 - _t0)
        End Function
        Public Function IncludesParameter(t As Double) As Boolean
            Return t >= Min AndAlso t <= Max
        End Function
        Public Sub Swap()
            Dim a = _t0 : _t0 = _t1 : _t1 = a
        End Sub
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1}", _t0, _t1)
        End Function
        Public Shared Operator =(a As Interval, b As Interval) As Boolean
            Return a.T0 = b.T0 AndAlso a.T1 = b.T1
        End Operator
        Public Shared Operator <>(a As Interval, b As Interval) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Enum PlaneFitResult
        Failure = -1
        Success = 0
        Inclined = 1
    End Enum

    Public Structure Plane
        Private _origin As Point3d
        Private _x, _y, _z As Vector3d
        Private Sub Assign(p As Plane)
            _origin = p.Origin : _x = p.XAxis : _y = p.YAxis : _z = p.ZAxis
        End Sub

        ''' <summary>Plane through origin with the given normal; X axis picked perpendicular to it.</summary>
        Public Sub New(origin As Point3d, normal As Vector3d)
            Dim n = normal
            n.Unitize()
            Dim xv As Vector3d
            xv.PerpendicularTo(n)
            xv.Unitize()
            _origin = origin : _z = n : _x = xv : _y = Vector3d.CrossProduct(n, xv)
        End Sub
        ''' <summary>Plane from an origin and two directions; Y is made perpendicular to X.</summary>
        Public Sub New(origin As Point3d, xDirection As Vector3d, yDirection As Vector3d)
            Dim xv = xDirection, zv = Vector3d.CrossProduct(xDirection, yDirection)
            xv.Unitize()
            If Not zv.Unitize() Then
                Assign(Unset) : Return
            End If
            _origin = origin : _x = xv : _z = zv : _y = Vector3d.CrossProduct(zv, xv)
        End Sub
        Public Sub New(origin As Point3d, xPoint As Point3d, yPoint As Point3d)
            Me.New(origin, xPoint - origin, yPoint - origin)
        End Sub
        Public Sub New(other As Plane)
            _origin = other.Origin : _x = other.XAxis : _y = other.YAxis : _z = other.ZAxis
        End Sub
        Public Property Origin As Point3d
            Get
                Return _origin
            End Get
            Set(value As Point3d)
                _origin = value
            End Set
        End Property
        Public Property XAxis As Vector3d
            Get
                Return _x
            End Get
            Set(value As Vector3d)
                _x = value
            End Set
        End Property
        Public Property YAxis As Vector3d
            Get
                Return _y
            End Get
            Set(value As Vector3d)
                _y = value
            End Set
        End Property
        Public Property ZAxis As Vector3d
            Get
                Return _z
            End Get
            Set(value As Vector3d)
                _z = value
            End Set
        End Property
        Public ReadOnly Property Normal As Vector3d
            Get
                Return _z
            End Get
        End Property
        Public Shared ReadOnly Property WorldXY As Plane
            Get
                Return Make(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis)
            End Get
        End Property
        Public Shared ReadOnly Property WorldYZ As Plane
            Get
                Return Make(Point3d.Origin, Vector3d.YAxis, Vector3d.ZAxis, Vector3d.XAxis)
            End Get
        End Property
        Public Shared ReadOnly Property WorldZX As Plane
            Get
                Return Make(Point3d.Origin, Vector3d.ZAxis, Vector3d.XAxis, Vector3d.YAxis)
            End Get
        End Property
        Public Shared ReadOnly Property Unset As Plane
            Get
                Return Make(Point3d.Unset, Vector3d.Unset, Vector3d.Unset, Vector3d.Unset)
            End Get
        End Property
        Private Shared Function Make(o As Point3d, x As Vector3d, y As Vector3d, z As Vector3d) As Plane
            Dim p As Plane
            p._origin = o : p._x = x : p._y = y : p._z = z
            Return p
        End Function
        Public ReadOnly Property IsValid As Boolean
            Get
                If Not _origin.IsValid OrElse Not _x.IsValid OrElse Not _y.IsValid OrElse Not _z.IsValid Then Return False
                If Math.Abs(_x.Length - 1) > 0.000001 OrElse Math.Abs(_y.Length - 1) > 0.000001 OrElse Math.Abs(_z.Length - 1) > 0.000001 Then Return False
                Return Math.Abs(_x * _y) < 0.000001 AndAlso Math.Abs(_x * _z) < 0.000001 AndAlso Math.Abs(_y * _z) < 0.000001
            End Get
        End Property
        ''' <summary>Signed distance (positive on the Z axis side).</summary>
        Public Function DistanceTo(testPoint As Point3d) As Double
            Return (testPoint - _origin) * _z
        End Function
        Public Function ClosestPoint(testPoint As Point3d) As Point3d
            Return testPoint - DistanceTo(testPoint) * _z
        End Function
        Public Function ClosestParameter(testPoint As Point3d, ByRef s As Double, ByRef t As Double) As Boolean
            Dim v = testPoint - _origin
            s = v * _x : t = v * _y
            Return IsValid
        End Function
        Public Function PointAt(u As Double, v As Double) As Point3d
            Return _origin + u * _x + v * _y
        End Function
        Public Function PointAt(u As Double, v As Double, w As Double) As Point3d
            Return _origin + u * _x + v * _y + w * _z
        End Function
        ''' <summary>Coordinates of a world point in this plane's frame.</summary>
        Public Function RemapToPlaneSpace(ptSample As Point3d, ByRef ptPlane As Point3d) As Boolean
            Dim v = ptSample - _origin
            ptPlane = New Point3d(v * _x, v * _y, v * _z)
            Return IsValid
        End Function
        Public Function Flip() As Boolean
            Dim t = _x : _x = _y : _y = t : _z = -_z
            Return True
        End Function
        Public Function Transform(xform As Transform) As Boolean
            If Not IsValid OrElse Not xform.IsValid Then Return False
            Dim o = xform * _origin
            Dim px = xform * (_origin + _x) - o
            Dim py = xform * (_origin + _y) - o
            Dim np As New Plane(o, px, py)
            If Not np.IsValid Then Return False
            Assign(np)
            Return True
        End Function
        Public Shared Function FitPlaneToPoints(points As IEnumerable(Of Point3d), ByRef plane As Plane) As PlaneFitResult
            Dim pts = points?.ToList()
            If pts Is Nothing OrElse pts.Count < 3 Then Return PlaneFitResult.Failure
            Dim c As New Point3d(pts.Average(Function(p) p.X), pts.Average(Function(p) p.Y), pts.Average(Function(p) p.Z))
            Dim m(2, 2) As Double
            For Each p In pts
                Dim d() As Double = {p.X - c.X, p.Y - c.Y, p.Z - c.Z}
                For i = 0 To 2
                    For j = 0 To 2
                        m(i, j) += d(i) * d(j)
                    Next
                Next
            Next
            Dim vals(2) As Double, vecs(2, 2) As Double
            GeoUtil.Jacobi3(m, vals, vecs)
            Dim order = {0, 1, 2}.OrderByDescending(Function(i) vals(i)).ToArray()
            Dim xv As New Vector3d(vecs(0, order(0)), vecs(1, order(0)), vecs(2, order(0)))
            Dim zv As New Vector3d(vecs(0, order(2)), vecs(1, order(2)), vecs(2, order(2)))
            If vals(order(1)) <= 1.0E-20 Then Return PlaneFitResult.Failure
            plane = New Plane(c, xv, Vector3d.CrossProduct(zv, xv))
            Return If(plane.IsValid, PlaneFitResult.Success, PlaneFitResult.Failure)
        End Function
        Public Overrides Function ToString() As String
            Return String.Format("Origin={0} XAxis={1}, YAxis={2}, ZAxis={3}", _origin, _x, _y, _z)
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Plane AndAlso Me = DirectCast(obj, Plane)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _origin.GetHashCode() Xor _z.GetHashCode()
        End Function
        Public Shared Operator =(a As Plane, b As Plane) As Boolean
            Return a.Origin = b.Origin AndAlso a.XAxis = b.XAxis AndAlso a.YAxis = b.YAxis AndAlso a.ZAxis = b.ZAxis
        End Operator
        Public Shared Operator <>(a As Plane, b As Plane) As Boolean
            Return Not a = b
        End Operator
    End Structure

    ''' <summary>A 4x4 matrix acting on homogeneous points.</summary>
    Public Structure Transform
        Private _m(,) As Double

        Public Sub New(diagonalValue As Double)
            _m = New Double(3, 3) {}
            For i = 0 To 3
                _m(i, i) = diagonalValue
            Next
        End Sub
        Private ReadOnly Property M As Double(,)
            Get
                If _m Is Nothing Then _m = New Double(3, 3) {}
                Return _m
            End Get
        End Property
        Default Public Property Item(row As Integer, column As Integer) As Double
            Get
                Return M(row, column)
            End Get
            Set(value As Double)
                Dim c = CType(M.Clone(), Double(,))
                c(row, column) = value
                _m = c
            End Set
        End Property
        Public ReadOnly Property M00 As Double
            Get
                Return M(0, 0)
            End Get
        End Property
        Public ReadOnly Property M03 As Double
            Get
                Return M(0, 3)
            End Get
        End Property
        Public ReadOnly Property M13 As Double
            Get
                Return M(1, 3)
            End Get
        End Property
        Public ReadOnly Property M23 As Double
            Get
                Return M(2, 3)
            End Get
        End Property
        Public Shared ReadOnly Property Identity As Transform
            Get
                Return New Transform(1.0)
            End Get
        End Property
        Public Shared ReadOnly Property Unset As Transform
            Get
                Dim t As New Transform(0)
                For i = 0 To 3
                    For j = 0 To 3
                        t._m(i, j) = RhinoMath.UnsetValue
                    Next
                Next
                Return t
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                If _m Is Nothing Then Return True
                For Each v In _m
                    If Not RhinoMath.IsValidDouble(v) Then Return False
                Next
                Return True
            End Get
        End Property
        Public ReadOnly Property IsIdentity As Boolean
            Get
                Return Me = Identity
            End Get
        End Property
        Private Shared Function FromRows(r(,) As Double) As Transform
            Dim t As New Transform(0)
            t._m = r
            Return t
        End Function
        Private Shared Function Affine(l(,) As Double, tx As Double, ty As Double, tz As Double) As Transform
            Dim t As New Transform(1.0)
            For i = 0 To 2
                For j = 0 To 2
                    t._m(i, j) = l(i, j)
                Next
            Next
            t._m(0, 3) = tx : t._m(1, 3) = ty : t._m(2, 3) = tz
            Return t
        End Function
        Public Shared Function Translation(motion As Vector3d) As Transform
            Return Translation(motion.X, motion.Y, motion.Z)
        End Function
        Public Shared Function Translation(dx As Double, dy As Double, dz As Double) As Transform
            Dim t As New Transform(1.0)
            t._m(0, 3) = dx : t._m(1, 3) = dy : t._m(2, 3) = dz
            Return t
        End Function
        Public Shared Function Scale(anchor As Point3d, scaleFactor As Double) As Transform
            Return Scale(New Plane(anchor, Vector3d.XAxis, Vector3d.YAxis), scaleFactor, scaleFactor, scaleFactor)
        End Function
        Public Shared Function Scale(plane As Plane, xScaleFactor As Double, yScaleFactor As Double, zScaleFactor As Double) As Transform
            Dim ax() As Vector3d = {plane.XAxis, plane.YAxis, plane.ZAxis}
            Dim f() As Double = {xScaleFactor, yScaleFactor, zScaleFactor}
            Dim l(2, 2) As Double
            For i = 0 To 2
                For j = 0 To 2
                    For k = 0 To 2
                        l(i, j) += Comp(ax(k), i) * f(k) * Comp(ax(k), j)
                    Next
                Next
            Next
            Return WithFixedPoint(l, plane.Origin)
        End Function
        ''' <summary>Rotation about an axis through a centre (right-hand rule).</summary>
        Public Shared Function Rotation(angleRadians As Double, rotationAxis As Vector3d, rotationCenter As Point3d) As Transform
            Dim a = rotationAxis
            If Not a.Unitize() Then Return Identity
            Dim c = Math.Cos(angleRadians), s = Math.Sin(angleRadians), t = 1 - c
            Dim x = a.X, y = a.Y, z = a.Z
            Dim l(,) As Double = {
                {t * x * x + c, t * x * y - s * z, t * x * z + s * y},
                {t * x * y + s * z, t * y * y + c, t * y * z - s * x},
                {t * x * z - s * y, t * y * z + s * x, t * z * z + c}}
            Return WithFixedPoint(l, rotationCenter)
        End Function
        Public Shared Function Rotation(angleRadians As Double, rotationCenter As Point3d) As Transform
            Return Rotation(angleRadians, Vector3d.ZAxis, rotationCenter)
        End Function
        ''' <summary>Smallest rotation that turns startDirection into endDirection.</summary>
        Public Shared Function Rotation(startDirection As Vector3d, endDirection As Vector3d, rotationCenter As Point3d) As Transform
            Dim a = startDirection, b = endDirection
            If Not a.Unitize() OrElse Not b.Unitize() Then Return Identity
            Dim axis = Vector3d.CrossProduct(a, b)
            Dim ang = Vector3d.VectorAngle(a, b)
            If axis.Length < 0.000000000001 Then
                If a * b > 0 Then Return Identity
                axis.PerpendicularTo(a)
                ang = Math.PI
            End If
            Return Rotation(ang, axis, rotationCenter)
        End Function
        Public Shared Function Mirror(mirrorPlane As Plane) As Transform
            Dim n = mirrorPlane.ZAxis
            Dim l(2, 2) As Double
            For i = 0 To 2
                For j = 0 To 2
                    l(i, j) = If(i = j, 1.0, 0.0) - 2 * Comp(n, i) * Comp(n, j)
                Next
            Next
            Return WithFixedPoint(l, mirrorPlane.Origin)
        End Function
        ''' <summary>Maps plane0's frame onto plane1's frame.</summary>
        Public Shared Function PlaneToPlane(plane0 As Plane, plane1 As Plane) As Transform
            Dim a() As Vector3d = {plane0.XAxis, plane0.YAxis, plane0.ZAxis}
            Dim b() As Vector3d = {plane1.XAxis, plane1.YAxis, plane1.ZAxis}
            Dim l(2, 2) As Double
            For i = 0 To 2
                For j = 0 To 2
                    For k = 0 To 2
                        l(i, j) += Comp(b(k), i) * Comp(a(k), j)
                    Next
                Next
            Next
            Dim o0 = plane0.Origin, o1 = plane1.Origin
            Dim tx = o1.X - (l(0, 0) * o0.X + l(0, 1) * o0.Y + l(0, 2) * o0.Z)
            Dim ty = o1.Y - (l(1, 0) * o0.X + l(1, 1) * o0.Y + l(1, 2) * o0.Z)
            Dim tz = o1.Z - (l(2, 0) * o0.X + l(2, 1) * o0.Y + l(2, 2) * o0.Z)
            Return Affine(l, tx, ty, tz)
        End Function
        ''' <summary>Orthogonal projection onto the plane.</summary>
        Public Shared Function PlanarProjection(plane As Plane) As Transform
            Dim n = plane.ZAxis
            Dim l(2, 2) As Double
            For i = 0 To 2
                For j = 0 To 2
                    l(i, j) = If(i = j, 1.0, 0.0) - Comp(n, i) * Comp(n, j)
                Next
            Next
            Return WithFixedPoint(l, plane.Origin)
        End Function
        Private Shared Function WithFixedPoint(l(,) As Double, c As Point3d) As Transform
            Dim tx = c.X - (l(0, 0) * c.X + l(0, 1) * c.Y + l(0, 2) * c.Z)
            Dim ty = c.Y - (l(1, 0) * c.X + l(1, 1) * c.Y + l(1, 2) * c.Z)
            Dim tz = c.Z - (l(2, 0) * c.X + l(2, 1) * c.Y + l(2, 2) * c.Z)
            Return Affine(l, tx, ty, tz)
        End Function
        Private Shared Function Comp(v As Vector3d, i As Integer) As Double
            Return If(i = 0, v.X, If(i = 1, v.Y, v.Z))
        End Function
        Public Function TryGetInverse(ByRef inverseTransform As Transform) As Boolean
            Dim a(3, 7) As Double
            For i = 0 To 3
                For j = 0 To 3
                    a(i, j) = M(i, j)
                Next
                a(i, 4 + i) = 1
            Next
            For c = 0 To 3
                Dim p = c
                For r = c + 1 To 3
                    If Math.Abs(a(r, c)) > Math.Abs(a(p, c)) Then p = r
                Next
                If Math.Abs(a(p, c)) < 1.0E-300 Then Return False
                For j = 0 To 7
                    Dim tmp = a(c, j) : a(c, j) = a(p, j) : a(p, j) = tmp
                Next
                Dim d = a(c, c)
                For j = 0 To 7
                    a(c, j) /= d
                Next
                For r = 0 To 3
                    If r <> c Then
                        Dim f = a(r, c)
                        For j = 0 To 7
                            a(r, j) -= f * a(c, j)
                        Next
                    End If
                Next
            Next
            Dim res(3, 3) As Double
            For i = 0 To 3
                For j = 0 To 3
                    res(i, j) = a(i, 4 + j)
                Next
            Next
            inverseTransform = FromRows(res)
            Return True
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Transform AndAlso Me = DirectCast(obj, Transform)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return M(0, 0).GetHashCode() Xor M(1, 3).GetHashCode()
        End Function
        Public Shared Operator *(a As Transform, b As Transform) As Transform
            Dim r(3, 3) As Double
            For i = 0 To 3
                For j = 0 To 3
                    For k = 0 To 3
                        r(i, j) += a.M(i, k) * b.M(k, j)
                    Next
                Next
            Next
            Return FromRows(r)
        End Operator
        Public Shared Operator *(m As Transform, p As Point3d) As Point3d
            Dim a = m.M
            Dim x = a(0, 0) * p.X + a(0, 1) * p.Y + a(0, 2) * p.Z + a(0, 3)
            Dim y = a(1, 0) * p.X + a(1, 1) * p.Y + a(1, 2) * p.Z + a(1, 3)
            Dim z = a(2, 0) * p.X + a(2, 1) * p.Y + a(2, 2) * p.Z + a(2, 3)
            Dim w = a(3, 0) * p.X + a(3, 1) * p.Y + a(3, 2) * p.Z + a(3, 3)
            If w <> 0 AndAlso w <> 1 Then Return New Point3d(x / w, y / w, z / w)
            Return New Point3d(x, y, z)
        End Operator
        Public Shared Operator *(m As Transform, v As Vector3d) As Vector3d
            Dim a = m.M
            Return New Vector3d(a(0, 0) * v.X + a(0, 1) * v.Y + a(0, 2) * v.Z,
                                a(1, 0) * v.X + a(1, 1) * v.Y + a(1, 2) * v.Z,
                                a(2, 0) * v.X + a(2, 1) * v.Y + a(2, 2) * v.Z)
        End Operator
        Public Shared Operator =(a As Transform, b As Transform) As Boolean
            For i = 0 To 3
                For j = 0 To 3
                    If a.M(i, j) <> b.M(i, j) Then Return False
                Next
            Next
            Return True
        End Operator
        Public Shared Operator <>(a As Transform, b As Transform) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure Line
        Private _from, _to As Point3d
        Public Sub New(from As Point3d, [to] As Point3d)
            _from = from : _to = [to]
        End Sub
        Public Sub New(start As Point3d, direction As Vector3d, length As Double)
            Dim d = direction
            d.Unitize()
            _from = start : _to = start + length * d
        End Sub
        Public Sub New(x0 As Double, y0 As Double, z0 As Double, x1 As Double, y1 As Double, z1 As Double)
            _from = New Point3d(x0, y0, z0) : _to = New Point3d(x1, y1, z1)
        End Sub
        Public Property From As Point3d
            Get
                Return _from
            End Get
            Set(value As Point3d)
                _from = value
            End Set
        End Property
        Public Property [To] As Point3d
            Get
                Return _to
            End Get
            Set(value As Point3d)
                _to = value
            End Set
        End Property
        Public ReadOnly Property FromX As Double
            Get
                Return _from.X
            End Get
        End Property
        Public ReadOnly Property FromY As Double
            Get
                Return _from.Y
            End Get
        End Property
        Public ReadOnly Property FromZ As Double
            Get
                Return _from.Z
            End Get
        End Property
        Public ReadOnly Property ToX As Double
            Get
                Return _to.X
            End Get
        End Property
        Public ReadOnly Property ToY As Double
            Get
                Return _to.Y
            End Get
        End Property
        Public ReadOnly Property ToZ As Double
            Get
                Return _to.Z
            End Get
        End Property
        Public Shared ReadOnly Property Unset As Line
            Get
                Return New Line(Point3d.Unset, Point3d.Unset)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _from.IsValid AndAlso _to.IsValid AndAlso _from <> _to
            End Get
        End Property
        Public ReadOnly Property Direction As Vector3d
            Get
                Return _to - _from
            End Get
        End Property
        Public ReadOnly Property UnitTangent As Vector3d
            Get
                Dim d = Direction
                d.Unitize()
                Return d
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return _from.DistanceTo(_to)
            End Get
        End Property
        Public ReadOnly Property BoundingBox As BoundingBox
            Get
                Return New BoundingBox({_from, _to})
            End Get
        End Property
        Public Function PointAt(t As Double) As Point3d
            Return _from + t * (_to - _from)
        End Function
        Public Function ClosestParameter(testPoint As Point3d) As Double
            Dim d = Direction
            Dim l2 = d * d
            If l2 = 0 Then Return 0
            Return ((testPoint - _from) * d) / l2
        End Function
        Public Function ClosestPoint(testPoint As Point3d, limitToFiniteSegment As Boolean) As Point3d
            Dim t = ClosestParameter(testPoint)
            If limitToFiniteSegment Then t = Math.Max(0, Math.Min(1, t))
            Return PointAt(t)
        End Function
        Public Function DistanceTo(testPoint As Point3d, limitToFiniteSegment As Boolean) As Double
            Return ClosestPoint(testPoint, limitToFiniteSegment).DistanceTo(testPoint)
        End Function
        ''' <summary>Lengthens the line by the given amounts at its start and end.</summary>
        Public Function Extend(startLength As Double, endLength As Double) As Boolean
            If Not IsValid Then Return False
            Dim d = UnitTangent
            Dim f = _from - startLength * d
            _to = _to + endLength * d
            _from = f
            Return True
        End Function
        Public Sub Flip()
            Dim a = _from : _from = _to : _to = a
        End Sub
        Public Function Transform(xform As Transform) As Boolean
            _from = xform * _from : _to = xform * _to
            Return True
        End Function
        Public Function ToNurbsCurve() As NurbsCurve
            If Not _from.IsValid OrElse Not _to.IsValid Then Return Nothing
            Return NurbsCurve.CreateFromLine(Me)
        End Function
        Public Overrides Function ToString() As String
            Return _from.ToString() & "," & _to.ToString()
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Line AndAlso Me = DirectCast(obj, Line)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _from.GetHashCode() Xor _to.GetHashCode()
        End Function
        Public Shared Operator =(a As Line, b As Line) As Boolean
            Return a.From = b.From AndAlso a.To = b.To
        End Operator
        Public Shared Operator <>(a As Line, b As Line) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure BoundingBox
        Private _min, _max As Point3d
        Private Sub Assign(b As BoundingBox)
            _min = b.Min : _max = b.Max
        End Sub
        Public Sub New(min As Point3d, max As Point3d)
            _min = min : _max = max
        End Sub
        Public Sub New(minX As Double, minY As Double, minZ As Double, maxX As Double, maxY As Double, maxZ As Double)
            _min = New Point3d(minX, minY, minZ) : _max = New Point3d(maxX, maxY, maxZ)
        End Sub
        Public Sub New(points As IEnumerable(Of Point3d))
            Assign(Empty)
            If points Is Nothing Then Return
            For Each p In points
                Union(p)
            Next
        End Sub
        Public Shared ReadOnly Property Empty As BoundingBox
            Get
                Return New BoundingBox(New Point3d(1, 0, 0), New Point3d(-1, 0, 0))
            End Get
        End Property
        Public Shared ReadOnly Property Unset As BoundingBox
            Get
                Return New BoundingBox(Point3d.Unset, Point3d.Unset)
            End Get
        End Property
        Public Property Min As Point3d
            Get
                Return _min
            End Get
            Set(value As Point3d)
                _min = value
            End Set
        End Property
        Public Property Max As Point3d
            Get
                Return _max
            End Get
            Set(value As Point3d)
                _max = value
            End Set
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _min.IsValid AndAlso _max.IsValid AndAlso _min.X <= _max.X AndAlso _min.Y <= _max.Y AndAlso _min.Z <= _max.Z
            End Get
        End Property
        Public ReadOnly Property Center As Point3d
            Get
                Return New Point3d(0.5 * (_min.X + _max.X), 0.5 * (_min.Y + _max.Y), 0.5 * (_min.Z + _max.Z))
            End Get
        End Property
        Public ReadOnly Property Diagonal As Vector3d
            Get
                Return _max - _min
            End Get
        End Property
        Public ReadOnly Property Volume As Double
            Get
                Dim d = Diagonal
                Return If(IsValid, d.X * d.Y * d.Z, 0)
            End Get
        End Property
        Public Sub Inflate(amount As Double)
            Inflate(amount, amount, amount)
        End Sub
        Public Sub Inflate(xAmount As Double, yAmount As Double, zAmount As Double)
            If Not IsValid Then Return
            _min = New Point3d(_min.X - xAmount, _min.Y - yAmount, _min.Z - zAmount)
            _max = New Point3d(_max.X + xAmount, _max.Y + yAmount, _max.Z + zAmount)
        End Sub
        Public Sub Union(other As BoundingBox)
            If Not other.IsValid Then Return
            If Not IsValid Then
                Assign(other) : Return
            End If
            _min = New Point3d(Math.Min(_min.X, other.Min.X), Math.Min(_min.Y, other.Min.Y), Math.Min(_min.Z, other.Min.Z))
            _max = New Point3d(Math.Max(_max.X, other.Max.X), Math.Max(_max.Y, other.Max.Y), Math.Max(_max.Z, other.Max.Z))
        End Sub
        Public Sub Union(point As Point3d)
            If Not point.IsValid Then Return
            Union(New BoundingBox(point, point))
        End Sub
        Public Shared Function Union(a As BoundingBox, b As BoundingBox) As BoundingBox
            Dim r = a
            r.Union(b)
            Return r
        End Function
        Public Function Contains(point As Point3d) As Boolean
            Return Contains(point, False)
        End Function
        Public Function Contains(point As Point3d, strict As Boolean) As Boolean
            If Not IsValid OrElse Not point.IsValid Then Return False
            If strict Then
                Return point.X > _min.X AndAlso point.X < _max.X AndAlso point.Y > _min.Y AndAlso point.Y < _max.Y AndAlso point.Z > _min.Z AndAlso point.Z < _max.Z
            End If
            Return point.X >= _min.X AndAlso point.X <= _max.X AndAlso point.Y >= _min.Y AndAlso point.Y <= _max.Y AndAlso point.Z >= _min.Z AndAlso point.Z <= _max.Z
        End Function
        Public Function Contains(box As BoundingBox) As Boolean
            Return Contains(box.Min) AndAlso Contains(box.Max)
        End Function
        Public Function ClosestPoint(point As Point3d) As Point3d
            Return New Point3d(Math.Max(_min.X, Math.Min(_max.X, point.X)), Math.Max(_min.Y, Math.Min(_max.Y, point.Y)), Math.Max(_min.Z, Math.Min(_max.Z, point.Z)))
        End Function
        Public Function GetCorners() As Point3d()
            Dim r(7) As Point3d
            Dim k = 0
            For Each z In {_min.Z, _max.Z}
                For Each y In {_min.Y, _max.Y}
                    For Each x In {_min.X, _max.X}
                        r(k) = New Point3d(x, y, z) : k += 1
                    Next
                Next
            Next
            Return r
        End Function
        Public Function Transform(xform As Transform) As Boolean
            If Not IsValid Then Return False
            Assign(New BoundingBox(GetCorners().Select(Function(p) xform * p)))
            Return True
        End Function
        Friend Function Intersects(other As BoundingBox, tol As Double) As Boolean
            Return _min.X <= other.Max.X + tol AndAlso other.Min.X <= _max.X + tol AndAlso _min.Y <= other.Max.Y + tol AndAlso
                   other.Min.Y <= _max.Y + tol AndAlso _min.Z <= other.Max.Z + tol AndAlso other.Min.Z <= _max.Z + tol
        End Function
        Public Overrides Function ToString() As String
            Return _min.ToString() & " - " & _max.ToString()
        End Function
    End Structure

    Public Enum ComponentIndexType
        InvalidType = 0
        BrepVertex = 1
        BrepEdge = 2
        BrepFace = 3
        BrepTrim = 4
        BrepLoop = 5
        MeshVertex = 11
        MeshTopologyVertex = 12
        MeshTopologyEdge = 13
        MeshFace = 14
    End Enum

    Public Structure ComponentIndex
        Private _type As ComponentIndexType
        Private _index As Integer
        Public Sub New(type As ComponentIndexType, index As Integer)
            _type = type : _index = index
        End Sub
        Public ReadOnly Property ComponentIndexType As ComponentIndexType
            Get
                Return _type
            End Get
        End Property
        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property
        Public Shared ReadOnly Property Unset As ComponentIndex
            Get
                Return New ComponentIndex(ComponentIndexType.InvalidType, -1)
            End Get
        End Property
    End Structure

    Public Structure ControlPoint
        Private _loc As Point3d
        Private _w As Double
        Public Sub New(location As Point3d)
            _loc = location : _w = 1.0
        End Sub
        Public Sub New(location As Point3d, weight As Double)
            _loc = location : _w = weight
        End Sub
        Public Property Location As Point3d
            Get
                Return _loc
            End Get
            Set(value As Point3d)
                _loc = value
            End Set
        End Property
        Public Property Weight As Double
            Get
                ' A stored weight of zero, including that of a default ControlPoint, reads as 1 in
                ' this stub, whereas RhinoCommon returns the stored weight unchanged.
                Return If(_w = 0, 1.0, _w)
            End Get
            Set(value As Double)
                _w = value
            End Set
        End Property
    End Structure

    ''' <summary>Small numeric helpers shared by the geometry stand-in.</summary>
    Friend NotInheritable Class GeoUtil
        ''' <summary>Eigen decomposition of a symmetric 3x3 matrix (Jacobi rotations); vectors in columns.</summary>
        Friend Shared Sub Jacobi3(a(,) As Double, vals() As Double, vecs(,) As Double)
            Dim m = CType(a.Clone(), Double(,))
            For i = 0 To 2
                For j = 0 To 2
                    vecs(i, j) = If(i = j, 1.0, 0.0)
                Next
            Next
            For sweep = 1 To 50
                Dim off = Math.Abs(m(0, 1)) + Math.Abs(m(0, 2)) + Math.Abs(m(1, 2))
                If off < 1.0E-30 Then Exit For
                For p = 0 To 1
                    For q = p + 1 To 2
                        If Math.Abs(m(p, q)) < 1.0E-300 Then Continue For
                        Dim theta = (m(q, q) - m(p, p)) / (2 * m(p, q))
                        Dim t = Math.Sign(theta) / (Math.Abs(theta) + Math.Sqrt(theta * theta + 1))
                        If theta = 0 Then t = 1
                        Dim c = 1 / Math.Sqrt(t * t + 1), s = t * c
                        For k = 0 To 2
                            Dim mkp = m(k, p), mkq = m(k, q)
                            m(k, p) = c * mkp - s * mkq : m(k, q) = s * mkp + c * mkq
                        Next
                        For k = 0 To 2
                            Dim mpk = m(p, k), mqk = m(q, k)
                            m(p, k) = c * mpk - s * mqk : m(q, k) = s * mpk + c * mqk
                        Next
                        For k = 0 To 2
                            Dim vkp = vecs(k, p), vkq = vecs(k, q)
                            vecs(k, p) = c * vkp - s * vkq : vecs(k, q) = s * vkp + c * vkq
                        Next
                    Next
                Next
            Next
            For i = 0 To 2
                vals(i) = m(i, i)
            Next
        End Sub

        ''' <summary>Solves a dense linear system by Gaussian elimination with partial pivoting.</summary>
        Friend Shared Function Solve(a(,) As Double, b(,) As Double) As Double(,)
            Dim n = a.GetLength(0), m = b.GetLength(1)
            Dim A2 = CType(a.Clone(), Double(,)), B2 = CType(b.Clone(), Double(,))
            For c = 0 To n - 1
                Dim p = c
                For r = c + 1 To n - 1
                    If Math.Abs(A2(r, c)) > Math.Abs(A2(p, c)) Then p = r
                Next
                If Math.Abs(A2(p, c)) < 1.0E-300 Then Return Nothing
                If p <> c Then
                    For j = 0 To n - 1
                        Dim t = A2(c, j) : A2(c, j) = A2(p, j) : A2(p, j) = t
                    Next
                    For j = 0 To m - 1
                        Dim t = B2(c, j) : B2(c, j) = B2(p, j) : B2(p, j) = t
                    Next
                End If
                For r = c + 1 To n - 1
                    Dim f = A2(r, c) / A2(c, c)
                    If f = 0 Then Continue For
                    For j = c To n - 1
                        A2(r, j) -= f * A2(c, j)
                    Next
                    For j = 0 To m - 1
                        B2(r, j) -= f * B2(c, j)
                    Next
                Next
            Next
            Dim x(n - 1, m - 1) As Double
            For r = n - 1 To 0 Step -1
                For j = 0 To m - 1
                    Dim s = B2(r, j)
                    For k = r + 1 To n - 1
                        s -= A2(r, k) * x(k, j)
                    Next
                    x(r, j) = s / A2(r, r)
                Next
            Next
            Return x
        End Function
    End Class

End Namespace
