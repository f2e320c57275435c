Namespace My
    Partial Friend Class MyApplication
        ' Pass the command line of a second launch to the running form

        Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            ' Keeps the hidden form from being activated.
            e.BringToForeground = False

            ' CommandLine omits the program path, so two entries mean drive and command.
            If e.CommandLine.Count = 2 Then
                DriveManagerHelper.Form1.Invoke(DriveManagerHelper.Form1.myProcessCommand, e.CommandLine(0), e.CommandLine(1))
            End If
        End Sub
    End Class
End Namespace
