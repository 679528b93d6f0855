' Small working replacement for the commercial RTF-to-HTML converter the page calls
' (SautinSoft.RtfToHtml.Converter), which no package registry serves. It reads groups, control
' words, \par, \tab, \'hh and \uN, skips the font, colour, style and info tables, and returns
' the text as HTML paragraphs in a whole HTML document (a <style type="text/css"> head and a <body>),
' as the page reads it.
Imports System.Text

Namespace SautinSoft.RtfToHtml
    Public Class Converter
        Private Shared ReadOnly SkippedGroups As String() = {"fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer", "listtable", "listoverridetable", "generator"}

        Public Function ConvertString(ByVal Rtf As String) As String
            If Rtf Is Nothing Then Return ""
            If Not Rtf.TrimStart().StartsWith("{\rtf") Then Return Document("<p>" & HttpUtility.HtmlEncode(Rtf) & "</p>")
            Dim html As New StringBuilder("<p>")
            Dim skipDepth As New Stack(Of Boolean)
            Dim skipping As Boolean = False
            Dim ucSkip As Integer = 0
            Dim i As Integer = 0
            While i < Rtf.Length
                Dim c As Char = Rtf(i)
                If c = "{"c Then
                    skipDepth.Push(skipping)
                    i += 1
                ElseIf c = "}"c Then
                    skipping = If(skipDepth.Count > 0, skipDepth.Pop(), False)
                    i += 1
                ElseIf c = "\"c AndAlso i + 1 < Rtf.Length Then
                    Dim n As Char = Rtf(i + 1)
                    If n = "'"c AndAlso i + 3 < Rtf.Length Then
                        If Not skipping Then html.Append(HttpUtility.HtmlEncode(Encoding.GetEncoding(1252).GetString({Convert.ToByte(Rtf.Substring(i + 2, 2), 16)})))
                        i += 4
                    ElseIf Char.IsLetter(n) Then
                        Dim j As Integer = i + 1
                        While j < Rtf.Length AndAlso Char.IsLetter(Rtf(j))
                            j += 1
                        End While
                        Dim word As String = Rtf.Substring(i + 1, j - i - 1)
                        Dim k As Integer = j
                        If k < Rtf.Length AndAlso (Rtf(k) = "-"c OrElse Char.IsDigit(Rtf(k))) Then
                            k += 1
                            While k < Rtf.Length AndAlso Char.IsDigit(Rtf(k))
                                k += 1
                            End While
                        End If
                        Dim param As String = Rtf.Substring(j, k - j)
                        If k < Rtf.Length AndAlso Rtf(k) = " "c Then k += 1
                        i = k
                        If Array.IndexOf(SkippedGroups, word) >= 0 Then skipping = True
                        If skipping Then Continue While
                        ' Only par, line, tab and u produce output in this stub; every other
                        ' control word, such as bold, italic or table and cell marks, is dropped
                        ' with its formatting, and pictures are skipped, whereas the SautinSoft
                        ' converter renders such formatting, tables and images as styled HTML.
                        Select Case word
                            Case "par", "line"
                                html.Append(If(word = "par", "</p><p>", "<br />"))
                            Case "tab"
                                html.Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                            Case "u"
                                Dim code As Integer = CInt(param)
                                html.Append("&#" & If(code < 0, code + 65536, code) & ";")
                                ucSkip = 1
                        End Select
                    Else
                        If n = "*"c Then
                            skipping = True
                        ElseIf Not skipping AndAlso (n = "\"c OrElse n = "{"c OrElse n = "}"c) Then
                            html.Append(n)
                        End If
                        i += 2
                    End If
                Else
                    If Not skipping AndAlso c <> ControlChars.Cr AndAlso c <> ControlChars.Lf Then
                        If ucSkip > 0 Then
                            ucSkip -= 1
                        Else
                            html.Append(HttpUtility.HtmlEncode(c.ToString()))
                        End If
                    End If
                    i += 1
                End If
            End While
            html.Append("</p>")
            Return Document(html.ToString().Replace("<p></p>", ""))
        End Function

        Private Shared Function Document(ByVal Body As String) As String
            Return "<html><head><style type=""text/css"">p { margin: 0; }</style></head><body>" & Body & "</body></html>"
        End Function
    End Class
End Namespace
