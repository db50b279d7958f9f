Imports System.IO
Imports System.Text
Imports Xunit

' Each test starts the built program under mono, as the README's start command does, and answers
' its message boxes with xdotool; the tests of one class run one at a time.
Public Class InstallerTests
    Implements IDisposable

    ''' <summary>
    ''' Goes up four folders from the test assembly's folder; the src and stubs paths below are
    ''' resolved from there, so the build output must stay at that depth.
    ''' </summary>
    Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Shared ReadOnly StubBin As String = Path.Combine(Root, "stubs", "bin")
    Const AppTitle As String = "SQLExpress2008R264bit"
    Const Missing As String = "Windows Installer 4.5 missing"
    Const Welcome As String = "Custom SQL Express Installer"
    Const Finished As String = "Custom SQL Express Installation finished"
    Const StandIn As String = "SQLEXPR_x64_ENU stand-in: "

    ReadOnly output As New StringBuilder
    Dim program As Process

    Private Shared Function Run(ByVal file As String, ByVal args As String, Optional ByVal workDir As String = Nothing,
                                Optional ByVal tmpDir As String = Nothing) As Process
        ' UseShellExecute must be False both to redirect standard output and to set environment
        ' variables for the child.
        Dim info As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        If workDir IsNot Nothing Then info.WorkingDirectory = workDir
        ' Mono's Path.GetTempPath reads TMPDIR, so this picks the temp folder the started program
        ' writes into.
        If tmpDir IsNot Nothing Then info.EnvironmentVariables("TMPDIR") = tmpDir
        Return Process.Start(info)
    End Function

    Private Sub StartProgram(ByVal workDir As String, ByVal tmpDir As String)
        program = Run("mono", """" & Path.Combine(Root, "src", "bin", "Debug", "net48", "SQLExpress2008R264bit.exe") & """", workDir, tmpDir)
        ' The handler runs on a reader thread, so every access to output takes the same lock; a
        ' Nothing Data marks the end of the stream.
        AddHandler program.OutputDataReceived, Sub(s, e)
                                                   SyncLock output
                                                       If e.Data IsNot Nothing Then output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        ' The handler is attached before reading begins, so no early line is missed.
        program.BeginOutputReadLine()
    End Sub

    Private ReadOnly Property Printed As String
        Get
            SyncLock output
                Return output.ToString()
            End SyncLock
        End Get
    End Property

    ' Waits for the message box of that title and answers it with the key (Return, or Escape for No).
    ' The search is repeated, as it fails when a window closes while it reads the window list.
    Private Shared Sub Answer(ByVal title As String, Optional ByVal key As String = "Return")
        Dim id As String = Nothing
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do While String.IsNullOrEmpty(id) AndAlso Date.Now < deadline
            Threading.Thread.Sleep(300)
            ' The ^ and $ anchors make the whole window name match the title, so one title never
            ' matches a longer one; only the first id printed is used.
            Dim search As Process = Run("xdotool", "search --onlyvisible --name ""^" & title & "$""")
            id = search.StandardOutput.ReadLine()
            search.WaitForExit()
        Loop
        Assert.False(String.IsNullOrEmpty(id), "no message box """ & title & """")
        ' --sync waits until the window actually has focus, so the key goes to the message box.
        Run("xdotool", "windowfocus --sync " & id & " key " & key).WaitForExit()
    End Sub

    Private Shared Function NewFolder() As String
        ' A random name under the system temp folder gives each call an empty folder of its own.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Sub AssertEnds()
        Assert.True(program.WaitForExit(15000), "the program did not end")
        ' The timed wait can return before the output events are done; the untimed wait also waits
        ' for the redirected stream to end.
        program.WaitForExit() ' lets the output reader finish
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only a program still running is killed, so a test that fails mid-way leaves no open
        ' message box for the next test.
        If program IsNot Nothing AndAlso Not program.HasExited Then program.Kill()
    End Sub

    <Fact>
    Public Sub WithoutMsiDllItSaysInstallerMissingAndEndsOnNo()
        ' The working folder is empty, so there is no msi.dll beside the program.
        StartProgram(NewFolder(), NewFolder())
        Answer(Missing, "Escape")
        AssertEnds()
        Assert.DoesNotContain(StandIn, Printed)
    End Sub

    <Theory>
    <InlineData("4.4.0.0", Missing)>
    <InlineData("5.0.0.0", Welcome)>
    Public Sub MsiVersionDecidesWhetherInstallGoesOn(ByVal version As String, ByVal firstBox As String)
        Dim workDir As String = NewFolder()
        Dim build As Process = Run("dotnet", "build -nologo -v q -p:FileVersion=" & version & " -o """ & workDir & """ stubs/msi", Root)
        ' Draining output before waiting keeps a full pipe from blocking the build.
        build.StandardOutput.ReadToEnd()
        build.WaitForExit()
        Assert.Equal(0, build.ExitCode)
        StartProgram(workDir, NewFolder())
        ' Only the first box is answered; Dispose kills the program afterwards.
        Answer(firstBox)
    End Sub

    <Fact>
    Public Sub InstallRunsSetupWithItsSwitchesThenDeletesIt()
        Dim scratch As String = NewFolder()
        StartProgram(StubBin, scratch)
        Answer(Welcome)
        Answer(Finished)
        AssertEnds()
        For Each switch As String In {"/QS", "/ACTION=Install", "/FEATURES=SQL", "/INSTANCENAME=SQLEXPRESS",
                                      "/INSTANCEID=SQLEXPRESS", "/ENABLERANU=1",
                                      "/SQLSVCACCOUNT=NT Authority\Network Service", "/AddCurrentUserAsSqlAdmin"}
            ' The trailing newline makes each check match a whole printed line, not just its
            ' beginning.
            Assert.Contains(StandIn & switch & Environment.NewLine, Printed)
        Next
        Assert.False(File.Exists(Path.Combine(scratch, "SQLEXPR_x64_ENU.exe")))
    End Sub

    <Fact>
    Public Sub UnwritableTempFolderShowsTheErrorThenFinishesWithoutSetup()
        ' TMPDIR names a folder that does not exist, so writing the setup fails; the box titled
        ' AppTitle shows that error before Finished appears.
        StartProgram(StubBin, Path.Combine(NewFolder(), "missing"))
        Answer(Welcome)
        Answer(AppTitle)
        Answer(Finished)
        AssertEnds()
        Assert.DoesNotContain(StandIn, Printed)
    End Sub

End Class
