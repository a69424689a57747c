' A WPF user control that fetches TV season episodes through the TMDb client, shows them as text,
' and copies formatted listings to the clipboard. The public ShowSeason and ShowMultiSeasons calls
' first reset the shared builder m_sb and record the show id and name. They then call the private
' ShowSeason once per season, which appends to m_sb and refills m_EpisodeList. The text box is
' filled from m_sb after that. The context-menu handler and CreateEpisodeList read m_EpisodeList,
' so they reflect whatever the last fetch loaded.
Imports System.Text
Imports System.Windows
Imports TMDbLib.Objects.TvShows
Imports TMDbLib.Objects.Search

Public Class ucEpisodes

    Private m_EpisodeList As New List(Of TvSeasonEpisode)
    Private m_ShowId As Integer
    Private m_Season As Integer
    ''' <summary>
    ''' Holds the text box content across seasons; only the two public entry points clear it.
    ''' </summary>
    Private m_sb As New StringBuilder

    ''' <summary>
    ''' m_sb, the show id and the season stay as they are; the next public ShowSeason or
    ''' ShowMultiSeasons clears m_sb.
    ''' </summary>
    Public Sub ClearTab()
        Try

            txbShowName.Text = String.Empty
            txbEpisodes.Text = String.Empty
            m_EpisodeList.Clear()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuListEpisodes_Click(sender As Object, e As RoutedEventArgs) Handles cmnuListEpisodes.Click
        Try
            Dim sb As New StringBuilder

            For Each Episode As TvSeasonEpisode In m_EpisodeList
                Dim AirDate As String = ""
                If Episode.AirDate.HasValue = True Then
                    AirDate = Episode.AirDate.Value.ToString(clsSettings.DateFormat)
                Else
                    AirDate = "unknown air date"
                End If
                ' Pads to two digits, so episode 7 becomes "07" while 12 stays "12".
                Dim Title As String = Format(Episode.EpisodeNumber, "00")
                Dim Line = String.Format("{0}. {1} ({2})", Title, Episode.Name, AirDate)

                ' With BoldTitle and LineBreaks both on, episode 3 named "Pilot" becomes "<b>03.
                ' Pilot (date)</b><br/>".
                If clsSettings.BoldTitle = True Then
                    Line = String.Format("<b>{0}</b>", Line)
                End If
                If clsSettings.LineBreaks = True Then
                    Line = String.Format("{0}<br/>", Line)
                End If
                sb.AppendLine(Line)

                ' Do we include overview or not?
                If Episode.Overview IsNot Nothing AndAlso Episode.Overview.Trim <> String.Empty AndAlso clsSettings.IncludeOverview = True Then
                    ' Either form leaves a visible gap after the overview: two HTML breaks, or an
                    ' extra blank line.
                    If clsSettings.LineBreaks = True Then
                        sb.AppendLine(String.Format("{0}<br/><br/>", Episode.Overview))
                    Else
                        sb.AppendLine(String.Format("{0}{1}", Episode.Overview, ControlChars.NewLine))
                    End If
                End If

            Next
            ' Replaces the clipboard content; an empty list copies an empty string.
            Clipboard.SetDataObject(sb.ToString)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ShowSeason(SeasonNumber As Integer)
        Try
            ' The list is reset per season, before the request, while m_sb keeps growing, so after
            ' several seasons the list holds only the last one's episodes, and a failed season
            ' leaves none of an earlier show's.
            m_EpisodeList.Clear()
            clsTimer.Log("GetTvSeasonAsync")
            ' Blocks until the season arrives. Failures surface as an AggregateException and are
            ' shown by the catch below, leaving the text unchanged.
            Dim Season As TvSeason = clsCommon.Client.GetTvSeasonAsync(m_ShowId, SeasonNumber, TvSeasonMethods.Undefined).Result
            ' The header is written only after a successful fetch, so a failed season adds nothing
            ' to the text.
            m_sb.AppendLine(String.Format("=== Season {0} ===", SeasonNumber))
            For Each e As TvSeasonEpisode In Season.Episodes
                m_EpisodeList.Add(e)
                m_sb.AppendLine(String.Format("Ep. {0}. {1}", e.EpisodeNumber, e.Name))
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try


    End Sub

    Public Sub ShowSeason(ShowId As Integer, SeasonNumber As Integer, ShowName As String)
        Try
            m_sb.Clear()

            txbShowName.Text = ShowName
            m_ShowId = ShowId
            ' The name and m_Season must be set before CreateEpisodeList, because its XML title
            ' reads both.
            m_Season = SeasonNumber
            ' The private overload catches its own errors, so after a failed fetch the XML is
            ' still built and copied, with an empty Actors element.
            ShowSeason(SeasonNumber)

            ' Generate episode list (XML)
            CreateEpisodeList()


            ' Update text box
            txbEpisodes.Text = m_sb.ToString

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Has no handler of its own, so errors reach the caller's catch; the copy replaces the
    ''' clipboard content.
    ''' </summary>
    Public Sub CreateEpisodeList()
        Dim sbCastCrew As New StringBuilder
        sbCastCrew.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        sbCastCrew.AppendLine("<CastInformation>")
        ' Text values pass through Escape, while the season and episode numbers are integers
        ' inserted directly.
        sbCastCrew.AppendLine(String.Format("<Title>{0}, Season {1}</Title>", clsCommon.Escape(txbShowName.Text), m_Season))
        sbCastCrew.AppendLine("<Actors>")


        ' Create string for actors list (XML)
        For Each e As TvSeasonEpisode In m_EpisodeList
            sbCastCrew.AppendLine(String.Format("<Divider Caption=""{0}. {1}"" Type=""Episode""/>", e.EpisodeNumber, clsCommon.Escape(e.Name)))
        Next
        sbCastCrew.AppendLine("</Actors>")
        sbCastCrew.AppendLine("</CastInformation>")
        Clipboard.SetDataObject(sbCastCrew.ToString)
    End Sub

    Public Sub ShowMultiSeasons(ShowId As Integer, SeasonNumber As Integer, NumSeasons As Integer, ShowName As String)
        m_sb.Clear()
        txbShowName.Text = ShowName
        m_ShowId = ShowId
        ' SeasonNumber 2 with NumSeasons 3 fetches seasons 2, 3 and 4; NumSeasons of zero or less
        ' fetches nothing and leaves the text box empty.
        For Season As Integer = SeasonNumber To SeasonNumber + NumSeasons - 1
            ShowSeason(Season)
        Next

        ' Update text box
        txbEpisodes.Text = m_sb.ToString

        ' Generate Cast/Crew list
        If Not clsSettings.EpisodeMode Then clsCommon.ListMultiCastCrew(ShowId, SeasonNumber, NumSeasons, ShowName)


    End Sub

End Class
