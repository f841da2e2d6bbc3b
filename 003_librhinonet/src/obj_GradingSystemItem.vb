' Describes one grading system entry. A Constant entry steps between Minimum and Maximum by an LWH
' of increments, while a Variable entry carries an obj_SizeList of sizes, and both record a name,
' a group and a Rhino unit system. New instances are filled through ToDefault, which copies a
' second, temporary item built by DefaultProperties. Items are written with ToXElement or ToXML
' and read back with the ParseXML overloads or ParseFile, which accept only a Version element
' whose major number is 5 and finish by calling IsValid. The checking and parsing methods report
' failure as False or Nothing rather than throwing.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports [lib].net

Imports Newtonsoft.Json


Public NotInheritable Class obj_GradingSystemItem
    Implements IDisposable

    ' Track whether Dispose has been called.
    Private _disposed As Boolean = False
    ''' <summary>
    ''' _handle wraps IntPtr.Zero with ownership set to True, and it is the only thing Dispose
    ''' releases.
    ''' </summary>
    Private _handle As New SafeFileHandle(IntPtr.Zero, True)


#Region "Members"
    Private _Id As Guid
    Private _Type As eType
    Private _Name As String
    Private _Group As String
    Private _Units As Global.Rhino.UnitSystem
    Private _Minimum As Double
    Private _Maximum As Double

    ''' <summary>
    ''' _Increments is meaningful for Constant items and _Sizes for Variable items, yet both are
    ''' filled by ToDefault whatever the Type. Comparison and serialization look only at the one
    ''' that matches _Type.
    ''' </summary>
    Private _Increments As LWH
    Private _Sizes As obj_SizeList
    ''' <summary>
    ''' _FilePath has no property setter. It is filled only by ParseFile, by the copy constructor,
    ''' and by ToDefault, which sets it to Nothing.
    ''' </summary>
    Private _FilePath As IO.FileInfo
#End Region


#Region "Constructors"
    ''' <summary>
    ''' Passing False skips ToDefault and leaves every field at its type default: Type is Unset and
    ''' Name, Group, Increments and Sizes are Nothing. DefaultProperties relies on this to avoid
    ''' recursing into ToDefault.
    ''' </summary>
    Public Sub New(Optional optToDefault As Boolean = True)
        Try
            ' Set default properties
            If optToDefault Then
                ToDefault(Me)
            End If

        Catch ex As Exception
            ' Any exception resets _Id to the default Guid, while fields already set by ToDefault
            ' keep their values.
            _Id = Nothing
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Loads defaults first and then copies the source field by field. When item.Increments or
    ''' item.Sizes is Nothing, the copy keeps the default value instead of Nothing; for example,
    ''' Increments stays LWH(10, 5, 3). A Nothing argument skips ToDefault, so every field stays at
    ''' its type default with Type Unset.
    ''' </summary>
    Public Sub New(ByVal item As obj_GradingSystemItem)
        Try
            If item Is Nothing Then
                ' DO NOTHING
            Else
                ' Set default properties
                ToDefault(Me)

                ' And modify according to the params
                _Id = New Guid(item.Id.ToString)
                _Type = item.Type
                _Name = item.Name
                _Group = item.Group
                _Units = item.Units
                _Minimum = item.Minimum
                _Maximum = item.Maximum
                ' LWH, obj_SizeList and FileInfo get new instances built from the source's values,
                ' so the copy does not share those object references with the source.
                If item.Increments IsNot Nothing Then
                    _Increments = New LWH(item.Increments)
                End If
                If item.Sizes IsNot Nothing Then
                    _Sizes = New obj_SizeList(item.Sizes)
                End If
                If item.FilePath IsNot Nothing Then
                    _FilePath = New IO.FileInfo(item.FilePath.FullName)
                End If

            End If

        Catch ex As Exception
            _Id = Nothing
            Exit Sub
        End Try
    End Sub
#End Region


