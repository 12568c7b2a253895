' Stand-in support: writes the small PDF that both stand-ins answer with, one page in Helvetica with
' one line of text for each entry.
Imports System.Text

Public Module StandInPdf
    Public Function Make(lines As IEnumerable(Of String)) As Byte()
        Dim content As New StringBuilder("BT /F1 11 Tf 14 TL 50 800 Td" & vbLf)
        For Each line As String In lines
            content.Append("(" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '" & vbLf)
        Next
        content.Append("ET")

        Dim objects As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream"}

        ' One byte a character (Latin-1), so the offsets in characters are offsets in bytes.
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i As Integer = 0 To objects.Length - 1
            offsets.Add(pdf.Length)
            pdf.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref As Integer = pdf.Length
        pdf.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset As Integer In offsets
            pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        pdf.Append("trailer << /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return Encoding.GetEncoding(28591).GetBytes(pdf.ToString())
    End Function
End Module
