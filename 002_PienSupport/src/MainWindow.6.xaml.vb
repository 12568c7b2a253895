Imports System.Windows.Threading
Imports TabDents.PienSupport
Imports Microsoft.Office.Interop
Imports System.Printing
Imports System.Security.Cryptography
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports Word = Microsoft.Office.Interop.Word
Imports TabDents.PienSupport.PDF
Imports System.Net.Mail
Imports PienSupport.ModuleSelenium
Imports Microsoft.Web.WebView2.Core
Imports WpfScreenHelper

Partial Public Class MainWindow
    Inherits Window

End Class
