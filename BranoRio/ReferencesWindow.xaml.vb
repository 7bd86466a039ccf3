' Hosts an embedded browser that shows web search results for selected text, and opens the windows
' that translate that text. Loading creates and wires the WebView, hides the window and starts a
' keep-alive thread. That thread re-requests the search URL on a timer until Close signals a
' shared wait handle. When the user closes the window, it is only hidden and reset to the first
' URL it showed; only the Close method sets the flag that lets it really close. Text arrives from
' a focused text box here or in the translation window; otherwise the work goes to the options
' window's send-keys task.
Imports EO.WebBrowser
Imports System.ComponentModel
Imports System.Net
Imports System.IO
Imports System.Threading
Imports CommonLib
Imports System.Text

Public Class ReferencesWindow
    Implements IMyWindow

    'most important variables
    Private m_WebView As EO.WebBrowser.WebView
    ''' <summary>
    ''' Declared without a type, so it is an Object holding a Boolean. Window_Closing reads it, and
    ''' only Close sets it to True; until then a close request just hides the window.
    ''' </summary>
    Private m_canClose = False
    ''' <summary>
    ''' Cleared while the end prompt, the About dialog or the context menu is open. It is set back
    ''' to True when each of them finishes.
    ''' </summary>
    Private m_minimizeWindow = True
    Private m_export As ExportManager
    Private m_contextMenu As ContextMenuBranoRio
    Private m_mousePoint As System.Drawing.Point = Nothing
    ''' <summary>
    ''' Lets ReferencesWindow_SizeChanged centre the window on the first size change only, so later
    ''' resizes by the user keep their position.
    ''' </summary>
    Private m_firstResizeEvent = True
    ''' <summary>
    ''' Assigned from outside this class. Loaded, ContentRendered, the button handlers and the
    ''' translation calls all dereference it, so it must be set before the window is loaded.
    ''' </summary>
    Public m_optionsWindow As OptionsWindow


    ''' <summary>
    ''' Manual-reset and initially unsignaled. Close sets it, which wakes the keep-alive thread's
    ''' wait and makes its loop exit. Because it stays signaled, any later wait also returns at
    ''' once.
    ''' </summary>
    Private m_eventTerminate As New System.Threading.EventWaitHandle(False, System.Threading.EventResetMode.ManualReset)
    ''' <summary>
    ''' Only ExtraSearchIfNeed writes this. It replaces an empty value with a fixed placeholder
    ''' phrase, so it is no longer empty after the first keep-alive check.
    ''' </summary>
    Private m_lastSearchPhrase As String = ""
    ''' <summary>
    ''' Written by SearchReferences and by each successful keep-alive request. ExtraSearchIfNeed
    ''' compares it against a 14-minute threshold.
    ''' </summary>
    Private m_lastSearchTime As DateTime = DateTime.Now
    Private m_threadKeepConnectionAlive As Thread
    ''' <summary>
    ''' Created on demand by ShowTranslatedText and reset to Nothing by TranslationWindowClosed, so
    ''' a closed window is rebuilt on the next use.
    ''' </summary>
    Public m_translationWindow As TranslationWindow = Nothing
    ''' <summary>
    ''' Created on demand by TranslateText and reset to Nothing by GoogleTranslateWindowClosed.
    ''' </summary>
    Private m_googleTranslateWindow As GoogleTranslateWindow = Nothing
    ''' <summary>
    ''' Captured from the first UrlChanged event, then reloaded each time the user hides the window.
    ''' </summary>
    Private m_firstLoadedUrl As String = ""

    Private Shared m_instance As ReferencesWindow = Nothing

    ''' <summary>
    ''' Shows the window only if it is not visible and restores it if minimized. It then brings it
    ''' to the front through the native window handle.
    ''' </summary>
    Public Sub Display() Implements IMyWindow.Display
        If Visibility <> Windows.Visibility.Visible Then Show()
        If WindowState = System.Windows.WindowState.Minimized Then WindowState = System.Windows.WindowState.Normal
        SetForegroundWindow(New System.Windows.Interop.WindowInteropHelper(Me).Handle)
    End Sub

    ''' <summary>
    ''' The steps must run in this order. The flag is set before MyBase.Close so Window_Closing does
    ''' not cancel the close. The wait handle is signaled to stop the keep-alive thread. Child
    ''' windows are closed, and the translate window gets m_stopAttempts before it closes.
    ''' </summary>
    Public Overloads Sub Close() Implements IMyWindow.Close
        m_canClose = True
        m_eventTerminate.Set()

        If m_translationWindow IsNot Nothing Then
            m_translationWindow.Close()
        End If
        If m_googleTranslateWindow IsNot Nothing Then
            m_googleTranslateWindow.m_stopAttempts = True
            m_googleTranslateWindow.Close()
        End If
        MyBase.Close()
    End Sub

    Private Sub ReferencesWindow_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        ' The worker thread does nothing but post Activate2 back to the dispatcher. Focus is
        ' therefore set after the current activation message has been handled, not inside it.
        Dim th = New Threading.Thread(AddressOf Activate1)
        th.Start()
    End Sub

    Private Sub Activate1()
        Me.Dispatcher.BeginInvoke(New ThreadStart(AddressOf Activate2))
    End Sub

    Private Sub Activate2()
        ' Focus moves only if the window really is in the foreground, so an activation that lost
        ' the foreground does not steal focus.
        If IsWindowAtForeground(Me) Then
            Me.m_webControl.Focus()
            Me.m_webControl.WebView.SetFocus()
        End If
    End Sub

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    'This is initialization of WebBrowser control
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The view is created only once, so a repeated Loaded event reuses the existing browser
        ' instead of replacing it.
        If m_WebView Is Nothing Then
            m_WebView = New EO.WebBrowser.WebView()
        End If

        Me.m_webControl.WebView = m_WebView

        m_WebView.CustomUserAgent = g_userAgent

        ' The export manager and the context menu both take the web control and view, so they must
        ' be built after the view is attached.
        m_export = New ExportManager(Me, m_webControl, Application.AppInfo)
        m_contextMenu = New ContextMenuBranoRio(m_export, Me, Me, m_WebView, Me.Dispatcher)

        AddHandler m_WebView.BeforeContextMenu, AddressOf WebView_BeforeContextMenu
        AddHandler m_WebView.BeforeRequestLoad, AddressOf WebView_BeforeRequestLoad
        AddHandler m_WebView.NewWindow, AddressOf WebView_NewWindow
        AddHandler m_WebView.CanGoBackChanged, AddressOf WebView_CanGoBackChanged
        AddHandler m_WebView.CanGoForwardChanged, AddressOf WebView_CanGoForwardChanged
        AddHandler m_WebView.LoadFailed, AddressOf WebView_LoadFailed
        AddHandler m_WebView.StatusMessageChanged, AddressOf WebView_StatusChanged

        AddHandler m_WebView.MouseEnter, AddressOf WebView_MouseEnterHandler

        AddHandler m_WebView.UrlChanged, AddressOf WebView_UrlChanged

        ' Both navigation buttons start disabled. The CanGoBackChanged and CanGoForwardChanged
        ' handlers enable them later.
        btnBack.IsEnabled = False
        btnForward.IsEnabled = False

        ' The window hides as soon as it loads and becomes visible only through Display.
        Hide()

        m_threadKeepConnectionAlive = New Thread(AddressOf KeepAliveConnectionThread)
        m_threadKeepConnectionAlive.Start()
    End Sub

    'when WPF window closes then we should destroy web browser as well
    Private Sub Window_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        ' Destroys the browser, then detaches the handlers that were attached in Window_Loaded.
        m_WebView.Destroy()
        RemoveHandler m_WebView.BeforeContextMenu, AddressOf WebView_BeforeContextMenu
        RemoveHandler m_WebView.BeforeRequestLoad, AddressOf WebView_BeforeRequestLoad
        RemoveHandler m_WebView.LoadFailed, AddressOf WebView_LoadFailed
        RemoveHandler m_WebView.NewWindow, AddressOf WebView_NewWindow
        RemoveHandler m_WebView.CanGoBackChanged, AddressOf WebView_CanGoBackChanged
        RemoveHandler m_WebView.CanGoForwardChanged, AddressOf WebView_CanGoForwardChanged
        RemoveHandler m_WebView.StatusMessageChanged, AddressOf WebView_StatusChanged

        m_instance = Nothing
    End Sub

    'main window hides main window instead of closing it
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Cancels every close that did not come through Close. The window is hidden instead and
        ' reloads its first URL, so the next Display starts from that page.
        If m_canClose = False Then
            e.Cancel = True
            Me.Hide()
            m_WebView.LoadUrl(m_firstLoadedUrl)
        End If
    End Sub

    Public Sub btnOpenOptionsWindow_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        m_optionsWindow.Display()
    End Sub

    Private Sub Window_Deactivated(sender As Object, e As System.EventArgs) Handles Me.Deactivated

    End Sub

    Private Sub WebView_MouseEnterHandler(ByVal webWiew As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' m_minimizeWindow is cleared only while the end prompt runs.
    ''' </summary>
    Private Sub btnEnd_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        m_minimizeWindow = False
        m_optionsWindow.AskToEnd()
        m_minimizeWindow = True
    End Sub

    Private Sub btnAbout_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        m_minimizeWindow = False
        Dim aboutwnd = New AboutWindow

        aboutwnd.Owner = Me
        aboutwnd.ShowDialog()

        m_minimizeWindow = True
    End Sub

    Private Sub ContextMenuClosed()
        m_minimizeWindow = True
    End Sub

    'this is creation of context menu before it shows up
    Private Sub WebView_BeforeContextMenu(ByVal sender As Object, ByVal e As EO.WebBrowser.BeforeContextMenuEventArgs)
        ' True only when the right-clicked item is an image.
        Dim isMediaElement As Boolean = e.MenuInfo.MediaType = EO.WebBrowser.ContextMenuMediaType.Image
        ' The handler is removed before it is added. Repeated right-clicks then leave exactly one
        ' ContextMenuClosed attached, and removing a handler that is not attached does nothing.
        RemoveHandler m_contextMenu.Closed, AddressOf ContextMenuClosed
        AddHandler m_contextMenu.Closed, AddressOf ContextMenuClosed
        m_minimizeWindow = False

        ' mnuReferencesClick is passed as the callback for the menu's references item, which
        ' forwards it to the options window.
        m_contextMenu.ShowContextMenu(DirectCast(sender, EO.WebBrowser.WebView), e, AddressOf mnuReferencesClick, m_mousePoint, isMediaElement)
    End Sub

    'this function checks if it's time to kill requested uri
    ' and if it is then it cancels the load of the uri
    Private Sub WebView_BeforeRequestLoad(ByVal sender As Object, ByVal e As EO.WebBrowser.BeforeRequestLoadEventArgs)
        ' Acts only when ad suppression is on globally and no other handler has already cancelled
        ' the request. SuppressAd decides from the request URL alone.
        If g_boSuppressAds Then
            If e.Canceled = False Then
                If SuppressAd(e.Request.Url) Then
                    e.Canceled = True
                End If
            End If
        End If
    End Sub

    Private Sub WebView_CanGoBackChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' sender is typed Object, so CanGoBack is resolved late, at run time, on the WebView that
        ' raised the event.
        Me.btnBack.IsEnabled = sender.CanGoBack
    End Sub

    Private Sub WebView_CanGoForwardChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.btnForward.IsEnabled = sender.CanGoForward
    End Sub

    Private Sub WebView_LoadFailed(ByVal sender As Object, ByVal e As LoadFailedEventArgs)
        ' Replaces the browser's own error text with a fixed message and forces it to be shown.
        e.ErrorMessage = "Page wasn't loaded successfully"
        e.ShouldShowError = True
    End Sub

    Public Sub WebView_NewWindow(ByVal sender As Object, ByVal e As NewWindowEventArgs)
        ' Pages that ask for a new window open in this same view instead.
        m_WebView.Url = e.TargetUrl
    End Sub

    Private Sub WebView_StatusChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub WebView_UrlChanged(ByVal sender As Object, ByVal e As EventArgs)
        txtUrl.Text = DirectCast(sender, WebView).Url
        ' Only the first URL is kept; later navigations update just the address box.
        If m_firstLoadedUrl = "" Then
            m_firstLoadedUrl = txtUrl.Text
        End If
    End Sub

    'this function is used to perform web search
    Public Sub SearchReferences(ByVal text As String)
        ReplaceSymbolsForURLString(text)

        ' The text is appended straight to the global query prefix. Recording the time stops the
        ' keep-alive thread from sending its own request within the next 14 minutes.
        m_WebView.LoadUrl(g_s_ReferencesQueryString + text)
        m_lastSearchTime = DateTime.Now
    End Sub

    'this function is used to show already constructed url
    Public Sub ShowUrl(ByVal url As String)
        m_WebView.LoadUrl(url)
    End Sub
    'this function is used to translate text
    Public Sub TranslateText(ByVal text As String)
        '\r\n to \r\n
        text = text.Replace(vbCr, "\r")
        ' CR and LF become the two-character sequences \r and \n, so each line break counts as
        ' four characters in the limit. For example, 4,999 visible characters plus one CRLF (5,001
        ' characters) become 5,003 and trigger the prompt.
        text = text.Replace(vbLf, "\n")

        Dim boContinueWork = True
        If text.Length > 5000 Then
            If MsgBox("Your selection exceeds the 5,000 characters limit. Do you wish to translate the first 5,000 characters?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, Application.AppInfo.Name) = MsgBoxResult.Yes Then
                text = text.Substring(0, 5000)
            Else
                boContinueWork = False
            End If
        End If

        If boContinueWork Then
            ' The window is created on the first call; later calls re-activate the existing one.
            ' Its Closed handler resets the field, so the next call after a close creates a fresh
            ' window.
            If m_googleTranslateWindow Is Nothing Then
                m_googleTranslateWindow = New GoogleTranslateWindow
                AddHandler m_googleTranslateWindow.Closed, AddressOf GoogleTranslateWindowClosed
                m_googleTranslateWindow.Show()
            Else
                m_googleTranslateWindow.Activate()
            End If

            ' The window is always used for the translation; this setting only controls whether it
            ' is visible.
            If Application.m_showOnlineTranslator Then
                m_googleTranslateWindow.Visibility = Windows.Visibility.Visible
            Else
                m_googleTranslateWindow.Visibility = Windows.Visibility.Hidden
            End If

            m_googleTranslateWindow.Translate(text, m_optionsWindow.DestinationLanguageTwoLetters, m_optionsWindow.DestinationLanguage, Me)
        End If
    End Sub

    ''' <summary>
    ''' Source is fixed to English and the target comes from the options window. The full URL string
    ''' is also sent as the POST body, with a GET override header. Any failure while writing or
    ''' reading is swallowed, so the function returns an empty string instead of throwing.
    ''' </summary>
    Private Function TranslateByGoogleSite(ByVal text As String) As String
        Dim src = "en"
        Dim dst = m_optionsWindow.DestinationLanguageTwoLetters

        Dim LOOKUP_URL As String = "https://www.googleapis.com/language/translate/v2?key={0}&source={1}&target={2}&q={3}"

        Dim API_KEY = ""
        Dim constructedURL = String.Format(LOOKUP_URL, API_KEY, src, dst, Uri.EscapeDataString(text))

        Dim requestStream As Stream = Nothing
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(constructedURL)

        'HTTP POST with GET override has no length restriction (unlike GET)
        Dim request As HttpWebRequest = WebRequest.Create(constructedURL)

        request.KeepAlive = True
        request.Method = "POST"
        request.Headers.Add("X-HTTP-Method-Override: GET")
        request.ContentType = "application/x-www-form-urlencoded"

        Try
            'first write bytes to stream
            request.ContentLength = bytes.Length
            requestStream = request.GetRequestStream()
            requestStream.Write(bytes, 0, bytes.Length)
            requestStream.Close()
        Catch
        End Try

        Dim translated = ""
        Try
            Using Response As HttpWebResponse = request.GetResponse()
                If (Response.StatusCode = HttpStatusCode.OK) And (request IsNot Nothing) Then
                    Using reader As StreamReader = New StreamReader(Response.GetResponseStream(), Encoding.UTF8)
                        Dim str = reader.ReadToEnd
                        ' The JSON is not parsed. The text is cut after "translatedText", then the
                        ' colon, then the opening quote, and the value runs up to the next quote.
                        ' For example, {"translatedText":"Hola"}} leaves Hola"}} and yields Hola.
                        If SkipSymbolsIfPossible(str, """translatedText""") Then
                            If SkipSymbolsIfPossible(str, ":") Then
                                If SkipSymbolsIfPossible(str, """") Then
                                    Dim index = str.IndexOf("""")
                                    translated = str.Substring(0, index)

                                    ReplaceHTMLCodes(translated)
                                End If
                            End If
                        End If
                    End Using
                End If
            End Using
        Catch
        End Try

        Return translated
    End Function

    ''' <summary>
    ''' Same request and parsing as TranslateByGoogleSite, but the target language is the current
    ''' thread culture's two-letter name instead of the options setting.
    ''' </summary>
    Private Function TranslateByGoogleAPIV2(ByVal text As String) As String
        Dim src = "en"
        Dim ci = Threading.Thread.CurrentThread.CurrentCulture
        Dim dst = ci.TwoLetterISOLanguageName

        Dim LOOKUP_URL As String = "https://www.googleapis.com/language/translate/v2?key={0}&source={1}&target={2}&q={3}"

        Dim API_KEY = ""
        Dim constructedURL = String.Format(LOOKUP_URL, API_KEY, src, dst, Uri.EscapeDataString(text))

        Dim requestStream As Stream = Nothing
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(constructedURL)

        'HTTP POST with GET override has no length restriction (unlike GET)
        Dim request As HttpWebRequest = WebRequest.Create(constructedURL)

        request.KeepAlive = True
        request.Method = "POST"
        request.Headers.Add("X-HTTP-Method-Override: GET")
        request.ContentType = "application/x-www-form-urlencoded"

        Try
            'first write bytes to stream
            request.ContentLength = bytes.Length
            requestStream = request.GetRequestStream()
            requestStream.Write(bytes, 0, bytes.Length)
            requestStream.Close()
        Catch
        End Try

        Dim translated = ""
        Try
            Using Response As HttpWebResponse = request.GetResponse()
                If (Response.StatusCode = HttpStatusCode.OK) And (request IsNot Nothing) Then
                    Using reader As StreamReader = New StreamReader(Response.GetResponseStream(), Encoding.UTF8)
                        Dim str = reader.ReadToEnd
                        If SkipSymbolsIfPossible(str, """translatedText""") Then
                            If SkipSymbolsIfPossible(str, ":") Then
                                If SkipSymbolsIfPossible(str, """") Then
                                    Dim index = str.IndexOf("""")
                                    translated = str.Substring(0, index)

                                    ReplaceHTMLCodes(translated)
                                End If
                            End If
                        End If
                    End Using
                End If
            End Using
        Catch
        End Try

        Return translated
    End Function

    'convert local method to tr lang
    Private Function BabylonLangToInt(ByVal lang As String) As Integer
        Dim ret = 0
        Dim dict As New Dictionary(Of String, Integer)

        dict.Add("en", 0)
        dict.Add("fr", 1)
        dict.Add("it", 2)
        dict.Add("de", 6)
        dict.Add("pt", 5)
        dict.Add("es", 3)
        dict.Add("ar", 15)
        dict.Add("ca", 99)
        dict.Add("cs", 31)
        dict.Add("zh-CN", 10)
        dict.Add("zh", 9)
        dict.Add("da", 43)
        dict.Add("el", 11)
        dict.Add("iw", 14)
        dict.Add("hi", 60)
        dict.Add("hu", 30)
        dict.Add("fa", 51)
        dict.Add("ja", 8)
        dict.Add("ko", 12)
        dict.Add("nl", 4)
        dict.Add("no", 46)
        dict.Add("pl", 29)
        dict.Add("ro", 47)
        dict.Add("ru", 7)
        dict.Add("sv", 48)
        dict.Add("tr", 13)
        dict.Add("th", 16)
        dict.Add("uk", 49)
        dict.Add("ur", 39)

        If dict.ContainsKey(lang) = True Then
            ret = dict(lang)
        End If

        Return ret
    End Function

    'convert short lang pair to Babylon lang
    Private Function GetBabylonLongPair(ByVal srcLang As String, ByVal dstLang As String) As String
        ' Joins both numeric codes with a pipe. For example, ("", "fr") gives "0|1", because the
        ' empty source is not in the table and falls back to 0.
        Return String.Format("{0}|{1}", BabylonLangToInt(srcLang), BabylonLangToInt(dstLang))
    End Function

    'this function is used to translate text
    Private Function TranslateByBabylon(ByVal text As String) As String
        Dim src = ""
        Dim ci = Threading.Thread.CurrentThread.CurrentCulture
        Dim dst = ci.TwoLetterISOLanguageName
        ' The two-letter name for Chinese cultures is "zh", so a zh-CN culture is mapped to the
        ' "zh-CN" key, which has its own number.
        If ci.IetfLanguageTag.ToLower = "zh-cn" Then
            dst = "zh-CN"
        End If

        Dim CALL_URL As String = "http://translation.babylon-software.com/translate/babylon.php?v=1.0&q={0}&langpair={1}&callback=babylonTranslator.callback&context=babylon.0.7._babylon_api_response"

        Dim constructedURL = String.Format(CALL_URL, Uri.EscapeDataString(text), GetBabylonLongPair(src, dst))

        Dim requestStream As Stream = Nothing
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(constructedURL)

        'HTTP POST with GET override has no length restriction (unlike GET)
        Dim request As HttpWebRequest = WebRequest.Create(constructedURL)

        request.KeepAlive = True
        request.Method = "POST"
        request.Headers.Add("X-HTTP-Method-Override: GET")
        request.ContentType = "application/x-www-form-urlencoded"

        Try
            'first write bytes to stream
            request.ContentLength = bytes.Length
            requestStream = request.GetRequestStream()
            requestStream.Write(bytes, 0, bytes.Length)
            requestStream.Close()
        Catch
        End Try

        Dim translated = ""
        Try
            Using Response As HttpWebResponse = request.GetResponse()
                If (Response.StatusCode = HttpStatusCode.OK) And (request IsNot Nothing) Then
                    Using reader As StreamReader = New StreamReader(Response.GetResponseStream(), Encoding.UTF8)
                        Dim str = reader.ReadToEnd
                        If SkipSymbolsIfPossible(str, """translatedText""") Then
                            If SkipSymbolsIfPossible(str, ":") Then
                                If SkipSymbolsIfPossible(str, """") Then
                                    Dim index = str.IndexOf("""")
                                    translated = str.Substring(0, index)

                                    translated = UTF8CodesToString(translated)

                                    ReplaceHTMLCodes(translated)
                                End If
                            End If
                        End If
                    End Using
                End If
            End Using
        Catch
        End Try

        Return translated
    End Function

    'somehow deserializing of json doesn't decode utf8 codes in strings
    'so we will do this manually
    Private Function UTF8CodesToString(ByVal text As String) As String
        If text.StartsWith("\u") Then
            Dim newtext = ""
            While text.StartsWith("\u")
                text = text.Substring(2)
                If text.Length >= 4 Then
                    Dim utf8code = HexStringToInt(text.Substring(0, 4))

                    newtext = newtext + ChrW(utf8code)
                    text = text.Substring(4)
                End If
            End While
            text = newtext + text
        End If

        Return text
    End Function

    'this function is used to show translation of text
    Public Sub ShowTranslatedText(ByVal text As String)
        ' The first translation creates the window, links it to the options and translate windows,
        ' and sets its text.
        If m_translationWindow Is Nothing Then
            m_translationWindow = New TranslationWindow
            m_translationWindow.AssignOptionsWindow(m_optionsWindow)
            m_translationWindow.AssignGoogleTranslateWindow(m_googleTranslateWindow)
            AddHandler m_translationWindow.Closed, AddressOf TranslationWindowClosed
            m_translationWindow.Show()
            m_translationWindow.Activate()
            m_translationWindow.SetText(text)
        Else
            ' With a window already open, a custom message box asks whether to append or replace;
            ' Yes, meaning append, is the default.
            Dim message = "Do you wish to append new translation to the old one?" + vbCrLf
            message += "Yes - to insert new translation after the old one" + vbCrLf
            message += "No - to blank the translation window first and to put translated text to blank window"
            Dim msgBoxWnd = New CustomMessageBox
            msgBoxWnd.m_message = message

            msgBoxWnd.m_buttons = MessageBoxButton.YesNo
            msgBoxWnd.m_defButtons = MessageBoxResult.Yes
            msgBoxWnd.m_title = Application.AppInfo.Name
            msgBoxWnd.m_imageSource = ConvertDrawingImageToWPFImage(System.Drawing.SystemIcons.Question.ToBitmap)
            msgBoxWnd.WindowStyle = Windows.WindowStyle.ToolWindow
            If msgBoxWnd.ShowMessage = MsgBoxResult.Yes Then
                m_translationWindow.AppendText(text)
            Else
                m_translationWindow.SetText(text)
            End If

            m_translationWindow.Activate()
        End If
    End Sub

    Private Sub TranslationWindowClosed()
        Me.m_translationWindow = Nothing
    End Sub

    Private Sub GoogleTranslateWindowClosed()
        Me.m_googleTranslateWindow = Nothing
    End Sub

    ''' <summary>
    ''' On a match, s keeps only the text after the first occurrence of substr and the result is
    ''' True. Otherwise s is left unchanged and the result is False. For example, "ab:cd" with ":"
    ''' becomes "cd".
    ''' </summary>
    Private Function SkipSymbolsIfPossible(ByRef s As String, ByVal substr As String) As Boolean
        Dim ret As Boolean = False
        If s.Contains(substr) Then
            Dim pos = s.IndexOf(substr)
            s = s.Substring(pos + substr.Length)
            ret = True
        End If

        Return ret
    End Function

    Public Function GetWebControl() As WebControlEx Implements IMyWindow.GetWebControl
        Return Me.m_webControl
    End Function

    Public Function GetWebView() As EO.WebBrowser.WebView Implements IMyWindow.GetWebView
        Return m_WebView
    End Function

    ''' <summary>
    ''' This window never enables the copy feature, so the two timer methods below do nothing.
    ''' </summary>
    Public Function IsMagicCopyEnabled() As Boolean Implements IMyWindow.IsMagicCopyEnabled
        Return False
    End Function

    Public Sub ResumeMagicCopyTimer() Implements IMyWindow.ResumeMagicCopyTimer
    End Sub

    Public Sub TemporarilyStopMagicCopyTimer() Implements IMyWindow.TemporarilyStopMagicCopyTimer
    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs)
        ' Focus goes back to the page after navigating, so keyboard input reaches the browser and
        ' not the button.
        m_WebView.GoBack()
        m_WebView.SetFocus()
    End Sub

    Private Sub btnForward_Click(sender As Object, e As RoutedEventArgs)
        m_WebView.GoForward()
        m_WebView.SetFocus()
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As System.EventArgs) Handles Me.ContentRendered
        ' Runs once the content is first drawn, which requires m_optionsWindow to be set already.
        m_optionsWindow.DelayedLicenceValidation()
    End Sub

    Private Sub ReferencesWindow_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        If m_firstResizeEvent Then
            m_firstResizeEvent = False
            ' Centres the window on the primary screen's working area. For example, a width of
            ' 1920 and a window 800 wide give Left = 560.
            Me.Left = (Forms.Screen.PrimaryScreen.WorkingArea.Width - Me.Width) / 2
            Me.Top = (Forms.Screen.PrimaryScreen.WorkingArea.Height - Me.Height) / 2
        End If
    End Sub

    Public Sub mnuReferencesClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        m_optionsWindow.HotKeyReferencesPressed()
    End Sub

    Public Sub SearchUsingTextFromReferencesWindow()
        'first try references window
        'if text is copied then show optionswindow
        'else send keys to searcher process
        If txtUrl.IsFocused Then
            Dim s = txtUrl.SelectedText.Trim()
            If s <> "" Then
                Me.ShowInTaskbar = True
                Me.Display()
                ' The window is shown in the taskbar and brought up before the search loads.
                Me.SearchReferences(s)
            End If
        Else
            m_optionsWindow.RunSendKeysTask(eSendKeysCommand.SKC_LookupText)
        End If
    End Sub

    Public Sub SearchUsingTextFromTranslationWindow()
        'first try translation window
        'if text is copied then show optionswindow
        'else send keys to searcher process
        If m_translationWindow Is Nothing Then
            m_optionsWindow.RunSendKeysTask(eSendKeysCommand.SKC_LookupText)
        Else
            If m_translationWindow.txtText.IsFocused Then
                Dim s = m_translationWindow.txtText.SelectedText.Trim()
                If s <> "" Then
                    Me.ShowInTaskbar = True
                    Me.Display()
                    Me.SearchReferences(s)
                End If
            Else
                m_optionsWindow.RunSendKeysTask(eSendKeysCommand.SKC_LookupText)
            End If
        End If
    End Sub

    Public Sub TranslateTextFromReferencesWindow()
        'first try references window
        'if text is copied then show optionswindow
        'else send keys to searcher process
        If txtUrl.IsFocused Then
            Dim s = txtUrl.SelectedText.Trim()
            If s <> "" Then
                Me.TranslateText(s)
            End If
        Else
            m_optionsWindow.RunSendKeysTask(eSendKeysCommand.SKC_TranslateText)
        End If
    End Sub

    Public Sub TranslateTextFromTranslationWindow()
        'first try translation window
        'if text is copied then show optionswindow
        'else send keys to searcher process
        If m_translationWindow Is Nothing Then
            m_optionsWindow.RunSendKeysTask(eSendKeysCommand.SKC_TranslateText)
        Else
            If m_translationWindow.txtText.IsFocused Then
                Dim s = m_translationWindow.txtText.SelectedText.Trim()
                If s <> "" Then
                    Me.TranslateText(s)
                End If
            Else
                m_optionsWindow.RunSendKeysTask(eSendKeysCommand.SKC_TranslateText)
            End If
        End If
    End Sub

    Private Sub ExtraSearchIfNeed()
        ' Runs on the keep-alive thread. A request goes out when 14 minutes have passed since the
        ' last search, or before the first request. For example, a search at minute 10 means the
        ' wake-up at minute 15 sees 5 minutes and skips. The wake-up at minute 30 sees 20 and
        ' sends.
        Dim span As TimeSpan = System.DateTime.Now.Subtract(m_lastSearchTime)
        If (span.TotalMinutes >= 14) Or (Me.m_lastSearchPhrase = "") Then
            'extra search.
            'let's simulate real-time search while window is hidden
            If m_lastSearchPhrase = "" Then
                m_lastSearchPhrase = "about:blank"
            End If

            Dim wc = New System.Net.WebClient

            Try
                ' DownloadString throws a WebException if for example the url can't be reached
                wc.DownloadString(g_s_ReferencesQueryString & m_lastSearchPhrase)
                m_lastSearchTime = DateTime.Now
            Catch
            End Try
            wc.Dispose()
        End If
    End Sub

    'this thread periodically repeats a search until the window is closed
    Private Sub KeepAliveConnectionThread()
        Dim boWorkLoop = True
        ' The first check runs as soon as the thread starts. The phrase is still empty then, so a
        ' request is always attempted.
        ExtraSearchIfNeed()

        While boWorkLoop
            ' Waits 900,000 ms. It returns True when Close signals the event, which ends the loop,
            ' and False on timeout, which runs another check.
            Dim trigger = m_eventTerminate.WaitOne(900000) ' 15 minutes

            If trigger = True Then
                boWorkLoop = False
            Else
                'it's time, time, time
                ExtraSearchIfNeed()
            End If
        End While
    End Sub

    Public Sub ShowMVPSPage()
        ' Loads a fixed external page in the embedded browser.
        ShowUrl("http://winhelp2002.mvps.org/hosts.htm")
    End Sub
End Class
