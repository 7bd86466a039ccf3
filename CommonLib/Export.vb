' Export commands for a browser page, each a subclass of ExportBase that asks for a target file
' with a save dialog. The selection-text, PDF, Word, RTF, HTML and page-text exporters fill the
' shared args array with a task name, a path and a source. They then start exportWorker on it,
' raise a matching GoToCheckResult flag and leave a status window open. HandleSavingAndExporting
' later reports m_SavingOrConversionResult, closes the status window, calls CompletedCallback and
' lowers the flag. The screenshot exporter captures and saves synchronously inside Export instead,
' and a cancelled dialog leads to AfterExport rather than any work.
Imports System.IO
Imports System.Windows
Imports EO.WebBrowser

''' <summary>
''' Exports the text held in m_text, passing the string itself to the worker rather than a reference
''' to the page.
''' </summary>
Public Class ExportSelectionAsTXT
  Inherits ExportBase

  Public Sub New(ByVal ownerWindow As Window, ByVal myWindow As IMyWindow, ByVal webView As WebView,
                 ByVal export As ExportManager)
    MyBase.New(ownerWindow, myWindow, export)
    m_webView = webView
  End Sub


  Public Overrides Sub Export()
    ' VB string equality treats Nothing as equal to "", so an unset selection and an empty one
    ' both stop here before any dialog opens.
    If m_text = "" Then
      MessageBox.Show("Please highlight the content to export!", m_exportManager.AppInfo.Name, MessageBoxButton.OK,
                      MessageBoxImage.Exclamation)
      Exit Sub
    End If

    Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
    saveFileDialog.FileName = MakeAValidFileName(m_webView.Title) & ".txt"
    saveFileDialog.DefaultExt = ".txt"
    saveFileDialog.InitialDirectory = g_s_Folder_Quotes
    saveFileDialog.Filter = "Text documents (*.txt)|*.txt"
    Dim result As Boolean

    ' ShowDialog returns a nullable Boolean, and a Nothing result converts to False here. If the
    ' dialog throws, result keeps its default of False, so both cases fall through to AfterExport.
    Try
      result = saveFileDialog.ShowDialog()
    Catch ex As Exception
      MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
    End Try

    If result = True Then
      statusWindow = CreateStatusWindow("Exporting selection to a TXT document")
      exportWorker = New System.ComponentModel.BackgroundWorker()

      strFileName = saveFileDialog.FileName
      ' Slot 0 names the task, slot 1 holds the target path and slot 2 the selected text; the
      ' worker receives the whole array as its argument.
      args(0) = "ExportSelectionToTXT"
      args(1) = strFileName
      args(2) = m_text
      exportWorker.RunWorkerAsync(args)
      ' Sets the counter to 10 and enables timeoutTimer with a one-second interval, so ten ticks
      ' span about ten seconds; ExportPageAsTXT uses the same counter and timer.
      intSecondsLeftForExportingPageToTXT = 10
      timeoutTimer.Interval = New TimeSpan(0, 0, 1)
      timeoutTimer.IsEnabled = True

      ' Raised only after the worker has started, so whatever polls this flag sees a running job;
      ' HandleSavingAndExporting lowers it again.
      GoToCheckResultOfExportingToTXT = True
      ' Remembers the chosen folder so the next save dialog opens there; it changes only when the
      ' user accepts a file.
      g_s_Folder_Quotes = Path.GetDirectoryName(saveFileDialog.FileName)
    Else
      ' Cancel or a failed dialog ends here without creating a status window or a worker.
      AfterExport()
    End If
  End Sub

  ''' <summary>
  ''' Runs once the worker's outcome is in m_SavingOrConversionResult: it reports the outcome, drops
  ''' the worker reference, closes the status window and signals completion.
  ''' </summary>
  Public Overrides Sub HandleSavingAndExporting(ByRef wv As WebView, ByVal strTask As String,
                                                Optional ByVal ClearStaticVariables As Boolean = False)
    exportWorker = Nothing

    ' Success is recognised by the text form "True", so a Boolean True and the string "True" both
    ' count; any other value is shown verbatim as the error message.
    If m_SavingOrConversionResult.ToString() = "True" Then
      MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information,
             "Exporting selection to a TXT document")
    Else
      MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error exporting selection to a TXT document")
    End If

    ' Precondition: Export must have accepted a file, since only that path creates statusWindow.
    statusWindow.Close()

    statusWindow = Nothing
    CompletedCallback()
    GoToCheckResultOfExportingToTXT = False
    ' Brings the owner window back to the front after the message boxes, using the Win32 handle
    ' obtained through WindowInteropHelper.
    SetForegroundWindow(New Interop.WindowInteropHelper(m_ownerWindow).Handle)
  End Sub
