' Saves the highlighted part of a web page as PDF and also drives the page-level exports and the
' screenshot. Export passes the selection HTML and m_domain to HTMLTools, then asks for a path. If
' the user accepts, it starts exportWorker and raises GoToCheckResultOfSavingAsPDF.
' HandleSavingAndExporting has three modes. It can reset cached strings, or report a finished task
' whose GoToCheckResult flag is raised. With no flag raised, it starts the page task named by
' strTask from a save dialog. The flags act as the state between starting a task and reporting it,
' so each must be lowered once its result has been shown.
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.ComponentModel
Imports System.IO

Public Class ExportSelectionAsPDF
    Inherits ExportBase

#Region "Constructor"
    ''' <summary>
    ''' Page domain, used only as the second argument to HTMLTools before a selection save.
    ''' </summary>
    Dim m_domain As String
    Public Sub New(ByVal ownerWindow As Window, ByVal myWindow As IMyWindow, ByVal webView As EO.WebBrowser.WebView, ByVal domain As String, ByVal export As ExportManager)
        MyBase.New(ownerWindow, myWindow, export)
        m_webView = webView
        m_domain = domain
    End Sub
#End Region

#Region "Export"
    Public Overrides Sub Export()
        ' An empty m_html counts as no selection. The user is warned and nothing else happens.
        If m_html = "" Then
            MessageBox.Show("Please highlight the content to export!", m_exportManager.AppInfo.Name, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        If m_html <> "" Then
            ' This runs before the dialog opens, so the selection HTML goes through HTMLTools even
            ' if the user then cancels.
            HTMLTools.ChangeImagesPathsFromRelativeToAbsolute(m_html, m_domain)
        End If
        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
        saveFileDialog.FileName = MakeAValidFileName(m_webView.Title) & ".pdf"
        saveFileDialog.DefaultExt = ".pdf"
        saveFileDialog.InitialDirectory = GlobalVariables.g_s_Folder_Quotes
        saveFileDialog.Filter = "PDF documents (*.pdf)|*.pdf"
        Dim result As Boolean
        ' ShowDialog returns a nullable Boolean. If it throws, result stays False and the
        ' export is treated as cancelled.
        Try
            result = saveFileDialog.ShowDialog
        Catch ex As Exception
            MsgBox("Message: " & ex.Message)
        End Try
        If result = True Then
            'use Export Manager
            statusWindow = CreateStatusWindow("Saving selection as PDF document")
            exportWorker = New System.ComponentModel.BackgroundWorker()
            strFileName = saveFileDialog.FileName
            ' Slot order is task name, HTML, then path, the same as the Word and RTF selection
            ' exports.
            args(0) = "SaveSelectionAsPDFDocument"
            args(1) = m_html
            args(2) = strFileName
            exportWorker.RunWorkerAsync(args)
            ' Makes the next HandleSavingAndExporting call take its first branch and report the
            ' PDF result rather than start a new task.
            GoToCheckResultOfSavingAsPDF = True
            ' Keeps the chosen folder for later dialogs. For example, D:\Quotes\a.pdf gives
            ' D:\Quotes.
            GlobalVariables.g_s_Folder_Quotes = System.IO.Path.GetDirectoryName(saveFileDialog.FileName)
        Else
            ' Cancel, or a dialog that threw, goes to AfterExport with no worker and no flag
            ' raised.
            AfterExport()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Modes are chosen in order. ClearStaticVariables only resets four cached strings. Otherwise
    ''' the first raised flag, checked PDF, Word, RTF, HTML, TXT, picks a finished task to report.
    ''' With no flag raised, strTask names a page task to start. While any flag is still True, a
    ''' call can only report, never start a new task.
    ''' </summary>
    Public Overrides Sub HandleSavingAndExporting(ByRef wv As EO.WebBrowser.WebView, ByVal strTask As String, Optional ByVal ClearStaticVariables As Boolean = False)
        ' A reset returns before the foreground call at the end, so it leaves focus where it is.
        If ClearStaticVariables = True Then
            strCurrentLocation1 = ""
            strCurrentLocation2 = ""
            strCurrentWebViewHTML = ""
            strCurrentWebViewText = ""
            Return
        End If
        If GoToCheckResultOfSavingAsPDF = True Then
            exportWorker = Nothing
            ' Success is detected by text comparison, so a Boolean True and the string "True" both
            ' pass. Any other value is itself shown as the error message.
            If m_SavingOrConversionResult.ToString = "True" Then
                MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information, "Saving page as PDF document")
            Else
                MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error while saving page as PDF document")
            End If
            ' The report branches close statusWindow without a check, so it must have been set
            ' when the worker was started.
            statusWindow.Close()
            statusWindow = Nothing
            ' Lowering the flag lets the next call reach the page-task branch again.
            GoToCheckResultOfSavingAsPDF = False
            CompletedCallback()
        ElseIf GoToCheckResultOfSavingAsMSWordDocument = True Then
            exportWorker = Nothing
            If m_SavingOrConversionResult.ToString = "True" Then
                MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information, "Saving page as MS Word document")
            Else
                MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error saving page as MS Word document")
            End If
            statusWindow.Close()
            statusWindow = Nothing
            GoToCheckResultOfSavingAsMSWordDocument = False
            CompletedCallback()
        ElseIf GoToCheckResultOfExportingToRTF = True Then
            exportWorker = Nothing
            If m_SavingOrConversionResult.ToString = "True" Then
                MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information, "Saving page as an RTF document")
            Else
                MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error saving page as an RTF document")
            End If
            statusWindow.Close()
            statusWindow = Nothing
            GoToCheckResultOfExportingToRTF = False
            CompletedCallback()
        ElseIf GoToCheckResultOfExportingToHTML = True Then
            exportWorker = Nothing
            If m_SavingOrConversionResult.ToString = "True" Then
                MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information, "Exporting page to an HTML file")
            Else
                MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error exporting page to an HTML document")
            End If
            statusWindow.Close()
            statusWindow = Nothing
            GoToCheckResultOfExportingToHTML = False
            CompletedCallback()
        ElseIf GoToCheckResultOfExportingToTXT = True Then
            exportWorker = Nothing
            If m_SavingOrConversionResult.ToString = "True" Then
                MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information, "Exporting page to a TXT document")
            Else
                MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error exporting page to a TXT document")
            End If
            statusWindow.Close()
            statusWindow = Nothing
            GoToCheckResultOfExportingToTXT = False
            CompletedCallback()
        Else
            ' A page is blank when its Url is empty or about:blank. The check covers every page
            ' task and the screenshot, and it returns without bringing the owner forward.
            If wv.Url = "" Or wv.Url = "about:blank" Then
                MessageBox.Show("Web page is blank. Nothing to export!", m_exportManager.AppInfo.Name, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Return
            End If
            ' On OK, each page task starts exportWorker with the task name, a source and the path,
            ' raises its flag and returns early. A cancelled dialog falls through to the
            ' foreground call without calling CompletedCallback.
            If strTask = "SavePageAsPDFDocument" Then
                Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
                saveFileDialog.FileName = MakeAValidFileName(wv.Title) & ".pdf"
                saveFileDialog.DefaultExt = ".pdf"
                saveFileDialog.InitialDirectory = GlobalVariables.g_s_Folder_Quotes
                saveFileDialog.Filter = "PDF documents (*.pdf)|*.pdf"
                Dim result As Boolean
                Try
                    result = saveFileDialog.ShowDialog
                Catch ex As Exception
                    MsgBox("Message: " & ex.Message, MsgBoxStyle.Information)
                End Try
                If result = True Then
                    'use Export Manager
                    statusWindow = CreateStatusWindow("Saving page as PDF document")
                    exportWorker = New System.ComponentModel.BackgroundWorker()
                    strFileName = saveFileDialog.FileName
                    args(0) = "SavePageAsPDFDocument"
                    ' Page tasks pass the page Url as the source instead of selection HTML.
                    args(1) = wv.Url
                    args(2) = strFileName
                    exportWorker.RunWorkerAsync(args)
                    GoToCheckResultOfSavingAsPDF = True
                    GlobalVariables.g_s_Folder_Quotes = System.IO.Path.GetDirectoryName(saveFileDialog.FileName)
                    ' Returning here skips the final SetForegroundWindow, because the result is
                    ' reported later through the flag branch.
                    Return
                End If
            ElseIf strTask = "SavePageAsMSWordDocument" Then
                Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
                saveFileDialog.FileName = MakeAValidFileName(wv.Title) & ".doc"
                saveFileDialog.DefaultExt = ".doc"
                saveFileDialog.InitialDirectory = GlobalVariables.g_s_Folder_Quotes
                saveFileDialog.Filter = "MS Word documents (*.doc)|*.doc"
                Dim result As Boolean
                Try
                    result = saveFileDialog.ShowDialog
                Catch ex As Exception
                    MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
                End Try
                If result = True Then
                    'use Export Manager
                    statusWindow = CreateStatusWindow("Saving page as MS Word document")
                    exportWorker = New System.ComponentModel.BackgroundWorker()
                    strFileName = saveFileDialog.FileName
                    args(0) = "SavePageAsMSWordDocument"
                    args(1) = wv.Url
                    args(2) = strFileName
                    exportWorker.RunWorkerAsync(args)
                    GoToCheckResultOfSavingAsMSWordDocument = True
                    GlobalVariables.g_s_Folder_Quotes = System.IO.Path.GetDirectoryName(saveFileDialog.FileName)
                    Return
                End If
            ElseIf strTask = "ExportPageToRTF" Then
                Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
                saveFileDialog.FileName = MakeAValidFileName(wv.Title) & ".rtf"
                saveFileDialog.DefaultExt = ".rtf"
                saveFileDialog.InitialDirectory = GlobalVariables.g_s_Folder_Quotes
                saveFileDialog.Filter = "RTF documents (*.rtf)|*.rtf"
                Dim result As Boolean
                Try
                    result = saveFileDialog.ShowDialog
                Catch ex As Exception
                    MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
                End Try
                If result = True Then
                    'use Export Manager
                    statusWindow = CreateStatusWindow("Saving page as an RTF document")
                    exportWorker = New System.ComponentModel.BackgroundWorker()
                    strFileName = saveFileDialog.FileName
                    args(0) = "ExportPageToRTF"
                    args(1) = wv.Url
                    args(2) = strFileName
                    exportWorker.RunWorkerAsync(args)
                    GoToCheckResultOfExportingToRTF = True
                    GlobalVariables.g_s_Folder_Quotes = System.IO.Path.GetDirectoryName(saveFileDialog.FileName)
                    Return
                End If
            ElseIf strTask = "ExportPageToHTML" Then
                Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
                saveFileDialog.FileName = MakeAValidFileName(wv.Title) & ".html"
                saveFileDialog.DefaultExt = ".html"
                saveFileDialog.InitialDirectory = GlobalVariables.g_s_Folder_Quotes
                saveFileDialog.Filter = "HTML documents (*.html)|*.html"
                Dim result As Boolean
                Try
                    result = saveFileDialog.ShowDialog
                Catch ex As Exception
                    MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
                End Try
                If result = True Then
                    'use Export Manager
                    statusWindow = CreateStatusWindow("Exporting page to an HTML file")
                    exportWorker = New System.ComponentModel.BackgroundWorker()
                    strFileName = saveFileDialog.FileName
                    args(0) = "ExportPageToHTML"
                    ' For the HTML page export the path is in args(1) and the Url in args(2), the
                    ' reverse of the PDF, Word and RTF page tasks.
                    args(1) = strFileName
                    args(2) = wv.Url
                    exportWorker.RunWorkerAsync(args)
                    GoToCheckResultOfExportingToHTML = True
                    GlobalVariables.g_s_Folder_Quotes = System.IO.Path.GetDirectoryName(saveFileDialog.FileName)
                    Return
                End If
            ElseIf strTask = "ExportPageToTXT" Then
                Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
                saveFileDialog.FileName = MakeAValidFileName(wv.Title) & ".txt"
                saveFileDialog.DefaultExt = ".txt"
                saveFileDialog.InitialDirectory = GlobalVariables.g_s_Folder_Quotes
                saveFileDialog.Filter = "Text documents (*.txt)|*.txt"
                Dim result As Boolean
                Try
                    result = saveFileDialog.ShowDialog
                Catch ex As Exception
                    MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
                End Try
                If result = True Then
                    'use Export Manager
                    statusWindow = m_exportManager.AppInfo.m_commonWindows.CreateStatusWindow()
                    exportWorker = New System.ComponentModel.BackgroundWorker()
                    statusWindow.Owner = m_ownerWindow
                    statusWindow.SetText("Exporting page to a TXT document")
                    statusWindow.Show()
                    strFileName = saveFileDialog.FileName
                    args(0) = "ExportPageToTXT"
                    args(1) = strFileName
                    ' args(2) is the WebView object itself rather than its Url.
                    args(2) = wv
                    exportWorker.RunWorkerAsync(args)
                    ' Gives the TXT export a 10-second allowance. timeoutTimer ticks every second
                    ' (TimeSpan 0 h, 0 min, 1 s) while it is enabled.
                    intSecondsLeftForExportingPageToTXT = 10
                    timeoutTimer.Interval = New TimeSpan(0, 0, 1)
                    timeoutTimer.IsEnabled = True
                    GoToCheckResultOfExportingToTXT = True
                    GlobalVariables.g_s_Folder_Quotes = System.IO.Path.GetDirectoryName(saveFileDialog.FileName)
                    Return
                End If
            ElseIf strTask = "SaveSelectionAsPDFDocument" Then
            ElseIf strTask = "SaveSelectionAsMSWordDocument" Then
            ElseIf strTask = "ExportSelectionToRTF" Then
            ElseIf strTask = "ExportSelectionToHTML" Then
            ElseIf strTask = "ExportSelectionToTXT" Then
            ElseIf strTask = "MakeScreenshot" Then
                ' The screenshot runs synchronously, with no worker, status window or flag. It
                ' saves into g_s_Folder_My_Screenshots rather than the quotes folder.
                Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
                saveFileDialog.FileName = MakeAValidFileName(wv.Title) & ".bmp"
                saveFileDialog.DefaultExt = ".bmp"
                saveFileDialog.InitialDirectory = GlobalVariables.g_s_Folder_My_Screenshots
                saveFileDialog.Filter = "Bitmap files (*.bmp)|*.bmp"
                Dim result As Boolean
                Try
                    result = saveFileDialog.ShowDialog
                Catch ex As Exception
                    MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
                End Try
                If result = True Then
                    ' The shutter sound is played from Shutter-01.wav in the program's folder
                    ' before the capture.
                    PlaySound(m_exportManager.AppInfo.ExeDir & "\Shutter-01.wav")
                    strFileName = saveFileDialog.FileName
                    GlobalVariables.g_s_Folder_My_Screenshots = System.IO.Path.GetDirectoryName(saveFileDialog.FileName)
                    Try
                        Dim wvRect As Win32.RECT
                        ' GetWindowRect gives the web view window's rectangle in screen
                        ' coordinates. For example, Left 100, Top 50, Right 900, Bottom 650 yields
                        ' an 800×600 bitmap copied from screen point (100, 50).
                        Win32.GetWindowRect(wv.Handle, wvRect)
                        Dim bounds As System.Drawing.Rectangle = New System.Drawing.Rectangle(wvRect.Left, wvRect.Top, wvRect.Right - wvRect.Left, wvRect.Bottom - wvRect.Top)
                        Using Bitmap As System.Drawing.Bitmap = New System.Drawing.Bitmap(bounds.Width, bounds.Height)
                            Using GraphicsObject As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Bitmap)
                                ' CopyFromScreen copies whatever pixels are on screen in that
                                ' area, so any window covering the web view is captured too.
                                GraphicsObject.CopyFromScreen(New System.Drawing.Point(bounds.Left, bounds.Top), System.Drawing.Point.Empty, Bitmap.Size)
                            End Using
                            Bitmap.Save(strFileName, System.Drawing.Imaging.ImageFormat.Bmp)
                        End Using
                        MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information, "Creating a screen-shot of the page")
                    Catch ex As Exception
                        ' Any failure during capture or save is shown as a system-modal error.
                        ' CompletedCallback still runs afterwards.
                        MsgBox(ex.Message, MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical, "Exception")
                    End Try
                    ' Reached only when the dialog was accepted; a cancelled screenshot calls no
                    ' callback.
                    CompletedCallback()
                End If
            End If
        End If
        ' Reached after a report, a selection-task name, a cancelled page dialog or a screenshot.
        ' It brings the owner window back to the front.
        Win32.SetForegroundWindow(New WindowInteropHelper(m_ownerWindow).Handle)
    End Sub

End Class
