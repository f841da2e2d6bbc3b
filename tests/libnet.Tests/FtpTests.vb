''' <summary>
''' obj_FluentFTP with the real FluentFTP client against pyftpdlib on 127.0.0.1:2121, user and
''' password "lasts" (.ci/run starts it).
''' </summary>
Public Class FtpTests

    <Fact>
    Public Sub FluentFTP_CreatesUploadsDownloadsRenamesAndDeletes()
        Dim work = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "lsftp_" & Guid.NewGuid.ToString("N")))
        ' A fresh remote folder for each run keeps runs apart on the shared server.
        Dim folder = "/ls_" & Guid.NewGuid.ToString("N")
        Dim err As String = Nothing
        Using crypto As New obj_CryptoService("password", "salt-of-the-app"), anonymous As New obj_FTPSetup("ftp://127.0.0.1", "", "")
            Dim read As obj_FTPSetup = Nothing
            ' The anonymous setup, with empty user and password, is written and read back with the
            ' same crypto service.
            Assert.True(obj_FTPSetup.ParseXML(anonymous.ToXElement(crypto), read, crypto))
        End Using
        Using ftp As New obj_FluentFTP("ftp://127.0.0.1", "lasts", "lasts")
            ' The port is set after construction and before any call that connects.
            ftp.Setup.Port = 2121
            Try
                Assert.True(ftp.DirectoryCreate(err, folder), err)
                Assert.True(ftp.DirectoryExists(err, folder), err)
                ' From here on, file names are taken relative to Setup.Path, the test folder.
                ftp.Setup.Path = folder
                Dim local = New FileInfo(Path.Combine(work.FullName, "last.xml"))
                File.WriteAllText(local.FullName, "<last size=""42""/>")
                Assert.True(ftp.FileUpload(err, local, "last.xml"), err)
                Assert.True(ftp.FileExists(err, "last.xml"), err)
                Dim back = work.CreateSubdirectory("back")
                Assert.True(ftp.FileDownload(err, back, "last.xml"), err)
                Assert.Equal("<last size=""42""/>", File.ReadAllText(Path.Combine(back.FullName, "last.xml")))
                ' ToRemoteLocation turns each file into its remote location from the file's name,
                ' so last.xml becomes renamed.xml in the test folder.
                Assert.True(ftp.FileRename(err, ftp.ToRemoteLocation(local), ftp.ToRemoteLocation(New FileInfo("renamed.xml"))), err)
                Assert.False(ftp.FileExists(err, "last.xml"))
                Assert.True(ftp.FileDelete(err, "renamed.xml"), err)
                Assert.False(ftp.FileExists(err, "renamed.xml"))
                Assert.True(ftp.DirectoryDelete(err, folder), err)
            Finally
                ' Disconnect sits in the Finally block, so the connection is ended even when an
                ' assertion fails.
                ftp.Disconnect(err)
                work.Delete(True)
            End Try
        End Using
    End Sub

End Class
