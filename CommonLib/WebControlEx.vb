' Extends the EO WPF web control so that, after each page load, it reads document.domain through a
' queued script and keeps it in Domain. When the answer arrives it raises DOMIsReady with the web
' view and DOMIsReadyEx with the control itself. The shadowing WebView property moves the load
' handler whenever the view is replaced.
Imports EO.Wpf
Imports EO.WebBrowser
Imports EO.Base

Public Class WebControlEx
    Inherits EO.Wpf.WebControl

    '_____________________________Delegates to Handle Events in Client

    Public Event DOMIsReady(webView As EO.WebBrowser.WebView)
    Public Event DOMIsReadyEx(webControl As WebControlEx)

    '_____________________________Properties

    Private m_domain As String = ""

    Public ReadOnly Property Domain As String
        Get
            Return m_domain
        End Get
    End Property

    Public Shadows Property WebView As EO.WebBrowser.WebView
        Get
            Return MyBase.WebView
        End Get
        Set(ByVal value As EO.WebBrowser.WebView)
            ' Detaching first stops the old view from triggering domain lookups for this control;
            ' both helpers skip Nothing.
            DetachEvents(MyBase.WebView)
            MyBase.WebView = value
            AttachEvents(value)
        End Set
    End Property


    '_____________________________Callbacks

    Private m_getDomainScriptCall As EO.WebBrowser.ScriptCall

    ''' <summary>
    ''' Reads the field rather than a parameter, so it sees the most recently queued call; when the
    ''' result is Nothing, Domain keeps its previous value and neither event fires.
    ''' </summary>
    Private Sub DomainCallback()
        If m_getDomainScriptCall.Result IsNot Nothing Then
            m_domain = m_getDomainScriptCall.Result.ToString()

            RaiseEvent DOMIsReady(WebView)
            RaiseEvent DOMIsReadyEx(Me)
        End If
    End Sub

    '_____________________________Private

    Private Sub AttachEvents(targetView As EO.WebBrowser.WebView)
        If targetView Is Nothing = False Then
            AddHandler targetView.LoadCompleted, AddressOf WebView_LoadCompleted
        End If
    End Sub

    Private Sub DetachEvents(targetView As EO.WebBrowser.WebView)
        If targetView Is Nothing = False Then
            RemoveHandler targetView.LoadCompleted, AddressOf WebView_LoadCompleted
        End If
    End Sub

    '_____________________________Constructors

    Public Sub Finalize()
        DetachEvents(WebView)        'Will be executed automatically when WebBrowser is disposed .

        MyBase.Finalize()
    End Sub

    Public Sub New()
        AttachEvents(WebView)
    End Sub

    Public Sub WebView_LoadCompleted(sender As Object, e As EO.WebBrowser.LoadCompletedEventArgs)
        Dim getDomain = New ScriptCall("document.domain", AddressOf DomainCallback)
        ' The cast relies on this handler being attached only to WebView events, as AttachEvents
        ' does.
        m_getDomainScriptCall = DirectCast(sender, EO.WebBrowser.WebView).QueueScriptCall(getDomain)
    End Sub
End Class
