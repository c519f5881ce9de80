' Code-behind for a login window whose WebBrowser is put into silent mode after every navigation,
' so script error dialogs stay hidden.
Imports System.Windows
Imports System.Windows.Controls
Imports SyteNo.WebbrowserCheck

Public Class windowLogIn

#Region " On Load, Composition "

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
    End Sub

    Private Sub WebBrowserLoginIn_Navigated(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationEventArgs) Handles WebBrowserLoginIn.Navigated
        HideScriptErrors(WebBrowserLoginIn, True)
    End Sub

    Private Sub HideScriptErrors(ByVal wb As System.Windows.Controls.WebBrowser, ByVal Hide As Boolean)
        Try

            ' The WPF control exposes no Silent setting, so its private ActiveX field is read by
            ' reflection; if that field is absent, nothing happens.
            Dim fiComWebBrowser As System.Reflection.FieldInfo = GetType(WebBrowser).GetField("_axIWebBrowser2", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If fiComWebBrowser IsNot Nothing Then
                Dim objComWebBrowser As Object = fiComWebBrowser.GetValue(wb)
                If objComWebBrowser IsNot Nothing Then
                    ' Silent is set late-bound; any failure is swallowed by the Catch below.
                    objComWebBrowser.GetType.InvokeMember("Silent", System.Reflection.BindingFlags.SetProperty, Nothing, objComWebBrowser, New Object() {Hide})
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region
End Class
