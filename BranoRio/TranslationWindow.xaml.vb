''' <summary>
''' Displays text in a box whose font size the user can change, with buttons to copy the text, open
''' options, show the about box and end the program. The font size is kept between sessions in the
''' Options column lReservedField1: it is read on Loaded, written on Closed, and changed in between
''' with Ctrl and the mouse wheel. AssignOptionsWindow must be called before the End, Options or
''' About buttons are used, because all three go through the stored options window.
''' </summary>
Public Class TranslationWindow

    Private m_optionsWindow As OptionsWindow
    Private m_googleTranslateWindow As GoogleTranslateWindow

    Private Sub TranslationWindow_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles Me.Closed

        Dim DB As New clsDB
        ' Saves the size as a whole number. CInt rounds half to even, so 12.5 is stored as 12, and
        ' the next Loaded restores 12.
        DB.Update("UPDATE Options SET lReservedField1 = " & CInt(Me.txtText.FontSize).ToString())
    End Sub


    Private Sub TranslationWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
        Handles Me.Loaded

        Dim DB As New clsDB()
        Dim dt As DataTable

        ' Get font size
        dt = DB.SelectByQuery("SELECT lReservedField1 FROM Options;")

        ' An empty result or a null value leaves the current font size unchanged.
        If dt.Rows.Count > 0 Then
            If Not dt.Rows(0).IsNull(0) Then
                Me.txtText.FontSize = CType(dt.Rows(0)(0), Integer)
            End If
        End If

    End Sub

    Public Sub AssignOptionsWindow(ByVal wnd As OptionsWindow)
        Me.m_optionsWindow = wnd
    End Sub

    Public Sub AssignGoogleTranslateWindow(ByVal wnd As GoogleTranslateWindow)
        Me.m_googleTranslateWindow = wnd
    End Sub

    Public Sub AppendText(ByVal text As String)
        ' Puts a blank line between the old text and the new text. If the box was empty, the
        ' result still starts with two line breaks.
        Me.txtText.Text = Me.txtText.Text & vbCrLf & vbCrLf & text
    End Sub

    Public Sub SetText(ByVal text As String)
        Me.txtText.Text = text
    End Sub

    Public Overloads Function GetText(ByVal text As String)
        Return Me.txtText.Text
    End Function

    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCopy.Click
        Call ClipboardTools.SetTextToClipboard(Me.txtText.Text)
    End Sub

    Private Sub btnEnd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEnd.Click
        Me.m_optionsWindow.AskToEnd()
    End Sub

    Private Sub btnOpenOptionsWindow_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
        Handles btnOpenOptionsWindow.Click

        Me.m_optionsWindow.Display()
    End Sub

    Private Sub btnAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAbout.Click
        Dim AboutBox As New AboutWindow()
        ' The about box is owned by the options window's reference window, not by this window.
        AboutBox.Owner = Me.m_optionsWindow.RefWindow
        AboutBox.ShowDialog()
    End Sub

    Private Sub txtText_PreviewMouseWheel(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles txtText.PreviewMouseWheel
        ' Only Ctrl pressed alone matches this test; Ctrl combined with Shift or another modifier
        ' lets the wheel scroll as normal.
        If System.Windows.Input.Keyboard.Modifiers = System.Windows.Input.ModifierKeys.Control Then
            Dim intNewSize As Int32

            ' Stop the mousewheel from scrolling the TextBox.
            e.Handled = True

            ' Assigning the Double font size to an Int32 rounds it to a whole number first.
            intNewSize = Me.txtText.FontSize

            ' Change the font size. Add one to enlarge; subtract one to reduce.
            If e.Delta > 0 Then
                intNewSize = intNewSize + 1
            Else
                intNewSize = intNewSize - 1
            End If

            ' Limit size.
            If intNewSize <= 8 Then
                intNewSize = 8
            End If
            If intNewSize >= 24 Then
                intNewSize = 24
            End If

            ' Update the TextBox with the new font size.
            Me.txtText.FontSize = intNewSize
        End If
    End Sub
End Class
