' Runs the options window, which is also the hidden host for global hot keys and for messages
' between instances. Window_Loaded fills the controls from the options database, creates a hidden
' references window and the License object, and in invisible mode registers the hot keys straight
' away. SaveSettings writes the choices back when Continue is pressed or the window closes. A
' WM_HOTKEY message reaching HwndHookHandler goes through HotkeyAction, which either acts on the
' references or translation window when one of them is in front, or copies the foreign selection
' through the clipboard on a worker thread that hands back to the dispatcher. When the process did
' not initialize normally, it sends a WM_COPYDATA message to the running instance, which brings
' its options window forward, and then shuts down.
#Region "Imports"

Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Threading
Imports System.ComponentModel
Imports System.Runtime.InteropServices
#End Region
Partial Public Class OptionsWindow
    ''' <summary>
    ''' Identifiers passed to RegisterHotKey and UnregisterHotKey; HwndHookHandler compares the
    ''' wParam of WM_HOTKEY against them, so the two values must stay distinct.
    ''' </summary>
    Private Const HOTKEY_REFERENCES_ID As Integer = 9000
    Private Const HOTKEY_TRANSLATE_ID As Integer = 9001
    ''' <summary>
    ''' Modifier flags for RegisterHotKey; AddHotKey passes MOD_NONE, so each hot key fires on the
    ''' bare function key.
    ''' </summary>
    Private Const MOD_NONE As Integer = &H0      ' (none)
    Private Const MOD_ALT As Integer = &H1          ' ALT
    Private Const MOD_CONTROL As Integer = &H2       ' CTRL
    Private Const MOD_SHIFT As Integer = &H4        ' SHIFT
    Private Const MOD_WIN As Integer = &H8          ' WINDOWS
    ''' <summary>
    ''' Virtual-key codes; F8 is the translation key, and lstKeys_SelectionChanged picks the
    ''' references key from F9 to F11.
    ''' </summary>
    Private Const VK_CAPITAL As Integer = &H14
    Private Const VK_F8 As Integer = &H77
    Private Const VK_F9 As Integer = &H78
    Private Const VK_F10 As Integer = &H79
    Private Const VK_F11 As Integer = &H7A
    Private Const VK_F12 As Integer = &H7B

    ''' <summary>
    ''' HwndHookHandler compares the WM_COPYDATA payload with this text, so the sending and
    ''' receiving instances must use the same string.
    ''' </summary>
    Public Const MessageShowOptions As String = "ShowOptions" 'This is message that is sent from seconf instanece of LP to the first (earlier) instance of LP

    ''' <summary>
    ''' Signature of the parameterless references-window methods that HotkeyAction receives and
    ''' invokes.
    ''' </summary>
    Public Delegate Sub ReferenceWindowAction()

    ''' <summary>
    ''' Set by the constructor, so a later construction replaces the instance that other code
    ''' reaches through it.
    ''' </summary>
    Public Shared m_instance As OptionsWindow = Nothing

    ''' <summary>
    ''' Becomes True only when AddWindowHook actually attaches the hook; btnContinue_Click and
    ''' RemoveWindowHook read it so that a hook that was never added is not removed.
    ''' </summary>
    Private m_windowHookAdded = False
    ''' <summary>
    ''' Key codes that are registered, or about to be registered; HwndHookHandler compares the key
    ''' taken from lParam against them to choose references or translation.
    ''' </summary>
    Private m_hotKeyCodeReferences As UInt32
    Private m_hotKeyCodeTranslate As UInt32
    ''' <summary>
    ''' Created in Window_Loaded and kept hidden; hot-key actions and SendKeysThread2 send their
    ''' work to it.
    ''' </summary>
    Private m_referencesWindow As ReferencesWindow = Nothing
    ''' <summary>
    ''' Holds the clipboard text saved before a hot-key copy, so SendKeysThread2 can put it back
    ''' afterwards.
    ''' </summary>
    Private m_clipboardTools As New ClipboardTools(TextDataFormat.Text)

    ''' <summary>
    ''' RunSendKeysTask sets it and the end of SendKeysThread2 clears it, both on the UI thread.
    ''' </summary>
    Private m_busy = False 'When LP is finding the references this gets set to true so second reference search is not allowes

    ''' <summary>
    ''' Stays Nothing until the end of the normal branch of Window_Loaded; Window_Closing and
    ''' OptionsWindow_ContentRendered test it before using it.
    ''' </summary>
    Private m_license As License = Nothing

    ''' <summary>
    ''' OptionsWindow_ContentRendered sets it, and DelayedLicenceValidation consumes it once the
    ''' window is back in the Normal state.
    ''' </summary>
    Private m_delayedLicenceValidating = False 'When the options window is minimized we can not show animated gif in materfialdesign dialog, so we postponpone the validator

    ''' <summary>
    ''' Set through EnableControls when the license does not allow use; HotkeyAction then shows the
    ''' expired dialog instead of acting.
    ''' </summary>
    Private m_blockUIForLicenseValidation = False
    ''' <summary>
    ''' Keeps chkAdsSuppressor_Checked quiet while Window_Loaded assigns IsChecked from the stored
    ''' setting.
    ''' </summary>
    Private m_chkAdsSuppressorInitialized = False

    ''' <summary>
    ''' When False, the translation hot key is not registered and its label is blanked.
    ''' </summary>
    Private m_translationEnabled = True

    ''' <summary>
    ''' Maps display names to language codes; lstLanguages is filled by enumerating it, so list
    ''' index 0 is expected to be the "default" entry.
    ''' </summary>
    Private m_languagesPairs As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds a code such as "fr", the marker "default", or an empty string before the settings
    ''' load; SaveSettings stores this value.
    ''' </summary>
    Private m_destinationLanguageTwoLetters As String = ""
    Private m_destinationLanguage As String = ""
    ''' <summary>
    ''' Display name set by InitListOfLanguages or lstLanguages_SelectionChanged; it is "Default"
    ''' when the first entry is chosen.
    ''' </summary>
    Public ReadOnly Property DestinationLanguage As String
        Get
            Return m_destinationLanguage
        End Get
    End Property
    ''' <summary>
    ''' Resolves the "default" marker to the current thread culture, so under a French culture it
    ''' returns "fr"; any other stored value, including an empty string, is returned unchanged.
    ''' </summary>
    Public ReadOnly Property DestinationLanguageTwoLetters As String
        Get
            If m_destinationLanguageTwoLetters = "default" Then
                Return Threading.Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName
            Else
                Return m_destinationLanguageTwoLetters
            End If
        End Get
    End Property

    Public ReadOnly Property RefWindow As ReferencesWindow
        Get
            Return m_referencesWindow
        End Get

    End Property

