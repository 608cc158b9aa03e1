' Stand-in for the Microsoft Visual C++ redistributable installers (vc_redist.x86.exe and
' vc_redist.x64.exe, not the real ones): saved as vc_redist86.exe or vc_redist64.exe and started, it
' lays the runtime file that Install checks for, C:\Windows\SysNative\vcruntime140.dll, in its
' working folder (on Mono a name there).

Module VcRedistStandIn
    Function Run(args As String()) As Integer
        File.WriteAllBytes("C:\Windows\SysNative\vcruntime140.dll", {})
        Console.WriteLine("VC++ runtime installer stand-in: vcruntime140.dll laid")
        Return 0
    End Function
End Module
