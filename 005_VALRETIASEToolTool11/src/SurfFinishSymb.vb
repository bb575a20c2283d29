Imports System.Text.RegularExpressions
Imports System.Globalization
Imports SolidEdgeConstants_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA

''' <summary>
''' Holds the values of one surface finish symbol, filled either from a drawing symbol (ReadValues)
''' or from typed text (GetSymbolFromString). Sorting uses CompareTo, and equality uses the =
''' operator and Key.
''' </summary>
Public Class SurfFinishSymb
    Implements IComparable
    Public Property PlaceholderKey As String

    ''' <summary>
    ''' Only ReadValues sets this, and only when every read succeeded. While it is False, Key is
    ''' empty and = returns False, even when an instance is compared with itself. Symbols built by
    ''' GetSymbolFromString stay False.
    ''' </summary>
    Private _ValidSymbol As Boolean = False
    Private _isPlaceholder As Boolean = False
    Private _SurfaceFinishSymbol As SolidEdgeConstants_VALRETIA.DimSurfTextureSymTypeConstants = DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialAllowed
    Private _SurfaceLaySymbol As SolidEdgeConstants_VALRETIA.DimSurfTextureLaySymTypeConstants = DimSurfTextureLaySymTypeConstants.DimSurfTextureLaySymTypeLessThan
    Private _IsCompact As Boolean
    ''' <summary>
    ''' Placeholder detection in ReadValues and all of CompareTo handle only version 4. CompareTo
    ''' throws NotImplementedException for any other value.
    ''' </summary>
    Private _ISOVersion As Integer = 4
    ''' <summary>
    ''' Empty until ReadValues or GetSymbolFromString runs, so CompareTo ranks an unread symbol
    ''' after Ra and Rz.
    ''' </summary>
    Private _RoughnessMeasureType As String = ""
    Private _RoughnessValue As Double
    Private _SamplingLength As String = ""
    Private _RoughnessWidthCutOff As String = ""
    Private _ProductionMethod As String = ""
    Private _MaximumRoughnessValue As String = ""
    Private _MinimumRoughnessValue As String = ""
    Private _MachiningAllowance As String = ""

    Public Property SurfaceFinishSymbol As SolidEdgeConstants_VALRETIA.DimSurfTextureSymTypeConstants
        Get
            Return _SurfaceFinishSymbol
        End Get
        Set(value As SolidEdgeConstants_VALRETIA.DimSurfTextureSymTypeConstants)
            _SurfaceFinishSymbol = value
        End Set
    End Property


    Public Property SurfaceLaySymbol As SolidEdgeConstants_VALRETIA.DimSurfTextureLaySymTypeConstants
        Get
            Return _SurfaceLaySymbol
        End Get
        Set(value As SolidEdgeConstants_VALRETIA.DimSurfTextureLaySymTypeConstants)
            _SurfaceLaySymbol = value
        End Set
    End Property
    Public Property IsCompact As Boolean
        Get
            Return _IsCompact
        End Get
        Set(value As Boolean)
            _IsCompact = value
        End Set
    End Property

    Public Property ISOVersion As Integer
        Get
            Return _ISOVersion
        End Get
        Set(value As Integer)
            _ISOVersion = value
        End Set
    End Property

    Public Property RoughnessMeasureType As String
        Get
            Return _RoughnessMeasureType
        End Get
        Set(value As String)
            _RoughnessMeasureType = value
        End Set
    End Property

    Public Property RoughnessValue As Double
        Get
            Return _RoughnessValue
        End Get
        Set(value As Double)
            _RoughnessValue = value
        End Set
    End Property

    Public Property SamplingLength As String
        Get
            Return _SamplingLength
        End Get
        Set(value As String)
            _SamplingLength = value
        End Set
    End Property

    Public Property RoughnessWidthCutOff As String
        Get
            Return _RoughnessWidthCutOff
        End Get
        Set(value As String)
            _RoughnessWidthCutOff = value
        End Set
    End Property

    Public Property ProductionMethod As String
        Get
            Return _ProductionMethod
        End Get
        Set(value As String)
            _ProductionMethod = value
        End Set
    End Property

    Public Property MaximumRoughnessValue As String
        Get
            Return _MaximumRoughnessValue
        End Get
        Set(value As String)
            _MaximumRoughnessValue = value
        End Set
    End Property

    Public Property MinimumRoughnessValue As String
        Get
            Return _MinimumRoughnessValue
        End Get
        Set(value As String)
            _MinimumRoughnessValue = value
        End Set
    End Property

    Public Property MachiningAllowance As String
        Get
            Return _MachiningAllowance
        End Get
        Set(value As String)
            _MachiningAllowance = value
        End Set
    End Property

    Public ReadOnly Property Key As String
        Get

            If Me._ValidSymbol Then
                ' The key joins the same nine fields that = compares, with the enum values as
                ' numbers and no separator between fields. For example, method "ab" with an empty
                ' maximum gives the same key as method "a" with maximum "b". RoughnessValue,
                ' RoughnessMeasureType and IsCompact are not part of it. Keep this field list in
                ' step with the = operator.
                Return CInt(SurfaceFinishSymbol).ToString + Me._ProductionMethod + Me._MaximumRoughnessValue + Me._MinimumRoughnessValue +
                 Me._MachiningAllowance + CInt(Me._SurfaceLaySymbol).ToString + Me._RoughnessWidthCutOff + Me._SamplingLength + Me._PlaceholderKey
            Else
                Return ""
            End If

        End Get
    End Property

    Public ReadOnly Property IsPlaceholder As Boolean
        Get
            Return Me._isPlaceholder
        End Get
    End Property

    ''' <summary>
    ''' Both operands are dereferenced, so Nothing on either side throws NullReferenceException. Two
    ''' symbols are equal only when both are valid and all nine Key fields match.
    ''' </summary>
    Public Shared Operator =(ByVal val1 As SurfFinishSymb, ByVal Val2 As SurfFinishSymb)

        If val1._ValidSymbol And Val2._ValidSymbol Then
            If val1._SurfaceFinishSymbol = Val2._SurfaceFinishSymbol And val1._ProductionMethod = Val2._ProductionMethod And val1._SamplingLength = Val2._SamplingLength And
                val1._RoughnessWidthCutOff = Val2._RoughnessWidthCutOff And val1._SurfaceLaySymbol = Val2._SurfaceLaySymbol And
                val1._MachiningAllowance = Val2._MachiningAllowance And val1._MaximumRoughnessValue = Val2._MaximumRoughnessValue And
                val1._MinimumRoughnessValue = Val2._MinimumRoughnessValue And val1._PlaceholderKey = Val2._PlaceholderKey Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Operator

    Public Shared Operator <>(ByVal val1 As SurfFinishSymb, ByVal Val2 As SurfFinishSymb)
        Return Not val1 = Val2
    End Operator

    Public Overloads Shared Operator >(ByVal val1 As SurfFinishSymb, ByVal Val2 As SurfFinishSymb)
        Throw New NotImplementedException
    End Operator

    Public Overloads Shared Operator <(ByVal val1 As SurfFinishSymb, ByVal Val2 As SurfFinishSymb)
        Throw New NotImplementedException
    End Operator

    Public Overrides Function ToString() As String
        Return Me.Key
    End Function

    ''' <summary>
    ''' Extract the symbols ek values
    ''' </summary>
    ''' <param name="SESymbol"></param>

    Public Sub ReadValues(ByVal SESymbol As SolidEdgeFrameworkSupport_VALRETIA.SurfaceFinishSymbol)
        ' The whole read sits in one Try with an empty Catch. A failing host property leaves the
        ' fields read so far in place and the symbol invalid.
        Dim RoughnessValueString As String
        With SESymbol
            Try
                Me._SurfaceFinishSymbol = .SurfaceFinishSymbol
                Me._SurfaceLaySymbol = .SurfaceLaySymbol
                ' A property returning Nothing keeps the previous value, which is "" for a new
                ' instance, so these fields never hold Nothing.
                If .SamplingLength IsNot Nothing Then Me._SamplingLength = .SamplingLength
                If .RoughnessWidthCutOff IsNot Nothing Then Me._RoughnessWidthCutOff = .RoughnessWidthCutOff
                If .ProductionMethod IsNot Nothing Then Me._ProductionMethod = .ProductionMethod
                If .MaximumRoughnessValue IsNot Nothing Then Me._MaximumRoughnessValue = .MaximumRoughnessValue
                If .MinimumRoughnessValue IsNot Nothing Then Me._MinimumRoughnessValue = .MinimumRoughnessValue

                ' Reset first so a reused instance does not keep the key of an earlier symbol.
                Me._PlaceholderKey = ""
                Me._isPlaceholder = False

                If Me._ISOVersion = 4 Then


                    ' An unfilled basic or material-allowed symbol counts as a placeholder with no
                    ' key letter. MachiningAllowance is read only after this test and plays no
                    ' part in it.
                    If _
                        Me._SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialAllowed Or
                        Me._SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOBasic Then
                        If Me._SamplingLength = String.Empty And
                                Me._RoughnessWidthCutOff = String.Empty And
                                Me._ProductionMethod = String.Empty And
                                Me._MaximumRoughnessValue = String.Empty And
                                Me._MinimumRoughnessValue = String.Empty Then
                            Me._isPlaceholder = True
                        End If
                    ElseIf _
                    Me._SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval Then
                        ' A material-removal symbol is a placeholder only when its requirement
                        ' text trims to exactly one character and the method and roughness limit
                        ' fields are empty.
                        If Me._ProductionMethod = String.Empty And
                                Me._MaximumRoughnessValue = String.Empty And
                                Me._MinimumRoughnessValue = String.Empty And
                                .Requirements.Trim.Length = 1 Then
                            Dim KeyLetter As Char = .Requirements.Trim.Substring(0, 1)
                            ' "b" becomes key "b" and a placeholder. "B" or "3" sets the key to
                            ' "?", but IsPlaceholder stays False.
                            If Char.IsLower(KeyLetter) And Char.IsLetter(KeyLetter) Then
                                Me._PlaceholderKey = KeyLetter.ToString
                                Me._isPlaceholder = True
                            Else
                                Me._PlaceholderKey = "?"
                            End If
                        End If
                    End If
                End If
                If .MachiningAllowance IsNot Nothing Then Me._MachiningAllowance = .MachiningAllowance
                Me.IsCompact = .CompressSymbolSize

                ' A cut-off value without a sampling length is moved over, so the roughness parse
                ' below only needs to look at SamplingLength.
                If _
                Me._RoughnessWidthCutOff <> "" And
                Me._SamplingLength = "" Then
                    ' 21.09.2012 der Fall existiert, muss nun umbenannt werden
                    Me._SamplingLength = Me._RoughnessWidthCutOff
                    Me._RoughnessWidthCutOff = ""
                End If
                RoughnessValueString = ""
                ' "Ra3,2" becomes "Ra 3,2" with RoughnessValue 3.2. This path uses one space and
                ' GetSymbolFromString uses two, so the same roughness gives different text.
                ' Without a match, RoughnessMeasureType receives the whole sampling text and
                ' CompareTo ranks it after Ra and Rz.
                If Me.GetRoughnessFromString(Me._SamplingLength, Me._RoughnessMeasureType, RoughnessValueString,
                                             Me._RoughnessValue) Then
                    Me._SamplingLength = _RoughnessMeasureType & " " & RoughnessValueString
                End If

                Me._ValidSymbol = True
            Catch ex As Exception
            End Try
        End With

    End Sub

    ''' <summary>
    ''' Read values from a String.  Differences to se quite big as they are reduced to human readable and understandable information 
    ''' Not in any way designed to recreate the surface symbol
    ''' </summary>
    ''' <param name="SymbolText"></param>
    Public Sub GetSymbolFromString(SymbolText As String)
        ' The expected text is "(id)roughness/second line;method/second line", with id 1 to 3. For
        ' example, "(2)Ra 3,2;ground" gives material removal, Ra, RoughnessValue 3.2,
        ' SamplingLength "Ra  3,2" and ProductionMethod "ground".
        Dim RoughnessValue As Double
        Dim RoughnessName As String = ""
        Dim RoughnessValueString As String = ""

        ' SamplingLength and SurfaceFinishSymbol are not cleared here. Every branch below assigns
        ' SamplingLength.
        Me._MaximumRoughnessValue = ""
        Me._MinimumRoughnessValue = ""
        Me._MachiningAllowance = ""
        Me._RoughnessWidthCutOff = ""
        Me._ProductionMethod = ""
        Me._SurfaceLaySymbol = DimSurfTextureLaySymTypeConstants.DimSurfTextureLaySymTypeLessThan
        Me._RoughnessMeasureType = ""
        Me._RoughnessValue = 0.0

        ' (1) = Material removal prohibited
        ' (2) = Material removal required
        ' (3) = Previous production state
        Dim SymbolId As Integer = Me.GetSymbolIdFromString(SymbolText, RoughnessName)
        If SymbolId > 0 Then
            ' The pattern accepts several digits, so "(12)" gives 12, which no Case handles. The
            ' symbol type then keeps its earlier value, which is material allowed on a new
            ' instance.
            Select Case SymbolId
                Case 1
                    Me._SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISONonavailable
                Case 2
                    Me._SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOMaterialRemoval
                Case 3
                    Me._SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOPreviousProductionState
            End Select
            Dim SymbolParts = RoughnessName.Split(";")
            If SymbolParts.Count > 0 Then
                Dim RoughnessSamplingParts = SymbolParts(0).Split("/")
                If RoughnessSamplingParts.Length > 0 Then
                    If Me.GetRoughnessFromString(RoughnessSamplingParts(0), RoughnessName, RoughnessValueString, RoughnessValue) Then
                        Me._RoughnessMeasureType = RoughnessName
                        Me._RoughnessValue = RoughnessValue
                        Me._SamplingLength = RoughnessName & "  " & RoughnessValueString
                    Else
                        Me._SamplingLength = RoughnessSamplingParts(0)
                    End If
                End If
                If RoughnessSamplingParts.Length > 1 Then
                    ' Only the part after the first "/" is kept as a second line, and further "/"
                    ' parts are dropped. "Ra 3,2/ls 0,8" gives "Ra  3,2", CR, "ls 0,8".
                    Me._SamplingLength += vbCr + RoughnessSamplingParts(1)
                End If
            End If
            If SymbolParts.Count > 1 Then
                ' Each "/" in the method becomes a line break. Anything after a second ";" is
                ' dropped.
                Me._ProductionMethod = SymbolParts(1).Replace("/", vbCr)
            End If

        Else
            If SymbolText.ToLower = "previous production state" Then
                'Symbol found
                Me._SamplingLength = ""
                Me._ProductionMethod = ""
                Me._SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOPreviousProductionState
            Else
                Me._SurfaceFinishSymbol = DimSurfTextureSymTypeConstants.DimSurfTextureSymTypeISOPreviousProductionState
                ' Without an id, the text is split on single spaces: the first token is the
                ' roughness, the second is the method, and the rest is ignored. Name and value
                ' must be written together. "Rz6,3 milled" gives Rz 6.3 and method "milled", while
                ' "Rz 6,3 milled" gives SamplingLength "Rz" and method "6,3".
                Dim RoughnessSamplingParts = SymbolText.Split(" ")
                If Me.GetRoughnessFromString(RoughnessSamplingParts(0), RoughnessName, RoughnessValueString, RoughnessValue) Then
                    Me._RoughnessMeasureType = RoughnessName
                    Me._RoughnessValue = RoughnessValue
                    Me._SamplingLength = RoughnessName & "  " & RoughnessValueString
                Else
                    Me._SamplingLength = RoughnessSamplingParts(0)
                End If
                If RoughnessSamplingParts.Length > 1 Then
                    Me._ProductionMethod = RoughnessSamplingParts(1).Replace("/", vbCr)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Read a Key and Value pair and extract the final placeholder replacement string.
    ''' Note: This is just useful for the Text Input function that sets all placeholders.
    ''' By throwing the Value , on instance of SurfaceFinishSymbol will be created "on the fly"
    ''' </summary>
    ''' <param name="PlaceholderTexts">List of Key and Value Placeholder equality strings from Text Input</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSymbolsForPlaceholders(ByVal PlaceholderTexts As List(Of String)) As List(Of SurfFinishSymb)
        ' Nothing in gives Nothing out, while an empty list gives an empty list, and blank entries
        ' are skipped. The id bracket must follow the key bracket directly: "(a)(2)Ra 1,6" gives
        ' key "a", material removal and Ra 1.6. With a space between the brackets the id is not
        ' found, because its pattern is anchored at the start.
        Dim FoundPlaceholders As New List(Of SurfFinishSymb)
        If PlaceholderTexts Is Nothing Then Return Nothing
        For Each Placeholderstr As String In PlaceholderTexts
            Placeholderstr = Placeholderstr.Trim

            If Not String.IsNullOrEmpty(Placeholderstr) Then
                Dim KeyText As String
                Dim PlaceholderSymbol As New SurfFinishSymb
                Dim SymbolText As String = ""
                KeyText = PlaceholderSymbol.GetSymbolPlaceholderFromString(Placeholderstr, SymbolText)
                PlaceholderSymbol.GetSymbolFromString(SymbolText)
                PlaceholderSymbol.PlaceholderKey = KeyText
                FoundPlaceholders.Add(PlaceholderSymbol)
            End If
        Next
        Return FoundPlaceholders
    End Function

#Region "IComperable For Sorting"
    ''' <summary>
    ''' Ra symbols come first, then Rz, then everything else. Within Ra or Rz the order is by value
    ''' ascending, and the rest are ordered by SamplingLength text. Names with "max", such as
    ''' "Ramax", fall into the last group. An argument that is not a SurfFinishSymb, including
    ''' Nothing, throws InvalidCastException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If TypeOf (obj) Is SurfFinishSymb Then
            If Me._ISOVersion = 4 Then
                Dim OtherSymbol As SurfFinishSymb = CType(obj, SurfFinishSymb)
                If Me.RoughnessMeasureType.Equals("Ra") Then
                    If OtherSymbol.RoughnessMeasureType.Equals("Ra") Then
                        If Me.RoughnessValue > OtherSymbol.RoughnessValue Then Return 1
                        If Me.RoughnessValue < OtherSymbol.RoughnessValue Then Return -1
                        Return 0
                    Else
                        Return -1
                    End If
                ElseIf Me.RoughnessMeasureType.Equals("Rz") Then
                    If OtherSymbol.RoughnessMeasureType.Equals("Ra") Then
                        Return 1
                    ElseIf OtherSymbol.RoughnessMeasureType.Equals("Rz") Then
                        If Me.RoughnessValue > OtherSymbol.RoughnessValue Then Return 1
                        If Me.RoughnessValue < OtherSymbol.RoughnessValue Then Return -1
                        Return 0
                    Else
                        Return -1
                    End If
                Else
                    If OtherSymbol.RoughnessMeasureType.Equals("Ra") Or OtherSymbol.RoughnessMeasureType.Equals("Rz") Then
                        Return 1
                    Else
                        ' String.Compare uses the current culture, so the order within this group
                        ' can differ between systems.
                        Return String.Compare(Me.SamplingLength, OtherSymbol.SamplingLength)
                    End If
                End If


            Else
                Throw New NotImplementedException
            End If
        Else
            Throw New InvalidCastException("Object has wrong type, SurfFinishSymb expected")
        End If
    End Function