#Region "Constructor"
    ''' <summary>
    ''' Publishes this window through m_instance as soon as the XAML tree is built.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        m_instance = Me 'keeping global instance
    End Sub

#End Region

    ''' <summary>
    ''' Only the process that owns the hot keys does the cleanup: closing the references window,
    ''' unregistering hot keys, saving settings and closing the license window.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        'Check if other instances exist
        If Application.m_otherInstancesExist = False Then 'If this instance is unique instance then take care about closing, saving settings, removing hot keys, etc.

            If (Not m_referencesWindow Is Nothing) Then
                m_referencesWindow.Close()
            End If
            RemoveHotKey()

            ' Window_Loaded creates m_license after it has filled the controls, so a close during
            ' loading keeps the saved settings.
            If m_license IsNot Nothing Then SaveSettings()

            ' In invisible mode the license window is not closed here.
            If Application.IsInvisibleMode = False Then
                m_license.Close() 'Close the license window
            End If

            Application.Instance.UpdateBranoRioVersionIfNeed()
        End If
    End Sub

    ''' <summary>
    ''' ContentRendered fires once, after the first render; a minimized window postpones validation
    ''' until StateChanged reports the Normal state.
    ''' </summary>
    Private Sub OptionsWindow_ContentRendered(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ContentRendered
        If WindowState = WindowState.Minimized Then
            m_delayedLicenceValidating = True
        Else
            If m_license IsNot Nothing Then
                m_license.ValidateByThread()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The order matters: search engines and options load before the hot-key selection, the
    ''' language list is filled before InitListOfLanguages selects from it, and the License object
    ''' comes last, which Window_Closing uses as its signal that the controls hold loaded values.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        'If this is the first instance of LP and the LP initialized normally, not as second instance (then second instance just finished and application closes) - Initialize this options window
        If Application.Instance.m_initializedNormally Then

            If m_translationEnabled = False Then
                lblHotKeyTranslation.Content = ""
            End If

            Dim boIsApplicationExecutedOnLogon = Application.Instance.IsApplicationExecutedOnLogon()

            ' In invisible mode the window stays only when the program was started at logon;
            ' otherwise it closes at once, and because m_license is still Nothing, Window_Closing
            ' skips saving.
            If Application.IsInvisibleMode Then
                If boIsApplicationExecutedOnLogon = False Then
                    Me.Close()
                    Exit Sub
                End If
                Me.WindowState = WindowState.Minimized
                Me.Hide()
            End If

            ' Setting IsChecked raises the checked or unchecked handler, which installs or removes
            ' the startup entry again.
            chkStartAtUserLogon.IsChecked = boIsApplicationExecutedOnLogon

            Dim oDb As New Database()
            oDb.Fillg_sSearch()

            ' Builds one radio button per ReferencesSource row and checks the one that matches the
            ' stored references name.
            ShowSearchEngines()

            Application.m_showOnlineTranslator = Application.ReadBooleanOptionFromDatabase("boReservedField3")
            chkShowOnlineTranslator.IsChecked = Application.m_showOnlineTranslator


            'Hot keys values
            Dim sShortCutFunctionalKey As String = Database.GetOptionsVariableValue("g_s_HotKeySymbol")
            ' Defaults used when the stored key symbol is missing or can't be parsed; the
            ' translation key is always F8.
            m_hotKeyCodeReferences = VK_F9
            m_hotKeyCodeTranslate = VK_F8

            ' A stored "F10" parses to 10 and selects index 10 - 8 = 2; numbers outside 8 to 12
            ' and text that does not start with "F" leave the selection unchanged.
            If sShortCutFunctionalKey.StartsWith("F") Then
                Dim sFunctionKeyNumber = sShortCutFunctionalKey.Substring(1)
                Dim iFunctionKeyNumber = 0
                If Integer.TryParse(sFunctionKeyNumber, iFunctionKeyNumber) Then
                    If iFunctionKeyNumber >= 8 And iFunctionKeyNumber <= 12 Then
                        lstKeys.SelectedIndex = iFunctionKeyNumber - 8
                    End If
                End If
            End If

            ' Each list item is a dictionary key, so lstLanguages_SelectionChanged can look its
            ' code up directly.
            FillLanguagesDictionary()
            For Each item In m_languagesPairs
                lstLanguages.Items.Add(item.Key)
            Next


            ' The stored code is read before InitListOfLanguages, which searches the dictionary
            ' values for it.
            m_destinationLanguageTwoLetters = Database.GetOptionsVariableValue("sReservedField1")
            InitListOfLanguages()
            ' Showing the references window minimized and hiding it at once gives it a native
            ' handle, which HotkeyAction compares against the foreground window.
            m_referencesWindow = New ReferencesWindow
            m_referencesWindow.m_optionsWindow = Me
            m_referencesWindow.WindowState = WindowState.Minimized
            m_referencesWindow.Show()
            m_referencesWindow.Hide()

            If Application.IsInvisibleMode Then
                AddHotKey() 'Calling this to AddWindowHook (fully to AddWindowHook) because at this moment the WindowHook fails (not ccatches Hot keys)
            Else
                Me.WindowState = WindowState.Normal 'Here because the maximizing after AddHotKey is not successfull because at this moment windows hook is not working
            End If

            ' Created last; ValidationFinished updates the buttons and the blocking flag each time
            ' a validation ends.
            m_license = New License(Me)
            AddHandler m_license.ValidationFinished, AddressOf ValidationFinished

            chkAdsSuppressor.IsChecked = GlobalVariables.g_boSuppressAds
            m_chkAdsSuppressorInitialized = True 'Ignore call to chkAdsSuppressor_Checked in above line
        Else
            ' The running instance gets the show-options message, and this process exits without
            ' setting up any controls.
            SendShowMessageToOtherInstance()
            Application.Current.Shutdown()
        End If

    End Sub

    ''' <summary>
    ''' DelayedLicenceValidation acts only when a validation was postponed, and at most once for
    ''' each postponement.
    ''' </summary>
    Private Sub OptionsWindow_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        If Me.WindowState = WindowState.Normal Then 'We do not use Me.IsVisible because this code repeats too often
            Me.DelayedLicenceValidation()
        End If
    End Sub


#Region "EndContinueButtons"

    Private Sub btnEnd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' The reminder dialog appears while the boolean option boReservedField1 is False. The hot keys
    ''' are unregistered and registered again so that a newly chosen key takes effect, and the
    ''' window then hides while its hook keeps listening.
    ''' </summary>
    Private Sub btnContinue_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim bo = Application.ReadBooleanOptionFromDatabase("boReservedField1")
        If bo = False Then
            Dim frmReminder As New ReminderWindow
            frmReminder.Owner = Me
            frmReminder.ShowDialog()
        End If
        SaveSettings()
        If m_windowHookAdded Then
            RemoveHotKey()
        End If
        AddHotKey()
        Me.Hide()
    End Sub
