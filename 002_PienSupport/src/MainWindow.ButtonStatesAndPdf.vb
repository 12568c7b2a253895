' Handles three jobs for the main window: it enables or disables the month-navigation and
' date-selection ribbon buttons from the two date pickers, it reads the registry to find the
' default browser's executable, and it writes a received PDF stream to disk and then opens, prints
' or stores it. The two button-state methods share the pickers, the labels and the select button,
' so their results depend on which one runs last. ToonPDF needs the shared connection `con` and
' `CurrentPatient`, and uses `m_bPdfHasBeenSaved` so that only one Letters row is inserted per
' save.
Imports System.Windows.Media.Animation
Imports System.Diagnostics
Imports System.IO
Imports System.Data.OleDb
Imports System.Data
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports TabDents.PienSupport
Imports TabDents.Security
Imports System.Windows

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Each navigation button is disabled once the shown month reaches its picker's limit. The
    ''' limits are nullable, and in VB a comparison with a Nothing limit yields Nothing, which `If`
    ''' treats as False, so with no limit the button stays enabled.
    ''' </summary>
    Private Sub SetEnabled_NextAndPreviousMonth()
        If DatePicker_From.DisplayDate.Date <= DatePicker_From.DisplayDateStart Then
            BtnMonth_From_Previous.IsEnabled = False
        Else
            BtnMonth_From_Previous.IsEnabled = True
        End If

        If DatePicker_Until.DisplayDate.Date <= DatePicker_Until.DisplayDateStart Then
            BtnMonth_Until_Previous.IsEnabled = False
        Else
            BtnMonth_Until_Previous.IsEnabled = True
        End If

        If DatePicker_From.DisplayDate.Date >= DatePicker_From.DisplayDateEnd Then
            BtnMonth_From_Next.IsEnabled = False
        Else
            BtnMonth_From_Next.IsEnabled = True
        End If

        If DatePicker_Until.DisplayDate.Date >= DatePicker_Until.DisplayDateEnd Then
            BtnMonth_Until_Next.IsEnabled = False
        Else
            BtnMonth_Until_Next.IsEnabled = True
        End If

        ' This only ever disables the select button and never re-enables it; re-enabling is left
        ' to SetEnabled_RibbonTab_Tab_Start_Group_SelectDate_Select. If either SelectedDate is
        ' Nothing, the comparison is Nothing and nothing changes.
        If DatePicker_Until.SelectedDate < DatePicker_From.SelectedDate Then
            RibbonTab_Tab_Start_Group_SelectDate_Select.IsEnabled = False
        End If

    End Sub

    ''' <summary>
    ''' Checks the chosen period, marks a missing or out-of-order date by turning its label red with
    ''' a prompt, builds the group header text, and decides whether Select may be pressed.
    ''' </summary>
    Private Sub SetEnabled_RibbonTab_Tab_Start_Group_SelectDate_Select()
        Dim ReportHeader As String = String.Empty
        Dim Until_Text As String = String.Empty
        ' While loading, labels, header and button state are all left untouched.
        If m_bIsLoading = True Then Exit Sub
        Dim bEnableSelectButton As Boolean = True 'safty first; let SelectButton be enabled <== now set True
        ' Both labels are reset to black first, so a red label from an earlier invalid choice
        ' turns black again once that choice is valid.
        lblDate_Until.Foreground = New Media.SolidColorBrush(Media.Colors.Black)
        lblDate_From.Foreground = New Media.SolidColorBrush(Media.Colors.Black)
        If DatePicker_From.SelectedDate Is Nothing Then
            bEnableSelectButton = False
            ReportHeader = "Kies datum vanaf + "
            lblDate_From.Content = ReportHeader
            lblDate_From.Foreground = New Media.SolidColorBrush(Media.Colors.Red)

            If DatePicker_Until.SelectedDate Is Nothing Then
                ReportHeader = "Gekozen periode 00-00-0000 tot en met 00-00-0000"
                Until_Text = "Kies datum tot + "
                lblDate_Until.Content = Until_Text
                lblDate_Until.Foreground = New Media.SolidColorBrush(Media.Colors.Red)
            Else
                ' The header uses DisplayDate rather than SelectedDate, formatted as a short date,
                ' and uses 00-00-0000 for the missing side.
                ReportHeader = "Gekozen periode 00-00-0000 tot en met " & Format(DatePicker_Until.DisplayDate, "Short Date")
            End If
            Beep()
        Else

            If DatePicker_Until.SelectedDate Is Nothing Then
                bEnableSelectButton = False
                Until_Text = "Kies datum tot + "
                lblDate_Until.Content = Until_Text
                lblDate_Until.Foreground = New Media.SolidColorBrush(Media.Colors.Red)
                ReportHeader = "Gekozen periode " & Format(DatePicker_From.DisplayDate, "Short Date") & " tot en met 00-00-0000"
                Beep()
            Else

                If DatePicker_Until.SelectedDate < DatePicker_From.SelectedDate Then
                    bEnableSelectButton = False
                    Until_Text = "Kies datum tot NA datum vanaf + "
                    lblDate_Until.Content = Until_Text
                    lblDate_Until.Foreground = New Media.SolidColorBrush(Media.Colors.Red)
                    ReportHeader = "Gekozen periode " & Format(DatePicker_From.DisplayDate, "Short Date") & " tot en met " & Format(DatePicker_Until.DisplayDate, "Short Date")
                Else
                    ' True only for one whole calendar month: From on day 1, Until on the last day
                    ' of the same month and year, for example day 1 to day 30 of a 30-day month.
                    ' The header text is the same in both branches; only this branch resets the
                    ' Until label without looking for "gecorr".
                    If DatePicker_From.DisplayDate.Day = 1 And DatePicker_From.DisplayDate.Month = DatePicker_Until.DisplayDate.Month And DatePicker_From.DisplayDate.Year = DatePicker_Until.DisplayDate.Year And DatePicker_Until.DisplayDate.Day = Date.DaysInMonth(DatePicker_Until.DisplayDate.Year, DatePicker_Until.DisplayDate.Month) Then
                        ReportHeader = "Gekozen periode " & Format(DatePicker_From.DisplayDate, "Short Date") & " tot en met " & Format(DatePicker_Until.DisplayDate, "Short Date")
                        Until_Text = "Datum tot en met"
                        lblDate_Until.Content = Until_Text
                    Else
                        ReportHeader = "Gekozen periode " & Format(DatePicker_From.DisplayDate, "Short Date") & " tot en met " & Format(DatePicker_Until.DisplayDate, "Short Date")
                        ' A label whose text contains "gecorr" keeps that text and is shown red
                        ' instead of being reset to "Datum tot en met".
                        If lblDate_Until.Content.ToString.IndexOf("gecorr") > -1 Then
                            lblDate_Until.Foreground = New Media.SolidColorBrush(Media.Colors.Red)
                        Else
                            Until_Text = "Datum tot en met"
                            lblDate_Until.Content = Until_Text
                        End If

                        If lblDate_From.ToString.IndexOf("gecorr") > -1 Then
                            lblDate_From.Foreground = New Media.SolidColorBrush(Media.Colors.Red)
                        End If

                    End If

                End If
            End If

        End If

        ' The order matters: a rendered window disables Select, but a showing policy then
        ' re-enables it, so the policy flag wins.
        If m_bContentRendered Then bEnableSelectButton = False
        If m_bIsPolicyShowing Then bEnableSelectButton = True
        RibbonTab_Tab_Start_Group_SelectDate_Select.IsEnabled = bEnableSelectButton
        RibbonTab_Tab_Start_Group_SelectDate.Header = ReportHeader

    End Sub

    ''' <summary>
    ''' Returns the default browser's executable path in lower case with quotes removed, or the text
    ''' of an error message if both registry lookups fail.
    ''' </summary>
    Friend Function GetDefaultBrowser() As String
        GetDefaultBrowser = String.Empty
        Dim BrowserOpenCommand As String = "\shell\open\command"
        Dim UserChoice As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.htm\UserChoice"
        Dim ProgId As String = "ProgId"
        Dim Browser As String = ""

        'Get the ProgId that corresponds to "Default web browser" in registry
        Dim Quote = ControlChars.Quote              'The double quote, purged from the registered command
        Dim UserChoiceProgId As String = ""
        Dim oKey As RegistryKey = Nothing

        Try
            ' The first attempt reads the per-user ProgId chosen for .htm files, then that
            ' ProgId's shell\open\command default value under HKEY_CLASSES_ROOT.
            Dim oUserChoiceKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(UserChoice, False)
            UserChoiceProgId = CStr(oUserChoiceKey.GetValue(ProgId))
            oUserChoiceKey.Close()
            oKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(UserChoiceProgId & BrowserOpenCommand, False)
            Browser = oKey.GetValue(Nothing).ToString.ToLower.Replace(Quote, "")
            ' Cuts trailing arguments after ".exe"; for example `c:\b\b.exe --single-argument %1`
            ' becomes `c:\b\b.exe`. If ".exe" is absent, LastIndexOf gives -1, so the length is 3
            ' and the first three characters are kept.
            If Not Browser.EndsWith("exe") Then
                Browser = Browser.Substring(0, Browser.LastIndexOf(".exe") + 4)
            End If

        Catch ex As Exception
            Dim log As String
            ' The message is built but not shown; it only becomes the return value if the fallback
            ' below also fails.
            log = String.Format("ERROR: An exception of type: {0} occurred in method: {1} in the following module: {2}", ex.GetType, ex.TargetSite, Me.GetType)
            'try other method
            Try
                ' The fallback reads the command registered for the HTTP protocol.
                oKey = My.Computer.Registry.ClassesRoot.OpenSubKey("HTTP\shell\open\command", False)
                Browser = oKey.GetValue(Nothing).ToString.ToLower.Replace(Quote, "")
                If Not Browser.EndsWith("exe") Then
                    Browser = Browser.Substring(0, Browser.LastIndexOf(".exe") + 4)
                End If

            Catch exOther As Exception
                Browser = log
            End Try

        Finally
            ' Only the classes-root key is closed here; the user-choice key is closed right after
            ' it is read.
            If Not oKey Is Nothing Then
                oKey.Close()
            End If
        End Try

        Return Browser

    End Function

    ''' <summary>
    ''' Writes `recStream` to a new, uniquely numbered PDF file and then acts on `method`. "Open",
    ''' "Print" and "WebApp" launch the file; "Save" stores it for the patient and records it in
    ''' Letters. Returns a Dutch status message for the caller. On every failure it shows a message
    ''' box and returns a "NIET" message instead of throwing.
    ''' </summary>
    Public Function ToonPDF(recStream As System.IO.Stream, method As String) As String
        Dim msg As String = ""
        Dim ActionText As String
        ' Any value other than Open, Save or WebApp is reported as printed.
        If method = "Open" Then
            ActionText = " geopend "
        ElseIf method = "Save" Then
            ActionText = " opgeslagen "
        ElseIf method = "WebApp" Then
            ActionText = " web applicatie gestart "
        Else
            ActionText = " afgedrukt "
        End If
        ' The bitwise test opens the connection only when its state does not include Open.
        If (con.State And ConnectionState.Open) = 0 Then
            Try
                con.Open()
            Catch ex As Exception
                MessageBox.Show("ToonPDF" & " fout: " & ex.Message, "TabDents", MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.Cancel)
                msg = "De verbinding kan niet worden gemaakt. De Pdf is NIET" & ActionText
                Return msg
            End Try
        End If
        Try
            Dim dirinf As DirectoryInfo = Nothing
            Dim NewPdfFileName As String = "Pien Support "

            ' Val turns the patient number into a number for the mask; 123456 formats as "(1)
            ' 2345-6", because the leading # shows nothing when there is no digit for it. The file
            ' name then gets today's date as year-month-day with two-digit month and day.
            NewPdfFileName += FilteredFileName(Format(Val(CurrentPatient.Nummer), "(#0) 0000-0"))
            NewPdfFileName += " "
            NewPdfFileName += Today.Year.ToString
            NewPdfFileName += "-"
            NewPdfFileName += Format(Today.Month, "00")
            NewPdfFileName += "-"
            NewPdfFileName += Format(Today.Day, "00")

            Dim strNewFileFullPath As String = String.Empty
            Dim strPdfFileExt As String = ".pdf"
            Dim i As Integer = 0

            If method = "Save" Then '==> Store PDF in PatientDir and add record to DB-Letters
                dirinf = Directory.CreateDirectory(GetCurrentPath)
                ' If a folder named "0" exists under the current path, the file goes into a
                ' per-patient folder that is created if needed. Otherwise it goes into an existing
                ' patient folder, or into the current path itself.
                If Dir(GetCurrentPath & "\" & "0", FileAttribute.Directory) <> "" Then
                    dirinf = Directory.CreateDirectory(GetCurrentPath & CurrentPatient.PatientNr & "\")
                    ' Tries suffixes _1, _2, … until Dir finds no file with that name, so existing
                    ' PDFs are never overwritten.
                    Do
                        i += 1
                        strNewFileFullPath = dirinf.FullName & NewPdfFileName & "_" & i.ToString & strPdfFileExt
                    Loop While Dir(strNewFileFullPath, FileAttribute.Normal) <> ""
                Else
                    If Dir(GetCurrentPath & "\" & CurrentPatient.PatientNr, FileAttribute.Directory) <> "" Then
                        Do
                            i += 1
                            strNewFileFullPath = dirinf.FullName & CurrentPatient.PatientNr & "\" & NewPdfFileName & "_" & i.ToString & strPdfFileExt
                        Loop While Dir(strNewFileFullPath, FileAttribute.Normal) <> ""
                    Else
                        Do
                            i += 1
                            strNewFileFullPath = dirinf.FullName & NewPdfFileName & "_" & i.ToString & strPdfFileExt
                        Loop While Dir(strNewFileFullPath, FileAttribute.Normal) <> ""
                    End If

                End If

            Else 'Open; Print
                ' Open, Print and WebApp write to the user's temporary folder instead of the
                ' patient folder.
                dirinf = Directory.CreateDirectory(UserProfile_AppData_Directory_Temp)
                Do
                    i += 1
                    strNewFileFullPath = dirinf.FullName & NewPdfFileName & "_" & i.ToString & strPdfFileExt
                Loop While Dir(strNewFileFullPath, FileAttribute.Normal) <> ""
            End If


            'Create file in patientdirectory to save pdf for the current patient
            Try
                Using fs As FileStream = File.Create(strNewFileFullPath)
                    ' VB arrays are declared by upper bound, so this buffer holds 4097 bytes. The
                    ' loop copies until Read returns 0, and that last Write writes nothing.
                    Dim chunk(4096) As Byte
                    Dim bytesread As Integer = 0
                    Do
                        bytesread = recStream.Read(chunk, 0, chunk.Length)
                        fs.Write(chunk, 0, bytesread)
                    Loop Until bytesread = 0
                    fs.Close()
                End Using 'doet close en dispose

                ' The action runs only if the written file can be found again.
                If Dir(strNewFileFullPath, FileAttribute.Normal) <> "" Then

                    Try

                        If method = "Open" Then

                            Process.Start(strNewFileFullPath)
                            msg = "De Pdf wordt in de eigen browser (in een apart venster) getoond"
                        ElseIf method = "Save" Then
                            '==> Store PDF in PatientDir and add record to DB-Letters
                            If Not m_bPdfHasBeenSaved Then
                                Dim strCommand As String = String.Empty
                                strCommand = "INSERT INTO Letters(Patient_ID, Letters_URL)"
                                strCommand += "VALUES (?, ?)"
                                Dim cmd As New OleDbCommand(strCommand, con)
                                cmd.Parameters.AddWithValue("@Patient_ID", CurrentPatient.Nummer)
                                ' Dir returns only the file name, so Letters_URL stores the name
                                ' without its folder. The OleDb parameters are matched by position
                                ' to the two `?` placeholders, not by their names.
                                cmd.Parameters.AddWithValue("@Letters_URL", Dir(strNewFileFullPath, FileAttribute.Normal))
                                cmd.ExecuteNonQuery()
                                msg = "De Pdf is door TabDents in de patiëntenmap opgeslagen"
                                m_bPdfHasBeenSaved = True
                            End If

                        ElseIf method = "Print" Then
                            Process.Start(strNewFileFullPath)
                            msg = "De Pdf staat in een ander venster en kan via de reader worden afgedrukt"
                        ElseIf method = "WebApp" Then
                            Process.Start(strNewFileFullPath)
                            msg = "De web applicatie staat in een ander venster en kan via de reader worden afgedrukt"
                        End If
                    Catch excOleDb As OleDbException
                        MessageBox.Show("ToonPDF OleDbException" & ": " & excOleDb.Message, "TabDents", MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.Cancel)
                        msg = "De Pdf is NIET" & ActionText
                        Return msg
                    Catch ex As Exception
                        MessageBox.Show("ToonPDF" & " fout: " & ex.Message, "TabDents", MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.Cancel)
                        msg = "De PDF is NIET" & ActionText
                        Return msg
                    End Try
                End If
            Catch ex As Exception
                MsgBox("Het opslaan van de PDF is mislukt:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "TabDents")
                msg = "De Pdf is NIET" & ActionText
                Return msg
            End Try


        Catch ex As Exception
            MsgBox("PienPDF: Het ophalen van de PDF is mislukt:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "TabDents")
            msg = "De Pdf is NIET" & ActionText
        End Try
        Return msg
    End Function
End Class
