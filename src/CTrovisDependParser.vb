' Converts the relation strings found in model parameter tables into CProcessDepend objects:
' constants, parameter and property references, functions, ranges, tree, language and version
' references, and parameter classes. ParseProperty trims a relation and either parses it as a
' range or uses GetCreator to pick a creator delegate from the shared basic table by prefix. The
' creators check their arguments and then call the overridable Parse* instance methods, which can
' recurse back into ParseProperty. Results are cached in m_Dependences under keys in which &CALLER
' is replaced by the initial parameter's name. Create must supply groups, blocks and the device
' block key before ParseBlock, ParseGroups or the ParseTable overloads; those set m_Block,
' m_ParamTable and m_Parameter, which every nested call reads.
Option Strict On
Option Explicit On 

Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

Public Class CTrovisDependParser

	''' <summary>
	''' Prefix of a parameter reference such as "&amp;P1.Unit". TREEREF, CALLER and VERREF also
	''' begin with it, so in the prefix-matched basic table those keys must come before this one.
	''' </summary>
	Protected Const PARAMREF As String = "&"
	Protected Const FUNCREF As String = "="
	Protected Const TREEREF As String = "&T"
	Protected Const CALLER As String = "&CALLER"
	Protected Const VERREF As String = "&VER."
	Protected Const [STRUCT] As String = "STRUCT_"
	Protected Const RANGEMIN As String = "Range.Min"
	Protected Const RANGEMAX As String = "Range.Max"
	Protected Const BASIC As String = "Basic"
	Protected Const [PROPERTY] As String = "Property"
	Protected Const [CLASS] As String = "Class"
	Protected Const [VARIANT] As String = "Variant"

	Private Shared ReadOnly RANGEREF As Char() = New Char() {FUNCREF(0), PARAMREF(0)}

	Protected Const CCONTROL As String = "CONTROL"
	Protected Const VIEWPROPERTY As String = "VIEWPROPERTY"

	Protected Shared ReadOnly CFUNCFLAGS As Char() = New Char() {"A"c, "X"c}
	''' <summary>
	''' Fallback pair of column names for list classes. It splits on the comma into exactly two
	''' parts, the shape that ParseListClass and ParseParamListClass require.
	''' </summary>
	Private Const PLDFLTCONVERSION As String = "Value,Name"
	''' <summary>
	''' IsRangeProperty matches whole names only, so "Range.Min" is a range property but "Min" alone
	''' is not.
	''' </summary>
	Private Shared ReadOnly RANGES As String() = New String() {"Range", RANGEMIN, RANGEMAX}

	''' <summary>
	''' Common signature of every creator. What astrArgs holds depends on the table: basic-table
	''' creators get the one trimmed relation, class-table creators get class, edit, conversion and
	''' dependence, property-table creators get the property name, and variant creators get their
	''' input in aDependences instead.
	''' </summary>
	Public Delegate Function CreatorDelegate( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend

	''' <summary>
	''' The first argument is the key being looked up and the second is the table entry's key, so
	''' StartsWith tests the looked-up key against the entry.
	''' </summary>
	Private Delegate Function CompareDelegate(ByVal strKey1 As String, ByVal strKey2 As String) As Boolean

	''' <summary>
	''' GetCreator returns this when a table scan throws, so callers always get a delegate they can
	''' invoke.
	''' </summary>
	Private Shared m_gCreateInvalid As CreatorDelegate = New CreatorDelegate(AddressOf CreateInvalid)

	''' <summary>
	''' TItem is a value type. AddCreators changes creators by assigning to an array element's
	''' field, which updates the element in place; a copy taken into a local would not.
	''' </summary>
	Protected Structure TItem

		Public strKey As String
		Public pCreator As CreatorDelegate

		Public Sub New(ByVal astrKey As String, ByVal pCreator As CreatorDelegate)
			strKey = astrKey
			Me.pCreator = pCreator
		End Sub

	End Structure

	''' <summary>
	''' A dispatch table. GetCreator returns m_pCreateDefault when no item's key satisfies
	''' m_pCompare.
	''' </summary>
	Private Class TTable

		Public m_strType As String
		Public m_Items As TItem()
		Public m_pCreateDefault As CreatorDelegate
		Public m_pCompare As CompareDelegate

		Public Sub New(ByVal astrType As String, ByVal items As TItem(), ByVal pDefault As CreatorDelegate, ByVal pCompare As CompareDelegate)
			m_strType = astrType
			m_Items = items
			m_pCreateDefault = pDefault
			m_pCompare = pCompare
		End Sub

	End Class

	''' <summary>
	''' Matched with StartsWith, and the first match wins, so order matters: "&amp;T5" must hit
	''' TREEREF before the plain "&amp;" entry. Text that matches no key, such as "12.5" or a quoted
	''' string, goes to CreateConstant. Names starting with "VAR_" are rejected.
	''' </summary>
	Private Shared m_gBasicTable As TTable = New TTable(BASIC, New TItem() { _
		New TItem("$", AddressOf CreateLanguageRef), _
		New TItem(TREEREF, AddressOf CreateTreeRef), _
		New TItem(VERREF, AddressOf CreateVersionRef), _
		New TItem(CALLER, AddressOf CreateCaller), _
		New TItem(PARAMREF, AddressOf CreateParamRef), _
		New TItem(FUNCREF, AddressOf CreateFunction), _
		New TItem([STRUCT], AddressOf CreateStructure), _
		New TItem("VAR_", AddressOf CreateInvalid) _
		}, _
		AddressOf CreateConstant, AddressOf CompareStartsWith _
	)

	''' <summary>
	''' Matched exactly against the part after the dot in "&amp;Param.Prop". The empty key handles a
	''' bare "&amp;Param", which yields the parameter's value. Any other property name goes to
	''' CreateParamListClass and is treated as a column name.
	''' </summary>
	Private Shared m_gPropTable As TTable = New TTable([PROPERTY], New TItem() { _
		New TItem(String.Empty, AddressOf CreateParamValue), _
		New TItem("comm", AddressOf CreateCommParam), _
		New TItem("Default", AddressOf CreateParamProp), _
		New TItem("Edit", AddressOf CreateParamProp), _
		New TItem("Name", AddressOf CreateParamProp), _
		New TItem("proc", AddressOf CreateParamClass), _
		New TItem("Range", AddressOf CreateParamProp), _
		New TItem(RANGEMIN, AddressOf CreateParamProp), _
		New TItem(RANGEMAX, AddressOf CreateParamProp), _
		New TItem("ShortName", AddressOf CreateParamProp), _
		New TItem("Unit", AddressOf CreateParamProp) _
		}, _
		AddressOf CreateParamListClass, AddressOf CompareEqual _
	)


	''' <summary>
	''' Prefix-matched against the class name read from the parameter table, so a name that merely
	''' begins with "COMBOBOX" still counts as a list class. ParseClass treats the default as an
	''' unsupported class.
	''' </summary>
	Private Shared m_gClassTable As TTable = New TTable([CLASS], New TItem() { _
		New TItem("VALUE", AddressOf CreateValueClass), _
		New TItem("STRING", AddressOf CreateStringClass), _
		New TItem("COMBOBOX", AddressOf CreateListClass), _
		New TItem("TOGGLE", AddressOf CreateListClass), _
		New TItem("ACTION", AddressOf CreateStringClass), _
		New TItem("BITLIST", AddressOf CreateListClass), _
		New TItem(CCONTROL, AddressOf CreateControlClass) _
		}, _
		AddressOf CreateInvalid, _
		AddressOf CompareStartsWith _
	)

	''' <summary>
	''' ParseListClass uses this table with the class name to build the list object, and the
	''' view-property overload of ParseProperty looks it up with the VIEWPROPERTY key.
	''' </summary>
	Private Shared m_gVariantTable As TTable = New TTable([VARIANT], New TItem() { _
		New TItem(VIEWPROPERTY, AddressOf CreateViewProperty), _
		New TItem("COMBOBOX", AddressOf CreateParamComboBox), _
		New TItem("TOGGLE", AddressOf CreateParamComboBox), _
		New TItem("BITLIST", AddressOf CreateParamBitList) _
		}, _
		AddressOf CreateInvalid, AddressOf CompareStartsWith)

	''' <summary>
	''' This array holds the four tables themselves, so items that AddCreators puts into it are
	''' seen through the named tables. Shared fields initialise in textual order, so this must
	''' stay below the four tables or it would hold Nothing.
	''' </summary>
	Private Shared m_gMapTables As TTable() = New TTable() { _
		m_gBasicTable, _
		m_gPropTable, _
		m_gClassTable, _
		m_gVariantTable _
	}

	''' <summary>
	''' Holds the event log and the parse state shared by nested calls: the relation stack for cycle
	''' checks, the source stack for error messages, and the initial parameter that &amp;CALLER
	''' resolves to.
	''' </summary>
	Private m_Context As CParserContext = Nothing
	Private m_ModelDatabase As CTrovisModelDatabase = Nothing
	''' <summary>
	''' Parameter table of the current block. ParseParamProp, ParseParamClass, ParseParamListClass
	''' and the public ParseRange read rows from it by parameter name.
	''' </summary>
	Private m_ParamTable As CTrovisContextFreeParamTable = Nothing
	Private m_Groups As CProcessGroupList = Nothing
	Private m_Blocks As CProcessBlockList = Nothing
	''' <summary>
	''' Key used to pick the device block from a block list. GetBlock looks up by this key, not by
	''' the name it is given.
	''' </summary>
	Private m_DevBlockName As CProcessKey = Nothing
	Private m_Group As CGroup = Nothing
	''' <summary>
	''' Block whose tags resolve parameter names in &amp;references. CreateParamValue also binds
	''' values to this block.
	''' </summary>
	Private m_Block As CBlock = Nothing
	''' <summary>
	''' Parameter currently being parsed. ParseProperty passes it to creators and parses ranges
	''' against it. ParseParamRef swaps it for the referenced parameter and restores it afterwards.
	''' </summary>
	Private m_Parameter As CParameter = Nothing
	''' <summary>
	''' Cache of built dependencies, shared by all nested parses of this parser. Each kind has its
	''' own getter, and keys are made unique per caller with GetUniqueKey.
	''' </summary>
	Private m_Dependences As CParserCollection = New CParserCollection()
	Private m_GlobalData As IMirrorGlobalData = Nothing
	Private m_FuncNotify As IFunctionNotify = Nothing
	Private m_ParseProvider As IDependParseProvider = Nothing

	''' <summary>
	''' Blocks construction without an event log, which m_Context needs.
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>
	''' Leaves the model database unset. Methods that open tables or read m_ModelDatabase depend on
	''' one of the public constructors having set it.
	''' </summary>
	Protected Sub New(ByVal aEventLog As IEventLog)
		m_Context = New CParserContext(aEventLog)
	End Sub

	Public Sub New(ByVal aModelDatabase As CTrovisModelDatabase, ByVal aEventLog As IEventLog)
		Me.New(aEventLog)
		m_ModelDatabase = aModelDatabase
	End Sub

	''' <summary>
	''' The parse provider is handed on to list classes that ParseListClass builds under JIT parsing
	''' or for dependent tables.
	''' </summary>
	Public Sub New(ByVal aModelDatabase As CTrovisModelDatabase, ByVal aParseProvider As IDependParseProvider, ByVal aEventLog As IEventLog)
		Me.New(aEventLog)
		m_ModelDatabase = aModelDatabase
		m_ParseProvider = aParseProvider
	End Sub

	''' <summary>
	''' Used by the property table, where "Range" must not also match "Range.Min".
	''' </summary>
	Private Shared Function CompareEqual(ByVal astrKey1 As String, ByVal astrKey2 As String) As Boolean
		Return (astrKey1 = astrKey2)
	End Function

	''' <summary>
	''' Used by the prefix-matched tables. An empty table key would match any input.
	''' </summary>
	Private Shared Function CompareStartsWith(ByVal astrKey1 As String, ByVal astrKey2 As String) As Boolean
		Return astrKey1.StartsWith(astrKey2)
	End Function

	''' <summary>
	''' Relations that mention &amp;CALLER mean different things for different initial parameters,
	''' so the cache key gets the concrete name. For example, "=F(&amp;CALLER)" with initial
	''' parameter P1 becomes "=F(&amp;P1)". When &amp;CALLER is absent the key is returned unchanged
	''' and aInitialParam is not touched.
	''' </summary>
	Private Shared Function GetUniqueKey(ByVal astrKey As String, ByVal aInitialParam As CParameter) As String
		If astrKey.IndexOf(CALLER) = -1 Then
			Return astrKey
		Else
			Return astrKey.Replace(CALLER, PARAMREF & aInitialParam.Name)
		End If
	End Function

	''' <summary>
	''' Returns the index into m_gMapTables whose type name equals astrType exactly, or -1 when
	''' there is none.
	''' </summary>
	Private Shared Function FindMapTable(ByVal astrType As String) As Integer
		For i As Integer = 0 To m_gMapTables.Length - 1
			If (m_gMapTables(i).m_strType = astrType) Then Return i
		Next
		Return -1
	End Function

	''' <summary>
	''' Returns the single shared invalid instance. Callers throughout test for failure with Is
	''' against it.
	''' </summary>
	Private Shared Function CreateInvalid( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		Return CInvalidDepend.Exemplar
	End Function

	''' <summary>
	''' Needs exactly one argument. Trim removes every leading and trailing double quote, so
	''' "\"abc\"" becomes abc and unquoted text passes through unchanged.
	''' </summary>
	Private Shared Function CreateConstant( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		If (astrArgs.Length <> 1) Then
			Return CInvalidDepend.Exemplar
		Else
			Dim strVar As String = astrArgs(0).Trim(""""c)
			Return New CConstValueDepend(strVar)
		End If
	End Function


	''' <summary>
	''' The whole "$..." relation is used as the language key. An empty relation is rejected before
	''' any lookup.
	''' </summary>
	Private Shared Function CreateLanguageRef( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDepends As CProcessDepend() _
	) As CProcessDepend
		If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then
			Return CInvalidDepend.Exemplar
		Else
			Return aParser.ParseLanguageRef(aParam, astrProperty, astrArgs(0))
		End If
	End Function

	''' <summary>
	''' The argument is the full relation including the "&amp;T" prefix, which ParseTreeRef strips.
	''' </summary>
	Private Shared Function CreateTreeRef( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDepends As CProcessDepend() _
	) As CProcessDepend
		Return aParser.ParseTreeRef(aParam, astrProperty, astrArgs(0))
	End Function

	''' <summary>
	''' The argument still begins with "&amp;". ParseParamRef drops that first character.
	''' </summary>
	Private Shared Function CreateParamRef( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		Return aParser.ParseParamRef(aParam, astrProperty, astrArgs(0))
	End Function

	Private Shared Function CreateFunction( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then
			Return CInvalidDepend.Exemplar
		Else
			Return aParser.ParseFunction(aParam, astrProperty, astrArgs(0))
		End If
	End Function

	''' <summary>
	''' The full "&amp;VER.name" relation is passed on, and ParseVersionRef strips the prefix.
	''' </summary>
	Private Shared Function CreateVersionRef( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		Return aParser.ParseVersionRef(aParam, astrProperty, astrArgs(0))
	End Function

	Private Shared Function CreateStructure( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		Return aParser.ParseStructure(aParam, astrProperty, astrArgs(0))
	End Function

	''' <summary>
	''' Rewrites "&amp;CALLER" in the argument to "&amp;" plus the initial parameter's name, so
	''' "&amp;CALLER.Unit" with initial parameter P7 becomes "&amp;P7.Unit". It then parses that as
	''' a parameter reference on behalf of the initial parameter rather than the current one. The
	''' caller's argument array is modified in place.
	''' </summary>
	Private Shared Function CreateCaller( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		Dim aInitialParam As CParameter = aParser.m_Context.InitialParameter
		If (aInitialParam Is Nothing) Then Return CInvalidDepend.Exemplar
		astrArgs(0) = astrArgs(0).Replace(CALLER, PARAMREF & aInitialParam.Name)
		Return CreateParamRef(aParser, astrArgs, aInitialParam, astrProperty, Nothing)
	End Function

	''' <summary>
	''' ParseClass builds the four arguments in the order class, edit, conversion, dependence. Only
	''' the edit string is trimmed.
	''' </summary>
	Private Shared Function CreateValueClass( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		If (astrArgs.Length <> 4) Then
			Return CInvalidDepend.Exemplar
		Else
			Dim strClass As String = astrArgs(0)
			Dim strEdit As String = astrArgs(1).Trim()
			Dim strConvert As String = astrArgs(2)
			Dim strDepend As String = astrArgs(3)
			Return aParser.ParseValueClass(aParam, strClass, strEdit, strConvert, strDepend)
		End If
	End Function

	Private Shared Function CreateStringClass( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		If (astrArgs.Length <> 4) Then
			Return CInvalidDepend.Exemplar
		Else
			Dim strClass As String = astrArgs(0)
			Dim strEdit As String = astrArgs(1).Trim()
			Dim strConvert As String = astrArgs(2)
			Dim strDepend As String = astrArgs(3)
			Return aParser.ParseStringClass(aParam, strClass, strEdit, strConvert, strDepend)
		End If
	End Function

	''' <summary>
	''' Arguments as in CreateValueClass. The dependence (the fourth) must name the label table;
	''' without it the call is traced as an error. A missing conversion is only a warning and is
	''' replaced by PLDFLTCONVERSION. astrProperty carries the class name that ParseClass passes.
	''' </summary>
	Private Shared Function CreateListClass( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		If (astrArgs.Length <> 4) OrElse (astrArgs(3) = String.Empty) Then
			Dim strError As String = String.Format("No table defined (see edit column)")
			aParser.m_Context.TraceError(aParam, astrProperty, strError)
			Return CInvalidDepend.Exemplar
		End If
		If (astrArgs(2) = String.Empty) Then
			Dim strError As String = String.Format("conversion not defined, using {0} instead", PLDFLTCONVERSION)
			aParser.m_Context.TraceWarning(aParam, astrProperty, strError)
			astrArgs(2) = PLDFLTCONVERSION
		End If
		Return aParser.ParseListClass(aParam, astrProperty, astrArgs(0), astrArgs(2), astrArgs(3))
	End Function

	''' <summary>
	''' The dependence argument must hold the function relation that ParseControlClass checks.
	''' </summary>
	Private Shared Function CreateControlClass( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		If (astrArgs.Length <> 4) OrElse (astrArgs(3) = String.Empty) Then
			Dim strError As String = String.Format("no function defined (see edit column)")
			aParser.m_Context.TraceError(aParam, astrProperty, strError)
			Return CInvalidDepend.Exemplar
		Else
			Dim strDepend As String = astrArgs(3)
			Return aParser.ParseControlClass(aParam, astrProperty, strDepend)
		End If
	End Function

	''' <summary>
	''' The argument is a column name of the parameter table. Its parsed content is wrapped together
	''' with the property name and the parameter that owns it.
	''' </summary>
	Private Shared Function CreateParamProp( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then
			Return CInvalidDepend.Exemplar
		Else
			Dim pDependence As CProcessDepend = aParser.ParseParamProp(aParam, astrArgs(0))
			Return New CParamPropDepend(astrProperty, aParam, pDependence)
		End If
	End Function

	''' <summary>
	''' Ignores the arguments. The value is bound to the current block m_Block and the given
	''' parameter.
	''' </summary>
	Private Shared Function CreateParamValue( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		Return New CParamValueDepend(aParser.m_Block, aParam)
	End Function

	''' <summary>
	''' Reached through "&amp;Param.proc". The parameter's class is built from its table row and
	''' wrapped like any other property.
	''' </summary>
	Private Shared Function CreateParamClass( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then
			Return CInvalidDepend.Exemplar
		Else
			Dim pDependence As CProcessDepend = aParser.ParseParamClass(aParam)
			Return New CParamPropDepend(astrProperty, aParam, pDependence)
		End If
	End Function

	''' <summary>
	''' Default for property names not listed in the table. The name is taken as a column of a list
	''' class, for example "&amp;P1.Label".
	''' </summary>
	Private Shared Function CreateParamListClass( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		If (astrArgs.Length <> 1) OrElse (astrArgs(0) = String.Empty) Then
			Return CInvalidDepend.Exemplar
		Else
			Return aParser.ParseParamListClass(aParam, astrProperty, astrArgs(0))
		End If
	End Function

	Private Shared Function CreateCommParam( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		Return New CCommDepend(aParam)
	End Function

	''' <summary>
	''' Only the first argument, the relation text, is used.
	''' </summary>
	Private Shared Function CreateViewProperty( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		Return aParser.ParseViewProperty(astrProperty, astrArgs(0))
	End Function

	''' <summary>
	''' Expects at least two dependences, ordered as ParseListClass supplies them: the table-name
	''' dependence first, then the column-list dependence.
	''' </summary>
	Private Shared Function CreateParamComboBox( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		Return New CParamListClass(aParam, astrProperty, aDependences(0), aDependences(1))
	End Function

	Private Shared Function CreateParamBitList( _
		ByVal aParser As CTrovisDependParser, _
		ByVal astrArgs As String(), _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal aDependences As CProcessDepend() _
	) As CProcessDepend
		Return New CParamBitListClass(aParam, astrProperty, aDependences(0), aDependences(1))
	End Function

	''' <summary>
	''' Returns Nothing after tracing a warning for an empty group, an error for a missing block, or
	''' an exception.
	''' </summary>
	Private Function GetBlock(ByVal aGroup As CProcessGroup, ByVal astrName As String) As CBlock
		Try
			If (aGroup.Blocks.Count = 0) Then
				Dim strError As String = String.Format("group {0} is empty (no paramters assigned)", aGroup.Id)
				m_Context.TraceWarning(strError)
				Return Nothing
			End If
			Dim pBlock As CBlock = DirectCast(aGroup.Blocks.GetBlock(m_DevBlockName), CBlock)
			If (pBlock Is Nothing) Then
				Dim strError As String = String.Format("block {0} not found in group {1}", astrName, aGroup.Id)
				m_Context.TraceError(strError)
				Return Nothing
			End If
			Return pBlock
		Catch ex As Exception
			m_Context.TraceException(ex)
		End Try
	End Function

	''' <summary>
	''' A missing block returns Nothing without tracing, since the missing block was reported where
	''' it was looked up. A missing tag is traced with no parameter attached.
	''' </summary>
	Private Function GetParameter(ByVal aBlock As CProcessBlock, ByVal astrName As String) As CParameter
		Try
			If (aBlock Is Nothing) Then Return Nothing
			Dim aParameter As CParameter = DirectCast(aBlock.GetTag(astrName), CParameter)
			If (aParameter Is Nothing) Then
				Dim strError As String = String.Format("parameter {0} not found in block {1}", astrName, aBlock.Name)
				m_Context.TraceError(Nothing, String.Empty, strError)
				Return Nothing
			Else
				Return aParameter
			End If
		Catch ex As Exception
			m_Context.TraceException(ex)
		End Try
	End Function

	''' <summary>
	''' A linear scan in which the first matching item wins. abIsDefault tells the caller whether a
	''' real key matched or the table default was used. For example, "=Max(&amp;P1)" in the basic
	''' table skips "$", "&amp;T", "&amp;VER.", "&amp;CALLER" and "&amp;", and matches "=".
	''' </summary>
	Private Function GetCreator( _
		ByVal astrKey As String, _
		ByVal aTable As TTable, _
		ByRef abIsDefault As Boolean _
	) As CreatorDelegate
		Try
			' Set before the loop so that an exception part-way through still reports a default.
			abIsDefault = True
			For i As Integer = 0 To aTable.m_Items.Length - 1
				Dim aItem As TItem = aTable.m_Items(i)
				If (aTable.m_pCompare.Invoke(astrKey, aItem.strKey) = True) Then
					abIsDefault = False
					Return aItem.pCreator
				End If
			Next
			Return aTable.m_pCreateDefault
		Catch ex As Exception
		End Try
		Return m_gCreateInvalid
	End Function

	''' <summary>
	''' Reuses the current table when it already serves astrName, and otherwise opens a new one. It
	''' does not store the result; callers assign it to m_ParamTable themselves.
	''' </summary>
	Private Function OpenContextFreeParamTable(ByVal astrName As String) As CTrovisContextFreeParamTable
		Dim bOpenTable As Boolean
		bOpenTable = m_ParamTable Is Nothing OrElse _
			Not CTrovisContextFreeParamTable.IsContextFreeOf(m_ParamTable, astrName)
		If Not bOpenTable Then
			Return m_ParamTable
		Else
			Return CTrovisContextFreeParamTable.Create(m_ModelDatabase, astrName)
		End If
	End Function

	Private Function ParseRange( _
		ByVal aParam As CParameter, _
		ByVal astrRange As String, _
		ByVal astrProperty As String _
	) As CProcessDepend

		' Quoted text is a literal, never a range. A missing parameter cannot own a range.
		If (aParam Is Nothing) OrElse (astrRange.StartsWith("""")) Then
			Return CInvalidDepend.Exemplar
		End If
		If (astrRange = String.Empty) Then Return CNullDepend.Exemplar

		'SPR 8330
		Dim aDepend As CProcessDepend = Nothing
		Dim aRangeDepend As CParamRangeDepend = Nothing
		' The key joins parameter, range text and property with ";", for example "P1;0..100;Min",
		' so a full range and its limit are cached separately.
		Dim strKey As String = _
			GetUniqueKey(String.Join(";", New String() {aParam.Name, astrRange, astrProperty}), _
				m_Context.InitialParameter)
		' A hit returns the earlier object directly, so every parameter sharing this key also
		' shares the same range dependency.
		aDepend = m_Dependences.GetParamRangeDepend(strKey)
		If aDepend IsNot Nothing Then _
			Return aDepend

		' The full range is always parsed under the "Range" property, and the limit wrapper then
		' selects the end asked for.
		aRangeDepend = New CParamRangeDepend(aParam)
		'end SPR 8330

		If Not aRangeDepend.Parse(Me, aParam, astrRange, "Range") Then
			Dim strError As String = String.Format("invalid item {0}", astrRange)
			m_Context.TraceError(aParam, astrProperty, strError)
			Return CInvalidDepend.Exemplar
		End If
		aDepend = aRangeDepend
		' Properties other than "Range" (for example "Min" or "Max" from the public overload) get
		' a wrapper that exposes one end. Only the final object is cached, and failures are not
		' cached.
		If astrProperty <> "Range" Then
			Dim aRangeLimitDepend As New CParamRangeLimDepend(aRangeDepend)
			If Not aRangeLimitDepend.Parse(astrProperty) Then _
				Return CInvalidDepend.Exemplar
			aDepend = aRangeLimitDepend
		End If
		'SPR 8330
		Me.m_Dependences.AddDepend(strKey, aDepend)
		'end SPR 8330
		Return aDepend
	End Function

	''' <summary>
	''' Tables are cached by name. The new table is added to the cache before parsing so that a
	''' relation inside the table which refers back to it gets the table being built instead of
	''' starting a second parse. On failure the entry is removed unless abIgnoreError is set; the
	''' public overloads and CreateLabelTable all pass True.
	''' </summary>
	Private Function ParseTable( _
		ByVal aTable As CTrovisTable, _
		ByVal astrColumn As String, _
		ByVal abIsViewProperty As Boolean, _
		ByVal abIgnoreError As Boolean _
	) As CTrovisDependTable
		If (aTable Is Nothing) OrElse (Not aTable.IsOpen) Then Return Nothing
		Dim aDependTable As CTrovisDependTable = _
			DirectCast(Me.m_Dependences.GetDependTable(aTable.TableName), CTrovisDependTable)
		If aDependTable IsNot Nothing Then Return aDependTable
		Try
			' Paired with SubParseCompleted below, which runs even when parsing throws, because
			' the exception is caught and ignored.
			m_Context.StartSubParse(aTable.TableName)
			aDependTable = New CTrovisDependTable()
			Me.m_Dependences.AddDepend(aTable.TableName, aDependTable)
			Dim bParseSucceeded As Boolean = False
			If (astrColumn = String.Empty) Then
				bParseSucceeded = aDependTable.Parse(Me, aTable, abIsViewProperty)
			Else
				bParseSucceeded = aDependTable.ParseColumn(Me, aTable, astrColumn)
			End If
			If Not bParseSucceeded AndAlso Not abIgnoreError Then
				Me.m_Dependences.RemoveTable(aTable.TableName)
				aDependTable = Nothing
			End If
		Catch ex As Exception
		End Try
		m_Context.SubParseCompleted(aTable.TableName)
		Return aDependTable
	End Function

	''' <summary>
	''' Items whose key already exists replace that creator, and new items are appended; the named
	''' tables see both. An empty list succeeds and an unknown table type fails.
	''' </summary>
	Protected Shared Function AddCreators(ByVal astrType As String, ByVal aItems As TItem()) As Boolean
		If (aItems.Length = 0) Then Return True
		Try
			Dim iTable As Integer = FindMapTable(astrType)
			If (iTable = -1) Then Return False
			Dim aMapItems As TItem() = m_gMapTables(iTable).m_Items
			Dim iItem As Integer = 0, bFound As Boolean
			' Sized for the case where every item is new. iItem counts how many slots are actually
			' filled.
			Dim aNewItems As TItem() = New TItem(aItems.Length - 1) {}
			For i As Integer = 0 To aItems.Length - 1
				Dim strKey As String = aItems(i).strKey
				bFound = False
				For j As Integer = 0 To aMapItems.Length - 1
					If aMapItems(j).strKey = strKey Then
						' Assigns through the array element, so the struct stored in the shared
						' table changes in place.
						aMapItems(j).pCreator = aItems(i).pCreator
						bFound = True
						Exit For
					End If
				Next
				If Not bFound Then
					aNewItems(iItem) = aItems(i) : iItem += 1
				End If
			Next
			' The old length plus the new count. For example, 11 existing items and 2 unmatched
			' items give a 13-slot array. New items go after the old ones, so in prefix-matched
			' tables an added key that starts with an existing key is never reached.
			Dim aItemsNew As TItem() = _
				New TItem(aMapItems.Length + iItem - 1) {}
			Array.Copy(aMapItems, aItemsNew, aMapItems.Length)
			Array.Copy(aNewItems, 0, aItemsNew, aMapItems.Length, iItem)
			' Replaces the array on the shared TTable object, which the named table field refers
			' to as well.
			m_gMapTables(iTable).m_Items = aItemsNew
			Return True
		Catch ex As Exception
		End Try
		Return False
	End Function

	''' <summary>
	''' Cached under the raw "$..." key without &amp;CALLER substitution. A key missing from the
	''' language table is traced and not cached, so each later occurrence is looked up and traced
	''' again.
	''' </summary>
	Protected Overridable Function ParseLanguageRef( _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal astrKey As String _
	) As CProcessDepend

		Dim aLangDepend As CLangDepend = Me.m_Dependences.GetLangDepend(astrKey)
		If (aLangDepend Is Nothing) Then
			Dim aLanguageTable As CLanguageTable = m_ModelDatabase.LanguageTable
			If aLanguageTable Is Nothing Then
				Return CInvalidDepend.Exemplar
			End If
			aLangDepend = New CLangDepend()
			If Not aLangDepend.Parse(astrKey, aLanguageTable) Then
				Dim strError As String = String.Format("language key {0} not found", astrKey)
				m_Context.TraceError(aParam, astrProperty, strError)
				Return CInvalidDepend.Exemplar
			End If
			Me.m_Dependences.AddDepend(astrKey, aLangDepend)
		End If
		Return aLangDepend
	End Function

	''' <summary>
	''' Resolves "&amp;T&lt;id&gt;" through the joined tree table. A row from "_DIRECTORY" stands
	''' for a group itself. Any other row stands for an item inside its parent group, either a
	''' separator or a parameter. Only successful results are cached.
	''' </summary>
	Protected Overridable Function ParseTreeRef( _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal astrRelation As String _
	) As CProcessDepend

		Dim aDepend As CProcessDepend
		Dim strKey As String = GetUniqueKey(astrRelation, Me.m_Context.InitialParameter)
		aDepend = Me.m_Dependences.GetDepend(strKey)
		If aDepend IsNot Nothing Then Return aDepend

		' For example, "&T42" yields the ID "42".
		Dim strID As String = astrRelation.Substring(TREEREF.Length)
		If (Me.m_Groups Is Nothing) OrElse (Me.m_Blocks Is Nothing) Then Return CInvalidDepend.Exemplar
		' оказалось, что часть параметров содержится в таблице типов параметров, а часть - в таблице структур
		Dim aJoinedTreeTable As New CTrovisJoinedTreeTable()
		If Not aJoinedTreeTable.Open(m_ModelDatabase.Database) Then Return CInvalidDepend.Exemplar
		Dim iIndex As Integer = aJoinedTreeTable.Find("ID", strID, 0)
		If (iIndex = -1) Then Return CInvalidDepend.Exemplar

		Dim bIsGroup As Boolean = (aJoinedTreeTable.GetFromTable(iIndex) = "_DIRECTORY")
		Dim strGroupID As String = strID
		' Items are looked up through their parent group, so the group key is built from the
		' parent ID.
		If (Not bIsGroup) Then strGroupID = aJoinedTreeTable.GetParentID(iIndex)

		Dim aProcessKey As CProcessKey = New CProcessKey(strGroupID, String.Empty, String.Empty)
		Dim aGroup As CGroup = DirectCast(Me.m_Groups.GetGroup(aProcessKey), CGroup)
		If (aGroup Is Nothing) Then
			Dim strError As String = String.Format("group {0} not found", strGroupID)
			m_Context.TraceError(aParam, astrProperty, strError)
			Return CInvalidDepend.Exemplar
		End If
		If bIsGroup Then
			aDepend = New CGroupDepend(aGroup)
		Else
			' The item is then looked up in the group by the ID stored in that row of the joined
			' table.
			strID = aJoinedTreeTable.GetID(iIndex)
			Dim aGroupItem As CGroupItem = aGroup.GetItem(strID)
			If (aGroupItem Is Nothing) Then Return CInvalidDepend.Exemplar
			Dim aItemDepend As CGroupItemDepend = Nothing
			If (aGroupItem.Type = "_SEPARATOR") Then
				aItemDepend = New CGroupSeparatorDepend(aGroupItem)
			Else
				aItemDepend = New CGroupParamDepend(aGroupItem)
			End If
			If Not aItemDepend.IsValidArgument Then
				Return CInvalidDepend.Exemplar
			End If
			aDepend = aItemDepend
		End If
		Me.m_Dependences.AddDepend(strKey, aDepend)
		Return aDepend
	End Function

	''' <summary>
	''' Cyclic references are rejected through the context's relation stack. The relation is split
	''' at the first dot, so "&amp;P2.Unit" gives parameter P2 and property "Unit", and "&amp;P2"
	''' gives P2 with an empty property (the parameter's value). Results are not cached here. The
	''' creators reached through the property table do their own caching.
	''' </summary>
	Protected Overridable Function ParseParamRef( _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal astrRelation As String _
	) As CProcessDepend

		' Every successful push is matched by the PopRelation at the end of the method. The early
		' return here happens before the push succeeds.
		If Not m_Context.TryPushRelation(astrRelation) Then
			Dim strError As String = String.Format("cyclic dependency found {0}, currently parsed {1}", _
				astrRelation, m_Context.CallStack)
			m_Context.TraceError(aParam, astrProperty, strError)
			Return CInvalidDepend.Exemplar
		End If
		Dim strParamName As String = String.Empty, strPropName As String = String.Empty
		Dim iDot As Integer = astrRelation.IndexOf(".")
		If (iDot = -1) Then
			strParamName = astrRelation.Substring(1).Trim() : strPropName = String.Empty
		Else
			strParamName = astrRelation.Substring(1, iDot - 1).Trim()
			strPropName = astrRelation.Substring(iDot + 1).Trim()
		End If
		Dim bIsDefault As Boolean = True
		Dim pCreator As CreatorDelegate = GetCreator(strPropName, m_gPropTable, bIsDefault)

		Dim aDepend As CProcessDepend = CInvalidDepend.Exemplar

		Dim aParameterSave As CParameter = m_Parameter
		' The current source is recorded so that errors raised during nested parsing name the
		' referring property.
		m_Context.PushSource(m_ParamTable, astrProperty, m_Parameter)
		Try
			Dim aParameter As CParameter = GetParameter(m_Block, strParamName)
			If (aParameter Is Nothing) Then
				aDepend = CInvalidDepend.Exemplar
				Exit Try
			End If
			' Nested parses, such as a range in the referenced parameter's row, resolve against
			' that parameter while this call runs.
			m_Parameter = aParameter
			aDepend = pCreator(Me, New String() {strPropName}, aParameter, astrProperty, Nothing)
		Catch ex As Exception
			m_Context.TraceException(ex)
		End Try
		' Restored on every path, including a missing parameter and a caught exception, so that
		' the caller's m_Parameter and the context stacks are left unchanged.
		m_Parameter = aParameterSave
		m_Context.PopSource()
		m_Context.PopRelation()

		Return aDepend
	End Function

	''' <summary>
	''' Cached by the caller-substituted relation. The expected return type comes from the property
	''' the relation fills. The notification and global data objects are the ones stored by Create.
	''' </summary>
	Protected Overridable Function ParseFunction( _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal astrRelation As String _
	) As CProcessDepend

		Dim strKey As String = GetUniqueKey(astrRelation, m_Context.InitialParameter)
		Dim aFuncDepend As CFunctionDepend = _
			m_Dependences.GetFunctionDepend(strKey)
		If aFuncDepend IsNot Nothing Then _
			Return aFuncDepend

		Dim eType As TypeCode = m_Context.GetReturnType(astrProperty)

		aFuncDepend = New CFunctionDepend(m_FuncNotify, m_GlobalData)
		If Not aFuncDepend.Parse(Me, aParam, astrRelation, astrProperty, eType) Then
			Return CInvalidDepend.Exemplar
		Else
			m_Dependences.AddDepend(strKey, aFuncDepend)
			Return aFuncDepend
		End If
	End Function

	''' <summary>
	''' Takes the column name after "&amp;VER." and parses the stored version string as an ordinary
	''' relation, so it may be a constant or a further reference. The version table is read before
	''' the cache is checked, so a missing column fails even when an entry is cached.
	''' </summary>
	Protected Overridable Function ParseVersionRef( _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal astrRelation As String _
	) As CProcessDepend

		Dim strName As String = astrRelation.Substring(VERREF.Length)

		Dim aVerTable As CTrovisVersionTable = m_ModelDatabase.Database.GetThisVersionTable
		If (aVerTable Is Nothing) Then Return CInvalidDepend.Exemplar

		Dim bFound As Boolean, strVerString As String = String.Empty
		bFound = aVerTable.GetVersionString(strName, strVerString)
		If (Not bFound) Then
			Dim strError As String = String.Format("column {0} not found in version table", strName)
			m_Context.TraceError(aParam, astrProperty, strError)
			Return CInvalidDepend.Exemplar
		End If

		Dim strKey As String = GetUniqueKey(astrRelation, m_Context.InitialParameter)
		Dim aDepend As CProcessDepend = m_Dependences.GetDepend(strKey)
		If aDepend IsNot Nothing Then Return aDepend

		Dim aVerCnstDepend As CProcessDepend = ParseProperty(astrProperty, strVerString)
		If (aVerCnstDepend Is CInvalidDepend.Exemplar) Then Return aVerCnstDepend

		aDepend = New CVersionDepend(astrRelation, aVerCnstDepend)
		Me.m_Dependences.AddDepend(strKey, aDepend)
		Return aDepend
	End Function

	''' <summary>
	''' The prefix is checked again because this method is overridable and can be called with any
	''' relation. Successful structures are cached by the caller-substituted key.
	''' </summary>
	Protected Overridable Function ParseStructure( _
		ByVal aCtrlParam As CParameter, _
		ByVal astrCtrlProperty As String, _
		ByVal astrRelation As String _
	) As CProcessDepend
		If Not astrRelation.StartsWith([STRUCT]) Then Return CInvalidDepend.Exemplar
		Dim strKey As String = GetUniqueKey(astrRelation, m_Context.InitialParameter)
		Dim aDepend As CStructDepend = Me.m_Dependences.GetStructDepend(strKey)
		If aDepend IsNot Nothing Then Return aDepend
		aDepend = New CStructDepend()
		If Not aDepend.Parse(Me, aCtrlParam, astrRelation, astrCtrlProperty) Then Return CInvalidDepend.Exemplar
		Me.m_Dependences.AddDepend(strKey, aDepend)
		Return aDepend
	End Function

	''' <summary>
	''' Builds the edit and conversion dependencies for value and string classes. An empty edit
	''' column takes its edit from the dependence relation, or from an empty constant when that is
	''' empty too. A non-empty edit must start with "%" to have its precision extracted; otherwise a
	''' warning is traced and an empty edit constant is used. An empty conversion gives the null
	''' dependency.
	''' </summary>
	Protected Function ParseEditConversion(ByVal aParam As CParameter, _
			ByVal astrClass As String, ByVal astrEdit As String, _
			ByVal astrConvert As String, ByVal astrDependence As String, _
			ByRef aEditDepend As CProcessDepend, ByRef aConvDepend As CProcessDepend) As Boolean
		If (astrEdit = String.Empty) Then
			If (astrDependence = String.Empty) Then
				aEditDepend = New CConstDepend(astrEdit)
			Else
				aEditDepend = ParseProperty(astrClass, astrDependence)
			End If
		Else
			Dim strEdit As String = String.Empty
			If (astrEdit.StartsWith("%") = False) Then
				Dim strError As String = String.Format("invalid format string defined (see edit column)")
				m_Context.TraceWarning(aParam, astrClass, strError)
			Else
				CTrovisParameterTable.ParseValuePrecision(astrEdit, strEdit)
			End If
			aEditDepend = New CConstDepend(strEdit)
		End If
		If (astrConvert <> String.Empty) Then
			aConvDepend = ParseProperty(astrClass, astrConvert)
		Else
			aConvDepend = CNullDepend.Exemplar
		End If
		Return True
	End Function

	''' <summary>
	''' The edit and conversion start as null dependencies, and ParseEditConversion overwrites both.
	''' </summary>
	Protected Overridable Function ParseValueClass( _
		ByVal aParam As CParameter, _
		ByVal astrClass As String, _
		ByVal astrEdit As String, _
		ByVal astrConvert As String, _
		ByVal astrDependence As String _
	) As CProcessDepend
		Dim aEditDepend As CProcessDepend = CNullDepend.Exemplar
		Dim aConvDepend As CProcessDepend = CNullDepend.Exemplar
		If Not ParseEditConversion(aParam, astrClass, astrEdit, astrConvert, astrDependence, aEditDepend, aConvDepend) Then
			Return CInvalidDepend.Exemplar
		End If
		Return New CParamValueClass(aParam, astrClass, aEditDepend, aConvDepend)
	End Function

	Protected Overridable Function ParseStringClass( _
		ByVal aParam As CParameter, _
		ByVal astrClass As String, _
		ByVal astrEdit As String, _
		ByVal astrConvert As String, _
		ByVal astrDependence As String _
	) As CProcessDepend
		Dim aEditDepend, aConvDepend As CProcessDepend
		aEditDepend = CNullDepend.Exemplar : aConvDepend = CNullDepend.Exemplar
		If Not ParseEditConversion(aParam, astrClass, astrEdit, astrConvert, astrDependence, aEditDepend, aConvDepend) Then
			Return CInvalidDepend.Exemplar
		End If
		Return New CParamStringClass(aParam, astrClass, aEditDepend, aConvDepend)
	End Function

	''' <summary>
	''' The first dependency is parsed from the dependence (the label table name) and the second
	''' from the conversion (the column list). When both are constant the table is resolved now;
	''' otherwise resolution is deferred to a CParamListDependClass, which gets the cache's
	''' dependence tables and the provider.
	''' </summary>
	Protected Overridable Function ParseListClass( _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal astrClass As String, _
		ByVal astrConversion As String, _
		ByVal astrDependence As String _
	) As CProcessDepend
		Dim aConversion As CProcessDepend = ParseProperty(astrProperty, astrDependence)
		Dim aEdit As CProcessDepend = ParseProperty(astrProperty, astrConversion)
		Dim aListClass As CParamListClass = Nothing
		If aConversion.IsIndepend AndAlso aEdit.IsIndepend Then
			' The list needs a value column and a label column, for example "Value,Name". Any
			' other count is only a warning, and the default column pair replaces the edit
			' dependency passed to the creator.
			Dim strs() As String = astrConversion.Split(","c)    'SPR 8330
			If strs.Length <> 2 Then
				Dim strError As String = _
					String.Format("invalid value {0} of property conversion. The value should define two columns. Using {1} instead", _
						astrConversion, PLDFLTCONVERSION)
				m_Context.TraceWarning(aParam, astrProperty, strError)
				aEdit = New CConstDepend(PLDFLTCONVERSION)
			End If
			Dim bIsDefault As Boolean = True
			' The class name picks the list creator, for example COMBOBOX or TOGGLE for a plain
			' list and BITLIST for a bit list.
			Dim pCreator As CreatorDelegate = GetCreator(astrClass, m_gVariantTable, bIsDefault)
			' Without JIT parsing, the label table is parsed now and attached. With JIT parsing,
			' the list gets the provider and loads its data later.
			If Not m_ModelDatabase.IsJitParse Then
				Rem list class from .pld
				Dim aLabelDependTable As CTrovisDependTable = _
					CreateLabelTable(aConversion.ValueIfString, astrProperty)
				If (aLabelDependTable Is Nothing) Then
					Dim strError As String = String.Format("dependency table {0} not created", astrConversion)
					m_Context.TraceError(aParam, astrProperty, strError)
					Return CInvalidDepend.Exemplar
				Else 'SPR 8330
					aListClass = CParamListClass.TryCast( _
						pCreator(Me, Nothing, aParam, astrProperty, New CProcessDepend() {aConversion, aEdit}))
				End If
				If Not aListClass.Attach(aLabelDependTable) Then
					Dim strError As String = _
						String.Format("columns {1} not found in dependency table {0}", _
							astrConversion, astrConversion)
					m_Context.TraceError(aParam, astrProperty, strError)
					Return CInvalidDepend.Exemplar
				End If
			Else
				Rem list class from db
				aListClass = DirectCast( _
					pCreator(Me, Nothing, aParam, astrProperty, _
					New CProcessDepend() {aConversion, aEdit}), CParamListClass)
				aListClass.Provider = m_ParseProvider
			End If
		Else
			aListClass = _
				New CParamListDependClass(aParam, astrProperty, _
					aConversion, aEdit, _
					m_Dependences.DependenceTables, m_ParseProvider)
		End If
		Return aListClass
	End Function

	''' <summary>
	''' The dependence column must contain a function relation whose return type makes it a control.
	''' </summary>
	Protected Overridable Function ParseControlClass( _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal astrDependence As String _
	) As CProcessDepend
		Dim aFunctionProcessDepend As CProcessDepend = ParseProperty(astrProperty, astrDependence)
		If (aFunctionProcessDepend Is CInvalidDepend.Exemplar) Then
			Return CInvalidDepend.Exemplar
		End If
		' Anything but a function, be it a constant or a reference, is rejected; anything
		' accepted here must be a CFunctionDepend for the DirectCast below.
		If TypeOf (aFunctionProcessDepend) IsNot CFunctionDepend Then
			Dim strError As String = String.Format("No function defined in edit column")
			m_Context.TraceError(aParam, astrProperty, strError)
			Return CInvalidDepend.Exemplar
		End If
		Dim aFunctionDepend As CFunctionDepend = DirectCast(aFunctionProcessDepend, CFunctionDepend)
		If (Not aFunctionDepend.IsControl) Then
			Dim strError As String = String.Format("function in edit column has an invalid return type")
			m_Context.TraceError(aParam, astrProperty, strError)
			Return CInvalidDepend.Exemplar
		End If
		Return New CParamControlClass(aParam, astrProperty, aFunctionDepend)
	End Function

	''' <summary>
	''' Parses every column of the named table as view properties, ignoring parse errors. Repeated
	''' names come from the cache through ParseTable. An empty name or a table that cannot be opened
	''' returns Nothing, and only the open failure is traced.
	''' </summary>
	Protected Function CreateLabelTable(ByVal astrTableName As String, ByVal astrProperty As String) As CTrovisDependTable
		If (astrTableName = String.Empty) Then Return Nothing
		Dim aColumnTable As New CTrovisTable()
		If Not aColumnTable.Open(m_ModelDatabase, astrTableName) Then
			Dim strError As String = String.Format("Table {0} not found in database {1}", astrTableName, m_ModelDatabase.Name)
			m_Context.TraceError(strError)
			Return Nothing
		Else
			Return ParseTable(aColumnTable, String.Empty, True, True)
		End If
	End Function

	''' <summary>
	''' The class name selects the creator by prefix, and a default match means the class is
	''' unsupported. The cache key is made of parameter name, edit, conversion and dependence, for
	''' example "P1;;Value,Name;LIST_T". The class name is not part of the key, so calls that differ
	''' only in class share an entry.
	''' </summary>
	Protected Function ParseClass( _
		 ByVal aParam As CParameter, _
		 ByVal astrClass As String, _
		 ByVal astrEdit As String, _
		 ByVal astrConvert As String, _
		 ByVal astrDependence As String _
	 ) As CProcessDepend

		Dim bIsDefault As Boolean = True
		Dim pCreator As CreatorDelegate = GetCreator(astrClass, m_gClassTable, bIsDefault)
		If bIsDefault Then
			Dim strError As String = String.Format("parameter class {0} not supported", astrClass)
			m_Context.TraceError(aParam, "PARAMCLASS", strError)
			Return CInvalidDepend.Exemplar
		End If

		Dim aProcessDepend As CProcessDepend = CInvalidDepend.Exemplar
		Try
			Dim strKey As String = _
				String.Join(";", New String() {aParam.Name, astrEdit, astrConvert, astrDependence})
			strKey = GetUniqueKey(strKey, m_Context.InitialParameter)
			Dim aPreDepend As CProcessDepend = m_Dependences.GetDepend(strKey)
			' A cached invalid result is reported again rather than rebuilt.
			If (aPreDepend Is CInvalidDepend.Exemplar) Then
				Dim strError As String = String.Format("invalid dependence {0} - {1} - {2}", astrClass, astrEdit, astrConvert)
				m_Context.TraceError(aParam, "PARAMCLASS", strError)
				Return CInvalidDepend.Exemplar
			End If
			'SPR 8330
			Dim aParameterClass As CParameterClass = CParameterClass.TryCast(aPreDepend)
			If aParameterClass IsNot Nothing Then Return aParameterClass
			'end SPR 8330
			Dim aArguments As String() = _
				New String() {astrClass, astrEdit, astrConvert, astrDependence}
			aProcessDepend = pCreator(Me, aArguments, aParam, astrClass, Nothing)
			' Only valid results are cached, so a failed class is attempted again each time it is
			' requested.
			If aProcessDepend IsNot CInvalidDepend.Exemplar Then
				m_Dependences.AddDepend(strKey, aProcessDepend)
			End If
		Catch ex As Exception
			m_Context.TraceException(ex)
		End Try
		Return aProcessDepend
	End Function

	''' <summary>
	''' Reads the parameter's row by name. The PARAMCLASS column is the dependence, and when it
	''' starts with "=" the class is forced to CONTROL so that a function defines the class whatever
	''' the class column says.
	''' </summary>
	Protected Overridable Function ParseParamClass(ByVal aParam As CParameter) As CProcessDepend
		If Not m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar

		Dim iParam As Integer = m_ParamTable.Find("ID", aParam.Name, 0)
		Dim strClass As String = m_ParamTable.GetClass(iParam)
		If (strClass = String.Empty) Then Return CInvalidDepend.Exemplar

		Dim strEdit As String, strConvert As String
		Dim strParamClass As String = m_ParamTable.GetItemString(iParam, "PARAMCLASS")
		If IsFuncRef(strParamClass) Then
			strClass = CCONTROL
		End If
		strEdit = m_ParamTable.GetEdit(iParam)
		strConvert = m_ParamTable.GetConversion(iParam)
		Return ParseClass(aParam, strClass, strEdit, strConvert, strParamClass)
	End Function

	''' <summary>
	''' Builds a list class in which the requested column replaces the label part of the parameter's
	''' conversion. For example, conversion "Value,Name" with column "Label" becomes "Value,Label".
	''' The parameter's class must be a list class, and the conversion must have exactly two parts.
	''' </summary>
	Protected Overridable Function ParseParamListClass( _
		ByVal aParam As CParameter, _
		ByVal astrProperty As String, _
		ByVal astrColumn As String _
	) As CProcessDepend

		If Not m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar

		Dim iParam As Integer = m_ParamTable.Find("ID", aParam.Name, 0)
		If Not m_ParamTable.IsListClass(iParam) Then
			Dim strError As String = String.Format("invalid class {0}", _
				m_ParamTable.GetClass(iParam))
			m_Context.TraceError(aParam, astrProperty, strError)
			Return CInvalidDepend.Exemplar
		End If

		Dim strClass As String, strDepend As String, strEdit As String
		Dim strs As String() = m_ParamTable.GetConversion(iParam).Split(","c)

		If strs.Length <> 2 Then
			Dim strError As String = String.Format("invalid value {0} of property conversion", _
				m_ParamTable.GetConversion(iParam))
			m_Context.TraceError(aParam, astrProperty, strError)
			Return CInvalidDepend.Exemplar
		End If

		' For list-class properties, the table named by the parameter's class is opened and every
		' table named in that column is parsed first. The return values are dropped; the parsed
		' tables stay in the cache for later lookups.
		If CTrovisParameterTable.IsListClass(astrProperty) Then
			Dim aColumnTable As New CTrovisTable()
			Dim bOpen As Boolean = aColumnTable.Open(m_ModelDatabase, m_ParamTable.GetParamClass(iParam))
			If (Not bOpen) OrElse (Not aColumnTable.ColExists(astrColumn)) Then
				Dim strError As String = _
					String.Format("table {0} or column {1} not found", _
						m_ParamTable.GetParamClass(iParam), astrColumn)
				m_Context.TraceError(aParam, astrProperty, strError)
				Return CInvalidDepend.Exemplar
			End If
			For i As Integer = 0 To aColumnTable.RowCount - 1
				CreateLabelTable(aColumnTable.GetItemString(i, astrColumn), astrProperty)
			Next
		End If

		strClass = m_ParamTable.GetClass(iParam)
		strEdit = m_ParamTable.GetEdit(iParam)
		strDepend = m_ParamTable.GetItemString(iParam, "PARAMCLASS")
		strs(1) = astrColumn

		Return ParseClass(aParam, strClass, strEdit, String.Join(",", strs), strDepend)
	End Function

	Protected Overridable Function ParseViewProperty(ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend
		Dim aDepend As New CViewPropertyDepend()
		If Not aDepend.Parse(Me, astrProperty, astrRelation) Then
			Return CInvalidDepend.Exemplar
		End If
		Return aDepend
	End Function

	''' <summary>
	''' True for anything starting with "&amp;", including tree, version and caller references.
	''' </summary>
	Public Shared Function IsParamRef(ByVal astrItem As String) As Boolean
		Return astrItem.StartsWith(PARAMREF)
	End Function

	''' <summary>
	''' True for any text starting with "=".
	''' </summary>
	Public Shared Function IsFuncRef(ByVal astrItem As String) As Boolean
		Return astrItem.StartsWith(FUNCREF)
	End Function

	Public Shared Function IsProtocol(ByVal astrItem As String) As Boolean
		Return CTrovisSDCTable.IsProtocol(astrItem)
	End Function

	Public Shared Function IsRangeProperty(ByVal astrProperty As String) As Boolean
		Return Array.LastIndexOf(RANGES, astrProperty) <> -1
	End Function

	''' <summary>
	''' Any unquoted text containing "..", for example "0..100". "\"a..b\"" is false.
	''' </summary>
	Public Shared Function IsRange(ByVal astrItem As String) As Boolean
		If astrItem.StartsWith("""") Then Return False
		Return astrItem.IndexOf("..") <> -1
	End Function

	''' <summary>
	''' Accepts a function with no parentheses, "=F", or with a closing parenthesis that ends the
	''' text. Traces: "=F(a,b)" is true; "=F(a,)" is false because an argument after the first is
	''' empty; "=F(,b)" and "=F()" are true because only the first argument may be empty; "=F(a" is
	''' false because the ")" is missing; "=F,(x)" is false because the comma comes before "(".
	''' </summary>
	Public Shared Function IsRangeFunc(ByVal astrItem As String) As Boolean
		If astrItem.StartsWith("""") Then Return False
		astrItem = astrItem.Trim()
		If Not astrItem.StartsWith("=") Then Return False
		Dim iStart As Integer = astrItem.IndexOf("("c)
		Dim iEnd As Integer = astrItem.IndexOf(")"c)
		Dim iSep As Integer = astrItem.IndexOf(","c)
		If iStart = -1 Then
			If iEnd <> -1 OrElse iSep <> -1 Then Return False
			Return True
		Else
			If iEnd <> astrItem.Length - 1 OrElse (iSep <> -1 AndAlso iStart > iSep) Then Return False
		End If
		astrItem = astrItem.Substring(iStart + 1, iEnd - iStart - 1)
		astrItem = astrItem.Replace(" ", "")
		Dim aStrs As String() = astrItem.Split(","c)
		For i As Integer = 1 To aStrs.Length - 1
			If aStrs(i) = String.Empty Then Return False
		Next
		Return True
	End Function

	''' <summary>
	''' Drops only the "&amp;" prefix, so "&amp;P1.Unit" gives "P1.Unit".
	''' </summary>
	Public Shared Function GetNameFromRef(ByVal astrItem As String) As String
		Return astrItem.Substring(PARAMREF.Length)
	End Function

	''' <summary>
	''' The quotes make ParseProperty send the text to CreateConstant, which strips them again, and
	''' make IsRange reject it.
	''' </summary>
	Public Shared Function MakeConstantString(ByVal astrProperty As String) As String
		Return """" & astrProperty & """"
	End Function

	Public ReadOnly Property Database() As CTrovisDatabase
		Get
			Return m_ModelDatabase.Database
		End Get
	End Property

	''' <summary>
	''' Refuses anything that starts with a basic-table key, including keys added by AddCreators, so
	''' references and functions can never pass as literals. For example, "0..100" becomes a
	''' constant and "&amp;P1" is invalid.
	''' </summary>
	Public Function ParseConst(ByVal astrRelation As String) As CProcessDepend
		For i As Integer = 0 To m_gBasicTable.m_Items.Length - 1
			If (astrRelation.StartsWith(m_gBasicTable.m_Items(i).strKey)) Then
				Return CInvalidDepend.Exemplar
			End If
		Next
		Return New CConstValueDepend(astrRelation)
	End Function

	''' <summary>
	''' The main entry for a relation. Ranges are tried only while a current parameter is set, and
	''' are always parsed under the "Range" property; a range that fails to parse falls back to
	''' literal text. Everything else is dispatched through the basic table with the current
	''' parameter. Exceptions are traced and give the invalid result.
	''' </summary>
	Public Function ParseProperty(ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend
		astrRelation = astrRelation.Trim()
		Dim aProcessDepend As CProcessDepend = CInvalidDepend.Exemplar
		If (Not m_Parameter Is Nothing And IsRange(astrRelation)) Then
			aProcessDepend = Me.ParseRange(m_Parameter, astrRelation, "Range")
			'SPR 8459
			If (aProcessDepend IsNot CInvalidDepend.Exemplar) Then _
				Return aProcessDepend
			Return Me.ParseConst(astrRelation)
			'end SPR 8459
		End If
		Dim bIsDefault As Boolean = True
		Dim aArguments As String() = New String() {astrRelation}
		Dim pCreator As CreatorDelegate = GetCreator(astrRelation, m_gBasicTable, bIsDefault)
		Try
			aProcessDepend = pCreator(Me, aArguments, m_Parameter, astrProperty, Nothing)
		Catch ex As Exception
			m_Context.TraceException(ex)
		End Try
		Return aProcessDepend
	End Function

	''' <summary>
	''' Only properties listed in CViewProperties, and only in view mode, take this path; all others
	''' fall back to the plain overload. An empty relation gives the null dependency. Successful
	''' results are cached under "property;relation".
	''' </summary>
	Public Function ParseProperty(ByVal astrProperty As String, ByVal astrRelation As String, ByVal abIsViewProperty As Boolean) As CProcessDepend
		If Not abIsViewProperty OrElse Not CViewProperties.Contains(astrProperty) Then
			Return ParseProperty(astrProperty, astrRelation)
		End If
		If (astrRelation = String.Empty) Then
			Return CNullDepend.Exemplar
		End If
		Dim strKey As String = String.Join(";", New String() {astrProperty, astrRelation})
		Dim aDepend As CProcessDepend = Me.m_Dependences.GetViewPropertyDepend(strKey)
		If aDepend IsNot Nothing Then Return aDepend
		Dim bIsDefault As Boolean = True
		Dim pCreator As CreatorDelegate = GetCreator(VIEWPROPERTY, m_gVariantTable, bIsDefault)
		aDepend = pCreator(Me, New String() {astrRelation}, Nothing, astrProperty, Nothing)
		If (aDepend Is CInvalidDepend.Exemplar) Then Return CInvalidDepend.Exemplar
		Me.m_Dependences.AddDepend(strKey, aDepend)
		Return aDepend
	End Function

	''' <summary>
	''' Reads the parameter's range column and prepares it according to the parameter's class before
	''' parsing. astrProperty selects the whole range or one limit.
	''' </summary>
	Public Function ParseRange(ByVal aParam As CParameter, ByVal astrProperty As String) As CProcessDepend

		If Not Me.m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar

		Dim iParam As Integer = m_ParamTable.Find("ID", aParam.Name, 0)
		Dim strClass As String, strRange As String = m_ParamTable.GetRange(iParam)

		strClass = m_ParamTable.GetClass(iParam)
		strRange = CTrovisParameterTable.PrepareRangeToParse(strRange, strClass)

		Return ParseRange(aParam, strRange, astrProperty)
	End Function

	''' <summary>
	''' Resolves one column of the current parameter table for a parameter. PARAMCLASS builds the
	''' class, and range properties pass their last dotted part, so "Range.Max" becomes "Max".
	''' Protocol columns are taken literally through ParseConst. Any other column value is parsed as
	''' a relation. A missing row or column is traced.
	''' </summary>
	Public Function ParseParamProp(ByVal aParam As CParameter, ByVal astrProperty As String) As CProcessDepend
		If Not m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar
		If (astrProperty = "PARAMCLASS") Then Return ParseParamClass(aParam)
		If IsRangeProperty(astrProperty) Then
			Dim strs() As String = astrProperty.Split("."c)
			Return ParseRange(aParam, strs(strs.Length - 1))
		Else
			Dim iParam As Integer = m_ParamTable.Find("ID", aParam.Name, 0)
			If (iParam <> -1) AndAlso m_ParamTable.ColExists(astrProperty) Then
				Dim strValue As String = m_ParamTable.GetItemString(iParam, astrProperty)
				If IsProtocol(astrProperty) Then
					Return ParseConst(strValue)
				Else
					Return ParseProperty(astrProperty, strValue)
				End If
			Else
				Dim strError As String = String.Format("parameter or property not found")
				m_Context.TraceError(aParam, astrProperty, strError)
				Return CInvalidDepend.Exemplar
			End If
		End If
	End Function

	''' <summary>
	''' Sets m_Block from the device block of m_Blocks when none is set yet, which needs Create to
	''' have been called. Parse errors never remove the table from the cache.
	''' </summary>
	Public Function ParseTable(ByVal aTable As CTrovisTable, ByVal astrColumn As String, ByVal abIsViewProperty As Boolean) As CTrovisDependTable
		If (Me.m_Block Is Nothing) Then _
			Me.m_Block = DirectCast(Me.m_Blocks.GetBlock(Me.m_DevBlockName), CBlock)
		Return ParseTable(aTable, astrColumn, abIsViewProperty, True)
	End Function

	Public Function ParseTable(ByVal astrTableName As String, ByVal astrColumn As String, ByVal abIsViewProperty As Boolean) As CTrovisDependTable
		Dim aTable As New CTrovisTable()
		If Not aTable.Open(m_ModelDatabase, astrTableName) Then Return Nothing
		Return ParseTable(aTable, astrColumn, abIsViewProperty)
	End Function

	''' <summary>
	''' Sets the device block and its parameter table before parsing, so relations in the linked
	''' table resolve against that block.
	''' </summary>
	Public Function ParseBlockLinkedTable(ByVal aTable As CTrovisTable) As CTrovisDependTable
		If m_Blocks Is Nothing Then Return Nothing
		Me.m_Block = DirectCast(Me.m_Blocks.GetBlock(Me.m_DevBlockName), CBlock)
		If Me.m_Block Is Nothing Then Return Nothing
		Me.m_ParamTable = Me.OpenContextFreeParamTable(Me.m_Block.Name)
		If Not Me.m_ParamTable.IsOpen Then Return Nothing
		Return Me.ParseTable(aTable, String.Empty, False, True)
	End Function

	''' <summary>
	''' Takes the device block from the first group that has blocks. If none does, an m_Block left
	''' by an earlier parse is used. The tree table is parsed in its own sub-parse, and its Parse
	''' result is not checked.
	''' </summary>
	Public Function ParseGroups() As CTrovisDependTable
		If m_Groups Is Nothing Then Return Nothing
		For i As Integer = 0 To m_Groups.Count - 1
			Dim aGroup As CGroup = DirectCast(m_Groups(i), CGroup)
			If (aGroup.Blocks.Count > 0) Then
				m_Block = DirectCast(aGroup.Blocks.GetBlock(Me.m_DevBlockName), CBlock) : Exit For
			End If
		Next
		If m_Block Is Nothing Then Return Nothing
		Dim aJoinedTreeTable As New CTrovisJoinedTreeTable()
		If Not aJoinedTreeTable.Open(Me.m_ModelDatabase.Database) Then Return Nothing
		m_Context.StartSubParse("groups")
		Me.m_ParamTable = Me.OpenContextFreeParamTable(Me.m_Block.Name)
		Dim aDependTable As New CTrovisDependTable()
		aDependTable.Parse(Me, aJoinedTreeTable, False)
		m_Context.SubParseCompleted("groups")
		Return aDependTable
	End Function

	''' <summary>
	''' Builds a grid with one row per block tag and one column per parameter-table property,
	''' parsing each cell through ParseParamProp. The context's Failed flag is set from each cell.
	''' An exception stops the remaining cells, and the partly filled table is still returned.
	''' m_Parameter is left at the last tag parsed.
	''' </summary>
	Public Function ParseBlock(ByVal aBlock As CBlock) As CTrovisDependTable
		m_ParamTable = OpenContextFreeParamTable(aBlock.Name)
		If Not m_ParamTable.IsOpen Then Return Nothing
		m_Block = aBlock
		Dim astrProperties As String() = m_ParamTable.Properties
		Dim aDependTable As New CTrovisDependTable() : aDependTable.Create(m_Block.Tags.Count, astrProperties)
		Dim aProcessDepend As CProcessDepend
		Try
			m_Context.StartSubParse(aBlock.Name)
			For i As Integer = 0 To aDependTable.RowCount - 1
				m_Parameter = DirectCast(m_Block.Tags(i), CParameter)
				For j As Integer = 0 To aDependTable.ColCount - 1
					m_Context.PushSource(m_ParamTable, astrProperties(j), m_Parameter)
					aProcessDepend = ParseParamProp(m_Parameter, astrProperties(j))
					aDependTable.SetDepend(i, j, aProcessDepend)
					m_Context.Failed = (aProcessDepend Is CInvalidDepend.Exemplar)
					m_Context.PopSource()
				Next
			Next
		Catch ex As Exception
		End Try
		m_Context.SubParseCompleted(aBlock.Name)
		Return aDependTable
	End Function

	''' <summary>
	''' Parses the separator table with errors ignored, using the same caching as the other
	''' ParseTable calls.
	''' </summary>
	Public Function ParseSeparators() As CTrovisDependTable
		Dim aSeparatorsTable As New CTrovisSeparatorTable
		If Not aSeparatorsTable.Open(Me.Database) Then
			Return Nothing
		End If
		Return ParseTable(aSeparatorsTable, String.Empty, False)
	End Function

	''' <summary>
	''' Stores all inputs even when it returns False. False means groups or blocks are missing,
	''' which tree references, ParseGroups and ParseBlockLinkedTable need.
	''' </summary>
	Public Function Create( _
		ByVal aGroups As CProcessGroupList, _
		ByVal aBlocks As CProcessBlockList, _
		ByVal aDevBlockName As CProcessKey, _
		ByVal aGlobalData As IMirrorGlobalData, _
		ByVal aFuncNotify As IFunctionNotify _
	) As Boolean
		Me.m_Groups = aGroups
		Me.m_Blocks = aBlocks
		Me.m_DevBlockName = aDevBlockName
		Me.m_GlobalData = aGlobalData
		Me.m_FuncNotify = aFuncNotify
		If m_Groups Is Nothing OrElse m_Blocks Is Nothing Then
			Return False
		Else
			Return True
		End If
	End Function

	Friend ReadOnly Property Context() As CParserContext
		Get
			Return m_Context
		End Get
	End Property

	''' <summary>
	''' Needs the global data passed to Create.
	''' </summary>
	Friend ReadOnly Property AppPath() As String
		Get
			Return m_GlobalData.Environment.AppPath
		End Get
	End Property

	''' <summary>
	''' Setting a collection lets several parsers share one cache. Replacing it discards the entries
	''' built so far.
	''' </summary>
	Public Property Dependences() As CParserCollection
		Get
			Return Me.m_Dependences
		End Get
		Set(ByVal Value As CParserCollection)
			Me.m_Dependences = Value
		End Set
	End Property

	Public Sub CloseModelBase()
		Me.m_ModelDatabase.Close()
	End Sub

End Class
