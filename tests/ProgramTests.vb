Imports System.IO

Public Class ProgramTests

    <Fact>
    Public Sub CheckNewVersionAvailability_OffersOnlyANewerVersion()
        ' Serving the running assembly's own version makes "same.txt" match whatever version is
        ' under test.
        Dim runningVersion As String = GetType(AppTools).Assembly.GetName().Version.ToString()
        Using server As New TestServer(New Dictionary(Of String, String) From {{"/newer.txt", "999.0.0.0"}, {"/same.txt", runningVersion}})
            Dim tools As New AppTools
            tools.CheckNewVersionAvailability(server.BaseUrl & "newer.txt")
            Assert.True(tools.NeedToRunUpdater)
            ' MarkAsUpdated clears the flag, so the next check starts from false.
            tools.MarkAsUpdated()
            Assert.False(tools.NeedToRunUpdater)

            ' An equal version must not set the flag again.
            tools.CheckNewVersionAvailability(server.BaseUrl & "same.txt")
            Assert.False(tools.NeedToRunUpdater)

            ' A fresh instance shows that an address answering 404 leaves the flag false.
            tools = New AppTools
            tools.CheckNewVersionAvailability(server.BaseUrl & "missing.txt")
            Assert.False(tools.NeedToRunUpdater)
        End Using
    End Sub

    <Fact>
    Public Sub CheckNewHostsDatabaseAvailability_DownloadsOnlyANewVersion()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        ' The database folder is a shared global, pointed at a new random temporary folder so the
        ' test writes nowhere else.
        GlobalVariables.g_s_Folder_Databases = folder
        Dim hostsDb As String = Path.Combine(folder, "hosts.mdb")
        Using server As New TestServer(New Dictionary(Of String, String) From {{"/hosts.mdb.txt", "published database"}, {"/hosts_version.txt", "2"}})
            Dim tools As New AppTools
            tools.CheckNewHostsDatabaseAvailability(server.BaseUrl & "hosts.mdb.txt", server.BaseUrl & "hosts_version.txt")
            ' With no hosts.mdb yet, the published file is saved under that name and the served
            ' version is stored.
            Assert.Equal("published database", File.ReadAllText(hostsDb))
            Assert.Equal("2", GlobalVariables.g_s_Hosts_version)

            ' Replacing the content and checking again with the same version "2" shows that
            ' nothing is downloaded when the version is unchanged.
            File.WriteAllText(hostsDb, "database in use")
            tools.CheckNewHostsDatabaseAvailability(server.BaseUrl & "hosts.mdb.txt", server.BaseUrl & "hosts_version.txt")
            Assert.Equal("database in use", File.ReadAllText(hostsDb))
            Assert.Equal("2", GlobalVariables.g_s_Hosts_version)
        End Using
    End Sub

    <Fact>
    Public Sub ReplaceSymbolsForURLString_KeepsTheSelectionIntactInTheQuery()
        Dim text As String = "rock & roll #1+2 café"
        ReplaceSymbolsForURLString(text)
        ' Spaces, "&", "#" and "+" are percent-encoded, and "é" becomes its two UTF-8 bytes C3 A9,
        ' so the whole text stays one query value.
        Assert.Equal("rock%20%26%20roll%20%231%2B2%20caf%C3%A9", text)
    End Sub

    <Fact>
    Public Sub ReplaceHTMLCodes_GivesTheCharacters()
        ' Both named entities and decimal codes are mixed in: &#32; is a space, &#35; is "#", and
        ' &#233; and &eacute; are both "é".
        Dim text As String = "rock &amp; roll&#32;&#35;1 caf&eacute; &#233;"
        ReplaceHTMLCodes(text)
        Assert.Equal("rock & roll #1 café é", text)
    End Sub

    <Fact>
    Public Sub HexStringToInt_ReadsAUnicodeCode()
        ' Hex 00e9 is 14 × 16 + 9 = 233.
        Assert.Equal(233, HexStringToInt("00e9"))
    End Sub

End Class
