Imports Microsoft.Win32.SafeHandles
''' <summary>
''' This is a Generic query object
''' </summary>
Public NotInheritable Class obj_DatabaseQuery
    Implements IDisposable
    ''' <summary>
    ''' Both Dispose overloads go through this flag, so calling Dispose more than once runs the
    ''' release only once.
    ''' </summary>
    Private _disposed As Boolean = False
    Private ReadOnly _handle As SafeFileHandle = New SafeFileHandle(IntPtr.Zero, True)

#Region "public methods"
    ''' <summary>
    ''' Creates a database object based on a copy of the given object
    ''' </summary>
    ''' <param name="item"></param>
    Sub New(item As obj_DatabaseQuery)
        'create a default object to work with.
        Try
            ' If item is Nothing, reading item.Column throws, and the Catch leaves Column and
            ' Value as Nothing. IsValid then rejects the object.
            Call Me.InitializeMe
            'Now set the values from the given object.
            _Column = item.Column
            _Value = item.Value
        Catch ex As Exception
            Me._Column = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Creates a database object with the given parameters;
    ''' validation will be done later with IsValid()
    ''' </summary>
    ''' <param name="ivColumn"></param>
    ''' <param name="ivValue"></param>
    Sub New(ivColumn As String, ivValue As String)
        'create a default object to work with.
        Try
            Call Me.InitializeMe
            'Now set the values from the given parameters.
            _Column = ivColumn
            _Value = ivValue
        Catch ex As Exception
            Me._Column = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Dispose resources used by this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Call Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Sub Dispose(disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                Me._handle.Dispose()
                ' Free any other managed objects here.
            End If

            ' Free any unmanaged objects here.
            Me._disposed = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Column to address
    ''' </summary>
    ''' <remarks>only values with valid sql column names do work here</remarks>
    Public Property Column As String
    ''' <summary>
    ''' Value to search for in the addressed column
    ''' </summary>
    Public Property Value As String
    ''' <summary>
    ''' Compares two instances and returns if both are equal
    ''' </summary>
    ''' <param name="iovOtherObj"></param>
    ''' <returns></returns>
    Friend Function IsEqual(ByRef iovOtherObj As obj_DatabaseQuery, Optional optCaseSensitive As Boolean = True) As Boolean
        Try
            'non valid objects are never equal
            If iovOtherObj Is Nothing Then Return False
            'compare all needed properties
            If optCaseSensitive Then
                ' With VB string equality, Nothing and an empty string count as equal here.
                If Not Me._Column = iovOtherObj.Column Then Return False
                If Not Me._Value = iovOtherObj.Value Then Return False
            Else
                ' ToLower uses the current culture. A Nothing column or value on either side
                ' throws, and the Catch returns False.
                If Not Me._Column.ToLower = iovOtherObj.Column.ToLower Then Return False
                If Not Me._Value.ToLower = iovOtherObj.Value.ToLower Then Return False
            End If

            'OK, here all needed values are equal
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' returns if the currnent instance is valid for querying a database
    ''' </summary>
    ''' <returns></returns>
    Public Function IsValid() As Boolean
        Try
            ' Blank is checked first, so IsNameValid only ever gets a non-blank name.
            If String.IsNullOrWhiteSpace(Me._Column) Then Return False
            If Not obj_Database.IsNameValid(Me._Column) Then Return False
            ' A blank search value is never valid, so this object cannot express a search for an
            ' empty value.
            If String.IsNullOrWhiteSpace(Me._Value) Then Return False
            Return True 'all needed parts are valid if we get here
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both constructors call this first, so a failure before the copy leaves Column and Value as
    ''' Nothing.
    ''' </summary>
    Private Sub InitializeMe()
        On Error Resume Next
        Me._Column = Nothing
        Me._Value = Nothing
    End Sub

End Class
