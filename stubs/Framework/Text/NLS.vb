' Stand-in for the maker's VALRETIA.Framework.Text.NLS: language texts read from the file
' <AppName>_lan_<culture>.txt in LangFilePath. A line is "Key=Value"; lines starting with ";" or
' "#" and lines without "=" are skipped; "\n" in a value is a line feed; parameters replace
' {0}, {1}, ... Error codes: 1 key missing, 2 substitution failed, 3 value is not a number.
Imports System.Globalization

Namespace VALRETIA.Framework.Text

    Public Class NLS
        Private _Texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private _Language As String = ""

        Public Property AppName As String = ""
        Public Property LangFilePath As String = ""
        Public Property LastError As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal AppName As String, ByVal Culture As String, ByVal LangFilePath As String)
            Me.AppName = AppName
            Me.LangFilePath = LangFilePath
            Language = Culture
        End Sub

        ''' <summary>Full name of the language file of AppName and the current language.</summary>
        Public ReadOnly Property LangFileName As String
            Get
                Return IO.Path.Combine(LangFilePath, AppName & "_lan_" & _Language & ".txt")
            End Get
        End Property

        ''' <summary>Setting it loads that language's file; LastError tells why it failed, and then the
        ''' product's default language (de-DE) is loaded instead where it has a file.</summary>
        Public Property Language As String
            Get
                Return _Language
            End Get
            Set(value As String)
                _Language = value
                LastError = ""
                If LoadTexts() Then Return
                LastError = "Language file not found: " & LangFileName
                _Language = DEFAULT_LANGUAGE
                If Not LoadTexts() Then _Language = value
            End Set
        End Property

        Private Const DEFAULT_LANGUAGE As String = "de-DE"

        Private Function LoadTexts() As Boolean
            Dim texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Try
                For Each line As String In IO.File.ReadAllLines(LangFileName, System.Text.Encoding.UTF8)
                    Dim pos As Integer = line.IndexOf("="c)
                    If pos <= 0 OrElse line.StartsWith(";") OrElse line.StartsWith("#") Then Continue For
                    texts(line.Substring(0, pos).Trim) = line.Substring(pos + 1).Replace("\n", vbLf)
                Next
                _Texts = texts
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function GetNLString(ByVal Key As String, ByRef ErrorCode As Integer, ByVal ParamArray Parameters() As Object) As String
            ErrorCode = 0
            Dim value As String = Nothing
            If Not _Texts.TryGetValue(Key, value) Then
                ErrorCode = 1
                Return Key
            End If
            If Parameters Is Nothing OrElse Parameters.Length = 0 Then Return value
            Try
                Return String.Format(CultureInfo.CurrentCulture, value, Parameters)
            Catch ex As FormatException
                ErrorCode = 2
                Return value
            End Try
        End Function

        Public Function GetNLString(ByVal Key As String, ByVal ParamArray Parameters() As Object) As String
            Dim err As Integer
            Return GetNLString(Key, err, Parameters)
        End Function

        Public Function GetNLInt(ByVal Key As String, ByRef ErrorCode As Integer) As Integer
            Dim result As Integer
            Dim text As String = GetNLString(Key, ErrorCode)
            If ErrorCode = 0 AndAlso Not Integer.TryParse(text.Trim, result) Then ErrorCode = 3
            Return result
        End Function
    End Class

End Namespace
