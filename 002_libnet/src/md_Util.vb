''' <summary>
''' Holds shared constants, the letters and digits as one string and a fixed UTC minimum date, plus
''' Shuffle. Shuffle copies the input into a new list and swaps each position n with a random
''' position from n to the end, leaving the input untouched.
''' </summary>
Public Module md_Util
    Public Const AlphaNumericChars As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
    Public ReadOnly Date_MinValue As Date = New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    Public Function Shuffle(Of T)(list As IEnumerable(Of T)) As List(Of T)
        Dim r As New Random()
        Dim shuffledList As List(Of T) = list.ToList()

        For n As Integer = 0 To shuffledList.Count - 1
            Dim k As Integer = r.Next(n, shuffledList.Count)

            ' Não faz a troca se k é igual a n
            If n <> k Then
                Dim temp As T = shuffledList(n)
                shuffledList(n) = shuffledList(k)
                shuffledList(k) = temp
            End If
        Next

        Return shuffledList
    End Function

End Module
