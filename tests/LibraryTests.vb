Imports System.IO

Public Class LibraryTests

    <Fact>
    Public Sub MakeAValidFileName_ReplacesWhatWindowsForbids()
        ' Each of the nine characters Windows forbids in a file name becomes an underscore, so the
        ' ten letters come back joined by nine underscores.
        Assert.Equal("a_b_c_d_e_f_g_h_i_j", MakeAValidFileName("a\b/c:d*e?f""g<h>i|j"))
        ' Trailing dots and spaces are dropped as well, so "Title. " ends as "Title".
        Assert.Equal("Title", MakeAValidFileName("Title. "))
    End Sub

    <Fact>
    Public Sub ChangeImagesPathsFromRelativeToAbsolute_MakesRelativePathsAbsoluteOnTheDomain()
        ' The three images cover a relative path, an upper-case tag with a single-quoted root
        ' path, and an absolute https address that must stay as it is.
        Dim html As String = "<p><img src=""img/a.png""><IMG alt=""x"" SRC='/b.gif'><img src=""https://cdn.example/c.jpg""></p>"
        ChangeImagesPathsFromRelativeToAbsolute(html, "site.example")
        Assert.Equal("<p><img src=""http://site.example/img/a.png""><IMG alt=""x"" SRC='http://site.example/b.gif'><img src=""https://cdn.example/c.jpg""></p>", html)
    End Sub

    <Fact>
    Public Sub GetUrlSourceAndDownloadFile_ReadWhatTheAddressServes()
        ' The accented letter checks that the served UTF-8 bytes are decoded back into the same
        ' text.
        Using server As New TestServer(New Dictionary(Of String, String) From {{"/page.html", "<p>café</p>"}})
            Dim ex As Exception = Nothing
            Assert.Equal("<p>café</p>", GetUrlSource(server.BaseUrl & "page.html", ex))
            Assert.Null(ex)

            ' GetTempFileName creates an empty file, so the download must overwrite a file that
            ' already exists.
            Dim fileName As String = Path.GetTempFileName()
            Assert.True(DownloadFile(server.BaseUrl & "page.html", fileName))
            Assert.Equal("<p>café</p>", File.ReadAllText(fileName))
        End Using
    End Sub

    <Fact>
    Public Sub GetUrlSourceAndDownloadFile_FailOnAMissingAddress()
        Using server As New TestServer(New Dictionary(Of String, String))
            Dim ex As Exception = Nothing
            Assert.Equal("", GetUrlSource(server.BaseUrl & "missing", ex))
            ' On a 404 the source comes back empty and the error is handed back through the ByRef
            ' argument.
            Assert.NotNull(ex)

            Dim fileName As String = Path.GetTempFileName()
            ' The file is filled first so the test can show that a failed download leaves it
            ' untouched.
            File.WriteAllText(fileName, "kept")
            Assert.False(DownloadFile(server.BaseUrl & "missing", fileName))
            Assert.Equal("kept", File.ReadAllText(fileName))
        End Using
    End Sub

End Class
