' Stand-in for the CAD host's install data (SolidEdgeInstallData_VALRETIA). The settings
' CADHOST_VERSION (major version, default 107) and CADHOST_LANGUAGEID (LCID, default 1033),
' read from the environment, decide what the host reports.
Namespace SolidEdgeInstallData_VALRETIA

    Public Interface SEInstallData
        Function GetMajorVersion() As Integer
        Function GetLanguageID() As Integer
    End Interface

    Public Class SEInstallDataClass
        Implements SEInstallData

        Public Function GetMajorVersion() As Integer Implements SEInstallData.GetMajorVersion
            Return HostSettings.MajorVersion
        End Function

        Public Function GetLanguageID() As Integer Implements SEInstallData.GetLanguageID
            Return HostSettings.LanguageID
        End Function
    End Class

    ''' <summary>The stand-in's settings, read from environment variables.</summary>
    Public Module HostSettings
        Public ReadOnly Property MajorVersion As Integer
            Get
                Dim v As String = Environment.GetEnvironmentVariable("CADHOST_VERSION")
                Return If(String.IsNullOrEmpty(v), 107, CInt(v))
            End Get
        End Property

        Public ReadOnly Property LanguageID As Integer
            Get
                Dim v As String = Environment.GetEnvironmentVariable("CADHOST_LANGUAGEID")
                Return If(String.IsNullOrEmpty(v), 1033, CInt(v))
            End Get
        End Property
    End Module

End Namespace
