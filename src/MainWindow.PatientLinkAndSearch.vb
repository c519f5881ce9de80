' Links a selected e-mail to a selected patient, runs the patient search, and re-checks button
' states when input fields change. The link handler writes the mail text as a .doc file into the
' letters folder, registers its bare file name in the Letters table, and adds a Treatment row with
' a matching Item row. It then decodes the raw mail and saves, moves and registers each attachment
' that is not an inline image in the same way. It depends on shared window state: the connection
' con, CurrentPath_Letters, CurrentOperator, IsSQLServer and the ribbon's selected tab. strStep
' and two counters carry progress through the handler, into its error messages and its closing
' summary.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data.OleDb

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Works only when exactly one patient and exactly one mail, in the grid of the active ribbon
    ''' tab, are selected, and only after the user confirms. Each per-file failure is shown in its
    ''' own message box and the handler carries on. So a mail can be stored while its treatment rows
    ''' or attachments are not. The Finally block hides the waiting bar on every exit path.
    ''' </summary>
    Private Sub CmdKoppelenAanPatient_Click(sender As Object, e As RoutedEventArgs) Handles cmdKoppelenAanPatient.Click
        ' Holds the label of the last step reached; the outer Catch and several inner ones put it
        ' in front of the error text.
        Dim strStep As String = String.Empty
        Try
            ' Counts attachments whose Letters row was inserted. It also numbers the next
            ' attachment file, so B1, B2 follow only successful registrations.
            Dim aantal_Bijgevoegd As Integer = 0
            ' Counts mails whose Letters row was inserted; only the summary reads it.
            Dim aantal_Brieven As Integer = 0

            Dim status As String = String.Empty
            Dim dg As DataGrid = datagridPatienten

            ' Zero or several selected patients fall to the last Else, which shows the count, for
            ' example 0 when nothing is selected.
            If dg.SelectedItems.Count = 1 Then
                Dim dg2 As DataGrid = Nothing

                ' The Delete and Archive tabs have their own mail grids; any other tab uses the
                ' start grid.
                If Ribbon.SelectedIndex = RibbonNames.RibbonName_Delete Then
                    dg2 = datagridBerichten_Delete
                ElseIf Ribbon.SelectedIndex = RibbonNames.RibbonName_Archief Then
                    dg2 = datagridBerichten_Archief
                Else
                    dg2 = datagridBerichten_Start
                End If

                ' Without exactly one selected mail, only the no-selection message is shown.
                If dg2.SelectedItems.Count = 1 Then

                    ' The casts expect these item types in the grids; any other item type throws
                    ' and is reported by the outer Catch.
                    Dim bericht As Request.Bericht = CType(dg2.SelectedItem, Request.Bericht)
                    Dim patient As Request.Patient_Geblokkeerd = CType(dg.SelectedItem, Request.Patient_Geblokkeerd)

                    Dim from As String = bericht.Van
                    ' Sender name for the question is the text before '<' if there is one, else
                    ' the text before '@', trimmed and stripped of quotes. For example "Desk"
                    ' <box@host> gives Desk, and box@host alone gives box.
                    Dim idx As Integer = from.IndexOf("<")
                    If idx > -1 Then
                        from = Trim(from.Substring(0, idx))
                    Else
                        idx = from.IndexOf("@")
                        If idx > -1 Then
                            from = Trim(from.Substring(0, idx))
                        End If
                    End If
                    from = from.Replace("""", "")
                    ' Singular wording for one attachment, plural for more, and no mention of
                    ' attachments for zero.
                    If bericht.AttachmentAantal = 1 Then
                        status = String.Format("Koppelen van e-mail met {0} bijvoegsel aan patiënt.", bericht.AttachmentAantal.ToString())
                    ElseIf bericht.AttachmentAantal > 0 Then
                        status = String.Format("Koppelen van e-mail met {0} bijvoegsels aan patiënt.", bericht.AttachmentAantal.ToString())
                    Else
                        status = "Koppelen van e-mail aan patiënt."
                    End If

                    status = status & Environment.NewLine & Environment.NewLine
                    ' The question shows the message number, the parsed sender name and three
                    ' patient fields.
                    status = status & String.Format("ID - {0} - e-mail van {1}" & Environment.NewLine & Environment.NewLine & "opslaan bij patiënt" & Environment.NewLine & Environment.NewLine & "{2} {3} {4}?",
                                                bericht.BerichtNummer.ToString(),
                                                from,
                                                patient.MeldaVikNr,
                                                patient.Initials,
                                                patient.Aanschrijfnaam)
                    strStep = "Stap 1"

                    ' No is the default button, so pressing Enter cancels the link.
                    If MessageBox.Show(status, ApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then

                        ' Loops over the selected mails, of which the check above admits exactly
                        ' one. The attachment branch below reads its count from bericht, while the
                        ' file work uses mailBericht.
                        For Each mailBericht As Request.Bericht In dg2.SelectedItems

                            Dim fileName As String = String.Empty
                            Dim fileName_Raw As String = String.Empty
                            Dim fullName As String = String.Empty
                            Dim mailText As String = String.Empty


                            ' Builds a plain-text header of sender, recipient, subject, send date,
                            ' message number and message ID, followed by a blank line.
                            mailText = mailText & "Van:  "
                            mailText = mailText & mailBericht.Van & Environment.NewLine
                            mailText = mailText & "Aan: "
                            mailText = mailText & mailBericht.Aan & Environment.NewLine
                            mailText = mailText & "Onderwerp: "
                            mailText = mailText & mailBericht.Onderwerp & Environment.NewLine

                            mailText = mailText & "Verzonden "
                            mailText = mailText & mailBericht.FormattedEMailDate
                            mailText = mailText & " ID = ("
                            mailText = mailText & mailBericht.BerichtNummer.ToString()
                            mailText = mailText & ") - ["
                            mailText = mailText & mailBericht.BerichtID
                            mailText = mailText & "]"
                            mailText = mailText & Environment.NewLine & Environment.NewLine

                            strStep = "Stap 2"
                            ' When an HTML body exists, the stored text is the whole raw mail, so
                            ' the header built above is replaced rather than prefixed. Otherwise
                            ' the header is followed by the plain body.
                            If mailBericht.BodyHTML IsNot Nothing Then
                                mailText = mailBericht.Mail_Raw
                            Else
                                mailText = mailText & mailBericht.Body
                            End If

                            ' The name is built from the fixed prefix, the mail date, the "[[[]]]"
                            ' marker, the sender, the recipient part, the patient's last name and
                            ' MeldaVikNr. The marker later becomes " A1 - " for the mail or " B<n>
                            ' - " for an attachment.
                            fileName = fileName & "ZorgMail "
                            fileName = fileName & Format(mailBericht.EMailDate, "dd/MM/yyyy")
                            fileName = fileName & "[[[]]]"
                            ' Same sender parsing as for the question, now applied to mailBericht
                            ' for the file name.
                            from = mailBericht.Van
                            idx = from.IndexOf("<")
                            If idx > -1 Then
                                from = Trim(from.Substring(0, idx))
                            Else
                                idx = from.IndexOf("@")
                                If idx > -1 Then
                                    from = Trim(from.Substring(0, idx))
                                End If
                            End If
                            from = from.Replace("""", "")
                            fileName = fileName & from

                            ' Quotes and angle brackets are removed before cutting at '@'. So
                            ' "Desk" <box@host> first becomes Desk box@host and then Desk box.
                            from = mailBericht.Aan
                            from = from.Replace("""", "")
                            from = from.Replace("<", "")
                            from = from.Replace(">", "")
                            idx = from.IndexOf("@")
                            If idx > -1 Then
                                from = Trim(from.Substring(0, idx))
                            End If

                            from = " Aan ZorgMail " & from.Trim()

                            fileName = fileName & from
                            fileName = fileName & " Over "
                            fileName = fileName & patient.LastName
                            fileName = fileName & " "
                            fileName = fileName & patient.MeldaVikNr

                            ' The name is filtered while the marker is still in it. fileName_Raw
                            ' keeps the marker so each attachment can get its own B number from
                            ' the same base.
                            fileName = FilteredFileName(fileName, True)

                            fileName_Raw = fileName


                            ' The mail itself is always numbered A1.
                            fileName = Replace(fileName, "[[[]]]", " A1 - ")

                            Dim diTempFiles As DirectoryInfo = Nothing
                            strStep = "Stap 3: " & fullName

                            ' CreateDirectory returns the existing folder when it is already
                            ' there, so this only makes sure the letters root exists and yields
                            ' its DirectoryInfo.
                            diTempFiles = Directory.CreateDirectory(CurrentPath_Letters)

                            ' When a subfolder named 0 exists, a per-patient subfolder named after
                            ' Card_Number is created and used. When only the patient's subfolder
                            ' exists, it is used. Otherwise the file goes in the root.
                            If Dir(CurrentPath_Letters & "\0", vbDirectory) <> "" Then
                                diTempFiles = Directory.CreateDirectory(CurrentPath_Letters & patient.Card_Number & "\")

                                fullName = diTempFiles.FullName & fileName & ".doc"
                                Dim i = 0
                                ' Dir returns an empty string when no file matches, so the loop
                                ' appends _1, _2 and so on until the name is free. If X.doc is
                                ' taken, X_1.doc is tried, then X_2.doc.
                                Do Until Dir(fullName, vbNormal) = ""
                                    i = i + 1
                                    fullName = diTempFiles.FullName & fileName & "_" & i.ToString() & ".doc"
                                Loop
                            ElseIf Dir(CurrentPath_Letters & patient.Card_Number, vbDirectory) <> "" Then
                                ' diTempFiles still points at the root here, so the card-number
                                ' folder is added to the path by hand.
                                fullName = diTempFiles.FullName & patient.Card_Number & "\" & fileName & ".doc"
                                Dim i = 0
                                Do Until Dir(fullName, vbNormal) = ""
                                    i = i + 1
                                    fullName = diTempFiles.FullName & patient.Card_Number & "\" & fileName & "_" & i.ToString() & ".doc"
                                Loop

                            Else
                                fullName = diTempFiles.FullName & fileName & ".doc"
                                Dim i = 0
                                Do Until Dir(fullName, vbNormal) = ""
                                    i = i + 1
                                    fullName = diTempFiles.FullName & fileName & "_" & i.ToString() & ".doc"
                                Loop
                            End If

                            ' A False result only triggers the message; whether the file is
                            ' registered is decided by the existence check that follows.
                            If Not SendToDatabaseDirectory(fullName, mailText) Then
                                status = "Het bestand '" & fileName & "' is niet automatisch verplaatst naar " & CurrentPath_Letters & "."
                                MessageBox.Show(status, ApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Information, MessageBoxResult.Cancel)
                            End If


                            strStep = "Stap 4: " & fullName
                            ' Only a file that exists gets a Letters row. If the write failed, the
                            ' database steps and this mail's attachments are both skipped.
                            If Dir(fullName, vbNormal) = "" Then
                                status = "Het bestand '" & fileName & "' is niet automatisch verplaatst naar " & CurrentPath_Letters & "."
                                MessageBox.Show(status, ApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Information, MessageBoxResult.Cancel)
                            Else

                                Try
                                    Dim strSQL As String = String.Empty
                                    ' OLE DB placeholders are positional, so the two values must
                                    ' be added in column order; the parameter names are not
                                    ' matched.
                                    strSQL = "INSERT INTO Letters(Patient_ID, Letters_URL)"
                                    strSQL = strSQL & "VALUES (?, ?)"

                                    Dim cmd3 As New OleDbCommand(strSQL, con)
                                    cmd3.Parameters.AddWithValue("@Patient_ID", patient.Patient_ID)
                                    ' Dir returns only the file name, so Letters_URL holds the
                                    ' name without its folder, including any _n suffix.
                                    cmd3.Parameters.AddWithValue("@Letters_URL", Dir(fullName, vbNormal))
                                    cmd3.ExecuteNonQuery()

                                    aantal_Brieven += 1

                                    ' Verrichting
                                    Try

                                        ' The treatment and item rows are only written after the
                                        ' Letters row. A failure in this block is shown and
                                        ' leaves the letter registered and counted. The new
                                        ' Treatment_ID is the highest existing one plus one, so
                                        ' 4711 gives 4712, and the Item row below reuses it.
                                        strSQL = "Select MAX(Treatment_ID) As LastTreatment "
                                        strSQL = strSQL & "FROM Treatment"
                                        Dim CommandTreatment As New OleDbCommand(strSQL, con)
                                        ' Now is captured once as the treatment date; only its
                                        ' date part is written below.
                                        Dim datumVerrichting = Now
                                        Dim treatment_ID As Integer = 0
                                        ' State is a flag set; the And test finds a closed
                                        ' connection and opens it before reading.
                                        If (CommandTreatment.Connection.State And ConnectionState.Open) = 0 Then
                                            CommandTreatment.Connection.Open()
                                        End If
                                        ' The reader is used only when the connection reports
                                        ' Open; otherwise treatment_ID keeps 0 and is not
                                        ' incremented.
                                        If (CommandTreatment.Connection.State And ConnectionState.Open) = ConnectionState.Open Then
                                            Dim readId As OleDbDataReader = CommandTreatment.ExecuteReader(CommandBehavior.Default)

                                            ' MAX over an empty table is NULL, which leaves 0,
                                            ' so the first treatment gets ID 1.
                                            Do While readId.Read()
                                                If Not IsDBNull(readId("LastTreatment")) Then treatment_ID = CInt(readId("LastTreatment"))
                                            Loop
                                            treatment_ID += 1
                                            ' The reader is closed before the next commands reuse
                                            ' con.
                                            readId.Close()
                                        End If

                                        ' An operator value of 0 becomes 1, and the result fills
                                        ' all three operator columns.
                                        Dim practitioner_ID As Integer = CurrentOperator
                                        If practitioner_ID = 0 Then
                                            practitioner_ID = 1
                                        End If

                                        strSQL = "INSERT INTO Treatment(Treatment_ID, Patient_ID, Operator_ID, InvoicePrivateOnOperator_ID, InvoiceInsuranceOnOperator_ID, TreatmentDate, InvoicePrivate_ID, InvoiceInsurance_ID, Correction )"
                                        strSQL = strSQL & "VALUES ("
                                        ' Values are joined into the SQL text; the numeric IDs go
                                        ' in as plain numbers.
                                        strSQL = strSQL & treatment_ID
                                        strSQL = strSQL & ","
                                        strSQL = strSQL & patient.Patient_ID
                                        strSQL = strSQL & ","
                                        strSQL = strSQL & practitioner_ID
                                        strSQL = strSQL & ","
                                        strSQL = strSQL & practitioner_ID
                                        strSQL = strSQL & ","
                                        strSQL = strSQL & practitioner_ID
                                        strSQL = strSQL & ","
                                        ' SQL Server gets the date as MM/dd/yyyy; other databases
                                        ' get ToShortDateString, whose layout follows the current
                                        ' culture.
                                        If IsSQLServer Then
                                            strSQL = strSQL & "'" & Format(datumVerrichting, "MM/dd/yyyy") & "'"
                                        Else
                                            strSQL = strSQL & "'" & datumVerrichting.ToShortDateString() & "'"
                                        End If
                                        strSQL = strSQL & ","
                                        ' Both invoice IDs and Correction are written as 0.
                                        strSQL = strSQL & "0"
                                        strSQL = strSQL & ","
                                        strSQL = strSQL & "0"
                                        strSQL = strSQL & ","
                                        strSQL = strSQL & "0"
                                        strSQL = strSQL & ")"

                                        cmd3 = New OleDbCommand(strSQL, con)

                                        cmd3.ExecuteNonQuery()

                                        ' The Item row is tied to the new treatment through the
                                        ' same treatment_ID. Its other values are fixed constants,
                                        ' and Authorization_Number is an empty string.
                                        strSQL = "INSERT INTO Item(Treatment_ID, AmountElementSurfaces, TariffPrivate_ID, AmountPrivate, AmountInsurance, Authorization_Number)"
                                        strSQL = strSQL & "VALUES ("
                                        strSQL = strSQL & treatment_ID
                                        strSQL = strSQL & ","
                                        strSQL = strSQL & 10000000
                                        strSQL = strSQL & ","
                                        strSQL = strSQL & 5972
                                        strSQL = strSQL & ","
                                        strSQL = strSQL & "0"
                                        strSQL = strSQL & ","
                                        strSQL = strSQL & "0"
                                        strSQL = strSQL & ","
                                        strSQL = strSQL & "''"
                                        strSQL = strSQL & ")"

                                        cmd3 = New OleDbCommand(strSQL, con)

                                        cmd3.ExecuteNonQuery()

                                    Catch ex As Exception
                                        ' Only the exception text is shown, and processing goes on
                                        ' with the attachments.
                                        MessageBox.Show(ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                    End Try

                                Catch ex As OleDbException
                                    ' An OleDbException and any other exception give the same
                                    ' message here. Either way the mail is not counted and no
                                    ' treatment rows are written.
                                    status = ex.Message & Environment.NewLine &
                                        Environment.NewLine &
                                        "Het bestand '" & fileName & "' is niet automatisch opgeslagen in de database."

                                    MessageBox.Show(status, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                Catch ex As Exception

                                    status = ex.Message & Environment.NewLine &
                                        Environment.NewLine &
                                        "Het bestand '" & fileName & "' is niet automatisch opgeslagen in de database."
                                    MessageBox.Show(status, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                End Try


                                Try
                                    ' Uses the attachment count of bericht; when it is 0, the raw
                                    ' mail is not decoded at all.
                                    If bericht.AttachmentAantal > 0 Then

                                        ' split source code to attachment with bericht.ID
                                        Dim mailMessage As New Request.EmailMessage
                                        mailMessage.m_SourceCode = mailBericht.Mail_Raw
                                        mailMessage.m_UniqueID = mailBericht.BerichtID
                                        ' After DecodeMail, the Attachments and BodyHTML of
                                        ' mailMessage are read below.
                                        mailMessage.DecodeMail(False)

                                        ' A count of 0 converts to False here, so nothing is done;
                                        ' any other count enters the loop.
                                        If mailMessage.Attachments.Count Then
                                            For Each bijlage As Request.MailAttachment In mailMessage.Attachments

                                                Dim isImage As Boolean = False

                                                ' An attachment whose ContentID appears in the HTML
                                                ' body is treated as an inline image and skipped: no
                                                ' file, no row and no count.
                                                If mailMessage.BodyHTML IsNot Nothing Then
                                                    Dim bodyHTML As String = mailMessage.BodyHTML
                                                    If bijlage.m_ContentID IsNot Nothing Then
                                                        idx = bodyHTML.IndexOf(bijlage.m_ContentID)
                                                        If idx > -1 Then
                                                            ' een gevonden image in html text
                                                            isImage = True
                                                        End If
                                                    End If
                                                End If

                                                If Not isImage Then
                                                    ' Numbering starts at B1 and follows the registered
                                                    ' count. After one stored attachment the next gets
                                                    ' B2, but after a failed one the same number is used
                                                    ' again.
                                                    fileName = Replace(fileName_Raw, "[[[]]]", " B" & (aantal_Bijgevoegd + 1).ToString() & " - ")

                                                    ' Attachments are first saved under their own name
                                                    ' in a TempFiles folder, then moved to the letters
                                                    ' folder.
                                                    diTempFiles = Directory.CreateDirectory(CurrentPath_ZorgMail & "TempFiles\")

                                                    ' GetFileName drops any folder part of the
                                                    ' attachment's name before it is joined to the temp
                                                    ' path.
                                                    Dim bijlageNaam As String = Path.GetFileName(bijlage.FileName)
                                                    Dim bijlageFullName As String = diTempFiles.FullName & bijlageNaam
                                                    ' A file with this name already in TempFiles is
                                                    ' overwritten with this attachment.
                                                    bijlage.SaveToFile(bijlageFullName)

                                                    strStep = "Stap 5: " & bijlageFullName
                                                    ' If the saved file cannot be found, Continue For is
                                                    ' not reached and the not-moved message after this
                                                    ' block is shown.
                                                    If Not Dir(bijlageFullName, FileAttribute.Normal) = "" Then
                                                        ' dir wordt root

                                                        Try
                                                            ' Both the 0-folder case and the existing
                                                            ' patient-folder case put attachments in the
                                                            ' card-number subfolder; otherwise they go in the
                                                            ' root.
                                                            diTempFiles = Directory.CreateDirectory(CurrentPath_Letters)

                                                            If Dir(CurrentPath_Letters & "\0", vbDirectory) <> "" Then
                                                                diTempFiles = Directory.CreateDirectory(CurrentPath_Letters & patient.Card_Number & "\")
                                                            ElseIf Dir(CurrentPath_Letters & patient.Card_Number, vbDirectory) <> "" Then
                                                                diTempFiles = Directory.CreateDirectory(CurrentPath_Letters & patient.Card_Number & "\")
                                                            End If

                                                            ' The attachment name is the B-numbered base plus
                                                            ' the attachment's own name without extension. It is
                                                            ' filtered again because that added part is new
                                                            ' text.
                                                            fileName = fileName & " - "
                                                            fileName = fileName & Path.GetFileNameWithoutExtension(bijlage.FileName)

                                                            fileName = FilteredFileName(fileName, True)
                                                            strStep = "Stap 6: " & fileName

                                                            ' Cut to 245 characters before the folder and
                                                            ' extension are added.
                                                            If fileName.Length > 245 Then fileName = fileName.Substring(0, 245)
                                                            strStep = "Stap 7: " & fileName & " - " & strStep

                                                            ' extensie
                                                            Dim extensie_bijlage As String = Path.GetExtension(bijlage.FileName)

                                                            fullName = diTempFiles.FullName & fileName & extensie_bijlage
                                                            strStep = "Stap 8: " & fullName

                                                            Dim i = 0
                                                            ' Same _1, _2 suffixing as for the mail, keeping the
                                                            ' attachment's own extension at the end.
                                                            Do Until Dir(fullName, vbNormal) = ""
                                                                i = i + 1
                                                                fullName = diTempFiles.FullName & fileName & "_" & i.ToString() & extensie_bijlage
                                                            Loop
                                                            strStep = "Stap 9: " & fullName

                                                            ' A failed move is retried once, and only when the
                                                            ' full path is longer than 245 characters.
                                                            Dim bMoveFailed As Boolean = False
                                                            Try
                                                                File.Move(bijlageFullName, fullName)
                                                            Catch ex As Exception
                                                                bMoveFailed = True
                                                            End Try

                                                            If bMoveFailed Then
                                                                bMoveFailed = False
                                                                If fullName.Length > 245 Then

                                                                    ' Each pass replaces the three characters from index
                                                                    ' 27 with "--", so the name shrinks by one. Passes
                                                                    ' repeat until folder plus name is under 250
                                                                    ' characters; a path of 252 takes three passes. The
                                                                    ' extension is added only after the loop.
                                                                    Do Until fullName.Length < 250
                                                                        fileName = fileName.Substring(0, 27) & "--" & fileName.Substring(30)
                                                                        fullName = diTempFiles.FullName & fileName
                                                                    Loop
                                                                    fullName = diTempFiles.FullName & fileName & extensie_bijlage
                                                                    Try
                                                                        File.Move(bijlageFullName, fullName)
                                                                    Catch ex As Exception
                                                                        bMoveFailed = True
                                                                    End Try
                                                                End If
                                                            End If

                                                            strStep = "Stap 10: move: " & bijlageFullName & "  " & fullName
                                                            ' Registration depends only on whether a file exists
                                                            ' at fullName after the move attempts.
                                                            If Dir(fullName, vbNormal) = "" Then
                                                                status = "Het bestand '" & fileName & "' is niet automatisch verplaatst naar " & CurrentPath_Database() & "\MeldaVikLetters."
                                                                MessageBox.Show(status, ApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Information, MessageBoxResult.Cancel)
                                                            Else
                                                                Try
                                                                    Dim strSQL As String = String.Empty
                                                                    strSQL = "INSERT INTO Letters(Patient_ID, Letters_URL)"
                                                                    strSQL = strSQL & "VALUES (?, ?)"

                                                                    Dim cmd3 As New OleDbCommand(strSQL, con)
                                                                    cmd3.Parameters.AddWithValue("@Patient_ID", patient.Patient_ID)
                                                                    ' As for the mail, only the bare file name is
                                                                    ' stored.
                                                                    cmd3.Parameters.AddWithValue("@Letters_URL", Dir(fullName, vbNormal))
                                                                    cmd3.ExecuteNonQuery()

                                                                    ' Incrementing here also moves the next attachment
                                                                    ' on to the next B number.
                                                                    aantal_Bijgevoegd += 1

                                                                Catch ex As OleDbException
                                                                    status = ex.Message & Environment.NewLine &
                                                                        Environment.NewLine &
                                                                        "Het bestand '" & fileName & "' is niet automatisch opgeslagen in de database."

                                                                    MessageBox.Show(status, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                                                Catch ex As Exception

                                                                    status = ex.Message & Environment.NewLine &
                                                                        Environment.NewLine &
                                                                        "Het bestand '" & fileName & "' is niet automatisch verplaatst naar " & CurrentPath_Letters & "."
                                                                    MessageBox.Show(status, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                                                End Try
                                                            End If

                                                        Catch ex As Exception
                                                            ' strStep shows which of steps 5 to 10 was reached
                                                            ' before the error.
                                                            status = strStep & Environment.NewLine &
                                                                ex.Message & Environment.NewLine &
                                                                Environment.NewLine &
                                                                "Het bestand '" & fileName & "' is niet automatisch verplaatst naar " & CurrentPath_Letters & "."
                                                            MessageBox.Show(status, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                                                        End Try
                                                        ' Skips the not-moved message below, whether or not
                                                        ' this attachment was registered.
                                                        Continue For
                                                    End If

                                                    status = "Het bestand '" & fileName & "' is niet automatisch verplaatst naar " & CurrentPath_Letters & "."
                                                    MessageBox.Show(status, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                                                End If
                                            Next
                                        End If
                                        mailMessage = Nothing
                                    End If
                                Catch ex As Exception
                                    ' A failure in decoding, or outside the inner handlers, stops
                                    ' the remaining attachments of this mail and shows the last
                                    ' step label.
                                    status = strStep & Environment.NewLine &
                                        ex.Message & Environment.NewLine &
                                        Environment.NewLine &
                                        "Het bestand '" & fileName & "' is niet automatisch opgeslagen in de database."
                                    MessageBox.Show(status, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                End Try

                            End If
                        Next

                        ' The summary has one sentence for mails and one for attachments, singular
                        ' or plural. Nothing is shown when neither counter rose above 0.
                        status = String.Empty
                        If aantal_Brieven > 0 Then
                            ' The mail sentence uses the singular wording for any count.
                            status = status & String.Format("Er is {0} e-mail opgeslagen.", aantal_Brieven.ToString())
                            status = status & Environment.NewLine & Environment.NewLine
                        End If

                        If aantal_Bijgevoegd > 0 Then
                            If aantal_Bijgevoegd > 1 Then
                                status = status & String.Format("De {0} bijvoegsels zijn daarbij apart opgeslagen.", aantal_Bijgevoegd.ToString())
                            ElseIf aantal_Bijgevoegd > 0 Then
                                status = status & "Het bijvoegsel is daarbij apart opgeslagen."
                            End If
                            status = status & Environment.NewLine & Environment.NewLine
                        End If

                        ' The summary uses the plural sentence when more than one file was stored
                        ' in total, and has no such sentence when none was.
                        If (aantal_Bijgevoegd + aantal_Brieven) > 1 Then
                            status = status & String.Format("Na synchroniseren In MeldaVik zijn de {0} bestanden beschikbaar In de tab 'Brieven' van de patiëntenmap.", (aantal_Bijgevoegd + aantal_Brieven).ToString())
                        ElseIf (aantal_Bijgevoegd + aantal_Brieven) = 1 Then
                            status = status & "Na synchroniseren in MeldaVik is dit bestand beschikbaar in de tab 'Brieven' van de patiëntenmap."
                        End If

                        If status <> String.Empty Then
                            MessageBox.Show(status, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                        End If

                    End If
                Else
                    status = "Er zijn geen geselecteerde e-mails."
                    MessageBox.Show(status, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            Else
                status = "Koppelen aan patiënt fout " & dg.SelectedItems.Count.ToString()
                MessageBox.Show(status, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            End If
        Catch ex As Exception
            ' Any error not handled above, including failed casts, ends up here together with the
            ' last step label.
            MessageBox.Show(strStep & Environment.NewLine & "cmdKoppelenAanPatient_Click fout " & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        Finally
            ' Runs on every exit, hiding the waiting bar and stopping its animation.
            WaitingProgressBar.Visibility = Windows.Visibility.Hidden
            WaitingProgressBar.IsIndeterminate = False

        End Try
    End Sub

    ''' <summary>
    ''' A non-empty result from SearchPatient_Geblokkeerd(False) is passed to
    ''' ShowPatients_Geblokkeerd. If the grid is still empty, the search is repeated with True.
    ''' </summary>
    Private Sub CmdZoeken_Patient_Click(sender As Object, e As RoutedEventArgs)
        Dim status As String = String.Empty

        status = SearchPatient_Geblokkeerd(False)

        If status <> "" Then
            ShowPatients_Geblokkeerd(False, status, 0)

            ' The second search runs only when the first one filled no rows.
            If datagridPatienten.Items.Count = 0 Then
                status = SearchPatient_Geblokkeerd(True)
                If status <> "" Then
                    ShowPatients_Geblokkeerd(False, status, 0)
                End If
            End If

            ' The blocked status is fetched only when a patient list exists and a row is selected.
            If CurrentPatienten_Geblokkeerd IsNot Nothing AndAlso datagridPatienten.SelectedItems.Count > 0 Then
                GetStatusSelectedItem_Geblokkeerd()
            End If

        Else
            ' The hint is set only when the status box is empty, so text already written there is
            ' kept.
            If txtPatientStatus.Text = "" Then
                txtPatientStatus.Text = "Selecteer een patiënt, zo nodig via zoeken, waarna de status 'geblokkeerd' van de patiënt (debiteur) wordt opgevraagd."
            End If
        End If

        ' With no patients, focus returns to the filter box. BeginInvoke at ContextIdle defers the
        ' Focus call until the dispatcher has handled work of higher priority.
        If datagridPatienten.Items.Count = 0 Then
            ' Errors while scheduling the focus or setting the text are ignored.
            Try
                Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ContextIdle,
                    New Action(Sub()

                                   txtZoekenPatient_Filter.Focus()
                               End Sub))

                If txtPatientStatus.Text = "" Then txtPatientStatus.Text = "Er zijn geen patiënten gevonden."
            Catch ex As Exception
            End Try
        Else
            If txtPatientStatus.Text = "" Then
                txtPatientStatus.Text = "Selecteer een patiënt, zo nodig via zoeken, waarna de status 'geblokkeerd' van de patiënt (debiteur) wordt opgevraagd."
            End If
        End If

        ' Hides the waiting bar once the search and display steps have run.
        WaitingProgressBar.Visibility = Windows.Visibility.Hidden
        WaitingProgressBar.IsIndeterminate = False
    End Sub

    ''' <summary>
    ''' Changes to the password box, user name, mail server or password text each re-evaluate the
    ''' connect button through SetVerbindingMakenEnabled.
    ''' </summary>
    Private Sub PasswordBoxWachtwoord_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles passwordBoxWachtwoord.PasswordChanged
        SetVerbindingMakenEnabled()
    End Sub

    Private Sub TxtGebruikersNaam_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtGebruikersNaam.TextChanged
        SetVerbindingMakenEnabled()
    End Sub

    Private Sub TxtMailServer_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtMailServer.TextChanged
        SetVerbindingMakenEnabled()
    End Sub

    Private Sub TxtWachtwoord_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtWachtwoord.TextChanged
        SetVerbindingMakenEnabled()
    End Sub

    ''' <summary>
    ''' Changes to the filter text re-evaluate whether the search button is enabled.
    ''' </summary>
    Private Sub TxtZoekenPatient_Filter_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtZoekenPatient_Filter.TextChanged
        SetEnabled_cmdZoeken_Patient()
    End Sub
End Class
