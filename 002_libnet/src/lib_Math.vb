' Shared numeric helpers: character checks and number extraction from text, digit counts of
' doubles, a finite-value check, weighted averages, extrema, step lists for a range, group sizing,
' growth-rate and day computations, a least-squares line and a string-based expression evaluator.
' DoubleIsValid is the common gate: the extrema skip non-finite entries through it, and
' LinearAverage, ComputeDays and ComputeExpression use it to reject inputs or intermediate
' results. ComputeExpression rewrites its text in rounds, innermost brackets first, then ^, then *
' and /, then + and -, and reparses the text after every single operation, recursing into bracket
' contents. The capped GetSteps relies on MiddleRange, which snaps a midpoint through the private
' ToRange, and ACAGR feeds CAGR. No state is shared; every function wraps its work in Try and
' answers failure with a sentinel (NaN, -1, False, Nothing or 0) instead of an exception.
Imports System.Data.Common
Imports System.Timers
Imports System.Net.Mail
Imports System.Web
Imports System.Windows.Forms
Imports System.Threading

''' <summary>
''' Holds only Shared functions and cannot be inherited, so callers use it without an instance.
''' </summary>
Public NotInheritable Class lib_Math

#Region "Ziffern und Zahlen"

    ''' <summary>
    ''' Accepts only non-blank text made of ASCII digits, with an optional '-' as the first
    ''' character; '+', separators, spaces and any other character give False, so "-42" passes while
    ''' " 42" and "+42" do not.
    ''' </summary>
    Public Shared Function IsInteger(ivExpression As String) As Boolean

        Try

            If String.IsNullOrWhiteSpace(ivExpression) Then Exit Try

            For i As Integer = 0 To ivExpression.Length - 1
                Select Case Asc(ivExpression.Substring(i, 1))
                    Case 45
                        If i > 0 Then Exit Try
                    Case 48 To 57
                    Case Else
                        Exit Try
                End Select
            Next

            Return True

        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Checks characters only: digits anywhere and '+' or '-' only first, so "1.5" and "-1,5" pass
    ''' while "1e5" and "1 5" fail; the text is not checked to be a parseable number.
    ''' </summary>
    Public Shared Function IsDecimal(ivExpression As String) As Boolean

        Try

            If String.IsNullOrWhiteSpace(ivExpression) Then Exit Try

            For i As Integer = 0 To ivExpression.Length - 1
                Select Case Asc(ivExpression.Substring(i, 1))
                    Case 48 To 57

                    ' Both ',' and '.' are allowed, anywhere and in any number, so "1,000.5"
                    ' passes as well.
                    Case 44, 46

                    Case 43, 45
                        If i > 0 Then Exit Try
                    Case Else
                        Exit Try
                End Select
            Next

            Return True

        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Builds a cleaned number text from ivExpression and parses it with lib_Parse.DoubleTryParse;
    ''' NaN means blank input, a second decimal separator or a cleaned text that does not parse.
    ''' </summary>
    Public Shared Function GetNumber(ivExpression As String) As Double

        Try

            If String.IsNullOrWhiteSpace(ivExpression) Then Exit Try

            ' Asc takes the first character of the current culture's decimal separator, and only
            ' that character is kept as separator; the other of ',' and '.' falls into Case Else
            ' and is dropped, so under a culture using ',' the text "CHF 1.234,50" is reduced to
            ' "1234,50".
            Dim lDecimalSeparator As Integer = Asc(Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
            Dim lNumberExpression As String = ""
            Dim lOldDecimalSeparator As String = ""

            For i As Integer = 0 To ivExpression.Length - 1
                Select Case Asc(ivExpression.Substring(i, 1))
                    ' '+' is dropped; the number is positive unless a '-' is kept.
                    Case 43

                    Case 45
                        ' A '-' is kept only before any digit or separator has been collected, so
                        ' "-5" keeps its sign while "5-3" becomes "53".
                        If String.IsNullOrWhiteSpace(lNumberExpression) Then
                            lNumberExpression &= ivExpression.Substring(i, 1)
                        End If
                    Case 48 To 57
                        lNumberExpression &= ivExpression.Substring(i, 1)
                    Case lDecimalSeparator
                        ' A second separator ends the search with NaN, e.g. "1.2.3" under a
                        ' culture using '.'.
                        If Not String.IsNullOrWhiteSpace(lOldDecimalSeparator) Then Exit Try
                        lOldDecimalSeparator = ivExpression.Substring(i, 1)
                        lNumberExpression &= ivExpression.Substring(i, 1)
                    ' Letters, spaces, currency signs and the non-culture separator are skipped.
                    Case Else

                End Select
            Next

            Dim lNumberValue As Double

            If Not lib_Parse.DoubleTryParse(lNumberExpression, lNumberValue) Then Exit Try

            Return lNumberValue

        Catch ex As Exception

        End Try

        Return Double.NaN

    End Function

    ''' <summary>
    ''' Counts the characters before the '.' of the invariant text, e.g. 123.45 gives 3 and -12.5
    ''' also gives 3 because the sign is counted.
    ''' </summary>
    Public Shared Function NrOfInteger(ivDouble As Double) As Integer

        Try

            Dim lNumberStrings() As String = Nothing
            Dim lCultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

            lNumberStrings = ivDouble.ToString(lCultureInfo).Split(lCultureInfo.NumberFormat.NumberDecimalSeparator, StringSplitOptions.None)

            ' A value with no fractional part prints without '.', so the whole text length is used
            ' instead, e.g. 1000 gives 4; this fallback uses the current culture's ToString.
            If lNumberStrings Is Nothing OrElse lNumberStrings.Length <> 2 Then Return ivDouble.ToString.Length

            Return lNumberStrings(0).Length

        Catch ex As Exception

        End Try

        Return -1

    End Function

    ''' <summary>
    ''' Weighted mean in which item i gets weight 1 + ivFactorIncreasePerItem * i, so later items
    ''' count more for a positive factor and less for a negative one; a factor of 0 gives the plain
    ''' mean.
    ''' </summary>
    Public Shared Function LinearAverage(ivValues As List(Of Double), ivFactorIncreasePerItem As Double) As Double

        Try

            If ivValues Is Nothing OrElse ivValues.Count = 0 Then Exit Try
            If Not DoubleIsValid(ivFactorIncreasePerItem) Then Exit Try

            Dim letzereSumme As Double = 0
            Dim ersteSumme As Double = 0

            For i = 0 To ivValues.Count - 1
                ' For [10, 20] and factor 1 the weights are 1 and 2, the weighted sum is 10 + 40 =
                ' 50 and the weight sum 3, giving about 16.67.
                Dim factor As Double = 1 + (ivFactorIncreasePerItem * i)
                ersteSumme += factor
                Dim akkumulier As Double = ivValues(i) * factor
                letzereSumme += akkumulier
            Next

            ' Double division does not throw, so a weight sum of zero, e.g. three items with
            ' factor -1 (weights 1, 0, -1), returns an infinite or NaN value from here, not from
            ' the Catch.
            Return (letzereSumme / ersteSumme)

        Catch ex As Exception

        End Try

        Return Double.NaN

    End Function

    ''' <summary>
    ''' True only for finite numbers; NaN and both infinities give False.
    ''' </summary>
    Public Shared Function DoubleIsValid(ivValue As Double) As Boolean

        Try

            If Double.IsNaN(ivValue) Then Exit Try
            If Double.IsInfinity(ivValue) Then Exit Try
            If Double.IsNegativeInfinity(ivValue) Then Exit Try
            If Double.IsPositiveInfinity(ivValue) Then Exit Try

            Return True

        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Counts the digits after '.' in the invariant text of the value, e.g. 3.125 gives 3 and 0.1
    ''' gives 1.
    ''' </summary>
    Public Shared Function DoubleResolution(ivValue As Double) As Integer

        Try

            Dim lNumberStrings() As String = Nothing
            Dim lCultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

            lNumberStrings = ivValue.ToString(lCultureInfo).Split(lCultureInfo.NumberFormat.NumberDecimalSeparator, StringSplitOptions.None)

            ' Any split result other than two parts, such as a whole number or a text in exponent
            ' form like 1E-05, yields 0.
            If lNumberStrings IsNot Nothing AndAlso lNumberStrings.Length <> 2 Then Return 0

            Return lNumberStrings(1).Length

        Catch ex As Exception

        End Try

        Return -1

    End Function

    ''' <summary>
    ''' Counts the digits after '.' in the text as written, so trailing zeros count and "2.50" gives
    ''' 2; blank text or text failing IsDecimal gives -1.
    ''' </summary>
    Public Shared Function DoubleResolution(ivValue As String) As Integer

        Try

            If String.IsNullOrWhiteSpace(ivValue) Then Exit Try
            If Not lib_Math.IsDecimal(ivValue) Then Exit Try

            Dim lCultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            ' Only '.' is a split point here, so a comma text like "1,25" has one part and gives
            ' 0, and "1.2.3" has three parts and also gives 0.
            Dim lNumberStrings() As String = ivValue.Split(lCultureInfo.NumberFormat.NumberDecimalSeparator, StringSplitOptions.None)

            If lNumberStrings IsNot Nothing AndAlso lNumberStrings.Length <> 2 Then Return 0

            Return lNumberStrings(1).Length

        Catch ex As Exception

        End Try

        Return -1

    End Function

#End Region

#Region "Werte und Grössen"

    ''' <summary>
    ''' Returns the largest finite entry and, through the optional ByRef index, its position; NaN
    ''' and infinities are skipped and a tie keeps the first position because the comparison is
    ''' strict, so [NaN, 3, 7, 7] gives 7 with index 2.
    ''' </summary>
    Public Shared Function Maximum(ivValues As List(Of Double), Optional ByRef index As Integer = -1) As Double

        Try

            If ivValues Is Nothing OrElse ivValues.Count = 0 Then Exit Try

            Dim lMaximum As Double = Double.MinValue

            index = -1

            For i = 0 To ivValues.Count - 1
                If Not lib_Math.DoubleIsValid(ivValues(i)) Then Continue For
                If ivValues(i) > lMaximum Then
                    lMaximum = ivValues(i)
                    index = i
                End If
            Next

            ' Still at the seed means no finite entry was found, or every finite entry equals
            ' Double.MinValue, so NaN and index -1 are returned.
            If lMaximum = Double.MinValue Then Exit Try

            Return lMaximum

        Catch ex As Exception

        End Try

        index = -1

        Return Double.NaN

    End Function

    ''' <summary>
    ''' Mirrors Maximum: the smallest finite entry, the first position on ties, and NaN with index
    ''' -1 when no finite entry exists or all equal Double.MaxValue.
    ''' </summary>
    Public Shared Function Minimum(ivValues As List(Of Double), Optional ByRef index As Integer = -1) As Double

        Try

            If ivValues Is Nothing OrElse ivValues.Count = 0 Then Exit Try

            Dim lMinimum As Double = Double.MaxValue

            index = -1

            For i = 0 To ivValues.Count - 1
                If Not lib_Math.DoubleIsValid(ivValues(i)) Then Continue For
                If lMinimum > ivValues(i) Then
                    lMinimum = ivValues(i)
                    index = i
                End If
            Next

            If lMinimum = Double.MaxValue Then Exit Try

            Return lMinimum

        Catch ex As Exception

        End Try

        index = -1

        Return Double.NaN

    End Function

#Region "Steps"

    ''' <summary>
    ''' Lists ivMinimum, ivMinimum + ivIncrement and so on up to ivMaximum, e.g. GetSteps(0, 1,
    ''' 0.25) gives 0, 0.25, 0.5, 0.75, 1; with a positive increment and ivMinimum above ivMaximum
    ''' the list is empty.
    ''' </summary>
    Public Shared Function GetSteps(ivMinimum As Double, ivMaximum As Double, ivIncrement As Double) As List(Of Double)

        Try

            Dim lSteps As List(Of Double) = New List(Of Double)

            ' The Double counter grows by repeated addition and the loop stops once it passes
            ' ivMaximum, so a maximum off the grid is left out: GetSteps(0, 1, 0.3) ends near 0.9.
            For lStep As Double = ivMinimum To ivMaximum Step ivIncrement
                lSteps.Add(lStep)
            Next

            Return lSteps

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Looks for the smallest multiple of ivIncrement as step width whose grid from ivMinimum fits
    ''' into ivMaxNrOfSteps entries, preferring one that lands on ivMaximum; a non-positive cap
    ''' gives Nothing and Integer.MaxValue means no cap.
    ''' </summary>
    Public Shared Function GetSteps(ivMinimum As Double, ivMaximum As Double, ivIncrement As Double, ivMaxNrOfSteps As Integer) As List(Of Double)

        Try

            If ivMaxNrOfSteps <= 0 Then Exit Try
            If ivMaxNrOfSteps = Integer.MaxValue Then Return lib_Math.GetSteps(ivMinimum, ivMaximum, ivIncrement)

            Dim lSteps As List(Of Double) = New List(Of Double)
            Dim lIncrement As Double = ivIncrement

            ' Caps of 1 to 3 are answered directly: the snapped middle, both ends, or both ends
            ' with the snapped middle between them.
            If ivMinimum = ivMaximum Then
                lSteps.Add(ivMinimum)
                Return lSteps
            ElseIf ivMaxNrOfSteps = 1 Then
                lSteps.Add(lib_Math.MiddleRange(ivMinimum, ivMaximum, ivIncrement))
                Return lSteps
            ElseIf ivMaxNrOfSteps = 2 Then
                lSteps.Add(ivMinimum)
                lSteps.Add(ivMaximum)
                Return lSteps
            ElseIf ivMaxNrOfSteps = 3 Then
                lSteps.Add(ivMinimum)
                lSteps.Add(lib_Math.MiddleRange(ivMinimum, ivMaximum, ivIncrement))
                lSteps.Add(ivMaximum)
                Return lSteps
            End If

            Dim lBestSteps As List(Of Double) = Nothing

            ' Each round tries widths ivIncrement, 2 * ivIncrement, 3 * ivIncrement and so on:
            ' GetSteps(0, 10, 1, 6) gives 11 entries at width 1 and fits at width 2 with 0, 2, 4,
            ' 6, 8, 10, which ends on the maximum and is returned at once.
            While True
                For lStep As Double = ivMinimum To ivMaximum Step lIncrement
                    lSteps.Add(lStep)
                Next
                ' Too many entries: widen by one more base increment and rebuild from scratch.
                If lSteps.Count > ivMaxNrOfSteps Then
                    lIncrement += ivIncrement
                    lSteps.Clear()
                    Continue While
                End If
                ' The first fitting list of two or more values that misses ivMaximum is kept
                ' as a fallback, and wider steps replace it while they give the same count. A
                ' step wider than the range leaves ivMinimum alone, as every wider step would,
                ' so that list is returned. When ivMinimum exceeds ivMaximum the list is empty,
                ' this index throws, and the method returns Nothing.
                If lBestSteps Is Nothing AndAlso lSteps(lSteps.Count - 1) <> ivMaximum AndAlso lSteps.Count > 1 Then
                    lBestSteps = New List(Of Double)
                    lBestSteps.AddRange(lSteps)
                    lSteps.Clear()
                    lIncrement += ivIncrement
                    Continue While
                ElseIf lBestSteps Is Nothing Then
                    Return lSteps
                ElseIf lSteps(lSteps.Count - 1) = ivMaximum Then
                    ' A wider width that lands exactly on ivMaximum wins over the kept fallback.
                    Return lSteps
                ElseIf lBestSteps.Count <> lSteps.Count Then
                    ' Once a wider width changes the count, the kept list is final: GetSteps(0,
                    ' 10, 1, 4) keeps 0, 3, 6, 9 at width 3, width 4 yields only three entries,
                    ' and the loop ends.
                    Exit While
                Else
                    lBestSteps = New List(Of Double)
                    lBestSteps.AddRange(lSteps)
                    lSteps.Clear()
                    lIncrement += ivIncrement
                    Continue While
                End If
            End While

            ' The kept list's last entry is overwritten with ivMaximum, so 0, 3, 6, 9 becomes 0,
            ' 3, 6, 10 and the last gap differs from the others.
            lSteps = lBestSteps
            lSteps(lSteps.Count - 1) = ivMaximum

            Return lSteps

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Midpoint of the range, snapped by ToRange to a multiple of ivIncrement and clamped into the
    ''' range; with (0, 10, 3) the midpoint 5 has remainder 2, above 1.5, so 6 is returned.
    ''' </summary>
    Public Shared Function MiddleRange(ivMinimum As Double, ivMaximum As Double, ivIncrement As Double) As Double

        Try

            Dim lMiddleRange As Double = (ivMinimum + ivMaximum) / 2

            lMiddleRange = lib_Math.ToRange(ivMinimum, ivMaximum, ivIncrement, lMiddleRange)

            Return lMiddleRange

        Catch ex As Exception

        End Try

        Return Double.NaN

    End Function

#End Region

    ''' <summary>
    ''' Picks the size from ivGroups whose last group would miss the fewest items, scored as size
    ''' minus remainder, the earlier size winning ties; an exact divisor scores its full size, not
    ''' 0. For 10 items and {3, 4, 5}, 3 scores 2, 4 also scores 2 and 5 scores 5, so 3 is returned.
    ''' </summary>
    Public Shared Function BestGroup(ivListCount As Integer, ivGroups() As Integer) As Integer

        Try

            ' A negative count or a missing or empty array gives 0; a size of 0 makes Integer Mod
            ' throw, which also ends in 0.
            If ivListCount < 0 Then Exit Try
            If ivGroups Is Nothing OrElse ivGroups.Count = 0 Then Exit Try

            Dim lBestGroup As Integer = -1
            Dim lMinimumRest As Integer = Integer.MaxValue

            For Each lInteger As Integer In ivGroups
                Dim lRest As Integer = lInteger - Math.Abs(ivListCount Mod lInteger)
                If lRest < lMinimumRest Then
                    lMinimumRest = lRest
                    lBestGroup = lInteger
                End If
            Next

            Return lBestGroup

        Catch ex As Exception

        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Inverts compound growth: years = ln(end / start) / ln(1 + rate), with ivCAGR taken as a
    ''' percentage, times 365.25 days; 10 from 100 to 121 gives ln 1.21 / ln 1.1 = 2 years, i.e.
    ''' 730.5 days.
    ''' </summary>
    Public Shared Function ComputeDays(ivCAGR As Double, ivStartValue As Double, ivEndValue As Double) As Double

        Try

            If Not lib_Math.DoubleIsValid(ivStartValue) Then Exit Try
            If Not lib_Math.DoubleIsValid(ivCAGR) Then Exit Try
            If Not lib_Math.DoubleIsValid(ivEndValue) Then Exit Try

            Dim lCAGR As Double = ivCAGR / 100
            ' The result itself is not checked: a rate of 0 divides by ln 1 = 0 and yields an
            ' infinite or NaN value, and a non-positive value ratio makes Math.Log return NaN.
            Dim lWert As Double = Math.Log(ivEndValue / ivStartValue) / Math.Log(1 + lCAGR) * 365.25

            Return lWert

        Catch ex As Exception

        End Try

        Return Double.NaN

    End Function

    ''' <summary>
    ''' Evaluates text with + - * / ^, round brackets, pi or π and the functions sin, cos, tan, abs,
    ''' int and sqrt, by rewriting the text one operation at a time until it parses as a number; NaN
    ''' on any failure.
    ''' </summary>
    Public Shared Function ComputeExpression(ivExpression As String) As Double

        Try

            If String.IsNullOrWhiteSpace(ivExpression) Then Exit Try

            Dim lExpression As String = ivExpression

            ' Lowercase, space-free text lets input such as "PI" or "Sin (30d)" match the fixed
            ' lowercase names.
            lExpression = lExpression.ToLower
            lExpression = lExpression.Replace(" ", Nothing)
            ' π and pi become the text lib_Utils.FormatNumber makes of Math.PI, so they take part
            ' as plain numbers.
            If lExpression.IndexOf(ChrW(960)) >= 0 Then lExpression = lExpression.Replace(ChrW(960), lib_Utils.FormatNumber(Math.PI, 9, False, True))
            If lExpression.IndexOf("pi") >= 0 Then lExpression = lExpression.Replace("pi", lib_Utils.FormatNumber(Math.PI, 9, False, True))

            Dim lValuesAndArithmeticChars As List(Of String) = Nothing

            ' Each pass applies one rewrite and starts over: "2*(3+4)" first gets its bracket
            ' content computed to 7 by a recursive call, the next pass drops the brackets, the
            ' next computes 2*7, and the last returns 14.
            While True

                Dim lOpen As Boolean = False
                Dim lExpressionInBrackets As String = Nothing

                Dim lNumberValue As Double
                ' The loop ends here once the rewrites have reduced the text to something
                ' lib_Parse.DoubleTryParse accepts.
                If lib_Parse.DoubleTryParse(lExpression, lNumberValue) Then Return lNumberValue

                For i As Integer = 0 To lExpression.Length - 1

                    ' A '(' restarts the buffer, so at a ')' it holds only the innermost bracket
                    ' closed first; the '(' itself is added by the append at the end of the loop
                    ' body and cut off at the ')'. A ')' with no '(' before it leaves the buffer
                    ' Nothing, and Substring then throws, giving NaN.
                    If lExpression.Substring(i, 1) = "(" Then
                        lExpressionInBrackets = Nothing
                        lOpen = True
                    ElseIf lExpression.Substring(i, 1) = ")" Then
                        'MIND  Klammer umschliesst Winkelberechnung
                        lExpressionInBrackets = lExpressionInBrackets.Substring(1, lExpressionInBrackets.Length - 1)
                        ' The function name is found by searching the whole text for
                        ' name(content), not by looking at the characters in front of this '('.
                        If lExpression.IndexOf("sin(" & lExpressionInBrackets & ")") >= 0 OrElse
                           lExpression.IndexOf("cos(" & lExpressionInBrackets & ")") >= 0 OrElse
                           lExpression.IndexOf("tan(" & lExpressionInBrackets & ")") >= 0 OrElse
                           lExpression.IndexOf("abs(" & lExpressionInBrackets & ")") >= 0 OrElse
                           lExpression.IndexOf("int(" & lExpressionInBrackets & ")") >= 0 OrElse
                           lExpression.IndexOf("sqrt(" & lExpressionInBrackets & ")") >= 0 Then
                            Dim lIsDegrees As Boolean = False
                            Dim lBracketInBracketsValue As String
                            ' A trailing 'd' marks degrees, converted to radians below, so
                            ' sin(90d) gives 1; a trailing 'r' or no suffix means radians, and the
                            ' suffix is stripped for every listed function.
                            If lExpressionInBrackets.EndsWith("d") Then
                                lBracketInBracketsValue = lExpressionInBrackets.Substring(0, lExpressionInBrackets.Length - 1)
                                lIsDegrees = True
                            ElseIf lExpressionInBrackets.EndsWith("r") Then
                                lBracketInBracketsValue = lExpressionInBrackets.Substring(0, lExpressionInBrackets.Length - 1)
                            Else
                                lBracketInBracketsValue = lExpressionInBrackets
                            End If
                            Dim lBracketValue As Double
                            ' A function argument that is itself an expression is evaluated by a
                            ' recursive call and must come back finite.
                            If Not lib_Parse.DoubleTryParse(lBracketInBracketsValue, lBracketValue) Then
                                lBracketValue = lib_Math.ComputeExpression(lBracketInBracketsValue)
                                If Not lib_Math.DoubleIsValid(lBracketValue) Then Exit Try
                                lBracketInBracketsValue = FormatNumber(lBracketValue, 9)
                            End If
                            ' The argument text is read with the invariant culture, with '.' as
                            ' decimal point.
                            Dim lWinkelWert As Double = Convert.ToDouble(lBracketInBracketsValue, Globalization.CultureInfo.InvariantCulture)
                            If lIsDegrees Then lWinkelWert = (lWinkelWert * Math.PI) / 180
                            Dim lFunctionValue As Double
                            ' The whole name(content) text is replaced by the result and the pass
                            ' restarts; String.Replace changes every copy of that text at once.
                            If lExpression.IndexOf("sin(" & lExpressionInBrackets & ")") >= 0 Then
                                lFunctionValue = Math.Sin(lWinkelWert)
                                lExpression = lExpression.Replace("sin(" & lExpressionInBrackets & ")", lib_Utils.FormatNumber(lFunctionValue, 9, False, True))
                                Continue While
                            ElseIf lExpression.IndexOf("cos(" & lExpressionInBrackets & ")") >= 0 Then
                                lFunctionValue = Math.Cos(lWinkelWert)
                                lExpression = lExpression.Replace("cos(" & lExpressionInBrackets & ")", lib_Utils.FormatNumber(lFunctionValue, 9, False, True))
                                Continue While
                            ElseIf lExpression.IndexOf("tan(" & lExpressionInBrackets & ")") >= 0 Then
                                lFunctionValue = Math.Tan(lWinkelWert)
                                lExpression = lExpression.Replace("tan(" & lExpressionInBrackets & ")", lib_Utils.FormatNumber(lFunctionValue, 9, False, True))
                                Continue While
                            ElseIf lExpression.IndexOf("abs(" & lExpressionInBrackets & ")") >= 0 Then
                                lFunctionValue = Math.Abs(lWinkelWert)
                                lExpression = lExpression.Replace("abs(" & lExpressionInBrackets & ")", lib_Utils.FormatNumber(lFunctionValue, 9, False, True))
                                Continue While
                            ElseIf lExpression.IndexOf("int(" & lExpressionInBrackets & ")") >= 0 Then
                                lFunctionValue = Math.Truncate(lWinkelWert)
                                lExpression = lExpression.Replace("int(" & lExpressionInBrackets & ")", lib_Utils.FormatNumber(lFunctionValue, 9, False, True))
                                Continue While
                            ElseIf lExpression.IndexOf("sqrt(" & lExpressionInBrackets & ")") >= 0 Then
                                lFunctionValue = Math.Sqrt(lWinkelWert)
                                lExpression = lExpression.Replace("sqrt(" & lExpressionInBrackets & ")", lib_Utils.FormatNumber(lFunctionValue, 9, False, True))
                                Continue While
                            End If
                        Else
                            Dim lBracketValue As Double
                            ' A bracket holding only a number loses its brackets and is replaced
                            ' by the formatted number.
                            If lib_Parse.DoubleTryParse(lExpressionInBrackets, lBracketValue) Then
                                lExpression = lExpression.Replace("(" & lExpressionInBrackets & ")", lib_Utils.FormatNumber(lBracketValue, 9, False, True))
                                Continue While
                            Else
                                lBracketValue = lib_Math.ComputeExpression(lExpressionInBrackets)
                                If Not lib_Math.DoubleIsValid(lBracketValue) Then Exit Try
                                ' Only the inner text of this bracket is replaced here. The
                                ' brackets stay, and the next round removes them through the
                                ' plain-number branch.
                                lExpression = lExpression.Replace("(" & lExpressionInBrackets & ")", "(" & lib_Utils.FormatNumber(lBracketValue, 9, False, True) & ")")
                                Continue While
                            End If
                        End If
                    End If

                    ' Characters are collected only once a '(' has been seen.
                    If lOpen Then lExpressionInBrackets += lExpression.Substring(i, 1)

                Next

                If lib_Parse.DoubleTryParse(lExpression, lNumberValue) Then Return lNumberValue

                'Keine runden Klammern mehr vorhanden
                lExpression = lExpression.Replace("++", "+")
                ' Sign pairs left by substitutions collapse to one operator, so "5--3" becomes
                ' "5+3" and "5+-3" becomes "5-3".
                lExpression = lExpression.Replace("--", "+")
                lExpression = lExpression.Replace("+-", "-")
                lExpression = lExpression.Replace("-+", "-")

                lValuesAndArithmeticChars = New List(Of String)
                ' The first character always starts the first value, so a leading sign stays with
                ' its number: "-2+3" splits into "-2", "+", "3".
                Dim lValue As String = lExpression.Substring(0, 1)

                For i As Integer = 1 To lExpression.Length - 1

                    ' A sign right after an operator belongs to the number, e.g. "3*-2".
                    If lValue <> Nothing AndAlso (lExpression.Substring(i, 1) = "+" OrElse
                       lExpression.Substring(i, 1) = "-" OrElse
                       lExpression.Substring(i, 1) = "*" OrElse
                       lExpression.Substring(i, 1) = "/" OrElse
                       lExpression.Substring(i, 1) = "^") Then
                        lValuesAndArithmeticChars.Add(lValue)
                        lValuesAndArithmeticChars.Add(lExpression.Substring(i, 1))
                        lValue = Nothing
                    Else
                        lValue &= lExpression.Substring(i, 1)
                    End If

                Next

                ' The text after the last operator is the final operand, leaving a list that
                ' alternates value, operator, value.
                lValuesAndArithmeticChars.Add(lValue)

                'Punkt- vor Strichrechnung

                For i As Integer = 1 To lValuesAndArithmeticChars.Count - 2

                    Dim lValue1 As Double
                    Dim lValue2 As Double

                    ' Only the leftmost ^ is applied per round, and once none is left the
                    ' leftmost * or /, so "2*3^2" gives 18 and * and / share one level and run
                    ' left to right, e.g. "8/2*2" gives 8. + and - are handled only once none
                    ' of them is left.
                    If lValuesAndArithmeticChars(i) = "^" OrElse
                       (Not lValuesAndArithmeticChars.Contains("^") AndAlso
                       (lValuesAndArithmeticChars(i) = "*" OrElse lValuesAndArithmeticChars(i) = "/")) Then

                        ' An operand that does not parse, such as leftover letters, ends the
                        ' evaluation with NaN.
                        If Not lib_Parse.DoubleTryParse(lValuesAndArithmeticChars(i - 1), lValue1) Then Exit Try
                        If Not lib_Parse.DoubleTryParse(lValuesAndArithmeticChars(i + 1), lValue2) Then Exit Try

                        If lValuesAndArithmeticChars(i) = "*" Then
                            lNumberValue = lValue1 * lValue2
                        ElseIf lValuesAndArithmeticChars(i) = "/" Then
                            lNumberValue = lValue1 / lValue2
                        ElseIf lValuesAndArithmeticChars(i) = "^" Then
                            lNumberValue = lValue1 ^ lValue2
                        End If

                        ' The first copy of the operand-operator-operand text, the one computed,
                        ' is replaced, and the token list is then rebuilt from the rewritten text.
                        lExpression = New System.Text.RegularExpressions.Regex(System.Text.RegularExpressions.Regex.Escape(lValuesAndArithmeticChars(i - 1) & lValuesAndArithmeticChars(i) & lValuesAndArithmeticChars(i + 1))).Replace(lExpression, lib_Utils.FormatNumber(lNumberValue, 9, False, True), 1)

                        Continue While

                    End If

                Next

                'Strichrechnung

                For i As Integer = 1 To lValuesAndArithmeticChars.Count - 2

                    Dim lValue1 As Double
                    Dim lValue2 As Double

                    ' Addition and subtraction are reached only when no ^, * or / applies, and the
                    ' leftmost one is computed first, so "10-2-3" becomes "8-3", then 5.
                    If lValuesAndArithmeticChars(i) = "+" OrElse
                       lValuesAndArithmeticChars(i) = "-" Then

                        If Not lib_Parse.DoubleTryParse(lValuesAndArithmeticChars(i - 1), lValue1) Then Exit Try
                        If Not lib_Parse.DoubleTryParse(lValuesAndArithmeticChars(i + 1), lValue2) Then Exit Try

                        If lValuesAndArithmeticChars(i) = "+" Then
                            lNumberValue = lValue1 + lValue2
                        ElseIf lValuesAndArithmeticChars(i) = "-" Then
                            lNumberValue = lValue1 - lValue2
                        End If

                        lExpression = New System.Text.RegularExpressions.Regex(System.Text.RegularExpressions.Regex.Escape(lValuesAndArithmeticChars(i - 1) & lValuesAndArithmeticChars(i) & lValuesAndArithmeticChars(i + 1))).Replace(lExpression, lib_Utils.FormatNumber(lNumberValue, 9, False, True), 1)

                        Continue While

                    End If

                Next

                ' No operator could be applied in this pass, so rewriting stops.
                Exit While

            End While

            If lValuesAndArithmeticChars.Count <> 1 Then Exit Try

            Return Convert.ToDouble(lValuesAndArithmeticChars(0))

        Catch ex As Exception

        End Try

        Return Double.NaN

    End Function

#End Region

#Region "Berechnung"

    ''' <summary>
    ''' Fits y = a + b * x by least squares from Σx, Σy, Σxy and Σx² with n entries: a = (Σy Σx² -
    ''' Σx Σxy) / (n Σx² - (Σx)²) and b = (n Σxy - Σx Σy) over the same denominator; results go to
    ''' the ByRef a and b, and both are NaN when False is returned.
    ''' </summary>
    Public Shared Function RegressionEquation(xValues As List(Of Double), yValues As List(Of Double), ByRef a As Double, ByRef b As Double) As Boolean

        Try

            If xValues Is Nothing Then Exit Try
            If yValues Is Nothing Then Exit Try
            If xValues.Count <> yValues.Count Then Exit Try

            Dim x As Double = 0
            Dim y As Double

            For i = 0 To xValues.Count - 1
                x += xValues(i)
            Next

            y = 0
            For i = 0 To yValues.Count - 1
                y += yValues(i)
            Next

            Dim xy As Double = 0
            For i As Integer = 0 To xValues.Count - 1
                Dim item As Double = xValues(i) * yValues(i)
                xy += item
            Next

            Dim xq As Double = 0
            For i As Integer = 0 To xValues.Count - 1
                Dim item As Double = xValues(i) ^ 2
                xq += item
            Next

            Dim yq As Double = 0
            For i As Integer = 0 To yValues.Count - 1
                Dim item As Double = yValues(i) ^ 2
                yq += item
            Next

            ' x = 1, 2, 3 and y = 2, 4, 6 give Σx 6, Σy 12, Σxy 28, Σx² 14 and denominator 3 * 14
            ' - 36 = 6, so a = (168 - 168) / 6 = 0 and b = (84 - 72) / 6 = 2. Empty lists or
            ' all-equal x make the denominator 0, so a and b come out NaN or infinite while True
            ' is still returned.
            a = ((y * xq) - (x * xy)) / ((yValues.Count * xq) - (x ^ 2))
            b = ((yValues.Count * xy) - (x * y)) / ((yValues.Count * xq) - (x ^ 2))

            Return True

        Catch ex As Exception

        End Try

        a = Double.NaN
        b = Double.NaN

        Return False

    End Function

    ''' <summary>
    ''' Berechnet die jährlich (ends)zusammengesetzte Jahresrendite
    ''' </summary>
    Public Shared Function CAGR(ivFrom As Date, ivStartValue As Double, ivTo As Date, ivEndValue As Double) As Double

        Try

            ' DateDiff counts whole days; the rate is ((end / start) ^ (1 / years) - 1) * 100 with
            ' years = days / 365.25, so 100 to 121 over 730 days gives years of about 1.9986 and
            ' about 10.007.
            Dim lDaysInWallet As Long = DateDiff(DateInterval.Day, ivFrom, ivTo)

            ' A zero span is treated as one day so that 1 / lYears never divides by zero; a
            ' same-day change is thus annualised from a single day.
            If lDaysInWallet = 0 Then lDaysInWallet = 1
            Dim lYears As Double = lDaysInWallet / 365.25
            Dim lCAGR As Double = ((ivEndValue / ivStartValue) ^ (1 / lYears) - 1) * 100

            Return lCAGR

        Catch ex As Exception

        End Try

        Return Double.NaN

    End Function

    ''' <summary>
    ''' Berechnet die jährlich (ends)zusammengesetzte Jahresrendite
    ''' </summary>
    ''' <remarks>Kumuliert die Tage um die Jahresrendite zu berechnen</remarks>
    Public Shared Function ACAGR(ivDaysInWallet As Integer, ivStartValue As Double, ivEndValue As Double) As Double

        Try

            ' A fixed start date plus ivDaysInWallet days gives a date pair whose DateDiff returns
            ' that day count again, so CAGR can be reused for a bare number of days; a count
            ' beyond the Date range makes AddDays throw, giving NaN.
            Dim lFrom As New Date(2000, 1, 1)
            Dim lTo As Date = lFrom.AddDays(ivDaysInWallet)
            Dim lCAGR As Double = lib_Math.CAGR(lFrom, ivStartValue, lTo, ivEndValue)

            Return lCAGR

        Catch ex As Exception

        End Try

        Return Double.NaN

    End Function

    ''' <summary>
    ''' Snaps ivValue to the nearest multiple of ivIncrement counted from zero, not from ivMinimum,
    ''' then clamps it into [ivMinimum, ivMaximum]; with (1, 10, 3) the value 5.5 has remainder 2.5,
    ''' more than half of 3, so it becomes 6.
    ''' </summary>
    Private Shared Function ToRange(ivMinimum As Double, ivMaximum As Double, ivIncrement As Double, ivValue As Double) As Double

        Try

            Dim lValue As Double = ivValue
            ' The remainder is rounded to two decimals; a remainder of zero, one below zero, or
            ' one that rounds to the full increment leaves the value unsnapped. VB's Mod takes the
            ' sign of ivValue, so a negative value such as -5 with increment 3 is not snapped and
            ' only the clamp can move it.
            Dim lModule As Double = Math.Round(ivValue Mod ivIncrement, 2)

            If lModule > 0 AndAlso lModule <> ivIncrement Then
                If lModule > ivIncrement / 2 Then
                    lValue += (ivIncrement - lModule)
                Else
                    lValue -= lModule
                End If
            End If

            ' The clamp runs after snapping, so a value snapped past either end is pulled back to
            ' that end.
            If ivMinimum > lValue Then
                lValue = ivMinimum
            End If
            If lValue > ivMaximum Then
                lValue = ivMaximum
            End If

            Return lValue

        Catch ex As Exception

        End Try

        Return Double.NaN

    End Function

#End Region

End Class
