Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports com.mailclient
Imports Microsoft.Web.WebView2.Core
Imports System.Web.HttpUtility


Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
