' Stand-in for the licence component VALRETIATools_Licenses. It always refuses: no licence is
' found on this computer, every licence string evaluates as invalid, nothing is saved. There is no
' key, setting or date that changes this.
Public Class VALRETIATools_Licenses

    Public Enum eLicenseForm
        Undefined = 0
        Unknown = 1
        Normal = 2
        Demo = 3
        Subscription = 4
    End Enum

    Public Structure tLicense
        Public LicName As String
        Public LicIndex As Integer
    End Structure

    ''' <summary>Status answered for every tool: 1, licence not found.</summary>
    Private Const LICENSE_NOT_FOUND As Integer = 1
    Private Const NO_LICENSE_TEXT As String = "No licence found"

    Private _ErrorText As String = NO_LICENSE_TEXT
    Private _Form As eLicenseForm = eLicenseForm.Undefined

    ''' <summary>Looks for the computer's licences; none are found.</summary>
    Public Sub ReadAllLicenses(ByVal SEVersion As Integer)
        _ErrorText = NO_LICENSE_TEXT
        _Form = eLicenseForm.Undefined
    End Sub

    ''' <summary>A licence string is never valid here (its form is Unknown); returns the number of licences read, 0.</summary>
    Public Function EvaluateLicenseString(ByVal LicenseText As String, ByVal SEVersion As Integer) As Integer
        _ErrorText = "Invalid licence"
        _Form = eLicenseForm.Unknown
        Return 0
    End Function

    Public Sub ForceSEVersion(ByVal SEVersion As Integer)
    End Sub

    Public Function SaveAllLicenses() As Boolean
        Return False
    End Function

    Public Function TestLicense1(ByVal ToolIndex As Integer, ByVal SEVersion As Integer, ByVal ToolKey As String, ByVal Today As Date) As Integer
        Return LICENSE_NOT_FOUND
    End Function

    Public Function DaysToLicenseEnd(ByVal Today As Date) As Integer
        Return 0
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As tLicense
        Get
            Return New tLicense With {.LicName = ""}
        End Get
    End Property

    Public ReadOnly Property LicenseCount As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property MaxIndex As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property LicenseVersion As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property LicenseFileVersion As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property ValidLicenses As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property LicenseForm As eLicenseForm
        Get
            Return _Form
        End Get
    End Property

    Public ReadOnly Property LicenseFormName As String
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property LicenseErrorText As String
        Get
            Return _ErrorText
        End Get
    End Property

    Public ReadOnly Property LicenseValidFrom As Date
        Get
            Return Date.MinValue
        End Get
    End Property

    Public ReadOnly Property LicenseValidTo As Date
        Get
            Return Date.MinValue
        End Get
    End Property

End Class
