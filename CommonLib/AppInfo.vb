''' <summary>
''' What the exports need to know about the program that hosts them: its name, where it runs from
''' and how it makes its status windows.
''' </summary>
Public Class AppInfo
    Public Name As String = ""
    Public m_exePath As String = ""
    Public ExeDir As String = ""
    Public m_commonWindows As ICommonWindows = Nothing
End Class
