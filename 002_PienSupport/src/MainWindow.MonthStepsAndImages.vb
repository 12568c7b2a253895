Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports MeldaVik.PienSupport
Imports PienSupport.Request

Partial Public Class MainWindow
    Inherits Window

    'Initialisaties

#Region "Validate"
    ''' <summary>
    ''' Finds the DatePicker that owns the edited text, then checks the typed date and corrects or
    ''' flags it. Blank text returns before the Try, so the month buttons are not re-evaluated then.
    ''' </summary>
    Private Sub ValidateText(ByVal sender As Object, ByVal sText As String)
        If String.IsNullOrWhiteSpace(sText) Then Exit Sub

        Dim datePicker As DatePicker = Nothing

        Try
            Try
                ' Zoek naar de Visual die event raised en klim up tot datepicker
                Dim visual = TryCast(sender, Visual)
                ' The climb stops after about a hundred parents. If no DatePicker is found, or the
                ' sender is not a Visual, datePicker stays Nothing and only the month buttons are
                ' refreshed.
                Dim counter As Int64 = 0
                While visual IsNot Nothing
                    If TypeOf visual Is DatePicker Then
                        datePicker = DirectCast(visual, DatePicker)
                        Exit While
                    End If
                    If counter > 100 Then
                        Exit While
                    End If
                    visual = TryCast(VisualTreeHelper.GetParent(visual), Visual)
                    counter = counter + 1
                End While
            Catch ex As Exception
            End Try

            If datePicker IsNot Nothing Then
                'https://stackoverflow.com/questions/24441394/get-datepicker-text-string-and-convert-to-datetime
                Dim culture = System.Threading.Thread.CurrentThread.CurrentCulture
                Dim format As String = culture.DateTimeFormat.ShortDatePattern
                Dim invariantCulture As CultureInfo = CultureInfo.InvariantCulture
                Dim newValue As DateTime
                ' The text must match the current culture's short date pattern exactly. Text in
                ' any other layout, even a real date, goes to the validation-error handler.
                If DateTime.TryParseExact(sText, format, Thread.CurrentThread.CurrentCulture, DateTimeStyles.None, newValue) Then

                    ' Only the year is compared. With current year Y, any date in year Y-2 or
                    ' earlier becomes 1 January of Y-1, while every date in Y-1 is kept as typed.
                    If newValue.Year < DateAndTime.Now.Year - 1 Then

                        ' The flag is raised only around the two programmatic writes and lowered
                        ' right after them.
                        m_bIsLoading = True
                        datePicker.SelectedDate = New Date(DateAndTime.Now.Year - 1, 1, 1)
                        datePicker.DisplayDate = New Date(DateAndTime.Now.Year - 1, 1, 1)
                        m_bIsLoading = False
                        ' Any picker not named DatePicker_From is treated as the Until picker.
                        If datePicker.Name = "DatePicker_From" Then
                            lblDate_From.Foreground = New SolidColorBrush(Colors.Red)
                            lblDate_From.Content = "Datum vanaf (gecorrigeerd naar 1-1-" + (DateAndTime.Now.Year - 1).ToString + ")"
                        Else
                            lblDate_Until.Foreground = New SolidColorBrush(Colors.Red)
                            lblDate_Until.Content = "Datum tot (gecorrigeerd naar 1-1-" + (DateAndTime.Now.Year - 1).ToString + ")"
                        End If
                    Else
                        If datePicker.Name = "DatePicker_From" Then
                            lblDate_From.Foreground = SystemColors.ControlTextBrush
                            lblDate_From.Content = "Datum vanaf"
                        Else
                            lblDate_Until.Foreground = SystemColors.ControlTextBrush
                            lblDate_Until.Content = "Datum tot en met"
                        End If
                    End If
                Else
                    ' A parse failure goes through the same validation-error handler the picker
                    ' uses for its own errors, with a FormatException that carries the typed text.
                    Dim e = New DatePickerDateValidationErrorEventArgs(
                        New FormatException($"Ongeldige datum '{sText}'"),
                        sText
                    )
                    If datePicker.Name = "DatePicker_From" Then
                        DatePicker_From_DateValidationError(sender, e)
                    Else
                        DatePicker_Until_DateValidationError(sender, e)
                    End If
                End If
            End If
        Catch ex As Exception
            Dim e = New DatePickerDateValidationErrorEventArgs(
                New System.FormatException($"Ongeldige datum '{sText}'"),
                sText
            )
            ' If the failure happened before a picker was found, nothing is reported.
            If datePicker IsNot Nothing Then
                If datePicker.Name = "DatePicker_From" Then
                    DatePicker_From_DateValidationError(sender, e)
                Else
                    DatePicker_Until_DateValidationError(sender, e)
                End If
            End If
        Finally
            ' Runs after every non-blank check, failures included, so the month buttons follow the
            ' final picker state.
            SetEnabled_NextAndPreviousMonth()
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Steps from the month currently shown (DisplayDate), not from the selected date, and selects
    ''' the first day of the previous month. Month 1 wraps to month 12 of the year before.
    ''' </summary>
    Private Sub BtnMonth_From_Previous_Click(sender As Object, e As RoutedEventArgs)

        ' Bepalen de huidige weergegeven maand van DatePicker
        Dim currentMonth As DateTime = DatePicker_From.DisplayDate

        Dim previousMonth As Integer = currentMonth.Month - 1
        Dim previousYear As Integer = currentMonth.Year

        If previousMonth = 0 Then
            previousMonth = 12
            previousYear -= 1
        End If

        ' Bepalen van vorige maand
        Dim previousMonthDate As DateTime = New DateTime(previousYear, previousMonth, 1)

        ' Het veld weergeven wordt 1 maand terug verplaatst:
        ' Als de weergave voor 'DatePicker_From', gekeken naar de maand '01-02-2012', dan wordt dat: '01-01-2012'
        Dim PreviousMonthDisplay As DateTime = previousMonthDate
        ' DisplayDateStart is nullable. When it is Nothing this comparison is not True and no
        ' clamp happens; otherwise the selection never goes below DisplayDateStart.
        If previousMonthDate < DatePicker_From.DisplayDateStart Then

            'Controlleer of de vorige display maand kleiner is dan de minimale display navigatie DisplayDateStart
            PreviousMonthDisplay = CType(DatePicker_From.DisplayDateStart, DateTime) 'Min. schuif interval opgegeven bij display
        End If
        DatePicker_From.SelectedDate = PreviousMonthDisplay

        'Alleen om de buttons aan/uit te zetten
        SetEnabled_NextAndPreviousMonth()

        'Buttons voor het verschuiven kunnen worden uitgeschakeld en/of worden verborgen op het moment dat de gebruiker van weergave deze
        'gebruikt
        ' Op dit moment dat de verschuifknop voor de maandweergave wordt uitgeschakeld, dan gaat de focus van de lint naar het eerste element.
        ' Hiernaar verschuif opdracht toepassen voorkomt dit aangezien nu de focus bij de "Visual" blifft hangen.
        RibbonTab_Tab_Start_Group_SelectDate.Focus()

        e.Handled = True

    End Sub

    ''' <summary>
    ''' Marking the press handled in the preview phase keeps the button's own press handling from
    ''' acting on it too, so the move is done here. The called handler does not use sender, so
    ''' Nothing is passed.
    ''' </summary>
    Private Sub RibbonButton_Month_From_Previous_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_From_Previous_Click(Nothing, e)

    End Sub

    ''' <summary>
    ''' A stylus press moves the month the same way as a mouse press.
    ''' </summary>
    Private Sub RibbonButton_Month_From_Previous_PreviewStylusDown(sender As Object, e As StylusDownEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_From_Previous_Click(Nothing, e)

    End Sub

    ''' <summary>
    ''' Every key pressed while the button has focus moves the month, not only Enter or Space.
    ''' </summary>
    Private Sub RibbonButton_Month_From_Previous_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_From_Previous_Click(Nothing, e)

    End Sub

    ''' <summary>
    ''' Selects the last day of the following month. For example, a shown January gives 28 or 29
    ''' February through DaysInMonth, and month 12 wraps to January of the next year.
    ''' </summary>
    Private Sub BtnMonth_From_Next_Click(sender As Object, e As RoutedEventArgs)

        ' Bepalen de huidige weergegeven maand van DatePicker
        Dim currentMonth As DateTime = DatePicker_From.DisplayDate

        ' Bepalen van de volgende maand van de weergegeven maand
        Dim nextMonth As Integer = currentMonth.Month + 1
        Dim nextYear As Integer = currentMonth.Year

        If nextMonth = 13 Then
            nextMonth = 1
            nextYear += 1
        End If

        ' Bepalen van de volgende maand van de weergegeven maand
        Dim nextMonthDate As DateTime = New DateTime(nextYear, nextMonth, DateTime.DaysInMonth(nextYear, nextMonth))

        ' Het veld weergeven wordt 1 maand verder verplaatst
        ' Als de weergave voor 'DatePicker_From', gekeken naar de maand '01-02-2012', dan wordt dat: '01-03-2012'
        Dim nextMonthDisplay As DateTime = nextMonthDate
        ' Same nullable rule as above: with no DisplayDateEnd there is no clamp, otherwise the
        ' selection never passes DisplayDateEnd.
        If nextMonthDate > DatePicker_From.DisplayDateEnd Then

            'Controlleer of de volgende display maand groter is dan de maximale display navigatie display DisplayDateEnd
            nextMonthDisplay = CType(DatePicker_From.DisplayDateEnd, DateTime) 'Max. schuif interval opgegeven bij display
        End If
        DatePicker_From.SelectedDate = nextMonthDisplay

        'Alleen om de buttons aan/uit te zetten
        SetEnabled_NextAndPreviousMonth()

        'Buttons voor het verschuiven kunnen worden uitgeschakeld en/of worden verborgen op het moment dat de gebruiker van weergave deze
        'gebruikt
        ' Op dit moment dat de verschuifknop voor de maandweergave wordt uitgeschakeld, dan gaat de focus van de lint naar het eerste element.
        ' Hiernaar verschuif opdracht toepassen voorkomt dit aangezien nu de focus bij de "Visual" blifft hangen.
        RibbonTab_Tab_Start_Group_SelectDate.Focus()

        e.Handled = True

    End Sub

    ''' <summary>
    ''' Same pattern as the previous-month handlers: mark handled first, then move one month
    ''' forward.
    ''' </summary>
    Private Sub RibbonButton_Month_From_Next_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_From_Next_Click(Nothing, e)

    End Sub

    Private Sub RibbonButton_Month_From_Next_PreviewStylusDown(sender As Object, e As StylusDownEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_From_Next_Click(Nothing, e)

    End Sub

    Private Sub RibbonButton_Month_From_Next_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_From_Next_Click(Nothing, e)

    End Sub

    ''' <summary>
    ''' Same stepping and clamping as BtnMonth_From_Previous_Click, applied to DatePicker_Until.
    ''' </summary>
    Private Sub BtnMonth_Until_Previous_Click(sender As Object, e As RoutedEventArgs)

        ' Bepalen de huidige weergegeven maand van DatePicker
        Dim currentMonth As DateTime = DatePicker_Until.DisplayDate

        Dim previousMonth As Integer = currentMonth.Month - 1
        Dim previousYear As Integer = currentMonth.Year

        If previousMonth = 0 Then
            previousMonth = 12
            previousYear -= 1
        End If

        ' Bepalen van vorige maand
        Dim previousMonthDate As DateTime = New DateTime(previousYear, previousMonth, 1)

        ' Het veld weergeven wordt 1 maand terug verplaatst:
        ' Als de weergave voor 'DatePicker_Until', gekeken naar de maand '01-02-2012', dan wordt dat: '01-01-2012'
        Dim PreviousMonthDisplay As DateTime = previousMonthDate
        If previousMonthDate < DatePicker_Until.DisplayDateStart Then

            'Controlleer of de vorige display maand kleiner is dan de minimale display navigatie DisplayDateStart
            PreviousMonthDisplay = CType(DatePicker_Until.DisplayDateStart, DateTime) 'Min. schuif interval opgegeven bij display
        End If

        DatePicker_Until.SelectedDate = PreviousMonthDisplay

        'Alleen om de buttons aan/uit te zetten
        SetEnabled_NextAndPreviousMonth()

        e.Handled = True

    End Sub

    Private Sub RibbonButton_Month_Until_Previous_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_Until_Previous_Click(Nothing, e)

    End Sub

    Private Sub RibbonButton_Month_Until_Previous_PreviewStylusDown(sender As Object, e As StylusDownEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_Until_Previous_Click(Nothing, e)

    End Sub

    Private Sub RibbonButton_Month_Until_Previous_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_Until_Previous_Click(Nothing, e)

    End Sub

    ''' <summary>
    ''' Same stepping and clamping as BtnMonth_From_Next_Click, applied to DatePicker_Until.
    ''' </summary>
    Private Sub BtnMonth_Until_Next_Click(sender As Object, e As RoutedEventArgs)

        ' Bepalen de huidige weergegeven maand van DatePicker
        Dim currentMonth As DateTime = DatePicker_Until.DisplayDate

        ' Bepalen van de volgende maand van de weergegeven maand
        Dim nextMonth As Integer = currentMonth.Month + 1
        Dim nextYear As Integer = currentMonth.Year

        If nextMonth = 13 Then
            nextMonth = 1
            nextYear += 1
        End If

        ' Bepalen van de volgende maand van de weergegeven maand
        Dim nextMonthDate As DateTime = New DateTime(nextYear, nextMonth, DateTime.DaysInMonth(nextYear, nextMonth))

        ' Het veld weergeven wordt 1 maand verder verplaatst
        ' Als de weergave voor 'DatePicker_Until', gekeken naar de maand '01-02-2012', dan wordt dat: '01-03-2012'
        Dim nextMonthDisplay As DateTime = nextMonthDate
        If nextMonthDate > DatePicker_Until.DisplayDateEnd Then

            'Controlleer of de volgende display maand groter is dan de maximale display navigatie display DisplayDateEnd
            nextMonthDisplay = CType(DatePicker_Until.DisplayDateEnd, DateTime) 'Max. schuif interval opgegeven bij display
        End If

        DatePicker_Until.SelectedDate = nextMonthDisplay

        'Alleen om de buttons aan/uit te zetten
        SetEnabled_NextAndPreviousMonth()

        e.Handled = True

    End Sub

    Private Sub RibbonButton_Month_Until_Next_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_Until_Next_Click(Nothing, e)

    End Sub

    Private Sub RibbonButton_Month_Until_Next_PreviewStylusDown(sender As Object, e As StylusDownEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_Until_Next_Click(Nothing, e)

    End Sub

    Private Sub RibbonButton_Month_Until_Next_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        e.Handled = True

        'Geef het weer
        BtnMonth_Until_Next_Click(Nothing, e)

    End Sub

    ''' <summary>
    ''' Runs when the group's Focusable value changes, not on every focus. The drop-down is opened
    ''' only while the group is collapsed.
    ''' </summary>
    Private Sub RibbonTab_Tab_Start_Group_SelectDate_FocusableChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles RibbonTab_Tab_Start_Group_SelectDate.FocusableChanged

        'Als je naar dit paneel gaat en hij staat minimaal, laat zien terwijl je erin zit
        If RibbonTab_Tab_Start_Group_SelectDate.IsCollapsed = True Then
            RibbonTab_Tab_Start_Group_SelectDate.IsDropDownOpen = True
        End If

    End Sub

    ''' <summary>
    ''' A change on either sort button re-enables Select, so a new sort order can be applied.
    ''' </summary>
    Private Sub RibbonTab_Tab_Start_Group_SelectDate_RadioButton_SortOption_Changed(sender As Object, e As RoutedEventArgs)
        RibbonTab_Tab_Start_Group_SelectDate_Select.IsEnabled = True
    End Sub

    ''' <summary>
    ''' ToolTip instellen voor de button 'Uitvouwen / Minimaliseren' button in de Ribbon
    ''' </summary>
    Private Sub SetTooltipRibbonButtonExpand()

        ' Any failure is swallowed and the button keeps its previous images and text.
        Try
            With cmdExpand
                ' Shows the action the button will perform next: while minimized, the icon and
                ' text offer to expand. The image names depend on SetToolBarButtonsSize having set
                ' the size fields first.
                If Ribbon.IsMinimized Then
                    .SmallImageSource = New BitmapImage(New Uri("Images/minimize_" + m_strSmallImageSource + ".png", UriKind.Relative))
                    .ToolTipImageSource = New BitmapImage(New Uri("Images/minimize_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
                    .ToolTipTitle = "Het lint uitvouwen (Ctrl + F1)"
                    .ToolTipDescription = "Het lint weergeven zodat het altijd Is uitgevouwen, ook als op een opdracht Is geklikt"
                Else
                    .SmallImageSource = New BitmapImage(New Uri("Images/maximize_" + m_strSmallImageSource + ".png", UriKind.Relative))
                    .ToolTipImageSource = New BitmapImage(New Uri("Images/maximize_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
                    .ToolTipTitle = "Het lint minimaliseren (Ctrl + F1)"
                    .ToolTipDescription = "Alleen de namen van de tabbladen weergeven op het lint"
                End If
            End With ' cmdExpand
        Catch ex As Exception
        End Try

    End Sub 'SetTooltipRibbonButtonExpand

    ''' <summary>
    ''' Toolbar icoontjes kleiner maken
    ''' </summary>
    Private Sub SetToolBarButtonsSize()

        Try
            ' Before the window is shown FromVisual returns Nothing. The next line then throws,
            ' and the outer Catch leaves every image unchanged.
            Dim source As PresentationSource = PresentationSource.FromVisual(Me)
            Dim matrix As Matrix = source.CompositionTarget.TransformToDevice

            ' M11 is the horizontal device scale: 2.0 at 200 % (192 dpi) and 1.5 at 150 % (144
            ' dpi). Larger files are picked so icons stay sharp at the same layout size; for
            ' example, at 150 % the small icons use the 32 px files.
            If matrix.M11 >= 2.0 Then
                m_strExtraSmallImageSource = "32"
                m_strSmallImageSource = "48"
                m_strLargeImageSource = "64"
                m_strExtraLargeImageSource = "64"
                IsHighDPI = True
            ElseIf matrix.M11 >= 1.5 Then
                m_strExtraSmallImageSource = "16"
                m_strSmallImageSource = "32"
                m_strLargeImageSource = "48"
                m_strExtraLargeImageSource = "64"
                IsHighDPI = True
            Else
                ' Below 150 % the extra small and small sizes share the 16 px files. IsHighDPI is
                ' not touched here and keeps its earlier value.
                m_strExtraSmallImageSource = "16"
                m_strSmallImageSource = "16"
                m_strLargeImageSource = "32"
                m_strExtraLargeImageSource = "48"
            End If

#Region "Applicatiemenu"
            '"Over"
            RibbonApplicationMenu_About.SmallImageSource = New BitmapImage(New Uri("Images/document_information_" + m_strSmallImageSource + ".png", UriKind.Relative))

            'Afsluiten
            RibbonApplicationMenu_Close.SmallImageSource = New BitmapImage(New Uri("Images/windows_close_" + m_strSmallImageSource + ".png", UriKind.Relative))

            'Afdrukken
            RibbonApplicationMenuMenuItem_Print.ImageSource = New BitmapImage(New Uri("Images/printer_" + m_strLargeImageSource + ".png", UriKind.Relative))

            'Webtoepassing
            RibbonApplicationMenuMenuItem_WebApp.ImageSource = New BitmapImage(New Uri("Images/edit_" + m_strLargeImageSource + ".png", UriKind.Relative))

            'Opslaan als
            RibbonApplicationMenuMenuItem_Save.ImageSource = New BitmapImage(New Uri("Images/floppy_disk_" + m_strLargeImageSource + ".png", UriKind.Relative))

            'Instellingen
            RibbonApplicationMenuMenuItem_Setting.ImageSource = New BitmapImage(New Uri("Images/pien_" + m_strLargeImageSource + ".png", UriKind.Relative))

            RibbonApplicationMenuMenuItem_PDF.ImageSource = New BitmapImage(New Uri("Images/pdf_" + m_strLargeImageSource + ".png", UriKind.Relative))

            With cmdHelp
                '"Help"

                .SmallImageSource = New BitmapImage(New Uri("Images/question_and_answer_" + m_strSmallImageSource + ".png", UriKind.Relative))
                .ToolTipTitle = "MeldaVik Pien Support Help"
                'Helptekst tijdens hoverset
                Dim strToolTipDescription As String = "Help informatie weergeven voor het werken met MeldaVik Pien Support."
                strToolTipDescription &= Environment.NewLine
                strToolTipDescription &= "Het direct doorschakelen naar de juiste pagina wordt niet door Microsoft ondersteund. Kies daarom In de introductiepagina van MeldaVik Help de link MeldaVik Pien Support."
                .ToolTipDescription = strToolTipDescription
                .ToolTipImageSource = New BitmapImage(New Uri("Images/question_and_answer_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
                .ToolTipFooterImageSource = New BitmapImage(New Uri("Images/pdf_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
                .ToolTipFooterTitle = "Zie ook de PDF(via het uitklapbare menu linksboven) 'Document over Pien Support'"
            End With ' cmdHelp

#End Region

            cmdExpand.SmallImageSource = New BitmapImage(New Uri("Images/maximize_" + m_strLargeImageSource + ".png", UriKind.Relative))

#Region "Patiënt groep"
            RibbonTab_Tab_Start_Group_Patient.LargeImageSource = New BitmapImage(New Uri("Images/users_family_" + m_strExtraLargeImageSource + ".png", UriKind.Relative))
            RibbonTab_Tab_Start_Group_Patient.SmallImageSource = New BitmapImage(New Uri("Images/users_family_" + m_strLargeImageSource + ".png", UriKind.Relative))

            RibbonTab_Tab_Start_Group_Patient_Image_Gender.Source = New BitmapImage(New Uri("Images/users_family_" + m_strExtraLargeImageSource + ".png", UriKind.Relative))

            '"Sorteer op patiënten met MeldaVik"
            RibbonTab_Tab_Start_Group_SelectDate_RadioButton_SortOption_Sort_MeldaVik.SmallImageSource = New BitmapImage(New Uri("Images/sort_meldavik_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))

            '"Sorteer op patiënten met UPT"
            RibbonTab_Tab_Start_Group_SelectDate_RadioButton_SortOption_Sort_UPT.SmallImageSource = New BitmapImage(New Uri("Images/sort_upt_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
#End Region

#Region "PDF tabblad"
            RibbonTab_Tab_Start_Group_Pdf.LargeImageSource = New BitmapImage(New Uri("Images/pdf_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonTab_Tab_Start_Group_Pdf.SmallImageSource = New BitmapImage(New Uri("Images/pdf_" + m_strSmallImageSource + ".png", UriKind.Relative))

            'Afdrukken
            RibbonTab_Tab_Start_Group_Pdf_RibbonButton_Print.LargeImageSource = New BitmapImage(New Uri("Images/printer_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonTab_Tab_Start_Group_Pdf_RibbonButton_Print.SmallImageSource = New BitmapImage(New Uri("Images/printer_" + m_strSmallImageSource + ".png", UriKind.Relative))

            'Opslaan als
            RibbonTab_Tab_Start_Group_Pdf_RibbonButton_Save.LargeImageSource = New BitmapImage(New Uri("Images/floppy_disk_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonTab_Tab_Start_Group_Pdf_RibbonButton_Save.SmallImageSource = New BitmapImage(New Uri("Images/floppy_disk_" + m_strSmallImageSource + ".png", UriKind.Relative))


            'Webtoepassing
            RibbonTab_Tab_Start_Group_Pdf_RibbonButton_WebApp.LargeImageSource = New BitmapImage(New Uri("Images/edit_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonTab_Tab_Start_Group_Pdf_RibbonButton_WebApp.SmallImageSource = New BitmapImage(New Uri("Images/edit_" + m_strSmallImageSource + ".png", UriKind.Relative))
#End Region

#Region "Instellingen tabblad"
            RibbonTab_Tab_Start_Group_Policy.LargeImageSource = New BitmapImage(New Uri("Images/pien_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonTab_Tab_Start_Group_Policy.SmallImageSource = New BitmapImage(New Uri("Images/pien_" + m_strSmallImageSource + ".png", UriKind.Relative))

            'Pien Policy
            RibbonTab_Tab_Start_Group_Policy_Policy.LargeImageSource = New BitmapImage(New Uri("Images/pien_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonTab_Tab_Start_Group_Policy_Policy.SmallImageSource = New BitmapImage(New Uri("Images/pien_" + m_strSmallImageSource + ".png", UriKind.Relative))
#End Region

#Region "Selecteer datum tabblad"
            '"📅Selecteer datum"
            RibbonTab_Tab_Start_Group_SelectDate.LargeImageSource = New BitmapImage(New Uri("Images/table_selection_block_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonTab_Tab_Start_Group_SelectDate.SmallImageSource = New BitmapImage(New Uri("Images/table_selection_block_" + m_strSmallImageSource + ".png", UriKind.Relative))

            'Selecteer
            RibbonTab_Tab_Start_Group_SelectDate_Select.LargeImageSource = New BitmapImage(New Uri("Images/print_calculator_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonTab_Tab_Start_Group_SelectDate_Select.SmallImageSource = New BitmapImage(New Uri("Images/print_calculator_" + m_strSmallImageSource + ".png", UriKind.Relative))

            'Van
            RibbonButton_Month_From_Previous.LargeImageSource = New BitmapImage(New Uri("Images/navigate_left_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonButton_Month_From_Previous.SmallImageSource = New BitmapImage(New Uri("Images/navigate_left_" + m_strSmallImageSource + ".png", UriKind.Relative))

            'Tot
            RibbonButton_Month_Until_Previous.LargeImageSource = New BitmapImage(New Uri("Images/navigate_left_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonButton_Month_Until_Previous.SmallImageSource = New BitmapImage(New Uri("Images/navigate_left_" + m_strSmallImageSource + ".png", UriKind.Relative))

            'Van
            RibbonButton_Month_From_Next.LargeImageSource = New BitmapImage(New Uri("Images/navigate_right_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonButton_Month_From_Next.SmallImageSource = New BitmapImage(New Uri("Images/navigate_right_" + m_strSmallImageSource + ".png", UriKind.Relative))

            'Tot
            RibbonButton_Month_Until_Next.LargeImageSource = New BitmapImage(New Uri("Images/navigate_right_" + m_strLargeImageSource + ".png", UriKind.Relative))
            RibbonButton_Month_Until_Next.SmallImageSource = New BitmapImage(New Uri("Images/navigate_right_" + m_strSmallImageSource + ".png", UriKind.Relative))

            'Statusbar icons
            imgStatusbar_CurrentStatus.Source = New BitmapImage(New Uri("Images/document_information_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
            ' Caps the status icons at 16 units, so the 32 px file chosen at 200 % still takes the
            ' layout space of a 16 px icon.
            imgStatusbar_CurrentStatus.MaxHeight = 16
            imgStatusbar_BrowserStatus.Source = New BitmapImage(New Uri("Images/explorer_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
            imgStatusbar_BrowserStatus.MaxHeight = 16

            Try
                'Afbeeldingstilen aanpassen aan vensterresolutie
                Dim imageStore As New ImageStore With {
                        .SelectDateCalendar = New BitmapImage(New Uri("Images/table_selection_cell_" + m_strExtraSmallImageSource_Datepicker + ".png", UriKind.Relative)),
                        .SelectDateArrow = New BitmapImage(New Uri("Images/navigate_down_" + m_strExtraSmallImageSource_Datepicker + ".png", UriKind.Relative))
                    }

                ' Both pickers share one ImageStore as DataContext, so a change to it shows in
                ' both.
                DatePicker_From.DataContext = imageStore
                DatePicker_Until.DataContext = imageStore
            Catch ex As Exception
            End Try
#End Region

        Catch ex As Exception
        End Try

    End Sub

End Class
