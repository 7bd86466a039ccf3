Imports System.IO

''' <summary>
''' Start-up chores of the program: its folders, the EO licence, and the checks for a newer
''' program version and a newer hosts database.
''' </summary>
Public Class AppTools

    ' A placeholder: the licence key of the EO components is not part of the sources.
    Private Const EOLicenseKey = "YOUR_EO_LICENSE_KEY"

    Private m_needToRunUpdater As Boolean = False

    ''' <summary>
    ''' True once CheckNewVersionAvailability found a newer version, until MarkAsUpdated.
    ''' </summary>
    Public ReadOnly Property NeedToRunUpdater As Boolean
        Get
            Return m_needToRunUpdater
        End Get
    End Property

    Public Sub CreateDirectoryIfNotExists(ByVal path As String)
        ' Does nothing for a folder that exists.
        Directory.CreateDirectory(path)
    End Sub

    Public Sub AddLicenses()
        EO.Base.Runtime.AddLicense(EOLicenseKey)
    End Sub

    ''' <summary>
    ''' Compares the version published at the address, such as "1.2.0.0", with the assembly version
    ''' of BranoRio.exe. An address that can't be read or a text that is no version changes
    ''' nothing.
    ''' </summary>
    Public Sub CheckNewVersionAvailability(ByVal url As String)
        Dim ex As Exception = Nothing
        Dim publishedVersion As Version = Nothing
        If Version.TryParse(GetUrlSource(url, ex).Trim(), publishedVersion) Then
            m_needToRunUpdater = publishedVersion > Reflection.Assembly.GetExecutingAssembly().GetName().Version
        End If
    End Sub

    ''' <summary>
    ''' The update was offered or skipped, so it is not offered again.
    ''' </summary>
    Public Sub MarkAsUpdated()
        m_needToRunUpdater = False
    End Sub

    ''' <summary>
    ''' Replaces the hosts database with the published one when the published version differs from
    ''' the one last downloaded, which is kept in hosts_version.txt beside the database.
    ''' </summary>
    Public Sub CheckNewHostsDatabaseAvailability(ByVal hostsDbUrl As String, ByVal hostsVersionUrl As String)
        Dim strVersionFile As String = Path.Combine(g_s_Folder_Databases, "hosts_version.txt")
        Dim strCurrentVersion As String = ""
        If File.Exists(strVersionFile) Then
            strCurrentVersion = File.ReadAllText(strVersionFile).Trim()
        End If

        Dim ex As Exception = Nothing
        Dim strPublishedVersion As String = GetUrlSource(hostsVersionUrl, ex).Trim()
        If strPublishedVersion <> "" And strPublishedVersion <> strCurrentVersion Then
            If DownloadFile(hostsDbUrl, Path.Combine(g_s_Folder_Databases, "hosts.mdb")) Then
                File.WriteAllText(strVersionFile, strPublishedVersion)
                strCurrentVersion = strPublishedVersion
            End If
        End If

        g_s_Hosts_version = strCurrentVersion
    End Sub

End Class
