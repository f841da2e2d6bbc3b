' Holds how a group is scaled: a scale type of Custom or Average plus a CustomScale factor.
' Construction loads defaults through ToDefault, which copies a temporary instance from
' DefaultProperties (Custom with a factor of 1); the copy and value constructors then overwrite
' both properties. ToXElement and ToXML write the two values together with the executing
' assembly's version. The ParseXML overloads read them back, accepting only major version 5 and
' finishing with IsValid. Checking and parsing return False or Nothing rather than throwing.
Imports Microsoft.Win32.SafeHandles
Imports [lib].net
Imports Newtonsoft.Json

Public Class obj_GroupScaleInfo
    Implements IDisposable

    ' Track whether Dispose has been called.
    Private _disposed As Boolean = False
    ''' <summary>
    ''' _handle wraps IntPtr.Zero and is the only resource Dispose releases.
    ''' </summary>
    Private _handle As New SafeFileHandle(IntPtr.Zero, True)

#Region "Constructors"
    Public Sub New(Optional optToDefault As Boolean = True)
        Try
            ' Set default properties
            If optToDefault Then
                ToDefault(Me)
            End If

        Catch ex As Exception
            ' A failed constructor leaves ScaleType Unset, so IsValid returns False for the
            ' object.
            _ScaleType = eScaleType.Unset
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Loads defaults and then copies both properties from item. A Nothing item skips ToDefault and
    ''' leaves ScaleType Unset and CustomScale 0, both of which IsValid rejects.
    ''' </summary>
    Public Sub New(ByVal item As obj_GroupScaleInfo)
        Try
            If item Is Nothing Then
                ' DO NOTHING
            Else
                ' Set default properties
                ToDefault(Me)

                ' And modify according to the params
                Me._ScaleType = item.ScaleType
                Me._CustomScale = item.CustomScale

            End If

        Catch ex As Exception
            _ScaleType = eScaleType.Unset
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' optCustomScale is stored even for Average, and IsValid still requires it to be above zero.
    ''' </summary>
    Public Sub New(ByVal ivScaleType As eScaleType,
                   Optional optCustomScale As Double = 1)
        Try
            ' Set default properties
            ToDefault(Me)

            ' And modify according to the params
            Me._ScaleType = ivScaleType
            Me._CustomScale = optCustomScale

        Catch ex As Exception
            _ScaleType = eScaleType.Unset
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
    ''' <summary>
    ''' The constructors and methods read and write these auto-properties through their backing
    ''' fields _ScaleType and _CustomScale.
    ''' </summary>
    Public Property ScaleType As eScaleType

    Public Property CustomScale As Double
#End Region


