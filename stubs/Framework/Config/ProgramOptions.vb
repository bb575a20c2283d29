' Stand-in for the maker's VALRETIA.Framework.Config.ProgramOptions: option objects of a program,
' global ones read from GlobalFileName and private (per user) ones read from and saved to
' <PrivatePath>\<Name>.xml. A file is <ProgramOptions Name="..."> holding one child element per
' option object, written by XmlSerializer and named by the object's type; reading copies the stored
' public properties and fields into the registered objects (a missing element keeps the defaults).
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Serialization

Namespace VALRETIA.Framework.Config

    Partial Public Class ProgramOptions

        Public Enum OptTypeGlobal
            NoOpt = 0
            SEOccurrence = 1
        End Enum

        Public Enum OptTypePrivate
            NoOpt = 0
            OSUser = 1
        End Enum

        Private ReadOnly _GlobalOptions As New List(Of Object)
        Private ReadOnly _PrivateOptions As New List(Of Object)

        ''' <summary>The program's name; the private file is named after it.</summary>
        Public Property Name As String
        Public Property GlobalOptType As OptTypeGlobal = OptTypeGlobal.NoOpt
        Public Property PrivateOptType As OptTypePrivate = OptTypePrivate.NoOpt
        Public Property GlobalFileName As String = ""
        Public Property PrivatePath As String = ""
        Public Property GlobalInitialized As Boolean
        Public Property PrivateInitialized As Boolean
        Public Property GlobalError As String = ""
        Public Property PrivateError As String = ""

        Public Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub

        ''' <summary>The per-user file: the program's name plus ".xml" in PrivatePath.</summary>
        Public ReadOnly Property PrivateFileName As String
            Get
                Return IO.Path.Combine(PrivatePath, Name & ".xml")
            End Get
        End Property

        Public Sub AddGlobalOption(ByVal OptionObject As Object)
            _GlobalOptions.Add(OptionObject)
        End Sub

        Public Sub AddPrivateOption(ByVal OptionObject As Object)
            _PrivateOptions.Add(OptionObject)
        End Sub

        Public Sub RemovePrivateOption(ByVal OptionObject As Object)
            _PrivateOptions.Remove(OptionObject)
        End Sub

        Public Function GetGlobalOptionByType(ByVal OptionType As Type) As Object
            Return _GlobalOptions.Find(Function(o) o.GetType Is OptionType)
        End Function

        Public Function GetPrivateOptionByType(ByVal OptionType As Type) As Object
            Return _PrivateOptions.Find(Function(o) o.GetType Is OptionType)
        End Function

        ''' <summary>Reads the global file into the global options; CreateMissing writes a missing file from them.</summary>
        Public Function InitializeGlobal(ByVal CreateMissing As Boolean) As Boolean
            If CreateMissing AndAlso Not IO.File.Exists(GlobalFileName) Then WriteFile(GlobalFileName, _GlobalOptions)
            GlobalInitialized = ReadFile(GlobalFileName, _GlobalOptions, GlobalError)
            Return GlobalInitialized
        End Function

        ''' <summary>Reads the private file into the private options; a missing file keeps the defaults and returns False.</summary>
        Public Function InitializePrivate() As Boolean
            PrivateInitialized = ReadFile(PrivateFileName, _PrivateOptions, PrivateError)
            Return PrivateInitialized
        End Function

        ''' <summary>Reads the private file again, taking changes saved meanwhile.</summary>
        Public Sub ReadUserChanges()
            InitializePrivate()
        End Sub

        ''' <summary>Writes the private options to the private file (the folder is made if needed).</summary>
        Public Sub SaveUserChanges()
            WriteFile(PrivateFileName, _PrivateOptions)
        End Sub

        Private Shared Function ReadFile(ByVal FileName As String, ByVal Items As List(Of Object), ByRef ErrorText As String) As Boolean
            ErrorText = ""
            If String.IsNullOrEmpty(FileName) OrElse Not IO.File.Exists(FileName) Then
                ErrorText = "File not found: " & FileName
                Return False
            End If
            Try
                Dim xdoc As New XmlDocument
                xdoc.Load(FileName)
                For Each item As Object In Items
                    Dim node As XmlNode = xdoc.DocumentElement.Item(item.GetType.Name)
                    If node Is Nothing Then Continue For
                    Using r As New XmlNodeReader(node)
                        CopyValues(New XmlSerializer(item.GetType, New XmlRootAttribute(item.GetType.Name)).Deserialize(r), item)
                    End Using
                    ' XmlSerializer adds a list's items to the defaults the constructor made: a list in the file replaces them.
                    For Each p As PropertyInfo In item.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                        If p.CanWrite AndAlso GetType(IList).IsAssignableFrom(p.PropertyType) AndAlso node.Item(p.Name) IsNot Nothing Then
                            Using r As New XmlNodeReader(node.Item(p.Name))
                                p.SetValue(item, New XmlSerializer(p.PropertyType, New XmlRootAttribute(p.Name)).Deserialize(r), Nothing)
                            End Using
                        End If
                    Next
                Next
                Return True
            Catch ex As Exception
                ErrorText = ex.Message & If(ex.InnerException Is Nothing, "", " " & ex.InnerException.Message)
                Return False
            End Try
        End Function

        Private Sub WriteFile(ByVal FileName As String, ByVal Items As List(Of Object))
            Dim dir As String = IO.Path.GetDirectoryName(FileName)
            If dir <> "" Then IO.Directory.CreateDirectory(dir)
            Dim ns As New XmlSerializerNamespaces
            ns.Add("", "")
            Using w As XmlWriter = XmlWriter.Create(FileName, New XmlWriterSettings With {.Indent = True})
                w.WriteStartElement("ProgramOptions")
                w.WriteAttributeString("Name", Name)
                For Each item As Object In Items
                    Call New XmlSerializer(item.GetType, New XmlRootAttribute(item.GetType.Name)).Serialize(w, item, ns)
                Next
                w.WriteEndElement()
            End Using
        End Sub

        ''' <summary>Copies the public writable properties and fields of Source into Target.</summary>
        Private Shared Sub CopyValues(ByVal Source As Object, ByVal Target As Object)
            For Each p As PropertyInfo In Target.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters.Length = 0 Then p.SetValue(Target, p.GetValue(Source, Nothing), Nothing)
            Next
            For Each f As FieldInfo In Target.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                If Not f.IsInitOnly Then f.SetValue(Target, f.GetValue(Source))
            Next
        End Sub
    End Class

End Namespace
