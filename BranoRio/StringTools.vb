Public Module StringTools

    ''' <summary>
    ''' Escapes the text for the end of a query address, so that it reaches the search engine as
    ''' it was selected: "a b&amp;c" becomes "a%20b%26c" and "é" becomes "%C3%A9".
    ''' </summary>
    Public Sub ReplaceSymbolsForURLString(ByRef text As String)
        text = Uri.EscapeDataString(text)
    End Sub

    ''' <summary>
    ''' HTML character references become the characters: "&amp;amp;" gives "&amp;", "&amp;#233;"
    ''' gives "é".
    ''' </summary>
    Public Sub ReplaceHTMLCodes(ByRef text As String)
        text = System.Net.WebUtility.HtmlDecode(text)
    End Sub

    ''' <summary>
    ''' "00e9" gives 233.
    ''' </summary>
    Public Function HexStringToInt(ByVal hex As String) As Integer
        Return Convert.ToInt32(hex, 16)
    End Function

End Module
