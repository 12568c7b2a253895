' Handles the main window's closing and loading, its ribbon and application-menu commands, and
' live checking of the two date pickers that bound a period. On close it writes window geometry, a
' sort choice and settings to a per-user registry key, closes the shared database connection and
' closes the About and Settings windows if they exist. Most menu and ribbon buttons pass an action
' string to SetPdf, or start a reload through ResetData_PatientAsync. Typed dates are checked in
' each picker's inner text box: the handler finds the owning DatePicker, reports bad text through
' the pickers' validation-error handlers, moves early years forward and commits SelectedDate. The
' shared m_bIsLoading flag mutes these handlers while the code itself changes picker state, so it
' is set just before each such change and cleared right after.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

#Region "Initialize and Secondary Application Windows"

#End Region ' Initialize and Secondary Application Windows

#Region "WPF Ribbon Framework"

#End Region ' WPF Ribbon Framework

#Region "Ribbon and related"

    ''' <summary>
    ''' The outer Try covers the registry write and the database close, so an exception from the
    ''' registry skips the database close. The Finally still closes the auxiliary windows.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        Try

            ' The key is closed at End Using, also when a SetValue call throws.
            Using regKey As RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(RegistryPath & "PienSupport")
                If regKey IsNot Nothing Then

                    ' Geometry is saved only for the Normal and Maximized states, so closing while
                    ' minimized keeps the values stored last time.
                    If Me.WindowState <> WindowState.Minimized Then
                        If Me.WindowState = WindowState.Normal Then
                            regKey.SetValue("IsMaximized", False)
                            regKey.SetValue("Left", Me.Left)
                            regKey.SetValue("Top", Me.Top)
                            regKey.SetValue("Width", Me.Width)
                            regKey.SetValue("Height", Me.Height)
                        ElseIf Me.WindowState = WindowState.Maximized Then
                            ' The maximized window is stored as an inset rectangle plus
                            ' IsMaximized=True. Each edge moves in by 180, so Left 0 and Width
                            ' 1920 are stored as Left 180 and Width 1560.
                            regKey.SetValue("Left", Me.Left + 180)
                            regKey.SetValue("Top", Me.Top + 180)
                            regKey.SetValue("Width", Me.Width - 360)
                            regKey.SetValue("Height", Me.Height - 360)
                            regKey.SetValue("IsMaximized", True)
                        End If
                    End If

                    ' Stores the checked state of the sort radio button for this window.
                    regKey.SetValue("SortOrder_TabDents", RibbonTab_Tab_Start_Group_SelectDate_RadioButton_SortOption_Sort_MeldaVik.IsChecked)

                    ' Production and test use different value names, so each mode keeps its own
                    ' certificate name, address and separate-window choice, and one mode never
                    ' overwrites the other's values.
                    If IsProduction Then
                        regKey.SetValue("x509CertificateFriendlyName", PienSupportModule.X509CertificateFriendlyName)
                        regKey.SetValue("pienSupportAddress_2021", PienSupportModule.URLPienSupportAddress)
                        regKey.SetValue("OpenInSeparateWindow2", PienSupportModule.OpenInSeparateWindow)
                    Else
                        regKey.SetValue("x509CertificateFriendlyNameTest", PienSupportModule.X509CertificateFriendlyName)
                        regKey.SetValue("pienSupportAddressTest_2021", PienSupportModule.URLPienSupportAddress)
                        regKey.SetValue("OpenInSeparateWindowTest2", PienSupportModule.OpenInSeparateWindow)
                    End If

                End If
            End Using

            'Close database---------------------------------------------------------------
            Try
                ' State is a flags enumeration and the And keeps only the Open bit. Open is 1, so
                ' an open connection gives 1 (True) and Closed, which is 0, gives 0 (False).
                If PienSupportModule.con.State And ConnectionState.Open Then
                    PienSupportModule.con.Close()
                End If
            Catch ex As Exception
                MsgBox("MainWindow_Closed: " & Err.Description, MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
            End Try

        Catch ex As Exception
            MsgBox("MainWindow_Closed: " & Err.Description, MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
        Finally
            Try
                ' The m_ fields are tested rather than the properties, so Close is only called on
                ' windows that were already created.
                If My.Windows.m_windowAbout IsNot Nothing Then My.Windows.windowAbout.Close()
                If My.Windows.m_WindowSettings IsNot Nothing Then My.Windows.WindowSettings.Close()
            Catch ex As Exception
                MsgBox("MainWindow_Closed: windowAbout en  windowWebSiteVecozo windowSettings not closed?: " & Err.Description, MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Shifts the ribbon up by the quick-access toolbar's height and hides that toolbar, so its row
    ''' takes no space. For example, a toolbar 22 high gives Thickness(0,-22,0,0). It then restores
    ''' the default cursor and starts with Select and Policy disabled until later code enables them.
    ''' </summary>
    Private Sub RibbonWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim dblMargin As Double

        Ribbon.Visibility = Windows.Visibility.Visible
        ' ActualHeight is only known after layout, which is why this is done in Loaded.
        dblMargin = -RibbonQuickAccessToolBar.ActualHeight
        Ribbon.Margin = New Thickness(0, dblMargin, 0, 0)
        RibbonQuickAccessToolBar.Visibility = Windows.Visibility.Hidden
        Panel.SetZIndex(Me.LayoutRoot, 0)
        Ribbon.IsMinimized = False
        SetTooltipRibbonButtonExpand()
        Ribbon.Visibility = Windows.Visibility.Visible

        'Loading Expand and Help-------------------------------
        cmdExpand.Visibility = Windows.Visibility.Visible
        cmdHelp.Visibility = Windows.Visibility.Visible
        Mouse.OverrideCursor = Nothing 'Back to default cursor
        RibbonTab_Tab_Start_Group_SelectDate_Select.IsEnabled = False
        RibbonTab_Tab_Start_Group_Policy_Policy.IsEnabled = False

    End Sub

    Private Sub Ribbon_ContextMenuOpening(sender As Object, e As Controls.ContextMenuEventArgs)
        ' Marking the event handled stops the ribbon's own context menu from opening.
        e.Handled = True
    End Sub


