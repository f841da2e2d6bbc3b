' Converts between line-separated or comma-separated text, string arrays, StringCollection, and
' generic lists of strings, Guids, integers and booleans, plus conversions between single
' characters and codes and between text and hex. Every member is Shared and independent: they
' share no state and need no call order. They rely on lib_Utils.LineChars for trimming and on the
' lib_Parse TryParse helpers for parsing elements. Each method wraps its body in a Try whose Catch
' swallows any exception and returns Nothing (-1 in ToASCII), so for most methods a failure looks
' the same as a Nothing or blank input. Several overloads write trimmed values back into the list,
' array or collection they are given.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

Public NotInheritable Class lib_Convert

#Region "ToGuidList"
    ''' <summary>
    ''' Splits the text into lines and keeps each line that lib_Parse.GuidTryParse accepts. Lines
    ''' that fail, including blank ones, are dropped silently, so the list can be shorter than the
    ''' line count or empty but not Nothing. Nothing comes back only for blank input or when
    ''' something throws.
    ''' </summary>
    Public Shared Function ToGuidList(ByVal input As String) As List(Of Guid)
        Try
            input = input?.Trim(lib_Utils.LineChars)
            If String.IsNullOrWhiteSpace(input) Then Return Nothing
            Dim items As String()
            ' The first separator found decides the split. Environment.NewLine is tested before
            ' bare LF and CR, and only that one kind is split on, so text that mixes line-ending
            ' styles keeps the other style's characters inside its items.
            If input.IndexOf(Environment.NewLine) >= 0 Then
                items = input.Split(Environment.NewLine)
            ElseIf input.IndexOf(vbLf) >= 0 Then
                items = input.Split(vbLf)
            ElseIf input.IndexOf(vbCr) >= 0 Then
                items = input.Split(vbCr)
            Else
                ' A single-line input becomes a one-element array, so the loop below handles it
                ' the same way as split text.
                ReDim items(0)
                items(0) = input
            End If
            Dim out As New List(Of Guid)
            If items IsNot Nothing AndAlso items.Length > 0 Then
                For i As Integer = 0 To items.Length - 1
                    Dim Result As Guid = Nothing
                    ' Items are passed untrimmed, and a Guid is added only when parsing succeeds.
                    If lib_Parse.GuidTryParse(items(i), Result) Then out.Add(Result)
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same drop-on-failure rule without any splitting. An empty collection gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function ToGuidList(input As StringCollection) As List(Of Guid)
        Try
            If input Is Nothing Then Return Nothing
            Dim out As New List(Of Guid)
            For i As Integer = 0 To input.Count - 1
                Dim Result As Guid
                If lib_Parse.GuidTryParse(input(i), Result) Then out.Add(Result)
            Next
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region

