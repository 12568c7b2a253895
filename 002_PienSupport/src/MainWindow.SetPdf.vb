' Shows progress and a Dutch status message while a PDF is opened, saved or printed, or the web
' application is started, then appends the outcome to that same message. The sort option and
' m_bIsPolicyShowing are passed to ShowWebApp or ShowPdf, and the PDF stream goes to ToonPDF.
Imports PienSupport
Imports System.Windows

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' As an Async Sub, callers cannot await it, and they receive no exception from it.
    ''' </summary>
    Private Async Sub SetPdf(method As String)

        ProgressBar.Visibility = Visibility.Visible
        ProgressBar.IsIndeterminate = True
        ProgressBar.Width = 150

        ' Any method other than "Open", "Save" or "WebApp" is treated as printing.
        If method = "Open" Then
            lblStatusbar_CurrentStatus.Content = "Openen van de Pdf in de eigen webbrowser..."
        ElseIf method = "Save" Then
            lblStatusbar_CurrentStatus.Content = "Opslaan van de Pdf..."
        ElseIf method = "WebApp" Then
            lblStatusbar_CurrentStatus.Content = "Web applicatie starten..."
        Else
            lblStatusbar_CurrentStatus.Content = "Afdrukken van de Pdf..."
        End If
        ' Yielding here lets the status text and progress bar render before the calls below run on
        ' the UI thread.
        Await Task.Delay(1000)

        Dim status As String
        ' IsChecked is nullable, and an unset radio button converts to False.
        Dim bSortByTimeSequence As Boolean = CBool(RibbonTab_Tab_Start_Group_SelectDate_RadioButton_SortOption_Sort_MeldaVik.IsChecked)

        status = ". "

        If method = "WebApp" Then
            status = ShowWebApp(m_bIsPolicyShowing, bSortByTimeSequence)
            If status IsNot Nothing Then
                status = " gereed."
            Else
                ' Here status is Nothing, which concatenates as empty text.
                status = status & " de verbinding met de server kan niet worden gemaakt."
            End If

        Else
            Dim stream As IO.Stream = ShowPdf(m_bIsPolicyShowing, bSortByTimeSequence)

            If Not (stream Is Nothing) Then
                ' For example, "Save" shows "Opslaan van de Pdf..." followed by ". " and ToonPDF's
                ' text.
                status = status & ToonPDF(stream, method)
            Else
                status = status & "De verbinding met de server kan niet worden gemaakt"
            End If
        End If

        If method = "Open" Then
            lblStatusbar_CurrentStatus.Content = "Openen van de Pdf in de eigen webbrowser..." & status
        ElseIf method = "Save" Then
            lblStatusbar_CurrentStatus.Content = "Opslaan van de Pdf..." & status
        ElseIf method = "WebApp" Then
            lblStatusbar_CurrentStatus.Content = "Web applicatie starten..." & status
        Else
            lblStatusbar_CurrentStatus.Content = "Afdrukken van de Pdf..." & status
        End If


        ' When the flag is set, both save controls are disabled and relabelled.
        If m_bPdfHasBeenSaved Then

            RibbonTab_Tab_Start_Group_Pdf.Header = "De Pdf is opgeslagen in patiëntenmap"
            RibbonTab_Tab_Start_Group_Pdf_RibbonButton_Save.IsEnabled = False
            RibbonApplicationMenuMenuItem_Save.IsEnabled = False
            RibbonApplicationMenuMenuItem_Save.Header = "Opslaan Pdf Is gedaan"

        End If

        ProgressBar.Visibility = Visibility.Hidden
        ProgressBar.IsIndeterminate = False
        ProgressBar.Width = 0
    End Sub


End Class
