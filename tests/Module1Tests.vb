<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Module1Tests

    <Fact>
    Public Sub SleepBlocksAtLeastTheGivenTime()
        Dim watch = Stopwatch.StartNew()
        Sleep(200)
        ' Only a lower bound holds, since sleeping can overrun.
        Assert.True(watch.ElapsedMilliseconds >= 200)
    End Sub

End Class
