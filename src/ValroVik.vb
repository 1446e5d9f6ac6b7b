' Wraps SharpZipLib to compress one file or a list of files into a zip archive, and to extract an
' archive into a folder. Every public zip or unzip method first checks that CheckLicense, set
' through the setLicense property, equals 1979 and that licenseExpired is zero. If not, it throws
' before touching any file, so callers must assign setLicense first. Both unzip methods pass each
' entry name through ResolveEntryPath, which rejects names that would land outside the target
' folder. The class is a Component, so it can sit on a designer surface and be disposed with its
' container.
Imports System
Imports System.IO
Imports System.ComponentModel
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Checksums
Imports ICSharpCode.SharpZipLib.GZip

Public Class ValroVik
    Inherits System.ComponentModel.Component

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    '
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Holds whatever was last assigned through setLicense; it starts at 0, and the operations run
    ''' only while it equals 1979.
    ''' </summary>
    Private CheckLicense As Integer
    ''' <summary>
    ''' Nothing in the class assigns this after its initializer, so the second half of each gate
    ''' check sees 0.
    ''' </summary>
    Private licenseExpired As Integer = 0
    ''' <summary>
    ''' Runs the parameterless constructor first, then registers with the container so the container
    ''' disposes this component.
    ''' </summary>
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        Container.Add(Me)

    End Sub

    ''' <summary>
    ''' components is created only by InitializeComponent, so it may still be Nothing here; the
    ''' check avoids disposing a container that was never made.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Required by the Component Designer
    ' Can be modified using the Component Designer.  Do not modify using the
    ' code editor.
    '
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub
    Public Sub New()
        MyBase.New()

        ' CheckLicense is still at its default of 0 when this runs, because no property can be
        ' assigned before construction finishes.
        If CheckLicense = 1979 Then

            'This call is required by the Component Designer.
            InitializeComponent()

        End If
    End Sub

    ''' <summary>
    ''' Typed as Object, so the setter converts the assigned value to Integer by late-bound
    ''' conversion; a value that cannot convert throws on assignment.
    ''' </summary>
    Public Property setLicense() As Object
        Get
            Return CheckLicense
        End Get
        Set(ByVal Value As Object)
            CheckLicense = Value
        End Set
    End Property
    ''' <summary>
    ''' Compresses a single file into a new archive with one entry named strfilename, whatever the
    ''' source file's own name is. strZippedFile is created or overwritten, and a missing source
    ''' throws FileNotFoundException before any output file exists.
    ''' </summary>
    Public Sub ZipFile(ByVal strFileToZip As String, ByVal strZippedFile As String, ByVal strfilename As String, ByVal nCompressionLevel As Integer, ByVal nBlockSize As Integer)
        If CheckLicense = 1979 And licenseExpired = False Then
            If Not (File.Exists(strFileToZip)) Then
                Throw New FileNotFoundException("The specified file " & strFileToZip & "could not be found. Zipping aborted.")
            End If

            Dim sourceStream As FileStream = New FileStream(strFileToZip, FileMode.Open, FileAccess.Read)

            Dim destinationStream As FileStream = File.Create(strZippedFile)
            Dim zipStream As ZipOutputStream = New ZipOutputStream(destinationStream)

            Dim vEntry As ZipEntry = New ZipEntry(strfilename)
            zipStream.PutNextEntry(vEntry)

            ' nCompressionLevel goes straight to SetLevel, which accepts 0 (store only) through 9
            ' (best compression).
            zipStream.SetLevel(nCompressionLevel)

            ' VB array bounds are inclusive, so an nBlockSize of 4096 gives a 4097-byte buffer.
            Dim buffer As Byte() = New Byte(nBlockSize) {}
            ' The first block is written before the loop. For a 10000-byte file with a 4097-byte
            ' buffer, the reads return 4097, 4097 and 1806, and the loop stops once sizeRead
            ' reaches 10000.
            Dim sizeRead As Integer = sourceStream.Read(buffer, 0, buffer.Length)
            zipStream.Write(buffer, 0, sizeRead)

            Try
                While (sizeRead < sourceStream.Length)
                    Dim numBytes As Integer = sourceStream.Read(buffer, 0, buffer.Length)
                    zipStream.Write(buffer, 0, numBytes)
                    sizeRead += numBytes
                End While
            Catch e As Exception
                Throw e
            End Try

            ' Finish writes the central directory. Closing the zip stream also closes
            ' destinationStream, while the source stream is closed separately afterwards.
            zipStream.Finish()
            zipStream.Close()

            sourceStream.Close()
        Else
            ' Reached when the gate check fails; no file has been opened at this point.
            Throw New Exception("please enter a valid license before you proceed or  contact to licensing@vendor.example for licence renewal or systems@client.example module zipper or if you know the license key you may set it by setting the setlicense property of the component")
        End If

    End Sub

    ''' <summary>
    ''' Extracts every entry of the archive into targetdir and creates that folder if needed.
    ''' Entries whose names end in a slash become folders and the others become files. overwrite
    ''' decides whether an existing file is replaced or makes the extraction fail.
    ''' </summary>
    Public Sub unzip(ByVal filename As String, ByVal targetdir As String, ByVal overwrite As Boolean, Optional ByVal password As String = "jaishriram")

        If CheckLicense = 1979 And licenseExpired = False Then
            ' Normalising to a full path lets the later folder joins and ResolveEntryPath work
            ' from the same absolute root.
            targetdir = Path.GetFullPath(targetdir)
            Dim ins As New ZipInputStream(File.OpenRead(filename))
            ' Set before the first GetNextEntry so encrypted entries can be read; the optional
            ' default applies only when the caller omits the argument.
            ins.Password = password
            Dim ent As ZipEntry = ins.GetNextEntry

            If Not Directory.Exists(targetdir) Then
                Directory.CreateDirectory(targetdir)
            End If

            While Not ent Is Nothing
                ' Computed before the file-or-folder branch, so an entry that escapes targetdir
                ' throws even when it is a folder entry.
                Dim entryPath As String = ResolveEntryPath(targetdir, ent.Name)
                ' True unless the name ends in '/', which marks a folder entry.
                If ent.Name.LastIndexOf("/") <> ent.Name.Length - 1 Then

                    ' For a name such as 'a/b/c.txt', this creates targetdir\a\b before the file
                    ' is opened; a name with no slash, or only a leading one, skips this step.
                    If ent.Name.IndexOf("/") > 0 Then
                        If Not Directory.Exists(targetdir + "\" + ent.Name.Replace("/", "\").Substring(0, ent.Name.Replace("/", "\").LastIndexOf("\"))) Then
                            Directory.CreateDirectory(targetdir + "\" + ent.Name.Replace("/", "\").Substring(0, ent.Name.Replace("/", "\").LastIndexOf("\")))
                        End If
                    End If

                    Dim num As Integer = -1
                    Dim buffer As Byte() = New Byte(1023) {}

                    Dim strm_dest As FileStream

                    ' FileMode.Create truncates an existing file, whereas FileMode.CreateNew
                    ' throws IOException if the file already exists, which ends the whole
                    ' extraction.
                    If overwrite Then
                        strm_dest = New FileStream(entryPath, FileMode.Create)
                    Else
                        strm_dest = New FileStream(entryPath, FileMode.CreateNew)
                    End If

                    ' ent.Size stays fixed for each entry, so this is not a countdown. The loop
                    ' ends when Read returns 0 at the end of the entry's data, and an entry with
                    ' Size 0 leaves an empty file.
                    While ent.Size <> 0
                        If ins.CanRead Then

                            num = ins.Read(buffer, 0, buffer.Length)

                            If num > 0 Then
                                strm_dest.Write(buffer, 0, num)
                            Else
                                Exit While
                            End If
                        End If
                    End While

                    strm_dest.Flush()
                    strm_dest.Close()

                    ' GetNextEntry moves the stream past the current entry's data, so entries are
                    ' read once each, in archive order.
                    ent = ins.GetNextEntry()
                Else
                    ' CreateDirectory also creates any missing parent folders and does nothing if
                    ' the folder already exists.
                    Directory.CreateDirectory(targetdir & "\" & ent.Name.Replace("/", "\"))
                    ent = ins.GetNextEntry()
                End If
            End While
            ins.Close()
        Else
            Throw New Exception("please enter a valid license before you proceed or  contact to licensing@vendor.example for licence renewal or systems@client.example module zipper or if you know the license key you may set it by setting the setlicense property of the component")
        End If
    End Sub

    ''' <summary>
    ''' Writes each listed file as one entry into strZippedFile, replacing any existing archive.
    ''' Each entry is named by the file name alone, so files with the same name in different folders
    ''' produce entries with the same name.
    ''' </summary>
    Public Sub zipMfiles(ByVal alMyFileList As ArrayList, ByVal strZippedFile As String, Optional ByVal password As String = "jaishriram", Optional ByVal compression As Integer = 9)
        If CheckLicense = 1979 And licenseExpired = False Then
            Dim crc As New Crc32()
            Dim s As ZipOutputStream = Nothing

            ' FileMode.Truncate requires the file to exist, so the two branches cover new and
            ' existing archives; both set the password before any entry is added.
            If Not (File.Exists(strZippedFile)) Then
                s = New ZipOutputStream(File.Create(strZippedFile))
                s.Password = password
            Else
                s = New ZipOutputStream(File.Open(strZippedFile, FileMode.Truncate))
                s.Password = password
            End If

            s.SetLevel(compression)

            Dim strFile As String
            For Each strFile In alMyFileList
                Dim objfiles As New FileInfo(strFile)
                Dim fs As FileStream = System.IO.File.OpenRead(strFile)

                ' An upper bound of Length - 1 gives exactly Length bytes, so the whole file is
                ' held in memory; an empty file gives a zero-length array and an empty entry.
                Dim buffer(CInt(fs.Length - 1)) As Byte

                fs.Read(buffer, 0, buffer.Length)
                Dim entry As New ZipEntry(objfiles.Name)
                ' The entry time is taken from the file's creation time, not its last write time.
                entry.DateTime = objfiles.CreationTime
                entry.Size = objfiles.Length

                fs.Close()

                ' The entry is started only after fs is closed, because the whole content is
                ' already in buffer.
                s.PutNextEntry(entry)

                s.Write(buffer, 0, buffer.Length)
            Next
            s.Finish()
            s.Close()
        Else
            Throw New Exception("please enter a valid license before you proceed or  contact to licensing@vendor.example for licence renewal or systems@client.example module zipper or if you know the license key you may set it by setting the setlicense property of the component")
        End If
    End Sub

    ''' <summary>
    ''' Extracts next to the archive. targetdir is the folder of the archive's full path, e.g.
    ''' "d:\data\a.zip" gives "d:\data", and a name without a folder gives the current directory.
    ''' </summary>
    Public Sub unzipWithoutTargetDir(ByVal filename As String, ByVal overwrite As Boolean, Optional ByVal password As String = "jaishriram")

        ' Derived before the gate check, so an invalid filename fails in the Path calls even when
        ' the gate would have thrown.
        Dim targetdir As String = filename
        targetdir = Path.GetDirectoryName(Path.GetFullPath(targetdir))
        If CheckLicense = 1979 And licenseExpired = False Then
            ' Works like unzip, except that targetdir is not created because it is the archive's
            ' own folder, and the copy loop below reads until Read returns 0 without checking
            ' ent.Size.
            Dim ins As New ZipInputStream(File.OpenRead(filename))
            ins.Password = password
            Dim ent As ZipEntry = ins.GetNextEntry

            While Not ent Is Nothing
                Dim entryPath As String = ResolveEntryPath(targetdir, ent.Name)
                If ent.Name.LastIndexOf("/") <> ent.Name.Length - 1 Then

                    If ent.Name.IndexOf("/") > 0 Then
                        If Not Directory.Exists(targetdir + "\" + ent.Name.Replace("/", "\").Substring(0, ent.Name.Replace("/", "\").LastIndexOf("\"))) Then
                            Directory.CreateDirectory(targetdir + "\" + ent.Name.Replace("/", "\").Substring(0, ent.Name.Replace("/", "\").LastIndexOf("\")))
                        End If
                    End If

                    Dim num As Integer = -1
                    Dim buffer As Byte() = New Byte(1023) {}

                    Dim strm_dest As FileStream

                    If overwrite Then
                        strm_dest = New FileStream(entryPath, FileMode.Create)
                    Else
                        strm_dest = New FileStream(entryPath, FileMode.CreateNew)
                    End If

                    ' Ends only through Exit While, when Read returns 0 at the end of the current
                    ' entry.
                    While 1 = 1


                        num = ins.Read(buffer, 0, buffer.Length)

                        If num > 0 Then
                            strm_dest.Write(buffer, 0, num)
                        Else
                            Exit While
                        End If

                    End While

                    strm_dest.Flush()
                    strm_dest.Close()

                    ent = ins.GetNextEntry()
                Else
                    Directory.CreateDirectory(targetdir & "\" & ent.Name.Replace("/", "\"))
                    ent = ins.GetNextEntry()
                End If
            End While
            ins.Close()
        Else
            Throw New Exception("please enter a valid license before you proceed or  contact to licensing@vendor.example for licence renewal or systems@client.example module zipper or if you know the license key you may set it by setting the setlicense property of the component")
        End If

    End Sub

    ''' <summary>
    ''' Same as zipMfiles but with no password and a fixed level of 9, so the entries are not
    ''' encrypted.
    ''' </summary>
    Public Sub zipMfileswithoutpass(ByVal alMyFileList As ArrayList, ByVal strZippedFile As String)
        Dim compression As Integer = 9
        If CheckLicense = 1979 And licenseExpired = False Then
            Dim crc As New Crc32()
            Dim s As ZipOutputStream = Nothing

            If Not (File.Exists(strZippedFile)) Then
                s = New ZipOutputStream(File.Create(strZippedFile))
            Else
                s = New ZipOutputStream(File.Open(strZippedFile, FileMode.Truncate))
            End If

            s.SetLevel(compression)

            Dim strFile As String
            For Each strFile In alMyFileList
                Dim objfiles As New FileInfo(strFile)
                Dim fs As FileStream = System.IO.File.OpenRead(strFile)

                Dim buffer(CInt(fs.Length - 1)) As Byte

                fs.Read(buffer, 0, buffer.Length)
                Dim entry As New ZipEntry(objfiles.Name)
                entry.DateTime = objfiles.CreationTime
                entry.Size = objfiles.Length

                fs.Close()

                s.PutNextEntry(entry)

                s.Write(buffer, 0, buffer.Length)
            Next
            s.Finish()
            s.Close()
        Else
            Throw New Exception("please enter a valid license before you proceed or  contact to licensing@vendor.example for licence renewal or systems@client.example module zipper or if you know the license key you may set it by setting the setlicense property of the component")
        End If
    End Sub

    ''' <summary>
    ''' Returns the absolute path of an entry under baseDir, or throws IOException if it would fall
    ''' outside. With baseDir 'd:\data', 'sub/a.txt' gives 'd:\data\sub\a.txt', while '../x.txt'
    ''' resolves to 'd:\x.txt' and throws.
    ''' </summary>
    Private Shared Function ResolveEntryPath(ByVal baseDir As String, ByVal entryName As String) As String
        Dim root As String
        If String.IsNullOrEmpty(baseDir) Then
            root = Directory.GetCurrentDirectory()
        Else
            root = Path.GetFullPath(baseDir)
        End If
        ' The trailing separator keeps 'd:\data2\x' from matching the root 'd:\data'.
        If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            root &= Path.DirectorySeparatorChar
        End If
        Dim fullPath As String = Path.GetFullPath(Path.Combine(root, entryName.Replace("/", "\")))
        ' Appending a separator lets a name that resolves to the root itself pass; the comparison
        ' ignores case, as Windows paths do.
        If Not (fullPath & Path.DirectorySeparatorChar).StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("The archive entry " & entryName & " lies outside the target folder.")
        End If
        Return fullPath
    End Function

End Class
