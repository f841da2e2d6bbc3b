' Stand-in for String.Split(String, StringSplitOptions) and String.Split(Char, StringSplitOptions),
' which .NET 5+ has and net48 lacks. VB prefers these exact matches over the narrowing instance
' overloads, so the library's calls bind here.
Imports System.Runtime.CompilerServices

Namespace Global.System

    Public Module StringCompat

        <Extension>
        Public Function Split(ivText As String, ivSeparator As String, ivOptions As StringSplitOptions) As String()
            Return ivText.Split(New String() {ivSeparator}, ivOptions)
        End Function

        <Extension>
        Public Function Split(ivText As String, ivSeparator As Char, ivOptions As StringSplitOptions) As String()
            Return ivText.Split(New Char() {ivSeparator}, ivOptions)
        End Function

    End Module

End Namespace
