' Stand-in for the maker's VALRETIA.SolidEdge.Basic.SEDimInfo and SEDimTolInfo: the nominal value,
' tolerance class, tolerances and limits of a host dimension as display strings. Values are metres
' and shown in millimetres when asked. In ReadClass mode a hole/shaft class (e.g. "H7", "g6") takes
' its tolerances from the host's classes file: lines "Class;Over;UpTo;Upper;Lower" (millimetres,
' nominal size over Over up to UpTo; ";"/"#" comment lines), e.g. "H7;18;30;0.021;0".
Imports System.Text.RegularExpressions

Namespace VALRETIA.SolidEdge.Basic

    Public Class SEDimInfo
        ''' <summary>Decimals of the displayed value.</summary>
        Public Shared Property ValueDecimals As Integer = 2
        ''' <summary>False drops trailing zeros (and a trailing separator) from every number shown.</summary>
        Public Shared Property ShowTrailingZeros As Boolean = True

        ''' <summary>Nominal value in metres.</summary>
        Public Property Value As Double
        ''' <summary>True shows values in millimetres, False in metres.</summary>
        Public Property UseMillimetres As Boolean

        Public Sub New(ByVal Dimension As Object, ByVal UseMillimetres As Boolean)
            Value = CDbl(Dimension.Value)
            Me.UseMillimetres = UseMillimetres
        End Sub

        Protected ReadOnly Property DisplayFactor As Double
            Get
                Return If(UseMillimetres, 1000, 1)
            End Get
        End Property

        Public ReadOnly Property DimValueDisplayed As String
            Get
                Return FormatValue(Value * DisplayFactor, ValueDecimals)
            End Get
        End Property

        ''' <summary>The number rounded to Decimals in the current culture, e.g. 25.021 with 2 gives "25.02".</summary>
        Protected Shared Function FormatValue(ByVal v As Double, ByVal Decimals As Integer) As String
            Dim s As String = Math.Round(v, Decimals).ToString("F" & Decimals)
            Dim sep As String = Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
            If Not ShowTrailingZeros AndAlso s.Contains(sep) Then s = s.TrimEnd("0"c).TrimEnd(sep.ToCharArray)
            Return s
        End Function
    End Class

    Public Class SEDimTolInfo
        Inherits SEDimInfo

        Public Enum ToleranceClassReadMode
            ReadTolerance
            ReadClass
        End Enum

        ''' <summary>The host's tolerance classes file read in ReadClass mode.</summary>
        Public Shared Property SEClassesFile As String = ""
        ''' <summary>True shows tolerances in the display unit of the value, False as stored (metres).</summary>
        Public Shared Property ProcessUnitTolerances As Boolean = True
        Public Shared Property ToleranceDecimals As Integer = 3
        Public Shared Property LimitDecimals As Integer = 3

        Public Property [Class] As String = ""
        ''' <summary>Deviations from the nominal value in metres.</summary>
        Public Property UpperTolerance As Double
        Public Property LowerTolerance As Double

        Public Sub New(ByVal Dimension As Object, ByVal UseMillimetres As Boolean, ByVal ReadMode As ToleranceClassReadMode)
            MyBase.New(Dimension, UseMillimetres)
            [Class] = If(CStr(Dimension.ToleranceClass), "").Trim
            If ReadMode = ToleranceClassReadMode.ReadClass AndAlso HasHoleShaftClass Then
                ReadClassTolerances()
            Else
                UpperTolerance = CDbl(Dimension.UpperTolerance)
                LowerTolerance = CDbl(Dimension.LowerTolerance)
            End If
        End Sub

        Public ReadOnly Property HasClass As Boolean
            Get
                Return [Class] <> ""
            End Get
        End Property

        ''' <summary>A class of letters and a grade number, e.g. "H7", "js6".</summary>
        Public ReadOnly Property HasHoleShaftClass As Boolean
            Get
                Return Regex.IsMatch([Class], "^[A-Za-z]{1,3}[0-9]{1,2}$")
            End Get
        End Property

        Public ReadOnly Property HasTolerance As Boolean
            Get
                Return UpperTolerance <> 0 OrElse LowerTolerance <> 0
            End Get
        End Property

        Public ReadOnly Property UpperTolString As String
            Get
                Return FormatTolerance(UpperTolerance)
            End Get
        End Property

        Public ReadOnly Property LowerTolString As String
            Get
                Return FormatTolerance(LowerTolerance)
            End Get
        End Property

        Public ReadOnly Property UpperLimitString As String
            Get
                Return FormatValue((Value + UpperTolerance) * DisplayFactor, LimitDecimals)
            End Get
        End Property

        Public ReadOnly Property LowerLimitString As String
            Get
                Return FormatValue((Value + LowerTolerance) * DisplayFactor, LimitDecimals)
            End Get
        End Property

        ''' <summary>"+0.021", "-0.013"; a zero deviation is "0".</summary>
        Private Function FormatTolerance(ByVal t As Double) As String
            If t = 0 Then Return "0"
            Dim v As Double = t * If(ProcessUnitTolerances, DisplayFactor, 1)
            Return If(v > 0, "+", "") & FormatValue(v, ToleranceDecimals)
        End Function

        ''' <summary>Takes the deviations of the class and size range from the classes file; none found leaves 0.</summary>
        Private Sub ReadClassTolerances()
            If SEClassesFile = "" OrElse Not IO.File.Exists(SEClassesFile) Then Return
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim nominal As Double = Value * 1000
            For Each line As String In IO.File.ReadAllLines(SEClassesFile)
                Dim p() As String = line.Split(";"c)
                If p.Length < 5 OrElse line.StartsWith("#") OrElse p(0).Trim <> [Class] Then Continue For
                If nominal > Double.Parse(p(1), inv) AndAlso nominal <= Double.Parse(p(2), inv) Then
                    UpperTolerance = Double.Parse(p(3), inv) / 1000
                    LowerTolerance = Double.Parse(p(4), inv) / 1000
                    Return
                End If
            Next
        End Sub
    End Class

End Namespace
