Imports System.Management

''' <summary>
''' Tells whether a WPF window is the foreground window by comparing its native handle with the one
''' Windows reports, and reads the processor ID and the baseboard serial number through WMI queries
''' that one shared helper runs.
''' </summary>
Public Module SystemTools

    Public Function IsWindowAtForeground(ByVal window As Window) As Boolean
        Return Win32.GetForegroundWindow() = New System.Windows.Interop.WindowInteropHelper(window).Handle
    End Function

    Public Function GetCPUSerial() As String
        Return ReadWmiValue("SELECT ProcessorId FROM Win32_Processor", "ProcessorId")
    End Function

    Public Function GetMotherboardSerial() As String
        Return ReadWmiValue("SELECT SerialNumber FROM Win32_BaseBoard", "SerialNumber")
    End Function

    ''' <summary>
    ''' The property of the first object that the query finds, "" where WMI can't tell.
    ''' </summary>
    Private Function ReadWmiValue(ByVal query As String, ByVal propertyName As String) As String
        Try
            Using searcher As New ManagementObjectSearcher(query)
                ' Objects whose property is null are skipped, so with two processors the second
                ' one's ID is used only if the first reports none.
                For Each obj As ManagementObject In searcher.Get()
                    If obj(propertyName) IsNot Nothing Then
                        Return obj(propertyName).ToString().Trim()
                    End If
                Next
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function

End Module
