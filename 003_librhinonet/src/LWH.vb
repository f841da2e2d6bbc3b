' Stores a box size as three doubles, length, width and height, which map onto X, Y and Z of a
' Rhino Point3d. Each constructor first resets the fields to zero through ToDefault, whose values
' come from DefaultProperties. A constructor that throws, or that is given Nothing, flags the
' instance by setting only the length to NaN. Values leave the class as a separated string, a
' string array, an XML element tagged with the assembly version, or a Point3d. They come back
' through the TryParse and ParseXML overloads, which set item to Nothing on any failure.
Imports Rhino
Imports Rhino.Geometry

Imports Microsoft.Win32.SafeHandles
Imports [lib].net

Public NotInheritable Class LWH

  Implements IDisposable

  Private _disposed As Boolean = False
  ''' <summary>
  ''' Wraps IntPtr.Zero with ownsHandle set to True; the Dispose pair below releases it at most
  ''' once, guarded by _disposed.
  ''' </summary>
  Private _handle As SafeFileHandle = New SafeFileHandle(IntPtr.Zero, True)

  'Fields
  Private _Length As Double
  Private _Width As Double
  Private _Height As Double

  'Constructors
  Public Sub New(Optional ByVal optToDefault As Boolean = True)
    Try
      If optToDefault Then
        Call ToDefault(Me)
      End If

    Catch ex As Exception
      ' Only the length is flagged; width and height keep the values they already held.
      _Length = Double.NaN
    End Try
  End Sub

  ''' <summary>
  ''' Copies the private fields directly, so values in the source that would fail IsValid are copied
  ''' as they are.
  ''' </summary>
  Public Sub New(ByVal item As LWH)
    Try
      If item IsNot Nothing Then
        Call ToDefault(Me)
        _Length = item._Length
        _Width = item._Width
        _Height = item._Height
        Return
      End If

    Catch ex As Exception

    End Try

    ' Reached for a Nothing source or after an exception; width and height stay zero, whether from
    ' ToDefault or from the starting value of a Double field.
    _Length = Double.NaN
  End Sub

  Public Sub New(ByVal item As XYZ)
    Try
      If item IsNot Nothing Then
        Call ToDefault(Me)
        _Length = item.X
        _Width = item.Y
        _Height = item.Z
        Return
      End If

    Catch ex As Exception

    End Try

    _Length = Double.NaN
  End Sub

  Public Sub New(ByVal ivLength As Double, ByVal ivWidth As Double, ByVal ivHeight As Double)
    Try
      Call ToDefault(Me)

      _Length = ivLength
      _Width = ivWidth
      _Height = ivHeight

    Catch ex As Exception
      _Length = Double.NaN
    End Try
  End Sub

  Public Sub New(ByVal ivPoint3d As Point3d)
    Try
      Call ToDefault(Me)

      _Length = ivPoint3d.X
      _Width = ivPoint3d.Y
      _Height = ivPoint3d.Z

    Catch ex As Exception
      _Length = Double.NaN
    End Try
  End Sub

  Public Overrides Function ToString() As String
    Return ToString(cDefaultDecimalResolution)
  End Function

  ''' <summary>
  ''' Joins the three formatted values with optSeparator; the default comma is the first separator
  ''' TryParse tries, so 1, 2 and 3 come out as three comma-joined fields that parse back in the
  ''' same order.
  ''' </summary>
  Public Overloads Function ToString(ByVal ivDecimalResolution As Integer, Optional ByVal optSeparator As String = ",") As String
    Try
      Return lib_Utils.FormatNumber(_Length, ivDecimalResolution, False, True) & optSeparator & lib_Utils.FormatNumber(_Width, ivDecimalResolution, False, True) & optSeparator & lib_Utils.FormatNumber(_Height, ivDecimalResolution, False, True)

    Catch ex As Exception

    End Try

    Return Nothing

  End Function

  Public Overloads Function ToStringArray() As String()
    Return ToStringArray(cDefaultDecimalResolution)
  End Function

  Public Overloads Function ToStringArray(ByVal ivDecimalResolution As Integer) As String()
    Try
      Return {lib_Utils.FormatNumber(_Length, ivDecimalResolution, False, True), lib_Utils.FormatNumber(_Width, ivDecimalResolution, False, True), lib_Utils.FormatNumber(_Height, ivDecimalResolution, False, True)}

    Catch ex As Exception

    End Try

    Return Nothing

  End Function

#Region "IDisposable Support"

  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  ''' <summary>
  ''' Only the first call does any work; with disposing False the handle is left alone and only the
  ''' flag is set.
  ''' </summary>
  Protected Sub Dispose(ByVal disposing As Boolean)
    If Not _disposed Then
      If disposing Then
        _handle.Dispose()
      End If

      _disposed = True
    End If
  End Sub

#End Region

  Public Property Length() As Double
    Get
      Return _Length
    End Get
    Set(ByVal value As Double)
      _Length = value
    End Set
  End Property

  Public Property Width() As Double
    Get
      Return _Width
    End Get
    Set(ByVal value As Double)
      _Width = value
    End Set
  End Property

  Public Property Height() As Double
    Get
      Return _Height
    End Get
    Set(ByVal value As Double)
      _Height = value
    End Set
  End Property

  ''' <summary>
  ''' Nothing returns False. Both sides are turned into points. If exactly one point is valid they
  ''' differ; otherwise they are equal when the distance is within the tolerance. Example:
  ''' (10,20,30) against (10,20,30.005) gives 0.005, which is not above 0.01, so the result is True.
  ''' </summary>
  Public Function IsEqual(ByRef iovOtherObj As LWH, Optional ByVal optToleranceMillimeters As Double = 0.01) As Boolean

    Try

      If iovOtherObj IsNot Nothing Then
        Dim p0 = Point3d()
        Dim p1 = iovOtherObj.Point3d

        If p0.IsValid <> p1.IsValid Then
          Return False

        Else
          If p1.DistanceTo(p0) > optToleranceMillimeters Then
            Return False
          End If
        End If

        Return True

      End If

    Catch ex As Exception

    End Try

    Return False

  End Function

  ''' <summary>
  ''' Each dimension must pass lib_Math.DoubleIsValid; the first failure leaves the Try block and
  ''' falls through to False.
  ''' </summary>
  Public Function IsValid() As Boolean

    Try

      '----------------------------------------------------------------------
      'Dimensions
      If Not lib_Math.DoubleIsValid(_Length) Then
        Exit Try
      End If
      If Not lib_Math.DoubleIsValid(_Width) Then
        Exit Try
      End If
      If Not lib_Math.DoubleIsValid(_Height) Then
        Exit Try
      End If

      Return True

    Catch ex As Exception

    End Try

    Return False

  End Function

  Public Function ToXML(ByVal ivDecimalResolution As Integer) As String

    Try

      Dim oX = ToXElement(ivDecimalResolution)
      If oX IsNot Nothing Then
        Return oX.ToString
      End If

    Catch ex As Exception

    End Try

    Return Nothing

  End Function

  Public Function ToXElement(ByVal ivDecimalResolution As Integer) As XElement

    Try

      ' The element is named after the runtime type, which is always LWH because the class cannot
      ' be inherited; ParseXML searches for that name. The Version child holds the executing
      ' assembly version, and ParseXML reads only major version 5.
      Dim xNode As New XElement(Me.GetType().Name)

      'Append the assembly version here.
      xNode.Add(New XElement("Version", System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString))

      ' A dimension that fails lib_Math.DoubleIsValid gets no element at all, so the XML can carry
      ' fewer than three values.
      If lib_Math.DoubleIsValid(_Length) Then
        xNode.Add(New XElement("Length", lib_Utils.FormatNumber(_Length, ivDecimalResolution, False, True)))
      End If
      If lib_Math.DoubleIsValid(_Width) Then
        xNode.Add(New XElement("Width", lib_Utils.FormatNumber(_Width, ivDecimalResolution, False, True)))
      End If
      If lib_Math.DoubleIsValid(_Height) Then
        xNode.Add(New XElement("Height", lib_Utils.FormatNumber(_Height, ivDecimalResolution, False, True)))
      End If

      Return xNode

    Catch ex As Exception

    End Try

    Return Nothing

  End Function

  Public Function Point3d() As Point3d
    Try
      Return New Point3d(_Length, _Width, _Height)

    Catch ex As Exception

    End Try

    Return Geometry.Point3d.Unset

  End Function

  Public Shared ReadOnly Property Unset() As LWH
    Get
      Return New LWH(Double.NaN, Double.NaN, Double.NaN)
    End Get
  End Property

  ''' <summary>
  ''' Separators are tried in order: comma, semicolon, colon, apostrophe, tilde and newline. The
  ''' first split that yields exactly three parts wins. Example: "1.5;2;3" gives one part on the
  ''' comma and three on the semicolon. Empty parts are kept, so "1,,3" counts as three parts and
  ''' the empty middle part goes to the number parser.
  ''' </summary>
  Public Shared Function TryParse(ByVal ivString As String, ByRef item As LWH) As Boolean

    Try

      If Not String.IsNullOrWhiteSpace(ivString) Then

        item = New LWH

        'Legacy
        Dim oArray = ivString.Split(Char.Parse(","), StringSplitOptions.None)

        If oArray Is Nothing OrElse oArray.Length <> 3 Then

          oArray = ivString.Split(Char.Parse(";"), StringSplitOptions.None)

          If oArray Is Nothing OrElse oArray.Length <> 3 Then

            oArray = ivString.Split(Char.Parse(":"), StringSplitOptions.None)

            If oArray Is Nothing OrElse oArray.Length <> 3 Then

              oArray = ivString.Split(Char.Parse("'"), StringSplitOptions.None)

              If oArray Is Nothing OrElse oArray.Length <> 3 Then

                oArray = ivString.Split("~", StringSplitOptions.None)

                If oArray Is Nothing OrElse oArray.Length <> 3 Then

                  oArray = ivString.Split(Environment.NewLine, StringSplitOptions.None)

                End If ' If oArray Is Nothing OrElse oArray.Length <> 3 Then

              End If ' If oArray Is Nothing OrElse oArray.Length <> 3 Then

            End If ' If oArray Is Nothing OrElse oArray.Length <> 3 Then

          End If ' If oArray Is Nothing OrElse oArray.Length <> 3 Then

        End If ' If oArray Is Nothing OrElse oArray.Length <> 3 Then

        ' The newline split is the last attempt; if it also does not give three parts, item ends
        ' up Nothing.
        If oArray IsNot Nothing AndAlso oArray.Length = 3 Then
          Return TryParse(oArray, item)
        End If

      End If

    Catch ex As Exception

    End Try

    item = Nothing
    Return False

  End Function

  ''' <summary>
  ''' Parts map by position to Length, Width and Height; item is created first, so its properties
  ''' start at zero.
  ''' </summary>
  Public Shared Function TryParse(ByVal ivArray As String(), ByRef item As LWH) As Boolean

    Try

      If ivArray IsNot Nothing AndAlso ivArray.Length = 3 Then

        item = New LWH

        ' A property passed ByRef is copied in and written back through its setter when the call
        ' returns; the first part that fails to parse stops the method.
        If Not lib_Parse.DoubleTryParse(ivArray(0), item.Length) Then
          Exit Try
        End If

        If Not lib_Parse.DoubleTryParse(ivArray(1), item.Width) Then
          Exit Try
        End If

        If Not lib_Parse.DoubleTryParse(ivArray(2), item.Height) Then
          Exit Try
        End If

        Return True

      End If

    Catch ex As Exception

    End Try

    ' Clears any half-filled instance so a False result never comes with partial values.
    item = Nothing
    Return False

  End Function

  ''' <summary>
  ''' Accepts the LWH element itself, matched ignoring case, or any ancestor of it, in which case
  ''' the first descendant named exactly LWH is used.
  ''' </summary>
  Public Shared Function ParseXML(ByVal ivNode As XElement, ByRef item As LWH) As Boolean

    Try

      If ivNode IsNot Nothing Then

        item = New LWH

        Dim name = item.GetType.Name

        'The Node could be passed as the node that actually contains the values
        Dim xNode As XElement = If(
          (ivNode.Name.LocalName.Equals(name, StringComparison.OrdinalIgnoreCase)),
          ivNode,
          ivNode.Descendants(name).FirstOrDefault
        )

        If xNode IsNot Nothing Then

          ' A missing or blank Version, or one that Version.TryParse rejects, makes the parse
          ' fail.
          Dim sVersion As String = xNode.Element("Version")?.Value?.Trim
          Dim oVersion As Version = Nothing

          If String.IsNullOrWhiteSpace(sVersion) Then
            Exit Try
          End If

          If Not Version.TryParse(sVersion, oVersion) Then
            Exit Try
          End If

          ' Any other major version, including the current assembly's if it is not 5, falls
          ' through to the failure path.
          If oVersion.Major = 5 Then

            ' The results of these calls are ignored; the IsValid check below decides success for
            ' all three values together.
            lib_Parse.DoubleTryParse(xNode.Element("Length")?.Value?.Trim, item.Length)
            lib_Parse.DoubleTryParse(xNode.Element("Width")?.Value?.Trim, item.Width)
            lib_Parse.DoubleTryParse(xNode.Element("Height")?.Value?.Trim, item.Height)

            If Not item.IsValid Then
              Exit Try
            End If

            Return True

          End If 'oVersion.Major = 5  '

        End If ' If xNode IsNot Nothing Then

      End If

    Catch ex As Exception

    End Try

    item = Nothing
    Return False

  End Function

  Public Shared Function ParseXML(ByVal ivXMLContent As String, ByRef item As LWH) As Boolean
    Try

      If Not String.IsNullOrWhiteSpace(ivXMLContent) Then
        ' XElement.Parse throws on malformed XML, and the Catch turns that into False with item
        ' set to Nothing.
        Return ParseXML(XElement.Parse(ivXMLContent), item)
      End If

    Catch ex As Exception

    End Try

    item = Nothing
    Return False

  End Function

  Public Shared Function DefaultProperties() As LWH
    ' Passes False so the constructor skips ToDefault; otherwise ToDefault would call
    ' DefaultProperties, which would construct again, without end.
    Dim item As New LWH(False) With {
      .Length = 0,
      .Width = 0,
      .Height = 0
    }
    Return item
  End Function

  Public Shared Sub ToDefault(ByRef item As LWH)
    ' Copies from a new default instance, so changing DefaultProperties changes the values every
    ' constructor starts from.
    Dim defaults = DefaultProperties()
    item.Length = defaults.Length
    item.Width = defaults.Width
    item.Height = defaults.Height
  End Sub

End Class
