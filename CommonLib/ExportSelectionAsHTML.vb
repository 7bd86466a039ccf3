' Exports the highlighted part of a web page as an .html file. Export checks that m_html is not
' empty and asks for a path named after the page title. On OK it starts exportWorker and raises
' GoToCheckResultOfExportingToHTML. HandleSavingAndExporting then shows whether the save
' succeeded, closes the status window and lowers the flag. A cancelled dialog goes to AfterExport
' instead.
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Controls
Imports System.Windows.Media.Effects
Imports System.ComponentModel
Imports System.IO

Public Class ExportSelectionAsHTML
    Inherits ExportBase

#Region "Constructor"
    Public Sub New(ByVal ownerWindow As Window, ByVal myWindow As IMyWindow, ByVal webView As EO.WebBrowser.WebView, ByVal export As ExportManager)
        MyBase.New(ownerWindow, myWindow, export)
        m_webView = webView
    End Sub
#End Region

#Region "Export"
    Public Overrides Sub Export()
        ' An empty m_html means nothing is highlighted, so the method warns and stops before any
        ' dialog opens.
        If m_html = "" Then
            MessageBox.Show("Please highlight the content to export!", m_exportManager.AppInfo.Name, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
        saveFileDialog.FileName = MakeAValidFileName(m_webView.Title) & ".html"
        saveFileDialog.DefaultExt = ".html"
        saveFileDialog.InitialDirectory = GlobalVariables.g_s_Folder_Quotes
        saveFileDialog.Filter = "HTML documents (*.html)|*.html"
        Dim result As Boolean
        ' If ShowDialog throws, result stays False and the export is treated as cancelled.
        Try
            result = saveFileDialog.ShowDialog
        Catch ex As Exception
            MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
        If result = True Then
            'use Export Manager
            statusWindow = CreateStatusWindow("Exporting selection to an HTML file")
            exportWorker = New System.ComponentModel.BackgroundWorker()
            strFileName = saveFileDialog.FileName
            ' The slot order differs from the Word, PDF and RTF selection exports: here the target
            ' path goes in args(1) and the HTML in args(2).
            args(0) = "ExportSelectionToHTML"
            args(1) = strFileName
            args(2) = m_html
            exportWorker.RunWorkerAsync(args)
            GoToCheckResultOfExportingToHTML = True
            ' Stores the folder of the chosen file so the next dialog opens there. For example,
            ' D:\Quotes\sel.html gives D:\Quotes.
            GlobalVariables.g_s_Folder_Quotes = System.IO.Path.GetDirectoryName(saveFileDialog.FileName)
        Else
            ' Reached on cancel or when ShowDialog threw; no worker is started and the flag stays
            ' False.
            AfterExport()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Ignores its arguments and always reports an HTML export. Call it only after Export has
    ''' started the worker, since statusWindow must still be set.
    ''' </summary>
    Public Overrides Sub HandleSavingAndExporting(ByRef wv As EO.WebBrowser.WebView, ByVal strTask As String, Optional ByVal ClearStaticVariables As Boolean = False)
        exportWorker = Nothing
        ' Success is tested as text, so a Boolean True and the string "True" both pass. Anything
        ' else is displayed verbatim as the error.
        If m_SavingOrConversionResult.ToString = "True" Then
            MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information, "Exporting selection to an HTML file")
        Else
            MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error exporting selection to an HTML document")
        End If
        statusWindow.Close()
        statusWindow = Nothing
        CompletedCallback()
        GoToCheckResultOfExportingToHTML = False
        ' Returns focus to the owner window once the result message has been dismissed.
        Win32.SetForegroundWindow(New WindowInteropHelper(m_ownerWindow).Handle)
    End Sub

End Class
