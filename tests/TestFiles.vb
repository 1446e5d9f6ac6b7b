''' <summary>
''' Archives and folders for the tests, made and read with SharpZipLib itself rather than with the
''' component under test.
''' </summary>
Public Module TestFiles

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Writes an archive of name and text pairs. A name ending in "/" is a folder entry.
    ''' </summary>
    Public Sub MakeZip(ByVal archivePath As String, ByVal password As String, ByVal ParamArray namesAndTexts As String())
        Using s As New ZipOutputStream(File.Create(archivePath))
            s.Password = password
            For i As Integer = 0 To namesAndTexts.Length - 1 Step 2
                s.PutNextEntry(New ZipEntry(namesAndTexts(i)))
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(namesAndTexts(i + 1))
                s.Write(bytes, 0, bytes.Length)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Returns the archive's entries as sorted "name=text" pairs joined by "|", and checks that every
    ''' entry is encrypted exactly when a password is given.
    ''' </summary>
    Public Function ReadZip(ByVal archivePath As String, Optional ByVal password As String = Nothing) As String
        Dim found As New List(Of String)
        Using archive As New ZipFile(archivePath)
            archive.Password = password
            For Each entry As ZipEntry In archive
                Assert.Equal(password IsNot Nothing, entry.IsCrypted)
                Using reader As New StreamReader(archive.GetInputStream(entry))
                    found.Add(entry.Name & "=" & reader.ReadToEnd())
                End Using
            Next
        End Using
        found.Sort()
        Return String.Join("|", found)
    End Function

End Module
