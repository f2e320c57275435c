Imports SystemControlsHelper

Public Class SystemControlsHelperTests
    Inherits StubsLog

    ' -lo, -sd and -rs run shutdown: only ever the stand-in, never this machine's own.
    Public Sub New()
        Dim folders() As String = Environment.GetEnvironmentVariable("PATH").Split(":"c)
        Dim first As String = Array.Find(folders, Function(folder) File.Exists(Path.Combine(folder, "shutdown")))
        ' The first shutdown found on PATH must come from stubs/bin. Array.Find gives Nothing when
        ' none is found, and that fails the assertion too.
        Assert.True(first IsNot Nothing AndAlso first.EndsWith(Path.Combine("stubs", "bin")), "run the tests through stubs/run")
    End Sub

    <Theory>
    <InlineData("-scr", "scrnsave.scr ")>
    <InlineData("-run", "user32 keybd_event key 91 down", "user32 keybd_event key 82 down", "user32 keybd_event key 91 up", "user32 keybd_event key 82 up")>
    <InlineData("-sw", "wtsapi32 WTSDisconnectSession session -1 wait 0")>
    <InlineData("-lo", "shutdown -l")>
    <InlineData("-sd", "shutdown -p")>
    <InlineData("-rs", "shutdown -r -f -t 01")>
    <InlineData("-xx")>
    Public Sub SwitchCallsWhatWindowsDoesForIt(ByVal command As String, ByVal ParamArray expected() As String)
        Dim form As New Form1()
        form.ProcessCommand(command)

        ' For -xx no lines are expected, so Lines returns at once and the log must stay empty.
        Assert.Equal(expected, Lines(expected.Length))
    End Sub

    <Fact>
    Public Sub ProgramRunsItsSwitchesInOrderAndExits()
        Using program As Process = StartBuilt(GetType(Form1), "-sw -run")
            ' Given switches on its command line, the program runs them and quits by itself with
            ' exit code 0 within the 20-second wait.
            Assert.True(program.WaitForExit(20000))
            Assert.Equal(0, program.ExitCode)
        End Using

        ' The log order mirrors the argument order: the call for -sw comes before the key presses
        ' for -run.
        Assert.Equal({"wtsapi32 WTSDisconnectSession session -1 wait 0",
                      "user32 keybd_event key 91 down", "user32 keybd_event key 82 down",
                      "user32 keybd_event key 91 up", "user32 keybd_event key 82 up"}, Lines(5))
    End Sub
End Class
