' Handles several parts of the main window: operator selection per tab, a POP3 session over TLS to
' the mail server, the list of blocked patients and the saved window layout. The POP3 path runs
' through three shared fields (the TCP client, the SSL stream and a stream reader). DeleteAtServer
' opens them, BepaalAntwoord writes commands to them and reads single reply lines back, and
' VerbindingVerbreken sends QUIT and closes them; commands work only between those calls, after
' USER and PASS. The operator comboboxes set CurrentOperator and enable login fields or buttons
' from the operator's stored key. ShowPatients_Geblokkeerd fills CurrentPatienten_Geblokkeerd from
' the database and binds it to the grid, and GetStatusSelectedItem_Geblokkeerd reads the grid's
' selection to fill the header, while GetRegistrySettings restores position, size and splitters
' from the current user's registry.
Imports System.Data.Odbc
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Net.NetworkInformation
Imports System.Security.Principal
Imports System.Xml.Serialization
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Web
Imports System.Windows.Controls.Primitives
Imports System.Data.Common
Imports System.Security.Cryptography
Imports SyteNo.Imaging
Imports Microsoft.Win32
Imports SyteNo.BerichtExporter
Imports System.Xml.Xsl
Imports SyteNo.Request
Imports System.Data

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>

Partial Public Class MainWindow
    Inherits Window

#Region "Declarations"

    ' Variabelen voor bewaren schuifbalken

#End Region

#Region "ComboBoxes"

    ''' <summary>
    ''' Re-evaluates the patient search button on every keystroke in the postal code box, so the
    ''' button state follows the current text without waiting for focus to leave the box.
    ''' </summary>
    Private Sub TxtZoekenPatient_PostalCode_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtZoekenPatient_PostalCode.TextChanged
        SetEnabled_cmdZoeken_Patient()

    End Sub
    ''' <summary>
    ''' All login fields are hidden first, then shown again only when b_zichtbaar is True. That
    ''' happens when the operator's Hosted_Mail_Key is blank, or when it is Nothing and either the
    ''' user is not an admin or an admin picked the first entry. txtWachtwoord stays hidden in every
    ''' case, so a password is typed into the password box.
    ''' </summary>
    Private Sub CboOperators_Start_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Everything is hidden first so that login fields shown for a previous operator never
        ' linger; the branch below only ever turns fields on, never off.
        textBlockGebruikersnaam.Visibility = Visibility.Hidden
        txtGebruikersNaam.Visibility = Visibility.Hidden
        textBlockWachtwoord.Visibility = Visibility.Hidden
        txtWachtwoord.Visibility = Visibility.Hidden
        passwordBoxWachtwoord.Visibility = Visibility.Hidden

        If Not cboOperators_Start.SelectedItem Is Nothing Then
            ' behandelaar= de gekozen behandelaar

            Dim behandelaar As Request.Behandelaar = CType(Me.cboOperators_Start.SelectedValue, Request.Behandelaar)
            ' Starts False, so any case not matched below, such as an operator with a non-blank
            ' key, leaves the fields hidden.
            Dim b_zichtbaar As Boolean = False

            If Not behandelaar.Hosted_Mail_Key Is Nothing Then
                If behandelaar.Hosted_Mail_Key.Trim = "" Then
                    b_zichtbaar = True
                End If
            Else
                If Not IsAdmin Then
                    b_zichtbaar = True
                End If
                If IsAdmin And cboOperators_Start.SelectedIndex = 0 Then
                    b_zichtbaar = True
                End If
            End If
            If b_zichtbaar = True Then
                textBlockGebruikersnaam.Visibility = Visibility.Visible
                txtGebruikersNaam.Visibility = Visibility.Visible
                textBlockWachtwoord.Visibility = Visibility.Visible
                txtWachtwoord.Visibility = Visibility.Hidden
                passwordBoxWachtwoord.Visibility = Visibility.Visible
            End If


            ' CurrentOperator is updated for every non-empty selection, whether or not the login
            ' fields end up visible.
            CurrentOperator = behandelaar.Operator_ID

        End If
        ' Hiding the login fields raises no TextChanged, so the connect controls are set here.
        SetVerbindingMakenEnabled()

    End Sub
    ''' <summary>
    ''' Enables the archive read button with the same key rules as the start tab, but without the
    ''' first-entry exception for admins. A blank key disables it, a Nothing key disables it only
    ''' for non-admins, and any non-blank key enables it. CurrentOperator is set here too, so
    ''' whichever of this and the start combobox changed last decides the current operator.
    ''' </summary>
    Private Sub CboOperators_Archief_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        If Not cboOperators_Archief.SelectedItem Is Nothing Then

            Dim behandelaar As Request.Behandelaar = CType(Me.cboOperators_Archief.SelectedValue, Request.Behandelaar)
            Dim b_disabled As Boolean = False
            If Not behandelaar.Hosted_Mail_Key Is Nothing Then
                If behandelaar.Hosted_Mail_Key.Trim = "" Then
                    b_disabled = True
                End If
            Else
                If Not IsAdmin Then
                    b_disabled = True
                End If
            End If

            If b_disabled = True Then
                Me.btnArchief_Inlezen.IsEnabled = False
            Else
                Me.btnArchief_Inlezen.IsEnabled = True
            End If

            CurrentOperator = behandelaar.Operator_ID

        End If

    End Sub

    ''' <summary>
    ''' The delete-tab button state is worked out in SetEnabled_btnDelete_Inlezen; this handler only
    ''' triggers it on each selection change.
    ''' </summary>
    Private Sub CboOperators_Delete_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        SetEnabled_btnDelete_Inlezen()


    End Sub

