Imports Microsoft.Win32

Public Class JobTests

    Private ReadOnly control As New InteropWSDLBririlia

    <Fact>
    Public Sub Md5OfAText()
        Assert.Equal("5d41402abc4b2a76b9719d911017c592", control.getMd5Hash("hello"))
    End Sub

    <Fact>
    Public Sub EncryptsAndDecryptsWithTheDayKeyOnly()
        ' The key is the MD5 of the current date written ddMMyyyy.
        Dim dayKey As String = control.getMd5Hash(Format(Now(), "ddMMyyyy"))
        Dim secret As String = control.encrypt_function("two words", "pass", dayKey)
        ' Decoding the Base64 result must not yield the plain text.
        Assert.NotEqual("two words", Text.Encoding.UTF8.GetString(Convert.FromBase64String(secret)))
        Assert.Equal("two words", control.decrypt_function(secret, "pass", dayKey))
        ' A wrong password gives error code 500. A key that is not today's hash gives error code
        ' 154 on both encrypt and decrypt.
        Assert.Equal("error code 500", control.decrypt_function(secret, "other", dayKey))
        Assert.Equal("error code 154", control.encrypt_function("two words", "pass", control.getMd5Hash("01011999")))
        Assert.Equal("error code 154", control.decrypt_function(secret, "pass", "not the key"))
    End Sub

    <Fact>
    Public Sub DeletesOnlyTheAssetsPhotos()
        Dim root As String = NewFolder()
        Directory.CreateDirectory(root & "a/b")
        ' A01 files at three depths with three extensions must go. A010, which shares the prefix,
        ' and A02 must stay, so matching covers all subfolders and the whole base name.
        For Each name As String In {"A01.jpg", "a/A01.png", "a/b/A01.bmp", "a/A010.jpg", "a/b/A02.jpg"}
            File.WriteAllText(root & name, name)
        Next
        Assert.Equal("success", control.DeletePhotoAbsent(root, "A01"))
        ' The names are sorted because GetFiles gives no fixed order across folders.
        Assert.Equal({"A010.jpg", "A02.jpg"}, Directory.GetFiles(root, "*", SearchOption.AllDirectories).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub ChecksTheConnection()
        Assert.True(control.CheckConnection())
    End Sub

    <Fact>
    Public Sub PingsAnAddress()
        ' Loopback answers locally, so the expected state is Online.
        Assert.Equal("Online", control.cek_koneksi_ip("127.0.0.1"))
    End Sub

    <Fact>
    Public Sub DownloadsAFileAndFollowsItsProgress()
        ' The upper bound 3000000 gives 3,000,001 bytes, and the fixed seed makes the content the
        ' same on every run.
        Dim content(3000000) As Byte
        Dim random As New Random(7)
        random.NextBytes(content)
        Dim port As Integer = FreePort()
        Using server As New Net.HttpListener
            server.Prefixes.Add("http://127.0.0.1:" & port & "/")
            server.Start()
            ' Serves exactly one request and sets the length, so the client can measure progress
            ' against it.
            server.BeginGetContext(Sub(result)
                                       Using response As Net.HttpListenerResponse = server.EndGetContext(result).Response
                                           response.ContentLength64 = content.Length
                                           response.OutputStream.Write(content, 0, content.Length)
                                       End Using
                                   End Sub, Nothing)
            Dim dest As String = NewFolder() & "file.bin"
            ' dl1 returns before the file is complete, so the loops below wait, sharing one
            ' 30-second deadline.
            Assert.True(control.dl1("http://127.0.0.1:" & port & "/file.bin", dest))
            ' The host looks at the progress later, as its timer ticks
            Dim deadline As Date = Now.AddSeconds(30)
            Do Until File.Exists(dest) AndAlso New FileInfo(dest).Length = content.Length OrElse Now > deadline
                ' DoEvents lets work queued to this thread run while the test waits.
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            ' Progress is polled separately because it can reach 100 after the file is already
            ' complete.
            Do Until control.getprogress() = 100 OrElse Now > deadline
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            Assert.Equal(100, control.getprogress())
            Assert.Equal(content, File.ReadAllBytes(dest))
        End Using
    End Sub

    <Fact>
    Public Sub BacksUpAndRestoresACompany()
        Dim home As String = NewFolder()
        For Each folder As String In {"data/C1", "pictures/C1", "backup", "new/C2", "new/pictures/C2"}
            Directory.CreateDirectory(home & folder)
        Next
        File.WriteAllText(home & "data/C1/m_fa.dbf", "assets")
        File.WriteAllText(home & "pictures/C1/0001.jpg", "photo")
        ' Backs up company C1 as backup/week1.FAB, then restores it through temp under the name
        ' C2.
        control.backupall(home & "data/C1", home & "pictures/C1", home & "backup", "week1")
        control.restoreall(home & "backup/week1.FAB", home & "temp/", home & "new", "C2")
        Assert.Equal("assets", File.ReadAllText(home & "new/C2/m_fa.dbf"))
        Assert.Equal("photo", File.ReadAllText(home & "new/pictures/C2/0001.jpg"))
        ' The temporary folder must be gone after the restore.
        Assert.False(Directory.Exists(home & "temp"))
        ' A missing backup folder must raise an exception.
        Assert.ThrowsAny(Of Exception)(Sub() control.backupall(home & "data/C1", home & "pictures/C1", home & "missing", "week2"))
    End Sub

    <Fact>
    Public Sub ZipsAndExtractsAFolder()
        Dim home As String = NewFolder()
        Directory.CreateDirectory(home & "docs/inner")
        File.WriteAllText(home & "docs/inner/note.txt", "kept")
        control.zip("pack", home & "docs", home)
        control.restorezip(home & "pack.zip", home & "out")
        ' The contents of docs land directly under out, without a docs level.
        Assert.Equal("kept", File.ReadAllText(home & "out/inner/note.txt"))
        Assert.ThrowsAny(Of Exception)(Sub() control.zip("pack", home & "docs", home & "missing"))
    End Sub

    <Fact>
    Public Sub TellsWhetherExcelIsInstalled()
        ' Assumes no Excel.Application key at the start. The key created here is removed in
        ' Finally, so the registry ends as it began.
        Assert.False(control.isExcelInstalled())
        Registry.ClassesRoot.CreateSubKey("Excel.Application").Close()
        Try
            Assert.True(control.isExcelInstalled())
        Finally
            Registry.ClassesRoot.DeleteSubKeyTree("Excel.Application")
        End Try
    End Sub

End Class
