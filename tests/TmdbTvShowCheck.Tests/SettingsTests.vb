Imports Microsoft.Win32
Imports Xunit

Public Class SettingsTests
    Private Const RegKey As String = "Software\Contoso Tools\TmdbTvCheck"

    <Fact>
    Public Sub FirstRunGivesDefaultsAndSavedValuesComeBack()
        Registry.CurrentUser.DeleteSubKeyTree(RegKey, False)
        clsSettings.LoadFromRegistry()
        Assert.Equal("d", clsSettings.DateFormat)
        Assert.True(clsSettings.IncludeOverview)
        Assert.True(clsSettings.BoldTitle)
        Assert.Equal(0.8F, clsSettings.OpacitySelected)
        Assert.Equal(0.6F, clsSettings.OpacityUnselected)
        Assert.False(clsSettings.ShowNonContributable)
        Assert.False(clsSettings.LineBreaks)
        Assert.Equal("Episode {0}.", clsSettings.SingleSeasonFormat)
        Assert.Equal("Season {1} Episode {0}.", clsSettings.MultiSeasonFormat)

        clsSettings.DateFormat = "yyyy-MM-dd"
        clsSettings.IncludeOverview = False
        clsSettings.BoldTitle = False
        clsSettings.OpacitySelected = 0.9F
        clsSettings.OpacityUnselected = 0.3F
        clsSettings.ShowNonContributable = True
        clsSettings.LineBreaks = True
        clsSettings.SingleSeasonFormat = "E{0}"
        clsSettings.MultiSeasonFormat = "S{1}E{0}"
        clsSettings.SaveToRegistry()
        Assert.Equal(90, Registry.CurrentUser.OpenSubKey(RegKey).GetValue("OpacitySelected"))

        clsSettings.DateFormat = Nothing
        clsSettings.OpacitySelected = 0
        clsSettings.LoadFromRegistry()
        Assert.Equal("yyyy-MM-dd", clsSettings.DateFormat)
        Assert.False(clsSettings.IncludeOverview)
        Assert.False(clsSettings.BoldTitle)
        Assert.Equal(0.9F, clsSettings.OpacitySelected)
        Assert.Equal(0.3F, clsSettings.OpacityUnselected)
        Assert.True(clsSettings.ShowNonContributable)
        Assert.True(clsSettings.LineBreaks)
        Assert.Equal("E{0}", clsSettings.SingleSeasonFormat)
        Assert.Equal("S{1}E{0}", clsSettings.MultiSeasonFormat)
    End Sub

End Class
