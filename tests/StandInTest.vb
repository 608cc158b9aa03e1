<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests: each runs in the run's working folder (where the SqlLocalDb stand-in and the
''' VC++ runtime file lie) with the stand-ins that start.sh started, from an empty registry key.
''' </summary>
Public MustInherit Class StandInTest
    Protected Shared ReadOnly Work As String = Environment.GetEnvironmentVariable("STANDIN_WORK")

    Protected Sub New()
        Environment.CurrentDirectory = Work
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\ValviRa\BrickTrac", False)
    End Sub
End Class
