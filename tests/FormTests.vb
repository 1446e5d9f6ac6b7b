''' <summary>
''' The form's buttons, clicked on the form shown under Xvfb, in a fresh working folder that stands
''' in for drive D: as the README's start command does: a folder "d:" and a link "D:" to it.
''' </summary>
Public Class FormTests

    Private ReadOnly home As String = Directory.GetCurrentDirectory()
    Private ReadOnly drive As String

    Public Sub New()
        Dim folder As String = NewFolder()
        drive = Path.Combine(folder, "d:")
        Directory.CreateDirectory(Path.Combine(drive, "unzipped"))
        Process.Start("ln", "-s d: " & Path.Combine(folder, "D:")).WaitForExit()
        Directory.SetCurrentDirectory(folder)
    End Sub

    ''' <summary>
    ''' Clicks the button and closes the message box that it shows, from a timer that ticks inside
    ''' the box's own loop.
    ''' </summary>
    Private Sub Click(ByVal buttonName As String)
        Dim boxShown As Boolean = False
        Using form As New ZIP(), closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick,
                Sub()
                    For Each box As Form In Application.OpenForms
                        If Not TypeOf box Is ZIP Then
                            boxShown = True
                            box.Close()
                            Exit For
                        End If
                    Next
                End Sub
            form.Show()
            closer.Start()
            Try
                CType(form.Controls(buttonName), Button).PerformClick()
            Finally
                Directory.SetCurrentDirectory(home)
            End Try
        End Using
        Assert.True(boxShown)
    End Sub

    <Fact>
    Public Sub ZipButtonZipsTheTextFilesWithThePassword()
        File.WriteAllText(Path.Combine(drive, "unzipped", "a.txt"), "alpha")
        File.WriteAllText(Path.Combine(drive, "unzipped", "b.txt"), "beta")
        File.WriteAllText(Path.Combine(drive, "unzipped", "c.dat"), "other")
        Click("Button1")
        Assert.Equal("a.txt=alpha|b.txt=beta", ReadZip(Path.Combine(drive, "unzipped", "unzip.zip"), "zip-setting"))
    End Sub

    <Fact>
    Public Sub UnzipButtonExtractsEveryEntryReplacingOldFiles()
        MakeZip(Path.Combine(drive, "export1.zip"), "unzip-setting", "a.txt", "new", "docs/", "", "docs/b.txt", "bee")
        File.WriteAllText(Path.Combine(drive, "unzipped", "a.txt"), "older and longer")
        Click("Button2")
        Assert.Equal("new", File.ReadAllText(Path.Combine(drive, "unzipped", "a.txt")))
        Assert.Equal("bee", File.ReadAllText(Path.Combine(drive, "unzipped", "docs", "b.txt")))
    End Sub

End Class
