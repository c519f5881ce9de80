' Handles the main window's ribbon application menu (help PDF, about box, settings, web page
' window, close) and the message and attachment grids on the start, archive and delete tabs.
' Loaded handlers give the grids alternating row colours and per-column styles. Sorting handlers
' default a column to ascending and pass the direction to ApplySortDescriptions, and
' SelectionChanged handlers hand off to the matching SelectionChangedAsync methods. The archive
' delete button moves the selected message files into the Verwijderd folder and shifts the Bericht
' objects from ZorgMailSupportModule's archive collection to its delete collection. It then
' rebinds both grids with their stored sort. The patient grid keeps the shared m_bNoMouseUp flag:
' selection change sets it, and mouse up or double click clears it.
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media

Imports SyteNo.Request
Imports SyteNo.SendMail
Imports SyteNo.XMLProvider

Imports class_Request_Gebruiker = SyteNo.Request.Gebruiker
Imports class_Request_GekoppeldPatient = SyteNo.Request.PatientGekoppeld
Imports class_Request_Patient = SyteNo.Request.Patient
Imports class_XMLProvider_DatabaseInfo = SyteNo.XMLProvider.DatabaseInfo

Partial Public Class MainWindow
	Inherits Window

#Region ""

	''' <summary>
	''' Klikken op Menu item 'Help' van Submenu 'Help uit toon pdf document uit de documents folder
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub RibbonApplicationMenuMenuItem_Help_PDF_Click(sender As Object, e As RoutedEventArgs)
		' The outer Try only guards building the path; every file lookup failure is reported by
		' the inner Catch instead.
		Try
			' The folder is fixed under the user's roaming application data; the trailing
			' backslash lets the file name be appended directly.
			Dim sMeldaVikDocuments = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\MeldaVik\Database Test\MeldaVikDocuments\"

			Try
				' The pattern has no wildcards, so at most the one exactly named file is returned.
				' If the folder itself is missing, GetFiles throws, and the Catch below shows the
				' same not-found text plus the exception message.
				Dim aFilesHelp = Directory.GetFiles(sMeldaVikDocuments, "MeldaVik - ZorgMail.pdf")

				If aFilesHelp.Length = 0 Then
					MessageBox.Show("Het bestand 'MeldaVik - ZorgMail.pdf' is niet gevonden", ZorgMailSupportModule.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
				Else
					' Each match is handed to Process.Start; with an exact name this runs at most
					' once.
					For Each sHelpFile In aFilesHelp
						Process.Start(sHelpFile)
					Next
				End If
			Catch ex As Exception
				MessageBox.Show("Het bestand 'MeldaVik - ZorgMail.pdf' is niet gevonden" & Environment.NewLine & Environment.NewLine & ex.Message, ZorgMailSupportModule.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
			End Try
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Klikken op Menu item 'Info' van Submenu 'Help
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub RibbonApplicationMenu_About_Click(sender As Object, e As RoutedEventArgs)
		' A version of zero means it has not been read yet, so one attempt is made to load it
		' before building the text.
		If ZorgMailSupportModule.CurrentVersionMeldaVik() = 0 Then
			ZorgMailSupportModule.GetCurrentVersionMeldaVik()
		End If

		Dim sInfo = String.Empty
		' Non-production builds get a TEST prefix here and red version text further down, so the
		' two builds are easy to tell apart in the dialog.
		If Not ZorgMailSupportModule.IsProduction Then
			sInfo = "TEST - Versie 3 - Build "
		Else
			sInfo = "Versie 3 - Build "
		End If

		' Checked again after the load attempt; if the version is still zero, the placeholder text
		' is used instead of a number.
		If ZorgMailSupportModule.CurrentVersionMeldaVik() = 0 Then
			' Er is geen verbinding met SQLServer, dan kan de versie niet gechecked worden
			sInfo = sInfo & "Niet bepaald"
		Else
			sInfo = sInfo & ZorgMailSupportModule.CurrentVersionMeldaVik().ToString
		End If
		' The assembly version from My.Application is appended as the subversion after the build
		' number.
		sInfo = sInfo & $", subversie {My.Application.Info.Version.ToString}" & " [27-08-2026]"
		sInfo = sInfo & Environment.NewLine & " (geschikt SQLServer 2014/2016/2019/2022 en Access 2000/2010)"

		' The dialog's text blocks are filled in before ShowDialog, which blocks until the about
		' window closes.
		Dim oAbout As New windowAbout
		oAbout.txtVersion.Text = sInfo
		If Not ZorgMailSupportModule.IsProduction Then
			oAbout.txtVersion.Foreground = Brushes.Red
		End If

		sInfo = ZorgMailSupportModule.ApplicationTitle & " is gebaseerd op de Windows Presentation Foundation™"
		oAbout.txtWPF.Text = sInfo
		oAbout.txtWPF.Foreground = Brushes.DarkGray

		oAbout.ShowDialog()
	End Sub

	''' <summary>
	''' Klikken op Menu item 'Afsluiten' van Submenu 'Help
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub RibbonApplicationMenu_Close_Click(sender As Object, e As RoutedEventArgs)
		Me.Close()
	End Sub

	''' <summary>
	''' Klikken op Menu item 'Settings
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub RibbonApplicationMenuMenuItem_Settings_Click(sender As Object, e As RoutedEventArgs)
		' Setting Owner to the main window keeps the modal settings window tied to it; ShowDialog
		' returns only when the settings window closes.
		Dim oWindowSettings As New windowSettings With {
			.Owner = Me
		}
		oWindowSettings.ShowDialog()
	End Sub

	''' <summary>
	''' Klikken op Menu item 'Openen Website ZorgMail' van Submenu 'Help
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub RibbonApplicationMenuMenuItem_OpenWebsiteZorgMail_Click(sender As Object, e As RoutedEventArgs)
		' Same modal pattern as settings: owned by the main window and shown with ShowDialog.
		Dim oWindowWebsite As New windowWebSite With {
			.Owner = Me
		}
		oWindowWebsite.ShowDialog()
	End Sub

	''' <summary>
	''' DataGrid is geladen
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridAttachments_Archief_Loaded(sender As Object, e As RoutedEventArgs) Handles datagridAttachments_Archief.Loaded
		Try
			' If sender is not a DataGrid, TryCast yields Nothing and the resulting exception is
			' swallowed, leaving the grid unchanged.
			TryCast(sender, DataGrid).AlternatingRowBackground = Brushes.AliceBlue
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' DataGrid is geladen
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridAttachments_Delete_Loaded(sender As Object, e As RoutedEventArgs) Handles datagridAttachments_Delete.Loaded
		Try
			TryCast(sender, DataGrid).AlternatingRowBackground = Brushes.AliceBlue
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' DataGrid is geladen
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridAttachments_Start_Loaded(sender As Object, e As RoutedEventArgs) Handles datagridAttachments_Start.Loaded
		Try
			TryCast(sender, DataGrid).AlternatingRowBackground = Brushes.AliceBlue
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' DataGrid is geladen
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridBerichten_Archief_Loaded(sender As Object, e As RoutedEventArgs) Handles datagridBerichten_Archief.Loaded
		Try
			TryCast(sender, DataGrid).AlternatingRowBackground = Brushes.AliceBlue
			' A row header width of zero hides the row selector column so the data columns start
			' at the left edge.
			TryCast(sender, DataGrid).RowHeaderWidth = 0

			' 'Van', 'Onderwerp', 'Ontvangen', 'Patient', 'Bestandsnaam'
			Dim aDataGridColumn = TryCast(sender, DataGrid).Columns
			' Columns are configured strictly by position, so these settings depend on the column
			' order defined for the grid. Seven columns (indices 0 to 6) are touched; if the grid
			' has fewer, the index error stops the remaining assignments and is swallowed.
			Dim iCol As Integer = 0
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' Van

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			' Index 1 is the only column left editable; every other column is read-only.
			aDataGridColumn(iCol).IsReadOnly = False ' Onderwerp

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' Ontvangen

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' Aanlevering

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			' Indices 4 and 5 use the left-aligned cell style for their text; all other cells are
			' centred, and all headers are centred.
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellLeft")
			aDataGridColumn(iCol).IsReadOnly = True ' Patient

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellLeft")
			aDataGridColumn(iCol).IsReadOnly = True ' Afzender

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' ID

		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Selectie is gewijzigd
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridBerichten_Archief_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles datagridBerichten_Archief.SelectionChanged
		Try
			' The call is not awaited, so this handler returns at once and any exception thrown
			' inside the async method does not reach this Catch.
			DatagridBerichten_Archief_SelectionChangedAsync()
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Sorting is gewijzigd
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridBerichten_Archief_Sorting(sender As Object, e As DataGridSortingEventArgs) Handles datagridBerichten_Archief.Sorting
		Try
			Dim oDataGridColumn As DataGridColumn = e.Column
			Dim oDataGrid As DataGrid = CType(sender, DataGrid)
			' With nothing bound there is nothing to sort, so the handler leaves without touching
			' the column.
			If oDataGrid.ItemsSource Is Nothing Then
				Exit Try
			End If
			' A column that has never been sorted has a null SortDirection; it is treated as
			' ascending so the .Value read below cannot fail.
			If oDataGridColumn.SortDirection Is Nothing Then oDataGridColumn.SortDirection = ComponentModel.ListSortDirection.Ascending
			Dim sSortDirection As ComponentModel.ListSortDirection = oDataGridColumn.SortDirection.Value
			' e.Handled is left False, so the DataGrid's own default sort still runs after this
			' call.
			ApplySortDescriptions(oDataGrid, oDataGridColumn, sSortDirection)
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' DataGrid is geladen
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridBerichten_Delete_Loaded(sender As Object, e As RoutedEventArgs) Handles datagridBerichten_Delete.Loaded
		Try
			TryCast(sender, DataGrid).AlternatingRowBackground = Brushes.AliceBlue
			' Same layout as the archive grid: no row header, and seven positional columns with
			' only index 1 editable.
			TryCast(sender, DataGrid).RowHeaderWidth = 0

			' 'Van', 'Onderwerp', 'Ontvangen', 'Patient', 'Bestandsnaam'
			Dim aDataGridColumn = TryCast(sender, DataGrid).Columns
			Dim iCol As Integer = 0
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' Van

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = False ' Onderwerp

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' Ontvangen

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' Aanlevering

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellLeft")
			aDataGridColumn(iCol).IsReadOnly = True ' Patient

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellLeft")
			aDataGridColumn(iCol).IsReadOnly = True ' Afzender

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' ID

		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Selectie is gewijzigd
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridBerichten_Delete_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles datagridBerichten_Delete.SelectionChanged
		Try
			' Fire-and-forget hand-off like the archive grid; this Catch only covers the
			' synchronous start of the call.
			DatagridBerichten_Delete_SelectionChangedAsync()
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Sorting is gewijzigd
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridBerichten_Delete_Sorting(sender As Object, e As DataGridSortingEventArgs) Handles datagridBerichten_Delete.Sorting
		Try
			Dim oDataGridColumn As DataGridColumn = e.Column
			Dim oDataGrid As DataGrid = CType(sender, DataGrid)
			If oDataGrid.ItemsSource Is Nothing Then
				Exit Try
			End If
			' An unsorted column again defaults to ascending before its direction is passed on.
			If oDataGridColumn.SortDirection Is Nothing Then oDataGridColumn.SortDirection = ComponentModel.ListSortDirection.Ascending
			Dim sSortDirection As ComponentModel.ListSortDirection = oDataGridColumn.SortDirection.Value
			ApplySortDescriptions(oDataGrid, oDataGridColumn, sSortDirection)
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' DataGrid is geladen
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridBerichten_Start_Loaded(sender As Object, e As RoutedEventArgs) Handles datagridBerichten_Start.Loaded
		Try
			TryCast(sender, DataGrid).AlternatingRowBackground = Brushes.AliceBlue
			' Start-tab grid: same row header removal and positional column styling as the archive
			' and delete grids.
			TryCast(sender, DataGrid).RowHeaderWidth = 0

			' 'Van', 'Onderwerp', 'Ontvangen', 'Patient', 'Bestandsnaam'
			Dim aDataGridColumn = TryCast(sender, DataGrid).Columns
			Dim iCol As Integer = 0
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' Van

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = False ' Onderwerp

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' Ontvangen

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' Aanlevering

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellLeft")
			aDataGridColumn(iCol).IsReadOnly = True ' Patient

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellLeft")
			aDataGridColumn(iCol).IsReadOnly = True ' Afzender

			iCol += 1
			aDataGridColumn(iCol).HeaderStyle = TryFindResource("DataGridHeaderCenter")
			aDataGridColumn(iCol).CellStyle = TryFindResource("DataGridCellCenter")
			aDataGridColumn(iCol).IsReadOnly = True ' ID

		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Selectie is gewijzigd
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridBerichten_Start_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles datagridBerichten_Start.SelectionChanged
		Try
			' Not awaited; see the archive SelectionChanged handler.
			DatagridBerichten_Start_SelectionChangedAsync()
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Sorting is gewijzigd
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridBerichten_Start_Sorting(sender As Object, e As DataGridSortingEventArgs) Handles datagridBerichten_Start.Sorting
		Try
			Dim oDataGridColumn As DataGridColumn = e.Column
			Dim oDataGrid As DataGrid = CType(sender, DataGrid)
			If oDataGrid.ItemsSource Is Nothing Then
				Exit Try
			End If
			' Same ascending default as the other Berichten grids.
			If oDataGridColumn.SortDirection Is Nothing Then oDataGridColumn.SortDirection = ComponentModel.ListSortDirection.Ascending
			Dim sSortDirection As ComponentModel.ListSortDirection = oDataGridColumn.SortDirection.Value
			ApplySortDescriptions(oDataGrid, oDataGridColumn, sSortDirection)
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Muisklik op datagrid
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridPatienten_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles datagridPatienten.MouseDoubleClick
		' A double click also clears the flag that SelectionChanged sets.
		m_bNoMouseUp = False
	End Sub

	''' <summary>
	''' Muisklik op datagrid
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridPatienten_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles datagridPatienten.MouseUp
		Dim aDataGridRow As DataGridRow

		Try
			' Only acts when the patient grid is shown and something is selected; SelectedIndex is
			' -1 when nothing is.
			If datagridPatienten.Visibility = Visibility.Visible Then
				If datagridPatienten.SelectedIndex > -1 Then
					' ContainerFromIndex returns Nothing when the row container has not been
					' generated, for example when it is virtualized out of view, hence the check
					' below.
					aDataGridRow = CType(datagridPatienten.ItemContainerGenerator.ContainerFromIndex(datagridPatienten.SelectedIndex), DataGridRow)
					If aDataGridRow IsNot Nothing Then
						aDataGridRow.IsSelected = True
						' Re-selecting and focusing the row container moves keyboard focus onto
						' the selected row itself, not only the grid.
						aDataGridRow.Focus()
					End If
				End If
			End If
		Catch ex As Exception
		End Try

		' Runs after the Try, so the flag is cleared even when the row lookup fails.
		m_bNoMouseUp = False
	End Sub

	''' <summary>
	''' Selectie is gewijzigd
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub DatagridPatienten_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles datagridPatienten.SelectionChanged
		' Each selection change refreshes the blocked-status display and the enabled state of the
		' link-to-patient button for the new item.
		GetStatusSelectedItem_Geblokkeerd()
		SetEnabled_cmdKoppelenAanPatient()
		' Any running wait indicator is hidden and stopped once a selection is made.
		WaitingProgressBar.Visibility = Visibility.Hidden
		WaitingProgressBar.IsIndeterminate = False
		' Set here and cleared by MouseUp or MouseDoubleClick, so it stays True only between a
		' selection change and the next mouse release on the grid.
		m_bNoMouseUp = True
	End Sub

	''' <summary>
	''' Klikken op knop 'Verplaats naar 'Delete'
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub BtnArchief_Delete_Click(sender As Object, e As RoutedEventArgs)
		Try
			Dim iAantal As Integer = 0
			Dim sMessage = String.Empty

			Dim aSortDescriptionsDelete = CollectionViewSource.GetDefaultView(ZorgMailSupportModule.CurrentBerichten_Delete).SortDescriptions
			Dim aSortDescriptionsArchief = CollectionViewSource.GetDefaultView(ZorgMailSupportModule.CurrentBerichten_Archief).SortDescriptions

			' ToList takes a snapshot of the selection first, because removing items from the
			' archive collection inside the loop changes SelectedItems. Example: three selected
			' items with one missing file gives two moves, iAantal = 2, and the missing item stays
			' in the archive.
			For Each oMailItem As Bericht In datagridBerichten_Archief.SelectedItems.Cast(Of Bericht)().ToList()
				Try
					Dim oDirectoryInfo_Archief As DirectoryInfo = Nothing
					' CreateDirectory returns the existing folder when it already exists, so
					' repeating it on each pass is harmless and guarantees the target exists.
					oDirectoryInfo_Archief = Directory.CreateDirectory($"{ZorgMailSupportModule.CurrentPath_ZorgMail}Archief\")

					Dim oDirectoryInfo_Delete As DirectoryInfo = Nothing
					oDirectoryInfo_Delete = Directory.CreateDirectory($"{ZorgMailSupportModule.CurrentPath_ZorgMail}Verwijderd\")

					' Dir returns an empty string when the file does not exist. Such an item is
					' skipped entirely: it is not moved, stays in the archive list and is not
					' counted.
					If Dir(oMailItem.Bestandsnaam) <> "" Then
						Try
							Dim sFileName As String = Path.GetFileName(oMailItem.Bestandsnaam)
							' The move happens only when no file of that name is already in
							' Verwijderd; an existing file there is never overwritten.
							If Dir(oDirectoryInfo_Delete.FullName & sFileName) = "" Then
								File.Move(oMailItem.Bestandsnaam, oDirectoryInfo_Delete.FullName & sFileName)
							End If
							' If the move was skipped because the name already existed, the
							' archive copy is still present and is deleted here. The file already
							' in Verwijderd is kept as the item's file.
							If Not Dir(oMailItem.Bestandsnaam) = "" Then
								File.Delete(oMailItem.Bestandsnaam)
							End If

							' The item's path is updated before it joins the delete collection, so
							' it points at its new location in Verwijderd.
							oMailItem.Bestandsnaam = oDirectoryInfo_Delete.FullName & sFileName
							ZorgMailSupportModule.CurrentBerichten_Delete.Add(oMailItem)
							ZorgMailSupportModule.CurrentBerichten_Archief.Remove(oMailItem)
							With datagridBerichten_Delete
								' Clearing ItemsSource before assigning the same collection again
								' forces the grid to rebind. This happens once per moved item.
								.ItemsSource = Nothing
								.ItemsSource = ZorgMailSupportModule.CurrentBerichten_Delete
								If ZorgMailSupportModule.CurrentBerichten_Delete.Count > 0 Then
									Dim sSort_Direction = ZorgMailSupportModule.Sort_Direction_Delete.Trim
									Dim sSort_PropertyName = ZorgMailSupportModule.Sort_PropertyName_Delete.Trim
									' The delete tab's stored sort direction and property are
									' reapplied after rebinding, so the grid keeps the user's
									' order.
									SetSortingDatagrid(datagridBerichten_Delete, sSort_Direction, sSort_PropertyName)

									.Items.Refresh()
									.Visibility = Visibility.Visible

									.BringIntoView()
									.UpdateLayout()

									' The collection is non-empty here, so Items(0) exists.
									' Scrolling to it puts the list back at its top.
									Dim oMailItemFirst = CType(datagridBerichten_Delete.Items.Item(0), Bericht)
									.ScrollIntoView(oMailItemFirst)
									.GridLinesVisibility = DataGridGridLinesVisibility.All

									txtBerichten_Delete.Text = ""
									txtBerichten_Delete.Visibility = Visibility.Hidden
								Else
									.Visibility = Visibility.Hidden
									txtBerichten_Delete.Text = "Er zijn geen berichten gevonden."
									txtBerichten_Delete.Visibility = Visibility.Visible
								End If
							End With
							' Counted only when the whole move and rebind succeeded; a failure
							' jumps to the Catch below and the item is not counted.
							iAantal += 1

						Catch ex As Exception
							MsgBox(ex.Message, MsgBoxStyle.Information, "MeldaVik")
							lblStatusbar_CurrentStatus.Content = $"E-mail verplaasten naar 'Verwijderd' is niet gelukt"
						End Try
					End If
				Catch ex As Exception
					MsgBox(ex.Message, MsgBoxStyle.Information, "MeldaVik")
				End Try
			Next


			' The archive grid is rebound once after the loop, and only if at least one item
			' actually moved.
			If iAantal > 0 Then
				With datagridBerichten_Archief
					.ItemsSource = Nothing
					.ItemsSource = ZorgMailSupportModule.CurrentBerichten_Archief
					If ZorgMailSupportModule.CurrentBerichten_Archief.Count > 0 Then
						Dim sSort_Direction = ZorgMailSupportModule.Sort_Direction_Archief.Trim
						Dim sSort_PropertyName = ZorgMailSupportModule.Sort_PropertyName_Archief.Trim
						' The archive tab's stored sort is reapplied the same way as for the
						' delete grid.
						SetSortingDatagrid(datagridBerichten_Archief, sSort_Direction, sSort_PropertyName)

						.Items.Refresh()
						.Visibility = Visibility.Visible

						.BringIntoView()
						.UpdateLayout()

						Dim oMailItemFirst = CType(datagridBerichten_Archief.Items.Item(0), Bericht)
						.ScrollIntoView(oMailItemFirst)
						.GridLinesVisibility = DataGridGridLinesVisibility.All

						txtBerichten_Archief.Text = ""
						txtBerichten_Archief.Visibility = Visibility.Hidden
					Else
						' With the last archived item moved out, the archive grid is hidden and
						' the empty-list text shown.
						.Visibility = Visibility.Hidden
						txtBerichten_Archief.Text = "Er zijn geen berichten gevonden."
						txtBerichten_Archief.Visibility = Visibility.Visible
					End If
				End With
			End If

		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Information, "MeldaVik")
			lblStatusbar_CurrentStatus.Content = $"E-mail verplaasten naar 'Verwijderd' is niet gelukt"
		End Try
	End Sub

	''' <summary>
	''' Klikken op knop Voor het (opnieuw) inlezen van ZorgMail
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	Private Sub BtnArchief_Inlezen_Click(sender As Object, e As RoutedEventArgs)
		' The detail fields and the delete button are cleared and disabled before reloading, so
		' they no longer show a message from before the reload.
		SetMailItem_InVisible_Archief()

		btnArchief_Delete.IsEnabled = False

		txtAan_Archief.Text = String.Empty
		txtVan_Archief.Text = String.Empty
		txtBerichtBody_Archief.Text = String.Empty
		txtOnderwerp_Archief.Text = String.Empty

		' InlezenMail_Archief is called only after the clearing steps above.
		InlezenMail_Archief()
	End Sub

#End Region

End Class
