' Loads the messages kept in the "Verwijderd" subfolder of the ZorgMail folder into the delete
' tab's grid. One method does the whole job. It picks a file pattern from the current operator and
' selects files with it. It can narrow them further by a send date taken from the file name. It
' parses each raw text file with SyteNo.Request.EmailMessage into a Bericht, which goes into the
' shared CurrentBerichten_Delete collection bound to datagridBerichten_Delete. It then applies the
' stored sort settings and reports progress and results through the progress bar, the status bar
' label and txtBerichten_Delete.
Imports System.IO
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports System.Data.OleDb
Imports System.Collections.ObjectModel
Imports System.Web

Imports System.Web.UI
Imports SyteNo.Request
Imports Microsoft.Web.WebView2

Partial Public Class MainWindow
    Inherits Window

    Private Sub InlezenMail_Delete()
        ' Counts only the files that pass the date filter, while Aantal_Berichten counts every
        ' file matched by the pattern; the final status messages compare the two.
        Dim iAantalBestanden As Long = 0

        Mouse.OverrideCursor = Cursors.Wait
        WaitingProgressBar.Visibility = Visibility.Visible
        WaitingProgressBar.Maximum = 100
        WaitingProgressBar.Minimum = 1
        WaitingProgressBar.Value = 1

        DoEvents()

        Try
            ' The collection is emptied first, so each call rebuilds the list from disk rather
            ' than appending to earlier results.
            CurrentBerichten_Delete.Clear()

            Dim updatePbDelegate = New UpdateProgressBarDelegate(AddressOf WaitingProgressBar.SetValue)

            datagridBerichten_Delete.ItemsSource = Nothing
            datagridBerichten_Delete.Visibility = Visibility.Hidden
            txtBerichten_Delete.Text = "Berichten inlezen vanuit het verwijderen..."
            txtBerichten_Delete.Visibility = Visibility.Visible
            DoEvents()

            Dim sFilter As String = Nothing

            ' When an operator is active, only files whose name contains the selected
            ' Behandelaar's ZorgMail value, as formatted by FilteredFileName, are matched. With no
            ' Behandelaar selected, the pattern becomes the literal "No permission". The
            ' empty-result branch later checks for that literal to choose its message.
            If CurrentOperator <> ENUM_Operator.Value_None Then
                Dim Beh As Behandelaar = cboOperators_Delete.SelectedValue

                If Beh IsNot Nothing Then
                    sFilter = "*" & FilteredFileName(Beh.ZorgMail, False) & "*.txt"
                Else
                    sFilter = "No permission"
                End If
            Else
                'alle berichten tonen
                sFilter = "Raw - *.txt"
            End If

            ' Both folders are created if missing, so GetFiles does not throw on a first run. The
            ' subfolder path is built by plain concatenation, so CurrentPath_ZorgMail must already
            ' end with a directory separator.
            Directory.CreateDirectory(CurrentPath_ZorgMail)
            Directory.CreateDirectory(CurrentPath_ZorgMail & "Verwijderd")

            Dim MailFiles() As String = System.IO.Directory.GetFiles(CurrentPath_ZorgMail & "Verwijderd", sFilter, SearchOption.TopDirectoryOnly)


            txtBerichten_Delete.Text = "Berichten inlezen vanuit verwijderd... sorteren op verzenddatum..."
            DoEvents()
            ' Array.Sort compares the full path strings ordinally, so the order follows whatever
            ' text leads each file name.
            Array.Sort(MailFiles)
            'sorteren in chronologische volgorde
            Array.Reverse(MailFiles) 'omgekeerd zodat het meest recente bericht bovenaan staat

            txtBerichten_Delete.Text = "Berichten inlezen vanuit verwijderd... sorteren op verzenddatum... berichten bewerken..."
            DoEvents()
            ' UBound of an empty array is -1, so this yields 0 when no file matched and the file
            ' count otherwise.
            Dim Aantal_Berichten As Double = UBound(MailFiles) + 1
            Dim sVanafDatum As String = String.Empty

            ' If the box is checked but no date is picked, sVanafDatum stays empty, no date
            ' filtering happens, and the large-count warning below is also skipped.
            If chkDateFrom_Deleted.IsChecked Then
                Try
                    If datePicker_Delete_From.SelectedDate.HasValue Then
                        ' Builds the cutoff as yyyyMMdd with zero-padded month and day, so a plain
                        ' string comparison of two such values orders them by date.
                        sVanafDatum = datePicker_Delete_From.SelectedDate.Value.Year.ToString & Format((datePicker_Delete_From.SelectedDate.Value.Month), "00") & Format((datePicker_Delete_From.SelectedDate.Value.Day), "00")
                        txtBerichten_Delete.Text = String.Format("Berichten inlezen vanuit het verwijderd... sorteren op verzenddatum... filteren op datum {0}.", datePicker_Delete_From.Text)
                        DoEvents()
                    End If

                Catch ex As Exception

                End Try
            Else
                ' The confirmation appears only when more than 100 files matched and no date
                ' filter is active, and No is the default button. Exit Sub still runs the Finally
                ' block, so the cursor and progress bar are restored on cancel.
                If Aantal_Berichten > 100 Then
                    If MessageBox.Show(String.Format("Er zijn {0} berichten aanwezig." & Environment.NewLine & Environment.NewLine & "Het inlezen van deze berichten kan meer tijd kosten." & Environment.NewLine & Environment.NewLine & "Toch doorgaan?", Aantal_Berichten.ToString), ApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = Windows.MessageBoxResult.No Then
                        txtBerichten_Delete.Text = "Berichten inlezen vanuit verwijderd... sorteren op verzenddatum... berichten bewerken... geannuleerd"
                        Exit Sub
                    End If
                End If
            End If


            WaitingProgressBar.Maximum = Aantal_Berichten
            WaitingProgressBar.Minimum = 1

            For Each FileName As String In MailFiles
                Dim IsOK As Boolean = False
                Dim iPos As Integer = FileName.IndexOf("Raw - ")
                ' With a date filter, a file whose name lacks "Raw - " is skipped entirely.
                If sVanafDatum <> "" Then
                    If iPos > -1 Then
                        'We filteren op de verzenddatum
                        Dim ss As String = Trim(FileName.Substring(iPos + 6))

                        ' Reads the text after "Raw - " as DD-MM-YYYY (day at 0-1, month at 3-4,
                        ' year at 6-9) and rearranges it to YYYYMMDD. For example, "DD-MM-YYYY
                        ' ..." becomes "YYYYMMDD", which can then be compared with sVanafDatum as
                        ' a string. A name shorter than ten characters after the marker makes
                        ' Substring throw, which ends the whole load in the outer Catch.
                        ss = ss.Substring(6, 4) & ss.Substring(3, 2) & ss.Substring(0, 2)

                        If ss >= sVanafDatum Then IsOK = True

                    End If
                Else
                    IsOK = True
                End If


                If IsOK Then

                    iAantalBestanden += 1

                    Dim sMailContent As String = String.Empty

                    sMailContent = File.ReadAllText(FileName)

                    Dim xMail As New SyteNo.Request.EmailMessage
                    ' The raw file text is handed to the parser as its source and also kept as
                    ' Mail_Raw on the Bericht.
                    xMail.m_SourceCode = sMailContent

                    Dim sIDPart As String
                    iPos = FileName.IndexOf("ID =")
                    Dim sID As String = String.Empty
                    Dim sUniqueID As String = String.Empty

                    ' The text after "ID =" is split at its first space. For a name ending "ID =
                    ' 42 abc.txt", sID is "42" and sUniqueID is "abc" once ".txt" is removed.
                    ' Without a space, or without the marker, the values fall back to "0" and " -
                    ' ".
                    If iPos > -1 Then
                        sIDPart = Trim(FileName.Substring(iPos + 4))
                        iPos = sIDPart.IndexOf(" ")
                        If iPos > -1 Then
                            sUniqueID = Trim(sIDPart.Substring(iPos))
                            sID = Trim(sIDPart.Substring(0, iPos))
                        Else
                            sID = "0"
                            sUniqueID = " - "
                        End If
                    Else
                        sID = "0"
                        sUniqueID = " - "
                    End If
                    xMail.m_UniqueID = sID
                    sUniqueID = Replace(sUniqueID, ".txt", "")

                    ' DecodeMail must run before To, Subject, From, Body, attachments and the
                    ' other fields are read below, because those are taken from the parsed source.
                    xMail.DecodeMail(False)

                    lblStatusbar_CurrentStatus.Content = String.Format("Inlezen {0} van {1} berichten. Afzender: {2}", iAantalBestanden.ToString, Aantal_Berichten.ToString, xMail.From.ToString)
                    ' Value rises by one per accepted file against a Maximum equal to the total
                    ' file count. Invoking the setter at Background priority through the
                    ' Dispatcher gives the window a chance to repaint the bar during this
                    ' synchronous loop.
                    WaitingProgressBar.Value = WaitingProgressBar.Value + 1
                    Me.Dispatcher.Invoke(updatePbDelegate, Windows.Threading.DispatcherPriority.Background, System.Windows.Controls.Primitives.RangeBase.ValueProperty, WaitingProgressBar.Value)

                    Dim Aan As String = xMail.To
                    Dim Onderwerp As String = xMail.Subject
                    Dim Van As String = xMail.From
                    Dim Body As String = xMail.Body
                    Dim BodyHTML As String = xMail.BodyHTML
                    Dim EMailDate As Date = xMail.Date

                    Dim bHasAttachment As Boolean = False
                    Dim oBerichtAttachments As ObservableCollection(Of Bericht_Attachment) = New ObservableCollection(Of Bericht_Attachment)
                    Dim sAttachment As String = String.Empty
                    Dim iAantal As Integer = 0
                    Dim Prioriteit As SyteNo.Request.EmailMessage.MailPriority = xMail.Priority
                    Dim CC As String = xMail.Cc

                    Dim bNotDelivered As Boolean = False
                    Dim NotDelivered_Text As String = String.Empty
                    If xMail.Attachments.Count <> 0 Then

                        For Each _Bijlage As Request.MailAttachment In xMail.Attachments
                            Dim IsInline As Boolean = False

                            ' An attachment counts as inline when its ContentID string occurs
                            ' anywhere in the HTML body, as for embedded images.
                            If xMail.BodyHTML IsNot Nothing Then
                                Dim sHTMLBody As String = xMail.BodyHTML
                                If _Bijlage.m_ContentID IsNot Nothing Then
                                    Dim iIndex As Integer = sHTMLBody.IndexOf(_Bijlage.m_ContentID)
                                    If iIndex > -1 Then
                                        IsInline = True
                                    End If
                                End If
                            End If


                            ' An .eml attachment is not added to the list. Instead it marks the
                            ' message as not delivered, with the subject as the explanation text.
                            If InStr(_Bijlage.FileName, ".eml") Then
                                'Afkeuren van het overbodige bijlageobject van halve e-mail voor een onbezorgbaar bericht
                                bNotDelivered = True
                                NotDelivered_Text = Onderwerp
                            Else

                                Dim oBAttachment As New Bericht_Attachment With {
                                    .Attachment = _Bijlage.FileName,
                                    .Content = _Bijlage.Content
                                }
                                oBerichtAttachments.Add(oBAttachment)

                                ' Inline attachments stay in the collection, so their content is
                                ' kept, but only the others set the attachment flag, join the
                                ' newline-separated name list and add to the count.
                                If IsInline = False Then
                                    bHasAttachment = True
                                    sAttachment = sAttachment & _Bijlage.FileName & Environment.NewLine
                                    iAantal += 1
                                End If

                            End If


                        Next
                    End If

                    ' Removes the trailing newline left by the last name appended to the list.
                    sAttachment = sAttachment.TrimEnd(Environment.NewLine.ToCharArray)

                    CurrentBericht = New Bericht With {.NotDelivered_Text = NotDelivered_Text, .NotDelivered = bNotDelivered, .IsAttachment = bHasAttachment, .Van = Van, .Aan = Aan, .Onderwerp = Onderwerp, .BerichtNummer = sID, .BerichtID = sUniqueID, .EMailDate = EMailDate, .Body = Body, .BodyHTML = BodyHTML, .Attachments = oBerichtAttachments, .Attachment = sAttachment, .Priority = Prioriteit, .Cc = CC, .Mail_Raw = sMailContent, .AttachmentAantal = iAantal, .Bestandsnaam = FileName, .Gelezen = False}

                    CurrentBerichten_Delete.Add(CurrentBericht)

                    xMail = Nothing

                    ' The grid is rebound, shown and scrolled to the newest Bericht after every
                    ' file, so rows appear while loading continues; resetting ItemsSource to
                    ' Nothing first forces a full rebind.
                    With datagridBerichten_Delete
                        .ItemsSource = Nothing
                        .ItemsSource = CurrentBerichten_Delete
                        .Items.Refresh()
                        .Visibility = Visibility.Visible
                        .BringIntoView()
                        .UpdateLayout()
                        .ScrollIntoView(CurrentBericht)
                        .GridLinesVisibility = DataGridGridLinesVisibility.All
                        txtBerichten_Delete.Text = ""
                        txtBerichten_Delete.Visibility = Visibility.Hidden
                    End With

                End If
            Next

            Dim SortProperty As String = "verzenddatum"


            With datagridBerichten_Delete
                lblStatusbar_CurrentStatus.Content = String.Format("Gereed. {0} van {1} berichten ingelezen. Sorteren op {2}", iAantalBestanden.ToString, Aantal_Berichten.ToString, SortProperty)

                DoEvents()

                .ItemsSource = Nothing
                .ItemsSource = CurrentBerichten_Delete
                ' An empty collection means either that no files matched or that the date filter
                ' rejected every one.
                If CurrentBerichten_Delete.Count > 0 Then

                    ' Builds a readable sort label from the stored settings. "EMailDate" with
                    ' "Descending" gives "'verzonden' aflopend". Any other property name appears
                    ' lowercased in quotes, and any direction other than "Ascending" reads as
                    ' "aflopend".
                    SortProperty = CStr(IIf(Sort_PropertyName_Delete.Trim = "EMailDate", "'verzonden", "'" & Sort_PropertyName_Delete.Trim)).ToLower & "' " &
                    CStr(IIf(Sort_Direction_Delete.Trim = "Ascending", "oplopend", "aflopend"))

                    lblStatusbar_CurrentStatus.Content = String.Format("Gereed. {0} van {1} berichten ingelezen. Sorteren op {2}", iAantalBestanden.ToString, Aantal_Berichten.ToString, SortProperty)
                    DoEvents()
                    SetSortingDatagrid(datagridBerichten_Delete, Sort_Direction_Delete.Trim, Sort_PropertyName_Delete.Trim)

                    .Items.Refresh()
                    .Visibility = Visibility.Visible
                    .BringIntoView()
                    .UpdateLayout()
                    ' Item 0 is read after SetSortingDatagrid, so the grid scrolls to the first
                    ' row of the sorted view rather than to the first message added.
                    Dim b As Bericht = CType(datagridBerichten_Delete.Items.Item(0), Bericht)
                    .ScrollIntoView(b)
                    .GridLinesVisibility = DataGridGridLinesVisibility.All
                    txtBerichten_Delete.Text = ""
                    txtBerichten_Delete.Visibility = Visibility.Hidden
                Else
                    .Visibility = Visibility.Hidden

                    Dim sNotification_Text As String = String.Empty
                    If sFilter = "No permission" Then
                        sNotification_Text = "Geen toestemming om berichten in te zien."
                    Else
                        sNotification_Text = "Er zijn geen berichten gevonden."
                    End If

                    ' The singular and plural wording follows the number of files that matched the
                    ' pattern, although none of them passed the date filter.
                    If Aantal_Berichten > 1 Then
                        sNotification_Text &= Environment.NewLine & Environment.NewLine & String.Format("{0} berichten ingelezen." & Environment.NewLine & Environment.NewLine & "Geen bestand gevonden met datum vanaf {1} ", Aantal_Berichten.ToString, datePicker_Delete_From.Text) & "."
                    ElseIf Aantal_Berichten > 0 Then
                        sNotification_Text &= Environment.NewLine & Environment.NewLine & String.Format("{0} bericht ingelezen." & Environment.NewLine & Environment.NewLine & "Geen bestand gevonden met datum vanaf {1} ", Aantal_Berichten.ToString, datePicker_Delete_From.Text) & "."
                    End If

                    txtBerichten_Delete.Text = sNotification_Text
                    txtBerichten_Delete.Visibility = Visibility.Visible
                    lblStatusbar_CurrentStatus.Content = String.Format("Gereed. {0} berichten ingelezen. Geen bestand gevonden met datum vanaf {1}", Aantal_Berichten.ToString, datePicker_Delete_From.Text)
                End If
            End With

            ' Status wording depends on both counts. It is overwritten only when at least one file
            ' was accepted, so the message set in the empty branch stays otherwise. The date
            ' suffix is added only while the date checkbox is checked.
            If Aantal_Berichten > 1 Then
                If iAantalBestanden > 1 Then
                    lblStatusbar_CurrentStatus.Content = String.Format("Inlezen {0} van {1} bestanden gereed. Gesorteerd op {2}{3}", iAantalBestanden.ToString, Aantal_Berichten.ToString, SortProperty, IIf(chkDateFrom_Deleted.IsChecked, String.Format(". Er zijn {0} bestanden gevonden met datum vanaf {1} ", iAantalBestanden.ToString, datePicker_Delete_From.Text), ""))
                ElseIf iAantalBestanden > 0 Then
                    lblStatusbar_CurrentStatus.Content = String.Format("Inlezen {0} van {1} bestanden gereed. Gesorteerd op {2}{3}", iAantalBestanden.ToString, Aantal_Berichten.ToString, SortProperty, IIf(chkDateFrom_Deleted.IsChecked, String.Format(". Er is {0} bestand gevonden met datum vanaf {1} ", iAantalBestanden.ToString, datePicker_Delete_From.Text), ""))
                End If
            ElseIf Aantal_Berichten > 0 Then
                If iAantalBestanden > 1 Then
                    lblStatusbar_CurrentStatus.Content = String.Format("Inlezen {0} van {1} bestand gereed. Gesorteerd op {2}{3}", iAantalBestanden.ToString, Aantal_Berichten.ToString, SortProperty, IIf(chkDateFrom_Deleted.IsChecked, String.Format(". Er zijn {0} bestanden gevonden met datum vanaf {1} ", iAantalBestanden.ToString, datePicker_Delete_From.Text), ""))
                ElseIf iAantalBestanden > 0 Then
                    lblStatusbar_CurrentStatus.Content = String.Format("Inlezen {0} van {1} bestand gereed. Gesorteerd op {2}{3}", iAantalBestanden.ToString, Aantal_Berichten.ToString, SortProperty, IIf(chkDateFrom_Deleted.IsChecked, String.Format(". Er is {0} bestand gevonden met datum vanaf {1} ", iAantalBestanden.ToString, datePicker_Delete_From.Text), ""))
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Vul_Status_Indienen " & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        Finally
            ' Runs after success, an error or a cancel, so the wait cursor and the progress bar
            ' never stay on screen.
            WaitingProgressBar.Visibility = Visibility.Hidden
            WaitingProgressBar.IsIndeterminate = False
            Mouse.OverrideCursor = Cursors.Arrow
        End Try
    End Sub

End Class
