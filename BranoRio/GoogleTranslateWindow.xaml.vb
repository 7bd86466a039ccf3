' Drives a hosted browser page to translate text and hands the result to a ReferencesWindow.
' Translate loads the page for the target language, and LoadCompleted waits briefly before
' injecting the escaped source text by script. That script's callback starts a polling loop that
' reads the result element every two seconds until it holds real text or attempts are stopped. If
' Translate is called during a run, the new request is parked, the run is told to stop, and a
' waiting thread resubmits the request once the in-progress flag clears. Each script's callback
' reads its answer from m_scriptCall, which every newly queued script replaces.
Imports System.Windows

Partial Public Class GoogleTranslateWindow
    Inherits Window
    ''' <summary>
    ''' Holds the most recently queued script; callbacks read its Result, so a later queued script
    ''' replaces the one a pending callback would inspect.
    ''' </summary>
    Private m_scriptCall As EO.WebBrowser.ScriptCall = Nothing
    Private m_referencesWindow As ReferencesWindow
    ''' <summary>
    ''' Set by StopTranslation; the next empty poll result then ends the run instead of retrying.
    ''' </summary>
    Public m_stopAttempts As Boolean = False
    Private m_srcText As String = ""
    Private m_targetURL As String = ""
    Private m_destLanguage As String = ""
    Private m_state As Integer = 0
    ''' <summary>
    ''' Cleared on success, on a stopped poll, or on a failed load; Translate2 waits for it to
    ''' become False.
    ''' </summary>
    Private m_translationIsInProgress As Boolean = False

    ''' <summary>
    ''' Parks the arguments of a Translate call that arrived while another run was in progress.
    ''' </summary>
    Private Class TranslateParams
        Public text As String
        Public destLanguageTwoLetters As String
        Public destLanguage As String
        Public referencesWindow As ReferencesWindow
    End Class
    Private m_translateParams As New TranslateParams

    Private Sub GoogleTranslateWindow_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        RemoveHandler m_webControl.WebView.LoadCompleted, AddressOf WebView_LoadCompleted
    End Sub

    ''' <summary>
    ''' The user agent is set here so every page loaded through Translate uses it.
    ''' </summary>
    Private Sub GoogleTranslateWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        m_webControl.WebView.CustomUserAgent = GlobalVariables.g_userAgent
        AddHandler m_webControl.WebView.LoadCompleted, AddressOf WebView_LoadCompleted
        AddHandler m_webControl.WebView.NewWindow, AddressOf WebView_NewWindow
        AddHandler m_webControl.WebView.LoadFailed, AddressOf WebView_LoadFailed
    End Sub

    Public Sub HearSource()
        ' Registers a click listener on the source listen control that raises a page alert; the
        ' callback does nothing.
        Dim s As String = "document.getElementById(""gt-src-listen"").addEventListener(""click"", function(){alert(""hear source"");});" & vbCrLf
        m_scriptCall = new EO.WebBrowser.ScriptCall(s, AddressOf HearSourceCallback)
        m_webControl.WebView.QueueScriptCall(m_scriptCall)
    End Sub

    Private Sub HearSourceCallback()
    End Sub

    Public Sub Translate(ByVal text As String, ByVal destLanguageTwoLetters As String, ByVal destLanguage As String, ByVal referencesWindow As ReferencesWindow)
        ' A call during a run does not load a page; it is deferred through RestartTranslation.
        If m_translationIsInProgress Then
            RestartTranslation(text, destLanguageTwoLetters, destLanguage, referencesWindow)
        Else
            m_translationIsInProgress = True
            m_stopAttempts = False
            m_state = 0
            m_referencesWindow = referencesWindow
            ' The tl query parameter selects the target language, for example "de" gives
            ' "translate.google.com/?tl=de".
            Dim strUrl As String = "translate.google.com/?tl=" & destLanguageTwoLetters
            m_webControl.WebView.LoadUrl(strUrl)
            m_destLanguage = destLanguageTwoLetters

            m_srcText = text
            m_targetURL = "translate.google.com/#auto/" & destLanguageTwoLetters & "/"

            ' For destLanguage "German" the title becomes "-> German".
            Title = "-> " & destLanguage
        End If
    End Sub

    Private Sub RestartTranslation(ByVal text As String, ByVal destLanguageTwoLetters As String, ByVal destLanguage As String, ByVal referencesWindow As ReferencesWindow)
        ' Only raises the stop flag; the running poll loop clears m_translationIsInProgress on its
        ' next empty result or on success.
        StopTranslation()

        ' One shared parameter object: a second restart before the first waiter fires overwrites
        ' it, and every waiting thread then submits the latest values.
        m_translateParams.text = text
        m_translateParams.destLanguageTwoLetters = destLanguageTwoLetters
        m_translateParams.destLanguage = destLanguage
        m_translateParams.referencesWindow = referencesWindow

        ' Waiting runs on a separate thread so the UI thread stays free to finish the current run.
        Dim threadTranslate As New System.Threading.Thread(AddressOf Translate2)
        threadTranslate.Start()
    End Sub

    ''' <summary>
    ''' Checks every 200 ms. This thread keeps waiting for as long as m_translationIsInProgress
    ''' stays True, then posts the new translation to the window's dispatcher.
    ''' </summary>
    Private Sub Translate2()
        While m_translationIsInProgress
            System.Threading.Thread.Sleep(200)
        End While

        ' By now the flag is False, so unless another run started meanwhile, the posted Translate
        ' takes the fresh-start branch.
        Dispatcher.BeginInvoke(New System.Threading.ThreadStart(Sub() Translate(m_translateParams.text, m_translateParams.destLanguageTwoLetters, m_translateParams.destLanguage, m_translateParams.referencesWindow)))
    End Sub

    Private Sub WebView_LoadCompleted(ByVal sender As Object, ByVal e As EO.WebBrowser.LoadCompletedEventArgs)
        ' Every completed load, not only translation loads, waits two seconds on the calling
        ' thread and then injects the source text.
        System.Threading.Thread.Sleep(2000)
        SetSourceText("")
    End Sub

    Private Sub WebView_LoadFailed(ByVal sender As Object, ByVal e As EO.WebBrowser.LoadFailedEventArgs)
        ' No LoadCompleted follows a failed load, so the translation ends here.
        m_translationIsInProgress = False
    End Sub

    ''' <summary>
    ''' Marks every new-window request from the page as accepted.
    ''' </summary>
    Public Sub WebView_NewWindow(ByVal sender As Object, ByVal e As EO.WebBrowser.NewWindowEventArgs)
        e.Accepted = True
    End Sub

    Private Sub SetSourceText(ByVal s As String)
        Dim scriptCode As String =
        "function ff(){" & vbCrLf
        ' Backslashes are escaped first so the backslashes added for quotes and line breaks are
        ' not doubled. The text a"b\c followed by CR LF becomes a\"b\\c\r\n inside the script
        ' string. The text always comes from m_srcText.
        scriptCode &= "document.getElementById(""source"").value = """ & m_srcText.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n") & """;"
        scriptCode &= "}" & vbCrLf
        scriptCode &= "ff();" & vbCrLf

        ' Its callback starts polling straight away, without clicking a translate button.
        m_scriptCall = New EO.WebBrowser.ScriptCall(scriptCode, AddressOf SetSourceTextCallback)
        m_webControl.WebView.QueueScriptCall(m_scriptCall)
    End Sub

    Private Sub SetSourceTextCallback()
        GetTranslatedTextTask()
    End Sub

    Private Sub SetSourceText2()
        Dim scriptCode As String = "document.execCommand(""paste"");"
        m_scriptCall = New EO.WebBrowser.ScriptCall(scriptCode, AddressOf SetSourceText2Callback)
        m_webControl.WebView.QueueScriptCall(m_scriptCall)
    End Sub

    Private Sub SetSourceText2Callback()
    End Sub

    Private Sub CheckIfPlaySoundButtonIsEnabled()
        Dim scriptCode As String = "document.getElementById(""gt-res-listen"").visibility"
        m_scriptCall = New EO.WebBrowser.ScriptCall(scriptCode, AddressOf CheckIfPlaySoundButtonIsEnabledCallback)
        m_webControl.WebView.QueueScriptCall(m_scriptCall)
    End Sub

    Private Sub CheckIfPlaySoundButtonIsEnabledCallback()
        Dim res As Object = m_scriptCall.Result
        Dim s As String = res.ToString
    End Sub

    Private Sub StopTranslation()
        m_stopAttempts = True
    End Sub

    ''' <summary>
    ''' Clicks the page's submit control, then starts the same result polling.
    ''' </summary>
    Private Sub ClickOnTranslateButton()
        Dim scriptCode As String = "document.getElementById(""gt-submit"").click();"
        m_scriptCall = New EO.WebBrowser.ScriptCall(scriptCode, AddressOf ClickOnTranslateButtonCallback)
        m_webControl.WebView.QueueScriptCall(m_scriptCall)
    End Sub

    Private Sub ClickOnTranslateButtonCallback()
        GetTranslatedTextTask()
    End Sub

    ''' <summary>
    ''' The thread only posts GetTranslatedText to the dispatcher, so the read is queued behind the
    ''' current callback instead of running inside it.
    ''' </summary>
    Private Sub GetTranslatedTextTask()
        Dim thread As New System.Threading.Thread(AddressOf GetTranslatedTextThread)
        thread.Start()
    End Sub

    Private Sub GetTranslatedTextThread()
        Dispatcher.BeginInvoke(New System.Threading.ThreadStart(AddressOf GetTranslatedText))
    End Sub

    Private Sub GetTranslatedText()
        ' Reads the visible text of the result element as the script's return value.
        Dim scriptCode As String = "document.getElementById(""gt-res-content"").innerText.toString();"
        m_scriptCall = New EO.WebBrowser.ScriptCall(scriptCode, AddressOf GetTranslatedTextCallback)

        m_webControl.WebView.QueueScriptCall(m_scriptCall)
    End Sub

    Private Sub GetTranslatedTextCallback()
        ' No result yet means the page has not produced one, so the poll is retried unless
        ' stopping was requested.
        If m_scriptCall.Result Is Nothing Then
            If Not m_stopAttempts Then
                WaitAndMakeAnotherAttempt()
            Else
                m_translationIsInProgress = False
            End If
        Else
            Dim s As String = m_scriptCall.Result.ToString

            ' An empty string or the page's "Translating..." placeholder counts as not ready yet.
            If s = "" Or s = "Translating..." Then
                If Not m_stopAttempts Then
                    WaitAndMakeAnotherAttempt()
                Else
                    m_translationIsInProgress = False
                End If
            Else
                ' Success hands the text over, minimizes this window, and clears the flag, which
                ' also releases any waiting Translate2.
                m_referencesWindow.ShowTranslatedText(s)
                WindowState = WindowState.Minimized
                m_translationIsInProgress = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each retry is a new thread that sleeps two seconds and then posts another read; there is no
    ''' attempt limit, only the stop flag.
    ''' </summary>
    Private Sub WaitAndMakeAnotherAttempt()
        Dim threadTranslate As New System.Threading.Thread(AddressOf WaitAndMakeAnotherAttemptThread)
        threadTranslate.Start()
    End Sub

    Private Sub WaitAndMakeAnotherAttemptThread()
        System.Threading.Thread.Sleep(2000)
        Dispatcher.BeginInvoke(New System.Threading.ThreadStart(AddressOf GetTranslatedText))
    End Sub

    ''' <summary>
    ''' Clicks the destination-language list control; the callback does nothing.
    ''' </summary>
    Private Sub ClickOnDstLangListBox()
        Dim scriptCode As String =
"function my(){" & vbCrLf
        scriptCode &= "       var btn = document.getElementById(""gt-tl-gms"");" & vbCrLf
        scriptCode &= "       btn.click();" & vbCrLf
        scriptCode &= "}" & vbCrLf
        scriptCode &= "my();" & vbCrLf
        m_scriptCall = New EO.WebBrowser.ScriptCall(scriptCode, AddressOf ClickOnDstLangListBoxCallback)
        m_webControl.WebView.QueueScriptCall(m_scriptCall)
    End Sub

    Private Sub ClickOnDstLangListBoxCallback()
    End Sub
End Class
