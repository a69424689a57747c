''' <summary>
''' Window whose OK button only closes it.
''' </summary>
Public Class winExceedLimit
    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Close()
    End Sub

End Class
