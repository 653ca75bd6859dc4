Imports ICS.Libraries.Core
Imports ICS.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Jobs J1-J4: opening a model database, languages and texts, table helpers, user levels and
''' access classes, on the sample database.
''' </summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Exposes the dictionary's positions, which only the language table base may use.
    ''' </summary>
    Private Class CDictionaryProbe
        Inherits CTrovisDictionary

        ''' <summary>
        ''' Forwards to the protected GetItem so the test can read any position directly; the
        ''' position test expects "" for -1 and for the position just past the end.
        ''' </summary>
        Public Function ItemAt(ByVal anPos As Integer) As String
            Return GetItem(anPos)
        End Function

        ''' <summary>
        ''' Forwards to the protected GetKey; with two files position 29 is expected to hold the key
        ''' "Cancel", whose item is "Abbrechen".
        ''' </summary>
        Public Function KeyAt(ByVal anPos As Integer) As String
            Return GetKey(anPos)
        End Function

        ''' <summary>
        ''' Count spans both files: 30 with the model and application files, 27 with the model file
        ''' alone, so the second file adds 30 - 27 = 3 entries.
        ''' </summary>
        Public ReadOnly Property Total() As Integer
            Get
                Return Count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Only constructs the model database and passes Nothing as the last argument; each test calls
    ''' Open itself so it can assert on the Boolean that Open returns.
    ''' </summary>
    Private Shared Function NewModel(ByVal astrFolder As String, ByVal aVersion As CVersionDesc, ByVal aDictDesc As CDictionaryDesc) As CTrovisModelDatabase
        Return New CTrovisModelDatabase(astrFolder, "Device.xml", aVersion, aDictDesc, Nothing)
    End Function

    <Fact>
    Public Sub OpenSelectsVersionCommonDatabaseAndLanguage()
        Dim aModel As CTrovisModelDatabase = CSampleModel.Open().ModelDatabase
        Assert.True(aModel.IsOpen)
        Assert.Equal("Device", aModel.Name)
        Assert.Equal("1.0", aModel.Database.Version)
        Assert.Equal("1..1.9", aModel.VersionRange.ToString())
        Assert.Equal("PRMS", aModel.SingletonBlockName)
        Assert.Equal("deu", aModel.LanguageId)
        Assert.Equal(9, aModel.GetTable("_MAINPARAMTABLE").RowCount)
        aModel.Close()
        Assert.False(aModel.IsOpen)
    End Sub

    <Fact>
    Public Sub VersionSelectionMustMatchExactlyOneRow()
        Dim strFolder As String = CSampleModel.Folder()
        ' Version "2.0" must pick a different row, whose Firmware value is "2.03" and whose range
        ' is "2..2.9".
        Dim aModel As CTrovisModelDatabase = NewModel(strFolder, New CVersionDesc("2.0", 12, 5, ""), Nothing)
        Dim strFirmware As String = String.Empty
        Assert.True(aModel.Open())
        Assert.True(aModel.Database.GetThisVersionTable.GetVersionString("Firmware", strFirmware))
        Assert.Equal("2.03", strFirmware)
        Assert.Equal("2..2.9", aModel.VersionRange.ToString())
        ' Zero ids are unset and match any row.
        Dim aVersion As New CVersionDesc("1.0", 0, 5, Nothing)
        Assert.Equal(String.Empty, aVersion.Manufacturer)
        Assert.Equal("5", aVersion.DeviceType)
        Assert.Equal(String.Empty, aVersion.SubDeviceType)
        aModel = NewModel(strFolder, aVersion, Nothing)
        Assert.True(aModel.Open())
        Assert.Equal("1..1.9", aModel.VersionRange.ToString())
        ' An empty version, a version with no row ("3.0") and a missing file name must each make
        ' Open return False.
        Assert.False(NewModel(strFolder, New CVersionDesc("", 12, 5, ""), Nothing).Open())
        Assert.False(NewModel(strFolder, New CVersionDesc("3.0", 12, 5, ""), Nothing).Open())
        Assert.False(New CTrovisModelDatabase(strFolder, "Missing.xml", aVersion, Nothing, Nothing).Open())
        ' Without a descriptor any readable file opens, with no version table.
        aModel = NewModel(strFolder, Nothing, Nothing)
        Assert.True(aModel.Open())
        Assert.Null(aModel.SingletonBlockName)
        Assert.True(aModel.VersionRange.IsEmpty)
        ' With no version descriptor the database reports "?.?" as its version.
        Assert.Equal("?.?", aModel.Database.Version)
    End Sub

    <Fact>
    Public Sub LanguagesGiveTextsOfModelAndApplication()
        Dim aModel As CTrovisModelDatabase = CSampleModel.Open().ModelDatabase
        Assert.Equal("Beispielgerät", aModel.LanguageTable.GetText("Title"))
        Assert.Equal("Anwendung", aModel.LanguageTable.GetText("_STRING", "Title"))
        Assert.Equal("OK", aModel.LanguageTable.GetTextFromFirst("Ok"))
        Assert.True(aModel.OpenLanguage("eng"))
        Assert.Equal("eng", aModel.LanguageId)
        Assert.Equal("Sample device", aModel.LanguageTable.GetText("Title"))
        Assert.Equal("Cancel", aModel.LanguageTable.GetText("_STRING", "Cancel"))
    End Sub

    <Fact>
    Public Sub MissingTextsAndLanguagesAreReported()
        Dim aModel As CTrovisModelDatabase = CSampleModel.Open().ModelDatabase
        Dim aTable As CLanguageTable = aModel.LanguageTable
        Dim strNope As String = String.Empty
        ' Traced captures the trace output, so the test can check both the "?" + key result and
        ' the "$Nope" message for a missing key.
        Dim strTrace As String = CSampleModel.Traced(Sub() strNope = aTable.GetText("Nope"))
        Assert.Equal("?Nope", strNope)
        Assert.Contains("language key $Nope not found", strTrace)
        ' "Cancel" exists only in the application texts, so the one-key GetText misses it while
        ' GetTextFromFirst finds "Abbrechen"; "_LANGUAGE" reaches the model texts, like the
        ' one-key form.
        Assert.Equal("?Cancel", aTable.GetText("Cancel"))
        Assert.Equal("?Title", aTable.GetText("_OTHER", "Title"))
        Assert.Equal("Beispielgerät", aTable.GetText("_LANGUAGE", "Title"))
        Assert.Equal("Abbrechen", aTable.GetTextFromFirst("Cancel"))
        ' "IVL" is accepted as a language, while an empty id and "fra" are rejected.
        Assert.True(aModel.OpenLanguage("IVL"))
        Assert.False(aModel.OpenLanguage(""))
        Assert.False(aModel.OpenLanguage("fra"))
        Dim strKey As String = String.Empty
        ' The blank after "$" is skipped, so the key comes out as "Title"; text without "$" is not
        ' a reference.
        Assert.True(CTrovisLanguageTable.IsTextRef("$ Title", strKey))
        Assert.Equal("Title", strKey)
        Assert.False(CTrovisLanguageTable.IsTextRef("Title", strKey))
        Assert.Equal("eng", CDictionaryDesc.LCIDToThreeLetterISO(1033))
        ' An unknown LCID such as 99999 falls back to "deu" rather than failing.
        Assert.Equal("deu", CDictionaryDesc.LCIDToThreeLetterISO(99999))
    End Sub

    <Fact>
    Public Sub OneFileDictionaryKnowsItsLanguageOnly()
        Dim strFolder As String = CSampleModel.Folder()
        ' A descriptor naming only "Device" gives the model texts alone, so every lookup of the
        ' application key "Ok" returns "?Ok".
        Dim aModel As CTrovisModelDatabase = NewModel(strFolder, New CVersionDesc("1.0", 12, 5, ""), New CDictionaryDesc("Device"))
        Assert.True(aModel.Open())
        Assert.Equal("deu", aModel.LanguageId)
        Assert.Equal("Beispielgerät", aModel.LanguageTable.GetText("Title"))
        Assert.Equal("?Ok", aModel.LanguageTable.GetText("_STRING", "Ok"))
        Assert.Equal("?Ok", aModel.LanguageTable.GetTextFromFirst("Ok"))
        ' Without a dictionary descriptor there is no language table.
        aModel = NewModel(strFolder, New CVersionDesc("1.0", 12, 5, ""), Nothing)
        Assert.True(aModel.Open())
        Assert.Null(aModel.LanguageTable)
        Assert.False(aModel.OpenLanguage("deu"))
    End Sub

    ''' <summary>
    ''' The descriptor gets the model's database before it is opened in "deu", and the probe then
    ''' opens over it; the helper asserts that both Opens succeed.
    ''' </summary>
    Private Shared Function OpenProbe(ByVal aModel As CTrovisModelDatabase, ByVal aDesc As CDictionaryDesc) As CDictionaryProbe
        Dim aProbe As New CDictionaryProbe
        aDesc.Database = aModel.Database
        Assert.True(aDesc.Open("deu"))
        Assert.True(aProbe.Open(aDesc))
        Return aProbe
    End Function

    <Fact>
    Public Sub DictionaryPositionsStayInsideItsTables()
        Dim aModel As CTrovisModelDatabase = CSampleModel.Open().ModelDatabase
        ' The two-file layout puts model texts first: position 0 is the device title, and position
        ' 29 is the last application entry.
        Dim aProbe As CDictionaryProbe = OpenProbe(aModel, New CDictionaryDesc("Device", "App", 1031))
        Assert.Equal(30, aProbe.Total)
        Assert.Equal("Beispielgerät", aProbe.ItemAt(0))
        Assert.Equal("Cancel", aProbe.KeyAt(29))
        Assert.Equal("Abbrechen", aProbe.ItemAt(29))
        Assert.Equal(String.Empty, aProbe.ItemAt(-1))
        ' With one file the position just past the end must not reach the absent second table.
        aProbe = OpenProbe(aModel, New CDictionaryDesc("Device"))
        Assert.Equal(27, aProbe.Total)
        Assert.Equal(String.Empty, aProbe.ItemAt(27))
        Assert.Equal(String.Empty, aProbe.KeyAt(27))
    End Sub

    <Fact>
    Public Sub TableHelpersReadTheSampleTables()
        Dim aModel As CTrovisModelDatabase = CSampleModel.Open().ModelDatabase
        Dim aMain As New CTrovisMainTable
        ' PrimProtocol read here is then used to open the SDC table, so the main table must open
        ' first.
        Assert.True(aMain.Open(aModel))
        Assert.Equal("DeviceFunctions.dll", aMain.GetDllPrivate())
        Assert.Equal("_SDC_HART", aMain.PrimProtocol)
        Assert.Null(aMain.GetProtocols("X"))
        Assert.Equal(4, aMain.GlobalValidateRow)
        Assert.False(aMain.IsJitParse)
        Assert.Equal(2, aMain.GetIconTable(aModel).RowCount)
        Dim aSdc As New CTrovisSDCTable
        Assert.True(aSdc.Open(aModel, aMain.PrimProtocol))
        Assert.Equal("SampleDevice", aSdc.GetDeviceBase())
        Assert.Equal("SampleDevice.gsd", aSdc.GetChannelBase())
        Assert.Equal("3", aSdc.GetNameOfType(CTrovisSDCTable.DEVICE_BUSY_RETRIES))
        Dim aFunctions As New CTrovisFunctionTable
        Assert.True(aFunctions.Open(aModel))
        ' Find returns the row of function "Max", and GetStructure gives its raw structure text
        ' "&P_TEMP,10".
        Assert.Equal("&P_TEMP,10", aFunctions.GetStructure(aFunctions.Find("ID", "Max", 0)))
        Dim aParameters As New CTrovisParameterTable
        Assert.True(aParameters.Open(aModel))
        Assert.Equal(10, aParameters.RowCount)
        Assert.Equal("STRING[10]", aParameters.GetClass(aParameters.Find("ID", "P_FWVER", 0)))
        Assert.True(aParameters.IsListClass(aParameters.Find("ID", "P_MODE", 0)))
        Assert.True(aParameters.IsEditFormat(aParameters.Find("ID", "P_TEMP", 0)))
        Assert.False(aParameters.IsEditFormat(aParameters.Find("ID", "P_MODE", 0)))
    End Sub

    <Fact>
    Public Sub ParameterClassTextsAreParsed()
        Dim strFormat As String = String.Empty
        ' A blank before "[" is tolerated and no brackets give 0; a wrong prefix or a non-number
        ' inside the brackets gives -1.
        Assert.Equal(20, CTrovisParameterTable.ParseStringPrecision("STRING [20]"))
        Assert.Equal(0, CTrovisParameterTable.ParseStringPrecision("STRING"))
        Assert.Equal(-1, CTrovisParameterTable.ParseStringPrecision("STRINGX[20]"))
        Assert.Equal(-1, CTrovisParameterTable.ParseStringPrecision("STRING[x]"))
        ' The text before the comma becomes the format and the number after it becomes the
        ' precision; with no comma the precision is 0.0, and a non-number gives -1.0.
        Assert.Equal(0.01, CTrovisParameterTable.ParseValuePrecision("%6.2f,0.01", strFormat))
        Assert.Equal("%6.2f", strFormat)
        Assert.Equal(0.0, CTrovisParameterTable.ParseValuePrecision("%5.1f", strFormat))
        Assert.Equal("%5.1f", strFormat)
        Assert.Equal(-1.0, CTrovisParameterTable.ParseValuePrecision("%5.1f,x", strFormat))
        ' For STRING ranges, blanks around ".." vanish and the other blanks become commas; for
        ' VALUE the blanks around ".." are just dropped; "#NDEF#" yields "".
        Assert.Equal("A,B..C,D", CTrovisParameterTable.PrepareRangeToParse("A B..C D", "STRING"))
        Assert.Equal("0..100", CTrovisParameterTable.PrepareRangeToParse("0 .. 100", "VALUE"))
        Assert.Equal(String.Empty, CTrovisParameterTable.PrepareRangeToParse("#NDEF#", "VALUE"))
        Assert.True(CTrovisParameterTable.IsListClass("TOGGLE"))
        Assert.False(CTrovisParameterTable.IsListClass("BITLIST"))
        Assert.True(CTrovisParameterTable.IsStringClass("ACTION"))
        Assert.False(CTrovisParameterTable.IsValueClass("STRING[8]"))
    End Sub

    <Fact>
    Public Sub ContextFreeTableMovesEditClassesAndIsReused()
        Dim aModel As CTrovisModelDatabase = CSampleModel.Open().ModelDatabase
        ' The table is named after its block plus ":ContextFree".
        Dim aTable As CTrovisContextFreeParamTable = CTrovisContextFreeParamTable.Create(aModel, "PRMS")
        Assert.Equal("PRMS:ContextFree", aTable.TableName)
        Assert.True(CTrovisContextFreeParamTable.IsContextFreeOf(aTable, "PRMS"))
        Dim nMode As Integer = aTable.Find("ID", "P_MODE", 0)
        ' A list class (L_MODE) stays in the class column with an empty Edit, while P_TEMP's
        ' format text moves to Edit and leaves its class empty.
        Assert.Equal("L_MODE", aTable.GetParamClass(nMode))
        Assert.Equal(String.Empty, aTable.GetEdit(nMode))
        Dim nTemp As Integer = aTable.Find("ID", "P_TEMP", 0)
        Assert.Equal("%5.1f,0.1", aTable.GetEdit(nTemp))
        Assert.Equal(String.Empty, aTable.GetParamClass(nTemp))
        ' A second Create for the same block must share the same underlying TurboDataTable, and an
        ' unknown block gives Nothing.
        Assert.Same(aTable.TurboDataTable, CTrovisContextFreeParamTable.Create(aModel, "PRMS").TurboDataTable)
        Assert.Null(CTrovisContextFreeParamTable.Create(aModel, "NOPE"))
    End Sub

    <Fact>
    Public Sub MainBlockIsBuiltOnceFromTheMainTable()
        Dim aModel As CTrovisModelDatabase = CSampleModel.Open().ModelDatabase
        Dim aDesc As New CMainBlockDesc
        ' The descriptor has 9 parameters at indices 0 to 8, so index 9 gives Nothing; each IDName
        ' is "_MAIN." plus the name.
        Assert.Equal(9, aDesc.ParamCount)
        Assert.Equal("PRECISION", aDesc(2).Name)
        Assert.Equal("_MAIN.PRECISION", aDesc(2).IDName)
        Assert.Equal("VALUE", aDesc(2).DataTypeStr)
        Assert.Null(aDesc(9))
        Assert.True(aModel.Database.CreateMainBlock(aDesc))
        ' Calling CreateMainBlock again must still succeed, so building twice is harmless.
        Assert.True(aModel.Database.CreateMainBlock(aDesc))
        Dim aTable As New CTrovisParameterTable
        Assert.True(aTable.Open(aModel.Database, CMainParameterTable.MAINPARAMTABLE))
        Assert.Equal(9, aTable.RowCount)
        Assert.Equal("_MAIN.PRECISION", aTable.GetID(2))
        Assert.Equal("PRECISION", aTable.GetName(2))
        Assert.Equal("3", aTable.GetDefault(2))
        ' A parameter reference becomes a quoted constant of class STRING.
        Assert.Equal("""&P_ALARMS""", aTable.GetDefault(0))
        Assert.Equal("STRING", aTable.GetClass(0))
        ' BMCP is found by Name rather than ID and is expected to have no default.
        Assert.Equal(String.Empty, aTable.GetDefault(aTable.Find("Name", "BMCP", 0)))
        ' Save writes the built table back to the model file.
        aModel.Database.Save()
        ' Reopening the saved model file through a new CTrovisDatabase proves that Save wrote the
        ' built table.
        Dim aSaved As New CTrovisDatabase(aModel.Database, "Device.xml")
        Assert.True(aSaved.Open())
        Assert.True(aSaved.ContainsTable(CMainParameterTable.MAINPARAMTABLE))
        ' Databases are looked up by name; an unknown name gives Nothing.
        Assert.Equal("App_deu", aModel.Database.GetDatabaseFromThisLocation("App_deu").Name)
        Assert.Null(aModel.Database.GetDatabaseFromThisLocation("Nope"))
    End Sub

    <Fact>
    Public Sub GenericTablesComeFromTheCommonDatabaseOnly()
        Dim aModel As CTrovisModelDatabase = CSampleModel.Open().ModelDatabase
        aModel.Database.CreateMainBlock(New CMainBlockDesc)
        ' The model's own _MAINPARAMTABLE (Default "3") is not read by GetTable.
        Dim aMain As CDatabaseTable = aModel.GetTable("_MAINPARAMTABLE")
        Assert.Equal(9, aMain.RowCount)
        Assert.Equal(String.Empty, aMain.GetItemString(2, "Default"))
        ' L_YESNO exists only in the common database, so GetTable misses it while GetCommonTable
        ' finds it; PRMS is reachable through both with 10 rows.
        Assert.Null(aModel.GetTable("L_YESNO"))
        Assert.Equal("Yes", aModel.GetCommonTable("L_YESNO").GetItemString(1, "Name"))
        Assert.Equal(10, aModel.GetCommonTable("PRMS").RowCount)
        Assert.Equal(10, aModel.GetTable("PRMS").RowCount)
        Assert.Null(aModel.GetTable("NOPE"))
        Assert.Null(aModel.GetCommonTable("NOPE"))
    End Sub

    <Fact>
    Public Sub UserLevelsGrantByLevelTable()
        ' Build is used here because Parse needs the host's parser; "Service" and the numeric
        ' level 3 both map to level id 2.
        Dim aHost As Example.CHostModel = CSampleModel.Build()
        Dim aLevels As New CUserLevelTable
        Assert.True(aLevels.Create(aHost.ModelDatabase))
        Assert.Equal(2, aLevels.GetLevelID("Service"))
        Assert.Equal(2, aLevels.GetLevelID(3))
        Assert.True(aLevels.IsGranted("Service", "4"))
        Assert.True(aLevels.Parse(aHost.Parser))
    End Sub

    <Fact>
    Public Sub UnknownUsersFallBackToObserverLevel()
        Dim aLevels As New CUserLevelTable
        ' Before Create, every user maps to level 0.
        Assert.Equal(0, aLevels.GetLevelID("Service"))
        Assert.True(aLevels.Create(CSampleModel.Open().ModelDatabase))
        Dim nLevel As Integer = -1
        ' An unknown user is traced by name and falls back to level 0, as does the unknown numeric
        ' level 9.
        Dim strTrace As String = CSampleModel.Traced(Sub() nLevel = aLevels.GetLevelID("Bob"))
        Assert.Equal(0, nLevel)
        Assert.Contains("Bob", strTrace)
        Assert.Equal(0, aLevels.GetLevelID(9))
        Assert.Equal(1, aLevels.GetLevelID("Operator"))
        ' Bob at the fallback level is still granted class "1", while Service is denied class "3".
        Assert.True(aLevels.IsGranted("Bob", "1"))
        Assert.False(aLevels.IsGranted("Service", "3"))
        Assert.True(aLevels.IsDenied("Service", "3"))
        ' Hex access classes such as "0x4" are parsed, and a class like "junk" is never granted.
        Assert.True(aLevels.IsGranted(3, "0x4"))
        Assert.True(aLevels.IsDenied(2, "0x4"))
        Assert.False(aLevels.IsGranted("Service", "junk"))
    End Sub

    <Fact>
    Public Sub ViewPropertyStateWinsOverAccessClass()
        ' Access class "4" grants level 2 but not level 1, as long as the property holds no state
        ' of its own.
        Dim aProperty As New CViewProperty("4", False)
        Assert.True(aProperty.GetState(2).IsTrue)
        Assert.True(aProperty.GetState(1).IsFalse)
        ' Xor(True, False) grants level 1 despite the class; Xor(True, True) leaves no state, so
        ' the class rules again and level 1 is refused.
        aProperty.Xor(True, False)
        Assert.True(aProperty.GetState(1).IsTrue)
        aProperty.Xor(True, True)
        Assert.True(aProperty.GetState().IsNull)
        Assert.True(aProperty.GetState(1).IsFalse)
        ' Disabling refuses even level 2, and a property with no class returns Null.
        aProperty.Enabled = False
        Assert.True(aProperty.GetState(2).IsFalse)
        Assert.True(New CViewProperty().GetState(2).IsNull)
    End Sub
End Class