End Class


''' <summary>
''' Saves the page at m_webView.Url as a PDF through the background worker.
''' </summary>
Public Class ExportPageAsPDF
  Inherits ExportBase
  Private m_domain As String

  Public Sub New(ByVal ownerWindow As Window, ByVal myWindow As IMyWindow, ByVal webView As WebView,
                 ByVal domain As String, ByVal export As ExportManager)
    MyBase.New(ownerWindow, myWindow, export)
    m_webView = webView
    m_domain = domain
  End Sub

  Public Overrides Sub Export()
    Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
    saveFileDialog.FileName = MakeAValidFileName(m_webView.Title) & ".pdf"
    saveFileDialog.DefaultExt = ".pdf"
    saveFileDialog.InitialDirectory = g_s_Folder_Quotes
    saveFileDialog.Filter = "PDF documents (*.pdf)|*.pdf"
    Dim result As Boolean

    Try
      result = saveFileDialog.ShowDialog()
    Catch ex As Exception
      MsgBox("Message: " & ex.Message, MsgBoxStyle.Information)
    End Try

    If result = True Then
      statusWindow = CreateStatusWindow("Saving page as PDF document")
      exportWorker = New System.ComponentModel.BackgroundWorker()
      strFileName = saveFileDialog.FileName
      ' Unlike the TXT and HTML exporters, the URL goes in slot 1 and the target path in slot 2,
      ' so the worker side must read them in this order.
      args(0) = "SavePageAsPDFDocument"
      args(1) = m_webView.Url
      args(2) = strFileName
      exportWorker.RunWorkerAsync(args)
      ' No timeout countdown is started here; only the two TXT exporters set one.
      GoToCheckResultOfSavingAsPDF = True
      g_s_Folder_Quotes = Path.GetDirectoryName(saveFileDialog.FileName)
    Else
      AfterExport()
    End If
  End Sub

  Public Overrides Sub HandleSavingAndExporting(ByRef wv As WebView, ByVal strTask As String,
                                                Optional ByVal ClearStaticVariables As Boolean = False)
    exportWorker = Nothing

    ' Same success test as the other exporters: the result's text must equal "True".
    If m_SavingOrConversionResult.ToString() = "True" Then
      MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information, "Saving page as PDF document")
    Else
      MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error while saving page as PDF document")
    End If

    statusWindow.Close()

    statusWindow = Nothing
    CompletedCallback()
    ' Lowered after CompletedCallback, so the flag is still raised while the callback runs.
    GoToCheckResultOfSavingAsPDF = False
    SetForegroundWindow(New Interop.WindowInteropHelper(m_ownerWindow).Handle)
  End Sub
End Class


''' <summary>
''' Saves the page as an MS Word .doc file, with the URL in args slot 1 and the path in slot 2.
''' </summary>
Public Class ExportPageAsDoc
  Inherits ExportBase


  Public Sub New(ByVal ownerWindow As Window, ByVal myWindow As IMyWindow, ByVal webView As WebView,
                 ByVal export As ExportManager)
    MyBase.New(ownerWindow, myWindow, export)
    m_webView = webView
  End Sub


  Public Overrides Sub Export()
    Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
    saveFileDialog.FileName = MakeAValidFileName(m_webView.Title) & ".doc"
    saveFileDialog.DefaultExt = ".doc"
    saveFileDialog.InitialDirectory = g_s_Folder_Quotes
    saveFileDialog.Filter = "MS Word documents (*.doc)|*.doc"
    Dim result As Boolean

    Try
      result = saveFileDialog.ShowDialog()
    Catch ex As Exception
      MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
    End Try

    If result = True Then
      statusWindow = CreateStatusWindow("Saving page as MS Word document")
      exportWorker = New System.ComponentModel.BackgroundWorker()
      strFileName = saveFileDialog.FileName
      ' Slot 0 carries the task name that distinguishes this job from the other exporters, which
      ' share the same args array.
      args(0) = "SavePageAsMSWordDocument"
      args(1) = m_webView.Url
      args(2) = strFileName
      exportWorker.RunWorkerAsync(args)
      GoToCheckResultOfSavingAsMSWordDocument = True
      g_s_Folder_Quotes = Path.GetDirectoryName(saveFileDialog.FileName)
    Else
      AfterExport()
    End If
  End Sub

  Public Overrides Sub HandleSavingAndExporting(ByRef wv As WebView, ByVal strTask As String,
                                                Optional ByVal ClearStaticVariables As Boolean = False)
    exportWorker = Nothing

    If m_SavingOrConversionResult.ToString() = "True" Then
      MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information,
             "Saving page as MS Word document")
    Else
      MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error saving page as MS Word document")
    End If

    statusWindow.Close()

    statusWindow = Nothing
    CompletedCallback()
    GoToCheckResultOfSavingAsMSWordDocument = False
    SetForegroundWindow(New Interop.WindowInteropHelper(m_ownerWindow).Handle)
  End Sub
