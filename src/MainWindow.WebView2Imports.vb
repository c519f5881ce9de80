Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon

Imports System.Net.Mail

Partial Public Class MainWindow
    Inherits Window

End Class
