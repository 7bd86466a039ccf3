Imports System
Imports System.Data.OleDb

Public Class clsDB
   Private m_strConnString As String

   Public Sub New()
      ' Copied once; reassigning g_con_string later does not affect this instance.
      m_strConnString = g_con_string
   End Sub

   Public Function Delete(ByVal strSQL As String) As String
      ' The Integer row count is returned converted to a String.
      Return UpdateDeleteByQuery(strSQL)
   End Function

   Public Function GetDataTable(ByVal strSQL As String) As DataTable
      Dim oleConn As OleDbConnection = Nothing
      Dim dt As Object = Nothing

      Try
         oleConn = New OleDbConnection(m_strConnString)
         oleConn.Open()

         Dim oleCmd As OleDbCommand = New OleDbCommand(strSQL, oleConn)
         Dim da As OleDbDataAdapter = New OleDbDataAdapter(oleCmd)
         dt = New DataTable
         da.Fill(dt)

         oleConn.Close()

      Catch ex As Exception
         dt = Nothing
         If oleConn IsNot Nothing Then oleConn.Close()
      Finally

      End Try

      ' On failure this returns Nothing.
      Return dt
   End Function

   Public Function Insert(ByVal strSQL As String) As Integer
      Dim oleConn As OleDbConnection = Nothing
      Dim iRet As Integer = 0

      Try
         oleConn = New OleDbConnection(m_strConnString)
         oleConn.Open()

         Dim oleCmd As OleDbCommand = New OleDbCommand(strSQL, oleConn)
         oleCmd.CommandType = CommandType.Text        'set the command type to sql

         iRet = oleCmd.ExecuteNonQuery()  'run the update...don't need a recordset
         oleConn.Close()

      Catch ex As Exception
         oleConn.Close()
      Finally

      End Try

      Return iRet
   End Function

   Public Function InsertWithHtPara(ByVal strSQL As String, Optional ByVal htPara As Specialized.OrderedDictionary = Nothing) As Integer
      Dim oleConn As OleDbConnection = Nothing
      Dim iRet As Integer = 0

      Try
         oleConn = New OleDbConnection(m_strConnString)

         Dim oleCmd As OleDbCommand = New OleDbCommand(strSQL, oleConn)

         If Not IsNothing(htPara) Then
            For Each de As DictionaryEntry In htPara
               ' OLE DB binds parameters by position, so values follow the order in which they
               ' were added; each is sent as a string, and a Nothing value makes the call return 0.
               oleCmd.Parameters.AddWithValue(de.Key, de.Value.ToString)
            Next

            oleConn.Open()
            iRet = oleCmd.ExecuteNonQuery()  'run the update...don't need a recordset
            oleConn.Close()
         Else
            ' Without parameters the SQL is not executed at all.
            Return 0
         End If

      Catch ex As Exception
         oleConn.Close()
      Finally

      End Try

      Return iRet
   End Function

   Public Function SelectByQuery(ByVal strSQL As String) As DataTable
      Dim oleConn As OleDbConnection = Nothing
      Dim dtb As New DataTable

      Try
         oleConn = New OleDbConnection(m_strConnString)

         Dim oleCmd As OleDbCommand = New OleDbCommand(strSQL, oleConn)
         oleCmd.CommandType = CommandType.Text

         Dim adapter As New OleDbDataAdapter(oleCmd)

         oleConn.Open()
         adapter.Fill(dtb)
         oleConn.Close()

      Catch ex As Exception
         ' do nothing here
         oleConn.Close()
      Finally

      End Try
      ' Created before Try, so failure yields an empty table rather than Nothing.
      Return dtb
   End Function

   Public Function Update(ByVal strSQL As String) As Integer
      Return UpdateDeleteByQuery(strSQL)
   End Function

   Private Function UpdateDeleteByQuery(ByVal strSQL As String) As Integer

      Dim oleConn As OleDbConnection = Nothing
      Dim iRet As Integer = 0

      Try
         oleConn = New OleDbConnection(m_strConnString)
         oleConn.Open()

         Dim oleCmd As OleDbCommand = New OleDbCommand(strSQL, oleConn)
         iRet = oleCmd.ExecuteNonQuery()  'run the update...don't need a recordset

         oleConn.Close()

      Catch ex As Exception
         oleConn.Close()
         iRet = -1
      Finally

      End Try

      ' Returns -1 when the command fails and 0 when no rows matched.
      Return iRet
   End Function
End Class
