' Stand-in for Windows' wmic (not the real tool): answers "sysaccount where sid="SID" get name" with
' the "Name" header and the name of the well-known account that has that SID.
Module WmicStandIn
    Private ReadOnly WellKnownAccounts As New Dictionary(Of String, String) From {
        {"S-1-1-0", "Everyone"}, {"S-1-5-18", "SYSTEM"}, {"S-1-5-19", "LOCAL SERVICE"},
        {"S-1-5-20", "NETWORK SERVICE"}, {"S-1-5-32-544", "Administrators"}, {"S-1-5-32-545", "Users"}}

    Function Run(args As String()) As Integer
        Dim query As String = String.Join(" ", args)
        Dim sid As Match = Regex.Match(query, "^sysaccount where sid=""?([^"" ]+)""? get name$", RegexOptions.IgnoreCase)
        If Not sid.Success Then
            Console.WriteLine("Invalid query.")
            Return 1
        End If
        If Not WellKnownAccounts.ContainsKey(sid.Groups(1).Value) Then
            Console.WriteLine("No Instance(s) Available.")
            Return 0
        End If
        Console.WriteLine("Name      ")
        Console.WriteLine($"{WellKnownAccounts(sid.Groups(1).Value)}  ")
        Console.WriteLine()
        Return 0
    End Function
End Module
