Public Class clsTimer

    Public Shared Event Paused(Started As Boolean)
    Private Structure LogInfo
        Public time As Date
        Public data As String
        ' Constructor
        Public Sub New(ByVal time As Date, ByVal data As String)
            Me.time = time
            Me.data = data
        End Sub
    End Structure

    ' This is the list that holds timing info:
    Private Shared m_LogList As New List(Of LogInfo)
    ''' <summary>
    ''' Counts requests since ResetCounter and is used only in debug text.
    ''' </summary>
    Private Shared m_Counter As Integer
    ''' <summary>
    ''' Milliseconds added to every pause beyond the 10,000 ms window.
    ''' </summary>
    Const SafetyGap = 300
    ''' <summary>
    ''' Reset the log and log counter
    ''' </summary>
    Public Shared Sub ResetCounter()
        ' Keeps the newest 41 entries, which is enough for the look back of 39 entries in
        ' CheckAndWait while keeping the list bounded.
        m_Counter = 0
        clsDebugger.Print(String.Format("mLogList count was {0}", m_LogList.Count))
        Do While m_LogList.Count > 41
            m_LogList.RemoveAt(0)
        Loop
        clsDebugger.Print(String.Format("mLogList count is now {0}", m_LogList.Count))
    End Sub

    ''' <summary>
    ''' Log a statement to record the time for this request
    ''' </summary>
    Public Shared Sub Log()
        Log("")
    End Sub
    ''' <summary>
    ''' Log a statement to record the time for this request
    ''' </summary>
    ''' <param name="Data">Optional statement to identify the action generating the log entry</param>
    Public Shared Sub Log(Data As String)
        m_Counter += 1
        CheckAndWait(Data)
    End Sub
    ''' <summary>
    ''' Check the time to see if we have exceeded the request limit
    ''' If we have then pause
    ''' </summary>
    Private Shared Sub CheckAndWait(Data As String)
        ' A request may not come within 10,000 ms plus SafetyGap of the entry 39 places back.
        ' Example: if that entry is 9,000 ms old, Pause is 300 + 1,000 = 1,300 ms. Between 10,000
        ' and 10,300 ms the pause shrinks below 300 but stays positive.
        If m_LogList.Count >= 39 Then
            ' check how long between the current time and 39 requests ago
            Dim OldInfo = m_LogList.Item(m_LogList.Count - 39)
            Dim Diff As TimeSpan = Now - OldInfo.time
            If Diff.TotalMilliseconds < 10000 + SafetyGap Then
                Dim Pause As Int64 = SafetyGap + (10000 - Diff.TotalMilliseconds)

                If Pause >= 0 Then
                    clsDebugger.Print(String.Format(" ++ {0} Sleep {1} {2} Elapsed = {3}", m_Counter, Pause, Data, Diff.TotalMilliseconds))
                    RaiseEvent Paused(True)
                    ' Sleeps the calling thread, which here is the BackgroundWorker, and Paused is
                    ' raised on that same thread.
                    System.Threading.Thread.Sleep(Pause)
                    RaiseEvent Paused(False)
                End If
            Else
                clsDebugger.Print(String.Format(" == {0} {1} {2}", m_Counter, Data, Diff))
            End If
        End If
        ' Logged after any pause, so the recorded time is when the request goes out.
        m_LogList.Add(New LogInfo(Date.Now(), Data))
    End Sub
    ''' <summary>
    ''' Output request timings to the debug list
    ''' </summary>
    Public Shared Sub DoDebug()

        ' Times are printed relative to the oldest kept entry.
        If m_LogList.Count > 0 Then
            Dim ZeroTime As Date = m_LogList.Item(0).time
            For i = 0 To m_LogList.Count - 1
                Dim info As LogInfo = m_LogList.Item(i)
                Dim timer As TimeSpan = info.time - ZeroTime
                clsDebugger.Print(String.Format("# {0}: {1}{2}{3}", i + 1, timer.ToString, vbTab, info.data))
            Next


        End If


    End Sub
End Class
