' Stand-in for the BrickTrac app itself (another program, not here): the web stand-in serves this
' program as the app file, and started as BrickTrac.exe it writes that it started, with its
' arguments, to the run's file, and ends.

Module AppStandIn
    Function Run(args As String()) As Integer
        Record($"BrickTrac app stand-in started: {String.Join(" ", args)}")
        Return 0
    End Function
End Module