#Region "ToStringList"
    ''' <summary>
    ''' Splits the same way as ToGuidList, but keeps every item after trimming, including empty
    ''' strings from blank lines inside the text. For example, "a" LF LF "b" with no CR gives "a",
    ''' "", "b".
    ''' </summary>
    Public Shared Function ToStringList(ByVal input As String) As List(Of String)
        Try
            input = input?.Trim(lib_Utils.LineChars)
            If String.IsNullOrWhiteSpace(input) Then Return Nothing
            Dim items As String()
            If input.IndexOf(Environment.NewLine) >= 0 Then
                items = input.Split(Environment.NewLine)
            ElseIf input.IndexOf(vbLf) >= 0 Then
                items = input.Split(vbLf)
            ElseIf input.IndexOf(vbCr) >= 0 Then
                items = input.Split(vbCr)
            Else
                ReDim items(0)
                items(0) = input
            End If
            Dim out As New List(Of String)
            If items IsNot Nothing AndAlso items.Length > 0 Then
                For i As Integer = 0 To items.Length - 1
                    items(i) = items(i).Trim(lib_Utils.LineChars)
                    out.Add(items(i))
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the property names in array order. A Nothing element throws, so the whole result
    ''' becomes Nothing.
    ''' </summary>
    Public Shared Function ToStringList(ByVal input As Reflection.PropertyInfo()) As List(Of String)
        Try
            If input Is Nothing Then Return Nothing
            Dim out As New List(Of String)
            For i As Integer = 0 To input.Length - 1
                out.Add(input(i).Name)
            Next
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' An entry that BooleanTryParse rejects is dropped, so output index i need not match input
    ''' index i.
    ''' </summary>
    Public Shared Function ToBooleanList(input As StringCollection) As List(Of Boolean)
        Try
            If input Is Nothing Then Return Nothing
            Dim out As New List(Of Boolean)
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    Dim Result As Boolean
                    If lib_Parse.BooleanTryParse(input(i), Result) Then
                        out.Add(Result)
                    End If
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Entries that IntegerTryParse rejects are dropped, as in ToBooleanList.
    ''' </summary>
    Public Shared Function ToIntegerList(input As StringCollection) As List(Of Integer)
        Try
            If input Is Nothing Then Return Nothing
            Dim out As New List(Of Integer)
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    Dim Result As Integer
                    If lib_Parse.IntegerTryParse(input(i), Result) Then
                        out.Add(Result)
                    End If
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Integer counterpart of the text split in ToGuidList, with the same separator order and
    ''' drop-on-failure rule.
    ''' </summary>
    Public Shared Function ToIntegerList(ByVal input As String) As List(Of Integer)
        Try
            input = input?.Trim(lib_Utils.LineChars)
            If String.IsNullOrWhiteSpace(input) Then Return Nothing
            Dim items As String()
            If input.IndexOf(Environment.NewLine) >= 0 Then
                items = input.Split(Environment.NewLine)
            ElseIf input.IndexOf(vbLf) >= 0 Then
                items = input.Split(vbLf)
            ElseIf input.IndexOf(vbCr) >= 0 Then
                items = input.Split(vbCr)
            Else
                ReDim items(0)
                items(0) = input
            End If
            Dim out As New List(Of Integer)
            If items IsNot Nothing AndAlso items.Length > 0 Then
                For i As Integer = 0 To items.Length - 1
                    Dim Result As Integer
                    If lib_Parse.IntegerTryParse(items(i), Result) Then out.Add(Result)
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes each trimmed value back into the caller's collection before adding it. Empty strings
    ''' are kept, and a Nothing entry throws, which turns the whole result into Nothing.
    ''' </summary>
    Public Shared Function ToStringList(input As StringCollection) As List(Of String)
        Try
            If input Is Nothing Then Return Nothing
            Dim out As New List(Of String)
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    input(i) = input(i).Trim(lib_Utils.LineChars)
                    out.Add(input(i))
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Shared Function ToStringList(input As String()) As List(Of String)
        Try
            ' Unlike the StringCollection overload, an empty array returns Nothing rather than an
            ' empty list.
            If input Is Nothing OrElse input.Length = 0 Then Return Nothing
            Dim out As New List(Of String)
            If input.Length > 0 Then
                For i As Integer = 0 To input.Length - 1
                    ' The trimmed value replaces the element in the caller's array.
                    input(i) = input(i).Trim(lib_Utils.LineChars)
                    out.Add(input(i))
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region

