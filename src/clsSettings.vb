' Holds the display and formatting options as shared properties and persists them under a per-user
' registry key. LoadFromRegistry fills every stored setting, creating the key if absent and using
' defaults for missing values. SaveToRegistry writes the settings back by opening the same key, so
' it needs the key to exist, which a prior load ensures. Booleans are stored as text and opacities
' as whole percentages. SeasonType, EpisodeMode, MultiSeason and AutoCheck are kept only in
' memory.
Option Strict Off
Option Explicit On
Option Infer On

Imports Microsoft.Win32

Public Class clsSettings
    ''' <summary>
    ''' Subkey path under HKEY_CURRENT_USER shared by load and save; the other constants are the
    ''' value names inside it.
    ''' </summary>
    Private Const cRegKey As String = "Software\Contoso Tools\TmdbTvCheck"
    Private Const cDateFormat As String = "DateFormat"
    Private Const cIncludeOverview As String = "IncludeOverview"
    Private Const cBoldTitle As String = "BoldTitle"
    Private Const cOpacitySelected As String = "OpacitySelected"
    Private Const cOpacityUnselected As String = "OpacityUnselected"
    Private Const cShowNonContributable As String = "ShowNonContributable"
    Private Const cLineBreaks As String = "LineBreaks"
    Private Const cSingleSeasonFormat As String = "SingleSeasonFormat"
    Private Const cMultiSeasonFormat As String = "MultiSeasonFormat"
    ''' <summary>
    ''' The backing fields hold type defaults (Nothing, False, 0) until LoadFromRegistry runs.
    ''' </summary>
    Private Shared _DateFormat As String
    Private Shared _IncludeOverview As Boolean
    Private Shared _BoldTitle As Boolean
    Private Shared _OpacitySelected As Single
    Private Shared _OpacityUnselected As Single
    Private Shared _ShowNonContributable As Boolean
    Private Shared _LineBreaks As Boolean
    Private Shared _SingleSeasonFormat As String
    Private Shared _MultiSeasonFormat As String
    Public Shared Property DateFormat As String
        Get
            Return _DateFormat
        End Get
        Set(ByVal value As String)
            _DateFormat = value
        End Set
    End Property

    Public Shared Property IncludeOverview As Boolean
        Get
            Return _IncludeOverview
        End Get
        Set(ByVal value As Boolean)
            _IncludeOverview = value
        End Set
    End Property

    Public Shared Property BoldTitle As Boolean
        Get
            Return _BoldTitle
        End Get
        Set(ByVal value As Boolean)
            _BoldTitle = value
        End Set
    End Property

    Public Shared Property OpacitySelected As Single
        Get
            Return _OpacitySelected
        End Get
        Set(ByVal value As Single)
            _OpacitySelected = value
        End Set
    End Property

    Public Shared Property OpacityUnselected As Single
        Get
            Return _OpacityUnselected
        End Get
        Set(ByVal value As Single)
            _OpacityUnselected = value
        End Set
    End Property

    Public Shared Property ShowNonContributable As Boolean
        Get
            Return _ShowNonContributable
        End Get
        Set(ByVal value As Boolean)
            _ShowNonContributable = value
        End Set
    End Property

    Public Shared Property LineBreaks As Boolean
        Get
            Return _LineBreaks
        End Get
        Set(ByVal value As Boolean)
            _LineBreaks = value
        End Set
    End Property

    Public Shared Property SingleSeasonFormat As String
        Get
            Return _SingleSeasonFormat
        End Get
        Set(ByVal value As String)
            _SingleSeasonFormat = value
        End Set
    End Property

    Public Shared Property MultiSeasonFormat As String
        Get
            Return _MultiSeasonFormat
        End Get
        Set(ByVal value As String)
            _MultiSeasonFormat = value
        End Set
    End Property

    Public Enum eSeasonType
        ''' <summary>
        ''' Single is bracketed because it is also a Visual Basic keyword.
        ''' </summary>
        [Single]
        Multi
        Half
    End Enum

    ''' <summary>
    ''' In-memory only; it starts as Single each run because neither registry method touches it.
    ''' </summary>
    Public Shared SeasonType As eSeasonType = eSeasonType.Single

    Public Shared Sub LoadFromRegistry()
        Try
            ' CreateSubKey opens the key or creates it, so on a first run every GetValue falls
            ' back to its second argument.
            Using regShow = Registry.CurrentUser.CreateSubKey(cRegKey)
                DateFormat = CStr(regShow.GetValue(cDateFormat, "d"))
                ' Flags are stored as text such as "True"; a value CBool cannot convert throws,
                ' and the settings after it stay unloaded.
                IncludeOverview = CBool(regShow.GetValue(cIncludeOverview, "True"))
                BoldTitle = CBool(regShow.GetValue(cBoldTitle, "True"))
                ' With Option Strict Off the returned Object is divided late-bound, so the default
                ' 80 becomes 0.8.
                OpacitySelected = CSng(regShow.GetValue(cOpacitySelected, 80) / 100)
                OpacityUnselected = CSng(regShow.GetValue(cOpacityUnselected, 60) / 100)
                ShowNonContributable = CBool(regShow.GetValue(cShowNonContributable, "False"))
                LineBreaks = CBool(regShow.GetValue(cLineBreaks, "False"))
                SingleSeasonFormat = CStr(regShow.GetValue(cSingleSeasonFormat, "Episode {0}."))
                ' In the default templates, {0} follows "Episode" and {1} follows "Season".
                MultiSeasonFormat = CStr(regShow.GetValue(cMultiSeasonFormat, "Season {1} Episode {0}."))
            End Using
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Shared Sub SaveToRegistry()
        Try
            ' OpenSubKey returns Nothing when the key is missing; the resulting exception would be
            ' reported through ShowError and nothing is saved.
            Using regShow = Registry.CurrentUser.OpenSubKey(cRegKey, True)
                regShow.SetValue(cDateFormat, DateFormat, RegistryValueKind.String)
                regShow.SetValue(cIncludeOverview, IncludeOverview.ToString, RegistryValueKind.String)
                regShow.SetValue(cBoldTitle, BoldTitle.ToString, RegistryValueKind.String)
                ' 0.6 is written as 60 in a DWord, which LoadFromRegistry divides by 100 again.
                regShow.SetValue(cOpacitySelected, OpacitySelected * 100, RegistryValueKind.DWord)
                regShow.SetValue(cOpacityUnselected, OpacityUnselected * 100, RegistryValueKind.DWord)
                regShow.SetValue(cShowNonContributable, ShowNonContributable.ToString, RegistryValueKind.String)
                regShow.SetValue(cLineBreaks, LineBreaks.ToString, RegistryValueKind.String)
                regShow.SetValue(cSingleSeasonFormat, SingleSeasonFormat, RegistryValueKind.String)
                regShow.SetValue(cMultiSeasonFormat, MultiSeasonFormat, RegistryValueKind.String)
            End Using
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Session-only settings that neither registry method reads or writes.
    ''' </summary>
    Public Shared Property EpisodeMode As Boolean
    Public Shared Property MultiSeason As Boolean
    Public Shared Property AutoCheck As Boolean
End Class
