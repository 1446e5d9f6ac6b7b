''' <summary>
''' The component's public calls, each with full paths in a fresh folder, licensed as the form
''' licenses it.
''' </summary>
Public Class ValroVikTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty temporary folder
    ''' and nothing carries over between tests.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()
    ''' <summary>
    ''' Every call on this instance depends on setLicense: a ValroVik without it throws an Exception
    ''' whose message contains "valid license" before touching any file.
    ''' </summary>
    Private ReadOnly zipper As New ValroVik With {.setLicense = 1979}

    Private Function Put(ByVal name As String, ByVal text As String) As String
        Dim filePath As String = Path.Combine(folder, name)
        File.WriteAllText(filePath, text)
        Return filePath
    End Function

    <Fact>
    Public Sub ZipFileStoresOneFileWholeUnderTheGivenName()
        ' The text is 13,889 characters (10,890 digits plus 2,999 commas), over three times the
        ' final 4095 argument, yet the whole text must come back under the single entry name.
        Dim text As String = String.Join(",", Enumerable.Range(0, 3000))
        zipper.ZipFile(Put("source.bin", text), Path.Combine(folder, "one.zip"), "inner.txt", 9, 4095)
        Assert.Equal("inner.txt=" & text, ReadZip(Path.Combine(folder, "one.zip")))
        ' A missing source must surface as FileNotFoundException.
        Assert.Throws(Of FileNotFoundException)(Sub() zipper.ZipFile(Path.Combine(folder, "missing.txt"), Path.Combine(folder, "two.zip"), "a", 9, 4095))
    End Sub

    <Fact>
    Public Sub ZipMfilesKeepsEveryFileWholeBehindThePassword()
        Dim archive As String = Path.Combine(folder, "many.zip")
        ' The empty file must still become an entry. Entries are named by file name alone, with no
        ' folder part.
        zipper.zipMfiles(New ArrayList From {Put("a.txt", "alpha"), Put("empty.txt", ""), Put("b.txt", "beta")}, archive, "secret", 9)
        Assert.Equal("a.txt=alpha|b.txt=beta|empty.txt=", ReadZip(archive, "secret"))
        ' ThrowsAny accepts any subclass of SharpZipBaseException, whichever one a wrong password
        ' raises.
        Assert.ThrowsAny(Of ICSharpCode.SharpZipLib.SharpZipBaseException)(Sub() zipper.unzip(archive, Path.Combine(folder, "out"), True, "wrong"))
    End Sub

    <Fact>
    Public Sub ZipMfileswithoutpassRebuildsAnExistingArchiveUnencrypted()
        Dim archive As String = Path.Combine(folder, "plain.zip")
        zipper.zipMfileswithoutpass(New ArrayList From {Put("a.txt", "alpha"), Put("b.txt", "beta")}, archive)
        ' The second call to the same path replaces the archive rather than adding to it, so only
        ' c.txt is left.
        zipper.zipMfileswithoutpass(New ArrayList From {Put("c.txt", "gamma")}, archive)
        Assert.Equal("c.txt=gamma", ReadZip(archive))
    End Sub

    <Fact>
    Public Sub UnzipCreatesTheTargetWithItsFolders()
        Dim archive As String = Path.Combine(folder, "in.zip")
        ' "empty/" has no file under it, so only the folder entry itself can create that
        ' directory.
        MakeZip(archive, "pw", "a.txt", "alpha", "docs/", "", "docs/b.txt", "beta", "empty/", "")
        ' Neither level exists yet, so unzip must create the whole path.
        Dim target As String = Path.Combine(folder, "new", "target")
        zipper.unzip(archive, target, False, "pw")
        Assert.Equal("alpha", File.ReadAllText(Path.Combine(target, "a.txt")))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(target, "docs", "b.txt")))
        Assert.True(Directory.Exists(Path.Combine(target, "empty")))
    End Sub

    <Fact>
    Public Sub UnzipRefusesAnExistingFileOrAnEntryOutsideTheTarget()
        Dim archive As String = Path.Combine(folder, "in.zip")
        MakeZip(archive, "pw", "a.txt", "alpha")
        Put("a.txt", "kept")
        ' With False, an existing file must stop extraction with IOException and keep its text.
        Assert.Throws(Of IOException)(Sub() zipper.unzip(archive, folder, False, "pw"))
        Assert.Equal("kept", File.ReadAllText(Path.Combine(folder, "a.txt")))

        Dim escaping As String = Path.Combine(folder, "escaping.zip")
        ' "../x.txt" would land in folder, one level above the target. Even with True it must
        ' raise IOException and write nothing there.
        MakeZip(escaping, "pw", "../x.txt", "outside")
        Assert.Throws(Of IOException)(Sub() zipper.unzip(escaping, Path.Combine(folder, "target"), True, "pw"))
        Assert.False(File.Exists(Path.Combine(folder, "x.txt")))
    End Sub

    <Fact>
    Public Sub UnzipWithoutTargetDirExtractsNextToTheArchive()
        Dim archive As String = Path.Combine(folder, "here.zip")
        ' unzipWithoutTargetDir takes no password, so the archive uses the one that call must
        ' supply itself.
        MakeZip(archive, "jaishriram", "a.txt", "alpha", "docs/", "", "docs/b.txt", "beta")
        ' Entries, folders included, land in the archive's own folder.
        zipper.unzipWithoutTargetDir(archive, True)
        Assert.Equal("alpha", File.ReadAllText(Path.Combine(folder, "a.txt")))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(folder, "docs", "b.txt")))
    End Sub

    <Fact>
    Public Sub EveryCallRefusesWithoutTheLicence()
        Dim unlicensed As New ValroVik()
        Dim source As String = Put("a.txt", "alpha")
        Dim archive As String = Path.Combine(folder, "in.zip")
        MakeZip(archive, "jaishriram", "b.txt", "beta")
        Dim calls As Action() = {
            Sub() unlicensed.ZipFile(source, Path.Combine(folder, "one.zip"), "a.txt", 9, 4095),
            Sub() unlicensed.zipMfiles(New ArrayList From {source}, Path.Combine(folder, "many.zip")),
            Sub() unlicensed.zipMfileswithoutpass(New ArrayList From {source}, Path.Combine(folder, "plain.zip")),
            Sub() unlicensed.unzip(archive, Path.Combine(folder, "out"), True),
            Sub() unlicensed.unzipWithoutTargetDir(archive, True)}
        For Each refusedCall As Action In calls
            Assert.Contains("valid license", Assert.Throws(Of Exception)(refusedCall).Message)
        Next
        ' Only the source and the archive remain, so none of the refused calls created an output
        ' file or folder.
        Assert.Equal({"a.txt", "in.zip"}, Directory.GetFileSystemEntries(folder).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n))
    End Sub

End Class
