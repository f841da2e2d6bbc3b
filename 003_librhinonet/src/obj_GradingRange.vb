' Holds four doubles (reference, start, end and step), with defaults of 37, 36, 42 and 1. The
' constructors first load the defaults through ToDefault and then copy in any supplied values. A
' failed construction does not throw; it sets Reference to NaN instead. Values go out as a
' separator-joined string or as an XML element named after the runtime type with a Version child,
' and come back in through TryParse or ParseXML. Both parsers report failure by returning False
' and setting the item to Nothing. Only ParseXML also demands that IsValid passes.
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Linq
Imports [lib].net

Public Class obj_GradingRange
  Implements IDisposable

  Private _disposed As Boolean = False
  ''' <summary>
  ''' Wraps a zero handle; the only thing the shown code does with it is dispose it in
  ''' Dispose(True).
  ''' </summary>
  Private _handle As SafeFileHandle = New SafeFileHandle(IntPtr.Zero, True)

  Private _Reference As Double
  Private _Start As Double
  Private _End As Double
  Private _Step As Double

  ''' <summary>
  ''' Passing False leaves all four fields at 0.0. DefaultProperties relies on this: if it called
  ''' New() instead, ToDefault would call DefaultProperties again and recurse without end.
  ''' </summary>
  Sub New(Optional optToDefault As Boolean = True)
    Try
      If optToDefault Then ToDefault(Me)
    Catch ex As Exception
      ' A NaN Reference marks a failed construction, so IsValid returns False and ToXElement
      ' leaves out the Reference element.
      _Reference = Double.NaN
    End Try
  End Sub

  Sub New(item As obj_GradingRange)
    Try
      ' A Nothing source jumps to the catch before ToDefault runs. Start, End and Step then stay
      ' at 0.0 and Reference becomes NaN.
      If item Is Nothing Then Throw New Exception
      ToDefault(Me)
      _Reference = item.Reference
      _Start = item.Start
      _End = item.End
      _Step = item.Step
    Catch ex As Exception
      _Reference = Double.NaN
    End Try
  End Sub

  Sub New(ivReference As Double,
          ivStart As Double,
          ivEnd As Double,
          ivStep As Double)
    Try
      ToDefault(Me)
      _Reference = ivReference
      _Start = ivStart
      _End = ivEnd
      _Step = ivStep
    Catch ex As Exception
      _Reference = Double.NaN
    End Try
  End Sub

  Public Overrides Function ToString() As String
    Return ToString(cDefaultDecimalResolution, ",")
  End Function

  ''' <summary>
  ''' Writes the values in the fixed order Reference, Start, End, Step, which is the order TryParse
  ''' reads them back. The default comma is also the first separator TryParse tries.
  ''' </summary>
  Public Overloads Function ToString(ivDecimalResolution As Integer,
                                     Optional optSeparator As String = ",") As String
    Try
      Dim txt As String = ""
      txt &= lib_Utils.FormatNumber(_Reference, ivDecimalResolution, False, True) & optSeparator
      txt &= lib_Utils.FormatNumber(_Start, ivDecimalResolution, False, True) & optSeparator
      txt &= lib_Utils.FormatNumber(_End, ivDecimalResolution, False, True) & optSeparator
      txt &= lib_Utils.FormatNumber(_Step, ivDecimalResolution, False, True)
      Return txt
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  ''' <summary>
  ''' The _disposed flag makes repeat calls do nothing. With no finalizer, the disposing=False path
  ''' only sets the flag.
  ''' </summary>
  Protected Sub Dispose(disposing As Boolean)
    If Not Me._disposed Then
      If disposing Then
        Me._handle.Dispose()
      End If
      Me._disposed = True
    End If
  End Sub

  Public Property Reference As Double
    Get
      Return _Reference
    End Get
    Set(value As Double)
      _Reference = value
    End Set
  End Property

  Public Property Start As Double
    Get
      Return _Start
    End Get
    Set(value As Double)
      _Start = value
    End Set
  End Property

  Public Property [End] As Double
    Get
      Return _End
    End Get
    Set(value As Double)
      _End = value
    End Set
  End Property

  Public Property [Step] As Double
    Get
      Return _Step
    End Get
    Set(value As Double)
      _Step = value
    End Set
  End Property

  Public Function IsEqual(ByRef iovOtherObj As obj_GradingRange,
                          Optional optToleranceMillimeters As Double = 0.01) As Boolean
    Try
      ' The first field outside tolerance throws into the catch, so the method returns False
      ' without checking the remaining fields.
      If iovOtherObj Is Nothing Then Throw New Exception
      ' The tolerance is absolute and inclusive, and the same value applies to Step. For example,
      ' 37 and 37.008 are equal at the default 0.01. A NaN field is never equal.
      If Not Math.Abs(_Reference - iovOtherObj.Reference) <= optToleranceMillimeters Then Throw New Exception
      If Not Math.Abs(_Start - iovOtherObj.Start) <= optToleranceMillimeters Then Throw New Exception
      If Not Math.Abs(_End - iovOtherObj.End) <= optToleranceMillimeters Then Throw New Exception
      If Not Math.Abs(_Step - iovOtherObj.Step) <= optToleranceMillimeters Then Throw New Exception
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  Function IsValid() As Boolean
    Try
      If Not lib_Math.DoubleIsValid(_Reference) Then Throw New Exception
      If Not lib_Math.DoubleIsValid(_Start) Then Throw New Exception
      If Not lib_Math.DoubleIsValid(_End) Then Throw New Exception
      If Not lib_Math.DoubleIsValid(_Step) Then Throw New Exception
      ' All four values must be strictly positive, and Start may equal End because only Start >
      ' End fails. For example, the defaults 37, 36, 42, 1 pass, but a Step of 0 fails.
      If _Reference <= 0 Then Throw New Exception
      If _Start <= 0 Then Throw New Exception
      If _End <= 0 Then Throw New Exception
      If _Step <= 0 Then Throw New Exception
      If _Start > _End Then Throw New Exception
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Function ToXML(ivDecimalResolution As Integer) As String
    Try
      Dim xmlElement As XElement = ToXElement(ivDecimalResolution)
      Return xmlElement?.ToString()
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public Function ToXElement(ivDecimalResolution As Integer) As XElement
    Try
      ' The element name comes from GetType().Name, which is the same lookup ParseXML performs.
      ' The version written is the executing assembly's version, and ParseXML accepts only major
      ' version 5.
      Dim xe As New XElement(Me.GetType().Name)
      xe.Add(New XElement("Version", Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()))
      ' A value rejected by DoubleIsValid is left out entirely, and ParseXML then fails when it
      ' finds that element missing.
      If lib_Math.DoubleIsValid(_Reference) Then xe.Add(New XElement("Reference", lib_Utils.FormatNumber(_Reference, ivDecimalResolution, False, True)))
      If lib_Math.DoubleIsValid(_Start) Then xe.Add(New XElement("Start", lib_Utils.FormatNumber(_Start, ivDecimalResolution, False, True)))
      If lib_Math.DoubleIsValid(_End) Then xe.Add(New XElement("End", lib_Utils.FormatNumber(_End, ivDecimalResolution, False, True)))
      If lib_Math.DoubleIsValid(_Step) Then xe.Add(New XElement("Step", lib_Utils.FormatNumber(_Step, ivDecimalResolution, False, True)))
      Return xe
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