#Region "Dispose"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Sets _disposed on every call, but releases _handle only when the first call passes disposing
    ''' True.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _handle.Dispose()
            End If
        End If

        _disposed = True
    End Sub
#End Region


#Region "PROPERTIES"
    Public Property Id As Guid
        Get
            Id = _Id
        End Get
        Set(ByVal value As Guid)
            _Id = value
        End Set
    End Property

    Public Property Type() As eType
        Get
            Type = _Type
        End Get
        Set(ByVal value As eType)
            _Type = value
        End Set
    End Property

    Public Property Name As String
        Get
            Name = _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property Group As String
        Get
            Group = _Group
        End Get
        Set(ByVal value As String)
            _Group = value
        End Set
    End Property

    Public Property Units As Global.Rhino.UnitSystem
        Get
            Units = _Units
        End Get
        Set(ByVal value As Global.Rhino.UnitSystem)
            _Units = value
        End Set
    End Property

    Public Property Minimum As Double
        Get
            Minimum = _Minimum
        End Get
        Set(ByVal value As Double)
            _Minimum = value
        End Set
    End Property

    Public Property Maximum As Double
        Get
            Maximum = _Maximum
        End Get
        Set(ByVal value As Double)
            _Maximum = value
        End Set
    End Property

    Public Property Increments As LWH
        Get
            Increments = _Increments
        End Get
        Set(ByVal value As LWH)
            _Increments = value
        End Set
    End Property

    Public Property Sizes As obj_SizeList
        Get
            Sizes = _Sizes
        End Get
        Set(ByVal value As obj_SizeList)
            _Sizes = value
        End Set
    End Property

    Public ReadOnly Property FilePath As IO.FileInfo
        Get
            FilePath = _FilePath
        End Get
    End Property
#End Region


#Region "Methods"
    ''' <summary>
    ''' Each mismatch throws and the catch turns it into False. As a result, a Nothing argument, a
    ''' Nothing Name or Group on either side, or a Nothing Increments or Sizes on this item all give
    ''' False rather than an error. Name and Group match ignoring case through ToUpper, while Type
    ''' and Units must match exactly.
    ''' </summary>
    Public Function IsEqual(ByRef iovOtherObj As obj_GradingSystemItem,
                            Optional optToleranceMillimeters As Double = 0.01) As Boolean
        Try
            If iovOtherObj Is Nothing Then : Throw New ArgumentNullException : End If

            If _Type <> iovOtherObj.Type Then : Throw New ArgumentOutOfRangeException : End If

            If _Name.ToUpper <> iovOtherObj.Name.ToUpper Then : Throw New ArgumentOutOfRangeException : End If
            If _Group.ToUpper <> iovOtherObj.Group.ToUpper Then : Throw New ArgumentOutOfRangeException : End If
            If _Units <> iovOtherObj.Units Then : Throw New ArgumentOutOfRangeException : End If

            ' The tolerance is applied to the stored numbers as they are, with no unit conversion.
            ' With the default 0.01, a Minimum of 20 and one of 20.005 count as equal, while 20
            ' and 20.02 do not.
            If Math.Abs(_Minimum - iovOtherObj.Minimum) > optToleranceMillimeters Then : Throw New ArgumentOutOfRangeException : End If
            If Math.Abs(_Maximum - iovOtherObj.Maximum) > optToleranceMillimeters Then : Throw New ArgumentOutOfRangeException : End If

            ' Only the field that matches Type is compared. Two Constant items with different
            ' Sizes can therefore still be equal, and likewise Variable items with different
            ' Increments.
            If _Type = eType.Constant Then
                If _Increments.IsEqual(iovOtherObj.Increments, optToleranceMillimeters) = False Then
                    Throw New ArgumentOutOfRangeException
                End If
            End If

            If _Type = eType.Variable Then
                If _Sizes.IsEqual(iovOtherObj.Sizes, optToleranceMillimeters) = False Then
                    Throw New ArgumentOutOfRangeException
                End If
            End If

            Return True

        Catch ex As Exception
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Returns True only when every rule below holds. Each failed rule throws and the catch returns
    ''' False, so dereferencing a Nothing _Increments or _Sizes also gives False.
    ''' </summary>
    Public Function IsValid() As Boolean
        Try
            If _Type = eType.Unset Then : Throw New ArgumentNullException : End If

            If String.IsNullOrWhiteSpace(_Name) Then : Throw New ArgumentNullException : End If
            If String.IsNullOrWhiteSpace(_Group) Then : Throw New ArgumentNullException : End If
            If _Units = Global.Rhino.UnitSystem.Unset Then : Throw New ArgumentNullException : End If

            If Not lib_Math.DoubleIsValid(_Minimum) Then : Throw New ArgumentNullException : End If
            ' Minimum and Maximum must each be above zero, and Minimum may not exceed Maximum.
            If _Minimum <= 0 Then : Throw New ArgumentOutOfRangeException : End If
            If Not lib_Math.DoubleIsValid(_Maximum) Then : Throw New ArgumentNullException : End If
            If _Maximum <= 0 Then : Throw New ArgumentOutOfRangeException : End If
            ' For example, Minimum 20 with Maximum 50 passes and Minimum 50 with Maximum 20 fails.
            ' Equal values such as 30 and 30 are allowed.
            If _Minimum > _Maximum Then : Throw New ArgumentOutOfRangeException : End If

            ' This check runs for every Type, so Variable items also need a valid _Increments, and
            ' a Nothing _Increments fails here.
            If _Increments.IsValid = False Then : Throw New ArgumentOutOfRangeException : End If
            ' A Constant item needs at least one non-zero increment: LWH(0, 5, 0) passes this
            ' check and LWH(0, 0, 0) does not.
            If _Type = eType.Constant Then
                If _Increments.Length = 0 AndAlso
                        _Increments.Width = 0 AndAlso
                        _Increments.Height = 0 Then
                    Throw New ArgumentOutOfRangeException
                End If
            End If

            ' A Variable item needs a size list that is both valid and non-empty.
            If _Type = eType.Variable Then
                If _Sizes.IsValid = False Then : Throw New ArgumentOutOfRangeException : End If
                If _Sizes.Count = 0 Then : Throw New ArgumentOutOfRangeException : End If
            End If

            Return True

        Catch ex As Exception
            Return False

        End Try
    End Function

    ''' <summary>
    ''' The null-conditional call turns a failed ToXElement into Nothing.
    ''' </summary>
    Public Function ToXML(ByVal ivDecimalResolution As Integer) As String
        Try
            Return ToXElement(ivDecimalResolution)?.ToString

        Catch ex As Exception
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Builds an element named after the runtime type and stamped with the executing assembly's
    ''' version. ParseXML accepts only major version 5, so output from an assembly with another
    ''' major version will not parse back. Name and Group are skipped when blank, and Minimum and
    ''' Maximum when lib_Math.DoubleIsValid rejects them; ParseXML then rejects such output.
    ''' </summary>
    Public Function ToXElement(ByVal ivDecimalResolution As Integer) As Xml.Linq.XElement
        Try
            Dim ovResult As New Xml.Linq.XElement(Me.GetType.Name)

            ovResult.Add(New Xml.Linq.XElement("Version", Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString))
            ovResult.Add(New Xml.Linq.XElement("Id", _Id.ToString))
            ovResult.Add(New Xml.Linq.XElement("Type", _Type.ToString))
            If Not String.IsNullOrWhiteSpace(_Name) Then
                ovResult.Add(New Xml.Linq.XElement("Name", _Name))
            End If
            If Not String.IsNullOrWhiteSpace(_Group) Then
                ovResult.Add(New Xml.Linq.XElement("Group", _Group))
            End If

            ovResult.Add(New Xml.Linq.XElement("Units", _Units.ToString))
            If lib_Math.DoubleIsValid(_Minimum) Then
                ovResult.Add(New Xml.Linq.XElement("Minimum", lib_Utils.FormatNumber(_Minimum, ivDecimalResolution, False, True)))
            End If
            If lib_Math.DoubleIsValid(_Maximum) Then
                ovResult.Add(New Xml.Linq.XElement("Maximum", lib_Utils.FormatNumber(_Maximum, ivDecimalResolution, False, True)))
            End If

            ' Only the increments or sizes that match Type are written, and only when they are
            ' non-Nothing and valid. Each is nested inside a wrapper element, which ParseXML looks
            ' up by the wrapper's name.
            If _Type = eType.Constant Then
                If _Increments IsNot Nothing AndAlso _Increments.IsValid Then
                    ovResult.Add(New Xml.Linq.XElement("Increments", _Increments.ToXElement(ivDecimalResolution)))
                End If

            ElseIf _Type = eType.Variable Then
                If _Sizes IsNot Nothing AndAlso _Sizes.IsValid Then
                    ovResult.Add(New Xml.Linq.XElement("Sizes", _Sizes.ToXElement(ivDecimalResolution)))
                End If

            End If

            Return ovResult

        Catch ex As Exception
            Return Nothing

        End Try
    End Function

