' Stores a required Rhino version and checks it against the running Rhino. Constructors copy the
' given version into a new instance through its string form. Any failure, including a Nothing
' source, leaves the requirement as Nothing, which IsValid rejects.
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports Rhino

Public NotInheritable Class obj_SystemRequirements
    Implements IDisposable

#Region "IDisposable Support "
    <JsonIgnore()> Private _disposed As Boolean = False
    <JsonIgnore()> Private _handle As SafeHandles.SafeFileHandle = New SafeHandles.SafeFileHandle(IntPtr.Zero, True)
#End Region

    Private _RhVersion As Version

    Public Sub New(Optional optToDefault As Boolean = True)
        Try
            If optToDefault Then ToDefault(Me)
        Catch
            _RhVersion = Nothing
        End Try
    End Sub
    Public Sub New(item As obj_SystemRequirements)
        Try
            If item Is Nothing Then Throw New Exception
            ToDefault(Me)

            ' When item.RhVersion is Nothing, ToString throws and the catch leaves _RhVersion as
            ' Nothing.
            If item Is Nothing = False Then _RhVersion = New Version(item.RhVersion.ToString)
        Catch
            _RhVersion = Nothing
        End Try
    End Sub
    Public Sub New(ivRhVersion As Version)
        Try
            If ivRhVersion Is Nothing Then Throw New Exception
            ToDefault(Me)

            _RhVersion = New Version(ivRhVersion.ToString)
        Catch
            _RhVersion = Nothing
        End Try
    End Sub

#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ' IDisposable
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _handle.Dispose()
            End If
            _disposed = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The running major version must match exactly and its minor must be at least the required
    ''' one: requiring 7.5 passes on 7.12 but fails on 7.4 and on 8.0. Build and revision are
    ''' ignored.
    ''' </summary>
    Public Function IsValid() As Boolean
        Try
            If _RhVersion Is Nothing Then Throw New Exception

            Dim oTargetVersion As Version = Nothing
            If Version.TryParse(_RhVersion.ToString, oTargetVersion) = False Then Throw New Exception

            If RhinoApp.Version.Major <> _RhVersion.Major Then Throw New Exception
            If _RhVersion.Minor > RhinoApp.Version.Minor Then Throw New Exception

            Return True
        Catch
            Return False
        End Try
    End Function
    Public ReadOnly Property RhVersion As Version
        Get
            Return _RhVersion
        End Get
    End Property

    ''' <summary>
    ''' Passing False keeps the constructor from calling ToDefault, which calls back into this
    ''' method.
    ''' </summary>
    Public Shared Function DefaultProperties() As obj_SystemRequirements
        Return New obj_SystemRequirements(False) With {
            ._RhVersion = Nothing
        }
    End Function
    Public Shared Sub ToDefault(ByRef item As obj_SystemRequirements)
        Dim oDefault As obj_SystemRequirements = obj_SystemRequirements.DefaultProperties

        item._RhVersion = oDefault.RhVersion
    End Sub

End Class
