' Stand-in for the SQL Server LocalDB installer (SqlLocalDB.msi, not the real one): saved by the
' installer as bricktracsqlinstall.msi and started, it records that it ran and ends with 0. The
' SqlLocalDb tool it would install is the SqlLocalDb stand-in that the start lays.

Module LocalDbInstallerStandIn
    Function Run(args As String()) As Integer
        Record("LocalDB installer stand-in ran")
        Return 0
    End Function
End Module
