' Stand-in for the HTML-to-PDF renderer the page calls (Cylaza.Sysatro.PdfGenerator.PDFGenerator).
' The renderer is not part of this program; this plain replacement writes a valid PDF that holds the
' text of SourceHtmlString (tags dropped), in Helvetica, as many pages as the text needs.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Cylaza.Sysatro.PdfGenerator
    Public Class PDFGenerator
        Public Property SourceHtmlString As String = ""
        Public Property ErrorString As String = ""

        Public Function GeneratePdfDocumentAsByte(ByVal Landscape As Boolean) As Byte()
            Return Render(Landscape)
        End Function

        Public Function GeneratePdfDocument(ByVal Landscape As Boolean, ByVal Unused As Boolean) As Byte()
            Return Render(Landscape)
        End Function

        ''' <summary>Sends the PDF as the response, as an attachment (or inline) named FileName.</summary>
        Public Sub GenerateAndDownloadPdf(ByVal FileName As String, ByVal Inline As Boolean, Optional ByVal Landscape As Boolean = False)
            Dim pdf As Byte() = Render(Landscape)
            If ErrorString <> "" Then Return
            Dim response As HttpResponse = HttpContext.Current.Response
            response.Clear()
            response.ContentType = "application/pdf"
            response.AddHeader("content-disposition", If(Inline, "inline", "attachment") & ";filename=" & IO.Path.GetFileName(FileName))
            response.BinaryWrite(pdf)
            response.Flush()
            response.SuppressContent = True
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Sub

        Private Function TextLines() As List(Of String)
            Dim text As String = Regex.Replace(SourceHtmlString, "<(script|style)[^>]*>.*?</\1>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<(br|/p|/tr|/div|/h\d|/li|/table)[^>]*>", vbLf, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<[^>]*>", " ")
            text = HttpUtility.HtmlDecode(text)
            Dim lines As New List(Of String)
            For Each raw As String In text.Split(ControlChars.Lf)
                Dim line As String = Regex.Replace(raw, "\s+", " ").Trim()
                If line = "" Then Continue For
                While line.Length > 95
                    Dim cut As Integer = line.LastIndexOf(" "c, 95)
                    If cut <= 0 Then cut = 95
                    lines.Add(line.Substring(0, cut))
                    line = line.Substring(cut).Trim()
                End While
                lines.Add(line)
            Next
            Return lines
        End Function

        Private Function Render(ByVal Landscape As Boolean) As Byte()
            ErrorString = ""
            Try
                Dim width As Integer = If(Landscape, 842, 595), height As Integer = If(Landscape, 595, 842)
                Dim perPage As Integer = (height - 80) \ 14
                Dim lines As List(Of String) = TextLines()
                Dim pages As Integer = Math.Max(1, CInt(Math.Ceiling(lines.Count / perPage)))
                Dim objects As New List(Of String)
                objects.Add("<< /Type /Catalog /Pages 2 0 R >>")
                Dim kids As New StringBuilder
                For p As Integer = 0 To pages - 1
                    kids.Append(4 + p * 2 & " 0 R ")
                Next
                objects.Add("<< /Type /Pages /Kids [" & kids.ToString() & "] /Count " & pages & " >>")
                objects.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
                For p As Integer = 0 To pages - 1
                    Dim content As New StringBuilder("BT /F1 10 Tf 40 " & (height - 50) & " Td 14 TL" & vbLf)
                    For Each line As String In lines.Skip(p * perPage).Take(perPage)
                        content.Append("(" & Escape(line) & ") Tj T*" & vbLf)
                    Next
                    content.Append("ET")
                    objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & width & " " & height & "] /Resources << /Font << /F1 3 0 R >> >> /Contents " & 5 + p * 2 & " 0 R >>")
                    objects.Add("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream")
                Next
                Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
                Dim offsets As New List(Of Integer)
                For i As Integer = 0 To objects.Count - 1
                    offsets.Add(pdf.Length)
                    pdf.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
                Next
                Dim xref As Integer = pdf.Length
                pdf.Append("xref" & vbLf & "0 " & objects.Count + 1 & vbLf & "0000000000 65535 f " & vbLf)
                For Each offset As Integer In offsets
                    pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
                Next
                pdf.Append("trailer" & vbLf & "<< /Size " & objects.Count + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
                Return Encoding.GetEncoding(1252).GetBytes(pdf.ToString())
            Catch ex As Exception
                ErrorString = ex.Message
                Return New Byte() {}
            End Try
        End Function

        Private Shared Function Escape(ByVal line As String) As String
            Dim sb As New StringBuilder
            For Each c As Char In line
                If c = "\"c OrElse c = "("c OrElse c = ")"c Then
                    sb.Append("\"c).Append(c)
                ElseIf AscW(c) < 32 OrElse AscW(c) > 255 Then
                    sb.Append("?"c)
                Else
                    sb.Append(c)
                End If
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace
