' Provides shared helpers for text and enums: character sets built on first use, character
' replacement and removal, quote-aware and delimiter-aware splitting, number and date formatting,
' and flag-enum queries. Most public functions wrap their work in Try blocks that swallow
' exceptions and return Nothing, False or an empty string instead of throwing, so callers must
' check the result. EnumFlags does throw, when the type is not a Flags enum.
' EnumToUserFriendlyReadable relies on the private IsUpperWord, and EnumHasAnyFlag relies on the
' private HasFlag. Both work on the comma-separated names that Enum.ToString produces.
Imports System.Text

Public NotInheritable Class lib_Utils
    Private Shared _SystemChars() As Char = Nothing
    Private Shared _LineChars() As Char = Nothing

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds the array on first access from the 32 characters with codes 0 through 31, the
    ''' control-character range. Every later call returns the same array instance, so a caller that
    ''' writes into it changes what later callers see.
    ''' </summary>
    Public Shared ReadOnly Property SystemChars() As Char()
        Get
            If _SystemChars Is Nothing Then
                ReDim _SystemChars(0 To 31)
                For I As Integer = 0 To 31
                    _SystemChars(I) = ChrW(I)
                Next I
            End If
            Return _SystemChars
        End Get
    End Property

    ''' <summary>
    ''' Builds on first access a six-element array with character codes 0, 8, 10, 11, 12 and 13,
    ''' which include line feed (10) and carriage return (13). As with SystemChars, one shared
    ''' instance is returned each time.
    ''' </summary>
    Public Shared ReadOnly Property LineChars() As Char()
        Get
            If _LineChars Is Nothing Then
                ReDim _LineChars(0 To 5)
                _LineChars(0) = Chr(0)
                _LineChars(1) = Chr(8)
                _LineChars(2) = Chr(10)
                _LineChars(3) = Chr(11)
                _LineChars(4) = Chr(12)
                _LineChars(5) = Chr(13)
            End If
            Return _LineChars
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when every character is an uppercase letter, so digits or underscores make
    ''' it False. An empty word has no characters to test and gives True. An exception, such as from
    ''' a null word, is swallowed and also ends in True.
    ''' </summary>
    Private Shared Function IsUpperWord(ivWord As String) As Boolean
        Try
            Dim vChars As Char()
            vChars = ivWord.ToCharArray
            For I = 0 To vChars.Length - 1
                If Char.IsUpper(vChars(I)) = False Then Return False
            Next I
        Catch ex As Exception

        End Try
        Return True
    End Function

    Public Shared Function ReplaceChars(ivText As String, ivCharsToBeReplaced As String, ivCharsToReplace As String) As String
        Try
            Dim sResult As String
            sResult = ivText
            If String.IsNullOrWhiteSpace(ivText) = False AndAlso String.IsNullOrWhiteSpace(ivCharsToBeReplaced) = False Then
                For I = 0 To ivCharsToBeReplaced.Length - 1
                    If sResult.IndexOf(ivCharsToBeReplaced.Substring(I, 1)) >= 0 Then
                        ' When the replacement string is shorter than the search set, that
                        ' character is left as is, and an attached debugger stops here.
                        If ivCharsToReplace.Length > I Then
                            sResult = sResult.Replace(ivCharsToBeReplaced.Substring(I, 1), ivCharsToReplace.Substring(I, 1))
                        Else
                            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
                        End If
                    End If
                Next I
            End If
            Return sResult
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function RemoveChars(ivText As String, ivCharsToRemove As String) As String
        Try
            Dim sResult As String
            sResult = ivText
            Do While String.IsNullOrWhiteSpace(ivText) = False AndAlso String.IsNullOrWhiteSpace(ivCharsToRemove) = False
                Dim iOldLength As Integer

                ' After any removal, Continue Do restarts the scan from the first listed
                ' character, and Exit Do is reached only after a full pass removes nothing.
                ' Example: "a-b_c" with "-_" loses "-" in the first pass and "_" in the second,
                ' and the third pass exits with "abc".
                For I As Integer = 0 To ivCharsToRemove.Length - 1
                    If sResult.IndexOf(ivCharsToRemove.Substring(I, 1)) >= 0 Then
                        iOldLength = sResult.Length
                        sResult = sResult.Replace(ivCharsToRemove.Substring(I, 1), "")
                        If iOldLength <> sResult.Length Then
                            Continue Do
                        End If
                    End If
                Next I
                Exit Do
            Loop
            Return sResult
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Splits on ivSeparator but keeps a separator that sits inside double quotes. Example with
    ''' ",": a,"b,c",d gives a, b,c and d, with the quotes dropped. A text ending with the separator
    ''' gets a final empty element, and a text with no separator returns a one-element list. An
    ''' exception, such as from null text, returns Nothing.
    ''' </summary>
    Public Shared Function Split(ivText As String, ivSeparator As String) As List(Of String)
        Try
            Dim vResultado As New List(Of String)
            Dim sTextoTrabalho As String

            sTextoTrabalho = ivText
            Do While True
                Dim iIndex As Integer
                Dim iIndexAspas As Integer
                Dim sValor As String

                iIndex = sTextoTrabalho.IndexOf(ivSeparator)
                If iIndex < 0 Then Exit Do
                iIndexAspas = sTextoTrabalho.IndexOf("""")
                sValor = Nothing
                ' The separator comes before any quote, so the field ends at it. Substring(iIndex
                ' + 1) skips only one character, so the separator is treated as one character
                ' long.
                If iIndexAspas < 0 OrElse iIndex < iIndexAspas Then
                    sValor = sTextoTrabalho.Substring(0, iIndex)
                    sTextoTrabalho = sTextoTrabalho.Substring(iIndex + 1)
                Else
                    ' Quoted field: the first character is dropped as the opening quote, and the
                    ' text up to the closing quote becomes the value. Anything between the closing
                    ' quote and the next separator is appended to that value.
                    sTextoTrabalho = sTextoTrabalho.Substring(1)
                    iIndexAspas = sTextoTrabalho.IndexOf("""")
                    If iIndexAspas >= 0 Then
                        sValor = sTextoTrabalho.Substring(0, iIndexAspas)
                        sTextoTrabalho = sTextoTrabalho.Substring(iIndexAspas + 1)
                        iIndex = sTextoTrabalho.IndexOf(ivSeparator)
                        If iIndex >= 0 Then
                            sValor &= sTextoTrabalho.Substring(0, iIndex)
                            sTextoTrabalho = sTextoTrabalho.Substring(iIndex + 1)
                        Else
                            If Debugger.IsAttached Then Debugger.Break()
                        End If
                    Else
                        If Debugger.IsAttached Then Debugger.Break()
                    End If
                End If
                vResultado.Add(sValor)
                If sTextoTrabalho.Length <= 0 Then Exit Do
            Loop
            ' Whatever remains after the last separator becomes the final field.
            If sTextoTrabalho.Length > 0 Then
                vResultado.Add(sTextoTrabalho)
            ElseIf ivText.EndsWith(ivSeparator) Then
                vResultado.Add("")
            End If

            Return vResultado
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Splits on ivSplitter but keeps segments wrapped in optDelimitador intact. Each wrapped
    ''' segment is first swapped for a numbered placeholder {n}, then the text is split, then the
    ''' segments are put back with their delimiters. Example: a;'b;c';d with ";" and "'" becomes
    ''' a;{0};d, splits into three parts and returns a, 'b;c' and d.
    ''' </summary>
    Public Shared Function Split_v2(ivText As String, ivSplitter As String, Optional optDelimitador As String = Nothing) As String()
        Try
            Dim vResultado() As String
            Dim vTextos As New List(Of String)
            Dim sTextoTrabalho As String

            vResultado = Nothing
            sTextoTrabalho = ivText
            'baseada em delimitador
            Do While String.IsNullOrWhiteSpace(optDelimitador) = False
                Dim iDelimitador, iFechamente As Integer
                Dim sText As String
                Dim sValue As String

                iDelimitador = sTextoTrabalho.IndexOf(optDelimitador)
                If iDelimitador < 0 Then Exit Do
                ' Substring(iDelimitador + 1) steps over one character, so the delimiter is
                ' handled as a single character.
                sText = sTextoTrabalho.Substring(iDelimitador + 1)
                iFechamente = sText.IndexOf(optDelimitador)
                If iFechamente < 0 Then Exit Do
                sValue = sText.Substring(0, iFechamente)
                vTextos.Add(sValue)
                ' Replace swaps every identical wrapped segment at once, so repeats of the same
                ' quoted text share one placeholder. The loop ends when no opening or no closing
                ' delimiter remains.
                sTextoTrabalho = sTextoTrabalho.Replace(optDelimitador & sValue & optDelimitador, "{" & (vTextos.Count - 1).ToString & "}")
            Loop
            vResultado = sTextoTrabalho.Split(ivSplitter, StringSplitOptions.None)
            If vResultado Is Nothing = False Then
                If vTextos.Count > 0 Then
                    For I As Integer = 0 To vResultado.Length - 1
                        For J As Integer = 0 To vTextos.Count - 1
                            vResultado(I) = vResultado(I).Replace("{" & J.ToString & "}", optDelimitador & vTextos(J) & optDelimitador)
                        Next J
                    Next I
                End If
            End If

            Return vResultado
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns only the uppercase letters, in order: "HelloWorld" gives "HW". Empty or whitespace
    ''' input returns Nothing.
    ''' </summary>
    Public Shared Function StringUpperChars(ivText As String) As String
        Try
            If String.IsNullOrWhiteSpace(ivText) = False Then
                Dim oSb As New Text.StringBuilder
                For Each xChar As Char In ivText
                    If Char.IsUpper(xChar) Then
                        oSb.Append(xChar)
                    End If
                Next

                Return oSb.ToString
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the text from an integer part and a decimal part. The decimals are cut to resolution
    ''' digits, not rounded, and with trailing_zeros they are padded with zeros. Examples: 1.999
    ''' with resolution 2 gives 1.99, and 1.5 with resolution 3 gives 1.500. 1234.5678 with
    ''' resolution 2 and thousands_separator gives 1,234.56 under a culture whose group separator is
    ''' a comma. Nothing is returned when lib_Math.DoubleIsValid rejects the value or an exception
    ''' occurs.
    ''' </summary>
    Public Shared Function FormatNumber(ByVal value As Double, ByVal resolution As Integer, Optional ByVal thousands_separator As Boolean = False, Optional ByVal trailing_zeros As Boolean = True) As String
        Try
            Dim sIntegerPart As String
            Dim sDecimalPart As String

            If lib_Math.DoubleIsValid(value) Then
                Dim sResult As String
                Dim sAux As String

                ' Corrigido um error que ocorria quando value for muito pequeno, da ordem de 0.0000000000001
                ' neste caso value.ToString fica em notação cientifica 1E-13, e não é possível extrair a parte inteira
                ' e então ocorre uma exceção no totalsegments.add
                ' In the method below, when value is different that 1 and very small like 1E-10
                ' the value.ToString() is using scientific notation, and then the totalsegments.add
                ' cause an exception
                sAux = value.ToString()
                ' A value whose default text has a negative exponent is formatted as zero, and
                ' one with a positive exponent is written out in whole digits.
                If sAux.IndexOf("E+") >= 0 Then
                    sAux = value.ToString("F0", Globalization.CultureInfo.InvariantCulture)
                ElseIf sAux.IndexOf("E-") >= 0 Then
                    sAux = "0"
                End If

                If lib_Math.IsInteger(sAux) Then
                    sIntegerPart = sAux
                    sDecimalPart = ""
                Else
                    ' For a value between -1 and 0, the truncated text may lack the minus sign,
                    ' and the next line restores it so the prefix length matches value.ToString.
                    ' Example: -0.5 gives "-0" here and "5" as the decimal part.
                    sIntegerPart = System.Math.Truncate(value).ToString
                    If value < 0 AndAlso sIntegerPart.StartsWith("-") = False Then sIntegerPart = "-" + sIntegerPart
                    ' The decimal part is everything after the integer prefix and one separator
                    ' character of the default ToString text.
                    sDecimalPart = value.ToString.Substring(sIntegerPart.Length + 1)
                End If

                If thousands_separator Then
                    If sIntegerPart.Length > 3 Then
                        ' Long.Parse and the "#,#" format regroup the digits with the current
                        ' culture's group separator. Integer parts of three characters or fewer
                        ' are left alone.
                        sIntegerPart = Long.Parse(sIntegerPart).ToString("#,#")
                    End If
                End If

                If resolution = 0 Then
                    sDecimalPart = ""
                Else
                    Do While sDecimalPart.Length > resolution
                        sDecimalPart = sDecimalPart.Substring(0, sDecimalPart.Length - 1)
                    Loop
                    If trailing_zeros Then
                        Do While sDecimalPart.Length < resolution
                            sDecimalPart &= "0"
                        Loop
                    End If
                End If
                sResult = sIntegerPart
                ' The invariant decimal separator "." is used in the output whatever the current
                ' culture is.
                If sDecimalPart.Length > 0 Then sResult &= Globalization.CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator & sDecimalPart
                If sResult.StartsWith(".") Then
                    sResult = "0" & sResult
                End If
                Return sResult
            Else
                Return Nothing
            End If
        Catch ex As Exception
            If Debugger.IsAttached Then Debugger.Break()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Dates at or below Date.MinValue give a fixed UTC text. Other dates use the round-trip "o"
    ''' format, whose suffix follows the date's Kind: "Z" for Utc, an offset for Local and none for
    ''' Unspecified.
    ''' </summary>
    Public Shared Function FormatDate(value As Date) As String
        Try
            If value <= Date.MinValue Then
                Return "0001-01-01T00:00:00.0000000Z"
            Else
                Return value.ToString("o", System.Globalization.CultureInfo.InvariantCulture)
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns an enum name into readable words, and underscores become spaces. All-uppercase words
    ''' are kept as they are. A first word that is not all uppercase is capitalized with the rest
    ''' lowered, and later such words are lowered. Example: "HTTP_Error_CODE" gives "HTTP error
    ''' CODE". A comma-separated list is converted part by part and rejoined with ", ". Empty input
    ''' returns Nothing, and an exception returns an empty string.
    ''' </summary>
    Public Shared Function EnumToUserFriendlyReadable(ivEnumName As String) As String
        Try
            If String.IsNullOrWhiteSpace(ivEnumName) = False Then
                Dim sResult As String
                Dim vSegments() As String = Nothing

                sResult = Nothing
                If ivEnumName.IndexOf(",") >= 0 Then
                    Dim vStrings() As String
                    vStrings = ivEnumName.Split(",", StringSplitOptions.None)
                    For I As Integer = 0 To vStrings.Length - 1
                        vStrings(I) = vStrings(I).Trim()
                        sResult &= EnumToUserFriendlyReadable(vStrings(I)) & ", "
                    Next I
                    ' Drops the ", " added after the last part. vSegments stays Nothing on this
                    ' path, so the word loop below is skipped.
                    sResult = sResult.Substring(0, sResult.Length - 2)
                Else
                    vSegments = ivEnumName.Replace("_", " ").Split(" ", StringSplitOptions.None)
                End If
                If vSegments Is Nothing = False AndAlso vSegments.Length > 0 Then
                    For I As Integer = 0 To vSegments.Length - 1
                        If IsUpperWord(vSegments(I)) Then
                            sResult &= vSegments(I) & " "
                        Else
                            If I = 0 Then
                                sResult &= vSegments(I).Substring(0, 1).ToUpper & vSegments(I).Substring(1, vSegments(I).Length - 1).ToLower & " "
                            Else
                                sResult &= (vSegments(I).ToLower) & " "
                            End If
                        End If
                    Next I
                    ' Removes the space appended after the last word.
                    sResult = sResult.TrimEnd
                End If

                Return sResult
            Else
                Return Nothing
            End If
        Catch ex As Exception

        End Try
        Return ""
    End Function

    ' Verifica se o enum possui o valor da flag, usa nos Enums com FLAGS para verificar se um devterminado valor existe
    Public Shared Function EnumHasAnyFlag(Of T As Structure)(ivValue As T, ivFlags As T) As Boolean
        ' Compares flag names, not bits: both values are turned into their comma-separated names.
        ' True is returned as soon as one name from ivFlags is also among the names of ivValue.
        ' Example: Read, Write checked against Write, Exec gives True through Write. Any exception
        ' gives False.
        Try
            Dim sValue As String
            Dim vArrValues() As String
            Dim vArrFlags() As String

            ' The check for "Any" is a substring test on the whole text of ivValue, so any name
            ' containing those letters makes the result True.
            sValue = ivValue.ToString
            vArrValues = sValue.Split(","c, StringSplitOptions.None)

            ' Se possui Any então retorna sempre True
            If sValue.Contains("Any") Then Return True

            vArrFlags = ivFlags.ToString.Split(","c, StringSplitOptions.None)
            For I As Integer = 0 To vArrFlags.Length - 1
                If HasFlag(vArrFlags(I), vArrValues) Then Return True
            Next I
        Catch
        End Try
        Return False
    End Function

    ' verifica se a flag existe nos valores que podem ser Sim ou Não
    Private Shared Function HasFlag(ivFlag As String, vArrValues() As String) As Boolean
        ' Both sides are trimmed because Enum.ToString separates names with ", ", which leaves a
        ' leading space after splitting on the comma.
        Try
            ivFlag = ivFlag.Trim
            For Each _itm As String In vArrValues
                If _itm.Trim = ivFlag Then Return True
            Next
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the name of each defined nonzero member whose bits are all set in value, so
    ''' composite members appear along with their parts. With Read = 1, Write = 2 and ReadWrite = 3,
    ''' the value 3 gives Read, Write and ReadWrite. A member equal to zero is never listed.
    ''' </summary>
    Public Shared Function EnumFlags(Of T As Structure)(value As T) As List(Of String)
        Dim activeFlags As New List(Of String)()

        If Not GetType(T).IsEnum OrElse Not Attribute.IsDefined(GetType(T), GetType(FlagsAttribute)) Then
            Throw New ArgumentException("O tipo deve ser um Enum com o atributo Flags.")
        End If

        Dim numericValue As Long = Convert.ToInt64(value)

        For Each flag In [Enum].GetValues(GetType(T))
            Dim flagValue As Long = Convert.ToInt64(flag)
            If (numericValue And flagValue) = flagValue AndAlso flagValue <> 0 Then
                activeFlags.Add(flag.ToString())
            End If
        Next

        Return activeFlags
    End Function

    ''' <summary>
    ''' ORs the values of every defined member into one value, so members 1, 2 and 8 give 11. For a
    ''' type that is not an enum, or when a conversion throws, Nothing is returned, which for a
    ''' Structure is its default value.
    ''' </summary>
    Public Shared Function EnumSetAllFlags(Of TEnum As Structure)() As TEnum
        Try
            If GetType(TEnum).IsEnum Then
                Dim result As ULong

                result = 0
                For Each value As TEnum In [Enum].GetValues(GetType(TEnum))
                    result = result Or Convert.ToUInt64(value)
                Next

                Return CType([Enum].ToObject(GetType(TEnum), result), TEnum)
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    'EnumMerge
    ' Mescla 2 Enum com Flags
    ' uso: dim Enum_Result = lib.net.lib_Utils.EnumMerge(enum1, enum2)
    Public Shared Function EnumMerge(Of T As Structure)(ivEnum1 As T, ivEnum2 As T) As T
        ' Combines the two values with a bitwise Or through Long, so 1 and 4 give 5, and the
        ' result may be a combination that has no defined name. A non-enum T or an exception gives
        ' Nothing, the default value.
        Try
            If GetType(T).IsEnum Then
                Dim num1 As Long = Convert.ToInt64(ivEnum1)
                Dim num2 As Long = Convert.ToInt64(ivEnum2)

                Dim result As Long = num1 Or num2

                Return CType([Enum].ToObject(GetType(T), result), T)
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

End Class