End Class


''' <summary>
''' Exports the page to RTF using the same URL-then-path slot order as the PDF and Word exporters.
''' </summary>
Public Class ExportPageAsRTF
  Inherits ExportBase

  Public Sub New(ByVal ownerWindow As Window, ByVal myWindow As IMyWindow, ByVal webView As WebView,
                 ByVal export As ExportManager)
    MyBase.New(ownerWindow, myWindow, export)
    m_webView = webView
  End Sub

  Public Overrides Sub Export()
    Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
    saveFileDialog.FileName = MakeAValidFileName(m_webView.Title) & ".rtf"
    saveFileDialog.DefaultExt = ".rtf"
    saveFileDialog.InitialDirectory = g_s_Folder_Quotes
    saveFileDialog.Filter = "RTF documents (*.rtf)|*.rtf"
    Dim result As Boolean

    Try
      result = saveFileDialog.ShowDialog()
    Catch ex As Exception
      MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
    End Try

    If result = True Then
      statusWindow = CreateStatusWindow("Saving page as an RTF document")
      exportWorker = New System.ComponentModel.BackgroundWorker()
      strFileName = saveFileDialog.FileName
      args(0) = "ExportPageToRTF"
      args(1) = m_webView.Url
      args(2) = strFileName
      exportWorker.RunWorkerAsync(args)
      GoToCheckResultOfExportingToRTF = True
      g_s_Folder_Quotes = Path.GetDirectoryName(saveFileDialog.FileName)
    Else
      AfterExport()
    End If
  End Sub

  Public Overrides Sub HandleSavingAndExporting(ByRef wv As WebView, ByVal strTask As String,
                                                Optional ByVal ClearStaticVariables As Boolean = False)
    exportWorker = Nothing

    If m_SavingOrConversionResult.ToString() = "True" Then
      MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information,
             "Saving page as an RTF document")
    Else
      MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error saving page as an RTF document")
    End If

    statusWindow.Close()

    statusWindow = Nothing

    CompletedCallback()
    GoToCheckResultOfExportingToRTF = False
    SetForegroundWindow(New Interop.WindowInteropHelper(m_ownerWindow).Handle)
  End Sub
End Class

''' <summary>
''' Exports the page to HTML. Here the path is in slot 1 and the URL in slot 2, the reverse of the
''' PDF, Word and RTF exporters.
''' </summary>
Public Class ExportPageAsHTML
  Inherits ExportBase

  Public Sub New(ByVal ownerWindow As Window, ByVal myWindow As IMyWindow, ByVal webView As WebView,
                 ByVal export As ExportManager)
    MyBase.New(ownerWindow, myWindow, export)
    m_webView = webView
  End Sub

  Public Overrides Sub Export()
    Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
    saveFileDialog.FileName = MakeAValidFileName(m_webView.Title) & ".html"
    saveFileDialog.DefaultExt = ".html"
    saveFileDialog.InitialDirectory = g_s_Folder_Quotes
    saveFileDialog.Filter = "HTML documents (*.html)|*.html"
    Dim result As Boolean

    Try
      result = saveFileDialog.ShowDialog()
    Catch ex As Exception
      MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
    End Try

    If result = True Then
      statusWindow = CreateStatusWindow("Exporting page to an HTML file")
      exportWorker = New System.ComponentModel.BackgroundWorker()
      strFileName = saveFileDialog.FileName
      args(0) = "ExportPageToHTML"
      args(1) = strFileName
      args(2) = m_webView.Url
      exportWorker.RunWorkerAsync(args)
      GoToCheckResultOfExportingToHTML = True
      g_s_Folder_Quotes = Path.GetDirectoryName(saveFileDialog.FileName)
    Else
      AfterExport()
    End If
  End Sub

  Public Overrides Sub HandleSavingAndExporting(ByRef wv As WebView, ByVal strTask As String,
                                                Optional ByVal ClearStaticVariables As Boolean = False)
    exportWorker = Nothing

    If m_SavingOrConversionResult.ToString() = "True" Then
      MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information,
             "Exporting page to an HTML file")
    Else
      MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error exporting page to an HTML document")
    End If

    statusWindow.Close()

    statusWindow = Nothing
    CompletedCallback()
    GoToCheckResultOfExportingToHTML = False
    SetForegroundWindow(New Interop.WindowInteropHelper(m_ownerWindow).Handle)
  End Sub
End Class

''' <summary>
''' Exports the whole page as text. Unlike ExportSelectionAsTXT, it passes the WebView object in
''' slot 2 and leaves text extraction to the worker.
''' </summary>
Public Class ExportPageAsTXT
  Inherits ExportBase

  Public Sub New(ByVal ownerWindow As Window, ByVal myWindow As IMyWindow, ByVal webView As WebView,
                 ByVal export As ExportManager)
    MyBase.New(ownerWindow, myWindow, export)
    m_webView = webView
  End Sub

  Public Overrides Sub Export()
    Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
    saveFileDialog.FileName = MakeAValidFileName(m_webView.Title) & ".txt"
    saveFileDialog.DefaultExt = ".txt"
    saveFileDialog.InitialDirectory = g_s_Folder_Quotes
    saveFileDialog.Filter = "Text documents (*.txt)|*.txt"
    Dim result As Boolean

    Try
      result = saveFileDialog.ShowDialog()
    Catch ex As Exception
      MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
    End Try

    If result = True Then
      statusWindow = CreateStatusWindow("Exporting page to a TXT document")
      exportWorker = New System.ComponentModel.BackgroundWorker()

      strFileName = saveFileDialog.FileName
      args(0) = "ExportPageToTXT"
      args(1) = strFileName
      ' This is a WebView reference, not a string, so the worker must handle slot 2 differently
      ' for this task than for ExportSelectionToTXT.
      args(2) = m_webView
      exportWorker.RunWorkerAsync(args)
      ' Starts the same ten-tick, one-second countdown as the selection exporter and shares its
      ' flag.
      intSecondsLeftForExportingPageToTXT = 10
      timeoutTimer.Interval = New TimeSpan(0, 0, 1)
      timeoutTimer.IsEnabled = True

      GoToCheckResultOfExportingToTXT = True
      g_s_Folder_Quotes = Path.GetDirectoryName(saveFileDialog.FileName)
    Else
      AfterExport()
    End If
  End Sub

  Public Overrides Sub HandleSavingAndExporting(ByRef wv As WebView, ByVal strTask As String,
                                                Optional ByVal ClearStaticVariables As Boolean = False)
    exportWorker = Nothing

    If m_SavingOrConversionResult.ToString() = "True" Then
      MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information,
             "Exporting page to a TXT document")
    Else
      MsgBox(m_SavingOrConversionResult, MsgBoxStyle.Exclamation, "Error exporting page to a TXT document")
    End If

    statusWindow.Close()

    statusWindow = Nothing
    CompletedCallback()
    GoToCheckResultOfExportingToTXT = False
    SetForegroundWindow(New Interop.WindowInteropHelper(m_ownerWindow).Handle)
  End Sub
End Class

''' <summary>
''' Takes a screenshot of the browser area and saves it as a bitmap, all on the calling thread, with
''' no worker or status window.
''' </summary>
Public Class ExportPageAsImage
  Inherits ExportBase

  Public Sub New(ByVal ownerWindow As Window, ByVal myWindow As IMyWindow, ByVal webView As WebView,
                 ByVal export As ExportManager)
    MyBase.New(ownerWindow, myWindow, export)
    m_webView = webView
  End Sub

  Public Overrides Sub Export()
    Try
      Dim r As New RECT
      ' GetWindowRect fills r with the window's screen coordinates, which are what CopyFromScreen
      ' expects.
      GetWindowRect(m_webView.Handle, r)
      ' Width and height come from edge differences: a rect with Left 100, Top 50, Right 900 and
      ' Bottom 650 gives an 800 by 600 bitmap. A zero-sized rectangle makes the Bitmap constructor
      ' throw, which the outer Catch reports.
      Dim bounds As System.Drawing.Rectangle = New System.Drawing.Rectangle(r.Left, r.Top, r.Right - r.Left, r.Bottom - r.Top)
      Using img As New System.Drawing.Bitmap(bounds.Width, bounds.Height)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(img)
          ' Copies the on-screen pixels at the window's position into the bitmap's origin, so
          ' anything overlapping the window is captured too. This runs before the save dialog
          ' opens, which keeps the dialog out of the picture.
          g.CopyFromScreen(New System.Drawing.Point(bounds.Left, bounds.Top), System.Drawing.Point.Empty, img.Size)
        End Using

        ' Plays the shutter sound from the executable's folder once the capture has been taken.
        Call PlaySound(m_exportManager.AppInfo.ExeDir + "\Shutter-01.wav")

        Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog
        saveFileDialog.FileName = MakeAValidFileName(m_webView.Title) & ".bmp"
        saveFileDialog.DefaultExt = ".bmp"
        ' Screenshots use their own remembered folder, separate from the one used by the document
        ' exporters.
        saveFileDialog.InitialDirectory = g_s_Folder_My_Screenshots
        saveFileDialog.Filter = "Bitmap files (*.bmp)|*.bmp"
        Dim result As Boolean

        Try
          result = saveFileDialog.ShowDialog()
        Catch ex As Exception
          MsgBox("Message: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try

        ' Read even when the dialog is cancelled; only the accepted branch writes to this path.
        strFileName = saveFileDialog.FileName

        If result = True Then
          g_s_Folder_My_Screenshots = Path.GetDirectoryName(saveFileDialog.FileName)
          ' Saved while still inside the Using block, because the bitmap is disposed at End Using.
          img.Save(strFileName, System.Drawing.Imaging.ImageFormat.Bmp)
          MsgBox("Saved successfully to """ & strFileName & """", MsgBoxStyle.Information,
                 "Creating a screen-shot of the page")
        Else
          AfterExport()
        End If
      End Using
    Catch ex As Exception
      ' Catches any failure in capture, dialog setup or saving, including an invalid bitmap size.
      MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Exception")
    End Try

    ' Runs on every path, including cancel after AfterExport and after an exception, since this
    ' exporter has no separate completion handler.
    CompletedCallback()
    SetForegroundWindow(New Interop.WindowInteropHelper(m_ownerWindow).Handle)
  End Sub
End Class
