''' <summary>
''' Runs the built gwebcmd.exe under mono (MONO_IOMAP=all) as a user runs it, in a working folder.
''' </summary>
Friend Module GwebcmdProcess

    ' The test folder; Assembly.Location may name a shadow copy.
    Friend ReadOnly ExeFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "gwebcmd.exe")

    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "gwebcmd-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Returns the exit code; output gets stdout. exe defaults to the built gwebcmd.exe; a copy
    ''' elsewhere finds its libraries by MONO_PATH.
    ''' </summary>
    Friend Function RunGwebcmd(folder As String, ByRef output As String, ParamArray args() As String) As Integer
        Return RunExe(ExeFile, folder, output, args)
    End Function

    Friend Function RunExe(exe As String, folder As String, ByRef output As String, ParamArray args() As String) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = folder}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_PATH") = Path.GetDirectoryName(ExeFile)
        Using p As Process = Process.Start(psi)
            output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

End Module