#Region "Methods"
    ''' <summary>
    ''' Any mismatch throws and the catch turns it into False. Despite its name, the tolerance is
    ''' applied to the plain scale factor: with 0.01, factors 1 and 1.005 count as equal, while 1
    ''' and 1.02 do not.
    ''' </summary>
    Public Function IsEqual(ByRef iovOtherObj As obj_GroupScaleInfo,
                            Optional optToleranceMillimeters As Double = 0.01) As Boolean
        Try
            If iovOtherObj Is Nothing Then : Throw New ArgumentNullException : End If

            If _ScaleType <> iovOtherObj.ScaleType Then : Throw New ArgumentOutOfRangeException : End If
            If Math.Abs(_CustomScale - iovOtherObj.CustomScale) > optToleranceMillimeters Then
                Throw New ArgumentOutOfRangeException
            End If

            Return True

        Catch ex As Exception
            Return False

        End Try
    End Function
    ''' <summary>
    ''' CustomScale must pass lib_Math.DoubleIsValid and be above zero whatever the ScaleType. An
    ''' Average entry therefore still needs a positive factor, such as the default 1.
    ''' </summary>
    Public Function IsValid() As Boolean
        Try
            If _ScaleType = eScaleType.Unset Then : Throw New ArgumentNullException : End If
            If Not lib_Math.DoubleIsValid(_CustomScale) Then : Throw New ArgumentNullException : End If
            If _CustomScale <= 0 Then : Throw New ArgumentOutOfRangeException : End If

            Return True

        Catch ex As Exception
            Return False

        End Try
    End Function

    Public Function ToXML(ByVal ivDecimalResolution As Integer) As String
        Try
            Return ToXElement(ivDecimalResolution)?.ToString

        Catch ex As Exception
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' CustomScale is written for every ScaleType but is dropped when lib_Math.DoubleIsValid
    ''' rejects it, in which case ParseXML refuses the element.
    ''' </summary>
    Public Function ToXElement(ByVal ivDecimalResolution As Integer) As Xml.Linq.XElement
        Try
            Dim ovResult As New Xml.Linq.XElement(Me.GetType.Name)

            ovResult.Add(New Xml.Linq.XElement("Version", Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString))
            ovResult.Add(New Xml.Linq.XElement("ScaleType", _ScaleType.ToString))
            If lib_Math.DoubleIsValid(_CustomScale) Then
                ovResult.Add(New Xml.Linq.XElement("CustomScale", lib_Utils.FormatNumber(_CustomScale,
                                                                                         ivDecimalResolution,
                                                                                         False,
                                                                                         True)))
            End If

            Return ovResult

        Catch ex As Exception
            Return Nothing

        End Try
    End Function
#End Region


#Region "SHARED FUNCTIONS"
    Public Enum eScaleType
        Unset
        Custom
        Average
    End Enum

    ''' <summary>
    ''' Starts from a default item and locates this class's node, either as ivNode itself (name
    ''' compared ignoring case) or as its first descendant with that exact name. It then requires a
    ''' Version with major number 5 and matches ScaleType ignoring case. On any failure item becomes
    ''' Nothing and False is returned.
    ''' </summary>
    Public Shared Function ParseXML(ByVal ivNode As Xml.Linq.XElement,
                                    ByRef item As obj_GroupScaleInfo) As Boolean
        Try
            If ivNode Is Nothing Then : Throw New ArgumentNullException : End If

            item = New obj_GroupScaleInfo(True)

            ' Get the local item node
            Dim _ItemName As String = item.GetType.Name
            Dim _ItemNode = If(ivNode.Name.LocalName.Equals(_ItemName, StringComparison.OrdinalIgnoreCase),
                               ivNode,
                               ivNode.Descendants(_ItemName).FirstOrDefault)
            If _ItemNode Is Nothing Then : Throw New ArgumentNullException : End If

            ' Check xml file version
            Dim _Version = _ItemNode.Element("Version")?.Value?.Trim
            Dim _VersionNumber As Version = Nothing
            If String.IsNullOrWhiteSpace(_Version) OrElse Not Version.TryParse(_Version, _VersionNumber) Then : Throw New ArgumentNullException : End If

            ' Parse file by version
            If _VersionNumber.Major = 5 Then

                Dim _Str As String = _ItemNode.Element("ScaleType")?.Value?.Trim
                If String.IsNullOrWhiteSpace(_Str) OrElse
                        Not [Enum].TryParse(Of eScaleType)(_Str, True, item.ScaleType) Then : Throw New ArgumentNullException : End If

                _Str = _ItemNode.Element("CustomScale")?.Value?.Trim
                ' CustomScale is required even when ScaleType is Average. Passed ByRef,
                ' item.CustomScale is written back through its setter after the call.
                If Not lib_Parse.DoubleTryParse(_Str, item.CustomScale) Then : Throw New ArgumentNullException : End If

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
    Public Shared Function ParseXML(ByVal ivXMLContent As String,
                                    ByRef item As obj_GroupScaleInfo) As Boolean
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
    ''' Constructs with False so the constructor skips ToDefault, which calls this function and
    ''' would otherwise recurse without end.
    ''' </summary>
    Public Shared Function DefaultProperties() As obj_GroupScaleInfo
        Return New obj_GroupScaleInfo(False) With {
            .ScaleType = eScaleType.Custom,
            .CustomScale = 1
        }
    End Function
    Public Shared Sub ToDefault(ByRef item As obj_GroupScaleInfo)
        Dim _Default As obj_GroupScaleInfo = DefaultProperties()
        item.ScaleType = _Default.ScaleType
        item.CustomScale = _Default.CustomScale
    End Sub
#End Region

End Class
