' Main window of a WPF ribbon application that shows mail messages on three tabs (start, archive,
' deleted), each with its own splitter grid, message data grid and operator combo box. Initialized
' minimizes the window and calls GetRegistrySettings, and then the two Loaded handlers prepare
' folders, restore splitter widths, sort orders and date filters, and finally unhide the ribbon.
' m_bIsLoading makes DoRibbon_SelectionChanged return at once until startup has finished; after
' that, each tab change switches the visible tab grid and the current operator. Closed writes
' window geometry, splitter widths, filters and sort orders to the current-user registry under
' separate production or test value names, then closes the database connection, the network
' streams and the side windows, and empties the temporary files folder.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Web
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Input
Imports System.Net.Sockets
Imports System.Windows.Media.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Threading
Imports Microsoft.Web.WebView2.Core
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Media
Imports SyteNo.Request
Imports SyteNo.Definitions.Style
Imports SyteNo.Definitions.Content
Imports SyteNo.SharedRoutines
Imports System.Windows.Media.Effects
Imports System.Threading.Thread
Imports SyteNo.WebbrowserCheck

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "My variables"
#Region " Declarations "
#End Region
    ''' <summary>
    ''' Values are compared directly with Ribbon.SelectedIndex, so each must equal the position of
    ''' its tab in the ribbon: start 0, archive 1, deleted 2.
    ''' </summary>
    Private Enum RibbonNames
        RibbonName_Start = 0
        RibbonName_Archief = 1
        RibbonName_Delete = 2
    End Enum

