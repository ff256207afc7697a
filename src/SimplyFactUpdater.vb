Imports System
Imports System.IO
Imports System.Collections
Imports System.Security
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Wraps a string and turns it into Base64 DES ciphertext under one fixed key, and offers the
''' shared reverse through DecryptText.
''' </summary>
Public Class cEncrypt

    '// Encryption 
    ' Fields
    ' --------
    Private m_toConvertString As String
    ''' <summary>
    ''' Holds the last result computed by ExitPass; the getter recomputes it on every read instead
    ''' of reusing it.
    ''' </summary>
    Private m_ExitPass As String

    'declare a Sub New with an argument, 
    'for initializing the string to encrypt

#Region "Construct Object"
    '// Constructor
    ' -----------
    Public Sub New()

    End Sub

    Public Sub New(ByVal StringToEncrypt As String)
        m_toConvertString = StringToEncrypt
    End Sub
#End Region

#Region "Encrypted exit password property"
    '// Public Properties Read-Only
    ' ----------------------------
    Public ReadOnly Property ExitPass() As String
        Get

            ' An empty source string yields an empty string rather than the ciphertext of empty
            ' input.
            If m_toConvertString.Length >= 1 Then
                m_ExitPass = Encrypt(m_toConvertString, "&%#@?,:*")
                Return m_ExitPass

            Else
                Return ""
            End If

        End Get

    End Property
#End Region

#Region "To Encrypt and Decrypt the Text"
    ''' <summary>
    ''' Uses the same key literal as ExitPass, so text produced by ExitPass round-trips back to the
    ''' original string.
    ''' </summary>
    Public Shared Function DecryptText(ByVal strText As String) As String
        Return Decrypt(strText, "&%#@?,:*")
    End Function
    ''' <summary>
    ''' Encodes the text as UTF-8, encrypts it with DES in CBC mode under the fixed IV, and returns
    ''' the ciphertext as Base64.
    ''' </summary>
    Private Shared Function Encrypt(ByVal strText As String, ByVal strEncrKey As String) As String

        Dim byKey() As Byte = {}
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        Try

            ' DES needs an 8-byte key; the first 8 characters here are all single-byte in UTF-8,
            ' giving exactly 8 bytes.
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(strEncrKey, 8))

            Dim des As New DESCryptoServiceProvider
            Dim inputByteArray() As Byte
            inputByteArray = Encoding.UTF8.GetBytes(strText)

            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(byKey, IV), CryptoStreamMode.Write)

            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' Writes the final padded block into the memory stream; reading ms before this would
            ' lose the last block.
            cs.FlushFinalBlock()

            Encrypt = Convert.ToBase64String(ms.ToArray)

        Catch ex As Exception
            ' Any failure returns the exception text in place of ciphertext, so callers cannot
            ' tell the two apart by type.
            Encrypt = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Mirrors Encrypt in reverse: Base64 decode, DES decrypt with the same key and IV, then UTF-8
    ''' decode.
    ''' </summary>
    Private Shared Function Decrypt(ByVal strText As String, ByVal sDecrKey As String) As String

        Dim byKey() As Byte = {}
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        Dim inputByteArray() As Byte = New Byte(strText.Length) {}

        Try

            byKey = System.Text.Encoding.UTF8.GetBytes(Left(sDecrKey, 8))

            Dim des As New DESCryptoServiceProvider

            ' Text that is not valid Base64 throws here, and the Catch below passes it on to the
            ' caller unchanged.
            inputByteArray = Convert.FromBase64String(strText)
            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(byKey, IV), CryptoStreamMode.Write)

            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8

            Decrypt = encoding.GetString(ms.ToArray)

        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region


End Class


''' <summary>
''' Mirrors a directory tree in two passes: first it collects every directory and file to copy, then
''' it creates the directories and copies the files while raising progress and message events.
''' </summary>
Public Class FileCopy
    Private Class CreateDir
        Public DirectoryName As String

        Public Sub New(ByVal _DirectoryName As String)
            DirectoryName = _DirectoryName
        End Sub
    End Class

    Private Class CopyFile
        Public Source As String
        Public Dest As String

        Public Sub New(ByVal _source As String, ByVal _dest As String)
            Source = _source
            Dest = _dest
        End Sub
    End Class

    ''' <summary>
    ''' Both lists are rebuilt by each Copy call and filled in depth-first order by PrepareInfo.
    ''' </summary>
    Private Directories As ArrayList = New ArrayList()
    Private Files As ArrayList = New ArrayList()

    Public Event CopyProgress(ByVal progress As Integer)
    Public Event Message(ByVal msg As String)

    Private Sub UpdateProgress(ByVal progress As Integer)
        RaiseEvent CopyProgress(progress)
    End Sub

    Private Sub DoMessage(ByVal msg As String)
        RaiseEvent Message(msg)
    End Sub

    Private Sub CreateDirectories()
        Dim dir As CreateDir

        For x As Integer = 0 To Directories.Count - 1
            dir = CType(Directories(x), CreateDir)
            DoMessage("Creating directory " & dir.DirectoryName)
            Directory.CreateDirectory(dir.DirectoryName)
        Next
    End Sub

    Private Sub CopyFiles()
        Dim copyItem As CopyFile

        For x As Integer = 0 To Files.Count - 1
            copyItem = CType(Files(x), CopyFile)
            DoMessage("Copying " & copyItem.Source & " to " & copyItem.Dest)

            ' Percent of files handled, raised before that file is copied; for 3 files it gives
            ' 33, 67, 100. With no files the loop does not run.
            UpdateProgress(CInt(((x + 1) / Files.Count) * 100))
            File.Copy(copyItem.Source, copyItem.Dest, True)
        Next
    End Sub

    ''' <summary>
    ''' Queues dest before recursing into subfolders, so every parent directory is listed before its
    ''' children.
    ''' </summary>
    Private Sub PrepareInfo(ByVal src As String, ByVal dest As String)
        Dim sourceInfo As DirectoryInfo
        Dim dir As CreateDir
        Dim file As CopyFile

        Try
            dir = New CreateDir(dest)
            Directories.Add(dir)

            sourceInfo = New DirectoryInfo(src)
            For Each f As FileInfo In sourceInfo.GetFiles()
                file = New CopyFile(f.FullName, dest & "\" & f.Name)
                Files.Add(file)
            Next

            ' Each level joins names with a backslash, so a failure deep in the tree is wrapped
            ' once per level on the way out.
            For Each subdir As DirectoryInfo In sourceInfo.GetDirectories()
                PrepareInfo(src & "\" & subdir.Name, dest & "\" & subdir.Name)
            Next

        Catch ex As Exception
            Throw New Exception("Unable to copy", ex)
        End Try

    End Sub

    Public Sub Copy(ByVal src As String, ByVal dest As String)
        Try
            DoMessage("Building work")
            ' Clearing first keeps a second Copy call from repeating the work queued by the first.
            Directories.Clear()
            Files.Clear()
            PrepareInfo(src, dest)

            DoMessage("There are " & Directories.Count & " directories being created")
            DoMessage("There are " & Files.Count & " files being copied")

            CreateDirectories()
            CopyFiles()
            DoMessage("Complete")

        Catch ex As Exception
            ' Every failure, including the wrapped ones from PrepareInfo, ends here as a message
            ' box, so Copy itself never throws.
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

End Class
