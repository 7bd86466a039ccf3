' Shows a modal message window whose caller sets the public m_ fields (title, message, buttons,
' default button, image, auto-close interval) before calling ShowMessage. On load, the message is
' split into text runs and line breaks, the requested buttons are built, focus goes to the default
' button, and an optional timer is started. A button click stores its result and closes the
' window, while the timer closes it through the dispatcher without touching the result. Closing
' stops the timer and sets the wait handle that ShowMessage waits on after ShowDialog returns.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class CustomMessageBox
    Inherits Window

    Private m_btn1Clicked As Boolean = False
    Private m_btn2Clicked As Boolean = False
    ''' <summary>
    ''' Manual-reset handle that ShowMessage resets before showing and Window_Closed sets, so
    ''' WaitOne returns once the window has closed.
    ''' </summary>
    Private m_event As New System.Threading.EventWaitHandle(False, System.Threading.EventResetMode.ManualReset)
    Public m_title As Object = ""
    Public m_message As String = ""
    Public m_buttons As MessageBoxButton = MessageBoxButton.OK
    Public m_defButtons As MessageBoxResult = MessageBoxResult.OK
    Private m_result As MessageBoxResult
    Public m_imageSource As ImageSource = ImageTools.GetResourceBitmapImage("glob-01.png")
    ''' <summary>
    ''' Auto-close delay in milliseconds, used as the timer interval; zero or less leaves the window
    ''' open until a button closes it.
    ''' </summary>
    Public m_timeInterval As Integer = 0
    Private m_timer As New System.Timers.Timer
    Private m_btnOK As Button
    Private m_btnCancel As Button
    Private m_btnYes As Button
    Private m_btnNo As Button

    Private Sub Window_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        m_timer.Enabled = False
        m_event.Set()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' The marker looked for is the two literal characters backslash and n, because Visual
        ' Basic strings have no escapes. For "ab\ncd" the loop adds Run "ab" and keeps "\ncd",
        ' then a LineBreak and keeps "cd", then adds "cd" as plain text.
        TextBlockMessage.Text = ""

        ' Parse message for "\n" and insert appropriate elements
        While m_message <> ""
            If m_message.Contains("\n") Then
                Dim index As Integer = m_message.IndexOf("\n")
                Dim leftSubstr As System.Windows.Documents.Inline
                If index = 0 Then
                    leftSubstr = new System.Windows.Documents.LineBreak()
                    ' Drops the two marker characters after emitting the line break.
                    m_message = m_message.Substring(2)
                Else
                    leftSubstr = new System.Windows.Documents.Run(m_message.Substring(0, index))
                    ' Keeps the marker at the front so the next pass turns it into a LineBreak.
                    m_message = m_message.Substring(index)
                End If
                TextBlockMessage.Inlines.Add(leftSubstr)
            Else
                TextBlockMessage.Inlines.Add(m_message)
                m_message = ""
            End If
        End While

        imgMain.Source = m_imageSource

        Me.Title = m_title

        ' The four MessageBoxButton values each map to their own set of buttons, added to
        ' panelButtons from left to right.
        If m_buttons = MessageBoxButton.OK Then
            CreateOKButton()
        Else If m_buttons = MessageBoxButton.OKCancel Then
            CreateOKButton()
            CreateCancelButton()
        Else If m_buttons = MessageBoxButton.YesNo Then
            CreateYesButton()
            CreateNoButton()
        Else If m_buttons = MessageBoxButton.YesNoCancel Then
            CreateYesButton()
            CreateNoButton()
            CreateCancelButton()
        End If

        ' Focus moves only if the default button exists in the chosen set, so a default of Cancel
        ' with OK-only buttons leaves focus unchanged.
        If m_defButtons = MessageBoxResult.OK Then
            If m_btnOK IsNot Nothing Then
                m_btnOK.Focus()
            End If
        End If
        If m_defButtons = MessageBoxResult.Yes Then
            If m_btnYes IsNot Nothing Then
                m_btnYes.Focus()
            End If
        End If
        If m_defButtons = MessageBoxResult.No Then
            If m_btnNo IsNot Nothing Then
                m_btnNo.Focus()
            End If
        End If
        If m_defButtons = MessageBoxResult.Cancel Then
            If m_btnCancel IsNot Nothing Then
                m_btnCancel.Focus()
            End If
        End If

        ' Elapsed is raised on a worker thread, so TimerElapsed must marshal the close back to the
        ' window's dispatcher.
        If m_timeInterval > 0 Then
            AddHandler m_timer.Elapsed, AddressOf TimerElapsed
            m_timer.Interval = m_timeInterval
            m_timer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Builds a button with the shared margin, padding and minimum width, and wires its Click to
    ''' the given result handler.
    ''' </summary>
    Private Function CreateButton(ByVal text As String, ByVal handler As RoutedEventHandler) As Button
        Dim button As New Button

        button.Content = text
        button.Margin = New Thickness(8, 5, 8, 15)
        button.Padding = New Thickness(5, 2, 5, 2)
        button.MinWidth = 60
        AddHandler button.Click, handler

        Return button
    End Function

    Private Sub CreateOKButton()
        m_btnOk = CreateButton("OK", AddressOf btnOk_Click)
        panelButtons.Children.Add(m_btnOK)
    End Sub

    Private Sub CreateCancelButton()
        m_btnCancel = CreateButton("Cancel", AddressOf btnCancel_Click)
        panelButtons.Children.Add(m_btnCancel)
    End Sub

    Private Sub CreateYesButton()
        m_btnYes = CreateButton("Yes", AddressOf btnYes_Click)
        panelButtons.Children.Add(m_btnYes)
    End Sub

    Private Sub CreateNoButton()
        m_btnNo = CreateButton("No", AddressOf btnNo_Click)
        panelButtons.Children.Add(m_btnNo)
    End Sub

    ''' <summary>
    ''' ShowDialog blocks until the window closes; the wait then confirms Window_Closed ran before
    ''' the stored result is returned.
    ''' </summary>
    Public Function ShowMessage() As MsgBoxResult
        m_event.Reset()
        ShowDialog()
        m_event.WaitOne()

        Return m_result
    End Function

    Public Class ThreadParam
        Public m_str As String = ""
        Public m_dispatcher As System.Windows.Threading.Dispatcher = Nothing
    End Class

    ''' <summary>
    ''' Queues ThreadForWindow2 on the supplied dispatcher at SystemIdle priority, passing the same
    ''' parameter object.
    ''' </summary>
    Private Shared Sub ThreadForWindow(ByVal param As ThreadParam)
        Dim threadDispatcher As System.Windows.Threading.Dispatcher = param.m_dispatcher
        Dim threadStart As New System.Threading.ParameterizedThreadStart(AddressOf ThreadForWindow2)
        threadDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.SystemIdle, threadStart, param)
    End Sub

    Private Shared Sub ThreadForWindow2(ByVal param As ThreadParam)
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        m_result = MessageBoxResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        m_result = MessageBoxResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnYes_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        m_result = MessageBoxResult.Yes
        Me.Close()
    End Sub

    Private Sub btnNo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        m_result = MessageBoxResult.No
        Me.Close()
    End Sub

    ''' <summary>
    ''' Disabling first stops the repeating timer from firing again. Close is invoked on the UI
    ''' thread, and m_result keeps whatever value it already held.
    ''' </summary>
    Private Sub TimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        m_timer.Enabled = False
        Dispatcher.BeginInvoke(New System.Threading.ThreadStart(AddressOf Close))
    End Sub
End Class
