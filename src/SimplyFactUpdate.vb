Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Win32

Public Class SimplyFactUpdate

    ''' <summary>
    ''' Kept in fields rather than locals because Download opens them and AsynDownload, a separate
    ''' callback, reads from them and closes them at end of stream.
    ''' </summary>
    Private _oWebClient As WebClient
    Private _oStream As Stream
    Private _oFile As FileStream

    ''' <summary>
    ''' Receives each asynchronous read. Its 8192 bytes are reused by every BeginRead in the chain,
    ''' so each chunk must be written to _oFile before the next read is issued.
    ''' </summary>
    Private _DataBuffer(8191) As Byte
    Private _iTotalBytes As Integer
    ''' <summary>
    ''' Size in bytes from the HTTP response of the check step. It is reused later as the byte
    ''' maximum while unzipping and is written back to the registry after a successful install.
    ''' </summary>
    Private _iContentLength As Long

    ''' <summary>
    ''' These delegates let worker-thread code reach Label1 and ProgressBar1 through Me.Invoke,
    ''' because controls may only be touched from the UI thread.
    ''' </summary>
    Public Delegate Sub SetTextInvoke(ByVal text As String)
    Public Delegate Sub ProgressMaxInvoke(ByVal max As Long)
    Public Delegate Sub ProgressValInvoke(ByVal val As Long)
    Public Delegate Sub ProgressPlusInvoke(ByVal val As Long)
    Private Delegate Sub BarInvoker(ByVal byteCount As Integer)

    ''' <summary>
    ''' Any argument exactly equal to "true" starts an unattended check and install, with no prompts
    ''' about availability. GetCommandLineArgs also passes the executable path as the first element,
    ''' which normally never matches.
    ''' </summary>
    Public Sub StartMe(ByVal args As String())
        For Each s As String In args
            If s = "true" Then
                Me.btnCheckUpdate.Enabled = False
                doCheckUpdate(False)
                Exit For
            End If
        Next
    End Sub

    Private Sub SimplyFactUpdate_Load(sender As Object, e As EventArgs) Handles Me.Load
        StartMe(Environment.GetCommandLineArgs)
    End Sub


    ''' <summary>
    ''' The Progress* helpers below are the Invoke targets. ProgressPlus adds to the current value,
    ''' while ProgressVal and ProgressMax replace it.
    ''' </summary>
    Private Sub SetText(ByVal text As String)
        Me.Label1.Text = text
    End Sub

    Private Sub ProgressMax(ByVal max As Long)
        Me.ProgressBar1.Maximum = max
    End Sub

    Private Sub ProgressVal(ByVal val As Long)
        Me.ProgressBar1.Value = val
    End Sub

    Private Sub ProgressPlus(ByVal val As Long)
        Me.ProgressBar1.Value += val
    End Sub

    ''' <summary>
    ''' This runs the same check as doCheckUpdate with stillAsk on. It differs in that a registry
    ''' failure is caught and reported, and the install button is only enabled when the remote file
    ''' differs.
    ''' </summary>
    Private Sub btnCheckUpdate_Click(sender As System.Object, e As System.EventArgs) Handles btnCheckUpdate.Click

        Try
            readRegistry()
        Catch ex As Exception
            Console.WriteLine("unable to registry read: " & ex.ToString())
            MessageBox.Show("Unable to read the registry: " & ex.ToString())
            Return
        End Try
        Console.WriteLine("registry read")

        ' When the registry key is missing, _sDownloadUrl stays Nothing, and VB string comparison
        ' treats Nothing as equal to "", so this catches it.
        If _sDownloadUrl = "" Then
            Console.WriteLine("Registry couldn't be read")
            Return
        End If

        Dim valid As Boolean = False


        Try
            valid = checkOnValidity()
        Catch ex As Exception
            Console.WriteLine("unable to check validity: " & ex.ToString())
            MessageBox.Show("Unable to check validity: " & ex.ToString())
        End Try
        If Not valid Then
            Return
        End If

        Dim oHttpReq As HttpWebRequest
        Dim oHttpRes As HttpWebResponse

        Try
            ' The request is used only to read the response headers: the response is closed at
            ' once, and ContentLength and LastModified are read from it afterwards.
            oHttpReq = CType(WebRequest.Create(_sDownloadUrl), HttpWebRequest)
            oHttpReq.Credentials = New System.Net.NetworkCredential(_sRegistrationKey, _sRegPassword)
            oHttpRes = CType(oHttpReq.GetResponse(), HttpWebResponse)
            oHttpRes.Close()
        Catch ex As Exception
            MessageBox.Show("Error while downloading: " & ex.Message)
            Return
        End Try
        _iContentLength = oHttpRes.ContentLength

        Dim maxInvoke As New ProgressMaxInvoke(AddressOf ProgressMax)
        ' The maximum is set in kilobytes because DisplayBar divides the running byte count by
        ' 1024. For example, 3,145,728 bytes gives a maximum of 3072.
        Me.Invoke(maxInvoke, _iContentLength \ 1024)

        _dLastMod = oHttpRes.LastModified

        ' LastUpdateDate defaults to Now when absent, so a first run almost never compares equal
        ' and reports an update.
        If _dLastMod = _dLastUpdateDate Then
            MsgBox("No new update is available at this time.")
        Else
            MsgBox("New update is available: " & _dLastMod)
            btnInstall.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' With stillAsk False, as StartMe passes it, a successful check goes straight to doInstall.
    ''' Otherwise the user is told the result and must press Install.
    ''' </summary>
    Private Sub doCheckUpdate(Optional ByVal stillAsk As Boolean = True)

        readRegistry()

        If _sDownloadUrl = "" Then
            Exit Sub
        End If

        If Not checkOnValidity() Then
            Exit Sub
        End If

        Dim oHttpReq As HttpWebRequest
        Dim oHttpRes As HttpWebResponse

        Try
            oHttpReq = CType(WebRequest.Create(_sDownloadUrl), HttpWebRequest)
            oHttpReq.Credentials = New System.Net.NetworkCredential(_sRegistrationKey, _sRegPassword)
            oHttpRes = CType(oHttpReq.GetResponse(), HttpWebResponse)
            oHttpRes.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
        _iContentLength = oHttpRes.ContentLength

        ' When called from Load this is the UI thread, so the else branch sets the maximum
        ' directly.
        If ProgressBar1.InvokeRequired Then
            Dim progressMaxInvoker As New ProgressMaxInvoke(AddressOf ProgressMax)
            Me.Invoke(progressMaxInvoker, _iContentLength \ 1024) ' \1024 convert to Kb
        Else
            ProgressBar1.Maximum = _iContentLength \ 1024
        End If

        _dLastMod = oHttpRes.LastModified
        If stillAsk Then
            If _dLastMod = _dLastUpdateDate Then
                MsgBox("No new update is available at this time.")
            Else
                MsgBox("New update is available: " & _dLastMod)
            End If
            btnInstall.Enabled = True
        Else
            doInstall()
        End If

    End Sub

    Private Sub btnInstall_Click(sender As System.Object, e As System.EventArgs) Handles btnInstall.Click
        doInstall()
    End Sub


    ''' <summary>
    ''' Kills the running application, starts the asynchronous download, then pumps messages until
    ''' the callback chain clears m_stillBusy. Closing the form afterwards triggers RestartProg.
    ''' </summary>
    Private Sub doInstall()

        ' Equal dates mean the server file has not changed since the last install, so continuing
        ' is a reinstall of the same package.
        If _dLastMod = _dLastUpdateDate Then
            If MsgBox("No new update is available at this time.  Reinstall current version?", MsgBoxStyle.YesNo, "Live Update") = MsgBoxResult.No Then
                Exit Sub
            End If
        End If

        ' This must be set before Download starts, since the wait loop below spins until a
        ' callback or ContinueInstall clears it.
        m_stillBusy = True

        Dim oProcs() As Process = Process.GetProcesses
        If Me.Label1.InvokeRequired Then
            Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)
            Me.Invoke(setTextInvoker, "Searching for running processes...")
        Else
            Me.Label1.Text = "Searching for running processes..."
        End If
        For Each oProc As Process In oProcs
            Try
                ' Reading MainModule throws for processes the current user cannot inspect. The
                ' empty Catch skips those and keeps scanning.
                If oProc.MainModule.ModuleName.ToUpper = "SIMPLYFACT.EXE" Then
                    If Me.Label1.InvokeRequired Then

                        Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)

                        Me.Invoke(setTextInvoker, "Killing SimplyFact processes...")
                    Else
                        Me.Label1.Text = "Killing SimplyFact processes..."
                    End If
                    oProc.Kill()
                    ' The two-second pause gives the killed process time to exit before its files
                    ' are overwritten by the copy step.
                    System.Threading.Thread.Sleep(2000)
                End If
            Catch ex As Exception
            End Try
        Next

        btnInstall.Enabled = False

        _iTotalBytes = 0

        If Me.Label1.InvokeRequired Then

            Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)

            Me.Invoke(setTextInvoker, "Downloading...")
        Else
            Me.Label1.Text = "Downloading..."
        End If
        ' GetTempFileName creates an empty file and returns its path. The download then overwrites
        ' that file.
        _sEncryptedFile = Path.GetTempFileName


        ' Download only opens the stream and issues the first BeginRead, then returns. The rest
        ' happens in AsynDownload callbacks, which end by calling ContinueInstall.
        Me.Download(Me._sDownloadUrl, Me._sEncryptedFile)

        ' DoEvents keeps the UI thread processing messages. This lets the callbacks' Me.Invoke
        ' calls run here instead of blocking forever.
        While m_stillBusy
            Application.DoEvents()
        End While

        Me.Close()


    End Sub

    ''' <summary>
    ''' Runs from the last AsynDownload callback, not the UI thread, which is why each label update
    ''' checks InvokeRequired. The steps are decrypt, unzip to a fresh temp folder, copy into the
    ''' install path, delete temporaries, and record the new date.
    ''' </summary>
    Public Sub ContinueInstall()
        Dim sNewFilePath As String
        'decrypt if necessary
        If _sEncrypted = "0" Then
            ' When the Encrypted value is "0", the download is already a zip. Any other value,
            ' including the default 1, routes it through DecryptFile first.
            sNewFilePath = _sEncryptedFile
        Else
            sNewFilePath = Path.GetTempFileName
            If Me.Label1.InvokeRequired Then
                Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)
                Me.Invoke(setTextInvoker, "Decrypting...")
            Else
                Me.Label1.Text = "Decrypting..."
            End If
            Me.DecryptFile(_sPassword, _sEncryptedFile, sNewFilePath)

        End If

        ' A second temp file name is used only to derive a unique folder name. Cutting the
        ' four-character ".tmp" turns "C:\Temp\tmp1A2B.tmp" into "C:\Temp\tmp1A2B".
        Dim sTempDirectory As String = Path.GetTempFileName
        sTempDirectory = sTempDirectory.Substring(0, sTempDirectory.Length - 4)
        If Directory.Exists(sTempDirectory) Then
            Try
                Directory.Delete(sTempDirectory, True)
                Directory.CreateDirectory(sTempDirectory)
            Catch ex As Exception
                MessageBox.Show("directory error: " & ex.Message)
            End Try

        Else
            Directory.CreateDirectory(sTempDirectory)
        End If
        If Me.Label1.InvokeRequired Then
            Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)
            Me.Invoke(setTextInvoker, "Decompressing files...")
        Else
            Me.Label1.Text = "Decompressing files..."
        End If
        Try
            ' On failure, clearing m_stillBusy releases the wait loop in doInstall, which then
            ' closes the form and restarts the application without installing.
            Me.Unzip(sNewFilePath, sTempDirectory)
        Catch ex As Exception
            MessageBox.Show("unzip error: " & ex.Message)
            m_stillBusy = False
            Exit Sub
        End Try
        Try
            Me.MoveFiles(sTempDirectory, _sInstallPath)
            If Me.Label1.InvokeRequired Then

                Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)

                Me.Invoke(setTextInvoker, "Deleting temporary files...")
            Else
                Me.Label1.Text = "Deleting temporary files..."
            End If
            If Directory.Exists(sTempDirectory) Then
                Directory.Delete(sTempDirectory, True)
            End If

            If File.Exists(sNewFilePath) Then
                File.Delete(sNewFilePath)
            End If

            If File.Exists(_sEncryptedFile) Then
                File.Delete(_sEncryptedFile)
            End If

        Catch ex As Exception
            MsgBox("move error: " & ex.Message)
            m_stillBusy = False
            Exit Sub
        End Try


        ' The registry is written only after files are moved and temporaries removed. A move
        ' failure therefore leaves the old date, and the next check still reports an update.
        Me.WriteRegistry()

        If Me.Label1.InvokeRequired Then
            Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)
            Me.Invoke(setTextInvoker, "")
        Else
            Me.Label1.Text = ""
        End If
        ' Clearing this flag ends the DoEvents loop in doInstall. _bUpdateSuccess makes
        ' RestartProg show the completion message.
        m_stillBusy = False
        _bUpdateSuccess = True

    End Sub


#Region "Registry"
    Private Const sRegKey As String = "SOFTWARE\Bumper.be\SimplyFact"
    ''' <summary>
    ''' This is the Last-Modified value of the server file. It is compared with _dLastUpdateDate and
    ''' saved as the new LastUpdateDate after a successful install.
    ''' </summary>
    Private _dLastMod As Date
    Private _sEncryptedFile As String
    Private _sDownloadUrl As String
    Private _dLastUpdateDate As DateTime
    Private _sInstallPath As String
    Private _sPassword As String
    Private _sEncrypted As String
    Private _sRegistrationKey As String
    Private _sFullRegKey As String
    Private _sRegPassword As String
    Private _sRegHash As String


    ''' <summary>
    ''' Loads all settings from the current user's registry key. The URLs, credentials and install
    ''' path used by every later step come from here, so it must run before checkOnValidity or any
    ''' download.
    ''' </summary>
    Private Sub ReadRegistry()
        Dim objKey As Microsoft.Win32.RegistryKey = _
          Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sRegKey, False)
        If Not objKey Is Nothing Then
            _sDownloadUrl = CStr(objKey.GetValue("DownloadUrl"))
            ' Both URLs hang off the stored base. A base B yields B & "registration/" for the key
            ' file and B & "updates/" plus the zip name for the package.
            _sRegistrationUrl = _sDownloadUrl & ("registration/")
            _sDownloadUrl = _sDownloadUrl & ("updates/SimplyFact.zip")
            _sRegHash = CStr(objKey.GetValue("hash"))
            ' GetValue returns the given default when the value is missing, so an absent date
            ' becomes Now and an absent Encrypted becomes 1.
            _dLastUpdateDate = CDate(objKey.GetValue("LastUpdateDate", Now))
            _sInstallPath = CStr(objKey.GetValue("InstallPath"))
            _sPassword = CStr(objKey.GetValue("Password"))
            _sEncrypted = CStr(objKey.GetValue("Encrypted", 1))
            _sRegistrationKey = CStr(objKey.GetValue("installKey", "00000-00000-00000-00000"))
            _sFullRegKey = _sRegistrationKey
            objKey.Close()
            ' The password is derived from the key while it still has its dashes. Only afterwards
            ' are the dashes stripped to form the user name for HTTP credentials.
            _sRegPassword = (New cEncrypt(_sRegistrationKey)).ExitPass()
            ' _sFullRegKey keeps the dashed form because checkOnValidity hashes it together with
            ' the machine name.
            _sRegistrationKey = _sRegistrationKey.Replace("-", "")
            _personalRegistrationUrl = _sRegistrationUrl & (_sRegPassword & ("/"))
        Else
            MsgBox("Registry is not set for: HKEY_CURRENT_USER\SOFTWARE\Bumper.be\SimplyFact.", MsgBoxStyle.Critical)
        End If
        If objKey IsNot Nothing Then
            objKey.Close()
        End If

    End Sub

    Private Sub WriteRegistry()
        Dim objKey As Microsoft.Win32.RegistryKey = _
          Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sRegKey, True)
        If Not objKey Is Nothing Then
            ' The date is stored as text in the current culture's format and parsed back with
            ' CDate by ReadRegistry on the next run.
            objKey.SetValue("LastUpdateDate", _dLastMod.ToString)
            objKey.SetValue("ContentLength", _iContentLength)
            objKey.Close()
        Else
            MsgBox("Registry is not set for: HKEY_CURRENT_USER\SOFTWARE\Bumper.be\SimplyFact.", MsgBoxStyle.Critical)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Extracts each file entry under sDestinationPath and adds its size to a byte-based progress
    ''' bar. Directory entries are skipped, because MakeFolders creates parent folders from the file
    ''' names.
    ''' </summary>
    Private Sub Unzip(ByVal sFilePath As String, ByVal sDestinationPath As String)

        If sFilePath = "" Then Exit Sub

        Dim oEntry As ZipEntry
        Dim oZip As ZipFile

        If ProgressBar1.InvokeRequired Then
            Dim progressMaxInvoker As New ProgressMaxInvoke(AddressOf ProgressMax)
            ' The maximum here is in bytes, unlike the kilobyte scale used during the download.
            Me.Invoke(progressMaxInvoker, _iContentLength)
        Else
            ProgressBar1.Maximum = _iContentLength
        End If

        oZip = New ZipFile(sFilePath)
        For Each oEntry In oZip
            If Not oEntry.IsDirectory Then
                Dim oIS As Stream

                Dim sNewTempFilePath As String
                Dim iLen As Long

                oIS = oZip.GetInputStream(oEntry)
                ' Zip entry names use "/" as separator, so they are converted to "\" to form a
                ' Windows path under the destination.
                sNewTempFilePath = sDestinationPath & "\" & oEntry.Name.Replace("/", "\")
                ' Entries whose resolved path falls outside the destination are skipped. For
                ' example, "../x.dll" under "C:\t\out" resolves to "C:\t\x.dll".
                If Not Me.IsInsideFolder(sNewTempFilePath, sDestinationPath) Then
                    Continue For
                End If
                ' MakeFolders gets the raw entry name because it splits on "/".
                Me.MakeFolders(oEntry.Name, sDestinationPath)
                iLen = Me.MakeFile(oIS, sNewTempFilePath)
                ' ProgressBar rejects a Value above Maximum, so a file that would push it past the
                ' content length is not counted.
                If _iContentLength > ProgressBar1.Value + iLen Then
                    If ProgressBar1.InvokeRequired Then

                        Dim progressPlusInvoker As New ProgressPlusInvoke(AddressOf ProgressPlus)

                        Me.Invoke(progressPlusInvoker, iLen)
                    Else
                        ProgressBar1.Value += iLen
                    End If

                End If
            End If
        Next

        oZip.Close()

        If ProgressBar1.InvokeRequired Then

            Dim progressValInvoker As New ProgressValInvoke(AddressOf ProgressVal)

            Me.Invoke(progressValInvoker, 0)
        Else
            ProgressBar1.Value = 0
        End If

    End Sub

    ''' <summary>
    ''' Both paths are normalised with GetFullPath, so ".." segments are resolved before comparing.
    ''' The base gets exactly one trailing separator, so "C:\out" does not accept "C:\outside\a".
    ''' The comparison ignores case, as Windows paths do.
    ''' </summary>
    Private Function IsInsideFolder(ByVal sPath As String, ByVal sFolderPath As String) As Boolean
        Dim sBase As String = Path.GetFullPath(sFolderPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Creates every parent folder of an entry, one prefix at a time. For "a/b/c.txt" the loop
    ''' creates "a" and then "a\b", and stops when no further "/" is found.
    ''' </summary>
    Private Sub MakeFolders(ByVal sFilePath As String, ByVal sFolderPath As String)
        Dim iIndex As Integer
        iIndex = sFilePath.IndexOf("/")

        Do While iIndex <> -1
            Dim sFolderName As String
            sFolderName = sFilePath.Substring(0, iIndex)
            iIndex = sFilePath.IndexOf("/", iIndex + 1)

            Dim sNewFolderPath As String
            sNewFolderPath = sFolderPath & "\" & sFolderName.Replace("/", "\")

            If Not Directory.Exists(sNewFolderPath) Then
                Directory.CreateDirectory(sNewFolderPath)
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Copies the stream to a new file in 2048-byte reads and returns the number of bytes written.
    ''' Unzip adds this to the progress bar.
    ''' </summary>
    Private Function MakeFile(ByRef oStream As Stream, ByVal sTempFilePath As String) As Long

        Dim oFile As FileStream
        Dim iTotalBytes As Long

        oFile = File.OpenWrite(sTempFilePath)

        Dim iByteRead As Integer
        Dim iByteSize As Integer

        iByteSize = 2048

        ' VB array bounds are inclusive, so this allocates 2049 bytes. Reads still request 2048.
        Dim oBytes(iByteSize) As Byte

        While True
            ' Read may return fewer bytes than asked, so only iByteRead bytes are written. A
            ' return of 0 means the entry stream is finished.
            iByteRead = oStream.Read(oBytes, 0, iByteSize)

            If iByteRead <= 0 Then
                Exit While
            End If
            oFile.Write(oBytes, 0, iByteRead)

            iTotalBytes += iByteRead

        End While

        oFile.Close()

        Return iTotalBytes

    End Function
    ''' <summary>
    ''' Opens the authenticated stream and the output file, then issues the first asynchronous read
    ''' and returns at once. AsynDownload continues the transfer.
    ''' </summary>
    Private Sub Download(ByVal sUrl As String, ByVal sFilePath As String)

        _oWebClient = New WebClient()
        _oWebClient.Credentials = New System.Net.NetworkCredential(_sRegistrationKey, _sRegPassword)
        _oStream = _oWebClient.OpenRead(sUrl)
        _oFile = New FileStream(sFilePath, FileMode.Create)
        ' The callback re-issues BeginRead itself, so one read is outstanding at a time and chunks
        ' are written in order.
        _oStream.BeginRead(_DataBuffer, 0, _DataBuffer.Length, AddressOf AsynDownload, Nothing)

    End Sub

    ''' <summary>
    ''' Each call completes one read. A result of 0 means end of stream: it closes everything and
    ''' hands off to ContinueInstall on this same callback thread. Otherwise it writes the chunk,
    ''' updates the bar and starts the next read.
    ''' </summary>
    Private Sub AsynDownload(ByVal ar As System.IAsyncResult)

        Try
            Dim iReadSize As Integer = _oStream.EndRead(ar)

            If iReadSize < 1 Then

                'End of download
                _oStream.Close()
                _oFile.Close()
                _oWebClient.Dispose()
                If ProgressBar1.InvokeRequired Then

                    Dim progressValInvoker As New ProgressValInvoke(AddressOf ProgressVal)

                    Me.Invoke(progressValInvoker, 0)
                Else
                    ProgressBar1.Value = 0
                End If

                Me.ContinueInstall()


                Exit Sub
            End If

            ' The running total is passed to DisplayBar, which converts it to kilobytes.
            _iTotalBytes += iReadSize
            _oFile.Write(_DataBuffer, 0, iReadSize)
            Dim displayBarInvoker As New BarInvoker(AddressOf DisplayBar)

            ' Invoke waits until the UI thread has run DisplayBar. This works only because
            ' doInstall is pumping messages with DoEvents.
            Me.Invoke(displayBarInvoker, _iTotalBytes)

            _oStream.BeginRead(_DataBuffer, 0, _DataBuffer.Length, AddressOf AsynDownload, Nothing)

        Catch ex As Exception
            MsgBox(ex.Message)
            ' Any failure ends the chain, because no further BeginRead is issued. Clearing the
            ' flag lets doInstall stop waiting and close the form.
            m_stillBusy = False
        End Try

    End Sub
    Private Sub DisplayBar(ByVal byteCount As Integer)
        ' The value is only moved while it stays below the kilobyte maximum. For example,
        ' 2,500,000 bytes gives 2441, which is shown only if the maximum is above 2441.
        If ProgressBar1.Maximum > (byteCount \ 1024) Then

            If ProgressBar1.InvokeRequired Then

                Dim progressValInvoker As New ProgressValInvoke(AddressOf ProgressVal)

                Me.Invoke(progressValInvoker, (byteCount \ 1024))
            Else
                ProgressBar1.Value = (byteCount \ 1024)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Decrypts a file with RijndaelManaged defaults, which are CBC mode and PKCS7 padding, writing
    ''' the plain bytes to sNewFilePath. The same byte array serves as both key and IV.
    ''' </summary>
    Private Sub DecryptFile(ByVal sPassword As String, ByVal sOldFilePath As String, ByVal sNewFilePath As String)

        Try
            ' Create a unicode byte array from the password.
            Dim ByteKey() As Byte
            Dim oUE As New System.Text.UnicodeEncoding()
            ' Padding to eight characters gives at least sixteen UTF-16 bytes. For example, "abc"
            ' becomes "abc*****", which is 16 bytes and a 128-bit key.
            ByteKey = oUE.GetBytes(sPassword.PadRight(8, "*"c))

            Dim iRet As Integer
            Dim oCryptoStream As CryptoStream
            Dim oEncFile As New FileStream(sOldFilePath, FileMode.Open)
            Dim oDecFile As New FileStream(sNewFilePath, FileMode.Create)

            Dim oRijndael As New RijndaelManaged
            oCryptoStream = New CryptoStream(oEncFile, oRijndael.CreateDecryptor(ByteKey, ByteKey), CryptoStreamMode.Read)

            ' ReadByte returns -1 at the end of the decrypted stream. Bytes are copied one at a
            ' time until then.
            While True
                iRet = oCryptoStream.ReadByte()
                If iRet = -1 Then Exit While
                oDecFile.WriteByte(iRet)
            End While
            oDecFile.Close()
            oCryptoStream.Close()
            oEncFile.Close()

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Copies the unzipped tree into the install folder, overwriting existing files. Top-level
    ''' files are copied first and counted on the bar, then each top-level folder is copied
    ''' recursively.
    ''' </summary>
    Private Sub MoveFiles(ByVal sSourcePath As String, ByVal sDestinationPath As String)

        If Not Directory.Exists(sDestinationPath) Then
            Directory.CreateDirectory(sDestinationPath)
        End If

        If Me.Label1.InvokeRequired Then

            Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)

            Me.Invoke(setTextInvoker, "Copying files...")
        Else
            Me.Label1.Text = "Copying files..."
        End If
        Dim sFilePaths() As String

        sFilePaths = Directory.GetFiles(sSourcePath)

        If ProgressBar1.InvokeRequired Then
            Dim progressMaxInvoker As New ProgressMaxInvoke(AddressOf ProgressMax)
            Me.Invoke(progressMaxInvoker, sFilePaths.Length)
        Else
            ProgressBar1.Maximum = sFilePaths.Length
        End If

        Dim i As Integer
        For i = 0 To sFilePaths.Length - 1
            ' The destination is built by appending "\" and the file name, so the copy lands
            ' directly inside sDestinationPath.
            File.Copy(sFilePaths(i), sDestinationPath & "\" & Path.GetFileName(sFilePaths(i)), True)
            If ProgressBar1.InvokeRequired Then

                Dim progressValInvoker As New ProgressValInvoke(AddressOf ProgressVal)

                Me.Invoke(progressValInvoker, i + 1)
            Else
                ProgressBar1.Value = i + 1
            End If


        Next


        If Me.Label1.InvokeRequired Then

            Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)

            Me.Invoke(setTextInvoker, "Copying folders...")
        Else
            Me.Label1.Text = "Copying folders..."
        End If

        Dim sFolders() As String
        sFolders = Directory.GetDirectories(sSourcePath)

        If ProgressBar1.InvokeRequired Then
            Dim progressMaxInvoker As New ProgressMaxInvoke(AddressOf ProgressMax)
            Me.Invoke(progressMaxInvoker, sFolders.Length)
        Else
            ProgressBar1.Maximum = sFolders.Length
        End If

        For i = 0 To sFolders.Length - 1
            Dim sNewDestination As String
            ' The part of the folder path after the source prefix is kept. For source "T" and
            ' folder "T\lang" this gives "\lang", so the target becomes destination & "\lang".
            sNewDestination = sFolders(i).Substring(sSourcePath.Length)

            Call FolderCopy(sFolders(i), sDestinationPath & sNewDestination, True)
            If ProgressBar1.InvokeRequired Then

                Dim progressValInvoker As New ProgressValInvoke(AddressOf ProgressVal)

                Me.Invoke(progressValInvoker, i)
            Else
                ProgressBar1.Value = i
            End If

        Next

        If ProgressBar1.InvokeRequired Then

            Dim progressValInvoker As New ProgressValInvoke(AddressOf ProgressVal)

            Me.Invoke(progressValInvoker, 0)
        Else
            ProgressBar1.Value = 0
        End If
    End Sub

    ''' <summary>
    ''' Recursively copies a directory's files and subdirectories. Both the source and the
    ''' destination's parent folder must exist, or DirectoryNotFoundException is thrown.
    ''' </summary>
    Public Sub FolderCopy(ByVal SourcePath As String, ByVal DestPath As String, Optional ByVal Overwrite As Boolean = False)
        Dim SourceDir As DirectoryInfo = New DirectoryInfo(SourcePath)
        Dim DestDir As DirectoryInfo = New DirectoryInfo(DestPath)

        ' the source directory must exist, otherwise throw an exception
        If SourceDir.Exists Then
            ' if destination SubDir's parent SubDir does not exist throw an exception
            If Not DestDir.Parent.Exists Then
                Throw New DirectoryNotFoundException("Destination directory does not exist: " + DestDir.Parent.FullName)
            End If

            If Not DestDir.Exists Then
                DestDir.Create()
            End If

            ' copy all the files of the current directory
            Dim ChildFile As FileInfo
            For Each ChildFile In SourceDir.GetFiles()
                ' With Overwrite set, existing files are replaced. Without it, only files missing
                ' at the destination are copied.
                If Overwrite Then
                    ChildFile.CopyTo(Path.Combine(DestDir.FullName, ChildFile.Name), True)
                Else
                    ' if Overwrite = false, copy the file only if it is new
                    If Not File.Exists(Path.Combine(DestDir.FullName, ChildFile.Name)) Then
                        ChildFile.CopyTo(Path.Combine(DestDir.FullName, ChildFile.Name), False)
                    End If

                End If
            Next

            ' copy all the subdirectories of the current directory
            Dim subDir As DirectoryInfo
            ' Each recursive level shows its own message box before rethrowing, so one deep
            ' failure can produce several boxes before it reaches MoveFiles.
            For Each subDir In SourceDir.GetDirectories()
                Try
                    Call FolderCopy(subDir.FullName, Path.Combine(DestDir.FullName, subDir.Name), Overwrite)
                Catch ex As Exception
                    MessageBox.Show("FolderCopy error: " + ex.Message)
                    Throw
                End Try
            Next
        Else
            Throw New DirectoryNotFoundException("Source directory does not exist: " + SourceDir.FullName)
        End If
    End Sub


    ''' <summary>
    ''' Called from FormClosing, so it runs on every close, including after a failed or cancelled
    ''' update. The executable name is appended directly to _sInstallPath.
    ''' </summary>
    Private Sub RestartProg()
        Try
            If _bUpdateSuccess Then
                MessageBox.Show("Update complete")
            End If
            System.Diagnostics.Process.Start(_sInstallPath & "SimplyFact.exe")
        Catch ex As Exception
            MessageBox.Show(ex.ToString + " source = " + ex.Source)
        End Try

    End Sub
    Private Sub SimplyFactUpdate_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        RestartProg()
    End Sub

    ''' <summary>
    ''' Set only at the very end of ContinueInstall. RestartProg reads it to decide whether to
    ''' announce completion.
    ''' </summary>
    Private _bUpdateSuccess As Boolean = False
