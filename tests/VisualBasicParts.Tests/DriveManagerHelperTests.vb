Imports DriveManagerHelper

''' <summary>
''' Drives Form1 from DriveManagerHelper with drive letter E and checks, through each test's log,
''' which system calls or programs every command asks for.
''' </summary>
Public Class DriveManagerHelperTests
    Inherits StubsLog

    Private ReadOnly form As New Form1()

    <Theory>
    <InlineData("/di", "mpr WNetCancelConnection2A E: flags 1 force -1")>
    <InlineData("/pr", "shell32 ShellExecuteEx verb properties file E: mask 12 show 1")>
    <InlineData("/de", "dfrgui.exe E:")>
    <InlineData("/ch", "chkdsk.exe E:")>
    <InlineData("/fo", "shell32 SHFormatDrive drive 4 (E:) format id 0xFFFF options 0")>
    <InlineData("/cl", "cleanmgr.exe /D E")>
    <InlineData("/ba", "sdclt.exe ")>
    <InlineData("/xx")>
    Public Sub CommandCallsWhatWindowsDoesForIt(ByVal command As String, ByVal ParamArray expected() As String)
        form.ProcessCommand("E", command)

        ' Lines waits for as many lines as are expected. For /xx that is zero, so it returns at
        ' once and the test demands an empty log.
        Assert.Equal(expected, Lines(expected.Length))
    End Sub

    ' /re and /sa answer SafeEjectDrive with a message box: True for a free volume, False for one in use.
    <Fact>
    Public Sub SafeEjectEjectsOnlyAFreeVolume()
        Assert.True(form.SafeEjectDrive("E"))
        ' Inside this block the volume is locked. The same call that just succeeded now gets "in
        ' use" from CreateFileA and returns False.
        Using New Holder("E")
            Assert.False(form.SafeEjectDrive("E"))
        End Using

        Assert.Equal({"kernel32 CreateFileA \\.\E: share 0: opened",
                      "kernel32 DeviceIoControl IOCTL_STORAGE_EJECT_MEDIA volume E:",
                      "kernel32 CloseHandle volume E:",
                      "kernel32 CreateFileA \\.\E: share 0: in use"}, Lines(4))
    End Sub

    <Fact>
    Public Sub EjectWorksWhileTheVolumeIsInUse()
        Using New Holder("E")
            form.ProcessCommand("E", "/ej")
        End Using

        ' Share mode 7 (read, write and delete sharing) lets the open succeed despite the lock,
        ' where share 0 in SafeEjectDrive fails.
        Assert.Equal({"kernel32 CreateFileA \\.\E: share 7: opened",
                      "kernel32 DeviceIoControl IOCTL_STORAGE_EJECT_MEDIA volume E:",
                      "kernel32 CloseHandle volume E:"}, Lines(3))
    End Sub

    <Fact>
    Public Sub ExitClosesTheForm()
        form.Show()
        form.ProcessCommand("E", "/ex")

        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub SecondLaunchHandsItsCommandToTheRunningHelper()
        Using first As Process = StartBuilt(GetType(Form1), "C /ch")
            Assert.Equal({"chkdsk.exe C:"}, Lines(1))
            Assert.False(first.HasExited)

            ' The second process is given drive D and /ex. The first process exiting shows the
            ' command reached it instead of only running in the new process.
            StartBuilt(GetType(Form1), "D /ex").WaitForExit()

            Assert.True(first.WaitForExit(20000))
        End Using
    End Sub

    ' Holds the volume the way a program that uses it does: an exclusive lock on its stand-in file.
    Private Class Holder
        Implements IDisposable

        Private ReadOnly flock As Process

        Public Sub New(ByVal drive As String)
            Dim info As New ProcessStartInfo("flock", "-o """ & Path.Combine(Environment.GetEnvironmentVariable("STUBS_DRIVES"), drive) & """ -c ""echo held; read x""")
            info.UseShellExecute = False
            info.RedirectStandardInput = True
            info.RedirectStandardOutput = True
            flock = Process.Start(info)
            ' Reading the echoed line waits until flock holds the lock, so the test's next call
            ' already finds the volume held.
            flock.StandardOutput.ReadLine()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing input ends the read, so flock exits and releases the lock before the Using
            ' block is left.
            flock.StandardInput.Close()
            flock.WaitForExit()
        End Sub
    End Class
End Class
