Imports System.Net

Public MustInherit Class BasicLicense

    Public Delegate Sub callbackFromValidate()
    ''' <summary>
    ''' Holds the stored license key, read through GetKeyValue when the object is built;
    ''' ValidateActivation, trial key renewal, activation and deactivation replace it.
    ''' </summary>
    Protected m_licenseValue = ""

    ''' <summary>
    ''' Window whose dispatcher shows the connection-failure prompt and whose cursor the activation
    ''' calls change, so AssignWindow must be called before Validate, Activate or RemoveActivation.
    ''' </summary>
    Protected m_wnd As System.Windows.Window
    Protected m_canContinue = False
    Protected m_needToExit = False
    Protected m_hasLicence = False
    Protected Const applicationBuyURL = "http://BranoRio.example/index.php?page=download"
    ''' <summary>
    ''' Last text returned by the license server, or the connection-failure text when the download
    ''' throws.
    ''' </summary>
    Protected m_serverReply = ""
    Protected m_internetIsOk = True

    ''' <summary>
    ''' Set by Validate before it posts the prompt to the UI thread and cleared by
    ''' DisplayExceptionMessage once the prompt closes; Validate polls it to wait for the user's
    ''' answer.
    ''' </summary>
    Private m_waitForMessageBox As Boolean

    Public ReadOnly Property NeedToExit As Boolean
        Get
            Return m_needToExit
        End Get
    End Property

    Public ReadOnly Property CanContinue As Boolean
        Get
            Return m_canContinue
        End Get
    End Property

    Public ReadOnly Property HasLicense As Boolean
        Get
            Return m_hasLicence
        End Get
    End Property

    Public ReadOnly Property ServerReply As Boolean
        Get
            Return m_serverReply
        End Get
    End Property

    Public ReadOnly Property InternetIsOK As Boolean
        Get
            Return m_internetIsOk
        End Get
    End Property

    Public Sub New()
        m_licenseValue = GetKeyValue()
    End Sub

    Public Sub AssignWindow(ByVal wnd As System.Windows.Window)
        m_wnd = wnd
    End Sub

    Protected Function CpuId() As String
        Return GetCPUSerial()
    End Function

    ''' <summary>
    ''' Drops the first two characters of the motherboard serial, removes dots and spaces, and keeps
    ''' at most 50 characters, so formatting differences do not change the hardware key.
    ''' </summary>
    Protected Function SystemSerialNumber() As String
        Dim bsRet As String
        bsRet = GetMotherboardSerial()
        If Len(bsRet) > 0 Then
            bsRet = Mid(bsRet, 3)
        End If
        Return Left(Replace(Replace(bsRet, ".", ""), " ", ""), 50)
    End Function

    ''' <summary>
    ''' Digits pass through unchanged; every other character is shifted by num plus its 1-based
    ''' position and the result is upper-cased. With num=1, "a1" gives 'a' (97) below the limit 126,
    ''' so Chr(99) 'c', then '1' kept, giving "C1". The limit 128-num-i falls as i grows, and codes
    ''' at or above it are shifted down instead, so '~' (126) at position 10 meets limit 117 and
    ''' becomes Chr(115) 's'.
    ''' </summary>
    Protected Function EncryptString(sString As String, Optional num As Integer = 1) As String
        Dim i, l As Integer
        Dim sOne As String
        Dim sOne1 As String = ""
        Dim n, n1 As Integer
        l = Len(sString)
        For i = 1 To l
            sOne = Mid(sString, i, 1)
            If IsNumeric(sOne) Then
                sOne1 = sOne1 + sOne
            Else
                n = Asc(sOne)
                n1 = 128 - num - i
                If n < n1 Then
                    sOne1 = sOne1 + Chr(n + num + i)
                Else
                    sOne1 = sOne1 + Chr(n - num - i)
                End If
            End If
        Next i
        EncryptString = UCase(sOne1)
    End Function

    ''' <summary>
    ''' Must run off the UI thread: while waiting it blocks in a sleep loop until the prompt posted
    ''' through the window's dispatcher has closed. An empty stored key skips the server, so a full
    ''' license that was never activated returns False at once.
    ''' </summary>
    Public Function Validate(callback As callbackFromValidate) As Boolean
        m_canContinue = False
        m_hasLicence = False
        If m_licenseValue <> "" Then
            m_serverReply = ValidateActivation()
            ' Only a reply equal to the LicenseStrings constant, which ValidateActivation produces
            ' when the download throws, takes the prompt path; every other reply is judged by the
            ' subclass.
            If m_serverReply = LicenseStrings.InternetIsNotAvailable Then
                m_internetIsOk = False
                m_waitForMessageBox = True
                m_wnd.Dispatcher.BeginInvoke(New System.Threading.ThreadStart(AddressOf DisplayExceptionMessage))
                While m_waitForMessageBox
                    System.Threading.Thread.Sleep(500)
                End While
            Else
                CheckActivation(callback, m_serverReply)
            End If
        End If
        ' CanContinue ends equal to HasLicense, replacing whatever CheckActivation set.
        m_canContinue = m_hasLicence
        Return m_hasLicence
    End Function

    ''' <summary>
    ''' Runs on the UI thread; NeedToExit is written before the wait flag clears so the waiting
    ''' Validate sees the user's final answer.
    ''' </summary>
    Private Sub DisplayExceptionMessage()
        Dim customBox = New CustomMessageBox
        customBox.m_title = Application.AppInfo.Name
        customBox.m_message = CStr(m_serverReply)
        customBox.m_buttons = System.Windows.MessageBoxButton.YesNo
        customBox.m_defButtons = System.Windows.MessageBoxResult.No
        customBox.WindowStyle = System.Windows.WindowStyle.SingleBorderWindow
        customBox.m_imageSource = Nothing
        m_needToExit = (customBox.ShowMessage() = MsgBoxResult.Yes)
        m_waitForMessageBox = False
    End Sub

    ''' <summary>
    ''' The parameter is overwritten with the key re-read from storage, which is also published to
    ''' GlobalVariables before the request is built.
    ''' </summary>
    Protected Function ValidateActivation(Optional sLicenceKey As String = "") As String
        If IsInternetOK() = False Then
            Return "Internet is not available"
        End If
        Dim hardwareKey As String
        hardwareKey = GetHardwareKey()
        sLicenceKey = GetKeyValue()
        m_licenseValue = sLicenceKey
        GlobalVariables.g_s_LicenceKey = sLicenceKey
        Dim url As String
        url = "http://BranoRio.example/validateActivation.php?licenceKey=" + sLicenceKey + "&motherboard=" + hardwareKey + "&productID=4"
        m_waitForMessageBox = False
        Dim client As New WebClient()
        Try
            m_serverReply = client.DownloadString(url)
        Catch ex As Exception
            m_serverReply = "Internet is not available at this moment.\nExit BranoRio?"
            m_internetIsOk = False
        End Try
        Return m_serverReply
    End Function

    ''' <summary>
    ''' Builds the machine key sent to the server from the shortened board serial, a fixed "999"
    ''' separator and the CPU id, then keeps only letters and digits so it can go straight into the
    ''' query string.
    ''' </summary>
    Protected Function GetHardwareKey() As String
        Dim bs As String
        bs = EncryptString(SystemSerialNumber() + "999" + CpuId(), 1)
        bs = RemoveSpecialCharactersFromURL(bs)
        Return bs
    End Function

    Protected Function IsInternetOK() As Boolean
        Return True
    End Function

    Protected Function RemoveSpecialCharactersFromURL(S As String) As String
        'Remove special characters from the string as it would not work in URL
        Dim i As Integer
        Dim sOne As String
        Dim sRet As String = ""
        Dim sStandard As String

        sStandard = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"

        For i = 1 To Len(S)
            sOne = Mid(S, i, 1)
            ' Text comparison makes the match case-insensitive, so letters of either case are kept
            ' and anything outside these 62 characters is dropped.
            If InStr(1, sStandard, sOne, CompareMethod.Text) > 0 Then
                sRet = sRet + sOne
            End If
        Next i
        Return sRet
    End Function

    Protected MustOverride Function GetKeyValue() As String

    Protected MustOverride Sub SetKeyValue(v As String)

    Protected MustOverride Function CheckActivation(callback As callbackFromValidate, sRetMsg As String) As Boolean

