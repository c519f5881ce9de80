Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Web.WebView2.Core
Imports SyteNo.Request

Partial Public Class MainWindow
    Inherits Window

#Region "::: Event Handling DatagridBerichten_Archief - LET OP: De event handler moet een Sub zijn (wordt Private Sub)"

    ''' <summary>
    ''' Shows the archived message selected in datagridBerichten_Archief: the header fields, the
    ''' attachments decoded again from Mail_Raw, and the body. An HTML body has its charset
    ''' declaration rewritten, and each tag holding an attachment's content ID is replaced by
    ''' GetDataURL output. If neither WebView2 set-up works (temp profile folder, then a fixed
    ''' application-data folder), it falls back to the _Explorer control and then the default
    ''' browser. If set-up works but navigation throws, it tries the _Explorer control, then
    ''' WebView2 with the unsubstituted body, then the default browser. Attachments not shown inline
    ''' fill the grid, which decides the body controls' row span.
    ''' </summary>
    Private Async Sub DatagridBerichten_Archief_SelectionChangedAsync()

        Try

            ' The status text, its colour and the not-delivered and browser icons are reset before
            ' the loading check, so they are cleared even when the handler leaves early.
            Me.imgNotDelivered_Archief.Visibility = Visibility.Hidden
            Me.textBlockBrowser_Archief.Text = ""
            Me.textBlockBrowser_Archief.Foreground = New SolidColorBrush(Colors.Black)

            Me.imgStatusbar_BrowserStatus_Archief.Visibility = Visibility.Hidden

            ' Starts False on every call, and only a WebView2 navigation that does not throw sets
            ' it True, so every early exit or non-WebView2 path leaves it False.
            Me.m_bWebView2Active = False

            ' While mblnBezigMetLaden is True nothing is shown or hidden beyond the resets above;
            ' Exit Sub inside the Try still runs the Finally block.
            If Me.mblnBezigMetLaden Then
                Exit Sub
            Else
                ' The mail item stays hidden and the delete button disabled until the end of this
                ' branch reverses both, so an exception anywhere below leaves them that way.
                Me.SetMailItem_InVisible_Archief()
                Me.btnArchief_Delete.IsEnabled = False
                Me.datagridAttachments_Archief.DataContext = Nothing

                ' With no selection the view stays hidden; this Exit Sub also runs the Finally
                ' block.
                If Me.datagridBerichten_Archief.SelectedItem Is Nothing Then Exit Sub

                ' MyAttachments ends up as the list bound to the grid, while AttachmentsTotal
                ' holds every decoded attachment, including the ones later shown inline.
                Dim MyAttachments As New ObservableCollection(Of MailAttachment)
                Dim AttachmentsTotal As New ObservableCollection(Of MailAttachment)

                Dim selectedBericht As Bericht

                selectedBericht = CType(Me.datagridBerichten_Archief.SelectedItem, Bericht)
                Dim NewEmailMessage As New EmailMessage

                With selectedBericht
                    Me.txtVan_Archief.Text = .Van
                    Me.txtAan_Archief.Text = .Aan
                    Me.txtOnderwerp_Archief.Text = .Onderwerp

                    ' Bericht.Attachments only signals whether attachments exist, because the
                    ' attachments themselves come from decoding Mail_Raw again. Nothing means no
                    ' grid, and the body controls span both rows.
                    If .Attachments Is Nothing Then
                        Me.datagridAttachments_Archief.Visibility = Visibility.Hidden
                        Grid.SetRowSpan(Me.wbrBerichtbody_Archief, 2)
                        Grid.SetRowSpan(Me.txtBerichtBody_Archief, 2)

                        Me.imgAttachment_Archief.Visibility = Visibility.Hidden

                    ' A non-empty list triggers DecodeMail(False) on a new EmailMessage, and each
                    ' decoded attachment is copied into a new MailAttachment with its file name,
                    ' content, transfer encoding and content ID. An empty list skips decoding and
                    ' leaves AttachmentsTotal empty.
                    ElseIf .Attachments.Count <> 0 Then
                        With NewEmailMessage
                            .m_SourceCode = selectedBericht.Mail_Raw
                            .m_UniqueID = selectedBericht.BerichtID
                            .DecodeMail(False)
                            For Each Attachment As MailAttachment In .Attachments
                                Dim TempAttachment = New MailAttachment
                                TempAttachment.FileName = Attachment.FileName
                                TempAttachment.Content = Attachment.Content
                                TempAttachment.m_TransEncoding = Attachment.ContentTransferEncoding
                                TempAttachment.m_ContentID = Attachment.m_ContentID

                                AttachmentsTotal.Add(TempAttachment)
                            Next
                        End With
                    End If

                    ' The tooltip joins NotDelivered_Text with a fixed Dutch hint to read the mail
                    ' content.
                    If .NotDelivered Then
                        Me.imgNotDelivered_Archief.Visibility = Visibility.Visible
                        Me.imgNotDelivered_Archief.ToolTip = .NotDelivered_Text & "- zie de inhoud van de mail"
                    Else
                        Me.imgNotDelivered_Archief.Visibility = Visibility.Hidden
                    End If

                    'Geef voorang aan WebView2 en dan klassieke IE webbroswer om mail te tonen
                    Me.wbrBerichtbody_Archief_Explorer.Visibility = Visibility.Hidden
                    ' Both browser controls start hidden; only the path below that succeeds makes
                    ' its own control visible.
                    Me.wbrBerichtbody_Archief.Visibility = Visibility.Hidden

                    ' A Nothing BodyHTML is treated as a plain-text mail and handled in the Else
                    ' branch at the end.
                    If .BodyHTML IsNot Nothing Then
                        Dim mailBody As String
                        Dim bodyPart As String

                        Dim iPos As Integer
                        Dim bodyContentIdcidPart As String
                        Dim NewMailAttachment As MailAttachment
                        Dim RichTextToAdd As String
                        Dim AttachmentName As String

                        mailBody = selectedBericht.BodyHTML

                        'Enkel in deze situatie valt het op dat charset=iso-8859-1 roet in het eten kan gooien
                        'Mag weg / verwijderd worden in de body want is niet meer van toepassing
                        iPos = mailBody.IndexOf("charset=")
                        ' IndexOf is zero-based and Mid one-based, so Mid(mailBody, iPos) starts
                        ' one character before charset= and is then cut after the first '>'.
                        ' Example: in 'text/html; charset=iso-8859-1">' bodyPart becomes '
                        ' charset=iso-8859-1">', and every occurrence of that exact text is
                        ' replaced by ' charset=UTF-8">'.
                        If iPos > -1 Then
                            bodyPart = Mid(mailBody, iPos)
                            iPos = bodyPart.IndexOf(">")
                            bodyPart = Mid(bodyPart, 1, iPos + 1)

                            mailBody = Replace(mailBody, bodyPart, " charset=UTF-8"">")
                        Else
                            mailBody = Replace(mailBody, "charset=iso-8859-1", "charset=UTF-8")
                        End If

                        ' RichTextToAdd keeps the body after the charset rewrite but before any
                        ' inline substitution, and is the content used once WebView2 navigation of
                        ' mailBody has failed. AttachmentName and NewMailAttachment end up holding
                        ' the last attachment found inline.
                        NewMailAttachment = Nothing
                        RichTextToAdd = mailBody
                        AttachmentName = String.Empty

                        ' Each attachment whose content ID occurs in the current mailBody is
                        ' embedded and kept out of the grid. Attachments without a content ID, or
                        ' whose ID is not found, are listed in the grid.
                        For Each Attachment In AttachmentsTotal
                            If Attachment.m_ContentID IsNot Nothing Then
                                iPos = mailBody.IndexOf(Attachment.m_ContentID)
                                If iPos > -1 Then
                                    bodyContentIdcidPart = String.Empty
                                    ' Walks back from the content ID to the '<' that opens its
                                    ' tag; the loop stops once iPos drops below 1, so it never
                                    ' reads before the start of the body.
                                    Do While mailBody.Substring(iPos, 1) <> "<"
                                        iPos -= 1
                                        If iPos < 1 Then Exit Do
                                    Loop

                                    ' Because Mid is one-based, iPos + 1 starts at the '<', and
                                    ' cutting after the first '>' gives the whole tag. Example:
                                    ' '<img src="cid:logo@x">' is replaced in full, together with
                                    ' every identical tag, by the text GetDataURL returns for that
                                    ' file name and content.
                                    bodyContentIdcidPart = Mid(mailBody, iPos + 1)
                                    iPos = bodyContentIdcidPart.IndexOf(">")
                                    bodyContentIdcidPart = Mid(bodyContentIdcidPart, 1, iPos + 1)
                                    mailBody = Replace(mailBody, bodyContentIdcidPart, GetDataURL(Attachment.FileName, Attachment.m_Content))

                                    AttachmentName = Attachment.FileName
                                    NewMailAttachment = Attachment
                                Else
                                    MyAttachments.Add(Attachment)
                                End If
                            Else
                                MyAttachments.Add(Attachment)
                            End If ' If Attachment.m_ContentID IsNot Nothing Then

                        Next

                        ' HasError carries each step's failure to the next fallback and is reset
                        ' before each new attempt.
                        Dim HasError As Boolean = False
                        Try
                            Dim webView2EnvironmentDirectory As DirectoryInfo = Nothing
                            ' CreateDirectory returns the folder when it already exists. The
                            ' folder becomes the user data folder of a new environment, which the
                            ' control ignores once it is initialised.
                            webView2EnvironmentDirectory = System.IO.Directory.CreateDirectory(UserProfile_AppData_Directory_Temp)
                            Dim Environment2 As Microsoft.Web.WebView2.Core.CoreWebView2Environment = Await Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(Nothing, webView2EnvironmentDirectory.FullName)
                            ' A control that is already initialised keeps its environment.
                            Await Me.wbrBerichtbody_Archief.EnsureCoreWebView2Async(If(Me.wbrBerichtbody_Archief.CoreWebView2 Is Nothing, Environment2, Nothing))
                            ' A newer selection made while this one waited takes over the display.
                            If Me.datagridBerichten_Archief.SelectedItem IsNot selectedBericht Then Exit Sub

                            ' Reached only when WebView2 is ready. The label and Edge icon name
                            ' the chosen browser, and the actual navigation happens in the Else
                            ' branch below.
                            Me.textBlockBrowser_Archief.Text = "Browser Edge"

                            Me.imgStatusbar_BrowserStatus_Archief.Visibility = Visibility.Visible
                            Me.imgStatusbar_BrowserStatus_Archief.Source = New BitmapImage(New System.Uri("Images/edge_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))

                        Catch ex As Exception
                            ' A failure in creating the folder, creating the environment or
                            ' initialising the control leads to the second attempt.
                            HasError = True
                        End Try

                        If HasError Then
                            HasError = False

                            Try
                                Dim webView2EnvironmentDirectory_2 As DirectoryInfo = Nothing
                                ' The second attempt uses a fixed folder under the roaming
                                ' application-data folder as the user data folder; otherwise it
                                ' repeats the first attempt, including the check for a newer
                                ' selection.
                                webView2EnvironmentDirectory_2 = System.IO.Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MeldaVik\Database Test\Temp\"))
                                Dim Environment22 As Microsoft.Web.WebView2.Core.CoreWebView2Environment = Await Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(Nothing, webView2EnvironmentDirectory_2.FullName)
                                Await Me.wbrBerichtbody_Archief.EnsureCoreWebView2Async(If(Me.wbrBerichtbody_Archief.CoreWebView2 Is Nothing, Environment22, Nothing))
                                If Me.datagridBerichten_Archief.SelectedItem IsNot selectedBericht Then Exit Sub

                                Me.textBlockBrowser_Archief.Text = "Browser Edge 2"

                                Me.imgStatusbar_BrowserStatus_Archief.Visibility = Visibility.Visible
                                Me.imgStatusbar_BrowserStatus_Archief.Source = New BitmapImage(New System.Uri("Images/edge_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))

                            Catch ex As Exception
                                HasError = True
                            End Try
                        End If

                        ' Both WebView2 set-ups failed, so the body with inline substitutions goes
                        ' to the _Explorer control; IsHighDPI only changes the label text.
                        If HasError Then
                            Me.m_bWebView2Active = False
                            HasError = False

                            Try
                                Me.wbrBerichtbody_Archief_Explorer.NavigateToString(mailBody)
                                Me.wbrBerichtbody_Archief_Explorer.Visibility = Visibility.Visible
                                If IsHighDPI Then
                                    Me.textBlockBrowser_Archief.Text = "Browser explorer met (mogelijk) schalingsprobleem"
                                Else
                                    Me.textBlockBrowser_Archief.Text = "Browser explorer"
                                End If

                                Me.imgStatusbar_BrowserStatus_Archief.Visibility = Visibility.Visible
                                Me.imgStatusbar_BrowserStatus_Archief.Source = New BitmapImage(New System.Uri("Images/explorer_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))

                            Catch ex As Exception
                                HasError = True
                            End Try

                            ' If the _Explorer control also throws, GetBrowserArgumentForBody
                            ' writes mailBody to a temp file and the default browser is started
                            ' with it. A failure there only turns the label red, and the explorer
                            ' icon is shown either way.
                            If HasError Then

                                Try
                                    Dim objStartInfo As ProcessStartInfo
                                    objStartInfo = New ProcessStartInfo
                                    objStartInfo.FileName = Me.GetDefaultBrowser()
                                    objStartInfo.Arguments = Me.GetBrowserArgumentForBody(mailBody)
                                    Dim objProcess As System.Diagnostics.Process
                                    objProcess = New Process() With {.StartInfo = (objStartInfo)}
                                    objProcess.Start()
                                    Me.textBlockBrowser_Archief.Text = "Eigen browser gestart"
                                Catch ex As Exception
                                    Me.textBlockBrowser_Archief.Text = "Eigen browser gestart met foutmelding"
                                    Me.textBlockBrowser_Archief.Foreground = New SolidColorBrush(Colors.Red)
                                End Try

                                Me.imgStatusbar_BrowserStatus_Archief.Visibility = Visibility.Visible
                                Me.imgStatusbar_BrowserStatus_Archief.Source = New BitmapImage(New System.Uri("Images/explorer_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))

                            End If

                        Else

                            Try
                                ' WebView2 is ready, so the HTML replaces the text box;
                                ' m_bWebView2Active becomes True only after NavigateToString
                                ' returned without throwing.
                                Me.wbrBerichtbody_Archief.CoreWebView2.NavigateToString(mailBody)
                                Me.txtBerichtBody_Archief.Visibility = Visibility.Hidden
                                Me.wbrBerichtbody_Archief.Visibility = Visibility.Visible

                                Me.m_bWebView2Active = True

                            Catch ex As Exception
                                HasError = True
                            End Try


                            ' Navigation threw, so the same body is tried in the _Explorer
                            ' control, as on the path taken when set-up failed.
                            If HasError Then
                                Me.m_bWebView2Active = False
                                HasError = False

                                Try
                                    Me.wbrBerichtbody_Archief_Explorer.NavigateToString(mailBody)
                                    Me.wbrBerichtbody_Archief_Explorer.Visibility = Visibility.Visible
                                    If IsHighDPI Then
                                        Me.textBlockBrowser_Archief.Text = "Browser explorer met (mogelijk) schalingsprobleem"
                                    Else
                                        Me.textBlockBrowser_Archief.Text = "Browser explorer"
                                    End If

                                    Me.imgStatusbar_BrowserStatus_Archief.Visibility = Visibility.Visible
                                    Me.imgStatusbar_BrowserStatus_Archief.Source = New BitmapImage(New System.Uri("Images/explorer_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))


                                Catch ex As Exception
                                    HasError = True
                                End Try

                                If HasError Then
                                    HasError = False

                                    Try
                                        ' The third try puts RichTextToAdd, the body without
                                        ' inline substitutions, back into WebView2. Because
                                        ' nothing is embedded then, every attachment from
                                        ' AttachmentsTotal that is not yet in MyAttachments is
                                        ' added to the grid.
                                        Me.wbrBerichtbody_Archief.CoreWebView2.NavigateToString(RichTextToAdd)
                                        Me.txtBerichtBody_Archief.Visibility = Visibility.Hidden
                                        Me.wbrBerichtbody_Archief.Visibility = Visibility.Visible

                                        For Each Attachment In AttachmentsTotal.Except(MyAttachments).ToList()
                                            MyAttachments.Add(Attachment)
                                        Next
                                        ' When an attachment had been embedded, the red label
                                        ' names the last one and points to the grid at the bottom
                                        ' right.
                                        If AttachmentName <> String.Empty Then
                                            Me.textBlockBrowser_Archief.Text = "Edge als fall back browser voor" & Environment.NewLine & "- " & AttachmentName & Environment.NewLine & "Het bestand staat rechtsonder"
                                            Me.textBlockBrowser_Archief.Foreground = New SolidColorBrush(Colors.Red)
                                        Else
                                            Me.textBlockBrowser_Archief.Text = "Edge als fall back browser"
                                        End If

                                        Me.imgStatusbar_BrowserStatus_Archief.Visibility = Visibility.Visible
                                        Me.imgStatusbar_BrowserStatus_Archief.Source = New BitmapImage(New System.Uri("Images/edge_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))
                                        Me.m_bWebView2Active = True

                                    Catch ex As Exception
                                        HasError = True
                                    End Try

                                    If HasError Then

                                        ' The last resort hands RichTextToAdd to the default
                                        ' browser, the same content as the failed third try,
                                        ' whereas the set-up-failure path hands it mailBody.
                                        Try
                                            Dim objStartInfo As ProcessStartInfo
                                            objStartInfo = New ProcessStartInfo
                                            objStartInfo.FileName = Me.GetDefaultBrowser()
                                            objStartInfo.Arguments = Me.GetBrowserArgumentForBody(RichTextToAdd)
                                            Dim objProcess As System.Diagnostics.Process
                                            objProcess = New Process() With {.StartInfo = (objStartInfo)}
                                            objProcess.Start()
                                            Me.textBlockBrowser_Archief.Text = "Eigen browser gestart"

                                        Catch ex As Exception
                                            Me.textBlockBrowser_Archief.Text = "Eigen browser gestart met foutmelding"
                                            Me.textBlockBrowser_Archief.Foreground = New SolidColorBrush(Colors.Red)
                                        End Try

                                        Me.imgStatusbar_BrowserStatus_Archief.Visibility = Visibility.Visible
                                        Me.imgStatusbar_BrowserStatus_Archief.Source = New BitmapImage(New System.Uri("Images/explorer_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))

                                    End If

                                End If

                            End If
                        End If

                    Else
                        ' In a plain-text mail Body goes to the text box, and since nothing can be
                        ' shown inline, MyAttachments becomes the same collection as
                        ' AttachmentsTotal.
                        Me.txtBerichtBody_Archief.Text = .Body
                        Me.txtBerichtBody_Archief.Visibility = Visibility.Visible
                        Me.wbrBerichtbody_Archief.Visibility = Visibility.Hidden
                        Me.wbrBerichtbody_Archief_Explorer.Visibility = Visibility.Hidden

                        MyAttachments = AttachmentsTotal
                    End If

                    'Eens vastgesteld of we een format gebruiken dan wel een gewone tekst gaan we met dibetje precizerigh een mogelijke attachment 
                    'toevoegen
                    Me.txtOnderwerp_Archief.Foreground = New SolidColorBrush(Colors.Black)
                    ' The subject was just reset to black, so it turns red only for an undelivered
                    ' mail with no attachments to list. With attachments, the grid is bound to
                    ' MyAttachments and the body controls take one row so the grid fits in the
                    ' second; otherwise they span both rows.
                    If MyAttachments.Count > 0 Then

                        Me.datagridAttachments_Archief.Visibility = Visibility.Visible
                        Me.imgAttachment_Archief.Visibility = Visibility.Visible
                        With Me.datagridAttachments_Archief
                            .ItemsSource = MyAttachments
                            .Items.Refresh()
                            .Visibility = Visibility.Visible
                            .BringIntoView()
                            .UpdateLayout()
                            .GridLinesVisibility = DataGridGridLinesVisibility.All

                            Me.imgAttachment_Archief.Visibility = Visibility.Visible

                            Grid.SetRowSpan(Me.wbrBerichtbody_Archief, 1)
                            Grid.SetRowSpan(Me.txtBerichtBody_Archief, 1)

                        End With
                    ElseIf .NotDelivered Then
                        Me.txtOnderwerp_Archief.Foreground = New SolidColorBrush(Colors.Red)
                        Me.datagridAttachments_Archief.Visibility = Visibility.Hidden
                        Grid.SetRowSpan(Me.wbrBerichtbody_Archief, 2)
                        Grid.SetRowSpan(Me.txtBerichtBody_Archief, 2)

                        Me.imgAttachment_Archief.Visibility = Visibility.Hidden
                        Me.imgNotDelivered_Archief.Visibility = Visibility.Visible

                    Else
                        Me.datagridAttachments_Archief.Visibility = Visibility.Hidden
                        Grid.SetRowSpan(Me.wbrBerichtbody_Archief, 2)
                        Grid.SetRowSpan(Me.txtBerichtBody_Archief, 2)

                        Me.imgAttachment_Archief.Visibility = Visibility.Hidden
                    End If

                End With

                ' Reached only when no exception occurred; a failure leaves the mail item hidden
                ' and the delete button disabled.
                Me.SetMailItem_Visible_Archief()
                Me.btnArchief_Delete.IsEnabled = True

            End If

        Catch ex As Exception
            ' An unexpected exception shows its message with the handler's name and sets the
            ' status bar text. The Finally call runs on every exit, including the early Exit Sub
            ' paths.
            MsgBox("DatagridBerichten_Archief_SelectionChangedAsync" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information, "MeldaVik")
            Me.lblStatusbar_CurrentStatus.Content = "Mail opvragen vanuit archief niet gelukt"
        Finally
            Me.SetEnabled_cmdKoppelenAanPatient()

        End Try

    End Sub

    ''' <summary>
    ''' Writes the HTML as UTF-8 to a new temp file named by a GUID in N format (32 hex digits, no
    ''' hyphens). It returns the full path in double quotes, so a path with spaces reaches the
    ''' browser as one argument. The file is not removed here, and a write failure propagates to the
    ''' caller's Catch.
    ''' </summary>
    Private Function GetBrowserArgumentForBody(ByVal body As String) As String
        Dim bodyFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".html")
        File.WriteAllText(bodyFile, body, System.Text.Encoding.UTF8)
        Return """" & bodyFile & """"
    End Function


#End Region
End Class