#Region "ToStringCollection"
    ''' <summary>
    ''' Trims each entry in place in the caller's list and keeps entries that become empty.
    ''' </summary>
    Public Shared Function ToStringCollection(input As List(Of String)) As StringCollection
        Try
            If input Is Nothing Then Return Nothing
            Dim out As New StringCollection
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    input(i) = input(i).Trim(lib_Utils.LineChars)
                    out.Add(input(i))
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Public Shared Function ToStringCollection(input As List(Of Integer)) As StringCollection
        Try
            If input Is Nothing Then Return Nothing
            Dim out As New StringCollection
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    ' Each number goes through Integer.ToString, one entry per element in list
                    ' order.
                    out.Add(input(i).ToString)
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Public Shared Function ToStringCollection(input As List(Of Boolean)) As StringCollection
        Try
            If input Is Nothing Then Return Nothing
            Dim out As New StringCollection
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    ' Boolean.ToString yields "True" or "False".
                    out.Add(input(i).ToString)
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Shared Function ToStringCollection(input As String()) As StringCollection
        Try
            If input Is Nothing Then Return Nothing
            Dim out As New StringCollection
            If input.Length > 0 Then
                For i As Integer = 0 To input.Length - 1
                    ' The caller's array is modified with trimmed values, and empty entries are
                    ' kept.
                    input(i) = input(i).Trim(lib_Utils.LineChars)
                    out.Add(input(i))
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects the XML that XmlSerializer writes for a StringCollection. Malformed XML, a different
    ''' root element or a Nothing input all end in the Catch and return Nothing.
    ''' </summary>
    Public Shared Function ToStringCollection(input As String) As StringCollection
        Try
            Dim serializer As XmlSerializer = New XmlSerializer(GetType(StringCollection))
            Using ms As Stream = New MemoryStream(Encoding.Unicode.GetBytes(input))
                Return CType(serializer.Deserialize(ms), StringCollection)
            End Using
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Public Shared Function ToStringCollection(input As List(Of Guid)) As StringCollection
        Try
            If input Is Nothing Then Return Nothing
            Dim out As New StringCollection
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    ' Guid.ToString uses the default hyphenated format of 32 hex digits in five
                    ' groups, giving 36 characters.
                    out.Add(input(i).ToString)
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region

#Region "ToStringArray"
    ''' <summary>
    ''' The output array always has the input's length, and an empty collection gives a zero-length
    ''' array, since out(-1) declares no elements. An entry that trims to empty leaves Nothing, not
    ''' "", at its index. Trimmed values are written back into the collection.
    ''' </summary>
    Public Shared Function ToStringArray(input As StringCollection) As String()
        Try
            If input Is Nothing Then Return Nothing
            Dim out(input.Count - 1) As String
            For i As Integer = 0 To input.Count - 1
                input(i) = input(i).Trim(lib_Utils.LineChars)
                If input(i).Length > 0 Then out(i) = input(i)
            Next
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Shared Function ToStringArray(input As List(Of String)) As String()
        Try
            ' Unlike the StringCollection overload, an empty list returns Nothing instead of a
            ' zero-length array.
            If input Is Nothing OrElse input.Count = 0 Then Return Nothing
            Dim out(input.Count - 1) As String
            For i As Integer = 0 To input.Count - 1
                input(i) = input(i).Trim(lib_Utils.LineChars)
                If input(i).Length > 0 Then out(i) = input(i)
            Next
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

#End Region

#Region "ToText"
    ''' <summary>
    ''' Skips entries that trim to empty and ends every kept entry, including the last, with
    ''' Environment.NewLine. For example, {"a", "", "b"} gives "a" NL "b" NL, and an empty list
    ''' gives "". Trimmed values are written back into the list.
    ''' </summary>
    Public Shared Function ToText(input As List(Of String)) As String
        Try
            If input Is Nothing Then Return Nothing
            Dim out As String = ""
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    input(i) = input(i).Trim(lib_Utils.LineChars)
                    If input(i).Length > 0 Then out &= input(i) & Environment.NewLine
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Public Shared Function ToText(input As List(Of Guid)) As String
        Try
            If input Is Nothing Then Return Nothing
            Dim out As String = ""
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    ' Each Guid is written on its own line in the default hyphenated format, with
                    ' a trailing newline after the last one.
                    out &= input(i).ToString & Environment.NewLine
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Public Shared Function ToText(input As List(Of Integer)) As String
        Try
            If input Is Nothing Then Return Nothing
            Dim out As String = ""
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    out &= input(i).ToString & Environment.NewLine
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the List(Of String) overload, empty entries are not skipped: {"a", ""} gives "a" NL
    ''' NL. A Nothing element throws, so the result is Nothing. The array itself is left unchanged.
    ''' </summary>
    Public Shared Function ToText(input As String()) As String
        Try
            If input Is Nothing Then Return Nothing
            Dim out As String = ""
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    out &= input(i).Trim(lib_Utils.LineChars) & Environment.NewLine
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Behaves like the array overload: empty entries become blank lines and the collection is not
    ''' modified.
    ''' </summary>
    Public Shared Function ToText(input As StringCollection) As String
        Try
            If input Is Nothing Then Return Nothing
            Dim out As String = ""
            If input.Count > 0 Then
                For i As Integer = 0 To input.Count - 1
                    out &= input(i).Trim(lib_Utils.LineChars) & Environment.NewLine
                Next
            End If
            Return out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

#End Region

#Region "ToASCII"
    ''' <summary>
    ''' Returns -1 for input that is blank or not exactly one character long after trimming. A lone
    ''' space counts as blank, so 32 is never returned. Asc gives the code in the system's ANSI code
    ''' page, so results above 127 depend on the machine.
    ''' </summary>
    Public Shared Function ToASCII(input As String) As Integer
        Try
            input = input?.Trim(lib_Utils.LineChars)
            If String.IsNullOrWhiteSpace(input) Then Return -1
            If input.Length <> 1 Then Return -1
            Return Asc(input)
        Catch ex As Exception
        End Try
        Return -1
    End Function