#End Region


#Region "SHARED FUNCTIONS"
    Public Shared FileExtension As String = ".gsi.xml"
    ''' <summary>
    ''' Unset is the zero value a field of this type holds before assignment, and IsValid rejects
    ''' it.
    ''' </summary>
    Public Enum eType
        Unset
        Constant
        Variable
    End Enum

    ''' <summary>
    ''' Creates a fresh default item and overwrites its fields from the XML, so on success ByRef
    ''' item refers to a new object. On any failure item is set to Nothing and False is returned.
    ''' </summary>
    Public Shared Function ParseXML(ByVal ivNode As Xml.Linq.XElement, ByRef item As obj_GradingSystemItem) As Boolean
        Try
            If ivNode Is Nothing Then : Throw New ArgumentNullException : End If

            item = New obj_GradingSystemItem(True)

            ' Get the local item node
            Dim _ItemName As String = item.GetType.Name
            ' The node itself is used when its local name matches the class name ignoring case.
            ' Otherwise the first descendant is searched by that exact, case-sensitive,
            ' namespace-free name, so the item may sit anywhere below a wrapper element.
            Dim _ItemNode = If(ivNode.Name.LocalName.Equals(_ItemName, StringComparison.OrdinalIgnoreCase),
                               ivNode,
                               ivNode.Descendants(_ItemName).FirstOrDefault)
            If _ItemNode Is Nothing Then : Throw New ArgumentNullException : End If

            ' Check xml file version
            Dim _Version = _ItemNode.Element("Version")?.Value?.Trim
            Dim _VersionNumber As Version = Nothing
            ' A missing or unparseable Version fails here. A parsed version whose major number is
            ' not 5 reaches the NotImplementedException below and fails as well.
            If String.IsNullOrWhiteSpace(_Version) OrElse Not Version.TryParse(_Version, _VersionNumber) Then : Throw New ArgumentNullException : End If

            ' Parse file by version
            If _VersionNumber.Major = 5 Then

                ' Try parse object parameters
                Dim _Str As String = _ItemNode.Element("Id")?.Value?.Trim
                ' Passing the property item.Id ByRef makes Visual Basic copy the value in and
                ' write the result back through the setter after the call returns. The same
                ' applies to Type, Units, Minimum, Maximum, Increments and Sizes below.
                If Not lib_Parse.GuidTryParse(_Str, item.Id) Then : Throw New ArgumentNullException : End If

                _Str = _ItemNode.Element("Type")?.Value?.Trim
                ' Enum names match ignoring case, so "constant" and "Constant" both give
                ' eType.Constant.
                If String.IsNullOrWhiteSpace(_Str) OrElse
                        Not [Enum].TryParse(Of eType)(_Str, True, item.Type) Then : Throw New ArgumentNullException : End If

                item.Name = _ItemNode.Element("Name")?.Value?.Trim
                If String.IsNullOrWhiteSpace(item.Name) Then : Throw New ArgumentNullException : End If

                item.Group = _ItemNode.Element("Group")?.Value?.Trim
                If String.IsNullOrWhiteSpace(item.Group) Then : Throw New ArgumentNullException : End If

                _Str = _ItemNode.Element("Units")?.Value?.Trim
                If String.IsNullOrWhiteSpace(_Str) OrElse
                        Not [Enum].TryParse(Of Global.Rhino.UnitSystem)(_Str, True, item.Units) Then : Throw New ArgumentNullException : End If

                _Str = _ItemNode.Element("Minimum")?.Value?.Trim
                If Not lib_Parse.DoubleTryParse(_Str, item.Minimum) Then : Throw New ArgumentNullException : End If

                _Str = _ItemNode.Element("Maximum")?.Value?.Trim
                If Not lib_Parse.DoubleTryParse(_Str, item.Maximum) Then : Throw New ArgumentNullException : End If

                ' For a Constant item, Increments is read first as a nested LWH element and, if
                ' that fails, from the element's text through LWH.TryParse. A Variable item
                ' accepts only the nested form for Sizes. In both cases the unused field keeps its
                ' default value.
                If item.Type = eType.Constant Then
                    Dim _TempNode = _ItemNode.Element("Increments")
                    If Not LWH.ParseXML(_TempNode, item.Increments) Then
                        _Str = _ItemNode.Element("Increments")?.Value?.Trim
                        If Not LWH.TryParse(_Str, item.Increments) Then : Throw New ArgumentNullException : End If
                    End If

                ElseIf item.Type = eType.Variable Then
                    Dim _TempNode = _ItemNode.Element("Sizes")
                    If Not obj_SizeList.ParseXML(_TempNode, item.Sizes) Then : Throw New ArgumentNullException : End If
                End If

                ' IsValid enforces ranges that parsing alone does not, such as Minimum not
                ' exceeding Maximum.
                If Not item.IsValid Then : Throw New ArgumentNullException : End If

                Return True

            Else
                Throw New System.NotImplementedException

            End If

        Catch ex As Exception
            ' Continue...

        End Try

        item = Nothing
        Return False
    End Function
    ''' <summary>
    ''' Malformed XML makes XElement.Parse throw, which the catch turns into Nothing and False.
    ''' </summary>
    Public Shared Function ParseXML(ByVal ivXMLContent As String, ByRef item As obj_GradingSystemItem) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivXMLContent) Then : Throw New ArgumentNullException : End If

            Return ParseXML(Xml.Linq.XElement.Parse(ivXMLContent), item)

        Catch ex As Exception
            ' Continue...

        End Try

        item = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Refresh makes Exists reflect the disk rather than cached state. Any non-blank error message
    ''' from lib_FileIO.ReadTextFile counts as failure, and only a successful parse has the file's
    ''' path recorded in _FilePath. Returns Nothing on any failure.
    ''' </summary>
    Public Shared Function ParseFile(ByVal ivFilePath As IO.FileInfo) As obj_GradingSystemItem
        Try
            If ivFilePath Is Nothing Then : Throw New ArgumentNullException : End If

            ivFilePath.Refresh()
            If Not ivFilePath.Exists Then : Throw New ArgumentNullException : End If

            Dim _ErrorMessage As String = Nothing
            Dim _FileContent = lib_FileIO.ReadTextFile(ivFilePath,
                                                       _ErrorMessage)
            If Not String.IsNullOrWhiteSpace(_ErrorMessage) Then : Throw New ArgumentNullException : End If

            Dim item As obj_GradingSystemItem = Nothing
            If Not ParseXML(_FileContent, item) Then : Throw New ArgumentNullException : End If
            item._FilePath = New IO.FileInfo(ivFilePath.FullName)

            If Not item.IsValid Then : Throw New ArgumentNullException : End If

            Return item

        Catch ex As Exception
            ' Continue...

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Constructs with False because the constructor would otherwise call ToDefault, which calls
    ''' back into this function and would recurse without end. The initializer sets private fields
    ''' directly, which is allowed inside the class. Name and Group are Nothing, so a default item
    ''' fails IsValid until both are given text.
    ''' </summary>
    Public Shared Function DefaultProperties() As obj_GradingSystemItem
        Return New obj_GradingSystemItem(False) With {._Id = Guid.NewGuid,
            ._Type = eType.Constant,
            ._Name = Nothing,
            ._Group = Nothing,
            ._Units = Global.Rhino.UnitSystem.Millimeters,
            ._Minimum = 20,
            ._Maximum = 50,
            ._Increments = New LWH(10, 5, 3),
            ._Sizes = New obj_SizeList(True),
            ._FilePath = Nothing
        }
    End Function
    ''' <summary>
    ''' Copies every field from a freshly built default item, which is then discarded, so the LWH
    ''' and obj_SizeList it created belong to item alone. _FilePath is assigned directly because
    ''' FilePath has no setter. A Nothing item throws here, since this method has no catch.
    ''' </summary>
    Public Shared Sub ToDefault(ByRef item As obj_GradingSystemItem)
        Dim _Default As obj_GradingSystemItem = DefaultProperties()
        item.Id = _Default.Id
        item.Type = _Default.Type
        item.Name = _Default.Name
        item.Group = _Default.Group
        item.Units = _Default.Units

        item.Minimum = _Default.Minimum
        item.Maximum = _Default.Maximum

        item.Increments = _Default.Increments
        item.Sizes = _Default.Sizes

        item._FilePath = _Default.FilePath
    End Sub
#End Region


End Class
