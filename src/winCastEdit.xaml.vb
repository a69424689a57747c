' A dialog for entering or editing one cast member of a named episode. A caller can fill its
' fields from an existing clsCast with Populate and show the dialog. OK is accepted only when a
' first name is present. The caller then reads CastMember, which builds a new clsCast from
' whatever the fields hold at that moment.
Imports System.Windows

Public Class winCastEdit

    Private m_EpisodeName As String

    Public Sub New(ByVal EpisodeName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_EpisodeName = EpisodeName

    End Sub

    Public ReadOnly Property CastMember() As clsCast
        Get
            Try
                ' With an empty middle name this gives "Ann  Lee", which the next line collapses
                ' to "Ann Lee". There is no Trim, so an empty last name still leaves "Ann ".
                Dim SingleName As String = String.Format("{0} {1} {2}", txtFirstName.Text, txtMiddleName.Text, txtLastName.Text)
                SingleName = SingleName.Replace("  ", " ")
                ' The pipe join keeps empty slots, as in "Ann||Lee", so Populate can split the
                ' value back into exactly three parts.
                Dim ParsedName As String = String.Format("{0}|{1}|{2}", txtFirstName.Text, txtMiddleName.Text, txtLastName.Text)
                Dim Member As New clsCast(SingleName, txtRole.Text)
                With Member
                    .BirthYear = txtBirthYear.Text
                    .CreditedAs = txtCreditedAs.Text
                    .ParsedName = ParsedName
                    .Puppeteer = chkPuppeteer.IsChecked
                    .Uncredited = chkUncredited.IsChecked
                    .Voice = chkVoice.IsChecked

                    ' HasCreditedAs and CreditedTooltip are set only when a credited name exists;
                    ' otherwise they keep whatever clsCast starts with.
                    If txtCreditedAs.Text <> String.Empty Then
                        .HasCreditedAs = True
                        .CreditedTooltip = String.Format("Credited as {0}", txtCreditedAs.Text)
                    End If
                End With

                Return Member
            Catch ex As Exception
                clsError.ShowError(ex)
                ' Any exception while building the member is reported, and the caller gets Nothing
                ' instead of a partial member.
                Return Nothing
            End Try
        End Get
    End Property

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

    Private Sub btnCopyName_Click(sender As Object, e As RoutedEventArgs) Handles btnCopyName.Click
        txtCreditedAs.Text = String.Format("{0} {1} {2}", txtFirstName.Text, txtMiddleName.Text, txtLastName.Text).Trim.Replace("  ", " ")
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' DialogResult is set only on success, so an invalid entry keeps the dialog open.
        If CheckValid() Then
            DialogResult = True
        End If
    End Sub

    Private Function CheckValid() As Boolean
        CheckValid = True
        Try
            If (txtFirstName.Text.Trim.Length = 0) Then
                CheckValid = False
                MessageBox.Show("At least first name must be entered.", "TmdbTvShowCheck")
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Function

    Public Sub Populate(ByVal CastMember As clsCast)
        Try
            ' This needs at least three pipe-separated parts. With fewer, the indexing throws, the
            ' error is reported, and the fields set before the failure stay filled.
            Dim arrParsedName() As String = CastMember.ParsedName.Split("|")
            txtFirstName.Text = arrParsedName(0)
            txtMiddleName.Text = arrParsedName(1)
            txtLastName.Text = arrParsedName(2)
            With CastMember
                txtBirthYear.Text = .BirthYear.ToString()
                txtRole.Text = .Role
                txtCreditedAs.Text = .CreditedAs
                chkVoice.IsChecked = .Voice
                chkUncredited.IsChecked = .Uncredited
                chkPuppeteer.IsChecked = .Puppeteer
            End With

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winCastEdit_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txbEpisode.Text = m_EpisodeName
    End Sub

End Class
