' Shared by the PDF and RTF stand-ins: the text of an HTML document, a paragraph a line.

Imports System.Text.RegularExpressions

Friend Module HtmlText

    ''' <summary>
    ''' Block elements and line breaks end a paragraph; scripts and styles hold no text.
    ''' </summary>
    Function GetParagraphs(html As String) As List(Of String)
        Dim s As String = Regex.Replace(html, "<(script|style)\b.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        s = Regex.Replace(s, "<(br|/?(p|div|li|tr|h[1-6]|blockquote|pre|table|ul|ol))\b[^>]*>", vbLf, RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "<[^>]*>", "")

        Dim paragraphs As New List(Of String)
        For Each line As String In s.Split(ChrW(10))
            Dim text As String = Regex.Replace(System.Net.WebUtility.HtmlDecode(line), "\s+", " ").Trim()
            If text <> "" Then paragraphs.Add(text)
        Next
        Return paragraphs
    End Function

End Module
