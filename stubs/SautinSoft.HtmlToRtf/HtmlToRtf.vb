' Stand-in for SautinSoft's HTML-to-RTF converter: a small converter that writes the text of the
' HTML as RTF paragraphs. Word opens RTF saved as .doc, so both output formats give RTF.

Imports System.IO
Imports System.Text

Public Class HtmlToRtf

    Public Enum eOutputFormat
        RTF_FORMAT
        DOCUMENT_FORMAT
    End Enum

    Public Property Serial As String = ""
    Public Property OutputFormat As eOutputFormat = eOutputFormat.RTF_FORMAT

    ''' <summary>
    ''' The input is a local HTML file or a web address. Returns 0 once the document is written.
    ''' </summary>
    Public Function ConvertFile(inputFileName As String, outputFileName As String) As Integer
        Dim html As String
        If File.Exists(inputFileName) Then
            html = File.ReadAllText(inputFileName)
        Else
            Using client As New System.Net.WebClient()
                client.Encoding = Encoding.UTF8
                html = client.DownloadString(inputFileName)
            End Using
        End If
        File.WriteAllText(outputFileName, ConvertString(html), Encoding.ASCII)
        Return 0
    End Function

    Public Function ConvertString(html As String) As String
        Dim rtf As New StringBuilder("{\rtf1\ansi\deff0{\fonttbl{\f0 Times New Roman;}}\f0\fs24" & vbCrLf)
        For Each paragraph As String In GetParagraphs(html)
            For Each c As Char In paragraph
                If c = "\"c Or c = "{"c Or c = "}"c Then
                    rtf.Append("\").Append(c)
                ElseIf AscW(c) > 127 Then
                    ' \u takes a signed 16-bit number, followed by the character shown by readers
                    ' that do not know it.
                    rtf.Append("\u").Append(CShort(If(AscW(c) > Short.MaxValue, AscW(c) - 65536, AscW(c)))).Append("?")
                Else
                    rtf.Append(c)
                End If
            Next
            rtf.Append("\par" & vbCrLf)
        Next
        rtf.Append("}")
        Return rtf.ToString()
    End Function

End Class
