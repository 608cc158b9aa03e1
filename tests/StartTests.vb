''' <summary>
''' Opens Form1 directly, without a job, and checks the installer version label and the version
''' history, split on line feeds, for a heading, a bulleted feature line and a closing line.
''' </summary>
Public Class StartTests
    Inherits StandInTest

    <Fact>
    Public Sub MainWindowShowsInstallerVersionAndFormattedHistory()
        Using form As New Form1()
            form.Show()
            Assert.Equal("Installer v.42", form.lbl_Ver.Text)
            Dim history As String() = form.Txt_VersionHistory.Text.Split(ControlChars.Lf)
            Assert.Contains("Version 1.1.0.0", history)
            Assert.Contains(history, Function(line) line.StartsWith("● Order picking") AndAlso line.Contains(" - New Feature! "))
            Assert.Contains("Thanks to everyone who sent logs!", history)
        End Using
    End Sub
End Class
