' A WPF user control that shows the shared crew list in clsCommon.CrewList, where each episode
' divider row is followed by that episode's members. It lets the user check, uncheck, invert, add,
' edit and delete rows, and exports the checked rows as XML to the clipboard. Every change is made
' on clsCommon.CrewList and then ResetItemssource rebinds lstCrew to it. That keeps lstCrew
' indices equal to CrewList indices, which the handlers mix freely. Episode-wide operations scan
' forward from a divider and stop at the next divider, touching only rows whose IsSelectable is
' true.
Imports System.Text
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class ucCrew
    Private m_CrewList As List(Of clsCrew)
    Private m_Department As New SortedList(Of String, String)
    Private m_JobList As New SortedList(Of String, clsCrewJob)
    Private m_LimitExceeded As Boolean
    Private m_ShowId As Integer

    ''' <summary>
    ''' Opens the edit dialog with the episode caption from GetEpisodeName and inserts the new
    ''' member just below the selected row, so it joins that row's episode. If a divider is
    ''' selected, the member becomes the first of that episode.
    ''' </summary>
    Private Sub AddMember()
        Try
            If lstCrew.SelectedIndex > -1 Then
                Dim edit As New winCrewEdit(GetEpisodeName)
                edit.Populate()
                If edit.ShowDialog Then
                    ' When the last row is selected, SelectedIndex + 1 equals Count, and
                    ' List.Insert then appends at the end.
                    clsCommon.CrewList.Insert(lstCrew.SelectedIndex + 1, edit.CrewMember)
                    ResetItemssource()
                End If
            Else
                ' Without a selection there is no anchor row, so the episode for the new member
                ' cannot be chosen.
                MessageBox.Show("You must select something in the crew list" & vbCrLf &
                                "so I know into which episode to insert the member", "TmdbTvShowCheck")
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks every selectable row and then puts the resulting XML on the clipboard in one step.
    ''' </summary>
    Public Sub AutoCheck()
        CheckUncheck(True)
        CopyToClipboard()
    End Sub

    Private Sub Checkbox_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The row behind the clicked box. A member's box finds no divider and only causes a
            ' refresh.
            Dim clicked As Object = DirectCast(sender, CheckBox).DataContext

            ' Find the episode the changed checkbox is in
            Dim EpisodeDivider As clsCrew = Nothing
            Dim index As Integer = -1
            For i = 0 To clsCommon.CrewList.Count - 1
                Dim crew = clsCommon.CrewList(i)
                ' The clicked divider itself is found, so two episodes sharing a name stay apart.
                If crew Is clicked AndAlso crew.IsEpisodeDivider Then
                    EpisodeDivider = crew
                    index = i
                    Exit For
                End If
            Next

            If EpisodeDivider IsNot Nothing Then
                ' Check or uncheck all people in the same episode
                For i = index + 1 To clsCommon.CrewList.Count - 1
                    Dim crew = clsCommon.CrewList(i)
                    ' Stop in next episode
                    If crew.IsEpisodeDivider Then Exit For
                    ' This relies on the two-way binding having already written the clicked box's
                    ' new state to the divider. Selectable members copy that state rather than
                    ' being toggled one by one; the others keep theirs, as in CheckUncheckEpisode.
                    If crew.IsSelectable Then crew.IsChecked = EpisodeDivider.IsChecked
                Next
            End If

            ' Rebinding makes the member checkboxes show the states copied from the divider.
            ResetItemssource()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets every selectable row in the whole list to the same state. Rows with IsSelectable false
    ''' keep their current check state.
    ''' </summary>
    Private Sub CheckUncheck(Check As Boolean)
        Try
            ' Changed to use CrewList instead of lstCrew
            ' Reason: Changes to Episode members should not affect cast members
            For Each crew In clsCommon.CrewList
                If crew.IsSelectable Then
                    crew.IsChecked = Check
                End If
            Next
            ResetItemssource()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the divider at pos, then copies its new state down to the selectable members until
    ''' the next divider. For example, with rows [D1 unchecked, m1, m2, D2], pos 0 checks D1, m1 and
    ''' m2 and stops at D2. It does not rebind the list, so callers must call ResetItemssource
    ''' afterwards.
    ''' </summary>
    Private Sub CheckUncheckEpisode(pos As Integer)
        Try
            Dim EpisodeDivider = DirectCast(lstCrew.Items(pos), clsCrew)
            EpisodeDivider.IsChecked = Not EpisodeDivider.IsChecked
            For i = pos + 1 To lstCrew.Items.Count - 1
                Dim crew As clsCrew = DirectCast(lstCrew.Items(i), clsCrew)
                If crew.IsEpisodeDivider Then Exit For
                If crew.IsSelectable Then crew.IsChecked = EpisodeDivider.IsChecked
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmnuAdd.Click
        AddMember()
    End Sub

    Private Sub cmnuCheck_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCheck.Click
        CheckUncheck(True)
    End Sub

    Private Sub cmnuCopy_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCopy.Click
        CopyToClipboard()
    End Sub

    Private Sub cmnuDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmnuDelete.Click
        DeleteMember()
    End Sub

    ''' <summary>
    ''' Walks upward from the row above the selection and inverts every episode whose divider lies
    ''' above it. For example, with the selection at 5 and dividers at 0 and 3, both episodes flip.
    ''' An index of 0 has nothing above it, hence the &gt; 0 test.
    ''' </summary>
    Private Sub cmnuInvertAbove_Click(sender As Object, e As RoutedEventArgs) Handles cmnuInvertAbove.Click
        Try
            ' Changed to use CrewList instead of lstCrew
            ' Reason: Changes to Episode members should not affect cast members
            If lstCrew.SelectedIndex > 0 Then
                For i = lstCrew.SelectedIndex - 1 To 0 Step -1
                    If clsCommon.CrewList(i).IsEpisodeDivider Then CheckUncheckEpisode(i)
                Next
                ResetItemssource()
                CopyToClipboard()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inverts every episode by toggling each divider row. The Count &gt; 0 guard skips the rebind
    ''' and clipboard export when the list is empty.
    ''' </summary>
    Private Sub cmnuInvertAll_Click(sender As Object, e As RoutedEventArgs) Handles cmnuInvertAll.Click
        Try
            ' Changed to use CrewList instead of lstCrew
            ' Reason: Changes to Episode members should not affect cast members
            If lstCrew.Items.Count > 0 Then
                For i = 0 To lstCrew.Items.Count - 1
                    If clsCommon.CrewList(i).IsEpisodeDivider Then CheckUncheckEpisode(i)
                Next
                ResetItemssource()
                CopyToClipboard()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts at the selected row itself, so a selected divider's own episode is inverted too.
    ''' </summary>
    Private Sub cmnuInvertBelow_Click(sender As Object, e As RoutedEventArgs) Handles cmnuInvertBelow.Click
        Try
            ' Changed to use CrewList instead of lstCrew
            ' Reason: Changes to Episode members should not affect cast members
            If lstCrew.SelectedIndex > -1 Then
                For i = lstCrew.SelectedIndex To lstCrew.Items.Count - 1
                    If clsCommon.CrewList(i).IsEpisodeDivider Then CheckUncheckEpisode(i)
                Next
                ResetItemssource()
                CopyToClipboard()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuUncheck_Click(sender As Object, e As RoutedEventArgs) Handles cmnuUncheck.Click
        CheckUncheck(False)
    End Sub

    ''' <summary>
    ''' Builds the export XML by hand, with string formatting and no XML writer. A checked divider
    ''' becomes a Divider element and a checked non-divider row becomes a Credit element, in list
    ''' order. A checked member under an unchecked divider is still written, just without its
    ''' Divider.
    ''' </summary>
    Private Sub CopyToClipboard()
        Try
            Dim sbOutput As New StringBuilder
            sbOutput.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
            sbOutput.AppendLine("<CrewInformation>")
            sbOutput.AppendLine(String.Format("<Title>{0}</Title>", Escape(clsCommon.SeasonTitle)))
            sbOutput.AppendLine("<Credits>")
            For Each crew In clsCommon.CrewList
                If crew.IsEpisodeDivider AndAlso crew.IsChecked Then
                    Dim line = String.Format("<Divider Caption=""{0}"" Type=""Episode""/>", Escape(crew.Name))
                    sbOutput.AppendLine(line)
                ElseIf crew.IsChecked Then
                    ' clsParsedName supplies the first, middle and last name parts for the Credit
                    ' attributes.
                    Dim person = New clsParsedName(crew.ParsedName)
                    Dim line = String.Format("<Credit FirstName=""{0}"" ", Escape(person.FirstName)) &
                            String.Format("MiddleName=""{0}"" ", Escape(person.MiddleName)) &
                            String.Format("LastName=""{0}"" ", Escape(person.LastName)) &
                            String.Format("BirthYear=""{0}"" ", crew.BirthYear) &
                            String.Format("CreditType=""{0}"" ", Escape(crew.Department)) &
                            String.Format("CreditSubtype=""{0}"" ", Escape(crew.Job)) &
                            String.Format("CreditedAs=""{0}"" />", Escape(crew.CreditedAs))
                    sbOutput.AppendLine(line)
                End If
            Next
            sbOutput.AppendLine("</Credits>")
            sbOutput.AppendLine("</CrewInformation>")

            ' Replaces whatever the clipboard held with the XML text. Any exception, for example a
            ' clipboard held by another process, is reported through clsError.
            Clipboard.SetDataObject(sbOutput.ToString)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub DeleteMember()
        Try
            ' Divider rows cannot be deleted, so each remaining member stays under an episode
            ' header.
            If lstCrew.SelectedIndex > -1 AndAlso Not clsCommon.CrewList(lstCrew.SelectedIndex).IsEpisodeDivider Then
                clsCommon.CrewList.RemoveAt(lstCrew.SelectedIndex)
                ResetItemssource()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Escapes markup characters so values cannot break the attribute quoting. For example, "Tom
    ''' &amp; Jerry" becomes "Tom &amp;amp; Jerry".
    ''' </summary>
    Private Function Escape(Text As String) As String
        Return HttpUtility.HtmlEncode(Text)
    End Function

    ''' <summary>
    ''' Walks upward from the selection to the nearest divider and returns "Episode: " plus its
    ''' name. It returns an empty string when nothing is selected or when no divider lies at or
    ''' above the selection.
    ''' </summary>
    Private Function GetEpisodeName() As String
        Dim EpisodeName = String.Empty
        Try
            If lstCrew.SelectedIndex <> -1 Then
                For i = lstCrew.SelectedIndex To 0 Step -1
                    Dim crew As clsCrew = DirectCast(lstCrew.Items(i), clsCrew)
                    If crew.IsEpisodeDivider Then
                        EpisodeName = $"Episode: {crew.Name}"
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return EpisodeName
    End Function

    ''' <summary>
    ''' Edits the selected row in the dialog, pre-filled with the row and its department and job. On
    ''' OK the new value may be applied to every row with the same name, department and job.
    ''' </summary>
    Private Sub lstCrew_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstCrew.MouseDoubleClick
        Try
            If lstCrew.SelectedIndex > -1 Then
                Dim SelectedItem = clsCommon.CrewList(lstCrew.SelectedIndex)
                Dim edit As New winCrewEdit(GetEpisodeName)
                edit.Populate(SelectedItem, New clsCrewJob(SelectedItem.Department, SelectedItem.Job))
                If edit.ShowDialog Then
                    ' Find all members with the SAME name
                    Dim Matches = 0
                    For Each member In clsCommon.CrewList
                        If SelectedItem.Name = member.Name AndAlso
                                SelectedItem.Department = member.Department AndAlso
                                SelectedItem.Job = member.Job Then
                            Matches += 1
                        End If
                    Next

                    ' Deal with multiple matches
                    Dim MultipleResult = MessageBoxResult.No
                    ' With a single match no question is asked, and the default No replaces only
                    ' the selected row.
                    If Matches > 1 Then
                        MultipleResult = MessageBox.Show(String.Format("Apply to all {0} occurences of {1} as {2}/{3}?",
                                                                       Matches, SelectedItem.Name, SelectedItem.Department, SelectedItem.Job),
                                                         "TmdbTvShowCheck", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                    End If

                    ' Cancel drops the edit completely. The list is not changed and is not
                    ' rebound.
                    If MultipleResult <> MessageBoxResult.Cancel Then
                        If MultipleResult = MessageBoxResult.Yes Then
                            ' Set all event members to new value
                            For i = 0 To clsCommon.CrewList.Count - 1
                                Dim member = clsCommon.CrewList(i)
                                If SelectedItem.Name = member.Name AndAlso
                                        SelectedItem.Department = member.Department AndAlso
                                        SelectedItem.Job = member.Job Then
                                    ' Each matched slot is given the same edit.CrewMember object
                                    ' reference.
                                    clsCommon.CrewList(i) = edit.CrewMember
                                End If
                            Next
                        Else
                            clsCommon.CrewList(lstCrew.SelectedIndex) = edit.CrewMember
                        End If

                        ResetItemssource()
                        ' Edited values can be wider or narrower than before, so the columns are
                        ' re-measured.
                        ResetColumnWidths(grvCrew)
                    End If
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forces the GridView columns to re-fit their contents. An auto-sized column is first pinned
    ''' to its current ActualWidth so that the following switch back to NaN (auto) registers as a
    ''' change and triggers a new measure.
    ''' </summary>
    Private Sub ResetColumnWidths(ByVal gridView As GridView)
        Try
            If gridView IsNot Nothing Then
                For Each column In gridView.Columns
                    If Double.IsNaN(column.Width) Then
                        column.Width = column.ActualWidth
                    End If
                    column.Width = Double.NaN
                Next
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Setting ItemsSource to Nothing first matters because assigning the same List instance again
    ''' would not refresh the view. List(Of T) raises no change notifications, so edits only show
    ''' after this full rebind.
    ''' </summary>
    Private Sub ResetItemssource()
        Try
            lstCrew.ItemsSource = Nothing
            lstCrew.ItemsSource = clsCommon.CrewList
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ucCrew_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Try
            ' Reloads the title and rows from the shared state each time the control becomes
            ' visible, because other parts of the program may have changed clsCommon.
            If CBool(e.NewValue) Then
                txbTitle.Text = clsCommon.SeasonTitle
                ResetItemssource()
                ResetColumnWidths(grvCrew)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ucCrew_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' The Ctrl state is read when A is released, so Ctrl+A adds a member. Delete acts only
        ' when no Ctrl key is held.
        If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
            If e.Key = Key.A Then
                AddMember()
            End If
        ElseIf e.Key = Key.Delete Then
            DeleteMember()
        End If
    End Sub
End Class
