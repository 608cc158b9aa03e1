<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests: each runs in the run's working folder (where the SqlLocalDb stand-in lies and the
''' VC++ installer stand-in lays the runtime file) with the stand-ins that start.sh started, from an empty registry key.
''' </summary>
Public MustInherit Class StandInTest
    Protected Shared ReadOnly Work As String = Environment.GetEnvironmentVariable("STANDIN_WORK")
    Protected Const DbName As String = "BrickTracDB2"
    ' The database's files as CreateNewDatabase names them, less the extension.
    Protected Shared ReadOnly DbFiles As String = $"{GetDataPath.Replace(" Installer", "")}\{DbName}"

    Protected Sub New()
        Environment.CurrentDirectory = Work
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\ValviRa\BrickTrac", False)
    End Sub

    ''' <summary>Drops the databases that the jobs make or read on the SQL Server stand-in, and their files.</summary>
    Protected Shared Sub DropDatabases()
        For Each database In {DbName, "BrickTracDB"}
            DoSql(New SqlConnection(GetBaseConnectionString("localhost")), $"DROP DATABASE IF EXISTS {database};")
        Next
        For Each leftover In Directory.GetFiles(Path.GetDirectoryName(DbFiles), Path.GetFileName(DbFiles) & "*")
            File.Delete(leftover)
        Next
    End Sub

    Protected Shared Function Registered(name As String) As Integer
        Return GetSqlVal(Of Integer)(New SqlConnection(GetBaseConnectionString("localhost")), "SELECT COUNT(1) FROM sys.databases WHERE name=@dbName",
                                     New List(Of SqlParameter) From {New SqlParameter("@dbName", name)})
    End Function

    ''' <summary>
    ''' Runs a job on a UI thread of its own, with the program's Form1, answering its prompts in order,
    ''' and returns their texts; each answer must be used. An Application.Exit in the job (which Mono
    ''' posts to the first UI thread's queue) then cannot end a later test's prompts.
    ''' </summary>
    Protected Shared Function Answering(job As Action(Of Form1), ParamArray answers As String()) As List(Of String)
        Dim prompts As List(Of String) = Nothing
        Dim failure As ExceptionDispatchInfo = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     Using form As New Form1(), dialogs As New Dialogs(answers)
                                         job(form)
                                         prompts = dialogs.Prompts
                                         Assert.Equal(0, dialogs.Unanswered)
                                     End Using
                                 Catch ex As Exception
                                     failure = ExceptionDispatchInfo.Capture(ex)
                                 End Try
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        failure?.Throw()
        Assert.DoesNotContain(prompts, Function(p) p.StartsWith("UNEXPECTED"))
        Return prompts
    End Function

    ''' <summary>Runs a job as the program runs it: Form1 shown, the job clicks its button.</summary>
    Protected Shared Function RunJob(job As Action(Of Form1), ParamArray answers As String()) As List(Of String)
        Return Answering(Sub(form)
                             form.Show()
                             job(form)
                         End Sub, answers)
    End Function
End Class
