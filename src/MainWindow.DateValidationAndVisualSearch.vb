' Checks text typed into a "from" date picker and provides depth-first searches down the visual
' tree. ValdateText climbs from the sender to the nearest DatePicker and parses the text with the
' current culture's short date pattern. Dates before 2017 are moved to 1 January 2017 and the
' matching label is marked red; text that won't parse goes to that picker's validation-error
' handler. Pickers are told apart only by name: "datePicker_Delete_From" drives the deleted-items
' label, and any other name drives the archive label. Both search functions return Nothing when
' nothing matches.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Net.Mail
Imports System.Threading
Imports System.Web
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub ValdateText(sender As Object, sText As String)
        ' Null, empty or whitespace text leaves the picker and labels untouched.
        If Not String.IsNullOrWhiteSpace(sText) Then

            Dim datePicker As DatePicker = Nothing

            Try
                Try
                    ' A sender that is not a DependencyObject makes DirectCast throw, and the
                    ' inner Catch then leaves datePicker as Nothing, so the method does nothing.
                    Dim parent As Visual = TryCast(DirectCast(sender, DependencyObject), Visual)
                    Dim count As Long = 0

                    ' The walk starts at the sender itself and ends at the first DatePicker, at
                    ' the tree root, or once more than 100 parent steps have been taken.
                    Do While parent IsNot Nothing
                        If TypeOf parent Is DatePicker Then
                            datePicker = DirectCast(parent, DatePicker)
                            Exit Do
                        End If

                        If count > 100 Then
                            Exit Do
                        End If

                        ' A parent that is not a Visual becomes Nothing here, which also ends the
                        ' walk.
                        parent = TryCast(VisualTreeHelper.GetParent(parent), Visual)
                        count += 1
                    Loop

                Catch ex As Exception
                    ' Error - geen datePicker gevonden op dit moment.
                End Try

                If datePicker IsNot Nothing Then
                    Dim shortDatePattern = Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern
                    Dim culture = CultureInfo.InvariantCulture
                    Dim paramDate As Date

                    ' The parse must match the short date pattern exactly. For example, if the
                    ' pattern is d-M-yyyy, "5-3-2016" parses to year 2016, so the picker is set to
                    ' 1-1-2017 and the label turns red.
                    If Date.TryParseExact(sText, shortDatePattern, CultureInfo.CurrentCulture, DateTimeStyles.None, paramDate) Then
                        If paramDate.Year < 2017 Then
                            datePicker.SelectedDate = New Date(2017, 1, 1)

                            If datePicker.Name = "datePicker_Delete_From" Then
                                lblDateFrom_Deleted.Foreground = New SolidColorBrush(Colors.Red)
                                lblDateFrom_Deleted.Content = "Datum vanaf (gecorrigeerd naar 1-1-2017)"
                            Else
                                lblDateFrom_Archief.Foreground = New SolidColorBrush(Colors.Red)
                                lblDateFrom_Archief.Content = "Datum vanaf (gecorrigeerd naar 1-1-2017)"
                            End If

                        Else
                            ' A valid date from 2017 onward restores the default label text and
                            ' the system text brush, undoing an earlier red correction.
                            If datePicker.Name = "datePicker_Delete_From" Then
                                lblDateFrom_Deleted.Foreground = SystemColors.ControlTextBrush
                                lblDateFrom_Deleted.Content = "Datum vanaf"
                            Else
                                lblDateFrom_Archief.Foreground = SystemColors.ControlTextBrush
                                lblDateFrom_Archief.Content = "Datum vanaf"
                            End If
                        End If
                    Else
                        ' Unparseable text is reported through arguments built as if the picker
                        ' had raised its own validation error.
                        Dim errorDateEventArgs = New DatePickerDateValidationErrorEventArgs(New FormatException($"Ongeldige datum '{sText}'"), sText)
                        If datePicker.Name = "datePicker_Delete_From" Then
                            DatePicker_Delete_From_DateValidationError(sender, errorDateEventArgs)
                        Else
                            DatePicker_Archief_From_DateValidationError(sender, errorDateEventArgs)
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Any exception during parsing or label updates is reported the same way, but only
                ' when a picker was found first.
                Dim errorDateEventArgs = New DatePickerDateValidationErrorEventArgs(New FormatException($"Ongeldige datum '{sText}'"), sText)
                If datePicker IsNot Nothing Then
                    If datePicker.Name = "datePicker_Delete_From" Then
                        DatePicker_Delete_From_DateValidationError(sender, errorDateEventArgs)
                    Else
                        DatePicker_Archief_From_DateValidationError(sender, errorDateEventArgs)
                    End If
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Searches depth-first in child order and tests each child before its own subtree, so it
    ''' returns the first matching descendant in pre-order. Nothing is returned when there is no
    ''' match or when an exception occurs.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(ByVal obj As DependencyObject) As T
        Try
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    Return DirectCast(child, T)
                End If
                Dim childOfChild = FindVisualChild(Of T)(child)
                If childOfChild IsNot Nothing Then
                    Return childOfChild
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search for a descendant of type T with the given name. Children that do not
    ''' match are searched deeper with the same name. It returns Nothing when there is no match or
    ''' when any exception occurs.
    ''' </summary>
    Private Function FindVisualChildByName(Of T As DependencyObject)(ByVal obj As DependencyObject, ByVal Name As String) As T
        Try
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    ' A child of the right type but with a different name still has its subtree
                    ' searched, so nested elements of the same type can be found.
                    If (CStr(child.GetValue(FrameworkElement.NameProperty)) = Name) Then
                        Return DirectCast(child, T)
                    Else
                        Dim childOfChild = FindVisualChildByName(Of T)(child, Name)
                        If childOfChild IsNot Nothing Then
                            Return childOfChild
                        End If
                    End If
                Else
                    Dim childOfChildDeep = FindVisualChildByName(Of T)(child, Name)
                    If childOfChildDeep IsNot Nothing Then
                        Return childOfChildDeep
                    End If
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

End Class
