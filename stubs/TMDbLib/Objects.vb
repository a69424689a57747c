' Replaces TMDbLib's result classes: only the fields of TMDb's JSON answers that TmdbTvShowCheck reads.
' Property names map to the snake_case JSON names; an empty or null date reads as Nothing.

Namespace TMDbLib.Objects.Countries
    Public Class Country
        Public Property Iso_3166_1 As String
        Public Property EnglishName As String
    End Class
End Namespace

Namespace TMDbLib.Objects.General
    Public Class SearchContainer(Of T)
        Public Property Results As List(Of T)
        Public Property TotalPages As Integer
    End Class

    Public Class ResultContainer(Of T)
        Public Property Results As List(Of T)
    End Class

    Public Class Crew
        Public Property Name As String
        Public Property Department As String
        Public Property Job As String
    End Class

    Public Class Genre
        Public Property Name As String
    End Class

    Public Class Keyword
        Public Property Name As String
    End Class

    Public Class AlternativeTitle
        Public Property Iso_3166_1 As String
        Public Property Title As String
    End Class
End Namespace

Namespace TMDbLib.Objects.Movies
    Public Class ProductionCompany
        Public Property Name As String
    End Class
End Namespace

Namespace TMDbLib.Objects.Search
    Public Class SearchTv
        Public Property Id As Integer
        Public Property Name As String
        Public Property FirstAirDate As Date?
    End Class

    Public Class TvSeasonEpisode
        Public Property EpisodeNumber As Integer
        Public Property Name As String
        Public Property AirDate As Date?
        Public Property Overview As String
    End Class
End Namespace

Namespace TMDbLib.Objects.TvShows
    Public Class TvShow
        Public Property Name As String
        Public Property OriginalName As String
        Public Property FirstAirDate As Date?
        Public Property LastAirDate As Date?
        Public Property OriginCountry As List(Of String)
        Public Property NumberOfSeasons As Integer
        Public Property NumberOfEpisodes As Integer
        Public Property Status As String
        Public Property Overview As String
        Public Property PosterPath As String
        Public Property Genres As List(Of General.Genre)
        Public Property ProductionCompanies As List(Of Movies.ProductionCompany)
        Public Property CreatedBy As List(Of CreatedBy)
        Public Property AlternativeTitles As General.ResultContainer(Of General.AlternativeTitle)
        Public Property Keywords As General.ResultContainer(Of General.Keyword)
    End Class

    Public Class CreatedBy
        Public Property Name As String
    End Class

    Public Class TvSeason
        Public Property Name As String
        Public Property SeasonNumber As Integer
        Public Property Episodes As List(Of Search.TvSeasonEpisode)
    End Class

    Public Class Cast
        Public Property Name As String
        Public Property Character As String
    End Class

    Public Class CreditsWithGuestStars
        Public Property Cast As List(Of Cast)
        Public Property GuestStars As List(Of Cast)
        Public Property Crew As List(Of General.Crew)
    End Class

    ''' <summary>Extra parts that GetTvShowAsync asks for with append_to_response.</summary>
    <Flags>
    Public Enum TvShowMethods
        ''' <summary>
        ''' Only these two extra parts can be asked for here, while TMDbLib's own enum has more,
        ''' such as credits and images.
        ''' </summary>
        Undefined = 0
        AlternativeTitles = 1
        Keywords = 2
    End Enum

    ''' <summary>
    ''' This stub has no members beyond Undefined, unlike TMDbLib's, which lists extra season parts
    ''' such as credits; GetTvSeasonAsync ignores the value.
    ''' </summary>
    Public Enum TvSeasonMethods
        Undefined = 0
    End Enum
End Namespace
