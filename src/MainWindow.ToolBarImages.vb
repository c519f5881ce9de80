' Chooses icon pixel sizes from the window's display scale factor and loads matching bitmaps from
' relative "Images/" paths into ribbon groups, buttons, tooltips, status bar images, application
' menu entries and two date pickers. The five size fields are set first and then feed every file
' name, which is built as prefix, size string and extension. The window must already be connected
' to a presentation source when this runs, because the scale factor is read from it. Any exception
' ends the method silently, leaving every later assignment undone.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging


Partial Public Class MainWindow
    Inherits System.Windows.Window
#Region "Initialisation Window"


    ''' <summary>
    ''' Reads the horizontal device scale, picks one of four size tiers, then assigns images in a
    ''' fixed order. Since one outer Catch covers everything, a failure at any assignment skips all
    ''' those after it while keeping those before it.
    ''' </summary>
    Private Sub SetToolBarButtonsSize()
        Try
            ' FromVisual returns Nothing while the window has no presentation source, for example
            ' before it is shown; the next line then throws and the outer Catch leaves every image
            ' unset.
            Dim source As PresentationSource = PresentationSource.FromVisual(Me)
            ' M11 is device pixels per device-independent unit along the horizontal axis: 1.0 at
            ' 96 DPI, 1.25 at 120 DPI, 1.5 at 144 DPI and 2.0 at 192 DPI.
            Dim transformToDevice As Matrix = source.CompositionTarget.TransformToDevice

            ' Tiers are tested from largest down, so each scale takes the first branch it reaches;
            ' for example, M11 = 1.75 fails ">= 2", passes ">= 1.5", and gets small "32" and large
            ' "48".
            If transformToDevice.M11 >= 2 Then
                m_strExtraSmallImageSource = "32"
                m_strExtraSmallImageSource_Datepicker = "32"
                m_strSmallImageSource = "48"
                m_strLargeImageSource = "64"
                m_strExtraLargeImageSource = "64"
                IsHighDPI = True
            ElseIf transformToDevice.M11 >= 1.5 Then
                m_strExtraSmallImageSource = "16"
                m_strExtraSmallImageSource_Datepicker = "24"
                m_strSmallImageSource = "32"
                m_strLargeImageSource = "48"
                m_strExtraLargeImageSource = "64"
                IsHighDPI = True
            ElseIf transformToDevice.M11 >= 1.25 Then
                m_strExtraSmallImageSource = "16"
                m_strExtraSmallImageSource_Datepicker = "20"
                m_strSmallImageSource = "48"
                m_strLargeImageSource = "64"
                m_strExtraLargeImageSource = "64"
            Else
                m_strExtraSmallImageSource = "16"
                m_strExtraSmallImageSource_Datepicker = "16"
                m_strSmallImageSource = "16"
                m_strLargeImageSource = "32"
                m_strExtraLargeImageSource = "48"
            End If

            ' The help button uses the small size for its own icon and the extra-small size for
            ' both tooltip images.
            With cmdHelp
                ' For example, at M11 = 1.5 this loads "Images/question_and_answer_32.png"; each
                ' size string a tier can produce needs a file with exactly that name, or loading
                ' may throw and end the method.
                .SmallImageSource = New BitmapImage(New Uri("Images/" & "question_and_answer_" & m_strSmallImageSource & ".png", UriKind.Relative))
                .ToolTipTitle = "MeldaVik ZorgMail Help"
                Dim strToolTipDescription As String = "Help informatie weergeven voor het werken met MeldaVik ZorgMail."
                strToolTipDescription += System.Environment.NewLine
                strToolTipDescription += "Het direct doorschakelen naar de juiste pagina wordt niet door Microsoft ondersteund. Kies daarom In de introductiepagina van MeldaVik Help de link MeldaVik ZorgMail."
                .ToolTipDescription = strToolTipDescription
                .ToolTipImageSource = New BitmapImage(New Uri("Images/" & "question_and_answer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
                .ToolTipFooterImageSource = New BitmapImage(New Uri("Images/" & "pdf_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
                .ToolTipFooterTitle = "Zie ook de PDF(via het uitklapbare menu linksboven) 'Document over MeldaVik ZorgMail'"
            End With

            ' Both of these use the large size, which at 96 DPI resolves to the "_32" files.
            cmdExpand.SmallImageSource = New BitmapImage(New Uri("Images/" & "maximize_" & m_strLargeImageSource & ".png", UriKind.Relative))
            imgKoppelenAanPatient.Source = New BitmapImage(New Uri("Images/" & "floppy_disk_" & m_strLargeImageSource & ".png", UriKind.Relative))


            ''''''''''''''''''''''''''''''''''''''''''''''''
            'Tab_Start
            ''''''''''''''''''''''''''''''''''''''''''''''''
            Tab_Start_Group_Home.SmallImageSource = New BitmapImage(New Uri("Images/" & "zorgmail_logo_transparent_" & m_strSmallImageSource & ".png", UriKind.Relative))
            ' Each group and button gets both a small and a large image, so the ribbon has an icon
            ' for whichever size its layout shows.
            Tab_Start_Group_Home.LargeImageSource = New BitmapImage(New Uri("Images/" & "zorgmail_logo_transparent_" & m_strLargeImageSource & ".png", UriKind.Relative))
            ' The operators icons are loaded as .ico files while the others are .png, so the
            ' extension in each name must match the file on disk.
            Tab_Start_Group_Inloggen.SmallImageSource = New BitmapImage(New Uri("Images/" & "operators_" & m_strSmallImageSource & ".ico", UriKind.Relative))
            Tab_Start_Group_Inloggen.LargeImageSource = New BitmapImage(New Uri("Images/" & "operators_" & m_strLargeImageSource & ".ico", UriKind.Relative))
            btnStart_VerbindingMaken.SmallImageSource = New BitmapImage(New Uri("Images/" & "zorgmail_logo_transparent_" & m_strSmallImageSource & ".png", UriKind.Relative))
            btnStart_VerbindingMaken.LargeImageSource = New BitmapImage(New Uri("Images/" & "zorgmail_logo_transparent_" & m_strLargeImageSource & ".png", UriKind.Relative))
            btnStart_VerbindingOpnieuwMaken.SmallImageSource = New BitmapImage(New Uri("Images/" & "refresh_" & m_strSmallImageSource & ".png", UriKind.Relative))
            btnStart_VerbindingOpnieuwMaken.LargeImageSource = New BitmapImage(New Uri("Images/" & "refresh_" & m_strLargeImageSource & ".png", UriKind.Relative))
            btnStart_Delete.SmallImageSource = New BitmapImage(New Uri("Images/" & "delete_" & m_strSmallImageSource & ".png", UriKind.Relative))
            btnStart_Delete.LargeImageSource = New BitmapImage(New Uri("Images/" & "delete_" & m_strLargeImageSource & ".png", UriKind.Relative))
            btnStart_Archief.SmallImageSource = New BitmapImage(New Uri("Images/" & "folder_zip_" & m_strSmallImageSource & ".png", UriKind.Relative))
            btnStart_Archief.LargeImageSource = New BitmapImage(New Uri("Images/" & "folder_zip_" & m_strLargeImageSource & ".png", UriKind.Relative))

            ' The attachment and not-delivered images use the extra-large size: 48 at 96 DPI and
            ' 64 at every higher tier.
            imgAttachment_Start.Source = New BitmapImage(New Uri("Images/" & "mail_attachment_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))
            imgNotDelivered_Start.Source = New BitmapImage(New Uri("Images/" & "mail_virus_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))

            ''''''''''''''''''''''''''''''''''''''''''''''''
            'Tab_Archief
            ''''''''''''''''''''''''''''''''''''''''''''''''
            Tab_Archief_Group_Inlezen.SmallImageSource = New BitmapImage(New Uri("Images/" & "folder_out_" & m_strSmallImageSource & ".png", UriKind.Relative))
            Tab_Archief_Group_Inlezen.LargeImageSource = New BitmapImage(New Uri("Images/" & "folder_out_" & m_strLargeImageSource & ".png", UriKind.Relative))
            Tab_Archief_Group_Inloggen.SmallImageSource = New BitmapImage(New Uri("Images/" & "operators_" & m_strSmallImageSource & ".ico", UriKind.Relative))
            Tab_Archief_Group_Inloggen.LargeImageSource = New BitmapImage(New Uri("Images/" & "operators_" & m_strLargeImageSource & ".ico", UriKind.Relative))
            btnArchief_Inlezen.SmallImageSource = New BitmapImage(New Uri("Images/" & "folder_out_" & m_strSmallImageSource & ".png", UriKind.Relative))
            btnArchief_Inlezen.LargeImageSource = New BitmapImage(New Uri("Images/" & "folder_out_" & m_strLargeImageSource & ".png", UriKind.Relative))
            btnArchief_Delete.SmallImageSource = New BitmapImage(New Uri("Images/" & "delete_" & m_strSmallImageSource & ".png", UriKind.Relative))
            btnArchief_Delete.LargeImageSource = New BitmapImage(New Uri("Images/" & "delete_" & m_strLargeImageSource & ".png", UriKind.Relative))

            imgAttachment_Archief.Source = New BitmapImage(New Uri("Images/" & "mail_attachment_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))
            imgNotDelivered_Archief.Source = New BitmapImage(New Uri("Images/" & "mail_virus_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))

            ' All three tabs' browser status images are set here with the extra-small size,
            ' including the one on the Delete tab even though that tab's section follows.
            imgStatusbar_BrowserStatus_Start.Source = New BitmapImage(New Uri("Images/" & "explorer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
            imgStatusbar_BrowserStatus_Archief.Source = New BitmapImage(New Uri("Images/" & "explorer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
            imgStatusbar_BrowserStatus_Delete.Source = New BitmapImage(New Uri("Images/" & "explorer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))

            ''''''''''''''''''''''''''''''''''''''''''''''''
            'Tab_Delete
            ''''''''''''''''''''''''''''''''''''''''''''''''
            Tab_Delete_Group_Inlezen.SmallImageSource = New BitmapImage(New Uri("Images/" & "folder_out_" & m_strSmallImageSource & ".png", UriKind.Relative))
            ' The Delete tab repeats the Archief tab's file names and sizes, so a change to one
            ' tab's icons usually needs the same change here.
            Tab_Delete_Group_Inlezen.LargeImageSource = New BitmapImage(New Uri("Images/" & "folder_out_" & m_strLargeImageSource & ".png", UriKind.Relative))
            Tab_Delete_Group_Inloggen.SmallImageSource = New BitmapImage(New Uri("Images/" & "operators_" & m_strSmallImageSource & ".ico", UriKind.Relative))
            Tab_Delete_Group_Inloggen.LargeImageSource = New BitmapImage(New Uri("Images/" & "operators_" & m_strLargeImageSource & ".ico", UriKind.Relative))
            btnDelete_Inlezen.SmallImageSource = New BitmapImage(New Uri("Images/" & "folder_out_" & m_strSmallImageSource & ".png", UriKind.Relative))
            btnDelete_Inlezen.LargeImageSource = New BitmapImage(New Uri("Images/" & "folder_out_" & m_strLargeImageSource & ".png", UriKind.Relative))
            btnDelete_Delete.SmallImageSource = New BitmapImage(New Uri("Images/" & "delete_" & m_strSmallImageSource & ".png", UriKind.Relative))
            btnDelete_Delete.LargeImageSource = New BitmapImage(New Uri("Images/" & "delete_" & m_strLargeImageSource & ".png", UriKind.Relative))

            imgAttachment_Delete.Source = New BitmapImage(New Uri("Images/" & "mail_attachment_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))
            imgNotDelivered_Delete.Source = New BitmapImage(New Uri("Images/" & "mail_virus_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))

            ''''''''''''''''''''''''''''''''''''''''''''''''
            'ApplicationMenu
            ''''''''''''''''''''''''''''''''''''''''''''''''
            RibbonApplicationMenu_About.SmallImageSource = New BitmapImage(New Uri("Images/" & "document_information_" & m_strSmallImageSource & ".png", UriKind.Relative))
            ' About and Close use the small size while the three menu items below use the large
            ' size through ImageSource.
            RibbonApplicationMenu_Close.SmallImageSource = New BitmapImage(New Uri("Images/" & "windows_close_" & m_strSmallImageSource & ".png", UriKind.Relative))
            RibbonApplicationMenuMenuItem_VerbindingMaken.ImageSource = New BitmapImage(New Uri("Images/" & "zorgmail_logo_transparent_" & m_strLargeImageSource & ".png", UriKind.Relative))
            RibbonApplicationMenuMenuItem_OpenWebsiteZorgMail.ImageSource = New BitmapImage(New Uri("Images/" & "earth_network_" & m_strLargeImageSource & ".png", UriKind.Relative))
            RibbonApplicationMenuMenuItem_Settings.ImageSource = New BitmapImage(New Uri("Images/" & "mail_into_" & m_strLargeImageSource & ".png", UriKind.Relative))

            ''''''''''''''''''''''''''''''''''''''''''''''''
            'Datepicker
            ''''''''''''''''''''''''''''''''''''''''''''''''

            Try
                ' Its own Try keeps a failure here from reaching the outer handler; every image
                ' assigned above stays in place and both date pickers keep their earlier
                ' DataContext.
                Dim objImageStore As New Request.ImageStore
                ' The date pickers have a separate size tier, so at M11 = 1.25 this loads
                ' "table_selection_cell_20.png" while other extra-small images use 16.
                objImageStore.SelectDateCalendar = New BitmapImage(New Uri("Images/" & "table_selection_cell_" & m_strExtraSmallImageSource_Datepicker & ".png", UriKind.Relative))
                objImageStore.SelectDateArrow = New BitmapImage(New Uri("Images/" & "navigate_down_" & m_strExtraSmallImageSource_Datepicker & ".png", UriKind.Relative))
                ' One ImageStore instance becomes the DataContext of both date pickers, so both
                ' see the same two images.
                datePicker_Archief_From.DataContext = objImageStore
                datePicker_Delete_From.DataContext = objImageStore
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
