''' <summary>
''' Dialog that edits the shared clsSettings values: on load it copies each setting into its
''' control, OK writes the controls back and closes with DialogResult True, and Cancel closes with
''' False without writing anything. Two sliders show their values as one-decimal text.
''' </summary>
Class winSettings

    Private Sub winSettings_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ' Handlers are attached before the slider values are assigned below, so loading the
            ' stored opacities raises ValueChanged and fills the labels.
            AddHandler sldSelected.ValueChanged, AddressOf sldSelected_ValueChanged
            AddHandler sldUnselected.ValueChanged, AddressOf sldUnselected_ValueChanged

            txtDateFormat.Text = clsSettings.DateFormat
            chkBoldTitle.IsChecked = clsSettings.BoldTitle
            chkOverview.IsChecked = clsSettings.IncludeOverview
            sldSelected.Value = clsSettings.OpacitySelected
            sldUnselected.Value = clsSettings.OpacityUnselected
            chkNonContributable.IsChecked = clsSettings.ShowNonContributable
            chkLineBreaks.IsChecked = clsSettings.LineBreaks
            txtSingleFormat.Text = clsSettings.SingleSeasonFormat
            txtMultiFormat.Text = clsSettings.MultiSeasonFormat
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Try
            'Update the settings object with the data on the visible controls
            clsSettings.DateFormat = txtDateFormat.Text
            clsSettings.BoldTitle = chkBoldTitle.IsChecked.Value
            clsSettings.IncludeOverview = chkOverview.IsChecked.Value
            ' Slider values are Double, and CSng narrows them to Single.
            clsSettings.OpacitySelected = CSng(sldSelected.Value)
            clsSettings.OpacityUnselected = CSng(sldUnselected.Value)
            clsSettings.ShowNonContributable = chkNonContributable.IsChecked.Value
            clsSettings.LineBreaks = chkLineBreaks.IsChecked.Value
            clsSettings.SingleSeasonFormat = txtSingleFormat.Text
            clsSettings.MultiSeasonFormat = txtMultiFormat.Text
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        ' This runs even after a caught error, so settings assigned before the failing line keep
        ' their new values.
        Me.DialogResult = True
    End Sub

    Private Sub sldSelected_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double))
        ' Rounds to one decimal, for example 0.66 shows as "0.7".
        txbSelected.Text = Format(sldSelected.Value, "0.0")
    End Sub

    Private Sub sldUnselected_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double))
        txbUnselected.Text = Format(sldUnselected.Value, "0.0")
    End Sub
End Class
