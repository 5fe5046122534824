' Plain stand-in for the SelectPdf HTML-to-PDF renderer: writes the page's visible text as a
' simple PDF 1.4 in Helvetica, wrapped to the page, with no layout, images or styling.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace SelectPdf
    Public Enum PdfPageSize
        A4
        Letter
        A3
    End Enum

    Public Enum PdfPageOrientation
        Portrait
        Landscape
    End Enum

    Public Class HtmlToPdfOptions
        Public Property PdfPageSize As PdfPageSize = PdfPageSize.A4
        Public Property PdfPageOrientation As PdfPageOrientation = PdfPageOrientation.Portrait
        ''' <summary>
        ''' This stub never reads WebPageWidth. SelectPdf uses it as the width of the browser window
        ''' in which the page is laid out.
        ''' </summary>
        Public Property WebPageWidth As Integer = 1024
        Public Property MarginTop As Integer
        Public Property MarginLeft As Integer
        Public Property MarginRight As Integer
        Public Property MarginBottom As Integer
        ''' <summary>
        ''' This stub never reads DisplayHeader or DisplayFooter, so no header or footer is ever
        ''' drawn. SelectPdf renders the converter's header and footer sections when these are set.
        ''' </summary>
        Public Property DisplayHeader As Boolean
        Public Property DisplayFooter As Boolean
    End Class

    Public Class HtmlToPdf
        Private Const FontSize As Double = 9
        Private Const Leading As Double = 11

        Public Property Options As New HtmlToPdfOptions()

        ''' <summary>
        ''' This stub only reads a local file, given as a file: URL or a plain path. SelectPdf loads
        ''' the page through its browser engine, including http addresses.
        ''' </summary>
        Public Function ConvertUrl(url As String) As PdfDocument
            Dim path As String = url
            If url.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then path = New Uri(url).LocalPath
            Return ConvertHtmlString(File.ReadAllText(path))
        End Function

        Public Function ConvertHtmlString(html As String) As PdfDocument
            Dim w As Double = 595, h As Double = 842
            If Options.PdfPageSize = PdfPageSize.Letter Then w = 612 : h = 792
            If Options.PdfPageSize = PdfPageSize.A3 Then w = 842 : h = 1191
            If Options.PdfPageOrientation = PdfPageOrientation.Landscape Then
                Dim t As Double = w : w = h : h = t
            End If
            Dim maxWidth As Double = w - Options.MarginLeft - Options.MarginRight
            Dim perPage As Integer = Math.Max(1, CInt(Math.Floor((h - Options.MarginTop - Options.MarginBottom) / Leading)))

            Dim lines As New List(Of String)
            For Each para As String In HtmlText(If(html, ""))
                Wrap(ToWinAnsi(para), maxWidth, lines)
            Next

            Dim pages As New List(Of String)
            Dim i As Integer = 0
            Do
                Dim sb As New StringBuilder()
                sb.AppendFormat(CultureInfo.InvariantCulture, "BT /F1 {0} Tf {1} TL {2} {3} Td" & vbLf,
                                FontSize, Leading, Options.MarginLeft, h - Options.MarginTop - FontSize)
                For j As Integer = i To Math.Min(i + perPage, lines.Count) - 1
                    sb.Append("(").Append(lines(j).Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")).Append(") Tj T*" & vbLf)
                Next
                sb.Append("ET")
                pages.Add(sb.ToString())
                i += perPage
            Loop While i < lines.Count
            Return New PdfDocument(BuildPdf(pages, w, h))
        End Function

        ' Visible text, one string per block (line breaks at block tags).
        Private Shared Function HtmlText(html As String) As List(Of String)
            Const opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim s As String = Regex.Replace(html, "<!--.*?-->|<(head|style|script)\b.*?</\1\s*>", " ", opts)
            s = Regex.Replace(s, "<\s*/?\s*(br|p|div|tr|li|h[1-6]|table|ul|ol|hr)\b[^>]*>", ChrW(1), opts)
            s = Regex.Replace(s, "<\s*/?\s*(td|th)\b[^>]*>", " ", opts)
            s = Regex.Replace(s, "<[^>]*>", "")
            s = Net.WebUtility.HtmlDecode(s)
            Dim result As New List(Of String)
            For Each part As String In s.Split(ChrW(1))
                part = Regex.Replace(part, "\s+", " ").Trim()
                If part <> "" Then result.Add(part)
            Next
            Return result
        End Function

        ' Text in WinAnsi (Latin-1 here): accents dropped, đ/Đ as d/D, anything else unknown as '?'.
        Private Shared Function ToWinAnsi(s As String) As String
            Dim sb As New StringBuilder()
            For Each c As Char In s.Replace(ChrW(&H111), "d"c).Replace(ChrW(&H110), "D"c).Normalize(NormalizationForm.FormD)
                If Char.GetUnicodeCategory(c) = UnicodeCategory.NonSpacingMark Then Continue For
                Select Case AscW(c)
                    Case 32 To 126, 161 To 255 : sb.Append(c)
                    Case &H2018, &H2019 : sb.Append("'"c)
                    Case &H201C, &H201D : sb.Append(""""c)
                    Case &H2013, &H2014 : sb.Append("-"c)
                    Case &H2026 : sb.Append("...")
                    Case 160 : sb.Append(" "c)
                    Case Else : sb.Append("?"c)
                End Select
            Next
            Return sb.ToString()
        End Function

        ' Helvetica advance widths (per 1000) for 32..126; other characters count as 556.
        Private Shared ReadOnly Widths As Integer() = {
            278, 278, 355, 556, 556, 889, 667, 191, 333, 333, 389, 584, 278, 333, 278, 278,
            556, 556, 556, 556, 556, 556, 556, 556, 556, 556, 278, 278, 584, 584, 584, 556,
            1015, 667, 667, 722, 722, 667, 611, 778, 722, 278, 500, 667, 556, 833, 722, 778,
            667, 778, 722, 667, 611, 722, 667, 944, 667, 667, 611, 278, 278, 278, 469, 556,
            333, 556, 556, 500, 556, 556, 278, 556, 556, 222, 222, 500, 222, 833, 556, 556,
            556, 556, 333, 500, 278, 556, 500, 722, 500, 500, 500, 334, 260, 334, 584}

        Private Shared Function TextWidth(s As String) As Double
            Dim total As Integer = 0
            For Each c As Char In s
                Dim k As Integer = AscW(c) - 32
                total += If(k >= 0 AndAlso k < Widths.Length, Widths(k), 556)
            Next
            Return total * FontSize / 1000
        End Function

        Private Shared Sub Wrap(text As String, maxWidth As Double, lines As List(Of String))
            Dim line As String = ""
            For Each word As String In text.Split(" "c)
                Dim candidate As String = If(line = "", word, line & " " & word)
                If TextWidth(candidate) <= maxWidth Then
                    line = candidate
                    Continue For
                End If
                If line <> "" Then lines.Add(line)
                line = ""
                For Each c As Char In word ' a word longer than the line is broken anywhere
                    If line <> "" AndAlso TextWidth(line & c) > maxWidth Then lines.Add(line) : line = ""
                    line &= c
                Next
            Next
            If line <> "" Then lines.Add(line)
        End Sub

        Private Shared Function BuildPdf(pages As List(Of String), w As Double, h As Double) As Byte()
            Dim enc As Encoding = Encoding.GetEncoding(28591)
            Dim ms As New MemoryStream()
            Dim offsets As New List(Of Long)
            Dim write = Sub(t As String)
                            Dim b As Byte() = enc.GetBytes(t)
                            ms.Write(b, 0, b.Length)
                        End Sub
            Dim obj = Sub(body As String)
                          offsets.Add(ms.Position)
                          write(offsets.Count & " 0 obj" & vbLf & body & vbLf & "endobj" & vbLf)
                      End Sub
            write("%PDF-1.4" & vbLf & "%" & ChrW(226) & ChrW(227) & ChrW(207) & ChrW(211) & vbLf)
            Dim kids As New StringBuilder()
            For p As Integer = 0 To pages.Count - 1
                kids.Append(4 + 2 * p).Append(" 0 R ")
            Next
            obj("<< /Type /Catalog /Pages 2 0 R >>")
            obj("<< /Type /Pages /Kids [" & kids.ToString() & "] /Count " & pages.Count & " >>")
            obj("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            For p As Integer = 0 To pages.Count - 1
                obj(String.Format(CultureInfo.InvariantCulture,
                    "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0} {1}] /Resources << /Font << /F1 3 0 R >> >> /Contents {2} 0 R >>",
                    w, h, 5 + 2 * p))
                obj("<< /Length " & enc.GetByteCount(pages(p)) & " >>" & vbLf & "stream" & vbLf & pages(p) & vbLf & "endstream")
            Next
            Dim xref As Long = ms.Position
            write("xref" & vbLf & "0 " & (offsets.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o As Long In offsets
                write(o.ToString("D10") & " 00000 n " & vbLf)
            Next
            write("trailer" & vbLf & "<< /Size " & (offsets.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            Return ms.ToArray()
        End Function
    End Class

    Public Class PdfDocument
        Private ReadOnly _bytes As Byte()

        Friend Sub New(bytes As Byte())
            _bytes = bytes
        End Sub

        Public Function Save() As Byte()
            Return CType(_bytes.Clone(), Byte())
        End Function

        Public Sub Save(path As String)
            File.WriteAllBytes(path, _bytes)
        End Sub

        ''' <summary>
        ''' Close does nothing in this stub. In SelectPdf it closes the document and releases its
        ''' resources.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class
End Namespace
