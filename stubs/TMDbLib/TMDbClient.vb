' Replaces TMDbLib's client: the calls that TmdbTvShowCheck makes on TMDb's web API, version 3.
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports TMDbLib.Objects.Countries
Imports TMDbLib.Objects.General
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.TvShows

Namespace TMDbLib.Client

    ''' <summary>
    ''' Sends GET requests with the API key and reads the JSON answers. The address is
    ''' https://api.themoviedb.org/3/ unless the environment variable TMDB_API_URL names another.
    ''' Every Await uses ConfigureAwait(False), since the program waits on .Result on the UI thread.
    ''' </summary>
    Public Class TMDbClient
        Private Shared ReadOnly Http As New HttpClient
        Private Shared ReadOnly Settings As New JsonSerializerSettings With {
            .ContractResolver = New DefaultContractResolver With {.NamingStrategy = New SnakeCaseNamingStrategy}}
        Private ReadOnly m_ApiKey As String
        Private ReadOnly m_BaseUrl As String

        Public Sub New(apiKey As String)
            m_ApiKey = apiKey
            m_BaseUrl = If(Environment.GetEnvironmentVariable("TMDB_API_URL"), "https://api.themoviedb.org/3/")
            If Not m_BaseUrl.EndsWith("/") Then m_BaseUrl &= "/"
        End Sub

        Public Function GetCountriesAsync() As Task(Of List(Of Country))
            Return GetAsync(Of List(Of Country))("configuration/countries")
        End Function

        Public Function SearchTvShowAsync(query As String, Optional page As Integer = 1) As Task(Of SearchContainer(Of SearchTv))
            Return GetAsync(Of SearchContainer(Of SearchTv))($"search/tv?query={Uri.EscapeDataString(query)}&page={page}")
        End Function

        Public Function GetTvShowAsync(id As Integer, Optional extraMethods As TvShowMethods = TvShowMethods.Undefined) As Task(Of TvShow)
            Dim parts As New List(Of String)
            If extraMethods.HasFlag(TvShowMethods.AlternativeTitles) Then parts.Add("alternative_titles")
            If extraMethods.HasFlag(TvShowMethods.Keywords) Then parts.Add("keywords")
            Dim path As String = $"tv/{id}"
            If parts.Count > 0 Then path &= "?append_to_response=" & String.Join(",", parts)
            Return GetAsync(Of TvShow)(path)
        End Function

        Public Function GetTvSeasonAsync(tvShowId As Integer, seasonNumber As Integer, Optional extraMethods As TvSeasonMethods = TvSeasonMethods.Undefined) As Task(Of TvSeason)
            Return GetAsync(Of TvSeason)($"tv/{tvShowId}/season/{seasonNumber}")
        End Function

        Public Function GetTvEpisodeCreditsAsync(tvShowId As Integer, seasonNumber As Integer, episodeNumber As Integer) As Task(Of CreditsWithGuestStars)
            Return GetAsync(Of CreditsWithGuestStars)($"tv/{tvShowId}/season/{seasonNumber}/episode/{episodeNumber}/credits")
        End Function

        ''' <summary>
        ''' A 429 answer throws RequestLimitExceededException, a 404 gives Nothing, and any other
        ''' failure throws HttpRequestException.
        ''' </summary>
        Private Async Function GetAsync(Of T)(path As String) As Task(Of T)
            Dim url As String = m_BaseUrl & path & If(path.Contains("?"), "&", "?") & "api_key=" & Uri.EscapeDataString(m_ApiKey)
            Using response As HttpResponseMessage = Await Http.GetAsync(url).ConfigureAwait(False)
                If CInt(response.StatusCode) = 429 Then Throw New RequestLimitExceededException()
                If response.StatusCode = HttpStatusCode.NotFound Then Return Nothing
                response.EnsureSuccessStatusCode()
                Dim json As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                Return JsonConvert.DeserializeObject(Of T)(json, Settings)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' TMDb answered 429: too many requests. The program matches this class by its name.
    ''' </summary>
    Public Class RequestLimitExceededException
        Inherits Exception

        Public Sub New()
            MyBase.New("TMDb's request limit was exceeded (HTTP 429).")
        End Sub
    End Class

End Namespace
