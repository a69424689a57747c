' Loads a TMDb show's seasons on a BackgroundWorker and lists them so the user can pick one season
' or a run of seasons. ShowSeasons records the show, shows a placeholder and starts a fresh
' worker. DoWork fetches the show and then each season in order, reporting progress and appending
' entries to a shared list. RunWorkerCompleted runs back on the UI thread, reports any stored
' error and fills the list box from that list. A double-click raises SeasonSelected or
' MultiSeasonSelected according to the season-type setting, which SeasonTypeChanged mirrors in the
' list box's selection mode.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TMDbLib.Objects.TvShows

Public Class ucSeasons

	Public Event SeasonSelected(ShowID As Integer, SeasonNumber As Integer, ShowName As String)
	''' <summary>
	''' SeasonNumber is the lowest selected season and NumSeasons is the count of selected items, so
	''' selecting seasons 5, 3 and 4 gives 3 and 3.
	''' </summary>
	Public Event MultiSeasonSelected(ShowID As Integer, SeasonNumber As Integer, NumSeasons As Integer, ShowName As String)
	Public Event TaskStarted(max As Integer)
	''' <summary>
	''' Carries the season number currently being fetched, from 1 up to the max sent by TaskStarted,
	''' not a percentage.
	''' </summary>
	Public Event TaskProgress(count As Integer)

	Private m_ShowId As String
	Private m_ShowName As String
	Private m_NumberOfSeasons As Integer
	''' <summary>
	''' Written by the worker thread and read by RunWorkerCompleted only after the worker finishes.
	''' </summary>
	Private m_Seasons As List(Of structSeason)
	Private WithEvents m_bgw As BackgroundWorker
	''' <summary>
	''' DoWork stores its error here instead of letting it escape, so RunWorkerCompleted can show it
	''' on the UI thread.
	''' </summary>
	Private m_BackgroundException As Exception

	''' <summary>
	''' tag is Nothing when TMDb returned no data for that season.
	''' </summary>
	Private Structure structSeason
		Dim text As String
		Dim tag As TvSeason
	End Structure

	Public Sub ClearTab()
		Try
			lstSeasons.Items.Clear()
			txtShowName.Text = String.Empty
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Public Sub SeasonTypeChanged(SeasonType As clsSettings.eSeasonType)
		If SeasonType = clsSettings.eSeasonType.Multi Then
			lstSeasons.SelectionMode = SelectionMode.Extended
		Else
			lstSeasons.SelectionMode = SelectionMode.Single
		End If

	End Sub

	Public Sub ShowSeasons(ShowID As String, ShowName As String)
		Try
			m_ShowId = ShowID
			m_ShowName = ShowName
			txtShowName.Text = ShowName
			lstSeasons.Items.Clear()
			' RunWorkerCompleted clears this placeholder when it rebuilds the list.
			lstSeasons.Items.Add("*** Working ***")
			m_Seasons = New List(Of structSeason)
			' Each call makes a new worker, and DoWork compares its sender with m_bgw so that an
			' older worker leaves its loop.
			m_bgw = New BackgroundWorker
			m_bgw.WorkerReportsProgress = True
			' DoWork converts this argument with CInt, so ShowID must hold a number.
			m_bgw.RunWorkerAsync(ShowID)
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub lstSeasons_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lstSeasons.MouseDoubleClick
		Try
			' When only one item is picked under Multi, the user confirms, and the setting
			' switches to Single so the Select below takes the single-season branch.
			If (clsSettings.SeasonType = clsSettings.eSeasonType.Multi) AndAlso (lstSeasons.SelectedItems.Count = 1) Then
				Dim mr As MessageBoxResult = MessageBox.Show(String.Format("Warning! You have set Multi season,{0}but only selected one season{1}", vbCrLf, vbCrLf) & "Do you still wish to proceed?", "TmdbTvShowCheck", MessageBoxButton.YesNo, MessageBoxImage.Question)
				If mr = MessageBoxResult.No Then Exit Sub
				clsSettings.SeasonType = clsSettings.eSeasonType.Single
			End If
			If lstSeasons.SelectedIndex > -1 Then
				Select Case clsSettings.SeasonType
					Case clsSettings.eSeasonType.Half

					Case clsSettings.eSeasonType.Single
						clsSettings.MultiSeason = False
						Dim tSeason As TvSeason = DirectCast(DirectCast(lstSeasons.SelectedItem, ListBoxItem).Tag, TvSeason)
						RaiseEvent SeasonSelected(m_ShowId, tSeason.SeasonNumber, m_ShowName)

					Case clsSettings.eSeasonType.Multi
						clsSettings.MultiSeason = True
						' Starting at 999 lets the loop keep the minimum season number; for
						' selections 5 and 2 it ends at 2.
						Dim nLoSeason As Integer = 999
						For Each lbi As ListBoxItem In lstSeasons.SelectedItems
							If DirectCast(lbi.Tag, TvSeason).SeasonNumber < nLoSeason Then
								nLoSeason = DirectCast(lbi.Tag, TvSeason).SeasonNumber
							End If
						Next
						RaiseEvent MultiSeasonSelected(m_ShowId, nLoSeason, lstSeasons.SelectedItems.Count, m_ShowName)
				End Select
			End If
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub m_bgw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_bgw.DoWork
		Try
			clsTimer.ResetCounter()
			m_BackgroundException = Nothing
			' The list that ShowSeasons made for this worker; m_Seasons may be a newer one later.
			Dim Seasons As List(Of structSeason) = m_Seasons
			Dim nShowID As Integer = CInt(e.Argument)
			clsTimer.Log("Getting TvShows async in ucSeasons")
			' Result blocks only the worker thread, and it wraps failures, which is why the
			' completion handler uses GetBaseException.
			Dim tShow As TvShow = clsCommon.Client.GetTvShowAsync(nShowID).Result()
			RaiseEvent TaskStarted(tShow.NumberOfSeasons)
			m_NumberOfSeasons = tShow.NumberOfSeasons
			For i As Integer = 1 To tShow.NumberOfSeasons
				' A worker that a newer ShowSeasons has replaced stops here.
				If sender IsNot m_bgw Then Exit For
				' ReportProgress raises ProgressChanged on the UI thread, carrying the season
				' number i.
				DirectCast(sender, BackgroundWorker).ReportProgress(i)
				clsTimer.Log("Getting TvSeason")
				Dim tSeason = clsCommon.Client.GetTvSeasonAsync(nShowID, i).Result()
				Dim stru As New structSeason
				If tSeason Is Nothing Then
					stru.text = String.Format("No data returned from TMDb for season {0}", i)
				Else
					stru.text = String.Format("{0} ({1} episodes)", tSeason.Name, tSeason.Episodes.Count)
				End If
				stru.tag = tSeason
				Seasons.Add(stru)

			Next
		Catch ex As Exception
			m_BackgroundException = ex
		End Try
	End Sub

	Private Sub m_bgw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted
		Try
			If m_BackgroundException IsNot Nothing Then
				' The unwrapped exception is matched by its type name, and rate-limit errors get
				' their own dialog instead of the general error display.
				If TypeName(m_BackgroundException.GetBaseException) = "RequestLimitExceededException" Then
					clsTimer.DoDebug()
					Dim dlg As New winExceedLimit
					dlg.ShowDialog()
				Else
					clsError.ShowError(m_BackgroundException)
				End If
			End If
			' The list is rebuilt even after an error, so it shows the seasons that were added
			' before the failure.
			lstSeasons.Items.Clear()
			For Each stru In m_Seasons
				Dim lbit As New ListBoxItem
				lbit.Content = stru.text
				lbit.Tag = stru.tag
				If stru.tag Is Nothing Then
					' A season without data is shown but disabled, so it cannot be clicked, and
					' the double-click handler's Tag casts do not meet Nothing.
					lbit.IsEnabled = False
				End If
				lstSeasons.Items.Add(lbit)
			Next
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try
	End Sub

	Private Sub m_bgw_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles m_bgw.ProgressChanged
		RaiseEvent TaskProgress(e.ProgressPercentage)
	End Sub

End Class
