Imports System.Reflection
Imports System.Xml.Linq
Imports [lib].net

''' <summary>
''' One size entry: on/off flag, size, dimensions and scaling factors, identified by a Guid.
''' </summary>
Public Class obj_SizeItem
  Implements IDisposable

#Region "Constructors"

  ''' <summary>
  ''' Initializes a new instance of the <see cref="obj_SizeItem "/> class.
  ''' </summary>
  '''<param name="optToDefault">Optional. Set properties to default on construct.</param>
  Public Sub New(Optional ByVal optToDefault As Boolean = True)
    ' With optToDefault False, Id is Guid.Empty, Size is 0 and Dimensions and Factors are Nothing,
    ' so IsValid is False until ToDefault runs.
    Try
      '
      If optToDefault Then Call obj_SizeItem.ToDefault(Me)
      '
    Catch ex As Exception
      ' Guid.Empty marks an entry whose construction failed.
      _Id = Guid.Empty
    End Try
  End Sub

  ''' <summary>
  ''' Create a new instance of the <see cref="obj_SizeItem "/> class.
  ''' </summary>
  '''<param name="item">An instance of this class to copy from.</param>
  Public Sub New(ByVal item As obj_SizeItem)
    Try
      '
      If item Is Nothing Then Throw New Exception("Mandatory variable item instance of class ""obj_SizeItem"" is null or invalid.")
      '
      Call obj_SizeItem.ToDefault(Me)
      '
      Me._Id = New Guid(item.Id.ToString)
      Me._Enabled = item.Enabled
      Me._Size = item.Size
      ' When the source has no Dimensions or Factors, the defaults from ToDefault stay rather than
      ' Nothing.
      If item.Dimensions IsNot Nothing Then Me._Dimensions = New LWH(item.Dimensions)
      If item.Factors IsNot Nothing Then Me._Factors = New LWH(item.Factors)
      '
    Catch ex As Exception
      _Id = Guid.Empty
    End Try
  End Sub

  ''' <summary>
  ''' Factors keep their defaults. Size is parsed straight into the field, so a later dimension
  ''' failure keeps the parsed Size, leaves the default Dimensions and sets Id to Guid.Empty.
  ''' </summary>
  Public Sub New(ByVal ivEnabled As Boolean, ByVal ivSize As String, ByVal ivDimensionX As String, ByVal ivDimensionY As String, ByVal ivDimensionZ As String)
    Try
      Dim length, width, height As Double
      '
      Call obj_SizeItem.ToDefault(Me)
      '
      _Enabled = ivEnabled
      If lib_Parse.DoubleTryParse(ivSize, _Size) = False Then Throw New Exception("Variable """ & NameOf(ivSize) & """ of class ""String"" is null or invalid.")
      If lib_Parse.DoubleTryParse(ivDimensionX, length) = False Then Throw New Exception("Variable """ & NameOf(ivDimensionX) & """ of class ""String"" is null or invalid.")
      If lib_Parse.DoubleTryParse(ivDimensionY, width) = False Then Throw New Exception("Variable """ & NameOf(ivDimensionY) & """ of class ""String"" is null or invalid.")
      If lib_Parse.DoubleTryParse(ivDimensionZ, height) = False Then Throw New Exception("Variable """ & NameOf(ivDimensionZ) & """ of class ""String"" is null or invalid.")
      _Dimensions = New LWH(length, width, height)
      '
    Catch ex As Exception
      _Id = Guid.Empty
    End Try
  End Sub

  Public Sub New(ByVal ivEnabled As Boolean, ByVal ivSize As Double, ByVal ivDimensions As LWH)
    Try
      '
      Call obj_SizeItem.ToDefault(Me)
      '
      _Enabled = ivEnabled
      _Size = ivSize
      ' Nothing or invalid dimensions keep the defaults from ToDefault. ivSize is not checked
      ' here.
      If ivDimensions IsNot Nothing AndAlso ivDimensions.IsValid() Then _Dimensions = New LWH(ivDimensions)
      '
    Catch ex As Exception
      _Id = Guid.Empty
    End Try
  End Sub

#End Region

#Region "Declarations"


#End Region

#Region "Jobs"

#Region "Code"

#Region "Interface"

#Region "IDispose"

  Private _disposed As Boolean = False
  'Instantiate a SafeHandle instance.
  Private _handle As Microsoft.Win32.SafeHandles.SafeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)

  ''' <summary>
  ''' Implement IDisposable.
  ''' </summary>
  ''' <remarks>
  ''' Do not make this method virtual. A derived class should not be being allowed to override this method.
  ''' </remarks>
  Public Sub Dispose() Implements IDisposable.Dispose
    '
    'Dispose(disposing As Boolean) executes in two distinct scenarios.
    'If disposing equals true, the method has been called directly
    'or indirectly by a user's code. Managed and unmanaged resources
    'can be disposed.
    'If disposing equals false, the method has been called by the 
    'runtime from inside the finalizer and you should not reference 
    'other objects. Only unmanaged resources can be disposed.
    '
    Dispose(True)
    '
    'This object will be cleaned up by the Dispose method.
    'Therefore, you should call GC.SupressFinalize to
    'take this object off the finalization queue 
    'and prevent finalization code for this object
    'from executing a second time.
    GC.SuppressFinalize(Me)
    '
  End Sub

  ''' <summary>
  ''' Dispose(bool disposing) executes in two distinct scenarios.
  ''' If Disposing equals true, the method has been called directly
  ''' or indirectly by a user's code. Managed and unmanaged resources
  ''' can be disposed.
  ''' If disposing equals false, the method has been called by the 
  ''' runtime from inside the finalizer and you should not reference 
  ''' other objects. Only unmanaged resources can be disposed.
  ''' </summary>
  ''' <param name="disposing"></param>
  ''' <remarks></remarks>
  Protected Sub Dispose(ByVal disposing As Boolean)
    '
    'Check to see if Dispose has already been called.
    If Not Me._disposed Then
      '
      'If disposing equals true, dispose all managed
      'and unmanaged resources.
      If disposing Then
        '
        'Dispose managed resources.
        _handle.Dispose()
        '
      End If
      '
      'Note disposing has been done.
      _disposed = True
      '
    End If
    '
  End Sub

