' Stand-in for EO's HTML-to-PDF converter: a renderer, so it lays out no page. It writes a valid
' one-page PDF file that holds the text it was given, a paragraph a line.

Imports System.IO
Imports System.Text

Public Class HtmlToPdf
    Private Const PageHeight As Integer = 842
    Private Const LineHeight As Integer = 14
    Private Const CharsPerLine As Integer = 90

    ''' <summary>
    ''' The page is not fetched: the PDF holds the address.
    ''' </summary>
    Public Sub ConvertUrl(url As String, fileName As String)
        WritePdf(New List(Of String) From {url}, fileName)
    End Sub

    Public Sub ConvertHtml(html As String, fileName As String)
        WritePdf(GetParagraphs(html), fileName)
    End Sub

    Private Sub WritePdf(paragraphs As List(Of String), fileName As String)
        Dim lines As New List(Of String)
        For Each paragraph As String In paragraphs
            Do While paragraph.Length > CharsPerLine
                lines.Add(paragraph.Substring(0, CharsPerLine))
                paragraph = paragraph.Substring(CharsPerLine)
            Loop
            lines.Add(paragraph)
        Next

        Dim content As New StringBuilder("BT /F1 11 Tf " & LineHeight & " TL 50 " & (PageHeight - 50) & " Td" & vbLf)
        ' (842 - 100) \ 14 gives 53 lines, so at 90 characters a line, text past about 4,770
        ' characters is dropped, whereas EO's converter lays it out on further pages.
        For Each line As String In lines.Take((PageHeight - 100) \ LineHeight)
            content.Append("(").Append(line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")).Append(") Tj T*" & vbLf)
        Next
        content.Append("ET")
        Dim contentBytes As Byte() = Encoding.GetEncoding(1252).GetBytes(content.ToString())

        Dim objects As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 " & PageHeight & "] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & contentBytes.Length & " >>"}

        Using pdf As New MemoryStream()
            Dim offsets As New List(Of Long)
            Dim write = Sub(text As String)
                            Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
                            pdf.Write(bytes, 0, bytes.Length)
                        End Sub
            write("%PDF-1.4" & vbLf)
            For i As Integer = 0 To objects.Length - 1
                offsets.Add(pdf.Position)
                write((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf)
                If i = objects.Length - 1 Then
                    write("stream" & vbLf)
                    pdf.Write(contentBytes, 0, contentBytes.Length)
                    write(vbLf & "endstream" & vbLf)
                End If
                write("endobj" & vbLf)
            Next
            Dim xref As Long = pdf.Position
            write("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each offset As Long In offsets
                write(offset.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            write("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            File.WriteAllBytes(fileName, pdf.ToArray())
        End Using
    End Sub

End Class
