Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.IO

Public Module ZorgSomPollingModule

    ''' <summary>
    ''' Property names match the JSON fields as sent, because System.Text.Json compares names
    ''' case-sensitively by default.
    ''' </summary>
    Public Class ZorgSomPollingItem
        Public Property id As Integer
        Public Property name As String
        Public Property url As String
        Public Property external_pdf As Boolean
    End Class
    Public Class ZorgSomPollingResponse
        Public Property data As List(Of ZorgSomPollingItem)
    End Class

    Public Async Function StartPollingAsync(pollingUrl As String, jwt As String, currentPath As String, patientNr As String) As Task(Of String)
        Return Await PollZorgSomAsync(pollingUrl, jwt, currentPath, patientNr)
    End Function

    Private Async Function PollZorgSomAsync(pollingUrl As String, jwt As String, currentPath As String, patientNr As String) As Task(Of String)
        ' The PDF is named after the patient that was current when polling started, even when
        ' another patient is chosen while it runs.
        Dim patient As Patient = CurrentPatient

        Using client As New HttpClient()
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", jwt)

            ' Hier halen we de PDF-url op. Schrijf deze data op de disk!
            Dim pdfUrl As String = Nothing

            ' Sends at most 12 requests, with a 6-second wait after each empty answer, so it gives
            ' up after about 72 seconds.
            For attempt As Integer = 1 To 12 ' 12 keer → ~72 sec
                Dim request As New HttpRequestMessage(HttpMethod.Get, pollingUrl)
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", jwt)

                Dim response As HttpResponseMessage = Await client.SendAsync(request)
                Dim json As String = Await response.Content.ReadAsStringAsync()

                Dim zorgSomResponse = System.Text.Json.JsonSerializer.Deserialize(Of ZorgSomPollingResponse)(json)

                If zorgSomResponse IsNot Nothing AndAlso zorgSomResponse.data IsNot Nothing AndAlso zorgSomResponse.data.Count > 0 Then
                    ' Several items may come back; the one with the highest id is taken as the
                    ' newest.
                    Dim latest = zorgSomResponse.data.OrderByDescending(Function(x) x.id).First
                    ' Any data ends the loop, even when this url is empty; the check below then
                    ' returns Nothing.
                    pdfUrl = latest.url
                    Exit For
                End If

                Await Task.Delay(6000) ' wacht 6 sec
            Next

            ' Callers get Nothing when no PDF url was found or the PDF could not be downloaded.
            If String.IsNullOrWhiteSpace(pdfUrl) Then
                ' Timeout of geen data gevonden
                Return Nothing
            End If

            ' Download PDF
            Dim pdfRequest As New HttpRequestMessage(HttpMethod.Get, pdfUrl)
            pdfRequest.Headers.Authorization = New AuthenticationHeaderValue("Bearer", jwt)
            Dim pdfResponse As HttpResponseMessage = Await client.SendAsync(pdfRequest)
            If Not pdfResponse.IsSuccessStatusCode Then Return Nothing
            Dim pdfBytes As Byte() = Await pdfResponse.Content.ReadAsByteArrayAsync()

            ' Schrijf PDF naar disk
            Dim fileDirectoryName As String = ""
            fileDirectoryName += "ZorgSom "

            ' Val turns a non-numeric patient number into 0 instead of throwing.
            fileDirectoryName += FilteredFileName(Format(Val(patient.Nummer), "(#0) 0000-0"))

            fileDirectoryName += " "
            ' Appends today's date as yyyy-MM-dd, with month and day padded to two digits.
            fileDirectoryName += Today.Year.ToString
            fileDirectoryName += "-"
            fileDirectoryName += Format(Today.Month, "00")
            fileDirectoryName += "-"
            fileDirectoryName += Format(Today.Day, "00")

            Dim directoryInfo As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory(currentPath)

            Dim teller = 0
            Dim fileName As String = String.Empty
            Dim fileExtension As String = ".pdf"

            ' Dir returns an empty string when no file matches, so each loop stops at the first
            ' unused number. Only the inner loops raise teller, so the first name ends in _1.
            Do
                ' Paths are joined without a separator, so currentPath must end with one.
                fileName = directoryInfo.FullName & fileDirectoryName & "_" & teller.ToString & fileExtension
                directoryInfo = System.IO.Directory.CreateDirectory(currentPath)
                ' niet onder 0 kopen gemengd

                If Dir(currentPath & "\0", FileAttribute.Directory) <> "" Then
                    directoryInfo = System.IO.Directory.CreateDirectory(currentPath & patientNr & "\")
                    ' mag niet onder 0 kopen gemengd

                    Do
                        teller += 1
                        fileName = directoryInfo.FullName & fileDirectoryName & "_" & teller.ToString & fileExtension
                    Loop While Dir(fileName, FileAttribute.Normal) <> ""
                Else
                    ' Otherwise an existing patient folder is used, or the base folder if there is
                    ' none.
                    If Dir(currentPath & "\" & patientNr, FileAttribute.Directory) <> "" Then      ' kijken of we al onder de patientenmap kopen
                        Do
                            teller += 1
                            fileName = directoryInfo.FullName & patientNr & "\" & fileDirectoryName & "_" & teller.ToString & fileExtension              ' we slaan het dus in de patientenmap op
                        Loop While Dir(fileName, FileAttribute.Normal) <> ""
                    Else
                        Do
                            teller += 1
                            fileName = directoryInfo.FullName & fileDirectoryName & "_" & teller.ToString & fileExtension           ' we slaan het in de algemene map op
                        Loop While Dir(fileName, FileAttribute.Normal) <> ""
                    End If
                End If

            Loop While Dir(fileName, FileAttribute.Normal) <> ""


            ' The name was unused when checked, so this creates a new file rather than overwriting
            ' one.
            System.IO.File.WriteAllBytes(fileName, pdfBytes)

            ' Returns the full path of the saved PDF.
            Return fileName
        End Using

    End Function


End Module
