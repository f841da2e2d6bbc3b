''' <summary>
''' Returns the index of the first pair whose English or localized text equals the search text,
''' ignoring case. Gives -1 when none does or an exception occurs; Exit Try leaves the loop with r
''' already set.
''' </summary>
Public NotInheritable Class lib_UI

    Public Shared Function IndexOfLocalizeString(ivValues As Global.Rhino.UI.LocalizeStringPair(), ivTextToSearch As String) As Integer
        Dim r As Integer = -1
        Try
            For i As Integer = 0 To ivValues.Length - 1
                If ivValues(i).English.ToUpper = ivTextToSearch.ToUpper Then r = i : Exit Try
                If ivValues(i).Local.ToUpper = ivTextToSearch.ToUpper Then r = i : Exit Try
            Next
        Catch ex As Exception
        End Try

        Return r
    End Function

End Class
