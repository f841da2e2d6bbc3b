''' <summary>
''' Plain string searching, not an HTML parser: matching is case-sensitive and takes no account
''' of comments or scripts.
''' </summary>
Public Class lib_HTML
    ''' <summary>
    ''' extracts all occurances of a given HTML element from a given HTML code
    ''' </summary>
    ''' <returns>extracted HTML elements in code order</returns>
    Public Shared Function GetElements(ByRef iovElementName As String, ByRef iovHTMLCode As String) As List(Of String)
        Try
            If (String.IsNullOrWhiteSpace(iovElementName)) Then
                Return Nothing
            End If

            If (String.IsNullOrWhiteSpace(iovHTMLCode)) Then
                Return Nothing
            End If

            Dim tvResult As New List(Of String)
            ' "<name" has no delimiter after it, so "<b" also matches "<br" and "<body". The
            ' closing tag must match exactly, including case.
            Dim tvSearchStart As String = "<" & iovElementName
            Dim tvSearchEnd As String = "</" & iovElementName & ">"
            Dim tvPtr As String = iovHTMLCode

            Do
                Dim tvIndexStart As Integer = tvPtr.IndexOf(tvSearchStart)
                If (tvIndexStart < 0) Then
                    Exit Do
                End If

                ' Only the start pattern is skipped, not the whole element, so a nested
                ' element of the same name is found again: "<div><div>x</div></div>" yields
                ' "<div><div>x</div>" and then "<div>x</div>".
                tvPtr = tvPtr.Substring(tvIndexStart + tvSearchStart.Length)

                Dim tvIndexEnd As Integer = tvPtr.IndexOf(tvSearchEnd)
                ' An element without a closing tag ends the search, but elements found before
                ' it are still returned. No match at all returns an empty list.
                If (tvIndexEnd < 0) Then
                    Exit Do
                End If

                Dim tvSourceCode As String = tvSearchStart & tvPtr.Substring(0, tvIndexEnd + tvSearchEnd.Length)
                tvResult.Add(tvSourceCode)
            Loop

            Return tvResult

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' extract property's value from a given HTML code tag
    ''' </summary>
    ''' <returns>extracted property's value or MissingString value, if no value was found for the specified property</returns>
    Public Shared Function GetPropertyValue(ByRef iovPropertyName As String, ByRef iovHTMLCode As String) As String
        Try
            If (String.IsNullOrWhiteSpace(iovPropertyName)) Then
                Return Nothing
            End If

            If (String.IsNullOrWhiteSpace(iovHTMLCode)) Then
                Return Nothing
            End If

            ' Finds the first "name=" anywhere, case-sensitive and with no space around "=",
            ' so "id=" also matches inside "data-id=".
            Dim tvSearchTag As String = iovPropertyName & "="
            Dim tvTagIndex As Integer = iovHTMLCode.IndexOf(tvSearchTag)
            If (tvTagIndex < 0) Then
                Return Nothing
            End If

            Dim tvSourceCode As String = iovHTMLCode.Substring(tvTagIndex + tvSearchTag.Length)

            'remove space in tag-name
            Dim tvSpaceIndex As Integer = tvSourceCode.IndexOfAny({" "c, ">"c})
            ' The value ends at the first space or ">", and all quotes left in that piece are
            ' removed, so in <a href="x" id=y> the value of href is x, and so is the value of
            ' id in <a id="x">.
            If (tvSpaceIndex >= 0) Then
                tvSourceCode = tvSourceCode.Substring(0, tvSpaceIndex)
            End If

            'remove value-quotation if any
            If (tvSourceCode.IndexOf("'") >= 0) Then tvSourceCode = tvSourceCode.Replace("'", "")
            If (tvSourceCode.IndexOf("""") >= 0) Then tvSourceCode = tvSourceCode.Replace("""", "")

            tvSourceCode = tvSourceCode.Trim()
            Return tvSourceCode

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' extract element's value from a given HTML code tag
    ''' </summary>
    ''' <returns>extracted element's value or MissingString value, if no value was found for the specified property</returns>
    Public Shared Function GetElementValue(ByRef iovHTMLCode As String) As String
        Try
            If (String.IsNullOrWhiteSpace(iovHTMLCode)) Then
                Return Nothing
            End If

            ' Returns the trimmed text between the first tag's ">" and the next "<": "<b> hi
            ' </b>" gives "hi", while "<p><b>x</b></p>" gives "". With no later "<", the rest
            ' of the string is returned.
            Dim tvIndexStart As Integer = iovHTMLCode.IndexOf("<")
            If (tvIndexStart < 0) Then
                Return Nothing
            End If

            Dim tvSourceCode As String = iovHTMLCode.Substring(tvIndexStart)
            Dim tvIndexValue As Integer = tvSourceCode.IndexOf(">")
            If (tvIndexValue < 0) Then
                Return Nothing
            End If

            tvSourceCode = tvSourceCode.Substring(tvIndexValue + 1)
            Dim tvIndexEnd As Integer = tvSourceCode.IndexOf("<")
            If (tvIndexEnd >= 0) Then
                tvSourceCode = tvSourceCode.Substring(0, tvIndexEnd)
            End If

            tvSourceCode = tvSourceCode.Trim()
            Return tvSourceCode

        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' replace html-numbers in a given string with their symbols
    ''' </summary>
    ''' <param name="ivText">text to be searched for html-numbers (e.g. &#001; = CHR$(1)... &#255; = CHR$(255))</param>
    ''' <returns>given text with replaced html-numbers</returns>
    Public Shared Function HTMLNumberToSymbol(ivText As String) As String
        Try
            Dim tvChar As String

            ' Blank or whitespace-only input returns Nothing, not the input.
            If (String.IsNullOrWhiteSpace(ivText)) Then
                Return Nothing
            End If

            ' Codes 0-31 match only in zero-padded three-digit form: "9" is padded to "009",
            ' so "&#009;" is replaced but "&#9;" is not.
            For i As Integer = 0 To 31
                tvChar = i.ToString
                If tvChar.Length = 1 Then tvChar = "00" & tvChar
                If tvChar.Length = 2 Then tvChar = "0" & tvChar
                tvChar = "&#" & tvChar & ";"
                If (ivText.IndexOf(tvChar) >= 0) Then
                    ivText = ivText.Replace(tvChar, Chr(i))
                End If
            Next
            ' Codes 32-255 match only without leading zeros: "&#65;" becomes "A", "&#065;"
            ' stays. Hex forms and codes above 255 are never replaced. "&#38;" goes last, so
            ' "&#38;#65;" gives "&#65;" and not "A".
            For i As Integer = 32 To 255
                If i = 38 Then Continue For
                tvChar = "&#" & i.ToString & ";"
                If (ivText.IndexOf(tvChar) >= 0) Then
                    ivText = ivText.Replace(tvChar, ChrW(i).ToString)
                End If
            Next
            ivText = ivText.Replace("&#38;", "&")


            Return ivText
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

End Class
