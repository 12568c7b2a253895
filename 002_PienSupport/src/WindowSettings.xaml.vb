' Lets the user edit the support-site address and the certificate friendly name, plus the
' separate-window flag. Edited text is adopted only through SaveSettings, which applies the
' trimmed values, tests them with ShowPien and reverts them on failure. SetSaveEnabled runs after
' each text change, save and reset. It compares the boxes with the current settings to drive Save
' and _IsDirty, and with the m_str reference values to drive Reset. Both closing paths prompt to
' save while _IsDirty is set.
Option Explicit On
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The m_str fields keep the values seen at load, and Reset is compared against them. A failed test
''' restores the values in force before it.
''' </summary>
Public Class WindowSettings
    Dim m_strURLPienSupportAddress As String
    Dim m_strx509CertificateFriendlyName As String
    ''' <summary>
    ''' Set only by SetSaveEnabled and by choosing Cancel in BtnClose_Click; True means a box
    ''' differs, after trimming, from the current setting.
    ''' </summary>
    Private _IsDirty As Boolean = False


    Public Property IsDirty() As Boolean
        Get
            Return _IsDirty
        End Get
        Set(ByVal Value As Boolean)
            _IsDirty = Value
        End Set
    End Property

    Private Sub WindowSettings_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        'Hier worden de veranderde gegevens opgeslagen
        If _IsDirty Then
            Select Case MsgBox("De veranderde waarden opslaan?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
                ' A failed save cancels the close. Cancel closes without saving.
                Case MsgBoxResult.Ok
                    'OK
                    If Not SaveSettings() Then
                        e.Cancel = True
                    End If
                Case MsgBoxResult.Cancel
                    'Cancel
            End Select

        End If
    End Sub

    ''' <summary>
    ''' After a successful save, SetSaveEnabled has already cleared _IsDirty, so Closing does not
    ''' prompt again. A failed save exits here and keeps the window open with its edits.
    ''' </summary>
    Private Sub BtnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If _IsDirty Then
            Select Case MsgBox("De veranderde waarden opslaan?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
                Case MsgBoxResult.Ok
                    'OK
                    If Not SaveSettings() Then
                        Exit Sub
                    End If
                Case MsgBoxResult.Cancel
                    'Cancel
                    ' Closes without saving, and Closing does not ask a second time.
                    _IsDirty = False
            End Select
        End If

        Me.Close()

    End Sub

    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Select Case MsgBox("De ingevoerde waarden worden eerst getest alvorens te worden gebruikt.", MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
            Case MsgBoxResult.Ok
                'OK
            Case MsgBoxResult.Cancel
                'Cancel
                Exit Sub
        End Select

        ' The result is not used here; SaveSettings shows its own success or failure message.
        SaveSettings()

    End Sub

    ' Handles CheckBox.Click event and writes CheckBox state
    ' to OpenInSeparateWindow
    Private Sub ChkOpenInSeparateWindow_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' IsChecked is nullable, and an unset value counts as false here; the flag is written at
        ' once, outside Save and the dirty check.
        If chkOpenInSeparateWindow.IsChecked Then
            OpenInSeparateWindow = True
        Else
            OpenInSeparateWindow = False
        End If

    End Sub

    ''' <summary>
    ''' Sets the trimmed text as the current settings. It then treats any non-empty string from
    ''' ShowPien as a failed test and puts the previous values back, returning True only on success.
    ''' The Do loop is left by Exit Function on its first pass.
    ''' </summary>
    Private Function SaveSettings() As Boolean
        'Slechts één keer doorgelopen
        Do
            Dim blnReturn = True
            Dim strOldURLPienSupportAddress As String = URLPienSupportAddress
            Dim strOldx509CertificateFriendlyName As String = X509CertificateFriendlyName

            URLPienSupportAddress = txtURLPienSupportAddress.Text.Trim
            X509CertificateFriendlyName = txtx509CertificateFriendlyName.Text.Trim

            'Testen op bereikbaarheid
            If ShowPien(True, True) <> "" Then
                'Oude waarden herstellen
                URLPienSupportAddress = strOldURLPienSupportAddress
                ' Restores the values in force before this test, so an earlier successful save in
                ' this window is kept.
                X509CertificateFriendlyName = strOldx509CertificateFriendlyName
                MsgBox("De ingevoerde waarde(n) zijn niet correct." & System.Environment.NewLine & System.Environment.NewLine & _
                       "Let op het exact juiste gebruik van hoofd- en kleine letters!" & System.Environment.NewLine & System.Environment.NewLine & _
                       "Klik op 'Herstellen' om de oude waarde over te nemen of voer een andere waarde in.", MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
                blnReturn = False
            Else
                MsgBox("De website reageert correct." & System.Environment.NewLine & System.Environment.NewLine & _
                "De waarden zijn opgeslagen.", MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")

            End If
            ' On success the boxes now equal the settings, so Save disables and _IsDirty clears;
            ' on failure the restored values differ from the boxes, so both stay set.
            SetSaveEnabled()

            SaveSettings = blnReturn
            Exit Function
        Loop

    End Function

    Private Sub WindowSettings_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' The trimmed load-time values become the Reset reference; filling the boxes raises
        ' TextChanged when the text changes, which sets both buttons.
        m_strURLPienSupportAddress = URLPienSupportAddress.Trim
        m_strx509CertificateFriendlyName = X509CertificateFriendlyName.Trim

        txtURLPienSupportAddress.Text = m_strURLPienSupportAddress
        txtx509CertificateFriendlyName.Text = m_strx509CertificateFriendlyName

        chkOpenInSeparateWindow.IsChecked = OpenInSeparateWindow

    End Sub
    ''' <summary>
    ''' Applies without a ShowPien test. The address becomes the default and also the new reference,
    ''' while the certificate name returns to its load-time value. When the default has no
    ''' surrounding spaces, the boxes then match both settings and references, so SetSaveEnabled
    ''' disables Save and Reset.
    ''' </summary>
    Private Sub BtnReset_Click(sender As Object, e As RoutedEventArgs)

        Select Case MsgBox("De standaard waarden worden hersteld." & System.Environment.NewLine, MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
            Case MsgBoxResult.Ok
                'OK
                URLPienSupportAddress = URLPienSupportDefaultAddress
                X509CertificateFriendlyName = m_strx509CertificateFriendlyName
                m_strURLPienSupportAddress = URLPienSupportDefaultAddress
                txtURLPienSupportAddress.Text = m_strURLPienSupportAddress
                txtx509CertificateFriendlyName.Text = m_strx509CertificateFriendlyName

                SetSaveEnabled()
            Case MsgBoxResult.Cancel
                'Cancel
        End Select

    End Sub
    ''' <summary>
    ''' Runs on each keystroke, so the buttons follow every edit.
    ''' </summary>
    Private Sub TxtURLPienSupportAddress_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtURLPienSupportAddress.TextChanged

        SetSaveEnabled()

    End Sub
    Private Sub TxtX509CertificateFriendlyName_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtx509CertificateFriendlyName.TextChanged

        SetSaveEnabled()

    End Sub

    ''' <summary>
    ''' Because of Trim, trailing spaces alone never enable Save. The two checks use different
    ''' baselines: load A, save B, and with B in the box Save is disabled but Reset stays enabled,
    ''' since B differs from A.
    ''' </summary>
    Private Sub SetSaveEnabled()
        If txtURLPienSupportAddress.Text.Trim = URLPienSupportAddress And _
        txtx509CertificateFriendlyName.Text.Trim = X509CertificateFriendlyName Then
            btnSave.IsEnabled = False
            _IsDirty = False
        Else
            btnSave.IsEnabled = True
            _IsDirty = True

        End If
        If txtURLPienSupportAddress.Text.Trim = m_strURLPienSupportAddress And _
        txtx509CertificateFriendlyName.Text.Trim = m_strx509CertificateFriendlyName Then
            btnReset.IsEnabled = False
        Else
            btnReset.IsEnabled = True
        End If
    End Sub

End Class