#End Region

#Region "Activate-deactivate"

    ''' <summary>
    ''' Activation is followed by full validation, and RedrawWindow invalidates the whole window so
    ''' that the new license state is repainted.
    ''' </summary>
    Private Sub btnActivate_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnActivate.Click
        m_license.Activate()
        m_license.ValidateFullVersion()
        Win32.RedrawWindow((New WindowInteropHelper(Me)).Handle, IntPtr.Zero, IntPtr.Zero, Win32.RedrawWindowFlags.Invalidate)
    End Sub

    ''' <summary>
    ''' A successful deactivation disables the button; validation then runs again on a thread to
    ''' refresh the license state.
    ''' </summary>
    Private Sub btnDeactivate_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnDeactivate.Click
        Dim bo = m_license.Deactivate()

        btnDeactivate.IsEnabled = Not bo

        m_license.ValidateByThread()

        Win32.RedrawWindow((New WindowInteropHelper(Me)).Handle, IntPtr.Zero, IntPtr.Zero, Win32.RedrawWindowFlags.Invalidate)
    End Sub

#End Region

    ''' <summary>
    ''' Maps the list index to the references key: 0 gives F9, 1 gives F10 and 2 gives F11, and any
    ''' other index keeps the previous code. The new key is registered only when btnContinue_Click
    ''' calls AddHotKey again.
    ''' </summary>
    Private Sub lstKeys_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Select Case (lstKeys.SelectedIndex)
            Case 0
                m_hotKeyCodeReferences = VK_F9
            Case 1
                m_hotKeyCodeReferences = VK_F10
            Case 2
                m_hotKeyCodeReferences = VK_F11
        End Select
    End Sub

    ''' <summary>
    ''' The m_initializedNormally test leaves the logon registration untouched in a process that did
    ''' not initialize normally.
    ''' </summary>
    Private Sub chkStartAtUserLogon_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Application.Instance.m_initializedNormally Then
            Application.Instance.InstallMeOnStartUp()
        End If
    End Sub

    Private Sub chkStartAtUserLogon_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Application.Instance.m_initializedNormally Then
            Application.Instance.UninstallMeOnStartUp()
        End If
    End Sub

    ''' <summary>
    ''' Turning the suppressor on takes effect at once; the startup flag is set only when the user
    ''' answers Yes.
    ''' </summary>
    Private Sub chkAdsSuppressor_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkAdsSuppressor.Checked
        If m_chkAdsSuppressorInitialized Then
            GlobalVariables.g_boSuppressAds = True
            If MsgBox("Ads suppressor started!" + ControlChars.NewLine + "Do you wish to start the Ads suppressor automatically when you launch the BranoRio?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Application.AppInfo.Name) = MsgBoxResult.Yes Then
                GlobalVariables.g_bo_Enable_Ads_Suppressor_From_Beginning = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unchecking clears only the startup flag; g_boSuppressAds keeps its current value.
    ''' </summary>
    Private Sub chkAdsSuppressor_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkAdsSuppressor.Unchecked
        GlobalVariables.g_bo_Enable_Ads_Suppressor_From_Beginning = False
    End Sub

    ''' <summary>
    ''' The shared flag changes at once; SaveSettings stores the checkbox state in boReservedField3.
    ''' </summary>
    Private Sub chkShowOnlineTranslator_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkShowOnlineTranslator.Checked
        Application.m_showOnlineTranslator = True
    End Sub

    Private Sub chkShowOnlineTranslator_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkShowOnlineTranslator.Unchecked
        Application.m_showOnlineTranslator = False
    End Sub

#Region "Hot keys"

    ''' <summary>
    ''' The hook is attached first so that WM_HOTKEY messages are seen; both registrations use this
    ''' window's handle and no modifier.
    ''' </summary>
    Private Sub AddHotKey()
        AddWindowHook()

        Win32.RegisterHotKey((New WindowInteropHelper(Me)).Handle, HOTKEY_REFERENCES_ID, MOD_NONE, m_hotKeyCodeReferences)
        If m_translationEnabled Then
            Win32.RegisterHotKey((New WindowInteropHelper(Me)).Handle, HOTKEY_TRANSLATE_ID, MOD_NONE, m_hotKeyCodeTranslate)
        End If
    End Sub

    ''' <summary>
    ''' When the window has no native handle yet, nothing is attached and m_windowHookAdded stays
    ''' False.
    ''' </summary>
    Private Sub AddWindowHook()
        Dim wndHelper As WindowInteropHelper = New WindowInteropHelper(Me)
        If wndHelper.Handle <> IntPtr.Zero Then
            HwndSource.FromHwnd(wndHelper.Handle).AddHook(New HwndSourceHook(AddressOf HwndHookHandler))
            m_windowHookAdded = True
        End If
    End Sub

    ''' <summary>
    ''' The default button is No, so pressing Enter cancels; Yes closes the window and runs the
    ''' cleanup in Window_Closing.
    ''' </summary>
    Public Sub AskToEnd()
        Dim s As String
        s = "Shut down the BranoRio application?" & ControlChars.NewLine & ControlChars.NewLine & "If you wish to only close the BranoRio window and allow the application to run in the background - click the X at the top-right corner of BranoRio window." & ControlChars.NewLine & ControlChars.NewLine & "Continue with shut-down of the BranoRio?"
        Dim iMessageBoxResult As MessageBoxResult = MessageBox.Show(s, "BranoRio", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)

        If iMessageBoxResult = MessageBoxResult.Yes Then
            Me.Close()
        End If
    End Sub


    ''' <summary>
    ''' Index 0 tells RunSendKeysTask to search references; HotKeyTranslatePressed passes 1 for
    ''' translation. AddressOf binds to m_referencesWindow here, so that window must already exist.
    ''' </summary>
    Public Sub HotKeyReferencesPressed()
        HotkeyAction(AddressOf m_referencesWindow.SearchUsingTextFromReferencesWindow, AddressOf m_referencesWindow.SearchUsingTextFromTranslationWindow, 0)
    End Sub

    Public Sub HotKeyTranslatePressed()
        HotkeyAction(AddressOf m_referencesWindow.TranslateTextFromReferencesWindow, AddressOf m_referencesWindow.TranslateTextFromTranslationWindow, 1)
    End Sub


    ''' <summary>
    ''' When the references window is in front, action1 works on its own text; when the translation
    ''' window is in front, action2 does; otherwise the selection in the foreground application is
    ''' copied and processed.
    ''' </summary>
    Public Sub HotkeyAction(action1 As ReferenceWindowAction, action2 As ReferenceWindowAction, actionIndex As Integer)
        If (m_blockUIForLicenseValidation = True) Then
            m_license.ShowExpiredDialog()
            Exit Sub
        End If

        ' The foreground window is matched by handle, which is why Window_Loaded gave the
        ' references window one.
        Dim hwnd As IntPtr = Win32.GetForegroundWindow()
        If hwnd.Equals((New WindowInteropHelper(m_referencesWindow)).Handle) Then
            action1() 'SearchUsingTextFromReferencesWindow
        Else
            If Not m_referencesWindow.m_translationWindow Is Nothing Then
                If hwnd.Equals((New WindowInteropHelper(m_referencesWindow.m_translationWindow)).Handle) Then
                    action2() 'SearchUsingTextFromTranslationWindow
                Else
                    RunSendKeysTask(actionIndex)
                End If
            Else
                RunSendKeysTask(actionIndex)
            End If
        End If
    End Sub


    ''' <summary>
    ''' The hook is removed first, and then both hot-key IDs are unregistered against this window's
    ''' handle.
    ''' </summary>
    Private Sub RemoveHotKey()
        RemoveWindowHook()
        Win32.UnregisterHotKey((New WindowInteropHelper(Me)).Handle, HOTKEY_REFERENCES_ID)
        Win32.UnregisterHotKey((New WindowInteropHelper(Me)).Handle, HOTKEY_TRANSLATE_ID)
    End Sub

    ''' <summary>
    ''' RemoveHook gets a new delegate over the same method, and it matches the one that
    ''' AddWindowHook added because delegate equality compares the target and the method.
    ''' </summary>
    Private Sub RemoveWindowHook()
        If m_windowHookAdded Then
            Dim wndHelper As WindowInteropHelper = New WindowInteropHelper(Me)
            If wndHelper.Handle <> IntPtr.Zero Then
                HwndSource.FromHwnd(wndHelper.Handle).RemoveHook(New HwndSourceHook(AddressOf HwndHookHandler))
            End If
            m_windowHookAdded = False
        End If
    End Sub

    'This function catches wHotKey from RegisterHotKey function
    Private Function HwndHookHandler(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        ' Returns zero for every message; handled is set only for this window's hot-key IDs, so
        ' all other messages continue on to WPF.
        Select Case msg
            Case Win32.WM_HOTKEY
                If wParam.ToInt32() = HOTKEY_REFERENCES_ID Or wParam.ToInt32() = HOTKEY_TRANSLATE_ID Then
                    ' WM_HOTKEY carries the virtual-key code in the high word of lParam and the
                    ' modifiers in the low word, so F9 with no modifier arrives as &H780000 and
                    ' gives vk = &H78. This code tells references from translation.
                    Dim vk As UInt32 = CType((lParam.ToInt32() >> 16) And &HFFFF, UInt32)
                    If vk = m_hotKeyCodeReferences Then
                        HotKeyReferencesPressed()
                    ElseIf vk = m_hotKeyCodeTranslate Then
                        HotKeyTranslatePressed()
                    End If
                    handled = True
                End If
            ' The payload is read from lpData as a null-terminated UTF-16 string, and only an
            ' exact match with MessageShowOptions brings this window forward.
            Case Win32.WM_COPYDATA
                Dim x As Win32.COPYDATASTRUCT = Marshal.PtrToStructure(lParam, GetType(Win32.COPYDATASTRUCT))
                Dim str As String = Marshal.PtrToStringUni(x.lpData)
                If str = MessageShowOptions Then
                    BringToFront()
                End If
        End Select
        Return System.IntPtr.Zero
    End Function

    ''' <summary>
    ''' Does nothing while an earlier copy is still in progress. The clipboard is saved and emptied
    ''' first, so ReadClipboardInLoop can tell newly copied text from old text.
    ''' </summary>
    Public Sub RunSendKeysTask(mode As Integer)
        If m_busy = False Then
            m_busy = True
            'Remember the prevuse clipboard text so we can restore it
            m_clipboardTools.SavePreviousClipboardTextInUnicode()
            ClipboardTools.SetTextToClipboard("")
            System.Windows.Forms.SendKeys.SendWait("^{Ins}") 'Because some applications by default copy the highlitted text on highlighting this statement helps to clear clipboard

            ' The worker thread only posts SendKeysThread2 back to the dispatcher, so the polling
            ' and SendKeys run on the UI thread after this handler returns.
            Dim SendKeysThreadStart As New ParameterizedThreadStart(AddressOf SendKeysThread) 'ParameterizedThreadStart is to inform the new thread that it will receive parametar when the new thread is started
            Dim SendKeysThreadObject As New Thread(SendKeysThreadStart)
            SendKeysThreadObject.Start(mode)
        End If
    End Sub

    Private Sub SendKeysThread(mode As Integer)
        ' BeginInvoke passes mode as the single element of the argument array.
        Me.Dispatcher.BeginInvoke(New ParameterizedThreadStart(AddressOf SendKeysThread2), New Object() {mode})
    End Sub

    Private Sub SendShowMessageToOtherInstance()
        ' Changing this window's title keeps FindWindow, which matches the exact title, from
        ' finding this same window, so the message reaches the running instance, whose hook
        ' handles WM_COPYDATA.
        Title = "-" + Title

        Dim targetWindowTitle As String = "BranoRio Options"
        Dim hwnd As IntPtr = Win32.FindWindow(Nothing, targetWindowTitle)

        Dim cds As New Win32.COPYDATASTRUCT()
        With cds
            Const str As String = MessageShowOptions
            .dwData = &H20
            ' The string is copied into unmanaged memory by StringToHGlobalUni; SendMessage is
            ' synchronous, so the receiver reads it before this method returns.
            .lpData = CUInt(CInt(Marshal.StringToHGlobalUni(str)))
            ' The byte count takes in the null terminator, for example (11 + 1) × 2 = 24 bytes for
            ' "ShowOptions".
            .cbData = CUInt(((str.Length + 1) * Marshal.SystemDefaultCharSize))
        End With
        ' The structure is copied into its own unmanaged buffer because WM_COPYDATA expects a
        ' pointer to it in lParam, while wParam carries this window's handle as the sender.
        Dim dwSize As Integer = Marshal.SizeOf(cds)
        Dim cdsBuffer As IntPtr = Marshal.AllocHGlobal(dwSize)
        Marshal.StructureToPtr(cds, cdsBuffer, True)

        Dim wndHelper As WindowInteropHelper = New WindowInteropHelper(Me)
        Win32.SendMessage(hwnd, Win32.WM_COPYDATA, wndHelper.Handle, cdsBuffer)
    End Sub

    ''' <summary>
    ''' Polls up to 21 times, with a 50 ms sleep after each blank read (about one second in all),
    ''' and returns True with the trimmed text on the first non-blank read; on failure, text holds
    ''' the last trimmed read.
    ''' </summary>
    Private Function ReadClipboardInLoop(ByRef text As String) As Boolean
        Dim boOk = False
        For i = 0 To 20
            text = ClipboardTools.GetTextFromClipboard()
            text = text.Trim
            If text <> "" Then
                boOk = True
                Exit For
            End If
            Threading.Thread.Sleep(50)
        Next
        Return boOk
    End Function
    ''' <summary>
    ''' Tries the clipboard first, in case Ctrl+Ins already filled it, and then sends Ctrl+C and
    ''' polls again. Mode 0 shows the references window and searches, mode 1 translates, and after
    ''' either outcome the saved clipboard text is restored and m_busy is cleared.
    ''' </summary>
    Private Sub SendKeysThread2(mode As Integer)
        Dim boOk = False
        Dim text = ""
        boOk = ReadClipboardInLoop(text)

        If boOk = False Then 'If clipboard is empty, send 'Copy to clipboard' key sequence to forign application
            System.Windows.Forms.SendKeys.SendWait("^c")  'Sending "Copy to clipbord" combination key to current (forign) window
            'Wait some time to allow the clipbourd to be filled with highlighted text
            boOk = ReadClipboardInLoop(text)
        End If

        If boOk Then
            text = text.Trim
            If text <> "" Then
                If mode = 0 Then
                    m_referencesWindow.ShowInTaskbar = True
                    m_referencesWindow.Display()
                End If
                If mode = 0 Then
                    m_referencesWindow.SearchReferences(text)
                ElseIf mode = 1 Then
                    m_referencesWindow.TranslateText(text)
                End If
            End If
        Else
            MsgBox("Can not read the highlighted content.", MsgBoxStyle.Information, Application.AppInfo.Name)
        End If

        m_clipboardTools.RestorePreviousClipboardTextInUnicode()

        m_busy = False
    End Sub

#End Region

#Region "Settings"

    ''' <summary>
    ''' Walks the ReferencesSource rows and, for each one, looks for the radio button with the same
    ''' text. A checked match copies the row's name and query to the globals and ends the scan; an
    ''' unchecked match moves on to the next row. An exception while reading leaves the globals as
    ''' they were.
    ''' </summary>
    Private Sub SaveSettings()
        Dim recId = 0

        Dim oConnection As New OleDbConnection(GlobalVariables.g_con_string)
        oConnection.Open()

        Dim cmd As New OleDbCommand
        cmd.Connection = oConnection
        cmd.CommandText = "SELECT Name, Query, QueryID FROM ReferencesSource;"

        Dim reader As OleDbDataReader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While (reader.Read())
                    Dim sName As String = reader.GetString(0)
                    Dim sQueryString As String = reader.GetString(1)
                    Dim iQueryID As Integer = reader.GetValue(2)

                    For Each rb As Object In panelReferenceSources.Children
                        Dim content As String = rb.Content
                        If content = sName Then
                            If CType(rb, RadioButton).IsChecked Then
                                GlobalVariables.g_s_ReferencesName = sName
                                GlobalVariables.g_s_ReferencesQueryString = sQueryString
                                Exit While
                            End If
                            Exit For
                        End If
                    Next
                End While
            End If
        Catch ex As Exception
        End Try
        If reader IsNot Nothing Then reader.Close()

        oConnection.Close()

        'Save the only value g_bo_ReferencesQueryString to the Options table that is used on startup
        Database.SetOptionsVariableValue("g_bo_ReferencesQueryString", GlobalVariables.g_s_ReferencesName)

        'Save Hot keys
        Dim sShortCutFunctionalKey = $"F{lstKeys.SelectedIndex + 8}"
        Database.SetOptionsVariableValue("g_s_HotKeySymbol", sShortCutFunctionalKey)

        ' The value may be the marker "default", which DestinationLanguageTwoLetters resolves when
        ' it is read.
        Database.SetOptionsVariableValue("sReservedField1", m_destinationLanguageTwoLetters)

        Application.WriteBooleanOptionToDatabase(chkShowOnlineTranslator.IsChecked.Value, "boReservedField3")

    End Sub

    ''' <summary>
    ''' The radio buttons have no group name, so they form one group through their shared parent
    ''' panel. Each one gets its own style, whose trigger makes it bold while it is checked.
    ''' </summary>
    Private Sub ShowSearchEngines()
        Dim cmd As New OleDbCommand
        Dim oConnection As New OleDbConnection(GlobalVariables.g_con_string)
        oConnection.Open()
        cmd.Connection = oConnection
        cmd.CommandText = "SELECT Name FROM ReferencesSource;"

        Dim oDb As New Database
        oDb.Fillg_sSearch()

        Dim reader As OleDbDataReader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While (reader.Read())
                    Dim s As String = reader.GetString(0)

                    Dim r As New RadioButton()
                    r.FontWeight = FontWeights.Normal
                    r.Content = s
                    panelReferenceSources.Children.Add(r)

                    Dim setLabelVisibility As New Setter With {
                        .Property = Control.FontWeightProperty,
                        .Value = FontWeights.Bold
                    }

                    Dim setLabelOnCheckTrigger As New Trigger With {
                        .Property = ToggleButton.IsCheckedProperty,
                        .Value = True
                    }
                    setLabelOnCheckTrigger.Setters.Add(setLabelVisibility)

                    Dim style = New Style(GetType(RadioButton))
                    style.Triggers.Add(setLabelOnCheckTrigger)
                    r.Style = style

                    If s = GlobalVariables.g_s_ReferencesName Then
                        r.IsChecked = True
                    End If

                End While
            End If
        Catch ex As Exception
        End Try
        If reader IsNot Nothing Then reader.Close()

        oConnection.Close()
    End Sub

#End Region

#Region "Functions"
    ''' <summary>
    ''' Shows the window if it is hidden, restores it from minimized, and asks Windows to bring it
    ''' to the foreground.
    ''' </summary>
    Public Sub Display()
        If Not IsVisible Then Show()
        WindowState = WindowState.Normal
        Win32.SetForegroundWindow((New WindowInteropHelper(Me)).Handle)
    End Sub

    ''' <summary>
    ''' Called when the other process signals; a hidden window is shown, and a visible one is
    ''' activated.
    ''' </summary>
    Public Sub BringToFront()
        If Visibility = System.Windows.Visibility.Hidden Then
            Me.Show()
        Else
            Activate()
        End If
    End Sub
    ''' <summary>
    ''' Clears the flag before validating, so repeated returns to the Normal state validate only
    ''' once.
    ''' </summary>
    Public Sub DelayedLicenceValidation()
        If m_delayedLicenceValidating = True Then
            m_delayedLicenceValidating = False
            m_license.ValidateByThread()
        End If
    End Sub

    ''' <summary>
    ''' Only sets the blocking flag that HotkeyAction reads; no control's IsEnabled is changed here.
    ''' </summary>
    Public Sub EnableControls(bEnable As Boolean)
        m_blockUIForLicenseValidation = Not bEnable
    End Sub

    ''' <summary>
    ''' Called once from Window_Loaded; Dictionary.Add throws on a duplicate key, so a second call
    ''' would fail. "default" is added first, with an empty code, so that it lands at list index 0.
    ''' </summary>
    Public Sub FillLanguagesDictionary()
        m_languagesPairs.Add("default", "")
        m_languagesPairs.Add("English", "en")
        m_languagesPairs.Add("French", "fr")
        m_languagesPairs.Add("Italian", "it")
        m_languagesPairs.Add("German", "de")
        m_languagesPairs.Add("Portuguese", "pt")
        m_languagesPairs.Add("Spanish", "es")

        m_languagesPairs.Add("Arabic", "ar")
        m_languagesPairs.Add("Bulgarian", "bg")
        m_languagesPairs.Add("Catalan", "ca")
        m_languagesPairs.Add("Croatian", "hr")
        m_languagesPairs.Add("Czech", "cs")
        m_languagesPairs.Add("Chinese Simplified", "zh-CN")
        m_languagesPairs.Add("Chinese Traditional", "zh-TW")
        m_languagesPairs.Add("Danish", "da")
        m_languagesPairs.Add("Dutch", "nl")
        m_languagesPairs.Add("Estonian", "et")
        m_languagesPairs.Add("Greek", "el")
        m_languagesPairs.Add("Hebrew", "iw")
        m_languagesPairs.Add("Hindi", "hi")
        m_languagesPairs.Add("Hungarian", "hu")
        m_languagesPairs.Add("Japanese", "ja")
        m_languagesPairs.Add("Korean", "ko")
        m_languagesPairs.Add("Latvian", "lv")
        m_languagesPairs.Add("Lithuanian", "lt")
        m_languagesPairs.Add("Norwegian", "no")
        m_languagesPairs.Add("Persian", "fa")
        m_languagesPairs.Add("Polish", "pl")
        m_languagesPairs.Add("Romanian", "ro")
        m_languagesPairs.Add("Russian", "ru")
        m_languagesPairs.Add("Slovak", "sk")
        m_languagesPairs.Add("Slovenian", "sl")
        m_languagesPairs.Add("Swedish", "sv")
        m_languagesPairs.Add("Turkish", "tr")
        m_languagesPairs.Add("Thai", "th")
        m_languagesPairs.Add("Ukrainian", "uk")
        m_languagesPairs.Add("Urdu", "ur")
    End Sub

    ''' <summary>
    ''' Setting the selection raises lstLanguages_SelectionChanged, which rewrites both fields. An
    ''' empty stored code therefore ends up as "default", a known code such as "de" selects German,
    ''' and for an unknown code the culture's two-letter name, assigned after the selection, is what
    ''' SaveSettings stores.
    ''' </summary>
    Private Sub InitListOfLanguages()
        If m_destinationLanguageTwoLetters = "" Then
            lstLanguages.SelectedIndex = 0
            Exit Sub
        End If

        Dim boFound As Boolean = False
        For Each de As KeyValuePair(Of String, String) In m_languagesPairs
            If de.Value = m_destinationLanguageTwoLetters Then
                lstLanguages.SelectedItem = de.Key
                m_destinationLanguage = de.Key
                boFound = True
                Exit For
            End If
        Next
        If boFound = False Then
            lstLanguages.SelectedIndex = 0
            m_destinationLanguageTwoLetters = Threading.Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName
        End If
    End Sub
#End Region
    ''' <summary>
    ''' A license that cannot continue skips updating and hides the references window. The activate
    ''' and deactivate buttons follow NeedActivation, and hot keys stay blocked through
    ''' EnableControls until a later validation allows use.
    ''' </summary>
    Private Sub ValidationFinished()
        If Not m_license.CanContinue Then
            Application.Instance.SkipUpdating()
            If m_referencesWindow.IsVisible Then
                m_referencesWindow.Hide()
            End If

        End If

        btnActivate.IsEnabled = m_license.NeedActivation
        btnDeactivate.IsEnabled = Not m_license.NeedActivation

        EnableControls(m_license.CanContinue)
        ' Closing here runs Window_Closing, which saves the settings.
        If m_license.NeedToExit Then
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Index 0 stores the marker "default" rather than a code, so the culture is resolved only when
    ''' the code is read; any other item looks its code up by display name, for example "Japanese"
    ''' gives "ja".
    ''' </summary>
    Private Sub lstLanguages_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles lstLanguages.SelectionChanged
        If lstLanguages.SelectedIndex = 0 Then
            m_destinationLanguageTwoLetters = "default"
            m_destinationLanguage = "Default"
        Else
            m_destinationLanguageTwoLetters = m_languagesPairs(lstLanguages.SelectedItem.ToString)
            m_destinationLanguage = lstLanguages.SelectedItem.ToString
        End If
    End Sub

End Class
