' Replaces the embedded browser's own context menu with a WPF menu, in two stages linked by a page
' script. CreateContextMenu clears the browser's menu items, stores the click point and menu info,
' and queues a script that checks whether the focused element accepts paste and which image lies
' under the pointer. The script reports back through JSExtInvoke, which stores both answers and
' calls the subclass's CreateContextMenuFromJSCall to fill m_menu with the Add…MenuItem helpers
' and show it. Click handlers either pass exports to the shared ExportManager or run web view
' commands, and Closed is raised when an action finishes or the export manager reports completion.
Imports System.Windows.Threading
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Controls
Imports System.Drawing

''' <summary>
''' Subclasses implement CreateContextMenuFromJSCall, which runs only after the page script answers,
''' so m_needPasteMenuItem and m_imageURL hold that click's results there and not before.
''' </summary>
Public MustInherit Class ContextMenuBase
    Protected m_export As ExportManager
    Protected m_window As Window
    Protected m_myWindow As IMyWindow
    Protected m_dispatcher As Dispatcher
    ''' <summary>
    ''' Set to True before each script run and then overwritten with the page's first callback
    ''' argument, so between those two steps its value is not a result.
    ''' </summary>
    Protected m_needPasteMenuItem As Boolean = True
    ''' <summary>
    ''' Source of the image under the pointer as the page reported it, or empty when the click was
    ''' not over an image or no image rectangle contains the point; MenuCopyClick chooses between
    ''' page copy and image copy on this.
    ''' </summary>
    Protected m_imageURL As String = ""
    ''' <summary>
    ''' Set to False by ShowContextMenuWithoutReferences; nothing in this class sets it back to
    ''' True.
    ''' </summary>
    Protected m_useReferencesMenuItem As Boolean = True

    ''' <summary>
    ''' Replaced with a fresh ContextMenu on each CreateContextMenu call; the Add…MenuItem helpers
    ''' add to this field, so it must be set before any of them run.
    ''' </summary>
    Protected m_menu As ContextMenu

    Protected m_referencesClick As RoutedEventHandler = Nothing

    Protected m_menuInfo As EO.WebBrowser.ContextMenuInfo
    Protected m_mousePoint As New System.Drawing.Point
    Protected m_isOverImage As Boolean = False

    Public m_exportSelectionImageURI As Object = ""

    ''' <summary>
    ''' Raised after close, copy, print, view source or opening the screenshot folder, and when the
    ''' export manager reports completion.
    ''' </summary>
    Public Event Closed()

    Public Sub New(export As ExportManager, wnd As Window, mywnd As IMyWindow, webView As EO.WebBrowser.WebView, dispatcher As Dispatcher)
        m_export = export
        m_window = wnd
        m_myWindow = mywnd
        m_dispatcher = dispatcher

        ' The page's ShowContextMenu callback arrives through this subscription until Unload
        ' removes it.
        AddHandler webView.JSExtInvoke, AddressOf WebView_JSExtInvoke

        ' Export clicks do not raise Closed themselves; this relays the export manager's
        ' completion instead.
        AddHandler m_export.Completed, AddressOf ExportCompleted
    End Sub

    ''' <summary>
    ''' The separator goes to m_menu while the Close item goes to the given menu, so callers pass
    ''' m_menu for both to land together.
    ''' </summary>
    Protected Sub AddCloseMenuItem(menu As ContextMenu)
        AddSeparatorMenuItem(menu)

        Dim closeMenuItem As New MenuItem()
        closeMenuItem.Header = UserMessages.Close
        AssignIconToMenuItem(closeMenuItem, "31 Close.ico")
        AddHandler closeMenuItem.Click, AddressOf MenuCloseClick
        menu.Items.Add(closeMenuItem)
    End Sub

    ''' <summary>
    ''' Like the other Add helpers except AddCloseMenuItem, this adds to m_menu and not to the menu
    ''' argument.
    ''' </summary>
    Protected Sub AddCopyMenuItem(ByVal menu As ContextMenu)
        Dim copyMenuItem As New MenuItem()
        copyMenuItem.Header = UserMessages.Copy
        AddHandler copyMenuItem.Click, AddressOf MenuCopyClick
        m_menu.Items.Add(copyMenuItem)
    End Sub

    Protected Sub AddPrintMenuItem(ByVal menu As ContextMenu)
        Dim printMenuItem As New MenuItem()
        printMenuItem.Header = UserMessages.Print
        AddHandler printMenuItem.Click, AddressOf MenuPrintClick
        m_menu.Items.Add(printMenuItem)
    End Sub


    ''' <summary>
    ''' Builds a five-format submenu in which only the PDF and Word items carry icons; each handler
    ''' creates its export object only when clicked.
    ''' </summary>
    Protected Sub AddSavePageMenuItem(ByVal menu As ContextMenu)
        Dim savePageAsMenu As New MenuItem()
        savePageAsMenu.Header = UserMessages.SavePageAs
        AssignIconToMenuItem(savePageAsMenu, "export fullpage.ico")
        Dim savePageAsPDFMenu As New MenuItem()
        savePageAsPDFMenu.Header = UserMessages.PDFDocument
        AssignIconToMenuItem(savePageAsPDFMenu, "Export2PDF.ico")
        AddHandler savePageAsPDFMenu.Click, AddressOf MenuSavePageAsPDFClick
        savePageAsMenu.Items.Add(savePageAsPDFMenu)
        Dim savePageAsDocMenu As New MenuItem()
        savePageAsDocMenu.Header = UserMessages.MSWordDocumentExperimental
        AssignIconToMenuItem(savePageAsDocMenu, "26 Export.ico")
        AddHandler savePageAsDocMenu.Click, AddressOf MenuSavePageAsDocClick
        savePageAsMenu.Items.Add(savePageAsDocMenu)

        Dim savePageAsRTFMenu As New MenuItem()
        savePageAsRTFMenu.Header = UserMessages.ExportPageToRTF
        AddHandler savePageAsRTFMenu.Click, AddressOf MenuExportPageToRTFClick
        savePageAsMenu.Items.Add(savePageAsRTFMenu)
        Dim savePageAsHTMLMenu As New MenuItem()
        savePageAsHTMLMenu.Header = UserMessages.ExportPageToHTML
        AddHandler savePageAsHTMLMenu.Click, AddressOf MenuExportPageToHTMLClick
        savePageAsMenu.Items.Add(savePageAsHTMLMenu)
        Dim savePageAsTXTMenu As New MenuItem()
        savePageAsTXTMenu.Header = UserMessages.ExportPageToTXT
        AddHandler savePageAsTXTMenu.Click, AddressOf MenuExportPageToTXTClick
        savePageAsMenu.Items.Add(savePageAsTXTMenu)

        m_menu.Items.Add(savePageAsMenu)
    End Sub

    ''' <summary>
    ''' Mirrors AddSavePageMenuItem for the current selection, with the same formats in the same
    ''' order.
    ''' </summary>
    Protected Sub AddSaveSelectionMenuItem(ByVal menu As ContextMenu)
        Dim saveSelectionMenu As New MenuItem()
        saveSelectionMenu.Header = UserMessages.SaveSelectionAs
        AssignIconToMenuItem(saveSelectionMenu, "export selection.ico")
        Dim saveSelectionAsPDFMenu As New MenuItem()
        saveSelectionAsPDFMenu.Header = UserMessages.PDFDocument
        AssignIconToMenuItem(saveSelectionAsPDFMenu, "Export2PDF.ico")
        AddHandler saveSelectionAsPDFMenu.Click, AddressOf MenuSaveSelectionAsPDFClick
        saveSelectionMenu.Items.Add(saveSelectionAsPDFMenu)
        Dim saveSelectionAsDocMenu As New MenuItem()
        saveSelectionAsDocMenu.Header = UserMessages.MSWordDocumentExperimental
        AssignIconToMenuItem(saveSelectionAsDocMenu, "26 Export.ico")
        AddHandler saveSelectionAsDocMenu.Click, AddressOf MenuSaveSelectionAsDocClick
        saveSelectionMenu.Items.Add(saveSelectionAsDocMenu)

        Dim exportSelectionToRTFMenu As New MenuItem()
        exportSelectionToRTFMenu.Header = UserMessages.ExportSelectionToRTF
        AddHandler exportSelectionToRTFMenu.Click, AddressOf MenuExportSelectionToRTFClick
        saveSelectionMenu.Items.Add(exportSelectionToRTFMenu)
        Dim exportSelectionToHTMLMenu As New MenuItem()
        exportSelectionToHTMLMenu.Header = UserMessages.ExportSelectionToHTML
        AddHandler exportSelectionToHTMLMenu.Click, AddressOf MenuExportSelectionToHTMLClick
        saveSelectionMenu.Items.Add(exportSelectionToHTMLMenu)
        Dim exportSelectionToTXTMenu As New MenuItem()
        exportSelectionToTXTMenu.Header = UserMessages.ExportSelectionToTXT
        AddHandler exportSelectionToTXTMenu.Click, AddressOf MenuExportSelectionToTXTClick
        saveSelectionMenu.Items.Add(exportSelectionToTXTMenu)

        m_menu.Items.Add(saveSelectionMenu)
    End Sub

    Protected Sub AddScreenshotPageMenuItem(ByVal menu As ContextMenu)
        Dim screenshotPageMenuItem As New MenuItem()
        screenshotPageMenuItem.Header = UserMessages.ScreenshotThePage
        AssignIconToMenuItem(screenshotPageMenuItem, "15 Screenshot.ico")
        AddHandler screenshotPageMenuItem.Click, AddressOf MenuScreenshotPageClick
        ' A right-button release on this item is caught in the tunneling preview phase and opens
        ' the screenshots folder instead; a left click still runs MenuScreenshotPageClick.
        screenshotPageMenuItem.AddHandler(UIElement.PreviewMouseRightButtonUpEvent, New RoutedEventHandler(AddressOf MenuScreenshotPageOpenDirectory))

        m_menu.Items.Add(screenshotPageMenuItem)
    End Sub

    Protected Sub AddSeparatorMenuItem(ByVal menu As ContextMenu)
        m_menu.Items.Add(New Separator())
    End Sub

    Protected Sub AddViewSourceMenuItem(ByVal menu As ContextMenu)
        Dim viewSourceMenuItem As New MenuItem()
        viewSourceMenuItem.Header = UserMessages.ViewSource
        AddHandler viewSourceMenuItem.Click, AddressOf MenuViewSourceClick
        m_menu.Items.Add(viewSourceMenuItem)
    End Sub

    ''' <summary>
    ''' Icon is typed Object, so the Source assignment is late bound and relies on the Image control
    ''' just stored there.
    ''' </summary>
    Protected Sub AssignIconToMenuItem(menuItem As MenuItem, iconName As String)
        menuItem.Icon = New System.Windows.Controls.Image
        menuItem.Icon.Source = ImageTools.GetResourceBitmapImage(iconName)
    End Sub


    ''' <summary>
    ''' Clearing e.Menu.Items leaves the browser's built-in menu empty so only the WPF menu appears;
    ''' that menu is shown later, when the page script calls back.
    ''' </summary>
    Protected Sub CreateContextMenu(webView As EO.WebBrowser.WebView, e As EO.WebBrowser.BeforeContextMenuEventArgs, ByVal mousePoint As System.Drawing.Point, ByVal isOverImage As Boolean)
        m_mousePoint = mousePoint
        m_isOverImage = isOverImage
        e.Menu.Items.Clear()

        m_menu = New ContextMenu
        m_needPasteMenuItem = True ' So it will always calculate whether Paste Menu item has to be there
        m_menuInfo = e.MenuInfo

        DelayedShowContextMenu(webView)
    End Sub


    ''' <summary>
    ''' Assembles a JavaScript snippet and queues it on the web view; the result comes back
    ''' asynchronously through WebView_JSExtInvoke under the name ShowContextMenu.
    ''' </summary>
    Private Sub DelayedShowContextMenu(ByRef webView As EO.WebBrowser.WebView)
        Dim canDisplay As Boolean = True

        Dim script As String

        ' canUsePaste is true when the focused element is an input, textarea, iframe, or an
        ' editable div. It is false when nothing has focus.
        script = "function canUsePaste()" & vbCrLf
        script &= "{" & vbCrLf
        script = script & "   if ( document.activeElement == null)" & vbCrLf
        script = script & "       return false;" & vbCrLf
        script = script & "   else" & vbCrLf
        script = script & "   {" & vbCrLf
        script = script & "       var s = document.activeElement.tagName.toLowerCase();" & vbCrLf
        script = script & "       console.log(s);" & vbCrLf
        script = script & "       if (s == ""input"" || s == ""textarea"")" & vbCrLf
        script = script & "           return true;" & vbCrLf
        script = script & "       else if (s == ""iframe"")" & vbCrLf
        script = script & "           return true;" & vbCrLf
        ' A div counts only when isContentEditable is true; any other tag, or a plain div, falls
        ' through to return false.
        script = script & "       else if ( s == ""div"")" & vbCrLf
        script = script & "            if (document.activeElement.isContentEditable) " & vbCrLf
        script = script & "                return true;" & vbCrLf
        script = script & "   }" & vbCrLf
        script = script & "   return false;" & vbCrLf
        script = script & "}" & vbCrLf

        ' GetImagePath is defined and called only when the browser reported the click over an
        ' image; otherwise an empty string is sent as the second argument.
        If m_isOverImage = True Then
            script = script & "function GetImagePath()" & vbCrLf
            script = script & "{" & vbCrLf
            script = script & "   var images = document.images;" & vbCrLf
            ' Returns the first image in document order whose rectangle contains the point, edges
            ' included: a click at (120, 45) matches an image with left 100, right 300, top 20,
            ' bottom 80, since 100 <= 120 <= 300 and 20 <= 45 <= 80.
            script = script & "   for (var i=0; i<images.length; i++)" & vbCrLf
            script = script & "   {" & vbCrLf
            script = script & "        var rect = images[i].getBoundingClientRect();" & vbCrLf
            ' Coordinates are spliced in as literal numbers and compared with
            ' getBoundingClientRect, which is viewport-relative, so the stored mouse point must
            ' use that same space.
            script = script & "        if ( " & m_mousePoint.X.ToString() & " >= rect.left && " & m_mousePoint.X.ToString() & " <= rect.right && "
            script = script & "            " & m_mousePoint.Y.ToString() & " >= rect.top && " & m_mousePoint.Y.ToString() & " <= rect.bottom )" & vbCrLf
            script = script & "        {" & vbCrLf
            script = script & "           return images[i].src;" & vbCrLf
            script = script & "        }" & vbCrLf
            script = script & "   }" & vbCrLf
            script = script & "   return """";" & vbCrLf
            script = script & "}" & vbCrLf
            ' Arguments are positional: index 0 is the paste flag and index 1 the image source,
            ' matching how WebView_JSExtInvoke reads them.
            script = script & "eoWebBrowser.extInvoke(""ShowContextMenu"", [canUsePaste(), GetImagePath()]);" & vbCrLf
        Else
            script = script & "eoWebBrowser.extInvoke(""ShowContextMenu"", [canUsePaste(), """"]);" & vbCrLf
        End If

        webView.QueueScriptCall(script)
    End Sub

    Private Sub ExportCompleted()
        RaiseEvent Closed()
    End Sub

    Protected Sub MenuCloseClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent Closed()
    End Sub

    ''' <summary>
    ''' With no image URL the command goes to the web view; with one, the image is loaded onto the
    ''' clipboard. Closed follows either way.
    ''' </summary>
    Protected Sub MenuCopyClick(sender As Object, e As RoutedEventArgs)
        If m_imageURL = "" Then
            m_myWindow.GetWebView().ExecCommand(113)
        Else
            ImageTools.LoadImageToClipboard(m_imageURL)
        End If
        RaiseEvent Closed()
    End Sub
    Protected Sub MenuPrintClick(sender As Object, e As RoutedEventArgs)
        m_myWindow.GetWebView().ExecCommand(131)
        RaiseEvent Closed()
    End Sub

    ''' <summary>
    ''' The page and selection export handlers share this shape: build a format-specific export
    ''' object for the current web view and pass it to ExportManager.Export, with Closed coming
    ''' later through ExportCompleted. The PDF handlers and the selection Word handler also pass the
    ''' web control's Domain.
    ''' </summary>
    Public Sub MenuSavePageAsPDFClick(sender As Object, e As RoutedEventArgs)
        m_export.Export(m_myWindow.GetWebView(), New ExportPageAsPDF(m_window, m_myWindow, m_myWindow.GetWebView(), m_myWindow.GetWebControl().Domain, m_export))
    End Sub

    Public Sub MenuSavePageAsDocClick(sender As Object, e As RoutedEventArgs)
        m_export.Export(m_myWindow.GetWebView(), New ExportPageAsDoc(m_window, m_myWindow, m_myWindow.GetWebView(), m_export))
    End Sub

    Public Sub MenuExportPageToRTFClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        m_export.Export(m_myWindow.GetWebView(), New ExportPageAsRTF(m_window, m_myWindow, m_myWindow.GetWebView(), m_export))
    End Sub

    Public Sub MenuExportPageToHTMLClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        m_export.Export(m_myWindow.GetWebView(), New ExportPageAsHTML(m_window, m_myWindow, m_myWindow.GetWebView(), m_export))
    End Sub

    Public Sub MenuExportPageToTXTClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        m_export.Export(m_myWindow.GetWebView(), New ExportPageAsTXT(m_window, m_myWindow, m_myWindow.GetWebView(), m_export))
    End Sub

    Protected Sub MenuExportSelectionToRTFClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        m_export.Export(m_myWindow.GetWebView(), New ExportSelectionAsRTF(m_window, m_myWindow, m_myWindow.GetWebView(), m_export))
    End Sub

    Protected Sub MenuExportSelectionToHTMLClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        m_export.Export(m_myWindow.GetWebView(), New ExportSelectionAsHTML(m_window, m_myWindow, m_myWindow.GetWebView(), m_export))
    End Sub

    Protected Sub MenuExportSelectionToTXTClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        m_export.Export(m_myWindow.GetWebView(), New ExportSelectionAsTXT(m_window, m_myWindow, m_myWindow.GetWebView(), m_export))
    End Sub

    Protected Sub MenuSaveSelectionAsPDFClick(sender As Object, e As RoutedEventArgs)
        m_export.Export(m_myWindow.GetWebView(), New ExportSelectionAsPDF(m_window, m_myWindow, m_myWindow.GetWebView(), m_myWindow.GetWebControl().Domain, m_export))
    End Sub

    Protected Sub MenuSaveSelectionAsDocClick(sender As Object, e As RoutedEventArgs)
        m_export.Export(m_myWindow.GetWebView(), New ExportSelectionAsDoc(m_window, m_myWindow, m_myWindow.GetWebView(), m_myWindow.GetWebControl().Domain, m_export))
    End Sub

    Public Sub MenuScreenshotPageClick(sender As Object, e As RoutedEventArgs)
        m_export.Export(m_myWindow.GetWebView(), New ExportPageAsImage(m_window, m_myWindow, m_myWindow.GetWebView(), m_export))
    End Sub

    Protected Sub MenuScreenshotPageOpenDirectory(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Process.Start("explorer.exe", "/root," & GlobalVariables.g_s_Folder_My_Screenshots)
        ' Prevent further propagation
        e.Handled = True
        RaiseEvent Closed()
    End Sub

    Protected Sub MenuViewSourceClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        m_myWindow.GetWebView().ExecCommand(132)
        RaiseEvent Closed()

    End Sub

    ''' <summary>
    ''' Same as CreateContextMenu, but first clears m_useReferencesMenuItem for the subclass to read
    ''' in CreateContextMenuFromJSCall.
    ''' </summary>
    Public Sub ShowContextMenuWithoutReferences(webView As EO.WebBrowser.WebView, e As EO.WebBrowser.BeforeContextMenuEventArgs, ByVal mousePoint As System.Drawing.Point, ByVal isOverImage As Boolean)
        m_useReferencesMenuItem = False
        CreateContextMenu(webView, e, mousePoint, isOverImage)
    End Sub

    Public Sub WebView_JSExtInvoke(ByVal sender As Object, ByVal e As EO.WebBrowser.JSExtInvokeArgs)
        ' Mouse enter and leave callbacks are accepted and ignored; only ShowContextMenu drives
        ' the menu.
        If e.FunctionName = "onmouseenter" Then
        ElseIf e.FunctionName = "onmouseleave" Then
        ElseIf e.FunctionName = "ShowContextMenu" Then
            ' Arguments arrive as Object and are converted implicitly when assigned to the Boolean
            ' and String fields.
            m_needPasteMenuItem = e.Arguments(0)
            m_imageURL = e.Arguments(1)
            CreateContextMenuFromJSCall()
        End If
    End Sub
    ''' <summary>
    ''' Called once per page callback, after both fields above are set; implementations build items
    ''' into m_menu and show it.
    ''' </summary>
    Public MustOverride Sub CreateContextMenuFromJSCall()

    ''' <summary>
    ''' Detaches only the page callback; the ExportManager Completed subscription from the
    ''' constructor stays in place.
    ''' </summary>
    Public Sub Unload(webView As EO.WebBrowser.WebView)
        RemoveHandler webView.JSExtInvoke, AddressOf WebView_JSExtInvoke
    End Sub
End Class
