''' <summary>
''' Shows an informational reminder with the system information icon. OK closes the window, and on
''' closing the state of the don't-show-again box is saved to the boReservedField1 option in the
''' database.
''' </summary>
Public Class ReminderWindow

    Private Sub ReminderWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.imgIcon.Source = ImageTools.ConvertDrawingImageToWPFImage(System.Drawing.SystemIcons.Information.ToBitmap())
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub Window_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Application.WriteBooleanOptionToDatabase(Me.chkDontShowThisMessageAgain.IsChecked.Value, "boReservedField1")
    End Sub
End Class
