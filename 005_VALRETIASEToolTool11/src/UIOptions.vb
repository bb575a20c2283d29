' Acts as the view model for a surface symbol dialog, exposing observable lists of production
' methods and surface roughness values, the current texts and selections, three symbol images and
' add/delete commands, and raising PropertyChanged so WPF bindings refresh. The constructor loads
' the images from the calling assembly and then calls Update. Update rebuilds both lists in a
' fixed order: a blank entry, then the entries stored on the sheet under "UISurfaceDlg", then the
' global defaults, and it restores the last texts and symbol index. SaveDataToSheet writes back
' only those two texts and the index. ConverterNlsToString lets a binding fetch localized text by
' key.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports VALRETIA
Imports System.Windows
Imports System.Globalization
Imports System.Windows.Data
Imports System.Reflection
Imports System.Windows.Media.Imaging

''' <summary>
''' Local options that are related to the attributes on the sheet. Within the shet they are stored with an UI prefix. This class
''' Holds also the information if the command was canceled by pressing cancel or not.
''' </summary>
''' <remarks></remarks>
Public Class LocalWPFOptions
	Implements ComponentModel.INotifyPropertyChanged
	''' <summary>
	''' Set by each Update call and read by every add and delete command to detect the global
	''' entries they must protect.
	''' </summary>
	Private _globalProperties As ToolGlobalProperties
	''' <summary>
	''' Assigned once in the constructor; the read-only NLS property exposes it without change
	''' notification, so bindings read it only once.
	''' </summary>
	Private _NLS As VALRETIA.Framework.Text.NLS

	''' <summary>
	''' Defaults to 0; Update restores it from the sheet's "SymbolLastSel" attribute and
	''' SaveDataToSheet writes it back under the same key.
	''' </summary>
	Public Property SymbolSelValue As Integer
		Get
			Return _SymbolSelValue
		End Get
		Set(value As Integer)
			_SymbolSelValue = value
			OnPropertyChanged("SymbolSelValue")
		End Set
	End Property
	Private _SymbolSelValue As Integer = 0

	Public ReadOnly Property NLS As Framework.Text.NLS
		'######################################################################################################
		'Purpose: Function that is coonecting the values to the xaml
		'
		'######################################################################################################
		Get
			Return _NLS
		End Get
	End Property

	''' <summary>
	''' Only the add command assigns this, pointing it at the new entry; Update never resets it, and
	''' SaveDataToSheet persists ProductionMethodText instead.
	''' </summary>
	Public Property ProductionMethodSelValue As String
		Get
			Return _ProductionMethodSelValue
		End Get
		Set(value As String)
			_ProductionMethodSelValue = value
			OnPropertyChanged("ProductionMethodSelValue")
		End Set
	End Property
	Private _ProductionMethodSelValue As String = String.Empty

	''' <summary>
	''' Holds the text that Update loads from "ProductionMethodLastSel" and SaveDataToSheet writes
	''' back under the same key.
	''' </summary>
	Public Property ProductionMethodText As String
		Get
			Return _ProductionMethodText
		End Get
		Set(value As String)
			_ProductionMethodText = value
			OnPropertyChanged("ProductionMethodText")
		End Set
	End Property
	Private _ProductionMethodText As String

	''' <summary>
	''' As with production methods, only the add command sets this selection, while
	''' SurfaceRoughnessText is the value saved to and restored from the sheet.
	''' </summary>
	Public Property SurfaceRoughnessSelValue As String
		Get
			Return _SurfaceRoughnessSelValue
		End Get
		Set(value As String)
			_SurfaceRoughnessSelValue = value
			OnPropertyChanged("SurfaceRoughnessSelValue")
		End Set
	End Property
	Private _SurfaceRoughnessSelValue As String = String.Empty

	Public Property SurfaceRoughnessText As String
		Get
			Return _SurfaceRoughnessText
		End Get
		Set(value As String)
			_SurfaceRoughnessText = value
			OnPropertyChanged("SurfaceRoughnessText")
		End Set
	End Property
	Private _SurfaceRoughnessText As String

	''' <summary>
	''' The setter is private, so only Update assigns it, and the change notification lets bound
	''' controls pick up the new instance that each Update creates.
	''' </summary>
	Public Property AddSurfaceRoughnessCommand As DelegateCommand
		'######################################################################################################
		'Purpose: Adding command for surfaceroughness
		'
		'######################################################################################################
		Get
			Return _AddSurfaceRoughnessCommand
		End Get
		Private Set(value As DelegateCommand)
			_AddSurfaceRoughnessCommand = value
			OnPropertyChanged("AddSurfaceRoughnessCommand")
		End Set
	End Property
	''' <summary>
	''' Because Update always puts String.Empty at the top of the list, an empty argument fails the
	''' first check and is never added. For example, "Ra 0,8" is skipped because it is a global
	''' default, while "Rz 25" is appended and becomes the selected value.
	''' </summary>
	Private Sub AddSurfaceRoughnessCommand_Execute(ByVal arg As Object)
		'######################################################################################################
		'Purpose: Adding new surfaceroughness to the list
		'
		'######################################################################################################
		If ListSurfaceRoughness.Contains(CStr(arg)) Or _globalProperties.ListSurfaceRoughness.Contains(CStr(arg)) Then Exit Sub
		ListSurfaceRoughness.Add(CStr(arg))
		SurfaceRoughnessSelValue = CStr(arg)
	End Sub
	''' <summary>
	''' Applies the same test as AddSurfaceRoughnessCommand_Execute: False for a value already in
	''' the dialog list or the global list, True otherwise.
	''' </summary>
	Private Function AddSurfaceRoughnessCommand_CanExecute(ByVal arg As Object) As Object
		'######################################################################################################
		'Purpose: Checks if the surfaceroughness can be added to the list
		'
		'######################################################################################################
		If ListSurfaceRoughness.Contains(CStr(arg)) Or _globalProperties.ListSurfaceRoughness.Contains(CStr(arg)) Then
			Return False
		Else
			Return True
		End If
	End Function

	Private _AddSurfaceRoughnessCommand As DelegateCommand
	Public Property DeleteSurfaceRoughnessCommand As DelegateCommand
		'######################################################################################################
		'Purpose: Deleting command for surfaceroughness
		'
		'######################################################################################################
		Get
			Return _DeleteSurfaceRoughnessCommand
		End Get
		Private Set(value As DelegateCommand)
			_DeleteSurfaceRoughnessCommand = value
			OnPropertyChanged("DeleteSurfaceRoughnessCommand")
		End Set
	End Property
	''' <summary>
	''' All three conditions must hold, so the blank top entry and every global default stay in the
	''' list. Remove deletes only the first matching occurrence.
	''' </summary>
	Private Sub DeleteSurfaceRoughnessCommand_Execute(ByVal arg As Object)
		'######################################################################################################
		'Purpose: Deleting command for surfaceroughness
		'
		'######################################################################################################
		If ListSurfaceRoughness.Contains(CStr(arg)) And Not _globalProperties.ListSurfaceRoughness.Contains(CStr(arg)) And Not String.IsNullOrEmpty(CStr(arg)) Then
			ListSurfaceRoughness.Remove(CStr(arg))
		End If
	End Sub
	Private _DeleteSurfaceRoughnessCommand As DelegateCommand

	''' <summary>
	''' Like the other command properties, this is replaced by a new instance on every Update and
	''' announced through PropertyChanged.
	''' </summary>
	Public Property AddProductionMethodCommand As DelegateCommand
		'######################################################################################################
		'Purpose: Adding command for ProductionMethod
		'
		'######################################################################################################
		Get
			Return _AddProductionMethodCommand
		End Get
		Private Set(value As DelegateCommand)
			_AddProductionMethodCommand = value
			OnPropertyChanged("AddProductionMethodCommand")
		End Set
	End Property
	''' <summary>
	''' Follows the same rules as the surface roughness add: an empty string or any value in either
	''' list is skipped, and otherwise it is appended and selected.
	''' </summary>
	Private Sub AddProductionMethodCommand_Execute(ByVal arg As Object)
		'######################################################################################################
		'Purpose: Adding new production method to ListProductionMethod
		'
		'######################################################################################################
		If ListProductionMethod.Contains(CStr(arg)) Or _globalProperties.ListProductionMethod.Contains(CStr(arg)) Then Exit Sub
		ListProductionMethod.Add(CStr(arg))
		ProductionMethodSelValue = CStr(arg)
	End Sub
	Private _AddProductionMethodCommand As DelegateCommand
	Public Property DeleteProductionMethodCommand As DelegateCommand
		'######################################################################################################
		'Purpose: Deleting command for ListProductionMethod
		'
		'######################################################################################################
		Get
			Return _DeleteProductionMethodCommand
		End Get
		Private Set(value As DelegateCommand)
			_DeleteProductionMethodCommand = value
			OnPropertyChanged("DeleteProductionMethodCommand")
		End Set
	End Property
	''' <summary>
	''' The empty entry and the global production methods are never removed; only entries that came
	''' from the sheet or were added in the dialog can be deleted.
	''' </summary>
	Private Sub DeleteProductionMethodCommand_Execute(ByVal arg As Object)
		'######################################################################################################
		'Purpose: Deleting command for ListProductionMethod
		'
		'######################################################################################################
		If ListProductionMethod.Contains(CStr(arg)) And Not _globalProperties.ListProductionMethod.Contains(CStr(arg)) And Not String.IsNullOrEmpty(CStr(arg)) Then
			ListProductionMethod.Remove(CStr(arg))
		End If
	End Sub
	Private _DeleteProductionMethodCommand As DelegateCommand
	''' <summary>
	''' Filled with three images by the constructor only; Update does not touch it, so repeated
	''' updates keep the same images.
	''' </summary>
	Public Property SymbolList As List(Of BitmapImage) = New List(Of BitmapImage)

	''' <summary>
	''' The setter raises no notification, so bindings keep showing the old collection if it is
	''' replaced. Update instead clears and refills the same instance, whose collection-changed
	''' events keep bound lists current.
	''' </summary>
	Public Property ListProductionMethod As ObservableCollection(Of String)
		'######################################################################################################
		'Purpose: Property for the ListProductionMethod
		'
		'######################################################################################################
		Get
			Return _ListProductionMethod
		End Get
		Set(value As ObservableCollection(Of String))
			_ListProductionMethod = value
		End Set
	End Property
	Private _ListProductionMethod As New ObservableCollection(Of String)
	Public Property ListSurfaceRoughness As ObservableCollection(Of String)
		'######################################################################################################
		'Purpose: Property for the ListSurfaceRoughness
		'
		'######################################################################################################
		Get
			Return _listSurfaceRoughness
		End Get
		Set(value As ObservableCollection(Of String))
			_listSurfaceRoughness = value
		End Set
	End Property
	Private _listSurfaceRoughness As New ObservableCollection(Of String)

	Public Sub New(ByVal globalProperties As ToolGlobalProperties, ByVal ToolNLS As Framework.Text.NLS, _
				   ByVal sheet As SolidEdgeDraft_VALRETIA.Sheet)
		'######################################################################################################
		'Purpose: Constructor initializes all properties from the global properties and the document attributes from the sheet.
		'
		'######################################################################################################
		_NLS = ToolNLS
		Dim callingAssembly As Assembly = System.Reflection.Assembly.GetCallingAssembly()
		Dim Assemblyname As String = callingAssembly.GetName().Name
		For i As Integer = 0 To 2
			SymbolList.Add(New BitmapImage(New Uri("pack://application:,,,/" + Assemblyname + ";component/Images/SurfaceType" + i.ToString + ".bmp", UriKind.RelativeOrAbsolute)))
		Next
		' Runs the same loading path used for later reloads, so the first state matches what a
		' later Update call produces.
		Update(globalProperties, sheet)
	End Sub

	''' <summary>
	''' Can be called again for another sheet or another set of global properties. It rebuilds both
	''' lists in place and replaces all four commands.
	''' </summary>
	Public Sub Update(ByVal globalProperties As ToolGlobalProperties, ByVal sheet As SolidEdgeDraft_VALRETIA.Sheet)
		'######################################################################################################
		'Purpose: Initializes all properties from the global properties and the document attributes from the sheet.
		'
		'######################################################################################################
		_globalProperties = globalProperties
		'this order is relevant as it is tied to the symbols
		ListProductionMethod.Clear()
		ListSurfaceRoughness.Clear()
		' The blank entry at index 0 lets the selection be empty, and because it is always
		' present, the add commands reject "" and the delete commands refuse to remove it.
		ListProductionMethod.Add(String.Empty)
		ListSurfaceRoughness.Add(String.Empty)

		' A Nothing result is treated as no stored entries, so the list keeps only the blank entry
		' before the global defaults are appended.
		Dim StoredEntries As ObservableCollection(Of String) = VALRETIATool.ToolOptions.ReadAttributesFromSheet(Of ObservableCollection(Of String))(sheet, "UISurfaceDlg", "ListProductionMethod")
		If Not StoredEntries Is Nothing Then
			For Each Item As String In StoredEntries
				ListProductionMethod.Add(Item)
			Next
		End If
		StoredEntries = VALRETIATool.ToolOptions.ReadAttributesFromSheet(Of ObservableCollection(Of String))(sheet, "UISurfaceDlg", "ListSurfaceRoughness")
		If Not StoredEntries Is Nothing Then
			For Each Item As String In StoredEntries
				ListSurfaceRoughness.Add(Item)
			Next
		End If

		' No predicate is passed, so CanExecute is always True for all four commands; the
		' duplicate and protection checks run inside the Execute methods.
		DeleteProductionMethodCommand = New DelegateCommand(AddressOf DeleteProductionMethodCommand_Execute)
		AddProductionMethodCommand = New DelegateCommand(AddressOf AddProductionMethodCommand_Execute)
		DeleteSurfaceRoughnessCommand = New DelegateCommand(AddressOf DeleteSurfaceRoughnessCommand_Execute)
		AddSurfaceRoughnessCommand = New DelegateCommand(AddressOf AddSurfaceRoughnessCommand_Execute)

		' Global defaults are appended after the stored entries without a duplicate check, so a
		' value present in both sources appears twice in the list.
		For Each value As String In _globalProperties.ListProductionMethod
			ListProductionMethod.Add(value)
		Next
		For Each value As String In _globalProperties.ListSurfaceRoughness
			ListSurfaceRoughness.Add(value)
		Next

		'these are the properties of the dialogue
		ProductionMethodText = VALRETIATool.ToolOptions.ReadAttributesFromSheet(Of String)(sheet, "UISurfaceDlg", "ProductionMethodLastSel")
		' These three keys are exactly the ones SaveDataToSheet writes, so a save followed by an
		' Update on the same sheet restores the texts and the symbol index.
		SurfaceRoughnessText = VALRETIATool.ToolOptions.ReadAttributesFromSheet(Of String)(sheet, "UISurfaceDlg", "SurfaceRoughnessLastSel")
		SymbolSelValue = VALRETIATool.ToolOptions.ReadAttributesFromSheet(Of Integer)(sheet, "UISurfaceDlg", "SymbolLastSel")
	End Sub

	''' <summary>
	''' Only the texts and the symbol index are written; the "ListProductionMethod" and
	''' "ListSurfaceRoughness" attributes that Update reads are not saved by this method.
	''' </summary>
	Public Sub SaveDataToSheet(ByVal sheet As SolidEdgeDraft_VALRETIA.Sheet)
		'######################################################################################################
		'Purpose: Saves all properties to the sheet.
		'
		'######################################################################################################
		VALRETIATool.ToolOptions.SaveAttributesToSheet(Of String)(sheet, "UISurfaceDlg", "ProductionMethodLastSel", ProductionMethodText)
		VALRETIATool.ToolOptions.SaveAttributesToSheet(Of String)(sheet, "UISurfaceDlg", "SurfaceRoughnessLastSel", SurfaceRoughnessText)
		VALRETIATool.ToolOptions.SaveAttributesToSheet(Of Integer)(sheet, "UISurfaceDlg", "SymbolLastSel", SymbolSelValue)
	End Sub

	Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' PropertyChangedEvent is the event's backing field; it is Nothing until a handler subscribes,
	''' for example a WPF binding. The name passed must match the property name exactly for that
	''' binding to refresh.
	''' </summary>
	Protected Sub OnPropertyChanged(ByVal strPropertyName As String)
		'######################################################################################################
		'Purpose: Raises event if a property has changed. The event triggers an update of the GUI
		'
		'######################################################################################################
		If Not Me.PropertyChangedEvent Is Nothing Then
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
		End If
	End Sub


End Class
''' <summary>
''' Used one way only: ConvertBack returns Nothing, so the target can never write a value back to
''' the source.
''' </summary>
Public Class ConverterNlsToString
	Implements IValueConverter
	Public Function Convert(ByVal value As Object, _
							ByVal targetType As Type, _
							ByVal parameter As Object, _
							ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
		' If the bound value is not an NLS object or the converter parameter is not a string key,
		' UnsetValue is returned, which makes the binding fall back to its fallback or default
		' value.
		If TypeOf value Is Framework.Text.NLS And TypeOf parameter Is String Then
			Dim Key As String = DirectCast(parameter, String)
			Dim Texts As Framework.Text.NLS = DirectCast(value, Framework.Text.NLS)
			Dim ResultCode As Integer
			' ResultCode is handed to GetNLString but never checked, so whatever string it returns
			' is shown as is.
			Return Texts.GetNLString(Key, ResultCode)
		Else
			Return DependencyProperty.UnsetValue
		End If
	End Function

	Public Function ConvertBack(ByVal value As Object, _
								ByVal targetType As Type, _
								ByVal parameter As Object, _
								ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
		Return Nothing
	End Function
End Class
