Imports System.Collections.Generic
Imports System.IO
Imports Xunit

Public Class SimplyFactUpdaterTests

    <Fact>
    Public Sub cEncrypt_DecryptTextReadsBackExitPass()
        Dim text As String = "12345-67890-ABCDE-FGHIJ"
        ' ExitPass holds the encrypted text, which must differ from the input and decrypt back to
        ' it; input that is not Base64 must make DecryptText throw.
        Dim encrypted As String = New cEncrypt(text).ExitPass
        Assert.NotEqual(text, encrypted)
        Assert.Equal(text, cEncrypt.DecryptText(encrypted))
        Assert.ThrowsAny(Of Exception)(Function() cEncrypt.DecryptText("not base64!"))
    End Sub

    <Fact>
    Public Sub FileCopy_CopiesAFolderTree()
        Dim source As String = NewFolder()
        File.WriteAllText(Path.Combine(source, "a.txt"), "a")
        Directory.CreateDirectory(Path.Combine(source, "sub"))
        File.WriteAllText(Path.Combine(source, "sub", "b.txt"), "b")
        ' The copy folder does not exist yet, so Copy must create it along with its sub folder.
        Dim destination As String = Path.Combine(NewFolder(), "copy")
        Dim progress As New List(Of Integer)
        Dim messages As New List(Of String)
        Dim copier As New FileCopy()
        AddHandler copier.CopyProgress, Sub(value) progress.Add(value)
        AddHandler copier.Message, Sub(message) messages.Add(message)

        ' Run returns the texts of any message boxes, so an empty list means the copy showed none;
        ' progress must end at 100 and the last message must be Complete.
        Assert.Empty(Run(Sub() copier.Copy(source, destination)))
        Assert.Equal("a", File.ReadAllText(Path.Combine(destination, "a.txt")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(destination, "sub", "b.txt")))
        Assert.Equal(100, progress(progress.Count - 1))
        Assert.Equal("Complete", messages(messages.Count - 1))

        ' A second copy, by a fresh FileCopy over the existing destination, must overwrite the
        ' changed file.
        File.WriteAllText(Path.Combine(source, "a.txt"), "a, once more")
        Assert.Empty(Run(Sub() Call New FileCopy().Copy(source, destination)))
        Assert.Equal("a, once more", File.ReadAllText(Path.Combine(destination, "a.txt")))
    End Sub

End Class
