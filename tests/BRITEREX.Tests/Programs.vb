''' <summary>
''' Runs the repository's programs from bin/ under mono, as the README starts them.
''' </summary>
Public Module Programs
    Public ReadOnly RootDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../.."))
    Public ReadOnly BinDir As String = Path.Combine(RootDir, "bin")

    ''' <param name="tools">A folder searched before stubs/bin, for a test's own stand-in.</param>
    Public Sub Run(ByVal program As String, Optional ByVal tools As String = "")
        Dim info As New ProcessStartInfo("mono", Path.Combine(BinDir, program))
        info.UseShellExecute = False
        info.EnvironmentVariables("PATH") = If(tools = "", "", tools & ":") & Path.Combine(RootDir, "stubs/bin") & ":" & Environment.GetEnvironmentVariable("PATH")
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(info)
            Assert.True(p.WaitForExit(60000), program & " did not exit")
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub
End Module