#Region " My Variables "
    ''' <summary>
    ''' Tab selected at startup; RibbonWindow_Loaded forces Ribbon.SelectedIndex to this value once
    ''' loading is done.
    ''' </summary>
    Private CurrentRibbon As RibbonNames = RibbonNames.RibbonName_Start
    Private m_strMyCommand As String = String.Empty
    ''' <summary>
    ''' When m_bIsPatient_ID is set this first holds the patient number text, and
    ''' RibbonWindow_Loaded then rewrites it in place into a filter clause for
    ''' ShowPatients_Geblokkeerd.
    ''' </summary>
    Private m_strWhere As String = String.Empty
    Private m_bIsPatient_ID As Boolean = False
    Private m_bNextInstance As Boolean = False
    Private m_bCurrentRibbon_Clicked As Boolean
#End Region

#Region "Images"
    ''' <summary>
    ''' Pixel sizes spliced into image file names, e.g. "Images/lock_" &amp; "16" &amp; ".png" gives
    ''' Images/lock_16.png, so each value picks the image file of that size.
    ''' </summary>
    Private m_strExtraSmallImageSource As String = "16"
    Private m_strExtraSmallImageSource_Datepicker As String = "16"
    Private m_strSmallImageSource As String = "16"
    Private m_strLargeImageSource As String = "32"
    Private m_strExtraLargeImageSource As String = "48"
#End Region

    Private m_bNoMouseUp As Boolean = False
    Private mblnBezigMetLaden As Boolean = False
    Private m_bWebView2Active As Boolean = False
    ''' <summary>
    ''' Stays True until RibbonWindow_Loaded has configured the ribbon; while True,
    ''' DoRibbon_SelectionChanged returns at once, so selection changes raised during setup do
    ''' nothing.
    ''' </summary>
    Private m_bIsLoading As Boolean = True
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Puts every tab in its empty state: message grids hidden with their placeholder text shown,
    ''' mail item panels hidden, patient actions disabled, and the status bar showing that no login
    ''' has been made yet.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtMailServer.Text = "lms.lifeline.nl"
        grid_Start_Vertical.Visibility = Visibility.Hidden
        SetMailItem_InVisible_Start()
        datagridBerichten_Start.DataContext = Nothing
        datagridBerichten_Start.Visibility = Visibility.Hidden
        txtBerichten_Start.Visibility = Visibility.Visible

        grid_Archief_Vertical.Visibility = Visibility.Hidden
        SetMailItem_InVisible_Archief()
        datagridBerichten_Archief.Visibility = Visibility.Hidden
        txtBerichten_Archief.Visibility = Visibility.Visible
        datagridBerichten_Archief.DataContext = Nothing

        grid_Delete_Vertical.Visibility = Visibility.Hidden
        SetMailItem_InVisible_Delete()
        datagridBerichten_Delete.Visibility = Visibility.Hidden
        txtBerichten_Delete.Visibility = Visibility.Visible
        datagridBerichten_Delete.DataContext = Nothing

        datagridPatienten.Visibility = Visibility.Hidden
        txtPatientStatus.Visibility = Visibility.Visible

        cmdKoppelenAanPatient.IsEnabled = False
        cmdZoeken_Patient.IsEnabled = False

        lblStatusbar_CurrentStatus.Content = "Klik op 'Verbinding maken' om de e-mail op te vragen"

        btnStart_VerbindingOpnieuwMaken.IsEnabled = False
        btnStart_Delete.IsEnabled = False

        WaitingProgressBar.Visibility = Visibility.Hidden

        lblStatusbar_LogIn_NotDone.Content = "ZorgMail niet opgevraagd"
        lblStatusbar_LogIn_NotDone.Foreground = New SolidColorBrush(Colors.Red)
        imgStatusbar_LogIn_Lock.Source = New BitmapImage(New Uri("Images/lock_" & m_strSmallImageSource & ".png", UriKind.Relative))
        imgStatusbar_LogIn_Lock.ToolTip = "Inloggen bij ZorgMail nog niet gedaan"
        imgNotDelivered_Start.Visibility = Visibility.Hidden
        imgNotDelivered_Archief.Visibility = Visibility.Hidden
        imgNotDelivered_Delete.Visibility = Visibility.Hidden

        textBlockBrowser_Start.Text = ""
        textBlockBrowser_Archief.Text = ""
        textBlockBrowser_Delete.Text = ""
        imgStatusbar_BrowserStatus_Start.Visibility = Visibility.Hidden
        imgStatusbar_BrowserStatus_Archief.Visibility = Visibility.Hidden
        imgStatusbar_BrowserStatus_Delete.Visibility = Visibility.Hidden

        Aanschrijfnaam_Geblokkeerd.Text = "Patiënt niet geselecteerd"
        Aanschrijfnaam_Geblokkeerd.Foreground = New SolidColorBrush(Colors.Gray)
        Patientnummer_Geblokkeerd.Text = ""
        Gender_Geblokkeerd.Source = New BitmapImage(New Uri("Images/users_family_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))

        ' Restores the saved start tab splitter width, capped so that at least 100 pixels of the
        ' window remain; e.g. a stored 900 in an 800 wide window becomes 700. A value of zero
        ' keeps the XAML width, and any error leaves the layout untouched.
        Try
            If Val(dbl_Grid_Start_Vertical) <> 0 Then
                If dbl_Grid_Start_Vertical > Me.Width - 100 Then
                    dbl_Grid_Start_Vertical = Me.Width - 100
                End If
                grid_Start_Vertical.ColumnDefinitions(0).Width = New GridLength(dbl_Grid_Start_Vertical, GridUnitType.Pixel)
            End If
        Catch ex As Exception
        End Try

        ' Same cap and zero rule as for the start tab, applied to the archive tab splitter.
        Try
            If Val(dbl_Grid_Archief_Vertical) <> 0 Then
                If dbl_Grid_Archief_Vertical > Me.Width - 100 Then
                    dbl_Grid_Archief_Vertical = Me.Width - 100
                End If
                grid_Archief_Vertical.ColumnDefinitions(0).Width = New GridLength(dbl_Grid_Archief_Vertical, GridUnitType.Pixel)
            End If
        Catch ex As Exception
        End Try

        ' Same cap and zero rule again, applied to the deleted tab splitter.
        Try
            If Val(dbl_Grid_Delete_Vertical) <> 0 Then
                If dbl_Grid_Delete_Vertical > Me.Width - 100 Then
                    dbl_Grid_Delete_Vertical = Me.Width - 100
                End If
                grid_Delete_Vertical.ColumnDefinitions(0).Width = New GridLength(dbl_Grid_Delete_Vertical, GridUnitType.Pixel)
            End If
        Catch ex As Exception
        End Try

        Try
            ' CreateDirectory does nothing when the folder already exists, so repeating these
            ' calls on every start leaves existing folders and their files as they are.
            Directory.CreateDirectory(Database_Path & "Documents")
            Directory.CreateDirectory(Database_Path & "Documents\ZorgMail")
            Directory.CreateDirectory(CurrentPath_ZorgMail)
            Directory.CreateDirectory(CurrentPath_ZorgMail & "Gelezen")
            Directory.CreateDirectory(CurrentPath_ZorgMail & "TempFiles")
            Directory.CreateDirectory(CurrentPath_ZorgMail & "Archief")
            Directory.CreateDirectory(CurrentPath_ZorgMail & "Verwijderd")
            ' TempFiles is emptied at every start and again on close; a file that cannot be
            ' deleted ends the loop silently and leaves the remaining files in place.
            Dim astrFiles As String() = Directory.GetFiles(CurrentPath_ZorgMail & "TempFiles", "*.*", SearchOption.TopDirectoryOnly)
            For Each sFile As String In astrFiles
                File.Delete(sFile)
            Next
        Catch ex As Exception
        End Try

        ' The empty Try serves only its Finally: activation and focus are attempted last, and any
        ' error from them is ignored.
        Try
        Finally
            Try
                Me.Activate()
                Me.Focus()
            Catch ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' WPF raises Initialized before Loaded, so the window starts minimized and GetRegistrySettings
    ''' has run before either Loaded handler reads its values.
    ''' </summary>
    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Me.WindowState = WindowState.Minimized

        GetRegistrySettings()
    End Sub

    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        'during the closing event of my application
        'i collect all my sortings of ALL my grids
        Dim aSortDescriptions As SortDescriptionCollection
        Dim strDirektion_Start As String = String.Empty
        Dim strPropertyName_Start As String = String.Empty
        Dim strDirektion_Archief As String = String.Empty
        Dim strPropertyName_Archief As String = String.Empty
        Dim strDirektion_Deleted As String = String.Empty
        Dim strPropertyName_Deleted As String = String.Empty

        ' Only the first sort description of each view is kept, so a multi-column sort is saved as
        ' its primary column only; a view with no sorting leaves both strings empty.
        aSortDescriptions = CollectionViewSource.GetDefaultView(CurrentBerichten_Start).SortDescriptions
        If aSortDescriptions IsNot Nothing Then
            If aSortDescriptions.Count > 0 Then
                strDirektion_Start = aSortDescriptions.Item(0).Direction.ToString()
                strPropertyName_Start = aSortDescriptions.Item(0).PropertyName.ToString()
            End If
        End If

        aSortDescriptions = CollectionViewSource.GetDefaultView(CurrentBerichten_Archief).SortDescriptions
        If aSortDescriptions IsNot Nothing Then
            If aSortDescriptions.Count > 0 Then
                strDirektion_Archief = aSortDescriptions.Item(0).Direction.ToString()
                strPropertyName_Archief = aSortDescriptions.Item(0).PropertyName.ToString()
            End If
        End If

        aSortDescriptions = CollectionViewSource.GetDefaultView(CurrentBerichten_Delete).SortDescriptions
        If aSortDescriptions IsNot Nothing Then
            If aSortDescriptions.Count > 0 Then
                strDirektion_Deleted = aSortDescriptions.Item(0).Direction.ToString()
                strPropertyName_Deleted = aSortDescriptions.Item(0).PropertyName.ToString()
            End If
        End If

        Try
            ' CreateSubKey opens the key or creates it when it is absent, so the first run also
            ' gets a key to write to.
            Dim registryKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(RegistryPath & "ZorgMail")
            If Not registryKey Is Nothing Then
                ' When the window closes minimized, geometry and splitter widths are not written,
                ' so the values from the previous session stay in the registry.
                If Me.WindowState <> WindowState.Minimized Then
                    Select Case Me.WindowState
                        Case WindowState.Normal
                            registryKey.SetValue("IsMaximized", False)
                            registryKey.SetValue("Left", Me.Left)
                            registryKey.SetValue("Top", Me.Top)
                            registryKey.SetValue("Width", Me.Width)
                            registryKey.SetValue("Height", Me.Height)
                        Case WindowState.Maximized
                            ' For a maximized window the stored bounds are shrunk by 180 on each
                            ' side, giving a smaller normal window next time; e.g. Left -8 and
                            ' Width 1936 are stored as 172 and 1576. IsMaximized True records the
                            ' maximized state.
                            registryKey.SetValue("Left", Me.Left + 180)
                            registryKey.SetValue("Top", Me.Top + 180)
                            registryKey.SetValue("Width", Me.Width - 360)
                            registryKey.SetValue("Height", Me.Height - 360)
                            registryKey.SetValue("IsMaximized", True)
                    End Select
                    ' ActualWidth stores the first column's width as actually laid out, not its
                    ' declared GridLength.
                    registryKey.SetValue("Splitter_Start_Vertical", grid_Start_Vertical.ColumnDefinitions(0).ActualWidth)
                    registryKey.SetValue("Splitter_Archief_Vertical", grid_Archief_Vertical.ColumnDefinitions(0).ActualWidth)
                    registryKey.SetValue("Splitter_Delete_Vertical", grid_Delete_Vertical.ColumnDefinitions(0).ActualWidth)
                End If
                ' Production and test keep separate values in the same key: the test branch writes
                ' the same settings with a _Test suffix on each name.
                If IsProduction Then
                    registryKey.SetValue("CheckedFromDate_Archief", CheckedFromDate_Archief)
                    registryKey.SetValue("CheckedFromDate_Delete", CheckedFromDate_Delete)
                    ' A date is written only while its filter flag is 1 and a date is chosen;
                    ' otherwise the previously stored date stays. ToShortDateString writes it in
                    ' the current culture's short date format.
                    If CheckedFromDate_Archief = 1 Then
                        If datePicker_Archief_From.SelectedDate.HasValue Then
                            registryKey.SetValue("DateFrom_Archief", datePicker_Archief_From.SelectedDate.Value.ToShortDateString)
                        End If
                    End If
                    If CheckedFromDate_Delete = 1 Then
                        If datePicker_Delete_From.SelectedDate.HasValue Then
                            registryKey.SetValue("DateFrom_Delete", datePicker_Delete_From.SelectedDate.Value.ToShortDateString)
                        End If
                    End If
                    registryKey.SetValue("AccessValidation", AccessValidation)
                    'sorting
                    If strDirektion_Start.Trim <> "" Then
                        ' Skipped when the grid had no sort, so the previously saved direction
                        ' remains in the registry; the same holds for each sort value below.
                        registryKey.SetValue("Sort_Direction_Start", strDirektion_Start)
                    End If
                    If strPropertyName_Start.Trim <> "" Then
                        registryKey.SetValue("Sort_PropertyName_Start", strPropertyName_Start)
                    End If
                    If strDirektion_Archief.Trim <> "" Then
                        registryKey.SetValue("Sort_Direction_Archief", strDirektion_Archief)
                    End If
                    If strPropertyName_Archief.Trim <> "" Then
                        registryKey.SetValue("Sort_PropertyName_Archief", strPropertyName_Archief)
                    End If
                    If strDirektion_Deleted.Trim <> "" Then
                        registryKey.SetValue("Sort_Direction_Delete", strDirektion_Deleted)
                    End If
                    If strPropertyName_Deleted.Trim <> "" Then
                        registryKey.SetValue("Sort_PropertyName_Delete", strPropertyName_Deleted)
                    End If
                Else
                    registryKey.SetValue("CheckedFromDate_Archief_Test", CheckedFromDate_Archief)
                    registryKey.SetValue("CheckedFromDate_Delete_Test", CheckedFromDate_Delete)
                    If CheckedFromDate_Archief = 1 Then
                        If datePicker_Archief_From.SelectedDate.HasValue Then
                            registryKey.SetValue("DateFrom_Archief_Test", datePicker_Archief_From.SelectedDate.Value.ToShortDateString)
                        End If
                    End If
                    If CheckedFromDate_Delete = 1 Then
                        If datePicker_Delete_From.SelectedDate.HasValue Then
                            registryKey.SetValue("DateFrom_Delete_Test", datePicker_Delete_From.SelectedDate.Value.ToShortDateString)
                        End If
                    End If
                    registryKey.SetValue("AccessValidation_Test", AccessValidation)
                    'sorting
                    If strDirektion_Start.Trim <> "" Then
                        registryKey.SetValue("Sort_Direction_Start_Test", strDirektion_Start)
                    End If
                    If strPropertyName_Start.Trim <> "" Then
                        registryKey.SetValue("Sort_PropertyName_Start_Test", strPropertyName_Start)
                    End If
                    If strDirektion_Archief.Trim <> "" Then
                        registryKey.SetValue("Sort_Direction_Archief_Test", strDirektion_Archief)
                    End If
                    If strPropertyName_Archief.Trim <> "" Then
                        registryKey.SetValue("Sort_PropertyName_Archief_Test", strPropertyName_Archief)
                    End If
                    If strDirektion_Deleted.Trim <> "" Then
                        registryKey.SetValue("Sort_Direction_Delete_Test", strDirektion_Deleted)
                    End If
                    If strPropertyName_Deleted.Trim <> "" Then
                        registryKey.SetValue("Sort_PropertyName_Delete_Test", strPropertyName_Deleted)
                    End If
                End If
                registryKey.Close()
            End If

            Try
                ' The bitwise And tests the Open flag of the state before closing; an error here
                ' shows a message but does not stop the Finally cleanup.
                If Not (con Is Nothing) Then
                    If ((con.State And ConnectionState.Open) = ConnectionState.Open) Then
                        con.Close()
                    End If
                End If
            Catch exc As Exception
                MessageBox.Show("MainWindow_Closed: " & exc.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            End Try

        Catch ex As Exception
            MessageBox.Show("MainWindow_Closed: " & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        Finally
            Try
                ' Runs whether or not saving succeeded. The reader, the SSL stream and the TCP
                ' client are closed in that order, each only when present; an error in any step
                ' skips the rest of this block, including closing the side windows.
                VerbindingVerbreken()
                If Me.mobjStreamReader IsNot Nothing Then
                    Me.mobjStreamReader.Close()
                End If
                If Me.mobjSslStream IsNot Nothing Then
                    Me.mobjSslStream.Close()
                End If
                If Me.mobjTcpClient IsNot Nothing Then
                    Me.mobjTcpClient.Close()
                End If
                If My.Windows.windowAbout IsNot Nothing Then
                    My.Windows.windowAbout.Close()
                End If
                If My.Windows.windowWebSite IsNot Nothing Then
                    My.Windows.windowWebSite.Close()
                End If
                If My.Windows.windowSettings IsNot Nothing Then
                    My.Windows.windowSettings.Close()
                End If
            Catch
            End Try
            Try
                ' The folders are recreated first so that GetFiles cannot fail on a missing
                ' folder, and then the temporary files left by the session are deleted.
                Directory.CreateDirectory(CurrentPath_ZorgMail)
                Directory.CreateDirectory(CurrentPath_ZorgMail & "TempFiles")
                Dim astrFiles As String() = Directory.GetFiles(CurrentPath_ZorgMail & "TempFiles", "*.*", SearchOption.TopDirectoryOnly)
                For Each sFile As String In astrFiles
                    File.Delete(sFile)
                Next
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Handles Loaded alongside MainWindow_Loaded. Sets up the ribbon while it is hidden and
    ''' minimized, runs the startup steps with the window shown, and only then makes the ribbon
    ''' visible and lets tab changes take effect.
    ''' </summary>
    Private Sub RibbonWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' haal the lege ruimte boven Ribbon
        Ribbon.Margin = New Thickness(0, -RibbonQuickAccessToolBar1.ActualHeight, 0, 0)

        ' The ribbon has just been shifted up by the toolbar's height, so hiding the toolbar
        ' leaves no blank band above the ribbon.
        RibbonQuickAccessToolBar1.Visibility = Visibility.Hidden
        lblStatusbar_CurrentStatus.Content = String.Empty
        ' verberg Ribbon
        With Ribbon
            .SelectedItem = RibbonNames.RibbonName_Start
            .IsMinimized = True
            .Visibility = Visibility.Hidden
        End With

        Panel.SetZIndex(LayoutRoot, 0)

        InitilizeAll()

        '  use saved sorting to restore user last sorting to achieve a more user friendly environment
        SetSortingDatagrid(datagridBerichten_Archief, Sort_Direction_Archief.Trim, Sort_PropertyName_Archief.Trim)
        ' Sort settings written by MainWindow_Closed are reapplied to each message grid.
        SetSortingDatagrid(datagridBerichten_Delete, Sort_Direction_Delete.Trim, Sort_PropertyName_Delete.Trim)
        SetSortingDatagrid(datagridBerichten_Start, Sort_Direction_Start.Trim, Sort_PropertyName_Start.Trim)

        ' The pickers are cleared here; the stored dates are applied further down, after the
        ' operator combo boxes are set.
        datePicker_Delete_From.Text = String.Empty
        datePicker_Archief_From.Text = String.Empty

        Me.Show()

        ' Help is enabled only when a help file path is set.
        If PathHelpFile <> "" Then
            cmdHelp.IsEnabled = True
        Else
            cmdHelp.IsEnabled = False
        End If

        'Controleerd of Webbrowser component aanwezig is op de PC
        WebbrowserChecker.DoWebbrowserCheck(My.Application.Info.Title, IsProduction)

        SetToolBarButtonsSize()
        lblStatusbar_CurrentStatus.Content = "Opstarten... register... gereed... window laden... gereed... ribbon laden... gereed... website openen..."

        ParseMijnCommand(False)

        lblStatusbar_CurrentStatus.Content = "Verbinden met ZorgMail... gereed. Verbinden met de database..."

        System.Windows.Input.Mouse.OverrideCursor = Cursors.AppStarting

        ' When the command set m_bIsPatient_ID, the patient number in m_strWhere becomes a filter;
        ' e.g. "123" becomes "(Patient.Patient_ID = 123) AND (Patient.Debtor = Debtor.Patient_ID)
        ' ".
        If m_bIsPatient_ID Then
            m_strWhere = "(Patient.Patient_ID = " & m_strWhere & ")"
            m_strWhere &= " AND (Patient.Debtor = Debtor.Patient_ID) "
            ShowPatients_Geblokkeerd(m_bNextInstance, m_strWhere, CurrentDeclarant)
        End If

        CurrentRibbon = RibbonNames.RibbonName_Start
        ' A declarant of 0 gets the plain settings title; any other value shows a title marking
        ' the access rules as admin only.
        If CurrentDeclarant = 0 Then
            RibbonApplicationMenuMenuItem_Settings.Header = "Toegangsregels tot ZorgMail..."
        Else
            RibbonApplicationMenuMenuItem_Settings.Header = "Toegangsregels tot ZorgMail (alleen admin)..."
        End If


        ' From here on DoRibbon_SelectionChanged does its work. The explicit call below updates
        ' the visible grid once, because setting the index to a tab that is already selected need
        ' not raise SelectionChanged.
        m_bIsLoading = False
        Ribbon.IsMinimized = False

        ToolTipService_RibbonButtonExpand()

        Ribbon.Visibility = Visibility.Visible

        ' dwing voor de zekerheid af, dat de ribbon start wordt
        Ribbon.SelectedIndex = CurrentRibbon

        DoRibbon_SelectionChanged(True)

        '     selecteer de eerste relatie bij het opstarten van de applicatie
        Try
            ' With exactly two operators, the second one is preselected on all three tabs,
            ' otherwise the first; an empty list selects nothing, and any error is ignored.
            If Behandelaars.Count = 2 Then
                cboOperators_Start.SelectedItem = Behandelaars(1)
                cboOperators_Start.UpdateLayout()

                cboOperators_Archief.SelectedItem = Behandelaars(1)
                cboOperators_Archief.UpdateLayout()

                cboOperators_Delete.SelectedItem = Behandelaars(1)
                cboOperators_Delete.UpdateLayout()
            ElseIf Behandelaars.Count > 0 Then
                cboOperators_Start.SelectedItem = Behandelaars(0)
                cboOperators_Start.UpdateLayout()

                cboOperators_Archief.SelectedItem = Behandelaars(0)
                cboOperators_Archief.UpdateLayout()

                cboOperators_Delete.SelectedItem = Behandelaars(0)
                cboOperators_Delete.UpdateLayout()
            End If
        Catch ex As Exception
        End Try

        ' The checkbox is ticked only for a stored flag of 1, while a stored date is restored
        ' whenever it parses, even with the filter switched off.
        If CheckedFromDate_Archief = 1 Then
            chkDateFrom_Archief.IsChecked = True
        End If
        If IsDate(DateFrom_Archief) Then
            datePicker_Archief_From.SelectedDate = CDate(DateFrom_Archief)
        End If

        If CheckedFromDate_Delete = 1 Then
            chkDateFrom_Deleted.IsChecked = True
        End If
        If IsDate(DateFrom_Delete) Then
            datePicker_Delete_From.SelectedDate = CDate(DateFrom_Delete)
        End If

        SetVerbindingMakenEnabled()

        '  labels van de textblocks filling, in case lege textblocks
        If txtBerichten_Start.Text.Trim = "" Then
            ' The no-messages placeholder is set only when nothing earlier has filled the text.
            txtBerichten_Start.Text = "Er zijn geen berichten opgevraagd."
        End If

        If txtBerichten_Archief.Text.Trim = "" Then
            txtBerichten_Archief.Text = "Er zijn geen berichten opgevraagd."
        End If

        If txtBerichten_Delete.Text.Trim = "" Then
            txtBerichten_Delete.Text = "Er zijn geen berichten opgevraagd."
        End If

        cmdExpand.Visibility = Visibility.Visible
        cmdHelp.Visibility = Visibility.Visible
        cmdOperator.Visibility = Visibility.Visible

        m_bNoMouseUp = False

        WaitingProgressBar.Visibility = Visibility.Hidden
        WaitingProgressBar.IsIndeterminate = False

        ' Ends the AppStarting cursor that was set before the database step.
        System.Windows.Input.Mouse.OverrideCursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Shows only the grid of the selected tab, hides the others, and makes the operator chosen in
    ''' that tab's combo box the CurrentOperator. bShowStatusbarDefaults resets the status text to
    ''' the default both before and after the switch; any exception skips the remaining steps.
    ''' </summary>
    Private Sub DoRibbon_SelectionChanged(ByVal bShowStatusbarDefaults As Boolean)
        If m_bIsLoading Then
            Exit Sub
        End If
        Try
            Dim strStatusDefault As String = "Gereed"
            If bShowStatusbarDefaults Then
                lblStatusbar_CurrentStatus.Content = strStatusDefault
            End If
            Mouse.OverrideCursor = Cursors.Arrow
            If Ribbon.SelectedIndex <> RibbonNames.RibbonName_Start Then
                grid_Start_Vertical.Visibility = Visibility.Hidden
            End If
            If Ribbon.SelectedIndex <> RibbonNames.RibbonName_Archief Then
                grid_Archief_Vertical.Visibility = Visibility.Hidden
            End If
            If Ribbon.SelectedIndex <> RibbonNames.RibbonName_Delete Then
                grid_Delete_Vertical.Visibility = Visibility.Hidden
            End If
            If Ribbon.SelectedIndex = RibbonNames.RibbonName_Start Then
                If Not (cboOperators_Start.SelectedItem Is Nothing) Then
                    ' SelectedValue is cast to Behandelaar, so the combo box must yield the
                    ' Behandelaar itself; a failed cast lands in the empty Catch and skips the
                    ' steps that follow.
                    CurrentOperator = CType(cboOperators_Start.SelectedValue(), Behandelaar).Operator_ID
                End If
                grid_Start_Vertical.Visibility = Visibility.Visible
            ElseIf Ribbon.SelectedIndex = RibbonNames.RibbonName_Archief Then
                If Not (cboOperators_Archief.SelectedItem Is Nothing) Then
                    CurrentOperator = CType(cboOperators_Archief.SelectedValue(), Behandelaar).Operator_ID
                End If
                grid_Archief_Vertical.Visibility = Visibility.Visible
                ' The archive and deleted tabs also refresh their read button state on every
                ' switch; the start tab does not.
                SetEnabled_btnArchief_Inlezen()
            ElseIf Ribbon.SelectedIndex = RibbonNames.RibbonName_Delete Then
                If Not (cboOperators_Delete.SelectedItem Is Nothing) Then
                    CurrentOperator = CType(cboOperators_Delete.SelectedValue(), Behandelaar).Operator_ID
                End If
                grid_Delete_Vertical.Visibility = Visibility.Visible

                SetEnabled_btnDelete_Inlezen()
            End If
            If bShowStatusbarDefaults Then
                lblStatusbar_CurrentStatus.Content = strStatusDefault
            End If

            ' Called for every tab after the switch, so it sees the newly selected tab and
            ' CurrentOperator.
            SetEnabled_cmdKoppelenAanPatient()

        Catch ex As Exception

        End Try

    End Sub

    Private Sub Ribbon_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Ribbon.SelectionChanged
        DoRibbon_SelectionChanged(True)
    End Sub

    Private Sub Ribbon_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs)
        ' Marking the event handled stops the ribbon's context menu from opening.
        e.Handled = True
    End Sub

    Private Sub RibbonButtonHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdHelp.Click
        If PathHelpFile <> "" Then
            Try
                ' Process.Start hands the path to the shell, which opens it with the program
                ' associated with its file type; failures are reported in a message box.
                Process.Start(ZorgMailSupportModule.PathHelpFile)
            Catch ex As Exception
                MessageBox.Show("RibbonButtonHelp_Click fout" & Environment.NewLine & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            End Try
        End If
    End Sub

    Private Sub RibbonButtonExpand_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdExpand.Click
        ' Toggles between the collapsed and expanded ribbon, then refreshes the expand button's
        ' tooltip to match the new state.
        If Ribbon.IsMinimized = True Then
            Ribbon.IsMinimized = False
        Else
            Ribbon.IsMinimized = True
        End If
        ToolTipService_RibbonButtonExpand()
    End Sub

    Private Sub RibbonApplicationMenuMenuItem_Refresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
    End Sub

    Private Sub RibbonApplicationMenuMenuItem_Status_Start_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
    End Sub

    Private Sub RibbonApplicationMenuMenuItem_Indienen_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
    End Sub

End Class
