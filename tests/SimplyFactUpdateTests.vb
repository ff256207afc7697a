Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Win32
Imports Xunit

Public Class SimplyFactUpdateTests

    <Fact>
    Public Sub Start_OpensTheMainWindow()
        WriteSettings(Nothing)
        Run(Sub()
                Dim appType As Type = GetType(SimplyFactUpdate).Assembly.GetType("SimplyFactUpdater.My.MyApplication")
                Dim app As Object = Activator.CreateInstance(appType, True)
                appType.GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
                Using window As Form = appType.GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app)
                    window.Show()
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
        WriteSettings(If(hash Is Nothing, Nothing, New Dictionary(Of String, String) From {{"DownloadUrl", "file:///nowhere/"}, {"hash", hash}}))
        Dim installEnabled As Boolean = True
        Dim texts As List(Of String) = Run(
            Sub()
                Using window As SimplyFactUpdate = ShowWindow()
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
                    window.StartMe({"SimplyFactUpdater.exe", "true"})
                    checkEnabled = ButtonOf(window, "btnCheckUpdate").Enabled
                End Using
            End Sub)
        Assert.False(checkEnabled)
        Assert.StartsWith("Unregistered version, ", texts(0))
    End Sub

    <Fact>
    Public Sub Install_DownloadsUnzipsIntoInstallPathAndRecordsTheUpdate()
        Dim server As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(server, "updates"))
        File.WriteAllBytes(Path.Combine(server, "updates", "SimplyFact.zip"), MakeZip("readme.txt", "sub/data.txt"))
        Dim installPath As String = NewFolder()
        WriteSettings(New Dictionary(Of String, String) From {
            {"DownloadUrl", New Uri(server).AbsoluteUri & "/"}, {"InstallPath", installPath & "\"},
            {"Encrypted", "0"}, {"LastUpdateDate", "2020-01-01"}})
        Dim lastModified As New Date(2026, 12, 1, 8, 30, 0)
        Dim window As SimplyFactUpdate = Nothing
        Dim texts As List(Of String) = Run(
            Sub()
                window = ShowWindow()
                CallMember(window, "ReadRegistry")
                SetField(window, "_dLastMod", lastModified) ' as Check for update sets it
                CallMember(window, "doInstall")
            End Sub)
        Assert.Equal("readme.txt", File.ReadAllText(Path.Combine(installPath, "readme.txt")))
        Assert.Equal("sub/data.txt", File.ReadAllText(Path.Combine(installPath, "sub", "data.txt")))
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsKey)
            Assert.Equal(lastModified.ToString(), key.GetValue("LastUpdateDate"))
        End Using
        Assert.True(window.IsDisposed)
        Assert.Equal("Update complete", texts(0))
    End Sub

    <Fact>
    Public Sub ContinueInstall_DecryptsThePackageAndSkipsEntriesOutsideTheFolder()
        Dim password As String = "Secret12"
        Dim escaped As String = "escaped-" & Path.GetRandomFileName()
        Dim package As String = Path.Combine(NewFolder(), "package.bin")
        Dim key() As Byte = New UnicodeEncoding().GetBytes(password)
        Using rijndael As New RijndaelManaged(), output As New FileStream(package, FileMode.Create),
              crypto As New CryptoStream(output, rijndael.CreateEncryptor(key, key), CryptoStreamMode.Write)
            Dim zip() As Byte = MakeZip("readme.txt", "../" & escaped)
            crypto.Write(zip, 0, zip.Length)
        End Using
        Dim installPath As String = NewFolder()
        WriteSettings(New Dictionary(Of String, String) From {
            {"DownloadUrl", "file:///nowhere/"}, {"InstallPath", installPath & "\"}, {"Encrypted", "1"}, {"Password", password}})
        Run(Sub()
                Using window As SimplyFactUpdate = ShowWindow()
                    CallMember(window, "ReadRegistry")
                    SetField(window, "_sEncryptedFile", package)
                    window.ContinueInstall()
                End Using
            End Sub)
        Assert.Equal("readme.txt", File.ReadAllText(Path.Combine(installPath, "readme.txt")))
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), escaped)))
    End Sub

    ''' <summary>A zip package whose entries hold their own names.</summary>
    Private Shared Function MakeZip(ParamArray names() As String) As Byte()
        Using memory As New MemoryStream()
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
