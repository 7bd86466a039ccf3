' Stand-in for the EO runtime and web engine settings: it keeps what the program sets.

Namespace Base

    Public Class Runtime
        Private Shared ReadOnly m_licenses As New List(Of String)

        Public Shared Property EnableEOWP As Boolean = False

        Public Shared Sub AddLicense(license As String)
            m_licenses.Add(license)
        End Sub
    End Class

End Namespace

Namespace WebEngine

    Public Class EngineOptions
        Private m_proprietaryMediaFormatsAllowed As Boolean = False

        Public Sub AllowProprietaryMediaFormats()
            m_proprietaryMediaFormatsAllowed = True
        End Sub
    End Class

    Public Class Engine
        Private m_running As Boolean = True

        Public Shared ReadOnly Property [Default] As New Engine
        Public ReadOnly Property Options As New EngineOptions

        ''' <summary>
        ''' This stub ignores waitForExit and only clears a flag, whereas EO's Stop shuts the
        ''' browser engine down.
        ''' </summary>
        Public Sub [Stop](waitForExit As Boolean)
            m_running = False
        End Sub
    End Class

End Namespace
