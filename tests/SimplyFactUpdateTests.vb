Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Win32
Imports Xunit

Public Class SimplyFactUpdateTests

    <Fact>
    Public Sub Start_OpensTheMainWindow()
        ' Removes the settings key, so the window's start reads no stored values.
        WriteSettings(Nothing)
        Run(Sub()
                ' The generated application class is not public, so it is built by reflection and
                ' asked to create its main form as the program's start does.
                Dim appType As Type = GetType(SimplyFactUpdate).Assembly.GetType("SimplyFactUpdater.My.MyApplication")
                Dim app As Object = Activator.CreateInstance(appType, True)
                appType.GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
                Using window As Form = appType.GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app)
                    window.Show()
                    ' Lets the window handle its pending messages, Load included, before its state
                    ' is read.
                    Application.DoEvents()
                    Assert.Equal("SimplyFact Updater", window.Text)
                    Assert.NotNull(window.Icon)
                    Assert.Equal(New Drawing.Size(122, 112), CType(window.Controls("PictureBox1"), PictureBox).Image.Size)
                    Assert.True(ButtonOf(window, "btnCheckUpdate").Enabled)
                    Assert.False(ButtonOf(window, "btnInstall").Enabled)
                End Using
            End Sub)
    End Sub

    <Theory>
    <InlineData(Nothing, "Registry is not set for: HKEY_CURRENT_USER\SOFTWARE\Bumper.be\SimplyFact.")>
    <InlineData("", "Unregistered version, ")>
    <InlineData("not the key's hash", "Invalid hashcheck on registration key, ")>
    Public Sub CheckForUpdate_StopsAtTheRegistrationCheck(ByVal hash As String, ByVal expected As String)
        ' Nothing leaves the settings key absent; the other cases write a key with a DownloadUrl
        ' that serves nothing and a hash that is empty or does not match.
        WriteSettings(If(hash Is Nothing, Nothing, New Dictionary(Of String, String) From {{"DownloadUrl", "file:///nowhere/"}, {"hash", hash}}))
        ' Starts True, so the assertion shows that the button was read as disabled after the
        ' click.
        Dim installEnabled As Boolean = True
        Dim texts As List(Of String) = Run(
            Sub()
                Using window As SimplyFactUpdate = ShowWindow()
                    ' PerformClick runs the handler on this window thread; Run closes and records
                    ' the message boxes it raises, and the first text tells which check stopped
                    ' it.
                    ButtonOf(window, "btnCheckUpdate").PerformClick()
                    installEnabled = ButtonOf(window, "btnInstall").Enabled
                End Using
            End Sub)
        Assert.StartsWith(expected, texts(0))
        Assert.False(installEnabled)
    End Sub

    <Fact>
    Public Sub UnattendedStart_ChecksWithoutTheButton()
        WriteSettings(New Dictionary(Of String, String) From {{"DownloadUrl", "file:///nowhere/"}, {"hash", ""}})
        Dim checkEnabled As Boolean = True
        Dim texts As List(Of String) = Run(
            Sub()
                Using window As SimplyFactUpdate = ShowWindow()
                    ' The second argument asks for the unattended start, which is expected to run
                    ' the check itself and leave the check button disabled.
                    window.StartMe({"SimplyFactUpdater.exe", "true"})
                    checkEnabled = ButtonOf(window, "btnCheckUpdate").Enabled
                End Using
            End Sub)
        Assert.False(checkEnabled)
        Assert.StartsWith("Unregistered version, ", texts(0))
    End Sub

    <Fact>
    Public Sub Install_DownloadsUnzipsIntoInstallPathAndRecordsTheUpdate()
        Dim installPath As String = NewFolder()
        ' Encrypted is "0", so the zip is unzipped as downloaded; each entry's content is its own
        ' name, which the next asserts read back.
        Dim texts As List(Of String) = Install(Serve(MakeZip("readme.txt", "sub/data.txt")), installPath, "0")
        Assert.Equal("readme.txt", File.ReadAllText(Path.Combine(installPath, "readme.txt")))
        Assert.Equal("sub/data.txt", File.ReadAllText(Path.Combine(installPath, "sub", "data.txt")))
        ' A successful install records the _dLastMod value set in Install as the new
        ' LastUpdateDate.
        Assert.Equal(LastModified.ToString(), RecordedUpdate())
        Assert.Equal("Update complete", texts(0))
    End Sub

    <Theory>
    <InlineData("corrupt")>       ' the package is no zip: the unzip fails
    <InlineData("undecryptable")> ' the package can't be decrypted: no unzip is tried
    <InlineData("blocked")>       ' a file in InstallPath stands where the package puts a folder
    Public Sub Install_RecordsNoUpdateWhenItFails(ByVal kind As String)
        Dim installPath As String = NewFolder()
        Dim package() As Byte = Encoding.UTF8.GetBytes("not a zip package") ' no whole cipher block either
        ' For blocked, a valid zip needs the folder sub/inner, but an empty file of that name
        ' already sits there.
        If kind = "blocked" Then
            package = MakeZip("sub/inner/readme.txt")
            Directory.CreateDirectory(Path.Combine(installPath, "sub"))
            File.WriteAllText(Path.Combine(installPath, "sub", "inner"), "")
        End If
        ' Only the undecryptable case asks for decryption, so the corrupt case reaches the unzip
        ' with bytes that are no zip.
        Dim texts As List(Of String) = Install(Serve(package), installPath, If(kind = "undecryptable", "1", "0"))
        ' Install seeded 2020-01-01, and each failure must leave it unchanged.
        Assert.Equal("2020-01-01", RecordedUpdate())
        Assert.DoesNotContain("Update complete", texts)
        ' Only the corrupt case is expected to show an unzip error; the other two must fail
        ' without that message.
        Assert.Equal(kind = "corrupt", texts.Exists(Function(text) text.StartsWith("unzip error: ")))
    End Sub

    <Fact>
    Public Sub Install_RecordsNoUpdateWhenTheDownloadBreaks()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Try
            ' The task serves one connection: it reads the request, answers with a chunked header
            ' and a body that is no valid chunk, then closes, so the download breaks partway.
            Task.Run(
                Sub()
                    Using client As TcpClient = server.AcceptTcpClient()
                        client.GetStream().Read(New Byte(4095) {}, 0, 4096)
                        Dim head() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Transfer-Encoding: chunked" & vbCrLf & vbCrLf & "not a chunk" & vbCrLf)
                        client.GetStream().Write(head, 0, head.Length)
                    End Using
                End Sub)
            Dim texts As List(Of String) = Install("http://127.0.0.1:" & CType(server.LocalEndpoint, IPEndPoint).Port & "/", NewFolder(), "0")
            Assert.Equal("2020-01-01", RecordedUpdate())
            Assert.DoesNotContain("Update complete", texts)
        Finally
            ' Stops listening even when an assertion fails, so the port is freed.
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ContinueInstall_DecryptsThePackageAndSkipsEntriesOutsideTheFolder()
        Dim password As String = "Secret12"
        ' A random name, so a file left by an earlier run can't satisfy or spoil the final check.
        Dim escaped As String = "escaped-" & Path.GetRandomFileName()
        Dim package As String = Path.Combine(NewFolder(), "package.bin")
        ' Eight UTF-16 characters give 16 bytes, used as both key and IV: a 128-bit key and the
        ' 16-byte IV of Rijndael's default 128-bit block.
        Dim key() As Byte = New UnicodeEncoding().GetBytes(password)
        ' Leaving the Using block closes the CryptoStream, which writes the padded last block
        ' before the updater reads the file.
        Using rijndael As New RijndaelManaged(), output As New FileStream(package, FileMode.Create),
              crypto As New CryptoStream(output, rijndael.CreateEncryptor(key, key), CryptoStreamMode.Write)
            ' The ../ entry would land beside installPath, which NewFolder puts in the temp
            ' folder; the last assert checks that it did not.
            Dim zip() As Byte = MakeZip("readme.txt", "../" & escaped)
            crypto.Write(zip, 0, zip.Length)
        End Using
        Dim installPath As String = NewFolder()
        WriteSettings(New Dictionary(Of String, String) From {
            {"DownloadUrl", "file:///nowhere/"}, {"InstallPath", installPath & "\"}, {"Encrypted", "1"}, {"Password", password}})
        Run(Sub()
                Using window As SimplyFactUpdate = ShowWindow()
                    ' ReadRegistry loads the settings into the window, and the package file is
                    ' handed over directly, so no download happens.
                    CallMember(window, "ReadRegistry")
                    SetField(window, "_sEncryptedFile", package)
                    window.ContinueInstall()
                End Using
            End Sub)
        Assert.Equal("readme.txt", File.ReadAllText(Path.Combine(installPath, "readme.txt")))
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), escaped)))
    End Sub

    ''' <summary>
    ''' A fixed date, so a successful install can be checked by the exact LastUpdateDate it records.
    ''' </summary>
    Private Shared ReadOnly LastModified As New Date(2026, 12, 1, 8, 30, 0)

    ''' <summary>Install past the licence check, as Check for update leaves the window; returns the message boxes' texts.</summary>
    Private Shared Function Install(ByVal downloadUrl As String, ByVal installPath As String, ByVal encrypted As String) As List(Of String)
        ' LastUpdateDate starts at 2020-01-01, so a failed install shows by leaving it unchanged;
        ' InstallPath gets a trailing backslash.
        WriteSettings(New Dictionary(Of String, String) From {
            {"DownloadUrl", downloadUrl}, {"InstallPath", installPath & "\"},
            {"Encrypted", encrypted}, {"Password", "Secret12"}, {"LastUpdateDate", "2020-01-01"}})
        ' Declared outside the lambda, so the window can be checked after its thread has finished.
        Dim window As SimplyFactUpdate = Nothing
        Dim texts As List(Of String) = Run(
            Sub()
                window = ShowWindow()
                CallMember(window, "ReadRegistry")
                SetField(window, "_dLastMod", LastModified) ' as Check for update sets it
                CallMember(window, "doInstall")
            End Sub)
        ' Each install, whether it succeeds or fails, is expected to close the window.
        Assert.True(window.IsDisposed)
        Return texts
    End Function

    ''' <summary>An update server's folder holding the package; returns it as DownloadUrl.</summary>
    Private Shared Function Serve(ByVal package() As Byte) As String
        ' A local folder plays the server: the package sits at updates/SimplyFact.zip beneath the
        ' returned file URL, whose trailing slash marks it as a folder.
        Dim server As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(server, "updates"))
        File.WriteAllBytes(Path.Combine(server, "updates", "SimplyFact.zip"), package)
        Return New Uri(server).AbsoluteUri & "/"
    End Function

    Private Shared Function RecordedUpdate() As String
        ' OpenSubKey returns Nothing when the key is missing, so this is called only after Install
        ' has written the settings.
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsKey)
            Return CStr(key.GetValue("LastUpdateDate"))
        End Using
    End Function

    ''' <summary>A zip package whose entries hold their own names.</summary>
    Private Shared Function MakeZip(ParamArray names() As String) As Byte()
        Using memory As New MemoryStream()
            ' Closing the ZipOutputStream writes the zip's central directory; ToArray still works
            ' after the MemoryStream is closed along with it.
            Using zip As New ZipOutputStream(memory)
                For Each name As String In names
                    zip.PutNextEntry(New ZipEntry(name))
                    Dim data() As Byte = Encoding.UTF8.GetBytes(name)
                    zip.Write(data, 0, data.Length)
                Next
            End Using
            Return memory.ToArray()
        End Using
    End Function

End Class
