Imports System.IO
Imports System.Reflection

Public Class winAbout

	Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
		Me.Close()
	End Sub

	Private Sub hlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs) Handles hlink.RequestNavigate
		Try
			' The link's address is handed to the shell to open, and Handled stops any further
			' navigation handling.
			Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
			e.Handled = True
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub winAbout_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		Try
			' The date shown is the file's modification time, not part of the version number.
			Dim dtLastMod As DateTime = New FileInfo(Assembly.GetExecutingAssembly().Location).LastWriteTime
			txtProgram.Text = My.Application.Info.ProductName
			With My.Application.Info.Version
				txtVersion.Text = String.Format("Version {0}.{1}.{2} {3}",
			   .Major, .Minor, .Build, dtLastMod.ToShortDateString)
			End With
			txtCopyright.Text = My.Application.Info.Copyright

			Dim VerUpdate As String = clsUpdate.CheckUpdate
			' An empty result from CheckUpdate means no newer version was reported.
			If VerUpdate = String.Empty Then
				brdCurrent.Visibility = Windows.Visibility.Visible
			Else
				brdNewVersion.Visibility = Windows.Visibility.Visible
				txtNewVer.Text = String.Format("Version {0} is available.", VerUpdate)
			End If
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub
End Class
