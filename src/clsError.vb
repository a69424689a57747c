Public Class clsError

    ''' <summary>
    ''' Display details of an exception
    ''' </summary>
    ''' <param name="ex">The exception object</param>
    Public Shared Sub ShowError(ex As Exception)
        Dim wError As New winError(ex)
        wError.ShowDialog()
    End Sub
End Class
