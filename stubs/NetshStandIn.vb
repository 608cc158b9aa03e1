' Stand-in for Windows' netsh (not the real tool): keeps URL reservations and firewall rules in the
' state file beside itself, named after it with ".state", one "urlacl URL USER" or "rule NAME ARGS" line each, and prints
' what netsh prints for "http show|add|delete urlacl" and "advfirewall firewall add|delete rule".

Module NetshStandIn
    Function Run(args As String()) As Integer
        Dim stateFile As String = Reflection.Assembly.GetEntryAssembly().Location & ".state"
        Dim state As List(Of String) = If(File.Exists(stateFile), File.ReadAllLines(stateFile).ToList(), New List(Of String))
        Dim named = Function(key As String) As String
                        Dim arg As String = args.FirstOrDefault(Function(a) a.StartsWith(key & "=", StringComparison.OrdinalIgnoreCase))
                        Return If(arg Is Nothing, "", arg.Substring(key.Length + 1).Trim(""""c))
                    End Function
        Dim command As String = String.Join(" ", args.Take(3)).ToLowerInvariant()
        Select Case command
            Case "http show urlacl"
                Console.WriteLine()
                Console.WriteLine("URL Reservations: ")
                Console.WriteLine("----------------- ")
                For Each entry In state.Where(Function(s) s.StartsWith("urlacl ") AndAlso (named("url") = "" OrElse s.Split(" "c)(1) = named("url")))
                    Console.WriteLine()
                    Console.WriteLine($"    Reserved URL            : {entry.Split(" "c)(1)} ")
                    Console.WriteLine($"        User: \{entry.Split(" "c)(2)}")
                    Console.WriteLine("            Listen: Yes")
                    Console.WriteLine("            Delegate: No")
                Next
            Case "http add urlacl"
                If state.Any(Function(s) s.StartsWith($"urlacl {named("url")} ")) Then
                    Console.WriteLine("Url reservation add failed, Error: 183")
                    Console.WriteLine("Cannot create a file when that file already exists.")
                    Return 1
                End If
                ' Unlike netsh, this adds the reservation without requiring an elevated prompt or
                ' checking that the URL and user are well-formed. Netsh refuses in those cases.
                state.Add($"urlacl {named("url")} {named("user")}")
                Console.WriteLine()
                Console.WriteLine("URL reservation successfully added")
            Case "http delete urlacl"
                If state.RemoveAll(Function(s) s.StartsWith($"urlacl {named("url")} ")) = 0 Then
                    Console.WriteLine("Url reservation delete failed, Error: 2")
                    Console.WriteLine("The system cannot find the file specified.")
                    Return 1
                End If
                Console.WriteLine()
                Console.WriteLine("URL reservation successfully deleted")
            Case "advfirewall firewall add"
                ' Netsh requires an elevated prompt and the name, dir and action arguments for a
                ' new rule. This keeps whatever follows without checking.
                state.Add($"rule {named("name")} {String.Join(" ", args.Skip(4))}")
                Console.WriteLine("Ok.")
            Case "advfirewall firewall delete"
                Dim removed As Integer = state.RemoveAll(Function(s) s.StartsWith($"rule {named("name")} "))
                If removed = 0 Then
                    Console.WriteLine("No rules match the specified criteria.")
                    Return 1
                End If
                Console.WriteLine($"Deleted {removed} rule(s).")
                Console.WriteLine("Ok.")
            Case Else
                Console.WriteLine($"The following command was not found: {String.Join(" ", args)}.")
                Return 1
        End Select
        File.WriteAllLines(stateFile, state)
        Return 0
    End Function
End Module
