' Holds the process-wide state behind the ZorgMail screens: registry-derived folders, the OLE DB
' connection string and one shared connection, remembered sort and date-filter settings, and the
' current Bericht, patient and Behandelaar selections. When the module is first touched, the field
' initializer calls CurrentPath_Database, which picks the registry key, builds the connection
' string, decides production versus test from the database path and derives the working folders.
' InitilizeAll must run after that: it reads the ZorgMail settings under the same key, choosing
' production or "_Test" value names by IsProduction, locates the help file and opens con, which
' GetCurrentVersionMeldaVik later reuses. The remaining functions are string helpers that move a
' name's part between "Berg, van den" and "van den Berg" forms, and clean file names.
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows

Module ZorgMailSupportModule


    Private _CurrentPatient_Geblokkeerd As Request.Patient_Geblokkeerd
    ''' <summary>
    ''' These lists start empty rather than Nothing, so callers can enumerate them before anything
    ''' is loaded. The matching properties hand out these same instances, so a caller that adds to
    ''' or clears one changes the shared state seen everywhere.
    ''' </summary>
    Private _CurrentPatienten_Geblokkeerd As New List(Of Request.Patient_Geblokkeerd)
    Private _CurrentBerichten_Start As New List(Of Request.Bericht)
    Private _CurrentBerichten_Archief As New List(Of Request.Bericht)
    Private _CurrentBerichten_Delete As New List(Of Request.Bericht)
    Private _CurrentBericht As New Request.Bericht
    Private _Behandelaars As New ObjectModel.ObservableCollection(Of Request.Behandelaar)

    Private ReadOnly _CurrentToken As String

    Public Const URL_ZorgMail_WebSite As String = "http://www.zorgmail.nl"

    Private Const Clientid_Allowed_System As String = "your-client-id"
    Private Const m_strcallbackUri As String = "oob://wpf.iip.test.client"

    Private _CurrentBehandelaar As Request.Behandelaar

    ''' <summary>
    ''' CurrentOperator 0 is the administrator session: no operator chosen, all operators listed.
    ''' </summary>
    Friend Enum ENUM_Operator
        Value_None = 0
    End Enum

    ''' <summary>
    ''' The single connection shared by the module. InitilizeAll creates and opens it, and
    ''' GetCurrentVersionMeldaVik creates it only if it is still Nothing and reopens it if it is
    ''' closed.
    ''' </summary>
    Public con As OleDbConnection = Nothing

    Private m_strConnection As String = String.Empty
    Private m_bIsSQLServer As Boolean = False
    ''' <summary>
    ''' Stays True until the Finally of InitilizeAll's first registry block, which clears it whether
    ''' or not that block failed.
    ''' </summary>
    Private m_bIsLoading As Boolean = True
    ''' <summary>
    ''' Set by CurrentPath_Database from whether the database path contains "Test"; InitilizeAll
    ''' uses it to choose between the plain and the "_Test" registry value names.
    ''' </summary>
    Private m_bIsProduction As Boolean = False
    Private m_bIsAdmin As Boolean = False
    Private m_iAccessValidation As Integer = 0
    Private m_bIsHighDPI As Boolean = False
    Private m_strOperatorDetails As String = String.Empty
    ''' <summary>
    ''' Starts at 0, which ENUM_Operator names Value_None.
    ''' </summary>
    Private m_iCurrentOperator As Integer = 0
    Private m_iCheckedFromDate_Archief As Integer = 0
    Private m_iCheckedFromDate_Delete As Integer = 0
    Private m_iCurrentDeclarant As Integer = 0
    ''' <summary>
    ''' Defaults used when InitilizeAll finds no stored sort value; the registry values replace them
    ''' as read, without checking that they name a real property or direction.
    ''' </summary>
    Private m_strSort_PropertyName_Archief As String = "EMailDate"
    Private m_strSort_PropertyName_Delete As String = "EMailDate"
    Private m_strSort_PropertyName_Start As String = "EMailDate"
    Private m_strSort_Direction_Archief As String = "Descending"
    Private m_strSort_Direction_Delete As String = "Descending"
    Private m_strSort_Direction_Start As String = "Descending"
    ''' <summary>
    ''' Filled only from the registry in InitilizeAll; stays empty when no value is stored.
    ''' </summary>
    Private m_strDateFrom_Archief As String = String.Empty
    Private m_strDateFrom_Delete As String = String.Empty

    Private m_lCurrentVersionMeldaVik As Long = 0
    Private m_strCurrentDatabaseNameAndDirectory As String = String.Empty
    Private m_strSyteNo As String = "MeldaVik ZorgMail"
    ''' <summary>
    ''' Filled by CurrentPath_Database and always ends in a backslash, so callers append sub-key
    ''' names such as "ZorgMail" or "Startup" directly.
    ''' </summary>
    Private m_strRegistryPath As String = String.Empty
    Private m_strPathHelpFile As String = String.Empty

    Private ReadOnly m_strReferenceTokenTextFilePath_Test As String = String.Empty
    Private ReadOnly m_strReferenceTokenTextFilePath_Production As String = String.Empty

    Private ReadOnly m_iDelayTimeInMonths As Integer = 3

    Private m_strUserProfile_AppData_Directory_Temp As String = String.Empty
    Private m_strCurrentPath_Photos As String = String.Empty
    Private m_strCurrentPath_Templates As String = String.Empty
    Private m_strCurrentPath_ZorgMail As String = String.Empty
    Private ReadOnly m_strCurrentPath_ZorgMail_Inzicht As String = String.Empty
    Private m_strCurrentPath_Letters As String = String.Empty
    ''' <summary>
    ''' Module fields initialize in the order they are written, so this call runs after every field
    ''' above it and overwrites the paths, connection string and flags it sets. An initializer for
    ''' one of those fields placed below this line would undo the call's result.
    ''' </summary>
    Private m_strCurrentPath_Database As String = CurrentPath_Database()
    Private m_bUseSSL As Boolean = False
    Private ReadOnly m_bOpenInSeparateWindow As Boolean = False
    Private ReadOnly m_bUseLoginAtStartUpBrowser As Boolean = False

    ''' <summary>
    ''' Must run after CurrentPath_Database has set RegistryPath and IsProduction. Three independent
    ''' Try blocks load settings, find the help file and open con, so a failure in one shows its own
    ''' message and the later blocks still run.
    ''' </summary>
    Friend Sub InitilizeAll()

        Try

            'Initialization of the Registry
            If My.Computer.Registry.CurrentUser.CreateSubKey(RegistryPath & "ZorgMail") IsNot Nothing Then
                My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "ZorgMail")
                ' A test database reads the same names with a "_Test" suffix, so settings chosen
                ' against a test database never overwrite those used in production.
                If IsProduction Then
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("CheckedFromDate_Archief") IsNot Nothing Then
                        ' CInt throws on a stored value that is not numeric; control then jumps to
                        ' the Catch below, and every setting after it in this list keeps its
                        ' default.
                        CheckedFromDate_Archief = CInt(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("CheckedFromDate_Archief"))
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("CheckedFromDate_Delete") IsNot Nothing Then
                        CheckedFromDate_Delete = CInt(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("CheckedFromDate_Delete"))
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("DateFrom_Archief") IsNot Nothing Then
                        DateFrom_Archief = CStr(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("DateFrom_Archief"))
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("DateFrom_Delete") IsNot Nothing Then
                        DateFrom_Delete = CStr(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("DateFrom_Delete"))
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("AccessValidation") IsNot Nothing Then
                        AccessValidation = CInt(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("AccessValidation"))
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Start") IsNot Nothing Then
                        ' Sort values are taken as text exactly as stored.
                        Sort_Direction_Start = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Start").ToString
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Start") IsNot Nothing Then
                        Sort_PropertyName_Start = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Start").ToString
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Archief") IsNot Nothing Then
                        Sort_Direction_Archief = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Archief").ToString
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Archief") IsNot Nothing Then
                        Sort_PropertyName_Archief = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Archief").ToString
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Delete") IsNot Nothing Then
                        Sort_Direction_Delete = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Delete").ToString
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Delete") IsNot Nothing Then
                        Sort_PropertyName_Delete = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Delete").ToString
                    End If
                Else
                    ' Mirrors the production branch value for value; only the value names differ,
                    ' for example "Sort_Direction_Start_Test" instead of "Sort_Direction_Start".
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("CheckedFromDate_Archief_Test") IsNot Nothing Then
                        CheckedFromDate_Archief = CInt(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("CheckedFromDate_Archief_Test"))
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("CheckedFromDate_Delete_Test") IsNot Nothing Then
                        CheckedFromDate_Delete = CInt(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("CheckedFromDate_Delete_Test"))
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("DateFrom_Archief_Test") IsNot Nothing Then
                        DateFrom_Archief = CStr(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("DateFrom_Archief_Test"))
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("DateFrom_Delete_Test") IsNot Nothing Then
                        DateFrom_Delete = CStr(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("DateFrom_Delete_Test"))
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("AccessValidation_Test") IsNot Nothing Then
                        AccessValidation = CInt(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("AccessValidation_Test"))
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Start_Test") IsNot Nothing Then
                        Sort_Direction_Start = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Start_Test").ToString
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Start_Test") IsNot Nothing Then
                        Sort_PropertyName_Start = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Start_Test").ToString
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Archief_Test") IsNot Nothing Then
                        Sort_Direction_Archief = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Archief_Test").ToString
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Archief_Test") IsNot Nothing Then
                        Sort_PropertyName_Archief = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Archief_Test").ToString
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Delete_Test") IsNot Nothing Then
                        Sort_Direction_Delete = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_Direction_Delete_Test").ToString
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Delete_Test") IsNot Nothing Then
                        Sort_PropertyName_Delete = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "ZorgMail").GetValue("Sort_PropertyName_Delete_Test").ToString
                    End If
                End If
            Else
                ' Reached only when CreateSubKey returns Nothing; the stored settings are then
                ' skipped and the defaults remain.
                MessageBox.Show("De registry voor ZorgMail is niet beschikbaar.", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            End If
            ' The help path and the SSL flag are read only when the application's own key already
            ' exists.
            Dim registrykeyMeldaVik As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath)
            Dim strPathHelpFile As String = String.Empty
            If Not registrykeyMeldaVik Is Nothing Then
                If Not My.Computer.Registry.CurrentUser.CreateSubKey(RegistryPath & "Startup") Is Nothing Then
                    If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "Startup").GetValue("Exe_Directory") IsNot Nothing Then
                        ' Exe_Directory is joined to the file name without a separator, so it must
                        ' end in a backslash: "C:\MeldaVik\" gives
                        ' "C:\MeldaVik\MeldaVikHelpDutch.chm".
                        strPathHelpFile = My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "Startup").GetValue("Exe_Directory").ToString & "MeldaVikHelpDutch.chm"
                    End If
                End If
                If Not My.Computer.Registry.CurrentUser.CreateSubKey(RegistryPath & "FormListPatientsLists") Is Nothing Then
                    If Not My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "FormListPatientsLists").GetValue("UseSSL") Is Nothing Then
                        ' CBool accepts a stored number or "True"/"False"; a value of another form
                        ' throws into the Catch below.
                        m_bUseSSL = CBool(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "FormListPatientsLists").GetValue("UseSSL"))
                    End If
                End If
            End If

            ' The help file must exist on disk before its path is kept in m_strPathHelpFile.
            If Dir(strPathHelpFile) <> "" Then
                m_strPathHelpFile = strPathHelpFile
            Else
                MessageBox.Show("Het pad van MeldaVik kan niet worden gevonden.", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                ' Leaves the block early; the Finally still clears m_bIsLoading.
                Exit Try
            End If

        Catch ex As Exception

            ' A registry error here aborts only the rest of this block; the help-file lookup and
            ' the database connection below are still attempted.
            MessageBox.Show("Register niet (geheel) beschikbaar in 'InitilizeAll':" & Environment.NewLine & Environment.NewLine & ex.Message & Environment.NewLine & Environment.NewLine & "Raadpleeg de systeembeheerder of BelriRix.", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            Exit Try

        Finally
            ' Runs on success, on Exit Try and after the Catch alike, so loading is always marked
            ' finished once this block is done.
            m_bIsLoading = False
        End Try

        ' Repeats the help-file lookup in its own Try, so the path is retried even when the
        ' settings block above stopped early on an exception.
        Try
            Dim strMeldaVikPathHelpFile As String = String.Empty
            If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath) IsNot Nothing Then
                If Not My.Computer.Registry.CurrentUser.CreateSubKey(RegistryPath & "Startup") Is Nothing Then
                    If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "Startup").GetValue("Exe_Directory") IsNot Nothing Then
                        strMeldaVikPathHelpFile = My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "Startup").GetValue("Exe_Directory").ToString & "MeldaVikHelpDutch.chm"
                    End If
                End If
            End If

            ' When Exe_Directory was missing the candidate path is empty and the earlier value of
            ' m_strPathHelpFile is left in place.
            If Dir(strMeldaVikPathHelpFile) <> "" Then
                m_strPathHelpFile = strMeldaVikPathHelpFile
            Else
                MessageBox.Show("Het pad van het MeldaVik helpbestand kan niet worden gevonden.", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            End If
        Catch ex As Exception
            MessageBox.Show("Register niet beschikbaar voor het pad naar het helpbestand in 'InitilizeAll':" & Environment.NewLine & Environment.NewLine & ex.Message & Environment.NewLine & Environment.NewLine & "Raadpleeg de systeembeheerder of BelriRix.", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try

        Try
            ' con is the one connection shared by the module. GetCurrentVersionMeldaVik reuses and
            ' reopens it.
            con = New OleDbConnection(CurrentConnection)
            ' ConnectionState is a flag enumeration, so the Open bit is tested with And; a newly
            ' created connection is Closed and is therefore opened here.
            If (con.State And ConnectionState.Open) = 0 Then
                con.Open()
            End If
        Catch ex As OleDbException
            ' OleDbException is caught before the general handler because it derives from
            ' Exception; in both cases con keeps the unopened connection and InitilizeAll returns
            ' normally.
            MessageBox.Show("De verbinding met de MeldaVik database is niet gelukt bij het opstarten:" & Environment.NewLine & Environment.NewLine & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            Exit Try
        Catch ex As Exception
            MessageBox.Show("Databaseverbinding niet beschikbaar 'InitilizeAll':" & Environment.NewLine & Environment.NewLine & ex.Message & Environment.NewLine & Environment.NewLine & "Raadpleeg de systeembeheerder of BelriRix.", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            Exit Try
        End Try

    End Sub

    Friend Property IsHighDPI() As Boolean
        Get
            Return m_bIsHighDPI
        End Get
        Set(ByVal value As Boolean)
            m_bIsHighDPI = value
        End Set
    End Property

    ''' <summary>
    ''' CurrentPath_Database sets this to the database folder plus "Temp\", for example
    ''' "C:\Data\Temp\".
    ''' </summary>
    Friend Property UserProfile_AppData_Directory_Temp() As String
        Get
            Return m_strUserProfile_AppData_Directory_Temp
        End Get
        Set(ByVal value As String)
            m_strUserProfile_AppData_Directory_Temp = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until a caller assigns one.
    ''' </summary>
    Friend Property CurrentBehandelaar() As Request.Behandelaar
        Get
            Return _CurrentBehandelaar
        End Get
        Set(ByVal value As Request.Behandelaar)
            _CurrentBehandelaar = value
        End Set
    End Property

    ''' <summary>
    ''' The setter swaps in a new collection instance; code still holding the old instance keeps
    ''' seeing the old one.
    ''' </summary>
    Friend Property Behandelaars() As ObjectModel.ObservableCollection(Of Request.Behandelaar)
        Get
            Return _Behandelaars
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of Request.Behandelaar))
            _Behandelaars = value
        End Set
    End Property

    ''' <summary>
    ''' Runs once during module initialization through the initializer of m_strCurrentPath_Database.
    ''' It fixes the registry key, builds the connection string for Access, Jet or SQL Server from
    ''' the stored database path, sets IsProduction and IsSQLServer, and derives the working folders
    ''' from the database folder. It returns that folder with its trailing backslash, or an empty
    ''' string when the registry read fails.
    ''' </summary>
    Friend Function CurrentPath_Database() As String

        Dim strPathMeldaVik As String = String.Empty
        Dim strMeldaVikDatabase As String = String.Empty

        ' Default key for the current user; CurrentSoftwareTitle always gives "MeldaVik", so this
        ' is "Software\VB And VBA Program Settings\MeldaVik\".
        m_strRegistryPath = "Software\VB And VBA Program Settings\" & CurrentSoftwareTitle() & "\"

        ' A command value can point the whole module at another key. The name starts after the
        ' first two characters and ends before the first "]", so "/[Site2]" selects "...Program
        ' Settings\Site2\". When the name between them is blank, the default key stays.
        If Trim(My.Application.MijnCommand.ToString) <> "" Then
            Dim intEnd As Integer = My.Application.MijnCommand.ToString.IndexOf("]")
            If intEnd > -1 Then
                Dim strKey As String = Trim(My.Application.MijnCommand.ToString.Substring(2, intEnd - 2))
                If strKey <> "" Then
                    m_strRegistryPath = "Software\VB And VBA Program Settings\" & strKey & "\"
                End If
            End If
        End If

        Try
            ' Registry key names are not case-sensitive, so "StartUp" and "Startup" below open the
            ' same key.
            If Not My.Computer.Registry.CurrentUser.CreateSubKey(RegistryPath & "StartUp") Is Nothing Then
                If Not My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "StartUp").GetValue("DatabaseNameAndDirectory") Is Nothing Then
                    ' The provider follows the file extension in the stored path: ".accdb" selects
                    ' the ACE provider, ".mdf" selects SQL Server, and anything else selects Jet
                    ' 4.0.
                    If InStr(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString, ".accdb") <> 0 Then
                        m_strConnection = "Provider=Microsoft.ACE.OLEDB.12.0;User Id=admin;Password=;Data Source=" _
                        & My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString
                    ElseIf InStr(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString, ".mdf") <> 0 Then
                        ' Each of these four values must exist when the path names an .mdf file; a
                        ' missing one makes ToString throw, control goes to the Catch, and the
                        ' returned folder stays empty.
                        Dim strSQLServerDataSource As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_DataSource").ToString
                        Dim strSQLServerInitialCatalog As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_InitialCatalog").ToString
                        Dim strSQLServerUserId As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_UserId").ToString
                        ' PoolParams is appended straight after the catalog or the password, so
                        ' any stored text must begin with its own ";" separator.
                        Dim strSQLServerPoolparams As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_PoolParams").ToString
                        Dim strSQLServerPassword As String = String.Empty
                        ' With no user id the connection uses integrated Windows security and the
                        ' password is not used. With a user id, a missing or empty
                        ' SQLServer_Password is replaced by a fixed fallback.
                        If strSQLServerUserId = "" Then
                            strSQLServerPassword = ""
                        Else
                            strSQLServerPassword = ""
                            If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "StartUp").GetValue("SQLServer_Password") IsNot Nothing Then
                                strSQLServerPassword = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_Password").ToString
                            End If
                            If strSQLServerPassword = "" Then
                                strSQLServerPassword = "YOUR_SQLSERVER_PASSWORD"
                            End If
                        End If
                        If strSQLServerUserId = "" Then
                            m_strConnection = "Provider=SQLOLEDB;Data Source=" & strSQLServerDataSource & ";Integrated Security=SSPI;Initial Catalog=" & strSQLServerInitialCatalog & strSQLServerPoolparams
                        Else
                            m_strConnection = "Provider=SQLOLEDB;Data Source=" & strSQLServerDataSource & ";Initial Catalog=" & strSQLServerInitialCatalog & ";User Id=" & strSQLServerUserId & ";Password=" & strSQLServerPassword & strSQLServerPoolparams
                        End If
                        ' IsSQLServer is set here and nowhere else in this module.
                        m_bIsSQLServer = True
                    Else
                        m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;User Id=admin;Password=;Data Source=" _
                        & My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString
                    End If

                    strMeldaVikDatabase = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "StartUp").GetValue("DatabaseNameAndDirectory").ToString
                Else
                    ' Without a stored database path the default database under the roaming
                    ' application data folder is used. Its path contains "Database Test", so the
                    ' code below also marks the session as test.
                    strMeldaVikDatabase = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString & "\MeldaVik\Database Test\MeldaVik.mdb"
                    m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;User Id=admin;Password=;Data Source=" & strMeldaVikDatabase
                End If
            Else
                ' Reached only when CreateSubKey returns Nothing; the same default test database
                ' is then used.
                MessageBox.Show("MeldaVik is op deze computer niet geïnstalleerd." & Environment.NewLine & Environment.NewLine & "Neem contact op met uw systeembeheerder om de installatie te beoordelen.", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                strMeldaVikDatabase = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString & "\MeldaVik\Database Test\MeldaVik.mdb"
                m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;User Id=admin;Password=;Data Source=" & strMeldaVikDatabase
            End If
            ' For SQL Server the remembered name points to the .ini beside the data file. For
            ' example, "C:\Data\MeldaVikSQL.mdf" becomes "C:\Data\MeldaVikSQL.ini".
            m_strCurrentDatabaseNameAndDirectory = strMeldaVikDatabase
            If InStr(m_strCurrentDatabaseNameAndDirectory, "MeldaVikSQL.mdf") <> 0 Then
                m_strCurrentDatabaseNameAndDirectory = Replace(m_strCurrentDatabaseNameAndDirectory, "\MeldaVikSQL.mdf", "\MeldaVikSQL.ini")
            End If
            ' Any "Test" anywhere in the full path counts, folder names included, so
            ' "D:\Test\MeldaVik.mdb" is treated as a test database and InitilizeAll reads the
            ' "_Test" settings.
            If InStr(strMeldaVikDatabase, "Test") <> 0 Then
                'Test Database
                m_bIsProduction = False
                If InStr(strMeldaVikDatabase, "MeldaVik.mdb") <> 0 Then
                    ' The folder keeps its trailing backslash. For example, "C:\Data\MeldaVik.mdb"
                    ' gives "C:\Data\". The derived subfolders below rely on that.
                    strPathMeldaVik = Replace(strMeldaVikDatabase, "\MeldaVik.mdb", "\")
                ElseIf InStr(strMeldaVikDatabase, "MeldaVik.accdb") <> 0 Then
                    strPathMeldaVik = Replace(strMeldaVikDatabase, "\MeldaVik.accdb", "\")
                ElseIf InStr(strMeldaVikDatabase, "MeldaVikSQL.mdf") <> 0 Then
                    strPathMeldaVik = Replace(strMeldaVikDatabase, "\MeldaVikSQL.mdf", "\")
                Else
                    ' A database file name other than the three known ones falls back to the
                    ' "MeldaVik\Database Test\" folder under My Documents.
                    strPathMeldaVik = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments).ToString & "\MeldaVik\Database Test\"
                End If
            Else
                'Production Database
                m_bIsProduction = True
                If InStr(strMeldaVikDatabase, "MeldaVik.mdb") <> 0 Then
                    strPathMeldaVik = Replace(strMeldaVikDatabase, "\MeldaVik.mdb", "\")
                ElseIf InStr(strMeldaVikDatabase, "MeldaVik.accdb") <> 0 Then
                    strPathMeldaVik = Replace(strMeldaVikDatabase, "\MeldaVik.accdb", "\")
                ElseIf InStr(strMeldaVikDatabase, "MeldaVikSQL.mdf") <> 0 Then
                    strPathMeldaVik = Replace(strMeldaVikDatabase, "\MeldaVikSQL.mdf", "\")
                Else
                    ' Same fallback as the test branch; the production flag stays True here.
                    strPathMeldaVik = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments).ToString & "\MeldaVik\Database Test\"
                End If
            End If
        Catch ex As Exception
            ' After this message every field set before the failing read keeps its new value, and
            ' the folder fields below are built from an empty base.
            MessageBox.Show("CurrentPath_Database Fout: " & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try

        ' If the Catch fired, strPathMeldaVik is still empty. Every derived folder then becomes a
        ' relative path such as "MeldaVikLetters\".
        m_strCurrentPath_Database = strPathMeldaVik

        ' Each working folder is the database folder plus a fixed sub-path with a trailing
        ' backslash, for example "C:\Data\" gives "C:\Data\MeldaVikLetters\" and
        ' "C:\Data\Documents\ZorgMail\".
        m_strCurrentPath_Letters = m_strCurrentPath_Database & "MeldaVikLetters\"
        m_strCurrentPath_Photos = m_strCurrentPath_Database & "MeldaVikPhotos\"
        m_strCurrentPath_Templates = m_strCurrentPath_Database & "Templates\"
        m_strCurrentPath_ZorgMail = m_strCurrentPath_Database & "Documents\ZorgMail\"
        m_strUserProfile_AppData_Directory_Temp = m_strCurrentPath_Database & "Temp\"

        Return strPathMeldaVik

    End Function

    ''' <summary>
    ''' Supplies the caption of every message box in this module; a new value applies only to
    ''' messages shown afterwards.
    ''' </summary>
    Friend Property ApplicationTitle() As String
        Get
            Return m_strSyteNo
        End Get
        Set(ByVal value As String)
            m_strSyteNo = value
        End Set
    End Property

    ''' <summary>
    ''' A new value affects only registry reads made afterwards. It must keep the trailing
    ''' backslash, because callers append sub-key names without one.
    ''' </summary>
    Friend Property RegistryPath() As String
        Get
            Return m_strRegistryPath
        End Get
        Set
            m_strRegistryPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Set by CurrentPath_Database from the database path; changing it after InitilizeAll does not
    ''' reload the settings stored under the other set of value names.
    ''' </summary>
    Friend Property IsProduction() As Boolean
        Get
            Return m_bIsProduction
        End Get
        Set(ByVal value As Boolean)
            m_bIsProduction = value
        End Set
    End Property

    Friend ReadOnly Property CurrentPath_Letters() As String
        Get
            Return m_strCurrentPath_Letters
        End Get
    End Property

    ''' <summary>
    ''' Makes text usable as a file name by turning each character that Windows forbids in names,
    ''' and also quote, dot, tab, parentheses and ampersand, into a space, then shrinking runs of
    ''' spaces and trimming. Because the dot is replaced too, an extension must be added after the
    ''' call: "Brief.txt" would come back as "Brief txt".
    ''' </summary>
    Friend Function FilteredFileName(ByVal strFileName As String, ByVal bShorten As Boolean) As String

        Dim strFileNameWithout As String = strFileName
        For i As Integer = 1 To Len(strFileNameWithout)
            Select Case Mid(strFileNameWithout, i, 1)
                ' The Mid statement overwrites one character in place, so the length does not
                ' change and the loop bound from Len stays valid.
                Case "\", "/", ":", "*", "?", "<", ">", "|", "'", ".", vbTab, Chr(34), "(", ")", "&"
                    Mid(strFileNameWithout, i, 1) = " "
                Case Else

            End Select
        Next
        'This because Windows due problems to long file names to pay attention to
        strFileNameWithout = Replace(strFileNameWithout, "    ", " ")
        ' Replace makes one pass without overlaps, so the four-, three- and two-space steps
        ' together shrink the usual runs to a single space. For example "Jansen, A. (test)"
        ' becomes "Jansen, A   test " and then "Jansen, A test" after the three-space step and the
        ' final Trim.
        strFileNameWithout = Replace(strFileNameWithout, "    ", " ")
        strFileNameWithout = Replace(strFileNameWithout, "   ", " ")
        strFileNameWithout = Replace(strFileNameWithout, "  ", " ")
        ' The 245-character cap is applied before Trim, so the returned name is never longer than
        ' 245 characters; without bShorten no cap applies.
        If bShorten AndAlso strFileNameWithout.Length > 245 Then
            strFileNameWithout = strFileNameWithout.Substring(0, 245)
        End If
        Return strFileNameWithout.Trim

    End Function

    ''' <summary>
    ''' Reads a version number from the database with the shared connection, creates and opens con
    ''' when needed, and caches the result for CurrentVersionMeldaVik. Any failure shows a message
    ''' and returns 0 or whatever had been read before the error.
    ''' </summary>
    Friend Function GetCurrentVersionMeldaVik() As Long

        ' Reset first so that a failure or a skipped query reports 0 instead of an older cached
        ' value.
        m_lCurrentVersionMeldaVik = 0
        Try
            If con Is Nothing Then
                con = New OleDbConnection(CurrentConnection)
            End If
            If (con.State And ConnectionState.Open) = 0 Then
                con.Open()
            End If
            ' Checks the fixed "MeldaVik" key, not RegistryPath, so a command-line key override
            ' does not affect this check.
            If My.Computer.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\MeldaVik\Startup") IsNot Nothing Then
                ' Registry key names are not case-sensitive, so this is the same key as the
                ' default RegistryPath plus "Startup". The query runs only when that key holds
                ' Exe_Directory; otherwise 0 is returned even though con is open.
                If My.Computer.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\MeldaVik\Startup").GetValue("Exe_Directory") IsNot Nothing Then
                    Dim sql As String = String.Empty
                    sql = "SELECT "
                    sql &= "Description_Dutch "
                    sql &= "FROM TariffPrivate "
                    ' The version is kept as text in the description of the TariffPrivate row
                    ' whose id is 0.
                    sql &= "WHERE TariffPrivate_ID = 0"
                    Dim cmd As OleDbCommand = New OleDbCommand(sql, con)
                    Dim dr As OleDbDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    Do While dr.Read
                        ' Val takes only the leading number, so "1234 build" gives 1234 and an
                        ' empty description gives 0. With more than one matching row the last one
                        ' read wins.
                        m_lCurrentVersionMeldaVik = CLng(Val(dr.Item(0).ToString).ToString)
                    Loop
                    dr.Close()
                End If
            End If

        Catch ex As OleDbException
            MessageBox.Show("OleDbException: " & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            Exit Try
        Catch ex As Exception
            MessageBox.Show("GetCurrentVersionMeldaVik fout:" & Environment.NewLine & Environment.NewLine & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            Exit Try
        Finally
            ' Assigning the function name in Finally makes every path, including both Catch
            ' branches, return the cached value.
            GetCurrentVersionMeldaVik = m_lCurrentVersionMeldaVik
        End Try

    End Function

    ''' <summary>
    ''' Holds the string CurrentPath_Database built; a new value affects only connections created
    ''' afterwards, not an already open con.
    ''' </summary>
    Friend Property CurrentConnection() As String
        Get
            Return m_strConnection
        End Get
        Set
            m_strConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed application name used for the default registry key.
    ''' </summary>
    Friend Function CurrentSoftwareTitle() As String
        Return "MeldaVik"
    End Function

    ''' <summary>
    ''' Starts as an empty Bericht rather than Nothing, so its members can be read before a message
    ''' is chosen.
    ''' </summary>
    Friend Property CurrentBericht() As Request.Bericht
        Get
            Return _CurrentBericht
        End Get
        Set(ByVal value As Request.Bericht)
            _CurrentBericht = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the shared list itself, not a copy; the setter replaces the instance for
    ''' every later caller.
    ''' </summary>
    Friend Property CurrentBerichten_Start() As List(Of Request.Bericht)
        Get
            Return _CurrentBerichten_Start
        End Get
        Set(ByVal value As List(Of Request.Bericht))
            _CurrentBerichten_Start = value
        End Set
    End Property

    Friend Property CurrentBerichten_Archief() As List(Of Request.Bericht)
        Get
            Return _CurrentBerichten_Archief
        End Get
        Set(ByVal value As List(Of Request.Bericht))
            _CurrentBerichten_Archief = value
        End Set
    End Property

    Friend Property CurrentBerichten_Delete() As List(Of Request.Bericht)
        Get
            Return _CurrentBerichten_Delete
        End Get
        Set(ByVal value As List(Of Request.Bericht))
            _CurrentBerichten_Delete = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the value cached by the last GetCurrentVersionMeldaVik call, or 0 before the first
    ''' call.
    ''' </summary>
    Friend Function CurrentVersionMeldaVik() As Long
        Return m_lCurrentVersionMeldaVik
    End Function

    ''' <summary>
    ''' Set by InitilizeAll only when the help file exists on disk; otherwise it keeps its earlier
    ''' value.
    ''' </summary>
    Friend Property PathHelpFile() As String
        Get
            Return m_strPathHelpFile
        End Get
        Set
            m_strPathHelpFile = Value
        End Set
    End Property

    Friend Property IsAdmin() As Boolean
        Get
            Return m_bIsAdmin
        End Get
        Set(Value As Boolean)
            m_bIsAdmin = Value
        End Set
    End Property

    Friend Property OperatorDetails() As String
        Get
            Return m_strOperatorDetails
        End Get
        Set(ByVal value As String)
            m_strOperatorDetails = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded by InitilizeAll from "Sort_Direction_Start" or "Sort_Direction_Start_Test", depending
    ''' on IsProduction; the other sort properties follow the same pattern.
    ''' </summary>
    Friend Property Sort_Direction_Start() As String
        Get
            Return m_strSort_Direction_Start
        End Get
        Set(ByVal value As String)
            m_strSort_Direction_Start = value
        End Set
    End Property

    Friend Property Sort_PropertyName_Start() As String
        Get
            Return m_strSort_PropertyName_Start
        End Get
        Set(ByVal value As String)
            m_strSort_PropertyName_Start = value
        End Set
    End Property


    Friend Property Sort_Direction_Archief() As String
        Get
            Return m_strSort_Direction_Archief
        End Get
        Set(ByVal value As String)
            m_strSort_Direction_Archief = value
        End Set
    End Property

    Friend Property Sort_PropertyName_Archief() As String
        Get
            Return m_strSort_PropertyName_Archief
        End Get
        Set(ByVal value As String)
            m_strSort_PropertyName_Archief = value
        End Set
    End Property

    Friend Property Sort_Direction_Delete() As String
        Get
            Return m_strSort_Direction_Delete
        End Get
        Set(ByVal value As String)
            m_strSort_Direction_Delete = value
        End Set
    End Property

    Friend Property Sort_PropertyName_Delete() As String
        Get
            Return m_strSort_PropertyName_Delete
        End Get
        Set(ByVal value As String)
            m_strSort_PropertyName_Delete = value
        End Set
    End Property

    Friend Property CurrentDeclarant() As Integer
        Get
            Return m_iCurrentDeclarant
        End Get
        Set(ByVal value As Integer)
            m_iCurrentDeclarant = value
        End Set
    End Property

    ''' <summary>
    ''' 0 matches ENUM_Operator.Value_None.
    ''' </summary>
    Friend Property CurrentOperator() As Integer
        Get
            Return m_iCurrentOperator
        End Get
        Set(ByVal value As Integer)
            m_iCurrentOperator = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded by InitilizeAll from "AccessValidation" or its "_Test" variant; 0 when nothing is
    ''' stored.
    ''' </summary>
    Public Property AccessValidation() As Integer
        Get
            Return m_iAccessValidation
        End Get
        Set(ByVal value As Integer)
            m_iAccessValidation = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded in InitilizeAll from the production or "_Test" value; a stored value that is not
    ''' numeric stops the loading of the settings after it.
    ''' </summary>
    Public Property CheckedFromDate_Archief() As Integer
        Get
            Return m_iCheckedFromDate_Archief
        End Get
        Set(ByVal value As Integer)
            m_iCheckedFromDate_Archief = value
        End Set
    End Property

    Public Property CheckedFromDate_Delete() As Integer
        Get
            Return m_iCheckedFromDate_Delete
        End Get
        Set(ByVal value As Integer)
            m_iCheckedFromDate_Delete = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as stored text; no date parsing or checking happens in this module.
    ''' </summary>
    Friend Property DateFrom_Archief() As String
        Get
            Return m_strDateFrom_Archief
        End Get
        Set(ByVal value As String)
            m_strDateFrom_Archief = value
        End Set
    End Property

    Friend Property DateFrom_Delete() As String
        Get
            Return m_strDateFrom_Delete
        End Get
        Set(ByVal value As String)
            m_strDateFrom_Delete = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this changes only the base folder; the Letters, Photos, Templates, ZorgMail and Temp
    ''' folders are derived only inside CurrentPath_Database and keep their old values.
    ''' </summary>
    Friend Property Database_Path() As String 'Gets the actual databasepath from the registry
        Get
            Return m_strCurrentPath_Database
        End Get
        Set(ByVal value As String)
            m_strCurrentPath_Database = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the database folder plus "Documents\ZorgMail\".
    ''' </summary>
    Friend Property CurrentPath_ZorgMail() As String
        Get
            Return m_strCurrentPath_ZorgMail
        End Get
        Set(value As String)
            m_strCurrentPath_ZorgMail = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the database folder plus "MeldaVikPhotos\".
    ''' </summary>
    Friend Property GetCurrentPath_Photos() As String
        Get
            Return m_strCurrentPath_Photos
        End Get
        Set(value As String)
            m_strCurrentPath_Photos = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the text after the first comma, looking only at the part before the first hyphen.
    ''' "Berg, van den-Dijk" and "Berg, van den" both give "van den"; text with no comma in that
    ''' part gives an empty string.
    ''' </summary>
    Friend Function GetParticle(ByVal strToDo As String) As String
        Try
            Dim strMainpart As String = String.Empty
            Dim intFind As Integer
            Dim strParticle As String = String.Empty
            strMainpart = Trim(strToDo)
            If strMainpart <> "" Then
                ' For a double name only the part before the first hyphen is searched, so a comma
                ' after the hyphen is ignored.
                If InStr(strMainpart, "-") > 0 Then
                    intFind = InStr(strMainpart, "-")
                    strMainpart = Trim(Left(Trim(strToDo), intFind - 1))
                    If InStr(strMainpart, ",") > 0 Then
                        intFind = (InStr(strMainpart, ","))
                        strParticle = LTrim(Mid(strMainpart, intFind + 1))
                    End If
                ElseIf InStr(strMainpart, ",") > 0 Then
                    intFind = (InStr(strMainpart, ","))
                    strParticle = LTrim(Mid(strMainpart, intFind + 1))
                End If
            End If

            Return strParticle
        Catch ex As Exception
            ' Any error gives an empty string, just like input with no particle.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Turns a "name, particle" form into "particle name", treating each side of the first hyphen
    ''' separately. Text with no comma is returned trimmed, and on an error the original input is
    ''' returned unchanged.
    ''' </summary>
    Friend Function PlacePreFixInFront(ByVal strToDo As String) As String
        Try

            Dim intFind As Integer
            Dim strMainPart As String = String.Empty
            Dim strLastPrefix As String = String.Empty
            strMainPart = Trim(strToDo)
            If strMainPart <> "" Then
                If InStr(strMainPart, "-") > 0 Then
                    intFind = InStr(strMainPart, "-")
                    strMainPart = Trim(Left(Trim(strToDo), intFind - 1))
                    If InStr(strMainPart, ",") > 0 Then
                        intFind = (InStr(strMainPart, ","))
                        ' "Berg, van den" becomes "van den Berg": the text after the comma is
                        ' left-trimmed and placed first, with one space before the text up to the
                        ' comma.
                        strMainPart = LTrim(Mid(strMainPart, intFind + 1)) & " " & Left(strMainPart, intFind - 1)
                    End If
                    strMainPart = strMainPart & "-"
                    intFind = InStr(Trim(strToDo), "-")
                    ' Everything after the first hyphen is swapped the same way, so "Berg, van
                    ' den-Dijk, de" becomes "van den Berg-de Dijk", and a part without a comma, as
                    ' in "Berg-Dijk, de" giving "Berg-de Dijk", keeps its order.
                    strLastPrefix = LTrim(Mid(Trim(strToDo), intFind + 1))
                    If InStr(strLastPrefix, ",") > 0 Then
                        intFind = (InStr(strLastPrefix, ","))
                        strLastPrefix = LTrim(Mid(strLastPrefix, intFind + 1)) & " " & Left(strLastPrefix, intFind - 1)
                    End If
                    strMainPart = strMainPart & strLastPrefix
                ElseIf InStr(strMainPart, ",") > 0 Then
                    ' A single name without a hyphen: "Berg, van den" gives "van den Berg".
                    intFind = (InStr(strMainPart, ","))
                    strMainPart = LTrim(Mid(strMainPart, intFind + 1)) & " " & Left(strMainPart, intFind - 1)
                End If
            End If

            Return strMainPart
        Catch ex As Exception
            ' Errors give back the input as passed, not trimmed.
            Return strToDo
        End Try
    End Function

    ''' <summary>
    ''' Roughly the reverse of PlacePreFixInFront. It finds the first capital letter and, if a space
    ''' comes before it, moves the lowercase lead to the end after a comma, so "van den Berg"
    ''' becomes "Berg, van den". A name starting with a capital, one without capitals, or one whose
    ''' first capital follows some other character is returned trimmed but otherwise unchanged.
    ''' </summary>
    Friend Function PlacePreFixAtTheEnd(ByVal strToDo As String) As String

        Try
            Dim intLength As Integer
            Dim strString As String = strToDo.Trim
            For intLength = 1 To Len(strString)
                ' Asc uses the system ANSI code page: 65 to 90 are "A" to "Z", and 192 to 220
                ' cover accented capitals such as "É" in the Western code page. IsCapitalized uses
                ' the same ranges.
                If (Asc(Mid(strString, intLength, 1)) > 64 And Asc(Mid(strString, intLength, 1)) < 91) _
            Or (Asc(Mid(strString, intLength, 1)) > 191 And Asc(Mid(strString, intLength, 1)) < 221) Then
                    ' A capital at position 1 means there is no lowercase particle to move.
                    If intLength > 1 Then
                        If Mid(strString, intLength - 1, 1) = " " Then
                            If InStr(Mid(strString, intLength), ",") > 0 Then
                                ' Whether or not the rest already holds a comma, the result is
                                ' built the same way: "van Berg-de Dijk" gives "Berg-de Dijk,
                                ' van".
                                strString = Mid(strString, intLength) & ", " & RTrim(Left(strString, intLength - 1))
                                strToDo = LTrim(RTrim(strString))
                                Return strString
                            Else
                                strString = Mid(strString, intLength) & ", " & RTrim(Left(strString, intLength - 1))
                                strToDo = LTrim(RTrim(strString))
                                Return strString
                            End If
                        Else
                            ' A capital that follows a non-space, as in "d'Artagnan", leaves the
                            ' text as it is.
                            Return strString
                        End If
                    Else
                        strToDo = LTrim(RTrim(strString))
                        Return strString
                    End If
                End If
            Next intLength
            ' No capital found at all, for example "van den berg", so the trimmed text is returned
            ' unchanged.
            Return strString
        Catch ex As Exception

            Return strToDo
        End Try

    End Function

    ''' <summary>
    ''' True when any character of the name, not only the first, is a capital in the same ranges
    ''' PlacePreFixAtTheEnd uses. Len of an empty string or Nothing is 0, so those give False; "van
    ''' den berg" gives False and "van den Berg" gives True.
    ''' </summary>
    Friend Function IsCapitalized(ByVal strLastName As String) As Boolean
        For intLength As Integer = 1 To Len(strLastName)
            If (Asc(Mid(strLastName, intLength, 1)) > 64 And Asc(Mid(strLastName, intLength, 1)) < 91) _
        Or (Asc(Mid(strLastName, intLength, 1)) > 191 And Asc(Mid(strLastName, intLength, 1)) < 221) Then
                Return True
            End If
        Next intLength
        Return False
    End Function

    ''' <summary>
    ''' The getter returns the shared list instance, so callers that change it change the module's
    ''' state.
    ''' </summary>
    Friend Property CurrentPatienten_Geblokkeerd() As List(Of Request.Patient_Geblokkeerd)
        Get
            Return _CurrentPatienten_Geblokkeerd
        End Get
        Set(ByVal value As List(Of Request.Patient_Geblokkeerd))
            _CurrentPatienten_Geblokkeerd = value
        End Set
    End Property

    ''' <summary>
    ''' Set True by CurrentPath_Database only for an ".mdf" database path; otherwise it stays False
    ''' unless a caller sets it.
    ''' </summary>
    Friend Property IsSQLServer() As Boolean
        Get
            Return m_bIsSQLServer
        End Get
        Set(ByVal value As Boolean)
            m_bIsSQLServer = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until a caller assigns a patient; unlike CurrentBericht it has no default instance.
    ''' </summary>
    Friend Property CurrentPatient_Geblokkeerd() As Request.Patient_Geblokkeerd
        Get
            Return _CurrentPatient_Geblokkeerd
        End Get
        Set(ByVal value As Request.Patient_Geblokkeerd)
            _CurrentPatient_Geblokkeerd = value
        End Set
    End Property

End Module
