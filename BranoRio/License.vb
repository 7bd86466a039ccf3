' Checks the program's license on a background loop and reports the outcome to a window. Each pass
' validates the full license, and if that fails without forcing an exit while the internet check
' is OK, it validates the trial license. It then sets the continue, activation and exit flags, and
' either posts ValidationFinished or posts a prompt to enter a key on the window's dispatcher. It
' waits up to five seconds on the terminate event and repeats until the loop is stopped. Close
' stops and joins the loop, so it expects ValidateByThread to have started it first.
Imports System.Threading
Imports System.Windows

Public Class License
    Private Shared StepNumber As Int64 = 0
    Public g_s_Folder_License As String
    Public g_s_LicenseValue As String = ""
    Public g_s_TrialLicenseValue As String = ""
    Private m_wnd As Window
    ''' <summary>
    ''' These flags are Object fields holding Booleans; the worker writes them and the read-only
    ''' properties convert them back.
    ''' </summary>
    Private m_canContinue As Object = False
    Private m_needActivation As Object = True
    Private m_needToExit As Boolean = False
    ''' <summary>
    ''' Manual reset: once Close sets it, every later WaitOne returns at once.
    ''' </summary>
    Private m_terminateEvent As EventWaitHandle
    Private m_continueThread As Object = True
    Private m_useThread As Object = True
    Private m_threadValidate As Thread

    Public Event ValidationFinished()

    Private m_fullLicense As New FullLicense
    Private m_trialLicense As New TrialLicense

    Public ReadOnly Property ExpiredString As String
        Get
            Return m_trialLicense.ExpiredString
        End Get
    End Property

    ''' <summary>
    ''' Both license objects share the window; the terminate event starts unsignalled.
    ''' </summary>
    Public Sub New(ByVal wnd As Window)
        m_wnd = wnd
        m_fullLicense.AssignWindow(m_wnd)
        m_trialLicense.AssignWindow(m_wnd)
        m_terminateEvent = New EventWaitHandle(False, EventResetMode.ManualReset)
    End Sub

    Public ReadOnly Property CanContinue As Boolean
        Get
            Return m_canContinue
        End Get
    End Property

    Public ReadOnly Property NeedActivation As Boolean
        Get
            Return m_needActivation
        End Get
    End Property

    Public ReadOnly Property NeedToExit As Boolean
        Get
            Return m_needToExit
        End Get
    End Property

    Public Sub Activate()
        m_fullLicense.Activate()
    End Sub

    Public Function Deactivate() As Boolean
        Return m_fullLicense.Deactivate()
    End Function

    ''' <summary>
    ''' The flag is cleared and the event set so the five-second wait ends at once. Join then blocks
    ''' until the current pass, including any validation in progress, finishes.
    ''' </summary>
    Public Sub Close()
        If m_useThread Then
            m_continueThread = False
            m_terminateEvent.Set()
            m_threadValidate.Join()
        End If
    End Sub

    Public Sub ValidateFullVersion()
        Dim bFullVersionIsValid As Boolean = m_fullLicense.Validate(Nothing)
    End Sub

    ''' <summary>
    ''' Resetting m_continueThread to True lets the loop start again after an earlier Close.
    ''' </summary>
    Public Sub ValidateByThread()
        If m_useThread Then
            m_continueThread = True
            Dim threadValidate As New System.Threading.Thread(AddressOf ThreadValidating)
            m_threadValidate = threadValidate
            threadValidate.Start()
        End If
    End Sub

    Private Sub ThreadValidating()
        Dim bInternetIsOk As Boolean = True
        While m_continueThread
            ' Cleared at the start of every pass, so CanContinue reads False while validation
            ' runs.
            m_canContinue = False
            Dim bFullVersionIsValid As Boolean = m_fullLicense.Validate(Nothing)

            If bFullVersionIsValid Then
                m_canContinue = True
                m_needActivation = false
            Else
                ' The trial check is reached only when the full check reports the internet as OK.
                bInternetIsOk = m_fullLicense.InternetIsOK
                If m_fullLicense.NeedToExit Then
                    m_needToExit = True
                Else
                    If bInternetIsOk Then
                        Dim bTrialVersionIsValid As Boolean = m_trialLicense.Validate(AddressOf Me.CallbackFromLicenceValidation)
                        bInternetIsOk = m_trialLicense.InternetIsOK
                        ' A trial that demands exit only requires activation here; it does not set
                        ' m_needToExit.
                        If m_trialLicense.NeedToExit Then
                            m_needActivation = True
                        Else
                            ' Example: full license invalid, internet OK, trial allows continuing,
                            ' which gives m_canContinue True and m_needActivation True, so the
                            ' loop stops and ValidationFinished is posted.
                            m_canContinue = m_trialLicense.CanContinue
                            m_needActivation = True
                            ' The trial refuses while online, so the OptionsWindow controls are
                            ' disabled and the loop ends without posting ValidationFinished or a
                            ' prompt. m_wnd must be an OptionsWindow for this cast.
                            If m_canContinue = False And Me.m_trialLicense.InternetIsOK Then
                                m_wnd.Dispatcher.BeginInvoke(New ParameterizedThreadStart(AddressOf CType(m_wnd, OptionsWindow).EnableControls), false)
                                Exit While
                            End If
                        End If
                    End If
                End If
            End If

            ' Exit or continue stops the loop and posts ValidationFinished. Otherwise, while
            ' online, a key prompt is posted on every pass until something changes.
            If m_needToExit Then
                m_continueThread = False
                Dim threadCallBack As New System.Threading.ThreadStart(AddressOf RaiseValidationFinishedEvent)
                m_wnd.Dispatcher.BeginInvoke(threadCallBack)
            Else
                If m_canContinue = true Then
                    m_continueThread = False
                End If

                If m_canContinue Then
                    Dim threadCallBack As New System.Threading.ThreadStart(AddressOf RaiseValidationFinishedEvent)
                    m_wnd.Dispatcher.BeginInvoke(threadCallBack)
                Else
                    If bInternetIsOk Then
                        Dim threadPrompt As New System.Threading.ThreadStart(AddressOf PromptToEnterKey)
                        m_wnd.Dispatcher.BeginInvoke(threadPrompt)
                    End If
                End If
            End If

            ' True only when Close signalled the event; a five-second timeout starts another pass.
            If m_terminateEvent.WaitOne(5000) Then
                m_continueThread = False
            End If
        End While
    End Sub

    ''' <summary>
    ''' Passed to the trial validation so it can post ValidationFinished to the window's dispatcher.
    ''' </summary>
    Public Sub CallbackFromLicenceValidation()
        Dim threadCallBack As New System.Threading.ThreadStart(AddressOf RaiseValidationFinishedEvent)
        m_wnd.Dispatcher.BeginInvoke(threadCallBack)
    End Sub

    Private Sub RaiseValidationFinishedEvent()
        RaiseEvent ValidationFinished()
    End Sub

    ''' <summary>
    ''' Yes activates and revalidates the full license, and ValidationFinished is raised only if
    ''' that succeeds. No raises it regardless and removes start-up registration when no trial
    ''' license exists.
    ''' </summary>
    Private Sub PromptToEnterKey()
        Dim bCallRaiseValidationFinishedEvent As Boolean = True

        If m_canContinue = False Then
            If MsgBox("Would you like to enter license key?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Application.AppInfo.Name) = MsgBoxResult.Yes Then
                m_fullLicense.Activate()
                m_canContinue = m_fullLicense.Validate(Nothing)
                m_needActivation = Not m_canContinue
                bCallRaiseValidationFinishedEvent = m_canContinue
            Else
                If m_trialLicense.HasLicense = False Then
                    ' If trial license hasn't been yet found (neither actual trial nor full version)
                    ' then we should uninstall the program from start-up
                    Application.Instance.UninstallMeOnStartUp()
                End If
            End If
        End If

        ' Invalidates the whole window so it repaints after the message box.
        Win32.RedrawWindow(New System.Windows.Interop.WindowInteropHelper(m_wnd).Handle, IntPtr.Zero, IntPtr.Zero, Win32.RedrawWindowFlags.Invalidate)

        If bCallRaiseValidationFinishedEvent Then
            RaiseEvent ValidationFinished()
        End If
    End Sub

    ''' <summary>
    ''' The prompt follows only when the trial expiry dialog returns True.
    ''' </summary>
    Public Sub ShowExpiredDialog()
        If m_trialLicense.ShowExpiredDialog() Then
            PromptToEnterKey()
        End If
    End Sub
End Class
