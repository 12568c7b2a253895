' Loads the current patient from the practice database into the main window and passes the result
' to the Pien Support page. ResetData_PatientAsync first clears the patient labels and disables
' the PDF and policy commands. It then reads one patient row to fill the labels, the photo and
' CurrentPatient, and reads CurrentVerzekeringen from the RemarksCOV text. Next it reads that
' patient's treatment items since 1 January of the previous year and groups them by treatment into
' CurrentPlannen. These shared fields are filled before ShowPien is called, and the URLPien it
' yields is shown in WebView2, the older WebBrowser control or the user's own browser, in that
' order of preference. Both queries use the shared connection con and are written in two SQL
' dialects, chosen by IsSQLServer.
Imports System.IO
Imports Microsoft.Win32
Imports System.Net.Mail
Imports System.Windows.Markup
Imports System.Windows.Controls.WebBrowser
Imports TabDents.PienSupport.Request
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Documents
Imports System.Windows.Automation
Imports TabDents.PienSupport.Browser
Imports System.Data.Common
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Web.WebView2.Core


Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Methods"


    ''' <summary>
    ''' Rebuilds every patient-dependent part of the window for m_strPatientNumber. PolicyOnly
    ''' forces the policy page instead of the estimate page. When DateUsed is not Nothing (the
    ''' default DateTime), only unfinished treatments dated exactly that day are kept; otherwise the
    ''' DatePicker_From to DatePicker_Until range applies. Database and browser failures are
    ''' reported with MsgBox or red status text rather than passed to the caller.
    ''' </summary>
    Friend Async Function ResetData_PatientAsync(ByVal PolicyOnly As Boolean, ByVal DateUsed As DateTime) As Task
        Dim strPatientNr As String
        Dim dateDateFrom As DateTime
        Dim dateDateUntil As DateTime

        ' The patient number and date range are captured before any UI is reset. The range is used
        ' only for unfinished treatments, and only when DateUsed is Nothing.
        strPatientNr = m_strPatientNumber.Trim
        dateDateFrom = DatePicker_From.SelectedDate
        dateDateUntil = DatePicker_Until.SelectedDate

        ' The status bar shows the browser as opening, with the window_explorer icon. The display
        ' section further down replaces this with the browser that was actually used.
        lblStatusBar_Browser.Visibility = System.Windows.Visibility.Visible
        lblStatusBar_Browser.Content = "Browser: openen..."
        imgStatusbar_BrowserStatus.Source = New BitmapImage(New Uri("Images/window_explorer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
        imgStatusbar_BrowserStatus.Visibility = System.Windows.Visibility.Visible

        ' Every patient label is cleared and the PDF, web-app and policy commands are disabled
        ' before any check. An invalid number or a failed read therefore leaves no data of a
        ' previous patient on screen and nothing enabled that acts on it.
        lblGeboortedatum.Text = ""
        lblGeboortedatum_Value.Text = ""
        lblAanschrijfnaam.Text = ""
        lblPatient.Text = ""
        lblPatientnummer.Text = ""
        ' These texts remain when the number is invalid. A successful read replaces lblLoading
        ' with the patient line, but replaces lblCOVCheck only when RemarksCOV holds a peildatum.
        lblCOVCheck.Text = " Patiënt niet bepaald"
        lblLoading.Content = "Geen geldig patiëntnummer bij opstarten"
        RibbonTab_Tab_Start_Group_Pdf_RibbonButton_Save.IsEnabled = False
        RibbonTab_Tab_Start_Group_Pdf_RibbonButton_Print.IsEnabled = False
        RibbonTab_Tab_Start_Group_Pdf_RibbonButton_WebApp.IsEnabled = False
        RibbonApplicationMenuMenuItem_WebApp.IsEnabled = False
        RibbonApplicationMenuMenuItem_Print.IsEnabled = False
        RibbonApplicationMenuMenuItem_WebApp.IsEnabled = False
        RibbonApplicationMenuMenuItem_Save.IsEnabled = False
        lblEstimatePresent.Visibility = System.Windows.Visibility.Hidden
        lblEstimatePresent.Content = ""
        ' The policy command stays disabled until ShowPien has returned without a message.
        RibbonTab_Tab_Start_Group_Policy_Policy.IsEnabled = False
        lblLoading.Foreground = New SolidColorBrush(Colors.Black)

        ' Val reads the leading number of the text and gives 0 for empty or non-numeric text. So
        ' '' or 'abc' ends the method here with only a message, while '12345' continues. This exit
        ' comes before the progress bar is shown and outside every Try block.
        If Val(strPatientNr) = 0 Then
            MsgBox("Geen geldig patiëntnummer bij opstarten", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
            Exit Function
        Else
            Dim StartTime As Date
            Dim oCmd As OleDbCommand
            Dim sSql_Patient As String

            ' This query reads the patient row, with a single positional ? for Patient_ID.
            sSql_Patient = "SELECT "
            sSql_Patient &= "Card_Number, "
            sSql_Patient &= "Patient_ID, "
            sSql_Patient &= "BirthDate, "
            sSql_Patient &= "Gender_ID, "
            sSql_Patient &= "Initials, "
            sSql_Patient &= "FirstName, "
            sSql_Patient &= "FirstName_Use_ID, "
            sSql_Patient &= "LastName, "
            sSql_Patient &= "LastName_Partner, "
            sSql_Patient &= "LastName_Order_ID, "
            sSql_Patient &= "Address, "
            sSql_Patient &= "PostalCode, "
            sSql_Patient &= "City, "
            sSql_Patient &= "Invoice_Sofi_Number, "
            sSql_Patient &= "InsuranceName_ID, "
            sSql_Patient &= "InsuranceNumber, "
            sSql_Patient &= "InsuranceExtra_ID, "
            sSql_Patient &= "InsuranceNameExtra_ID, "
            sSql_Patient &= "LastDateCOV, "
            sSql_Patient &= "Photo_Enface, "
            sSql_Patient &= "RemarksCOV "
            sSql_Patient &= "FROM Patient "
            sSql_Patient &= "WHERE Patient_ID = "
            sSql_Patient &= "?"
            ' StartTime is the reference for the elapsed time shown in the retry status text and
            ' in the final failure message.
            StartTime = DateTime.Now
            ' These are parallel arrays holding one slot per buffered treatment item, all indexed
            ' together by iCounter in the treatment loop. They stay Nothing until they are sized
            ' just before that loop.
            Dim strPatientPage_Code() As String = Nothing

            ' hulpvariabelen
            Dim strPatientPage_Voorloopcode() As String = Nothing
            Dim strPatientPage_Element() As String = Nothing
            Dim dubPatientPage_Techniek() As Double = Nothing
            Dim intPatientPage_TariffPrivateID() As Integer = Nothing
            Dim iPatientPage_KerenOrElementSurfaces() As Integer = Nothing
            Dim intPatientPage_ItemID() As Integer = Nothing
            Dim i_Kaak() As Integer = Nothing
            Dim blnPatientPage_Machtiging() As Boolean = Nothing
            Dim strPatientPage_AGB() As String = Nothing
            ' strPhoto_Enface and strPhoto_Gender are set for each patient row. After the read
            ' they decide between the stored photo and a gender icon.
            Dim strPhoto_Enface As String = String.Empty
            Dim strPhoto_Gender As String = String.Empty
            ' bIsLeeftijdMinder18 is set from the birth date and decides whether the leading code
            ' '014' is used in the treatment loop.
            Dim bIsLeeftijdMinder18 As Boolean = False

            ' patient
            lblLoading.Content = "Patiëntgegevens opvragen..."
            lblStatusbar_CurrentStatus.Content = "Database openen... stap 1"
            ProgressBar.Visibility = System.Windows.Visibility.Visible
            ProgressBar.IsIndeterminate = True
            ProgressBar.Width = 150

            ' ErrorText collects failure markers. Any non-empty value at the end, even a single
            ' space, turns the final status red.
            Dim ErrorText As String
            ErrorText = String.Empty
            Try
                ' open DB
                If (con.State And ConnectionState.Open) = False Then
                    con.Open()
                End If
            Catch ex As OleDbException
                MsgBox("ResetData_Patient OleDbException fout 1:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
            Catch ex As Exception
                MsgBox("ResetData_Patient fout 1:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
                lblLoading.Content = "Patiëntgegevens opvragen... niet geslaagd."
            End Try

            ' CurrentPlannen is emptied and set to Nothing before the treatments are read. If that
            ' read fails it stays Nothing, and the display code falls back to the policy page.
            ' Clear empties the list object itself, so any other reference to that list also sees
            ' it empty.
            If CurrentPlannen IsNot Nothing Then
                CurrentPlannen.Clear()
                CurrentPlannen = Nothing
            End If
            ' iPlanId numbers plans from 1 in the order treatments are met, counting treatments
            ' whose plan is later dropped for having no Behandelingen. For example, if the first
            ' treatment yields nothing and the second does, the list holds one plan with Id 2.
            Dim lstRequest_Plannen As New List(Of Plan)
            Dim request_Plan As Plan = Nothing
            Dim iPlanId As Integer = 1
            ' reader is declared here so that each Finally below can close it, whatever point the
            ' read reached.
            Dim reader As OleDbDataReader = Nothing

            Try
                Dim i_iIndex As Integer

                lblStatusbar_CurrentStatus.Content = "Database openen... stap 2"
                lblStatusbar_CurrentStatus.Content = "Database openen... stap 3"
                oCmd = New OleDbCommand(sSql_Patient, con)
                ' OleDb binds ? parameters by position, not by name, so this single parameter
                ' fills the single ? in the query. CInt(Val(...)) turns the number text into an
                ' Integer; a value too large for Integer makes CInt throw, and the outer Catch
                ' reports it.
                oCmd.Parameters.AddWithValue("@Patient_ID", CInt(Val(strPatientNr)))
                lblStatusbar_CurrentStatus.Content = "Database openen... stap connectie"

                ' On SQL Server the open is retried after an OleDbException; the loop ends after
                ' the fourth failed attempt, or at once after any other exception. Each retry adds
                ' to ErrorText, a later successful open clears it, and the Finally block reports
                ' any non-empty ErrorText as a failure.
                If IsSQLServer Then
                    i_iIndex = 0
                    Do While True
                        ' The wait cursor set here is cleared by the Finally blocks at the end of
                        ' the method.
                        Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                        Try
                            If (oCmd.Connection.State And ConnectionState.Open) = False Then
                                oCmd.Connection.Open()
                            End If
                            ' Success is checked again after Open and clears ErrorText, so earlier
                            ' retry markers do not make a run that later succeeded look failed.
                            If (oCmd.Connection.State And ConnectionState.Open) <> False Then
                                ErrorText = String.Empty
                                Exit Do
                            End If
                        Catch ex As OleDbException
                            i_iIndex += 1
                            ErrorText &= " retry" & i_iIndex.ToString
                            If (oCmd.Connection.State And ConnectionState.Open) <> False Then
                                oCmd.Connection.Close()
                            End If
                            If i_iIndex > 3 Then
                                Exit Do
                            End If
                            ' For example, a second failure 12 seconds after the start shows 'time
                            ' out 00:00:12. [retry 2]'.
                            Dim ts As TimeSpan = DateTime.Now - StartTime
                            lblStatusbar_CurrentStatus.Content = "Database openen... stap connectie" & " - time out " & ts.ToString("hh':'mm':'ss") & ". " & "[retry " & i_iIndex.ToString.Trim & "]"
                        Catch ex As Exception
                            ' Any non-OleDb failure leaves the loop at once without adding to
                            ' ErrorText. The open-state check below then decides whether the
                            ' queries run.
                            MsgBox("De TabDents database kan niet worden geopend." & Environment.NewLine & ex.Message, MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
                            Exit Do
                        End Try
                    Loop
                Else
                    ' Without SQL Server there is a single attempt, and an exception goes to the
                    ' outer Catch, which reports it as fout 2.
                    If (oCmd.Connection.State And ConnectionState.Open) = False Then
                        oCmd.Connection.Open()
                    End If
                End If

                ' Both queries run only on an open connection; otherwise the Else branch at the
                ' end marks the run as failed.
                If (oCmd.Connection.State And ConnectionState.Open) <> False Then
                    lblStatusbar_CurrentStatus.Content = "Database openen... verzekeringen"

                    ' The loop takes every row returned. If several came back, strLine collects
                    ' all of them, while the labels, photo, gender and CurrentPatient end up with
                    ' the last row's values.
                    reader = oCmd.ExecuteReader(CommandBehavior.Default)
                    Dim strLine As String = String.Empty
                    Dim strLineNaam As String = String.Empty
                    Dim strRemarksCOV As String = String.Empty
                    Do While reader.Read()
                        lblStatusbar_CurrentStatus.Content = "Database openen... stap 6"
                        ' Format pads Patient_ID to the seven digit places of the pattern, so
                        ' 12345 becomes '(00) 1234-5' and 1234567 becomes '(12) 3456-7'.
                        strLine &= Format(reader.Item("Patient_ID"), "(00) 0000-0")
                        lblPatient.Text = " Patiëntnummer: "
                        lblPatientnummer.Text = Format(reader.Item("Patient_ID"), "(00) 0000-0")
                        ' Only Gender_ID '1' counts as [M]. Any other value, including an empty
                        ' one, is shown as [V] and later selects the female icon.
                        If reader.Item("Gender_ID").ToString = "1" Then
                            strLine &= " [M] "
                            strLineNaam = " [M] "
                            strPhoto_Gender = "[M]"
                        Else
                            strLine &= " [V] "
                            strLineNaam = " [V] "
                            strPhoto_Gender = "[V]"
                        End If
                        strLine &= reader.Item("Initials").ToString
                        strLineNaam &= reader.Item("Initials").ToString
                        strLineNaam &= " "
                        strLine &= " "
                        ' strHulp first joins both surnames only to test whether either is
                        ' present. When one is, LastName_Order_ID picks the form: 2 gives the
                        ' partner name, 3 gives partner-hyphen-own, 4 gives own-hyphen-partner,
                        ' and any other value gives the own name. Each part goes through
                        ' PlacePreFixInFront and Trim before joining.
                        Dim strHulp As String = reader.Item("LastName").ToString
                        strHulp &= Trim(reader.Item("LastName_Partner").ToString & "")
                        If strHulp <> "" Then
                            If reader.Item("LastName_Order_ID").ToString = "2" Then
                                strHulp = Trim(PlacePreFixInFront(reader.Item("LastName_Partner").ToString & ""))
                            Else
                                If reader.Item("LastName_Order_ID").ToString = "3" Then
                                    strHulp = Trim(PlacePreFixInFront(reader.Item("LastName_Partner").ToString & "")) & "-" & Trim(PlacePreFixInFront(reader.Item("LastName").ToString & ""))
                                Else
                                    If reader.Item("LastName_Order_ID").ToString = "4" Then
                                        strHulp = Trim(PlacePreFixInFront(reader.Item("LastName").ToString & "")) & "-" & Trim(PlacePreFixInFront(reader.Item("LastName_Partner").ToString & ""))
                                    Else
                                        strHulp = Trim(PlacePreFixInFront(reader.Item("LastName").ToString & ""))
                                    End If
                                End If
                            End If
                        Else
                            strHulp = Trim(PlacePreFixInFront(reader.Item("LastName").ToString & ""))
                        End If
                        lblGeboortedatum.Text = " Geboortedatum:"
                        lblGeboortedatum_Value.Text = Format(reader.Item("BirthDate"), "dd/MM/yyyy")
                        strLineNaam &= strHulp
                        lblAanschrijfnaam.Text = strLineNaam
                        ' Photo_Enface holds a file name that is later appended to
                        ' GetCurrentPath_Photos.
                        strPhoto_Enface = reader.Item("Photo_Enface").ToString.Trim
                        Dim strPhoto_Card_Number As String = Format(reader.Item("Patient_ID"), "(00) 0000-0")
                        strLine &= strHulp
                        strLine &= "   ("
                        strLine &= Format(reader.Item("BirthDate"), "dd/MM/yyyy")
                        strLine &= ")"
                        strLine &= Environment.NewLine
                        ' DateDiff with 'd' counts whole days from the birth date to now. The flag
                        ' is set when fewer than 6570 days lie between them: a birth date 6000
                        ' days ago sets it, and one 7000 days ago does not.
                        bIsLeeftijdMinder18 = (DateDiff("d", reader.Item("BirthDate"), Date.Now) < 6570)
                        strRemarksCOV = reader.Item("RemarksCOV").ToString.Trim
                        Dim strInsuranceLine As String = String.Empty
                        Dim strPakket As String = String.Empty
                        Dim strLabelCode As String = String.Empty
                        Dim strVerzekerdenummer As String = String.Empty
                        Dim i As Integer
                        Dim j As Integer

                        ' ToUpper makes the search case-insensitive. The date is the 10 characters
                        ' starting 11 after the marker's start, that is, after the 10-character
                        ' 'PEILDATUM:' and one separator; if fewer characters follow, Substring
                        ' throws and the outer Catch reports it. When the marker is absent,
                        ' CurrentVerzekeringen is not assigned and keeps whatever it held before
                        ' this call.
                        j = strRemarksCOV.ToUpper().IndexOf("PEILDATUM:")
                        If j > -1 Then
                            ' heeft een peildatum verzekeringsrecht
                            strLine &= "Laatste peildatum verzekeringsrecht: "
                            strLine &= strRemarksCOV.Substring(j + 11, 10)
                            lblCOVCheck.Text = " Laatste peildatum verzekeringsrecht: " & strRemarksCOV.Substring(j + 11, 10)
                            Dim lstRequest_Verzekeringen As New List(Of Verzekering)
                            ' zoek verzekeringen in peildatum verzekeringsrecht (REMARKSCOV)
                            Dim strKnownInsuranceList() As String
                            ' RemarksCOV is split into lines, and the loop starts at index 1. The
                            ' text before the first line break is therefore never parsed as an
                            ' insurance line, and a text without line breaks gives an empty list.
                            strKnownInsuranceList = strRemarksCOV.Split(Environment.NewLine)
                            For i = 1 To UBound(strKnownInsuranceList)
                                strInsuranceLine = strKnownInsuranceList(i).Trim()
                                ' strLabelCode starts as a single space and is never left empty,
                                ' so each Verzekering gets at least ' '.
                                strLabelCode = " "
                                ' With 'labelcode:' present, the code is the text after the marker
                                ' up to the first '(', with the character just before '(' dropped
                                ' and the rest trimmed, so 'labelcode: ABC (x)' gives 'ABC'.
                                ' Without a '(' the code falls back to a space.
                                j = strInsuranceLine.ToLower.IndexOf("labelcode:")
                                If j > -1 Then
                                    j += 10
                                    strLabelCode = strInsuranceLine.Substring(j).Trim
                                    j = strLabelCode.ToUpper.IndexOf("(")
                                    If j > -1 Then
                                        strLabelCode = strLabelCode.Substring(0, j - 1).Trim
                                    Else
                                        strLabelCode = " "
                                    End If
                                Else
                                    ' Without the marker, the text between the first '(' and the
                                    ' first ')' is used, so 'Name (XY12) ...' gives 'XY12'. With
                                    ' no '(' the space stays.
                                    j = strInsuranceLine.ToUpper.IndexOf("(")
                                    If j >= 0 Then
                                        Dim k = strInsuranceLine.ToUpper.IndexOf(")")
                                        If k >= 0 Then
                                            strLabelCode = strInsuranceLine.Substring(j + 1, k - j - 1)
                                        Else
                                            strLabelCode = " "
                                        End If
                                    End If
                                End If
                                If strLabelCode = "" Then
                                    strLabelCode = " "
                                End If
                                ' Only lines with 'PAKKET:' are considered. The package is the
                                ' rest of the line from 8 characters after the marker, with each
                                ' '~' turned into a space. The insured number is what Val reads
                                ' from 4 characters after 'NR.', so 'NR. 123456789 UZOVI: ...'
                                ' gives '123456789'.
                                j = strInsuranceLine.ToUpper.IndexOf("PAKKET:")
                                If j > -1 Then
                                    strPakket = strInsuranceLine.Substring(j + 8)
                                    strPakket = Replace(strPakket, "~", " ")
                                    j = strInsuranceLine.ToUpper.IndexOf("NR.")
                                    strVerzekerdenummer = CStr(Val(strInsuranceLine.Substring(j + 4))).Trim
                                    j = strInsuranceLine.ToUpper.IndexOf("UZOVI:")
                                    ' A Verzekering is added only when the line also has 'UZOVI:',
                                    ' and the Uzovi value is the 4 characters after that marker
                                    ' and one separator. Each entry gets fixed dates: StartDatum
                                    ' is 1 January of the previous year as a '1/1/yyyy' string,
                                    ' and EindDatum is one year after today.
                                    If j > -1 Then
                                        lstRequest_Verzekeringen.Add(New Verzekering With {
                                        .EindDatum = Today.AddYears(1),
                                        .PakketCode = strPakket,
                                        .StartDatum = "1/1/" & (Today.Year - 1).ToString,
                                        .Type = "",
                                        .LabelCode = strLabelCode,
                                        .Verzekerdenummer = strVerzekerdenummer,
                                        .Uzovi = strInsuranceLine.Substring(j + 7, 4)
                                    })
                                    End If
                                End If
                            Next
                            ' The list replaces CurrentVerzekeringen even when no line qualified,
                            ' so a patient with a peildatum but no usable lines ends with an empty
                            ' list.
                            CurrentVerzekeringen = lstRequest_Verzekeringen
                        End If
                        ' patiënt
                        lblStatusbar_CurrentStatus.Content = "Database openen... patiëntgegevens"
                        ' A new Patient is built for each row read. PdfPath is GetCurrentPath
                        ' without its last character, so a path that ends in a separator loses
                        ' that separator.
                        CurrentPatient = New Patient With {
                            .GeboorteDatum = reader.Item("BirthDate"),
                            .PatientNr = reader.Item("Card_Number").ToString,
                            .Nummer = reader.Item("Patient_ID").ToString,
                            .PdfPath = GetCurrentPath.Substring(0, GetCurrentPath.Length - 1)
                        }
                    Loop
                    reader.Close()

                    ' An empty strLine means no patient row was read. The single space added to
                    ' ErrorText is enough for the Finally block to show the failure, while the
                    ' treatment query below still runs.
                    If strLine = String.Empty Then
                        lblLoading.Content = "Patiëntgegevens opvragen... niet geslaagd." & Environment.NewLine & "Klik op 'Website verversen'."
                        ErrorText &= " "
                    Else
                        lblLoading.Content = strLine
                        If strPhoto_Enface <> "" Then
                            Try
                                ' A photo that cannot be loaded, such as a missing file or an
                                ' invalid path, is caught, and the ribbon keeps the images it
                                ' already had. The gender icons are used only when Photo_Enface is
                                ' empty.
                                strPhoto_Enface = GetCurrentPath_Photos & strPhoto_Enface
                                RibbonTab_Tab_Start_Group_Patient_Image_Gender.Source = New BitmapImage(New Uri(strPhoto_Enface))
                                RibbonTab_Tab_Start_Group_Patient.SmallImageSource = New BitmapImage(New Uri(strPhoto_Enface))
                                RibbonTab_Tab_Start_Group_Patient.LargeImageSource = New BitmapImage(New Uri(strPhoto_Enface))
                            Catch ex As Exception
                                strPhoto_Enface = ""
                            End Try
                        Else
                            ' The icons come from the relative Images folder and use the
                            ' size-suffix fields: the large suffix for the small image, and the
                            ' extra-large one for the other two images.
                            If strPhoto_Gender = "[M]" Then
                                RibbonTab_Tab_Start_Group_Patient.LargeImageSource = New BitmapImage(New Uri("Images/businessperson2_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))
                                RibbonTab_Tab_Start_Group_Patient.SmallImageSource = New BitmapImage(New Uri("Images/businessperson2_" & m_strLargeImageSource & ".png", UriKind.Relative))
                                RibbonTab_Tab_Start_Group_Patient_Image_Gender.Source = New BitmapImage(New Uri("Images/businessperson2_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))
                            Else
                                RibbonTab_Tab_Start_Group_Patient.LargeImageSource = New BitmapImage(New Uri("Images/businesswoman_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))
                                RibbonTab_Tab_Start_Group_Patient.SmallImageSource = New BitmapImage(New Uri("Images/businesswoman_" & m_strLargeImageSource & ".png", UriKind.Relative))
                                RibbonTab_Tab_Start_Group_Patient_Image_Gender.Source = New BitmapImage(New Uri("Images/businesswoman_" & m_strExtraLargeImageSource & ".png", UriKind.Relative))
                            End If
                        End If
                    End If

                    ' begroting en behandelingen
                    lblStatusbar_CurrentStatus.Content = "Database openen... begroting en behandelingen"
                    ' This query returns one row per item of this patient's treatments. The two
                    ' dialects differ in syntax: the non-SQL Server form uses \ and MOD and
                    ' returns the code as Tariffcode_Dutch, while SQL Server uses / and % and
                    ' aliases the code as Code. That is why the loop reads a different column name
                    ' for each dialect.
                    sSql_Patient = "SELECT "
                    If IsSQLServer = False Then
                        sSql_Patient &= "TariffPrivate.Tariffcode_Dutch, "
                        ' AmountElementSurfaces packs several numbers into its decimal digits. For
                        ' 24612345, Keren is 24612345 \ 10000000 = 2, Element is (24612345 \
                        ' 100000) MOD 100 = 46, and the loop later takes 24612345 Mod 100000 =
                        ' 12345 for UPT2Code. FORMAT with '##' shows zero as an empty string.
                        sSql_Patient &= "IIF((Item.AmountElementSurfaces < 0), FORMAT((ABS(Item.AmountElementSurfaces \ 100000) MOD 100), '##') & ' - X', FORMAT(((Item.AmountElementSurfaces \ 100000) MOD 100), '##')) AS Element, "
                        sSql_Patient &= "FORMAT((ABS(Item.AmountElementSurfaces) \ 10000000), '##') AS Keren, "
                    Else
                        sSql_Patient &= "TariffPrivate.Tariffcode_Dutch AS Code, "
                        sSql_Patient &= "IIF((Item.AmountElementSurfaces < 0), FORMAT((ABS(Item.AmountElementSurfaces / 100000) % 100), '## - X') , FORMAT(((Item.AmountElementSurfaces / 100000) % 100), '##')) AS Element, "
                        sSql_Patient &= "FORMAT((ABS(Item.AmountElementSurfaces) / 10000000), '##') AS Keren, "
                    End If
                    ' Each item's total of AmountPrivate + AmountInsurance goes into exactly one
                    ' of Honorarium and Techniek, split on Item.TariffPrivate_ID. Below 32703 it
                    ' goes into Honorarium, above 32702 into Techniek, and the other column is 0.
                    sSql_Patient &= "IIF(Item.TariffPrivate_ID < 32703 , Item.AmountPrivate + Item.AmountInsurance, 0) AS Honorarium, "
                    sSql_Patient &= "IIF(Item.TariffPrivate_ID > 32702 , Item.AmountPrivate + Item.AmountInsurance, 0) AS Techniek, "
                    sSql_Patient &= "TariffPrivate.TariffPrivate_ID, "
                    sSql_Patient &= "TariffPrivate.Dental_Location AS Kaak, "
                    sSql_Patient &= "Item.Treatment_ID, "
                    sSql_Patient &= "Item.AmountPrivate, "
                    sSql_Patient &= "Item.AmountInsurance, "
                    sSql_Patient &= "Item.TariffPrivate_ID, "
                    sSql_Patient &= "Item.AmountElementSurfaces AS AmountElementSurfaces, "
                    sSql_Patient &= "TariffPrivate.Authorization_Obliged AS Machtiging, "
                    sSql_Patient &= "Item.ID, "
                    sSql_Patient &= "Treatment.TreatmentDate AS TreatmentDate, "
                    sSql_Patient &= "Treatment.Treatment_ID AS TreatmentID, "
                    sSql_Patient &= "Treatment.InvoicePrivateOnOperator_ID AS InvoicePrivateOnOperator_ID, "
                    sSql_Patient &= "Treatment.InvoicePrivate_ID AS InvoicePrivate_ID, "
                    sSql_Patient &= "LTrim(RTrim(Operator.RetirementCode_PreFix)) + LTRIM(RTRIM(Operator.RetirementCode)) AS AGB "
                    ' Implicit joins link Patient, Treatment, Item, TariffPrivate and Operator.
                    ' Rows are left out if they have an empty tariff code, a zero total, a
                    ' Correction of 2 or more, or an AmountElementSurfaces that is not positive.
                    ' AGB joins the trimmed operator prefix and the trimmed code.
                    sSql_Patient &= "FROM Patient, Treatment, Item, TariffPrivate, Operator "
                    sSql_Patient &= "WHERE Patient.Patient_ID = Treatment.Patient_ID "
                    sSql_Patient &= "And Patient.Patient_ID = ? "
                    sSql_Patient &= "And Operator.Operator_ID = Treatment.Operator_ID "
                    sSql_Patient &= "And Treatment.Treatment_ID = Item.Treatment_ID "
                    sSql_Patient &= "And Patient.Patient_ID = Treatment.Patient_ID "
                    sSql_Patient &= "And Item.TariffPrivate_ID = TariffPrivate.TariffPrivate_ID "
                    sSql_Patient &= "And TariffPrivate.Tariffcode_Dutch <> ''"
                    sSql_Patient &= "And Item.AmountPrivate + Item.AmountInsurance <> 0 "
                    sSql_Patient &= "AND Treatment.Correction < 2 "
                    sSql_Patient &= "AND Item.AmountElementSurfaces > 0 "
                    ' Treatments are read from 1 January of the previous year, written
                    ' month/day/year, with the dialect deciding whether the value is wrapped in #
                    ' or in quotes. The ORDER BY keeps all items of one treatment together, and
                    ' the plan grouping in the loop depends on that.
                    Dim strTreatmentDateFrom As String = Format(New DateTime(Today.Year - 1, 1, 1), "MM/dd/yyyy")

                    If IsSQLServer = False Then
                        sSql_Patient &= "AND Treatment.TreatmentDate >=" & "#" & strTreatmentDateFrom & "# "
                        sSql_Patient &= "ORDER BY Treatment.TreatmentDate ASC, Treatment.Treatment_ID DESC, TariffPrivate.Tariffcode_Dutch ASC, Item.AmountElementSurfaces ASC"
                    Else
                        sSql_Patient &= "AND Treatment.TreatmentDate >='" & strTreatmentDateFrom & "' "
                        sSql_Patient &= "ORDER BY Treatment.TreatmentDate ASC, Treatment.Treatment_ID DESC, TariffPrivate.Tariffcode_Dutch ASC, Item.AmountElementSurfaces ASC"
                    End If
                    ' A new command on the same connection, again with the positional patient
                    ' parameter.
                    oCmd = New OleDbCommand(sSql_Patient, con)
                    oCmd.Parameters.AddWithValue("@Patient_ID", CInt(Val(strPatientNr)))

                    Try
                        If (oCmd.Connection.State And ConnectionState.Open) = False Then
                            oCmd.Connection.Open()
                        End If
                        reader = oCmd.ExecuteReader(CommandBehavior.Default)
                        Dim strAGB As String = String.Empty
                        Dim strCodePlan As String = String.Empty
                        Dim strElement As String = String.Empty
                        Dim dubHonorarium As Double = 0.0
                        Dim dubTechniek As Double = 0.0
                        Dim intKeren As Integer = 0
                        Dim intTariffPrivateID As Integer = 0
                        Dim intItemID As Integer = 0
                        Dim dateTreatmentDateHulp As Date = Now()
                        Dim intDentalLocation As Integer = 0
                        Dim strCodeVoorloop As String = String.Empty
                        Dim blnMachtiging As Boolean = False
                        Dim blnIsDone As Boolean = False
                        Dim iTreatmentStoredID As Long = 0
                        Dim iCounter As Integer = 0
                        Dim strPartOfPlan As String = ""
                        Dim blnAccident As Boolean = False
                        Dim blnTreatmentWasDone As Boolean = False

                        ' Every array starts with one slot. iCounter is always the index of the
                        ' next free slot, so UBound is one past the last filled entry and that
                        ' slot's Techniek amount is 0.
                        ReDim Preserve i_Kaak(iCounter)
                        ReDim Preserve intPatientPage_TariffPrivateID(iCounter)
                        ReDim Preserve intPatientPage_ItemID(iCounter)

                        ReDim Preserve strPatientPage_Voorloopcode(iCounter)
                        ReDim Preserve strPatientPage_Code(iCounter)
                        ReDim Preserve dubPatientPage_Techniek(iCounter)
                        ReDim Preserve strPatientPage_Element(iCounter)
                        ReDim Preserve iPatientPage_KerenOrElementSurfaces(iCounter)
                        ReDim Preserve blnPatientPage_Machtiging(iCounter)
                        ReDim Preserve strPatientPage_AGB(iCounter)

                        While reader.Read()

                            ' A change of TreatmentID closes the previous plan. Before that plan
                            ' is added, each buffered item that still holds a Techniek amount goes
                            ' into it with Honorarium 0 and MaterialCosts in cents, and its amount
                            ' is zeroed so it is never sent twice. At this point blnIsDone,
                            ' strPartOfPlan and dateTreatmentDateHulp still hold the previous
                            ' treatment's last row, and those values are used for the flushed
                            ' items.
                            If (iTreatmentStoredID <> CLng(reader.Item("TreatmentID"))) Then
                                If iTreatmentStoredID > 0 Then
                                    ' add request_plan to list
                                    For iCode = LBound(strPatientPage_Code) To UBound(strPatientPage_Code)
                                        If dubPatientPage_Techniek(iCode) <> 0 Then
                                            request_Plan.Behandelingen.Add(New PlanBehandeling With {
                                    .Code = TariffCode2TrimmedExtendedCode(strPatientPage_Code(iCode)),
                                    .Element = strPatientPage_Element(iCode),
                                    .ItemID = intPatientPage_ItemID(iCode),
                                    .Honorarium = 0,
                                    .Kaak = i_Kaak(iCode),
                                    .Voorloopcode = strPatientPage_Voorloopcode(iCode),
                                    .Machtiging = blnPatientPage_Machtiging(iCode),
                                    .Keren = iPatientPage_KerenOrElementSurfaces(iCode),
                                    .LaboratoryCosts = Nothing,
                                    .MaterialCosts = CInt(dubPatientPage_Techniek(iCode) * 100.0),
                                    .TechnicalCosts = Nothing,
                                    .IsDone = blnIsDone,
                                    .PartOfPlan = strPartOfPlan,
                                    .Accident = blnAccident,
                                    .TreatmentDate = dateTreatmentDateHulp,
                                    .AGB = strPatientPage_AGB(iCode)
                                })
                                            dubPatientPage_Techniek(iCode) = 0
                                        End If
                                    Next
                                    ' A plan is kept only if it received at least one Behandeling,
                                    ' so a fully filtered treatment leaves no plan behind.
                                    If request_Plan.Behandelingen.Count <> 0 Then
                                        lstRequest_Plannen.Add(request_Plan)
                                    End If
                                End If

                                ' StandaardLatenZien is True for a treatment dated on or after 1
                                ' January of the current year, and False for one from the previous
                                ' year.
                                If CDate(reader.Item("TreatmentDate")) < CDate("1/1/" & Year(Now())) Then
                                    blnTreatmentWasDone = False
                                Else
                                    blnTreatmentWasDone = True
                                End If

                                request_Plan = New Plan With {
                                    .Id = iPlanId,
                                    .StandaardLatenZien = blnTreatmentWasDone
                                }

                                iPlanId += 1
                                iTreatmentStoredID = reader.Item("TreatmentID")
                            End If

                            If IsSQLServer = False Then
                                strCodePlan = reader.Item("Tariffcode_Dutch").ToString
                            Else
                                strCodePlan = reader.Item("Code").ToString
                            End If

                            ' C001 to C003 never get a leading code. Other codes containing "002"
                            ' or "003" anywhere get "014" when bIsLeeftijdMinder18 is set, and
                            ' otherwise the digits they matched.
                            If strCodePlan.Trim <> "C001" And strCodePlan.Trim <> "C002" And strCodePlan.Trim <> "C003" Then
                                If InStr(strCodePlan, "002") > 0 Then
                                    If bIsLeeftijdMinder18 Then
                                        strCodeVoorloop = "014"
                                    Else
                                        strCodeVoorloop = "002"
                                    End If
                                Else
                                    If InStr(strCodePlan, "003") > 0 Then
                                        If bIsLeeftijdMinder18 Then
                                            strCodeVoorloop = "014"
                                        Else
                                            strCodeVoorloop = "003"
                                        End If
                                    Else
                                        strCodeVoorloop = ""
                                    End If
                                End If
                            Else
                                strCodeVoorloop = ""
                            End If

                            strAGB = reader.Item("AGB").ToString

                            ' Val reads the leading digits of the formatted Element, so '46' gives
                            ' 46 and an empty text gives 0. The number is stored as text, and '0'
                            ' becomes '' so that items without an element send an empty Element.
                            strElement = CInt(Val(reader.Item("Element").ToString()))
                            If strElement = "0" Then
                                strElement = ""
                            End If
                            ' Keren is the repeat count. A nonzero count splits the Honorarium per
                            ' time: 90.00 with Keren 3 gives 30.00, which is later sent as
                            ' CInt(30.00 * 100) = 3000. A count of 0 keeps the full amount.
                            intKeren = CInt(Val(reader.Item("Keren").ToString))
                            If intKeren <> 0 Then
                                dubHonorarium = CDbl(reader.Item("Honorarium")) / intKeren
                            Else
                                dubHonorarium = reader.Item("Honorarium")
                            End If

                            dateTreatmentDateHulp = reader.Item("TreatmentDate")
                            dubTechniek = reader.Item("Techniek")
                            ' The non-SQL Server reader names this column by its qualified name
                            ' because TariffPrivate.TariffPrivate_ID is also selected, while SQL
                            ' Server exposes it as TariffPrivate_ID.
                            If IsSQLServer = False Then
                                intTariffPrivateID = CInt(Val(reader.Item("Item.TariffPrivate_ID").ToString()))
                            Else
                                intTariffPrivateID = CInt(Val(reader.Item("TariffPrivate_ID").ToString()))
                            End If
                            intItemID = CInt(Val(reader.Item("ID").ToString))
                            ' And Not 4 clears only the bit of value 4 in the dental location, so
                            ' 6 becomes 2, 5 becomes 1 and 3 stays 3.
                            intDentalLocation = reader.Item("Kaak")
                            intDentalLocation = intDentalLocation And Not 4
                            ' An item counts as done only when both invoice IDs convert to True,
                            ' that is, when both are nonzero; 17 and 0 gives False. VB's And on
                            ' Booleans always evaluates both sides.
                            blnIsDone = CBool(reader.Item("InvoicePrivate_ID")) And CBool(reader.Item("InvoicePrivateOnOperator_ID"))

                            ' Unfinished items get a six-character label built from iCounter,
                            ' which counts the items buffered so far: 0 gives 'BG-1  ', 12 gives
                            ' 'BG-13 ', and 1233 is cut to 'BG-123'.
                            If blnIsDone = False Then
                                strPartOfPlan = ("BG-" & (iCounter + 1).ToString & "   ").Substring(0, 6)
                            Else
                                strPartOfPlan = ""
                            End If

                            Dim blnAddCode As Boolean = False

                            ' Clearing strCodePlan excludes the row from both buffering and
                            ' sending. Done items dated before 1 January of the current year are
                            ' dropped. Unfinished items must match DateUsed exactly when it is
                            ' set, and otherwise must lie within the two pickers, with both ends
                            ' included.
                            If blnIsDone = True Then
                                If dateTreatmentDateHulp < New DateTime(Now.Year, 1, 1) Then
                                    strCodePlan = ""
                                End If
                            Else
                                If DateUsed <> Nothing Then
                                    If dateTreatmentDateHulp <> DateUsed Then
                                        strCodePlan = ""
                                    End If
                                Else
                                    If dateTreatmentDateHulp < dateDateFrom Or dateTreatmentDateHulp > dateDateUntil Then
                                        strCodePlan = ""
                                    End If
                                End If
                            End If

                            If strCodePlan.Trim <> "" Then
                                ' Codes of two characters or fewer are neither buffered nor sent;
                                ' they only reset blnMachtiging to False.
                                If strCodePlan.Trim.Length > 2 Then

                                    ' Rows with "00" in the second and third characters, other
                                    ' than Q codes and the listed C, P, J and K codes, are not sent as
                                    ' treatments. Their code is rebuilt and their Techniek amount
                                    ' is buffered in the arrays, so a later treatment row with the
                                    ' same code can take it as material costs.
                                    If strCodePlan.Substring(1, 2) = "00" And strCodePlan.Substring(0, 1) <> "Q" _
                                    And strCodePlan.Trim <> "C001" And strCodePlan.Trim <> "C002" And strCodePlan.Trim <> "C003" _
                                    And strCodePlan.Trim <> "P001" And strCodePlan.Trim <> "P002" And strCodePlan.Trim <> "P003" And strCodePlan.Trim <> "P004" _
                                    And strCodePlan.Trim <> "J001" And strCodePlan.Trim <> "J002" And strCodePlan.Trim <> "K001" And strCodePlan.Trim <> "K002" And strCodePlan.Trim <> "K003" Then

                                        ' The low five digits of AmountElementSurfaces are passed
                                        ' to UPT2Code together with the tariff ID and treatment
                                        ' date. Its result replaces everything after the first
                                        ' character of the code.
                                        Dim lngElement As Long = CLng(reader.Item("AmountElementSurfaces")) Mod 100000
                                        strCodePlan = strCodePlan.Substring(0, 1) & UPT2Code(lngElement, intTariffPrivateID, dateTreatmentDateHulp)

                                        ' Two spaces are appended so that Substring(1, 2) below
                                        ' always has enough characters, even when UPT2Code returns
                                        ' an empty text.
                                        strCodePlan &= "  "
                                        If strCodePlan.Substring(1, 2) <> "00" Then
                                            ' The row is stored at slot iCounter, then every array
                                            ' grows by one so that iCounter again points at an
                                            ' empty slot. blnMachtiging is stored as it stands:
                                            ' the value left by the most recent earlier row that
                                            ' was sent or had a short code, or False at the start.
                                            intPatientPage_ItemID(iCounter) = intItemID
                                            intPatientPage_TariffPrivateID(iCounter) = intTariffPrivateID
                                            strPatientPage_Code(iCounter) = strCodePlan
                                            strPatientPage_Voorloopcode(iCounter) = strCodeVoorloop
                                            dubPatientPage_Techniek(iCounter) = dubTechniek
                                            strPatientPage_Element(iCounter) = strElement
                                            iPatientPage_KerenOrElementSurfaces(iCounter) = intKeren
                                            strPatientPage_AGB(iCounter) = strAGB
                                            i_Kaak(iCounter) = intDentalLocation
                                            blnPatientPage_Machtiging(iCounter) = blnMachtiging
                                            iCounter += 1
                                            ReDim Preserve dubPatientPage_Techniek(iCounter)
                                            ReDim Preserve strPatientPage_Element(iCounter)
                                            ReDim Preserve strPatientPage_Code(iCounter)
                                            ReDim Preserve strPatientPage_Voorloopcode(iCounter)
                                            ReDim Preserve intPatientPage_ItemID(iCounter)
                                            ReDim Preserve intPatientPage_TariffPrivateID(iCounter)
                                            ReDim Preserve iPatientPage_KerenOrElementSurfaces(iCounter)
                                            ReDim Preserve blnPatientPage_Machtiging(iCounter)
                                            ReDim Preserve i_Kaak(iCounter)
                                            ReDim Preserve strPatientPage_AGB(iCounter)
                                        Else
                                            intPatientPage_ItemID(iCounter) = intItemID
                                            intPatientPage_TariffPrivateID(iCounter) = intTariffPrivateID
                                            strPatientPage_Code(iCounter) = strCodePlan
                                            strPatientPage_Voorloopcode(iCounter) = strCodeVoorloop
                                            dubPatientPage_Techniek(iCounter) = dubTechniek
                                            strPatientPage_Element(iCounter) = strElement
                                            iPatientPage_KerenOrElementSurfaces(iCounter) = intKeren
                                            strPatientPage_AGB(iCounter) = strAGB
                                            i_Kaak(iCounter) = intDentalLocation
                                            blnPatientPage_Machtiging(iCounter) = blnMachtiging
                                            iCounter += 1
                                            ReDim Preserve dubPatientPage_Techniek(iCounter)
                                            ReDim Preserve strPatientPage_Element(iCounter)
                                            ReDim Preserve strPatientPage_Code(iCounter)
                                            ReDim Preserve strPatientPage_Voorloopcode(iCounter)
                                            ReDim Preserve intPatientPage_ItemID(iCounter)
                                            ReDim Preserve intPatientPage_TariffPrivateID(iCounter)
                                            ReDim Preserve iPatientPage_KerenOrElementSurfaces(iCounter)
                                            ReDim Preserve blnPatientPage_Machtiging(iCounter)
                                            ReDim Preserve i_Kaak(iCounter)
                                            ReDim Preserve strPatientPage_AGB(iCounter)
                                        End If

                                        ' blnAddCode True means the row was buffered or skipped
                                        ' and is not sent as a treatment on its own.
                                        blnAddCode = True

                                    Else
                                        blnAddCode = False
                                        ' Rows that are sent take Machtiging from the tariff, and
                                        ' this value also carries over to buffered rows that
                                        ' follow.
                                        blnMachtiging = reader.Item("Machtiging")
                                    End If
                                Else
                                    blnAddCode = True
                                    blnMachtiging = False
                                End If

                                ' For a row that is sent, its own Techniek column is discarded.
                                ' The first buffered item whose code, after
                                ' TariffCode2TrimmedExtendedCode, equals this row's raw code and
                                ' still holds a Techniek amount supplies the material costs
                                ' instead. That amount is zeroed so it is used once; with no
                                ' match, MaterialCosts is 0.
                                If blnAddCode = False Then
                                    dubTechniek = 0
                                    For i As Integer = LBound(strPatientPage_Code) To UBound(strPatientPage_Code)
                                        If strPatientPage_Code(i) <> Nothing Then
                                            If TariffCode2TrimmedExtendedCode(strPatientPage_Code(i)) = strCodePlan Then
                                                If dubPatientPage_Techniek(i) <> 0 Then
                                                    dubTechniek = dubPatientPage_Techniek(i)
                                                    dubPatientPage_Techniek(i) = 0
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next

                                    ' Honorarium and MaterialCosts are sent in cents through CInt,
                                    ' so a per-time honorarium of 30 gives 3000 and a Techniek
                                    ' amount of 45.5 gives 4550.
                                    request_Plan.Behandelingen.Add(New PlanBehandeling With {
                                    .Code = TariffCode2TrimmedExtendedCode(strCodePlan),
                                    .Element = strElement,
                                    .ItemID = intItemID,
                                    .Honorarium = CInt(dubHonorarium * 100),
                                    .Kaak = intDentalLocation,
                                    .Voorloopcode = strCodeVoorloop,
                                    .Machtiging = blnMachtiging,
                                    .Keren = intKeren,
                                    .LaboratoryCosts = Nothing,
                                    .MaterialCosts = CInt(dubTechniek * 100),
                                    .TechnicalCosts = Nothing,
                                    .IsDone = blnIsDone,
                                    .PartOfPlan = strPartOfPlan,
                                    .Accident = blnAccident,
                                    .TreatmentDate = dateTreatmentDateHulp,
                                    .AGB = strAGB
                                })
                                End If
                            End If
                        End While
                        ' add last Plan
                        reader.Close()

                        ' After the last row, any buffered amounts still left are sent in the last
                        ' plan, taking blnIsDone, strPartOfPlan and the date of the final row
                        ' read. This loop stops one short of UBound, the empty slot.
                        ' iTreatmentStoredID stays 0 when no row was read, and then no plan is
                        ' formed.
                        If iTreatmentStoredID > 0 Then
                            For i As Integer = LBound(strPatientPage_Code) To UBound(strPatientPage_Code) - 1
                                If strPatientPage_Code(i) IsNot Nothing Then
                                    If dubPatientPage_Techniek(i) <> 0 Then
                                        request_Plan.Behandelingen.Add(New PlanBehandeling With {
                                        .Code = TariffCode2TrimmedExtendedCode(strPatientPage_Code(i)),
                                        .Element = strPatientPage_Element(i),
                                        .ItemID = intPatientPage_ItemID(i),
                                        .Honorarium = Nothing,
                                        .Kaak = i_Kaak(i),
                                        .Voorloopcode = strPatientPage_Voorloopcode(i),
                                        .Machtiging = blnPatientPage_Machtiging(i),
                                        .Keren = iPatientPage_KerenOrElementSurfaces(i),
                                        .LaboratoryCosts = Nothing,
                                        .MaterialCosts = CInt(dubPatientPage_Techniek(i) * 100),
                                        .TechnicalCosts = Nothing,
                                        .IsDone = blnIsDone,
                                        .PartOfPlan = strPartOfPlan,
                                        .Accident = blnAccident,
                                        .TreatmentDate = dateTreatmentDateHulp,
                                        .AGB = strPatientPage_AGB(i)
                                    })

                                        dubPatientPage_Techniek(i) = 0
                                    End If
                                End If
                            Next
                            If request_Plan IsNot Nothing Then
                                If request_Plan.Behandelingen.Count <> 0 Then
                                    lstRequest_Plannen.Add(request_Plan)
                                End If
                            End If
                        End If

                        ' CurrentPlannen is assigned only after the whole read succeeded; after an
                        ' exception it stays Nothing from the reset above. It can also be an empty
                        ' list when every treatment was filtered out.
                        CurrentPlannen = lstRequest_Plannen

                    Catch ex As OleDbException
                        ' An OleDb failure here only updates the status bar and marks ErrorText.
                        ' The Pien page is still requested below, with no plans.
                        lblStatusbar_CurrentStatus.Content = "De TabDents database kan niet worden geopend voor plannen."
                        ErrorText &= " "
                    Catch ex As Exception
                        MsgBox("De TabDents database kan niet worden geopend." & Environment.NewLine & ex.Message, MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
                    Finally
                        ' Closed on every path, so the shared connection can run the next command.
                        If reader IsNot Nothing Then reader.Close()
                    End Try

                    ' toon jaarplan
                    Try
                        lblStatusbar_CurrentStatus.Content = "Verbinden met de website van Pien Support."
                        Dim blnGoToPolicyPage As Boolean = False
                        Dim strPienMessage As String
                        Dim blnIsTabDents As Boolean

                        lblEstimatePresent.Visibility = System.Windows.Visibility.Visible

                        ' PolicyOnly, a missing plan list and an empty plan list each lead to the
                        ' policy page.
                        If PolicyOnly Then
                            blnGoToPolicyPage = True
                            m_bIsPolicyShowing = True
                        End If

                        If CurrentPlannen Is Nothing Then
                            blnGoToPolicyPage = True
                            m_bIsPolicyShowing = True
                            lblEstimatePresent.Content = "Geen begroting of behandeling bekend"
                        Else
                            If CurrentPlannen.Count = 0 Then
                                blnGoToPolicyPage = True
                                m_bIsPolicyShowing = True
                                lblEstimatePresent.Content = "Geen begroting of behandeling bekend"
                            Else
                                ' Each plan is counted once, by its first Behandeling only: if
                                ' that item is done it adds to intDone, otherwise to intNotDone.
                                ' Every plan in the list has at least one Behandeling, since empty
                                ' plans were not added. For three plans whose first items are
                                ' done, not done and not done, intDone is 1 and intNotDone is 2,
                                ' which gives the combined message.
                                Dim intDone As Integer = 0
                                Dim intNotDone As Integer = 0
                                For Each oPlan As Plan In CurrentPlannen
                                    For Each behandeling In oPlan.Behandelingen
                                        If behandeling.IsDone Then
                                            intDone += 1
                                            Exit For
                                        Else
                                            intNotDone += 1
                                            Exit For
                                        End If
                                    Next
                                Next
                                ' IIf picks the singular or plural Dutch words by count. When no
                                ' plan is done, the last message uses CurrentPlannen.Count, which
                                ' then equals intNotDone.
                                If intDone > 0 And intNotDone > 0 Then
                                    lblEstimatePresent.Content = String.Format("Er {0} {1} {2} in de gekozen periode en er {3} {4} eerdere {5} bekend vanaf {6}", IIf(intNotDone <> 1, "zijn", "is"), intNotDone.ToString, IIf(intNotDone <> 1, "begrotingen", "begroting"), IIf(intDone <> 1, "zijn", "is"), intDone.ToString, IIf(intDone <> 1, "behandelingen", "behandeling"), "01-01-" & Now.Year.ToString)
                                Else
                                    If intDone > 0 Then
                                        lblEstimatePresent.Content = String.Format("Er {0} {1} eerdere {2} bekend vanaf {3}, en er zijn geen begrotingen in de gekozen periode", IIf(intDone <> 1, "zijn", "is"), intDone.ToString, IIf(intDone <> 1, "behandelingen", "behandeling"), "01-01-" & Now.Year.ToString)
                                    Else
                                        lblEstimatePresent.Content = String.Format("Er {0} {1} {2} in de gekozen periode bekend, en er zijn geen behandelingen vanaf {3}", IIf(CurrentPlannen.Count <> 1, "zijn", "is"), CurrentPlannen.Count.ToString, IIf(CurrentPlannen.Count <> 1, "begrotingen", "begroting"), "01-01-" & Now.Year.ToString)
                                    End If
                                End If
                            End If
                            ' The policy page flag follows whether the policy page is asked for:
                            ' by PolicyOnly, or because no plan was formed.
                            m_bIsPolicyShowing = blnGoToPolicyPage
                        End If

                        ' IsChecked is a nullable Boolean, and CBool turns it into the flag passed
                        ' to ShowPien along with the page choice.
                        blnIsTabDents = CBool(RibbonTab_Tab_Start_Group_SelectDate_RadioButton_SortOption_Sort_MeldaVik.IsChecked)
                        ' An empty return from ShowPien leads to the display branch, and any other
                        ' text is shown as a message instead. URLPien is read only in the display
                        ' branch.
                        strPienMessage = ShowPien(blnGoToPolicyPage, blnIsTabDents)
                        If strPienMessage = "" Then
                            ' The awaited one-second delay hands control back to the UI thread
                            ' instead of blocking it, so the window stays responsive while the
                            ' method is suspended.
                            Await Task.Delay(1000)

                            If URLPien <> "" Then
                                ' With OpenInSeparateWindow, the embedded browsers are hidden and
                                ' SetPdf("Open") is called.
                                If OpenInSeparateWindow Then
                                    WebBrowserPien.Visibility = System.Windows.Visibility.Hidden
                                    WebBrowserPienOud.Visibility = System.Windows.Visibility.Hidden
                                    lblLoading.Content = "De PDF wordt in een apart venster in de eigen browser getoond." & Environment.NewLine & "Dit kan worden aangepast via menu 'Instellingen Pien Support', vink 'Open de website van Pien Support in een apart venster."
                                    lblLoading.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center
                                    lblLoading.VerticalAlignment = System.Windows.VerticalAlignment.Center
                                    SetPdf("Open")
                                    lblStatusBar_Browser.Content = "Eigen browser gestart"
                                    imgStatusbar_BrowserStatus.Source = New BitmapImage(New Uri("Images/explorer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
                                    imgStatusbar_BrowserStatus.Visibility = System.Windows.Visibility.Visible
                                Else
                                    ' The display tries these in order: an existing, loaded
                                    ' WebView2; a new WebView2 environment in
                                    ' UserProfile_AppData_Directory_Temp; one in a TabDents folder
                                    ' under the roaming application data; the older
                                    ' WebBrowserPienOud; and finally the user's own browser, with
                                    ' an explanation in lblLoading.
                                    Dim NeedsFallback As Boolean = False
                                    m_bWebView2Active = True
                                    If WebBrowserPien.CoreWebView2 Is Nothing Then
                                        NeedsFallback = True
                                    ElseIf Not m_bWebView2Loaded Then
                                        NeedsFallback = True
                                    Else
                                        lblStatusBar_Browser.Content = "Browser Edge"
                                        imgStatusbar_BrowserStatus.Source = New BitmapImage(New Uri("Images/edge_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
                                    End If

                                    If NeedsFallback Then
                                        NeedsFallback = False
                                        Try
                                            Dim diTemp As DirectoryInfo = Directory.CreateDirectory(UserProfile_AppData_Directory_Temp)
                                            ' CreateAsync with Nothing as the browser folder uses
                                            ' the installed WebView2 runtime, with the created
                                            ' directory as its user data folder. Any failure moves
                                            ' on to the next option.
                                            Dim oEnvironment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, diTemp.FullName, Nothing)
                                            Await WebBrowserPien.EnsureCoreWebView2Async(oEnvironment)
                                            lblStatusBar_Browser.Content = "Browser Edge"
                                            imgStatusbar_BrowserStatus.Source = New BitmapImage(New Uri("Images/edge_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
                                        Catch ex As Exception
                                            NeedsFallback = True
                                        End Try

                                        If NeedsFallback Then
                                            NeedsFallback = False
                                            Try
                                                Dim diTemp As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TabDents\Database Test\Temp\"))
                                                Dim oEnvironment As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, diTemp.FullName, Nothing)
                                                Await WebBrowserPien.EnsureCoreWebView2Async(oEnvironment)
                                                lblStatusBar_Browser.Content = "Browser Edge 2"
                                                imgStatusbar_BrowserStatus.Source = New BitmapImage(New Uri("Images/edge_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
                                            Catch ex As Exception
                                                NeedsFallback = True
                                            End Try
                                        End If
                                    End If

                                    If NeedsFallback Then
                                        NeedsFallback = False
                                        Try
                                            WebBrowserPien.Visibility = System.Windows.Visibility.Hidden
                                            lblLoading.Visibility = System.Windows.Visibility.Hidden
                                            ' NavigateToString renders URLPien as HTML content
                                            ' rather than navigating to it as an address.
                                            WebBrowserPienOud.NavigateToString(URLPien)
                                            WebBrowserPienOud.Visibility = System.Windows.Visibility.Visible
                                            m_bWebSiteVisible = True
                                            lblStatusBar_Browser.Content = "Browser Explorer"
                                            imgStatusbar_BrowserStatus.Source = New BitmapImage(New Uri("Images/explorer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
                                        Catch ex As Exception
                                            NeedsFallback = True
                                        End Try
                                        If NeedsFallback Then
                                            Dim strMessage As String = String.Empty
                                            lblLoading.Visibility = System.Windows.Visibility.Visible
                                            strMessage &= "De geïnstalleerde versie van de Edge-browser is (nog) niet geschikt voor het tonen van gegevens binnnen het TabDents formulier." & Environment.NewLine & Environment.NewLine
                                            strMessage &= "Installeer de laatste versie van Edge om een betere gebruikerservaring te hebben." & Environment.NewLine & Environment.NewLine
                                            strMessage &= "De standaard browser wordt nu geopend." & Environment.NewLine & Environment.NewLine
                                            strMessage &= "Klik op:" & Environment.NewLine & Environment.NewLine
                                            strMessage &= " - 'Eigen browser' om de Pdf in de standaard browser te openen" & Environment.NewLine & Environment.NewLine
                                            strMessage &= " - 'Opslaan' om de Pdf in de patiëntenmap op te slaan" & Environment.NewLine & Environment.NewLine
                                            strMessage &= " - 'Afdrukken' om de Pdf af te drukken" & Environment.NewLine & Environment.NewLine
                                            lblLoading.Content = strMessage
                                            lblLoading.Visibility = System.Windows.Visibility.Visible
                                            SetPdf("Open")
                                            Dim strDefaultBrowser As String = GetDefaultBrowser()
                                            lblStatusBar_Browser.Content = "Eigen browser: " & strDefaultBrowser
                                            imgStatusbar_BrowserStatus.Source = New BitmapImage(New Uri("Images/window_explorer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
                                        End If
                                        ' After any fallback, even a successful one to the older
                                        ' control, both WebView2 flags are cleared.
                                        m_bWebView2Active = False
                                        m_bWebView2Loaded = False
                                    Else
                                        lblLoading.Visibility = System.Windows.Visibility.Hidden
                                        ' On the WebView2 path the content is also rendered as an
                                        ' HTML string, and m_bWebView2Loaded is set so that the
                                        ' next call can reuse the control without creating an
                                        ' environment.
                                        WebBrowserPien.NavigateToString(URLPien)
                                        WebBrowserPien.Visibility = System.Windows.Visibility.Visible
                                        m_bWebSiteVisible = True
                                        m_bWebView2Loaded = True
                                    End If
                                    ' Save and print are enabled whenever a URL came back, but the
                                    ' web-app commands only while the estimate page, not the
                                    ' policy page, is showing.
                                    RibbonTab_Tab_Start_Group_Pdf_RibbonButton_Save.IsEnabled = True
                                    RibbonTab_Tab_Start_Group_Pdf_RibbonButton_Print.IsEnabled = True
                                    RibbonTab_Tab_Start_Group_Pdf_RibbonButton_WebApp.IsEnabled = Not m_bIsPolicyShowing
                                    RibbonApplicationMenuMenuItem_Save.IsEnabled = True
                                    RibbonApplicationMenuMenuItem_Print.IsEnabled = True
                                    RibbonApplicationMenuMenuItem_WebApp.IsEnabled = Not m_bIsPolicyShowing
                                End If
                            Else
                                ' An empty URLPien after a successful ShowPien is reported and
                                ' both WebView2 flags are cleared, so no browser is shown.
                                MsgBox("Pien Support heeft geen URL informatie retour gezonden." & Environment.NewLine & Environment.NewLine & "Neem contact op met systeembeheer om deze fout te beoordelen.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
                                m_bWebView2Active = False
                                m_bWebView2Loaded = False
                            End If
                            ' The policy command becomes available whenever ShowPien returned no
                            ' message, with or without a URL.
                            RibbonTab_Tab_Start_Group_Policy_Policy.IsEnabled = True
                        Else
                            ' The message from ShowPien replaces the browsers in white text, and
                            ' every web flag is cleared.
                            lblLoading.Visibility = System.Windows.Visibility.Visible
                            lblLoading.Content = strPienMessage
                            lblLoading.Foreground = New SolidColorBrush(Colors.White)
                            WebBrowserPien.Visibility = System.Windows.Visibility.Hidden
                            WebBrowserPienOud.Visibility = System.Windows.Visibility.Hidden
                            m_bWebSiteVisible = False
                            m_bWebView2Active = False
                            m_bWebView2Loaded = False
                        End If

                    Catch ex As Exception
                        ' Failures while showing the page do not touch ErrorText, so the final
                        ' status can still read 'Gereed'.
                        MsgBox("ResetData_Patient ShowPien fout:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
                    Finally
                        ' The wait cursor is set only in the SQL Server retry loop. Both Finally
                        ' blocks clear the override, so each control shows its own cursor again.
                        Mouse.OverrideCursor = Nothing
                    End Try
                Else
                    lblLoading.Content = "Patiëntgegevens opvragen... niet geslaagd." & Environment.NewLine & "Klik op 'Website verversen'."
                    ErrorText &= " "
                End If

            Catch ex As OleDbException
                MsgBox("ResetData_Patient OleDbException fout 2:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
            Catch ex As Exception
                MsgBox("ResetData_Patient fout 2:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "TabDents")
                lblLoading.Content = "Patiëntgegevens opvragen... niet geslaagd."
            Finally
                ' This runs on every path after the patient number was accepted: it hides the
                ' progress bar and sets the status bar from ErrorText.
                ProgressBar.Visibility = System.Windows.Visibility.Hidden
                ProgressBar.Width = 0
                ProgressBar.IsIndeterminate = False
                Dim ts As TimeSpan = DateTime.Now - StartTime
                ' ErrorText is set by retries, and with a single space when no patient row was
                ' read, the connection was not open or the treatments could not be read.
                If (ErrorText <> String.Empty) Then
                    lblLoading.Content = "Patiëntgegevens opvragen... niet geslaagd." & Environment.NewLine & "Klik op 'Website verversen' voor een volgende poging."
                    ' The elapsed time since StartTime is shown as hh:mm:ss, for example 00:00:07.
                    lblStatusbar_CurrentStatus.Content = "Controleer de toegangsrechten op de database server. De database is niet verbonden in " & ts.ToString("hh':'mm':'ss") & "."
                    lblLoading.Foreground = New SolidColorBrush(Colors.Red)
                    lblStatusbar_CurrentStatus.Foreground = New SolidColorBrush(Colors.Red)
                Else
                    lblStatusbar_CurrentStatus.Content = "Gereed"
                    lblStatusbar_CurrentStatus.Foreground = New SolidColorBrush(Colors.Black)
                End If
                ' The reader may already be closed by the inner Finally; it is also closed here
                ' for paths that left before reaching that block.
                If reader IsNot Nothing Then reader.Close()
                Mouse.OverrideCursor = Nothing
            End Try
        End If
    End Function

#End Region

End Class
