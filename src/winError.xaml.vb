' Error report window showing the product name, the version as major.minor.build, the local time,
' the OS and a shortened exception text. The Email button builds a mailto link from these fields
' and opens it with Process.Start. Both buttons close the window.
Imports System.Windows

Public Class winError
    Dim m_Ex As Exception

    Public Sub New(ex As Exception)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Ex = ex
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Close()
    End Sub

    Private Sub winError_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        With My.Application.Info
            txtProgram.Text = .ProductName
            txtVersion.Text = String.Format("{0}.{1}.{2}", .Version.Major, .Version.Minor, .Version.Build)
        End With
        txtTime.Text = Now.ToShortDateString & " " & Now.ToLongTimeString
        txtOS.Text = My.Computer.Info.OSFullName
        txtError.Text = FilterErrorText(m_Ex.ToString)
    End Sub

    Private Function FilterErrorText(ByVal ErrorText As String) As String
        ' The first piece is the exception message. Among the others, only stack-trace lines that
        ' point into .vb source are kept. Splitting on CR leaves each LF at the start of the next
        ' piece, so kept lines still break.
        Dim parts() As String = ErrorText.Split(vbCr)
        Dim s As New Text.StringBuilder
        s.Append(parts(0))
        For Each line As String In parts
            If line.Contains(".vb:") Then
                s.Append(line)
            End If
        Next
        Return s.ToString
    End Function

    Private Sub btnEmail_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnEmail.Click
        Try
            Dim email As String = "support@mailhost.example"
            Dim subject As String = String.Format("Error in {0}", txtProgram.Text)
            ' Line breaks are percent-encoded as %0D%0A so they stay inside the URI body.
            Dim body As String = String.Format("{0} ver. {1}%0D%0ATime: {2}%0D%0AOS: {3}%0D%0A%0D%0A{4}",
                                               txtProgram.Text, txtVersion.Text, txtTime.Text, txtOS.Text, txtError.Text.Replace(vbCrLf, "%0D%0A"))
            Process.Start(String.Format("mailto:{0}?subject={1}&body={2}", email, subject, body))
        Catch ex As Exception
            MessageBox.Show("Unable to create email")
        Finally
            ' Finally closes the window whether or not the mail handler started.
            Close()
        End Try
    End Sub
End Class
