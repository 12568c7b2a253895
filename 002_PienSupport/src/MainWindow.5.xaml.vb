Imports Microsoft.Web.WebView2.Core
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon

Partial Public Class MainWindow
    Inherits Window

End Class
