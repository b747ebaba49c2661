''' <summary>
''' Runs the built NorlaDor.exe in separate Mono processes, once through installutil and once under
''' mono-service. Start puts a stubs folder first on PATH and sets one environment variable per run
''' that sends output into this instance's temporary folder. Wait_For then polls for that output.
''' The service test also seeds the database with the Database helpers so the running service has a
''' ticket to print.
''' </summary>
Public Class ServiceTests
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Private Function Start(ByVal program As String, ByVal arguments As String, ByVal variable As String, ByVal value As String) As Process
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        ' The stubs folder sits four levels above the test binaries, and ":" is the Unix PATH
        ' separator.
        Dim stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
        info.EnvironmentVariables("PATH") = stubs & ":" & info.EnvironmentVariables("PATH")
        info.EnvironmentVariables(variable) = value
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Polls up to 60 times, 500 ms apart, which gives about 30 seconds before it returns False.
    ''' </summary>
    Private Function Wait_For(ByVal found As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 60
            If found() Then Return True
            Threading.Thread.Sleep(500)
        Next
        Return False
    End Function

    <Fact>
    Public Sub Installing_runs_ProjectInstaller_which_sets_three_restart_actions_through_sc()
        Dim log As String = Path.Combine(folder, "cmd.log")

        ' The test expects the log file named by CMD_EXE_LOG to receive the command that the
        ' installer runs.
        Dim install As Process = Start("mono", "/usr/lib/mono/4.5/installutil.exe NorlaDor.exe", "CMD_EXE_LOG", log)

        Assert.True(install.WaitForExit(60000) AndAlso install.ExitCode = 0)
        Assert.True(Wait_For(Function() File.Exists(log)))
        ' The reset period is 0, and each of the three failure actions is a restart with a 0
        ' delay.
        Assert.Equal("/c SC failure NorlaDor reset= 0 actions= restart/0/restart/0/restart/0", File.ReadAllText(log).Trim())
    End Sub

    <Fact>
    Public Sub The_service_prints_an_order_on_its_timer_and_logs_its_stop()
        Dim ticket As String = Path.Combine(folder, "grill")
        Dim events As String = Path.Combine(folder, "events")
        New_Order()
        Add_Line(1, 101, "Burger", 1)
        Add_Printer(1, ticket, 101)

        ' --no-daemon keeps the process in the foreground so it can be killed by its id, and
        ' MONO_EVENTLOG_TYPE sends event log entries to local files under the events folder.
        Dim service As Process = Start("mono-service", "--no-daemon -l:" & Path.Combine(folder, "lock") & " NorlaDor.exe", "MONO_EVENTLOG_TYPE", "local:" & events)
        Dim printed As Boolean = Wait_For(Function() File.Exists(ticket) AndAlso File.ReadAllText(ticket).Contains("1 Burger"))
        ' SIGTERM lets mono-service stop the service in the normal way rather than ending it
        ' outright.
        Process.Start("kill", "-TERM " & service.Id).WaitForExit()

        Assert.True(printed)
        Assert.True(service.WaitForExit(30000))
        ' The stop must leave an entry in one of the local event log files.
        Assert.Contains(Directory.GetFiles(events, "*.log", SearchOption.AllDirectories), Function(f) File.ReadAllText(f).Contains("EntryType: 8"))
    End Sub
End Class
