' Stand-in for HttpClient.GetByteArrayAsync(String, CancellationToken) and
' HttpContent.ReadAsStreamAsync(CancellationToken), which .NET 5+ has and net48 lacks.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Threading.Tasks

Namespace Global.System.Net.Http

    ''' <summary>
    ''' Unlike .NET, the token cancels only the request or the start of the read, not the reading of
    ''' the body.
    ''' </summary>
    Public Module HttpCompat

        <Extension>
        Public Async Function GetByteArrayAsync(ivClient As HttpClient, ivUri As String, ivToken As CancellationToken) As Task(Of Byte())
            Using response = Await ivClient.GetAsync(ivUri, ivToken)
                response.EnsureSuccessStatusCode()
                Return Await response.Content.ReadAsByteArrayAsync()
            End Using
        End Function

        <Extension>
        Public Function ReadAsStreamAsync(ivContent As HttpContent, ivToken As CancellationToken) As Task(Of Stream)
            ivToken.ThrowIfCancellationRequested()
            Return ivContent.ReadAsStreamAsync()
        End Function

    End Module

End Namespace
