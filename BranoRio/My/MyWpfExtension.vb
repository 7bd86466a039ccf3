' Supplies the My namespace members for a WPF project when _MyType is not Empty. Application casts
' the running application, and Computer, User, Log and Windows each come from a
' ThreadSafeObjectProvider that builds the object lazily per thread. MyWindows keeps one field per
' window type, and each property getter runs its field through Create__Instance__, which makes the
' window on first read and returns it afterwards. Assigning Nothing clears the field through
' Dispose__Instance__ so the next read builds a fresh window, and assigning any other window
' throws. A thread-static table of types under construction stops a window's constructor from
' reading its own property.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF Projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider builds its object on the first GetInstance call and hands that same object
        ''' to every later call on the same thread; other threads get their own.
        ''' </summary>
        Private ReadOnly s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private ReadOnly s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private ReadOnly s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Because the MyWindows container also comes from a per-thread provider, window default
        ''' instances are per thread: a window made through My.Windows on one thread is not seen
        ''' from another.
        ''' </summary>
        Private ReadOnly s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        ''' <summary>
        ''' Provides access to WPF application-related data
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' Application.Current is Nothing outside a running WPF application, and CType
                ' passes Nothing through; if Current is of a type other than the project's
                ' Application class, the cast throws InvalidCastException.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' Repeated reads from one thread return the same Computer object.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                ' Same lazy per-thread pattern as Computer; the User object is created on first
                ' read.
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns application log object
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                ' The Log object is likewise created on first read and then reused on that thread.
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to WPF windows defined in this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' First read on a thread creates the MyWindows container; each window inside it is
                ' still built only when its own property is first read.
                Return s_Windows.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Groups every Window type under My.Windows; each window property below creates and
        ''' disposes its window through Create__Instance__ and Dispose__Instance__.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' Per-thread set of window types whose constructors are running; only keys matter, so
            ''' values are stored as Nothing. It stays Nothing on a thread until the first window is
            ''' created there.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' Re-entry guard: while New AboutWindow() runs, its type is in the table;
                        ' if that constructor reads My.Windows.AboutWindow, the field is still
                        ' Nothing, so this branch is reached again and throws instead of recursing
                        ' without end.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' The key is added before construction; Hashtable.Add cannot meet a duplicate
                    ' here because the check above has already thrown for one.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Runs whether the constructor returns or throws, so a failed construction
                        ' leaves no stale key and a later read can try again.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                ' Returns the MyWindows type directly.
                Return GetType(MyWindows)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' Backing field read and written by the property below; it is public but kept out of
            ''' IntelliSense by the attribute.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_AboutWindow As AboutWindow
            Public Property AboutWindow() As AboutWindow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' Storing the result back means the first read creates the window and every
                    ' later read on this thread returns that same window until it is cleared.
                    m_AboutWindow = Create__Instance__(m_AboutWindow)
                    Return m_AboutWindow
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As AboutWindow)
                    ' Assigning the current window, or Nothing when the field is already Nothing,
                    ' returns without change.
                    If value Is m_AboutWindow Then Exit Property
                    If value IsNot Nothing Then
                        ' Only Nothing may be assigned; any other window, even one of the same
                        ' type, is rejected so the default instance cannot be swapped from
                        ' outside.
                        Throw New ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Clears the field so the next read of AboutWindow constructs a new window.
                    Dispose__Instance__(m_AboutWindow)
                End Set
            End Property

            ''' <summary>
            ''' Same create-on-read, clear-by-Nothing pattern as AboutWindow; the field holds the
            ''' default CustomMessageBox.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_CustomMessageBox As CustomMessageBox
            Public Property CustomMessageBox() As CustomMessageBox
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_CustomMessageBox = Create__Instance__(m_CustomMessageBox)
                    Return m_CustomMessageBox
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As CustomMessageBox)
                    If value Is m_CustomMessageBox Then Exit Property
                    If value IsNot Nothing Then
                        Throw New ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_CustomMessageBox)
                End Set
            End Property

            ''' <summary>
            ''' GoogleTranslateWindow default instance, managed exactly like the AboutWindow field
            ''' and property.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_GoogleTranslateWindow As GoogleTranslateWindow
            Public Property GoogleTranslateWindow() As GoogleTranslateWindow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_GoogleTranslateWindow = Create__Instance__(m_GoogleTranslateWindow)
                    Return m_GoogleTranslateWindow
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As GoogleTranslateWindow)
                    If value Is m_GoogleTranslateWindow Then Exit Property
                    If value IsNot Nothing Then
                        Throw New ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_GoogleTranslateWindow)
                End Set
            End Property

            ''' <summary>
            ''' OptionsWindow default instance follows the same pattern; setting the property to
            ''' Nothing drops it so the next read builds a fresh one.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_OptionsWindow As OptionsWindow
            Public Property OptionsWindow() As OptionsWindow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_OptionsWindow = Create__Instance__(m_OptionsWindow)
                    Return m_OptionsWindow
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As OptionsWindow)
                    If value Is m_OptionsWindow Then Exit Property
                    If value IsNot Nothing Then
                        Throw New ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_OptionsWindow)
                End Set
            End Property

            ''' <summary>
            ''' ReferencesWindow default instance; reading the property while it is Nothing
            ''' constructs one on the calling thread.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_ReferencesWindow As ReferencesWindow
            Public Property ReferencesWindow() As ReferencesWindow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_ReferencesWindow = Create__Instance__(m_ReferencesWindow)
                    Return m_ReferencesWindow
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As ReferencesWindow)
                    If value Is m_ReferencesWindow Then Exit Property
                    If value IsNot Nothing Then
                        Throw New ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_ReferencesWindow)
                End Set
            End Property

            ''' <summary>
            ''' ReminderWindow default instance, created on first read and cleared only by assigning
            ''' Nothing.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_ReminderWindow As ReminderWindow
            Public Property ReminderWindow() As ReminderWindow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_ReminderWindow = Create__Instance__(m_ReminderWindow)
                    Return m_ReminderWindow
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As ReminderWindow)
                    If value Is m_ReminderWindow Then Exit Property
                    If value IsNot Nothing Then
                        Throw New ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_ReminderWindow)
                End Set
            End Property

            ''' <summary>
            ''' StatusWindow default instance, same pattern: assigning any non-Nothing window other
            ''' than the current one throws ArgumentException.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_StatusWindow As StatusWindow
            Public Property StatusWindow() As StatusWindow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_StatusWindow = Create__Instance__(m_StatusWindow)
                    Return m_StatusWindow
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As StatusWindow)
                    If value Is m_StatusWindow Then Exit Property
                    If value IsNot Nothing Then
                        Throw New ArgumentException("Property can only be set to Nothing")
                    End If
                    Dispose__Instance__(m_StatusWindow)
                End Set
            End Property

            ''' <summary>
            ''' TranslationWindow default instance, handled like the other window fields.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_TranslationWindow As TranslationWindow
            Public Property TranslationWindow() As TranslationWindow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_TranslationWindow = Create__Instance__(m_TranslationWindow)
                    Return m_TranslationWindow
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As TranslationWindow)
                    If value Is m_TranslationWindow Then Exit Property
                    If value IsNot Nothing Then
                        Throw New ArgumentException("Property can only be set to Nothing")
                    End If
                    ' After this, m_TranslationWindow is Nothing and the next read of
                    ' TranslationWindow creates a new window.
                    Dispose__Instance__(m_TranslationWindow)
                End Set
            End Property

        End Class
    End Module
End Namespace

#End If
