Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports TMDbLib.Objects.General
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.TvShows

Public Class ucSearch

#Region "Declarations and properties"
    Public Event ClearTabs()
    Public Event ShowSelected(Show As TvShow, ShowId As String, ShowName As String)
    Public Event TaskStarted(max As Integer)
    Public Event TaskProgress(count As Integer)
    WithEvents m_bgw As BackgroundWorker
    ''' <summary>
    ''' The worker fills this list, and the UI thread reads it only after the worker completes.
    ''' </summary>
    Private m_SearchList As New List(Of SearchTv)
    WithEvents m_Timer As New DispatcherTimer
    Private m_BackgroundException As Exception
#End Region

#Region "Methods and events"
    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        SearchShows(txtSearch.Text)
    End Sub
    Private Sub ClearAllTabs()
        RaiseEvent ClearTabs()
    End Sub

    Private Sub lstShows_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstShows.MouseDoubleClick
        Try
            If lstShows.SelectedIndex > -1 Then
                ' get informatin from the selected listboxitem
                Dim item As ListBoxItem = lstShows.SelectedItem
                Dim ShowName As String = item.Content
                Dim ShowId As Integer = item.Tag

                ' fetch the TvShow
                Dim Show As TvShow = clsCommon.Client.GetTvShowAsync(ShowId, TvShowMethods.AlternativeTitles Or TvShowMethods.Keywords).Result

                ' Let the parent window know I have selected a show and it should process it
                RaiseEvent ShowSelected(Show, ShowId, ShowName)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub m_bgw_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_bgw.DoWork
        ' calling api using clsCommon.Client
        ' the m_bgw_ProgressChanged handles responding to the ReportProgress
        ' the m_bgw_RunWorkerCompleted handles the completion of this code

        Dim PageNumber As Integer = 0

        Try
            clsTimer.ResetCounter()
            m_BackgroundException = Nothing
            Dim Title As String = e.Argument

            ' this search's own list of shows that match the search term /used as a cache
            Dim SearchList As List(Of SearchTv) = m_SearchList

            If Title <> String.Empty Then
                Dim srch As SearchContainer(Of SearchTv)
                ' get all shows with the given title
                Do
                    PageNumber += 1
                    clsTimer.Log($"Getting SearchTv, page {PageNumber} in UcSearch")

                    ' first use a SearchTv instead of full Shows as this is much faster and allows listing
                    ' the show only from the TvShow object i will get almost identical object
                    srch = clsCommon.Client.SearchTvShowAsync(Title, PageNumber).Result

                    ' cache all the returned items in the SearchList object
                    For Each sh As SearchTv In srch.Results
                        SearchList.Add(sh)
                    Next

                    ' The page number, not a percentage, is reported, so listeners measure it
                    ' against the TotalPages sent with TaskStarted. It goes through this search's own
                    ' worker, which m_bgw may no longer be.
                    DirectCast(sender, BackgroundWorker).ReportProgress(PageNumber)

                    ' A search that a newer one has replaced stops after this page.
                Loop Until PageNumber >= srch.TotalPages OrElse sender IsNot m_bgw
            End If
        Catch ex As Exception
            ' The error is kept for RunWorkerCompleted on the UI thread, so any pages read before
            ' it are still listed.
            m_BackgroundException = ex

        End Try
    End Sub

    Private Sub m_bgw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted
        Try
            If m_BackgroundException IsNot Nothing Then
                ' GetBaseException unwraps the AggregateException that .Result throws; the type is
                ' matched by name.
                If TypeName(m_BackgroundException.GetBaseException) = "RequestLimitExceededException" Then
                    clsTimer.DoDebug()
                    ' When the limit is exceeded, show a dialog to the user explaining what is going on
                    Dim dlg As New winExceedLimit()
                    dlg.ShowDialog()

                Else
                    ' do regular error processing
                    clsError.ShowError(m_BackgroundException)
                End If

            End If

            ' Empty the listbox when new search is started
            lstShows.Items.Clear()

            ' place the items into the listbox
            For Each sh As SearchTv In m_SearchList
                Dim litem As New ListBoxItem
                ' A show first aired in 2008 is shown as "Name (2008)", and one with no date as
                ' "Name (?)".
                If sh.FirstAirDate.HasValue Then
                    Dim Year As Integer = sh.FirstAirDate.Value.Year
                    litem.Content = $"{sh.Name} ({Year})"
                Else
                    litem.Content = $"{sh.Name} (?)"
                End If

                ' The id stored here is read back on double-click.
                litem.Tag = sh.Id
                lstShows.Items.Add(litem)
            Next

            ' update the hit count
            txbHits.Text = $"{lstShows.Items.Count} hits"

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
        Try
            ' The timer fires only once, 200 ms after SetMyFocus.
            m_Timer.Stop()
            txtSearch.Focus()
            txtSearch.SelectAll()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub SearchShows(TitlePart As String)
        Try
            ' Input shorter than two characters is ignored and the current list stays.
            If TitlePart.Length > 1 Then
                lstShows.Items.Clear()
                lstShows.Items.Add("*** Working ***")
                ClearAllTabs()

                ' remove number of hits
                txbHits.Text = String.Empty

                ' Page 1 is read here only for TotalPages, so the progress maximum is known before
                ' the worker starts; the worker reads page 1 again.
                Dim srch As SearchContainer(Of SearchTv) = clsCommon.Client.SearchTvShowAsync(TitlePart, 1).Result
                RaiseEvent TaskStarted(srch.TotalPages)

                ' A new, empty list for this search, so a search still running keeps to its own.
                m_SearchList = New List(Of SearchTv)
                ' Assigning the WithEvents field moves the Handles bindings to this new worker.
                m_bgw = New BackgroundWorker
                ' ReportProgress throws unless this is set.
                m_bgw.WorkerReportsProgress = True
                m_bgw.RunWorkerAsync(txtSearch.Text)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Sub SetMyFocus()
        Try
            m_Timer.Interval = New TimeSpan(0, 0, 0, 0, 200)
            m_Timer.Start()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub svwShows_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles svwShows.PreviewMouseWheel
        Try
            Dim sv As ScrollViewer = sender
            sv.ScrollToVerticalOffset(sv.VerticalOffset - e.Delta)
            ' Marking the wheel event handled keeps the inner ListBox from scrolling as well.
            e.Handled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub txtSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyUp
        Try
            ' In WPF, Enter and Return are the same key value.
            If e.Key = Key.Enter Or e.Key = Key.Return Then
                SearchShows(txtSearch.Text)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub m_bgw_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles m_bgw.ProgressChanged
        RaiseEvent TaskProgress(e.ProgressPercentage)
    End Sub

#End Region


End Class
