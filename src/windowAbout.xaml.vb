' Code-behind for an about window; OK closes it.
Imports System.Windows

Public Class windowAbout

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

End Class
