' Downloads one remote file over HTTP into a local directory, first checking internet access,
' server reachability and file existence through lib_Remote. StartDownloadAsync runs the whole
' chain and records its outcome in DownloadResult, FilePath and ErrorMessage. It raises
' OnProgressChanged after each chunk written and OnDownloadCompleted once at the end. Cancel
' reaches a running download only through the token source created at the start of
' StartDownloadAsync. All instances share one HttpClient.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Threading

Public Class obj_Download
    Implements IDisposable
    Public ReadOnly Property DownloadResult As lib_Remote.eDownloadResult
    Public ReadOnly Property FilePath As FileInfo
    Public ReadOnly Property ErrorMessage As String

    Private _RemoteFile As Uri
    Private _LocalDirectory As DirectoryInfo
    Private _cts As CancellationTokenSource
    ''' <summary>
    ''' Shared, so every instance reuses one client and its connections; Dispose leaves it
    ''' untouched.
    ''' </summary>
    Private Shared ReadOnly _HttpClient As New HttpClient()

    Public Event OnProgressChanged(ByVal ovBytesReceived As Long, ByVal ovTotalBytes As Long, ByVal ovPercentage As Double)
    Public Event OnDownloadCompleted(ByVal ovResult As lib_Remote.eDownloadResult, ByVal ovLocalFile As FileInfo, ByVal ovErrorMessage As String)
    Public Sub New(ivRemoteFile As Uri, ivLocalDirectory As DirectoryInfo)
        ' Starts as Error, so reading DownloadResult before any download has finished never shows
        ' success.
        _DownloadResult = lib_Remote.eDownloadResult.Error
        _FilePath = Nothing
        _ErrorMessage = Nothing

        _RemoteFile = ivRemoteFile
        _LocalDirectory = ivLocalDirectory
    End Sub
    Public Sub Cancel()
        _DownloadResult = lib_Remote.eDownloadResult.Cancel
        _cts?.Cancel()
    End Sub

    Private _disposed As Boolean = False
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Frees the token source of the latest StartDownloadAsync call, and nothing if no download
        ' was started.
        If _cts IsNot Nothing Then _cts.Dispose()
        _disposed = True
    End Sub


    Public Async Function StartDownloadAsync() As Task(Of lib_Remote.eDownloadResult)
        Dim lvResult As lib_Remote.eDownloadResult = lib_Remote.eDownloadResult.Error
        ' Created per call, so Cancel has no token to signal until this line has run.
        _cts = New CancellationTokenSource()
        Try
            If _RemoteFile Is Nothing Then Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(_RemoteFile)))
            If _LocalDirectory Is Nothing Then Throw New Exception(String.Format("Argument '{0}'=Nothing", NameOf(_LocalDirectory)))

            ' Check Internet available
            If Await lib_Remote.IsInternetAvailableAsync(My.Settings.InternetProbeServer) = False Then
                lvResult = lib_Remote.eDownloadResult.NoConnection
                Exit Try
            End If

            ' Get Server latency
            Dim lvTimeoutMS As Integer = 2500

            ' The probe result, scaled by ten, becomes the timeout for the later checks and the
            ' header request. For example, 120 ms becomes 1200 and is raised to the 2500 floor,
            ' while 400 ms becomes 4000 and is kept; a negative result also ends at 2500.
            Dim lvLatencyMS As Long = Await lib_Remote.GetServerLatency(My.Settings.LatencyProbeServer, lvTimeoutMS)
            lvLatencyMS *= 10
            If lvLatencyMS < lvTimeoutMS Then lvLatencyMS = lvTimeoutMS

            ' Check Remote server online
            If Await lib_Remote.GetServerLatency(_RemoteFile.Host, CInt(lvLatencyMS)) < 0 Then
                lvResult = lib_Remote.eDownloadResult.ServerUnreachable
                Exit Try
            End If

            ' Check RemoteFile available
            If Await lib_Remote.FileExists(_RemoteFile.AbsoluteUri, CInt(lvLatencyMS)) = False Then
                lvResult = lib_Remote.eDownloadResult.FileUnreachable
                Exit Try
            End If

            ' Check/Create LocalDirectory
            If _LocalDirectory.Exists = False Then
                _LocalDirectory.Create()
                _LocalDirectory.Refresh()
            End If
            If _LocalDirectory.Exists = False Then
                lvResult = lib_Remote.eDownloadResult.FileIOError
                Exit Try
            End If

            ' Check/Delete LocalFile
            Dim lvFilePath As String = IO.Path.Combine(_LocalDirectory.FullName, _RemoteFile.Segments.Last())
            _FilePath = New FileInfo(lvFilePath)
            ' Any existing file is removed first. If it is still present after Refresh, the run
            ' stops with FileIOError and no FilePath.
            If _FilePath.Exists Then
                _FilePath.Delete()
                _FilePath.Refresh()
            End If
            If _FilePath.Exists Then
                lvResult = lib_Remote.eDownloadResult.FileIOError
                _FilePath = Nothing
                Exit Try
            End If

            ' Start download
            Try
                Dim response As HttpResponseMessage
                ' The linked source applies the latency-based limit to the header phase only.
                ' After End Using, the body reads observe only _cts and have no time limit.
                Using lvTimeoutCts As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(_cts.Token)
                    lvTimeoutCts.CancelAfter(TimeSpan.FromMilliseconds(lvLatencyMS))
                    response = Await _HttpClient.GetAsync(_RemoteFile, HttpCompletionOption.ResponseHeadersRead, lvTimeoutCts.Token)
                End Using
                Using response
                    response.EnsureSuccessStatusCode()

                    ' Nothing when the server sends no length. Percentage then stays 0, and the
                    ' total is reported as 0.
                    Dim total = response.Content.Headers.ContentLength
                    Using stream = Await response.Content.ReadAsStreamAsync(_cts.Token)
                        Using file = New FileStream(_FilePath.FullName, FileMode.Create, FileAccess.Write, FileShare.None, 8192, True)
                            ' The bound is the upper index, so the array holds 8193 bytes, and
                            ' reads use buffer.Length.
                            Dim buffer(8192) As Byte
                            Dim read As Integer
                            Dim totalRead As Long = 0

                            Do
                                read = Await stream.ReadAsync(buffer, 0, buffer.Length, _cts.Token)
                                If read = 0 Then Exit Do

                                Await file.WriteAsync(buffer, 0, read, _cts.Token)
                                totalRead += read

                                Dim Percentage As Double = 0
                                If total > 0 Then
                                    ' For example, 4096 bytes read of 16384 gives 25.
                                    Percentage = totalRead / total * 100
                                End If
                                ' Handlers run inside the loop before the next read, so an
                                ' exception from a handler ends the download as DownloadFailed.
                                RaiseEvent OnProgressChanged(totalRead, total.GetValueOrDefault(), Percentage)
                            Loop

                        End Using
                    End Using
                End Using
                lvResult = lib_Remote.eDownloadResult.Success
            Catch ex As OperationCanceledException When _cts.IsCancellationRequested
                ' Only Cancel counts as a cancellation; the header time limit ends below as a
                ' failure.
                lvResult = lib_Remote.eDownloadResult.Cancel
                _FilePath = Nothing
            Catch ex As Exception
                ' Non-success HTTP statuses from EnsureSuccessStatusCode, the header time limit
                ' and stream or file errors end up here.
                lvResult = lib_Remote.eDownloadResult.DownloadFailed
                _FilePath = Nothing
                _ErrorMessage = ex.Message
            End Try
        Catch ex As Exception
            ' Catches the null-argument checks, probe exceptions and directory or delete failures.
            lvResult = lib_Remote.eDownloadResult.Error
            _FilePath = Nothing
            _ErrorMessage = ex.Message
        End Try
        _DownloadResult = lvResult
        ' Each Exit Try jumps here, so the completion event fires once per call whatever the
        ' outcome.
        RaiseEvent OnDownloadCompleted(_DownloadResult, _FilePath, _ErrorMessage)
        Return lvResult
    End Function


End Class
