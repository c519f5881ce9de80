' Two WPF windows share this file. windowSettings shows the stored AccessValidation level as one
' of three radio buttons, lets only an administrator change it, and compares the checked button
' with the stored value to keep a dirty flag that enables Save and triggers a save prompt on
' close. windowWebSite opens StartURL, or a fixed default site, in a WebBrowser control. It
' records in ErrorOpening whether loading failed or navigation left the expected hosts. After each
' navigation it switches the underlying COM browser to silent mode to suppress script error
' dialogs.
Imports System.Windows
Imports System.Windows.Navigation
Imports System.Windows.Controls
Imports Microsoft.Web.WebView2.Wpf
Imports Microsoft.Web.WebView2.Core
Imports System.ComponentModel
Imports System.Web

Partial Public Class windowSettings
    Private m_strURL_ZorgMail_iip_Test As String
    Private m_strURL_ZorgMail_api2_Test As String
    Private m_strURL_ZorgMail_inzicht2_Test As String

    ''' <summary>
    ''' When True, the click and Checked handlers skip SetSaveEnabled; nothing shown here sets it.
    ''' </summary>
    Private m_bNoRecurrency As Boolean

    ' Validation
    Private _IsDirty As Boolean = False
    ''' <summary>
    ''' True while the checked option differs from the stored AccessValidation value; SetSaveEnabled
    ''' keeps it current.
    ''' </summary>
    Public Property IsDirty() As Boolean
        Get
            Return _IsDirty
        End Get
        Set(ByVal value As Boolean)
            _IsDirty = value
        End Set
    End Property

    ''' <summary>
    ''' Stays True until Loaded has set the radio buttons, so the Checked events fired by those
    ''' assignments do not run SetSaveEnabled early.
    ''' </summary>
    Private m_bLoading As Boolean = True

    Private Sub windowSettings_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' A stored value outside 1 and 2 shows as option 0, so a stored 5 checks Option_0, and
        ' SetSaveEnabled then finds no match and marks the window dirty.
        Select Case AccessValidation()
            Case 1
                Option_1.IsChecked = True
            Case 2
                Option_2.IsChecked = True
            Case Else
                Option_0.IsChecked = True
        End Select
        ' Non-administrators get disabled options, so their selection cannot change.
        If IsAdmin() = True Then
            Me.Title = "Toegangsregels tot ZorgMail - ingelogd als administrator"
            lblIsAdmin.Content = ""
        Else
            Me.Title = "Toegangsregels tot ZorgMail" & OperatorDetails()
            Option_0.IsEnabled = False
            Option_1.IsEnabled = False
            Option_2.IsEnabled = False
            lblIsAdmin.Content = "De veranderingen kunnen alléén door de administrator worden aangepast."
        End If
        ' Loading is cleared first so that SetSaveEnabled actually evaluates the initial state.
        m_bLoading = False
        SetSaveEnabled()
    End Sub

    ''' <summary>
    ''' The close is cancelled only when the user answers Yes and SaveSettings returns False;
    ''' answering No discards the changes.
    ''' </summary>
    Private Sub windowSettings_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        If _IsDirty Then
            If MessageBox.Show("De veranderde waarden opslaan?", ApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                If (SaveSettings() = False) Then
                    e.Cancel = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returning here keeps the window open after a failed save; otherwise it closes, saved or not.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        If _IsDirty Then
            If MessageBox.Show("De veranderde waarden opslaan?", ApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                If (SaveSettings() = False) Then
                    Return
                End If
            End If
        End If
        Me.Close()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
        Me.SaveSettings()
    End Sub

    ''' <summary>
    ''' Writes the checked option to AccessValidation only when it differs, lists that option's
    ''' label text in a confirmation, and returns True.
    ''' </summary>
    Private Function SaveSettings() As Boolean
        ' Return  True when OK
        SaveSettings = True
        If _IsDirty Then
            Dim strChangedValues As String = String.Empty
            Dim nChangedValues As Integer = 0
            If Option_1.IsChecked Then
                If AccessValidation <> 1 Then
                    AccessValidation = 1
                    If strChangedValues <> "" Then strChangedValues &= Environment.NewLine
                    strChangedValues &= "- " & txtOption_1.Text.ToString
                    nChangedValues += 1
                End If
            ElseIf Option_2.IsChecked Then
                If AccessValidation <> 2 Then
                    AccessValidation = 2
                    If strChangedValues <> "" Then strChangedValues &= Environment.NewLine
                    strChangedValues &= "- " & txtOption_2.Text.ToString
                    nChangedValues += 1
                End If
            Else
                If AccessValidation <> 0 Then
                    AccessValidation = 0
                    If strChangedValues <> "" Then strChangedValues &= Environment.NewLine
                    strChangedValues &= "- " & txtOption_0.Text.ToString
                    nChangedValues += 1
                End If
            End If

            ' The stored value now matches the selection, so this disables Save and clears
            ' _IsDirty, which also stops Closing from prompting again.
            SetSaveEnabled()

            If strChangedValues <> "" Then strChangedValues &= Environment.NewLine & Environment.NewLine
            ' Only one branch above can write, so the counter ends at 0 or 1, and 0 falls through
            ' to the plural text.
            If nChangedValues = 1 Then
                strChangedValues &= "De nieuwe waarde is opgeslagen"
            Else
                strChangedValues &= "De nieuwe waarden zijn opgeslagen"
            End If
            MessageBox.Show(strChangedValues, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)

        End If
    End Function

    Private Sub SetSaveEnabled()
        If m_bLoading Then
            Return
        End If
        ' Unchanged means the checked button equals the stored value; for example, stored 2 with
        ' Option_1 checked gives False, which enables Save.
        Dim bIsUnchanged = (AccessValidation() = 0 AndAlso Option_0.IsChecked) OrElse (AccessValidation() = 1 AndAlso Option_1.IsChecked) OrElse (AccessValidation() = 2 AndAlso Option_2.IsChecked)
        If bIsUnchanged Then
            btnSave.IsEnabled = False
            _IsDirty = False
        Else
            btnSave.IsEnabled = True
            _IsDirty = True
        End If
    End Sub

    Private Sub chkUseLoginAtStartUpBrowser_Click(sender As Object, e As RoutedEventArgs)
        If m_bNoRecurrency = False Then SetSaveEnabled()
    End Sub

    Private Sub chkOpenInSeparateWindow_Click(sender As Object, e As RoutedEventArgs)
        If m_bNoRecurrency = False Then SetSaveEnabled()
    End Sub

    ''' <summary>
    ''' One handler serves all three radio buttons, re-evaluating the dirty state on each check.
    ''' </summary>
    Private Sub Option_Checked(sender As Object, e As RoutedEventArgs) Handles Option_0.Checked, Option_1.Checked, Option_2.Checked
        If m_bNoRecurrency = False Then SetSaveEnabled()
    End Sub