#End Region

#Region "DeleteATServer"

    ''' <summary>
    ''' Opens its own POP3 session over TLS, logs in and marks the message selected in myDatagrid
    ''' with DELE, then renumbers the local list to match. It returns False on an error reply, on no
    ''' selection, on missing credentials or on any exception. The deletion takes effect only when
    ''' VerbindingVerbreken sends QUIT in the Finally block.
    ''' </summary>
    Private Function DeleteAtServer(myDatagrid As System.Windows.Controls.DataGrid) As Boolean

        Try
            ' Closing first frees the three shared stream fields to be replaced and ends any
            ' earlier session on the same mailbox, which a POP3 server holds locked for the life
            ' of a session.
            VerbindingVerbreken() 'Eerst de vorige sessie verbreken

            ' De behandelaar is op te vragen op 3 manieren:
            ' 1. Combobox maakt deel uit van het window. Van hieruit is de waarde op te vragen
            ' 2. Name.Text mag ook
            ' 3. Password.Password mag ook

            Dim crControle As String
            Dim crNetAddresZorgMail As String = String.Empty
            Dim crGebruikersNaamZorgMail As String = String.Empty
            Dim crWachtwoordZorgMail As String = String.Empty

            ' Credentials come from the start-tab operator whichever grid is passed in; typed
            ' values take precedence over the stored ones below.
            Dim myBehandelaar As Request.Behandelaar = CType(cboOperators_Start.SelectedValue, Request.Behandelaar)
            crNetAddresZorgMail = txtMailServer.Text

            ' Wie is aangemeld:
            ' - Het id kan ingevuld zijn in txtGebruikersNaam
            If txtGebruikersNaam.Text.Trim <> "" Then
                crGebruikersNaamZorgMail = txtGebruikersNaam.Text.Trim
            Else
                ' With an empty user box, the operator's ZorgMail field is used as the POP3 user
                ' name.
                crGebruikersNaamZorgMail = myBehandelaar.ZorgMail
            End If

            ' - Het wachtwoord kan ingevuld zijn in txtWachtwoord of passwoordBoxWachtwoord
            If txtWachtwoord.Text.Trim <> "" Then
                crWachtwoordZorgMail = txtWachtwoord.Text.Trim
            Else
                If passwordBoxWachtwoord.Password.Trim <> "" Then
                    crWachtwoordZorgMail = passwordBoxWachtwoord.Password.Trim
                Else
                    ' The password is looked up in this order: plain text box, then password box,
                    ' then the stored Hosted_Mail_Key. If all are empty, the password stays empty
                    ' and the login is refused below with a message.
                    If Not (myBehandelaar.Hosted_Mail_Key Is Nothing) Then
                        crWachtwoordZorgMail = myBehandelaar.Hosted_Mail_Key
                    End If
                End If
            End If

            Dim crAntwoord As String = String.Empty

            ' Port 995 is the standard POP3-over-TLS port. The host comes straight from
            ' txtMailServer, so an empty or unknown host throws here and ends in the Catch with
            ' False.
            mobjTcpClient = New TcpClient(crNetAddresZorgMail, 995)
            mobjSslStream = New SslStream(mobjTcpClient.GetStream())
            ' Passing the host name makes the TLS handshake check the server certificate against
            ' that name; a mismatch throws and is reported through the Catch.
            mobjSslStream.AuthenticateAsClient(crNetAddresZorgMail)
            Dim DataBuffer As [Byte]() = New Byte(2048) {}
            ' The server greeting is read straight from the stream before the reader exists, so
            ' the reader's first ReadLine returns the reply to USER and not the greeting. New
            ' Byte(2048) gives a buffer of 2049 bytes.
            mobjSslStream.Read(DataBuffer, 0, DataBuffer.Length)
            mobjStreamReader = New StreamReader(mobjSslStream)

            ' Inloggen op de server
            If crGebruikersNaamZorgMail.Length > 0 And crWachtwoordZorgMail.Length > 0 Then
                'Username zenden aan de Inkomende mail-server
                crAntwoord = BepaalAntwoord("USER " & crGebruikersNaamZorgMail)
                ' A Nothing reply means BepaalAntwoord already reported an exception; no status is
                ' set then, and PASS is sent next.
                If Not crAntwoord Is Nothing Then
                    ' A reply of exactly "+OK" is accepted. A longer one is rejected only when it
                    ' begins with "-ERR", otherwise it is accepted if it begins with "+OK".
                    ' Example: "+OK user accepted" has length 17, fails the "-ERR" test and sets
                    ' the accepted status.
                    If crAntwoord.Length = 3 Then
                        ' Correct
                        If crAntwoord.Substring(0, 3) = "+OK" Then
                            Me.lblStatusbar_CurrentStatus.Content = "Gebruikersnaam akkkoord"
                        End If
                    ElseIf crAntwoord.Length > 3 Then
                        ' Kan iets fout gegaan zijn, want er komt meer dan enkel "+OK"
                        If crAntwoord.Substring(0, 4) = "-ERR" Then
                            ' On rejection the grid is swapped for the message box and the connect
                            ' controls are refreshed; a message already in the box is kept, not
                            ' overwritten.
                            myDatagrid.Visibility = Visibility.Hidden
                            txtBerichten_Start.Visibility = Visibility.Visible
                            SetVerbindingMakenEnabled()
                            If txtBerichten_Start.Text.Trim = "" Then
                                txtBerichten_Start.Text = "Kan geen verbinding maken:" & Environment.NewLine & Environment.NewLine &
                                "Gebruikersnaam onjuist."
                            End If
                            Me.lblStatusbar_CurrentStatus.Content = "Klik op 'Verbinding maken' om de e-mail op te vragen"
                            Return False
                        ElseIf crAntwoord.Length > 2 Then
                            ' Correct
                            If crAntwoord.Substring(0, 3) = "+OK" Then
                                Me.lblStatusbar_CurrentStatus.Content = "Gebruikersnaam akkkoord"
                            End If
                        End If
                    End If
                End If
                'Wachtwoord zenden aan de Inkomende mail-server
                crAntwoord = BepaalAntwoord("PASS " & crWachtwoordZorgMail)
                If Not crAntwoord Is Nothing Then
                    ' Follows the same reply rules as USER, except that here any reply longer than
                    ' three characters that does not begin with "-ERR" counts as accepted.
                    If crAntwoord.Length > 3 Then
                        ' Kan iets fout gegaan zijn, want er komt meer dan enkel "+OK"
                        If crAntwoord.Substring(0, 4) = "-ERR" Then
                            myDatagrid.Visibility = Visibility.Hidden
                            txtBerichten_Start.Visibility = Visibility.Visible
                            SetVerbindingMakenEnabled()
                            If txtBerichten_Start.Text.Trim = "" Then
                                txtBerichten_Start.Text = "Kan geen verbinding maken:" & Environment.NewLine & Environment.NewLine &
                                "Wachtwoord onjuist."
                            End If
                            Me.lblStatusbar_CurrentStatus.Content = "Klik op 'Verbinding maken' om de e-mail op te vragen"
                            Return False
                        Else
                            ' Correct
                            Me.lblStatusbar_CurrentStatus.Content = "Gebruikersnaam met wachtwoord akkkoord"
                        End If
                    ElseIf crAntwoord.Length > 2 Then
                        ' Correct
                        If crAntwoord.Substring(0, 3) = "+OK" Then
                            Me.lblStatusbar_CurrentStatus.Content = "Gebruikersnaam met wachtwoord akkkoord"
                        End If
                    End If
                End If

                ' Kijken naar het geselecteerde item.

                Dim crBerichtNummer As String
                ' Without a selected row, nothing is deleted and False is returned; the session is
                ' still closed in Finally.
                If myDatagrid.SelectedItem Is Nothing Then

                    Return False

                Else

                    ' Deze geselecteerde kolom vastpinnen en deleten
                    crBerichtNummer = CStr(CType(myDatagrid.SelectedItem, Request.Bericht).BerichtNummer)

                    crControle = "DELE " & crBerichtNummer
                    crAntwoord = BepaalAntwoord(crControle)

                    ' A reply of exactly "+OK" (length 3) skips this block and counts as success.
                    ' A Nothing reply throws on Length and ends in the Catch.
                    If crAntwoord.Length > 3 Then
                        ' Kan iets fout gegaan zijn, want er komt meer dan enkel "+OK"
                        If crAntwoord.Substring(0, 4) = "-ERR" Then
                            Me.lblStatusbar_CurrentStatus.Content = "Verwijderen niet gelukt"
                            Return False
                        Else
                            If crAntwoord.Substring(0, 3) = "+OK" Then
                                Me.lblStatusbar_CurrentStatus.Content = "Verwijderen uitgevoerd"
                            End If
                        End If
                    End If
                    ' At QUIT the server removes the message and numbers the ones after it anew.
                    For Each oBericht As Request.Bericht In CurrentBerichten_Start
                        ' Example: deleting message 3 of five leaves 1 and 2 alone and turns 4 and
                        ' 5 into 3 and 4, so a later DeleteAtServer in a fresh session addresses
                        ' the intended message.
                        If oBericht.BerichtNummer > CInt(crBerichtNummer) Then
                            oBericht.BerichtNummer = oBericht.BerichtNummer - 1
                        End If
                    Next
                End If
                Return True
            Else
                ' Reached when the resolved user name or password is empty; no USER command is
                ' sent in that case.
                MsgBox("Er is geen ZorgMail ID of wachtwoord opgegeven", vbInformation, "MeldaVik")
                Return False

            End If


        Catch ex As Exception
            ' Every exception, whether from connecting, the TLS handshake or reading a reply, ends
            ' here as a message box and a False result; Finally still closes the session.
            MsgBox(ex.Message, vbInformation, "MeldaVik")
            Return False

        Finally
            ' Even de sockets verbreken, wat door de voorgaande opdracht niet lukt
            VerbindingVerbreken()

        End Try

    End Function

