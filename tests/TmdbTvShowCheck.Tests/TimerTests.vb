Imports Xunit

Public Class TimerTests

    <Fact>
    Public Sub FortiethRequestWithinTenSecondsWaitsAndRaisesPaused()
        Dim pauses As New List(Of Boolean)
        Dim handler As clsTimer.PausedEventHandler = Sub(started) pauses.Add(started)
        AddHandler clsTimer.Paused, handler
        Try
            Dim watch = Stopwatch.StartNew()
            ' Thirty-nine requests must pass with no pause and well within five seconds.
            For i = 1 To 39
                clsTimer.Log("request " & i)
            Next
            Assert.Empty(pauses)
            Assert.True(watch.ElapsedMilliseconds < 5000)

            ' The fortieth request within ten seconds raises Paused with True and then False, and
            ' Log returns only after the ten seconds have passed.
            clsTimer.Log("request 40")
            Assert.Equal({True, False}, pauses)
            Assert.True(watch.ElapsedMilliseconds >= 10000)
        Finally
            RemoveHandler clsTimer.Paused, handler
        End Try
    End Sub

End Class
