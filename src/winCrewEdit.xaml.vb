' Dialog for adding or editing one crew member of an episode. The caller first calls one of the
' Populate overloads, then shows the window; OK sets DialogResult to True only after CheckValid
' passes, and the caller then reads CrewMember, which builds a new clsCrew from the text boxes and
' combos. m_Crew holds the working department and job, which the combo handlers keep up to date,
' and isSelectable is shared by Populate, PopulateRole and CrewMember. Populate must run before a
' selection changes or CrewMember is read, because m_Crew is Nothing until then.
Imports System.Windows

Public Class winCrewEdit

    Dim isSelectable As Boolean
    Dim m_Crew As clsCrew
    Dim m_EpisodeName As String

    Public Sub New(ByVal EpisodeName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_EpisodeName = EpisodeName
    End Sub

    Public ReadOnly Property CrewMember As clsCrew
        Get
            Try
                ' The Replace collapses the double space left by an empty middle name, e.g. "Ann",
                ' "", "Lee" gives "Ann  Lee" and then "Ann Lee".
                Dim ParsedName As String = String.Format("{0} {1} {2}", txtFirstName.Text, txtMiddleName.Text, txtLastName.Text)
                ParsedName = ParsedName.Replace("  ", " ")
                ' The pipe form keeps the three name parts apart by position so that Populate can
                ' split them back. It overwrites the constructor's name on the line marked below.
                Dim TmdbName As String = String.Format("{0}|{1}|{2}", txtFirstName.Text, txtMiddleName.Text, txtLastName.Text)
                Dim c As New clsCrew(ParsedName, m_Crew.Department, m_Crew.Job)
                With c
                    ' CInt throws on an empty or non-numeric year; the Catch then shows the error
                    ' and the property returns Nothing.
                    .BirthYear = CInt(txtBirthYear.Text)
                    .CreditedAs = txtCreditedAs.Text
                    .ParsedName = TmdbName
                    .IsSelectable = isSelectable
                    If txtCreditedAs.Text <> String.Empty Then
                        .HasCreditedAs = True
                        .CreditedTooltip = String.Format("Credited as {0}", txtCreditedAs.Text)
                    End If
                    ' Department and Job come from the combos, replacing the m_Crew values given
                    ' to the constructor.
                    .Department = cboSection.SelectedValue
                    .Job = cboRole.SelectedValue
                End With
                Return c
            Catch ex As Exception
                clsError.ShowError(ex)
                Return Nothing
            End Try
        End Get
    End Property

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        ' Setting DialogResult closes a window opened with ShowDialog.
        DialogResult = False
    End Sub

    Private Sub btnCopyName_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCopyName.Click
        ' Trim removes the leading or trailing spaces left by empty name parts, e.g. "", "", "Lee"
        ' gives "Lee".
        txtCreditedAs.Text = String.Format("{0} {1} {2}", txtFirstName.Text, txtMiddleName.Text, txtLastName.Text).Trim.Replace("  ", " ")
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        If CheckValid() Then
            DialogResult = True
        End If
    End Sub

    Private Sub cboRole_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboRole.SelectionChanged
        Try
            ' Recording the job lets a later section change keep the same role when the new
            ' section also lists it.
            m_Crew.Job = cboRole.SelectedValue
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cboSection_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboSection.SelectionChanged
        Try
            ' The member's current role is kept where the section lists it. Otherwise PopulateRole
            ' falls back to "Other" and marks the member selectable.
            PopulateRole(cboSection.SelectedValue, m_Crew.Job)
            m_Crew.Department = cboSection.SelectedValue
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True unless the first name is blank or no section is picked, and shows one combined
    ''' message when both are missing.
    ''' </summary>
    Private Function CheckValid() As Boolean
        CheckValid = True
        Try
            Dim msg As String = String.Empty
            If txtFirstName.Text.Trim.Length = 0 And cboSection.SelectedIndex = -1 Then
                msg = "Section must be selected and" & vbCrLf & _
                    "at least First Name must be entered!"
            ElseIf txtFirstName.Text.Trim.Length = 0 Then
                msg = "At least First Name must be entered!"
            ElseIf cboSection.SelectedIndex = -1 Then
                msg = "Section must be selected!"
            End If
            If msg <> String.Empty Then
                MessageBox.Show(msg, "TmdbTvShowCheck")
                CheckValid = False
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Function

    Public Sub Populate()
        Try
            m_Crew = New clsCrew("", "", "")
            PopulateSection("", "")
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In edit mode m_Crew refers to the caller's object, so the combo handlers write Job and
    ''' Department straight onto it. ParsedName must be pipe-delimited with three parts, as
    ''' CrewMember produces it.
    ''' </summary>
    Public Sub Populate(CrewMember As clsCrew, JobFunction As clsCrewJob)
        Try
            m_Crew = CrewMember
            Dim parts() As String = CrewMember.ParsedName.Split("|"c)
            txtFirstName.Text = parts(0)
            txtMiddleName.Text = parts(1)
            txtLastName.Text = parts(2)
            With CrewMember
                txtBirthYear.Text = .BirthYear.ToString
                txtCreditedAs.Text = .CreditedAs
                ' The flag is copied so CrewMember returns it unchanged unless PopulateRole falls
                ' back to "Other".
                isSelectable = .IsSelectable
            End With
            PopulateSection(JobFunction.Department, JobFunction.Job)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the role list for the section and selects pRole if it is listed. Otherwise it
    ''' selects "Other" and sets isSelectable.
    ''' </summary>
    Private Sub PopulateRole(pSection As String, pRole As String)
        Try
            cboRole.Items.Clear()
            For Each role As String In clsCommon.CrewRoleList(pSection)
                cboRole.Items.Add(role)
                If role = pRole Then
                    cboRole.SelectedItem = role
                End If
            Next
            If cboRole.SelectedIndex = -1 Then
                cboRole.SelectedItem = "Other"
                isSelectable = True
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub PopulateSection(pSection As String, pRole As String)
        Try
            cboSection.Items.Clear()
            For Each section As String In clsCommon.CrewSectionList
                cboSection.Items.Add(section)
                If section = pSection Then
                    ' Selecting an item raises cboSection_SelectionChanged, which reads m_Crew, so
                    ' m_Crew must be assigned before this method runs.
                    cboSection.SelectedItem = section
                End If
            Next
            ' An empty or unknown pSection leaves no section selected, and the role list is not
            ' rebuilt.
            If cboSection.SelectedIndex > -1 Then
                PopulateRole(pSection, pRole)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winCrewEdit_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        txbEpisode.Text = m_EpisodeName
    End Sub

End Class