End Class

Public Class TrialLicense
    Inherits BasicLicense

    Private m_expiredString = ""

    Public ReadOnly Property ExpiredString As String
        Get
            Return m_expiredString
        End Get
    End Property

    Protected Overrides Function GetKeyValue() As String
        ' Defaults to "TRIAL" when nothing is stored, so a trial always contacts the server in
        ' Validate.
        Return GetSetting("BranoRio\Trial Version", "Folder", "g_s_TrialLicenseValue", "TRIAL")
    End Function

    Protected Overrides Sub SetKeyValue(v As String)
        SaveSetting("BranoRio\Trial Version", "Folder", "g_s_TrialLicenseValue", v)
    End Sub

    ''' <summary>
    ''' Replies are matched on upper-cased text, so case does not matter. An "evaluation" reply
    ''' grants the license and offers the purchase page; a non-OK reply mentioning "expired" runs
    ''' the callback before the expiry dialog.
    ''' </summary>
    Protected Overrides Function CheckActivation(callback As callbackFromValidate, sRetMsg As String) As Boolean
        m_hasLicence = False
        m_expiredString = ""
        If UCase(sRetMsg) Like UCase("*evaluation*") Then
            m_canContinue = True
            m_hasLicence = True
            Dim n As Integer = MsgBox(sRetMsg, vbOKCancel + vbQuestion + vbCritical + vbSystemModal, Nothing)
            If n = MsgBoxResult.Ok Then
                Win32.ShellExecute(0, "open", applicationBuyURL, 0, 0, 1)
                m_canContinue = False
            End If
        Else
            If Not (UCase(sRetMsg) Like "OK*") Then
                m_canContinue = False
                If UCase(sRetMsg) Like UCase("*expired*") Then
                    m_expiredString = sRetMsg
                    callback()
                    ShowExpiredDialog()
                End If
            End If
        End If
        ' A reply such as "OK. TrialLicenceKey=[ABC123]" yields the new key "ABC123", which is
        ' stored for later runs; a reply starting with "OK" but not in this form leaves HasLicense
        ' False.
        If UCase(sRetMsg) Like UCase("OK. TrialLicenceKey*") Then
            Dim sNewLicence = sRetMsg
            sNewLicence = Replace(sNewLicence, "OK. TrialLicenceKey=[", "")
            sNewLicence = Replace(sNewLicence, "]", "")
            Debug.Print(sNewLicence)
            If sNewLicence > "" Then
                m_licenseValue = sNewLicence
                SetKeyValue(sNewLicence)
                m_canContinue = True
                m_hasLicence = True
            End If
        End If
        Return m_hasLicence
    End Function

    ''' <summary>
    ''' Returns True when the user cancels, and False after opening the purchase page on OK.
    ''' </summary>
    Public Function ShowExpiredDialog() As Boolean
        Dim n = MsgBox(m_expiredString, vbOKCancel + vbQuestion + vbCritical + vbSystemModal, Nothing)
        Dim bRet = False
        If n = vbOK Then
            Win32.ShellExecute(0, "open", applicationBuyURL, 0, 0, 1)
        Else
            bRet = True
        End If
        Return bRet
    End Function

