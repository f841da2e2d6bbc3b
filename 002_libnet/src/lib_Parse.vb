' Turns text (and a few numeric types) into typed values without throwing: every public method
' wraps its parse in Try/Catch and reports success through its Boolean return, writing the value
' to a ByRef argument. Most string overloads follow the same path: trim with lib_Utils.LineChars,
' reject blank input, optionally pre-check with lib_Math.IsDecimal or IsInteger, then call the
' framework parser. Any exception, including the ones the method throws itself, falls through to a
' fixed failure value. ColorParse and LongTryParse reuse ColorTryParse and DoubleTryParse rather
' than parsing on their own.
Imports System.Globalization
Imports System.Drawing
Imports System.Net

Public NotInheritable Class lib_Parse

	''' <summary>
	''' The null-conditional trim keeps Nothing as Nothing, so null, empty and blank input all raise
	''' the ArgumentNullException below and land on the failure path. On failure, result is set to
	''' True while the return is False, so callers must test the return value.
	''' </summary>
	Public Shared Function BooleanTryParse(ByVal input As String, ByRef result As Boolean) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))

			result = Boolean.Parse(input)
			Return True
		Catch ex As Exception
		End Try
		result = True
		Return False
	End Function

	Public Shared Function DoubleTryParse(ByVal input As String, ByRef result As Double) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			' Throwing here is only a jump to the shared failure exit: result becomes NaN and the
			' return is False.
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))
			If Not lib_Math.IsDecimal(input) Then Throw New ArgumentOutOfRangeException(NameOf(input))

			result = Double.Parse(input, CultureInfo.InvariantCulture)
			Return True
		Catch ex As Exception
		End Try
		result = Double.NaN
		Return False
	End Function

	Public Shared Function DoubleTryParse(ByVal input As String, culture As CultureInfo, ByRef result As Double) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))
			' The lib_Math.IsDecimal check runs before the culture is applied, so the input must
			' pass it as well as parse under the given culture.
			If Not lib_Math.IsDecimal(input) Then Throw New ArgumentOutOfRangeException(NameOf(input))

			result = Double.Parse(input, culture)
			Return True
		Catch ex As Exception
		End Try
		result = Double.NaN
		Return False
	End Function

	Public Shared Function DoubleTryParse(ByVal input As Decimal, ByRef result As Double) As Boolean
		Try
			' On success, result holds the converted value; on any exception it is NaN.
			result = CDbl(input)
			Return True
		Catch ex As Exception
		End Try
		result = Double.NaN
		Return False
	End Function

	Public Shared Function ByteTryParse(ByVal input As String, ByRef result As Byte) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))

			' Values outside 0 to 255, such as "256", make Byte.Parse throw, so the call returns
			' False with result 0.
			result = Byte.Parse(input, CultureInfo.InvariantCulture)
			Return True
		Catch ex As Exception
		End Try
		result = 0
		Return False
	End Function

	Public Shared Function DecimalTryParse(ByVal input As String, ByRef result As Decimal) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))
			If Not lib_Math.IsDecimal(input) Then Throw New ArgumentOutOfRangeException(NameOf(input))

			result = Decimal.Parse(input, CultureInfo.InvariantCulture)
			Return True
		Catch ex As Exception
		End Try
		result = Nothing
		Return False
	End Function

	Public Shared Function DecimalTryParse(ByVal input As Double, ByRef result As Decimal) As Boolean
		Try
			' CDec throws for NaN, infinities and values beyond the Decimal range, so those inputs
			' return False with result Nothing (zero).
			result = CDec(input)
			Return True
		Catch ex As Exception
		End Try
		result = Nothing
		Return False
	End Function

	Public Shared Function IntegerTryParse(ByVal input As String, ByRef result As Integer) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))
			If Not lib_Math.IsInteger(input) Then Throw New ArgumentOutOfRangeException(NameOf(input))

			' A value that passes IsInteger but does not fit in Int32, such as "3000000000", makes
			' Integer.Parse throw; the failure value is Integer.MinValue.
			result = Integer.Parse(input, CultureInfo.InvariantCulture)
			Return True
		Catch ex As Exception
		End Try
		result = Integer.MinValue
		Return False
	End Function

	Public Shared Function SingleTryParse(ByVal input As String, ByRef result As Single) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))
			If Not lib_Math.IsDecimal(input) Then Throw New ArgumentOutOfRangeException(NameOf(input))

			result = Single.Parse(input, CultureInfo.InvariantCulture)
			Return True
		Catch ex As Exception
		End Try
		' A failed Single parse leaves result at Integer.MinValue converted to Single.
		result = Integer.MinValue
		Return False
	End Function

	Public Shared Function LongTryParse(ByVal input As String, ByRef result As Long) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))
			' The text is lowercased, so the suffix tests below accept "K" and "k" alike.
			input = input.ToLower

			If input.EndsWith("da") OrElse input.EndsWith("h") OrElse input.EndsWith("k") OrElse input.EndsWith("m") OrElse input.EndsWith("b") OrElse input.EndsWith("g") OrElse input.EndsWith("t") Then
				' e.g. 1da, 2h, 3k, 4.1m, 5.2b, 6.4g, 7t
				Dim placeholder As String = Nothing
				Dim multiplier As Long = 0
				' "da" is tested first so a deca suffix is never taken for another unit; for
				' example "1da" gives 10 and "2h" gives 200.
				If input.EndsWith("da") Then
					placeholder = "da"
					multiplier = 10
				ElseIf input.EndsWith("h") Then
					placeholder = "h"
					multiplier = 100
				ElseIf input.EndsWith("k") Then
					placeholder = "k"
					multiplier = 1000
				ElseIf input.EndsWith("m") Then
					placeholder = "m"
					multiplier = 1000000
				ElseIf input.EndsWith("b") Then
					placeholder = "b"
					multiplier = 1000000000
				ElseIf input.EndsWith("g") Then
					placeholder = "g"
					multiplier = 1000000000
				ElseIf input.EndsWith("t") Then
					placeholder = "t"
					multiplier = 1000000000000
				End If
				' Every occurrence of the suffix letters is removed before the number is parsed,
				' not just the trailing one.
				input = input.Replace(placeholder, "")
				Dim number As Double
				If Not DoubleTryParse(input, number) Then Throw New FormatException("Failed to parse number")
				' Example: "4.1m" becomes "4.1", DoubleTryParse gives 4.1, and 4.1 × 1000000
				' rounds through CLng to 4100000; a result above Long's range makes CLng throw, so
				' the call returns False.
				result = CLng(number * multiplier)
			ElseIf input.Contains(".") Then
				' Without a suffix, a decimal point truncates: "12.7" splits into {"12","7"} and
				' gives 12, while "1.2.3" has three parts and fails with result 0.
				Dim parts As String() = input.Split(".")
				If parts Is Nothing OrElse parts.Length <> 2 Then Throw New FormatException()
				result = Long.Parse(parts(0))
			ElseIf input.Contains(",") Then
				' A comma is treated the same way, so "12,7" gives 12; Long.Parse here uses the
				' current culture, not the invariant one.
				Dim parts As String() = input.Split(",")
				If parts Is Nothing OrElse parts.Length <> 2 Then Throw New FormatException()
				result = Long.Parse(parts(0))
			Else
				result = Long.Parse(input)
			End If
			Return True
		Catch ex As Exception
		End Try
		result = 0
		Return False
	End Function

	Public Shared Function DateTryParse(ByVal input As String, ByRef result As Date) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))

			' Date.Parse uses invariant culture; on failure result is Nothing, which is
			' Date.MinValue.
			result = Date.Parse(input, CultureInfo.InvariantCulture)
			Return True
		Catch ex As Exception
		End Try
		result = Nothing
		Return False
	End Function

	Public Shared Function DateTryParse(ByVal input As String, format As String, ByRef result As Date) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))
			If String.IsNullOrWhiteSpace(format) Then Throw New ArgumentNullException(NameOf(format))

			' ParseExact requires the whole trimmed input to match format exactly under invariant
			' culture.
			result = Date.ParseExact(input, format, CultureInfo.InvariantCulture)
			Return True
		Catch ex As Exception
		End Try
		result = Nothing
		Return False
	End Function

	Public Shared Function GuidTryParse(ByVal input As String, ByRef result As Guid) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))

			' On failure result is Guid.Empty.
			result = Guid.Parse(input)
			Return True
		Catch ex As Exception
		End Try
		result = Guid.Empty
		Return False
	End Function

	Public Shared Function UriTryParse(ByVal input As String, ByRef result As Uri) As System.Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))

			' This second trim also strips ordinary whitespace that LineChars may have left.
			input = input.Trim

			Try
				' The constructor accepts only absolute URIs; relative text throws here and falls
				' through to the scheme-prefix retry.
				result = New Uri(input) : Return True
			Catch ex As Exception
			End Try


			If Not input.Contains("://") Then input = "https://" + input

			If Uri.TryCreate(input, UriKind.Absolute, result) = True AndAlso result.Host IsNot Nothing Then
				Return True
			End If
		Catch ex As Exception
		End Try
		result = Nothing
		Return False
	End Function

	Public Shared Function EmailTryParse(ByVal input As String, ByRef result As System.Net.Mail.MailAddress) As System.Boolean
		Try
			' This overload lowercases the address before building MailAddress, unlike
			' MailAddressTryParse, which keeps the original case.
			input = input?.Trim(lib_Utils.LineChars).ToLower
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))

			result = New System.Net.Mail.MailAddress(input)
			Return True
		Catch ex As Exception
		End Try
		result = Nothing
		Return False
	End Function

	Public Shared Function VersionTryParse(ByVal input As String, ByRef result As Version) As System.Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))

			result = Version.Parse(input)
			Return True
		Catch ex As Exception
		End Try
		result = Nothing
		Return False
	End Function

	Public Shared Function DirectoryInfoTryParse(ByVal input As String, ByRef result As IO.DirectoryInfo) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			' No blank check is made here; a Nothing input makes the DirectoryInfo constructor
			' throw, and the method returns False. The directory is not required to exist.
			result = New IO.DirectoryInfo(input)
			Return True
		Catch ex As Exception
		End Try
		result = Nothing
		Return False
	End Function

	Public Shared Function FileInfoTryParse(ByVal s As String, ByRef result As IO.FileInfo) As Boolean
		Try
			' The path is used as given, without the LineChars trim the other methods apply.
			result = New IO.FileInfo(s)
			Return True
		Catch ex As Exception
		End Try
		result = Nothing
		Return False
	End Function

	Public Shared Function IPAddressTryParse(input As String, ByRef result As System.Net.IPAddress) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))

			' On failure result is Nothing.
			result = IPAddress.Parse(input)
			Return True
		Catch ex As Exception
		End Try
		result = Nothing
		Return False
	End Function

	Public Shared Function ColorTryParse(ByVal input As String, ByRef result As Color) As Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))

			' A plain integer is read as a packed ARGB value; for example "-16777216" is
			' 0xFF000000, which is opaque black.
			If lib_Math.IsInteger(input) Then
				Dim argb As Integer
				If Integer.TryParse(input.Trim, argb) Then
					result = Color.FromArgb(argb)
					Return True
				End If
			End If

			Dim segments As String() = Nothing

			' Only the first separator found in this priority order is used, so "255,0.5,0" splits
			' on commas and the ".5" segment then fails Byte.TryParse.
			If input.IndexOf(",") >= 0 Then
				segments = input.Split(",")
			ElseIf input.IndexOf(".") >= 0 Then
				segments = input.Split(".")
			ElseIf input.IndexOf(";") >= 0 Then
				segments = input.Split(";")
			ElseIf input.IndexOf(":") >= 0 Then
				segments = input.Split(":")
			ElseIf input.IndexOf("_") >= 0 Then
				segments = input.Split("_")
			ElseIf input.IndexOf("-") >= 0 Then
				segments = input.Split("-")
			ElseIf input.IndexOf("'") >= 0 Then
				segments = input.Split("'")
			End If


			If segments IsNot Nothing Then
				' Three parts are read as R,G,B with full alpha, for example "255;0;0" is red;
				' four parts put alpha first, as in "128,255,0,0".
				If segments.Length = 3 Then
					Dim r As Byte = Nothing
					Dim g As Byte = Nothing
					Dim b As Byte = Nothing
					If Byte.TryParse(segments(0).Trim, r) AndAlso Byte.TryParse(segments(1).Trim, g) AndAlso Byte.TryParse(segments(2).Trim, b) Then
						result = Color.FromArgb(r, g, b)
						If result <> Color.Empty Then Return True
					End If
				ElseIf segments.Length = 4 Then
					Dim a As Byte = Nothing
					Dim r As Byte = Nothing
					Dim g As Byte = Nothing
					Dim b As Byte = Nothing
					If Byte.TryParse(segments(0).Trim, a) AndAlso Byte.TryParse(segments(1).Trim, r) AndAlso Byte.TryParse(segments(2).Trim, g) AndAlso Byte.TryParse(segments(3).Trim, b) Then
						result = Color.FromArgb(a, r, g, b)
						If result <> Color.Empty Then Return True
					End If
				End If
			End If

			'alle anderen varianten schauen, ob es sich vielleicht um eine bekannte Farbe handelt....
			Try
				Dim known As KnownColor
				' Enum.TryParse matches KnownColor member names, so "Red" succeeds here before
				' Color.FromName is tried.
				If [Enum].TryParse(input, known) Then
					result = Color.FromKnownColor(known)
					If result <> Color.Empty Then Return True
				End If

			Catch exkc As Exception
			End Try

			Try
				result = Color.FromName(input)
				' FromName returns a color for any name, so IsKnownColor is what separates real
				' names from unrecognised text.
				If result.IsKnownColor Then Return True
			Catch exkc As Exception
			End Try

		Catch ex As Exception
		End Try
		' Color.Empty is the failure value after every route above has failed.
		result = Color.Empty
		Return False
	End Function

	Public Shared Function ColorParse(ByVal input As String) As Color
		Try
			Dim parsed As Color
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))

			' Failure is converted to an exception only to reach the shared exit, so callers get
			' Color.Empty and cannot tell it apart from an explicit empty color.
			If ColorTryParse(input, parsed) = False Then Throw New FormatException
			Return parsed
		Catch ex As Exception
		End Try
		Return Color.Empty
	End Function

	Public Shared Function MailAddressTryParse(ByVal input As String, ByRef result As System.Net.Mail.MailAddress) As System.Boolean
		Try
			input = input?.Trim(lib_Utils.LineChars)
			If String.IsNullOrWhiteSpace(input) Then Throw New ArgumentNullException(NameOf(input))

			' MailAddress throws on a malformed address, which turns into False with result
			' Nothing.
			result = New System.Net.Mail.MailAddress(input)
			Return True
		Catch ex As Exception
		End Try
		result = Nothing
		Return False
	End Function

End Class
