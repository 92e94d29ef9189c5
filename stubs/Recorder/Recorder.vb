' Stand-in for the Windows Installer (msiexec.exe) and the Windows shell (cmd.exe), which this machine
' lacks. It is built as msiexec.exe and copied to cmd.exe, each started by the script of that name
' in stubs/; it does nothing but record how it was called: one line a call, its arguments, appended
' to <its file name>.log in the temp folder.
Module Recorder

    Sub Main(ByVal args() As String)
        Dim name As String = IO.Path.GetFileName(Environment.GetCommandLineArgs()(0))
        Dim line As String = ""
        For Each arg As String In args
            If arg.Contains(" ") Then arg = """" & arg & """"
            line &= If(line = "", "", " ") & arg
        Next
        IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), name & ".log"), line & vbLf)
    End Sub
End Module
