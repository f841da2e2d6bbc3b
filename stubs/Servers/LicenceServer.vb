' Stands in for: the licence/registration server, {Website}/{name}/{major}/files/action.php
' (obj_AppInfo.ProductFiles & "/action.php"). The library posts form fields with "Action":
'   FILE_DOWNLOAD (obj_License.DownloadLicenseFromRemoteServer: AccessId, Timestamp, DeviceId, FileName)
'   FILE_UPLOAD   (obj_License.UploadFileToServer: AccessId, Timestamp, Email, DeviceId, FileName, FileData)
'   CODE_REQUEST  (wf_UserRegistration.RequestRegistrationCode: AccessId, Timestamp, Email, DeviceId, Name, Organization)
'   CODE_CHECK    (wf_UserRegistration.VerifyCodeAndActivate: AccessId, Timestamp, Email, DeviceId, Code)
' This stand-in ALWAYS refuses: no licence is ever found, no code is ever valid, no upload is
' ever accepted, and no key is ever produced.

Public Class LicenceServer

    ''' <summary>The reply text for one posted form; note gets a short line for the log.</summary>
    Public Function Answer(form As List(Of KeyValuePair(Of String, String)), ByRef note As String) As String
        Dim action As String = HttpServer.Field(form, "Action").Trim().ToUpperInvariant()
        note = $"action={action} AccessId={HttpServer.Field(form, "AccessId")} Email={HttpServer.Field(form, "Email")} DeviceId={HttpServer.Field(form, "DeviceId")}"
        Select Case action
            Case "FILE_DOWNLOAD"
                ' obj_License checks for exactly this text (Trim) -> FileUnreachable -> RegistrationRequired.
                Return "LICENSE_NOT_FOUND"
            Case "FILE_UPLOAD"
                ' obj_License only accepts a reply containing FILE_UPLOADED: never sent.
                Return "UPLOAD_REFUSED"
            Case "CODE_REQUEST"
                ' wf_UserRegistration goes on to the code step on exactly CODE_SENT.
                Return "CODE_SENT"
            Case "CODE_CHECK"
                ' wf_UserRegistration shows "Invalid or expired code." on INVALID_CODE.
                Return "INVALID_CODE"
            Case Else
                Return "UNKNOWN_ACTION"
        End Select
    End Function

End Class

