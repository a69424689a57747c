Imports Microsoft.Win32
Imports Xunit

Public Class SettingsTests
    ''' <summary>
    ''' The test deletes this key under HKEY_CURRENT_USER, so running it discards any settings saved
    ''' there.
    ''' </summary>
    Private Const RegKey As String = "Software\Contoso Tools\TmdbTvCheck"

    ''' <summary>
    ''' Puts all nine settings in a fixed order so that a whole state compares with one
    ''' Assert.Equal.
    ''' </summary>
    Private Shared Function Current() As Object()
        Return {clsSettings.DateFormat, clsSettings.IncludeOverview, clsSettings.BoldTitle, clsSettings.OpacitySelected,
                clsSettings.OpacityUnselected, clsSettings.ShowNonContributable, clsSettings.LineBreaks,
                clsSettings.SingleSeasonFormat, clsSettings.MultiSeasonFormat}
    End Function

    <Fact>
    Public Sub FirstRunGivesDefaultsAndSavedValuesComeBack()
        ' Passing False keeps DeleteSubKeyTree from throwing when the key is absent, so the
        ' first-run path is tested either way.
        Registry.CurrentUser.DeleteSubKeyTree(RegKey, False)
        clsSettings.LoadFromRegistry()
        ' With no key present, each setting takes its default, and the two formats place the
        ' episode at {0} and the season at {1}.
        Assert.Equal(New Object() {"d", True, True, 0.8F, 0.6F, False, False, "Episode {0}.", "Season {1} Episode {0}."}, Current())

        clsSettings.DateFormat = "yyyy-MM-dd"
        clsSettings.IncludeOverview = False
        clsSettings.BoldTitle = False
        clsSettings.OpacitySelected = 0.9F
        clsSettings.OpacityUnselected = 0.3F
        clsSettings.ShowNonContributable = True
        clsSettings.LineBreaks = True
        clsSettings.SingleSeasonFormat = "E{0}"
        clsSettings.MultiSeasonFormat = "S{1}E{0}"
        Dim saved As Object() = Current()
        clsSettings.SaveToRegistry()
        ' Opacity is stored as a whole percentage: 0.9 is saved as 90.
        Assert.Equal(90, Registry.CurrentUser.OpenSubKey(RegKey).GetValue("OpacitySelected"))

        ' Two values are cleared first so that the assertion proves they were reloaded from the
        ' registry.
        clsSettings.DateFormat = Nothing
        clsSettings.OpacitySelected = 0
        clsSettings.LoadFromRegistry()
        Assert.Equal(saved, Current())
    End Sub

End Class
