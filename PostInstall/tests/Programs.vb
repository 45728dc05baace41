''' <summary>
''' Starts the built programs under Mono, from the test's output folder, as their users start them.
''' </summary>
Friend Module Programs
    ''' <summary>
    ''' The built programs sit in this folder, so relative names such as "PostInstall.exe" resolve
    ''' when it is used as the working directory.
    ''' </summary>
    Public ReadOnly Output As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(Output, "../../../../../stubs"))

    Function RunMono(arguments As String, Optional variable As String = Nothing, Optional value As String = Nothing) As (Code As Integer, Out As String, Err As String)
        Dim info As New ProcessStartInfo("mono", arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = Output}
        If variable IsNot Nothing Then info.EnvironmentVariables(variable) = value
        Using proc = Process.Start(info)
            ' Stderr is read asynchronously while stdout is read to the end, so a full stderr pipe
            ' cannot block the child while this side waits on stdout.
            Dim err = proc.StandardError.ReadToEndAsync()
            Dim out = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            ' err.Result is only read after exit, when the stream has ended.
            Return (proc.ExitCode, out, err.Result)
        End Using
    End Function
End Module
