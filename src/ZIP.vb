' Windows form that drives a ValroVik instance from two buttons. One button zips the .txt files of
' a fixed folder using a password from the settings, and the other extracts a fixed archive into
' that folder. Each handler sets setLicense to 1979 before calling, because ValroVik throws
' otherwise.
Imports Zipper.ValroVik
Imports System
Imports System.IO
Imports System.ComponentModel
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Checksums
Imports ICSharpCode.SharpZipLib.GZip
Imports System.Collections
Partial Public Class ZIP

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' One instance serves both buttons, and each handler sets the license value again.
    ''' </summary>
    Dim zipfiles As ValroVik = New ValroVik()
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim alFiles As New ArrayList
        zipfiles.setLicense = 1979
        Dim DirectoryToZipPath As String = "d:\unzipped"
        Dim zippedfilespath As String = "d:\unzipped1"
        Dim dirInfo As New DirectoryInfo(DirectoryToZipPath)

        Dim myFiles As FileInfo() = dirInfo.GetFiles("*.txt")
        Dim objFileInfo As FileInfo
        For Each objFileInfo In myFiles
            alFiles.Add(objFileInfo.FullName)
        Next

        ' The password comes from the zipPassword app setting; a missing key passes Nothing
        ' instead of the method's optional default.
        zipfiles.zipMfiles(alFiles, "D:\unzipped\unzip.zip", ConfigurationManager.AppSettings("zipPassword"), 9)
        MsgBox("Successfully Done")
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        zipfiles.setLicense = 1979
        zipfiles.unzip("d:\export1.zip", "d:\unzipped", True, ConfigurationManager.AppSettings("unzipPassword"))
        MsgBox("Successfully Done")
    End Sub
End Class
