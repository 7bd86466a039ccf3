' Stand-in for the EO.WebBrowser engine: a renderer, so it loads no page and runs no script. It
' keeps the state that BranoRio reads (address, title, back/forward history) and raises the load
' events in the order that a real load raises them.

Namespace WebBrowser

    Public Class WebView
        Private m_url As String = ""
        Private m_history As New List(Of String)
        Private m_historyIndex As Integer = -1

        Public Event LoadCompleted As EventHandler(Of LoadCompletedEventArgs)
        Public Event UrlChanged As EventHandler
        Public Event CanGoBackChanged As EventHandler
        Public Event CanGoForwardChanged As EventHandler
        Public Event BeforeRequestLoad As EventHandler(Of BeforeRequestLoadEventArgs)
        Public Event BeforeContextMenu As EventHandler(Of BeforeContextMenuEventArgs)
        Public Event NewWindow As EventHandler(Of NewWindowEventArgs)
        Public Event LoadFailed As EventHandler(Of LoadFailedEventArgs)
        Public Event StatusMessageChanged As EventHandler
        Public Event MouseEnter As EventHandler
        Public Event JSExtInvoke As EventHandler(Of JSExtInvokeArgs)

        Public Property Title As String = ""
        Public Property CustomUserAgent As String = ""
        Public ReadOnly Property Handle As IntPtr = IntPtr.Zero

        Public Property Url As String
            Get
                Return m_url
            End Get
            Set(value As String)
                LoadUrl(value)
            End Set
        End Property

        Public ReadOnly Property CanGoBack As Boolean
            Get
                Return m_historyIndex > 0
            End Get
        End Property

        Public ReadOnly Property CanGoForward As Boolean
            Get
                Return m_historyIndex < m_history.Count - 1
            End Get
        End Property

        ''' <summary>
        ''' A handler of BeforeRequestLoad that sets Canceled stops the load before anything
        ''' changes. Otherwise the address replaces the forward history.
        ''' </summary>
        Public Sub LoadUrl(url As String)
            Dim e As New BeforeRequestLoadEventArgs(url)
            RaiseEvent BeforeRequestLoad(Me, e)
            If e.Canceled Then Return

            m_history.RemoveRange(m_historyIndex + 1, m_history.Count - m_historyIndex - 1)
            m_history.Add(url)
            ShowHistoryEntry(m_history.Count - 1)
        End Sub

        Public Sub GoBack()
            If CanGoBack Then ShowHistoryEntry(m_historyIndex - 1)
        End Sub

        Public Sub GoForward()
            If CanGoForward Then ShowHistoryEntry(m_historyIndex + 1)
        End Sub

        Private Sub ShowHistoryEntry(index As Integer)
            m_historyIndex = index
            m_url = m_history(index)
            ' No page is rendered, so the address is the only title there is.
            Title = m_url
            RaiseEvent UrlChanged(Me, EventArgs.Empty)
            RaiseEvent CanGoBackChanged(Me, EventArgs.Empty)
            RaiseEvent CanGoForwardChanged(Me, EventArgs.Empty)
            RaiseEvent LoadCompleted(Me, New LoadCompletedEventArgs())
        End Sub

        Public Sub SetFocus()
        End Sub

        Public Sub Destroy()
        End Sub

        Public Sub ExecCommand(commandId As Integer)
        End Sub

        ''' <summary>
        ''' The text of the rendered page: none is rendered here.
        ''' </summary>
        Public Function GetText() As String
            Return ""
        End Function

        ''' <summary>
        ''' Scripts are not run: the result is always Nothing.
        ''' </summary>
        Public Function EvalScript(script As String) As Object
            Return Nothing
        End Function

        Public Function QueueScriptCall(script As String) As ScriptCall
            Return QueueScriptCall(New ScriptCall(script, Nothing))
        End Function

        ''' <summary>
        ''' The call is kept as it is: Result stays Nothing and the callback is not called.
        ''' </summary>
        Public Function QueueScriptCall(scriptCall As ScriptCall) As ScriptCall
            Return scriptCall
        End Function
    End Class

    ''' <summary>
    ''' No script is run here, so neither the script nor the callback is kept.
    ''' </summary>
    Public Class ScriptCall
        Public Property Result As Object = Nothing

        Public Sub New(script As String, callback As Action)
        End Sub
    End Class

    Public Class Request
        Public ReadOnly Property Url As String

        Public Sub New(url As String)
            Me.Url = url
        End Sub
    End Class

    Public Class LoadCompletedEventArgs
        Inherits EventArgs
    End Class

    Public Class BeforeRequestLoadEventArgs
        Inherits EventArgs
        Public Property Canceled As Boolean = False
        Public ReadOnly Property Request As Request

        Public Sub New(url As String)
            Request = New Request(url)
        End Sub
    End Class

    Public Enum ContextMenuMediaType
        None
        Image
    End Enum

    Public Class ContextMenuInfo
        Public Property MediaType As ContextMenuMediaType = ContextMenuMediaType.None
    End Class

    Public Class Menu
        Public ReadOnly Property Items As New List(Of Object)
    End Class

    Public Class BeforeContextMenuEventArgs
        Inherits EventArgs
        Public ReadOnly Property Menu As New Menu
        Public ReadOnly Property MenuInfo As New ContextMenuInfo
    End Class

    Public Class NewWindowEventArgs
        Inherits EventArgs
        Public Property TargetUrl As String = ""
        Public Property Accepted As Boolean = False
    End Class

    Public Class LoadFailedEventArgs
        Inherits EventArgs
        Public Property ErrorMessage As String = ""
        Public Property ShouldShowError As Boolean = False
    End Class

    Public Class JSExtInvokeArgs
        Inherits EventArgs
        Public Property FunctionName As String = ""
        Public Property Arguments As Object() = New Object() {}
    End Class

End Namespace