End Class

Public Class FullLicense
    Inherits BasicLicense

    Protected Overrides Function GetKeyValue() As String
        ' Defaults to an empty string, which makes Validate skip the server until a key has been
        ' activated.
        Return GetSetting("BranoRio", "Folder", "g_s_LicenseValue", "")
    End Function

    Protected Overrides Sub SetKeyValue(v As String)
        SaveSetting("BranoRio", "Folder", "g_s_LicenseValue", v)
    End Sub

    ''' <summary>
    ''' Whitespace-only input is rejected before any request; otherwise the server reply is shown
    ''' whatever it says.
    ''' </summary>
    Public Sub Activate()
        Dim sLicenceKey = InputBox("Please enter the LICENCSE KEY of your BranoRio copy. You received it via e-mail after the BranoRio copy purchase.", "Activation")
        If Trim(sLicenceKey) = "" Then
            MsgBox("LICENSE KEY can not be blank!", MsgBoxStyle.Exclamation, "Activation")
            Exit Sub
        Else
            Dim bRetMessage = AddActivation(sLicenceKey)
            MsgBox(bRetMessage, MsgBoxStyle.Exclamation, "Activation")
        End If
    End Sub

    Private Function AddActivation(sLicenceKey As String) As String
        Dim hardwareKey As String
        Dim url As String
        m_serverReply = ""
        hardwareKey = GetHardwareKey()
        url = "http://BranoRio.example/activationWithLicenceKey.php?licenceKey=" + sLicenceKey + "&motherboard=" + hardwareKey + "&productID=4"
        ' The wait cursor covers the blocking download and is restored after both success and
        ' failure.
        m_wnd.Cursor = System.Windows.Input.Cursors.Wait
        Dim client As New WebClient()
        Try
            m_serverReply = client.DownloadString(url)
        Catch ex As Exception
            m_serverReply = "Internet is not available at this moment.\nExit BranoRio?"
            MsgBox("Error on downloading", MsgBoxStyle.OkOnly, Application.AppInfo.Name)
        End Try
        m_wnd.Cursor = System.Windows.Input.Cursors.Arrow
        ' Only these two reply prefixes count as success; the key is then saved so later runs
        ' validate with it.
        If m_serverReply Like "This device was already activated*" _
            Or m_serverReply Like "Activation successfully completed*" Then
            'save
            m_licenseValue = sLicenceKey
            SetKeyValue(m_licenseValue)
            m_hasLicence = True
            m_canContinue = True
        End If
        Return m_serverReply
    End Function

    ''' <summary>
    ''' Returns True only when the server's message contains "de-activated"; blank input or an
    ''' unreachable connection returns False.
    ''' </summary>
    Public Function Deactivate() As Boolean
        Dim bsLicenceValue As String
        Dim bsRetMessage As String
        Dim bRet As Boolean = False
        If IsInternetOK() Then
            bsLicenceValue = InputBox("Please enter the License Key for BranoRio. You should receive it via e-mail after purchasing BranoRio.", "De-Activation")
            If Trim(bsLicenceValue) = "" Then
                MsgBox("LICENSE KEY can not be blank!", MsgBoxStyle.Exclamation, "De-Activation")
                Exit Function
            Else
                bsRetMessage = RemoveActivation(bsLicenceValue)
                MsgBox(bsRetMessage, MsgBoxStyle.Exclamation, "De-Activation")
                If bsRetMessage.Contains("de-activated") Then
                    bRet = True
                End If
            End If
        Else
            MsgBox(LicenseStrings.InternetIsNotAvailable, MsgBoxStyle.Critical, "Internet is not available")
        End If
        Return bRet
    End Function

    Public Function RemoveActivation(sLicenceKey As String) As String
        Dim hardwareKey As String
        Dim url As String
        Dim sRet As String
        hardwareKey = GetHardwareKey()
        url = "http://BranoRio.example/deactivationWithLicenceKey.php?licenceKey=" + sLicenceKey + "&motherboard=" + hardwareKey + "&productID=4"
        m_wnd.Cursor = System.Windows.Input.Cursors.Wait
        Dim client As New WebClient()
        Try
            sRet = client.DownloadString(url)
        Catch ex As Exception
            sRet = "Internet is not available at this moment.\nExit BranoRio?"
            MsgBox("Error on downloading", MsgBoxStyle.OkOnly, Application.AppInfo.Name)
        End Try
        m_wnd.Cursor = System.Windows.Input.Cursors.Arrow
        ' Both replies mean the machine is no longer activated, so the stored key is cleared and
        ' the next Validate skips the server.
        If sRet Like "This device is not currently activated*" Or sRet Like "Product de-activated!*" Then
            m_licenseValue = ""
            SetKeyValue(CStr(m_licenseValue))
        End If
        Return sRet
    End Function

    Protected Overrides Function CheckActivation(callback As callbackFromValidate, sRetMsg As String) As Boolean
        ' Any reply beginning with "OK", in any case, grants the full license; anything else
        ' revokes it.
        If UCase(sRetMsg) Like "OK*" Then
            m_hasLicence = True
            m_canContinue = True
        Else
            m_hasLicence = False
            m_canContinue = False
        End If
        Return m_hasLicence
    End Function

