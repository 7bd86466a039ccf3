Imports System.Net

Public Module WebTools

    ''' <summary>
    ''' The text at the address, or "" when it can't be read; ex then holds the reason.
    ''' </summary>
    Public Function GetUrlSource(ByVal url As String, ByRef ex As Exception) As String
        Try
            Using client As New WebClient()
                client.Encoding = System.Text.Encoding.UTF8
                GetUrlSource = client.DownloadString(url)
            End Using
            ex = Nothing
        Catch e As Exception
            ex = e
            GetUrlSource = ""
        End Try
    End Function

    ''' <summary>
    ''' Saves what is at the address to the file. The file is written only once all of it has
    ''' arrived, so a failed download leaves an existing file as it was.
    ''' </summary>
    Public Function DownloadFile(ByVal url As String, ByVal fileName As String) As Boolean
        Try
            Using client As New WebClient()
                IO.File.WriteAllBytes(fileName, client.DownloadData(url))
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
