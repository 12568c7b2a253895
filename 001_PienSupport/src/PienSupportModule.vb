' Holds the current patient, insurance list and plan list in module fields, which are reachable
' both directly and through properties over the same storage. GetPienRequest bundles these with a
' fixed software descriptor. GetPollingUrl takes a request from ZorgSomMapper, posts it with a
' bearer token, and returns the polling URL from the reply, or text whose first line is "Error".
' The other functions are standalone helpers: reordering name prefixes, shortening tariff codes,
' turning an encoded number into a surface code, cleaning file names, reading a URL from a
' redirect page and finding the default browser in the registry.
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Public Module PienSupportModule
    Public _strHTMLPien As String

    ''' <summary>
    ''' Each public field backs the property of the same name below, so assigning either one changes
    ''' what GetPienRequest returns.
    ''' </summary>
    Public _CurrentPatient As Patient
    Private _updateStatus As Action(Of String)
    ''' <summary>
    ''' The lists start empty rather than Nothing, so GetPienRequest gets empty lists until
    ''' something replaces them; the patient field has no initial value and stays Nothing until set.
    ''' </summary>
    Public _CurrentVerzekeringen As New List(Of Verzekering)
    Public _CurrentPlannen As New List(Of Plan)
    Public _ZorgSomAddress As String = "https://staging.zorgsomonline.nl"
    Public Property CurrentPatient As Patient
        Get
            Return _CurrentPatient
        End Get
        Set(value As Patient)
            _CurrentPatient = value
        End Set
    End Property
    Public Property CurrentVerzekeringen As List(Of Verzekering)
        Get
            Return _CurrentVerzekeringen
        End Get
        Set(value As List(Of Verzekering))
            _CurrentVerzekeringen = value
        End Set
    End Property
    Public Property CurrentPlannen As List(Of Plan)
        Get
            Return _CurrentPlannen
        End Get
        Set(value As List(Of Plan))
            _CurrentPlannen = value
        End Set
    End Property
    ''' <summary>
    ''' The ZorgSom server that ZorgSomClient (/api/update_patient) and ZorgSomWebSocketClient (/ws,
    ''' over ws or wss) talk to.
    ''' </summary>
    Public Property ZorgSomAddress As String
        Get
            Return _ZorgSomAddress
        End Get
        Set(value As String)
            _ZorgSomAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Moves the part after a comma to the front, separately for the text before and after the
    ''' first dash, e.g. "Aaa, bb-Ccc, dd" gives "bb Aaa-dd Ccc" and "Aaa, bb" gives "bb Aaa".
    ''' </summary>
    Public Function PlacePreFixInFront(strToDo As String) As String
        Try
            Dim strPrefix As String
            Dim str1 As String
            Dim intpos As Integer
            strPrefix = Trim(strToDo)
            ' Leading pre-fix verplaatsing
            If strPrefix <> "" Then
                ' Only the first dash splits the name; any later dashes stay inside the second
                ' part, and only the first comma of each part is used.
                If InStr(strPrefix, "-") > 0 Then
                    intpos = InStr(strPrefix, "-")
                    strPrefix = Trim(Left(Trim(strToDo), intpos - 1))
                    If InStr(strPrefix, ",") > 0 Then
                        intpos = InStr(strPrefix, ",")
                        strPrefix = LTrim(Mid(strPrefix, intpos + 1)) + " " + Left(strPrefix, intpos - 1)
                    End If
                    strPrefix = strPrefix + "-"
                    intpos = InStr(Trim(strToDo), "-")
                    ' Geef de resterende blok achter het eerste - streepje in kwestie
                    str1 = LTrim(Mid(Trim(strToDo), intpos + 1))
                    If InStr(str1, ",") > 0 Then
                        intpos = InStr(str1, ",")
                        str1 = LTrim(Mid(str1, intpos + 1)) + " " + Left(str1, intpos - 1)
                    End If
                    strPrefix = strPrefix + str1
                Else
                    If InStr(strPrefix, ",") > 0 Then
                        intpos = InStr(strPrefix, ",")
                        strPrefix = LTrim(Mid(strPrefix, intpos + 1)) + " " + Left(strPrefix, intpos - 1)
                    End If
                End If
            End If
            ' Input that trims to nothing comes back trimmed; any exception returns the original
            ' input unchanged.
            Return strPrefix
        Catch ex As Exception
            Return strToDo
        End Try
    End Function
    ''' <summary>
    ''' Cuts an uppercased tariff code to its base, e.g. "xf1001" keeps "XF10", "M01001" keeps
    ''' "M01", "X10102" keeps "X101", "X11011" keeps "X1101", and a code matching no rule is
    ''' returned whole.
    ''' </summary>
    Public Function TariffCode2TrimmedExtendedCode(sCode As String) As String
        If sCode = vbNullString Then Return ""
        Dim sResult As String
        sCode = sCode.ToUpper().Trim
        ' The padding makes the fixed Substring positions up to index 5 exist even for short
        ' codes; the final Trim removes it again.
        sCode &= "       " 'rechts aanvullen tot minimaal lengte 7
        If sCode.Substring(3, 3) = "WRK" Then
            sResult = sCode
        ElseIf sCode.Substring(3, 3) = "001" Or
            sCode.Substring(3, 3) = "002" Or
            sCode.Substring(3, 3) = "003" Or
            sCode.Substring(3, 3) = "004" Then
            ' correctie hoofdstuk D.4 overige assitentie
            If sCode.Substring(1, 1) = "F" Then
                sResult = sCode.Substring(0, 4)
            Else
                sResult = sCode.Substring(0, 3)
            End If
        ElseIf sCode.Substring(4, 2) = "01" Or
            sCode.Substring(4, 2) = "02" Or
            sCode.Substring(4, 2) = "03" Or
            sCode.Substring(4, 2) = "04" Then
            ' correcties alle overige codes: verwijder begeleidingscodes
            sResult = sCode.Substring(0, 4)
        ElseIf sCode.Substring(5, 1) = "1" Or
            sCode.Substring(5, 1) = "2" Or
            sCode.Substring(5, 1) = "3" Or
            sCode.Substring(5, 1) = "4" Then
            sResult = sCode.Substring(0, 5)
        Else
            sResult = sCode
        End If
        Return sResult.Trim
    End Function
    ''' <summary>
    ''' Builds a code from a packed number: the low digits give a count, the thousands digit picks a
    ''' letter and the ten-thousands digit adds a marker. The treatment date and tariff ID decide
    ''' the layout.
    ''' </summary>
    Public Function UPT2Code(lCountSurfaces As Long, lTariffPrivate_ID As Long, dateTreatmentDate As Date) As String
        Dim strUPT As String
        Try
            strUPT = String.Empty
            ' The string literals are converted to Date under the current culture; dates before
            ' the first cutoff use the older layout, with the count first and the letter after it.
            If dateTreatmentDate < "1/1/2020" And dateTreatmentDate <> "30/12/1899" Then
                If lCountSurfaces < 100 Then
                    strUPT = Format(lCountSurfaces, "00")
                Else
                    strUPT = Format(lCountSurfaces Mod 1000, "000")
                End If
                ' E.g. 23012 gives "012", then thousands digit 3 appends "P" and ten-thousands
                ' digit 2 appends "2", giving "012P2"; 1005 gives "005V".
                If lCountSurfaces \ 10000 = 8 Then
                    strUPT = strUPT & "CU"
                ElseIf lCountSurfaces \ 10000 Mod 10 = 9 Then
                    strUPT = strUPT & "CV"
                Else
                    If lCountSurfaces \ 1000 Mod 10 = 1 Then
                        strUPT = strUPT & "V"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 2 Then
                        strUPT = strUPT & "I"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 3 Then
                        strUPT = strUPT & "P"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 4 Then
                        strUPT = strUPT & "R"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 5 Then
                        strUPT = strUPT & "O"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 6 Then
                        strUPT = strUPT & "S"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 7 Then
                        strUPT = strUPT & "B"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 8 Then
                        strUPT = strUPT & "C"
                    ElseIf lCountSurfaces \ 1000 Mod 10 = 9 Then
                        strUPT = strUPT & "A"
                    ElseIf lCountSurfaces \ 10000 > 0 And lCountSurfaces \ 10000 < 5 Then
                        strUPT = strUPT & "0"
                    End If
                    If lCountSurfaces \ 10000 > 0 And lCountSurfaces \ 10000 < 5 Then
                        strUPT = strUPT & lCountSurfaces \ 10000
                    End If
                End If
                Return strUPT
            End If
            ' For the newer layout, counts under 1000 come out as two digits, or three for the
            ' listed tariff IDs after their cutoffs. Those counts are under 100 from here on, so
            ' none of the later digit tests match and no letter is added.
            If lCountSurfaces < 100 Then
                Select Case lTariffPrivate_ID
                    Case 32707, 32710, 32759, 32765 To 32767 ' ORTHODONTIE ONDERHOUD pCIK
                        If dateTreatmentDate >= "1/1/2022" Then
                            strUPT = Format(lCountSurfaces, "000")
                        Else
                            strUPT = Format(lCountSurfaces, "00")
                        End If
                    Case 32740, 32742, 32752, 32760 ' Orthodontie onderhoud TAD
                        If dateTreatmentDate >= "1/1/2023" Then
                            strUPT = Format(lCountSurfaces, "000")
                        Else
                            strUPT = Format(lCountSurfaces, "00")
                        End If
                    Case Else
                        strUPT = Format(lCountSurfaces, "00")
                End Select

            ElseIf lCountSurfaces < 1000 Then

                ' Values from 100 to 999 keep only their last two digits, e.g. 345 becomes 45.
                lCountSurfaces = lCountSurfaces Mod 100

                Select Case lTariffPrivate_ID
                    Case 32707, 32710, 32759, 32765 To 32767 ' ORTHODONTIE ONDERHOUD pCIK
                        If dateTreatmentDate >= "1/1/2022" Then
                            strUPT = Format(lCountSurfaces, "000") & strUPT
                        Else
                            strUPT = Format(lCountSurfaces, "00") & strUPT
                        End If
                    Case 32740, 32742, 32752, 32760 ' Orthodontie onderhoud TAD
                        If dateTreatmentDate >= "1/1/2023" Then
                            strUPT = Format(lCountSurfaces, "000")
                        Else
                            strUPT = Format(lCountSurfaces, "00")
                        End If
                    Case Else
                        strUPT = Format(lCountSurfaces, "00") & strUPT
                End Select

            Else
                ' From 1000 up, the count is the remainder modulo 1000 with at least two digits,
                ' e.g. 3045 gives "45" and 3123 gives "123".
                strUPT = Format(lCountSurfaces Mod 1000, "00")
            End If
            ' The marker goes in front here, unlike the older layout, e.g. 80012 gives "CU12".
            If lCountSurfaces \ 10000 = 8 Then
                strUPT = "CU" & strUPT
            ElseIf lCountSurfaces \ 10000 Mod 10 = 9 Then
                strUPT = "CV" & strUPT
            ElseIf lCountSurfaces \ 1000 Mod 10 = 5 Then
                If lTariffPrivate_ID = 32761 Then
                    strUPT = strUPT + "A"
                ElseIf lTariffPrivate_ID = 32762 Then
                    strUPT = strUPT + "B"
                ElseIf lTariffPrivate_ID = 32763 Then
                    strUPT = strUPT + "C"
                ElseIf Val(strUPT) < 100 Then
                    strUPT = "0" & strUPT
                End If
            ElseIf lCountSurfaces \ 1000 Mod 10 = 7 Then
                strUPT = Format(lCountSurfaces Mod 1000, "00")
            Else
                ' Without a ten-thousands marker, a value above 1000 keeps two digits, e.g. 3045
                ' becomes "P45". With a marker of 1 to 4 the count stays as built, and a zero
                ' thousands digit then appends "0", e.g. 20012 gives "120".
                If lCountSurfaces \ 10000 > 0 And lCountSurfaces \ 10000 < 5 Then
                    strUPT = strUPT
                ElseIf lCountSurfaces > 1000 Then
                    strUPT = Format(lCountSurfaces Mod 100, "00")
                End If
                If lCountSurfaces \ 1000 Mod 10 = 1 Then
                    strUPT = "V" & strUPT
                ElseIf lCountSurfaces \ 1000 Mod 10 = 2 Then
                    strUPT = "I" & strUPT
                ElseIf lCountSurfaces \ 1000 Mod 10 = 3 Then
                    strUPT = "P" & strUPT
                ElseIf lCountSurfaces \ 1000 Mod 10 = 4 Then
                    strUPT = "R" & strUPT
                ElseIf lCountSurfaces \ 1000 Mod 10 = 6 Then
                    strUPT = "S" & strUPT
                ElseIf lCountSurfaces \ 1000 Mod 10 = 7 Then
                    strUPT = "B" & strUPT
                ElseIf lCountSurfaces \ 1000 Mod 10 = 8 Then
                    strUPT = "C" & strUPT
                ElseIf lCountSurfaces \ 1000 Mod 10 = 9 Then
                    strUPT = "A" & strUPT
                ElseIf lCountSurfaces \ 10000 > 0 And lCountSurfaces \ 10000 < 5 Then
                    strUPT = strUPT & "0"
                End If
            End If
            Return strUPT
        Catch ex As Exception
            ' Any exception yields "00".
            Return "00"
        End Try
    End Function

    Public Function GetPatient() As Patient
        Return CurrentPatient
    End Function

    ''' <summary>
    ''' Returns a fixed supplier, name, interface and version descriptor that GetPienRequest sends
    ''' along with the patient data.
    ''' </summary>
    Public Function GetSoftware() As Software
        Return New Software With {
            .Leverancier = "MeldaVik",
            .Naam = "MeldaVik",
            .PienInterface = "3.0",
            .Versie = "3.01"
        }
    End Function

    Public Function GetVerzekeringen() As List(Of Verzekering)
        Return CurrentVerzekeringen
    End Function

    Public Function GetPlannen() As List(Of Plan)
        Return CurrentPlannen
    End Function

    ''' <summary>
    ''' Puts the current module state into one request object; the patient and lists are the same
    ''' instances the module holds, not copies.
    ''' </summary>
    Public Function GetPienRequest() As PienRequest
        Return New PienRequest With {
            .Patient = GetPatient(),
            .Plannen = GetPlannen(),
            .Software = GetSoftware(),
            .Verzekeringen = GetVerzekeringen()
        }
    End Function
    Public Function CurrentSoftwareTitle() As String
        Return "MeldaVik"
    End Function
    ''' <summary>
    ''' Makes a name usable as a file name by turning path, wildcard, quote, dot, bracket and
    ''' ampersand characters into spaces, e.g. "a/b: c.txt" becomes "a b c txt".
    ''' </summary>
    Public Function FilteredFileName(strFileName As String) As String
        Dim strResult As String
        Dim ix As Integer
        strResult = strFileName
        ' Assigning to Mid replaces one character in place, so the length and the loop bound stay
        ' the same.
        For ix = 1 To Len(strResult)
            Select Case Mid(strResult, ix, 1)
                Case "\", "/", ":", "*", "?", "<", ">", "|", "'", ".", """", "(", ")", "&"
                    Mid(strResult, ix, 1) = " "
            End Select
        Next
        ' Each Replace makes one pass from left to right; running the sizes 4, 4, 3, 2 in this
        ' order shrinks the usual runs of spaces to one.
        strResult = Replace(strResult, "    ", " ")
        strResult = Replace(strResult, "    ", " ")
        strResult = Replace(strResult, "   ", " ")
        strResult = Replace(strResult, "  ", " ")
        ' The result is cut to 245 characters before the final Trim, so it can end up shorter.
        If strResult.Length > 245 Then strResult = strResult.Substring(0, 245)
        Return strResult.Trim
    End Function
    ''' <summary>
    ''' Reads the redirect target from a page that mentions both "redirector" and "content" by
    ''' taking the text after its first semicolon.
    ''' </summary>
    Public Function extractUrlFromWebappInitPage(htmlWebappInit As String) As String
        ' Redirect from webappinit2.html

        If InStr(htmlWebappInit, "redirector") = 0 Then Return ""
        If InStr(htmlWebappInit, "content") = 0 Then Return ""
        Dim words() As String
        words = htmlWebappInit.Split(";"c)
        ' Without a semicolon there is no second segment, so the result is "".
        If words.Length < 2 Then Return ""
        Dim strUrl As String = System.Text.RegularExpressions.Regex.Replace(words(1), "<.*?>", "")
        strUrl = strUrl.Replace("</head></html>", "")
        ' Drops the first five and last three characters of the tag-free segment; a segment
        ' shorter than eight characters makes Substring throw to the caller.
        strUrl = strUrl.Substring(5, strUrl.Length - 8)
        Return strUrl
    End Function
    ''' <summary>
    ''' Returns the lowercased executable path for the user's .htm handler, falling back to the HTTP
    ''' handler, or an error description if both lookups fail.
    ''' </summary>
    Public Function GetDefaultBrowser() As String
        Dim browser As String = String.Empty
        Dim quote As String = """"
        Dim key As RegistryKey = Nothing
        Try
            ' A missing key or value gives Nothing, and the next member call then throws, which
            ' sends control to the fallback.
            Dim userchoiceKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.htm\UserChoice", False)
            Dim userchoiceSTR As String = CStr(userchoiceKey.GetValue("ProgId"))
            userchoiceKey.Close()
            ' After the quotes are removed, text after the last ".exe" is cut off; if ".exe" does
            ' not occur, LastIndexOf gives -1 and only the first three characters remain.
            key = Registry.ClassesRoot.OpenSubKey(userchoiceSTR & "\shell\open\command", False)
            ' Trim the quotation marks.
            browser = key.GetValue(Nothing).ToString.ToLower.Replace(quote, "")

            ' Make sure that browser ends with ".exe" and cut all letters after it.
            If Not browser.EndsWith("exe") Then
                ' Cut them.
                browser = browser.Substring(0, browser.LastIndexOf(".exe") + 4)
            End If
        Catch ex As Exception
            ' Built before the fallback so that, if the fallback also fails, the first exception's
            ' type and method are what get returned.
            Dim browserError As String = String.Format("ERROR: An exception of type: {0} occurred in method: {1} in the following module: {2}",
                            ex.GetType, ex.TargetSite, "GetDefaultBrowser")
            Try
                ' The Finally block closes only the key last assigned here; the .htm key is closed
                ' as soon as its value has been read.
                key = My.Computer.Registry.ClassesRoot.OpenSubKey("HTTP\shell\open\command", False)
                ' Trim the quotation marks.
                browser = key.GetValue(Nothing).ToString.ToLower.Replace(quote, "")

                ' Make sure that browser ends with ".exe" and cut all letters after it.
                If Not browser.EndsWith("exe") Then
                    ' Cut them.
                    browser = browser.Substring(0, browser.LastIndexOf(".exe") + 4)
                End If
            Catch exHTTP As Exception
                ' If any exception occurs, we must give a default value to the string :)
                browser = browserError
            End Try
        Finally
            If key IsNot Nothing Then
                ' Close the key.
                key.Close()
            End If
        End Try
        Return browser
    End Function
    Public Async Function RunZorgSomWorkflowAsync() As Task
    End Function
    ''' <summary>
    ''' Result convention: a polling URL on success, otherwise multi-line text starting with "Error"
    ''' followed by the reason, so callers must check the first line.
    ''' </summary>
    Public Async Function GetPollingUrl(bOnlyPolicy As Boolean, sortOrderMeldaVik As Boolean, ZorgSom_URLAddress As String, ZorgSomToken As String, updateStatus As Action(Of String)) As Task(Of String)
        ' Berekening wordt gestart
        ZorgSomModule.StartBerekening(updateStatus)
        ' The request is built inside the Try, so a failure while mapping also ends in the message
        ' box and an "Error" result.
        Try
            ' 1. ZorgSom update verwerken
            Dim zorgSomRequestArgs As ZorgSomUpdatePatientDto = ZorgSomMapper.BuildZorgSomRequest(bOnlyPolicy, sortOrderMeldaVik)
            ' The webhook field is cleared on every call, so the reply has to be fetched through
            ' the returned polling URL.
            zorgSomRequestArgs.webhook_url = ""
            ' The token is checked only after the request has been built; a missing token returns
            ' instructions and sends nothing.
            If String.IsNullOrWhiteSpace(ZorgSomToken) Then
                Return (String.Join(Environment.NewLine, {"Error", "Het token ontbreekt of is ongeldig.", "", "Het ZorgSom-token wordt in MeldaVik ingevoerd bij de eigenschappen van de praktijk.", "Log in bij ZorgSom met de gebruikersnaam en het wachtwoord.", "Klik op 'Inbox' en vervolgens op 'Uw token staat klaar'.", "Kopieer daarna het token door dit te selecteren en vervolgens CTRL+C te gebruiken of via de rechtermuisknop.", "", "", "Zie ook: linksboven de knop 'Menu' en daarna het menu-item 'Document over ZorgSom'."}))
            End If
            ' Null members are left out of the JSON entirely rather than sent as null.
            Dim jsonText As String = JsonConvert.SerializeObject(zorgSomRequestArgs, Formatting.None, New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Ignore})
            updateStatus.Invoke("ZorgSom: berekening starten...")
            ZorgSomModule.StartBerekening(updateStatus)
            Using client As New Net.Http.HttpClient()
                ' The HttpClient is created per call and disposed by Using after the reply has
                ' been read.
                client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", ZorgSomToken)
                Dim content As New Net.Http.StringContent(jsonText, Encoding.UTF8, "application/json")
                ' The path is added to the address passed in, not to ZorgSomAddress.
                Dim response As Net.Http.HttpResponseMessage = Await client.PostAsync(ZorgSom_URLAddress & "/update_patient", content)
                Dim httpResult As String = Await response.Content.ReadAsStringAsync()

                ' On a non-success status the body is still returned after the status code, so
                ' server error text reaches the user.
                If Not response.IsSuccessStatusCode Then Return "Error" & Environment.NewLine & "ZorgSom fout: " & response.StatusCode.ToString() & Environment.NewLine & httpResult ' foutmelding geven

                ' System.Text.Json matches names case-sensitively by default, so the reply key
                ' must be exactly polling_url; a body of "null" makes poll Nothing and the next
                ' line throws into the Catch.
                Dim poll = System.Text.Json.JsonSerializer.Deserialize(Of PollingResponse)(httpResult)
                Dim pollingUrl As String = poll.polling_url

                If String.IsNullOrWhiteSpace(pollingUrl) Then Return "Error" & Environment.NewLine & "ZorgSom: polling_url ontbreekt."
                Return pollingUrl
            End Using
        Catch ex As Exception
            ' A message box is shown as well as the text being returned, so this method needs a UI
            ' thread context.
            System.Windows.MessageBox.Show(ex.Message)
            Return "Error" & Environment.NewLine & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Shared connection slot, initially Nothing; nothing in this module opens or closes it.
    ''' </summary>
    Public con As OleDbConnection = Nothing
End Module
