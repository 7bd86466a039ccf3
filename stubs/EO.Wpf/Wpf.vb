' Stand-in for the EO.Wpf controls: the web control shows the address that its WebView loaded as
' text, since no page is rendered.

Imports System.Windows.Controls

Namespace Wpf

    Public Class WebControl
        Inherits ContentControl

        Private m_webView As WebBrowser.WebView

        Public Sub New()
            WebView = New WebBrowser.WebView()
        End Sub

        Public Property WebView As WebBrowser.WebView
            Get
                Return m_webView
            End Get
            Set(value As WebBrowser.WebView)
                If m_webView IsNot Nothing Then RemoveHandler m_webView.UrlChanged, AddressOf WebView_UrlChanged
                m_webView = value
                If m_webView IsNot Nothing Then
                    AddHandler m_webView.UrlChanged, AddressOf WebView_UrlChanged
                    Content = m_webView.Url
                End If
            End Set
        End Property

        Private Sub WebView_UrlChanged(sender As Object, e As EventArgs)
            Content = m_webView.Url
        End Sub
    End Class

    Public Class BareButton
        Inherits Button
    End Class

    Public Class DockContainer
        Inherits ContentControl
    End Class

    Public Class ThemeManager
        ''' <summary>
        ''' The name of the theme that the controls use.
        ''' </summary>
        Public Shared Property AppTheme As String = "Classic"
    End Class

End Namespace
