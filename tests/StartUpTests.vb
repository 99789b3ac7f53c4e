Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Runs the built exe as the start command runs it, from a copy of its folder with the test's own
''' SuClient.ini, against the local MariaDB.
''' </summary>
Public Class StartUpTests
    Implements IDisposable

    ''' <summary>
    ''' The built exe's output folder, reached by climbing two levels from the test's base
    ''' directory.
    ''' </summary>
    Private Shared ReadOnly ExeDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "bin")
    Private Const Answer As String = "DirectStart z 11111 on {0}: {1}"

    ''' <summary>
    ''' Each test instance gets its own random temporary folder, so no two runs share files.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private Program As Process

    ''' <summary>
    ''' Starts the exe with section [0002] holding IniLines; Dispose ends it.
    ''' </summary>
    Private Sub Start(ByVal ParamArray IniLines As String())
        Directory.CreateDirectory(Dir)
        ' Every file is copied so that the exe finds its DLLs beside it, as it would in its own
        ' folder.
        For Each FileName In Directory.GetFiles(ExeDir)
            File.Copy(FileName, Path.Combine(Dir, Path.GetFileName(FileName)))
        Next
        File.WriteAllLines(Path.Combine(Dir, "SuClient.ini"), {"[0002]"}.Concat(IniLines))
        Dim Info As New ProcessStartInfo("mono", Path.Combine(Dir, "cspInfoDirectStart.exe")) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all lets Mono resolve the Windows-style paths the exe may use.
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Program = Process.Start(Info)
    End Sub

    ''' <summary>
    ''' The first line that the exe prints, or Nothing when it prints none within a minute.
    ''' </summary>
    Private Function FirstLine(ByVal ParamArray IniLines As String()) As String
        Start(IniLines)
        Dim Line = Program.StandardOutput.ReadLineAsync()
        ' Wait returns False after 60000 ms without a line, giving Nothing; the still-running
        ' process is left for Dispose to kill.
        Return If(Line.Wait(60000), Line.Result, Nothing)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Program.HasExited Then Program.Kill()
        ' The process must have ended before its folder is deleted.
        Program.WaitForExit()
        Program.Dispose()
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub StartUpWritesTheShortcutAndHandsConnectionUserAndComputerToDirectStart()
        ' Deleting the shortcut first means the assertion below can only pass on a file written by
        ' this run.
        File.Delete("/cspInfoDirectStart.lnk")
        Assert.Equal(String.Format(Answer, Environment.MachineName, "csuser@localhost"),
                     FirstLine("02=127.0.0.1", "04=cs2002", "05=4", "106=3306"))
        ' Assert.Contains on the line array needs one whole line to match exactly.
        Assert.Contains("TargetPath=c:\talnetro\bin\cspInfoDirectStart.exe", File.ReadAllLines("/cspInfoDirectStart.lnk"))
    End Sub

    <Fact>
    Public Sub OdbcStartUpWithoutAPortReachesTheServerOn3306()
        Assert.Equal(String.Format(Answer, Environment.MachineName, "csuser@localhost"),
                     FirstLine("02=127.0.0.1", "05=3"))
    End Sub

    <Fact>
    Public Sub ConnectorNetStartUpWithoutAPortConnectsTo3106()
        Dim Listener As New TcpListener(IPAddress.Loopback, 3106)
        Listener.Start()
        Start("02=127.0.0.1", "05=4")
        ' 60000000 microseconds is 60 seconds; a listening socket turns readable once a connection
        ' is pending, so the test checks only that a connection to 3106 was attempted.
        Dim Connected As Boolean = Listener.Server.Poll(60000000, SelectMode.SelectRead)
        Listener.Stop()
        Assert.True(Connected)
    End Sub

    <Fact>
    Public Sub AnotherConnectionTypeHandsDirectStartNoConnection()
        ' With 05=9 the test expects DirectStart to print its "no connection" answer.
        Assert.Equal(String.Format(Answer, Environment.MachineName, "no connection"),
                     FirstLine("02=127.0.0.1", "05=9", "106=3306"))
    End Sub

End Class
