''' <summary>
''' Lets shared code get a status window without knowing its concrete class.
''' </summary>
Public Interface ICommonWindows
    Function CreateStatusWindow() As IStatusWindow
End Interface
