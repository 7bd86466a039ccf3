Public Class CommonWindows
    Implements Common.ICommonWindows

    ''' <summary>
    ''' Each call builds a new StatusWindow. No instance is cached or shared between callers.
    ''' </summary>
    Public Function CreateStatusWindow() As Common.IStatusWindow Implements Common.ICommonWindows.CreateStatusWindow
        Return new StatusWindow()
    End Function

End Class