#End Region

#Region "ToChar"
    ''' <summary>
    ''' ChrW accepts -32768 to 65535, and negative values map onto the upper half, so -1 gives
    ''' U+FFFF. Outside that range it throws and Nothing is returned, which as a Char is code 0, the
    ''' same result as ToChar(0).
    ''' </summary>
    Public Shared Function ToChar(ByVal int As Integer) As Char
        Try
            Return ChrW(int)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region

#Region "EnumToList"
    ''' <summary>
    ''' Splits on commas and trims each item, keeping empty ones: "a,,b" gives "a", "", "b". Text
    ''' without a comma becomes a one-item list, and blank input returns Nothing.
    ''' </summary>
    Public Shared Function EnumToList(ByVal input As String) As List(Of String)
        Try
            input = input?.Trim(lib_Utils.LineChars)
            If String.IsNullOrWhiteSpace(input) Then Return Nothing
            Dim Out As New List(Of String)
            If input.IndexOf(",") >= 0 Then
                Dim Items = input.Split(",")
                For i1 As Integer = 0 To Items.Length - 1
                    Items(i1) = Items(i1).Trim(lib_Utils.LineChars)
                    Out.Add(Items(i1))
                Next
            Else
                Out.Add(input)
            End If
            Return Out
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region

#Region "Bin2Hex"
    ''' <summary>
    ''' Trims the input, then encodes each character as two uppercase hex digits, so the output is
    ''' twice the trimmed length: "AB" gives "4142".
    ''' </summary>
    Public Shared Function Bin2Hex(input As String) As String
        Try
            input = input?.Trim(lib_Utils.LineChars)
            If String.IsNullOrWhiteSpace(input) Then Return Nothing
            ' Starting from Nothing works because VB string concatenation treats Nothing as an
            ' empty string.
            Dim genstring As String = Nothing
            For i As Integer = 0 To input.Length - 1
                ' Convert.ToByte throws for character codes above 255, which turns the whole
                ' result into Nothing. Two digits a byte, as hex2bin reads them: code 10 gives
                ' "0A" and "A" (65) gives "41".
                Dim R As String = Conversion.Hex(Convert.ToByte(Char.Parse(input.Chars(i)))).PadLeft(2, "0"c)
                genstring += R
            Next
            Return genstring
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region

#Region "hex2bin"
    ''' <summary>
    ''' Reads the trimmed text two hex digits at a time, and HexNumber also accepts lowercase
    ''' digits, so "4142" or "4a" decode normally. With an odd length the final Substring throws, so
    ''' "414" returns Nothing, as does any pair that is not hex.
    ''' </summary>
    Public Shared Function hex2bin(ByVal input As String) As String
        Try
            input = input?.Trim(lib_Utils.LineChars)
            If String.IsNullOrWhiteSpace(input) Then Return Nothing
            Dim genString As String = Nothing
            For i As Integer = 0 To input.Length - 1 Step 2
                ' ChrW maps values 128 to 255 directly to Unicode, as Bin2Hex wrote them.
                Dim r As Char = ChrW(Int32.Parse(input.Substring(i, 2), Globalization.NumberStyles.HexNumber))
                genString += r
            Next
            Return genString
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region

End Class
