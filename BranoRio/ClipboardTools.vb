''' <summary>
''' Reads and writes the clipboard's text, and keeps the user's clipboard text aside while a lookup
''' copies the selection of another program through the clipboard.
''' </summary>
Public Class ClipboardTools

    Private m_textDataFormat As TextDataFormat
    Private m_previousText As String = ""

    ''' <summary>
    ''' The clipboard's text is kept aside only when the clipboard holds text of this format.
    ''' </summary>
    Public Sub New(ByVal textDataFormat As TextDataFormat)
        m_textDataFormat = textDataFormat
    End Sub

    Public Sub SavePreviousClipboardTextInUnicode()
        m_previousText = ""
        If Clipboard.ContainsText(m_textDataFormat) Then
            m_previousText = GetTextFromClipboard()
        End If
    End Sub

    Public Sub RestorePreviousClipboardTextInUnicode()
        SetTextToClipboard(m_previousText)
    End Sub

    ''' <summary>
    ''' "" when the clipboard holds no text, or while another program holds it open; the caller
    ''' reads again.
    ''' </summary>
    Public Shared Function GetTextFromClipboard() As String
        Try
            Return Clipboard.GetText(TextDataFormat.UnicodeText)
        Catch ex As Runtime.InteropServices.COMException
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' "" empties the clipboard.
    ''' </summary>
    Public Shared Sub SetTextToClipboard(ByVal text As String)
        If text = "" Then
            Clipboard.Clear()
        Else
            Clipboard.SetText(text, TextDataFormat.UnicodeText)
        End If
    End Sub

End Class
