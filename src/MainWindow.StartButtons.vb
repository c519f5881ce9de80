' Lets the user delete one selected e-mail from the start list, and rebuilds the server connection
' from the start tab. On a confirmed delete, the raw mail text is written as a "Raw - ….txt" file
' under the "Verwijderd" folder of CurrentPath_ZorgMail. The message then moves from
' CurrentBerichten_Start to CurrentBerichten_Delete, and both grids are rebound.
' CurrentPath_ZorgMail, the two Bericht collections, their grids, the sort settings and helpers
' such as SendToDatabaseDirectory, DeleteAtServer and FilteredFileName are members of MainWindow
' shared with the other partial class files.
Imports System.IO
Imports System.Net.Mail
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports SyteNo.Request

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Any exception raised anywhere in the handler lands in the outer Catch, which shows the
    ''' message and marks the status bar as failed. Rows already handled before the exception stay
    ''' moved.
    ''' </summary>
    Private Sub BtnStart_Delete_Click(sender As Object, e As RoutedEventArgs) '=============================
        Try
            Dim iMax As Integer = datagridBerichten_Start.SelectedItems.Count
            Dim sMessage As String = String.Empty
            Dim iCounter As Integer = 0

            ' Only a single selection takes the confirm-and-delete path, so the loop below runs
            ' over exactly one row.
            If (iMax = 1) Then
                sMessage = "De geselecteerde e-mail met ID "
                ' The inner Try keeps a missing or unreadable selected row from aborting the
                ' dialog. The text then shows "(niet bepaald)" in place of the ID, subject and
                ' sender.
                Try
                    Dim eMailSelectedRow As Bericht = CType(datagridBerichten_Start.SelectedItem, Bericht)
                    sMessage &= eMailSelectedRow.BerichtNummer & System.Environment.NewLine & System.Environment.NewLine
                    sMessage &= eMailSelectedRow.Onderwerp & System.Environment.NewLine & System.Environment.NewLine
                    sMessage &= eMailSelectedRow.Van & System.Environment.NewLine & System.Environment.NewLine
                Catch ex As Exception
                    sMessage &= "(niet bepaald)" & System.Environment.NewLine & System.Environment.NewLine
                End Try

                sMessage &= "verwijderden?" & System.Environment.NewLine & System.Environment.NewLine
                sMessage &= "Een verwijderde e-mail wordt van de ZorgMail server verwijderd, maar in MeldaVik altijd eerst in de 'Verwijderd' directory geplaatst." & System.Environment.NewLine & System.Environment.NewLine
                sMessage &= "Daarin kan de e-mail alsnog worden teruggevonden, en ook definitief worden verwijderd."

                ' The default button is No, so pressing Enter does not delete anything.
                Dim iResult As MessageBoxResult = MessageBox.Show(sMessage, ApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                If iResult = MessageBoxResult.Yes Then ' = vbYes
                    ' CreateDirectory does nothing if the folder already exists, so this is safe
                    ' to repeat before every delete.
                    System.IO.Directory.CreateDirectory(CurrentPath_ZorgMail & "Verwijderd")

                    ' The loop walks a ToList snapshot because CurrentBerichten_Start.Remove
                    ' further down changes the bound source while the loop is still running.
                    For Each eMailSelectedRow As Bericht In datagridBerichten_Start.SelectedItems.Cast(Of Bericht)().ToList()
                        Dim MailRawText As String = eMailSelectedRow.Mail_Raw
                        Dim FileName As String = String.Empty
                        Dim Full_EMail_FileName As String = String.Empty

                        ' The file name is date, recipient, sender, " ID = ", message number, "|"
                        ' and message ID. Angle brackets become "-", and the rest goes through
                        ' FilteredFileName.
                        FileName &= Format(eMailSelectedRow.EMailDate, "dd/MM/yyyy ")
                        FileName &= eMailSelectedRow.Aan
                        FileName &= eMailSelectedRow.Van
                        FileName &= " ID = "
                        FileName &= eMailSelectedRow.BerichtNummer.ToString
                        FileName &= "|"
                        FileName &= eMailSelectedRow.BerichtID
                        FileName = Replace(FileName, "<", "-")
                        FileName = Replace(FileName, ">", "-")
                        FileName = FilteredFileName(FileName, False)

                        Full_EMail_FileName = CurrentPath_ZorgMail & "Verwijderd\" & "Raw" & " - " & FileName & ".txt"
                        ' 244 (250 - 6) is the soft limit for the full path. The name is shortened
                        ' in up to three stages: first the sender, then the recipient, then by
                        ' cutting leading characters.
                        If Full_EMail_FileName.Length > 250 - 6 Then
                            FileName = Format(eMailSelectedRow.EMailDate, "dd/MM/yyyy ")
                            FileName &= eMailSelectedRow.Aan

                            Dim Van As String = eMailSelectedRow.Van
                            ' Overflow here is the current path length minus 244. For example, a
                            ' 270-character path gives an overflow of 26. A 50-character sender
                            ' then loses its first 36 characters and becomes "-TeLang-" plus its
                            ' last 14. That shortens it by 28, the overflow plus 2, measured
                            ' before filtering. A sender not longer than overflow + 10 is left
                            ' whole.
                            If Van.Length > Full_EMail_FileName.Length - (250 - 6) + 10 Then
                                Van = "-TeLang-" & Van.Substring(Full_EMail_FileName.Length - (250 - 6) + 10)
                            End If
                            FileName &= Van
                            FileName &= " ID = "
                            FileName &= eMailSelectedRow.BerichtNummer.ToString
                            FileName &= "|"
                            FileName &= eMailSelectedRow.BerichtID
                            FileName = Replace(FileName, "<", "-")
                            FileName = Replace(FileName, ">", "-")
                            FileName = FilteredFileName(FileName, False)
                            Full_EMail_FileName = CurrentPath_ZorgMail & "Verwijderd\" & "Raw" & " - " & FileName & ".txt"

                            ' The second stage trims the recipient by the same rule. The overflow
                            ' is measured on the path already built with the trimmed sender, and
                            ' that trimmed Van is reused.
                            If Full_EMail_FileName.Length > 250 - 6 Then
                                FileName = Format(eMailSelectedRow.EMailDate, "dd/MM/yyyy ")

                                Dim Aan As String = eMailSelectedRow.Aan
                                If Aan.Length > Full_EMail_FileName.Length - (250 - 6) + 10 Then
                                    Aan = "-TeLang-" & Aan.Substring(Full_EMail_FileName.Length - (250 - 6) + 10)
                                End If
                                FileName &= Aan
                                FileName &= Van
                                FileName &= " ID = "
                                FileName &= eMailSelectedRow.BerichtNummer.ToString
                                FileName &= "|"
                                FileName &= eMailSelectedRow.BerichtID
                                FileName = Replace(FileName, "<", "-")
                                FileName = Replace(FileName, ">", "-")
                                FileName = FilteredFileName(FileName, False)
                                Full_EMail_FileName = CurrentPath_ZorgMail & "Verwijderd\" & "Raw" & " - " & FileName & ".txt"
                            End If

                            ' The last resort drops characters from the front of the name. The
                            ' date goes first, while the ID part at the end is kept as long as
                            ' possible.
                            If Full_EMail_FileName.Length > 250 - 6 Then
                                Dim sTemp As String = FileName
                                ' Characters are removed until the directory prefix plus name is
                                ' at most 246, so ".txt" brings the total to 250 at most. For
                                ' example, a 200-character prefix with a 60-character name loses
                                ' 14 characters. The loop gives up once fewer than 3 characters
                                ' remain.
                                While (CurrentPath_ZorgMail & "Verwijderd\" & "Raw" & " - " & sTemp).Length >= 250 - 6 + 3
                                    sTemp = sTemp.Substring(1, sTemp.Length - 1)
                                    If sTemp.Length < 3 Then Exit While
                                End While
                                FileName = sTemp
                                Full_EMail_FileName = CurrentPath_ZorgMail & "Verwijderd\" & "Raw" & " - " & FileName & ".txt"
                            End If
                        End If

                        ' This only happens when the directory prefix itself is so long that the
                        ' front-trimming loop hit its 3-character floor. The row then stays in the
                        ' start list untouched.
                        If (Full_EMail_FileName.Length > 250) Then
                            MessageBox.Show("Het bestand '" & FileName & "' is te lang om automatisch te verplaatsen naar " & CurrentPath_ZorgMail & "Verwijderd", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                        Else
                            ' If writing the raw text fails, the row is left where it is and
                            ' nothing is asked of the server.
                            If Not SendToDatabaseDirectory(Full_EMail_FileName, MailRawText) Then
                                MessageBox.Show("Het bestand '" & FileName & "' is niet automatisch verplaatst naar " & CurrentPath_ZorgMail & "Verwijderd", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                            Else
                                ' The duplicate check compares full file paths, so a message
                                ' already listed under the same path is not added twice.
                                Dim bItemInList As Boolean = False
                                For Each Bericht As Bericht In CurrentBerichten_Delete
                                    If Bericht.Bestandsnaam = Full_EMail_FileName Then
                                        bItemInList = True
                                    End If
                                Next
                                If Not bItemInList Then CurrentBerichten_Delete.Add(eMailSelectedRow)

                                ' DeleteAtServer receives the start grid, not the single row. A
                                ' False result only informs the user; the local move still goes
                                ' ahead.
                                If Not DeleteAtServer(datagridBerichten_Start) Then
                                    MessageBox.Show("MeldaVik verwijdert automatisch een verwijderde e-mail van de server van ZorgMail, en plaatst deze in de database directory onder 'Verwijderd'." & System.Environment.NewLine & System.Environment.NewLine &
                                                "Het bestand '" & FileName & "' is nu (nog) NIET automatisch verwijderd van de server van ZorgMail en kan weer worden getoond bij opnieuw opvragen.", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                End If

                                ' Removal from the start collection happens only after the file
                                ' was written, so a failed write never loses the message from the
                                ' list.
                                CurrentBerichten_Start.Remove(eMailSelectedRow)

                                ' Bestandsnaam is set after the duplicate check and the Add. It is
                                ' the same object now held in CurrentBerichten_Delete, so that
                                ' entry carries the new path too.
                                eMailSelectedRow.Bestandsnaam = Full_EMail_FileName

                                With datagridBerichten_Delete
                                    ' Clearing ItemsSource before reassigning it forces the grid
                                    ' to re-read the collection, which may be a plain list without
                                    ' change notification.
                                    .ItemsSource = Nothing
                                    .ItemsSource = CurrentBerichten_Delete
                                    ' A non-empty list is re-sorted with the saved delete-tab
                                    ' sort, shown and scrolled to its first row. An empty one
                                    ' hides the grid and shows the "no messages" text instead.
                                    If (CurrentBerichten_Delete.Count > 0) Then
                                        SetSortingDatagrid(datagridBerichten_Delete, Sort_Direction_Delete.Trim, Sort_PropertyName_Delete.Trim)
                                        datagridBerichten_Delete.Items.Refresh()

                                        .Visibility = Windows.Visibility.Visible
                                        .BringIntoView()
                                        .UpdateLayout()

                                        Dim first As Bericht = CType(datagridBerichten_Delete.Items(0), Bericht)
                                        .ScrollIntoView(first)

                                        .GridLinesVisibility = DataGridGridLinesVisibility.All

                                        txtBerichten_Delete.Text = String.Empty
                                        txtBerichten_Delete.Visibility = Windows.Visibility.Hidden
                                    Else
                                        .Visibility = Windows.Visibility.Hidden
                                        txtBerichten_Delete.Text = "Er zijn geen berichten gevonden."
                                        txtBerichten_Delete.Visibility = Windows.Visibility.Visible
                                    End If
                                End With
                                iCounter += 1
                            End If
                        End If
                    Next
                End If

                ' The start grid is rebound only if at least one row actually moved, using the
                ' same pattern and the start-tab sort settings.
                If iCounter > 0 Then
                    With datagridBerichten_Start
                        .ItemsSource = Nothing
                        .ItemsSource = CurrentBerichten_Start
                        If (CurrentBerichten_Start.Count > 0) Then
                            SetSortingDatagrid(datagridBerichten_Start, Sort_Direction_Start.Trim, Sort_PropertyName_Start.Trim)
                            datagridBerichten_Start.Items.Refresh()

                            .Visibility = Windows.Visibility.Visible
                            .BringIntoView()
                            .UpdateLayout()

                            Dim first As Bericht = CType(datagridBerichten_Start.Items(0), Bericht)
                            .ScrollIntoView(first)

                            .GridLinesVisibility = DataGridGridLinesVisibility.All

                            txtBerichten_Start.Text = String.Empty
                            txtBerichten_Start.Visibility = Windows.Visibility.Hidden
                        Else
                            .Visibility = Windows.Visibility.Hidden
                            txtBerichten_Start.Text = "Er zijn geen berichten gevonden."
                            txtBerichten_Start.Visibility = Windows.Visibility.Visible
                        End If
                    End With
                End If
            Else
                sMessage = "De geselecteerde " & iMax.ToString & " e-mails verwijderen uit het archief?"
            End If
        Catch ex As Exception
            ' The caption is fixed to "MeldaVik" here, unlike the other dialogs, which use
            ' ApplicationTitle.
            MsgBox(ex.Message, MsgBoxStyle.Information, "MeldaVik")
            lblStatusbar_CurrentStatus.Content = "E-mail verwijderen niet gelukt"
        End Try
    End Sub

    Private Sub BtnStart_VerbindingMaken_Click(sender As Object, e As RoutedEventArgs)
        InlezenMail_Provider()
    End Sub

    ''' <summary>
    ''' Drops the current connection, clears and hides the start grid, then reconnects if the
    ''' connect button ends up enabled.
    ''' </summary>
    Private Sub BtnStart_VerbindingOpnieuwMaken_Click(sender As Object, e As RoutedEventArgs)
        SetMailItem_InVisible_Start()
        datagridBerichten_Start.DataContext = Nothing
        ' The connect button's state follows the Boolean returned by VerbindingVerbreken, and the
        ' reconnect button always gets the opposite.
        btnStart_VerbindingMaken.IsEnabled = VerbindingVerbreken()
        btnStart_VerbindingOpnieuwMaken.IsEnabled = Not btnStart_VerbindingMaken.IsEnabled
        datagridBerichten_Start.DataContext = Nothing

        datagridBerichten_Start.Visibility = Windows.Visibility.Hidden
        txtBerichten_Start.Visibility = Windows.Visibility.Visible

        ' SetVerbindingMakenEnabled runs before the check below, so its setting of the connect
        ' button decides whether InlezenMail_Provider is called.
        SetVerbindingMakenEnabled()
        If btnStart_VerbindingMaken.IsEnabled Then
            InlezenMail_Provider()
        End If
    End Sub

End Class
