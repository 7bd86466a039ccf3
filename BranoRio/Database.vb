Imports System.Data.OleDb
Imports System.Text.RegularExpressions

''' <summary>
''' Single settings of the Options table, the reference sources, and the making of a missing
''' database from its schema script.
''' </summary>
Public Class Database

    ''' <summary>
    ''' Only the name of the reference source is stored. This looks up its query address, to which
    ''' a search appends the selected text.
    ''' </summary>
    Public Sub Fillg_sSearch()
        Using oConnection As New OleDbConnection(g_con_string)
            oConnection.Open()
            Dim cmd As New OleDbCommand("SELECT Query FROM ReferencesSource WHERE Name = ?;", oConnection)
            cmd.Parameters.AddWithValue("Name", g_s_ReferencesName)
            Dim query As Object = cmd.ExecuteScalar()
            If query IsNot Nothing Then
                g_s_ReferencesQueryString = query.ToString()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The value in the named column of the Options row, "" when it is null.
    ''' </summary>
    Public Shared Function GetOptionsVariableValue(ByVal name As String) As String
        Dim db As New clsDB
        Dim dtb As DataTable = db.SelectByQuery("SELECT " & name & " FROM Options;")
        If dtb.Rows.Count = 0 OrElse dtb.Rows(0).IsNull(0) Then
            Return ""
        End If
        Return dtb.Rows(0)(0).ToString()
    End Function

    Public Shared Sub SetOptionsVariableValue(ByVal name As String, ByVal value As String)
        Dim db As New clsDB
        Dim htPara As New Specialized.OrderedDictionary
        htPara.Add("@value", value)
        db.InsertWithHtPara("UPDATE Options SET " & name & " = ?;", htPara)
    End Sub

    ''' <summary>
    ''' ADOX makes the empty file, then each statement of the script, ended by ";" at the end of a
    ''' line, runs through OLE DB. Lines starting with "--" are comments.
    ''' </summary>
    Public Shared Sub CreateDatabaseIfNotExists(ByVal conString As String, ByVal dbFile As String, ByVal scriptFile As String)
        If IO.File.Exists(dbFile) Then Return

        Dim catalog As Object = CreateObject("ADOX.Catalog")
        catalog.Create(conString)
        catalog.ActiveConnection.Close()

        Dim script As String = Regex.Replace(IO.File.ReadAllText(scriptFile), "^--.*$", "", RegexOptions.Multiline)
        Using oConnection As New OleDbConnection(conString)
            oConnection.Open()
            For Each strStatement As String In Regex.Split(script, ";\s*$", RegexOptions.Multiline)
                If strStatement.Trim() <> "" Then
                    Dim cmd As New OleDbCommand(strStatement, oConnection)
                    cmd.ExecuteNonQuery()
                End If
            Next
        End Using
    End Sub

End Class
