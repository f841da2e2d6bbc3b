''' <summary>
''' Returns the inner text of the next element with a given name in an XML string and moves the
''' caller's index past its end tag, so repeated calls with one index variable walk through
''' successive elements. Tags are matched case-insensitively and only in the bare form without
''' attributes. Nested elements of the same name are balanced by a depth counter.
''' </summary>
Public Class lib_XML
    Public Shared Function GetElement(ByRef iovStartSearchIndex As Integer, ByVal ivElement As String, ivXML As String) As String
        Try
            If (String.IsNullOrWhiteSpace(ivElement)) Then
                Return Nothing
            End If

            If (String.IsNullOrWhiteSpace(ivXML)) Then
                Return Nothing
            End If

            ' A negative index is treated as 0. The caller's index changes only when an element is
            ' returned.
            Dim tvStartIndex As Integer = iovStartSearchIndex
            If (tvStartIndex < 0) Then tvStartIndex = 0

            'replace "<", ">" from element
            Dim tvElementName As String = ivElement
            ' Strips the brackets so that "<a>" and "a" name the same element.
            If (tvElementName.StartsWith("<")) Then
                tvElementName = tvElementName.Substring(1, tvElementName.Length - 1)
            End If
            If (tvElementName.EndsWith(">")) Then
                tvElementName = tvElementName.Substring(0, tvElementName.Length - 1)
            End If

            Dim tvDepthCounter As Integer = 0
            Dim tvStartTag As String = "<" & tvElementName & ">"
            Dim tvRemainingXml As String = Nothing
            Dim tvCapsuledXmlStart As Integer

            'search for start of embedded xml
            For i As Integer = tvStartIndex To ivXML.Length - tvStartTag.Length
                If (ivXML.Substring(i, tvStartTag.Length).ToLower() = tvStartTag.ToLower()) Then
                    tvDepthCounter += 1
                    tvCapsuledXmlStart = i + tvStartTag.Length
                    tvRemainingXml = ivXML.Substring(i + tvStartTag.Length)
                    Exit For
                End If
            Next
            If (tvRemainingXml Is Nothing) Then
                Return Nothing
            End If

            Dim tvEndTag As String = "</" & tvElementName & ">"

            'search for end of embedded xml
            For i As Integer = 0 To tvRemainingXml.Length - tvEndTag.Length
                ' Depth rises on each nested start tag and falls on each end tag until it is back
                ' at 1.
                If (tvRemainingXml.Substring(i, tvStartTag.Length).ToLower() = tvStartTag.ToLower()) Then
                    tvDepthCounter += 1
                ElseIf (tvRemainingXml.Substring(i, tvEndTag.Length).ToLower() = tvEndTag.ToLower()) Then
                    If (tvDepthCounter = 1) Then
                        ' For "<a><a>x</a></a>", the content starts at 3 and the closing tag is
                        ' found at i=8, so the index becomes 3+8+4=15 and "<a>x</a>" is returned.
                        iovStartSearchIndex = tvCapsuledXmlStart + i + tvEndTag.Length
                        Return tvRemainingXml.Substring(0, i)
                    Else
                        tvDepthCounter -= 1
                    End If
                End If
            Next

        Catch ex As Exception

        End Try
        ' Reached when no balancing end tag exists or an exception occurs.
        Return Nothing
    End Function

End Class
