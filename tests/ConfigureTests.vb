''' <summary>
''' Clicks Configure twice through RunJob, answering "Yes" and "OK" each time, and checks that the
''' first run opens the firewall door and the second finds it open and closes it. It also checks
''' that RunProcessWait returns every output line and that a Start Menu shortcut records its target
''' path.
''' </summary>
Public Class ConfigureTests
    Inherits StandInTest

    <Fact>
    Public Sub FirewallDoorOpensThenCloses()
        Dim opening As List(Of String) = RunJob(Sub(form) form.Btn_Configure.PerformClick(), "Yes", "OK")
        Assert.Equal("Firewall door successfully opened!", opening.Last())
        Dim closing As List(Of String) = RunJob(Sub(form) form.Btn_Configure.PerformClick(), "Yes", "OK")
        Assert.StartsWith("The firewall door for BrickTrac is OPEN", closing.First())
        Assert.Equal("Firewall door successfully closed", closing.Last())
    End Sub

    <Fact>
    Public Sub RunProcessWaitReadsMoreOutputThanAPipeHolds()
        ' seq writes 30000 lines, more than a pipe holds unread, so the call runs on a task with a
        ' 30-second wait; a hang then fails the assertion instead of stalling the whole run.
        Dim run As Tasks.Task(Of List(Of String)) = Tasks.Task.Run(Function() RunProcessWait("seq", "1 30000"))
        Assert.True(run.Wait(30000), "RunProcessWait did not return")
        Assert.Equal(30000, run.Result.Count)
    End Sub

    <Fact>
    Public Sub StartMenuShortcutNamesItsTarget()
        Dim shortcut As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu), "Programs", "BrickTrac") & "\BrickTrac.lnk"
        File.Delete(shortcut)
        CreateStartMenuShortcut(Form1.installDir & "\BrickTrac.exe")
        Assert.Contains($"TargetPath={Form1.installDir}\BrickTrac.exe", File.ReadAllText(shortcut))
    End Sub
End Class