End Class

Public Class windowWebSite

    ''' <summary>
    ''' Set by the caller before showing the window; an empty value is replaced by the default site.
    ''' </summary>
    Public StartURL As String
    ''' <summary>
    ''' Empty on success, the exception message if Navigate throws, or "Error" after navigating to
    ''' an unexpected host; the caller can read it after the window closes.
    ''' </summary>
    Public ErrorOpening As String

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ErrorOpening = ""
            If StartURL = "" Then
                StartURL = "http://www.zorgmail.nl"
            End If
            WebBrowserWebSite.Navigate(StartURL)
        Catch ex As Exception
            Dim Msg As String = "De website van ZorgMail kan niet worden geopend:" & System.Environment.NewLine & System.Environment.NewLine & ex.Message
            ErrorOpening = Msg
            MessageBox.Show(Msg, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub

    Private Sub WebBrowserWebSite_Navigating(sender As Object, e As NavigatingCancelEventArgs) Handles WebBrowserWebSite.Navigating
        Try
            If InStr(e.Uri.DnsSafeHost.ToUpper(), "ZORGMAIL.NL") > 0 Then
                ErrorOpening = ""
            ElseIf InStr(StartURL.ToUpper(), e.Uri.DnsSafeHost.ToUpper()) = 0 Then
                ErrorOpening = "Error"
            End If
        Catch ex As Exception
            MessageBox.Show("Webbrowser_LogIn_Navigating: step 1" & System.Environment.NewLine & System.Environment.NewLine & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub

    Private Sub WebBrowserWebSite_Navigated(sender As Object, e As NavigationEventArgs) Handles WebBrowserWebSite.Navigated
        ' Silent mode is set again after every completed navigation.
        HideScriptErrors(WebBrowserWebSite, True)
    End Sub

    Private Sub HideScriptErrors(ByVal wb As WebBrowser, ByVal Hide As Boolean)
        Try
            ' Reads the private field of the WPF WebBrowser that holds the COM browser; if the
            ' field or its object is missing, nothing changes.
            Dim fiComWebBrowser As System.Reflection.FieldInfo = GetType(WebBrowser).GetField("_axIWebBrowser2", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            If fiComWebBrowser Is Nothing Then
                Return
            End If
            Dim objComWebBrowser As Object = fiComWebBrowser.GetValue(wb)
            If objComWebBrowser Is Nothing Then
                Return
            End If
            ' Sets the COM object's Silent property by late-bound reflection; any failure is
            ' swallowed, leaving script error dialogs as they were.
            objComWebBrowser.[GetType]().InvokeMember("Silent", System.Reflection.BindingFlags.SetProperty, Nothing, objComWebBrowser, New Object() {Hide})
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

End Class
