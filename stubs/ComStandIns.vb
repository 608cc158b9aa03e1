' Stand-ins for the two COM objects the installer creates with CreateObject (there is no COM here):
' "WScript.Shell" (CreateShortcut, then TargetPath, WindowStyle and Save) and "Shell.Application"
' (Open). The installer references this assembly only when not built on Windows.

<ProgId("WScript.Shell")>
Public Class WshShell
    Public Function CreateShortcut(path As String) As WshShortcut
        Return New WshShortcut With {.FullName = path}
    End Function
End Class

Public Class WshShortcut
    Public Property FullName As String
    Public Property TargetPath As String
    Public Property WindowStyle As Integer = 1

    ''' <summary>Writes the shortcut file at its path, naming its target.</summary>
    Public Sub Save()
        File.WriteAllText(FullName, $"[Shortcut]{vbLf}TargetPath={TargetPath}{vbLf}WindowStyle={WindowStyle}{vbLf}")
    End Sub
End Class

<ProgId("Shell.Application")>
Public Class ShellApplication
    ''' <summary>No browser is here: hands the URL to the run, in the file that STANDIN_OPENED names, and prints it.</summary>
    Public Sub Open(url As String)
        Record(url)
    End Sub
End Class
