' A WPF user control that shows a flat cast list, where episode divider rows mark the start of
' each episode's members. The user can tick rows, add, edit and delete members, and copy the
' ticked rows to the clipboard as XML. CastList is the shared state: it is bound to lstCast, so
' lstCast.SelectedIndex is used directly as an index into CastList. Each method that changes the
' list or the ticks ends by calling ResetItemsSource, so the rows are rebuilt from CastList.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ucCast

  ''' <summary>
  ''' Puts the new member just after the selected row, so it joins the episode whose divider sits
  ''' above the selection. For example, selecting index 3 inserts at 4. The dialog is given the
  ''' heading from GetEpisodeName.
  ''' </summary>
  Private Sub AddMember()

    Try

      If lstCast.SelectedIndex > -1 Then

        Dim win As New winCastEdit(GetEpisodeName)
        ' ShowDialog returns a nullable Boolean, and only True inserts; cancelling or closing the
        ' dialog leaves CastList unchanged.
        If win.ShowDialog() Then
          CastList.Insert(lstCast.SelectedIndex + 1, win.CastMember)
          ResetItemsSource()
        End If

      Else
        MessageBox.Show("You must select something in the cast list" & vbCrLf & _
                        "so I know into which episode to insert the member", _
                        "TmdbTvShowCheck")
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Ticking comes first so the clipboard export that follows includes every row.
  ''' </summary>
  Public Sub AutoCheck()
    CheckUncheck(True)
    CopyToClipboard()
  End Sub

  '***********************************************************************************
  '* By hitting the checkbox it toggles faster than the binding gets updated here.   *
  '* Use this event to ensure that the properties being modified are the ones after  *
  '* the initial click.  So that means the CheckUncheckEpisode is not valid as that *
  '* gets called after with the opposite value to this click handler                 *
  '***********************************************************************************
  Private Sub Checkbox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    Try
      ' Only the clicked row, when it is an episode divider, is acted on, so ticking a single cast
      ' member changes just that row through its binding.
      Dim Clicked As Object = CType(sender, CheckBox).DataContext

      ' Stays Nothing, so nothing spreads, when the clicked row is an ordinary member.
      Dim EpisodeCast As clsCast = Nothing
      Dim EpisodeCastPos As Integer = -1

      ' Finds the clicked divider's position by reference (Is), because the handler only gets the
      ' row object and not its index.
      For CastPos = 0 To CastList.Count - 1
        Dim Cast As clsCast = CastList(CastPos)
        If Cast Is Clicked AndAlso Cast.IsEpisodeDivider Then
          EpisodeCast = Cast
          EpisodeCastPos = CastPos
          Exit For
        End If
      Next

      If EpisodeCast IsNot Nothing Then
        ' Copies the divider's new state to the rows after it and stops at the next divider. For
        ' example, with dividers at 0 and 4, clicking row 0 sets rows 1 to 3.
        For CastPos = EpisodeCastPos + 1 To CastList.Count - 1
          Dim Cast As clsCast = CastList(CastPos)
          If Cast.IsEpisodeDivider Then Exit For
          Cast.IsChecked = EpisodeCast.IsChecked
        Next
      End If

      ' Without the following line, the checkboxes get a bit confused
      ' It seems that just through the datacontext changing the ischecked property of the episode
      ' leaves the checkbox on the episode in an odd state - this ref reloads the listviewitems again
      ResetItemsSource()

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub CheckUncheck(ByVal Check As Boolean)

    Try

      For Each Cast As clsCast In CastList
        Cast.IsChecked = Check
      Next

      ' Without the following line, the checkboxes get a bit confused
      ' It seems that just through the datacontext changing the ischecked property of the episode
      ' leaves the checkbox on the episode in an odd state - this ref reloads the listviewitems again
      ResetItemsSource()

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Changes no binding itself, so callers loop over the dividers first and then call
  ''' ResetItemsSource once. It reads lstCast.Items, which holds the same objects as CastList
  ''' because the list is bound.
  ''' </summary>
  Private Sub CheckUncheckEpisode(ByVal pos As Integer)

    Try
      ' Just the episode line - pos should be that
      Dim EpisodeCast As clsCast = lstCast.Items(pos)

      ' toggle as invert
      EpisodeCast.IsChecked = Not EpisodeCast.IsChecked

      ' Now loop the appearers
      For CastPos = pos + 1 To lstCast.Items.Count - 1
        Dim Cast As clsCast = lstCast.Items(CastPos)
        If Cast.IsEpisodeDivider Then Exit For
        ' Need to set it here
        Cast.IsChecked = EpisodeCast.IsChecked
      Next

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub cmnuAdd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmnuAdd.Click
    AddMember()
  End Sub

  Private Sub cmnuCheck_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmnuCheck.Click
    CheckUncheck(True)
  End Sub

  Private Sub cmnuCopy_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmnuCopy.Click
    CopyToClipboard()
  End Sub

  Private Sub cmnuDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmnuDelete.Click
    DeleteMember()
  End Sub

  ''' <summary>
  ''' Walks from the row above the selection up to the top and inverts every divider it meets along
  ''' with its members. If the selected row is a member, its own divider lies above it, so its whole
  ''' episode flips, including rows below the selection. A selected divider is not flipped. Row 0
  ''' has nothing above it, hence the check for greater than 0.
  ''' </summary>
  Private Sub cmnuInvertAbove_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmnuInvertAbove.Click

    Try

      If lstCast.SelectedIndex > 0 Then

        For EpisodePos = lstCast.SelectedIndex - 1 To 0 Step -1
          Dim EpisodeCast As clsCast = CastList(EpisodePos)
          If EpisodeCast.IsEpisodeDivider Then
            CheckUncheckEpisode(EpisodePos)
          End If
        Next

        ResetItemsSource()
        CopyToClipboard()

      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Only dividers and the rows under them change, so any members before the first divider keep
  ''' their state.
  ''' </summary>
  Private Sub cmnuInvertAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmnuInvertAll.Click

    Try

      If lstCast.Items.Count > 0 Then

        For EpisodePos = 0 To lstCast.Items.Count - 1
          Dim EpisodeCast As clsCast = CastList(EpisodePos)
          If EpisodeCast.IsEpisodeDivider Then
            CheckUncheckEpisode(EpisodePos)
          End If
        Next

        ResetItemsSource()
        CopyToClipboard()

      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Starts at the selected row itself, so a selected divider is inverted. When a member is
  ''' selected, its own episode is not, because that divider lies above the start.
  ''' </summary>
  Private Sub cmnuInvertBelow_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmnuInvertBelow.Click

    Try

      If lstCast.SelectedIndex > -1 Then

        For EpisodePos = lstCast.SelectedIndex To lstCast.Items.Count - 1
          Dim EpisodeCast As clsCast = CastList(EpisodePos)
          If EpisodeCast.IsEpisodeDivider Then
            CheckUncheckEpisode(EpisodePos)
          End If
        Next

        ResetItemsSource()
        CopyToClipboard()

      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub cmnuUncheck_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmnuUncheck.Click
    CheckUncheck(False)
  End Sub

  ''' <summary>
  ''' Builds an XML document with a Title and an Actors element holding one element per ticked row,
  ''' then places it on the clipboard. Unticked rows are left out. A ticked member under an unticked
  ''' divider is still exported, just without its Divider element.
  ''' </summary>
  Private Sub CopyToClipboard()

    Try

      Dim sb As New StringBuilder
      sb.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
      sb.AppendLine("<CastInformation>")

      sb.AppendLine(String.Format("<Title>{0}</Title>", Escape(SeasonTitle)))

      sb.AppendLine("<Actors>")

      For Each Cast As clsCast In CastList
        ' An unticked divider also fails the ElseIf, so it produces no element at all.
        If Cast.IsEpisodeDivider And Cast.IsChecked Then
          Dim temp As String = String.Format("<Divider Caption=""{0}"" Type=""Episode""/>",
                                             Escape(Cast.Name))
          sb.AppendLine(temp)
        ElseIf Cast.IsChecked Then
          ' The three name parts come from a clsParsedName built from ParsedName, not from Name.
          Dim tempName As New clsParsedName(Cast.ParsedName)
          ' The Boolean flags are lowercased, giving "true" or "false". BirthYear is written
          ' as-is, without Escape.
          Dim temp As String = String.Format("<Actor FirstName=""{0}"" ", Escape(tempName.FirstName)) & _
                               String.Format("MiddleName=""{0}"" ", Escape(tempName.MiddleName)) & _
                               String.Format("LastName=""{0}"" ", Escape(tempName.LastName)) & _
                               String.Format("BirthYear=""{0}"" ", Cast.BirthYear) & _
                               String.Format("Role=""{0}"" ", Escape(Cast.Role)) & _
                               String.Format("CreditedAs=""{0}"" ", Escape(Cast.CreditedAs)) & _
                               String.Format("Voice=""{0}"" ", Cast.Voice.ToString.ToLower) & _
                               String.Format("Uncredited=""{0}"" ", Cast.Uncredited.ToString.ToLower) & _
                               String.Format("Puppeteer=""{0}""/>", Cast.Puppeteer.ToString.ToLower)
          sb.AppendLine(temp)
        End If
      Next

      sb.AppendLine("</Actors>")
      sb.AppendLine("</CastInformation>")
      Clipboard.SetDataObject(sb.ToString)

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Divider rows cannot be deleted, which keeps every episode boundary in place. Only the selected
  ''' member row is removed.
  ''' </summary>
  Private Sub DeleteMember()

    Try

      If lstCast.SelectedIndex > -1 AndAlso Not CastList(lstCast.SelectedIndex).IsEpisodeDivider Then
        CastList.RemoveAt(lstCast.SelectedIndex)
        ResetItemsSource()
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Scans upward from the selection, including the selected row, to the nearest divider. For
  ''' example, with the selection at 5 and a divider named X at 2, it returns "Episode: X". It
  ''' returns an empty string when nothing is selected or no divider is above.
  ''' </summary>
  Private Function GetEpisodeName() As String

    Dim EpisodeName As String = String.Empty

    Try

      If lstCast.SelectedIndex <> -1 Then
        For Pos = lstCast.SelectedIndex To 0 Step -1
          Dim EpisodeCast As clsCast = CType(lstCast.Items(Pos), clsCast)
          If EpisodeCast.IsEpisodeDivider Then
            EpisodeName = String.Format("Episode: {0}", EpisodeCast.Name)
            Exit For
          End If
        Next
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

    Return EpisodeName

  End Function

  ''' <summary>
  ''' Edits the selected row in the dialog. If the row's Name and Role pair appears elsewhere, it
  ''' offers to apply the edit to every match.
  ''' </summary>
  Private Sub lstCast_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles lstCast.MouseDoubleClick

    Try

      If lstCast.SelectedIndex > -1 Then
        Dim origCast As clsCast = CastList(lstCast.SelectedIndex)
        Dim win As New winCastEdit(GetEpisodeName)
        win.Populate(origCast)

        If win.ShowDialog() Then
          ' The count includes the edited row itself, so a value above 1 means there are
          ' duplicates. Matching uses origCast's values from before the edit.
          Dim repeats As Integer = 0
          For Each cast As clsCast In CastList
            If cast.Name = origCast.Name AndAlso cast.Role = origCast.Role Then
              repeats += 1
            End If
          Next
          ' Defaults to No, so a pair that appears only once is replaced without asking.
          Dim mresult As MessageBoxResult = MessageBoxResult.No
          If repeats > 1 Then
            Dim mtext As String
            If origCast.Role.Trim <> String.Empty Then
              mtext = String.Format("Apply to all {0} occurences of {1} as ""{2}""?", repeats, origCast.Name, origCast.Role)
            Else
              mtext = String.Format("Apply to all {0} occurences of {1} with no credited role?", repeats, origCast.Name)
            End If
            mresult = MessageBox.Show(mtext, "TmdbTvShowCheck", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
          End If

          ' Cancel throws the edit away. Yes replaces every matching row, and No replaces only the
          ' selected one.
          If mresult <> MessageBoxResult.Cancel Then
            If mresult = MessageBoxResult.Yes Then
              For i As Integer = 0 To CastList.Count - 1
                Dim cast As clsCast = CastList(i)
                If cast.Name = origCast.Name AndAlso cast.Role = origCast.Role Then
                  CastList(i) = win.CastMember
                End If
              Next
            Else
              CastList(lstCast.SelectedIndex) = win.CastMember
            End If
            ResetItemsSource()
            ' The edit may have changed text lengths, so the columns are resized to fit.
            ResetColumnWidths(grvCast)
          End If
        End If
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' A GridViewColumn with NaN (auto) width only sizes itself once. Setting a concrete width and
  ''' then setting NaN again makes WPF measure it to the current content. An auto column is first
  ''' pinned to its ActualWidth so that the following NaN counts as a change.
  ''' </summary>
  Private Sub ResetColumnWidths(ByVal gridView As GridView)

    Try

      If Not gridView Is Nothing Then
        For Each col As GridViewColumn In gridView.Columns
          If Double.IsNaN(col.Width) Then
            col.Width = col.ActualWidth
          End If
          col.Width = Double.NaN
        Next
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Clearing the source before assigning the same list again makes the ListView regenerate every
  ''' row. This refreshes rows whose properties changed without the list raising a notification.
  ''' </summary>
  Private Sub ResetItemsSource()

    lstCast.ItemsSource = Nothing
    lstCast.ItemsSource = CastList

  End Sub

  Private Sub ucCast_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged

    Try

      ' Runs only when the control becomes visible, so each time it is shown it displays the
      ' current SeasonTitle and CastList with fitted columns.
      If CBool(e.NewValue) = True Then
        txbTitle.Text = SeasonTitle
        ResetItemsSource()
        ResetColumnWidths(grvCast)
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

  Private Sub ucCast_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp

    Try

      ' The key event only reports A, so the state of either Ctrl key is read from Keyboard.
      ' Delete acts only when Ctrl is not held down.
      If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
        If e.Key = Key.A Then
          AddMember()
        End If
      ElseIf e.Key = Key.Delete Then
        DeleteMember()
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try

  End Sub

End Class