End Class

Public Class LicenseStrings
    ''' <summary>
    ''' Shared by the failure handlers and Validate's comparison, so the two texts must stay
    ''' identical.
    ''' </summary>
    Public Const InternetIsNotAvailable = "Internet is not available at this moment.\nExit BranoRio?"
End Class

Public Class PipeServer

    Private m_pipeName = ""
    Private m_hPipe As IntPtr = 0
    Private m_connected = False

    Public Sub New()

    End Sub

    Public Sub CreateNewPipe(pipeName As String)
        m_pipeName = "\\.\\pipe\" + pipeName
        ' Creates a single-instance, duplex, message-mode pipe with 1000-byte buffers whose calls
        ' block.
        m_hPipe = Win32.CreateNamedPipe(m_pipeName, Win32.PIPE_ACCESS_DUPLEX, Win32.PIPE_TYPE_MESSAGE Or Win32.PIPE_READMODE_MESSAGE Or Win32.PIPE_WAIT, 1, 1000, 1000, Win32.INFINITE, 0)
    End Sub

    ''' <summary>
    ''' Disconnects a client only if one was marked connected, then closes the handle and resets
    ''' state so a repeated call does nothing.
    ''' </summary>
    Public Sub Disconnect()
        If m_hPipe <> 0 Then
            If m_connected = True Then
                Win32.DisconnectNamedPipe(m_hPipe)
            End If
            Win32.CloseHandle(m_hPipe)
            m_connected = False
            m_hPipe = 0
        End If
    End Sub

    ''' <summary>
    ''' Blocks until a client opens the pipe; the connected flag is set whatever the call returns.
    ''' </summary>
    Public Sub WaitForClientToConnect()
        Win32.ConnectNamedPipe(m_hPipe, 0)
        m_connected = True
    End Sub

    ''' <summary>
    ''' Reads one message of up to 1000 bytes and decodes it as UTF-8; a failed read, including a
    ''' message longer than the buffer, returns an empty string.
    ''' </summary>
    Public Function ReadMessage() As String
        Dim sBuff As String = ""
        Dim Buff As Byte()
        Dim Num As System.UInt32
        ReDim Buff(1000)
        Num = 0
        Dim bRead As Boolean
        bRead = Win32.ReadFile(m_hPipe, Buff, 1000, Num, 0)
        If bRead Then sBuff = System.Text.Encoding.UTF8.GetString(Buff, 0, CInt(Num))
        Return sBuff
    End Function

End Class

Public Class PipeClient

    Private m_pipeName = ""
    Private m_hPipe As IntPtr = 0

    Public Sub New()

    End Sub

    Public Sub OpenExistingPipe(pipeName As String)
        m_pipeName = "\\.\\pipe\" + pipeName
        ' Opens an already existing pipe for reading and writing with no sharing; it fails if the
        ' server has not created the pipe yet.
        m_hPipe = Win32.CreateFile(m_pipeName, Win32.GENERIC_READ Or Win32.GENERIC_WRITE, 0, 0, Win32.OPEN_EXISTING, 0, 0)
    End Sub

    Public Sub Disconnect()
        If m_hPipe <> 0 Then
            Win32.CloseHandle(m_hPipe)
            m_hPipe = 0
        End If
    End Sub

    Public Sub SendMessageViaPipe(message As String)
        Dim dwWritten As System.UInt32 = 0
        ' GetBytes never adds a byte-order mark, so the bytes written are plain UTF-8 that
        ' ReadMessage decodes directly.
        Dim encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding(True)
        Dim messageBuffer As Byte() = encoding.GetBytes(message)
        ' The whole message goes out as one pipe message, so the server reads it in a single
        ' ReadMessage call when it fits in 1000 bytes.
        Win32.WriteFile(m_hPipe, messageBuffer, CType(messageBuffer.Length, UInteger), dwWritten, 0)
    End Sub

End Class
