' Exports the highlighted part of a web page as a Word .doc file. Export refuses an empty m_html
' and asks for a target path, prefilled from the page title. If the user accepts, it starts
' exportWorker with the task name, the HTML and the path, then raises
' GoToCheckResultOfSavingAsMSWordDocument. HandleSavingAndExporting reports the outcome held in
' m_SavingOrConversionResult, closes the status window and lowers that flag again.
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Controls
Imports System.Windows.Media.Effects
Imports System.ComponentModel
Imports System.IO

Public Class ExportSelectionAsDoc
    Inherits ExportBase

#Region "Constructor"
    Dim m_domain As String
    Public Sub New(ByVal ownerWindow As Window, ByVal myWindow As IMyWindow, ByVal webView As EO.WebBrowser.WebView, ByVal domain As String, ByVal export As ExportManager)
        MyBase.New(ownerWindow, myWindow, export)
        m_webView = webView
        m_domain = domain
    End Sub
#End Region

#Region "Export"
    Public Overrides Sub Export()
        ' An empty m_html counts as no selection. The user is warned, and no dialog, status window
        ' or worker is created.
        If m_html = "" Then
            MessageBox.Show("Please highlight the content to export!", m_exportManager.AppInfo.Name, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
        saveFileDialog.FileName = MakeAValidFileName(m_webView.Title) & ".doc"
        saveFileDialog.DefaultExt = ".doc"
        saveFileDialog.InitialDirectory = GlobalVariables.g_s_Folder_Quotes
        saveFileDialog.Filter = "MS Word documents (*.doc)|*.doc"
        Dim result As Boolean
        ' If ShowDialog throws, result stays False and the export is treated as cancelled.
        Try
            result = saveFileDialog.ShowDialog
        Catch ex As Exception
            MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
        If result = True Then
            'use Export Manager
            statusWindow = CreateStatusWindow("Saving selection as MS Word document")
            exportWorker = New System.ComponentModel.BackgroundWorker()
            strFileName = saveFileDialog.FileName
            ' args carries the task name first. For this task the HTML comes before the target
            ' path, the reverse of the HTML selection export, so each task's slot order must be
            ' kept as written.
            args(0) = "SaveSelectionAsMSWordDocument"
            args(1) = m_html
            args(2) = strFileName
            exportWorker.RunWorkerAsync(args)
            GoToCheckResultOfSavingAsMSWordDocument = True
            ' Remembers the chosen folder for the next dialog. For example, D:\Quotes\page.doc
            ' leaves D:\Quotes in g_s_Folder_Quotes.
            GlobalVariables.g_s_Folder_Quotes = System.IO.Path.GetDirectoryName(saveFileDialog.FileName)
        Else
            ' A cancelled dialog, or one that threw, hands off to AfterExport and leaves the flag
            ' and worker untouched.
            AfterExport()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Ignores its arguments and always reports a Word save. Call it only after Export has started
    ''' the worker, since statusWindow must still be set.
    ''' </summary>
    Public Overrides Sub HandleSavingAndExporting(ByRef wv As EO.WebBrowser.WebView, ByVal strTask As String, Optional ByVal ClearStaticVariables As Boolean = False)
        exportWorker = Nothing
        ' The result is compared as text, so either a Boolean True or the string "True" counts as
        ' success. Any other value is shown as the error message itself.
        If m_SavingOrConversionResult.ToString = "True" Then
            MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information, "Saving page as MS Word document")
        Else
            MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error saving page as MS Word document")
        End If
        statusWindow.Close()
        statusWindow = Nothing
        CompletedCallback()
        GoToCheckResultOfSavingAsMSWordDocument = False
        ' Brings the owner window back to the front after the message box has closed.
        Win32.SetForegroundWindow(New WindowInteropHelper(m_ownerWindow).Handle)
    End Sub

End Class
