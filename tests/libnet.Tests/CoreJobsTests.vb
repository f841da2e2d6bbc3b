''' <summary>
''' The lib.net jobs that run without a server: encryption, product addresses, zip, runtime
''' variables, expressions and the user agreement window.
''' </summary>
Public Class CoreJobsTests

    <Fact>
    Public Sub CryptoService_RoundTripsAndRefusesAnotherKey()
        ' err receives the error text of each crypto call, and the first assertion shows it as its
        ' message when encryption returns an empty result.
        Dim err As String = Nothing
        Using crypto As New obj_CryptoService("password", "salt-of-the-app")
            Dim cipher = crypto.EncryptData("Lasts Studio licence", err)
            Assert.False(String.IsNullOrEmpty(cipher), err)
            Assert.NotEqual("Lasts Studio licence", cipher)
            Assert.Equal("Lasts Studio licence", crypto.DecryptData(cipher, err))
            ' This service uses the same salt but another password, so it must not read the
            ' cipher: DecryptData gives Nothing instead of the plain text.
            Using other As New obj_CryptoService("another", "salt-of-the-app")
                Assert.Null(other.DecryptData(cipher, err))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AppInfo_TryParseBuildsTheProductAddresses()
        Dim info As obj_AppInfo = Nothing
        ' TryParse reads "Key=Value" strings. The Website base on the loopback address is what the
        ' product addresses are built on.
        Assert.True(obj_AppInfo.TryParse(New String() {"Type=Commercial", "Id=" & Guid.NewGuid.ToString, "Organization=Org",
                                                       "Name=Lasts Studio", "AppVersion=5.2.1", "Location=" & Path.GetTempPath,
                                                       "AppData=" & Path.GetTempPath, "Website=http://127.0.0.1:8181/"}, info))
        Assert.True(info.IsValid)
        ' The Name value is lower-cased and its space becomes an underscore, and only the major
        ' part 5 of 5.2.1 is kept. This gives "lasts_studio/5/", and "help" or "files" is appended
        ' to the Website base.
        Assert.Equal("http://127.0.0.1:8181/lasts_studio/5/help", info.ProductHelp.AbsoluteUri)
        Assert.Equal("http://127.0.0.1:8181/lasts_studio/5/files", info.ProductFiles.AbsoluteUri)
        ' With no input, TryParse returns False and builds nothing.
        Assert.False(obj_AppInfo.TryParse(Nothing, info))
    End Sub

    <Fact>
    Public Sub Zip_PacksAndUnpacksAFile()
        ' A fresh folder for each run keeps runs apart, and the Finally block removes it with
        ' everything inside.
        Dim work = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "lszip_" & Guid.NewGuid.ToString("N")))
        Try
            Dim input = New FileInfo(Path.Combine(work.FullName, "template.xml"))
            File.WriteAllText(input.FullName, "<template/>")
            ' The True argument deletes the source after packing, as the next checks show; the
            ' archive takes the input's base name with ".zip" in place of ".xml".
            Dim archive = obj_Zip.CompressTo(input, work.CreateSubdirectory("out"), True)
            Assert.NotNull(archive)
            Assert.Equal("template.zip", archive.Name)
            Assert.False(File.Exists(input.FullName))
            Dim target = work.CreateSubdirectory("back")
            Assert.True(obj_Zip.DecompressTo(archive.FullName, target))
            Assert.Equal("<template/>", File.ReadAllText(Path.Combine(target.FullName, "template.xml")))
        Finally
            work.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub RuntimeVariables_ResolveReferencesMathAndIf()
        Dim list As New obj_RuntimeVariableList()
        list.AddOrUpdate("length", "250", True)
        ' MATH evaluates after references are replaced, so 250/2 gives 125.
        list.AddOrUpdate("half", "{MATH:[length]/2}", False)
        ' IF tests half (125) > 100, so the first branch "big" wins; the part after the semicolon
        ' is the ELSE value.
        list.AddOrUpdate("size", "{IF:[half]>100,big;ELSE,small}", False)
        ' An unknown reference such as [missing] resolves to an empty string, so label becomes
        ' "L125-big-".
        list.AddOrUpdate("label", "L[half]-[size]-[missing]", False)
        list.AddOrUpdate("neg", "-3", True)
        ' A negative value is substituted into the expression: 2*-3 gives -6.
        list.AddOrUpdate("twice", "{MATH:2*[neg]}", False)
        ' "=>" is accepted as greater-or-equal here: 125 => 100 gives "big".
        list.AddOrUpdate("alt", "{IF:[half]=>100,big;ELSE,small}", False)
        ' A value that refers to itself drops that reference, so "x[self]y" resolves to "xy".
        list.AddOrUpdate("self", "x[self]y", False)
        ' ping and pong refer to each other. ping resolves to "a" plus pong's "b", and the loop
        ' back to ping is dropped, giving "ab".
        list.AddOrUpdate("ping", "a[pong]", False)
        list.AddOrUpdate("pong", "b[ping]", False)
        list.AddOrUpdate("fixed", "R[fixed]", True)
        ' RuntimeValue is only read after this call computes every entry from the values added
        ' above.
        list.UpdateRuntimeValues()
        Assert.Equal("125", list(list.IndexOf("half")).RuntimeValue)
        Assert.Equal("big", list(list.IndexOf("size")).RuntimeValue)
        ' IndexOf finds a name given with its brackets as well as without.
        Assert.Equal("L125-big-", list(list.IndexOf("[label]")).RuntimeValue)
        Assert.Equal("-6", list(list.IndexOf("twice")).RuntimeValue)
        Assert.Equal("big", list(list.IndexOf("alt")).RuntimeValue)
        Assert.Equal("xy", list(list.IndexOf("self")).RuntimeValue)
        Assert.Equal("ab", list(list.IndexOf("ping")).RuntimeValue)
        Dim text = "[fixed]/[half]"
        ' ReplaceVariables changes text in place. Waiting at most 5 s makes a substitution that
        ' never ends fail the test instead of hanging it.
        Assert.True(Task.Run(Sub() list.ReplaceVariables(text)).Wait(5000))
        ' [fixed] gives "R" because its own reference is dropped, and [half] gives 125.
        Assert.Equal("R/125", text)
        Dim parsed As obj_RuntimeVariableItem = Nothing
        ' The XML round trip keeps the Id, while Clone gets an Id of its own.
        Assert.True(obj_RuntimeVariableItem.ParseXML(list(0).ToXElement, parsed))
        Assert.Equal(list(0).Id, parsed.Id)
        Assert.NotEqual(list(0).Id, list(0).Clone.Id)
    End Sub

    <Fact>
    Public Sub ComputeExpression_HonoursBracketsAndPrecedence()
        ' Multiplication binds first: 3*4 = 12, plus 2 gives 14.
        Assert.Equal(14.0, lib_Math.ComputeExpression("2+3*4"), 6)
        Assert.Equal(20.0, lib_Math.ComputeExpression("(2 + 3) * 4"), 6)
        Assert.Equal(-1.5, lib_Math.ComputeExpression("1.5-3"), 6)
        Assert.Equal(42.0, lib_Math.ComputeExpression("2*3+12*3"), 6)
        ' A minus right after an operator is a sign, so 3*-2 gives -6.
        Assert.Equal(-6.0, lib_Math.ComputeExpression("3*-2"), 6)
        Assert.Equal(35.0, lib_Math.ComputeExpression("(1+2)*11+2"), 6)
        ' The trailing d makes the bracket degrees, so sin of 45+45 = 90 degrees gives 1.
        Assert.Equal(1.0, lib_Math.ComputeExpression("sin(45+45d)"), 6)
        ' Power binds before multiplication: 3^2 = 9, times 2 gives 18.
        Assert.Equal(18.0, lib_Math.ComputeExpression("2*3^2"), 6)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under a culture with a decimal comma, "0.5" must still read as one half.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(3.0, lib_Math.ComputeExpression("2*(0.5+1)"), 6)
            ' Without the d suffix the argument is radians, matching Math.Sin.
            Assert.Equal(Math.Sin(0.5), lib_Math.ComputeExpression("sin(0.5)"), 6)
        Finally
            ' Restoring the thread's culture keeps later code on this thread unaffected.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub UserAgreement_OkOnlyOnceAccepted()
        Using form As New wf_UserAgreement(Nothing, Nothing, New String() {"Line one", "Line two"})
            form.Show()
            ' DoEvents lets the shown window process its pending messages before its controls are
            ' checked.
            Application.DoEvents()
            Assert.Equal(2, form.tbUserAgreement.Lines.Length)
            ' OK stays disabled until the accept box is ticked, while Cancel answers at once.
            Assert.False(form.btOK.Enabled)
            form.btCancel.PerformClick()
            Assert.Equal(DialogResult.Cancel, form.DialogResult)
            form.cbAccept.Checked = True
            Assert.True(form.btOK.Enabled)
            form.btOK.PerformClick()
            Assert.Equal(DialogResult.OK, form.DialogResult)
        End Using
    End Sub

End Class
