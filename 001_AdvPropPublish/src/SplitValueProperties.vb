Option Explicit On

''' <summary>
''' Writes a value as two custom properties: its number (rounded to ToolOptions\RoundNumbers
''' places) and its unit. The unit is the one configured per unit type, or with UseSEUnits the
''' document's own unit. Values arrive in database units (m, kg, s, m^2, m^3, m/s).
''' </summary>
Module SplitValueProperties

    Private mnRoundDigits As Short
    ''' <summary>Configured unit name and factor from the database unit, keyed "unit type|index".</summary>
    Private ReadOnly mUnits As New Dictionary(Of String, KeyValuePair(Of String, Double))

    Public Sub InitConfiguration(ByRef MyConfig As ClsOptions)
        mnRoundDigits = CShort(MyConfig.GetOption("ToolOptions\RoundNumbers"))
        mUnits.Clear()
    End Sub

    ''' <summary>Registers the unit named in the options for a unit type (Index tells uses of one type apart).</summary>
    Public Sub GetConfiguration(ByRef MyConfig As ClsOptions, ByVal UnitType As Integer, ByVal UnitName As String, ByVal Index As Integer)
        Dim Factor As Double

        Select Case UnitName
            Case "m", "kg", "s", "m^2", "m^3", "m/s" : Factor = 1
            Case "cm" : Factor = 100
            Case "mm", "g", "dm^3", "mm/s" : Factor = 1000
            Case "cm^2" : Factor = 10000
            Case "mm^2", "cm^3" : Factor = 1000000
            Case "mm^3" : Factor = 1000000000
            Case "m/min" : Factor = 60
            Case "mm/min" : Factor = 60000
            Case "min" : Factor = 1 / 60
            Case Else
                g_Logging.WriteLog("CONF", 0, 0, "Unknown unit <" & UnitName & "> for unit type " & UnitType & ", using database unit")
                UnitName = ""
                Factor = 1
        End Select
        mUnits(UnitType & "|" & Index) = New KeyValuePair(Of String, Double)(UnitName, Factor)
        g_Logging.WriteLog("CONF", 0, 0, "Unit type " & UnitType & "/" & Index & ": " & UnitName)
    End Sub

    ''' <summary>
    ''' Number and unit of a value into NumPropName and UomPropName ("" writes no unit). Unit type
    ''' 58 (scalar) has no unit.
    ''' </summary>
    Public Sub SetSplitUnitProperties(ByVal UnitType As Integer, ByVal Value As Double, ByRef oDoc As Object, ByVal oUOM As Object,
                                      ByVal NumPropName As String, ByVal UomPropName As String, ByVal UseSEUnits As Boolean, ByVal Index As Integer)
        Dim dNumber As Double = Value
        Dim sUnit As String = ""
        Dim sText As String

        g_Logging.IndentLog()
        If UnitType = 58 Then
            ' scalar, no unit
        ElseIf UseSEUnits And oUOM IsNot Nothing Then
            sText = CStr(oUOM.FormatUnit(UnitType, Value))
            If sText.Contains(" ") Then
                sUnit = sText.Substring(sText.IndexOf(" "c) + 1)
                sText = sText.Substring(0, sText.IndexOf(" "c))
            End If
            dNumber = Double.Parse(sText, Globalization.CultureInfo.InvariantCulture)
        ElseIf mUnits.ContainsKey(UnitType & "|" & Index) Then
            sUnit = mUnits(UnitType & "|" & Index).Key
            dNumber = Value * mUnits(UnitType & "|" & Index).Value
        End If
        dNumber = CalcRound(dNumber, mnRoundDigits)

        g_Logging.WriteLog("SPLT", 4, "Split " & NumPropName & ": " & dNumber.ToString & " " & sUnit)
        SEPropertyFunctions.SetDocCustomProperty(oDoc, NumPropName, dNumber)
        If UomPropName <> "" Then SEPropertyFunctions.SetDocCustomProperty(oDoc, UomPropName, sUnit)
        g_Logging.UnindentLog()
    End Sub

End Module