#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Read just the start of a string to find if it contains a Placeholder key ([a-z]) and return that
    ''' plus pass a pointer to the remaining string
    ''' </summary>
    ''' <param name="InpString">The input string</param>
    ''' <param name="OutRemaining">The remaining string</param>
    ''' <returns>The Placeholder key string</returns>
    ''' <remarks>The String is only considered a placeholder if at least one letter is found
    ''' otherwise the string is assumed not to start with a Placeholder key and returned empty</remarks>
    Private Function GetSymbolPlaceholderFromString(ByVal InpString As String, ByRef OutRemaining As String) As String
        ' This matches only "(x)" with one lowercase a to z letter, "()" or "( )" at the very
        ' start. The last two consume the bracket and return an empty key. Uppercase letters and
        ' digits do not match, so an id bracket such as "(2)" is left for GetSymbolIdFromString.
        Const RegLookPH As String = "^\(([a-z ]?)\)"
        Dim m As Match
        m = Regex.Match(InpString, RegLookPH)
        If m.Success Then
            OutRemaining = InpString.Substring(m.Groups(0).Length)
            Return m.Groups(1).Value.Trim
        Else
            OutRemaining = InpString
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Look for a Roughness name and value in format: 9 digits or 9 digits + , + 9 digits,
    ''' but not followed by another  , + digit. ( = not a Path)
    ''' </summary>
    ''' <param name="RString">The String to be checked</param>
    ''' <param name="RName">The name found, or "" if not found</param>
    ''' <param name="RValueString">Value String as found</param>
    ''' <param name="RValue">Numeric Value (Culture and Format independent), or 0.00 if not found</param>
    ''' <returns>True if found, False if not.  If false the output parameters might not be empty</returns>
    ''' <remarks></remarks>
    Private Function GetRoughnessFromString(RString As String, ByRef RName As String, ByRef RValueString As String, ByRef RValue As Double) As Boolean
        ' String is expected starting with a name and followed by delimiter then the value
        Const REG_EX_ROUGHNESS As String = "^(Ra|Rz|N)(max)?(\s*[0-9]+[,.]?[0-9]*)"

        ' Only the start is anchored, and letter case matters. "Rz12,5 ground" yields Rz and 12.5,
        ' while "ra3" does not match. At most one decimal separator is read.
        Dim m As Match = Regex.Match(RString, REG_EX_ROUGHNESS)
        ' We expect the first two Capture Groups to have a name and value
        If m.Success Then
            RName = m.Groups(1).Value + m.Groups(2).Value
            RValueString = m.Groups(3).Value.Trim
            ' The comma becomes a dot before an invariant parse, so "3,2" and "3.2" both give 3.2
            ' under any system culture. RValueString keeps the separator as typed.
            Dim AmericanFormatValue = m.Groups(3).Value.Replace(",", ".")
            Dim ParsedValue As Double

            If Double.TryParse(AmericanFormatValue, NumberStyles.Number, CultureInfo.InvariantCulture, ParsedValue) Then
                RValue = ParsedValue
                Return True
            Else
                RValue = 0.0
                Return False
            End If
        Else
            RValue = 0.0
            RValueString = ""
            ' On no match RName gets the whole input, so callers passing their own fields by
            ' reference receive that text.
            RName = RString
            Return False
        End If
    End Function
    ''' <summary>
    ''' Read the string and get the numeric value from the Closed Round Bracket, e.g. "(2)"
    ''' </summary>
    ''' <param name="InpString">The input string</param>
    ''' <param name="OutRemaining">The rest of the string</param>
    ''' <returns>The numeric value found as an integer, or -1 if not found</returns>
    ''' <remarks></remarks>
    Private Function GetSymbolIdFromString(ByVal InpString As String, ByRef OutRemaining As String) As Integer
        Const RegGrab As String = "^\(([123]+)\)"
        Dim m As Match = Regex.Match(InpString, RegGrab)
        If m.Success Then
            OutRemaining = InpString.Substring(m.Groups(0).Length)
            ' A long digit run such as "(1111111111111)" overflows CInt and throws
            ' OverflowException, which GetSymbolFromString does not catch.
            Return CInt(m.Groups(1).Value)
        Else
            OutRemaining = InpString
            Return -1
        End If
    End Function
#End Region

End Class
