' Builds this window's right-click menu for the browser on top of ContextMenuBase, which owns
' m_menu and the shared item helpers. ShowContextMenu stores the caller's References click handler
' and turns the References item on, then passes control to the base class to create the menu.
' CreateContextMenuFromJSCall adds the items in a fixed order with separators between groups, then
' opens the menu. Two items are built here: one opens the saved-pages folder in the shell, and the
' other raises the stored References handler.
Imports System.Windows
Imports System.Windows.Controls
Imports EO.WebBrowser

Public Class ContextMenuBranoRio
    Inherits ContextMenuBase


    Public Sub New(ByVal export As ExportManager, ByVal wnd As System.Windows.Window, ByVal mywnd As IMyWindow, ByVal webView As EO.WebBrowser.WebView, ByVal dispatcher As System.Windows.Threading.Dispatcher)
        MyBase.New(export, wnd, mywnd, webView, dispatcher)
    End Sub

    ''' <summary>
    ''' Items appear in the order they are added, and the menu opens only after the last item is in
    ''' place.
    ''' </summary>
    Public Overrides Sub CreateContextMenuFromJSCall()

        Me.AddCopyMenuItem(Me.m_menu)
        Me.AddSeparatorMenuItem(Me.m_menu)

        Me.AddSaveSelectionMenuItem(Me.m_menu)
        Me.AddSeparatorMenuItem(Me.m_menu)

        Me.AddSavePageMenuItem(Me.m_menu)
        Me.AddOpenFolderWithSavedPagesMenuItem(Me.m_menu)
        Me.AddSeparatorMenuItem(Me.m_menu)

        Me.AddScreenshotPageMenuItem(Me.m_menu)
        Me.AddSeparatorMenuItem(Me.m_menu)

        Me.AddReferencesMenuItem(Me.m_menu)

        Me.AddPrintMenuItem(Me.m_menu)
        Me.AddViewSourceMenuItem(Me.m_menu)

        Me.AddCloseMenuItem(Me.m_menu)

        Me.m_menu.IsOpen = True
    End Sub

    Private Sub AddOpenFolderWithSavedPagesMenuItem(ByVal menu As ContextMenu)
        Dim item As New MenuItem
        item.Header = "Open folder with Saved Pages"
        AddHandler item.Click, AddressOf Me.MenuOpenSavedPagesFolderClick
        Me.AssignIconToMenuItem(item, "3 Open group.ico")
        Me.m_menu.Items.Add(item)
    End Sub


    Private Sub AddReferencesMenuItem(ByVal menu As ContextMenu)
        Dim referencesMenuItem As New MenuItem

        referencesMenuItem.Header = "References"
        Me.AssignIconToMenuItem(referencesMenuItem, "17 External references.ico")
        ' This uses the handler stored by ShowContextMenu, so that method must run before this
        ' item is built if the click is to reach the caller.
        AddHandler referencesMenuItem.Click, Me.m_referencesClick
        Me.m_menu.Items.Add(referencesMenuItem)
    End Sub

    Private Sub MenuOpenSavedPagesFolderClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Call Me.OpenQuotesFolder()
    End Sub

    Public Sub OpenQuotesFolder()
        ' The shell "explore" verb opens the folder in a file window, and no owner window handle
        ' is passed.
        Win32.ShellExecute(New IntPtr(0), "explore", GlobalVariables.g_s_Folder_Quotes, "", "", Win32.SW_SHOWNORMAL)
    End Sub

    Public Sub ShowContextMenu(ByVal webView As WebView, ByVal e As EO.WebBrowser.BeforeContextMenuEventArgs, ByVal referencesClick As RoutedEventHandler, ByVal mousePoint As System.Drawing.Point, ByVal isOverImage As Boolean)
        ' Both values are stored before the base call, so they are ready before any menu items are
        ' built.
        Me.m_useReferencesMenuItem = True
        Me.m_referencesClick = referencesClick
        MyBase.CreateContextMenu(webView, e, mousePoint, isOverImage)
    End Sub

End Class
