' Runs the main window of a TMDb TV show browser, a tabbed flow from search to seasons to
' episodes, with cast, crew and info tabs. Selecting a show leads to seasons and selecting seasons
' leads to episodes, and each step sets which later tabs are enabled. Loaded builds the shared
' TMDb client and country table, loads settings and then subscribes to shared events. Those events
' may arrive off the UI thread, so their handlers marshal onto the Dispatcher. Three flags, the
' application's active state and two opacity settings decide the window's opacity.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports TMDbLib.Client
Imports TMDbLib.Objects.Countries
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.TvShows

Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Set when a title-bar drag starts and cleared on left button up, including the synthetic
    ''' button up raised after DragMove.
    ''' </summary>
    Private m_IsDragging As Boolean
    Private m_MouseIsOver As Boolean
    ''' <summary>
    ''' Turned on and off only by the Transparent menu item's Checked and Unchecked handlers; while
    ''' False, SetTransparency keeps the window fully opaque.
    ''' </summary>
    Private m_Transparent As Boolean = False
    Private Const APIKey As String = "YOUR_TMDB_API_KEY"

    Private Sub ActiveChanged(ByVal IsActive As Boolean)
        SetTransparency()
    End Sub

    ''' <summary>
    ''' Raised through clsCommon once cast and crew data is ready; it is the only shown place that
    ''' turns these two tabs back on after season selection disables them.
    ''' </summary>
    Private Sub CastCrewReady()
        Try
            tabCast.IsEnabled = True
            tabCrew.IsEnabled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The combo index is stored as the season type before it is passed on, so the setting and the
    ''' seasons control agree.
    ''' </summary>
    Private Sub cboSeason_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSeason.SelectionChanged
        clsSettings.SeasonType = cboSeason.SelectedIndex
        If ucSeasons IsNot Nothing Then
            ucSeasons.SeasonTypeChanged(clsSettings.SeasonType)
        End If
    End Sub

    Private Sub imgClose_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles imgClose.MouseLeftButtonUp
        Close()
    End Sub

    Private Sub imgMinimize_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles imgMinimize.MouseLeftButtonUp
        Try
            Me.WindowState = WindowState.Minimized
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        clsSettings.SaveToRegistry()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' Element 0 is the program path, so index 1 is the first real argument; only the exact
            ' text "EpMode" switches on episode mode and hides the cast, crew and info tabs.
            Dim astrCommandLine() As String = Environment.GetCommandLineArgs()
            If astrCommandLine.Count > 1 Then
                If astrCommandLine(1) = "EpMode" Then
                    clsSettings.EpisodeMode = True
                    tabCast.Visibility = Visibility.Collapsed
                    tabCrew.Visibility = Visibility.Collapsed
                    tabInfo.Visibility = Visibility.Collapsed
                    txtEpMode.Visibility = Visibility.Visible
                End If
            End If

            clsCommon.Client = New TMDbClient(APIKey)
            clsTimer.Log("GetCountriesAsync")
            ' Reading Result blocks the UI thread until the countries arrive, so the table is full
            ' before any control uses it.
            Dim countries As List(Of Country) = clsCommon.Client.GetCountriesAsync.Result
            ' A fallback entry goes in before the real country codes.
            clsCommon.Countries.Add("", "?")
            For Each country As Country In countries
                clsCommon.Countries.Add(country.Iso_3166_1, country.EnglishName)
            Next
            ' Caps the height at 90% of the space below the window's top, for example (1080 - 100)
            ' * 0.9 = 882 pixels; the same formula is reapplied after drags and tab changes.
            Me.MaxHeight = (SystemParameters.PrimaryScreenHeight - Top) * 0.9
            clsSettings.LoadFromRegistry()
            ' Handlers attach last, so an exception earlier in Loaded leaves them unattached.
            AddHandler Application.ActiveChanged, AddressOf ActiveChanged
            AddHandler clsCommon.CastCrewReady, AddressOf CastCrewReady
            AddHandler clsCommon.TaskStarted, AddressOf TaskStarted
            AddHandler clsCommon.TaskProgress, AddressOf TaskProgress
            AddHandler clsTimer.Paused, AddressOf Paused
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        Try
            m_MouseIsOver = True
            SetTransparency()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Try
            m_MouseIsOver = False
            SetTransparency()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        Try
            m_IsDragging = False
            Me.MaxHeight = (SystemParameters.PrimaryScreenHeight - Top) * 0.9
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp
        ' Ctrl+T flips the menu check mark, and that raises the menu item's Checked or Unchecked
        ' handler, which does the real work.
        If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
            If e.Key = Key.T Then
                mnuTransparent.IsChecked = Not mnuTransparent.IsChecked
            End If
            If e.Key = Key.F1 Then
                clsTimer.DoDebug()
            End If
        End If
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Dim win As New winAbout
        win.ShowDialog()
    End Sub

    Private Sub mnuAutoCheck_Click(sender As Object, e As RoutedEventArgs) Handles mnuAutoCheck.Click
        clsSettings.AutoCheck = mnuAutoCheck.IsChecked
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        Close()
    End Sub

    Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click
        Try
            Process.Start(My.Application.Info.DirectoryPath & "\TmdbTvShowCheck.chm")
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        Dim win As New winSettings
        win.ShowDialog()
    End Sub

    ''' <summary>
    ''' Transparent mode also keeps the window on top; unchecking drops both.
    ''' </summary>
    Private Sub mnuTransparent_Checked(sender As Object, e As RoutedEventArgs) Handles mnuTransparent.Checked
        Try
            m_Transparent = True
            SetTransparency()
            Me.Topmost = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuTransparent_Unchecked(sender As Object, e As RoutedEventArgs) Handles mnuTransparent.Unchecked
        Try
            m_Transparent = False
            SetTransparency()
            Me.Topmost = False
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Delegate Sub dlgPaused(ByVal Started As Boolean)
    Private Sub Paused(ByVal Started As Boolean)
        ' Paused can be raised from a worker thread; if so it re-invokes itself on the UI thread
        ' and returns, so the brush is only set on the UI thread.
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New dlgPaused(AddressOf Paused), Started)
            Exit Sub
        End If
        If Started Then
            brdsignal.Background = Media.Brushes.Orange
        Else
            brdsignal.Background = Media.Brushes.Green
        End If
    End Sub

    ''' <summary>
    ''' Not transparent gives 1. When transparent, an active application or a hovered inactive one
    ''' gives OpacitySelected, and an inactive one without the mouse gives OpacityUnselected.
    ''' </summary>
    Private Sub SetTransparency()
        Try
            If Not m_Transparent Then
                Me.Opacity = 1
            Else
                If Not Application.IsActive Then
                    If m_MouseIsOver Then
                        Me.Opacity = clsSettings.OpacitySelected
                    Else
                        Me.Opacity = clsSettings.OpacityUnselected
                    End If
                Else
                    Me.Opacity = clsSettings.OpacitySelected
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Delegate Sub dlgTaskProgress(ByVal count As Integer)
    Private Sub TaskProgress(ByVal count As Integer) Handles ucSearch.TaskProgress, ucSeasons.TaskProgress
        ' Unlike Paused and TaskStarted there is no early exit, so an off-thread call also runs
        ' the debug print below after the marshalled call returns.
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(New dlgTaskProgress(AddressOf TaskProgress), count)
        Else
            pbarBackground.Value = count
        End If
        clsDebugger.Print(String.Format("ucSearch progress {0}", count))
    End Sub

    Private Delegate Sub dlgTaskStarted(ByVal max As Integer)
    ''' <summary>
    ''' Resets the bar for a new task, with max as the count that TaskProgress values climb toward.
    ''' </summary>
    Private Sub TaskStarted(ByVal max As Integer) Handles ucSearch.TaskStarted, ucSeasons.TaskStarted
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(New dlgTaskStarted(AddressOf TaskStarted), max)
            Exit Sub
        End If
        pbarBackground.Maximum = max
        pbarBackground.Value = 0
    End Sub

    Private Sub tcMain_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tcMain.SelectionChanged
        Try
            ' Selection changes of the lists inside the tabs bubble up to here too.
            If e.OriginalSource IsNot tcMain Then Exit Sub
            ' Index 0 is search, 1 seasons and 2 episodes, going by the handlers below; indexes 3
            ' and 4 are the tabs whose controls are ucCast and ucCrew.
            Select Case tcMain.SelectedIndex
                Case 0
                    ucSearch.SetMyFocus()
                Case 3
                    If clsSettings.AutoCheck Then
                        ' One removed plus one added item means a real switch from another tab;
                        ' the first selection has only an added item (total 1), so it never
                        ' auto-checks.
                        If e.RemovedItems.Count + e.AddedItems.Count = 2 Then
                            ucCast.AutoCheck()
                        End If
                    End If
                Case 4
                    If clsSettings.AutoCheck Then
                        If e.RemovedItems.Count + e.AddedItems.Count = 2 Then
                            ucCrew.AutoCheck()
                        End If
                    End If
            End Select
            ' The season menu is available only on the first two tabs.
            mnuSeason.IsEnabled = tcMain.SelectedIndex < 2
            Me.MaxHeight = (SystemParameters.PrimaryScreenHeight - Top) * 0.9
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A new search drops the season, episode, cast and crew data from the previous show.
    ''' </summary>
    Private Sub ucSearch_ClearTabs() Handles ucSearch.ClearTabs
        Try
            ucSeasons.ClearTab()
            ucEpisodes.ClearTab()
            tabCast.IsEnabled = False
            tabCrew.IsEnabled = False
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The show's info is shown at once, while episodes, cast and crew wait until a season is
    ''' chosen.
    ''' </summary>
    Private Sub ucSearch_ShowSelected(ByVal Show As TvShow, ByVal ShowId As String, ByVal ShowName As String) Handles ucSearch.ShowSelected
        Try
            tcMain.SelectedIndex = 1
            ucSeasons.ShowSeasons(ShowId, ShowName)
            ucInfo.ShowInfo(Show)
            tabSeasons.IsEnabled = True
            tabEpisodes.IsEnabled = False
            tabCast.IsEnabled = False
            tabCrew.IsEnabled = False
            tabInfo.IsEnabled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In episode mode the cast and crew tabs are hidden, so no fetch is started and they stay as
    ''' they were.
    ''' </summary>
    Private Sub ucSeasons_SeasonSelected(ByVal ShowID As Integer, ByVal SeasonNumber As Integer, ByVal ShowName As String) Handles ucSeasons.SeasonSelected
        Try
            tcMain.SelectedIndex = 2
            ucEpisodes.ShowSeason(ShowID, SeasonNumber, ShowName)
            tabEpisodes.IsEnabled = True
            If Not clsSettings.EpisodeMode Then
                tabCast.IsEnabled = False
                tabCrew.IsEnabled = False
                ' The fetch runs after the tabs are disabled; its CastCrewReady event re-enables
                ' them.
                clsCommon.ListCastCrew(ShowID, SeasonNumber, ShowName)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub WindowDragging(sender As Object, e As MouseButtonEventArgs) Handles imgIconTop.PreviewMouseDown, txbFillerTop.PreviewMouseDown, txbTitleTop.PreviewMouseDown
        Try
            ' MouseButtonState converts to Boolean, so only a pressed left button starts a drag.
            If e.LeftButton Then
                m_IsDragging = True
                ' DragMove returns only after the button is released, so the window's own
                ' button-up event is not raised. The event raised next takes its place, clearing
                ' m_IsDragging and recomputing MaxHeight for the new position.
                Me.DragMove()
                Me.RaiseEvent(New MouseButtonEventArgs(e.MouseDevice, e.Timestamp, MouseButton.Left) With {.RoutedEvent = MouseLeftButtonUpEvent})
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ucSeasons_MultiSeasonSelected(ShowID As Integer, SeasonNumber As Integer, NumSeasons As Integer, ShowName As String) Handles ucSeasons.MultiSeasonSelected
        tcMain.SelectedIndex = 2
        ' As for one season: the tabs stay disabled until the cast and crew fetch that
        ' ShowMultiSeasons starts raises CastCrewReady.
        tabCast.IsEnabled = False
        tabCrew.IsEnabled = False
        ucEpisodes.ShowMultiSeasons(ShowID, SeasonNumber, NumSeasons, ShowName)
        tabEpisodes.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Independent of transparent mode, which sets Topmost itself; whichever acts last wins.
    ''' </summary>
    Private Sub mnuTopmost_Click(sender As Object, e As RoutedEventArgs) Handles mnuTopmost.Click
        Me.Topmost = mnuTopmost.IsChecked
    End Sub
End Class
