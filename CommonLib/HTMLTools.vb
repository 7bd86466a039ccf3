Imports System.Text.RegularExpressions

Public Module HTMLTools

    ''' <summary>
    ''' Image paths relative to the page, such as "img/a.png" or "/img/a.png", become absolute on
    ''' the domain: "http://domain/img/a.png". Paths with a scheme or starting with "//" stay.
    ''' </summary>
    Public Sub ChangeImagesPathsFromRelativeToAbsolute(ByRef html As String, ByVal domain As String)
        If domain = "" Then Return

        html = Regex.Replace(html, "(<img\b[^>]*?\bsrc\s*=\s*[""']?)([^""'\s>]*)",
            Function(m As Match)
                Dim path As String = m.Groups(2).Value
                If path.StartsWith("//") Or Regex.IsMatch(path, "^[a-zA-Z][a-zA-Z0-9+.-]*:") Then
                    Return m.Value
                End If
                Return m.Groups(1).Value & "http://" & domain & "/" & path.TrimStart("/"c)
            End Function, RegexOptions.IgnoreCase)
    End Sub

End Module
