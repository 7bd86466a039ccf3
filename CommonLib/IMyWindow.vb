' Contract for a window that hosts an EO.WebBrowser WebView and lets callers pause or resume its
' magic-copy timer.
Imports EO.WebBrowser

Public Interface IMyWindow
    Function GetWebView() As WebView
    Function GetWebControl() As CommonLib.WebControlEx
    Function IsMagicCopyEnabled() As Boolean
    Sub ResumeMagicCopyTimer()
    Sub TemporarilyStopMagicCopyTimer()
    Sub Display()
    Sub Close()
End Interface
