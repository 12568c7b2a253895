' Restores the main window from per-user registry settings, then starts it from the application's
' start command. During initialization the window is minimized, with the ribbon and both browsers
' hidden. Meanwhile the saved position, size, maximized state and sort choice are read from the
' PienSupport key under the current user. A saved position is applied only if its top-left corner
' lies on the virtual screen. WPF raises Initialized before Loaded, so the restored geometry is in
' place before Loaded parses the command, sets the date pickers and starts the patient data reset.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports Microsoft.Win32
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Threading
Imports TabDents.PienSupport
Imports Microsoft.Office.Interop
Imports System.Printing
Imports System.Security.Cryptography
Imports System.Drawing
Imports System.Windows.Media.Animation
Imports Word = Microsoft.Office.Interop.Word
Imports TabDents.PienSupport.PDF
Imports System.Net.Mail
Imports PienSupport.ModuleSelenium
Imports WpfScreenHelper

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Stays True for the whole of MainWindow_Loaded and is set False only near its end, after the
    ''' date pickers are set and the patient reset has been started.
    ''' </summary>
    Dim m_bIsLoading As Boolean = True
    Dim m_bWebView2Active As Boolean = False
    Dim m_bWebView2Loaded As Boolean = False
    ''' <summary>
    ''' Starts True and is cleared by MainWindow_ContentRendered, so it is True only until the
    ''' window content has been rendered the first time.
    ''' </summary>
    Dim m_bContentRendered As Boolean = True


    Dim m_bIsPolicyShowing As Boolean = False
    Dim m_bWebSiteVisible As Boolean = False
    Private m_bPdfHasBeenSaved As Boolean = False

    Dim m_strExtraSmallImageSource As String = "16"
    Dim m_strSmallImageSource As String = "16"
    Dim m_strLargeImageSource As String = "32"
    Dim m_strExtraLargeImageSource As String = "48"
    ReadOnly m_strExtraSmallImageSource_Datepicker As String = "16"
    Dim m_strPatientNumber As String = String.Empty

    ''' <summary>
    ''' Character 160 is the Unicode non-breaking space, which keeps the words it joins from being
    ''' split across lines.
    ''' </summary>
    Private Const NonPrintableASCII_160 As String = ChrW(160)
    Private Const SaveResult_NotSaved As String = NonPrintableASCII_160 & "Resultaat" & NonPrintableASCII_160 & "bevraging" & NonPrintableASCII_160
    ''' <summary>
    ''' Unlike SaveResult_NotSaved, this string has an ordinary space between "bevraging" and
    ''' "opgeslagen" and ends in one, so the text can break there.
    ''' </summary>
    Private Const SaveResult_Saved As String = NonPrintableASCII_160 & "Resultaat" & NonPrintableASCII_160 & "bevraging opgeslagen "

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

        ' The window is minimized here and set to Normal or Maximized only after the stored
        ' geometry has been applied below.
        WindowState = System.Windows.WindowState.Minimized
        lblStatusbar_CurrentStatus.Content = "Gereed"
        Ribbon.Visibility = Visibility.Hidden

        WebBrowserPien.Visibility = Visibility.Hidden
        WebBrowserPienOud.Visibility = Visibility.Hidden

        ' The indeterminate bar shows activity until MainWindow_Loaded hides it and sets its width
        ' back to 0.
        ProgressBar.IsIndeterminate = True
        ProgressBar.Width = 150
        ProgressBar.Visibility = Visibility.Visible

        Try

            ' CreateSubKey opens the key or creates it empty, so on first run every GetValue below
            ' returns Nothing and the defaults of zero and False stay in place.
            If My.Computer.Registry.CurrentUser.CreateSubKey(RegistryPath & "PienSupport") IsNot Nothing Then


                Dim dblLeft As Double = 0
                Dim dblTop As Double = 0
                Dim dblWidth As Double = 0
                Dim dblHeight As Double = 0
                Dim bIsMaximized As Boolean = False

                ' Each stored value goes through ToString and then CBool or CDbl; a value that
                ' cannot be converted throws, and the rest of the restore is skipped via the
                ' Catch.
                If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("IsMaximized") IsNot Nothing Then
                    bIsMaximized = CBool(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("IsMaximized").ToString())
                End If

                If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("Left") IsNot Nothing Then
                    dblLeft = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("Left").ToString())
                End If
                If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("Top") IsNot Nothing Then
                    dblTop = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("Top").ToString())
                End If
                If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("Width") IsNot Nothing Then
                    dblWidth = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("Width").ToString())
                End If
                If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("Height") IsNot Nothing Then
                    dblHeight = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("Height").ToString())
                End If
                ' A stored True checks the MeldaVik sort option and False checks UPT; if the value
                ' is missing, neither radio button is changed here.
                If My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("SortOrder_TabDents") IsNot Nothing Then
                    If CBool(My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath & "PienSupport").GetValue("SortOrder_TabDents")) Then
                        RibbonTab_Tab_Start_Group_SelectDate_RadioButton_SortOption_Sort_MeldaVik.IsChecked = True
                        RibbonTab_Tab_Start_Group_SelectDate_RadioButton_SortOption_Sort_UPT.IsChecked = False
                    Else
                        RibbonTab_Tab_Start_Group_SelectDate_RadioButton_SortOption_Sort_UPT.IsChecked = True
                        RibbonTab_Tab_Start_Group_SelectDate_RadioButton_SortOption_Sort_MeldaVik.IsChecked = False
                    End If
                End If


                ' A zero width or height, as on first run, leaves the position and size that the
                ' window already has.
                If dblWidth > 0 And dblHeight > 0 Then
                    Dim bPositionVisible As Boolean = False

                    'Check if the location is visible
                    If (dblLeft >= SystemParameters.VirtualScreenLeft And dblLeft <= SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft) Then
                        ' Only the top-left corner is tested against the virtual screen, which
                        ' spans all monitors; the size is then clipped to the right and bottom
                        ' edges.
                        If (dblTop >= SystemParameters.VirtualScreenTop And dblTop <= SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop) Then

                            ' Example: the virtual screen runs from 0 to 1920, Left is 1500 and
                            ' Width is 800, so the width becomes 420. If the window's current
                            ' Width is 1000, the width is reset to 1000 and Left moves to 920,
                            ' keeping the right edge at 1920.
                            If dblLeft + dblWidth > SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft Then
                                dblWidth = SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft - dblLeft
                                If dblWidth < Width Then
                                    dblWidth = Width
                                    dblLeft = SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft - dblWidth
                                End If
                            End If
                            ' Height is clipped the same way against the bottom edge, growing back
                            ' to the current Height and moving Top up if clipping made it smaller.
                            If dblTop + dblHeight > SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop Then
                                dblHeight = SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop - dblTop
                                If dblHeight < Height Then
                                    dblHeight = Height
                                    dblTop = SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop - dblHeight
                                End If
                            End If

                            bPositionVisible = True
                        End If
                    End If

                    If bPositionVisible Then
                        Left = dblLeft
                        Top = dblTop
                        Width = dblWidth
                        Height = dblHeight
                    End If

                End If

                ' The maximized state is applied after Left, Top, Width and Height, so those
                ' bounds are the ones the window returns to when restored.
                If bIsMaximized Then
                    WindowState = System.Windows.WindowState.Maximized
                Else
                    WindowState = System.Windows.WindowState.Normal
                End If

            Else
                MsgBox("Het certificaat voor Pien is niet ingesteld.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
            End If
        Catch ex As Exception
            ' Any failure while reading or converting registry values lands here; the remaining
            ' settings are skipped, but the window is still made visible below.
            MsgBox("MainWindow_Loaded fout:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
        End Try

        Visibility = Visibility.Visible
    End Sub

    Private Sub MainWindow_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        m_bContentRendered = False

    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


        ProgressBar.Visibility = Visibility.Hidden
        ProgressBar.Width = 0
        ProgressBar.IsIndeterminate = False

        lblStatusbar_CurrentStatus.Content = "Gereed"

        InitilizeAll()

        WebBrowserPien.AllowDrop = False
        WebBrowserPienOud.AllowDrop = False

        SetToolBarButtonsSize()

        'Init rij
        Dim strStartCommand As String = Trim(My.Application.MijnCommand.ToString)

        ' These defaults give 1 January of the current year, which DatePicker_From receives when
        ' no date is parsed from the start command.
        Dim intYear As Integer = Now.Year
        Dim intMonth As Integer = 1
        Dim intDay As Integer = 1

        Dim dDateStartCommand As Date = Date.MinValue

        Dim strCommand As String = String.Empty

        If Trim(My.Application.MijnCommand.ToString) <> "" Then

            ' The command is read as some text, then "]", then the patient number, then "(" and a
            ' date with the year at positions 0–3, the month at 5–6 and the day at 8–9.
            Dim intStartposition As Integer = strStartCommand.IndexOf("]")

            ' Without "]" nothing is parsed: the patient number stays empty and the date stays
            ' Date.MinValue.
            If intStartposition > -1 Then
                strStartCommand = Trim(strStartCommand.Substring(intStartposition + 1))

                intStartposition = strStartCommand.IndexOf("(")

                If intStartposition > -1 Then
                    strCommand = Trim(strStartCommand.Substring(intStartposition + 1))
                    ' Val returns 0 for non-digit text, and New Date throws for a zero year, month
                    ' or day; text shorter than 10 characters after "(" throws at Substring.
                    intYear = CInt(Val(strCommand.Substring(0, 4)))
                    intMonth = CInt(Val(strCommand.Substring(5, 2)))
                    intDay = CInt(Val(strCommand.Substring(8, 2)))

                    dDateStartCommand = New Date(intYear, intMonth, intDay)

                    strCommand = "1-1-" & strCommand.Substring(0, 4)

                End If

                ' Val reads the leading number of the text after "]" and stops at "(", so
                ' "12345(...)" gives "12345"; with no leading digits the result is "0".
                strStartCommand = Val(strStartCommand).ToString
                m_strPatientNumber = strStartCommand

            End If

        End If

        Dim bSetToday As Boolean = True
        ' Date.MinValue marks that no date came with the start command. In that case From is 1
        ' January of the current year and Until is today. With a date, both pickers get that
        ' single day.
        If dDateStartCommand = Date.MinValue Then
            DatePicker_From.SelectedDate = New Date(intYear, intMonth, intDay)
            DatePicker_Until.SelectedDate = Today
        Else
            DatePicker_From.SelectedDate = dDateStartCommand
            DatePicker_Until.SelectedDate = dDateStartCommand
            bSetToday = False
        End If

        ' Both pickers can show dates only from 1 January of the previous year up to today.
        DatePicker_From.DisplayDateStart = New Date(Now.Year - 1, 1, 1)
        DatePicker_From.DisplayDateEnd = Today

        DatePicker_Until.DisplayDateStart = New Date(Now.Year - 1, 1, 1)
        DatePicker_Until.DisplayDateEnd = Today

        SetEnabled_NextAndPreviousMonth()

        SetEnabled_RibbonTab_Tab_Start_Group_SelectDate_Select()


        ' bSetToday is False only when the start command carried a date, and that date is passed
        ' along; otherwise Date.MinValue is passed.
        ResetData_PatientAsync(bSetToday, dDateStartCommand)


        m_bIsLoading = False

        ' These two ribbon buttons are disabled after
        ' SetEnabled_RibbonTab_Tab_Start_Group_SelectDate_Select has run, so whatever that method
        ' set for Select is overridden at startup.
        RibbonTab_Tab_Start_Group_SelectDate_Select.IsEnabled = False


        RibbonTab_Tab_Start_Group_Policy_Policy.IsEnabled = False


        ' Bringing the window to the front may fail; any exception is ignored so loading still
        ' completes.
        Try
            Activate()
            Focus()
        Catch ex As Exception

        End Try

    End Sub

End Class
