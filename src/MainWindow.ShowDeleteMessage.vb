Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Web.WebView2.Core

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Shows the message selected in datagridBerichten_Delete with the same steps as the archive
    ''' view. These are the header fields, the attachments decoded again from Mail_Raw, the charset
    ''' rewrite, and the replacement of content-ID tags with GetDataURL output. The fallback chain
    ''' runs through WebView2 (temp profile folder, then a fixed application-data folder), the
    ''' _Explorer control, WebView2 with the unsubstituted body, and the default browser via a temp
    ''' file. It differs in three ways: only a single selected row is shown, scripts are disabled in
    ''' WebView2 before navigating, and btnDelete_Archief is toggled too.
    ''' </summary>
    Private Async Sub DatagridBerichten_Delete_SelectionChangedAsync()

        Try
            ' Icons, label and colour are reset before the loading check, so they are cleared even
            ' when the handler leaves early.
            imgNotDelivered_Delete.Visibility = Visibility.Hidden

            textBlockBrowser_Delete.Text = ""
            textBlockBrowser_Delete.Foreground = New SolidColorBrush(Colors.Black)
            imgStatusbar_BrowserStatus_Delete.Visibility = Visibility.Hidden

            Dim bFout As Boolean
            Dim htmlBody As String
            Dim AttachmentList As ObservableCollection(Of Request.MailAttachment)
            Dim AllAttachments As ObservableCollection(Of Request.MailAttachment)

            ' Starts False on every call; only a WebView2 navigation that does not throw sets it
            ' True.
            m_bWebView2Active = False

            ' While mblnBezigMetLaden is True nothing more happens; Exit Sub inside the Try still
            ' runs the Finally block.
            If mblnBezigMetLaden = True Then Exit Sub

            ' Both buttons stay disabled and the mail item hidden until the end of the Try, so an
            ' exception leaves them that way.
            SetMailItem_InVisible_Delete()
            btnDelete_Delete.IsEnabled = False
            btnDelete_Archief.IsEnabled = False
            datagridAttachments_Delete.DataContext = Nothing

            If datagridBerichten_Delete.SelectedItem Is Nothing Then

                Exit Sub

            Else
                ' With several rows selected no mail is shown; btnDelete_Delete is enabled again
                ' while btnDelete_Archief stays disabled.
                If datagridBerichten_Delete.SelectedItems.Count <> 1 Then

                    btnDelete_Delete.IsEnabled = True
                    Exit Sub

                End If
            End If

            '' Init
            AttachmentList = New ObservableCollection(Of Request.MailAttachment)
            ' AttachmentList becomes the grid source, while AllAttachments holds every decoded
            ' attachment, including ones later embedded inline.
            AllAttachments = New ObservableCollection(Of Request.MailAttachment)

            ' SelectedItem is an Object assigned here without a cast, which relies on Option
            ' Strict being off; an item that is not a Bericht throws and ends in the Catch.
            Dim MyBericht As Request.Bericht = datagridBerichten_Delete.SelectedItem
            Dim clsMail As New Request.EmailMessage

            With MyBericht
                '' Lees het onderwerp en de datum
                txtVan_Delete.Text = .Van
                txtAan_Delete.Text = .Aan

                txtOnderwerp_Delete.Text = .Onderwerp

                '' Bijlagen
                If .Attachments Is Nothing Then
                    ' Nothing means no attachments, so the grid is hidden and the body controls
                    ' span both rows.
                    datagridAttachments_Delete.Visibility = Visibility.Hidden
                    Grid.SetRowSpan(wbrBerichtbody_Delete, 2)
                    Grid.SetRowSpan(txtBerichtBody_Delete, 2)
                    imgAttachment_Delete.Visibility = Visibility.Hidden
                Else
                    ' Count is used as a Boolean, so any non-zero count re-decodes Mail_Raw with
                    ' DecodeMail(False). Each decoded attachment's file name, content, transfer
                    ' encoding and content ID are copied into a new MailAttachment; a zero count
                    ' leaves AllAttachments empty.
                    If .Attachments.Count Then
                        With clsMail
                            .m_SourceCode = MyBericht.Mail_Raw
                            .m_UniqueID = MyBericht.BerichtID
                            .DecodeMail(False)
                            For Each attachment As Request.MailAttachment In .Attachments
                                Dim MailAttachment = New Request.MailAttachment With {.FileName = attachment.FileName,
                                    .Content = attachment.Content,
                                    .m_TransEncoding = attachment.ContentTransferEncoding,
                                    .m_ContentID = attachment.m_ContentID}
                                AllAttachments.Add(MailAttachment)
                            Next
                        End With
                    End If

                End If

                '' Het niet vinden van een envelopbericht gebruiken we als vlaggetje
                If .NotDelivered = True Then

                    ' The tooltip joins NotDelivered_Text with a fixed Dutch hint to read the mail
                    ' content.
                    imgNotDelivered_Delete.Visibility = Visibility.Visible
                    imgNotDelivered_Delete.ToolTip = .NotDelivered_Text & "- zie de inhoud van de mail"

                Else
                    imgNotDelivered_Delete.Visibility = Visibility.Hidden
                End If

                ' Both browser controls start hidden; only the path below that succeeds shows its
                ' control.
                wbrBerichtbody_Delete_Explorer.Visibility = Visibility.Hidden
                wbrBerichtbody_Delete.Visibility = Visibility.Hidden

                If .BodyHTML IsNot Nothing Then
                    htmlBody = .BodyHTML
                    ' IndexOf is zero-based while Mid is one-based, so strTemp starts at the
                    ' character before charset= and is cut after the first '>'. Example: in
                    ' 'text/html; charset=iso-8859-1">' the text ' charset=iso-8859-1">' is
                    ' replaced everywhere by ' charset=UTF-8">'.
                    Dim iPos As Integer = htmlBody.IndexOf("charset=")
                    If iPos > -1 Then
                        '' Tekst van HTML is ISO-8859-1 maar browser gebruikt UTF-8
                        Dim strTemp As String = Mid(htmlBody, iPos)
                        iPos = strTemp.IndexOf(">")
                        strTemp = Mid(strTemp, 1, iPos + 1)
                        htmlBody = Replace(htmlBody, strTemp, " charset=UTF-8"">")
                    Else
                        htmlBody = Replace(htmlBody, "charset=iso-8859-1", "charset=UTF-8")
                    End If

                    ' ForInline keeps the body after the charset rewrite but before inline
                    ' substitution, for use once WebView2 navigation of htmlBody has failed.
                    ' strFileNameForInline and inlineAttachmentExists end up holding the last
                    ' attachment that was embedded.
                    Dim inlineAttachmentExists As Request.MailAttachment = Nothing

                    Dim ForInline As String = htmlBody
                    Dim strFileNameForInline As String = String.Empty
                    ' Attachments whose content ID is found in the current htmlBody are embedded
                    ' and left out of the grid; all other attachments go to the grid.
                    For Each attachment In AllAttachments
                        If attachment.m_ContentID IsNot Nothing Then
                            iPos = htmlBody.IndexOf(attachment.m_ContentID)
                            If iPos > -1 Then
                                Dim mySubString As String = String.Empty
                                '' Begin van de tag - een bestandsnaam in een url is niet altijd inline
                                Do While htmlBody.Substring(iPos, 1) <> "<" '  Inline staat altijd tussen een > < teken
                                    iPos -= 1
                                    ' The walk back stops once iPos drops below 1, so it never
                                    ' reads before the start of the body.
                                    If iPos < 1 Then
                                        Exit Do
                                    End If
                                Loop

                                ' Because Mid is one-based, iPos + 1 starts at the '<', and
                                ' cutting after the first '>' yields the whole tag, e.g. '<img
                                ' src="cid:logo@x">'. Every identical tag is replaced by what
                                ' GetDataURL returns for the file name and content.
                                mySubString = Mid(htmlBody, iPos + 1)

                                iPos = mySubString.IndexOf(">")
                                mySubString = Mid(mySubString, 1, iPos + 1)   ' Alle tekst tussen < en >
                                htmlBody = Replace(htmlBody, mySubString, GetDataURL(attachment.FileName, attachment.m_Content))

                                strFileNameForInline = attachment.FileName

                                inlineAttachmentExists = attachment
                            Else
                                '' Alle bijlagen laten zien
                                AttachmentList.Add(attachment)
                            End If

                        Else
                            '' Alle bijlagen laten zien
                            AttachmentList.Add(attachment)
                        End If
                    Next

                    ' bFout carries each step's failure to the next fallback and is reset before
                    ' each new attempt.
                    bFout = False

                    Try

                        Dim userProfile As DirectoryInfo = Nothing
                        ' CreateDirectory returns the folder when it already exists. The folder is
                        ' the user data folder given to the new WebView2 environment, which the
                        ' control ignores once it is initialised.
                        userProfile = System.IO.Directory.CreateDirectory(UserProfile_AppData_Directory_Temp)

                        Dim environment = Await CoreWebView2Environment.CreateAsync(Nothing, userProfile.FullName)
                        '' Een al geinitialiseerde control houdt zijn omgeving
                        Await wbrBerichtbody_Delete.EnsureCoreWebView2Async(If(wbrBerichtbody_Delete.CoreWebView2 Is Nothing, environment, Nothing))
                        '' Een nieuwere selectie tijdens het wachten neemt de weergave over
                        If datagridBerichten_Delete.SelectedItem IsNot MyBericht Then Exit Sub

                        textBlockBrowser_Delete.Text = "Browser Edge"

                        imgStatusbar_BrowserStatus_Delete.Visibility = Visibility.Visible
                        imgStatusbar_BrowserStatus_Delete.Source = New BitmapImage(New Uri("Images/edge_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))

                    Catch ex As Exception

                        ' A failure in the folder, the environment or the initialisation leads to
                        ' the second attempt.
                        bFout = True

                    End Try

                    If bFout Then

                        bFout = False

                        Try

                            '' Als de temp locatie in de roamingprofile staat geeft dit verschillende problemen (Omgeving is gestoord met waarden uit de verkeerde computer)
                            Dim userProfile As DirectoryInfo = Nothing
                            ' The second attempt repeats the set-up with a fixed folder under the
                            ' roaming application-data folder, including the check for a newer
                            ' selection.
                            userProfile = System.IO.Directory.CreateDirectory(System.IO.Path.Combine(
                                System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "MeldaVik\Database Test\Temp\"))

                            Dim environment = Await CoreWebView2Environment.CreateAsync(Nothing, userProfile.FullName)
                            Await wbrBerichtbody_Delete.EnsureCoreWebView2Async(If(wbrBerichtbody_Delete.CoreWebView2 Is Nothing, environment, Nothing))
                            If datagridBerichten_Delete.SelectedItem IsNot MyBericht Then Exit Sub

                            textBlockBrowser_Delete.Text = "Browser Edge 2"

                            imgStatusbar_BrowserStatus_Delete.Visibility = Visibility.Visible
                            imgStatusbar_BrowserStatus_Delete.Source = New BitmapImage(New Uri("Images/edge_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))

                        Catch ex As Exception

                            bFout = True

                        End Try

                    End If

                    If bFout Then

                        ' Both WebView2 set-ups failed, so htmlBody with its inline substitutions
                        ' goes to the _Explorer control; IsHighDPI only changes the label.
                        m_bWebView2Active = False

                        '' Dan toch gewoon!!

                        '' Edge is mislukt, gewoon naar Explorer gaan
                        bFout = False

                        Try
                            wbrBerichtbody_Delete_Explorer.NavigateToString(htmlBody)
                            wbrBerichtbody_Delete_Explorer.Visibility = Visibility.Visible

                            If ZorgMailSupportModule.IsHighDPI = True Then
                                textBlockBrowser_Delete.Text = "Browser explorer met (mogelijk) schalingsprobleem"
                            Else
                                textBlockBrowser_Delete.Text = "Browser explorer"
                            End If

                            imgStatusbar_BrowserStatus_Delete.Visibility = Visibility.Visible
                            imgStatusbar_BrowserStatus_Delete.Source = New BitmapImage(New Uri("Images/edge_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))

                        Catch ex As Exception

                            '' Ook Explorer is mislukt!!
                            bFout = True

                        End Try

                        If bFout = False Then

                            '' We zijn klaar

                        Else

                            '' Ook de explorer is misgegaan, stuur het door naar de systeem browser
                            Try
                                ' The last resort writes htmlBody to a new temp .html file named
                                ' by a GUID and starts the default browser with its quoted path. A
                                ' failure only turns the label red, and the explorer icon is shown
                                ' either way.
                                Dim psi As Process = New Process()
                                psi.StartInfo.FileName = GetDefaultBrowser()
                                Dim strTempFile As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".html")
                                System.IO.File.WriteAllText(strTempFile, htmlBody)
                                psi.StartInfo.Arguments = """" & strTempFile & """"
                                psi.Start()

                                textBlockBrowser_Delete.Text = "Eigen browser gestart"

                            Catch ex As Exception

                                textBlockBrowser_Delete.Text = "Eigen browser gestart met foutmelding"
                                textBlockBrowser_Delete.Foreground = New SolidColorBrush(Colors.Red)

                            End Try

                            imgStatusbar_BrowserStatus_Delete.Visibility = Visibility.Visible
                            imgStatusbar_BrowserStatus_Delete.Source = New BitmapImage(New Uri("Images/explorer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))

                        End If

                    Else

                        Try

                            ' Scripts are switched off before navigating, so script in the mail
                            ' body does not run in WebView2; m_bWebView2Active becomes True only
                            ' after NavigateToString returned.
                            wbrBerichtbody_Delete.CoreWebView2.Settings.IsScriptEnabled = False
                            wbrBerichtbody_Delete.CoreWebView2.NavigateToString(htmlBody)

                            txtBerichtBody_Delete.Visibility = Visibility.Hidden
                            wbrBerichtbody_Delete.Visibility = Visibility.Visible

                            m_bWebView2Active = True

                        Catch ex As Exception

                            bFout = True

                        End Try

                        ' Navigation threw, so htmlBody is tried in the _Explorer control first.
                        If bFout Then

                            m_bWebView2Active = False

                            '' Dan toch gewoon!!

                            '' Edge is mislukt, gewoon naar Explorer gaan
                            bFout = False

                            Try

                                wbrBerichtbody_Delete_Explorer.NavigateToString(htmlBody)
                                wbrBerichtbody_Delete_Explorer.Visibility = Visibility.Visible

                                If ZorgMailSupportModule.IsHighDPI = True Then
                                    textBlockBrowser_Delete.Text = "Browser explorer met (mogelijk) schalingsprobleem"
                                Else
                                    textBlockBrowser_Delete.Text = "Browser explorer"
                                End If

                                imgStatusbar_BrowserStatus_Delete.Visibility = Visibility.Visible
                                imgStatusbar_BrowserStatus_Delete.Source = New BitmapImage(New Uri("Images/explorer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))

                            Catch ex As Exception

                                '' Ook Explorer is mislukt!!
                                bFout = True

                            End Try

                            If bFout = False Then

                                '' We zijn klaar

                            Else

                                bFout = False

                                Try

                                    ' The third try shows ForInline, the body without inline
                                    ' substitutions, in WebView2 with scripts still off. Because
                                    ' nothing is embedded, every attachment from AllAttachments
                                    ' not yet in AttachmentList is added to the grid.
                                    wbrBerichtbody_Delete.CoreWebView2.Settings.IsScriptEnabled = False
                                    wbrBerichtbody_Delete.CoreWebView2.NavigateToString(ForInline)

                                    txtBerichtBody_Delete.Visibility = Visibility.Hidden
                                    wbrBerichtbody_Delete.Visibility = Visibility.Visible

                                    For Each attachment In AllAttachments.Except(AttachmentList).ToList()
                                        AttachmentList.Add(attachment)
                                    Next

                                    ' When a file had been embedded, the red label names the last
                                    ' such file and points to the grid at the bottom right.
                                    If strFileNameForInline <> String.Empty Then
                                        textBlockBrowser_Delete.Text = "Edge als fall back browser voor" & Environment.NewLine & "- " & strFileNameForInline & Environment.NewLine & "Het bestand staat rechtsonder"
                                        textBlockBrowser_Delete.Foreground = New SolidColorBrush(Colors.Red)
                                    Else
                                        textBlockBrowser_Delete.Text = "Edge als fall back browser"
                                    End If

                                    imgStatusbar_BrowserStatus_Delete.Visibility = Visibility.Visible
                                    imgStatusbar_BrowserStatus_Delete.Source = New BitmapImage(New Uri("Images/edge_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))

                                    m_bWebView2Active = True

                                Catch ex As Exception

                                    bFout = True

                                End Try

                                If bFout Then

                                    '' Ook de explorer is misgegaan, stuur het door naar de systeem browser
                                    Try
                                        ' The last resort hands ForInline, the same content as the
                                        ' failed third try, to the default browser through a temp
                                        ' file.
                                        Dim psi As Process = New Process()
                                        psi.StartInfo.FileName = GetDefaultBrowser()
                                        Dim strTempFile As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".html")
                                        System.IO.File.WriteAllText(strTempFile, ForInline)
                                        psi.StartInfo.Arguments = """" & strTempFile & """"
                                        psi.Start()

                                        textBlockBrowser_Delete.Text = "Eigen browser gestart"

                                    Catch ex As Exception

                                        textBlockBrowser_Delete.Text = "Eigen browser gestart met foutmelding"
                                        textBlockBrowser_Delete.Foreground = New SolidColorBrush(Colors.Red)

                                    End Try

                                    imgStatusbar_BrowserStatus_Delete.Visibility = Visibility.Visible
                                    imgStatusbar_BrowserStatus_Delete.Source = New BitmapImage(New Uri("Images/explorer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))

                                End If

                            End If

                        End If

                    End If


                Else
                    ' A plain-text body goes into the text box, and since nothing is shown inline,
                    ' AttachmentList becomes the same collection as AllAttachments.
                    txtBerichtBody_Delete.Text = .Body
                    txtBerichtBody_Delete.Visibility = Visibility.Visible
                    wbrBerichtbody_Delete.Visibility = Visibility.Hidden
                    wbrBerichtbody_Delete_Explorer.Visibility = Visibility.Hidden

                    AttachmentList = AllAttachments
                End If

                txtOnderwerp_Delete.Foreground = New SolidColorBrush(Colors.Black)

                ' The subject was just reset to black, so it turns red only for an undelivered
                ' mail with no listed attachments. With attachments, the body controls take one
                ' row so the grid fits in the second; without them, they span both rows.
                If AttachmentList.Count > 0 Then

                    datagridAttachments_Delete.Visibility = Visibility.Visible
                    imgAttachment_Delete.Visibility = Visibility.Visible
                    With datagridAttachments_Delete
                        Dim src = TryCast(AttachmentList, ObservableCollection(Of Request.MailAttachment))
                        .ItemsSource = src

                        .Items.Refresh()
                        .Visibility = Visibility.Visible
                        .BringIntoView()
                        .UpdateLayout()
                        .GridLinesVisibility = DataGridGridLinesVisibility.All


                        imgAttachment_Delete.Visibility = Visibility.Visible
                        Grid.SetRowSpan(wbrBerichtbody_Delete, 1)
                        Grid.SetRowSpan(txtBerichtBody_Delete, 1)
                    End With
                Else

                    If .NotDelivered = True Then
                        txtOnderwerp_Delete.Foreground = New SolidColorBrush(Colors.Red)
                        datagridAttachments_Delete.Visibility = Visibility.Hidden
                        Grid.SetRowSpan(wbrBerichtbody_Delete, 2)
                        Grid.SetRowSpan(txtBerichtBody_Delete, 2)
                        imgAttachment_Delete.Visibility = Visibility.Hidden
                        imgNotDelivered_Delete.Visibility = Visibility.Visible

                    Else
                        datagridAttachments_Delete.Visibility = Visibility.Hidden
                        Grid.SetRowSpan(wbrBerichtbody_Delete, 2)
                        Grid.SetRowSpan(txtBerichtBody_Delete, 2)
                        imgAttachment_Delete.Visibility = Visibility.Hidden

                    End If
                End If

            End With

            ' Reached only without an exception: the mail item is shown and both buttons are
            ' enabled again.
            SetMailItem_Visible_Delete()

            btnDelete_Delete.IsEnabled = True
            btnDelete_Archief.IsEnabled = True

        Catch ex As Exception
            ' An unexpected exception shows its message with the handler's name and sets the
            ' status bar. The Finally block runs on every exit, including the early Exit Sub
            ' paths.
            MsgBox("DatagridBerichten_Delete_SelectionChangedAsync" & vbNewLine & vbNewLine & ex.Message,
               MsgBoxStyle.Information, "MeldaVik")
            lblStatusbar_CurrentStatus.Content = "Mail opvragen vanuit verwijderen niet gelukt"
        Finally

            SetEnabled_cmdKoppelenAanPatient()

        End Try

    End Sub

End Class
