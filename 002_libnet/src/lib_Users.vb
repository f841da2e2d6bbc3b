' Checks whether the current Windows user is in the built-in Administrators role, returning False
' if the principal cannot be obtained or checked.
Imports System.Threading

Public Class lib_Users

    Public Shared Function IsAdmin() As Boolean
        Try
            AppDomain.CurrentDomain.SetPrincipalPolicy(System.Security.Principal.PrincipalPolicy.WindowsPrincipal)
            Return CType(Thread.CurrentPrincipal, System.Security.Principal.WindowsPrincipal).IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