#End Region

#Region "Properties"

  Private _Id As Guid
  Public Property Id As Guid
    Get
      Return _Id
    End Get
    Set(value As Guid)
      _Id = value
    End Set
  End Property

  Private _Enabled As Boolean
  Public Property Enabled As Boolean
    Get
      Return _Enabled
    End Get
    Set(value As Boolean)
      _Enabled = value
    End Set
  End Property

  Private _Size As Double
  Public Property Size As Double
    Get
      Return _Size
    End Get
    Set(value As Double)
      _Size = value
    End Set
  End Property

  Private _Dimensions As LWH
  Public Property Dimensions As LWH
    Get
      Return _Dimensions
    End Get
    Set(value As LWH)
      _Dimensions = value
    End Set
  End Property

  Private _Factors As LWH
  Public Property Factors As LWH
    Get
      Return _Factors
    End Get
    Set(value As LWH)
      _Factors = value
    End Set
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' Only Size and Dimensions are compared; Id, Enabled and Factors are ignored. The tolerance is
  ''' inclusive: 37 and 37.005 are equal at 0.01. Dimensions of Nothing on this entry throw and
  ''' yield False.
  ''' </summary>
  Public Function IsEqual(ByRef iovOtherObj As obj_SizeItem, Optional optToleranceMillimeters As Double = 0.01) As Boolean
    Try
      '
      If iovOtherObj Is Nothing Then Throw New Exception("Mandatory variable iovOtherObj instance of class ""obj_SizeItem"" is null.")
      If Math.Abs(_Size - iovOtherObj.Size) > optToleranceMillimeters Then Throw New Exception("Property Size does not equal sizes.")
      If _Dimensions.IsEqual(iovOtherObj.Dimensions, optToleranceMillimeters) = False Then Throw New Exception("Property Dimmensions do not match.")

      Return True
      '
    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Function IsValid() As Boolean
    Try
      ' Size must be above 0, and Dimensions must exist, be valid and have Length and Width above
      ' 0. Factors are not checked.
      If _Size <= 0 Then Throw New Exception("Property value invalid.")
      If _Dimensions Is Nothing OrElse _Dimensions.IsValid = False Then Throw New Exception("Property value invalid.")
      If _Dimensions.Length <= 0 OrElse _Dimensions.Width <= 0 Then Throw New Exception("Property factor invalid.")
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

#Region "XML"

  Friend Function ToXML(ByVal ivDecimalResolution As Integer) As String
    Try
      Dim xele As XElement = Me.ToXElement(ivDecimalResolution)
      Return xele?.ToString
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Id and Enabled are always written. Size, Dimensions and Factors are written only when valid,
  ''' each dimension set wrapped in its own element.
  ''' </summary>
  Friend Function ToXElement(ByVal ivDecimalResolution As Integer) As XElement
    Try
      '
      Dim obj As New XElement(Me.GetType.Name)
      '
      obj.Add(New XElement("Version", Assembly.GetExecutingAssembly().GetName().Version.ToString))
      '
      obj.Add(New XElement("Id", _Id.ToString))
      obj.Add(New XElement("Enabled", _Enabled.ToString))
      '
      If lib_Math.DoubleIsValid(_Size) Then obj.Add(New XElement("Size", lib_Utils.FormatNumber(_Size, ivDecimalResolution, False, True)))
      '
      If _Dimensions IsNot Nothing AndAlso _Dimensions.IsValid Then obj.Add(New XElement("Dimensions", _Dimensions.ToXElement(ivDecimalResolution)))
      '
      If _Factors IsNot Nothing AndAlso _Factors.IsValid Then obj.Add(New XElement("Factors", _Factors.ToXElement(ivDecimalResolution)))
      '
      Return obj
      '
    Catch ex As Exception
    End Try
    Return Nothing
  End Function

  Friend Shared Function ParseXML(ByVal ivNode As XElement, ByRef item As obj_SizeItem) As Boolean
    Try
      If ivNode Is Nothing Then Throw New Exception("XElement passed is nothing.")
      '
      'new instance.
      item = New obj_SizeItem
      Dim xcontainerName As String = item.GetType.Name
      '
      'Get the correct element.
      Dim xele = If(ivNode.Name.LocalName.Equals(xcontainerName, StringComparison.OrdinalIgnoreCase), ivNode, ivNode.Descendants(xcontainerName).FirstOrDefault)
      If xele Is Nothing Then Throw New Exception(String.Concat("XML Element not found in node. Tag: """, xcontainerName, """."))
      '
      Dim verxstr As String = xele.Element("Version")?.Value?.Trim
      Dim verx As Version = Nothing
      If String.IsNullOrWhiteSpace(verxstr) Then Throw New Exception(String.Concat("XML Element not found in node. Tag: ""Version""."))
      If Not Version.TryParse(verxstr, verx) Then Throw New Exception(String.Concat("XML Element version invalid."))
      '
      If verx.Major = 5 Then
        ' Parse results are ignored, so a missing or bad Id, Enabled or Size keeps the value from
        ' New: a new Guid, True and 37. VB copies a property passed ByRef back into the property
        ' after the call.
        lib_Parse.GuidTryParse(xele.Element("Id")?.Value?.Trim, item.Id)
        lib_Parse.BooleanTryParse(xele.Element("Enabled")?.Value?.Trim, item.Enabled)
        lib_Parse.DoubleTryParse(xele.Element("Size")?.Value?.Trim, item.Size)
        ' The element form is tried first and the text form second. If neither works, the whole
        ' read fails.
        If LWH.ParseXML(xele.Element("Dimensions"), item.Dimensions) = False Then
          If LWH.TryParse(xele.Element("Dimensions")?.Value?.Trim, item.Dimensions) = False Then Throw New Exception("Variable ""Dimensions"" Not found In node.")
        End If
        ' Factors are required when reading, while ToXElement writes them only when they are
        ' present and valid.
        If LWH.ParseXML(xele.Element("Factors"), item.Factors) = False Then
          If LWH.TryParse(xele.Element("Factors")?.Value?.Trim, item.Factors) = False Then Throw New Exception("Variable ""Factors"" Not found In node.")
        End If
        '
        If item.IsValid = False Then Throw New Exception(String.Concat("Object is invalid."))
        '
        Return True
      Else
        Throw New Exception("XML Element version not supported.")
      End If
      '
    Catch ex As Exception
    End Try
    '
    item = Nothing
    Return False
  End Function

  Friend Shared Function ParseXML(ByVal ivXMLContent As String, ByRef item As obj_SizeItem) As Boolean
    Try
      '
      If String.IsNullOrWhiteSpace(ivXMLContent) Then Throw New Exception("Variable ivXMLContent instance of class ""String"" is null or invalid.")
      '
      Return obj_SizeItem.ParseXML(XElement.Parse(ivXMLContent), item)
      '
    Catch ex As Exception
    End Try
    '
    item = Nothing
    Return False
  End Function

#End Region

#End Region

#Region "Shared"

  Public Shared Function DefaultProperties() As obj_SizeItem
    ' Built with False because New() calls ToDefault, which calls this function. Passing True
    ' would recurse without end. Each call makes a new Guid and new LWH objects.
    Return New obj_SizeItem(False) With {
      .Id = Guid.NewGuid,
      .Enabled = True,
      .Size = 37,
      .Dimensions = New LWH(True),
      .Factors = New LWH(1, 1, 1)
    }
  End Function

  ''' <summary>
  ''' Puts the configuration to default parameters
  ''' </summary>
  ''' <param name="item"></param>
  Public Shared Sub ToDefault(ByRef item As obj_SizeItem)
    '
    'Create new instance.
    Dim objnew As obj_SizeItem = DefaultProperties()
    '
    'Set data.
    item.Id = objnew.Id
    item.Enabled = objnew.Enabled
    item.Size = objnew.Size
    item.Dimensions = objnew.Dimensions
    item.Factors = objnew.Factors
    '
  End Sub

#End Region

#End Region

#Region "Regions"


#End Region

#End Region

#End Region

End Class
