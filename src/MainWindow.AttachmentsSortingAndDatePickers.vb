' Handles the message-grid buttons that save mail attachments to a temporary folder and open them,
' the ribbon expand toggle, single-column sorting of the message grids, and input checks for the
' two "from" date pickers on the deleted and archive tabs. Attachment handlers build each target
' path through GetTempFilePath, so every file stays inside the TempFiles folder under
' CurrentPath_ZorgMail. Sorting stores the chosen property per grid, keyed by the grid's Name.
' Date handlers share the m_bIsLoading guard, and PART_TextBox_TextChanged reports bad input by
' calling the pickers' DateValidationError handlers directly with its own event arguments.
Imports System
Imports System.Globalization
Imports System.Threading
Imports System.Security
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Imports SyteNo.Request
Imports System.Windows.Controls.Ribbon

Partial Public Class MainWindow
    Inherits System.Windows.Window


#Region " Declarations "

    ' Used when initialising the data for the various screens.
    ' (Prevents possible recursive loops when repopulating the data)

#End Region

#Region " Attachments "

    ' Save the attachments of the selected message to the temporary folder and open them.
    Private Sub ToolTipService_datagridBerichten_Attachment_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim selectedBericht As Bericht
        Dim tempDirectory As DirectoryInfo
        Dim objMessage As EmailMessage
        Try
            ' The button sits in a grid row, so its DataContext is the row's Bericht; a different
            ' DataContext type makes CType throw and lands in the outer Catch.
            selectedBericht = CType(CType(sender, Button).DataContext, Bericht)
            If selectedBericht IsNot Nothing Then
                tempDirectory = Nothing
                ' CreateDirectory returns the existing folder when it is already there, so these
                ' calls are harmless on repeat clicks; only the TempFiles result is kept for
                ' building paths.
                tempDirectory = Directory.CreateDirectory(CurrentPath_ZorgMail)
                tempDirectory = Directory.CreateDirectory(CurrentPath_ZorgMail + "TempFiles\")

                ' The message is rebuilt from its stored raw source on every click, so the
                ' attachments come from Mail_Raw and not from any earlier decoded copy.
                objMessage = New EmailMessage()
                objMessage.m_SourceCode = selectedBericht.Mail_Raw
                objMessage.m_UniqueID = selectedBericht.BerichtID
                objMessage.DecodeMail(False)

                ' With no attachments the loop is skipped and the click does nothing visible.
                If objMessage.Attachments.Count <> 0 Then
                    For Each attachment As MailAttachment In objMessage.Attachments
                        ' Skip attachments that are embedded in the HTML body.
                        Dim bIsInline As Boolean = False
                        ' An attachment counts as inline when its Content-ID occurs anywhere in
                        ' the HTML body text, for example an image referenced as cid:... in an img
                        ' tag; attachments without a Content-ID, or messages without an HTML body,
                        ' are always saved and opened.
                        If objMessage.BodyHTML IsNot Nothing Then
                            Dim strBody As String = objMessage.BodyHTML
                            If attachment.m_ContentID IsNot Nothing AndAlso strBody.IndexOf(attachment.m_ContentID) > -1 Then
                                bIsInline = True
                            End If
                        End If

                        If Not bIsInline Then
                            ' GetTempFilePath throws for a name that would resolve outside the
                            ' folder or is empty; that exception is not caught by the inner Try,
                            ' so it ends the loop and skips any remaining attachments in favour of
                            ' the outer message.
                            Dim strFilePath As String = GetTempFilePath(tempDirectory.FullName, attachment.FileName)
                            ' An existing file with the same name is overwritten with this
                            ' attachment.
                            attachment.SaveToFile(strFilePath)
                            Try
                                ' The saved file name is used as the search pattern, which
                                ' confirms the file exists before it is opened; normally this
                                ' yields exactly one match.
                                Dim strFiles() As String = Directory.GetFiles(CurrentPath_ZorgMail + "TempFiles\", Path.GetFileName(strFilePath))
                                If strFiles.Length = 0 Then
                                    MessageBox.Show(String.Format("Het bestand '{0}' van  is niet gevonden.", attachment.FileName), ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                                Else
                                    ' Process.Start hands each file to the operating system to
                                    ' open.
                                    For Each strFile As String In strFiles
                                        Process.Start(strFile)
                                    Next
                                End If
                            Catch ex As Exception
                                ' Failures while locating or opening one file are reported here,
                                ' and the loop continues with the next attachment.
                                MessageBox.Show(String.Format("Het bestand '{0}' van  is niet gevonden.", attachment.FileName) + Environment.NewLine + Environment.NewLine + ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                            End Try
                        End If
                    Next
                End If
                objMessage = Nothing
            End If
        Catch ex As Exception
            ' Errors before or during saving are shown with "onbekend" because the attachment name
            ' may not be known at this point.
            MessageBox.Show(String.Format("Het bestand '{0}' van  is niet gevonden.", "onbekend") + Environment.NewLine + Environment.NewLine + ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub

    ' Save the selected attachment to the temporary folder and open it.
    Private Sub ToolTipService_datagridAttachments_Attachment_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' Rows of the attachments grid are bound to MailAttachment objects, so the attachment
            ' comes straight from the clicked button's DataContext without decoding the message
            ' again.
            Dim selectedAttachment As MailAttachment = CType(CType(sender, Button).DataContext, MailAttachment)
            If selectedAttachment IsNot Nothing Then
                Directory.CreateDirectory(CurrentPath_ZorgMail)
                ' The parent folder is created first, then TempFiles, whose full name is the
                ' folder passed to GetTempFilePath.
                Dim strFilePath As String = GetTempFilePath(Directory.CreateDirectory(CurrentPath_ZorgMail + "TempFiles\").FullName, selectedAttachment.FileName)
                selectedAttachment.SaveToFile(strFilePath)
                Try
                    Dim strFiles() As String = Directory.GetFiles(CurrentPath_ZorgMail + "TempFiles\", Path.GetFileName(strFilePath))
                    If strFiles.Length = 0 Then
                        MessageBox.Show(String.Format("Het bestand '{0}' van  is niet gevonden.", selectedAttachment.FileName), ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                    Else
                        For Each strFile As String In strFiles
                            Process.Start(strFile)
                        Next
                    End If
                Catch ex As Exception
                    MessageBox.Show(String.Format("Het bestand '{0}' van  is niet gevonden.", selectedAttachment.FileName) + Environment.NewLine + Environment.NewLine + ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                End Try
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("Het bestand '{0}' van  is niet gevonden.", "onbekend") + Environment.NewLine + Environment.NewLine + ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub

    ' Build the full path of an attachment file inside the given folder.
    Private Function GetTempFilePath(ByVal strFolder As String, ByVal strFileName As String) As String
        ' GetFullPath resolves relative parts of the folder, and a trailing separator is added so
        ' the prefix test below cannot match a sibling folder; for example "C:\Z\TempFiles" would
        ' otherwise also be a prefix of "C:\Z\TempFilesX\a.pdf".
        Dim strBase As String = Path.GetFullPath(strFolder)
        If Not strBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then strBase += Path.DirectorySeparatorChar
        ' Path.GetFileName drops any directory parts in the attachment name, so "..\..\a.pdf"
        ' becomes "a.pdf" and resolves to "C:\Z\TempFiles\a.pdf".
        Dim strPath As String = Path.GetFullPath(Path.Combine(strBase, Path.GetFileName(strFileName)))
        ' The result must start with the folder path (case-insensitive, as Windows paths are) and
        ' must be longer than it; an empty file name combines to the folder itself, has equal
        ' length and is rejected.
        If Not strPath.StartsWith(strBase, StringComparison.OrdinalIgnoreCase) OrElse strPath.Length = strBase.Length Then
            Throw New UnauthorizedAccessException(String.Format("Ongeldige bestandsnaam '{0}'", strFileName))
        End If
        Return strPath
    End Function

#End Region

#Region " Ribbon "

    ' Expand or minimize the ribbon.
    Private Sub ToolTipService_RibbonButtonExpand()
        With cmdExpand
            ' The button shows the action it will perform: while the ribbon is minimized it offers
            ' expanding, otherwise minimizing. The image files are chosen by joining the
            ' "minimize_" or "maximize_" prefix with the size-specific name fields.
            If Ribbon.IsMinimized Then
                .SmallImageSource = New BitmapImage(New Uri("Images/minimize_" + m_strSmallImageSource + ".png", UriKind.Relative))
                .ToolTipImageSource = New BitmapImage(New Uri("Images/minimize_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))

                .ToolTipTitle = "Het lint uitvouwen (Ctrl + F1)"
                .ToolTipDescription = "Het lint weergeven zodat het altijd is uitgevouwen, ook als op een opdracht is geklikt"

            Else
                .SmallImageSource = New BitmapImage(New Uri("Images/maximize_" + m_strSmallImageSource + ".png", UriKind.Relative))
                .ToolTipImageSource = New BitmapImage(New Uri("Images/maximize_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))

                .ToolTipTitle = "Het lint minimaliseren (Ctrl + F1)"
                .ToolTipDescription = "Alleen de namen van de tabbladen weergeven op het lint"

            End If
        End With
    End Sub

#End Region

#Region " Datagrid Archief, Delete "
    ''' <summary>
    ''' Sorts a grid by one column only, marks that column's sort arrow, and remembers the chosen
    ''' property for the grid; any exception is swallowed, leaving the grid as it was at that point.
    ''' </summary>
    Private Sub ApplySortDescriptions(ByVal myDatagrid As DataGrid, ByVal myColumn As DataGridColumn, ByVal listSortDirection As System.ComponentModel.ListSortDirection)
        Try
            ' Clearing first means each call replaces the previous sort instead of adding a
            ' secondary key.
            myDatagrid.Items.SortDescriptions.Clear()
            ' Columns without a SortMemberPath sort by EMailDate.
            Dim strSortDescriptionpropertyName As String = GetSortPropertyName(myColumn)
            myDatagrid.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription(strSortDescriptionpropertyName, listSortDirection))
            ' The header arrow is set separately because adding a SortDescription in code does not
            ' mark the column header.
            ApplySortDirection(myDatagrid, myColumn, listSortDirection)


            ' The grid's Name decides which pair of sort fields is updated; any grid other than
            ' the archive and delete grids writes to the Start fields.
            If myDatagrid.Name = "datagridBerichten_Archief" Then
                Sort_PropertyName_Archief = strSortDescriptionpropertyName
                Sort_Direction_Archief = IIf(listSortDirection = System.ComponentModel.ListSortDirection.Descending, "Ascending", "Descending")
            ElseIf myDatagrid.Name = "datagridBerichten_Delete" Then
                Sort_PropertyName_Delete = strSortDescriptionpropertyName
                Sort_Direction_Delete = IIf(listSortDirection = System.ComponentModel.ListSortDirection.Descending, "Ascending", "Descending")
            Else
                Sort_PropertyName_Start = strSortDescriptionpropertyName
                Sort_Direction_Start = IIf(listSortDirection = System.ComponentModel.ListSortDirection.Descending, "Ascending", "Descending")
            End If

            ' Refresh rebuilds the view so the new sort description takes effect immediately.
            myDatagrid.Items.Refresh()

        Catch ex As Exception
        End Try
    End Sub

    Private Function GetSortPropertyName(ByVal myColumn As DataGridColumn) As String
        Dim val As String
        ' In Visual Basic, Nothing compares equal to "", so a column with no SortMemberPath at all
        ' also falls back to EMailDate.
        If myColumn.SortMemberPath <> "" Then
            val = myColumn.SortMemberPath
        Else
            val = "EMailDate"
        End If
        Return val
    End Function

    Private Sub ApplySortDirection(ByVal myDatagrid As DataGrid, ByVal col As DataGridColumn, ByVal listSortDirection As System.ComponentModel.ListSortDirection)
        Try
            ' Every column's arrow is cleared first so that only the sorted column shows one.
            For Each column In myDatagrid.Columns
                column.SortDirection = Nothing
            Next
            col.SortDirection = New System.Nullable(Of System.ComponentModel.ListSortDirection)(listSortDirection)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " Start DatePickers1 "

#Region "Datum tab 'Start' "

#End Region

#Region " DatePickers 'Verwijderd' "

    Private Sub ChkDateFrom_Deleted_Checked(sender As Object, e As RoutedEventArgs) Handles chkDateFrom_Deleted.Checked
        ' m_bIsLoading suppresses these handlers while screens are being filled, so programmatic
        ' changes to the check box do not trigger validation.
        If Not m_bIsLoading Then
            Try
                Dim strValue As String = datePicker_Delete_From.Text
                ' ValdateText receives the picker's current text when the date filter is switched
                ' on.
                ValdateText(datePicker_Delete_From, strValue)
                SetEnabled_btnDelete_Inlezen()
            Catch ex As Exception
                ' The button state is re-evaluated even when validation throws, so a failure does
                ' not leave it stale.
                SetEnabled_btnDelete_Inlezen()
            End Try
            ' The flag records the check box state as 1 for on and 0 for off, and is set after the
            ' button state has been updated.
            CheckedFromDate_Delete = 1
        End If
    End Sub

    Private Sub ChkDateFrom_Deleted_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkDateFrom_Deleted.Unchecked
        If Not m_bIsLoading Then
            ' The text is cleared only while the read button is disabled, so a date that already
            ' enabled it survives unchecking.
            If Not btnDelete_Inlezen.IsEnabled Then datePicker_Delete_From.Text = ""
            SetEnabled_btnDelete_Inlezen()
            CheckedFromDate_Delete = 0
        End If
    End Sub

    Private Sub DatePicker_Delete_From_DateValidationError(sender As Object, e As DatePickerDateValidationErrorEventArgs) Handles datePicker_Delete_From.DateValidationError
        If Not m_bIsLoading Then
            Try
                Dim strErrorMessage As String = e.Exception.Message
                ' SetEnabled_btnDelete_Inlezen runs before the button is forced off, so the error
                ' state always wins over whatever that call decided.
                SetEnabled_btnDelete_Inlezen()

                ' The label shows the exception's message in red; PART_TextBox_TextChanged also
                ' calls this handler with its own FormatException to report invalid typing.
                Me.lblDateFrom_Deleted.Content = strErrorMessage
                Me.lblDateFrom_Deleted.Foreground = New SolidColorBrush(Colors.Red)
                Me.btnDelete_Inlezen.IsEnabled = False


            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Both a picked date and typed characters re-evaluate the read button.
    ''' </summary>
    Private Sub DatePicker_Delete_From_SelectedDateChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles datePicker_Delete_From.SelectedDateChanged
        If Not m_bIsLoading Then SetEnabled_btnDelete_Inlezen()
    End Sub

    Private Sub DatePicker_Delete_From_TextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs) Handles datePicker_Delete_From.TextInput
        If Not m_bIsLoading Then SetEnabled_btnDelete_Inlezen()
    End Sub

#End Region

#Region " DatePickers 'Archief' "

    ''' <summary>
    ''' Archive-tab counterpart of the deleted-tab handlers above, working on
    ''' datePicker_Archief_From, lblDateFrom_Archief, btnArchief_Inlezen and
    ''' CheckedFromDate_Archief.
    ''' </summary>
    Private Sub ChkDateFrom_Archief_Checked(sender As Object, e As RoutedEventArgs) Handles chkDateFrom_Archief.Checked
        If Not m_bIsLoading Then
            Try
                Dim strValue As String = datePicker_Archief_From.Text
                ValdateText(datePicker_Archief_From, strValue)
                SetEnabled_btnArchief_Inlezen()
            Catch ex As Exception
                SetEnabled_btnArchief_Inlezen()
            End Try
            CheckedFromDate_Archief = 1
        End If
    End Sub

    Private Sub ChkDateFrom_Archief_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkDateFrom_Archief.Unchecked
        If Not m_bIsLoading Then
            If Not btnArchief_Inlezen.IsEnabled Then datePicker_Archief_From.Text = ""
            SetEnabled_btnArchief_Inlezen()
            CheckedFromDate_Archief = 0
        End If
    End Sub

    ''' <summary>
    ''' Same order as the deleted-tab version: the enable check runs first and the button is then
    ''' forced off so the error message stays in force.
    ''' </summary>
    Private Sub DatePicker_Archief_From_DateValidationError(sender As Object, e As DatePickerDateValidationErrorEventArgs) Handles datePicker_Archief_From.DateValidationError
        If Not m_bIsLoading Then
            Try
                Dim strErrorMessage As String = e.Exception.Message
                SetEnabled_btnArchief_Inlezen()

                Me.lblDateFrom_Archief.Content = strErrorMessage
                Me.lblDateFrom_Archief.Foreground = New SolidColorBrush(Colors.Red)
                Me.btnArchief_Inlezen.IsEnabled = False

            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub DatePicker_Archief_From_SelectedDateChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles datePicker_Archief_From.SelectedDateChanged
        If Not m_bIsLoading Then SetEnabled_btnArchief_Inlezen()
    End Sub

    Private Sub DatePicker_Archief_From_TextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs) Handles datePicker_Archief_From.TextInput
        If Not m_bIsLoading Then SetEnabled_btnArchief_Inlezen()
    End Sub
#End Region

#Region " All DatePickers "

#Region " TextBox "
    ''' <summary>
    ''' Checks text typed into a date picker's inner TextBox on every change. Short input is allowed
    ''' as long as it holds only digits and separators, 8 or 9 characters are checked for a
    ''' plausible day-month-year shape, and a parseable date is normalised, held at 2017 or later
    ''' and written to SelectedDate.
    ''' </summary>
    Private Sub PART_TextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not m_bIsLoading Then
            Dim strValue As String = CType(sender, TextBox).Text
            Dim dpickupdated As DatePicker = Nothing
            Try
                ' The sender is the template's TextBox, so the owning DatePicker is found by
                ' walking up the visual tree.
                Dim parentVisual As Visual = TryCast(TryCast(sender, DependencyObject), Visual)

                ' walk up visual tree and find first DatePicker ancestor.
                Dim loopCounter As Int64 = 0
                While parentVisual IsNot Nothing
                    If TypeOf parentVisual Is DatePicker Then
                        dpickupdated = DirectCast(parentVisual, DatePicker)

                        Exit While
                    End If
                    ' The walk stops after at most 102 visuals, so a TextBox outside any
                    ' DatePicker ends with dpickupdated left Nothing and nothing further happens.
                    If loopCounter > 100 Then
                        Exit While
                    End If
                    parentVisual = TryCast(VisualTreeHelper.GetParent(parentVisual), Visual)
                    loopCounter += 1
                End While
            Catch ex As Exception
            End Try
            If dpickupdated IsNot Nothing Then
                ' Any picker not named datePicker_Delete_From is treated as the archive picker.
                ' The label is reset and the read button disabled on every change, so only a date
                ' accepted below turns it back on through SetEnabled.
                If dpickupdated.Name = "datePicker_Delete_From" Then
                    lblDateFrom_Deleted.Foreground = SystemColors.ControlTextBrush
                    lblDateFrom_Deleted.Content = "Datum vanaf"
                    btnDelete_Inlezen.IsEnabled = False
                Else
                    lblDateFrom_Archief.Foreground = SystemColors.ControlTextBrush
                    lblDateFrom_Archief.Content = "Datum vanaf"
                    btnArchief_Inlezen.IsEnabled = False
                End If

                ' Emptied text clears the picker and leaves the button disabled.
                If strValue = String.Empty Then
                    dpickupdated.Text = String.Empty
                    Exit Sub
                End If
                Try
                    Dim shortPattern As String = Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern
                    Dim retDate As Date
                    ' Fewer than 8 characters is treated as still being typed: the label asks for
                    ' completion, and each character must be a digit, the culture's date
                    ' separator, "/" or "-". For example "12-3" passes, while "12a" is reported as
                    ' invalid.
                    If strValue.Length < 8 Then

                        If dpickupdated.Name = "datePicker_Delete_From" Then
                            lblDateFrom_Deleted.Content = "Datum vanaf aanvullen"
                        Else
                            lblDateFrom_Archief.Content = "Datum vanaf aanvullen"
                        End If

                        For i As Integer = 0 To strValue.Length - 1 Step 1
                            If Not IsNumeric(strValue.Substring(i, 1)) AndAlso Not strValue.Substring(i, 1) = (Thread.CurrentThread.CurrentCulture.DateTimeFormat.DateSeparator) AndAlso Not strValue.Substring(i, 1) = "/" AndAlso Not strValue.Substring(i, 1) = "-" Then
                                Dim errorArgs As New DatePickerDateValidationErrorEventArgs(New FormatException(String.Format("Ongeldige datum '{0}'", strValue)), strValue)
                                If dpickupdated.Name = "datePicker_Delete_From" Then
                                    DatePicker_Delete_From_DateValidationError(sender, errorArgs)
                                Else
                                    DatePicker_Archief_From_DateValidationError(sender, errorArgs)
                                End If
                                Exit Sub
                            End If
                        Next i
                    ElseIf strValue.Length > 7 Then
                        ' For 8 or 9 characters the first separator is accepted freely, and any
                        ' later separator must be followed by exactly four characters. In
                        ' "1-2-2024" the second "-" leaves "-2024" (length 5) and checking goes
                        ' on, while "1-12-202" leaves "-202" and the handler quietly waits for
                        ' more input.
                        If strValue.Length < 10 Then
                            If dpickupdated.Name = "datePicker_Delete_From" Then
                                lblDateFrom_Deleted.Content = "Datum vanaf aanvullen"
                            Else
                                lblDateFrom_Archief.Content = "Datum vanaf aanvullen"
                            End If
                            Dim isToAdd As Boolean = False
                            For i As Integer = 0 To strValue.Length - 1 Step 1
                                If Not IsNumeric(strValue.Substring(i, 1)) Then
                                    If strValue.Substring(i, 1) = Thread.CurrentThread.CurrentCulture.DateTimeFormat.DateSeparator Then
                                        If isToAdd = False Then
                                            isToAdd = True
                                        Else
                                            If strValue.Substring(i).Length = 5 Then
                                            Else
                                                Exit Sub
                                            End If
                                        End If
                                    ElseIf strValue.Substring(i, 1) = "/" Then
                                        If isToAdd = False Then
                                            isToAdd = True
                                        Else
                                            If strValue.Substring(i).Length = 5 Then
                                            Else
                                                Exit Sub
                                            End If
                                        End If
                                    ElseIf strValue.Substring(i, 1) = "-" Then
                                        If isToAdd = False Then
                                            isToAdd = True
                                        Else
                                            If strValue.Substring(i).Length = 5 Then
                                            Else
                                                Exit Sub
                                            End If
                                        End If
                                    Else

                                        Dim errorArgs As New DatePickerDateValidationErrorEventArgs(New FormatException(String.Format("Ongeldige datum '{0}'", strValue)), strValue)
                                        If dpickupdated.Name = "datePicker_Delete_From" Then
                                            DatePicker_Delete_From_DateValidationError(sender, errorArgs)
                                        Else
                                            DatePicker_Archief_From_DateValidationError(sender, errorArgs)
                                        End If
                                        Exit Sub
                                    End If
                                End If
                            Next i
                        End If

                        ' Text that Visual Basic can read as a date is rewritten in the culture's
                        ' short date pattern, so the exact parse below matches whatever separators
                        ' were typed.
                        If IsDate(strValue) Then
                            strValue = Format(CDate(strValue), shortPattern)
                        End If
                        ' With a Dutch short pattern such as d-M-yyyy, "3/5/2024" is reformatted
                        ' to "3-5-2024" and parses here.
                        If Date.TryParseExact(strValue, shortPattern, Thread.CurrentThread.CurrentCulture, DateTimeStyles.None, retDate) Then
                            ' Dates before 2017 are raised to 1 January 2017. For example
                            ' "5-3-2015" shows 1/1/2017 in the picker, while strValue becomes
                            ' "1-1-2017" for the CDate calls below.
                            If retDate.Year < 2017 Then
                                dpickupdated.Text = "1/1/2017"
                                strValue = "1-1-2017"
                            End If

                            ' SelectedDate and DisplayDate are both set, so the calendar opens on
                            ' the accepted date; a corrected date also keeps a red label
                            ' explaining the correction.
                            If dpickupdated.Name = "datePicker_Delete_From" Then
                                datePicker_Delete_From.SelectedDate = CDate(strValue)
                                datePicker_Delete_From.DisplayDate = CDate(strValue)
                                If retDate.Year < 2017 Then
                                    lblDateFrom_Deleted.Foreground = New SolidColorBrush(Colors.Red)
                                    lblDateFrom_Deleted.Content = "Datum vanaf (gecorrigeerd naar 1-1-2017)"
                                Else
                                    lblDateFrom_Deleted.Content = "Datum vanaf"
                                End If
                                SetEnabled_btnDelete_Inlezen()
                            Else
                                datePicker_Archief_From.SelectedDate = CDate(strValue)
                                datePicker_Archief_From.DisplayDate = CDate(strValue)
                                If retDate.Year < 2017 Then
                                    lblDateFrom_Archief.Foreground = New SolidColorBrush(Colors.Red)
                                    lblDateFrom_Archief.Content = "Datum vanaf (gecorrigeerd naar 1-1-2017)"
                                Else
                                    lblDateFrom_Archief.Content = "Datum vanaf"
                                End If
                                SetEnabled_btnArchief_Inlezen()
                            End If

                            ' A date accepted here ends the handler, and the button state is left
                            ' to SetEnabled.
                            Exit Sub
                        Else
                            Dim errorArgs As New DatePickerDateValidationErrorEventArgs(New FormatException(String.Format("Ongeldige datum '{0}'", strValue)), strValue)
                            If dpickupdated.Name = "datePicker_Delete_From" Then
                                DatePicker_Delete_From_DateValidationError(sender, errorArgs)
                            Else
                                DatePicker_Archief_From_DateValidationError(sender, errorArgs)
                            End If
                            Exit Sub
                        End If
                    Else
                        If Not IsNumeric(strValue) Then
                            Dim errorArgs As New DatePickerDateValidationErrorEventArgs(New FormatException(String.Format("Ongeldige datum '{0}'", strValue)), strValue)
                            If dpickupdated.Name = "datePicker_Delete_From" Then
                                DatePicker_Delete_From_DateValidationError(sender, errorArgs)
                            Else
                                DatePicker_Archief_From_DateValidationError(sender, errorArgs)
                            End If
                            Exit Sub
                        Else
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception
                    ' Anything that throws during checking, for example CDate on text that IsDate
                    ' accepted but the culture cannot convert, is reported through the same
                    ' validation-error handler.
                    Dim errorArgs As New DatePickerDateValidationErrorEventArgs(New FormatException(String.Format("Ongeldige datum '{0}'", strValue)), strValue)
                    If dpickupdated IsNot Nothing Then
                        If dpickupdated.Name = "datePicker_Delete_From" Then
                            DatePicker_Delete_From_DateValidationError(sender, errorArgs)
                        Else
                            DatePicker_Archief_From_DateValidationError(sender, errorArgs)
                        End If
                    End If
                    Exit Sub
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' When focus leaves the inner TextBox, its text is turned into a date and rewritten in the
    ''' short pattern before being passed to ValdateText. Text that CDate cannot read throws and is
    ''' silently ignored, so nothing is validated in that case.
    ''' </summary>
    Private Sub PART_TextBox_PreviewLostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        If Not m_bIsLoading Then
            Try
                Dim senderTextBox As TextBox = CType(sender, TextBox)
                If senderTextBox.IsEnabled Then
                    Dim strValue As String = senderTextBox.Text
                    Dim shortPattern As String = Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern
                    strValue = Format(CDate(strValue), shortPattern)
                    ' Unlike the check-box handlers, which pass the DatePicker, this call passes
                    ' the TextBox itself as the control.
                    ValdateText(sender, strValue)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

#End Region


#End Region


End Class