#Region "Shared"

  Public Shared Function TryParse(ivString As String,
                                  ByRef item As obj_GradingRange) As Boolean
    Try
      If String.IsNullOrWhiteSpace(ivString) Then Throw New Exception
      item = New obj_GradingRange
      ' Separators are tried in order: comma, semicolon, colon, apostrophe, tilde, then newline,
      ' and the first split yielding exactly four parts wins. For example, "37;36;42;1" gives one
      ' part on comma and four on semicolon. No IsValid check follows, so "37,42,36,1" parses even
      ' though Start is above End.
      Dim part As String() = ivString.Split(Char.Parse(","), StringSplitOptions.None)
      If part Is Nothing OrElse part.Length <> 4 Then part = ivString.Split(Char.Parse(";"), StringSplitOptions.None)
      If part Is Nothing OrElse part.Length <> 4 Then part = ivString.Split(Char.Parse(":"), StringSplitOptions.None)
      If part Is Nothing OrElse part.Length <> 4 Then part = ivString.Split(Char.Parse("'"), StringSplitOptions.None)
      If part Is Nothing OrElse part.Length <> 4 Then part = ivString.Split("~", StringSplitOptions.None)
      If part Is Nothing OrElse part.Length <> 4 Then part = ivString.Split(Environment.NewLine, StringSplitOptions.None)
      If part Is Nothing OrElse part.Length <> 4 Then Throw New Exception
      ' Passing a property ByRef makes Visual Basic copy the value in and write the result back
      ' through the setter after the call.
      If Not lib_Parse.DoubleTryParse(part(0), item.Reference) Then Throw New Exception
      If Not lib_Parse.DoubleTryParse(part(1), item.Start) Then Throw New Exception
      If Not lib_Parse.DoubleTryParse(part(2), item.End) Then Throw New Exception
      If Not lib_Parse.DoubleTryParse(part(3), item.Step) Then Throw New Exception
      Return True
    Catch ex As Exception
      ' On any failure the caller gets Nothing, never a partly filled item.
      item = Nothing
      Return False
    End Try
  End Function

  Public Shared Function ParseXML(ivNode As XElement,
                                  ByRef item As obj_GradingRange) As Boolean
    Try
      If ivNode Is Nothing Then Throw New Exception
      item = New obj_GradingRange
      Dim elementName As String = item.GetType().Name
      ' The node itself is used if its local name matches, ignoring case. Otherwise the first
      ' descendant is used, but that lookup by XName matches the name exactly, including case and
      ' with no namespace.
      Dim xe As XElement =
          If(
            ivNode.Name.LocalName.Equals(elementName, StringComparison.OrdinalIgnoreCase),
            ivNode,
            ivNode.Descendants(elementName).FirstOrDefault()
          )
      If xe Is Nothing Then Throw New Exception
      Dim versionText As String = xe.Element("Version")?.Value?.Trim()
      Dim ver As Version = Nothing
      If String.IsNullOrWhiteSpace(versionText) OrElse Not Version.TryParse(versionText, ver) Then Throw New Exception
      ' Any major version other than 5 throws, so nothing is read for that version.
      If ver.Major = 5 Then
        If Not lib_Parse.DoubleTryParse(xe.Element("Reference")?.Value?.Trim(), item.Reference) Then Throw New Exception
        If Not lib_Parse.DoubleTryParse(xe.Element("Start")?.Value?.Trim(), item.Start) Then Throw New Exception
        If Not lib_Parse.DoubleTryParse(xe.Element("End")?.Value?.Trim(), item.End) Then Throw New Exception
        If Not lib_Parse.DoubleTryParse(xe.Element("Step")?.Value?.Trim(), item.Step) Then Throw New Exception
        ' An out-of-range item, such as one with Start above End, is rejected here even though
        ' every number parsed.
        If Not item.IsValid() Then Throw New Exception
        Return True
      Else
        Throw New Exception
      End If
    Catch ex As Exception
    End Try
    ' This line is reached only through the catch, because success returns from inside the Try.
    item = Nothing
    Return False
  End Function

  Public Shared Function ParseXML(ivXMLContent As String,
                                  ByRef item As obj_GradingRange) As Boolean
    Try
      If String.IsNullOrWhiteSpace(ivXMLContent) Then Throw New Exception
      ' Malformed XML makes XElement.Parse throw, which is turned into a False result.
      Return ParseXML(XElement.Parse(ivXMLContent), item)
    Catch ex As Exception
      item = Nothing
      Return False
    End Try
  End Function

  Public Shared Function DefaultProperties() As obj_GradingRange
    Return New obj_GradingRange(False) With {
        .Reference = 37,
        .Start = 36,
        .End = 42,
        .Step = 1
      }
  End Function

  ''' <summary>
  ''' Nothing is caught here, so a Nothing item throws to the caller. The constructors always pass
  ''' Me and wrap the call in their own Try.
  ''' </summary>
  Public Shared Sub ToDefault(ByRef item As obj_GradingRange)
    Dim dft As obj_GradingRange = DefaultProperties()
    item.Reference = dft.Reference
    item.Start = dft.Start
    item.End = dft.End
    item.Step = dft.Step
  End Sub

#End Region

End Class
