''' <summary>
''' Contract for a status window with a WPF owner that callers show, update with text, resize and
''' close.
''' </summary>
Public Interface IStatusWindow
     Sub SetText(text As String)
     Sub Show()
     Sub Close()
     Sub SetDimensions()
     Property Owner As System.Windows.Window
End Interface
