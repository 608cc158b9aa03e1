' Stand-in entry point (not part of the installer). One program serves every stand-in:
'   StandIns.exe web SITE_DIR UPLOAD_DIR CERT.p12 PORT   the web servers' stand-in (WebStandIn.vb)
'   StandIns.exe sql STATE_DIR [PORT]                     the SQL Server stand-in (SqlServerStandIn.vb)
' Copied under the names netsh, wmic or SqlLocalDb it acts as that tool; served and saved as BrickTrac.exe,
' bricktracsqlinstall.msi or vc_redist86/64.exe it acts as the app, the LocalDB installer or the VC++ one.

Module Program
    Function Main(args As String()) As Integer
        ' The name it was started under; on Mono a Windows path's backslashes may stay in the file name.
        Select Case LCase(Path.GetFileNameWithoutExtension(Reflection.Assembly.GetEntryAssembly().Location.Split("\"c).Last()))
            Case "netsh" : Return NetshStandIn.Run(args)
            Case "wmic" : Return WmicStandIn.Run(args)
            Case "sqllocaldb" : Return SqlLocalDbStandIn.Run(args)
            Case "bricktrac" : Return AppStandIn.Run(args)
            Case "bricktracsqlinstall" : Return LocalDbInstallerStandIn.Run(args)
            Case "vc_redist86", "vc_redist64" : Return VcRedistStandIn.Run(args)
        End Select
        Select Case If(args.Length > 0, args(0), "")
            Case "web" : WebStandIn.Serve(args(1), args(2), args(3), CInt(args(4)))
            Case "sql" : SqlServerStandIn.Serve(args(1), If(args.Length > 2, CInt(args(2)), 1433))
            Case Else
                Console.Error.WriteLine("usage: StandIns.exe web SITE_DIR UPLOAD_DIR CERT.p12 PORT | sql STATE_DIR [PORT]")
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>Hands a line to the run, in the file that STANDIN_OPENED names, and prints it.</summary>
    Sub Record(line As String)
        Dim opened As String = Environment.GetEnvironmentVariable("STANDIN_OPENED")
        If Not String.IsNullOrEmpty(opened) Then File.AppendAllText(opened, line & vbLf)
        Console.WriteLine(line)
    End Sub
End Module
