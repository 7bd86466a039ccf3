Imports System.Data.OleDb

Public Module AdsTools

    ''' <summary>
    ''' True when the address's host is listed in the hosts database. An address or a database
    ''' that can't be read blocks nothing.
    ''' </summary>
    Public Function SuppressAd(ByVal url As String) As Boolean
        Try
            Using oConnection As New OleDbConnection(g_con_string_hosts)
                oConnection.Open()
                Dim cmd As New OleDbCommand("SELECT COUNT(*) FROM Hosts WHERE HostName = ?;", oConnection)
                cmd.Parameters.AddWithValue("HostName", New Uri(url).Host)
                Return CInt(cmd.ExecuteScalar()) > 0
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
