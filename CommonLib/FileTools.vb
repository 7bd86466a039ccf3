Public Module FileTools

    ''' <summary>
    ''' Replaces what Windows forbids in a file name (\ / : * ? " &lt; &gt; | and control
    ''' characters) with "_", and drops the trailing dots and spaces that Windows cuts off.
    ''' </summary>
    Public Function MakeAValidFileName(ByVal title As String) As String
        Dim fileName As New System.Text.StringBuilder
        For Each c As Char In title
            If AscW(c) < 32 Or "\/:*?""<>|".Contains(c) Then
                fileName.Append("_"c)
            Else
                fileName.Append(c)
            End If
        Next
        Return fileName.ToString().TrimEnd("."c, " "c)
    End Function

End Module
