Public Class clsDebugger

    ''' <summary>
    ''' Receives timing lines from clsTimer; any output happens here.
    ''' </summary>
    Public Shared Sub Print(Text As String)
    End Sub

End Class
