' Keeps the main window's buttons, labels and message panes in step with the current selections on
' the Start, Archief and Delete tabs, and applies a single sort key to a DataGrid. The two
' read-button methods share the window's CurrentOperator field and set it only when the chosen
' operator is allowed to read. Each enabling method first puts its controls into a disabled or
' default state and then turns on only what the current selection allows. Because of this, they
' can be called again after any selection or checkbox change without leftover state.
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports SyteNo.Request

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Decides whether the Archief read button may be used for the operator chosen in
    ''' cboOperators_Archief. A non-admin is blocked when the operator's Hosted_Mail_Key is Nothing,
    ''' empty or whitespace, or when the date filter is checked but no date is picked. An admin
    ''' always passes the final test. For example, an admin with key "  " and a checked but empty
    ''' date still gets the button enabled.
    ''' </summary>
    Private Sub SetEnabled_btnArchief_Inlezen()
        'disable button
        btnArchief_Inlezen.IsEnabled = False
        ' The date picker and its label start disabled and grey, and are re-enabled below only
        ' when chkDateFrom_Archief is checked.
        datePicker_Archief_From.IsEnabled = False
        lblDateFrom_Archief.IsEnabled = False
        lblDateFrom_Archief.Foreground = New SolidColorBrush(Colors.LightGray) 'widgets zonder tekstkleur 

        ' Any exception leaves the controls in the disabled state set above, and nothing is
        ' reported. This covers a SelectedValue that cannot be cast to Behandelaar.
        Try
            If cboOperators_Archief.SelectedItem IsNot Nothing Then
                Dim objCurrentOperator As Request.Behandelaar = CType(cboOperators_Archief.SelectedValue, Request.Behandelaar)

                Dim NoAccessMail2Box As Boolean = False
                ' A key that exists but is blank blocks everyone at this point, while a missing
                ' key blocks only non-admins. The admin override on the final test then lets
                ' admins through in both cases.
                If objCurrentOperator.Hosted_Mail_Key IsNot Nothing Then
                    If objCurrentOperator.Hosted_Mail_Key.Trim() = "" Then
                        NoAccessMail2Box = True
                    End If
                Else
                    If Not IsAdmin Then
                        NoAccessMail2Box = True
                    End If
                End If

                ' IsChecked is a nullable Boolean, so an indeterminate (Nothing) state is treated
                ' like unchecked here.
                If chkDateFrom_Archief.IsChecked Then
                    datePicker_Archief_From.IsEnabled = True
                    lblDateFrom_Archief.IsEnabled = True
                    ' The label is drawn in the normal text colour only when its text is exactly
                    ' "Datum vanaf". Any other content turns it red.
                    If lblDateFrom_Archief.Content.ToString() = "Datum vanaf" Then
                        lblDateFrom_Archief.Foreground = SystemColors.ControlTextBrush
                    Else
                        lblDateFrom_Archief.Foreground = New SolidColorBrush(Colors.Red)
                    End If

                    ' A checked date filter without a selected date counts as no access, which
                    ' keeps the read button disabled for non-admins.
                    If datePicker_Archief_From.SelectedDate Is Nothing Then
                        NoAccessMail2Box = True
                    End If
                End If

                ' Not binds tighter than Or, so this reads (Not NoAccessMail2Box) Or IsAdmin.
                If Not NoAccessMail2Box Or IsAdmin Then
                    'currentOperator instellen voor ophalen patient-info en berichten
                    CurrentOperator = objCurrentOperator.Operator_ID
                    btnArchief_Inlezen.IsEnabled = True
                    
                    ' Hidden keeps the panel's layout space, so the surrounding controls do not
                    ' shift when the warning appears.
                    stackPanelAccess2Mail_Archief.Visibility = Visibility.Hidden
                    txtAccess2Mail_Archief.Content = String.Empty
                Else
                    stackPanelAccess2Mail_Archief.Visibility = Visibility.Visible
                    txtAccess2Mail_Archief.Content = objCurrentOperator.OperatorFirstAndLastName & " heeft geen toegang tot ZorgMail"
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same rules as the Archief version, applied to the Delete tab's controls. Both methods write
    ''' the shared CurrentOperator, so the most recent successful call decides its value.
    ''' </summary>
    Private Sub SetEnabled_btnDelete_Inlezen()
        'disable button
        btnDelete_Inlezen.IsEnabled = False
        datePicker_Delete_From.IsEnabled = False
        lblDateFrom_Deleted.IsEnabled = False
        lblDateFrom_Deleted.Foreground = New SolidColorBrush(Colors.LightGray) 'widgets zonder tekstkleur 

        Try
            If cboOperators_Delete.SelectedItem IsNot Nothing Then
                Dim objCurrentOperator As Request.Behandelaar = CType(cboOperators_Delete.SelectedValue, Request.Behandelaar)

                Dim NoAccessMail2Box As Boolean = False
                If objCurrentOperator.Hosted_Mail_Key IsNot Nothing Then
                    If objCurrentOperator.Hosted_Mail_Key.Trim() = "" Then
                        NoAccessMail2Box = True
                    End If
                Else
                    If Not IsAdmin Then
                        NoAccessMail2Box = True
                    End If
                End If

                If chkDateFrom_Deleted.IsChecked Then
                    datePicker_Delete_From.IsEnabled = True
                    lblDateFrom_Deleted.IsEnabled = True
                    If lblDateFrom_Deleted.Content.ToString() = "Datum vanaf" Then
                        lblDateFrom_Deleted.Foreground = SystemColors.ControlTextBrush
                    Else
                        lblDateFrom_Deleted.Foreground = New SolidColorBrush(Colors.Red)
                    End If

                    If datePicker_Delete_From.SelectedDate Is Nothing Then
                        NoAccessMail2Box = True
                    End If
                End If

                If Not NoAccessMail2Box Or IsAdmin Then
                    'currentOperator instellen voor ophalen patient-info en berichten
                    CurrentOperator = objCurrentOperator.Operator_ID
                    btnDelete_Inlezen.IsEnabled = True
                    
                    stackPanelAccess2Mail_Delete.Visibility = Visibility.Hidden
                    txtAccess2Mail_Delete.Content = String.Empty
                Else
                    stackPanelAccess2Mail_Delete.Visibility = Visibility.Visible
                    txtAccess2Mail_Delete.Content = objCurrentOperator.OperatorFirstAndLastName & " heeft geen toegang tot ZorgMail"
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Enables the "save to patient" button only when the active ribbon tab has a selected message
    ''' and datagridPatienten has a selected patient. The tooltip then describes what will be saved.
    ''' If the selected tab is none of the three, the button stays disabled with the default
    ''' tooltip.
    ''' </summary>
    Private Sub SetEnabled_cmdKoppelenAanPatient()
        'disable button
        cmdKoppelenAanPatient.IsEnabled = False
        cmdKoppelenAanPatient.ToolTip = "E-mail opslaan niet mogelijk: geen selectie op patiënt en e-mail"

        Dim strVan As String

        If Ribbon.SelectedIndex = RibbonNames.RibbonName_Start Then
            If datagridBerichten_Start.SelectedItem IsNot Nothing AndAlso datagridPatienten.SelectedItem IsNot Nothing Then
                cmdKoppelenAanPatient.IsEnabled = True

                Dim selectedBericht As Bericht = CType(datagridBerichten_Start.SelectedItem, Bericht)
                Dim patient As Patient_Geblokkeerd = CType(datagridPatienten.SelectedItem, Patient_Geblokkeerd)

                '"Naam" <adres> moet "Naam" worden
                strVan = selectedBericht.Van
                ' The sender is shortened to its display part, taking the text before "<". If
                ' there is no "<", it takes the text before "@", and if neither is found, it keeps
                ' the whole string. Quotes are then stripped, so a value of "Name" followed by an
                ' address in angle brackets becomes Name.
                Dim index As Integer = strVan.IndexOf("<")
                If index > -1 Then
                    strVan = Trim(strVan.Substring(0, index))
                Else
                    index = strVan.IndexOf("@")
                    If index > -1 Then
                        strVan = Trim(strVan.Substring(0, index))
                    End If
                End If

                strVan = strVan.Replace("""", "")

                ' Tooltip fields in order: message number, shortened sender, patient number
                ' (MeldaVikNr), initials and Aanschrijfnaam.
                cmdKoppelenAanPatient.ToolTip = String.Format("{0} - e-mail van {1} opslaan bij patiënt {2} {3} {4} ", selectedBericht.BerichtNummer.ToString, strVan, patient.MeldaVikNr, patient.Initials, patient.Aanschrijfnaam)
                cmdKoppelenAanPatient.IsEnabled = True
            End If
        ElseIf Ribbon.SelectedIndex = RibbonNames.RibbonName_Archief Then
            ' Same extraction and tooltip as the Start branch, using the Archief grid. Changes to
            ' the sender parsing must be made in all three branches.
            If datagridBerichten_Archief.SelectedItem IsNot Nothing AndAlso datagridPatienten.SelectedItem IsNot Nothing Then
                Dim selectedBericht As Bericht = CType(datagridBerichten_Archief.SelectedItem, Bericht)
                Dim patient As Patient_Geblokkeerd = CType(datagridPatienten.SelectedItem, Patient_Geblokkeerd)

                '"Naam" <adres> moet "Naam" worden
                strVan = selectedBericht.Van
                Dim index As Integer = strVan.IndexOf("<")
                If index > -1 Then
                    strVan = Trim(strVan.Substring(0, index))
                Else
                    index = strVan.IndexOf("@")
                    If index > -1 Then
                        strVan = Trim(strVan.Substring(0, index))
                    End If
                End If

                strVan = strVan.Replace("""", "")

                cmdKoppelenAanPatient.ToolTip = String.Format("{0} - e-mail van {1} opslaan bij patiënt {2} {3} {4} ", selectedBericht.BerichtNummer.ToString, strVan, patient.MeldaVikNr, patient.Initials, patient.Aanschrijfnaam)
                cmdKoppelenAanPatient.IsEnabled = True
            End If

        ElseIf Ribbon.SelectedIndex = RibbonNames.RibbonName_Delete Then
            ' Same as above, using the Delete grid's selected message.
            If datagridBerichten_Delete.SelectedItem IsNot Nothing AndAlso datagridPatienten.SelectedItem IsNot Nothing Then
                Dim selectedBericht As Bericht = CType(datagridBerichten_Delete.SelectedItem, Bericht)
                Dim patient As Patient_Geblokkeerd = CType(datagridPatienten.SelectedItem, Patient_Geblokkeerd)

                '"Naam" <adres> moet "Naam" worden
                strVan = selectedBericht.Van
                Dim index As Integer = strVan.IndexOf("<")
                If index > -1 Then
                    strVan = Trim(strVan.Substring(0, index))
                Else
                    index = strVan.IndexOf("@")
                    If index > -1 Then
                        strVan = Trim(strVan.Substring(0, index))
                    End If
                End If

                strVan = strVan.Replace("""", "")

                cmdKoppelenAanPatient.ToolTip = String.Format("{0} - e-mail van {1} opslaan bij patiënt {2} {3} {4} ", selectedBericht.BerichtNummer.ToString, strVan, patient.MeldaVikNr, patient.Initials, patient.Aanschrijfnaam)
                cmdKoppelenAanPatient.IsEnabled = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Enables patient search when either the free-text filter or the postcode has non-whitespace
    ''' text. Each filled field is appended to the tooltip. For example, a filter of " abc " with an
    ''' empty postcode gives "Patiënt zoeken selectiecriterium - abc".
    ''' </summary>
    Private Sub SetEnabled_cmdZoeken_Patient()
        'disable button
        Dim enableSearch As Boolean = False
        Dim strToolTip As String = "Patiënt zoeken selectiecriterium"

        If txtZoekenPatient_Filter.Text.Trim <> "" Or txtZoekenPatient_PostalCode.Text.Trim <> "" Then
            enableSearch = True

            If txtZoekenPatient_Filter.Text.Trim <> "" Then
                strToolTip += " - " & txtZoekenPatient_Filter.Text.Trim
            End If

            If txtZoekenPatient_PostalCode.Text.Trim <> "" Then
                strToolTip += " - postcode - " & txtZoekenPatient_PostalCode.Text.Trim
            End If

            cmdZoeken_Patient.ToolTip = strToolTip
        End If
        ' This assignment also covers the disabled case and resets the tooltip to the base text
        ' when both fields are empty.
        cmdZoeken_Patient.ToolTip = strToolTip
        cmdZoeken_Patient.IsEnabled = enableSearch
    End Sub

    ''' <summary>
    ''' Shows only the sender, recipient and subject labels and values. Body, browser and attachment
    ''' controls keep their current visibility, so callers show those separately.
    ''' </summary>
    Private Sub SetMailItem_Visible_Archief()
        textBlockVan_Archief.Visibility = Visibility.Visible
        textBlockAan_Archief.Visibility = Visibility.Visible
        textBlockOnderwerp_Archief.Visibility = Visibility.Visible

        txtVan_Archief.Visibility = Visibility.Visible
        txtAan_Archief.Visibility = Visibility.Visible
        txtOnderwerp_Archief.Visibility = Visibility.Visible
    End Sub

    Private Sub SetMailItem_Visible_Delete()
        textBlockVan_Delete.Visibility = Visibility.Visible
        textBlockAan_Delete.Visibility = Visibility.Visible
        textBlockOnderwerp_Delete.Visibility = Visibility.Visible

        txtVan_Delete.Visibility = Visibility.Visible
        txtAan_Delete.Visibility = Visibility.Visible
        txtOnderwerp_Delete.Visibility = Visibility.Visible
    End Sub

    Private Sub SetMailItem_Visible_Start()
        textBlockVan_Start.Visibility = Visibility.Visible
        textBlockAan_Start.Visibility = Visibility.Visible
        textBlockOnderwerp_Start.Visibility = Visibility.Visible

        txtVan_Start.Visibility = Visibility.Visible
        txtAan_Start.Visibility = Visibility.Visible
        txtOnderwerp_Start.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Hides everything for a message on the Archief tab: headers, plain-text body, both browser
    ''' views, attachment icon and list, and the not-delivered image. Hidden rather than Collapsed
    ''' keeps the layout stable.
    ''' </summary>
    Private Sub SetMailItem_InVisible_Archief()
        textBlockVan_Archief.Visibility = Visibility.Hidden
        textBlockAan_Archief.Visibility = Visibility.Hidden
        textBlockOnderwerp_Archief.Visibility = Visibility.Hidden

        txtVan_Archief.Visibility = Visibility.Hidden
        txtAan_Archief.Visibility = Visibility.Hidden
        txtOnderwerp_Archief.Visibility = Visibility.Hidden

        txtBerichtBody_Archief.Visibility = Visibility.Hidden
        wbrBerichtbody_Archief.Visibility = Visibility.Hidden
        wbrBerichtbody_Archief_Explorer.Visibility = Visibility.Hidden

        imgAttachment_Archief.Visibility = Visibility.Hidden
        datagridAttachments_Archief.Visibility = Visibility.Hidden

        imgNotDelivered_Archief.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Delete-tab counterpart; unlike the Archief version it has only one browser view and no
    ''' not-delivered image to hide.
    ''' </summary>
    Private Sub SetMailItem_InVisible_Delete()
        textBlockVan_Delete.Visibility = Visibility.Hidden
        textBlockAan_Delete.Visibility = Visibility.Hidden
        textBlockOnderwerp_Delete.Visibility = Visibility.Hidden

        txtVan_Delete.Visibility = Visibility.Hidden
        txtAan_Delete.Visibility = Visibility.Hidden
        txtOnderwerp_Delete.Visibility = Visibility.Hidden

        txtBerichtBody_Delete.Visibility = Visibility.Hidden
        wbrBerichtbody_Delete.Visibility = Visibility.Hidden

        imgAttachment_Delete.Visibility = Visibility.Hidden
        datagridAttachments_Delete.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Start-tab counterpart with the same set of controls as the Delete version.
    ''' </summary>
    Private Sub SetMailItem_InVisible_Start()
        textBlockVan_Start.Visibility = Visibility.Hidden
        textBlockAan_Start.Visibility = Visibility.Hidden
        textBlockOnderwerp_Start.Visibility = Visibility.Hidden

        txtVan_Start.Visibility = Visibility.Hidden
        txtAan_Start.Visibility = Visibility.Hidden
        txtOnderwerp_Start.Visibility = Visibility.Hidden

        txtBerichtBody_Start.Visibility = Visibility.Hidden
        wbrBerichtbody_Start.Visibility = Visibility.Hidden

        imgAttachment_Start.Visibility = Visibility.Hidden
        datagridAttachments_Start.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Applies one sort key to the grid's view and marks the matching column header. For example,
    ''' ("", "") sorts by FormattedEMailDate in descending order. Any exception, such as a Nothing
    ''' grid, is swallowed and leaves the grid as it was up to that point.
    ''' </summary>
    Private Sub SetSortingDatagrid(currentyDatagrid As System.Windows.Controls.DataGrid, currentSort_Direction As String, currentSort_PropertyName As String)
        Try
            'Set defaults
            Dim currentSortdirection As System.ComponentModel.ListSortDirection = System.ComponentModel.ListSortDirection.Descending
            ' Only the exact text "Ascending" gives ascending order. Empty, "ascending" or any
            ' other value falls back to Descending.
            If currentSort_Direction <> "" Then
                If currentSort_Direction = "Ascending" Then
                    currentSortdirection = System.ComponentModel.ListSortDirection.Ascending
                End If
            End If

            Dim currentPropertyName As String = currentSort_PropertyName
            If currentPropertyName = "" Then currentPropertyName = "FormattedEMailDate"

            'Set sort-direction of datagrid
            currentyDatagrid.Items.SortDescriptions.Clear()
            currentyDatagrid.Items.SortDescriptions.Add(New ComponentModel.SortDescription(currentPropertyName, currentSortdirection))

            'Set marks on all-ready sorted columns AND reset all other columns
            For Each column In currentyDatagrid.Columns
                ' Matching is by SortMemberPath, so a column without that path set never shows the
                ' arrow even if it displays the sorted property.
                If column.SortMemberPath = currentPropertyName Then
                    column.SortDirection = currentSortdirection
                Else
                    column.SortDirection = Nothing
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub


End Class
