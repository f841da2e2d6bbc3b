' Pairs an English text with its localized text and an optional tag. ToString returns the
' localized text, so that is what shows wherever the object is displayed. The shared IndexOf,
' IndexOfLocal and IndexOfTag search a ComboBox's items for an instance whose English text, local
' text or tag text matches, and return the first matching index. Items of other types are skipped.
' A missing ComboBox, an empty item list, an empty or whitespace search value or any exception all
' give -1.
Imports System.Windows.Forms

Public NotInheritable Class obj_LocalizeString
    Private _English As String
    Private _Local As String
    Private Property _Tag As Object

    ''' <summary>
    ''' Copies English and Local from the given item, but Tag is not copied and stays Nothing.
    ''' Passing Nothing throws.
    ''' </summary>
    Public Sub New(item As obj_LocalizeString)
        _English = item.English
        _Local = item.Local
    End Sub

    Public Sub New(ivEnglish As String, ivLocal As String)
        _English = ivEnglish
        _Local = ivLocal
    End Sub

    Public Sub New(ivEnglish As String, ivLocal As String, ivTag As Object)
        _English = ivEnglish
        _Local = ivLocal
        _Tag = ivTag
    End Sub

    ''' <summary>
    ''' A ComboBox shows this text for the item when no display member is set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _Local
    End Function

    Public ReadOnly Property English As String
        Get
            Return _English
        End Get
    End Property

    Public ReadOnly Property Local As String
        Get
            Return _Local
        End Get
    End Property

    Public ReadOnly Property Tag As Object
        Get
            Return _Tag
        End Get
    End Property

    Public Shared Function IndexOf(ivComboBox As ComboBox, ivEnglish As String) As Integer
        Try
            If ivComboBox Is Nothing Then GoTo NotFound
            If ivComboBox.Items.Count = 0 Then GoTo NotFound
            If String.IsNullOrWhiteSpace(ivEnglish) Then GoTo NotFound

            For I = 0 To ivComboBox.Items.Count - 1
                If TypeOf ivComboBox.Items(I) Is obj_LocalizeString Then
                    If DirectCast(ivComboBox.Items(I), obj_LocalizeString).English = ivEnglish Then
                        Return I
                    End If
                End If
            Next I
        Catch
        End Try
NotFound:
        Return -1
    End Function

    Public Shared Function IndexOfLocal(ivComboBox As ComboBox, ivLocal As String) As Integer
        Try
            If ivComboBox Is Nothing Then GoTo NotFound
            If ivComboBox.Items.Count = 0 Then GoTo NotFound
            If String.IsNullOrWhiteSpace(ivLocal) Then GoTo NotFound

            For I = 0 To ivComboBox.Items.Count - 1
                If TypeOf ivComboBox.Items(I) Is obj_LocalizeString Then
                    If DirectCast(ivComboBox.Items(I), obj_LocalizeString).Local = ivLocal Then
                        Return I
                    End If
                End If
            Next I
        Catch
        End Try
NotFound:
        Return -1
    End Function

    Public Shared Function IndexOfTag(ivComboBox As ComboBox, ivTag As String) As Integer
        Try
            If ivComboBox Is Nothing Then GoTo NotFound
            If ivComboBox.Items.Count = 0 Then GoTo NotFound
            If String.IsNullOrWhiteSpace(ivTag) Then GoTo NotFound

            For I = 0 To ivComboBox.Items.Count - 1
                If TypeOf ivComboBox.Items(I) Is obj_LocalizeString Then
                    Dim lloItem As obj_LocalizeString

                    lloItem = DirectCast(ivComboBox.Items(I), obj_LocalizeString)
                    ' Items with no tag are skipped. The tag is compared through its ToString
                    ' text, so an Integer tag of 5 matches "5".
                    If lloItem Is Nothing = False AndAlso lloItem.Tag Is Nothing = False Then
                        If lloItem.Tag.ToString = ivTag Then
                            Return I
                        End If
                    End If
                End If
            Next I
        Catch
        End Try
NotFound:
        Return -1
    End Function

End Class
