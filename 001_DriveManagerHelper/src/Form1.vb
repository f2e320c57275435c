' Runs one operation on a drive, chosen by a short switch such as "/pr" or "/ej", with the drive
' given as a bare letter and no colon. The two values come from the command line when the form is
' first shown, or from the delegate field when another caller hands them to the form through
' Invoke. ProcessCommand matches the switch and calls one handler per operation. Some handlers
' launch a system tool, some call a shell function, and the eject handlers open the raw volume and
' send it an eject control code. "/ex" closes the form.
Imports System.Runtime.InteropServices

Public Class Form1
#Region "Constants"
    Public Const SEE_MASK_INVOKEIDLIST = &HC
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const OPEN_EXISTING As Integer = 3
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const IOCTL_STORAGE_EJECT_MEDIA As Integer = 2967560
#End Region
#Region "Structures"
    ''' <summary>
    ''' Sequential layout with fields in the native order lets the class be passed by reference to
    ''' ShellExecuteEx, so the fields must not be reordered.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class SHELLEXECUTEINFO
        Public cbSize As Integer
        Public fMask As Integer
        Public hwnd As System.IntPtr
        Public lpVerb As String
        Public lpFile As String
        Public lpParameters As String
        Public lpDirectory As String
        Public nShow As Integer
        Public hInstApp As System.IntPtr
        Public lpIDList As System.IntPtr
        Public lpClass As String
        Public hkeyClass As System.IntPtr
        Public dwHotKey As Integer
        Public hIcon As System.IntPtr
        Public hProcess As System.IntPtr
    End Class
#End Region
#Region "Delegates"
    Public Delegate Sub delProcessCommand(ByVal drive As String, ByVal command As String)
#End Region
#Region "Variables"
    ''' <summary>
    ''' A delegate instance for ProcessCommand, so code on another thread can pass it to Invoke and
    ''' have the command run on the form's thread.
    ''' </summary>
    Public myProcessCommand As delProcessCommand = New delProcessCommand(AddressOf ProcessCommand)
#End Region
#Region "Methods"
    Public Declare Function ShellExecuteEx Lib "shell32" Alias "ShellExecuteEx" (ByVal execInfo As SHELLEXECUTEINFO) As Boolean

    Private Declare Function SHFormatDrive Lib "shell32" Alias "SHFormatDrive" (ByVal hwnd As IntPtr, ByVal drive As UInteger, ByVal fmtID As UInteger, ByVal options As UInteger) As UInteger

    Declare Function WNetCancelConnection2 Lib "mpr.dll" Alias _
            "WNetCancelConnection2A" (ByVal lpName As String, _
            ByVal dwFlags As Integer, ByVal fForce As Integer) As Integer
    Private Declare Function DeviceIoControl Lib "kernel32" (ByVal hDevice As IntPtr, ByVal dwIoControlCode As Integer, ByVal lpInBuffer As IntPtr, ByVal nInBufferSize As Integer, ByVal lpOutBuffer As IntPtr, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As IntPtr) As Integer
    Private Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer
    Public Sub ProcessCommand(ByVal drive As String, ByVal command As String)
        ' Does whatever operation is requested of this drive
        ' Commands supported:
        ' /di	Disconnect from network resource
        ' /pr	Show Properties
        ' /de	Defragment Drive
        ' /ch	Check Drive
        ' /fo	Format Drive
        ' /re	Remove Media
        ' /sa	Safely Eject Media
        ' /ej	Eject
        ' /cl	Perform Disk Cleanup on Drive
        ' /ba   Backup Drive
        ' /ex	Exit
        Select Case command
            Case "/di"
                DisconnectDrive(drive)
            Case "/pr"
                DriveProperties(drive)
            Case "/de"
                DefragDrive(drive)
            Case "/ch"
                CheckDrive(drive)
            Case "/fo"
                FormatDrive(drive)
            Case "/re"
                ' Because SafeEjectDrive opens the volume exclusively, a False here means another
                ' handle kept it from opening, which the "in use" message below reports.
                If SafeEjectDrive(drive) Then
                    MsgBox("This device can now be safely removed from the computer.", MsgBoxStyle.OkOnly, "Safe To Remove Hardware")
                Else
                    MsgBox("Windows can't stop your device because it is in use. Close any programs or windows that might be using the device, and then try again later.", MsgBoxStyle.OkOnly, "Problem Ejecting Removable Disk")
                End If
            Case "/sa"
                ' On success this switch shows no message. Only failure is reported.
                If SafeEjectDrive(drive) Then
                Else
                    MsgBox("Windows can't eject this media because it is in use. Close any programs or windows that might be using the media, and then try again later.", MsgBoxStyle.OkOnly, "Problem Ejecting Media")
                End If
            Case "/ej"
                EjectDrive(drive)
            Case "/cl"
                DiskCleanupDrive(drive)
            Case "/ba"
                BackupDrive(drive)
            Case "/ex"
                Me.Close()
        End Select
    End Sub
    ''' <summary>
    ''' The drive argument is not used, so the backup tool opens without a target.
    ''' </summary>
    Public Sub BackupDrive(ByVal drive As String)
        Process.Start("sdclt.exe")
    End Sub
    Public Sub DisconnectDrive(ByVal drive As String)
        drive &= ":"
        ' The nonzero fForce argument cancels the connection even if files on it are still open.
        WNetCancelConnection2(drive, 1, -1)
    End Sub
    Public Sub DriveProperties(ByVal drive As String)
        Dim tmpSHELLEXECUTEINFO As SHELLEXECUTEINFO = New SHELLEXECUTEINFO()
        ' cbSize must hold the marshaled size before the call. Setting it after the other fields
        ' changes nothing, since the size depends only on the layout.
        tmpSHELLEXECUTEINFO.cbSize = Marshal.SizeOf(tmpSHELLEXECUTEINFO)
        tmpSHELLEXECUTEINFO.lpVerb = "properties"
        ' This mask makes the shell resolve the "properties" verb, so the drive's property sheet
        ' opens.
        tmpSHELLEXECUTEINFO.fMask = SEE_MASK_INVOKEIDLIST
        tmpSHELLEXECUTEINFO.nShow = 1
        tmpSHELLEXECUTEINFO.lpFile = drive & ":"
        ShellExecuteEx(tmpSHELLEXECUTEINFO)
    End Sub
    Public Sub DefragDrive(ByVal drive As String)
        Process.Start("dfrgui.exe", drive & ":")
    End Sub
    Public Sub CheckDrive(ByVal drive As String)
        Process.Start("chkdsk.exe", drive & ":")
    End Sub
    Public Sub FormatDrive(ByVal drive As String)
        ' Maps the letter to a zero-based index, for example "C" gives 67 - 65 = 2. This works
        ' only for an uppercase letter.
        SHFormatDrive(IntPtr.Zero, Asc(drive) - 65, &HFFFF, 0)
    End Sub
    Public Function SafeEjectDrive(ByVal drive As String) As Boolean
        Dim bytesReturned As Integer
        Dim strSymbolicName As String
        Dim RemHandle As IntPtr
        strSymbolicName = "\\.\" & drive & ":"
        ' A share mode of 0 asks for exclusive access, so the open fails while any other program
        ' holds the volume.
        RemHandle = CreateFile(strSymbolicName, GENERIC_READ Or GENERIC_WRITE, 0, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        If RemHandle = INVALID_HANDLE_VALUE Then
            Return False
        End If
        ' The result of the control call is not read. True only means the handle was opened.
        DeviceIoControl(RemHandle, IOCTL_STORAGE_EJECT_MEDIA, IntPtr.Zero, 0, IntPtr.Zero, 0, bytesReturned, IntPtr.Zero)
        CloseHandle(RemHandle)
        Return True
    End Function
    Public Function EjectDrive(ByVal drive As String) As Boolean
        Dim bytesReturned As Integer
        Dim strSymbolicName As String
        Dim RemHandle As IntPtr
        strSymbolicName = "\\.\" & drive & ":"
        ' A share mode of 7 allows read, write and delete sharing, so the volume opens and is
        ' ejected even while other handles are open. This is the difference from SafeEjectDrive.
        RemHandle = CreateFile(strSymbolicName, GENERIC_READ Or GENERIC_WRITE, 7, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        If RemHandle = INVALID_HANDLE_VALUE Then
            Return False
        End If
        DeviceIoControl(RemHandle, IOCTL_STORAGE_EJECT_MEDIA, IntPtr.Zero, 0, IntPtr.Zero, 0, bytesReturned, IntPtr.Zero)
        CloseHandle(RemHandle)
        Return True
    End Function
    Public Sub DiskCleanupDrive(ByVal drive As String)
        ' The cleanup switch takes the letter alone, so no colon is appended here, unlike the
        ' other handlers.
        Process.Start("cleanmgr.exe", "/D " & drive)
    End Sub
#End Region
#Region "Events"
    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Element 0 is the program path, so a length of 3 means exactly a drive and a switch, as
        ' in "E /re". The form already exists in Shown, so "/ex" can close it.
        If System.Environment.GetCommandLineArgs().Length = 3 Then
            ProcessCommand(System.Environment.GetCommandLineArgs()(1), System.Environment.GetCommandLineArgs()(2))
        End If
    End Sub
#End Region

End Class
