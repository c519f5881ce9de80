Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports Microsoft.Web.WebView2
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf


Partial Public Class MainWindow

    Inherits Window

#Region "Global Variables"

#End Region

End Class
