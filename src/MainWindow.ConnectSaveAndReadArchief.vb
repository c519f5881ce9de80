' Logs in to a POP3 mail server over SSL, writes a message text to a file, and loads archived
' message files into the archive grid. VerbindingMaken opens the TcpClient, SslStream and
' StreamReader fields and sends USER and PASS through BepaalAntwoord, showing the outcome in the
' status bar and the start-page text box. SendToDatabaseDirectory makes sure the archive, deleted
' and letters folders exist, then writes the file. InlezenMail_Archief reads the matching .txt
' files in the Archief folder and decodes each one with Request.EmailMessage. It turns each file
' into a Bericht in CurrentBerichten_Archief and binds that collection to the archive grid. Long
' steps call DoEvents between stages, so the window repaints while all work stays on the UI
' thread.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports SyteNo.Request

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Returns True when the login passes or when the PASS reply is Nothing. Returns False on an
    ''' -ERR reply, on a missing ID or password, or on any exception.
    ''' </summary>
    Private Function VerbindingMaken(strNaamServer As String, ByVal strGebruikersNaam As String, ByVal strWachtWoord As String) As Boolean

        Try

            ' Called before the connection fields below are replaced with a new connection.
            VerbindingVerbreken()

            ' 995 is the standard POP3-over-TLS port. The constructor connects at once and throws
            ' if the host cannot be reached; the Catch turns that into a message box.
            mobjTcpClient = New TcpClient(strNaamServer, 995)
            mobjSslStream = New SslStream(mobjTcpClient.GetStream())
            ' Performs the TLS handshake using the server name as target host. No validation
            ' callback is given, so the default certificate check applies and a failing
            ' certificate throws.
            mobjSslStream.AuthenticateAsClient(strNaamServer)
            ' VB array bounds are inclusive, so this buffer holds 2049 bytes. One Read takes
            ' whatever part of the greeting has arrived so far.
            Dim bytesReceived(2048) As [Byte]
            ' Read the greeting from the server and discard it.
            mobjSslStream.Read(bytesReceived, 0, bytesReceived.Length)

            ' Kept in a field so that later replies are read from the same decrypted stream.
            mobjStreamReader = New IO.StreamReader(mobjSslStream)

            ' Both values must be non-empty. Otherwise no command is sent and the Else branch
            ' tells the user.
            If strGebruikersNaam.Length > 0 And strWachtWoord.Length > 0 Then

                ' A Nothing reply skips all USER checks, including the status update, and goes
                ' straight on to PASS.
                Dim strAntwoord As String = BepaalAntwoord("USER " & strGebruikersNaam)
                If Not strAntwoord Is Nothing Then
                    ' A reply of exactly three characters can only be a bare "+OK". Longer replies
                    ' are tested for "-ERR" first, so "-ERR unknown user" fails the login while
                    ' "+OK ready" falls through to the +OK check.
                    If strAntwoord.Length = 3 Then
                        If strAntwoord.Substring(0, 3) = "+OK" Then
                            lblStatusbar_CurrentStatus.Content = "Gebruikersnaam akkkoord"
                        End If
                    ElseIf strAntwoord.Length > 3 Then 'fout
                        If strAntwoord.Substring(0, 4) = "-ERR" Then
                            ' On a rejected user name the grid is cleared and hidden, the text box
                            ' shows the reason, and the connect button is re-enabled so the user
                            ' can retry.
                            Me.datagridBerichten_Start.DataContext = Nothing
                            Me.datagridBerichten_Start.Visibility = Windows.Visibility.Hidden

                            Me.txtBerichten_Start.Visibility = Windows.Visibility.Visible
                            SetVerbindingMakenEnabled()
                            ' Existing text in the box is kept; the user-name message is written
                            ' only when the box is empty.
                            If Me.txtBerichten_Start.Text.Trim() = "" Then
                                Me.txtBerichten_Start.Text = "Kan geen verbinding maken:" & Environment.NewLine & Environment.NewLine & "Gebruikersnaam onjuist."
                            End If

                            lblStatusbar_CurrentStatus.Content = "Klik op 'Verbinding maken' om de e-mail op te vragen"
                            Return False
                        ElseIf strAntwoord.Length > 2 Then
                            If strAntwoord.Substring(0, 3) = "+OK" Then
                                lblStatusbar_CurrentStatus.Content = "Gebruikersnaam akkkoord"
                            End If
                        End If

                    End If
                    ' Runs for every non-Nothing reply that was not -ERR, overwriting whatever the
                    ' branches above set.
                    lblStatusbar_CurrentStatus.Content = "Gebruikersnaam akkkoord"
                End If

                strAntwoord = BepaalAntwoord("PASS " & strWachtWoord)
                ' A Nothing reply to PASS returns True at once, so the status text and lock icon
                ' updates further down are skipped.
                If strAntwoord Is Nothing Then
                    Return True
                End If
                ' Any reply that does not start with "-ERR" counts as accepted. This includes
                ' replies of two characters or fewer, which change no status.
                If strAntwoord.Length > 3 Then 'fout
                    If strAntwoord.Substring(0, 4) = "-ERR" Then
                        ' Same reset as for a wrong user name, but with the password message.
                        Me.datagridBerichten_Start.DataContext = Nothing
                        Me.datagridBerichten_Start.Visibility = Windows.Visibility.Hidden
                        Me.txtBerichten_Start.Visibility = Windows.Visibility.Visible
                        SetVerbindingMakenEnabled()
                        If Me.txtBerichten_Start.Text.Trim() = "" Then
                            Me.txtBerichten_Start.Text = "Kan geen verbinding maken:" & Environment.NewLine & Environment.NewLine & "Wachtwoord onjuist."
                        End If
                        lblStatusbar_CurrentStatus.Content = "Klik op 'Verbinding maken' om de e-mail op te vragen"
                        Return False
                    Else
                        lblStatusbar_CurrentStatus.Content = "Gebruikersnaam met wachtwoord akkkoord"
                    End If

                ElseIf strAntwoord.Length > 2 Then
                    If strAntwoord.Substring(0, 3) = "+OK" Then
                        lblStatusbar_CurrentStatus.Content = "Gebruikersnaam met wachtwoord akkkoord"
                    End If


                End If
            Else
                MsgBox("Er is geen ZorgMail ID of wachtwoord opgegeven", MsgBoxStyle.Information, "MeldaVik")
                Return False
            End If

            ' Reached only after both commands passed; the text box, status label and lock icon
            ' switch to the logged-in state.
            Me.txtBerichten_Start.Text = "Verbinding maken met server... toegang verleend..."
            lblStatusbar_LogIn_NotDone.Content = "ZorgMail wordt opgevraagd"
            lblStatusbar_LogIn_NotDone.Foreground = New SolidColorBrush(Colors.Red)
            ' The icon file name is built from m_strSmallImageSource, so an image lock_open_
            ' followed by that value and .png must exist under Images, relative to the
            ' application.
            imgStatusbar_LogIn_Lock.Source = New BitmapImage(New Uri("Images/lock_open_" & m_strSmallImageSource & ".png", UriKind.Relative))
            imgStatusbar_LogIn_Lock.ToolTip = "Ingelogd bij ZorgMail"
            ' Lets the window repaint before control goes back to the caller.
            Me.DoEvents()
            Return True
        Catch ex As Exception
            ' Any network, TLS or I/O exception is shown as a message box and reported as a failed
            ' login.
            MsgBox(ex.Message, MsgBoxStyle.Information, "MeldaVik")
            Return False
        Finally

        End Try

    End Function


    ''' <summary>
    ''' Writes strBericht to strFileName, replacing an existing file. If anything throws, shows a
    ''' message box and returns False.
    ''' </summary>
    Private Function SendToDatabaseDirectory(ByVal strFileName As String, ByVal strBericht As String) As Boolean
        Try
            strFileName = strFileName.Trim()
            ' Folders are joined by plain concatenation, so CurrentPath_ZorgMail must end with a
            ' path separator. CreateDirectory does nothing for folders that already exist. These
            ' folders are created whatever folder strFileName is in.
            IO.Directory.CreateDirectory(CurrentPath_ZorgMail & "Archief")
            IO.Directory.CreateDirectory(CurrentPath_ZorgMail & "Verwijderd")
            IO.Directory.CreateDirectory(CurrentPath_Letters)

            ' Dir returns the file name when the file exists and an empty string otherwise.
            If Dir(strFileName) <> "" Then 'als file al op de server staat
                IO.File.Delete(strFileName) 'dan delete de file op de server
            End If

            ' WriteAllText without an encoding writes UTF-8 without a byte order mark.
            IO.File.WriteAllText(strFileName, strBericht)

            Return True
        Catch ex As Exception

            MessageBox.Show("SendToDatabaseDirectory fout " & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            Return False
        Finally
        End Try

    End Function


    ''' <summary>
    ''' Rebuilds CurrentBerichten_Archief from the .txt files in the Archief folder and shows them
    ''' in the archive grid, optionally limited to files dated on or after the chosen start date. i
    ''' counts the files actually added.
    ''' </summary>
    Private Sub InlezenMail_Archief()
        Dim i As Long = 0
        Mouse.OverrideCursor = Cursors.Wait
        WaitingProgressBar.Visibility = Visibility.Visible
        WaitingProgressBar.Maximum = 100
        WaitingProgressBar.Minimum = 1
        WaitingProgressBar.Value = 1
        Me.DoEvents()

        Try

            CurrentBerichten_Archief.Clear()
            ' Wraps the progress bar's SetValue so it can be run through the Dispatcher inside the
            ' loop.
            Dim updateProgressDelegate As New UpdateProgressBarDelegate(AddressOf WaitingProgressBar.SetValue)

            datagridBerichten_Archief.ItemsSource = Nothing
            datagridBerichten_Archief.Visibility = Windows.Visibility.Hidden
            txtBerichten_Archief.Text = "Berichten inlezen vanuit het archief..."
            txtBerichten_Archief.Visibility = Windows.Visibility.Visible
            Me.DoEvents()
            Dim strZoekPatroon As String = Nothing
            ' With an operator, only files whose name contains the selected handler's ZorgMail
            ' name, as passed through FilteredFileName, are listed. Without an operator, only
            ' files starting with "Raw - " are listed.
            If Not CurrentOperator = ENUM_Operator.Value_None Then
                Dim item As Behandelaar = cboOperators_Archief.SelectedValue

                If Not item Is Nothing Then
                    strZoekPatroon = "*" & FilteredFileName(item.ZorgMail, False) & "*.txt"
                Else
                    ' This literal has no wildcard, so GetFiles matches no normal archive file.
                    ' The same string is tested after the loop to show the no-permission text.
                    strZoekPatroon = "No permission" 'Kan nooit voorkomen
                End If
            Else
                strZoekPatroon = "Raw - *.txt"
            End If
            IO.Directory.CreateDirectory(CurrentPath_ZorgMail)
            IO.Directory.CreateDirectory(CurrentPath_ZorgMail & "Archief")
            Dim strEntries As String() = Directory.GetFiles(CurrentPath_ZorgMail & "Archief", strZoekPatroon, SearchOption.TopDirectoryOnly)
            txtBerichten_Archief.Text = "Berichten inlezen vanuit het archief... sorteren op verzenddatum..."
            Me.DoEvents()
            ' Sorts the full paths as strings and then reverses them, so the path that sorts last
            ' comes first. The order follows the send date only as far as the file names place it
            ' in a sortable position.
            Array.Sort(strEntries)
            Array.Reverse(strEntries) 'Aflopend
            txtBerichten_Archief.Text = "Berichten inlezen vanuit het archief... sorteren op verzenddatum... berichten bewerken..."
            Me.DoEvents()
            ' UBound of an empty array is -1, so this is the file count, and zero when nothing
            ' matched.
            Dim intAantal_Entries As Double = UBound(strEntries) + 1

            Dim strDateFrom As String = String.Empty
            If chkDateFrom_Archief.IsChecked Then
                ' Any exception while reading the date picker is ignored. strDateFrom then stays
                ' empty, so no date filter is applied.
                Try

                    If datePicker_Archief_From.SelectedDate.HasValue Then
                        ' Builds yyyyMMdd. For example, year YYYY, month 3 and day 7 give
                        ' "YYYY0307", so a plain string comparison orders the dates correctly.
                        strDateFrom = datePicker_Archief_From.SelectedDate.Value.Year.ToString & Format(datePicker_Archief_From.SelectedDate.Value.Month, "00") & Format(datePicker_Archief_From.SelectedDate.Value.Day, "00")
                        txtBerichten_Archief.Text = String.Format("Berichten inlezen vanuit het archief... sorteren op verzenddatum... filteren op datum {0}.", datePicker_Archief_From.Text)
                        Me.DoEvents()
                    End If
                Catch ex As Exception

                End Try

            Else
                ' The confirmation is asked only when no date filter is set. Choosing No returns
                ' here, and the Finally block still hides the progress bar and resets the cursor.
                If intAantal_Entries > 100 Then ' bij meer dan 100 berichten
                    Dim result As Windows.MessageBoxResult = MessageBox.Show(String.Format("Er zijn {0} berichten aanwezig." & Environment.NewLine & Environment.NewLine & "Het inlezen van deze berichten kan meer tijd kosten." & Environment.NewLine & Environment.NewLine & "Toch doorgaan?", intAantal_Entries.ToString()), ApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                    If result = Windows.MessageBoxResult.No Then
                        txtBerichten_Archief.Text = "Berichten inlezen vanuit het archief... sorteren op verzenddatum... berichten bewerken... geannuleerd"
                        Return
                    End If

                End If
            End If


            ' The bar's range is the file count; it advances once per file actually added.
            WaitingProgressBar.Maximum = intAantal_Entries
            WaitingProgressBar.Minimum = 1

            For Each strFileName As String In strEntries
                Dim blnToevoegen As Boolean = False
                ' The search runs over the full path, not only the file name.
                Dim intIndex As Integer = strFileName.IndexOf("Raw - ")
                If Not strDateFrom = "" Then ' er moet gefilterd worden op datum
                    ' While filtering, files with no "Raw - " in their path are never added.
                    If intIndex > -1 Then
                        ' The text after "Raw - " must start with day, month and year at positions
                        ' 0-1, 3-4 and 6-9, so "07-03-YYYY ..." becomes "YYYY0307". A shorter
                        ' remainder makes Substring throw, which ends the whole load in the outer
                        ' Catch.
                        Dim strDatum As String = Trim(strFileName.Substring(intIndex + 6))
                        strDatum = strDatum.Substring(6, 4) & strDatum.Substring(3, 2) & strDatum.Substring(0, 2)
                        ' Both sides are eight digits of fixed width, so the string comparison
                        ' equals a date comparison.
                        If strDatum >= strDateFrom Then 'Toevoegen als het bericht van >= datum is

                            blnToevoegen = True

                        End If
                    End If


                Else
                    blnToevoegen = True
                End If
                If blnToevoegen Then


                    i += 1

                    Dim strMailRaw As String = File.ReadAllText(strFileName)
                    Dim messageNew As Request.EmailMessage = New Request.EmailMessage()
                    messageNew.m_SourceCode = strMailRaw
                    ' Takes the IDs from the path after "ID =". For example, "...ID = 123 abc.txt"
                    ' gives unique ID "123" and postmark "abc.txt", which becomes "abc" below.
                    intIndex = strFileName.IndexOf("ID =")
                    Dim strUnique_ID As String = String.Empty
                    Dim strPostmark_ID As String = String.Empty
                    If intIndex > -1 Then
                        strUnique_ID = Trim(strFileName.Substring(intIndex + 4))
                        intIndex = strUnique_ID.IndexOf(" ")
                        If intIndex > -1 Then
                            strPostmark_ID = Trim(strUnique_ID.Substring(intIndex))
                            strUnique_ID = Trim(strUnique_ID.Substring(0, intIndex))
                        Else
                            ' Without a space after the ID, or without "ID =" at all, the unique
                            ' ID falls back to "0" and the postmark to " - ".
                            strUnique_ID = "0"
                            strPostmark_ID = " - "
                        End If

                    Else
                        strUnique_ID = "0"
                        strPostmark_ID = " - "
                    End If

                    messageNew.m_UniqueID = strUnique_ID
                    ' Replace removes every ".txt" in the text, not just a trailing extension.
                    strPostmark_ID = Replace(strPostmark_ID, ".txt", "")
                    ' Called after m_SourceCode is set and before Subject, From, Body, Attachments
                    ' and the other properties are read below.
                    messageNew.DecodeMail(False)

                    'Bericht ingelezen
                    Me.lblStatusbar_CurrentStatus.Content = String.Format("Inlezen {0} van {1} berichten. Afzender: {2}", i.ToString(), intAantal_Entries.ToString(), messageNew.From.ToString())
                    WaitingProgressBar.Value = WaitingProgressBar.Value + 1
                    ' Invokes SetValue synchronously at Background priority, so pending dispatcher
                    ' work of higher priority, such as rendering, runs first. This lets the bar
                    ' visibly move while the loop stays on the UI thread.
                    Me.Dispatcher.Invoke(updateProgressDelegate, System.Windows.Threading.DispatcherPriority.Background, New Object() {System.Windows.Controls.Primitives.RangeBase.ValueProperty, WaitingProgressBar.Value})
                    Dim strSubject As String = messageNew.Subject
                    Dim strFrom As String = messageNew.From
                    Dim strTo As String = messageNew.To
                    Dim strBody As String = messageNew.Body
                    Dim strBodyHTML As String = messageNew.BodyHTML
                    Dim dtVersturen As Date = messageNew.[Date]

                    Dim blnHasAttachment As Boolean = False
                    Dim objAttachment As ObservableCollection(Of Bericht_Attachment) = New ObservableCollection(Of Request.Bericht_Attachment)()
                    Dim strAttachmentInfo As String = String.Empty
                    Dim intAantalAttachments As Integer = 0

                    'attachment opvragen
                    Dim eMmessagePriority As EmailMessage.MailPriority = messageNew.Priority
                    Dim strCc As String = messageNew.Cc
                    Dim blnImportError As Boolean = False
                    Dim strImportError As String = String.Empty
                    If messageNew.Attachments.Count <> 0 Then
                        For Each attachment As MailAttachment In messageNew.Attachments

                            Dim blnIsInline As Boolean = False

                            ' An attachment counts as inline when its Content-ID appears anywhere
                            ' in the HTML body.
                            If Not messageNew.BodyHTML Is Nothing Then
                                Dim strHTML As String = messageNew.BodyHTML

                                If Not attachment.m_ContentID Is Nothing Then
                                    intIndex = strHTML.IndexOf(attachment.m_ContentID)
                                    If intIndex > -1 Then
                                        blnIsInline = True
                                    End If
                                End If
                            End If

                            ' InStr returns a position, so any ".eml" in the file name marks the
                            ' message as not delivered, with its subject as the text; that
                            ' attachment is not kept.
                            If InStr(attachment.FileName, ".eml") Then
                                blnImportError = True

                                strImportError = strSubject

                            Else
                                ' Inline attachments are still stored in Attachments. Only the
                                ' non-inline ones set IsAttachment, add to the count and appear in
                                ' the name list.
                                Dim Bericht_Attachment As Request.Bericht_Attachment = New Request.Bericht_Attachment()
                                Bericht_Attachment.Attachment = attachment.FileName
                                Bericht_Attachment.Content = attachment.Content
                                objAttachment.Add(Bericht_Attachment)
                                If blnIsInline = False Then
                                    blnHasAttachment = True
                                    strAttachmentInfo &= attachment.FileName & Environment.NewLine
                                    intAantalAttachments += 1
                                End If
                            End If
                        Next
                    End If

                    ' Removes the trailing CR and LF left after the last appended file name.
                    strAttachmentInfo = strAttachmentInfo.TrimEnd(Environment.NewLine.ToCharArray())

                    ' CInt(strUnique_ID) throws for a non-numeric ID, which ends the whole load in
                    ' the outer Catch. Gelezen starts as False for every archived message.
                    CurrentBericht = New Bericht() With {
                        .NotDelivered_Text = strImportError,
                        .NotDelivered = blnImportError,
                        .IsAttachment = blnHasAttachment,
                        .Van = strFrom,
                        .Aan = strTo,
                        .Onderwerp = strSubject,
                        .BerichtNummer = CInt(strUnique_ID),
                        .BerichtID = strPostmark_ID,
                        .EMailDate = dtVersturen,
                        .Body = strBody,
                        .BodyHTML = strBodyHTML,
                        .Attachments = objAttachment,
                        .Attachment = strAttachmentInfo,
                        .Priority = eMmessagePriority,
                        .Cc = strCc,
                        .Mail_Raw = strMailRaw,
                        .AttachmentAantal = intAantalAttachments,
                        .Bestandsnaam = strFileName,
                        .Gelezen = False}
                    CurrentBerichten_Archief.Add(CurrentBericht)
                    messageNew = Nothing

                End If

                ' The grid is rebound and shown after every file, skipped ones included, so rows
                ' appear while loading. When the current file was skipped, ScrollIntoView targets
                ' the previously built Bericht.
                With datagridBerichten_Archief
                    .ItemsSource = Nothing
                    .ItemsSource = CurrentBerichten_Archief
                    .Items.Refresh()
                    .Visibility = Windows.Visibility.Visible
                    .BringIntoView()
                    .UpdateLayout()
                    .ScrollIntoView(CurrentBericht)
                    .GridLinesVisibility = DataGridGridLinesVisibility.All
                    txtBerichten_Archief.Text = ""
                    txtBerichten_Archief.Visibility = Windows.Visibility.Hidden

                End With


            Next
            Dim strSortOrder As String = "verzenddatum"

            With datagridBerichten_Archief
                lblStatusbar_CurrentStatus.Content = String.Format("Gereed. {0} van {1} berichten ingelezen. Sorteren op {2}", i.ToString(), intAantal_Entries.ToString(), strSortOrder)
                Me.DoEvents()
                ' Rebinds once more so the complete collection is in place before sorting.
                .ItemsSource = Nothing
                .ItemsSource = CurrentBerichten_Archief

                If CurrentBerichten_Archief.Count > 0 Then
                    ' Builds the readable sort label. For example, "EMailDate" with "Ascending"
                    ' gives "'verzonden' oplopend", and "Onderwerp" with any other direction gives
                    ' "'onderwerp' aflopend". ToLower affects the quoted name only.
                    strSortOrder = CStr(IIf(Sort_PropertyName_Archief.Trim() = "EMailDate", "'Verzonden", "'" & Sort_PropertyName_Archief.Trim())).ToLower() & "' " & CStr(IIf(Sort_Direction_Archief.Trim() = "Ascending", "oplopend", "aflopend"))
                    lblStatusbar_CurrentStatus.Content = String.Format("Gereed. {0} van {1} berichten ingelezen. Sorteren op {2}", i.ToString(), intAantal_Entries.ToString(), strSortOrder)
                    Me.DoEvents()

                    SetSortingDatagrid(datagridBerichten_Archief, Sort_Direction_Archief.Trim(), Sort_PropertyName_Archief.Trim())

                    .Items.Refresh()
                    .Visibility = Windows.Visibility.Visible
                    .BringIntoView()

                    .UpdateLayout()

                    ' Items follows the grid's current view, so this scrolls to the first row as
                    ' displayed after sorting.
                    Dim firstBericht As Bericht = CType(Me.datagridBerichten_Archief.Items(0), Bericht)
                    .ScrollIntoView(firstBericht)
                    .GridLinesVisibility = DataGridGridLinesVisibility.All
                    txtBerichten_Archief.Text = ""
                    txtBerichten_Archief.Visibility = Visibility.Hidden

                Else
                    ' Nothing was added: either no files matched, or the date check or the missing
                    ' "Raw - " excluded all of them.
                    .Visibility = Windows.Visibility.Hidden
                    Dim strNotification_Text As String = String.Empty

                    If strZoekPatroon = "No permission" Then
                        strNotification_Text = "Geen toestemming om berichten in te zien."
                    Else
                        strNotification_Text = "Er zijn geen berichten gevonden."
                    End If

                    ' Counts of one or more matched files get singular or plural wording. With
                    ' zero matches only the first sentence is shown.
                    If intAantal_Entries > 1 Then
                        strNotification_Text &= Environment.NewLine & Environment.NewLine & String.Format("{0} berichten ingelezen." & Environment.NewLine & Environment.NewLine & "Geen bestand gevonden met datum vanaf {1} ", intAantal_Entries.ToString(), datePicker_Archief_From.Text) & "."
                    ElseIf intAantal_Entries > 0 Then
                        strNotification_Text &= Environment.NewLine & Environment.NewLine & String.Format("{0} bericht ingelezen." & Environment.NewLine & Environment.NewLine & "Geen bestand gevonden met datum vanaf {1} ", intAantal_Entries.ToString(), datePicker_Archief_From.Text) & "."
                    End If
                    Me.txtBerichten_Archief.Text = strNotification_Text
                    Me.txtBerichten_Archief.Visibility = Windows.Visibility.Visible
                    ' This status remains when i is zero, because the checks below only replace it
                    ' when i is above zero.
                    lblStatusbar_CurrentStatus.Content = String.Format("Gereed. {0} berichten ingelezen. Geen bestand gevonden met datum vanaf {1}", intAantal_Entries.ToString(), datePicker_Archief_From.Text)

                End If
            End With

            ' Chooses singular or plural for both the matched count and the added count. The date
            ' part is appended only when the date checkbox is checked.
            If intAantal_Entries > 1 Then
                If i > 1 Then
                    lblStatusbar_CurrentStatus.Content = String.Format("Inlezen {0} van {1} bestanden gereed. Gesorteerd op {2}{3}", i.ToString(), intAantal_Entries.ToString(), strSortOrder, IIf(chkDateFrom_Archief.IsChecked, String.Format(". {0} bestanden gevonden met datum vanaf {1} ", i.ToString(), datePicker_Archief_From.Text), ""))
                ElseIf i > 0 Then
                    lblStatusbar_CurrentStatus.Content = String.Format("Inlezen {0} van {1} bestanden gereed. Gesorteerd op {2}{3}", i.ToString(), intAantal_Entries.ToString(), strSortOrder, IIf(chkDateFrom_Archief.IsChecked, String.Format(". {0} bestand gevonden met datum vanaf {1} ", i.ToString(), datePicker_Archief_From.Text), ""))
                End If

            ElseIf intAantal_Entries > 0 Then
                If i > 1 Then
                    lblStatusbar_CurrentStatus.Content = String.Format("Inlezen {0} van {1} bestand gereed. Gesorteerd op {2}{3}", i.ToString(), intAantal_Entries.ToString(), strSortOrder, IIf(chkDateFrom_Archief.IsChecked, String.Format(". {0} bestanden gevonden met datum vanaf {1} ", i.ToString(), datePicker_Archief_From.Text), ""))
                ElseIf i > 0 Then
                    lblStatusbar_CurrentStatus.Content = String.Format("Inlezen {0} van {1} bestand gereed. Gesorteerd op {2}{3}", i.ToString(), intAantal_Entries.ToString(), strSortOrder, IIf(chkDateFrom_Archief.IsChecked, String.Format(". {0} bestand gevonden met datum vanaf {1} ", i.ToString(), datePicker_Archief_From.Text), ""))
                End If

            End If

        Catch ex As Exception
            MessageBox.Show("Vul_Status_Indienen " & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        Finally
            ' Runs after success, after an error and after declining the confirmation, so the
            ' cursor and progress bar are restored in each case.
            WaitingProgressBar.Visibility = Visibility.Hidden
            WaitingProgressBar.IsIndeterminate = False
            Mouse.OverrideCursor = Cursors.Arrow
        End Try

    End Sub

End Class
