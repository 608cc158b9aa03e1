' Stand-in for SQL Server LocalDB's SqlLocalDb tool (not the real tool). It keeps its instances in
' the state file beside itself, named after it with ".instances", one "NAME VERSION SHARED_NAME" line each, and
' answers "i", "i NAME", "c NAME VERSION [-s]" and "h NAME SHARED_NAME" as the real tool prints them.

Module SqlLocalDbStandIn
    Function Run(args As String()) As Integer
        Dim stateFile As String = Reflection.Assembly.GetEntryAssembly().Location & ".instances"
        Dim instances As List(Of String()) = If(File.Exists(stateFile), File.ReadAllLines(stateFile), {}).Select(Function(l) l.Split(" "c)).ToList()
        Dim find = Function(name As String) instances.FirstOrDefault(Function(i) String.Equals(i(0), name, StringComparison.OrdinalIgnoreCase))
        Select Case If(args.Length > 0, args(0).ToLowerInvariant(), "")
            Case "i"
                If args.Length = 1 Then
                    instances.ForEach(Sub(i) Console.WriteLine(i(0)))
                    Return 0
                End If
                Dim instance As String() = find(args(1))
                If instance Is Nothing Then
                    Console.WriteLine($"The automatic instance ""{args(1)}"" is not created.")
                    Return 0
                End If
                Console.WriteLine($"Name:               {instance(0)}")
                Console.WriteLine($"Version:            {instance(1)}")
                Console.WriteLine($"Shared name:        {If(instance(2) = "-", "", instance(2))}")
                ' Every found instance reports Running. SqlLocalDb reports Stopped for one created
                ' without -s or stopped since.
                Console.WriteLine("State:              Running")
            Case "c"
                If find(args(1)) IsNot Nothing Then
                    Console.WriteLine($"Creation of LocalDB instance ""{args(1)}"" with version {args(2)} failed because of the following error:")
                    Console.WriteLine("The specified LocalDB instance already exists.")
                    Return 1
                End If
                ' The given version just gets ".1000.0" appended. SqlLocalDb refuses a version
                ' that is not installed.
                instances.Add({args(1), $"{args(2)}.1000.0", "-"})
                Console.WriteLine($"LocalDB instance ""{args(1)}"" created with version {args(2)}.1000.0.")
                If args.Contains("-s") Then Console.WriteLine($"LocalDB instance ""{args(1)}"" started.")
            Case "h"
                Dim instance As String() = find(args(1))
                If instance Is Nothing Then
                    Console.WriteLine($"Sharing of LocalDB instance ""{args(1)}"" failed because of the following error:")
                    Console.WriteLine("The specified LocalDB instance does not exist.")
                    Return 1
                End If
                instance(2) = args(2)
                Console.WriteLine($"Private LocalDB instance ""{args(1)}"" shared with the shared name: ""{args(2)}"".")
            Case Else
                Console.WriteLine("Unknown command. Use: i [NAME] | c NAME VERSION [-s] | h NAME SHARED_NAME")
                Return 1
        End Select
        File.WriteAllLines(stateFile, instances.Select(Function(i) String.Join(" ", i)))
        Return 0
    End Function
End Module