#Region "Application Menu"

    ''' <summary>
    ''' The menu items and the matching ribbon buttons pass the same action strings to SetPdf, so
    ''' both routes behave the same.
    ''' </summary>
    Private Sub RibbonApplicationMenuMenuItem_Open_Click(sender As Object, e As RoutedEventArgs)
        SetPdf("Open")
    End Sub

    Private Sub RibbonApplicationMenuMenuItem_Print_Click(sender As Object, e As RoutedEventArgs)
        SetPdf("Print")
    End Sub

    Private Sub RibbonApplicationMenuMenuItem_WebApp_Click(sender As Object, e As RoutedEventArgs)
        SetPdf("WebApp")
    End Sub

    Private Sub RibbonApplicationMenuMenuItem_Save_Click(sender As Object, e As RoutedEventArgs)
        ' As with the ribbon button, each save writes its own Letters row.
        Me.m_bPdfHasBeenSaved = False
        SetPdf("Save")
    End Sub

    ''' <summary>
    ''' The separate-window setting is read before the modal Settings dialog opens and compared
    ''' after it closes. If the user changed it, the web view is marked as not visible.
    ''' </summary>
    Private Sub RibbonApplicationMenuMenuItem_Setting_Click(sender As Object, e As RoutedEventArgs)
        Dim OpenInSeparateWindowTemp As Boolean

        OpenInSeparateWindowTemp = PienSupportModule.OpenInSeparateWindow

        Dim dlgSettings As New WindowSettings
        dlgSettings.ShowDialog()
        If OpenInSeparateWindowTemp <> PienSupportModule.OpenInSeparateWindow Then
            If m_bWebSiteVisible Then
                m_bWebSiteVisible = False
            End If
        End If
    End Sub

    Private Sub RibbonApplicationMenuMenuItem_PDF_Click(sender As Object, e As RoutedEventArgs)

        Try
            Try
                ' Looks for one fixed file name, with no wildcards, in a fixed folder under the
                ' roaming AppData folder, so at most one match is found. A missing folder throws
                ' and is reported by the inner Catch together with the exception text.
                Dim asFilesFound() As String = Directory.GetFiles(Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\TabDents\" & "Database Test\" & "TabDentsDocuments" & "\", "TabDents - PienSupport" & ".pdf")

                If asFilesFound.Length = 0 Then
                    Dim strMessage = "Het bestand 'TabDents - PienSupport.pdf' is niet gevonden"
                    MessageBox.Show(Me, strMessage, CType(Application.Current.Resources.Item("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    For Each sFile As String In asFilesFound
                        ' Process.Start with a file path opens the file in the application
                        ' associated with it.
                        Process.Start(sFile)
                    Next
                End If
            Catch ex As Exception
                Dim sMessage = "Het bestand 'TabDents - PienSupport.pdf' is niet gevonden" & Environment.NewLine & Environment.NewLine & ex.Message
                MessageBox.Show(Me, sMessage, CType(Application.Current.Resources.Item("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information)
            End Try

        Catch ex As Exception

        End Try
    End Sub

    Private Sub RibbonApplicationMenu_About_Click(sender As Object, e As RoutedEventArgs)

        If CurrentVersionMeldaVik() = 0 Then
            PienSupportModule.GetCurrentVersionMeldaVik()
        End If

        Dim msg As String = String.Empty
        If Not IsProduction Then
            msg = "TEST - Versie 3 - Build "
        Else
            msg = "Versie 3 - Build "
        End If
        If CurrentVersionMeldaVik() = 0 Then
            msg &= "Niet bepaald"
        Else
            msg &= CurrentVersionMeldaVik().ToString()
        End If
        msg &= String.Format(", subversie {0}", My.Application.Info.Version.ToString) & " [27-08-2026]"

        Dim dlg As New windowAbout
        dlg.txtVersion.Text = msg
        ' Test builds are shown in red, in addition to the TEST prefix.
        If Not IsProduction Then dlg.txtVersion.Foreground = Brushes.Red

        msg = ApplicationTitle & " is gebaseerd op de Windows Presentation Foundation™"
        dlg.txtWPF.Text = msg
        dlg.txtWPF.Foreground = Brushes.DarkGray

        msg = X509CertificateFriendlyName
        ' The certificate line is filled only when a friendly name is configured; otherwise the
        ' dialog keeps its own default text.
        If msg <> "" Then dlg.txtCertificaat.Text = String.Format("Certificaat: {0} (ingesteld in menu 'Instellingen')", msg)

        dlg.ShowDialog()
        dlg = Nothing
    End Sub

    Private Sub RibbonApplicationMenu_Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub


#End Region ' Application Menu

#Region "Tab Start"

    Private Sub RibbonTab_Tab_Start_Group_Pdf_Image_Pdf_Click(sender As Object, e As RoutedEventArgs)
        SetPdf("Open")
    End Sub

    Private Sub RibbonTab_Tab_Start_Group_Pdf_RibbonButton_Print_Click(sender As Object, e As RoutedEventArgs)
        SetPdf("Print")
    End Sub

    Private Sub RibbonTab_Tab_Start_Group_Pdf_RibbonButton_WebApp_Click(sender As Object, e As RoutedEventArgs)
        SetPdf("WebApp")
    End Sub

    Private Sub RibbonTab_Tab_Start_Group_Pdf_RibbonButton_Save_Click(sender As Object, e As RoutedEventArgs)

        Me.m_bPdfHasBeenSaved = False
        SetPdf("Save")

    End Sub

    ''' <summary>
    ''' Starts the reload with False, then disables Select at once. The date handlers enable it
    ''' again through SetEnabled_RibbonTab_Tab_Start_Group_SelectDate_Select when a date changes.
    ''' </summary>
    Private Sub RibbonTab_Tab_Start_Group_SelectDate_Select_Click(sender As Object, e As RoutedEventArgs)
        ResetData_PatientAsync(False, Date.MinValue)

        RibbonTab_Tab_Start_Group_SelectDate_Select.IsEnabled = False
    End Sub

    Private Sub RibbonTab_Tab_Start_Group_Policy_Policy_Click(sender As Object, e As RoutedEventArgs)
        ' Policy passes True. Select is recomputed only if no load is running, because during a
        ' load the date handlers are muted as well.
        ResetData_PatientAsync(True, Date.MinValue)
        If Not m_bIsLoading Then SetEnabled_RibbonTab_Tab_Start_Group_SelectDate_Select()
    End Sub

#End Region ' Tab Start


#Region "Expander and Help"

    Private Sub RibbonButtonExpand_Click(sender As Object, e As RoutedEventArgs) Handles cmdExpand.Click
        ' Toggles the ribbon between minimized and expanded; the tooltip is then updated to match
        ' the new state.
        If Ribbon.IsMinimized = True Then
            Ribbon.IsMinimized = False
        Else
            Ribbon.IsMinimized = True
        End If
        SetTooltipRibbonButtonExpand()
    End Sub

    Private Sub RibbonButtonHelp_Click(sender As Object, e As RoutedEventArgs) Handles cmdHelp.Click

        ' An empty PathHelpFile means no help is configured, and the button then does nothing.
        ' Failures to start the file are shown in a message box.
        If PathHelpFile <> "" Then
            Try
                Process.Start(PathHelpFile)
            Catch ex As Exception
                Dim msg As String = "RibbonButtonHelp_Click fout" & Environment.NewLine & ex.Message
                MessageBox.Show(Me, msg, CType(Application.Current.Resources.Item("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information)
            End Try

        End If

    End Sub

#End Region ' Expander and Help


#End Region ' Ribbon and related

#Region "HelperFunctions"


#Region "DatePicker"

    ''' <summary>
    ''' Shows the exception text in red in the Until label. PART_TextBox_TextChanged also calls this
    ''' directly, with a FormatException it builds itself, to report bad typed text.
    ''' </summary>
    Private Sub DatePicker_Until_DateValidationError(sender As Object, e As DatePickerDateValidationErrorEventArgs) Handles DatePicker_Until.DateValidationError
        If Not m_bIsLoading Then
            Try
                Dim msg As String = e.Exception.Message
                Me.lblDate_Until.Content = msg
                Me.lblDate_Until.Foreground = New SolidColorBrush(Colors.Red)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Any change in the committed date recomputes whether Select is enabled, unless the change
    ''' came from code under m_bIsLoading.
    ''' </summary>
    Private Sub DatePicker_Until_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles DatePicker_Until.SelectedDateChanged
        If m_bIsLoading Then Exit Sub

        SetEnabled_RibbonTab_Tab_Start_Group_SelectDate_Select()

    End Sub

    ''' <summary>
    ''' Typed text may move the period, so the state of the next-month and previous-month controls
    ''' is recomputed.
    ''' </summary>
    Private Sub DatePicker_Until_TextInput(sender As Object, e As TextCompositionEventArgs) Handles DatePicker_Until.TextInput
        If Not m_bIsLoading Then SetEnabled_NextAndPreviousMonth()
    End Sub

    Private Sub DatePicker_From_DateValidationError(sender As Object, e As DatePickerDateValidationErrorEventArgs) Handles DatePicker_From.DateValidationError
        If Not m_bIsLoading Then
            Try
                Dim msg As String = e.Exception.Message
                Me.lblDate_From.Content = msg
                Me.lblDate_From.Foreground = New SolidColorBrush(Colors.Red)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub DatePicker_From_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles DatePicker_From.SelectedDateChanged
        If m_bIsLoading Then Exit Sub

        SetEnabled_RibbonTab_Tab_Start_Group_SelectDate_Select()

    End Sub

    Private Sub DatePicker_From_TextInput(sender As Object, e As TextCompositionEventArgs) Handles DatePicker_From.TextInput
        If Not m_bIsLoading Then SetEnabled_NextAndPreviousMonth()
    End Sub

    ''' <summary>
    ''' Checks the text on every keystroke, by length. Empty text clears the picker. Under 8
    ''' characters only the characters are checked. At 8 or 9 characters the separator layout is
    ''' also checked. From 8 characters on, the text is parsed and committed to SelectedDate when it
    ''' is valid.
    ''' </summary>
    Private Sub PART_TextBox_TextChanged(sender As Object, e As TextChangedEventArgs)

        If m_bIsLoading Then Exit Sub

        Dim sActualText As String = CType(sender, TextBox).Text

        'Find the type of TextBox the caller is.
        Dim picker As DatePicker = Nothing
        Try
            Dim currentVisual As Visual = TryCast(sender, Visual)

            'BugFix <StackPanelDateFormat>
            Dim iLoop As Long = 0
            ' Walks up the visual tree from the text box to the first DatePicker. It stops at the
            ' root or after about a hundred levels, and leaves picker Nothing if none is found.
            Do While Not currentVisual Is Nothing

                If TypeOf currentVisual Is DatePicker Then
                    picker = TryCast(currentVisual, DatePicker)
                    Exit Do
                Else
                    If iLoop > 100 Then
                        Exit Do
                    End If
                End If
                currentVisual = TryCast(VisualTreeHelper.GetParent(currentVisual), Visual)
                iLoop += 1
            Loop
        Catch ex As Exception

        End Try
        If picker Is Nothing Then Exit Sub

        ' Any picker not named DatePicker_From is treated as the Until picker. Both labels go back
        ' to their default text and colour before a new check.
        If picker.Name = "DatePicker_From" Then
            Me.lblDate_From.Foreground = SystemColors.ControlTextBrush
            Me.lblDate_From.Content = "Datum vanaf"
        Else
            Me.lblDate_Until.Foreground = SystemColors.ControlTextBrush
            Me.lblDate_Until.Content = "Datum tot en met"
        End If

        If sActualText = String.Empty Then
            ' Clearing picker.Text raises change events, which the flag mutes. The flag is cleared
            ' again straight after the assignment.
            m_bIsLoading = True : picker.Text = String.Empty : m_bIsLoading = False
            Exit Sub
        End If

        Dim sDateFormat As String = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern
        Dim dt As New Date
        Try
            ' A partial date is only checked character by character: digits, the culture
            ' separator, "/" and "-" are allowed. The first other character, such as the 'a' in
            ' "12a", raises a validation error and ends the scan.
            If sActualText.Length < 8 Then
                If picker.Name = "DatePicker_From" Then
                    Me.lblDate_From.Content = "Datum vanaf aanvullen"
                Else
                    Me.lblDate_Until.Content = "Datum tot aanvullen"
                End If
                For ipos As Integer = 0 To sActualText.Length - 1
                    If Not IsNumeric(sActualText.Substring(ipos, 1)) Then
                        If sActualText.Substring(ipos, 1) <> System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.DateSeparator AndAlso sActualText.Substring(ipos, 1) <> "/" AndAlso sActualText.Substring(ipos, 1) <> "-" Then
                            Dim evt As New DatePickerDateValidationErrorEventArgs(New FormatException(String.Format("Ongeldige datum '{0}'", sActualText)), sActualText)
                            If picker.Name = "DatePicker_From" Then
                                DatePicker_From_DateValidationError(sender, evt)
                            Else
                                DatePicker_Until_DateValidationError(sender, evt)
                            End If
                            Exit For

                        End If
                    End If
                Next
            ElseIf sActualText.Length > 7 Then
                ' The culture separator, "/" and "-" share one found flag. After the first
                ' separator, a later one is accepted only if exactly five characters remain, that
                ' is a separator and a four-digit year. In "1-2-2024" the second "-" leaves
                ' "-2024" and passes. In "1-12-202" it leaves "-202", so the sub exits, waiting
                ' for more input without committing.
                If sActualText.Length < 10 Then
                    If picker.Name = "DatePicker_From" Then
                        Me.lblDate_From.Content = "Datum vanaf aanvullen"
                    Else
                        Me.lblDate_Until.Content = "Datum tot aanvullen"
                    End If
                    Dim found As Boolean = False
                    For ipos As Integer = 0 To sActualText.Length - 1
                        If Not IsNumeric(sActualText.Substring(ipos, 1)) Then
                            If sActualText.Substring(ipos, 1) = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.DateSeparator Then
                                If Not found Then
                                    found = True
                                Else
                                    If sActualText.Substring(ipos).Length = 5 Then
                                        Continue For
                                    Else
                                        Exit Sub
                                    End If
                                End If
                            ElseIf sActualText.Substring(ipos, 1) = "/" Then
                                If Not found Then
                                    found = True
                                Else
                                    If sActualText.Substring(ipos).Length = 5 Then
                                        Continue For
                                    Else
                                        Exit Sub
                                    End If
                                End If
                            ElseIf sActualText.Substring(ipos, 1) = "-" Then
                                If Not found Then
                                    found = True
                                Else
                                    If sActualText.Substring(ipos).Length = 5 Then
                                        Continue For
                                    Else
                                        Exit Sub
                                    End If
                                End If
                            Else
                                ' After an invalid character the loop ends and control falls
                                ' through to the parsing below, which reports the text again if it
                                ' does not parse.
                                Dim evt As New DatePickerDateValidationErrorEventArgs(New FormatException(String.Format("Ongeldige datum '{0}'", sActualText)), sActualText)
                                If picker.Name = "DatePicker_From" Then
                                    DatePicker_From_DateValidationError(sender, evt)
                                Else
                                    DatePicker_Until_DateValidationError(sender, evt)
                                End If
                                Exit For

                            End If
                        End If

                    Next
                End If
                ' Parses with the current culture and re-formats to the short pattern, so
                ' TryParseExact accepts input typed with another separator. With pattern d-M-yyyy,
                ' "01/02/2024" becomes "1-2-2024".
                If IsDate(sActualText) Then
                    sActualText = Format(CDate(sActualText), sDateFormat)
                End If
                If Date.TryParseExact(sActualText, sDateFormat, System.Threading.Thread.CurrentThread.CurrentCulture, Globalization.DateTimeStyles.None, dt) Then
                    'BugFix <DeterminePeriodToRetrieveData>
                    If dt.Year < Now.Year - 1 Then
                        m_bIsLoading = True
                        sActualText = "1/1/" & (Now.Year - 1).ToString
                        picker.Text = sActualText
                        m_bIsLoading = False
                    End If

                    ' The commit is done under m_bIsLoading so SelectedDateChanged does not run
                    ' again. dt still holds the parsed year, so the red "corrected" label appears
                    ' only when the date was moved forward.
                    If picker.Name = "DatePicker_From" Then
                        m_bIsLoading = True
                        DatePicker_From.SelectedDate = CDate(sActualText)
                        DatePicker_From.DisplayDate = CDate(sActualText)
                        m_bIsLoading = False
                        If dt.Year < Now.Year - 1 Then
                            Me.lblDate_From.Foreground = New SolidColorBrush(Colors.Red)
                            Me.lblDate_From.Content = "Datum vanaf (gecorrigeerd naar 1-1-" & (Now.Year - 1).ToString & ")"
                        Else
                            Me.lblDate_From.Content = "Datum vanaf"
                        End If
                    Else
                        m_bIsLoading = True
                        DatePicker_Until.SelectedDate = CDate(sActualText)
                        DatePicker_Until.DisplayDate = CDate(sActualText)
                        m_bIsLoading = False
                        If dt.Year < Now.Year - 1 Then
                            Me.lblDate_Until.Foreground = New SolidColorBrush(Colors.Red)
                            Me.lblDate_Until.Content = "Datum tot (gecorrigeerd naar 1-1-" & (Now.Year - 1).ToString & ")"
                        Else
                            Me.lblDate_Until.Content = "Datum tot en met"
                        End If
                    End If
                    ' Called here because the muted SelectedDateChanged did not recompute Select.
                    SetEnabled_RibbonTab_Tab_Start_Group_SelectDate_Select()
                Else
                    ' Text of 8 or more characters that does not match the short pattern is
                    ' reported as an invalid date.
                    Dim evt As New DatePickerDateValidationErrorEventArgs(New FormatException(String.Format("Ongeldige datum '{0}'", sActualText)), sActualText)
                    If picker.Name = "DatePicker_From" Then
                        DatePicker_From_DateValidationError(sender, evt)
                    Else
                        DatePicker_Until_DateValidationError(sender, evt)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception while parsing, such as CDate rejecting the text, is reported as an
            ' invalid date on the picker that was found.
            Dim evt As New DatePickerDateValidationErrorEventArgs(New FormatException(String.Format("Ongeldige datum '{0}'", sActualText)), sActualText)
            If Not picker Is Nothing Then
                If picker.Name = "DatePicker_From" Then
                    DatePicker_From_DateValidationError(sender, evt)
                Else
                    DatePicker_Until_DateValidationError(sender, evt)
                End If
            End If

        Finally
            ' Runs on every path that reached this Try, including the early Exit Sub in the
            ' separator check, so the month controls always match the latest text.
            SetEnabled_NextAndPreviousMonth()

        End Try

    End Sub

    ''' <summary>
    ''' When focus leaves an enabled text box, its text is re-formatted to the short pattern and
    ''' passed to ValidateText. CDate throws on empty or unparsable text, and the empty Catch then
    ''' lets focus move on without calling ValidateText.
    ''' </summary>
    Private Sub PART_TextBox_PreviewLostKeyboardFocus(sender As Object, e As Input.KeyboardFocusChangedEventArgs)

        If m_bIsLoading Then Exit Sub
        Try
            Dim tb As TextBox = CType(sender, TextBox)
            If tb.IsEnabled Then

                Dim sValue As String = tb.Text
                Dim sDateFormat As String = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern
                sValue = Format(CDate(sValue), sDateFormat)
                ValidateText(sender, sValue)
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region ' DatePicker


#End Region ' HelperFunctions
End Class
