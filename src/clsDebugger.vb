Public Class clsDebugger

    ''' <summary>
    ''' Receives timing lines from clsTimer and writes them to the debug output.
    ''' </summary>
    Public Shared Sub Print(Text As String)
        Debug.WriteLine(Text)
    End Sub

End Class
