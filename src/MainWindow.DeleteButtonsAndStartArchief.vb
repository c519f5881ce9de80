' Implements the buttons on the deleted-messages and start tabs of the main window. They move
' selected Bericht items from the deleted list to the archive, permanently delete their files,
' reload the deleted list, and archive a start-list message by writing its raw mail text to a file
' under the Archief folder. Each action works on a ToList snapshot of the grid's SelectedItems,
' changes files under CurrentPath_ZorgMail, then moves items between the shared collections
' CurrentBerichten_Start, CurrentBerichten_Delete and CurrentBerichten_Archief. Each changed grid
' is then rebound, re-sorted with its tab's stored sort settings and scrolled to its first row, or
' hidden behind a 'no messages' text when its collection is empty.
Imports Microsoft.Office.Interop

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf

Imports System
Imports System.IO
Imports System.IO.Compression
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Web
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports SyteNo.Request

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Moves each selected message on the deleted tab into the Archief folder and into
    ''' CurrentBerichten_Archief, with no confirmation. A message whose file no longer exists on
    ''' disk is skipped silently: it stays in the deleted list and is not counted.
    ''' </summary>
    Private Sub BtnDelete_Archief_Click(sender As Object, e As RoutedEventArgs)

        ' Verplaats geselecteerde berichten van Verwijderd naar Archief

        'variables
        Try
            Dim Gedaan_Aantal As Integer = 0
            Dim Gedaan_Soort As String = String.Empty

            Dim view_Del As ICollectionView
            view_Del = CollectionViewSource.GetDefaultView(CurrentBerichten_Delete)
            Dim sorts_Del As SortDescriptionCollection = view_Del.SortDescriptions
            Dim view_Arc As ICollectionView
            view_Arc = CollectionViewSource.GetDefaultView(CurrentBerichten_Archief)
            Dim sorts_Art As SortDescriptionCollection = view_Arc.SortDescriptions

            ' The selection is copied with ToList first because removing items from
            ' CurrentBerichten_Delete inside the loop changes the grid's SelectedItems while it is
            ' being enumerated.
            For Each ZorgMailBericht As SyteNo.Request.Bericht In datagridBerichten_Delete.SelectedItems.Cast(Of SyteNo.Request.Bericht)().ToList()
                Try

                    ' check path for de Raw mail object
                    Dim DirectoryPath As DirectoryInfo = Nothing
                    ' Directory.CreateDirectory returns the existing folder without error, so both
                    ' folders are simply ensured to exist. DirectoryPath ends up as the Archief
                    ' folder, and its FullName is joined directly with the file name below, which
                    ' is why the path passed in ends with a backslash.
                    DirectoryPath = Directory.CreateDirectory(CurrentPath_ZorgMail & "Verwijderd\")
                    DirectoryPath = Directory.CreateDirectory(CurrentPath_ZorgMail & "Archief\")


                    'check file
                    If Dir(ZorgMailBericht.Bestandsnaam) <> "" Then
                        ' zet bestand in Archief
                        Try

                            ' bepaal de bestandsnaam voor het RAW bestand
                            Dim fname_Raw_New = System.IO.Path.GetFileName(ZorgMailBericht.Bestandsnaam)

                            ' Dir returns an empty string when the file is absent, so the move
                            ' happens only if Archief has no file of that name yet. If it already
                            ' has one, the move is skipped, the original is deleted by the next
                            ' step, and the message is pointed at the existing archive file.
                            If Dir(DirectoryPath.FullName & fname_Raw_New) = "" Then
                                System.IO.File.Move(ZorgMailBericht.Bestandsnaam, DirectoryPath.FullName & fname_Raw_New)
                            End If
                            ' Verwijder het origine bestand wanneer deze al is verplaatst
                            If Dir(ZorgMailBericht.Bestandsnaam) <> "" Then
                                System.IO.File.Delete(ZorgMailBericht.Bestandsnaam)
                            End If
                            ' The message object now refers to its new location, so later actions
                            ' on the archive tab open the moved file.
                            ZorgMailBericht.Bestandsnaam = DirectoryPath.FullName & fname_Raw_New

                            ' zet bericht ook in CurrentBerichten_Archief
                            CurrentBerichten_Archief.Add(ZorgMailBericht)
                            CurrentBerichten_Delete.Remove(ZorgMailBericht)

                            ' Refresh datagrid archief
                            With datagridBerichten_Archief

                                ' Setting ItemsSource to Nothing and back forces the grid to
                                ' rebind to the changed collection. This refresh runs once for
                                ' every moved message, not once after the loop.
                                .ItemsSource = Nothing
                                .ItemsSource = CurrentBerichten_Archief
                                If CurrentBerichten_Archief.Count > 0 Then
                                    SetSortingDatagrid(datagridBerichten_Archief, Sort_Direction_Archief.Trim, Sort_PropertyName_Archief.Trim)
                                    .Items.Refresh()
                                    .Visibility = Visibility.Visible
                                    .BringIntoView()
                                    .UpdateLayout()
                                    ' Items(0) is read only after the Count check, so the grid is
                                    ' never empty here; scrolling to it shows the top of the
                                    ' re-sorted list.
                                    Dim row_db As Bericht = datagridBerichten_Archief.Items(0)
                                    .ScrollIntoView(row_db)
                                    .GridLinesVisibility = DataGridGridLinesVisibility.All
                                    txtBerichten_Archief.Text = ""
                                    txtBerichten_Archief.Visibility = Visibility.Collapsed
                                Else
                                    .Visibility = Visibility.Collapsed
                                    txtBerichten_Archief.Text = "Er zijn geen berichten gevonden."
                                    txtBerichten_Archief.Visibility = Visibility.Visible
                                End If

                            End With

                            ' Counts only messages that reached this point without an exception.
                            ' The deleted grid is rebuilt after the loop only when this count is
                            ' above zero.
                            Gedaan_Aantal = Gedaan_Aantal + 1
                        Catch ex As Exception
                            ' A failure on one message is reported and the loop continues with the
                            ' next selected message.
                            MsgBox(ex.Message, MsgBoxStyle.Information, "MeldaVik")
                            lblStatusbar_CurrentStatus.Content = "E-mail verplaasten naar archief is niet gelukt"
                        End Try
                    End If
                Catch ex As Exception
                    ' Catches errors outside the file move, such as failing to create a folder,
                    ' for this one message only.
                    MsgBox(ex.Message, MsgBoxStyle.Information, "MeldaVik")
                End Try
            Next

            ' Refresh datagrid Delete
            If Gedaan_Aantal > 0 Then
                With datagridBerichten_Delete


                    .ItemsSource = Nothing
                    .ItemsSource = CurrentBerichten_Delete
                    If CurrentBerichten_Delete.Count > 0 Then
                        SetSortingDatagrid(datagridBerichten_Delete, Sort_Direction_Delete.Trim, Sort_PropertyName_Delete.Trim)
                        .Items.Refresh()
                        .Visibility = Visibility.Visible
                        .BringIntoView()
                        .UpdateLayout()
                        Dim row_db As Bericht = datagridBerichten_Delete.Items(0)
                        .ScrollIntoView(row_db)
                        .GridLinesVisibility = DataGridGridLinesVisibility.All
                        txtBerichten_Delete.Text = ""
                        txtBerichten_Delete.Visibility = Visibility.Collapsed
                    Else
                        .Visibility = Visibility.Collapsed
                        txtBerichten_Delete.Text = "Er zijn geen berichten gevonden."
                        txtBerichten_Delete.Visibility = Visibility.Visible
                    End If
                End With
            End If

        Catch ex As Exception
            ' Catches failures outside the per-message handling, such as an error while rebuilding
            ' the deleted grid.
            MsgBox(ex.Message, MsgBoxStyle.Information, "MeldaVik")
            lblStatusbar_CurrentStatus.Content = "E-mail verplaasten naar archief is niet gelukt"
        End Try
    End Sub


    ''' <summary>
    ''' Permanently deletes the files of the selected messages on the deleted tab after two Yes/No
    ''' confirmations, both defaulting to No. A message is removed from CurrentBerichten_Delete and
    ''' counted only when its file existed and File.Delete did not throw.
    ''' </summary>
    Private Sub BtnDelete_Delete_Click(sender As Object, e As RoutedEventArgs)

        Try
            Dim aantBer As Integer = datagridBerichten_Delete.SelectedItems.Count
            Dim Gedaan_Aantal As Integer = 0
            Dim MyMessage As String = String.Empty
            Dim view_Del As ICollectionView
            view_Del = CollectionViewSource.GetDefaultView(CurrentBerichten_Delete)
            Dim sorts_Del As SortDescriptionCollection = view_Del.SortDescriptions


            ' A single selection shows that message's number and subject. Otherwise a list is
            ' built showing at most 19 entries.
            If aantBer = 1 Then
                Dim row As Bericht = datagridBerichten_Delete.SelectedItem
                MyMessage = String.Format("De geselecteerde e-mail definitief verwijderen uit het archief?")
                MyMessage += System.Environment.NewLine
                MyMessage += System.Environment.NewLine
                MyMessage += String.Format("ID = {0} - '{1}' ", row.BerichtNummer, row.Onderwerp)
                MyMessage += System.Environment.NewLine
                MyMessage += System.Environment.NewLine
                MyMessage += "Het verwijderen van een reeds verwijderd item is definitief."
            Else
                MyMessage = String.Format("De geselecteerde {0} e-mails verwijderen uit het archief?", aantBer.ToString)
                MyMessage += System.Environment.NewLine
                MyMessage += System.Environment.NewLine
                Dim aantal As Integer = 0
                For Each row As Bericht In datagridBerichten_Delete.SelectedItems
                    aantal = aantal + 1
                    ' When the 20th item is reached, the rest are summarised instead of listed.
                    ' Example: with 25 selected, 19 lines are shown, then at aantal = 20 the text
                    ' reads 25 - 20 + 1 = 6 other e-mails, matching the 6 not listed.
                    If aantal > 19 Then
                        MyMessage += System.Environment.NewLine
                        MyMessage += String.Format("En nog {0} andere e-mails.", (datagridBerichten_Delete.SelectedItems.Count - aantal + 1).ToString)
                        MyMessage += System.Environment.NewLine
                        Exit For
                    End If
                    MyMessage += String.Format("ID = {0} - '{1}' ", row.BerichtNummer, row.Onderwerp)
                    MyMessage += System.Environment.NewLine
                Next
                MyMessage += System.Environment.NewLine
                MyMessage += "Het verwijderen van deze e-mail is definitief."
            End If

            ' Defaulting to No means pressing Enter cancels. If either answer is No, nothing is
            ' deleted, Gedaan_Aantal stays 0 and no grid refresh or result message follows.
            Dim DeleteResult As MessageBoxResult = MessageBox.Show(MyMessage, ApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If DeleteResult = MessageBoxResult.Yes Then
                ' The second confirmation repeats the full first text with a warning put in front
                ' of it, so the user sees the same list again.
                MyMessage = "De verwijderde items kunnen niet meer worden hersteld, ook niet vanuit de Windows prullenbak." & System.Environment.NewLine & System.Environment.NewLine & MyMessage
                DeleteResult = MessageBox.Show(MyMessage, ApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No)
                If DeleteResult = MessageBoxResult.Yes Then

                    'delete
                    For Each ZorgMailBericht As SyteNo.Request.Bericht In datagridBerichten_Delete.SelectedItems.Cast(Of SyteNo.Request.Bericht)().ToList()

                        Try
                            ' check path for de Raw mail object
                            Dim DirectoryPath As DirectoryInfo = Nothing
                            DirectoryPath = Directory.CreateDirectory(CurrentPath_ZorgMail & "Verwijderd")

                            'check file
                            If Dir(ZorgMailBericht.Bestandsnaam) <> "" Then
                                ' Verwijder het bestand
                                File.Delete(ZorgMailBericht.Bestandsnaam)

                                ' ook uit CurrentBerichten_Delete verwijderen
                                CurrentBerichten_Delete.Remove(ZorgMailBericht)
                                Gedaan_Aantal = Gedaan_Aantal + 1

                            End If

                        Catch ex As Exception
                            MsgBox(ex.Message, MsgBoxStyle.Information, "MeldaVik")
                        End Try
                    Next

                End If
            End If

            ' Refresh datagrid Delete
            If Gedaan_Aantal > 0 Then
                ' Chooses the plural or singular Dutch sentence from the count, for example 3
                ' gives 'Er zijn 3 e-mails verwijderd.'
                If Gedaan_Aantal > 1 Then
                    MyMessage = String.Format("Er zijn {0} e-mails verwijderd.", Gedaan_Aantal.ToString)
                Else
                    MyMessage = String.Format("Er is {0} e-mail verwijderd.", Gedaan_Aantal.ToString)
                End If
                MessageBox.Show(MyMessage, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Asterisk)


                With datagridBerichten_Delete

                    .ItemsSource = Nothing
                    .ItemsSource = CurrentBerichten_Delete
                    If CurrentBerichten_Delete.Count > 0 Then
                        SetSortingDatagrid(datagridBerichten_Delete, Sort_Direction_Delete.Trim, Sort_PropertyName_Delete.Trim)
                        .Items.Refresh()
                        .Visibility = Visibility.Visible
                        .BringIntoView()
                        .UpdateLayout()
                        Dim row_db As Bericht = datagridBerichten_Delete.Items(0)
                        .ScrollIntoView(row_db)
                        .GridLinesVisibility = DataGridGridLinesVisibility.All
                        txtBerichten_Delete.Text = ""
                        txtBerichten_Delete.Visibility = Visibility.Collapsed
                    Else
                        .Visibility = Visibility.Collapsed
                        txtBerichten_Delete.Text = "Er zijn geen berichten gevonden."
                        txtBerichten_Delete.Visibility = Visibility.Visible
                    End If
                End With
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "MeldaVik")
            lblStatusbar_CurrentStatus.Content = "Mail verwijderen niet gelukt"

        End Try
    End Sub

    ''' <summary>
    ''' Clears the detail fields of the deleted tab and disables the archive button before reloading
    ''' the list. Without this, text from a previously selected message would stay visible after the
    ''' reload.
    ''' </summary>
    Private Sub BtnDelete_Inlezen_Click(sender As Object, e As RoutedEventArgs)
        SetMailItem_InVisible_Delete()
        btnDelete_Archief.IsEnabled = False
        txtAan_Delete.Text = String.Empty
        txtVan_Delete.Text = String.Empty
        txtBerichtBody_Delete.Text = String.Empty
        ' NavigateToString is given a single space, which loads an empty page in the body viewer.
        wbrBerichtbody_Delete_Explorer.NavigateToString(" ")
        txtOnderwerp_Delete.Text = String.Empty
        InlezenMail_Delete()
    End Sub

    ''' <summary>
    ''' Archives the selected start-list message: it confirms, writes the raw mail text to a new
    ''' file under Archief, asks for removal at the server, and moves the message from
    ''' CurrentBerichten_Start to CurrentBerichten_Archief.
    ''' </summary>
    Private Sub BtnStart_Archief_Click(sender As Object, e As RoutedEventArgs)

        Try

            Dim aantBer As Integer = datagridBerichten_Start.SelectedItems.Count
            Dim HoofdMessage As String = String.Empty
            Dim Gedaan_Aantal As Integer = 0

            ' The confirmation, file writing and list changes below run only when exactly one
            ' message is selected.
            If aantBer = 1 Then
                HoofdMessage = "De geselecteerde e-mail met ID "
                ' If the selected item cannot be read as a Bericht, the question still shows, with
                ' '(niet bepaald)' in place of its details.
                Try
                    Dim row As Bericht = datagridBerichten_Start.SelectedItem
                    HoofdMessage = HoofdMessage & row.BerichtNummer & System.Environment.NewLine & System.Environment.NewLine
                    HoofdMessage = HoofdMessage & row.Onderwerp & System.Environment.NewLine & System.Environment.NewLine
                    HoofdMessage = HoofdMessage & row.Van & System.Environment.NewLine & System.Environment.NewLine
                Catch ex As Exception
                    HoofdMessage = HoofdMessage & "(niet bepaald)" & System.Environment.NewLine & System.Environment.NewLine
                End Try
                HoofdMessage = HoofdMessage & "verplaatsen naar het archief?"

                Dim DeleteResult As MessageBoxResult = MessageBox.Show(HoofdMessage, ApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                If DeleteResult = MessageBoxResult.Yes Then

                    System.IO.Directory.CreateDirectory(CurrentPath_ZorgMail & "Archief")

                    For Each ZorgMailBericht As SyteNo.Request.Bericht In datagridBerichten_Start.SelectedItems.Cast(Of SyteNo.Request.Bericht)().ToList()

                        Dim RawDataBody As String = ZorgMailBericht.Mail_Raw
                        Dim fname_Raw_New As String = String.Empty
                        Dim fname_Raw_New_Full As String = String.Empty

                        ' The file name is built as date, Aan, Van, ' ID = ', BerichtNummer, '|',
                        ' BerichtID. Angle brackets become '-' before FilteredFileName is applied,
                        ' and the full path gets the 'Raw - ' prefix and the '.txt' extension.
                        fname_Raw_New = fname_Raw_New & Format(ZorgMailBericht.EMailDate, "dd/MM/yyyy ")
                        fname_Raw_New = fname_Raw_New & ZorgMailBericht.Aan
                        fname_Raw_New = fname_Raw_New & ZorgMailBericht.Van
                        fname_Raw_New = fname_Raw_New & " ID = "
                        fname_Raw_New = fname_Raw_New & ZorgMailBericht.BerichtNummer.ToString
                        fname_Raw_New = fname_Raw_New & "|"
                        fname_Raw_New = fname_Raw_New & ZorgMailBericht.BerichtID
                        fname_Raw_New = Replace(fname_Raw_New, "<", "-")
                        fname_Raw_New = Replace(fname_Raw_New, ">", "-")
                        fname_Raw_New = FilteredFileName(fname_Raw_New, False)
                        fname_Raw_New_Full = CurrentPath_ZorgMail & "Archief\" & "Raw - " & fname_Raw_New & ".txt"

                        ' als de filenaam te ver is, kap dan de onderwerp en of afzender af tot de lengte goed is
                        If fname_Raw_New_Full.Length > 244 Then

                            fname_Raw_New = Format(ZorgMailBericht.EMailDate, "dd/MM/yyyy ")
                            fname_Raw_New = fname_Raw_New & ZorgMailBericht.Aan

                            Dim fname_Raw_New_VanNew As String = ZorgMailBericht.Van
                            ' The cut is the excess over 244 plus 10 extra characters, taken from
                            ' the front of Van so its tail is kept. Example: a 300-character path
                            ' gives 300 - 244 + 10 = 66, so a 100-character Van becomes '-TeLang-'
                            ' plus its last 34 characters.
                            If fname_Raw_New_VanNew.Length > fname_Raw_New_Full.Length - 244 + 10 Then
                                fname_Raw_New_VanNew = "-TeLang-" + fname_Raw_New_VanNew.Substring(fname_Raw_New_Full.Length - 244 + 10)
                            End If

                            fname_Raw_New = fname_Raw_New & fname_Raw_New_VanNew
                            fname_Raw_New = fname_Raw_New & " ID = "
                            fname_Raw_New = fname_Raw_New & ZorgMailBericht.BerichtNummer.ToString
                            fname_Raw_New = fname_Raw_New & "|"
                            fname_Raw_New = fname_Raw_New & ZorgMailBericht.BerichtID
                            fname_Raw_New = Replace(fname_Raw_New, "<", "-")
                            fname_Raw_New = Replace(fname_Raw_New, ">", "-")
                            fname_Raw_New = FilteredFileName(fname_Raw_New, False)
                            fname_Raw_New_Full = CurrentPath_ZorgMail & "Archief\" & "Raw - " & fname_Raw_New & ".txt"

                            ' If the path is still too long, Aan is shortened the same way. The
                            ' excess is measured on the path rebuilt in the previous pass, and the
                            ' already shortened Van is reused.
                            If fname_Raw_New_Full.Length > 244 Then
                                fname_Raw_New = Format(ZorgMailBericht.EMailDate, "dd/MM/yyyy ")
                                Dim fname_Raw_New_AanNew As String = ZorgMailBericht.Aan
                                If fname_Raw_New_AanNew.Length > fname_Raw_New_Full.Length - 244 + 10 Then
                                    fname_Raw_New_AanNew = "-TeLang-" + fname_Raw_New_AanNew.Substring(fname_Raw_New_Full.Length - 244 + 10)
                                End If
                                fname_Raw_New = fname_Raw_New & fname_Raw_New_AanNew
                                fname_Raw_New = fname_Raw_New & fname_Raw_New_VanNew
                                fname_Raw_New = fname_Raw_New & " ID = "
                                fname_Raw_New = fname_Raw_New & ZorgMailBericht.BerichtNummer.ToString
                                fname_Raw_New = fname_Raw_New & "|"
                                fname_Raw_New = fname_Raw_New & ZorgMailBericht.BerichtID
                                fname_Raw_New = Replace(fname_Raw_New, "<", "-")
                                fname_Raw_New = Replace(fname_Raw_New, ">", "-")
                                fname_Raw_New = FilteredFileName(fname_Raw_New, False)
                                fname_Raw_New_Full = CurrentPath_ZorgMail & "Archief\" & "Raw - " & fname_Raw_New & ".txt"
                            End If

                            If fname_Raw_New_Full.Length > 244 Then
                                Dim fname_Raw_New_LAST As String = fname_Raw_New
                                ' Drops the first character of the name until prefix plus name is
                                ' under 247 characters. Adding the 4 characters of '.txt' keeps
                                ' the full path at most 250. The loop also stops when fewer than 3
                                ' characters remain, in which case the check below may still
                                ' reject the path.
                                While ((CurrentPath_ZorgMail & "Archief\" & "Raw - " & fname_Raw_New_LAST).Length >= 247)
                                    fname_Raw_New_LAST = fname_Raw_New_LAST.Substring(1, fname_Raw_New_LAST.Length - 1)
                                    If fname_Raw_New_LAST.Length < 3 Then
                                        Exit While
                                    End If
                                End While
                                fname_Raw_New = fname_Raw_New_LAST
                                fname_Raw_New_Full = CurrentPath_ZorgMail & "Archief\" & "Raw - " & fname_Raw_New & ".txt"
                            End If

                        End If

                        ' Paths longer than 250 characters are not written. The user is told, and
                        ' the message stays in the start list.
                        If fname_Raw_New_Full.Length > 250 Then
                            MessageBox.Show("Het bestand '" & fname_Raw_New & "' is te lang om automatisch te verplaatsen naar " & CurrentPath_ZorgMail & "Archief", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Else
                            ' Only when SendToDatabaseDirectory returns True is the message added
                            ' to the archive list and removed from the start list. On False it
                            ' stays where it is.
                            If Not SendToDatabaseDirectory(fname_Raw_New_Full, RawDataBody) Then
                                MessageBox.Show("Het bestand '" & fname_Raw_New & "' is niet automatisch verplaatst naar " & CurrentPath_ZorgMail & "Archief", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            Else
                                ' zet ook bij archief en verwijder deze dan weer bij Start
                                Dim b_Already_In_Collection As Boolean = False
                                ' The message is added only if no archived entry already refers to
                                ' the same file path, so archiving the same message twice does not
                                ' list it twice.
                                For Each b As SyteNo.Request.Bericht In CurrentBerichten_Archief
                                    If b.Bestandsnaam = fname_Raw_New_Full Then b_Already_In_Collection = True
                                Next
                                If Not b_Already_In_Collection Then
                                    CurrentBerichten_Archief.Add(ZorgMailBericht)
                                End If
                                ' verwijder de e-mail weer van de server
                                If Not DeleteAtServer(datagridBerichten_Start) Then

                                    MessageBox.Show("MeldaVik verwijdert automatisch een verwijderde e-mail van de server van ZorgMail, en plaatst deze in de database directory onder 'Archief'." & System.Environment.NewLine & System.Environment.NewLine & "Het bestand '" & fname_Raw_New & "' is nu (nog) NIET automatisch verwijderd van de server van ZorgMail en kan weer worden getoond bij opnieuw opvragen.", ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                End If
                                CurrentBerichten_Start.Remove(ZorgMailBericht)
                                ' The archived entry now points at the newly written raw file
                                ' instead of its earlier file name.
                                ZorgMailBericht.Bestandsnaam = fname_Raw_New_Full

                                ' Refresh datagrid archief

                                With datagridBerichten_Archief

                                    .ItemsSource = Nothing
                                    .ItemsSource = CurrentBerichten_Archief
                                    If CurrentBerichten_Archief.Count > 0 Then
                                        SetSortingDatagrid(datagridBerichten_Archief, Sort_Direction_Archief.Trim, Sort_PropertyName_Archief.Trim)
                                        .Items.Refresh()
                                        .Visibility = Visibility.Visible
                                        .BringIntoView()
                                        .UpdateLayout()
                                        Dim row_db As Bericht = datagridBerichten_Archief.Items(0)
                                        .ScrollIntoView(row_db)
                                        .GridLinesVisibility = DataGridGridLinesVisibility.All
                                        txtBerichten_Archief.Text = ""
                                        txtBerichten_Archief.Visibility = Visibility.Collapsed
                                    Else
                                        .Visibility = Visibility.Collapsed
                                        txtBerichten_Archief.Text = "Er zijn geen berichten gevonden."
                                        txtBerichten_Archief.Visibility = Visibility.Visible
                                    End If
                                End With

                                Gedaan_Aantal = Gedaan_Aantal + 1
                            End If


                        End If
                    Next

                End If

                ' Refresh datagrid Start
                If Gedaan_Aantal > 0 Then
                    With datagridBerichten_Start

                        .ItemsSource = Nothing
                        .ItemsSource = CurrentBerichten_Start
                        If CurrentBerichten_Start.Count > 0 Then
                            SetSortingDatagrid(datagridBerichten_Start, Sort_Direction_Start.Trim, Sort_PropertyName_Start.Trim)
                            .Items.Refresh()
                            .Visibility = Visibility.Visible
                            .BringIntoView()
                            .UpdateLayout()
                            Dim row_db As Bericht = datagridBerichten_Start.Items(0)
                            .ScrollIntoView(row_db)
                            .GridLinesVisibility = DataGridGridLinesVisibility.All
                            txtBerichten_Start.Text = ""
                            txtBerichten_Start.Visibility = Visibility.Collapsed
                        Else
                            .Visibility = Visibility.Collapsed
                            txtBerichten_Start.Text = "Er zijn geen berichten gevonden."
                            txtBerichten_Start.Visibility = Visibility.Visible
                        End If
                    End With
                End If

            Else
                HoofdMessage = "De geselecteerde " & aantBer.ToString & " e-mails verwijderen uit het archief?"
            End If

        Catch ex As Exception
            ' Any error not caught earlier is shown and noted in the status bar. Messages handled
            ' before the error keep their changes.
            MsgBox(ex.Message, MsgBoxStyle.Information, "MeldaVik")
            lblStatusbar_CurrentStatus.Content = "Mail verwijderen niet gelukt"
        End Try
    End Sub

End Class
