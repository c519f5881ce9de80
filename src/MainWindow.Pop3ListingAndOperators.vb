' Reads mail over POP3 through a shared reader and fills the window's operator choices from the
' database. BepaalBerichten sends UIDL and turns the multi-line reply into a list of message
' number and identifier pairs; BepaalBericht sends RETR for one number and rebuilds the message
' text. Both read mobjStreamReader after BepaalAntwoord has returned the first reply line, stop at
' the lone "." terminator, and on a "-ERR" reply reset the message area through
' SetVerbindingMakenEnabled. SetDataOperator queries operators with their declarants, fills the
' shared Behandelaars list bound to three combo boxes, and sets CurrentOperator, CurrentDeclarant
' and OperatorDetails, which SetVerbindingMakenEnabled later reads through the selected operator's
' ZorgMail and Hosted_Mail_Key values.
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Windows
Imports System.Windows.Media
Imports SyteNo.ZorgMailSupportModule
Imports SyteNo.Request


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns Nothing only on a "-ERR" first line; on a missing or empty reply it returns the
    ''' empty list, and otherwise one BerichtKenmerk per listing line read before the "." terminator
    ''' or the end of the stream.
    ''' </summary>
    Public Function BepaalBerichten() As List(Of BerichtKenmerk)

        Dim lstBerichtKenmerken As List(Of BerichtKenmerk) = New List(Of BerichtKenmerk)

        ' BepaalAntwoord returns the status line; the listing lines that follow are read below
        ' straight from mobjStreamReader, so nothing else may read that stream in between.
        Dim strResult As String = BepaalAntwoord("UIDL")

        ' The previous listing is cleared before the reply is checked, so it is also gone when
        ' this call fails.
        CurrentBerichten_Start.Clear()

        ' With no reply the grid is disabled and the empty list is returned; the reading loop
        ' below is skipped.
        If strResult Is Nothing Then
            datagridBerichten_Start.IsEnabled = False
        ElseIf strResult.Length > 0 Then
            ' Replies of one or two characters skip every status check and go straight to the
            ' reading loop.
            If strResult.Length >= 3 Then
                ' A bare "+OK" of exactly three characters only updates the status bar.
                If strResult.Length = 3 Then
                    If strResult.Substring(0, 3) = "+OK" Then
                        lblStatusbar_CurrentStatus.Content = "Bepaal berichten akkkoord"
                    End If
                ElseIf strResult.Length > 3 Then
                    ' "-ERR" is tested first on longer replies; any other longer reply that starts
                    ' with "+OK", such as "+OK 2 messages", only updates the status bar.
                    If strResult.Substring(0, 4) = "-ERR" Then
                        datagridBerichten_Start.DataContext = Nothing
                        datagridBerichten_Start.Visibility = Windows.Visibility.Hidden
                        txtBerichten_Start.Visibility = Windows.Visibility.Visible
                        SetVerbindingMakenEnabled()
                        ' A message already in the text box, such as the one
                        ' SetVerbindingMakenEnabled writes for missing settings, is kept; this
                        ' generic text is only written into an empty box.
                        If txtBerichten_Start.Text.Trim() = "" Then
                            txtBerichten_Start.Text = "Kan geen berichten ophalen." & System.Environment.NewLine & System.Environment.NewLine & "Controleer de gebruikersnaam, het wachtwoord en de naam van de mailserver."

                        End If
                        lblStatusbar_CurrentStatus.Content = "Klik op 'Verbinding maken' om de e-mail op te vragen"
                        ' Nothing, not an empty list, tells the caller the server refused the
                        ' request.
                        Return Nothing
                    Else
                        If strResult.Length > 2 Then
                            If strResult.Substring(0, 3) = "+OK" Then
                                lblStatusbar_CurrentStatus.Content = "Bepaal berichten akkkoord"
                            End If

                        End If

                    End If
                End If
            End If

            Try
                ' The reading loop also runs when the status line was neither "+OK" nor "-ERR";
                ' the loop ends on a line holding only "." or when ReadLine returns Nothing at the
                ' end of the stream.
                Dim strRegel As String = mobjStreamReader.ReadLine()

                Do While strResult <> "."
                    If strRegel IsNot Nothing Then
                        If strRegel = "." Then
                            Exit Do
                        Else
                            ' Each listing line holds the message number and its unique identifier
                            ' separated by one space, for example "3 abc123".
                            Dim arrInfo() As String = strRegel.Split(" ")
                            ' For "3 abc123" this adds BerichtKenmerk(3, "abc123"); a line without
                            ' a space or with a non-numeric first part throws, and the Catch below
                            ' then keeps the entries read so far.
                            lstBerichtKenmerken.Add(New BerichtKenmerk(CInt(arrInfo(0)), arrInfo(1)))
                        End If
                        strRegel = mobjStreamReader.ReadLine()
                    Else
                        ' The stream ended before the "." terminator; the message shows the UIDL
                        ' status line that was received, and the loop stops with the entries
                        ' gathered until then.
                        MsgBox("Er is geen reactie van de server van ZorgMail ontvangen." & System.Environment.NewLine & System.Environment.NewLine & _
                           "Het gegeven antwoord op 'UIDL' van de server was: " & System.Environment.NewLine & System.Environment.NewLine & _
                           strResult & System.Environment.NewLine & System.Environment.NewLine & _
                           "Neem contact op met de systeembeheerder of met ZorgMail om te controleren of de systeeminstellingen juist zijn en of ZorgMail is ingesteld op het ontvangen van berichten door MeldaVik.", _
                           MsgBoxStyle.Information, "MeldaVik")
                        Exit Do
                    End If


                Loop

            Catch ex As Exception
                ' The error is shown but not rethrown, so the caller still receives the partial
                ' list.
                MsgBox(ex.Message & System.Environment.NewLine & System.Environment.NewLine & _
                       "Fout in BepaalBerichten ", _
                        MsgBoxStyle.Information, "MeldaVik")

            End Try
            ' The grid is enabled again after any reply that was not "-ERR", including one whose
            ' listing failed part way.
            datagridBerichten_Start.IsEnabled = True
        End If
        ' An empty reply string also ends here with an empty list and leaves the grid's enabled
        ' state as it was.
        Return lstBerichtKenmerken

    End Function

    ''' <summary>
    ''' Returns Nothing for a missing reply or "-ERR", an empty string for an empty reply, and
    ''' otherwise the message lines joined with line breaks, each line ending in one.
    ''' </summary>
    Public Function BepaalBericht(ByVal intBerichtNummer As Integer) As String
        Dim strResult As String
        Dim strRegel As String = ""

        Dim sbContents As New StringBuilder
        ' The number is passed as given; message numbers come from the UIDL listing that
        ' BepaalBerichten builds.
        Dim strAntwoord As String = BepaalAntwoord("RETR " & CStr(intBerichtNummer))
        ' Nothing is returned without touching the UI, unlike the "-ERR" case below, which resets
        ' the message area.
        If strAntwoord Is Nothing Then
            Return Nothing
        ElseIf strAntwoord.Length > 0 Then

            ' The status checks follow the same pattern as in BepaalBerichten: exactly "+OK", a
            ' longer "-ERR", or a longer reply starting with "+OK".
            If strAntwoord.Length = 3 Then
                If strAntwoord.Substring(0, 3) = "+OK" Then
                    lblStatusbar_CurrentStatus.Content = "BerichtNummer akkkoord"
                End If
            ElseIf strAntwoord.Length > 3 Then
                If strAntwoord.Substring(0, 4) = "-ERR" Then
                    datagridBerichten_Start.DataContext = Nothing
                    datagridBerichten_Start.Visibility = Windows.Visibility.Hidden
                    txtBerichten_Start.Visibility = Windows.Visibility.Visible
                    SetVerbindingMakenEnabled()
                    If txtBerichten_Start.Text.Trim() = "" Then
                        txtBerichten_Start.Text = "Kan geen berichten ophalen." & System.Environment.NewLine & System.Environment.NewLine & "Controleer de gebruikersnaam, het wachtwoord en de naam van de mailserver."
                    End If

                    lblStatusbar_CurrentStatus.Content = "Klik op 'Verbinding maken' om de e-mail op te vragen"
                    ' The caller gets Nothing after the grid has been hidden and the connect
                    ' button re-evaluated.
                    Return Nothing
                Else
                    If strAntwoord.Length > 2 Then
                        If strAntwoord.Substring(0, 3) = "+OK" Then
                            lblStatusbar_CurrentStatus.Content = "BerichtNummer akkkoord"
                        End If
                    End If
                End If
            End If
            ' strRegel keeps its empty start value, so the loop is ended by the Exit Do statements
            ' below: at the "." terminator or at the end of the stream.
            Do Until strRegel = "."
                ' The message body is read line by line from the same stream that carried the RETR
                ' status line.
                strResult = mobjStreamReader.ReadLine()
                ' At the end of the stream the text gathered so far is returned without a
                ' terminator check.
                If strResult Is Nothing Then
                    Exit Do
                End If
                If strResult <> "." Then
                    ' The server put one extra "." before every line that begins with ".".
                    If strResult.StartsWith(".") Then
                        ' For example the received line "..end" becomes ".end", and a line ".."
                        ' becomes ".".
                        strResult = strResult.Substring(1)
                    End If
                    ' AppendLine uses the platform line break, so the returned text does not keep
                    ' the line endings sent by the server.
                    sbContents.AppendLine(strResult)
                Else
                    Exit Do
                End If
            Loop
        End If
        ' On a reply that was not "-ERR", the text holds every line read before the terminator,
        ' possibly none.
        Return sbContents.ToString()

    End Function

    ''' <summary>
    ''' Builds one line per missing setting; any line disables connecting and shows the list, and
    ''' none enables connecting and clears the message text.
    ''' </summary>
    Private Sub SetVerbindingMakenEnabled()
        Dim strStatus As String = String.Empty

        ' For example an empty server field, a user name in the text box and an empty password
        ' with no key on the selected operator give two lines: the server line and the password
        ' line.
        If txtMailServer.Text.Trim() = "" Then
            strStatus = strStatus & "- Mailserver niet ingevuld." & System.Environment.NewLine
        End If

        ' As in InlezenMail_Provider, the operator chosen in cboOperators_Start supplies the
        ' user name (ZorgMail) and the password (Hosted_Mail_Key) when the fields are empty.
        Dim oBehandelaar = DirectCast(Me.cboOperators_Start.SelectedValue, Request.Behandelaar)
        If txtGebruikersNaam.Text.Trim() = "" AndAlso (oBehandelaar Is Nothing OrElse Trim(oBehandelaar.ZorgMail) = "") Then
            strStatus = strStatus & "- Gebruikersnaam niet ingevuld." & System.Environment.NewLine
        End If

        ' The password counts as filled when the text box, the password box or the operator's key holds
        ' non-blank text.
        If txtWachtwoord.Text.Trim() = "" AndAlso passwordBoxWachtwoord.Password.Trim() = "" AndAlso (oBehandelaar Is Nothing OrElse Trim(oBehandelaar.Hosted_Mail_Key) = "") Then
            strStatus = strStatus & "- Wachtwoord niet ingevuld." & System.Environment.NewLine
        End If
        ' The grid is hidden and the text shown only in this branch; the Else branch leaves the
        ' grid's visibility as it was.
        If strStatus.Trim() <> "" Then
            btnStart_VerbindingMaken.IsEnabled = False
            RibbonApplicationMenuMenuItem_VerbindingMaken.IsEnabled = False

            datagridBerichten_Start.Visibility = Windows.Visibility.Hidden
            txtBerichten_Start.Visibility = Windows.Visibility.Visible
            ' The message text is overwritten here, which is why BepaalBerichten and BepaalBericht
            ' only write their generic text into an empty box.
            txtBerichten_Start.Text = "Kan geen e-mail opvragen:" & System.Environment.NewLine & System.Environment.NewLine & strStatus

        Else
            btnStart_VerbindingMaken.IsEnabled = True
            RibbonApplicationMenuMenuItem_VerbindingMaken.IsEnabled = True

            ' Clearing the text lets the next "-ERR" reply write its own message into the empty
            ' box.
            txtBerichten_Start.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the operator list and the operator button for the session: either every operator
    ''' with a card for the administrator, or the one current operator, each row paired with its
    ''' declarant.
    ''' </summary>
    Private Sub SetDataOperator()
        Dim strOperatorOpen As String = String.Empty
        ' OperatorDetails is reset first, so a failure before any branch below leaves it empty.
        OperatorDetails = String.Empty
        Dim strImagePrefix As String = "tab_general_sex_both_"

        ' The button colour changes later: steel blue for an operator with a separate declarant,
        ' red when no row was found or the connection is not open.
        Me.cmdOperator.Foreground = New SolidColorBrush(Colors.SlateGray)

        Try
            ' The Start combo box is unbound before the shared list is cleared; the Archief and
            ' Delete boxes are rebound only inside the row loop below.
            Me.cboOperators_Start.ItemsSource = Nothing
            Behandelaars.Clear()

            Dim objBehandelaar As Request.Behandelaar = Nothing
            ' Value_None marks a session opened by the administrator; IsAdmin set here decides
            ' later whether credentials are read and whether the session is reset after the loop.
            If CurrentOperator = ENUM_Operator.Value_None Then
                CurrentDeclarant = 0
                strOperatorOpen = "Geopend door administrator"
                OperatorDetails = " - administrator"
                Me.stackPanelAccess2Mail_Start.Visibility = Windows.Visibility.Hidden
                Me.txtAccess2Mail_Start.Content = ""
                Me.stackPanelAccess2Mail_Archief.Visibility = Windows.Visibility.Hidden
                Me.txtAccess2Mail_Archief.Content = ""
                Me.stackPanelAccess2Mail_Delete.Visibility = Windows.Visibility.Hidden
                Me.txtAccess2Mail_Delete.Content = ""

                IsAdmin = True
            Else
                strOperatorOpen = "Behandelaar " & CurrentOperator.ToString()
                IsAdmin = False
            End If
            ' The connection is kept in the shared module and created on first use from
            ' CurrentConnection, then reused by later calls.
            If SyteNo.ZorgMailSupportModule.con Is Nothing Then
                SyteNo.ZorgMailSupportModule.con = New OleDb.OleDbConnection(CurrentConnection)
            End If
            ' State is a bit flag value; the connection is opened only when the Open bit is not
            ' set.
            If (SyteNo.ZorgMailSupportModule.con.State And ConnectionState.Open) = 0 Then
                SyteNo.ZorgMailSupportModule.con.Open()
            End If

            Dim strSql As String = String.Empty
            ' Operator and Profession each appear twice: once for the operator and once, under the
            ' Declarant and DeclarantProfession aliases, for the operator that is invoiced.
            strSql = "Select "
            strSql = strSql & "Operator.Operator_ID As Operator_ID, "
            strSql = strSql & "Operator.Title_ID As Title_ID, "
            strSql = strSql & "Declarant.Operator_ID As Declarant_ID, "
            strSql = strSql & "Declarant.ZorgMail As ZorgMail, "
            strSql = strSql & "Declarant.Hosted_Mail_Key As Hosted_Mail_Key, "
            strSql = strSql & "Profession.Description_Dutch As Profession, "
            strSql = strSql & "DeclarantProfession.Description_Dutch As DeclarantProfession, "
            strSql = strSql & "Profession.Profession_ID, "
            ' The name is initials, a space, then prefix and last name joined without a separator,
            ' trimmed at each level.
            strSql = strSql & "LTRIM(RTRIM(Operator.Initials + ' ' + LTRIM(RTRIM(LTRIM(RTRIM(Operator.Operator_Prefix + '' + Operator.LastName)))))) AS OperatorFirstAndLastName, "
            strSql = strSql & "LTRIM(RTRIM(Declarant.Initials + ' ' + LTRIM(RTRIM(LTRIM(RTRIM(Declarant.Operator_Prefix + '' + Declarant.LastName)))))) AS DeclarantFirstAndLastName, "
            ' The AGB code is the trimmed prefix followed by the trimmed code.
            strSql = strSql & "LTRIM(RTRIM(Operator.RetirementCode_PreFix)) + LTRIM(RTRIM(Operator.RetirementCode)) AS AgbOperator, "
            strSql = strSql & "LTRIM(RTRIM(Declarant.RetirementCode_PreFix)) + LTRIM(RTRIM(Declarant.RetirementCode)) AS AgbDeclarant, "
            strSql = strSql & "Operator.PracticeNumber AS AgbPraktijkOperator, "
            strSql = strSql & "Declarant.PracticeNumber AS AgbPraktijkDeclarant, "
            strSql = strSql & "Operator.InvoicePrivateOnOperator_ID, "
            strSql = strSql & "Operator.LastName "
            strSql = strSql & "FROM Operator, Operator AS Declarant, Profession, Profession AS DeclarantProfession "
            strSql = strSql & "WHERE Operator.Profession_ID = Profession.Profession_ID "
            strSql = strSql & "AND Declarant.Profession_ID = DeclarantProfession.Profession_ID "
            ' The declarant row is the operator named in InvoicePrivateOnOperator_ID when that is
            ' non-zero, otherwise the operator itself, so every operator yields at most one row
            ' per match.
            strSql = strSql & "AND (((Declarant.Operator_ID = Operator.InvoicePrivateOnOperator_ID) AND Operator.InvoicePrivateOnOperator_ID <> 0) "
            strSql = strSql & "OR ((Declarant.Operator_ID = Operator.Operator_ID) AND Operator.InvoicePrivateOnOperator_ID = 0)) "
            If SyteNo.ZorgMailSupportModule.CurrentOperator = ENUM_Operator.Value_None Then
                ' The administrator sees operators with a Card_ID from 1 to 79 and a positive ID.
                strSql = strSql & "AND (Operator.Card_ID >0 AND Operator.Card_ID < 80) AND Operator.Operator_ID > 0 "
                ' A placeholder entry with Operator_ID 0 goes first in the list, so the
                ' administrator's combo boxes start with "no choice made".
                objBehandelaar = New Request.Behandelaar() With {.CurrentImage = New System.Windows.Media.Imaging.BitmapImage(New Uri("Images/" & strImagePrefix & m_strLargeImageSource & ".ico", UriKind.Relative)), .Operator_ID = 0, .OperatorFirstAndLastName = "< geen keuze gemaakt >"}
                SyteNo.ZorgMailSupportModule.Behandelaars.Add(objBehandelaar)
            Else
                ' A named operator gets exactly their own row; no placeholder is added, and the
                ' empty Behandelaar created here is replaced for every row read.
                strSql = strSql & "AND Operator.Operator_ID = " & CStr(SyteNo.ZorgMailSupportModule.CurrentOperator) & " "
                objBehandelaar = New Request.Behandelaar()
            End If
            ' Rows arrive grouped by profession, then by operator ID, which is also the order of
            ' the combo box entries.
            strSql = strSql & "ORDER BY Profession.Profession_ID, Operator.Operator_ID"

            Dim mobjCommand As New OleDb.OleDbCommand(strSql, SyteNo.ZorgMailSupportModule.con)

            ' The query runs only when the Open bit is set; otherwise the Else branch at the end
            ' marks the button red.
            If (mobjCommand.Connection.State And ConnectionState.Open) <> 0 Then
                Dim mobjOleDbDataReader As OleDb.OleDbDataReader = mobjCommand.ExecuteReader(System.Data.CommandBehavior.Default)
                Dim bIsBehandelaar As Boolean = False
                While mobjOleDbDataReader.Read()
                    ' The label text is rebuilt for every row, so after the loop it describes the
                    ' last row read, unless the administrator reset below replaces it.
                    strOperatorOpen = ""
                    strOperatorOpen = strOperatorOpen & mobjOleDbDataReader("OperatorFirstAndLastName").ToString
                    strOperatorOpen = strOperatorOpen & ", " & mobjOleDbDataReader("Profession").ToString
                    strOperatorOpen = strOperatorOpen & " (" & mobjOleDbDataReader("Operator_ID").ToString & ") "
                    strOperatorOpen = strOperatorOpen & " - AGB " & mobjOleDbDataReader("AgbOperator").ToString
                    Dim strDeclarantMail As String = String.Empty
                    Dim strHosted_Mail_Key As String = String.Empty
                    ' This branch covers operators invoiced through a different declarant; the
                    ' Else branch covers operators who are their own declarant.
                    If CInt(mobjOleDbDataReader("InvoicePrivateOnOperator_ID")) <> 0 Then       ' een declarant wordt verondersteld
                        ' AccessValidation 0 shows the no-access panels on all three tabs, and
                        ' sets CurrentOperator to the row and CurrentDeclarant to the invoicing
                        ' operator.
                        If AccessValidation = 0 Then                                ' Geen toegang
                            strOperatorOpen = strOperatorOpen & System.Environment.NewLine
                            strOperatorOpen = strOperatorOpen & "Geen declarant, dus beperkte toegangsrechten"
                            Me.stackPanelAccess2Mail_Start.Visibility = Windows.Visibility.Visible
                            Me.stackPanelAccess2Mail_Archief.Visibility = Windows.Visibility.Visible
                            Me.stackPanelAccess2Mail_Delete.Visibility = Windows.Visibility.Visible
                            Me.txtAccess2Mail_Start.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                            Me.txtAccess2Mail_Archief.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                            Me.txtAccess2Mail_Delete.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                            CurrentOperator = CInt(mobjOleDbDataReader("Operator_ID"))
                            CurrentDeclarant = CInt(mobjOleDbDataReader("InvoicePrivateOnOperator_ID"))
                            ' In this branch the mail name and key are read only for the
                            ' administrator; a named operator gets an entry with both values
                            ' empty.
                            If IsAdmin Then
                                If mobjOleDbDataReader("ZorgMail") IsNot Nothing Then
                                    strDeclarantMail = mobjOleDbDataReader("ZorgMail").ToString()
                                    Dim intPosition = strDeclarantMail.IndexOf("@")
                                    If intPosition > -1 Then    ' strip naam van domeinen
                                        strDeclarantMail = Trim(strDeclarantMail.Substring(0, intPosition))
                                    End If

                                End If
                                If mobjOleDbDataReader("Hosted_Mail_Key") IsNot Nothing Then
                                    strHosted_Mail_Key = mobjOleDbDataReader("Hosted_Mail_Key").ToString()


                                End If
                            End If
                        ElseIf AccessValidation = 1 Then                            ' Toegang tot de declarant
                            ' AccessValidation 1 makes the operator their own current declarant,
                            ' so CurrentDeclarant holds the operator's ID rather than the
                            ' invoicing operator's.
                            CurrentOperator = CInt(mobjOleDbDataReader("Operator_ID"))
                            CurrentDeclarant = CurrentOperator
                            If mobjOleDbDataReader("ZorgMail") IsNot Nothing Then
                                strDeclarantMail = mobjOleDbDataReader("ZorgMail").ToString()

                                Dim intPosition = strDeclarantMail.IndexOf("@")
                                If intPosition > -1 Then    ' strip naam van domeinen
                                    strDeclarantMail = Trim(strDeclarantMail.Substring(0, intPosition))
                                End If

                            End If
                            If mobjOleDbDataReader("Hosted_Mail_Key") IsNot Nothing Then
                                strHosted_Mail_Key = mobjOleDbDataReader("Hosted_Mail_Key").ToString()
                            End If

                            ' The no-access panels are shown only when both the mail name and the
                            ' key are empty; either value alone hides them.
                            If strDeclarantMail = "" And strHosted_Mail_Key = "" Then
                                Me.stackPanelAccess2Mail_Start.Visibility = Windows.Visibility.Visible
                                Me.stackPanelAccess2Mail_Archief.Visibility = Windows.Visibility.Visible
                                Me.stackPanelAccess2Mail_Delete.Visibility = Windows.Visibility.Visible
                                Me.txtAccess2Mail_Start.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                                Me.txtAccess2Mail_Archief.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                                Me.txtAccess2Mail_Delete.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                            Else
                                Me.stackPanelAccess2Mail_Start.Visibility = Windows.Visibility.Hidden
                                Me.stackPanelAccess2Mail_Archief.Visibility = Windows.Visibility.Hidden
                                Me.stackPanelAccess2Mail_Delete.Visibility = Windows.Visibility.Hidden
                                Me.txtAccess2Mail_Start.Content = ""
                                Me.txtAccess2Mail_Archief.Content = ""
                                Me.txtAccess2Mail_Delete.Content = ""
                            End If

                        Else
                            ' Any other AccessValidation value clears the current operator and
                            ' declarant, while the panels still follow the declarant's mail name
                            ' and key.
                            CurrentOperator = ENUM_Operator.Value_None
                            CurrentDeclarant = 0

                            If mobjOleDbDataReader("ZorgMail") IsNot Nothing Then
                                strDeclarantMail = mobjOleDbDataReader("ZorgMail").ToString()

                                Dim intPosition = strDeclarantMail.IndexOf("@")
                                If intPosition > -1 Then    ' strip naam van domeinen
                                    strDeclarantMail = Trim(strDeclarantMail.Substring(0, intPosition))
                                End If

                            End If

                            If mobjOleDbDataReader("Hosted_Mail_Key") IsNot Nothing Then
                                strHosted_Mail_Key = mobjOleDbDataReader("Hosted_Mail_Key").ToString()
                            End If

                            ' As in the other branches, the panels and their texts are set for
                            ' every row, so after the loop they reflect the last row read.
                            If strDeclarantMail = "" And strHosted_Mail_Key = "" Then       ' de declarant heeft geen ZorgMail e-mail-adres
                                Me.stackPanelAccess2Mail_Start.Visibility = Windows.Visibility.Visible
                                Me.stackPanelAccess2Mail_Archief.Visibility = Windows.Visibility.Visible
                                Me.stackPanelAccess2Mail_Delete.Visibility = Windows.Visibility.Visible
                                Me.txtAccess2Mail_Start.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                                Me.txtAccess2Mail_Archief.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                                Me.txtAccess2Mail_Delete.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                            Else
                                Me.stackPanelAccess2Mail_Start.Visibility = Windows.Visibility.Hidden
                                Me.stackPanelAccess2Mail_Archief.Visibility = Windows.Visibility.Hidden
                                Me.stackPanelAccess2Mail_Delete.Visibility = Windows.Visibility.Hidden
                                Me.txtAccess2Mail_Start.Content = ""
                                Me.txtAccess2Mail_Archief.Content = ""
                                Me.txtAccess2Mail_Delete.Content = ""
                            End If
                        End If

                        ' The label gains a second line naming the declarant, its profession, ID
                        ' and AGB code.
                        strOperatorOpen = strOperatorOpen & System.Environment.NewLine
                        strOperatorOpen = strOperatorOpen & "Declarant is " & mobjOleDbDataReader("DeclarantFirstAndLastName").ToString
                        strOperatorOpen = strOperatorOpen & " " & mobjOleDbDataReader("DeclarantProfession").ToString & ", ("
                        strOperatorOpen = strOperatorOpen & mobjOleDbDataReader("Declarant_ID").ToString & ") "
                        strOperatorOpen = strOperatorOpen & " - AGB " & mobjOleDbDataReader("AgbDeclarant").ToString
                        ' OperatorDetails is rebuilt per row and names only the operator, not the
                        ' declarant.
                        OperatorDetails = " - behandelaar "
                        OperatorDetails = OperatorDetails & mobjOleDbDataReader("OperatorFirstAndLastName").ToString
                        OperatorDetails = OperatorDetails & " ("
                        OperatorDetails = OperatorDetails & mobjOleDbDataReader("Operator_ID").ToString & ") "
                        ' Steel blue marks an operator who is invoiced through a different
                        ' declarant.
                        Me.cmdOperator.Foreground = New SolidColorBrush(Colors.SteelBlue)
                    Else                                                ' Geen declarant is een declarant
                        ' An operator who is their own declarant becomes both the current operator
                        ' and the current declarant, whatever AccessValidation holds.
                        SyteNo.ZorgMailSupportModule.CurrentOperator = CInt(mobjOleDbDataReader("Operator_ID"))
                        SyteNo.ZorgMailSupportModule.CurrentDeclarant = SyteNo.ZorgMailSupportModule.CurrentOperator
                        OperatorDetails = " - declarant "
                        OperatorDetails = OperatorDetails & mobjOleDbDataReader("OperatorFirstAndLastName").ToString
                        OperatorDetails = OperatorDetails & " ("
                        OperatorDetails = OperatorDetails & mobjOleDbDataReader("Operator_ID").ToString & ") "
                        If mobjOleDbDataReader("ZorgMail") IsNot Nothing Then
                            strDeclarantMail = mobjOleDbDataReader("ZorgMail").ToString()

                            Dim intPosition = strDeclarantMail.IndexOf("@")
                            If intPosition > -1 Then    ' strip naam van domeinen
                                strDeclarantMail = Trim(strDeclarantMail.Substring(0, intPosition))
                            End If

                        End If
                        If mobjOleDbDataReader("Hosted_Mail_Key") IsNot Nothing Then
                            strHosted_Mail_Key = mobjOleDbDataReader("Hosted_Mail_Key").ToString()


                        End If
                        ' Same rule as above: the no-access panels appear only when neither a mail
                        ' name nor a key is stored.
                        If strDeclarantMail = "" And strHosted_Mail_Key = "" Then
                            Me.stackPanelAccess2Mail_Start.Visibility = Windows.Visibility.Visible
                            Me.stackPanelAccess2Mail_Archief.Visibility = Windows.Visibility.Visible
                            Me.stackPanelAccess2Mail_Delete.Visibility = Windows.Visibility.Visible
                            Me.txtAccess2Mail_Start.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                            Me.txtAccess2Mail_Archief.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                            Me.txtAccess2Mail_Delete.Content = mobjOleDbDataReader("OperatorFirstAndLastName").ToString & " heeft geen toegang tot ZorgMail"
                        Else
                            Me.stackPanelAccess2Mail_Start.Visibility = Windows.Visibility.Hidden
                            Me.stackPanelAccess2Mail_Archief.Visibility = Windows.Visibility.Hidden
                            Me.stackPanelAccess2Mail_Delete.Visibility = Windows.Visibility.Hidden
                            Me.txtAccess2Mail_Start.Content = ""
                            Me.txtAccess2Mail_Archief.Content = ""
                            Me.txtAccess2Mail_Delete.Content = ""
                        End If

                    End If
                    ' Profession becomes an empty string when the column holds a database null.
                    Dim strProfession As String = String.Empty
                    If mobjOleDbDataReader("Profession") IsNot Nothing Then
                        strProfession = mobjOleDbDataReader("Profession").ToString
                    End If
                    Dim intProfession_ID As Integer = CInt(mobjOleDbDataReader("Profession_ID"))
                    ' Only the parity of Title_ID is kept: odd selects the male icon, even or
                    ' negative selects the female one.
                    Dim intTitle_ID As Integer = CInt(mobjOleDbDataReader("Title_ID")) Mod 2
                    ' Profession 1 or above 6 gets the dentist icon, 2 the hygienist icon, 5 the
                    ' general icon, and every other value the assistant icon; for example
                    ' Profession_ID 2 with Title_ID 3 gives "operator_hygienist_male_".
                    If intProfession_ID = 1 Or intProfession_ID > 6 Then
                        If intTitle_ID Mod 2 = 1 Then
                            strImagePrefix = "operator_dentist_male_"
                        Else
                            strImagePrefix = "operator_dentist_female_"
                        End If
                    ElseIf intProfession_ID = 2 Then
                        If intTitle_ID Mod 2 = 1 Then
                            strImagePrefix = "operator_hygienist_male_"
                        Else
                            strImagePrefix = "operator_hygienist_female_"
                        End If
                    ElseIf intProfession_ID = 5 Then
                        If intTitle_ID Mod 2 = 1 Then
                            strImagePrefix = "tab_general_sex_male_"
                        Else
                            strImagePrefix = "tab_general_sex_female_"
                        End If
                    Else
                        If intTitle_ID Mod 2 = 1 Then
                            strImagePrefix = "operator_assistent_male_"
                        Else
                            strImagePrefix = "operator_assistent_female_"
                        End If
                    End If
                    bIsBehandelaar = True
                    ' The entry stores the mail name without domain and the key;
                    ' SetVerbindingMakenEnabled reads them when the text boxes are empty.
                    objBehandelaar = New Request.Behandelaar() With {.CurrentImage = New System.Windows.Media.Imaging.BitmapImage(New Uri("Images/" & strImagePrefix & m_strLargeImageSource & ".ico", UriKind.Relative)), .Operator_ID = CInt(mobjOleDbDataReader("Operator_ID")), .OperatorFirstAndLastName = mobjOleDbDataReader("OperatorFirstAndLastName").ToString(), .ZorgMail = strDeclarantMail, .Hosted_Mail_Key = strHosted_Mail_Key, .Profession = strProfession}
                    SyteNo.ZorgMailSupportModule.Behandelaars.Add(objBehandelaar)

                    ' The three combo boxes share the one Behandelaars list and are rebound after
                    ' each row, so a query with no rows leaves them without the list bound here.
                    Me.cboOperators_Start.ItemsSource = SyteNo.ZorgMailSupportModule.Behandelaars
                    Me.cboOperators_Start.UpdateLayout()

                    Me.cboOperators_Archief.ItemsSource = SyteNo.ZorgMailSupportModule.Behandelaars
                    Me.cboOperators_Archief.UpdateLayout()

                    Me.cboOperators_Delete.ItemsSource = SyteNo.ZorgMailSupportModule.Behandelaars
                    Me.cboOperators_Delete.UpdateLayout()

                End While
                ' The reader is closed before the shared connection is used again; the connection
                ' itself stays open in the module.
                mobjOleDbDataReader.Close()

                ' With no row at all, the label keeps the text set before the query and gains a
                ' notice, and the button turns red.
                If bIsBehandelaar = False Then
                    Me.cmdOperator.Foreground = New SolidColorBrush(Colors.Red)
                    strOperatorOpen = strOperatorOpen & System.Environment.NewLine
                    strOperatorOpen = strOperatorOpen & "(geen geldige behandelaar)"
                    OperatorDetails = " - geen behandelaar"

                ElseIf IsAdmin Then
                    ' The rows above set CurrentOperator to their own IDs; the session stays the
                    ' administrator's.
                    CurrentOperator = ENUM_Operator.Value_None
                    CurrentDeclarant = 0
                    strOperatorOpen = "Geopend door administrator"
                    OperatorDetails = " - administrator"
                    Me.stackPanelAccess2Mail_Start.Visibility = Windows.Visibility.Hidden
                    Me.stackPanelAccess2Mail_Archief.Visibility = Windows.Visibility.Hidden
                    Me.stackPanelAccess2Mail_Delete.Visibility = Windows.Visibility.Hidden
                    Me.txtAccess2Mail_Start.Content = ""
                    Me.txtAccess2Mail_Archief.Content = ""
                    Me.txtAccess2Mail_Delete.Content = ""

                    ' The administrator's button icon replaces the icon of the last row read.
                    strImagePrefix = "book_blue_"

                End If
            Else            ' Database niet open
                ' When the connection is not open, the label keeps the administrator or operator
                ' text set at the start and gains a restricted-access notice.
                Me.cmdOperator.Foreground = New SolidColorBrush(Colors.Red)
                strOperatorOpen = strOperatorOpen & System.Environment.NewLine
                strOperatorOpen = strOperatorOpen & System.Environment.NewLine
                strOperatorOpen = strOperatorOpen & "Geen behandelaar, dus beperkt toegangsrecht"
                SyteNo.ZorgMailSupportModule.OperatorDetails = " - geen behandelaar"
            End If

        Catch ex As OleDb.OleDbException
            ' Database and other errors are shown and swallowed; state set by the rows read before
            ' the error remains.
            MessageBox.Show("SetDataOperator OleDbException: " & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        Catch ex As Exception
            MessageBox.Show("SetDataOperator fout:" & System.Environment.NewLine & System.Environment.NewLine & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        Finally
            ' The label is set in Finally, so it also shows the text built up to an error.
            Me.cmdOperator.Label = strOperatorOpen
        End Try

        Try
            ' A non-administrator with rows gets the icon of the last row read; with no rows the
            ' starting prefix "tab_general_sex_both_" is used.
            Me.cmdOperator.SmallImageSource = New Windows.Media.Imaging.BitmapImage(New Uri("Images/" & strImagePrefix & m_strLargeImageSource & ".ico", UriKind.Relative))
        Catch ex As Exception
            ' When the icon cannot be loaded, the button is shown without an image instead of
            ' raising the error.
            Me.cmdOperator.SmallImageSource = Nothing

        End Try

    End Sub
End Class
