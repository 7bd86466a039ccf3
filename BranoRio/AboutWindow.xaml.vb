''' <summary>
''' Shows a modal about dialog owned by the calling window and, on load, fills in the entry
''' assembly's version with a beta suffix and the shared hosts-version value. Both link handlers
''' cast the owner to ReferencesWindow, call Display and then load a page there, so the dialog must
''' be opened with a ReferencesWindow owner or the cast throws.
''' </summary>
Public Class AboutWindow

   Public Shared Sub Show(ByVal owner As Window, ByVal moreInfo As String)
      Dim win As New AboutWindow
      win.Owner = owner
      win.ShowDialog()
   End Sub

   Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

      Me.lblVersion.Text = Reflection.Assembly.GetEntryAssembly().GetName().Version().ToString() & " (beta version)"
      Me.txtHostsDate.Text = " - " & g_s_Hosts_version

   End Sub

   Private Sub Button_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
      Close()

   End Sub

   Private Sub linkHomePage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

      Dim refWin As ReferencesWindow = DirectCast(Owner, ReferencesWindow)
      refWin.Display()
      refWin.ShowUrl("http://producthome.example")

   End Sub

   Private Sub linkMVPS_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles linkMVPS.Click

      Dim refWin As ReferencesWindow = DirectCast(Owner, ReferencesWindow)
      refWin.Display()
      refWin.ShowMVPSPage()

   End Sub

End Class
