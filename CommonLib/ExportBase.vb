' Runs page and selection exports to PDF, Word, RTF, HTML and TXT on a background worker, choosing
' the work from a task name and two operands. DoWork puts True or an error string in e.Result, and
' RunWorkerCompleted copies it to m_SavingOrConversionResult before calling the overridable
' HandleSavingAndExporting. A dispatcher timer counts seconds down, and at zero it asks the user
' whether to cancel, feeding a timeout error into that same handler. The constructor saves the
' owner window's Topmost flag and clears it, and CompletedCallback and AfterExport put it back.
Imports SautinSoft

Public Class ExportBase

    ''' <summary>
    ''' DoWork and RunWorkerCompleted for this worker are handled below through WithEvents, so
    ''' whatever instance is assigned here is wired up automatically.
    ''' </summary>
    Protected WithEvents exportWorker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Holds True on success, or a string starting with "Error: " or "ConvertFile returned"; it is
    ''' set by worker completion or by the timeout prompt, just before HandleSavingAndExporting is
    ''' called.
    ''' </summary>
    Protected m_SavingOrConversionResult As Object

    ''' <summary>
    ''' Each Tick decrements intSecondsLeftForExportingPageToTXT; DoWork turns the timer off after a
    ''' successful TXT page export or selection HTML/TXT write.
    ''' </summary>
    Protected WithEvents timeoutTimer As New System.Windows.Threading.DispatcherTimer

    Protected m_dispatcher As System.Windows.Threading.Dispatcher

    Protected m_webView As EO.WebBrowser.WebView

    Protected statusWindow As IStatusWindow

    ''' <summary>
    ''' Three slots, indexed 0 to 2, matching the task name and two operands that
    ''' exportWorker_DoWork reads.
    ''' </summary>
    Protected args(2) As Object
    Protected strFileName As String

    Protected strCurrentLocation1, strCurrentLocation2, strCurrentWebViewHTML, strCurrentWebViewText As String


    Protected GoToCheckResultOfSavingAsPDF As Boolean
    Protected GoToCheckResultOfSavingAsMSWordDocument As Boolean
    Protected GoToCheckResultOfExportingToRTF As Boolean
    Protected GoToCheckResultOfExportingToHTML As Boolean


    Protected GoToCheckResultOfExportingToTXT As Boolean
    ''' <summary>
    ''' The prompt fires only when the count lands exactly on zero, and the count is then reset to
    ''' 10 whatever the user answers.
    ''' </summary>
    Protected intSecondsLeftForExportingPageToTXT As Integer


    Protected m_ownerWindow As System.Windows.Window = Nothing
    Private m_myWindow As IMyWindow = Nothing

    Public m_html As String = ""
    Public m_text As String = ""
    Public m_magicCopyWasEnabled As Boolean = False

    Protected m_exportManager As ExportManager

    ''' <summary>
    ''' Assigned to each HtmlToRtf instance before it converts.
    ''' </summary>
    Private Const serial = "YOUR_HTMLTORTF_SERIAL"

    ''' <summary>
    ''' Stores the owner's original Topmost value from the constructor so the completion paths can
    ''' restore it.
    ''' </summary>
    Protected m_isTopMost As Object = False

    Public ReadOnly Property MyWindow() As IMyWindow
        Get
            Return Me.m_myWindow
        End Get
    End Property


    ''' <summary>
    ''' The owner stays non-topmost from here until CompletedCallback or AfterExport restores the
    ''' saved value.
    ''' </summary>
    Public Sub New(ownerWindow As System.Windows.Window, myWindow As IMyWindow, exportManager As ExportManager)
        Me.m_ownerWindow = ownerWindow
        Me.m_myWindow = myWindow
        Me.m_exportManager = exportManager

        m_isTopMost = Me.m_ownerWindow.Topmost
        Me.m_ownerWindow.Topmost = False
    End Sub


    ''' <summary>
    ''' Restores Topmost before raising Completed, so handlers see the owner in its original state.
    ''' </summary>
    Protected Sub CompletedCallback()
        Me.m_ownerWindow.Topmost = m_isTopMost
        RaiseEvent Completed(Me)
    End Sub


    Public Overridable Sub Export()
    End Sub

    ''' <summary>
    ''' Brings the owner to the foreground through its Win32 handle, then restores Topmost; unlike
    ''' CompletedCallback it raises no event.
    ''' </summary>
    Protected Sub AfterExport()

        Win32.SetForegroundWindow(New System.Windows.Interop.WindowInteropHelper(Me.m_ownerWindow).Handle)

        Me.m_ownerWindow.Topmost = m_isTopMost

    End Sub


    ''' <summary>
    ''' Empty in this class; the completion and timeout paths call it with Nothing and an empty
    ''' task.
    ''' </summary>
    Public Overridable Sub HandleSavingAndExporting(ByRef wv As EO.WebBrowser.WebView, ByVal strTask As String, Optional ByVal ClearStaticVariables As Boolean = False)
    End Sub


    Private Function ConvertHtmlFileToDocOrRTF(theHTMLToRtf As HtmlToRtf, inputURL As String, outputFileName As String, outputFormat As SautinSoft.HtmlToRtf.eOutputFormat) As Integer

        Dim strFile As String = inputURL

        Dim strNew As String = "file:///"
        If strFile.StartsWith(strNew) Then
            strFile = strFile.Substring(strNew.Length)
            strFile = Uri.UnescapeDataString(strFile)

            theHTMLToRtf.Serial = serial
            theHTMLToRtf.OutputFormat = outputFormat
            ConvertHtmlFileToDocOrRTF = theHTMLToRtf.ConvertFile(strFile, outputFileName)

            Return ConvertHtmlFileToDocOrRTF
        End If

        theHTMLToRtf.OutputFormat = outputFormat
        ConvertHtmlFileToDocOrRTF = theHTMLToRtf.ConvertFile(inputURL, outputFileName)

    End Function


    ''' <summary>
    ''' Converts the HTML string in e.Argument(1) and writes it to the path in e.Argument(2); an
    ''' empty conversion result counts as failure, and an exception stores its message and leaves at
    ''' once.
    ''' </summary>
    Private Sub ConvertHtmlSelectionToDocOrRTF(e As System.ComponentModel.DoWorkEventArgs, outputFormat As SautinSoft.HtmlToRtf.eOutputFormat)


        Dim theHTMLToRtf As New HtmlToRtf
        theHTMLToRtf.Serial = serial

        Dim ConvertStringoutput As String = ""

        Try
            theHTMLToRtf.OutputFormat = outputFormat
            ConvertStringoutput = theHTMLToRtf.ConvertString(e.Argument(1))
            System.IO.File.WriteAllText(e.Argument(2), ConvertStringoutput)
        Catch ex As Exception
            e.Result = "Error: " & ex.Message
            Exit Sub
        End Try


        If ConvertStringoutput <> "" Then
            e.Result = True
        Else
            e.Result = "ConvertFile returned " & False.ToString
        End If

    End Sub


    ''' <summary>
    ''' Returns the m_dispatcher field as is.
    ''' </summary>
    Public Function GetDispatcher() As System.Windows.Threading.Dispatcher

        GetDispatcher = m_dispatcher

    End Function

    ''' <summary>
    ''' The window comes from the AppInfo's common-windows factory and is owned, sized, given its
    ''' text and shown before it is returned.
    ''' </summary>
    Protected Function CreateStatusWindow(ByVal text As String) As IStatusWindow

        Dim newStatusWindow As IStatusWindow = m_exportManager.AppInfo.m_commonWindows.CreateStatusWindow
        newStatusWindow.Owner = m_ownerWindow
        newStatusWindow.SetDimensions()
        newStatusWindow.SetText(text)
        newStatusWindow.Show()

        Return newStatusWindow

    End Function


    Private Sub timeoutTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timeoutTimer.Tick

        Me.intSecondsLeftForExportingPageToTXT -= 1

        If Me.intSecondsLeftForExportingPageToTXT = 0 Then
            Dim res As System.Windows.MessageBoxResult = System.Windows.MessageBox.Show(Me.m_ownerWindow, "The saving or exporting operation is taking too much time. Cancel it?", "Warning", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question)
            If res = System.Windows.MessageBoxResult.Yes Then
                Me.timeoutTimer.IsEnabled = False
                ' The error text is stored first, because the handler call on the next line reads
                ' the result the same way as after worker completion.
                Me.m_SavingOrConversionResult = "Error: timeout. WebView.GetText didn't return in a reasonable time. Try to refresh the current page or restart your browser."
                Me.HandleSavingAndExporting(Nothing, "")
            End If
            Me.intSecondsLeftForExportingPageToTXT = 10
        End If

    End Sub


    Private Sub exportWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles exportWorker.RunWorkerCompleted

        ' e.Result is Nothing if DoWork matched no task name.
        Me.m_SavingOrConversionResult = e.Result
        HandleSavingAndExporting(Nothing, "")

    End Sub


    ''' <summary>
    ''' Operand order differs by task: page PDF, Word and RTF take the URL in slot 1 and the output
    ''' path in slot 2; page HTML takes the path in slot 1 and the URL in slot 2; page TXT takes the
    ''' path in slot 1 and an object with GetText in slot 2; selection PDF, Word and RTF take the
    ''' HTML in slot 1 and the path in slot 2; selection HTML and TXT take the path in slot 1 and
    ''' the content in slot 2.
    ''' </summary>
    Private Sub exportWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles exportWorker.DoWork

        If e.Argument(0) = "SavePageAsPDFDocument" Then ' save page as PDF
            Dim htmlToPdfConverter As EO.Pdf.HtmlToPdf
            htmlToPdfConverter = New EO.Pdf.HtmlToPdf
            Try
                htmlToPdfConverter.ConvertUrl(e.Argument(1), e.Argument(2))
            Catch ex As Exception
                e.Result = "Error: " & ex.Message
                Exit Sub
            End Try

        ElseIf e.Argument(0) = "SavePageAsMSWordDocument" Then ' save page as mswd
            Dim theHTMLToRtf As New HtmlToRtf
            theHTMLToRtf.Serial = serial
            Dim outputFile As Integer
            Try
                outputFile = ConvertHtmlFileToDocOrRTF(theHTMLToRtf, e.Argument(1), e.Argument(2), HtmlToRtf.eOutputFormat.DOCUMENT_FORMAT)
            Catch ex As Exception
                e.Result = "Error: " & ex.Message
                Exit Sub
            End Try
            ' ConvertFile returns 0 on success; any other code is reported as a generic failure
            ' string.
            If outputFile = 0 Then
                e.Result = True
            Else
                e.Result = "ConvertFile returned " & False.ToString
            End If
            Exit Sub

        ElseIf e.Argument(0) = "ExportPageToRTF" Then ' export page to RTF
            Dim theHTMLToRtf As New HtmlToRtf
            theHTMLToRtf.Serial = serial
            Dim outputFile As Integer
            Try
                outputFile = ConvertHtmlFileToDocOrRTF(theHTMLToRtf, e.Argument(1), e.Argument(2), HtmlToRtf.eOutputFormat.RTF_FORMAT)
            Catch ex As Exception
                e.Result = "Error: " & ex.Message
                Exit Sub
            End Try

            If outputFile = 0 Then
                e.Result = True
            Else
                e.Result = "ConvertFile returned " & False.ToString
            End If
            Exit Sub

        ElseIf e.Argument(0) = "ExportPageToHTML" Then ' saving page as HTML
            Try
                Dim ex As Exception = Nothing
                ' GetUrlSource reports failure through its ByRef exception rather than throwing,
                ' so the exception is rethrown here to reach the shared Catch.
                Dim strSource As String = GetUrlSource(e.Argument(2), ex)
                If ex IsNot Nothing Then Throw ex
                IO.File.WriteAllText(e.Argument(1), strSource)
            Catch ex As Exception
                e.Result = "Error: " & ex.Message
                Exit Sub
            End Try

        ElseIf e.Argument(0) = "ExportPageToTXT" Then ' exporting page to TXT
            Try
                ' Bare line feeds become CRLF pairs, so "a" LF "b" is written as "a" CR LF "b".
                Dim s As String = e.Argument(2).GetText.Replace(ChrW(10), vbCrLf)
                IO.File.WriteAllText(e.Argument(1), s)
            Catch ex As Exception
                e.Result = "Error: " & ex.Message
                Exit Sub
            End Try
            Me.timeoutTimer.IsEnabled = False

        ElseIf e.Argument(0) = "SaveSelectionAsPDFDocument" Then ' SaveHTMLSelectionAsPDFDocument
            Dim htmlToPdfConverter As EO.Pdf.HtmlToPdf
            htmlToPdfConverter = New EO.Pdf.HtmlToPdf
            Try
                htmlToPdfConverter.ConvertHtml(e.Argument(1), e.Argument(2))
            Catch ex As Exception
                e.Result = "Error: " & ex.Message
                Exit Sub
            End Try

        ElseIf e.Argument(0) = "SaveSelectionAsMSWordDocument" Then ' SaveHTMLSelectionAsMSWordDocument
            ConvertHtmlSelectionToDocOrRTF(e, HtmlToRtf.eOutputFormat.DOCUMENT_FORMAT)

        ElseIf e.Argument(0) = "ExportSelectionToRTF" Then ' ExportHTMLSelectionToRTF
            ConvertHtmlSelectionToDocOrRTF(e, HtmlToRtf.eOutputFormat.RTF_FORMAT)

        ElseIf e.Argument(0) = "ExportSelectionToHTML" Or e.Argument(0) = "ExportSelectionToTXT" Then ' exporting selection as html or txt

            Try
                IO.File.WriteAllText(e.Argument(1), e.Argument(2))
                Me.timeoutTimer.IsEnabled = False
            Catch ex As Exception
                e.Result = "Error: " & ex.Message
                Exit Sub
            End Try

        Else
            ' An unknown task name leaves e.Result unset.
            Exit Sub
        End If


        ' Every branch without its own Exit Sub reaches this line.
        e.Result = True

    End Sub

    ''' <summary>
    ''' Raised by CompletedCallback with this instance as the argument.
    ''' </summary>
    Public Event Completed(export As ExportBase)

End Class
