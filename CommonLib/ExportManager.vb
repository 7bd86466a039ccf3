''' <summary>
''' Runs the exports of a window's web page: hands each export the page's current selection, keeps
''' the window's magic copy timer stopped while the export runs, and reports when it is done.
''' </summary>
Public Class ExportManager

    Private Const SelectionHtmlScript As String =
        "(function(){var s=window.getSelection(),d=document.createElement('div');" &
        "for(var i=0;i<s.rangeCount;i++)d.appendChild(s.getRangeAt(i).cloneContents());return d.innerHTML;})()"
    Private Const SelectionTextScript As String = "window.getSelection().toString()"

    Private m_appInfo As AppInfo

    Public Event Completed()

    Public ReadOnly Property AppInfo As AppInfo
        Get
            Return m_appInfo
        End Get
    End Property

    Public Sub New(ownerWindow As System.Windows.Window, webControl As WebControlEx, appInfo As AppInfo)
        m_appInfo = appInfo
    End Sub

    Public Sub Export(webView As EO.WebBrowser.WebView, export As ExportBase)
        ' A page with nothing selected gives "", which the selection exports refuse.
        export.m_html = CStr(webView.EvalScript(SelectionHtmlScript))
        export.m_text = CStr(webView.EvalScript(SelectionTextScript))

        export.m_magicCopyWasEnabled = export.MyWindow.IsMagicCopyEnabled()
        If export.m_magicCopyWasEnabled Then
            export.MyWindow.TemporarilyStopMagicCopyTimer()
        End If

        AddHandler export.Completed, AddressOf Export_Completed
        export.Export()
    End Sub

    Private Sub Export_Completed(export As ExportBase)
        RemoveHandler export.Completed, AddressOf Export_Completed
        If export.m_magicCopyWasEnabled Then
            export.MyWindow.ResumeMagicCopyTimer()
        End If
        RaiseEvent Completed()
    End Sub

End Class
