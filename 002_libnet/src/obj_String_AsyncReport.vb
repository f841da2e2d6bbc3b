''' <summary>
''' Keeps an id-tagged status record alongside an IProgress sink so asynchronous work has both a
''' report and a channel to send it on. The record starts with only its id, leaving progress text
''' and image key unset until callers assign them. The sink is fixed at construction, while the
''' record itself can be swapped. The shared IndexOf finds a record in a list by its id.
''' </summary>
Public Class obj_String_AsyncReport

    Private _Report As obj_String_AsyncReport_Info
    Private _Progress As IProgress(Of obj_String_AsyncReport_Info)

#Region "New"
    Sub New(ivId As String, ivProgress As IProgress(Of obj_String_AsyncReport_Info))
        _Report = New obj_String_AsyncReport_Info(ivId)
        _Progress = ivProgress
    End Sub
#End Region

#Region "Mbr"
    Property Report As obj_String_AsyncReport_Info
        Get
            Return _Report
        End Get
        Set(value As obj_String_AsyncReport_Info)
            _Report = value
        End Set
    End Property
    ReadOnly Property Progress As IProgress(Of obj_String_AsyncReport_Info)
        Get
            Return _Progress
        End Get
    End Property

#End Region

End Class

Public Class obj_String_AsyncReport_Info
    Private _Id As String
    Private _Progress As String
    Private _ImageKey As String


#Region "New"
    ''' <summary>
    ''' Copies all three fields into a new instance; passing Nothing raises a
    ''' NullReferenceException.
    ''' </summary>
    Sub New(item As obj_String_AsyncReport_Info)
        _Id = item.Id
        _Progress = item.Progress
        _ImageKey = item.ImageKey
    End Sub
    Sub New(ivId As String)
        _Id = ivId
    End Sub
    Sub New(ivId As String, ivProgress As String)
        _Id = ivId
        _Progress = ivProgress
    End Sub
    Sub New(ivId As String, ivProgress As String, ivImageKey As String)
        _Id = ivId
        _Progress = ivProgress
        _ImageKey = ivImageKey

    End Sub

#End Region

#Region "Mbr"
    ''' <summary>
    ''' The id can't change after construction, which keeps it usable as the key for IndexOf.
    ''' </summary>
    ReadOnly Property Id As String
        Get
            Return _Id
        End Get
    End Property
    Property Progress As String
        Get
            Return _Progress
        End Get
        Set(value As String)
            _Progress = value
        End Set
    End Property
    Property ImageKey As String
        Get
            Return _ImageKey
        End Get
        Set(value As String)
            _ImageKey = value
        End Set
    End Property

    ''' <summary>
    ''' Scans from the start and returns the first exact, case-sensitive id match, so ids a, b, b
    ''' searched for b give 1. A blank id, an empty or Nothing list, no match, or any exception such
    ''' as a Nothing element all return -1.
    ''' </summary>
    Public Shared Function IndexOf(ivId As String, ByRef iovList As List(Of obj_String_AsyncReport_Info)) As Integer
        Try
            If String.IsNullOrWhiteSpace(ivId) Then Exit Try
            If iovList Is Nothing OrElse iovList.Count = 0 Then Exit Try

            For i = 0 To iovList.Count - 1
                If iovList(i).Id = ivId Then Return i
            Next i
        Catch ex As Exception

        End Try
        Return -1
    End Function

#End Region

End Class
