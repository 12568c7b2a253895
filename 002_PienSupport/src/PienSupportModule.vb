Imports System.Data.OleDb
Imports MeldaVik.PienSupport
Imports MeldaVik.PienSupport.Request
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Windows
Imports Microsoft.Win32
Imports System.Security.Cryptography.X509Certificates

Module PienSupportModule
    ''' <summary>
    ''' XOR key that DecryptString walks through byte by byte; its bytes are taken as UTF-8, while
    ''' its length for the wrap-around is taken in characters.
    ''' </summary>
    Private Const strEncryptionKey As String = "<ENCRYPTION_KEY>"
    ''' <summary>
    ''' Shared connection, created and opened by InitilizeAll from CurrentConnection;
    ''' GetCurrentVersionMeldaVik reopens it when closed but needs it to exist already.
    ''' </summary>
    Public con As OleDbConnection = Nothing
    ''' <summary>
    ''' Set True by CurrentPath only when the stored database path names an .mdf file.
    ''' </summary>
    Private m_bIsSQLServer As Boolean = False
    Private m_bIsHighDPI As Boolean = False
    ''' <summary>
    ''' Cleared in the Finally of the first block of InitilizeAll.
    ''' </summary>
    Private m_bIsLoading As Boolean = True
    ''' <summary>
    ''' Set by CurrentPath from whether the database path contains "Test"; InitilizeAll uses it to
    ''' choose between the production and the test registry values.
    ''' </summary>
    Private m_bIsProduction As Boolean = False
    ''' <summary>
    ''' Cached result of GetCurrentVersionMeldaVik; it is 0 until that runs, and 0 again whenever
    ''' its query fails.
    ''' </summary>
    Private m_lCurrentVersionMeldaVik As Long = 0
    ''' <summary>
    ''' Database path as read from the registry, with a MeldaVikSQL.mdf file name swapped for
    ''' MeldaVikSQL.ini.
    ''' </summary>
    Private m_strCurrentDatabaseNameAndDirectory As String = String.Empty
    Private m_strAppTitle As String = "MeldaVik Pien Support"
    ''' <summary>
    ''' Subkey under HKEY_CURRENT_USER that the settings are read from; CurrentPath sets it, and its
    ''' trailing backslash lets "StartUp" or "PienSupport" be appended directly.
    ''' </summary>
    Private m_strRegistryPath As String = String.Empty
    Private m_strPathHelpFile As String = String.Empty
    ''' <summary>
    ''' Connection string built by CurrentPath and used by InitilizeAll to create con.
    ''' </summary>
    Private m_strConnection As String = String.Empty
    Private m_strUserProfile_AppData_Directory_Temp As String = String.Empty
    Private m_strCurrentPath_Photos As String = String.Empty
    ''' <summary>
    ''' Initialized by calling CurrentPath, which also assigns m_strRegistryPath, m_strConnection,
    ''' m_bIsSQLServer, m_bIsProduction and the temp and photo paths. Module field initializers run
    ''' in declaration order, so every field that CurrentPath writes must stay declared above this
    ''' line, or its own initializer would overwrite the value afterwards.
    ''' </summary>
    Private m_strCurrentPath As String = CurrentPath()
    ''' <summary>
    ''' Name used to look up the client certificate; InitilizeAll fills it from the registry or a
    ''' year-based default, and each Show method replaces it with the FriendlyName of the
    ''' certificate it found.
    ''' </summary>
    Private m_strX509CertificateFriendlyName As String = String.Empty
    ''' <summary>
    ''' Base service address set by InitilizeAll; ShowPien and ShowPdf append a reimbursement path
    ''' to it, and URLPienBase cuts it back to its last slash.
    ''' </summary>
    Private m_strURLPienSupportAddress As String = String.Empty
    Private m_bOpenInSeparateWindow As Boolean = False
    ''' <summary>
    ''' Insurance list placed into every PienRequest that GetPienRequest builds.
    ''' </summary>
    Private _CurrentVerzekeringen As New List(Of Verzekering)
    ''' <summary>
    ''' Plans sent with each request; ShowPien checks whether this is Nothing or empty when the
    ''' service answer contains "error".
    ''' </summary>
    Private _CurrentPlannen As New List(Of Plan)
    Private _CurrentPatient As Patient
    ''' <summary>
    ''' HTML from the last successful ShowPien call, exposed through the URLPien property.
    ''' </summary>
    Private _strHTMLPien As String
    Friend Property GetCurrentPath As String
        Get
            Return m_strCurrentPath
        End Get
        Set(value As String)
            m_strCurrentPath = value
        End Set
    End Property
    Friend Property UserProfile_AppData_Directory_Temp As String
        Get
            Return m_strUserProfile_AppData_Directory_Temp
        End Get
        Set(value As String)
            m_strUserProfile_AppData_Directory_Temp = value
        End Set
    End Property
    Friend Property GetCurrentPath_Photos As String
        Get
            Return m_strCurrentPath_Photos
        End Get
        Set(value As String)
            m_strCurrentPath_Photos = value
        End Set
    End Property
    Friend Property CurrentPatient As Patient
        Get
            Return _CurrentPatient
        End Get
        Set(ByVal value As Patient)
            _CurrentPatient = value
        End Set
    End Property

    Friend Property CurrentVerzekeringen As List(Of Verzekering)
        Get
            Return _CurrentVerzekeringen
        End Get
        Set(ByVal value As List(Of Verzekering))
            _CurrentVerzekeringen = value
        End Set
    End Property

    Friend Property CurrentPlannen As List(Of Plan)
        Get
            Return _CurrentPlannen
        End Get
        Set(ByVal value As List(Of Plan))
            _CurrentPlannen = value
        End Set
    End Property

    Public Property OpenInSeparateWindow As Boolean
        Get
            Return m_bOpenInSeparateWindow
        End Get
        Set(ByVal value As Boolean)
            m_bOpenInSeparateWindow = value
        End Set
    End Property

    ''' <summary>
    ''' Rewrites text of the form "X, Y" as "Y X" by moving whatever follows the first comma in
    ''' front of whatever precedes it, and does this separately on each side of the first hyphen.
    ''' Example: "B, A-D, C" splits into "B, A" and "D, C", which become "A B" and "C D", joined as
    ''' "A B-C D". Only the first comma of each part is used, empty or all-blank input returns "",
    ''' and any exception returns the input unchanged.
    ''' </summary>
    Friend Function PlacePreFixInFront(ByVal strToDo As String) As String
        Try
            Dim intPos As Integer
            Dim strFirstPart As String = Trim(strToDo), strLastPart As String = ""
            If Not strFirstPart = "" Then
                If InStr(strFirstPart, "-") > 0 Then
                    intPos = InStr(strFirstPart, "-")
                    ' The part before the first hyphen is cut from the trimmed input, so a leading
                    ' hyphen gives an empty first part and Left with length 0.
                    strFirstPart = Trim(Left(Trim(strToDo), intPos - 1))
                    If InStr(strFirstPart, ",") > 0 Then
                        intPos = InStr(strFirstPart, ",")
                        strFirstPart = LTrim(Mid(strFirstPart, intPos + 1)) & " " & Left(strFirstPart, intPos - 1)
                    End If
                    strFirstPart = strFirstPart & "-"
                    ' The position is recomputed on the trimmed original because intPos was
                    ' overwritten by the comma search above.
                    intPos = InStr(Trim(strToDo), "-")
                    strLastPart = LTrim(Mid(Trim(strToDo), intPos + 1))
                    If InStr(strLastPart, ",") > 0 Then
                        intPos = InStr(strLastPart, ",")
                        strLastPart = LTrim(Mid(strLastPart, intPos + 1)) & " " & Left(strLastPart, intPos - 1)
                    End If
                    strFirstPart = strFirstPart & strLastPart
                Else
                    ' With no hyphen only the single comma swap is applied to the whole text.
                    If InStr(strFirstPart, ",") > 0 Then
                        intPos = InStr(strFirstPart, ",")
                        strFirstPart = LTrim(Mid(strFirstPart, intPos + 1)) & " " & Left(strFirstPart, intPos - 1)
                    End If
                End If
            End If
            Return strFirstPart
        Catch ex As Exception
            Return strToDo
        End Try
    End Function

    ''' <summary>
    ''' Cuts an upper-cased, trimmed tariff code down to a prefix chosen by the characters at fixed
    ''' positions; the rules are tested in order and the first match decides, and the trailing
    ''' sample codes show which kind of code each rule is aimed at.
    ''' </summary>
    Friend Function TariffCode2TrimmedExtendedCode(ByVal sCode As String) As String
        Dim strResult As String

        ' In VB a String compared with Nothing is also equal when it is empty, so both null and ""
        ' return "" here.
        If sCode = Nothing Then Return ""
        sCode = sCode.ToUpper().Trim()
        ' Seven spaces of padding keep Substring(3, 3), Substring(4, 2) and Substring(5, 1) in
        ' range for short codes; for a three-character code they read only spaces, no rule matches
        ' and the trimmed code itself is returned.
        sCode = sCode & "       "
        ' Characters at indexes 3 to 5 equal to WRK keep the whole code.
        If sCode.Substring(3, 3) = "WRK" Then                                               '  321-01-WRK-01
            strResult = sCode
        ElseIf sCode.Substring(3, 3) = "001" Or                                             '  381-01-001-001
            sCode.Substring(3, 3) = "002" Or                                                '  381-01-002-001
            sCode.Substring(3, 3) = "003" Or                                                '  381-01-003-001
            sCode.Substring(3, 3) = "004" Then                                              '  381-01-004-001
            ' Example: "AF0001" has "001" at index 3 and "F" at index 1, so the first four
            ' characters "AF00" are kept; without the F only the first three are kept.
            If sCode.Substring(1, 1) = "F" Then                                             '  321-05-001-001  tot kleuter tandheelkunde
                strResult = sCode.Substring(0, 4)
            Else                                                                            '  385-81-002-001  sluitingstarief
                strResult = sCode.Substring(0, 3)
            End If
        ElseIf sCode.Substring(4, 2) = "01" Or                                              '  321-01-V01-01-0
                sCode.Substring(4, 2) = "02" Or                                             '  321-01-I01-01-0
                sCode.Substring(4, 2) = "03" Or                                             '  321-01-P01-01-0
                sCode.Substring(4, 2) = "04" Then                                           '  321-01-R01-01-0
            ' Example: "ABCD01" fails the first two rules but has "01" at indexes 4 and 5, so
            ' "ABCD" is returned.
            strResult = sCode.Substring(0, 4)
        ElseIf sCode.Substring(5, 1) = "1" Or                                               '  321-01-V011-01
                sCode.Substring(5, 1) = "2" Or                                              '  321-01-I012-01
                sCode.Substring(5, 1) = "3" Or                                              '  321-01-P013-01
                sCode.Substring(5, 1) = "4" Then                                            '  321-01-R014-01
            ' Example: "ABCDE3" has "E3" at indexes 4 and 5, which is not in the list, but a "3"
            ' at index 5, so "ABCDE" is returned.
            strResult = sCode.Substring(0, 5)
        Else
            strResult = sCode
        End If
        ' Trim removes the padding again when the whole code is kept.
        Return strResult.Trim()
    End Function

    ''' <summary>
    ''' Builds a position code string from a packed number: its low digits give the number shown,
    ''' the thousands digit selects a letter, and the ten-thousands digit selects CU, CV or an extra
    ''' digit. Treatment dates before the first cut-off use one layout and later dates another, in
    ''' which some tariff IDs switch to three-digit numbers from their own cut-off. Any exception
    ''' returns "00".
    ''' </summary>
    Friend Function UPT2Code(ByVal lCountSurfaces As Long, ByVal lTariffPrivate_ID As Long, ByVal dateTreatmentDate As Date) As String
        Dim strResult As String = String.Empty
        Try
            ' The date strings are converted to Date at run time under the current culture. A date
            ' equal to the OLE Automation zero date skips this older layout and is handled by the
            ' newer one below.
            If dateTreatmentDate < "1/1/2020" AndAlso dateTreatmentDate <> "30/12/1899" Then
                'CODE SYSTEM TILL 31/12/2019
                If lCountSurfaces < 100 Then
                    ' Below 100 the number is only zero-padded, so 7 gives "07".
                    strResult = CStr(Format(lCountSurfaces, "00"))
                Else
                    ' From 100 upwards the last three digits are kept, so 12034 gives "034".
                    strResult = CStr(Format((lCountSurfaces Mod 1000), "000"))
                End If
                ' A ten-thousands digit of 8 appends CU and a 9 appends CV, with nothing after it.
                ' Example: 80034 gives "034", then "034CU".
                If lCountSurfaces \ 10000 = 8 Then
                    strResult = strResult & "CU"
                ElseIf lCountSurfaces \ 10000 Mod 10 = 9 Then
                    strResult = strResult & "CV"
                Else
                    'MAXILLA
                    If lCountSurfaces \ 1000 Mod 10 = 1 Then
                        strResult = strResult & "V"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 2 Then
                        strResult = strResult & "I"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 3 Then
                        strResult = strResult & "P"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 4 Then
                        strResult = strResult & "R"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 5 Then
                        strResult = strResult & "O"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 6 Then
                        strResult = strResult & "S"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 7 Then
                        strResult = strResult & "B"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 8 Then
                        strResult = strResult & "C"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 9 Then
                        strResult = strResult & "A"
                    ElseIf lCountSurfaces \ 10000 > 0 And lCountSurfaces \ 10000 < 5 Then
                        ' A thousands digit of 0 with a ten-thousands digit of 1 to 4 appends "0"
                        ' before that digit. Example: 20005 gives "005", then "0050", then
                        ' "00502".
                        strResult = strResult & "0"
                    End If
                    ' The ten-thousands digit 1 to 4 is appended last. Example: 12034 gives "034",
                    ' then "I" for thousands digit 2, then "1", so the result is "034I1".
                    If lCountSurfaces \ 10000 > 0 And lCountSurfaces \ 10000 < 5 Then strResult = strResult & lCountSurfaces \ 10000
                End If
                Return strResult
            End If

            ' Newer layout. Below 100, the first tariff group gets three digits from its cut-off
            ' date and the second group from a later one, and every other ID gets two. Example: 5
            ' with tariff 32707 after the first cut-off gives "005".
            If lCountSurfaces < 100 Then
                Select Case lTariffPrivate_ID
                    Case 32707, 32710, 32765, 32766, 32767, 32759
                        If dateTreatmentDate >= "1/1/2022" Then
                            strResult = CStr(Format(lCountSurfaces, "000"))
                        Else
                            strResult = CStr(Format(lCountSurfaces, "00"))
                        End If
                    Case 32740, 32742, 32752, 32760
                        If dateTreatmentDate >= "1/1/2023" Then
                            strResult = CStr(Format(lCountSurfaces, "000"))
                        Else
                            strResult = CStr(Format(lCountSurfaces, "00"))
                        End If
                    Case Else
                        strResult = CStr(Format(lCountSurfaces, "00"))
                End Select
            ElseIf lCountSurfaces < 1000 Then
                ' From here on lCountSurfaces holds only its last two digits, so the prefix and
                ' suffix checks below see zeros in the higher digits. Example: 512 becomes 12 and
                ' yields "12".
                lCountSurfaces = lCountSurfaces Mod 100
                Select Case lTariffPrivate_ID
                    Case 32707, 32710, 32765, 32766, 32767, 32759
                        If dateTreatmentDate >= "1/1/2022" Then
                            strResult = CStr(Format(lCountSurfaces, "000")) & strResult
                        Else
                            strResult = CStr(Format(lCountSurfaces, "00")) & strResult
                        End If
                    Case 32740, 32742, 32752, 32760
                        If dateTreatmentDate >= "1/1/2023" Then
                            strResult = CStr(Format(lCountSurfaces, "000"))
                        Else
                            strResult = CStr(Format(lCountSurfaces, "00"))
                        End If
                    Case Else
                        strResult = CStr(Format(lCountSurfaces, "00")) & strResult
                End Select
            Else
                ' Values of 1000 or more keep the remainder modulo 1000, at least two digits wide,
                ' so 3012 gives "12" at this point.
                strResult = CStr(Format((lCountSurfaces Mod 1000), "00"))
            End If

            ' In this layout CU or CV goes in front, so 80012 gives "12" and then "CU12".
            If lCountSurfaces \ 10000 = 8 Then
                strResult = "CU" & strResult
            ElseIf lCountSurfaces \ 10000 Mod 10 = 9 Then
                strResult = "CV" & strResult
            Else
                ' For thousands digit 5, tariffs 32761, 32762 and 32763 append A, B or C, and any
                ' other tariff zero-pads to three digits. Example: 5010 gives "10A" for 32761 and
                ' "010" for other tariffs.
                If lCountSurfaces \ 1000 Mod 10 = 5 Then                   'MAXILLA
                    If lTariffPrivate_ID = 32761 Then
                        strResult = strResult & "A"
                    ElseIf lTariffPrivate_ID = 32762 Then
                        strResult = strResult & "B"
                    ElseIf lTariffPrivate_ID = 32763 Then
                        strResult = strResult & "C"
                    ElseIf Val(strResult) < 100 Then
                        strResult = "0" & strResult
                    End If
                ElseIf lCountSurfaces \ 1000 Mod 10 = 7 Then
                    ' Thousands digit 7 keeps the last three digits, at least two wide, with no
                    ' letter, so 7034 gives "34".
                    strResult = CStr(Format(lCountSurfaces Mod 1000, "00"))
                Else
                    ' With a ten-thousands digit of 1 to 4 the text built so far is kept;
                    ' otherwise values above 1000 are cut to their last two digits before the
                    ' letter prefix below.
                    If lCountSurfaces \ 10000 > 0 And lCountSurfaces \ 10000 < 5 Then
                        strResult = strResult

                    ElseIf lCountSurfaces > 1000 Then
                        strResult = CStr(Format(lCountSurfaces Mod 100, "00"))
                    End If
                    'MAXILLA
                    If lCountSurfaces \ 1000 Mod 10 = 1 Then
                        ' Example: 3012 gives "12", then the prefix P for thousands digit 3, so
                        ' "P12".
                        strResult = "V" & strResult
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 2 Then
                        strResult = "I" & strResult
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 3 Then
                        strResult = "P" & strResult
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 4 Then
                        strResult = "R" & strResult
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 6 Then
                        strResult = "S" & strResult
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 7 Then
                        strResult = "B" & strResult
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 8 Then
                        strResult = "C" & strResult
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 9 Then
                        strResult = "A" & strResult
                    ElseIf lCountSurfaces \ 10000 > 0 And lCountSurfaces \ 10000 < 5 Then
                        ' Thousands digit 0 with a ten-thousands digit of 1 to 4 appends "0".
                        ' Example: 20005 gives "05", then "050".
                        strResult = strResult & "0"
                    End If
                End If
            End If
            Return strResult
        Catch ex As Exception
            ' Any exception during the formatting yields "00".
            Return "00"
        End Try
    End Function

    Friend Function GetPatient() As Patient

        Return CurrentPatient

    End Function

    ''' <summary>
    ''' Fixed identification of the calling software; it goes into every PienRequest and is also
    ''' passed separately to the service calls.
    ''' </summary>
    Friend Function GetSoftware() As Software

        Return New Software With {
            .Leverancier = "MeldaVik",
            .Naam = "MeldaVik",
            .PienInterface = "3.0",
            .Versie = "3.01"
            }
    End Function

    Friend Function GetVerzekeringen() As List(Of Verzekering)

        Return CurrentVerzekeringen

    End Function

    Friend Function GetPlannen() As List(Of Plan)

        Return CurrentPlannen

    End Function

    ''' <summary>
    ''' Built fresh on each service call, so it carries whatever patient, plans and insurances the
    ''' caller set just before.
    ''' </summary>
    Private Function GetPienRequest() As PienRequest

        Return New PienRequest With {
            .Patient = GetPatient(),
            .Plannen = GetPlannen(),
            .Software = GetSoftware(),
            .Verzekeringen = GetVerzekeringen()
        }

    End Function

    ''' <summary>
    ''' Reads the StartUp settings under the chosen registry path to build the connection string and
    ''' decide between production and test. It then derives the letters, temp and photo folders from
    ''' the database location and returns the letters folder. With no DatabaseNameAndDirectory
    ''' value, a Jet database under the roaming application data folder is assumed. If anything
    ''' throws before the letters path is set, a message box is shown and that path stays empty.
    ''' </summary>
    Friend Function CurrentPath() As String
        Dim strCurrentPath As String = String.Empty
        Dim strDatabaseNameAndDirectory As String = String.Empty
        ' Default registry folder named by CurrentSoftwareTitle; the command text below can
        ' replace it.
        m_strRegistryPath = "Software\VB and VBA Program Settings\" & CurrentSoftwareTitle() & "\"
        If Trim(My.Application.MijnCommand.ToString()) <> "" Then
            ' Command text that contains "]" overrides the registry folder with the text from
            ' index 2 up to the bracket, so "/[Other]" selects the folder Other. This runs before
            ' the Try, and it expects at least two characters before the bracket.
            Dim iReturnPosition As Integer = My.Application.MijnCommand.ToString().IndexOf("]")
            If iReturnPosition > -1 Then
                Dim strRegistry As String = Trim(My.Application.MijnCommand.ToString().Substring(2, iReturnPosition - 2))
                If strRegistry <> "" Then
                    m_strRegistryPath = "Software\VB and VBA Program Settings\" & strRegistry & "\"
                End If
            End If
        End If
        Try
            ' With the ?. operator a missing StartUp key counts the same as a missing value.
            ' Registry key names are not case-sensitive, so StartUp and Startup open the same key.
            If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "StartUp")?.GetValue("DatabaseNameAndDirectory") IsNot Nothing Then
                ' The file extension in the stored path picks the provider: .accdb uses ACE, .mdf
                ' uses SQL Server through SQLOLEDB, and anything else uses Jet.
                If InStr(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString, ".accdb") Then
                    'ACCESS
                    m_strConnection = "Provider=Microsoft.ACE.OLEDB.12.0;User Id=admin;Password=;Data Source=" & My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString
                ElseIf InStr(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString, ".mdf") Then
                    'SQLSERVER
                    Dim strDataSource As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_DataSource").ToString()
                    ' These values, and SQLServer_DataSource above, are read with ToString, so
                    ' each must exist for an .mdf setup; a missing one throws into the Catch and
                    ' leaves the connection string unchanged.
                    Dim strInitialCatalog As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_InitialCatalog").ToString()
                    Dim strUserId As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_UserId").ToString()
                    ' Pool parameters are appended with no separator, so the stored text has to
                    ' begin with its own semicolon.
                    Dim strPoolParams As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_PoolParams").ToString()
                    Dim strPassword As String = String.Empty
                    Dim strEncryptedPassword As String = String.Empty

                    ' An empty user id means Windows authentication, and no password lookup takes
                    ' place.
                    If strUserId = "" Then
                        'windows identification
                        strPassword = ""
                    ElseIf strUserId = "" Then
                        'windows identification
                        strPassword = ""
                    Else
                        ' Password sources, in order: the plain SQLServer_Password value, then a
                        ' SQLServer_Password_Hashed value of exactly 32 characters decoded by
                        ' GetPassword_UnHashed, then a prompt to the user, then a built-in
                        ' fallback.
                        strPassword = ""
                        If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "StartUp").GetValue("SQLServer_Password") IsNot Nothing Then
                            strPassword = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_Password").ToString()
                        End If
                        If strPassword = "" Then
                            If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "StartUp").GetValue("SQLServer_Password_Hashed") IsNot Nothing Then
                                strEncryptedPassword = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_Password_Hashed").ToString()
                            End If
                            ' Only a value of exactly 32 characters is decoded, which keeps the
                            ' fixed index 29 read in GetPassword_UnHashed within range.
                            If strEncryptedPassword.Length = 32 Then
                                strPassword = GetPassword_UnHashed(strEncryptedPassword)
                            End If
                            If strPassword = "" Then
                                'FOR NONE ENCRYPTED PASSWORDS
                                strPassword = InputBox("De toegangscode tot SQL Server:", "MeldaVik SQL")
                                If strPassword = "" Then strPassword = "<SQL_SERVER_PASSWORD>"
                            End If
                        End If
                    End If
                    If strUserId = "" Then
                        ' Integrated Security=SSPI logs in with the Windows account of the running
                        ' process.
                        m_strConnection = "Provider=SQLOLEDB;Data Source=" & strDataSource & ";Integrated Security=SSPI;Initial Catalog=" & strInitialCatalog & strPoolParams
                    Else
                        m_strConnection = "Provider=SQLOLEDB;Data Source=" & strDataSource & ";Initial Catalog=" & strInitialCatalog & ";User Id=" & strUserId & ";Password=" & strPassword & strPoolParams
                    End If
                    ' Only this branch sets the SQL Server flag; the Access and Jet branches leave
                    ' it at its previous value.
                    m_bIsSQLServer = True
                Else
                    'Jet as default
                    m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;User Id=admin;Password=;Data Source=" & My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString()
                End If
                ' The stored path is read again here because the folder paths below are derived
                ' from it.
                strDatabaseNameAndDirectory = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "StartUp").GetValue("DatabaseNameAndDirectory").ToString()
            Else
                ' The default path contains "Test" in its folder name, so the test branch below is
                ' taken and IsProduction becomes False.
                strDatabaseNameAndDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToString() & "\MeldaVik\Database Test\MeldaVik.mdb"
                m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;User Id=admin;Password=;Data Source=" & strDatabaseNameAndDirectory
            End If
            m_strCurrentDatabaseNameAndDirectory = strDatabaseNameAndDirectory
            ' For SQL Server the recorded path points at the .ini file next to the .mdf, not at
            ' the .mdf itself.
            If InStr(m_strCurrentDatabaseNameAndDirectory, "MeldaVikSQL.mdf") Then
                m_strCurrentDatabaseNameAndDirectory = Replace(m_strCurrentDatabaseNameAndDirectory, "\MeldaVikSQL.mdf", "\MeldaVikSQL.ini")
            End If
            ' Any occurrence of "Test" anywhere in the full path, including folder names, marks a
            ' test setup.
            If InStr(strDatabaseNameAndDirectory, "Test") Then
                IsProduction = False
                If InStr(strDatabaseNameAndDirectory, "MeldaVik.mdb") Then
                    ' The letters folder sits next to the database file: D:\Db\MeldaVik.mdb
                    ' becomes D:\Db\MeldaVikLetters\.
                    strCurrentPath = Replace(strDatabaseNameAndDirectory, "\MeldaVik.mdb", "\MeldaVikLetters\")
                ElseIf InStr(strDatabaseNameAndDirectory, "MeldaVik.accdb") Then
                    strCurrentPath = Replace(strDatabaseNameAndDirectory, "\MeldaVik.accdb", "\MeldaVikLetters\")
                ElseIf InStr(strDatabaseNameAndDirectory, "MeldaVikSQL.mdf") Then
                    strCurrentPath = Replace(strDatabaseNameAndDirectory, "\MeldaVikSQL.mdf", "\MeldaVikLetters\")
                Else
                    ' An unrecognized database file name falls back to a letters folder under My
                    ' Documents.
                    strCurrentPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments).ToString() & "\MeldaVik\Database Test\MeldaVikLetters\"
                End If
            Else
                IsProduction = True
                If InStr(strDatabaseNameAndDirectory, "MeldaVik.mdb") Then
                    strCurrentPath = Replace(strDatabaseNameAndDirectory, "\MeldaVik.mdb", "\MeldaVikLetters\")
                ElseIf InStr(strDatabaseNameAndDirectory, "MeldaVik.accdb") Then
                    strCurrentPath = Replace(strDatabaseNameAndDirectory, "\MeldaVik.accdb", "\MeldaVikLetters\")
                ElseIf InStr(strDatabaseNameAndDirectory, "MeldaVikSQL.mdf") Then
                    strCurrentPath = Replace(strDatabaseNameAndDirectory, "\MeldaVikSQL.mdf", "\MeldaVikLetters\")
                Else
                    strCurrentPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments).ToString() & "\MeldaVik\Database Test\MeldaVikLetters\"
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Pien Support. Fout: " & ex.Message, m_strAppTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try

        ' The temp and photo folders are siblings of the letters folder, made by swapping its last
        ' folder name.
        m_strUserProfile_AppData_Directory_Temp = Replace(strCurrentPath, "\MeldaVikLetters\", "\Temp\")
        m_strCurrentPath_Photos = Replace(strCurrentPath, "\MeldaVikLetters\", "\MeldaVikPhotos\")

        m_strCurrentPath = strCurrentPath

        Return strCurrentPath
    End Function

    ''' <summary>
    ''' XORs each byte of the input, taken as UTF-8, with the key bytes in turn and wraps to the
    ''' first key byte after the last. With a three-character key, input bytes 0, 1, 2 and 3 use key
    ''' bytes 0, 1, 2 and 0. The result is read as ASCII, so any byte above 127 becomes "?". Empty
    ''' input returns "", and an exception shows a message and returns "".
    ''' </summary>
    Private Function DecryptString(ByVal SQLServer_Password_Hashed As String) As String
        Dim lLp1 As Integer
        Dim lLpPass As Integer
        Dim lLenPass As Integer
        Dim lAsciPass As Integer
        Dim lLenKey As Integer
        Dim lAsciKey As Integer
        Try

            lLenPass = Len(SQLServer_Password_Hashed) - 1
            If lLenPass < 0 Then Return ""

            Dim myEncoder As New System.Text.UTF8Encoding()
            Dim bArray As Byte() = myEncoder.GetBytes(SQLServer_Password_Hashed)
            Dim b99 As Byte() = myEncoder.GetBytes(strEncryptionKey)
            ' b9 starts as a same-length byte array of the input and is overwritten in place with
            ' the XOR results.
            Dim b9 As Byte() = myEncoder.GetBytes(SQLServer_Password_Hashed)
            lLenKey = Len(strEncryptionKey) - 1
            lLpPass = 0
            For lLp1 = 0 To lLenPass
                ' Wraps the key index once it passes the last key position.
                If lAsciKey > lLenKey Then lAsciKey = 0
                b9(lLpPass) = bArray(lLp1) Xor b99(lAsciKey)
                lLpPass = lLpPass + 1
                lAsciKey = lAsciKey + 1
            Next
            Dim strTemp As String = myEncoder.GetString(b9)
            Dim strDecrypted As String = System.Text.Encoding.ASCII.GetString(b9)
            Return strDecrypted

        Catch ex As Exception
            MessageBox.Show("Password conversie is niet mogelijk, neem contact op met systeembeheer of met MeldaVik." & Environment.NewLine & Environment.NewLine & "Pien Support. Fout: " & ex.Message, m_strAppTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Picks the encoded part out of a 32-character stored value. The character at index 2 minus 47
    ''' is the length, and the character at index 29 minus 47 is the 1-based start for Mid. Example:
    ''' "5" (ASCII 53) and "3" (ASCII 51) give length 6 from position 4, which is zero-based indexes
    ''' 3 to 8, and that slice goes to DecryptString. Values of three characters or fewer return "",
    ''' and errors show a message and return "".
    ''' </summary>
    Private Function GetPassword_UnHashed(ByVal SQLServer_Password_Hashed As String) As String
        Try
            Dim lChrPass1 As Integer
            Dim lChrPass2 As Integer
            Dim strTemp As String = SQLServer_Password_Hashed
            If strTemp.Length <= 3 Then Return ""
            lChrPass1 = Asc(strTemp.Substring(2, 1)) - 47
            lChrPass2 = Asc(strTemp.Substring(29, 1)) - 47
            Return DecryptString(Mid(strTemp, lChrPass2, lChrPass1))
        Catch ex As Exception
            MessageBox.Show("Password conversie is niet mogelijk, neem contact op met systeembeheer of met MeldaVik." & Environment.NewLine & Environment.NewLine & "Pien Support. Fout: " & ex.Message, m_strAppTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Return ""
        End Try
    End Function
    Friend Property PathHelpFile As String
        Get
            Return m_strPathHelpFile
        End Get
        Set(value As String)
            m_strPathHelpFile = value
        End Set
    End Property

    Friend Property IsHighDPI As Boolean
        Get
            IsHighDPI = m_bIsHighDPI
        End Get
        Set(value As Boolean)
            m_bIsHighDPI = value
        End Set
    End Property
    Friend Property IsSQLServer As Boolean
        Get
            IsSQLServer = m_bIsSQLServer
        End Get
        Set(value As Boolean)
            m_bIsSQLServer = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the HTML stored by ShowPien, not an address.
    ''' </summary>
    Friend Property URLPien As String
        Get
            URLPien = _strHTMLPien
        End Get
        Set(value As String)
            _strHTMLPien = value
        End Set
    End Property
    ''' <summary>
    ''' Connection string from CurrentPath; InitilizeAll creates and opens con with it.
    ''' </summary>
    Friend Property CurrentConnection As String
        Get
            CurrentConnection = m_strConnection
        End Get
        Set(value As String)
            m_strConnection = value
        End Set
    End Property
    Friend Property ApplicationTitle As String
        Get
            ApplicationTitle = m_strAppTitle
        End Get
        Set(value As String)
            m_strAppTitle = value
        End Set
    End Property
    ''' <summary>
    ''' Also names the default registry folder that CurrentPath uses.
    ''' </summary>
    Friend Function CurrentSoftwareTitle() As String
        Return "MeldaVik"
    End Function
    ''' <summary>
    ''' Returns only the cached value; GetCurrentVersionMeldaVik refreshes it.
    ''' </summary>
    Friend Function CurrentVersionMeldaVik() As Long
        Return m_lCurrentVersionMeldaVik
    End Function
    Friend Property IsOntop As Boolean
        Get
            Return m_bIsProduction
        End Get
        Set(value As Boolean)
            m_bIsProduction = value
        End Set
    End Property
    Friend Property IsProduction As Boolean
        Get
            Return m_bIsProduction
        End Get
        Set(value As Boolean)
            m_bIsProduction = value
        End Set
    End Property
    ''' <summary>
    ''' Changing it after startup affects later registry reads in InitilizeAll but does not rebuild
    ''' the connection string.
    ''' </summary>
    Friend Property RegistryPath As String
        Get
            RegistryPath = m_strRegistryPath
        End Get
        Set(value As String)
            m_strRegistryPath = value
        End Set
    End Property
    ''' <summary>
    ''' Fixed web-app initialization address used by ShowWebApp, independent of the registry-based
    ''' URLPienSupportAddress.
    ''' </summary>
    Public ReadOnly Property URLPienSupportWebAppAddress As String
        Get
            If IsProduction Then
                Return "https://api.piensupport.nl/calculation/v1/init-webapp"
            Else
                Return "https://api.piensupport.nl/calculation/v1/init-webapp"
            End If
        End Get
    End Property
    Public ReadOnly Property URLPienSupportDefaultAddress As String
        Get
            If IsProduction Then
                Return "https://api.piensupport.nl/calculation/v1"
            Else
                Return "https://api.piensupport.nl/calculation/v1"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Base address for ShowPien and ShowPdf, filled by InitilizeAll from the production or test
    ''' registry value.
    ''' </summary>
    Public Property URLPienSupportAddress As String
        Get
            Return m_strURLPienSupportAddress
        End Get
        Set(ByVal value As String)
            m_strURLPienSupportAddress = value
        End Set
    End Property
    Private Const URL_PienSupport_Test As String = "https://api.piensupport.nl/calculation/v1"
    Private Const URL_PienSupport_WebApp_Test As String = "https://api.piensupport.nl/calculation/v1/init-webapp"
    Private Const URL_PienSupport_Productie As String = "https://api.piensupport.nl/calculation/v1"
    Private Const URL_PienSupport_WebApp_Productie As String = "https://api.piensupport.nl/calculation/v1/init-webapp"
    Private Const URL_PienSupport_Website As String = "http://www.vecozo.nl"
    Public ReadOnly Property URLPienWebsite As String
        Get
            Return URL_PienSupport_Website
        End Get
    End Property
    ''' <summary>
    ''' Returns everything up to and including the last "/" of URLPienSupportAddress, so "a/b/c"
    ''' gives "a/b/"; with no slash it shows a warning and returns the address unchanged.
    ''' </summary>
    Friend ReadOnly Property URLPienBase As String
        Get
            Dim strAddress As String = m_strURLPienSupportAddress
            If m_strURLPienSupportAddress.IndexOf("/") > -1 Then
                strAddress = strAddress.Substring(0, m_strURLPienSupportAddress.LastIndexOf("/") + 1)
            Else
                MessageBox.Show("Geen geldig Pien Support URL.", m_strAppTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.Cancel)
            End If
            Return strAddress
        End Get
    End Property

    Friend Property X509CertificateFriendlyName As String
        Get
            Return m_strX509CertificateFriendlyName
        End Get
        Set(ByVal value As String)
            m_strX509CertificateFriendlyName = value
        End Set
    End Property

    ''' <summary>
    ''' Makes text usable as a file name. Each character in the list, including the dot, becomes a
    ''' space, runs of spaces are collapsed, and the result is cut to 245 characters and trimmed.
    ''' Example: "x: y/z" becomes "x  y z" and then "x y z".
    ''' </summary>
    Friend Function FilteredFileName(ByVal strFileName As String) As String
        Dim nChar As Integer
        Dim strFileNameTemp As String = strFileName
        For nChar = 1 To Len(strFileNameTemp)
            Select Case Mid(strFileNameTemp, nChar, 1)
                Case "\", "/", ":", "*", "?", "<", ">", "|", "'", ".", """", "(", ")", "&"
                    ' The Mid statement overwrites one character in place, so the string length
                    ' and the loop bound stay fixed.
                    Mid(strFileNameTemp, nChar, 1) = " "
            End Select
        Next
        ' Each pass replaces every match left by the previous pass: a run of five spaces becomes
        ' two spaces after this line and one after the last pass.
        strFileNameTemp = Replace(strFileNameTemp, "    ", " ")
        strFileNameTemp = Replace(strFileNameTemp, "    ", " ")
        strFileNameTemp = Replace(strFileNameTemp, "   ", " ")
        strFileNameTemp = Replace(strFileNameTemp, "  ", " ")
        ' The limit is applied after collapsing and before Trim, so the result can be shorter than
        ' 245.
        If strFileNameTemp.Length > 245 Then strFileNameTemp = strFileNameTemp.Substring(0, 245)
        Return strFileNameTemp.Trim
    End Function

    ''' <summary>
    ''' Reads a version number from the Description_Dutch text of the TariffPrivate row with ID 0,
    ''' but only when the fixed Startup key has an Exe_Directory value; otherwise it returns 0. Val
    ''' takes the leading number, so "12 abc" gives 12, and with several rows the last one read
    ''' wins. The Finally assigns the function result, so any failure returns 0 after a message.
    ''' </summary>
    Friend Function GetCurrentVersionMeldaVik() As Long
        Dim strSQL As String
        Dim cmd As OleDbCommand
        Dim rs As OleDbDataReader
        m_lCurrentVersionMeldaVik = 0
        Try
            ' State is a flag value, so the Open bit is tested with And; con must already have
            ' been created by InitilizeAll.
            If (con.State And ConnectionState.Open) = 0 Then con.Open()
            ' This key path is fixed and does not follow m_strRegistryPath.
            If My.Computer.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\MeldaVik\Startup") IsNot Nothing Then
                If My.Computer.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\MeldaVik\Startup").GetValue("Exe_Directory") IsNot Nothing Then
                    strSQL = String.Empty
                    strSQL = "SELECT "
                    strSQL = strSQL & "Description_Dutch "
                    strSQL = strSQL & "FROM TariffPrivate "
                    strSQL = strSQL & "WHERE TariffPrivate_ID = 0"
                    cmd = New OleDbCommand(strSQL, con)
                    rs = cmd.ExecuteReader(CommandBehavior.Default)
                    While rs.Read()
                        m_lCurrentVersionMeldaVik = CLng(Val(rs.Item(0).ToString()).ToString())
                    End While
                    rs.Close()
                End If
            End If
        Catch dbEx As OleDbException
            MessageBox.Show("OleDbException: " & dbEx.Message, m_strAppTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.Cancel)
        Catch ex As Exception
            MsgBox("GetCurrentVersionMeldaVik fout:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
        Finally
            GetCurrentVersionMeldaVik = m_lCurrentVersionMeldaVik
        End Try
    End Function

    ''' <summary>
    ''' Asks PienX509CertificateRetriever for the certificate named by X509CertificateFriendlyName.
    ''' A missing certificate or an exception shows a message and returns Nothing, which ShowPien,
    ''' ShowPdf and ShowWebApp each treat as "certificate not found".
    ''' </summary>
    Friend Function GetPienCertificates() As X509Certificate2
        Try
            Dim certificateRetriever As New PienX509CertificateRetriever(X509CertificateFriendlyName)
            Dim certificate As X509Certificate2 = certificateRetriever.Retrieve()
            If certificate IsNot Nothing Then
                Return certificate
            Else
                MsgBox("Het certificaat voor Pien is niet ingesteld.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
            End If
        Catch ex As Exception
            MsgBox("GetPienCertificates fout:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Posts the request to the reimbursement/html endpoint under URLPienSupportAddress. An empty
    ''' return means success, with the HTML available through URLPien; any other return is a message
    ''' for the user. bOnlyPolicy and SortOrderMeldaVik are only passed on to ToJSONString.
    ''' </summary>
    Friend Function ShowPien(bOnlyPolicy As Boolean, SortOrderMeldaVik As Boolean) As String
        ' Cleared first, so every non-empty return leaves URLPien empty.
        _strHTMLPien = ""
        Try
            Dim strURLPienSupportAddress As String = URLPienSupportAddress
            Dim pienRequest As PienRequest = GetPienRequest()
            Dim certificate As X509Certificate2 = GetPienCertificates()
            If certificate IsNot Nothing Then
                Dim clientCreateHttpWebRequest As HttpWebRequest = (New PienWebClient(certificate)).GetHttpWebRequest(New Uri(strURLPienSupportAddress & "/reimbursement/html"))
                Dim service As New PienSupportService(clientCreateHttpWebRequest)
                ' Replaces the stored name with the FriendlyName of the certificate that was
                ' found, for later calls.
                X509CertificateFriendlyName = certificate.FriendlyName
                Dim software As Software = GetSoftware()
                Dim strHtmlReceived As String = service.GetResponseJSON(pienRequest.ToJSONString(bOnlyPolicy, SortOrderMeldaVik), software)
                If strHtmlReceived.Length > 0 Then
                    ' A response that begins with the 14-character marker "MeldaVik error" is an
                    ' error, and Substring(15) drops the marker plus one separator character. A
                    ' non-empty response shorter than 14 characters makes Substring throw and ends
                    ' in the Catch.
                    If strHtmlReceived.Substring(0, 14) = "MeldaVik error" Then
                        Dim strMessge As String = strHtmlReceived.Substring(15).Trim() & Environment.NewLine & Environment.NewLine & "De Pien Support service geeft aan dat er interne fouten zijn opgetreden. Neem contact op met Pien Support."
                        MsgBox(strMessge, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
                        Return strMessge
                    Else
                        ' Any other "error" in the response is still kept as HTML when only the
                        ' policy was asked for or when plans were sent; with no plans, a fixed
                        ' explanation is returned instead.
                        If InStr(strHtmlReceived, "error") > 0 Then
                            If bOnlyPolicy Then
                                _strHTMLPien = strHtmlReceived
                                Return ""
                            Else
                                If _CurrentPlannen Is Nothing Then
                                    Return "    Er is geen begroting ingediend." &
                                           Environment.NewLine & Environment.NewLine & " - MeldaVik stuurt begrotingen in van maximaal 1 jaar oud." &
                                           Environment.NewLine & Environment.NewLine & " - De begroting mag NIET als inactief zijn aangemerkt." &
                                           Environment.NewLine & Environment.NewLine & " - Verander de periode voor een hernieuwde bevraging."
                                ElseIf _CurrentPlannen.Count = 0 Then
                                    Return "    Er is geen begroting ingediend." &
                                           Environment.NewLine & Environment.NewLine & " - MeldaVik stuurt begrotingen in van maximaal 1 jaar oud." &
                                           Environment.NewLine & Environment.NewLine & " - De begroting mag NIET als inactief zijn aangemerkt." &
                                           Environment.NewLine & Environment.NewLine & " - Verander de periode voor een hernieuwde bevraging."
                                Else
                                    _strHTMLPien = strHtmlReceived
                                    Return ""
                                End If
                            End If
                        Else
                            _strHTMLPien = strHtmlReceived
                            Return ""
                        End If
                    End If
                Else
                    ' An empty response is reported as no answer from the server.
                    Return "Er is geen antwoord van de Pien Support server."
                End If
            Else
                Dim strError As String = $"Het X509 certificaat met de naam '{X509CertificateFriendlyName}' kan niet gevonden worden."
                MsgBox(strError, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
                Return strError
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            ' The exception text is both shown and returned, so callers see a non-empty string.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Posts the same request to the fixed web-app address and opens the link found in the response
    ''' in the default browser. Returns the raw response on success, and Nothing on a "MeldaVik
    ''' error" response, a missing certificate or an exception.
    ''' </summary>
    Friend Function ShowWebApp(bOnlyPolicy As Boolean, SortOrderMeldaVik As Boolean) As String
        ShowWebApp = Nothing
        Try
            Dim strURLPienSupportAddress As String = URLPienSupportWebAppAddress
            Dim pienRequest As PienRequest = GetPienRequest()
            Dim certificate As X509Certificate2 = GetPienCertificates()
            If certificate IsNot Nothing Then
                Dim clientCreateHttpWebRequest As HttpWebRequest = (New PienWebClient(certificate)).GetHttpWebRequest(New Uri(strURLPienSupportAddress))
                Dim service As New PienSupportService(clientCreateHttpWebRequest)
                X509CertificateFriendlyName = certificate.FriendlyName
                Dim software As Software = GetSoftware()
                Dim strResponse As String = service.GetResponseJSON(pienRequest.ToJSONString(bOnlyPolicy, SortOrderMeldaVik), software)
                If Not strResponse.StartsWith("MeldaVik error") Then
                    'open MeldaVik web browser
                    Dim myProcess As New Process()
                    Dim browser = GetDefaultBrowser()
                    myProcess.StartInfo.UseShellExecute = True
                    myProcess.StartInfo.FileName = browser
                    ' Quotes inside the extracted URL are removed and the whole URL is wrapped in
                    ' quotes, so it reaches the browser as one argument.
                    myProcess.StartInfo.Arguments = """" & extractUrlFromWebappInitPage(strResponse).Replace("""", "") & """"
                    myProcess.Start()
                    Return strResponse
                Else
                    Dim strMessge As String = strResponse.Substring(15).Trim() & Environment.NewLine & Environment.NewLine & "De Pien Support WebApp service geeft aan dat er interne fouten zijn opgetreden. Neem contact op met Pien Support."
                    MsgBox(strMessge, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
                    Return Nothing
                End If
            Else
                MsgBox($"Het X509 certificaat met de naam '{X509CertificateFriendlyName}' kan niet gevonden worden.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Pulls the redirect URL out of the init page by cutting text. The page must contain
    ''' "redirector" and "content"; the text after the first semicolon, up to the next one or the
    ''' end, is taken, tags are stripped, and then 5 characters are dropped from the front and 3
    ''' from the end. Example: a 20-character piece keeps its characters 5 to 16. A piece shorter
    ''' than 8 characters makes Substring throw.
    ''' </summary>
    Private Function extractUrlFromWebappInitPage(ByVal htmlWebappInit As String) As String
        If (InStr(htmlWebappInit, "redirector") = 0) Then
            Return ""
        End If
        If (InStr(htmlWebappInit, "content") = 0) Then
            Return ""
        End If

        ' its not clear why there are 2 meta content, therefore focused on number 2
        Dim sList As String() = htmlWebappInit.Split(";"c)
        If (sList.Length < 2) Then
            Return ""
        End If

        Dim strUrl = Regex.Replace(sList(1), "<.*?>", "")
        strUrl = strUrl.Replace("</head></html>", "")
        strUrl = strUrl.Substring(5, strUrl.Length - 8) ' remove leading URL= and trailing " left over of the original string removal
        Return strUrl
    End Function

    ''' <summary>
    ''' Finds the executable that opens .htm files for the current user: the UserChoice ProgId, then
    ''' the default value of that ProgId's shell\open\command, lowercased, with quotes removed and
    ''' cut after the last ".exe". If any of that throws, the open command of the HTTP protocol is
    ''' used the same way. If that also fails, the returned text is the error description rather
    ''' than a path.
    ''' </summary>
    Friend Function GetDefaultBrowser() As String
        Dim result As String = String.Empty
        Dim removeStrings As String = """"
        Dim regKey As RegistryKey = Nothing

        Try
            'set the registry key we want to open
            Dim approgId As String = CStr(Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.htm\UserChoice", False).GetValue("ProgId"))
            regKey = Registry.ClassesRoot.OpenSubKey(approgId + "\shell\open\command", False)

            'get rid of the enclosing quotes
            result = regKey.GetValue(Nothing).ToString().ToLower().Replace(removeStrings, "")

            ' Example: a command such as "c:\b\b.exe" --flag %1 loses its quotes and becomes
            ' c:\b\b.exe --flag %1, which is cut to c:\b\b.exe.
            If Not result.EndsWith("exe") Then
                'get rid of all command line arguments (The first .exe is the one we want)
                result = result.Substring(0, result.LastIndexOf(".exe") + 4)
            End If

        Catch ex As Exception
            Dim errorValue As String = String.Format("ERROR: An exception of type: {0} occurred in method: {1} in the following module: {2}", ex.GetType(), ex.TargetSite, "GetDefaultBrowser")
            'retrieve the fallback application in case the registry key could not be retrieved
            Try
                regKey = My.Computer.Registry.ClassesRoot.OpenSubKey("HTTP\shell\open\command", False)
                result = regKey.GetValue(Nothing).ToString().ToLower().Replace(removeStrings, "")

                If Not result.EndsWith("exe") Then
                    'get rid of all command line arguments (The first .exe is the one we want)
                    result = result.Substring(0, result.LastIndexOf(".exe") + 4)
                End If
            Catch ex2 As Exception
                result = errorValue
            End Try

        Finally
            ' Closes the command key from whichever branch opened it last.
            If regKey IsNot Nothing Then
                regKey.Close()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Posts to reimbursement/pdf and returns the stream from GetResponsePDF. When no stream comes
    ''' back, the text that GetResponsePDF left in strHtmlReceived is shown from index 15, the same
    ''' offset ShowPien uses to skip the "MeldaVik error" marker. Returns Nothing on that path, with
    ''' no certificate, or after an exception.
    ''' </summary>
    Friend Function ShowPdf(bOnlyPolicy As Boolean, SortOrderMeldaVik As Boolean) As IO.Stream
        ShowPdf = Nothing
        Dim strHtmlReceived As String = String.Empty
        Try
            Dim strURLPienSupportAddress As String = URLPienSupportAddress
            Dim pienRequest As PienRequest = GetPienRequest()
            Dim certificate As X509Certificate2 = GetPienCertificates()
            If certificate IsNot Nothing Then
                Dim clientCreateHttpWebRequest As HttpWebRequest = (New PienWebClient(certificate)).GetHttpWebRequest(New Uri(strURLPienSupportAddress & "/reimbursement/pdf"))
                Dim service As New PienSupportService(clientCreateHttpWebRequest)
                X509CertificateFriendlyName = certificate.FriendlyName
                Dim software As Software = GetSoftware()
                Dim myStream As IO.Stream = service.GetResponsePDF(pienRequest.ToJSONString(bOnlyPolicy, SortOrderMeldaVik), software, strHtmlReceived)
                If myStream IsNot Nothing Then
                    Return myStream
                Else
                    MsgBox(strHtmlReceived.Substring(15).Trim() & Environment.NewLine & Environment.NewLine & "De Pien Support service geeft aan dat er interne fouten zijn opgetreden. Neem contact op met Pien Support.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
                    Return Nothing
                End If
            Else
                MsgBox($"Het X509 certificaat met de naam '{X509CertificateFriendlyName}' kan niet gevonden worden.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads the Pien Support settings, finds the help file and opens the shared connection. It
    ''' relies on CurrentPath having set m_strRegistryPath, IsProduction and CurrentConnection.
    ''' Production reads x509CertificateFriendlyName, pienSupportAddress_2021 and
    ''' OpenInSeparateWindow2; test reads the same names with Test inserted. Each block catches its
    ''' own errors, so a failure in the settings still lets the connection be tried.
    ''' </summary>
    Friend Sub InitilizeAll()
        Try
            ' CreateSubKey opens the PienSupport key or creates it when missing, so the OpenSubKey
            ' reads below find a key.
            If My.Computer.Registry.CurrentUser.CreateSubKey(RegistryPath & "PienSupport") IsNot Nothing Then
                ' Cleared first, so values from an earlier call do not survive when the registry
                ' has none.
                X509CertificateFriendlyName = ""
                URLPienSupportAddress = ""
                If IsProduction Then
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("x509CertificateFriendlyName") IsNot Nothing Then
                        X509CertificateFriendlyName = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("x509CertificateFriendlyName").ToString()
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("pienSupportAddress_2021") IsNot Nothing Then
                        URLPienSupportAddress = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("pienSupportAddress_2021").ToString()
                    End If
                    ' A blank or missing address falls back to the default service base.
                    If URLPienSupportAddress.Trim() = "" Then
                        URLPienSupportAddress = "https://api.piensupport.nl/calculation/v1"
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("OpenInSeparateWindow2") IsNot Nothing Then
                        ' CBool accepts "True", "False" or a number in the stored text; anything
                        ' else throws and skips the rest of this block, including the help-file
                        ' lookup.
                        OpenInSeparateWindow = CBool(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("OpenInSeparateWindow2").ToString())
                    End If
                Else
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("x509CertificateFriendlyNameTest") IsNot Nothing Then
                        X509CertificateFriendlyName = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("x509CertificateFriendlyNameTest").ToString()
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("pienSupportAddressTest_2021") IsNot Nothing Then
                        URLPienSupportAddress = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("pienSupportAddressTest_2021").ToString()
                    End If
                    If URLPienSupportAddress.Trim() = "" Then
                        URLPienSupportAddress = "https://api.piensupport.nl/calculation/v1"
                    End If
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("OpenInSeparateWindowTest2") IsNot Nothing Then
                        OpenInSeparateWindow = CBool(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "PienSupport").GetValue("OpenInSeparateWindowTest2").ToString())
                    End If
                End If
                ' A blank name, or the text "False", falls back to "Pien Support " followed by the
                ' current four-digit year.
                If X509CertificateFriendlyName.Trim() = "" Then
                    X509CertificateFriendlyName = "Pien Support " & CStr(Year(Now()))
                ElseIf X509CertificateFriendlyName.Trim() = "False" Then
                    X509CertificateFriendlyName = "Pien Support " & CStr(Year(Now()))
                End If
            Else
                MsgBox("Het certificaat voor Pien is niet ingesteld.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
            End If

            'Initializes the variable used for storing the Help file path.
            Dim drKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath)
            Dim strPathHelp As String = String.Empty
            If drKey IsNot Nothing Then
                ' Exe_Directory is joined directly to the file name, so it has to end with a
                ' backslash.
                If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("Exe_Directory") IsNot Nothing Then
                    strPathHelp = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("Exe_Directory").ToString() & "MeldaVikHelpDutch.chm"
                End If
            End If
            If Dir(strPathHelp) <> "" Then
                m_strPathHelpFile = strPathHelp
            Else
                MsgBox("Het pad van MeldaVik kan niet worden gevonden.", MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
            End If
        Catch ex As Exception
            MsgBox("MainWindow_Loaded fout:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
        Finally
            ' Runs whether or not the block above failed.
            m_bIsLoading = False
        End Try
        ' The same help-file lookup again with a different message; any exception here is ignored,
        ' so the connection below is still attempted.
        Try
            'Initializes the variable used for storing the Help file path.
            Dim drKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegistryPath)
            Dim strPathHelp As String = String.Empty
            If drKey IsNot Nothing Then
                If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("Exe_Directory") IsNot Nothing Then
                    strPathHelp = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("Exe_Directory").ToString() & "MeldaVikHelpDutch.chm"
                End If
            End If
            If Dir(strPathHelp) <> "" Then
                m_strPathHelpFile = strPathHelp
            Else
                MsgBox("Het pad van het MeldaVik helpbestand kan niet worden gevonden.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
            End If
        Catch ex As Exception
        End Try
        Try
            ' A new connection replaces con on each call; if opening fails, con stays assigned but
            ' closed, and GetCurrentVersionMeldaVik will try to open it again.
            con = New OleDbConnection(CurrentConnection)
            If (con.State And ConnectionState.Open) = 0 Then
                con.Open()
            End If
        Catch dbEx As OleDbException
            MsgBox("De verbinding met de MeldaVik database is niet gelukt bij het opstarten:" & Environment.NewLine & Environment.NewLine & dbEx.Message, MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
        Catch ex As Exception
            MsgBox("InitilizeAll Fout:" & Environment.NewLine & Environment.NewLine & ex.Message, MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
        End Try
    End Sub
End Module