#Region "validity"

    ''' <summary>
    ''' Returns True only when all checks pass: a stored hash exists and matches the machine name
    ''' plus registration key, valid.txt can be downloaded, and its date is not earlier than the
    ''' network time.
    ''' </summary>
    Private Function checkOnValidity() As Boolean
        Try
            Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)
            Me.Invoke(setTextInvoker, "Verifying update period...")
        Catch ex As Exception
        End Try

        ' An empty "hash" value in the registry is treated as an unregistered copy.
        If _sRegHash.Length <= 0 Then
            MessageBox.Show("Unregistered version, please register your version of SimplyFact before trying to update")
            Return False
        End If

        ' The expected hash combines this machine's name with the dashed key. Copying the registry
        ' to another machine therefore makes the comparison fail.
        Dim oHash As cEncrypt = New cEncrypt(System.Environment.MachineName & ";" & _sFullRegKey)
        Dim sHash As String = oHash.ExitPass()
        If Not (sHash = _sRegHash) Then
            MessageBox.Show("Invalid hashcheck on registration key, either one of them has been changed or removed")
            Return False
        End If

        If Not (downloadKeyFile()) Then
            MessageBox.Show("Unable to make a connection, make sure your copy of SimplyFact is registered before trying to update. If registered, please check your internet connection")
            Return False
        End If
        ' Defaulting to yesterday means an unreadable validity date counts as expired.
        Dim validityDate As DateTime = Now.AddDays(-1)
        Try
            validityDate = readValidFile()
        Catch ex As Exception
        End Try

        Dim remoteDate As DateTime

        Try
            Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)
            Me.Invoke(setTextInvoker, "Syncing date and time...")
            Application.DoEvents()
        Catch ex As Exception
        End Try

        ' The local clock is used only if both time servers fail, since getRemoteDate falls back
        ' internally.
        remoteDate = Now
        Try
            remoteDate = getRemoteDate()
        Catch ex As Exception
        End Try
        Try
            Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)
            Me.Invoke(setTextInvoker, "Time and date synced...")
            Application.DoEvents()
        Catch ex As Exception
        End Try

        Dim myResult As Integer = 0
        ' The update period has expired when the validity date is earlier than the remote time.
        ' For example, a file date of yesterday compared with now gives a negative result.
        myResult = DateTime.Compare(validityDate, remoteDate)  '<0 = before, 0 = same, >0 = after

        If (myResult < 0) Then
            MessageBox.Show("Update period has expired, please visit http://www.updates-portal.example for an update extension or upgrade")
            Try
                Dim setTextInvoker As New SetTextInvoke(AddressOf SetText)
                Me.Invoke(setTextInvoker, "Update period has expired...")
            Catch ex As Exception
            End Try
            Application.DoEvents()
            Try
                ' The downloaded valid.txt is removed on both the expired and the accepted paths,
                ' so each check fetches a fresh copy.
                File.Delete("valid.txt")
            Catch ex As Exception
            End Try
            Application.DoEvents()

            Return False
        End If
        Try
            File.Delete("valid.txt")
        Catch ex As Exception
        End Try
        Application.DoEvents()
        Return True
    End Function
    ''' <summary>
    ''' Asks a public time server for the time and, on any failure, falls back to getRemoteDate2.
    ''' </summary>
    Private Function getRemoteDate() As DateTime

        Dim stime As InternetTime.SNTPClient
        Try
            stime = New InternetTime.SNTPClient("utcnist.colorado.edu")
            stime.Connect(5000, False)

            Return stime.ReferenceTimestamp

        Catch ex As Exception
            Return getRemoteDate2()
        End Try
    End Function
    ''' <summary>
    ''' Second public time server. If this also fails, the local clock is returned, so no exception
    ''' escapes.
    ''' </summary>
    Private Function getRemoteDate2() As DateTime

        Dim stime As InternetTime.SNTPClient
        Try
            stime = New InternetTime.SNTPClient("time-nw.nist.gov")
            stime.Connect(5000, False)
            Return stime.ReferenceTimestamp
        Catch ex As Exception
            Return Now
        End Try
    End Function

    ''' <summary>
    ''' Saves the per-user valid.txt into the current working directory, with no UI, a 20-second
    ''' timeout and overwrite enabled. Any failure becomes False.
    ''' </summary>
    Private Function downloadKeyFile() As Boolean

        Try

            ' The URL is the registration URL plus the derived password and "/", so each key reads
            ' its own copy of the file.
            My.Computer.Network.DownloadFile(_personalRegistrationUrl & "valid.txt", "valid.txt", _sRegistrationKey, _sRegPassword, False, 20000, True)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Reads valid.txt line by line and keeps only the last line as the validity date. An empty
    ''' file or an unparsable line yields yesterday, which the caller treats as expired.
    ''' </summary>
    Private Function readValidFile() As DateTime
        Dim line As String = Now.AddDays(-1).ToString
        ' File number 1 is fixed, so this must not run while another FileOpen holds number 1.
        FileOpen(1, "valid.txt", OpenMode.Input)
        Do While Not EOF(1)
            line = LineInput(1) ' Read line of data.
        Loop
        FileClose(1)
        Try
            Return CDate(line)
        Catch ex As Exception
            Return Now.AddDays(-1)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Built by ReadRegistry and used only by downloadKeyFile.
    ''' </summary>
    Private _personalRegistrationUrl As String = ""
    Private _sRegistrationUrl As String

    ''' <summary>
    ''' Shared between the UI wait loop in doInstall and the download and install code on the
    ''' callback thread. It is set before the download and cleared on completion or on any handled
    ''' error.
    ''' </summary>
    Private m_stillBusy As Boolean = False

End Class
