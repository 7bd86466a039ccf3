Imports System.Runtime.InteropServices

Public Module Win32
    ''' <summary>
    ''' These values are resource IDs for LoadCursor's lpCursorName with hInstance zero; pass
    ''' CInt(value) because that parameter is Integer.
    ''' </summary>
    Public Enum IDC_STANDARD_CURSORS As Int32
        IDC_ARROW = 32512
        IDC_IBEAM = 32513
        IDC_WAIT = 32514
        IDC_CROSS = 32515
        IDC_UPARROW = 32516
        IDC_SIZE = 32640
        'OBSOLETE: use IDC_SIZEALL
        IDC_ICON = 32641
        'OBSOLETE: use IDC_ARROW
        IDC_SIZENWSE = 32642
        IDC_SIZENESW = 32643
        IDC_SIZEWE = 32644
        IDC_SIZENS = 32645
        IDC_SIZEALL = 32646
        IDC_NO = 32648
        IDC_HAND = 32649
        IDC_APPSTARTING = 32650
        IDC_HELP = 32651
    End Enum

    ''' <summary>
    ''' Pass as dwDesiredAccess to OpenSemaphore.
    ''' </summary>
    Public Const SEMAPHORE_ALL_ACCESS As UInteger = &H1F0003
    ''' <summary>
    ''' Timeout value that makes a wait function wait without limit.
    ''' </summary>
    Public Const INFINITE As UInteger = &HFFFFFFFFUI

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error report why a close failed.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32", EntryPoint:="CloseHandle", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Function CloseHandle(ByVal hHandle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' If a semaphore with this name exists, its handle is returned instead of a new one. Close
    ''' every handle with CloseHandle.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="CreateSemaphore", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Function CreateSemaphore(ByVal semaphoreAttributes As IntPtr, ByVal lInitialCount As Integer, ByVal lMaximumCount As Integer, ByVal lpName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Set cbSize to Marshal.SizeOf(GetType(CURSORINFO)) before calling, or the call fails.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Function GetCursorInfo(ByRef pci As CURSORINFO) As Boolean
    End Function

    ''' <summary>
    ''' Set length to the size of WINDOWPLACEMENT before calling.
    ''' </summary>
    Declare Function GetWindowPlacement Lib "user32" (ByVal hwnd As Integer, ByRef lpwndpl As WINDOWPLACEMENT) As Integer
    Declare Function SetWindowPlacement Lib "user32" (ByVal hwnd As Integer, ByRef lpwndpl As WINDOWPLACEMENT) As Integer

    ''' <summary>
    ''' Fills screen coordinates. Width is Right minus Left, so Left 100 and Right 900 give 800.
    ''' </summary>
    Declare Function GetWindowRect Lib "user32" (ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Boolean

    <Runtime.InteropServices.DllImport("user32.dll")>
    Function GetForegroundWindow() As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll")>
    Function LoadCursor(hInstance As IntPtr, lpCursorName As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Takes width and height, not right and bottom edges.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Function MoveWindow(ByVal hWnd As IntPtr, ByVal x As Int32, ByVal y As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32, ByVal bRepaint As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Returns zero when no semaphore has this name. Without SetLastError the reason is not kept
    ''' for Marshal.GetLastWin32Error.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll")>
    Function OpenSemaphore(dwDesiredAccess As UInt32, bInheritHandle As Boolean, lpName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Coordinates are in screen pixels.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Function SetCursorPos(ByVal X As Integer, ByVal Y As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Returns the previous parent, or zero on failure.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Function SetParent(ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll")>
    Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hwndInsertAfter As Integer, ByVal x As Integer,
                          ByVal y As Integer, ByVal cx As Integer,
                          ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32.dll")>
    Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function

    ''' <summary>
    ''' Blocks until the target window has handled the message.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Function SendMessage(ByVal windowHandle As System.IntPtr,
                                ByVal Msg As Int32, ByVal wParam As Int32,
                                ByVal lParam As Int32) As Int32
    End Function

    <Runtime.InteropServices.DllImport("user32", ExactSpelling:=True, CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Function SetForegroundWindow(hwnd As Int32) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32", ExactSpelling:=True, CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Function GetCursorPos(ByRef lpPoint As POINTAPI) As UInt32
    End Function

    ''' <summary>
    ''' The window gets WM_HOTKEY with wParam equal to id. The same id and window must go to
    ''' UnregisterHotKey. Fails if another registration holds the key combination.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As UInteger, vk As UInteger) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function

    'clipboard
    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Function OpenClipboard(hWndNewOwner As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Every successful OpenClipboard needs a matching CloseClipboard, or other programs cannot use
    ''' the clipboard.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Function CloseClipboard() As Boolean
    End Function

    ''' <summary>
    ''' After success the system owns the memory handle, and the caller must not free it.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Function SetClipboardData(uFormat As UInteger, data As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The returned handle belongs to the clipboard and stays valid only while it is open. Copy the
    ''' data before CloseClipboard.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Function GetClipboardData(uFormat As UInteger) As IntPtr
    End Function

    ''' <summary>
    ''' The data is null-terminated UTF-16 text in global memory.
    ''' </summary>
    Public Const CF_UNICODETEXT As Integer = 13
    'clipboard end

    <Runtime.InteropServices.DllImport("kernel32.dll")>
    Public Function CreatePipe(ByRef hReadPipe As IntPtr,
                               ByRef hWritePipe As IntPtr,
                               ByRef pipeAttributes As SECURITY_ATTRIBUTES,
                               nSize As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Name takes the form \\.\pipe\name. On failure this returns INVALID_HANDLE_VALUE (-1), not
    ''' zero.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll")>
    Public Function CreateNamedPipe(Name As String,
                                    dwOpenMode As UInteger,
                                    dwPipeMode As UInteger,
                                    nMaxInstances As UInteger,
                                    nOutBufferSize As UInteger,
                                    nInBufferSize As UInteger,
                                    nDefaultTimeOut As UInteger,
                                    pipeAttributes As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Without overlapped mode this blocks until a client connects.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll")>
    Public Function ConnectNamedPipe(hNamedPipe As IntPtr,
                                     ByRef lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Lets the same pipe instance serve the next client.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll")>
    Public Function DisconnectNamedPipe(hHandle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Or it with FILE_FLAG_OVERLAPPED to build dwOpenMode.
    ''' </summary>
    Public Const PIPE_ACCESS_DUPLEX As Integer = 3
    Public Const FILE_FLAG_OVERLAPPED As Integer = &H40000000

    ''' <summary>
    ''' Or these into dwPipeMode: message type, message read and wait give &amp;H6.
    ''' </summary>
    Public Const PIPE_TYPE_MESSAGE As Integer = &H4      'Message-type pipe.
    Public Const PIPE_READMODE_MESSAGE As Integer = &H2  'Message read mode.
    Public Const PIPE_WAIT As Integer = &H0                'Blocking mode is enabled.
    Public Const PIPE_UNLIMITED_INSTANCES As Integer = 255 'Maximum number of instances that can be created for this pipe.

    ''' <summary>
    ''' Reading and writing together is &amp;HC0000000UI.
    ''' </summary>
    Public Const GENERIC_READ As UInteger = &H80000000UI 'Reading from the pipe.
    Public Const GENERIC_WRITE As UInteger = &H40000000UI 'Writing from the pipe.
    Public Const OPEN_EXISTING As Integer = 3  'File already exists, and the function succeeds. The access mode requested can be read, write or both.

    ''' <summary>
    ''' Returns -1 on failure. A pipe client opens the pipe name with OPEN_EXISTING.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Public Function CreateFile(lpFileName As String,
                               dwDesiredAccess As UInteger,
                               dwShareMode As UInteger,
                               lpSecurityAttributes As IntPtr,
                               dwCreationDisposition As UInteger,
                               dwFlagsAndAttributes As UInteger,
                               hTemplateFile As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Public Function WriteFile(handle As IntPtr,
                              buffer As Byte(),
                              count As UInteger,
                              ByRef written As UInteger,
                              lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' In message mode a buffer smaller than the message returns False with ERROR_MORE_DATA, and
    ''' more calls read the rest.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Public Function ReadFile(handle As IntPtr,
                              lpBuffer As Byte(),
                              nNumberOfBytesToRead As UInteger,
                              ByRef lpNumberOfBytesRead As UInteger,
                              lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Set nLength to the structure size before passing it.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As IntPtr
        Dim bInheritHandle As Integer
    End Structure

    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure SecurityAttributes
        Public nLength As UInteger
        Public lpSecurityDescriptor As Int32
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Bool)>
        Public bInheritHandle As Boolean
    End Structure

    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Function FindWindow(className As String, windowName As String) As IntPtr
    End Function

    ''' <summary>
    ''' A return above 32 means success; 32 or less is an error code.
    ''' </summary>
    <Runtime.InteropServices.DllImport("shell32.dll")>
    Public Function ShellExecute(hwnd As IntPtr,
                                 lpOperation As String,
                                 lpFile As String,
                                 lpParameters As String,
                                 lpDirectory As String,
                                 nShowCmd As Int32) As Int32
    End Function

    Public Structure POINTAPI
        Public X As Int32
        Public Y As Int32
    End Structure

    'Start flag for WINDOWPLACEMENT structure
    Public Const SW_SHOWMINIMIZED As Int16 = 2
    ''' <summary>
    ''' These are the values for WINDOWPLACEMENT.showCmd.
    ''' </summary>
    Public Const SW_SHOWMAXIMIZED As Int16 = 3
    Public Const SW_SHOWNORMAL As Int16 = 1
    'End flag for WINDOWPLACEMENT structure

    Public Structure WINDOWPLACEMENT
        Public length As Int32
        Public flags As Int32
        Public showCmd As Int32
        Public ptMinPosition As POINTAPI
        Public ptMaxPosition As POINTAPI
        ''' <summary>
        ''' This is the restored position even while the window is maximized or minimized.
        ''' </summary>
        Public rcNormalPosition As RECT
    End Structure

    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer

        Public Overrides Function ToString() As String
            Return String.Format("Left: {0}, Top: {1}, Right: {2}, Bottom{3}", Me.Left, Me.Top, Me.Right, Me.Bottom)
        End Function
    End Structure

    ''' <summary>
    ''' For WM_COPYDATA the data is valid only while the receiver handles the message, so the
    ''' receiver must copy it.
    ''' </summary>
    Public Structure COPYDATASTRUCT
        Dim dwData As UInt32
        Dim cbData As UInt32
        Dim lpData As UInt32
    End Structure

    '    https://msdn.microsoft.com/en-us/library/ms646270(v=vs.85).aspx
    Public Structure CURSORINFO
        Public cbSize As Int32
        Public flags As Int32
        Public hCursor As IntPtr
        Public ptScreenPos As POINTAPI
    End Structure

    ''' <summary>
    ''' Send wParam 0 to stop painting and 1 to resume, then call RedrawWindow, because changes made
    ''' meanwhile are not painted.
    ''' </summary>
    Public Const WM_SETREDRAW As Int32 = 11 'redraw the window
    ' if wParam is 0, set nodraw state

    'sendmessage messages
    Public Const WM_COPYDATA As Int32 = &H4A  'sendmessage
    ''' <summary>
    ''' wParam holds the id given to RegisterHotKey.
    ''' </summary>
    Public Const WM_HOTKEY As Int32 = &H312

    ''' <summary>
    ''' Combine with Or: MB_YESNO Or MB_ICONERROR gives &amp;H14.
    ''' </summary>
    Public Const MB_YESNO As Integer = &H4
    Public Const MB_ICONERROR As Integer = &H10
    Public Const MB_SYSTEMMODAL As Integer = &H1000
    ''' <summary>
    ''' With MB_YESNO this makes No the default button.
    ''' </summary>
    Public Const MB_DEFBUTTON2 As Integer = &H100

    Public Const IDYES As Integer = 6
    Public Const IDNO As Integer = 7
    ' Note <Flags()> because these can be combined for greater control
    <Flags()>
    Public Enum RedrawWindowFlags As UInt32
        ' Invalidates the rectangle or region that you specify.
        Invalidate = &H1
        ' Causes any pending WM_PAINT messages to be sent to the window
        ' regardless of whether the invalidated rectangle exists.
        InternalPaint = &H2 ' PAINTSTRUCT isn't filled, but it still has to exist (i think)
        ' Causes the window to receive a WM_ERASEBKGND message when the window
        ' is repainted. The Invalidate value must also be specified;
        ' otherwise, Erase has no effect.
        [Erase] = &H4
        ' Validates the rectangle or region that you specify. Prevents WM_PAINT
        ' messages from being sent when an area of the window is invalidated.
        Validate = &H8
        ' Suppresses any pending internal WM_PAINT messages. Can be used to
        ' prevent a window from receiving WM_ERASEBKGND or WM_PAINT messages.
        ' This value should be used with caution; it should be used only
        ' if you are sure that the performance of the user is compromised by
        ' the fact that painting happens automatically.
        NoInternalPaint = &H10
        ' Suppresses any pending WM_ERASEBKGND messages.
        NoErase = &H20
        ' Excludes child windows from the repainting operation.
        NoChildren = &H40
        ' Includes child windows in the repainting operation.
        AllChildren = &H80
        ' Causes the affected windows (as specified by the HRGN and flag parameters)
        ' to receive messages during the execution of the RedrawWindow function.
        UpdateNow = &H100
        ' Causes the affected windows (as specified by quipped by hRgn and the parameter)
        ' to receive any pending WM_NCPAINT and WM_ERASEBKGND messages during
        ' the execution of RedrawWindow. These messages are sent before RedrawWindow
        ' returns. That is, windows receive any selected painting message before
        ' RedrawWindow returns.
        EraseNow = &H200
        ' Causes the frame to be updated. Must be specified with the Invalidate value.
        Frame = &H400
        ' Suppresses any pending WM_NCPAINT messages. Value must be specified
        ' with Invalidate.
        NoFrame = &H800
    End Enum

    ''' <summary>
    ''' With zero lprcUpdate and hrgnUpdate the whole client area is redrawn. Invalidate Or Erase Or
    ''' AllChildren Or Frame gives &amp;H485.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Function RedrawWindow(ByVal hWnd As IntPtr, ByVal lprcUpdate As IntPtr, ByVal hrgnUpdate As IntPtr, ByVal flags As RedrawWindowFlags) As Boolean
    End Function
End Module
