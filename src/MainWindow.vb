Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class MainWindow

    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

    ''' <summary>
    ''' ChrW(160) is the Unicode no-break space. Text is never wrapped onto a new line at this
    ''' character, so words joined by it stay on one line.
    ''' </summary>
    Private Const NonPrintableASCII_160 As String = ChrW(160)

    ''' <summary>
    ''' Char 160 is the non-breaking space, not an ordinary space. A literal typed with normal
    ''' spaces never equals this constant. Compare against the constant itself. The value is 21
    ''' characters: 3 of char 160 plus "Resultaat" and "bevraging" (9 each).
    ''' </summary>
    Private Const SaveResult_NotSaved As String = NonPrintableASCII_160 & "Resultaat" & NonPrintableASCII_160 & "bevraging" & NonPrintableASCII_160
    ''' <summary>
    ''' This shares the char-160 prefix of SaveResult_NotSaved, but the space between "bevraging"
    ''' and "opgeslagen" and the trailing one are ordinary spaces. The total is 32 characters: 1 + 9
    ''' + 1 + 9 + 1 + 10 + 1. Only the first two spaces are char 160, so the two texts can't be told
    ''' apart by replacing one kind of space everywhere.
    ''' </summary>
    Private Const SaveResult_Saved As String = NonPrintableASCII_160 & "Resultaat" & NonPrintableASCII_160 & "bevraging opgeslagen "

    Private mobjTcpClient As TcpClient
    ''' <summary>
    ''' Despite the name, this is typed as an SslStream rather than a plain NetworkStream. Anything
    ''' assigned here must be an SslStream.
    ''' </summary>
    Private mobjNetworkStream As SslStream
    Private mobjStreamReader As StreamReader

    'tbv overzicht van te verwijderen of te archiveren mails




    ' true: deze 2 commandos worden uitgevoerd samen met RibbonButton_Click             
    ' 1)  procedure BtnShowPatient_Start_Geblokkeerde_Berichten
    '' 2) procedure BEW(ByVal where_clause As String) voor syncirificatie. 
    'false: bij klik op muistoets,zullen deze 2 commandos ookuitgevoerd worden. daardoor waren eerder soortgelijke gegevens 2 maal in de map geladen. 

    '2x dezelfde bestanden worden 's snachts gegenereerd.  vermoedeiijk is de API_COPY_Files 2 x gestart. 
    ' er is een conflict opgetreden bij het schrijven van bestanden

#Region "properties voor de drie grids"
    ''' <summary>
    ''' These hold one value per tab (Start, Archief, Delete), matching grid_Start_Vertical,
    ''' grid_Archief_Vertical and grid_Delete_Vertical. Each is 0.0 until assigned.
    ''' </summary>
    Private dbl_Grid_Start_Vertical As Double
    Private dbl_Grid_Archief_Vertical As Double
    Private dbl_Grid_Delete_Vertical As Double

#End Region

    ''' <summary>
    ''' These WithEvents fields are filled in from the XAML through IComponentConnector.Connect, and
    ''' they are Nothing until the window content has loaded. Because they are WithEvents, assigning
    ''' a new object moves every Handles-bound handler to that object.
    ''' </summary>
    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    Friend WithEvents Splitter_Horizontal As System.Windows.Controls.GridSplitter
    Friend WithEvents Ribbon As System.Windows.Controls.Ribbon.Ribbon
    Friend WithEvents RibbonQuickAccessToolBar1 As System.Windows.Controls.Ribbon.RibbonQuickAccessToolBar
    Friend WithEvents RibbonApplicationMenu As System.Windows.Controls.Ribbon.RibbonApplicationMenu
    Friend WithEvents RibbonApplicationMenu_About As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents RibbonApplicationMenu_Close As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents RibbonApplicationMenuMenuItem_VerbindingMaken As System.Windows.Controls.Ribbon.RibbonApplicationMenuItem
    Friend WithEvents RibbonApplicationMenuMenuItem_Help_PDF As System.Windows.Controls.Ribbon.RibbonApplicationMenuItem
    Friend WithEvents RibbonApplicationMenuMenuItem_OpenWebsiteZorgMail As System.Windows.Controls.Ribbon.RibbonApplicationMenuItem
    Friend WithEvents RibbonApplicationMenuMenuItem_Settings As System.Windows.Controls.Ribbon.RibbonApplicationMenuItem
    Friend WithEvents Tab_Start As System.Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents Tab_Start_Group_Home As System.Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents btnStart_VerbindingMaken As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents btnStart_VerbindingOpnieuwMaken As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents btnStart_Delete As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents btnStart_Archief As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents stackPanelAccess2Mail_Start As System.Windows.Controls.StackPanel
    Friend WithEvents txtAccess2Mail_Start As System.Windows.Controls.Label
    Friend WithEvents Tab_Start_Group_Inloggen As System.Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents txtMailServer As System.Windows.Controls.TextBox
    Friend WithEvents cboOperators_Start As System.Windows.Controls.ComboBox
    Friend WithEvents textBlockGebruikersnaam As System.Windows.Controls.TextBlock
    Friend WithEvents txtGebruikersNaam As System.Windows.Controls.TextBox
    Friend WithEvents textBlockWachtwoord As System.Windows.Controls.TextBlock
    Friend WithEvents txtWachtwoord As System.Windows.Controls.TextBox
    ''' <summary>
    ''' Both a TextBox and a PasswordBox are declared for the password. PasswordBox.Password is not
    ''' a dependency property and cannot be data-bound, so its value has to be read in code.
    ''' </summary>
    Friend WithEvents passwordBoxWachtwoord As System.Windows.Controls.PasswordBox
    Friend WithEvents Tab_Archief As System.Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents Tab_Archief_Group_Inlezen As System.Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents btnArchief_Inlezen As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents lblDateFrom_Archief As System.Windows.Controls.Label
    Friend WithEvents datePicker_Archief_From As System.Windows.Controls.DatePicker
    Friend WithEvents chkDateFrom_Archief As System.Windows.Controls.Ribbon.RibbonCheckBox
    Friend WithEvents btnArchief_Delete As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents stackPanelAccess2Mail_Archief As System.Windows.Controls.StackPanel
    Friend WithEvents txtAccess2Mail_Archief As System.Windows.Controls.Label
    Friend WithEvents Tab_Archief_Group_Inloggen As System.Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents cboOperators_Archief As System.Windows.Controls.ComboBox
    Friend WithEvents Tab_Delete As System.Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents Tab_Delete_Group_Inlezen As System.Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents btnDelete_Inlezen As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents lblDateFrom_Deleted As System.Windows.Controls.Label
    Friend WithEvents datePicker_Delete_From As System.Windows.Controls.DatePicker
    Friend WithEvents chkDateFrom_Deleted As System.Windows.Controls.Ribbon.RibbonCheckBox
    Friend WithEvents btnDelete_Delete As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents btnDelete_Archief As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents stackPanelAccess2Mail_Delete As System.Windows.Controls.StackPanel
    Friend WithEvents txtAccess2Mail_Delete As System.Windows.Controls.Label
    Friend WithEvents Tab_Delete_Group_Inloggen As System.Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents cboOperators_Delete As System.Windows.Controls.ComboBox
    Friend WithEvents cmdOperator As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents cmdExpand As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents cmdHelp As System.Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents grid_Vertical As System.Windows.Controls.Grid
    Friend WithEvents lblTab_Geblokkeerd_Group_Selectie_Filter As System.Windows.Controls.Label
    Friend WithEvents txtZoekenPatient_Filter As System.Windows.Controls.TextBox
    Friend WithEvents chkTab_Geblokkeerd_Group_Selectie_NamePartner As System.Windows.Controls.CheckBox
    Friend WithEvents lblTab_Geblokkeerd_Group_Selectie_PostalCode As System.Windows.Controls.Label
    Friend WithEvents txtZoekenPatient_PostalCode As System.Windows.Controls.TextBox
    Friend WithEvents cmdZoeken_Patient As System.Windows.Controls.Button
    Friend WithEvents imgSaveContant As System.Windows.Controls.Image
    Friend WithEvents txtPatientStatus As System.Windows.Controls.TextBox
    Friend WithEvents datagridPatienten As System.Windows.Controls.DataGrid
    Friend WithEvents Aanschrijfnaam_Geblokkeerd As System.Windows.Controls.TextBlock
    Friend WithEvents Patientnummer_Geblokkeerd As System.Windows.Controls.TextBlock
    Friend WithEvents Gender_Geblokkeerd As System.Windows.Controls.Image
    Friend WithEvents cmdKoppelenAanPatient As System.Windows.Controls.Button
    Friend WithEvents imgKoppelenAanPatient As System.Windows.Controls.Image
    Friend WithEvents grid_Start_Vertical As System.Windows.Controls.Grid
    Friend WithEvents Splitter_Start_Vertical As System.Windows.Controls.GridSplitter
    Friend WithEvents txtBerichten_Start As System.Windows.Controls.TextBlock
    Friend WithEvents datagridBerichten_Start As System.Windows.Controls.DataGrid
    Friend WithEvents textBlockVan_Start As System.Windows.Controls.TextBlock
    Friend WithEvents textBlockAan_Start As System.Windows.Controls.TextBlock
    Friend WithEvents textBlockOnderwerp_Start As System.Windows.Controls.TextBlock
    Friend WithEvents txtVan_Start As System.Windows.Controls.TextBox
    Friend WithEvents txtAan_Start As System.Windows.Controls.TextBox
    Friend WithEvents txtOnderwerp_Start As System.Windows.Controls.TextBox
    Friend WithEvents txtBerichtBody_Start As System.Windows.Controls.TextBox
    Friend WithEvents textBlockBrowser_Start As System.Windows.Controls.TextBlock
    Friend WithEvents imgStatusbar_BrowserStatus_Start As System.Windows.Controls.Image
    ''' <summary>
    ''' Each of the three tabs declares the same set of controls, ending in _Start, _Archief or
    ''' _Delete. For the message body that set holds a TextBox, a WebBrowser and a WebView2. A
    ''' control added or renamed on one tab normally needs the same change on the other two.
    ''' </summary>
    Friend WithEvents wbrBerichtbody_Start_Explorer As System.Windows.Controls.WebBrowser
    Friend WithEvents wbrBerichtbody_Start As Microsoft.Web.WebView2.Wpf.WebView2
    Friend WithEvents imgNotDelivered_Start As System.Windows.Controls.Image
    Friend WithEvents imgAttachment_Start As System.Windows.Controls.Image
    Friend WithEvents datagridAttachments_Start As System.Windows.Controls.DataGrid
    Friend WithEvents grid_Archief_Vertical As System.Windows.Controls.Grid
    Friend WithEvents Splitter_Archief_Vertical As System.Windows.Controls.GridSplitter
    Friend WithEvents txtBerichten_Archief As System.Windows.Controls.TextBlock
    Friend WithEvents datagridBerichten_Archief As System.Windows.Controls.DataGrid
    Friend WithEvents textBlockVan_Archief As System.Windows.Controls.TextBlock
    Friend WithEvents textBlockAan_Archief As System.Windows.Controls.TextBlock
    Friend WithEvents textBlockOnderwerp_Archief As System.Windows.Controls.TextBlock
    Friend WithEvents textBlockBrowser_Archief As System.Windows.Controls.TextBlock
    Friend WithEvents txtVan_Archief As System.Windows.Controls.TextBox
    Friend WithEvents txtAan_Archief As System.Windows.Controls.TextBox
    Friend WithEvents txtOnderwerp_Archief As System.Windows.Controls.TextBox
    Friend WithEvents txtBerichtBody_Archief As System.Windows.Controls.TextBox
    Friend WithEvents imgStatusbar_BrowserStatus_Archief As System.Windows.Controls.Image
    Friend WithEvents wbrBerichtbody_Archief_Explorer As System.Windows.Controls.WebBrowser
    Friend WithEvents wbrBerichtbody_Archief As Microsoft.Web.WebView2.Wpf.WebView2
    Friend WithEvents imgNotDelivered_Archief As System.Windows.Controls.Image
    Friend WithEvents imgAttachment_Archief As System.Windows.Controls.Image
    Friend WithEvents datagridAttachments_Archief As System.Windows.Controls.DataGrid
    Friend WithEvents grid_Delete_Vertical As System.Windows.Controls.Grid
    Friend WithEvents Splitter_Delete_Vertical As System.Windows.Controls.GridSplitter
    Friend WithEvents txtBerichten_Delete As System.Windows.Controls.TextBlock
    Friend WithEvents datagridBerichten_Delete As System.Windows.Controls.DataGrid
    Friend WithEvents textBlockVan_Delete As System.Windows.Controls.TextBlock
    Friend WithEvents textBlockAan_Delete As System.Windows.Controls.TextBlock
    Friend WithEvents textBlockOnderwerp_Delete As System.Windows.Controls.TextBlock
    Friend WithEvents txtVan_Delete As System.Windows.Controls.TextBox
    Friend WithEvents txtAan_Delete As System.Windows.Controls.TextBox
    Friend WithEvents txtOnderwerp_Delete As System.Windows.Controls.TextBox
    Friend WithEvents textBlockBrowser_Delete As System.Windows.Controls.TextBlock
    Friend WithEvents imgStatusbar_BrowserStatus_Delete As System.Windows.Controls.Image
    Friend WithEvents txtBerichtBody_Delete As System.Windows.Controls.TextBox
    Friend WithEvents wbrBerichtbody_Delete_Explorer As System.Windows.Controls.WebBrowser
    Friend WithEvents wbrBerichtbody_Delete As Microsoft.Web.WebView2.Wpf.WebView2
    Friend WithEvents imgNotDelivered_Delete As System.Windows.Controls.Image
    Friend WithEvents imgAttachment_Delete As System.Windows.Controls.Image
    Friend WithEvents datagridAttachments_Delete As System.Windows.Controls.DataGrid
    Friend WithEvents StatusBar As System.Windows.Controls.Primitives.StatusBar
    Friend WithEvents lblStatusbar_CurrentStatus As System.Windows.Controls.Label
    Friend WithEvents WaitingProgressBar As System.Windows.Controls.ProgressBar
    Friend WithEvents lblStatusbar_LogIn_NotDone As System.Windows.Controls.Label
    Friend WithEvents imgStatusbar_LogIn_Lock As System.Windows.Controls.Image

    ''' <summary>
    ''' This is the generated load guard. It is set once the XAML content has been loaded, so the
    ''' window's content is connected only once.
    ''' </summary>
    Private _contentLoaded As Boolean

End Class
