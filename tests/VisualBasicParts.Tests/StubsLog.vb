' Each test gets its own STUBS_LOG file, where the stand-ins of stubs/ write what they were asked.
' The variable is shared by the whole process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class StubsLog
    Implements IDisposable

    Protected ReadOnly LogFile As String = Path.GetTempFileName()

    Protected Sub New()
        Environment.SetEnvironmentVariable("STUBS_LOG", LogFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(LogFile)
    End Sub

    ' The stand-in programs run on their own, so this waits until count lines are there.
    Protected Function Lines(ByVal count As Integer) As String()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do While File.ReadAllLines(LogFile).Length < count AndAlso watch.ElapsedMilliseconds < 20000
            Threading.Thread.Sleep(50)
        Loop
        Return File.ReadAllLines(LogFile)
    End Function

    Protected Function StartBuilt(ByVal program As Type, ByVal arguments As String) As Process
        Return Process.Start("mono", """" & program.Assembly.Location & """ " & arguments)
    End Function
End Class
