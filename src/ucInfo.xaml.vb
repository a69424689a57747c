' Displays the details of one TV show in this control. ShowInfo is the only public entry point. It
' writes the title line, dates, counts, status and overview into text blocks. It then hands the
' same show to helpers that each refill one list or panel and show or collapse it, loads the
' poster, and scrolls back to the top. The poster's URL is kept in the image's Tag so the
' context-menu handlers can copy either the picture or its address.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Imaging
Imports TMDbLib.Objects.TvShows

Public Class ucInfo

  ''' <summary>
  ''' Clears the list before checking for results, so an earlier show's titles never remain. When
  ''' there are titles, a bold TextBlock goes first as the header, followed by one "Title (country)"
  ''' string per title. The country name comes from looking up the title's region code in
  ''' clsCommon.Countries.
  ''' </summary>
  Private Sub GetAlternativeTitles(Show As TvShow)
    Try
      Dim AlternativeTitles = Show.AlternativeTitles.Results

      lbAlternativeTitles.Items.Clear()

      If AlternativeTitles IsNot Nothing AndAlso AlternativeTitles.Count > 0 Then
        lbAlternativeTitles.Visibility = Visibility.Visible

        Dim header As New TextBlock
        header.Text = "Alternative titles:"
        header.FontWeight = FontWeights.Bold
        lbAlternativeTitles.Items.Add(header)

        For Each title In AlternativeTitles
          Dim countryName As String = clsCommon.Countries(title.Iso_3166_1)
          lbAlternativeTitles.Items.Add($"{title.Title} ({countryName})")
        Next
      Else
        lbAlternativeTitles.Visibility = Visibility.Collapsed
      End If


    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Unlike the list-based helpers, this one joins company names into a single text block, one name
  ''' per line, and toggles the separate header block together with it.
  ''' </summary>
  Private Sub GetCompanies(Show As TvShow)
    Try
      Dim Companies As List(Of TMDbLib.Objects.Movies.ProductionCompany)

      Companies = Show.ProductionCompanies

      If Companies IsNot Nothing AndAlso Companies.Count > 0 Then
        Dim companyList As New StringBuilder

        For Each company In Companies
          companyList.AppendLine(company.Name)
        Next
        txbCompanies.Text = companyList.ToString
        txbCompaniesHeader.Visibility = Visibility.Visible
        txbCompanies.Visibility = Visibility.Visible
      Else
        txbCompanies.Text = String.Empty
        txbCompaniesHeader.Visibility = Visibility.Collapsed
        txbCompanies.Visibility = Visibility.Collapsed
      End If
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Follows the same clear, header and items pattern as the alternative titles, listing each
  ''' creator's name. The whole list is collapsed when there are none.
  ''' </summary>
  Private Sub GetCreatedBy(Show As TvShow)
    Try
      Dim CreatedBy = Show.CreatedBy

      lbCreatedBy.Items.Clear()
      If CreatedBy IsNot Nothing AndAlso CreatedBy.Count > 0 Then
        lbCreatedBy.Visibility = Visibility.Visible
        Dim header As New TextBlock
        header.Text = "Created by:"
        header.FontWeight = FontWeights.Bold
        lbCreatedBy.Items.Add(header)

        For Each creator In CreatedBy
          lbCreatedBy.Items.Add(creator.Name)
        Next
      Else
        lbCreatedBy.Visibility = Visibility.Collapsed
      End If


    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Lists each genre name under a bold header, collapsing the list when the show has no genres.
  ''' </summary>
  Private Sub GetGenres(Show As TvShow)
    Try
      Dim Genres = Show.Genres

      lbGenres.Items.Clear()
      If Genres IsNot Nothing AndAlso Genres.Count > 0 Then
        lbGenres.Visibility = Visibility.Visible

        Dim header As New TextBlock
        header.Text = "Genres:"
        header.FontWeight = FontWeights.Bold
        lbGenres.Items.Add(header)

        For Each genre In Genres
          lbGenres.Items.Add(genre.Name)
        Next
      Else
        lbGenres.Visibility = Visibility.Collapsed
      End If


    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Reads the keyword results and lists their names under a bold header. Each helper catches its
  ''' own errors, so a failure here does not stop the remaining sections from filling.
  ''' </summary>
  Private Sub GetKeywords(Show As TvShow)
    Try
      Dim Keywords = Show.Keywords.Results

      lbKeywords.Items.Clear()
      If Keywords IsNot Nothing AndAlso Keywords.Count > 0 Then
        lbKeywords.Visibility = Visibility.Visible

        Dim header As New TextBlock
        header.Text = "Keywords:"
        header.FontWeight = FontWeights.Bold
        lbKeywords.Items.Add(header)

        For Each keyword In Keywords
          lbKeywords.Items.Add(keyword.Name)
        Next
      Else
        lbKeywords.Visibility = Visibility.Collapsed
      End If

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Builds the poster address by appending the show's poster path to a fixed image base URL. With
  ''' no path, both Source and Tag are cleared, so copy-URL then has nothing to place on the
  ''' clipboard.
  ''' </summary>
  Private Sub GetPoster(Show As TvShow)
    If Show.PosterPath IsNot Nothing AndAlso Show.PosterPath <> String.Empty Then
      Dim url = $"https://image.tmdb.org/t/p/w600_and_h900_bestv2{Show.PosterPath}"

      Dim myBitmapImage As New BitmapImage()
      ' UriSource may only be set between BeginInit and EndInit.
      myBitmapImage.BeginInit()
      myBitmapImage.UriSource = New Uri(url)
      myBitmapImage.EndInit()

      imgPoster.Source = myBitmapImage
      imgPoster.Tag = url
    Else
      imgPoster.Source = Nothing
      imgPoster.Tag = Nothing
    End If
  End Sub
  ''' <summary>
  ''' Scrolls the outer viewer by the raw wheel delta. For example, a delta of 120 at offset 300
  ''' moves it to 180. Marking the event handled keeps child lists from taking the wheel and
  ''' stopping the page scroll.
  ''' </summary>
  Private Sub scvInfo_PreviewMouseWheel(sender As Object, e As Input.MouseWheelEventArgs) Handles scvInfo.PreviewMouseWheel
    Try
      Dim scrollviewer As ScrollViewer = CType(sender, ScrollViewer)
      scrollviewer.ScrollToVerticalOffset(scrollviewer.VerticalOffset - e.Delta)

      e.Handled = True
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' A missing first air date shows "?" for both the year and the date. Origin countries are mapped
  ''' to names and placed before the year, giving for example "Name (A, B 2010)", or "Name (2010)"
  ''' when there are none.
  ''' </summary>
  Public Sub ShowInfo(Show As TvShow)
    Try
      Dim strYear, strAirDate, strLastAirDate As String

      If Show.FirstAirDate.HasValue Then
        strYear = Show.FirstAirDate.Value.Year.ToString
        strAirDate = Format(Show.FirstAirDate, clsSettings.DateFormat)
      Else
        strYear = "?"
        strAirDate = "?"
      End If

      If Show.LastAirDate.HasValue Then
        strLastAirDate = Format(Show.LastAirDate, clsSettings.DateFormat)
      Else
        strLastAirDate = "?"
      End If

      Dim lstCountries As New List(Of String)
      For Each Country In Show.OriginCountry
        lstCountries.Add(clsCommon.Countries(Country))
      Next

      If lstCountries.Count > 0 Then
        txbShowInfo.Text = $"{Show.Name} ({String.Join(", ", lstCountries.ToArray)} {strYear})"
      Else
        txbShowInfo.Text = $"{Show.Name} ({strYear})"
      End If

      txbSeasons.Text = $"{Show.NumberOfSeasons} seasons"
      txbEpisodes.Text = $"{Show.NumberOfEpisodes} episodes in total"
      txbAirDate.Text = $"First air date: {strAirDate}"
      txbLastAirDate.Text = $"Last air date: {strLastAirDate}"
      txbOriginalName.Text = $"Original name: {Show.OriginalName}"
      txbStatus.Text = $"Status: {Show.Status}"
      txbOverview.Text = Show.Overview

      ' The original name is shown only when it differs from the display name.
      If Show.Name = Show.OriginalName Then
        txbOriginalName.Visibility = Visibility.Collapsed
      Else
        txbOriginalName.Visibility = Visibility.Visible
      End If

      GetAlternativeTitles(Show)
      GetKeywords(Show)
      GetGenres(Show)
      GetCompanies(Show)
      GetCreatedBy(Show)

      GetPoster(Show)

      ' Resets the scroll position so a newly shown show starts at the top. This is skipped if
      ' GetPoster throws, because that helper has no handler of its own.
      scvInfo.ScrollToHome()

    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

  Private Sub cmnuCopyImage_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuCopyImage.Click
    Try
      ' Copies the bitmap currently shown as the poster.
      Clipboard.SetImage(CType(imgPoster.Source, BitmapSource))
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub
  Private Sub cmnuCopyURL_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmnuCopyURL.Click
    Try
      ' Copies the URL stored in the image's Tag by GetPoster.
      Clipboard.SetDataObject(imgPoster.Tag)
    Catch ex As Exception
      clsError.ShowError(ex)
    End Try
  End Sub

End Class
