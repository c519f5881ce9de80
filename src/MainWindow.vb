Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets

Partial Public Class MainWindow

    Inherits System.Windows.Window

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
    Private mobjSslStream As SslStream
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

End Class
