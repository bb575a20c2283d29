' Holds the tool-wide settings for symbol collection, each with a default value and tagged with
' System.ComponentModel Category, DisplayName and Description attributes that property-grid style
' editors read to group and label entries. LocalWPFOptions copies the production method and
' surface roughness lists into its dialog lists after the entries stored on the sheet. Its add
' commands skip values already listed here, and its delete commands refuse to remove them. Sizes,
' gaps and positions are plain Doubles with no range or unit checks, so any value set here is
' taken as is.
Imports VALRETIA
Imports System.ComponentModel
Imports VALRETIATool




Public Class ToolGlobalProperties

	''' <summary>
	''' Interactive is the first member, so it has the underlying value 0 and is also the explicit
	''' default of DataSourceForGeneralData below.
	''' </summary>
	Public Enum GeneralDataSource
		Interactive
		Model
	End Enum


	<Category("SymbCol")> _
	<Description("Source for default and placeholder symbols")> _
	<DisplayName("DataSourceForGeneralData")> _
	Public Property DataSourceForGeneralData As GeneralDataSource = GeneralDataSource.Interactive

	''' <summary>
	''' Defaults to True, so by default a missing model value stops the process rather than being
	''' skipped.
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("DataSourceStopAtModelError")> _
	<Description("Stop if no information can be found in 3D Model")> _
	Public Property DataSourceStopAtModelError As Boolean = True

	<Category("SymbCol")> _
	<DisplayName("AllowAssemblyDrawings")> _
	<Description("Allow drawings of assemblies")> _
	Public Property AllowAssemblyDrawings As Boolean = True

	''' <summary>
	''' Every Update in LocalWPFOptions appends these entries to the dialog list, and its delete
	''' command refuses any value found here, so these choices cannot be removed from the dialog.
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("ListProductionMethod")> _
	<Description("List of Production method, can be dual language (lang1/lang2)")> _
	Public Property ListProductionMethod As List(Of String) = New List(Of String)(New String() { _
																						 "geschliffen/ground", _
																						 "hohnen", _
																						 "poliert"})

	''' <summary>
	''' Strings use a comma as decimal separator, for example "Ra 0,8", and are compared as exact
	''' text by the dialog's add and delete checks, so "Ra 0.8" would count as a different value.
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("ListSurfaceRoughness")> _
	<Description("Surface roughness list (Ra, Rz, Nx ...)")> _
	Public Property ListSurfaceRoughness As List(Of String) = New List(Of String)(New String() { _
																							"Ra 0,8", _
																							"Ra 1,6", _
																							"Ra 3,2", _
																							"Ra 6,3", _
																							"Ra 12,5"})

	''' <summary>
	''' The first two entries are plain words, while the third is written in regular-expression
	''' syntax, anchored with ^ and $, accepting either "manufacturing" or "manufactoring" and one
	''' or more whitespace characters before "allowance".
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("ListSurfaceRoughnessExcludes")> _
	<Description("Exclude symbols with this roughness (list)")> _
	Public Property ListSurfaceRoughnessExcludes As List(Of String) = New List(Of String)(New String() { _
																										"Bearbeitungszugabe", _
																										"WN238", _
																										"^manufact[uo]ring\s+allowance$"})

	''' <summary>
	''' Holds a single entry by default; the list is replaced or extended as a whole through the
	''' property.
	''' </summary>
	<Category("SymbCol")> _
	<Description("Exclude symbols with this production method (list)")> _
	<DisplayName("ListProductionMethodExcludes")> _
	Public Property ListProductionMethodExcludes As List(Of String) = New List(Of String)(New String() {"Lackiert"})

	''' <summary>
	''' The second default carries a parenthesised prefix, "(x)Ra6.3", unlike the plain "Rz10", so
	''' entries here are free-form text rather than values from ListSurfaceRoughness.
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("ListPlaceholderDefinitions")> _
	<Description("Values for placeholder symbols (list)")> _
	Public Property ListPlaceholderDefinitions As List(Of String) = New List(Of String)(New String() { _
																									  "Rz10", _
																									  "(x)Ra6.3"})


	''' <summary>
	''' Its description ties this name to the model data source, which is selected through
	''' DataSourceForGeneralData.
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("PropertyNameForDefaultSymbol")> _
	<Description("Name of 3D file property that defines the default symbol (source=model")> _
	Public Property PropertyNameForDefaultSymbol As String = "Surfaces"

	<Description("Name of 3D file property that defines the placeholder symbol (source=model)")> _
	<Category("SymbCol")> _
	<DisplayName("PropertyNameForPlaceholders")> _
	Public Property PropertyNameForPlaceholders As String = "GeneralSymbol"

	''' <summary>
	''' Plain text with no validation; any string set here is used as the group name.
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("GroupName")> _
	<Description("Name of group for symbol collection")> _
	Public Property GroupName As String = "Oberflaechensymbole"

	''' <summary>
	''' False by default, so commas are not shown unless this is switched on.
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("Do Commas")> _
	<Description("Show commas")> _
	Public Property DoCommas As Boolean = False

	''' <summary>
	''' Gap1 defaults to twice Gap2 (0.001 against 0.0005); both share the unit of TextSize and the
	''' position values below.
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("Gap 1")> _
	<Description("Gap between 1st symbol and parenthesis")> _
	Public Property Gap1 As Double = 0.001

	<Category("SymbCol")> _
	<DisplayName("Gap 2")> _
	<Description("Gap between elements inside parentheses")> _
	Public Property Gap2 As Double = 0.0005


	''' <summary>
	''' Stored only as a font name string, which is not checked against the installed fonts.
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("Font")> _
	<Description("Font to use in symbols")> _
	Public Property Font As String = "Arial"


	<Category("SymbCol")> _
	<DisplayName("TextSize")> _
	<Description("Text height in symbols")> _
	Public Property TextSize As Double = 0.0025


	''' <summary>
	''' Position pairs follow for each sheet size; A4 has two pairs with suffixes L and P, while A3
	''' to A0 have one pair each, and none carries a Description attribute.
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("PosX_A4_L")> _
	Public Property PosX_A4_L As Double = 0.087


	''' <summary>
	''' Every Y default is 0.1, while the X defaults grow with sheet size: 0.087 for A4_L, 0 for
	''' A4_P, then 0.21, 0.384, 0.631 and 0.979 for A3 to A0.
	''' </summary>
	<Category("SymbCol")> _
	<DisplayName("PosY_A4_L")> _
	Public Property PosY_A4_L As Double = 0.1

	<Category("SymbCol")> _
	<DisplayName("PosX_A4_P")> _
	Public Property PosX_A4_P As Double = 0.0

	<Category("SymbCol")> _
	<DisplayName("PosY_A4_P")> _
	Public Property PosY_A4_P As Double = 0.1

	<Category("SymbCol")> _
	<DisplayName("PosX_A3")> _
	Public Property PosX_A3 As Double = 0.21

	<Category("SymbCol")> _
	<DisplayName("PosY_A3")> _
	Public Property PosY_A3 As Double = 0.1

	<Category("SymbCol")> _
	<DisplayName("PosX_A2")> _
	Public Property PosX_A2 As Double = 0.384

	<Category("SymbCol")> _
	<DisplayName("PosY_A2")> _
	Public Property PosY_A2 As Double = 0.1

	<Category("SymbCol")> _
	<DisplayName("PosX_A1")> _
	Public Property PosX_A1 As Double = 0.631

	<Category("SymbCol")> _
	<DisplayName("PosY_A1")> _
	Public Property PosY_A1 As Double = 0.1

	<Category("SymbCol")> _
	<DisplayName("PosX_A0")> _
	Public Property PosX_A0 As Double = 0.979
	<Category("SymbCol")> _
	<DisplayName("PosY_A0")> _
	Public Property PosY_A0 As Double = 0.1



End Class
