' Runs each command-line argument through a dispatcher that maps short switches to session and
' power actions, then exits once the form is shown. Each action goes to the operating system: a
' Terminal Services call to disconnect the session, simulated keystrokes for the Run dialog, the
' registry for the screensaver, the shutdown tool for logoff, shutdown and restart, and
' SetSuspendState for sleep. Arguments matching no switch fall through the Select with no effect.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Public Class Form1

    <DllImportAttribute("wtsapi32.dll", EntryPoint:="WTSDisconnectSession", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function WTSDisconnectSession(ByVal hServer As System.IntPtr, ByVal sessionId As Integer, ByVal bWait As Boolean) As Boolean
    End Function

    Private Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)
    Public Delegate Sub delProcessCommand(ByVal command As String)
    Public myProcessCommand As New delProcessCommand(AddressOf ProcessCommand)

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        ' Element 0 is the program path, which matches no case; switches run in the order given,
        ' so "-scr -sl" starts the screensaver and then suspends.
        Dim sArgs() As String = Environment.GetCommandLineArgs()
        For Each argument As String In sArgs
            ProcessCommand(argument)
        Next

        ' Exiting after the loop keeps the form from staying open.
        Application.Exit()

    End Sub

    Public Sub ProcessCommand(ByVal command As String)
        Select Case command
            Case "-scr"
                ScreenSaver()
            Case "-sl"
                Sleep()
            Case "-run"
                Run()
            Case "-sw"
                SwitchUser()
            Case "-lo"
                Logoff()
            Case "-sd"
                Shutdown()
            Case "-rs"
                Restart()
        End Select
    End Sub

    Public Sub SwitchUser()
        ' IntPtr.Zero means the local server and -1 the current session; False returns without
        ' waiting for the disconnect.
        WTSDisconnectSession(IntPtr.Zero, -1, False)
    End Sub

    Public Sub ScreenSaver()
        Dim sPath As String
        Dim oReg As RegistryKey
        oReg = Registry.CurrentUser.OpenSubKey("Control Panel\Desktop")
        ' A missing value comes back as Nothing, which VB treats as equal to "", so the
        ' system-folder default is used when the setting is unset or empty.
        sPath = oReg.GetValue("SCRNSAVE.EXE")
        If sPath = "" Then sPath = Environment.GetFolderPath(Environment.SpecialFolder.System) & "\scrnsave.scr"
        System.Diagnostics.Process.Start(sPath)

    End Sub

    Public Sub Run()
        ' Pressing the left Windows key and R before releasing either opens Run.
        keybd_event(Keys.LWin, 0, 0, 0) 'Keydown
        keybd_event(Keys.R, 0, 0, 0)
        keybd_event(Keys.LWin, 0, &H2, 0) 'Keyup
        keybd_event(Keys.R, 0, &H2, 0)
    End Sub


    Public Sub Logoff()
        Dim psi As New ProcessStartInfo

        psi.CreateNoWindow = True
        psi.RedirectStandardOutput = True
        psi.UseShellExecute = False
        psi.WindowStyle = ProcessWindowStyle.Minimized

        psi.FileName = "shutdown"
        psi.Arguments = "-l"

        System.Diagnostics.Process.Start(psi)


    End Sub

    Public Sub Shutdown()
        Dim psi As New ProcessStartInfo

        psi.CreateNoWindow = True
        psi.RedirectStandardOutput = True
        psi.UseShellExecute = False
        psi.WindowStyle = ProcessWindowStyle.Minimized

        psi.FileName = "shutdown"
        ' -p turns the machine off at once, with no timeout.
        psi.Arguments = "-p"

        System.Diagnostics.Process.Start(psi)
    End Sub

    Public Sub Restart()

        Dim psi As New ProcessStartInfo

        psi.CreateNoWindow = True
        psi.RedirectStandardOutput = True
        psi.UseShellExecute = False
        psi.WindowStyle = ProcessWindowStyle.Minimized

        psi.FileName = "shutdown"
        ' Restarts, force-closing running applications, after a one-second delay.
        psi.Arguments = "-r -f -t 01"

        System.Diagnostics.Process.Start(psi)

    End Sub

    Public Sub Sleep()
        ' Suspend rather than hibernate, forced, with wake events left enabled.
        Application.SetSuspendState(PowerState.Suspend, True, False)
    End Sub

End Class
