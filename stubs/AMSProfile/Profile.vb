' Stand-in for the AMS.Profile library: profiles of sections and entries kept in an INI file (Ini)
' or below a registry key (Registry). Only the members this project calls; values are written as
' text and read back converted to the type of the default value asked with.
Imports System.Globalization
Imports System.IO

Namespace AMS.Profile

    ''' <summary>Base of the profiles: typed reads with a default, read-only guard.</summary>
    Public MustInherit Class Profile
        Public Property Name As String = ""
        Public Property [ReadOnly] As Boolean

        ''' <summary>The stored value, or Nothing when the entry is missing.</summary>
        Public MustOverride Function GetValue(ByVal Section As String, ByVal Entry As String) As Object
        Protected MustOverride Sub WriteValue(ByVal Section As String, ByVal Entry As String, ByVal Value As String)
        Protected MustOverride Sub DeleteEntry(ByVal Section As String, ByVal Entry As String)
        Public MustOverride Function GetEntryNames(ByVal Section As String) As String()

        ''' <summary>The stored value converted to the type of DefaultValue, or DefaultValue when missing.</summary>
        Public Function GetValue(ByVal Section As String, ByVal Entry As String, ByVal DefaultValue As Object) As Object
            Dim v As Object = GetValue(Section, Entry)
            If v Is Nothing OrElse DefaultValue Is Nothing Then Return If(v, DefaultValue)
            Try
                If TypeOf DefaultValue Is Boolean Then
                    Dim n As Double
                    If Double.TryParse(CStr(v), NumberStyles.Any, CultureInfo.InvariantCulture, n) Then Return n <> 0
                    Return Boolean.Parse(CStr(v))
                End If
                Return Convert.ChangeType(v, DefaultValue.GetType, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return DefaultValue
            End Try
        End Function

        Public Function HasEntry(ByVal Section As String, ByVal Entry As String) As Boolean
            Return GetValue(Section, Entry) IsNot Nothing
        End Function

        ''' <summary>
        ''' A Nothing value is written here as an empty entry, while the AMS.Profile library removes
        ''' the entry when SetValue is given null.
        ''' </summary>
        Public Sub SetValue(ByVal Section As String, ByVal Entry As String, ByVal Value As Object)
            If [ReadOnly] Then Throw New InvalidOperationException("Profile is read-only: " & Name)
            WriteValue(Section, Entry, Convert.ToString(Value, CultureInfo.InvariantCulture))
        End Sub

        Public Sub RemoveEntry(ByVal Section As String, ByVal Entry As String)
            If [ReadOnly] Then Throw New InvalidOperationException("Profile is read-only: " & Name)
            DeleteEntry(Section, Entry)
        End Sub
    End Class

    ''' <summary>An INI file: "[Section]" lines followed by "Entry=Value" lines.</summary>
    Public Class Ini
        Inherits Profile

        Public Sub New(ByVal FileName As String)
            Name = FileName
        End Sub

        Private Function ReadSections() As List(Of KeyValuePair(Of String, List(Of String)))
            Dim list As New List(Of KeyValuePair(Of String, List(Of String)))
            If Not File.Exists(Name) Then Return list
            Dim current As List(Of String) = Nothing
            For Each line As String In File.ReadAllLines(Name)
                Dim t As String = line.Trim
                If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                    current = New List(Of String)
                    list.Add(New KeyValuePair(Of String, List(Of String))(t.Substring(1, t.Length - 2), current))
                ElseIf current IsNot Nothing AndAlso t.Contains("=") Then
                    current.Add(t)
                End If
            Next
            Return list
        End Function

        Private Shared Function FindLine(ByVal Lines As List(Of String), ByVal Entry As String) As Integer
            Return Lines.FindIndex(Function(l) String.Equals(l.Substring(0, l.IndexOf("="c)).Trim, Entry, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function FindSection(ByVal Sections As List(Of KeyValuePair(Of String, List(Of String))), ByVal Section As String) As List(Of String)
            For Each s In Sections
                If String.Equals(s.Key, Section, StringComparison.OrdinalIgnoreCase) Then Return s.Value
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Rewrites the whole file from the parsed sections, so comment lines, lines without "="
        ''' and lines before the first section are lost. The library writes through the Windows INI
        ''' functions, which leave the rest of the file in place.
        ''' </summary>
        Private Sub WriteSections(ByVal Sections As List(Of KeyValuePair(Of String, List(Of String))))
            Dim text As New Text.StringBuilder
            For Each s In Sections
                text.AppendLine("[" & s.Key & "]")
                For Each l As String In s.Value
                    text.AppendLine(l)
                Next
                text.AppendLine()
            Next
            File.WriteAllText(Name, text.ToString)
        End Sub

        Public Overrides Function GetValue(ByVal Section As String, ByVal Entry As String) As Object
            Dim lines As List(Of String) = FindSection(ReadSections(), Section)
            If lines Is Nothing Then Return Nothing
            Dim i As Integer = FindLine(lines, Entry)
            If i < 0 Then Return Nothing
            Return lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim
        End Function

        Protected Overrides Sub WriteValue(ByVal Section As String, ByVal Entry As String, ByVal Value As String)
            Dim sections = ReadSections()
            Dim lines As List(Of String) = FindSection(sections, Section)
            If lines Is Nothing Then
                lines = New List(Of String)
                sections.Add(New KeyValuePair(Of String, List(Of String))(Section, lines))
            End If
            Dim i As Integer = FindLine(lines, Entry)
            If i < 0 Then lines.Add(Entry & "=" & Value) Else lines(i) = Entry & "=" & Value
            WriteSections(sections)
        End Sub

        Protected Overrides Sub DeleteEntry(ByVal Section As String, ByVal Entry As String)
            Dim sections = ReadSections()
            Dim lines As List(Of String) = FindSection(sections, Section)
            If lines Is Nothing OrElse FindLine(lines, Entry) < 0 Then Return
            lines.RemoveAt(FindLine(lines, Entry))
            WriteSections(sections)
        End Sub

        ''' <summary>The entry names of a section, or Nothing when the section is missing.</summary>
        Public Overrides Function GetEntryNames(ByVal Section As String) As String()
            Dim lines As List(Of String) = FindSection(ReadSections(), Section)
            If lines Is Nothing Then Return Nothing
            Return lines.ConvertAll(Function(l) l.Substring(0, l.IndexOf("="c)).Trim).ToArray
        End Function
    End Class

    ''' <summary>Registry values below RootKey\SubKeyName; a section is a subkey ("" is the key itself).</summary>
    Public Class Registry
        Inherits Profile

        Private ReadOnly _Root As Microsoft.Win32.RegistryKey

        Public Sub New(ByVal RootKey As Microsoft.Win32.RegistryKey, ByVal SubKeyName As String)
            _Root = RootKey
            Name = SubKeyName
        End Sub

        Private Function KeyPath(ByVal Section As String) As String
            Return If(String.IsNullOrEmpty(Section), Name, Name & "\" & Section)
        End Function

        Public Overrides Function GetValue(ByVal Section As String, ByVal Entry As String) As Object
            Using k As Microsoft.Win32.RegistryKey = _Root.OpenSubKey(KeyPath(Section))
                Return If(k Is Nothing, Nothing, k.GetValue(Entry))
            End Using
        End Function

        Protected Overrides Sub WriteValue(ByVal Section As String, ByVal Entry As String, ByVal Value As String)
            Using k As Microsoft.Win32.RegistryKey = _Root.CreateSubKey(KeyPath(Section))
                k.SetValue(Entry, Value)
            End Using
        End Sub

        Protected Overrides Sub DeleteEntry(ByVal Section As String, ByVal Entry As String)
            Using k As Microsoft.Win32.RegistryKey = _Root.OpenSubKey(KeyPath(Section), True)
                If k IsNot Nothing Then k.DeleteValue(Entry, False)
            End Using
        End Sub

        Public Overrides Function GetEntryNames(ByVal Section As String) As String()
            Using k As Microsoft.Win32.RegistryKey = _Root.OpenSubKey(KeyPath(Section))
                Return If(k Is Nothing, Nothing, k.GetValueNames)
            End Using
        End Function
    End Class

End Namespace
