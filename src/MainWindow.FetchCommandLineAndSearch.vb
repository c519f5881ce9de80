' Reads mail for the Start tab, parses the start-up command line into operator and patient filter
' fields, and builds the patient search condition used to query patients. InlezenMail_Provider
' connects with VerbindingMaken, lists messages with BepaalBerichten, fetches each with
' BepaalBericht, and decodes it into a Request.Bericht added to CurrentBerichten_Start. Its
' Finally block always calls VerbindingVerbreken and clears mblnBezigMetLaden. ParseMijnCommand
' stores its results in m_strWhere, m_strMyCommand, m_bIsPatient_ID and CurrentOperator only after
' the whole command parses. SearchPatient_Geblokkeerd returns a SQL condition fragment, or an
' empty string when the user cancels or an error occurs.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Start"
    ''' <summary>
    ''' Connects to the mail server, downloads every message, newest first, and fills
    ''' datagridBerichten_Start one row at a time, then sorts the grid with the saved Start sort
    ''' settings. It runs on the UI thread and calls DoEvents so status text and the progress bar
    ''' repaint between steps. Errors from any step land in the Catch, which shows the message and
    ''' re-enables the connect button.
    ''' </summary>
    Private Sub InlezenMail_Provider()
        Try
            ' Wraps the progress bar's SetValue so the Dispatcher.Invoke in the message loop can
            ' push each new value at Background priority.
            Dim oUpdateProgressBarDelegate = New UpdateProgressBarDelegate(AddressOf WaitingProgressBar.SetValue)
            Dim intInvoer As Integer = 0
            Dim intAantalBerichtenOpmeker As Integer = 0

            ' The wait cursor stays in place until the Finally block sets it back to the arrow, on
            ' success or failure.
            Mouse.OverrideCursor = Cursors.Wait

            ' The grid is hidden and rebound to CurrentBerichten_Start, so it shows only what the
            ' collection already holds until the first new message is added and the grid is made
            ' visible again.
            datagridBerichten_Start.Visibility = Windows.Visibility.Hidden
            datagridBerichten_Start.ItemsSource = Nothing
            datagridBerichten_Start.ItemsSource = CurrentBerichten_Start
            datagridBerichten_Start.Items.Refresh()

            txtBerichten_Start.Text = "Verbinding maken met server..."
            txtBerichten_Start.Visibility = Windows.Visibility.Visible
            lblStatusbar_CurrentStatus.Content = "Verbinden met " & txtMailServer.Text

            'Make progressbar visible and set max to run completely
            WaitingProgressBar.Visibility = Windows.Visibility.Visible
            ' Three coarse steps cover this phase: start, credentials resolved, and connection
            ' made. The range is reset once the message count is known.
            WaitingProgressBar.Maximum = 3
            WaitingProgressBar.Minimum = 1
            WaitingProgressBar.Value = 1
            DoEvents()

            ' The Start tab's operator is only read when a credential field is empty. If nothing is selected,
            ' that read throws and the Catch shows the message.
            Dim oBehandelaar = DirectCast(Me.cboOperators_Start.SelectedValue, Request.Behandelaar)
            Dim strMailServer As String = txtMailServer.Text
            Dim strGebruikersNaam As String = String.Empty
            Dim strWachtwoord As String = String.Empty
            ' A user name typed on the Start tab takes precedence. Otherwise the selected
            ' operator's ZorgMail value is used.
            If txtGebruikersNaam.Text.Trim <> "" Then
                strGebruikersNaam = txtGebruikersNaam.Text.Trim()
            Else
                strGebruikersNaam = oBehandelaar.ZorgMail
            End If

            ' The password comes from the first non-blank source in this order: the plain text
            ' box, the password box, then the operator's Hosted_Mail_Key. If all three are
            ' missing, an empty string is sent.
            If txtWachtwoord.Text.Trim <> "" Then
                strWachtwoord = txtWachtwoord.Text.Trim
            Else
                If passwordBoxWachtwoord.Password.Trim <> "" Then
                    strWachtwoord = passwordBoxWachtwoord.Password.Trim
                Else
                    If oBehandelaar.Hosted_Mail_Key IsNot Nothing Then
                        strWachtwoord = oBehandelaar.Hosted_Mail_Key
                    End If
                End If
            End If

            WaitingProgressBar.Value = WaitingProgressBar.Value + 1
            DoEvents()

            ' Further steps run only if VerbindingMaken reports success. On failure, only the
            ' Finally block runs, and the connect button keeps its current state.
            Dim blnStart As Boolean = VerbindingMaken(strMailServer, strGebruikersNaam, strWachtwoord)
            If blnStart Then
                Me.btnStart_VerbindingMaken.IsEnabled = Not blnStart

                lblStatusbar_CurrentStatus.Content = "Verbinden met " & txtMailServer.Text & " gereed"
                txtBerichten_Start.Text = "Verbinding maken met server... toegang verleend... berichten ophalen..."
                WaitingProgressBar.Value = WaitingProgressBar.Value + 1
                DoEvents()

                Dim lstBerichtKenmerk As List(Of Request.BerichtKenmerk)
                ' Marks a load in progress. The Finally block clears it, so it cannot stay set
                ' after an exception.
                mblnBezigMetLaden = True
                lstBerichtKenmerk = BepaalBerichten()
                If lstBerichtKenmerk IsNot Nothing Then
                    lblStatusbar_CurrentStatus.Content = "Verbinden met " & txtMailServer.Text & " gereed"
                    txtBerichten_Start.Text = "Verbinding maken met server... toegang verleend... berichten zijn opgehaald..."

                    'Reverse order so newest message comes first
                    lstBerichtKenmerk = lstBerichtKenmerk.OrderByDescending(Function(p) p.BerichtID).ToList()
                    ' Sorting descending by BerichtID puts the highest ID first. The grid is
                    ' re-sorted after the loop anyway.
                    intAantalBerichtenOpmeker = lstBerichtKenmerk.Count
                    ' With N messages the range becomes 1 to N+1. The Value of 0 is below the
                    ' minimum, so WPF clamps it to 1, and each message then adds one step.
                    WaitingProgressBar.Maximum = intAantalBerichtenOpmeker + 1
                    WaitingProgressBar.Minimum = 1
                    WaitingProgressBar.Value = 0
                    DoEvents()

                    For Each oBerichtKenmerk As Request.BerichtKenmerk In lstBerichtKenmerk
                        intInvoer = intInvoer + 1
                        ' Fetches the full raw text of one message by its number. That text is
                        ' kept as Mail_Raw on the Bericht and also fed to the decoder.
                        Dim strBericht As String = BepaalBericht(oBerichtKenmerk.BerichtNummer)

                        Dim EmailMessage_Temp As New Request.EmailMessage

                        EmailMessage_Temp.m_SourceCode = strBericht
                        EmailMessage_Temp.m_UniqueID = oBerichtKenmerk.BerichtID
                        ' DecodeMail fills Subject, From, To, Body, BodyHTML, Date, Priority, Cc
                        ' and Attachments, which are read below.
                        EmailMessage_Temp.DecodeMail(False)

                        lblStatusbar_CurrentStatus.Content = String.Format("Bericht {0} van {1} berichten ontvangen. Afzender: {2}", intInvoer.ToString(), intAantalBerichtenOpmeker.ToString(), EmailMessage_Temp.From.ToString)

                        WaitingProgressBar.Value = WaitingProgressBar.Value + 1
                        ' Invoking at Background priority makes the dispatcher process
                        ' higher-priority pending work, such as rendering, before returning. This
                        ' lets the bar repaint inside this tight loop.
                        Dispatcher.Invoke(
                                      oUpdateProgressBarDelegate,
                                      Windows.Threading.DispatcherPriority.Background,
                                      New Object() {Windows.Controls.Primitives.RangeBase.ValueProperty,
                                                       WaitingProgressBar.Value}
                                     )

                        Dim strOnderwerp As String = EmailMessage_Temp.Subject
                        Dim strVan As String = EmailMessage_Temp.From
                        Dim strAan As String = EmailMessage_Temp.To
                        Dim strBody As String = EmailMessage_Temp.Body
                        Dim strBodyHTML As String = EmailMessage_Temp.BodyHTML
                        Dim datEMailDate As Date = EmailMessage_Temp.Date

                        ' blnIsAttachment and iAttachmentAantal count only attachments not
                        ' referenced from the HTML body. oAttachmentsList receives every non-.eml
                        ' attachment, inline ones included.
                        Dim blnIsAttachment As Boolean = False
                        Dim oAttachmentsList As ObjectModel.ObservableCollection(Of Request.Bericht_Attachment) = New ObjectModel.ObservableCollection(Of Request.Bericht_Attachment)

                        Dim strAttachment As String = String.Empty
                        Dim iAttachmentAantal As Integer = 0
                        Dim ePriority As Request.EmailMessage.MailPriority = EmailMessage_Temp.Priority
                        Dim strCc As String = EmailMessage_Temp.Cc

                        Dim blnNotDelivered As Boolean = False
                        Dim strNotDelivered_Text As String = String.Empty


                        'Steek alle bijlages in attachments. Maak kenmerk attachments aan.
                        If EmailMessage_Temp.Attachments.Count <> 0 Then
                            For Each oAttachmentsItem As Request.MailAttachment In EmailMessage_Temp.Attachments
                                Dim blnIsInline As Boolean = False

                                ' An attachment counts as inline when its ContentID text occurs
                                ' anywhere in the HTML body. Without an HTML body or a ContentID
                                ' it is treated as a real attachment.
                                If EmailMessage_Temp.BodyHTML IsNot Nothing Then
                                    Dim strMailBodyHTML As String = EmailMessage_Temp.BodyHTML
                                    If oAttachmentsItem.m_ContentID IsNot Nothing Then
                                        If strMailBodyHTML.IndexOf(oAttachmentsItem.m_ContentID) > -1 Then blnIsInline = True
                                    End If
                                End If

                                ' Any file name containing ".eml" marks the message as not
                                ' delivered and copies the subject into strNotDelivered_Text. That
                                ' attachment is left out of the attachment list.
                                If InStr(oAttachmentsItem.FileName, ".eml") <> 0 Then
                                    blnNotDelivered = True
                                    strNotDelivered_Text = strOnderwerp
                                    'Bijlage: "Message delivery failed", verwijderen, toon een andere boodschap.
                                Else
                                    ' Only file name and content are copied into the
                                    ' Bericht_Attachment. Inline images are still stored so the
                                    ' HTML body can use them.
                                    Dim oAttachment As New Request.Bericht_Attachment With {.Attachment = oAttachmentsItem.FileName,
                                                                                                .Content = oAttachmentsItem.Content}
                                    oAttachmentsList.Add(oAttachment)

                                    ' Only non-inline files appear in the visible attachment text
                                    ' and count. For example, a logo plus a PDF gives a count of 1
                                    ' and a text holding only the PDF name.
                                    If Not blnIsInline Then
                                        blnIsAttachment = True
                                        strAttachment &= oAttachmentsItem.FileName & Environment.NewLine
                                        iAttachmentAantal += 1
                                    End If
                                End If
                            Next
                        End If
                        ' Removes the trailing line break left by the last appended file name.
                        ' With no attachments, the text stays empty.
                        strAttachment = strAttachment.TrimEnd(Environment.NewLine.ToCharArray)

                        ' Gelezen starts as False for every downloaded message. BerichtNummer and
                        ' BerichtID come from the list entry, not from the decoded mail.
                        CurrentBericht = New Request.Bericht With {.NotDelivered_Text = strNotDelivered_Text,
                                                                    .NotDelivered = blnNotDelivered,
                                                                   .IsAttachment = blnIsAttachment,
                                                                   .Van = strVan,
                                                                   .Aan = strAan,
                                                                   .Onderwerp = strOnderwerp,
                                                                   .BerichtNummer = oBerichtKenmerk.BerichtNummer,
                                                                   .BerichtID = oBerichtKenmerk.BerichtID,
                                                                   .EMailDate = datEMailDate,
                                                                   .Body = strBody,
                                                                   .BodyHTML = strBodyHTML,
                                                                   .Attachments = oAttachmentsList,
                                                                   .Attachment = strAttachment,
                                                                   .Priority = ePriority,
                                                                   .Cc = strCc,
                                                                   .Mail_Raw = strBericht,
                                                                   .AttachmentAantal = iAttachmentAantal,
                                                                   .Gelezen = False}

                        ' CurrentBericht is overwritten for each message, so after the loop it
                        ' holds the last message added.
                        CurrentBerichten_Start.Add(CurrentBericht)

                        'Empty temporary variable
                        EmailMessage_Temp = Nothing

                        ' The grid is rebound and refreshed after every message so rows appear
                        ' while downloading, and it scrolls to the row just added.
                        With datagridBerichten_Start
                            .ItemsSource = Nothing
                            .ItemsSource = CurrentBerichten_Start
                            .Items.Refresh()
                            .Visibility = Windows.Visibility.Visible
                            .BringIntoView()
                            .UpdateLayout()
                            .ScrollIntoView(CurrentBericht)
                            .GridLinesVisibility = DataGridGridLinesVisibility.All
                        End With

                        txtBerichten_Start.Text = ""
                        txtBerichten_Start.Visibility = Windows.Visibility.Hidden
                    Next

                    ' This placeholder text appears in the status bar only until the real sort
                    ' description is built below.
                    Dim strSortPropertyName As String = "verzenddatum"

                    With datagridBerichten_Start
                        lblStatusbar_CurrentStatus.Content = String.Format("Gereed. {0} van {1} berichten ontvangen. Sorteren op {2}", intInvoer.ToString(), intAantalBerichtenOpmeker.ToString(), strSortPropertyName)
                        DoEvents()
                        .ItemsSource = Nothing
                        .ItemsSource = CurrentBerichten_Start
                        If CurrentBerichten_Start.Count > 0 Then
                            ' Builds the readable sort description. For example, EMailDate with
                            ' Ascending gives 'verzonden' oplopend, and Van with Descending gives
                            ' 'van' aflopend. Any direction other than Ascending is shown as
                            ' aflopend.
                            strSortPropertyName = CStr(IIf(Sort_PropertyName_Start.Trim = "EMailDate", "'verzonden", "'" & Sort_PropertyName_Start.Trim)).ToLower & "' " & CStr(IIf(Sort_Direction_Start.Trim = "Ascending", "oplopend", "aflopend"))
                            lblStatusbar_CurrentStatus.Content = String.Format("Gereed. {0} van {1} berichten ontvangen. Sorteren op {2}", intInvoer.ToString(), intAantalBerichtenOpmeker.ToString(), strSortPropertyName)
                            DoEvents()

                            ' Applies the saved Start column and direction to the grid, so rows
                            ' follow that sort rather than the download order.
                            SetSortingDatagrid(datagridBerichten_Start, Sort_Direction_Start.Trim, Sort_PropertyName_Start.Trim)
                            .Items.Refresh()
                            .Visibility = Windows.Visibility.Visible
                            .BringIntoView()
                            .UpdateLayout()
                            ' Reads the first row after sorting. The Count check above ensures
                            ' Items(0) exists.
                            Dim oBerichtTemp As Request.Bericht = CType(datagridBerichten_Start.Items(0), Request.Bericht)
                            .ScrollIntoView(oBerichtTemp)
                            .GridLinesVisibility = DataGridGridLinesVisibility.All

                            txtBerichten_Start.Text = ""
                            txtBerichten_Start.Visibility = Windows.Visibility.Hidden

                            lblStatusbar_CurrentStatus.Content = String.Format("Gereed. {0} van {1} berichten ontvangen. Gesorteerd op {2}", intInvoer.ToString(), intAantalBerichtenOpmeker.ToString(), strSortPropertyName)
                        Else
                            ' All messages were listed but none were added, so the grid is hidden
                            ' and a no-messages text is shown instead.
                            .Visibility = Windows.Visibility.Hidden
                            txtBerichten_Start.Text = "Er zijn geen berichten gevonden."
                            txtBerichten_Start.Visibility = Windows.Visibility.Visible
                            lblStatusbar_CurrentStatus.Content = "Er zijn geen berichten gevonden"
                        End If
                    End With
                Else
                    ' BepaalBerichten returned Nothing. The connection had already succeeded, so
                    ' this is reported as having no messages rather than as an error.
                    txtBerichten_Start.Text = "Verbinding maken met server... toegang verleend... geen berichten"
                    lblStatusbar_CurrentStatus.Content = "Er zijn geen berichten gevonden"
                    DoEvents()
                End If
                ' Reached only after a successful connection, so the reconnect button is enabled
                ' only then.
                Me.btnStart_VerbindingOpnieuwMaken.IsEnabled = blnStart
            End If

        Catch ex As Exception
            ' Every failure, including a missing operator selection or a decoding error, ends here
            ' with the exception text.
            MsgBox(ex.Message, vbInformation, "MeldaVik")
            lblStatusbar_CurrentStatus.Content = "Mail ophalen niet gelukt"
            Me.btnStart_VerbindingMaken.IsEnabled = True
        Finally
            ' Runs on success, failure and the no-connection path alike, so the server connection
            ' is always closed and the progress bar, cursor and loading flag are reset.
            VerbindingVerbreken()
            WaitingProgressBar.Visibility = Windows.Visibility.Hidden
            WaitingProgressBar.IsIndeterminate = False
            Mouse.OverrideCursor = Cursors.Arrow
            mblnBezigMetLaden = False
        End Try
    End Sub


    ''' <summary>
    ''' Parses the application's command text into an operator ID and a patient filter. The expected
    ''' shape is text ending in "]", then "(id)", then optional space-separated patient numbers or
    ''' "-decl". Text without "]" or with nothing at all ends the application. Other parse failures
    ''' show a message and return without changing state.
    ''' </summary>
    Friend Sub ParseMijnCommand(ByVal bNextInstance As Boolean)
        If bNextInstance Then
            If MessageBox.Show("Tweede instantie openen en oude gegevens verwijderen?", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK) = MessageBoxResult.No Then
                Exit Sub
            End If
        End If

        ' The command is read twice, once to keep and once to test for blank. Both readings are
        ' trimmed the same way.
        Dim strCommand As String = Trim(My.Application.MijnCommand.ToString)
        Dim strOnvoldoende As String = "Geen geldig patiëntnummer bij opstarten." & Environment.NewLine & Environment.NewLine &
                                       ApplicationTitle & " is alleen op te starten vanuit MeldaVik."
        If Trim(My.Application.MijnCommand.ToString) <> "" Then
            ' Everything up to and including the first "]" is dropped. Without a "]", the settings
            ' menu is disabled and the application stops at the End statement after the message.
            Dim iPos As Integer = strCommand.IndexOf("]")
            If iPos > -1 Then
                strCommand = Trim(strCommand.Substring(iPos + 1))
            Else
                RibbonApplicationMenuMenuItem_Settings.IsEnabled = False
                MessageBox.Show(strOnvoldoende, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                End
            End If
        Else
            RibbonApplicationMenuMenuItem_Settings.IsEnabled = False
            MessageBox.Show(strOnvoldoende, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            End
        End If

        ' Assigning Nothing to an Integer gives 0. That value stays if no closing parenthesis
        ' follows the "(".
        Dim iBehandelaarID As Integer = Nothing
        Dim strWhere As String = String.Empty
        Dim blnIsPatient_ID As Boolean = False
        Try
            If strCommand.Trim <> "" Then
                ' For example, "[x] (5) 100 200" becomes "(5) 100 200" after the "]" step, then
                ' "5) 100 200" here.
                Dim iPos As Integer = strCommand.IndexOf("(")
                If iPos > -1 Then
                    strCommand = Trim(strCommand.Substring(iPos + 1))

                    iPos = strCommand.IndexOf(")")
                    If iPos > -1 Then
                        ' Takes the text before ")" as the operator ID. A non-numeric value makes
                        ' CInt throw, and the Catch shows the startup message.
                        iBehandelaarID = CInt(strCommand.Substring(0, iPos).Trim)
                        strCommand = Trim(strCommand.Substring(iPos + 1))
                        ' When "-decl" appears in the remainder, strWhere stays empty and
                        ' blnIsPatient_ID stays False.
                        If InStr(strCommand, "-decl") = 0 Then
                            strWhere = strCommand
                            ' No patient numbers after the operator gives the condition value "0".
                            If strWhere = "" Then
                                strWhere = "0"
                            Else
                                Dim lstPatientIDs As New List(Of String)
                                ' Each space-separated token must parse as a whole number in the
                                ' invariant culture. Any other token throws and is handled by the
                                ' Catch. Re-formatting drops signs and leading zeros, so "007"
                                ' becomes "7".
                                For Each strPatientID As String In strWhere.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                                    lstPatientIDs.Add(Long.Parse(strPatientID, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
                                Next
                                ' Joins the numbers into one chained comparison. For example, "100
                                ' 200" becomes "100 Or Patient.Patient_ID = 200", which assumes
                                ' the caller prefixes the first "Patient.Patient_ID =".
                                strWhere = String.Join(" Or Patient.Patient_ID = ", lstPatientIDs)
                            End If
                            ' True whenever patient numbers followed the operator ID. This is set
                            ' on the same path as strWhere.
                            blnIsPatient_ID = strCommand <> ""
                        End If
                    End If
                Else
                    ' A command with "]" but no "(" is rejected without closing the application,
                    ' unlike the missing "]" case above.
                    MessageBox.Show(strOnvoldoende, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                    Exit Sub
                End If
            Else
                MessageBox.Show(strOnvoldoende, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                Exit Sub
            End If
        Catch ex As Exception
            MessageBox.Show(strOnvoldoende, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            Exit Sub
        End Try

        ' These assignments run only after a complete parse, so a rejected command leaves the
        ' previous operator and filter values in place.
        CurrentOperator = iBehandelaarID
        SetDataOperator()
        m_strWhere = strWhere
        m_strMyCommand = strCommand
        m_bIsPatient_ID = blnIsPatient_ID
    End Sub

    ''' <summary>
    ''' Turns the patient filter and postal code boxes into a SQL condition with a trailing ORDER BY
    ''' in some branches. The input is read as a birth date, a name or chip card prefix, a postal
    ''' code, a national number or a patient number, in that order of tests. Access and SQL Server
    ''' get different date and arithmetic syntax. An empty return means the user cancelled, the
    ''' input was rejected, or an exception occurred.
    ''' </summary>
    Private Function SearchPatient_Geblokkeerd(ByVal bRetry As Boolean) As String
        Try
            Dim strSql As String = String.Empty
            Dim strTab_Gepatient_Tel_Naam As String = txtZoekenPatient_Filter.Text.Trim
            Dim strTab_Gepatient_PC As String = txtZoekenPatient_PostalCode.Text.Trim
            ' The date test comes first, so input such as "01-02-2000" is never treated as a
            ' patient number.
            Dim blnIsDate As Boolean = IsDate(strTab_Gepatient_Tel_naam)

            'Test if a date
            If blnIsDate Then
                'Put date in SHORT_DATE_FORMAT for userzscreen.
                Dim SHORT_DATE_FORMAT As String = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern
                txtZoekenPatient_Filter.Text = Format(CDate(strTab_Gepatient_Tel_naam), SHORT_DATE_FORMAT)

                'Build query. Birthdate is always in "MM-dd-yyyy" format independent of localization
                strTab_Gepatient_Tel_naam = Format(CDate(strTab_Gepatient_Tel_naam), "MM-dd-yyyy")
                ' Access needs the date between # signs, while SQL Server takes it as a quoted
                ' string.
                If Not IsSQLServer Then
                    strSql &= "Patient.BirthDate = #" & strTab_Gepatient_Tel_naam & "#"
                Else
                    strSql &= "Patient.BirthDate = '" & strTab_Gepatient_Tel_naam & "'"
                End If

                strSql &= "AND Patient.Debtor = Debtor.Patient_ID "
            Else
                ' Val reads only a leading number. Names such as "Jansen" give 0 and enter the
                ' name branch, while "5300Ter" gives 5300 and goes to the numeric and postal code
                ' branch. The name branch also requires an empty postal code box.
                If Val(strTab_Gepatient_Tel_naam) = 0 And txtZoekenPatient_PostalCode.Text.Trim() = "" Then

                    ' An empty filter with an empty postal code returns no condition.
                    If strTab_Gepatient_Tel_naam = "" Then
                        strTab_Gepatient_Tel_naam = txtZoekenPatient_PostalCode.Text.Trim()
                        Return ""
                    End If

                    Dim blnNumber As Boolean = False
                    'Assume that patient name is searched
                    txtZoekenPatient_Filter.Text = strTab_Gepatient_Tel_naam

                    'Test if first 3 characters are a pc-number. If so, this is search for pc-number: i.e. 5300Ter
                    blnNumber = False
                    ' Reached only when Val is 0, so the text does not start with a number. For
                    ' example, "ABC1234" has the digit 1 in fourth place and becomes a chip card
                    ' number prefix search.
                    If Len(strTab_Gepatient_Tel_naam) > 3 Then
                        If IsNumeric(Mid(strTab_Gepatient_Tel_naam, 4, 1)) Then blnNumber = True
                    End If

                    If blnNumber Then
                        ' Chip card numbers are matched uppercased as a prefix, with single quotes
                        ' doubled.
                        strSql &= "(Patient.Invoice_ChipCard_Number LIKE '" & Replace(UCase(strTab_Gepatient_Tel_naam), "'", "''") & "%')"
                    Else
                        Dim strTempSearch As String = txtZoekenPatient_Filter.Text.Trim

                        'Put 'Van de' at the end: 'Van den Mooter' becomes: 'Mooter Van den '
                        strTempSearch = PlacePreFixAtTheEnd(strTempSearch)

                        'Replace ' by '' for use in SQL string and Access
                        If InStr(strTempSearch, "'") <> 0 Then
                            strTempSearch = Replace(strTempSearch, "'", "''")
                        End If

                        ' A retry search matches the name anywhere in the last name, while a first
                        ' search, the Else branch, matches only from the start.
                        If bRetry Then
                            Dim blnIsCapitaizedLetter As Boolean = IsCapitalized(strTempSearch)

                            If InStr(strTempSearch, ",") <> 0 Then
                                ' Drops the last comma and everything after it. A comma at the
                                ' very start leaves an empty text.
                                Dim iPos As Integer = strTempSearch.LastIndexOf(",")
                                strTempSearch = strTempSearch.Substring(0, iPos)
                            End If

                            ' Lowercase input with a space asks the user before widening the
                            ' search, and Cancel returns an empty condition. Without a space, the
                            ' text is treated as capitalized and searched as is.
                            If Not blnIsCapitaizedLetter Then
                                If InStr(strTempSearch, " ") <> 0 Then
                                    If MessageBox.Show("Er is geen hoofdletter voor de achternaam ingevuld, terwijl er wel een spatie in de naam voorkomt." & Environment.NewLine & Environment.NewLine &
                                                       "Zoeken op het voorkomen van de naam in alle achternamen?", ApplicationTitle, MessageBoxButton.OKCancel, MessageBoxImage.Information, MessageBoxResult.Cancel) = MessageBoxResult.OK Then
                                    Else
                                        Return ""
                                    End If
                                Else
                                    blnIsCapitaizedLetter = True
                                End If
                            End If

                            If Not blnIsCapitaizedLetter Then
                                ' Keeps the text after the first space. For example, "van jansen"
                                ' becomes "jansen", which is matched anywhere in the last name.
                                strTempSearch = Trim(Microsoft.VisualBasic.Right(strTempSearch, Len(strTempSearch) - InStr(strTempSearch, " ")))
                                ' Text ending in a space becomes a single-space contains search.
                                ' Results shorter than three characters are matched only as a
                                ' prefix to avoid very broad matches.
                                If strTempSearch = "" Then
                                    strTempSearch = " "
                                    strSql &= "Patient.LastName LIKE '%" & strTempSearch & "%'"
                                ElseIf Len(strTempSearch) < 3 Then
                                    strSql &= "Patient.LastName LIKE '" & strTempSearch & "%'"
                                Else
                                    strSql &= "Patient.LastName LIKE '%" & strTempSearch & "%'"
                                End If
                            Else
                                ' The partner's last name is added as an OR alternative only when
                                ' the name-partner box is checked. The outer parentheses keep the
                                ' OR grouped.
                                strSql &= "((Patient.LastName LIKE '%" & strTempSearch & "%')"

                                If chkTab_Geblokkeerd_Group_Selectie_NamePartner.IsChecked Then
                                    strSql &= " OR "
                                    strSql &= "(Patient.LastName_Partner LIKE '%" & strTempSearch & "%'))"
                                Else
                                    strSql &= ")"
                                End If
                            End If
                        Else
                            ' A first search matches the last name, and optionally the partner's
                            ' last name, from the start.
                            strSql &= "((Patient.LastName LIKE '" & strTempSearch & "%')"

                            If chkTab_Geblokkeerd_Group_Selectie_NamePartner.IsChecked Then
                                strSql &= " OR "
                                strSql &= "(Patient.LastName_Partner LIKE '" & strTempSearch & "%'))"
                            Else
                                strSql &= ")"
                            End If
                        End If
                    End If

                    strSql &= "AND Patient.Debtor = Debtor.Patient_ID "

                    ' Uses the raw filter length. A one-letter search sorts only by last name, and
                    ' longer input sorts by address first.
                    If strTab_Gepatient_Tel_naam.Length = 1 Then
                        strSql &= " ORDER BY Patient.LastName"
                    Else
                        strSql &= " ORDER BY Patient.Address, Patient.LastName "
                    End If
                Else
                    Dim blnPC As Boolean = False
                    ' Each of the first four characters overwrites blnPC, so the fourth decides
                    ' it. A digit after position four clears it. For example, "3450PJ" counts as a
                    ' postal code, while "34501" and "3a" do not.
                    If strTab_Gepatient_PC <> "" Then
                        'Test if something other than a number is entered in postal code
                        For iTel = 1 To Len(strTab_Gepatient_PC)
                            Select Case iTel
                                Case 1 To 4
                                    If IsNumeric(Mid(strTab_Gepatient_PC, iTel, 1)) Then
                                        blnPC = True
                                    Else
                                        blnPC = False
                                    End If

                                Case Else
                                    If IsNumeric(Mid(strTab_Gepatient_PC, iTel, 1)) Then
                                        blnPC = False
                                    End If
                            End Select
                        Next
                        If blnPC Then
                            ' A postal code shorter than four characters asks for confirmation
                            ' because the search may be slow. Cancel returns an empty condition.
                            If blnPC And Len(strTab_Gepatient_PC) < 4 Then
                                If MessageBox.Show("Postcode niet volledig." & vbNewLine & _
                                                       vbNewLine & _
                                                       "Zoeken kan lang duren." & vbNewLine & _
                                                       vbNewLine, _
                                                   ApplicationTitle, MessageBoxButton.OKCancel, MessageBoxImage.Information, MessageBoxResult.Cancel) = MessageBoxResult.OK Then
                                    strSql &= "(Patient.PostalCode LIKE '" & Replace(strTab_Gepatient_PC, "'", "''") & "%')"
                                Else
                                    Return ""
                                End If
                            ElseIf Len(strTab_Gepatient_PC) < 5 Then
                                ' Exactly four characters match anywhere in the postal code. Six
                                ' characters get a space inserted, so "3450PJ" is compared with
                                ' "3450 PJ".
                                strSql &= "(Patient.PostalCode LIKE '%" & Replace(strTab_Gepatient_PC, "'", "''") & "%')"
                            ElseIf Len(strTab_Gepatient_PC) = 6 Then
                                'Add space
                                strTab_Gepatient_PC = Mid(strTab_Gepatient_PC, 1, 4) & " " & Mid(strTab_Gepatient_PC, 5)
                                strSql &= "(Patient.PostalCode = '" & Replace(strTab_Gepatient_PC, "'", "''") & "')"
                            Else
                                'Give posibilty to search for 3450 and 3450 PJ
                                strSql &= "((Patient.PostalCode LIKE '" & Replace(strTab_Gepatient_PC, "'", "''") & "%')"
                                ' For a length of five or seven or more, both the typed form and
                                ' the form with a space after the fourth character are matched as
                                ' prefixes.
                                strSql &= " OR "
                                'Add space
                                strTab_Gepatient_PC = Mid(strTab_Gepatient_PC, 1, 4) & " " & Mid(strTab_Gepatient_PC, 5)
                                strSql &= "(Patient.PostalCode LIKE '" & Replace(strTab_Gepatient_PC, "'", "''") & "%'))"
                            End If

                            'Paste Patient.Debtor = Debtor.Patient_ID for correct sorting (When Left Join is there (not Inner Join)
                            strSql &= "AND Patient.Debtor = Debtor.Patient_ID "
                            ' Postal code results are ordered by postal code, and the patient
                            ' number branch below is skipped.
                            strSql &= " ORDER BY Patient.PostalCode"
                        End If
                    End If

                    If blnPC = False Then
                        ' Taken when the filter length is neither 6 nor 7, or it contains ?, - or
                        ' *. A 6 or 7 character filter without those characters drops to the Else
                        ' branch and is compared directly as a patient ID.
                        If blnPC = False And (((Len(strTab_Gepatient_Tel_naam) <> 6 And Len(strTab_Gepatient_Tel_naam) <> 7) _
                                             Or InStr(strTab_Gepatient_Tel_naam, "?") _
                                             Or InStr(strTab_Gepatient_Tel_naam, "-") _
                                             Or InStr(strTab_Gepatient_Tel_naam, "*")) <> 0) Then

                            ' Nine characters are compared with the Sofi number field as one whole
                            ' value.
                            If Len(strTab_Gepatient_Tel_naam) = 9 Then
                                'Nationaal Nummer zonder koppelteken
                                'Put 0-sign in front of number
                                strTab_Gepatient_Tel_naam = Format$(strTab_Gepatient_Tel_naam, "000000000") 'Add 0-sign
                                strSql &= "Patient.Invoice_Sofi_Number = '" & Replace(strTab_Gepatient_Tel_naam, "'", "''") & "' "
                            ElseIf Len(strTab_Gepatient_Tel_naam) < 8 Then
                                ' For up to seven characters with wildcards, the ?, - and * signs
                                ' are removed and the rest is used to match the patient ID divided
                                ' by ten.
                                If _
                                    (InStr(strTab_Gepatient_Tel_naam, "?") _
                                    Or InStr(strTab_Gepatient_Tel_naam, "-") _
                                    Or InStr(strTab_Gepatient_Tel_naam, "*")) <> 0 Then
                                    'If searching and patient ID must be 5 digits: (patient_id - 10000*xx)/10 = YY: search in db for 12345 * / 10 = 01234: 100xx10yy
                                    'Remove ?'s, -'s and *'s
                                    strTab_Gepatient_Tel_naam = Replace(strTab_Gepatient_Tel_naam, "?", "")
                                    strTab_Gepatient_Tel_naam = Replace(strTab_Gepatient_Tel_naam, "-", "")
                                    strTab_Gepatient_Tel_naam = Replace(strTab_Gepatient_Tel_naam, "*", "")

                                    'Add zeroeos if necessary
                                    strTab_Gepatient_Tel_naam = Format$(strTab_Gepatient_Tel_naam, "00000")

                                    If Not IsSQLServer Then
                                        ' For example, "1234-" leaves 1234, which gives
                                        ' (Patient_ID MOD 100000) \ 10 = 1234 and matches ID
                                        ' 512345. A value of 10000 or more compares the whole ID
                                        ' divided by ten.
                                        If Val(strTab_Gepatient_Tel_naam) < 10000 Then
                                            strSql &= "((Patient.Patient_ID MOD 100000) \ 10  = " & Val(strTab_Gepatient_Tel_naam)
                                        Else
                                            strSql &= "(Patient.Patient_ID \ 10 = " & Val(strTab_Gepatient_Tel_naam)
                                        End If
                                    Else
                                        If Val(strTab_Gepatient_Tel_naam) < 10000 Then
                                            strSql &= "((Patient.Patient_ID % 100000) / 10  = " & Val(strTab_Gepatient_Tel_naam)
                                        Else
                                            strSql &= "(Patient.Patient_ID / 10 = " & Val(strTab_Gepatient_Tel_naam)
                                        End If
                                    End If

                                    strSql &= ") "
                                Else
                                    ' Without wildcards, and with a length other than 6 or 7, the
                                    ' value is compared with the last five digits of the patient
                                    ' ID.
                                    strTab_Gepatient_Tel_naam = Format$(strTab_Gepatient_Tel_naam, "00000")
                                    If Not IsSQLServer Then
                                        strSql &= "Patient.Patient_ID MOD 100000 = " & Val(strTab_Gepatient_Tel_naam)
                                    Else
                                        strSql &= "Patient.Patient_ID % 100000 = " & Val(strTab_Gepatient_Tel_naam)
                                    End If
                                End If
                            Else
                                ' Reached for eight characters or ten or more without a postal
                                ' code match. The message adds an invalid-date note when the text
                                ' contains "-" or "/".
                                Dim strError As String = "De lengte van het patiëntnummer is 6 cijfers."
                                If Not blnIsDate Then
                                    If (InStr(txtZoekenPatient_Filter.Text, "-") Or InStr(txtZoekenPatient_Filter.Text, "/")) <> 0 Then
                                        strError &= vbNewLine
                                        strError &= Trim(txtZoekenPatient_Filter.Text) & " is geen geldige datum!"
                                    End If
                                End If

                                MessageBox.Show(strError,
                                                ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                                ' Rejected input returns no condition after the message.
                                Return ""
                            End If

                            'Paste Patient.Debtor = Debtor.Patient_ID for correct sorting (When Left Join is there (not Inner Join)
                            strSql &= "AND Patient.Debtor = Debtor.Patient_ID "
                        Else
                            'Use direct patient ID
                            strSql &= "Patient.Patient_ID = " & Val(txtZoekenPatient_Filter.Text) & " "
                            'Paste Patient.Debtor = Debtor.Patient_ID for correct sorting (When Left Join is there (not Inner Join)
                            strSql &= "AND Patient.Debtor = Debtor.Patient_ID "
                        End If
                    End If

                End If

            End If

            ' Every successful branch returns its own condition. If only the postal code box held
            ' text that was not a postal code, this still goes through the patient number tests
            ' using the filter box.
            Return strSql

        Catch ex As Exception
            ' Any exception while building the condition gives an empty condition, the same result
            ' as a cancelled search.
            Return ""
        Finally
            ' Runs on every exit, including the early Returns inside Try, so focus always goes
            ' back to the filter box.
            txtZoekenPatient_Filter.Focus()
        End Try
    End Function
#End Region

End Class
