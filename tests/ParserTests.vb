Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports Example

''' <summary>
''' Block and group descriptors (J5), the dependency parser (J6) and the parameter properties
''' and classes (J7) on the sample model database.
''' </summary>
Public Class ParserTests
    ''' <summary>
    ''' Works through the block table, block descriptor, group table and group descriptor in turn,
    ''' all read from the one database that CSampleModel.Build returns, so every count and name
    ''' asserted here is one of the sample model's.
    ''' </summary>
    <Fact>
    Public Sub BlockAndGroupDescriptorsDescribeTheSampleModel()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aDatabase As CTrovisModelDatabase = aHost.ModelDatabase

        Dim aBlockTable As New CTrovisBlockTable(aDatabase)
        ' New must succeed before AddBlockInfo is called, and as the index-0 read below shows, it
        ' leaves a _MAINPARAMTABLE entry in place.
        Assert.True(aBlockTable.[New]())
        aBlockTable.AddBlockInfo(New CProcessKey("PRMS"), CTrovisTable.PARAMETER)
        ' PRMS is added a second time, yet BlockCount ends at 2, the _MAINPARAMTABLE entry plus
        ' PRMS, so the repeated key does not add a third entry.
        aBlockTable.AddBlockInfo(New CProcessKey("PRMS"), CTrovisTable.PARAMETER)
        ' Both are ByRef outputs that GetBlockInfo fills for the given zero-based index.
        Dim aKey As CProcessKey = Nothing, strType As String = Nothing
        aBlockTable.GetBlockInfo(0, aKey, strType)
        Assert.Equal(New String() {"_MAINPARAMTABLE", "_MAINPARAMTABLE"}, New String() {aKey.Name, strType})
        aBlockTable.GetBlockInfo(1, aKey, strType)
        Assert.Equal(New Object() {2, "PRMS", "_PARAMETER"}, New Object() {aBlockTable.BlockCount, aKey.Name, strType})

        Dim aBlockDesc As New CTrovisBlockDesc(aDatabase)
        Assert.True(aBlockDesc.Open(CTrovisTable.PARAMETER))
        Assert.Equal(10, aBlockDesc.TagCount)
        ' GetTagDesc is used both by position (7 here) and by name (below), and both forms give a
        ' CProcessTagDesc.
        Dim aTag As CProcessTagDesc = aBlockDesc.GetTagDesc(7)
        Assert.Equal(New Object() {"P_TAG", "String", 8, "abc", "RWC"}, _
                     New Object() {aTag.TagName, aTag.TagDataTypeStr, aTag.Precision, aTag.StartValue, aTag.TagModeStr})
        aTag = aBlockDesc.GetTagDesc("P_LIMIT")
        ' P_LIMIT has no start value, so StartValue comes back as an empty string rather than
        ' Nothing, and its precision as 0.
        Assert.Equal(New Object() {"Double", 0, ""}, New Object() {aTag.TagDataTypeStr, aTag.Precision, aTag.StartValue})
        Assert.Equal("Int64", aBlockDesc.GetTagDesc("P_ALARMS").TagDataTypeStr)
        ' The aspects are the directories holding parameters, each listing them by SortID.
        Assert.Equal(3, aBlockDesc.AspectCount)
        ' Aspect 0 is the directory named 2, and GetTagName reads its parameters by position
        ' within that aspect.
        Dim aAspect As CProcessAspectDesc = aBlockDesc.GetAspectDesc(0)
        Assert.Equal(New String() {"2", "P_TEMP", "P_LIMIT", "P_FWVER", "P_ALARMS"}, New String() {aAspect.AspectName, _
                     aAspect.GetTagName(0), aAspect.GetTagName(1), aAspect.GetTagName(2), aAspect.GetTagName(3)})
        Dim aMainDesc As New CTrovisBlockDesc(aDatabase)
        Assert.True(aMainDesc.Open("_MAINPARAMTABLE"))
        ' The main parameter table has 9 tags but no aspects, whereas the parameter table above
        ' has 3 aspects.
        Assert.Equal(New Integer() {9, 0}, New Integer() {aMainDesc.TagCount, aMainDesc.AspectCount})

        Dim aGroupTable As New CTrovisGroupTable(aDatabase)
        Assert.True(aGroupTable.Open())
        ' GetGroupId takes a row position, not an ID: row 1 is the group with ID 2, named
        ' $DirMeasure.
        Assert.Equal(New Object() {4, "2", "$DirMeasure", "DTMTrovisGroup"}, New Object() {aGroupTable.GroupCount, _
                     aGroupTable.GetGroupId(1), aGroupTable.GetGroupName(1), aGroupTable.GetGroupType(1)})

        Dim aGroupDesc As New CTrovisGroupDesc(aDatabase)
        Assert.True(aGroupDesc.Open("1"))
        Assert.True(aGroupDesc.IsRoot)
        ' Root group 1 has group 3 as its second child and holds no blocks, and GetBlockName(0) on
        ' that empty block list gives an empty string instead of failing.
        Assert.Equal(New Object() {"3", "$DirSettings", 0, ""}, New Object() {aGroupDesc.GetGroupID(1), _
                     aGroupDesc.GetGroupName(1), aGroupDesc.BlockCount, aGroupDesc.GetBlockName(0)})
        ' Open on the same descriptor replaces the loaded group with group 2, whose 6 items begin
        ' with the separator S_MEASURE and the parameter P_TEMP, all in the single block PRMS.
        Assert.True(aGroupDesc.Open("2"))
        Assert.False(aGroupDesc.IsRoot)
        Assert.Equal(New Object() {6, 1, "PRMS", "_PARAMETER", "S_MEASURE", "_SEPARATOR", "P_TEMP", "_PARAMETER"}, _
                     New Object() {aGroupDesc.ItemCount, aGroupDesc.BlockCount, aGroupDesc.GetBlockName(0), aGroupDesc.GetBlockType(0), _
                     aGroupDesc.ItemName(0), aGroupDesc.ItemType(0), aGroupDesc.ItemName(1), aGroupDesc.ItemType(1)})
        ' {order position, tree ID}; an empty order cell sorts last, an item of another group is unknown.
        Assert.Equal(New Integer() {2, 11}, aGroupDesc.UploadOrder("P_TEMP"))
        ' P_TEMP has download position 1 but upload position 2, so the two orders are read from
        ' separate cells while the tree ID stays 11.
        Assert.Equal(New Integer() {1, 11}, aGroupDesc.DownloadOrder("P_TEMP"))
        ' The download cell of P_FWVER is empty, so its position is Integer.MaxValue and it sorts
        ' after every numbered item.
        Assert.Equal(New Integer() {Integer.MaxValue, 15}, aGroupDesc.DownloadOrder("P_FWVER"))
        ' P_MODE is not an item of group 2, so UploadOrder returns Nothing rather than an array.
        Assert.Null(aGroupDesc.UploadOrder("P_MODE"))
    End Sub

    <Fact>
    Public Sub LoadOrderUsesTheIdWhenAnOrderColumnIsMissing()
        ' The pattern matches DTM_UploadOrder both self-closing and with text, and replaces each
        ' match with an empty string, so only the download order column is left.
        Dim aHost As CHostModel = CSampleModel.Open("<DTM_UploadOrder(?: />|>[^<]*</DTM_UploadOrder>)", String.Empty)
        ' Build runs inside Traced so that the warning about the one-sided order column is
        ' captured while the build still succeeds.
        Dim strTrace As String = CSampleModel.Traced(Sub() Assert.True(aHost.Build()))
        Assert.Contains("Column DTM_DownloadOrder exists, however not column DTM_UploadOrder", strTrace)
        Dim aGroupDesc As New CTrovisGroupDesc(aHost.ModelDatabase)
        Assert.True(aGroupDesc.Open("2"))
        ' With one column missing, both orders give position -1, the download order included
        ' although its column is still there, and only tree ID 11 is left to order by.
        Assert.Equal(New Integer() {-1, 11}, aGroupDesc.UploadOrder("P_TEMP"))
        Assert.Equal(New Integer() {-1, 11}, aGroupDesc.DownloadOrder("P_TEMP"))
    End Sub

    <Fact>
    Public Sub BlockDataGivesTagDataOfTheSelectedBlockFromItsFirstRow()
        Dim aHost As CHostModel = CSampleModel.Build()
        ' CTrovisBlockData reads from the host's DependTables, not from the model database.
        Dim aBlockData As New CTrovisBlockData(aHost.DependTables)
        ' A key that names no block makes Select return False.
        Assert.False(aBlockData.Select(New CProcessKey("NOBLOCK")))
        Assert.True(aBlockData.Select(New CProcessKey("PRMS")))
        Assert.Equal("abc", aBlockData.GetTagData("P_TAG", String.Empty).StartValue)
        ' A new Select starts the search again at the first row.
        Assert.True(aBlockData.Select(New CProcessKey("PRMS")))
        Dim aTagData As CProcessTagData = aBlockData.GetTagData("P_LIMIT", String.Empty)
        ' These data cells come back as stored strings: the range 0..100 is text here, not a
        ' parsed range.
        Assert.Equal(New String() {"P_TEMP", "°C", "0..100", "100"}, _
                     New String() {aTagData.Text, aTagData.Unit, aTagData.Range, aTagData.StartValue})
        ' P_TEMP's Unit reads ?Unit? here, while ResolveDepend in the temperature test gives °C,
        ' so block data does not resolve units.
        Assert.Equal("?Unit?", aBlockData.GetTagData("P_TEMP", String.Empty).Unit)
    End Sub

    <Fact>
    Public Sub ParseBlockGivesOneRowPerTagAndPrepareInitSucceeds()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aBlock As CBlock = DirectCast(aHost.Blocks.GetBlock(New CProcessKey("PRMS")), CBlock)
        Dim aTable As CTrovisDependTable = aHost.Parser.ParseBlock(aBlock)
        ' ParseBlock gives one row per PRMS tag, 10 as in the descriptor's TagCount, and 19
        ' property columns.
        Assert.Equal(New Integer() {10, 19}, New Integer() {aTable.RowCount, aTable.ColCount})
        ' Cells are addressed by row and column name.
        Assert.Equal("P_CODE", aTable.GetItem(6, "ID"))
        Assert.Equal("100", aTable.GetItem(1, "Default"))
        Assert.True(aBlock.PrepareInit(aTable))
        ' PrepareInit signals a missing table by returning False.
        Assert.False(aBlock.PrepareInit(Nothing))
        ' After PrepareInit each tag's ID property equals its own name, so each tag received the
        ' row whose ID is that name.
        For nTag As Integer = 0 To aBlock.Tags.Count - 1
            Assert.Equal(aBlock.Tags(nTag).Name, DirectCast(aBlock.Tags(nTag), CParameter).GetPropertyString("ID"))
        Next

        Dim aGroupTable As CTrovisDependTable = aHost.Parser.ParseGroups()
        Dim aSeparatorTable As CTrovisDependTable = aHost.Parser.ParseSeparators()
        ' ParseGroups gives 17 rows, and ParseSeparators 3.
        Assert.Equal(New Integer() {17, 3}, New Integer() {aGroupTable.RowCount, aSeparatorTable.RowCount})
        Dim aGroup As CHostGroup = aHost.GetGroup("2")
        ' The same group table is passed in three places, and PrepareInit fails with False once
        ' the first one is Nothing.
        Assert.True(aGroup.PrepareInit(aGroupTable, aGroupTable, aGroupTable, aSeparatorTable, New Hashtable))
        Assert.False(aGroup.PrepareInit(Nothing, aGroupTable, aGroupTable, aSeparatorTable, New Hashtable))
    End Sub

    <Fact>
    Public Sub JoinGivesTheMatchingRowTheDependsOfTheOtherTable()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aTable As CTrovisDependTable = aHost.Parser.ParseBlock(DirectCast(aHost.Blocks.GetBlock(New CProcessKey("PRMS")), CBlock))
        Dim aNames As New CTrovisDependTable
        ' Create fixes the row count and the column names of a table whose cells are filled
        ' afterwards with SetDepend.
        aNames.Create(1, New String() {"ID", "Name"})
        ' The key is the very depend object from row 6 (P_CODE) of the parsed block, so the join
        ' matches this row to it.
        aNames.SetDepend(0, 0, aTable.GetDepend(6, aTable.GetColIndex("ID")))
        Dim aName As CProcessDepend = aHost.Parser.ParseProperty("Name", """Code""")
        aNames.SetDepend(0, 1, aName)
        ' Join keeps all 10 rows and 19 columns of aTable and puts the Name depend of aNames only
        ' into the row whose ID matches: row 6 gets aName, while row 5 keeps its own depend
        ' object.
        Dim aJoined As CTrovisDependTable = aTable.Join(aNames, "ID", "ID")
        Assert.Equal(New Integer() {10, 19, 1}, New Integer() {aJoined.RowCount, aJoined.ColCount, aJoined.GetColIndex("Name")})
        Assert.Same(aName, aJoined.GetDepend(6, aJoined.GetColIndex("Name")))
        Assert.Same(aTable.GetDepend(5, aTable.GetColIndex("Name")), aJoined.GetDepend(5, aJoined.GetColIndex("Name")))
    End Sub

    <Fact>
    Public Sub ParsePropertyGivesTheDependOfEachExpressionKind()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aParser As CTrovisDependParser = aHost.Parser
        ' Text parses a relation as a Name property, resolves it with Nothing and returns the
        ' value as text.
        Dim Text As Func(Of String, String) = Function(astrRelation) _
            aParser.ParseProperty("Name", astrRelation).Resolve(Nothing).Value.ToString()
        ' "1..x" keeps its text; the range of P_TEMP is parsed for that parameter.
        Assert.Equal(New String() {"abc", "Temperatur", "20", "°C", "100", "P_TEMP", "1.07", "1..x", "0..100"}, New String() { _
                     Text("""abc"""), Text("$TempName"), Text("&P_TEMP"), Text("&P_TEMP.Unit"), Text("&P_TEMP.Range.Max"), _
                     Text("&P_TEMP.comm"), Text("&VER.Firmware"), Text("1..x"), _
                     aParser.ParseParamProp(aHost.GetParameter("P_TEMP"), "Range").Value.ToString()})
        ' With an empty relation and True as the third argument, the result is the shared
        ' CNullDepend.Exemplar and not an invalid depend.
        Assert.Same(CNullDepend.Exemplar, aParser.ParseProperty("VISIBLE", String.Empty, True))
        Dim aDepend As CProcessDepend = aParser.ParseProperty("Name", "&P_TEMP")
        ' The parameter held by the depend is the host's own P_TEMP object.
        Assert.Same(aHost.GetParameter("P_TEMP"), DirectCast(aDepend, CParamValueDepend).Parameters(0))
        ' &T plus a tree ID picks a depend type by what that ID holds: 2 is a group, 11 is P_TEMP
        ' (its tree ID in group 2), and 10 is a separator.
        Assert.IsType(Of CGroupDepend)(aParser.ParseProperty("Name", "&T2"))
        Assert.IsType(Of CGroupParamDepend)(aParser.ParseProperty("Name", "&T11"))
        Assert.IsType(Of CGroupSeparatorDepend)(aParser.ParseProperty("Name", "&T10"))
        aDepend = aParser.ParseProperty("PreRead", "=IsPositive(&P_CODE)")
        ' A leading = makes a function call, and IsPositive over P_CODE evaluates to True.
        Assert.Equal(New Object() {GetType(CFunctionDepend), "True"}, New Object() {aDepend.GetType(), aDepend.Value.ToString()})
        ' A bare name such as STRUCT_CHECK refers to a structure, whose depend carries a table of
        ' 2 rows.
        Assert.Equal(2, DirectCast(aParser.ParseProperty("Name", "STRUCT_CHECK"), CStructDepend).Dependences.RowCount)
    End Sub

    <Fact>
    Public Sub UnknownReferencesAreInvalidAndTraced()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aParser As CTrovisDependParser = aHost.Parser
        Dim aRelations() As String = {"&P_NOPE", "$Nope", "&VER.Nope", "STRUCT_NOPE", "=Nope(1)", "=Max(&P_TEMP,10)", "&T99"}
        ' A VB array bound is the upper index, so this array has one slot more than aRelations,
        ' and that last slot takes the ParseParamProp result.
        Dim aDepends(aRelations.Length) As CProcessDepend
        Dim strTrace As String = CSampleModel.Traced(Sub()
            For nPos As Integer = 0 To aRelations.Length - 1
                aDepends(nPos) = aParser.ParseProperty("Name", aRelations(nPos))
            Next
            aDepends(aRelations.Length) = aParser.ParseParamProp(aHost.GetParameter("P_TEMP"), "Nope")
        End Sub)
        For Each aDepend As CProcessDepend In aDepends
            ' Every failure returns the one shared CInvalidDepend.Exemplar, so a check by identity
            ' covers all eight results.
            Assert.Same(CInvalidDepend.Exemplar, aDepend)
        Next
        ' The message for &P_NOPE names PRMS as the block that was searched.
        Assert.Contains("parameter P_NOPE not found in block PRMS", strTrace)
        Assert.Contains("language key $Nope not found", strTrace)
        Assert.Contains("column Nope not found in version table", strTrace)
        Assert.Contains("structure STRUCT_NOPE not defined", strTrace)
        Assert.Contains("can not create function Nope", strTrace)
        ' Max exists, but it returns Double while a Name property needs String, so the return type
        ' is checked against the property.
        Assert.Contains("invalid return type Double of function Max must be String", strTrace)
        Assert.Contains("parameter P_TEMP, property Nope: parameter or property not found", strTrace)
    End Sub

    <Fact>
    Public Sub ACyclicDependencyIsInvalidAndTraced()
        ' The first replacement points P_TAG's ShortName at P_EDITOR's, and the second fills the
        ' empty ShortName after $EditorName with P_TAG's (&amp; is the XML escape for &), so the
        ' two ShortNames form a loop.
        Dim aHost As CHostModel = CSampleModel.Open("<ShortName>""Tag""</ShortName>", "<ShortName>&amp;P_EDITOR.ShortName</ShortName>", _
            "(<Name>\$EditorName</Name>\s*)<ShortName />", "$1<ShortName>&amp;P_TAG.ShortName</ShortName>")
        ' Build still returns True despite the cycle, which is only reported in the trace.
        Dim strTrace As String = CSampleModel.Traced(Sub() Assert.True(aHost.Build()))
        Assert.Contains("cyclic dependency found &P_EDITOR.ShortName, currently parsed &P_EDITOR.ShortName -> &P_TAG.ShortName", strTrace)
        ' Both ShortNames in the loop fall back to #NDEF#, while P_TAG's Label, outside the loop,
        ' still resolves.
        Assert.Equal("#NDEF#", aHost.GetParameter("P_TAG").ShortName)
        Assert.Equal("#NDEF#", aHost.GetParameter("P_EDITOR").ShortName)
        Assert.Equal("Messstelle", aHost.GetParameter("P_TAG").Label)
    End Sub

    ''' <summary>
    ''' A parser that adds a creator of its own for relations starting with "~".
    ''' </summary>
    Private Class CTildeParser
        Inherits CTrovisDependParser

        Public Sub New(ByVal aHost As CHostModel)
            ' Nothing is passed as the third argument, as the plain parser in the device block
            ' test does.
            MyBase.New(aHost.ModelDatabase, aHost, Nothing)
        End Sub

        Public Shared Function AddTilde() As Boolean
            ' AddCreators is shared, so after this registration the host parser that
            ' CSampleModel.Build creates also handles relations starting with ~.
            Return AddCreators(BASIC, New TItem() {New TItem("~", AddressOf CreateTilde)})
        End Function

        Private Shared Function CreateTilde(ByVal aParser As CTrovisDependParser, ByVal astrArgs As String(), ByVal aParam As CParameter, _
                                            ByVal astrProperty As String, ByVal aDependences As CProcessDepend()) As CProcessDepend
            ' astrArgs(0) holds the whole relation, prefix included, so Substring(1) turns ~abc
            ' into abc.
            Return New CConstValueDepend(astrArgs(0).Substring(1))
        End Function
    End Class

    <Fact>
    Public Sub AnAddedCreatorParsesItsRelations()
        Assert.True(CTildeParser.AddTilde())
        Assert.Equal("abc", CSampleModel.Build().Parser.ParseProperty("Name", "~abc").Value.ToString())
    End Sub

    <Fact>
    Public Sub WithoutTheDeviceBlockGroupsAndLinkedTablesAreNotParsed()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aParser As New CTrovisDependParser(aHost.ModelDatabase, aHost, Nothing)
        ' The device block key NOPE matches no block, and afterwards ParseGroups and
        ' ParseBlockLinkedTable both return Nothing.
        aParser.Create(aHost.Groups, aHost.Blocks, New CProcessKey("NOPE"), aHost, aHost)
        Assert.Null(aParser.ParseGroups())
        Assert.Null(aParser.ParseBlockLinkedTable(New CTrovisTable()))
    End Sub

    <Fact>
    Public Sub IsRangeFuncNeedsEveryArgumentAfterTheFirst()
        ' The text must start with = after trimming; a call with no parentheses passes, an
        ' unclosed call or an empty argument after the first fails, and so does a quoted relation.
        Assert.True(CTrovisDependParser.IsRangeFunc("=F(a,b)"))
        Assert.True(CTrovisDependParser.IsRangeFunc(" =F "))
        Assert.True(CTrovisDependParser.IsRangeFunc("=F(a)"))
        Assert.False(CTrovisDependParser.IsRangeFunc("=F(a,)"))
        Assert.False(CTrovisDependParser.IsRangeFunc("=F(a,b"))
        Assert.False(CTrovisDependParser.IsRangeFunc("""=F(a,b)"""))
        Assert.False(CTrovisDependParser.IsRangeFunc("F(a,b)"))
    End Sub

    <Fact>
    Public Sub TemperaturePropertiesComeFromItsRecord()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aParameter As CParameter = aHost.GetParameter("P_TEMP")
        ' DefaultValue and the class display value both read "  2.0" from the raw default 20, so
        ' the value class divides by ten; GetClassRawValue turns "2.0" back into 20.
        Assert.Equal(New String() {"Temperatur", "Temp", "Vorlauftemperatur", "  2.0", "  2.0"}, New String() {aParameter.Label, _
                     aParameter.ShortName, aParameter.Description, aParameter.DefaultValue, aParameter.GetClassDisplayValue()})
        Dim aDefault As CProcessValue = aParameter.GetPropertyValue("Default")
        Assert.Equal(New Object() {TypeCode.Double, "20"}, New Object() {aDefault.DataType, aDefault.ToString()})
        Dim aValue As CProcessValue = aParameter.Value, aRange As CProcessRange = Nothing, strUnit As String = Nothing
        ' ResolveDepend fills the ByRef range and unit: unit °C and range 0 to 100.
        Assert.True(aParameter.ResolveDepend(aValue, aRange, strUnit))
        Assert.Equal(New String() {"°C", "0", "100"}, New String() {strUnit, aRange.Min.ToString(), aRange.Max.ToString()})
        Dim aRaw As CProcessValue = aParameter.GetClassRawValue("2.0")
        Assert.Equal(New Object() {TypeCode.Double, "20"}, New Object() {aRaw.DataType, aRaw.ToString()})
        ' OpenLanguage switches the language texts, and the Label reads the English text without a
        ' rebuild.
        aHost.ModelDatabase.OpenLanguage("eng")
        Assert.Equal("Temperature", aParameter.Label)
    End Sub

    <Fact>
    Public Sub ClassCellSelectsTheParameterClass()
        Dim aHost As CHostModel = CSampleModel.Build()
        ' Each entry pairs a parameter name with the type name that its PARAMCLASS property must
        ' resolve to, split on the space.
        For Each strPair As String In New String() {"P_TEMP CParamValueClass", "P_TAG CParamStringClass", "P_RESET CParamStringClass", _
            "P_MODE CParamListClass", "P_ENABLE CParamListClass", "P_ALARMS CParamBitListClass", "P_EDITOR CParamControlClass"}
            Dim astrPair() As String = strPair.Split(" "c)
            Assert.Equal(astrPair(1), aHost.Parser.ParseParamProp(aHost.GetParameter(astrPair(0)), "PARAMCLASS").GetType().Name)
        Next
    End Sub

    <Fact>
    Public Sub ValueClassesScaleOrConvertThroughTheirFunction()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aTemperature As CParameter = aHost.GetParameter("P_TEMP")
        ' The same factor of ten applies both ways: 55.0 shows as "  5.5", and "5.5" parses back
        ' to 55.
        Assert.Equal("  5.5", aTemperature.GetClassDisplayValue(New CProcessValue(55.0)))
        Assert.Equal("55", aTemperature.GetClassRawValue("5.5").ToString())
        ' Without a conversion only the edit format applies.
        Assert.Equal("100.00", aHost.GetParameter("P_LIMIT").DefaultValue)
        Dim aCode As CParameter = aHost.GetParameter("P_CODE")
        ' P_CODE shows its value in hex, and "0xFF" parses back to the Double 255.
        Assert.Equal("0x1A", aCode.GetClassDisplayValue())
        Dim aRaw As CProcessValue = aCode.GetClassRawValue("0xFF")
        Assert.Equal(New Object() {TypeCode.Double, "255"}, New Object() {aRaw.DataType, aRaw.ToString()})
        Assert.Equal("xyz", aHost.GetParameter("P_EDITOR").GetClassDisplayValue())
    End Sub

    <Fact>
    Public Sub ListClassesShowAndParseTheirLabelTexts()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aMode As CParameter = aHost.GetParameter("P_MODE")
        Dim aEnable As CParameter = aHost.GetParameter("P_ENABLE")
        Dim aAlarms As CParameter = aHost.GetParameter("P_ALARMS")
        ' The bit list joins the labels of all set bits with commas: value 2 shows only
        ' Untertemperatur.
        Assert.Equal(New String() {"Automatik", "Ein", "Aus", "Übertemperatur,Fühlerbruch", "Untertemperatur"}, _
                     New String() {aMode.GetClassDisplayValue(), aEnable.GetClassDisplayValue(), _
                     aEnable.GetClassDisplayValue(New CProcessValue(0.0)), aAlarms.GetClassDisplayValue(), _
                     aAlarms.GetClassDisplayValue(New CProcessValue(2L))})
        Assert.Equal("2", aMode.GetClassRawValue("Handbetrieb").ToString())
        ' A text that matches no label gives an empty value.
        Assert.True(aMode.GetClassRawValue("Nope").IsEmpty)
        Assert.Equal("0", aEnable.GetClassRawValue("Aus").ToString())
        ' 5 = 1 + 4, the two bits other than the 2 that shows Untertemperatur.
        Assert.Equal("5", aAlarms.GetClassRawValue("Übertemperatur,Fühlerbruch").ToString())
        ' After switching the language, the list labels are read in English as well.
        aHost.ModelDatabase.OpenLanguage("eng")
        Assert.Equal(New String() {"Automatic", "On", "Overtemperature,Sensor break"}, New String() { _
                     aMode.GetClassDisplayValue(), aEnable.GetClassDisplayValue(), aAlarms.GetClassDisplayValue()})
    End Sub

    <Fact>
    Public Sub AParameterWithoutRecordHasNoClassAndNoDefault()
        Dim aHost As CHostModel = CSampleModel.Build()
        ' The parameter is created in code, with no record behind it in the database.
        Dim aParameter As New CHostParameter("P_NEW", TypeCode.Double, aHost)
        Assert.Null(aParameter.DefaultValue)
        ' Without a class, any value shows as #NDEF#.
        Assert.Equal("#NDEF#", aParameter.GetClassDisplayValue(New CProcessValue(1.0)))
        Dim aEmpty As CProcessValue = aParameter.GetClassRawValue(String.Empty)
        ' The empty value keeps the parameter's Double type.
        Assert.Equal(New Object() {True, TypeCode.Double}, New Object() {aEmpty.IsEmpty, aEmpty.DataType})
        ' Even a numeric text gives an empty value, since no class exists to convert it.
        Assert.True(aParameter.GetClassRawValue("5").IsEmpty)
        Assert.Equal(-1, aParameter.IconIndex)
        Dim aValue As CProcessValue = Nothing, aRange As CProcessRange = Nothing, strUnit As String = "kg"
        ' ResolveDepend returns False and leaves the unit passed in unchanged, as the following
        ' check on kg shows.
        Assert.False(aParameter.ResolveDepend(aValue, aRange, strUnit))
        Assert.Equal("kg", strUnit)
    End Sub
End Class
