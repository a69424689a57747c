' Fetches a TV show's cast and crew for one season, or for a run of consecutive seasons, from the
' TMDb client on a BackgroundWorker. The results go into the shared CastList and CrewList.
' ListCastCrew or ListMultiCastCrew records the show and season in shared fields and starts the
' worker. m_bgw_DoWork asks for the season's episodes and then each episode's credits, maps crew
' jobs through the tables read from JobMap.dat and Departments.dat, and stores any failure in
' m_BackgroundException. RunWorkerCompleted then handles the error, starts the next season, or
' raises CastCrewReady. Client must be set before any listing call.
Imports System.ComponentModel
Imports System.Windows
Imports TMDbLib.Client
Public Class clsCommon
    Public Shared Event CastCrewReady()
    Public Shared Event TaskStarted(max As Integer)
    Public Shared Event TaskProgress(count As Integer)


    ''' <summary>
    ''' Each ListCastCrew or ListMultiCastCrew call replaces these collections, so a view must pick
    ''' them up again, for example on CastCrewReady, rather than keep the old reference. In a
    ''' multi-season run every season appends to the same pair.
    ''' </summary>
    Public Shared CastList As New ObjectModel.ObservableCollection(Of clsCast)
    Public Shared CrewList As New ObjectModel.ObservableCollection(Of clsCrew)
    Public Shared SeasonTitle As String
    ''' <summary>
    ''' Keyed by the TMDb job name in lower case, so a lookup with person.Job.ToLower matches
    ''' whatever case the data has.
    ''' </summary>
    Public Shared JobList As SortedList(Of String, clsCrewJob)
    Public Shared Countries As New Generic.Dictionary(Of String, String)

    Private Shared m_ShowId As Integer
    Private Shared m_LimitExceeded As Boolean
    ''' <summary>
    ''' Declared WithEvents, so assigning a new worker moves the DoWork and RunWorkerCompleted
    ''' handlers to that worker and detaches them from the old one.
    ''' </summary>
    Private Shared WithEvents m_bgw As BackgroundWorker
    Private Shared m_Department As SortedList(Of String, String)
    ''' <summary>
    ''' Written by the worker thread and read by RunWorkerCompleted, which runs only after DoWork
    ''' has returned.
    ''' </summary>
    Private Shared m_BackgroundException As Exception
    Private Shared m_SeasonNumber As Integer
    Private Shared m_LastSeason As Integer
    ''' <summary>
    ''' True while the running season is the last one wanted; RunWorkerCompleted uses it to choose
    ''' between raising CastCrewReady and starting the next season.
    ''' </summary>
    Private Shared m_AllSeasonsProcessed As Boolean = False
    Private Shared m_CrewSections As List(Of String)
    Private Shared m_Client As TMDbClient
    Private Shared m_Roles As Generic.Dictionary(Of String, String())

    ''' <summary>
    ''' A list of possible crew sections
    ''' </summary>
    Public Shared ReadOnly Property CrewSectionList() As List(Of String)
        Get
            ' Built on first use and then reused.
            If m_CrewSections Is Nothing Then
                InitiateSectionList()
            End If
            Return m_CrewSections
        End Get
    End Property

    ''' <summary>
    ''' Initiate the list of possible crew section
    ''' </summary>
    Private Shared Sub InitiateSectionList()
        Try
            ' These nine names are also the keys of CrewRoleList.
            m_CrewSections = New List(Of String)
            With m_CrewSections
                .Add("Direction")
                .Add("Writing")
                .Add("Production")
                .Add("Cinematography")
                .Add("Film Editing")
                .Add("Music")
                .Add("Sound")
                .Add("Art")
                .Add("Other")
            End With
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The Tmdb client
    ''' </summary>
    Public Shared Property Client() As TMDbClient
        Get
            Return m_Client
        End Get
        Set(ByVal value As TMDbClient)
            m_Client = value
        End Set
    End Property
    ''' <summary>
    ''' Create a list of cast and crew members to be displayed.
    ''' </summary>
    ''' <param name="ShowId">The ID of the show whose members are wanted</param>
    ''' <param name="SeasonNumber">The season whose members are wanted</param>
    ''' <param name="ShowName">The name of the show</param>
    Public Shared Sub ListCastCrew(ShowId As Integer, SeasonNumber As Integer, ShowName As String)
        Try
            ' Each table is loaded once. A failed load still leaves a non-Nothing, empty or
            ' partial list, so it is not tried again.
            If m_Department Is Nothing Then LoadDepartmentList()
            If JobList Is Nothing Then LoadJobList()
            SeasonTitle = String.Format("{0}, Season {1}", ShowName, SeasonNumber)
            ' Start with empty lists
            CastList = New ObjectModel.ObservableCollection(Of clsCast)
            CrewList = New ObjectModel.ObservableCollection(Of clsCrew)

            m_ShowId = ShowId
            m_SeasonNumber = SeasonNumber
            ' A single season is also the last one, so completion raises CastCrewReady directly.
            m_AllSeasonsProcessed = True
            m_bgw = New BackgroundWorker
            m_bgw.WorkerReportsProgress = True
            m_bgw.RunWorkerAsync(SeasonNumber)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists several consecutive seasons in one combined pair of lists. Unlike ListCastCrew it has
    ''' no Try block, so a failure here reaches the caller.
    ''' </summary>
    Public Shared Sub ListMultiCastCrew(ShowId As Integer, SeasonNumber As Integer, NumSeasons As Integer, ShowName As String)
        If m_Department Is Nothing Then LoadDepartmentList()
        If JobList Is Nothing Then LoadJobList()

        ' For SeasonNumber 2 and NumSeasons 3 the title reads "Seasons 2 - 4" and m_LastSeason
        ' below becomes 4.
        SeasonTitle = String.Format("{0}, Seasons {1} - {2}", ShowName, SeasonNumber,
                                    SeasonNumber + NumSeasons - 1)
        ' Start with empty lists
        CastList = New ObjectModel.ObservableCollection(Of clsCast)
        CrewList = New ObjectModel.ObservableCollection(Of clsCrew)

        m_ShowId = ShowId
        m_SeasonNumber = SeasonNumber
        m_LastSeason = SeasonNumber + NumSeasons - 1
        ' Cleared so that completing the first season starts the next one, unless that first
        ' season is already the last.
        m_AllSeasonsProcessed = (m_SeasonNumber = m_LastSeason)
        m_bgw = New BackgroundWorker
        m_bgw.WorkerReportsProgress = True
        m_bgw.RunWorkerAsync(SeasonNumber)
    End Sub

    ''' <summary>
    ''' Load the list of departments
    ''' </summary>
    Private Shared Sub LoadDepartmentList()
        Try
            m_Department = New SortedList(Of String, String)
            ' Each non-blank line is "TMDb department;display name", split on the semicolon.
            Dim Path As String = My.Application.Info.DirectoryPath & "\Departments.dat"
            Using sr As New IO.StreamReader(Path)
                Dim dataline = sr.ReadLine
                While dataline IsNot Nothing
                    If dataline.Trim <> String.Empty Then
                        ' Parse the line
                        Dim element() As String = dataline.Trim.Split(New Char() {";"c})
                        ' A duplicate key or a line without a semicolon throws. The loop ends, the
                        ' error is shown, and the lines already read are kept.
                        m_Department.Add(element(0), element(1))
                    End If
                    dataline = sr.ReadLine
                End While
            End Using
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Load the list of jobs to display
    ''' </summary>
    Private Shared Sub LoadJobList()
        Try
            JobList = New SortedList(Of String, clsCrewJob)
            Dim path As String = My.Application.Info.DirectoryPath & "\JobMap.dat"
            Using sr As New IO.StreamReader(path)
                Dim dataline = sr.ReadLine
                While dataline IsNot Nothing
                    If dataline.Trim <> String.Empty Then
                        ' Parse the line
                        Dim element() As String = dataline.Trim.Split(New Char() {";"c})
                        ' Each JobMap.dat line is "TMDb job;department;job", and the last two
                        ' fields become the displayed department and job.
                        Dim cj As New clsCrewJob(element(1), element(2))
                        JobList.Add(element(0).ToLower, cj)
                    End If
                    dataline = sr.ReadLine
                End While
            End Using
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a pool thread. It makes one request for the season plus one per episode, and each
    ''' request goes through clsTimer.Log. Log sleeps this thread whenever the 39th earlier logged
    ''' request is less than 10.3 seconds old. For example, if that request was 6 seconds ago, it
    ''' pauses 300 + 4000 = 4300 ms.
    ''' </summary>
    Private Shared Sub m_bgw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_bgw.DoWork
        Try
            Dim WorkCount As Integer = 0
            ' Reset the request counter and trim the request log
            clsTimer.ResetCounter()
            m_BackgroundException = Nothing
            m_LimitExceeded = False
            ' The season passed to RunWorkerAsync. At the start of a run it equals m_SeasonNumber.
            Dim Season As Integer = CInt(e.Argument)
            ' The lists of this run. A newer run puts new lists in place, so a run that it replaced
            ' never adds to them.
            Dim Casts = CastList
            Dim Crews = CrewList

            clsTimer.Log("Getting TVSeason")
            ' .Result blocks this worker until the request finishes and wraps any failure in an
            ' AggregateException. That is why RunWorkerCompleted looks at GetBaseException.
            Dim tvs As TMDbLib.Objects.TvShows.TvSeason = Client.GetTvSeasonAsync(m_ShowId, Season).Result
            ' Sets the progress maximum to the episode count. TaskProgress then reports 1 to that
            ' count.
            RaiseEvent TaskStarted(tvs.Episodes.Count)
            For Each episode In tvs.Episodes
                ' A run that a newer ListCastCrew or ListMultiCastCrew has replaced stops here.
                If sender IsNot m_bgw Then Exit For
                WorkCount += 1
                RaiseEvent TaskProgress(WorkCount)
                Dim Cast As New clsCast("", "")
                Dim Crew As New clsCrew("", "", "")
                Dim EpHeading As String
                If clsSettings.MultiSeason Then
                    Try
                        ' {0} is the episode number and {1} the season, so a format such as
                        ' "S{1:00}E{0:00}" gives "S02E03" for episode 3 of season 2.
                        EpHeading = String.Format(clsSettings.MultiSeasonFormat, episode.EpisodeNumber, m_SeasonNumber)
                        Cast.Name = EpHeading & " " & episode.Name
                    Catch ex As FormatException
                        MessageBox.Show("Illegal multi season format string in Settings", "TmdbTvShowCheck", MessageBoxButton.OK, MessageBoxImage.Error)
                        m_BackgroundException = ex
                        ' Stops the run. On completion the FormatException opens the settings
                        ' window instead of the general error dialog.
                        Exit For
                    End Try
                Else
                    Try
                        EpHeading = String.Format(clsSettings.SingleSeasonFormat, episode.EpisodeNumber)
                        Cast.Name = EpHeading & " " & episode.Name
                    Catch ex As FormatException
                        MessageBox.Show("Illegal single season format string in Settings", "TmdbTvShowCheck", MessageBoxButton.OK, MessageBoxImage.Error)
                        m_BackgroundException = ex
                        Exit For
                    End Try
                End If
                ' Each episode starts with a divider row in both lists, holding the heading and
                ' episode name. Only the crew divider is made selectable.
                Crew.Name = Cast.Name
                Cast.IsEpisodeDivider = True
                Crew.IsEpisodeDivider = True
                Crew.IsSelectable = True

                Casts.Add(Cast)
                Crews.Add(Crew)

                clsTimer.Log("Getting CreditsWithGuestStars")
                ' Each episode costs one more rate-limited request.
                Dim Credits As TMDbLib.Objects.TvShows.CreditsWithGuestStars = _
                    Client.GetTvEpisodeCreditsAsync(m_ShowId, Season, episode.EpisodeNumber).Result
                ' Build the cast list
                For Each person As TMDbLib.Objects.TvShows.Cast In Credits.Cast
                    Dim cs As New clsCast(person.Name, person.Character)
                    Casts.Add(cs)
                Next
                ' Add guest stars to the cast list.
                For Each Person As TMDbLib.Objects.TvShows.Cast In Credits.GuestStars
                    Dim cs As New clsCast(Person.Name, Person.Character)
                    Casts.Add(cs)
                Next
                ' Build the crew list
                For Each person As TMDbLib.Objects.General.Crew In Credits.Crew
                    ' Starts from the raw TMDb values. A job found in JobList is replaced by its
                    ' mapped department and job and made selectable. Otherwise, when
                    ' ShowNonContributable is on, it keeps the TMDb job with a translated
                    ' department and is not selectable. If neither applies, cw keeps the raw
                    ' values and whatever IsSelectable its constructor gave it.
                    Dim cw As New clsCrew(person.Name, person.Department, person.Job)
                    If JobList.ContainsKey(person.Job.ToLower) Then
                        ' Seen this job before
                        Dim lkup As clsCrewJob = JobList(person.Job.ToLower)
                        cw = New clsCrew(person.Name, lkup.Department, lkup.Job)
                        cw.IsSelectable = True
                    ElseIf clsSettings.ShowNonContributable Then
                        Dim DepartmentName As String
                        ' Department lookup is case-sensitive, unlike the job lookup. An unknown
                        ' department is shown as TMDb sends it.
                        If m_Department.ContainsKey(person.Department) Then
                            DepartmentName = m_Department(person.Department)
                        Else
                            DepartmentName = person.Department
                        End If
                        cw = New clsCrew(person.Name, DepartmentName, person.Job)
                        cw.IsSelectable = False
                    End If
                    If cw IsNot Nothing Then
                        ' A row is kept if it is selectable, or if non-contributable rows are
                        ' wanted.
                        If cw.IsSelectable OrElse clsSettings.ShowNonContributable Then
                            Crews.Add(cw)
                        End If
                    End If
                Next

            Next
        Catch ex As Exception
            ' Any failure, including one from a blocked .Result, is kept for RunWorkerCompleted
            ' rather than raised on the worker thread.
            m_BackgroundException = ex
        End Try
    End Sub

    ''' <summary>
    ''' Run whe background worker has completed
    ''' </summary>
    Private Shared Sub RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted
        ' Runs after each season's DoWork, only for the current worker, because replacing m_bgw
        ' detaches this handler from the old one.
        If Not m_BackgroundException Is Nothing Then
            ' Compares type names as strings. GetBaseException unwraps the AggregateException from
            ' .Result so that the client's limit exception is recognised.
            If TypeName(m_BackgroundException.GetBaseException) = "RequestLimitExceededException" Then
                ' Writes the logged request timings to debug output before the limit dialog is
                ' shown.
                clsTimer.DoDebug()
                Dim dlg As New winExceedLimit
                dlg.ShowDialog()
                Return
            ElseIf TypeName(m_BackgroundException) = "FormatException" Then
                Dim ws As New winSettings
                ws.ShowDialog()
                Return
            End If
            ' Any other failure gets the general error dialog, and CastCrewReady is not raised.
            clsError.ShowError(m_BackgroundException)

        Else
            If m_AllSeasonsProcessed Then
                RaiseEvent CastCrewReady()
            Else
                ' Starts the next season into the same lists. With seasons 2 to 4, finishing 2
                ' starts 3 with the flag still false, finishing 3 starts 4 with the flag true, and
                ' finishing 4 raises CastCrewReady.
                m_SeasonNumber += 1
                m_AllSeasonsProcessed = (m_SeasonNumber = m_LastSeason)
                m_bgw = New BackgroundWorker
                m_bgw.WorkerReportsProgress = True
                m_bgw.RunWorkerAsync(m_SeasonNumber)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps each crew section name from CrewSectionList to its role names. It is built on first
    ''' read.
    ''' </summary>
    Public Shared ReadOnly Property CrewRoleList As Generic.Dictionary(Of String, String())
        Get
            If m_Roles Is Nothing Then
                InitiateRoleList()
            End If
            Return m_Roles
        End Get
    End Property


    Private Shared Sub InitiateRoleList()

        Try
            m_Roles = New Generic.Dictionary(Of String, String())
            ' Every section except Production ends with "Other".
            m_Roles.Add("Direction", New String() {"Director",
                                                   "Other"})
            m_Roles.Add("Writing", New String() {"Original Material By",
                                                 "Screenwriter",
                                                 "Writer",
                                                 "Original Characters By",
                                                 "Created By",
                                                 "Story By",
                                                 "Other"})
            m_Roles.Add("Production", New String() {"Producer",
                                                    "Executive Producer"})
            m_Roles.Add("Cinematography", New String() {"Director of Photography",
                                                        "Cinematographer",
                                                        "Other"})
            m_Roles.Add("Film Editing", New String() {"Film Editor",
                                                      "Other"})
            m_Roles.Add("Music", New String() {"Composer",
                                               "Song Writer",
                                               "Theme By",
                                               "Other"})
            m_Roles.Add("Sound", New String() {"Sound",
                                               "Sound Designer",
                                               "Supervising Sound Editor",
                                               "Sound Editor",
                                               "Sound Re-Recording Mixer",
                                               "Production Sound Mixer",
                                               "Other"})
            m_Roles.Add("Art", New String() {"Production Designer",
                                             "Art Director",
                                             "Costume Designer",
                                             "Make-up Artist",
                                             "Visual Effects",
                                             "Make-up Effects",
                                             "Creature Design",
                                             "Other"})
            m_Roles.Add("Other", New String() {"Other"})
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the five XML special characters with entities; Nothing gives String.Empty.
    ''' </summary>
    Public Shared Function Escape(Text As String) As String
        Dim EscapeText As String = String.Empty
        Try
            If Not Text Is Nothing Then
                ' "&" is replaced first so that the ampersands of the entities added afterwards
                ' are not escaped again. For example, "Tom & Jerry's" becomes "Tom &amp;
                ' Jerry&apos;s".
                EscapeText = Text.Replace("&", "&amp;") _
                    .Replace("<", "&lt;") _
                    .Replace(">", "&gt;") _
                    .Replace("""", "&quot;") _
                    .Replace("'", "&apos;")
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return EscapeText

    End Function

End Class
