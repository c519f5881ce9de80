Imports System.Collections.ObjectModel
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mime.MediaTypeNames
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports SyteNo.Request
Imports _373_MailServerAdminConnectorLibrary.ServerConnector


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Runs when a message is selected in the Start grid. It fills the header fields and rebuilds
    ''' the attachment list by decoding the raw mail. Inline images in HTML bodies are swapped for
    ''' data URLs. It then tries renderers in turn until one works: WebView2 with the temp data
    ''' folder, WebView2 with a second folder, the explorer control, then the default external
    ''' browser. Because the method awaits, a new selection can arrive mid-way, so the selection is
    ''' checked again after each initialization.
    ''' </summary>
    Private Async Sub DatagridBerichten_Start_SelectionChangedAsync()
        'Laad na de selectie van een bericht vanuit Start de mailAttachments
        Dim strBerichtBodyExplorer As String
        Dim strBerichtBody_Html As String
        Dim objListAttachments As ObservableCollection(Of MailAttachment)
        Dim attachmentInRichTextBody As MailAttachment
        Dim strFileName As String
        Dim objBerichtItem As Request.Bericht
        ' One flag shared by every fallback stage. Each stage sets it to True when it fails, and
        ' the flag is reset before the next stage tries, so its value only describes the most
        ' recent attempt.
        Dim bBrowserErrors As Boolean

        Try

            ' The status indicators are cleared before any early exit, so a previous message's
            ' browser status or not-delivered icon never stays visible for the current one.
            Me.imgNotDelivered_Start.Visibility = Visibility.Collapsed
            Me.textBlockBrowser_Start.Text = ""
            Me.textBlockBrowser_Start.Foreground = New SolidColorBrush(Colors.Black)
            Me.imgStatusbar_BrowserStatus_Start.Visibility = Visibility.Collapsed

            ' Becomes True only at the points where a WebView2 control actually received the body;
            ' every other outcome leaves it False.
            Me.m_bWebView2Active = False

            ' Exit Try still runs the Finally block, so SetEnabled_cmdKoppelenAanPatient is called
            ' even while loading is in progress.
            If Me.mblnBezigMetLaden = True Then
                Exit Try
            End If

            'Reset de velden die in de mail zelf staan
            Me.SetMailItem_InVisible_Start()

            ' Delete and archive stay disabled until the whole display has succeeded; they are
            ' re-enabled only at the end of the Try, so any exception leaves them disabled.
            Me.btnStart_Delete.IsEnabled = False
            Me.btnStart_Archief.IsEnabled = False

            Me.datagridAttachments_Start.DataContext = Nothing

            ' The grid can have no selection, for example while it is being cleared or refilled;
            ' leaving here avoids the DirectCast below failing on Nothing.
            If Me.datagridBerichten_Start.SelectedItem Is Nothing Then
                Exit Try 'Voorkomt een melding
            End If
            ' objListAttachments holds only what the attachment grid will show; lstTempAttachments
            ' holds every decoded attachment, including inline images that may later be left out
            ' of the grid.
            objListAttachments = New ObservableCollection(Of MailAttachment)

            'Temp list
            Dim lstTempAttachments As New ObservableCollection(Of MailAttachment)

            ' An item that is not a Request.Bericht makes DirectCast throw, and that exception is
            ' reported by the outer Catch.
            objBerichtItem = DirectCast(Me.datagridBerichten_Start.SelectedItem, Request.Bericht)
            Dim objDecodedBericht As New EmailMessage
            With objBerichtItem

                Me.txtVan_Start.Text = .Van
                Me.txtAan_Start.Text = .Aan
                Me.txtOnderwerp_Start.Text = .Onderwerp

                ' Attachments on the list item only decide whether decoding happens; the
                ' attachments shown come from decoding Mail_Raw. With an empty but non-Nothing
                ' collection, neither branch runs and the layout is set later by the attachment
                ' display block.
                If .Attachments Is Nothing Then
                    'De initiele waarde is NOTHING!
                    'Bevatten geen attachments
                    Me.datagridAttachments_Start.Visibility = Visibility.Collapsed

                    Grid.SetRowSpan(Me.wbrBerichtbody_Start, 2)
                    Grid.SetRowSpan(Me.txtBerichtBody_Start, 2)
                    Me.imgAttachment_Start.Visibility = Visibility.Collapsed
                ElseIf .Attachments.Count <> 0 Then
                    'Bevatten attachments
                    With objDecodedBericht
                        ' The decoder gets the raw source and the message ID, and
                        ' DecodeMail(False) fills its Attachments collection.
                        .m_SourceCode = objBerichtItem.Mail_Raw
                        .m_UniqueID = objBerichtItem.BerichtID
                        .DecodeMail(False) 'Decoded mail en haalt ook de attachments er uit

                        For Each oAttachment As MailAttachment In .Attachments
                            ' Each decoded attachment is placed in a new MailAttachment holding
                            ' its file name, content, transfer encoding and content ID, so the
                            ' lists below contain these objects rather than the decoder's own.
                            Dim attachItem As New MailAttachment

                            With attachItem

                                .FileName = oAttachment.FileName
                                .Content = oAttachment.Content
                                .m_TransEncoding = oAttachment.ContentTransferEncoding

                                .m_ContentID = oAttachment.m_ContentID
                            End With
                            lstTempAttachments.Add(attachItem)
                        Next
                    End With


                End If

                'Het bericht is niet afgeleverd, zie de inhoud van de mail
                If .NotDelivered = True Then
                    ' The tooltip is the stored not-delivered text with a fixed hint appended
                    ' telling the user to read the mail body.
                    Me.imgNotDelivered_Start.Visibility = Visibility.Visible
                    Me.imgNotDelivered_Start.ToolTip = .NotDelivered_Text & "- zie de inhoud van de mail"
                Else
                    Me.imgNotDelivered_Start.Visibility = Visibility.Collapsed
                End If


                ' Both browser controls are hidden first; only the renderer that succeeds is made
                ' visible again further on.
                Me.wbrBerichtbody_Start_Explorer.Visibility = Visibility.Collapsed
                Me.wbrBerichtbody_Start.Visibility = Visibility.Collapsed

                If .BodyHTML IsNot Nothing Then
                    strBerichtBody_Html = .BodyHTML

                    'Valideer de charset
                    Dim plaats As Integer = strBerichtBody_Html.IndexOf("charset=")
                    ' IndexOf is zero-based and Mid is one-based, so the cut starts one character
                    ' before "charset=" and runs through the first ">". For example,
                    ' content="text/html; charset=windows-1252"> has the text from the space
                    ' before charset= through "> replaced, which gives content="text/html;
                    ' charset=UTF-8">. Replace changes every occurrence of that exact text.
                    If plaats > -1 Then
                        Dim getCode As String = Mid(strBerichtBody_Html, plaats)
                        plaats = getCode.IndexOf(">")
                        getCode = Mid(getCode, 1, plaats + 1)
                        strBerichtBody_Html = Replace(strBerichtBody_Html, getCode, " charset=UTF-8"">")
                    Else
                        'Valideer de charset=iso-8859-1
                        strBerichtBody_Html = Replace(strBerichtBody_Html, "charset=iso-8859-1", "charset=UTF-8")
                    End If

                    ' strBerichtBodyExplorer is taken after the charset rewrite but before any
                    ' image is inlined, so it keeps the original content-ID references.
                    attachmentInRichTextBody = Nothing
                    strBerichtBodyExplorer = strBerichtBody_Html 'Alternatieve weergave
                    strFileName = String.Empty
                    ' An attachment whose content ID appears in the HTML is inlined and kept out
                    ' of the grid; every other attachment goes to the grid. strFileName ends up
                    ' holding the name of the last inlined attachment.
                    For Each Item As MailAttachment In lstTempAttachments
                        If Item.m_ContentID IsNot Nothing Then
                            plaats = strBerichtBody_Html.IndexOf(Item.m_ContentID)
                            If plaats > -1 Then

                                Dim strSub As String = String.Empty
                                ' The loop walks back from the content-ID match to the nearest "<"
                                ' and stops below position 1. Mid(plaats + 1) then starts exactly
                                ' at that "<", and the cut runs through the next ">". For <img
                                ' src="cid:x"> the whole tag is cut and replaced by what
                                ' GetDataURL returns.
                                Do Until strBerichtBody_Html.Substring(plaats, 1) = "<"
                                    plaats -= 1
                                    If plaats < 1 Then Exit Do
                                Loop

                                strSub = Mid(strBerichtBody_Html, plaats + 1)
                                plaats = strSub.IndexOf(">")
                                strSub = Mid(strSub, 1, plaats + 1)
                                strBerichtBody_Html = Replace(strBerichtBody_Html, strSub, GetDataURL(Item.FileName, Item.m_Content))

                                ' Kept for the fallback status message, which names an inlined
                                ' file the user can still open from the grid.
                                strFileName = Item.FileName
                                'Afbeelding niet toevoegen in de bijlages
                                attachmentInRichTextBody = Item

                            Else
                                ' The content ID is not referenced in the body, so the attachment
                                ' is shown as a normal file in the grid.
                                objListAttachments.Add(Item)
                            End If
                        Else
                            objListAttachments.Add(Item)
                        End If
                    Next

                    ' Reset before the first WebView2 attempt so that only failures from that
                    ' attempt count.
                    bBrowserErrors = False

                    Try
                        Dim oDirUser As IO.DirectoryInfo = Nothing
                        ' CreateDirectory returns the existing directory when it is already there,
                        ' and its full path is used as the WebView2 user data folder.
                        oDirUser = IO.Directory.CreateDirectory(UserProfile_AppData_Directory_Temp)

                        ' The new environment is passed only when the control has no CoreWebView2
                        ' yet. An Exit Sub after either await still runs the outer Finally.
                        Dim environment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, oDirUser.FullName, Nothing)
                        'Een al geinitialiseerde control houdt zijn omgeving
                        Await Me.wbrBerichtbody_Start.EnsureCoreWebView2Async(If(Me.wbrBerichtbody_Start.CoreWebView2 Is Nothing, environment, Nothing))
                        'Een nieuwere selectie tijdens het wachten neemt de weergave over
                        If Me.datagridBerichten_Start.SelectedItem IsNot objBerichtItem Then Exit Sub
                        Me.textBlockBrowser_Start.Text = "Browser Edge"
                        Me.imgStatusbar_BrowserStatus_Start.Visibility = Visibility.Visible

                        ' The status icon comes from a relative resource path built from
                        ' m_strExtraSmallImageSource, in the form Images/edge_<size>.png.
                        Me.imgStatusbar_BrowserStatus_Start.Source = New BitmapImage(New Uri("Images/" & "edge_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))
                    Catch ex As Exception
                        bBrowserErrors = True
                    End Try

                    ' Second attempt on the same control, using a fixed subfolder of the roaming
                    ' ApplicationData folder as the user data folder.
                    If bBrowserErrors = True Then
                        bBrowserErrors = False
                        Try
                            Dim oDirApplication As IO.DirectoryInfo = Nothing
                            Dim strUserProfile_AppData_Directory As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                                                        "MeldaVik\Database Test\Temp\")

                            oDirApplication = IO.Directory.CreateDirectory(strUserProfile_AppData_Directory)

                            Dim environment2 As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, oDirApplication.FullName, Nothing)
                            Await Me.wbrBerichtbody_Start.EnsureCoreWebView2Async(If(Me.wbrBerichtbody_Start.CoreWebView2 Is Nothing, environment2, Nothing))
                            If Me.datagridBerichten_Start.SelectedItem IsNot objBerichtItem Then Exit Sub
                            Me.textBlockBrowser_Start.Text = "Browser Edge 2"
                            Me.imgStatusbar_BrowserStatus_Start.Visibility = Visibility.Visible

                            Me.imgStatusbar_BrowserStatus_Start.Source = New BitmapImage(New Uri("Images/" & "edge_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))
                        Catch ex As Exception
                            bBrowserErrors = True
                        End Try

                    End If

                    ' Both WebView2 initializations failed, so the body, with images inlined, goes
                    ' to the explorer control and WebView2 is not marked active.
                    If bBrowserErrors = True Then


                        Me.m_bWebView2Active = False
                        bBrowserErrors = False
                        Try
                            Me.wbrBerichtbody_Start_Explorer.NavigateToString(strBerichtBody_Html)
                            Me.wbrBerichtbody_Start_Explorer.Visibility = Visibility.Visible
                            ' Only the status text depends on IsHighDPI; the rendering is the same
                            ' either way.
                            If IsHighDPI = True Then 'Project eigenschappen + applicatie manifest OK
                                Me.textBlockBrowser_Start.Text = "Browser explorer met (mogelijk) schalingsprobleem"
                            Else
                                Me.textBlockBrowser_Start.Text = "Browser explorer"
                            End If

                            Me.imgStatusbar_BrowserStatus_Start.Visibility = Visibility.Visible
                            Me.imgStatusbar_BrowserStatus_Start.Source = New BitmapImage(New Uri("Images/" & "explorer_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))
                        Catch ex As Exception
                            bBrowserErrors = True
                        End Try

                        ' The explorer control failed as well, so the body is written to a temp
                        ' file and opened by the default browser, with the path quoted so spaces
                        ' survive.
                        If bBrowserErrors = True Then
                            Try

                                Dim pr As New Process
                                With pr
                                    .StartInfo.FileName = GetDefaultBrowser()
                                    .StartInfo.Arguments = """" & WriteBerichtBodyToTempFile(strBerichtBody_Html) & """"
                                    .Start()
                                End With
                                Me.textBlockBrowser_Start.Text = "Eigen browser gestart"
                            Catch ex As Exception
                                ' A failed start still changes the status, shown in red, and the
                                ' explorer icon is set below in both cases.
                                Me.textBlockBrowser_Start.Text = "Eigen browser gestart met foutmelding"
                                Me.textBlockBrowser_Start.Foreground = New SolidColorBrush(Colors.Red)
                            End Try


                            Me.imgStatusbar_BrowserStatus_Start.Visibility = Visibility.Visible
                            Me.imgStatusbar_BrowserStatus_Start.Source = New BitmapImage(New Uri("Images/" & "explorer_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))

                        End If 'IE mislukt
                    Else
                        ' WebView2 is ready, so the body is shown with inline images already
                        ' replaced by data URLs.
                        Try
                            'Het bericht
                            Me.wbrBerichtbody_Start.CoreWebView2.NavigateToString(strBerichtBody_Html)
                            Me.txtBerichtBody_Start.Visibility = Visibility.Collapsed
                            Me.wbrBerichtbody_Start.Visibility = Visibility.Visible

                            Me.m_bWebView2Active = True
                        Catch ex As Exception
                            bBrowserErrors = True
                        End Try
                        ' Navigating in WebView2 threw, so the same chain continues with the
                        ' explorer control.
                        If bBrowserErrors = True Then

                            Me.m_bWebView2Active = False
                            bBrowserErrors = False

                            Try
                                Me.wbrBerichtbody_Start_Explorer.NavigateToString(strBerichtBody_Html)
                                Me.wbrBerichtbody_Start_Explorer.Visibility = Visibility.Visible
                                If IsHighDPI = True Then
                                    Me.textBlockBrowser_Start.Text = "Browser explorer met (mogelijk) schalingsprobleem"
                                Else
                                    Me.textBlockBrowser_Start.Text = "Browser explorer"
                                End If

                                Me.imgStatusbar_BrowserStatus_Start.Visibility = Visibility.Visible
                                Me.imgStatusbar_BrowserStatus_Start.Source = New BitmapImage(New Uri("Images/" & "explorer_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))
                            Catch ex As Exception
                                bBrowserErrors = True
                            End Try

                            ' The explorer control also failed, so WebView2 gets one more try with
                            ' the body that has no inlined images.
                            If bBrowserErrors = True Then
                                bBrowserErrors = False
                                Try
                                    'Alternatieve weergave zonder ingevoegde afbeeldingen
                                    Me.wbrBerichtbody_Start.CoreWebView2.NavigateToString(strBerichtBodyExplorer)
                                    Me.txtBerichtBody_Start.Visibility = Visibility.Collapsed
                                    Me.wbrBerichtbody_Start.Visibility = Visibility.Visible

                                    ' Except compares the same object instances held in both
                                    ' lists. With lstTempAttachments {a, b}, where a was inlined,
                                    ' and objListAttachments {b}, only a is added back, so the
                                    ' image can be opened from the grid.
                                    If attachmentInRichTextBody IsNot Nothing Then
                                        'Zodat de bestanden aangeklikt kunnen worden
                                        For Each Item As MailAttachment In lstTempAttachments.Except(objListAttachments).ToList()
                                            objListAttachments.Add(Item)
                                        Next
                                    End If

                                    ' The status names the last inlined file in red, telling the
                                    ' user where to find it in the attachment grid.
                                    If strFileName <> String.Empty Then
                                        Me.textBlockBrowser_Start.Text = "Edge als fall back browser voor" & System.Environment.NewLine & "- " & strFileName & System.Environment.NewLine & "Het bestand staat rechtsonder"
                                        Me.textBlockBrowser_Start.Foreground = New SolidColorBrush(Colors.Red)
                                    Else
                                        Me.textBlockBrowser_Start.Text = "Edge als fall back browser"
                                    End If

                                    Me.imgStatusbar_BrowserStatus_Start.Visibility = Visibility.Visible
                                    Me.imgStatusbar_BrowserStatus_Start.Source = New BitmapImage(New Uri("Images/" & "edge_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))

                                    Me.m_bWebView2Active = True
                                Catch ex As Exception
                                    bBrowserErrors = True
                                End Try
                                ' Last resort: the external default browser with the non-inlined
                                ' body.
                                If bBrowserErrors = True Then 'IE mislukt
                                    Try
                                        Dim pr As New Process
                                        With pr
                                            .StartInfo.FileName = GetDefaultBrowser()
                                            .StartInfo.Arguments = """" & WriteBerichtBodyToTempFile(strBerichtBodyExplorer) & """"
                                            .Start()
                                        End With
                                        Me.textBlockBrowser_Start.Text = "Eigen browser gestart"
                                    Catch ex As Exception
                                        Me.textBlockBrowser_Start.Text = "Eigen browser gestart met foutmelding"
                                        Me.textBlockBrowser_Start.Foreground = New SolidColorBrush(Colors.Red)
                                    End Try
                                    Me.imgStatusbar_BrowserStatus_Start.Visibility = Visibility.Visible
                                    Me.imgStatusbar_BrowserStatus_Start.Source = New BitmapImage(New Uri("Images/" & "explorer_" & Me.m_strExtraSmallImageSource & ".png", UriKind.Relative))

                                End If 'IE mislukt

                            End If
                        End If

                    End If ' bBrowserErrors = True then
                Else
                    'Geen HTML: toon de platte tekst
                    Me.txtBerichtBody_Start.Text = .Body
                    ' Plain-text mail has nothing inlined, so every decoded attachment goes to the
                    ' grid, and objListAttachments now refers to the same collection.
                    Me.txtBerichtBody_Start.Visibility = Visibility.Visible
                    Me.wbrBerichtbody_Start.Visibility = Visibility.Collapsed
                    Me.wbrBerichtbody_Start_Explorer.Visibility = Visibility.Collapsed
                    objListAttachments = lstTempAttachments
                End If

                ' The subject goes back to black here, and turns red again only for an undelivered
                ' message without attachments.
                Me.txtOnderwerp_Start.Foreground = New SolidColorBrush(Colors.Black)

                'Display the attachments in datagrid
                If objListAttachments.Count > 0 Then

                    ' The grid is filled from objListAttachments, and the row span of 1 below
                    ' leaves the lower row of the layout for the attachment grid.
                    With Me.datagridAttachments_Start
                        Me.datagridAttachments_Start.Visibility = Visibility.Visible
                        Me.imgAttachment_Start.Visibility = Visibility.Visible
                        .ItemsSource = objListAttachments
                        .Items.Refresh()

                        .Visibility = Visibility.Visible

                        .BringIntoView()
                        .UpdateLayout()
                        .GridLinesVisibility = DataGridGridLinesVisibility.All

                    End With

                    Me.imgAttachment_Start.Visibility = Visibility.Visible

                    Grid.SetRowSpan(Me.wbrBerichtbody_Start, 1)
                    Grid.SetRowSpan(Me.txtBerichtBody_Start, 1)

                ' An undelivered message with no attachments shows a red subject and the
                ' not-delivered icon, and the body takes both rows.
                ElseIf .NotDelivered = True Then
                    Me.txtOnderwerp_Start.Foreground = New SolidColorBrush(Colors.Red)
                    Me.datagridAttachments_Start.Visibility = Visibility.Collapsed
                    Grid.SetRowSpan(Me.wbrBerichtbody_Start, 2)
                    Grid.SetRowSpan(Me.txtBerichtBody_Start, 2)
                    Me.imgAttachment_Start.Visibility = Visibility.Collapsed
                    Me.imgNotDelivered_Start.Visibility = Visibility.Visible
                Else
                    'Bevatten geen attachments
                    Me.datagridAttachments_Start.Visibility = Visibility.Collapsed

                    ' Without attachments the body takes both grid rows and the attachment grid
                    ' and icon are hidden.
                    Grid.SetRowSpan(Me.wbrBerichtbody_Start, 2)
                    Grid.SetRowSpan(Me.txtBerichtBody_Start, 2)
                    Me.imgAttachment_Start.Visibility = Visibility.Collapsed

                End If
            End With

            'Omdat er gewerkt wordt met een objBericht een reset er achteraan!
            Me.SetMailItem_Visible_Start()

            ' Reached only when nothing above threw, so the message is fully shown before it can
            ' be deleted or archived.
            Me.btnStart_Delete.IsEnabled = True
            Me.btnStart_Archief.IsEnabled = True

        Catch ex As Exception
            ' Any unexpected error is shown with the method name and also reported in the status
            ' bar.
            MsgBox("DatagridBerichten_Start_SelectionChangedAsync" & System.Environment.NewLine & System.Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "MeldaVik")
            Me.lblStatusbar_CurrentStatus.Content = "Mail opvragen vanuit Start niet gelukt"

        Finally
            ' Runs on every path, including the early exits and the Exit Sub after an await.
            Me.SetEnabled_cmdKoppelenAanPatient()
        End Try

    End Sub

    ''' <summary>
    ''' Writes the HTML under the temp data folder, creating the folder if needed, with a new GUID
    ''' in "N" format (32 hex digits, no hyphens) as the file name, so each call gets its own file.
    ''' The text is saved as UTF-8, matching the charset the body was rewritten to, and the full
    ''' path is returned for the browser command line.
    ''' </summary>
    Private Function WriteBerichtBodyToTempFile(strHtml As String) As String
        Dim oDir As IO.DirectoryInfo = IO.Directory.CreateDirectory(UserProfile_AppData_Directory_Temp)
        Dim strPath As String = System.IO.Path.Combine(oDir.FullName, System.Guid.NewGuid().ToString("N") & ".html")
        IO.File.WriteAllText(strPath, strHtml, System.Text.Encoding.UTF8)
        Return strPath
    End Function

    Private Delegate Sub UpdateProgressBarDelegate(dp As System.Windows.DependencyProperty, value As Object)

End Class ' MainWindow