#End Region

#Region "DoEvents"
    ' DoEvents in Wpf
    Public Sub DoEvents()

        Try

            ' Pushes a nested dispatcher frame and queues ExitFrame at Background priority, which
            ' ranks below input and render. All pending layout, render and input work therefore
            ' runs before PushFrame returns to the caller. Any exception is swallowed.
            Dim frame As DispatcherFrame = New DispatcherFrame()
            Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf ExitFrame), frame)
            Dispatcher.PushFrame(frame)

        Catch ex As Exception

        End Try

    End Sub

    Public Function ExitFrame(ByVal f As Object) As Object

        Try

            ' Setting Continue to False makes the pushed frame end once this callback has run; the
            ' Nothing result is not used.
            CType(f, DispatcherFrame).[Continue] = False
            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try


    End Function

#End Region

#Region "HTML VB-code"
    ''' <summary>
    ''' Returns the lowercased executable path of the program that opens .htm files for the current
    ''' user, with quotes stripped. On any failure it falls back to the HTTP class command, and if
    ''' that also fails it returns an error text instead of a path.
    ''' </summary>
    Friend Function GetDefaultBrowser() As String
        GetDefaultBrowser = String.Empty

        Dim strQuote As String = Chr(34)
        Dim httpKeyOpen As RegistryKey = Nothing
        Try
            ''HKCU\Software\Microsoft\Windows\Shell\Associations\UrlAssociations\.html\UserChoice Progid 
            ''UrlAssociations\HTTP\UserChoice Progid 
            Dim strKey As String = CStr(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\" & ".htm\UserChoice", False).GetValue("ProgId"))
            httpKeyOpen =
                Registry.ClassesRoot.OpenSubKey(strKey & "\shell\open\command", False)

            GetDefaultBrowser = httpKeyOpen.GetValue(Nothing).ToString().ToLower().Replace(strQuote, "")

            If Not GetDefaultBrowser.EndsWith("exe") Then
                ' Cuts off the arguments after the executable. Example: a command
                ' "c:\apps\viewer.exe" -url "%1" becomes c:\apps\viewer.exe -url %1 once quotes
                ' are stripped, and cutting at the last ".exe" plus four characters leaves
                ' c:\apps\viewer.exe. Without any ".exe", LastIndexOf gives -1 and Substring(0, 3)
                ' keeps only three characters.
                GetDefaultBrowser = GetDefaultBrowser.Substring(0, GetDefaultBrowser.LastIndexOf(".exe") + 4)
            End If

        Catch ex As Exception
            ' The error text is built from the first exception before the fallback runs, so a
            ' returned message describes the ProgId lookup, not the fallback failure.
            Dim sError As String = String.Format("ERROR: An exception of type: {0} occurred in method: {1} " & _
                 "in the following module: {2}", ex.GetType(), ex.TargetSite, Me.GetType())
            Try
                httpKeyOpen =
                    My.Computer.Registry.ClassesRoot.OpenSubKey("HTTP\shell\open\command", False)

                GetDefaultBrowser = httpKeyOpen.GetValue(Nothing).ToString().ToLower().Replace(strQuote, "")

                If Not GetDefaultBrowser.EndsWith("exe") Then
                    GetDefaultBrowser = GetDefaultBrowser.Substring(0, GetDefaultBrowser.LastIndexOf(".exe") + 4)
                End If

            Catch inner As Exception
                GetDefaultBrowser = sError
            End Try

        Finally
            ' Closing in Finally releases the command key on both the normal and the fallback
            ' path.
            If Not httpKeyOpen Is Nothing Then httpKeyOpen.Close()

        End Try

    End Function

#End Region

#Region "RegistrySettings"
    ''' <summary>
    ''' Restores window position, size, maximized state and the three splitter values from HKCU
    ''' under RegistryPath &amp; "ZorgMail". The key is created when missing, so a first run keeps
    ''' the defaults.
    ''' </summary>
    Private Sub GetRegistrySettings()

        Try

            Dim l_Left As Double = 0
            Dim l_Top As Double = 0
            Dim l_Width As Double = 0
            Dim l_Height As Double = 0

            ' CreateSubKey opens or creates the key; Nothing means it could not be created, and
            ' then no settings are read.
            If My.Computer.Registry.CurrentUser.CreateSubKey(RegistryPath & "ZorgMail") Is Nothing Then
                MessageBox.Show("Het register voor ZorgMail Is niet beschikbaar.",
                    ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            Else

                Dim objRegistryKey As RegistryKey = Nothing

                objRegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail")
                Dim blnIsMaximized As Boolean = False

                If Not objRegistryKey Is Nothing Then

                    ' Each value is read only when present. Absent bounds stay at zero, which
                    ' skips the placement below, and absent splitter values leave their fields as
                    ' they were.
                    If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("IsMaximized") Is Nothing Then
                    Else
                        ' CBool and CDbl parse the stored text in the current culture; a value
                        ' that does not parse throws, and the rest of the method is skipped
                        ' through the Catch.
                        blnIsMaximized = CBool(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("IsMaximized").ToString)
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("Left") Is Nothing Then
                    Else
                        l_Left = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("Left").ToString)
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("Top") Is Nothing Then
                    Else
                        l_Top = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("Top").ToString)
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("Width") Is Nothing Then
                    Else
                        l_Width = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("Width").ToString)
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("Height") Is Nothing Then
                    Else
                        l_Height = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("Height").ToString)
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("Splitter_Start_Vertical") Is Nothing Then
                    Else
                        ' The splitter values are read as the registry's String value and assigned
                        ' as such.
                        dbl_Grid_Start_Vertical = CType(My.Computer.Registry.CurrentUser.
                            OpenSubKey(RegistryPath & "ZorgMail").GetValue("Splitter_Start_Vertical"), String)
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("Splitter_Archief_Vertical") Is Nothing Then
                    Else
                        dbl_Grid_Archief_Vertical = CType(My.Computer.Registry.CurrentUser.
                            OpenSubKey(RegistryPath & "ZorgMail").GetValue("Splitter_Archief_Vertical"), String)
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail").GetValue("Splitter_Delete_Vertical") Is Nothing Then
                    Else
                        dbl_Grid_Delete_Vertical = CType(My.Computer.Registry.CurrentUser.
                            OpenSubKey(RegistryPath & "ZorgMail").GetValue("Splitter_Delete_Vertical"), String)
                    End If

                End If

                ' Even controleren of de vensteropmaak nog ok is
                If l_Width > 0 And l_Height > 0 Then
                    ' De grootte en plaats bepalen op het scherm

                    Dim b_IsOk As Boolean = False

                    ' Stored bounds are applied only when width and height are positive and the
                    ' top-left corner lies inside the virtual screen covering all monitors;
                    ' otherwise the current bounds stay.
                    If l_Left >= SystemParameters.VirtualScreenLeft And l_Left <= SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft Then
                        If l_Top >= SystemParameters.VirtualScreenTop And l_Top <= SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop Then
                            ' Is nu wel op het scherm, maar helemaal zeker zijn dat het ook op het scherm is

                            If l_Left + l_Width > SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft Then
                                ' Clamps the right edge to the virtual screen. Example: with a
                                ' screen from 0 and 1920 wide, Left 1500 and Width 800 reach 2300,
                                ' so Width becomes 420. If the window's current Width is 1000, the
                                ' width stays 1000 and Left moves to 920, so the window still ends
                                ' at 1920.
                                l_Width = SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft - l_Left
                                If l_Width < Width Then
                                    l_Width = Width
                                    l_Left = SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft - l_Width
                                End If
                            End If
                            If l_Top + l_Height > SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop Then
                                ' Applies the same clamp to the bottom edge, with the current
                                ' Height as the minimum.
                                l_Height = SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop - l_Top
                                If l_Height < Height Then
                                    l_Height = Height
                                    l_Top = SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop - l_Height
                                End If
                            End If
                            b_IsOk = True
                        End If
                    End If
                    If b_IsOk Then
                        Left = l_Left
                        Top = l_Top
                        Width = l_Width
                        Height = l_Height
                    End If
                End If

                ' The state is set after the bounds, so a maximized window keeps the stored normal
                ' bounds to restore to.
                If blnIsMaximized Then
                    WindowState = Windows.WindowState.Maximized
                Else
                    WindowState = Windows.WindowState.Normal
                End If

            End If


        Catch ex As Exception
            ' Any exception, such as denied registry access, stops the reading; values already
            ' applied to the window stay.
            MessageBox.Show("Register niet (geheel) beschikbaar In 'GetRegistrySettings':" & Environment.NewLine & Environment.NewLine & ex.Message & Environment.NewLine & Environment.NewLine & "Raadpleeg de systeembeheerder of BelriRix.",
                ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub

#End Region

#Region "PatientGeblokkeerd"
    ''' <summary>
    ''' Fills CurrentPatienten_Geblokkeerd with the patients matching strWhere, a condition over
    ''' Patient and its debtor (alias Debtor) that may end in ORDER BY, and shows them in
    ''' datagridPatienten. The declarant is no filter: a patient belongs to the whole practice.
    ''' At start the first patient is selected, which shows it through the grid's SelectionChanged.
    ''' </summary>
    Private Sub ShowPatients_Geblokkeerd(ByVal bNextInstance As Boolean, ByVal strWhere As String, ByVal iDeclarant As Integer)
        Dim lstPatienten As New List(Of Request.Patient_Geblokkeerd)
        Try
            ' The connection in con is shared and created on first use from CurrentConnection. The
            ' bit test opens it only when the Open flag is clear, so a connection left open
            ' elsewhere is reused.
            If con Is Nothing Then
                con = New OleDb.OleDbConnection(CurrentConnection)
            End If
            If (con.State And ConnectionState.Open) = 0 Then
                con.Open()
            End If

            Dim strSql As String = "SELECT Patient.Patient_ID, Patient.Card_Number, Patient.Initials, Patient.LastName, Patient.Gender, Patient.BirthDate, "
            strSql &= "Patient.Address, Patient.PostalCode, Patient.City, Patient.Invoice_Sofi_Number "
            ' The two-alias FROM yields every pairing of Patient and Debtor, so strWhere must
            ' carry the join between them. It is appended as raw SQL text, so any literal values
            ' in it must already be quoted.
            strSql &= "FROM Patient, Patient AS Debtor WHERE " & strWhere

            Using objCommand As New OleDb.OleDbCommand(strSql, con), objReader As OleDb.OleDbDataReader = objCommand.ExecuteReader()
                While objReader.Read()
                    Dim objPatient As New Request.Patient_Geblokkeerd With {
                        .Patient_ID = CInt(objReader("Patient_ID")),
                        .Card_Number = objReader("Card_Number").ToString.Trim,
                        .Initials = objReader("Initials").ToString.Trim,
                        .LastName = PlacePreFixInFront(objReader("LastName").ToString),
                        .Gender = objReader("Gender").ToString.Trim,
                        .Address = objReader("Address").ToString.Trim,
                        .PostalCode = objReader("PostalCode").ToString.Trim,
                        .City = objReader("City").ToString.Trim,
                        .BSN = objReader("Invoice_Sofi_Number").ToString.Trim}
                    With objPatient
                        ' A null birth date leaves Birthdate unset; other dates are shown as
                        ' day-month-year, so 7 March 1980 becomes 07-03-1980.
                        If Not IsDBNull(objReader("BirthDate")) Then .Birthdate = Format(CDate(objReader("BirthDate")), "dd-MM-yyyy")
                        .Geslacht = .Gender.ToUpper
                        ' The patient number, the display fields and the photo file name all
                        ' derive from Patient_ID. The photo is looked up as the ID plus ".jpg" in
                        ' the photo folder and cleared when the file is missing.
                        .MeldaVikNr = .Patient_ID.ToString
                        .PatientNummer = .MeldaVikNr
                        .Aanschrijfnaam = .LastName
                        .TabCaption = Trim(.Initials & " " & .LastName)
                        ' Example: ID 42 with BSN 999 gives "Patiëntnummer 42, BSN 999"; with an
                        ' empty BSN it gives only "Patiëntnummer 42".
                        .PatientNummerEnBsn = "Patiëntnummer " & .MeldaVikNr & If(.BSN <> "", ", BSN " & .BSN, "")
                        .PhotoPath = GetCurrentPath_Photos & .MeldaVikNr & ".jpg"
                        If Not File.Exists(.PhotoPath) Then .PhotoPath = ""
                    End With
                    lstPatienten.Add(objPatient)
                End While
            End Using

        Catch ex As Exception
            ' On failure, the rows read so far are still published below, and this message is what
            ' the empty-grid branch shows.
            txtPatientStatus.Text = "Patiënten opvragen niet gelukt: " & ex.Message
        End Try

        ' The list is stored and bound even when empty, so the grid never keeps rows from an
        ' earlier query.
        CurrentPatienten_Geblokkeerd = lstPatienten
        datagridPatienten.ItemsSource = lstPatienten
        If lstPatienten.Count > 0 Then
            txtPatientStatus.Visibility = Visibility.Hidden
            datagridPatienten.Visibility = Visibility.Visible
            If m_bIsLoading Then datagridPatienten.SelectedIndex = 0
        Else
            datagridPatienten.Visibility = Visibility.Hidden
            txtPatientStatus.Visibility = Visibility.Visible
            ' The default text is set only when the status box is empty; a message from a failure
            ' or an earlier call stays as it is.
            If txtPatientStatus.Text = "" Then txtPatientStatus.Text = "Er zijn geen patiënten gevonden."
        End If
    End Sub

    ''' <summary>
    ''' Shows the selected blocked patient's name, number and photo in the header. A placeholder
    ''' appears when none or several rows are selected, and an error text in red when anything
    ''' throws.
    ''' </summary>
    Private Sub GetStatusSelectedItem_Geblokkeerd()

        Try
            Me.WaitingProgressBar.Visibility = Visibility.Visible
            Me.WaitingProgressBar.IsIndeterminate = True
            If m_bIsLoading = False Then
                ' DoEvents lets the progress bar render before the work below; during loading it
                ' is skipped, so no nested dispatcher frame is pushed while the window is still
                ' being set up.
                DoEvents()
            End If
            Dim strSex As String = ""
            Dim strAanspreekvorm As String = ""

            If Not CurrentPatienten_Geblokkeerd Is Nothing Then
                ' Exactly one selected row is required; zero or several rows fall through to the
                ' "niet geselecteerd" placeholder.
                If datagridPatienten.SelectedItems.Count = 1 Then

                    ' Voorlopig alle tekst op zwart zetten
                    Aanschrijfnaam_Geblokkeerd.Foreground = New SolidColorBrush(System.Windows.Media.Colors.Black)

                    CurrentPatient_Geblokkeerd = CType(datagridPatienten.SelectedItem, Request.Patient_Geblokkeerd)
                    Aanschrijfnaam_Geblokkeerd.Text = CurrentPatient_Geblokkeerd.TabCaption

                    Patientnummer_Geblokkeerd.Text = CurrentPatient_Geblokkeerd.PatientNummerEnBsn

                    ' PHoto
                    Dim l_strPhotoPath As String = CurrentPatient_Geblokkeerd.PhotoPath.Trim

                    If l_strPhotoPath <> "" Then

                        Try

                            ' The stored path is absolute and is used as a file URI; a load
                            ' failure clears the path so the gender icon below is used instead.
                            Gender_Geblokkeerd.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(l_strPhotoPath))

                        Catch ex As Exception
                            l_strPhotoPath = ""
                        End Try

                    End If

                    If l_strPhotoPath = "" Then

                        Try

                            ' Only "M" gives the male icon; any other value, including an empty
                            ' one, gives the female icon. The size suffix comes from
                            ' m_strExtraLargeImageSource.
                            If CurrentPatient_Geblokkeerd.Geslacht = "M" Then
                                ' "businessperson2.png" 'or "businesswoman.png"
                                Gender_Geblokkeerd.Source = New System.Windows.Media.Imaging.BitmapImage(
                                    New Uri("Images/businessperson2_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))

                            Else
                                ' "businesswoman.png"
                                Gender_Geblokkeerd.Source = New System.Windows.Media.Imaging.BitmapImage(
                                    New Uri("Images/businesswoman_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))
                            End If
                        Catch ex As Exception

                        End Try

                    End If


                Else
                    Aanschrijfnaam_Geblokkeerd.Text = "Patiënt niet geselecteerd"
                    Aanschrijfnaam_Geblokkeerd.Foreground = New SolidColorBrush(System.Windows.Media.Colors.Gray)
                    Patientnummer_Geblokkeerd.Text = "Nog geen bevraging gedaan"
                    Patientnummer_Geblokkeerd.Visibility = Visibility.Visible
                    Gender_Geblokkeerd.Source = New System.Windows.Media.Imaging.BitmapImage(
                        New Uri("Images/users_family_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))
                End If
            Else
                Aanschrijfnaam_Geblokkeerd.Text = "Patiënt niet gevonden"
                Aanschrijfnaam_Geblokkeerd.Foreground = New SolidColorBrush(System.Windows.Media.Colors.Gray)
                Patientnummer_Geblokkeerd.Text = "Nog geen bevraging gedaan"
                Patientnummer_Geblokkeerd.Visibility = Visibility.Visible
                Gender_Geblokkeerd.Source = New System.Windows.Media.Imaging.BitmapImage(
                    New Uri("Images/users_family_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))
            End If
        Catch ex As Exception
            Aanschrijfnaam_Geblokkeerd.Text = "Patiënt niet gevonden (fout): " & ex.Message
            Aanschrijfnaam_Geblokkeerd.Foreground = New SolidColorBrush(System.Windows.Media.Colors.Red)
            Gender_Geblokkeerd.Source = New System.Windows.Media.Imaging.BitmapImage(
                New Uri("Images/users_family_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))

        End Try

    End Sub

#End Region

#Region "TCPZorg"
    ''' <summary>
    ''' Builds an HTML img tag with the image inline as a data URI, using the file extension without
    ''' its dot as the MIME subtype, case kept. Example: "scan.png" with base64 text "..." yields
    ''' &lt;img src="data:image/png;base64,..." /&gt;.
    ''' </summary>
    Private Function GetDataURL(imgFile As String, strToBase64String As String) As String

        Return "<img src=" & Chr(34) & "data:image/" & Path.GetExtension(imgFile).Replace(".", "") &
          ";base64," & strToBase64String & Chr(34) & " />"

    End Function

#Region "Verbinding met Zorgnet"

    ''' <summary>
    ''' Ends the POP3 session by sending QUIT only while the stream can still be written, which is
    ''' also the point where a POP3 server applies the session's DELE marks. It then closes the
    ''' reader, stream and client with errors ignored, sets the status bar to disconnected, and
    ''' always returns True.
    ''' </summary>
    Public Function VerbindingVerbreken() As Boolean

        ' Verbinding afsluiten
        Dim strReply As String       ' Het antwoord van de server waarin we geïnteresseerd zijn

        If Not mobjSslStream Is Nothing AndAlso mobjSslStream.CanWrite Then
            ' Afsluiten
            strReply = BepaalAntwoord("QUIT")
        End If

        Try
            ' DeleteAtServer creates all three objects together, so a non-null reader is taken to
            ' mean the stream and client exist too.
            If Not mobjStreamReader Is Nothing Then
                mobjStreamReader.Close()
                mobjSslStream.Close()
                mobjTcpClient.Close()
            End If
        Catch ex As Exception
        End Try

        ' This status bar reset runs on every call, whether or not a session was open.
        lblStatusbar_LogIn_NotDone.Content = "ZorgMail opgevraagd"
        lblStatusbar_LogIn_NotDone.Foreground = New SolidColorBrush(System.Windows.Media.Colors.Black)
        imgStatusbar_LogIn_Lock.Source = New System.Windows.Media.Imaging.BitmapImage(
            New Uri("Images/lock_" & m_strSmallImageSource & ".png", UriKind.Relative))
        imgStatusbar_LogIn_Lock.ToolTip = "Verbinding met ZorgMail niet actief"

        Return True

    End Function

    ''' <summary>
    ''' Sends STAT on the open session and returns the message count from the reply, or 0 on an
    ''' error reply, a missing reply or any exception. The streams must already be open and the
    ''' login done.
    ''' </summary>
    Public Function BepaalAantalBerichten() As Integer

        Try

            ' Variables
            Dim crOpdracht As String
            Dim crAntwoord As String = ""

            ' Aantal berichten teruggeven
            crOpdracht = "STAT"
            crAntwoord = BepaalAntwoord(crOpdracht)
            ' The reply checked and parsed below is the one to the second STAT.
            crAntwoord = BepaalAntwoord(crOpdracht)

            If Not crAntwoord Is Nothing Then
                If crAntwoord.Length = 3 Then
                    ' Correct
                    If crAntwoord.Substring(0, 3) = "+OK" Then
                        Me.lblStatusbar_CurrentStatus.Content = "Aantal berichten bepaald"
                    End If
                ElseIf crAntwoord.Length > 3 Then
                    ' Kan iets fout gegaan zijn, want er komt meer dan enkel "+OK"
                    If crAntwoord.Substring(0, 4) = "-ERR" Then
                        Me.datagridBerichten_Start.DataContext = Nothing
                        Me.datagridBerichten_Start.Visibility = Visibility.Hidden
                        txtBerichten_Start.Visibility = Visibility.Visible
                        SetVerbindingMakenEnabled()
                        If txtBerichten_Start.Text.Trim = "" Then
                            txtBerichten_Start.Text = "Kan geen aantal berichten ophalen."
                        End If
                        Me.lblStatusbar_CurrentStatus.Content = "Klik op 'Verbinding maken' om de e-mail op te vragen"
                        Return 0
                    ElseIf crAntwoord.Length > 2 Then
                        ' Correct
                        If crAntwoord.Substring(0, 3) = "+OK" Then
                            Me.lblStatusbar_CurrentStatus.Content = "Aantal berichten bepaald"
                        End If
                    End If
                End If
                ' Example: "+OK 5 1200" splits on spaces into "+OK", "5" and "1200", so 5 is
                ' returned. A bare "+OK" has no second field, and the index error ends in the
                ' Catch with 0.
                Return Int32.Parse(crAntwoord.Split(" "c)(1))
            End If

            Return 0

        Catch ex As Exception
            MsgBox(ex.Message & Environment.NewLine & Environment.NewLine & "Fout in BepaalAantalBerichten ", vbInformation, "MeldaVik")
            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Sends one POP3 command over the shared SSL stream and returns one reply line from the shared
    ''' reader, or Nothing after reporting any error.
    ''' </summary>
    Private Function BepaalAntwoord(strOpdracht As String) As String

        Try

            ' Variables
            Dim bytTeVerzendenOpdracht As [Byte]() = Nothing
            ' POP3 commands must end in CRLF, which is what Environment.NewLine is on Windows.
            strOpdracht += Environment.NewLine
            ' ASCII encoding turns any non-ASCII character, for example in a password, into "?"
            ' before it is sent.
            bytTeVerzendenOpdracht = System.Text.Encoding.ASCII.GetBytes(strOpdracht.ToCharArray())

            mobjSslStream.Write(bytTeVerzendenOpdracht, 0, bytTeVerzendenOpdracht.Length)

            ' Reads a single line, which fits the one-line replies of USER, PASS, STAT, DELE and
            ' QUIT.
            Return mobjStreamReader.ReadLine()

        Catch ex As Exception
            ' Compares against "QUIT" plus vbCrLf because the newline was already appended above.
            If strOpdracht <> "QUIT" & vbCrLf Then
                ' QUIT geeft een fout, omdat al is afgesloten; daarom niet tonen
                MsgBox(ex.Message & Environment.NewLine & Environment.NewLine & "Fout in BepaalAntwoord " & strOpdracht, vbInformation, "MeldaVik")
            End If
            Return Nothing

        End Try

    End Function

#End Region

#End Region


End Class
