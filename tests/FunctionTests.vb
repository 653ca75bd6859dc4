Imports System.Reflection
Imports Example
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' Private functions of the sample device DLL, function depends, depend actions, global
''' validation, external controls, argument flags, call context, work progress, environment and
''' the small value descriptors (jobs J8, J13, J14, J15, J17).
''' </summary>
Public Class FunctionTests
    ''' <summary>
    ''' What the host's parameter subclass gets as the function of its external control.
    ''' </summary>
    Private Shared Function ExternalControlDepend(ByVal aParameter As CParameter) As CFunctionDepend
        ' Calls the non-public instance method GetExternalControlDepend on CParameter through
        ' reflection, passing no arguments. DirectCast lets a Nothing result pass through as
        ' Nothing, which the missing-class case depends on; any other non-CFunctionDepend result
        ' throws.
        Dim aMethod As MethodInfo = GetType(CParameter).GetMethod("GetExternalControlDepend", BindingFlags.Instance Or BindingFlags.NonPublic)
        Return DirectCast(aMethod.Invoke(aParameter, Nothing), CFunctionDepend)
    End Function

    ''' <summary>
    ''' Each host event is a flag value, so the test masks with And instead of comparing for
    ''' equality. That way, an event that carries ftArgValue together with other bits still counts
    ''' as heard.
    ''' </summary>
    Private Shared Function HeardArgValue(ByVal aHost As CHostModel) As Boolean
        For Each evEvent As IFunctionNotify.ftEvent In aHost.Events
            If (evEvent And IFunctionNotify.ftEvent.ftArgValue) <> 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' GetValue hands the payload back through a ByRef argument. Returning it boxed lets the tests
    ''' compare it with Assert.Equal(Of Object), for example against 20.0 as a Double.
    ''' </summary>
    Private Shared Function ValueOf(ByVal aValue As CProcessValue) As Object
        Dim objValue As Object = Nothing
        aValue.GetValue(objValue)
        Return objValue
    End Function

    ''' <summary>
    ''' Builds a depend owned by the host for P_TEMP's Default property, computing Max of P_TEMP and
    ''' 10 with a Double result. The Assert makes a failed parse fail the calling test immediately,
    ''' so callers can use the result directly.
    ''' </summary>
    Private Shared Function ParseMax(ByVal aHost As CHostModel) As CFunctionDepend
        Dim aDepend As New CFunctionDepend(aHost, aHost)
        Assert.True(aDepend.Parse(aHost.Parser, aHost.GetParameter("P_TEMP"), "=Max(&P_TEMP,10)", "Default", TypeCode.Double))
        Return aDepend
    End Function

    <Fact>
    Public Sub PrivateFunctionMaxFromFunctionTableGivesGreatestArgument()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aFunction As New CPrivateFunction
        Dim strArgs As String = String.Empty
        Assert.True(aFunction.Parse(aHost.Parser, "Max", strArgs, TypeCode.Double))
        Assert.Equal("&P_TEMP,10", strArgs)
        Assert.Equal("DeviceFunctions.dll", aFunction.GetFunctionInfo()(CPrivateFunction.MODULENAME))
        ' The arguments are the P_TEMP parameter and the constant 10.0. Max returns 20.0, which
        ' shows that P_TEMP holds 20 in the sample model.
        Dim aArgs() As IFunctionArgument = {New CParamArgument(aHost.GetParameter("P_TEMP")), New CValueArgument(New CProcessValue(10.0))}
        Assert.Equal(Of Object)(20.0, ValueOf(aFunction.Execute(aArgs, aHost.Environment)))
    End Sub

    <Fact>
    Public Sub PrivateFunctionCreateRejectsWrongReturnTypeAndMissingTargets()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim strAppPath As String = aHost.Environment.AppPath
        Dim aFunction As New CPrivateFunction
        ' Create distinguishes three outcomes. It returns 0 when the module and method exist but
        ' Max's Double result does not match the requested Boolean. It returns -1 when the module,
        ' the method or the assembly name cannot be resolved. It returns 1 on success.
        Assert.Equal(0, aFunction.Create("DeviceFunctions.dll", "Max", strAppPath, TypeCode.Boolean))
        ' After a failed Create the function is not executable. Execute then returns the shared
        ' CProcessValue.Empty rather than throwing.
        Assert.False(aFunction.IsExecutable(TypeCode.Double))
        Assert.True(aFunction.Execute(New IFunctionArgument() {}, aHost.Environment) Is CProcessValue.Empty)
        Dim strArgs As String = String.Empty
        ' Traced runs the action and returns the trace it produced, so the test can check that the
        ' message names both the actual and the required return type.
        Dim strTrace As String = CSampleModel.Traced(Sub() Assert.False(aFunction.Parse(aHost.Parser, "Max", strArgs, TypeCode.Boolean)))
        Assert.Contains("invalid return type Double of function Max must be Boolean", strTrace)
        ' A cell of a String column cannot hold the Double function.
        Assert.True(aHost.Parser.ParseProperty("Default", "=Max(&P_TEMP,10)") Is CInvalidDepend.Exemplar)
        Assert.Equal(-1, aFunction.Create("Missing.dll", "Max", strAppPath, TypeCode.Double))
        Assert.Equal(-1, aFunction.Create("DeviceFunctions.dll", "Nope", strAppPath, TypeCode.Double))
        ' The display name repeats its Culture key, so it cannot be parsed. Create must report
        ' this as -1 instead of letting the exception escape.
        Assert.Equal(-1, aFunction.Create("DeviceFunctions, Version=1.0.0.0, Culture=neutral, Culture=neutral", "Max", strAppPath, TypeCode.Double))
        Assert.False(aFunction.Parse(aHost.Parser, "Nope", strArgs, TypeCode.Double))
        Assert.Equal(1, aFunction.Create("DeviceFunctions.dll", "Max", strAppPath, TypeCode.Double))
    End Sub

    <Fact>
    Public Sub FunctionDependEvaluatesUnderActionAndNamesItsFunction()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aDepend As CFunctionDepend = ParseMax(aHost)
        ' The depend's Name is the function name with a "[FUNC]" prefix. Its Parameters list holds
        ' only the parameters referenced with & in the arguments, here just P_TEMP.
        Assert.Equal("[FUNC]Max", aDepend.Name)
        Assert.Equal(New CParameter() {aHost.GetParameter("P_TEMP")}, aDepend.Parameters)
        Assert.Equal(Of Object)(20.0, ValueOf(aDepend.Value))
        ' Executing under aaReadDevice sets the environment action to efReadDevice, and that
        ' setting stays after the call. The call context's CurrentAction returns to aaUnkown, so
        ' only the context is reset afterwards.
        Assert.Equal(Of Object)(20.0, ValueOf(aDepend.Execute(CCallContext.eAction.aaReadDevice)))
        Assert.Equal(TCurrentAction.efReadDevice, aHost.Environment.CurrentAction)
        Assert.Equal(CCallContext.eAction.aaUnkown, aHost.CallContext.CurrentAction)
        ' A nested call keeps its own commas.
        Dim aNested As New CFunctionDepend(aHost, aHost)
        Assert.True(aNested.Parse(aHost.Parser, aHost.GetParameter("P_TEMP"), "=Max(&P_TEMP,=HexConvert(0,1E))", "Default", TypeCode.Double))
        ' The inner HexConvert result becomes Max's second argument. Because the outcome is 30
        ' rather than P_TEMP's 20, the inner call's value is the larger one.
        Assert.Equal(Of Object)(30.0, ValueOf(aNested.Value))
    End Sub

    <Fact>
    Public Sub DependActionRunsBooleanFunctionUnderPropertyAction()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim bCalled As Boolean = False
        Dim aAction As New CDependAction(aHost.Parser.ParseProperty("PreRead", "=IsPositive(&P_TEMP)"), "PreRead", CCallContext.eAction.aaUnkown, "P_TEMP")
        Assert.True(aAction.IsExecutable(TypeCode.Boolean))
        ' ExecuteBool returns the function's Boolean result and sets bCalled ByRef to show that
        ' the function ran. With P_TEMP at 20 IsPositive is True; with -1 it is False, yet bCalled
        ' is still True.
        Assert.True(aAction.ExecuteBool(bCalled))
        Assert.True(bCalled)
        Assert.Equal(TCurrentAction.efReadDevice, aHost.Environment.CurrentAction)
        aAction = New CDependAction(aHost.Parser.ParseProperty("PreEdit", "=IsPositive(-1)"), "PreEdit", CCallContext.eAction.aaUnkown, "P_TEMP")
        Assert.False(aAction.ExecuteBool(bCalled))
        Assert.True(bCalled)
        Assert.Equal(TCurrentAction.efSetParam, aHost.Environment.CurrentAction)
    End Sub

    <Fact>
    Public Sub DependActionEmptyNonBooleanAndMissingClass()
        Dim aHost As CHostModel = CSampleModel.Build()
        ' bCalled starts as True so the test can prove that an empty action clears it.
        Dim bCalled As Boolean = True
        ' An action over CNullDepend counts as executable for Boolean and returns True without
        ' running anything, so bCalled becomes False. Its conversion yields an empty string.
        Dim aEmpty As New CDependAction(CNullDepend.Exemplar, "PreEdit", CCallContext.eAction.aaUnkown, "P_TEMP")
        Assert.True(aEmpty.IsExecutable(TypeCode.Boolean))
        Assert.True(aEmpty.ExecuteBool(bCalled))
        Assert.False(bCalled)
        Assert.Equal(String.Empty, aEmpty.ExecuteConversion(CDependAction.RAWTODISPLAY, New CProcessValue(1.0), bCalled))
        Dim aMax As New CDependAction(ParseMax(aHost), "PreEdit", CCallContext.eAction.aaUnkown, "P_TEMP")
        ' Max returns a Double, so the Boolean check fails. The array overload succeeds because
        ' the list offered includes Double.
        Assert.False(aMax.IsExecutable(TypeCode.Boolean))
        Assert.True(aMax.IsExecutable(New TypeCode() {TypeCode.String, TypeCode.Double}))
        ' A parameter without a class has no external control; no exception.
        Assert.Null(ExternalControlDepend(New CHostParameter("P_NEW", TypeCode.String, aHost)))
    End Sub

    <Fact>
    Public Sub GlobalValidateRunsOnceUnderNotifiedAction()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aMainTable As New CTrovisMainTable
        Assert.True(aMainTable.Open(aHost.ModelDatabase))
        ' The main table's GLOBALVALIDATE cell, read from the model database, holds the global
        ' validation formula over P_TEMP and P_LIMIT.
        Dim strCell As String = aMainTable.GetNameOfType(CTrovisMainTable.GLOBALVALIDATE)
        Assert.Equal("=IsPositive(&P_TEMP,&P_LIMIT)", strCell)
        Dim aValidate As New CGlobalValidate(aHost.Parser.ParseProperty("PreWrite", strCell))
        aHost.Environment.SetAction(TCurrentAction.ACTION_UNDEFINED)
        ' Without a preceding NotifyAction, Execute runs nothing, and the environment keeps the
        ' undefined action it was reset to.
        aValidate.Execute(CCallContext.eAction.aaResolved)
        Assert.Equal(TCurrentAction.ACTION_UNDEFINED, aHost.Environment.CurrentAction)
        ' NotifyAction arms the validation with aaReadDevice, so the next Execute runs the
        ' function under efReadDevice.
        aValidate.NotifyAction(CCallContext.eAction.aaReadDevice)
        aValidate.Execute(CCallContext.eAction.aaResolved)
        Assert.Equal(TCurrentAction.efReadDevice, aHost.Environment.CurrentAction)
        aHost.Environment.SetAction(TCurrentAction.ACTION_UNDEFINED)
        ' A third Execute leaves the action undefined. A notification therefore covers only one
        ' run, and each validation needs its own NotifyAction first.
        aValidate.Execute(CCallContext.eAction.aaResolved)
        Assert.Equal(TCurrentAction.ACTION_UNDEFINED, aHost.Environment.CurrentAction)
    End Sub

    <Fact>
    Public Sub ExternalControlWritesEditedTextBackToParameter()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aEditor As CParameter = aHost.GetParameter("P_EDITOR")
        ' The control is built from P_EDITOR's external control depend. Create with the client id
        ' "gui1" produces a WinForms TextBox that shows the parameter's text "xyz".
        Dim aControl As New CExternalControl(ExternalControlDepend(aEditor))
        Assert.True(aControl.Create("gui1"))
        Assert.IsType(Of System.Windows.Forms.TextBox)(aControl.FormControl)
        Assert.Equal("xyz", aControl.FormControl.Text)
        ' Editing the TextBox text writes the new text to the parameter. The host records an
        ' ftArgValue event and "gui1" as the last client.
        aControl.FormControl.Text = "edited"
        Assert.Equal("edited", aEditor.Value.ToString())
        Assert.True(HeardArgValue(aHost))
        Assert.Equal("gui1", aHost.LastClient)
        ' The first Close succeeds. A second Close on an already closed control returns False.
        Assert.True(aControl.Close())
        Assert.False(aControl.Close())
        ' A function whose result is no control creates none.
        Assert.False(New CExternalControl(ParseMax(aHost)).Create("gui2"))
    End Sub

    <Fact>
    Public Sub PostEditAssignCopiesTemperatureIntoLimit()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aTemperature As CParameter = aHost.GetParameter("P_TEMP")
        aTemperature.SetValue(New CProcessValue(30.0), False)
        ' DoPostEdit runs P_TEMP's PostEdit assignment, which copies the new 30.0 into P_LIMIT and
        ' raises a value notification.
        Assert.True(aTemperature.DoPostEdit())
        Assert.Equal(Of Object)(30.0, ValueOf(aHost.GetParameter("P_LIMIT").Value))
        Assert.True(HeardArgValue(aHost))
    End Sub

    <Fact>
    Public Sub ArgumentTokensOfANumericParameterReadItsTextProperties()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aTemperature As New CParamArgument(aHost.GetParameter("P_TEMP"))
        ' GetObjectFromToken maps a token name to a text property of the parameter: "Unit" gives
        ' the unit and "Name" the display name from the sample data.
        Assert.Equal(New Object() {"°C", "Temperatur"}, New Object() {aTemperature.GetObjectFromToken("Unit"), aTemperature.GetObjectFromToken("Name")})
        ' A "&T21" reference parsed for the Name property yields a group parameter depend. Its
        ' FuncArgument resolves tokens in the same way.
        Dim aMode As IFunctionArgument = DirectCast(aHost.Parser.ParseProperty("Name", "&T21"), CGroupParamDepend).FuncArgument
        Assert.Equal("Betriebsart", aMode.GetObjectFromToken("Name"))
    End Sub

    <Fact>
    Public Sub AWrittenValueThatDoesNotConvertIsDropped()
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aLimit As CParameter = aHost.GetParameter("P_LIMIT")
        aLimit.SetValue(New CProcessValue(5.0), False)
        Dim aArgument As New CParamArgument(aLimit)
        ' Setting Value only buffers the text; Detach converts it and writes it to the parameter.
        ' "abc" does not convert, so Detach returns ftNothing, P_LIMIT keeps 5.0 and no event is
        ' raised.
        aArgument.Value = "abc"
        Assert.Equal(IFunctionNotify.ftEvent.ftNothing, aArgument.Detach())
        Assert.Equal(Of Object)(5.0, ValueOf(aLimit.Value))
        Assert.False(HeardArgValue(aHost))
        ' "12.5" converts, so Detach reports ftArgValue and P_LIMIT becomes 12.5.
        aArgument.Value = "12.5"
        Assert.Equal(IFunctionNotify.ftEvent.ftArgValue, aArgument.Detach())
        Assert.Equal(Of Object)(12.5, ValueOf(aLimit.Value))
    End Sub

    <Fact>
    Public Sub RemoteLoaderTakesOnlyDllOrExeAsFileAndMapsSubToEmpty()
        Dim aLoader As New CRemoteLoader(Nothing)
        ' The extension check ignores case, as "Funcs.DLL" shows. A dotted name such as
        ' "Company.Functions" does not count as a file.
        Assert.True(aLoader.HasExtention("Funcs.DLL"))
        Assert.True(aLoader.HasExtention("Funcs.exe"))
        Assert.False(aLoader.HasExtention("Company.Functions"))
        ' aReturnType starts as Object so that each call visibly overwrites it.
        Dim aReturnType As TypeCode = TypeCode.Object
        ' A fully qualified name is resolved inside the given assembly, and a Sub such as
        ' GC.Collect maps to TypeCode.Empty. The unqualified "HexConvert" resolves to String, and
        ' an unknown name returns False.
        Assert.True(aLoader.GetMethodeReturnType(GetType(GC).Assembly, "System.GC.Collect", aReturnType))
        Assert.Equal(TypeCode.Empty, aReturnType)
        Dim aDevice As Assembly = GetType(DeviceFunctions.CDeviceFunctions).Assembly
        Assert.True(aLoader.GetMethodeReturnType(aDevice, "HexConvert", aReturnType))
        Assert.Equal(TypeCode.String, aReturnType)
        Assert.False(aLoader.GetMethodeReturnType(aDevice, "Nope", aReturnType))
    End Sub

    <Fact>
    Public Sub ArgPropertiesMapDirectoryFlagsToTheOtherFlagWords()
        ' Built from directory flags, the properties report Visible and Individual and nothing
        ' else. Each of the other flag words carries only its own visible bit, because Individual
        ' is not carried over here.
        Dim aProperties As New CArgProperties(TDirectoryFlags.efDirVisible Or TDirectoryFlags.efDirIndividual)
        Assert.True(aProperties.Visible AndAlso aProperties.Individual)
        Assert.False(aProperties.Locked OrElse aProperties.Readable OrElse aProperties.Writeable)
        Assert.Equal(TDirectoryFlags.efDirVisible Or TDirectoryFlags.efDirIndividual, aProperties.DirectoryFlags)
        Assert.Equal(TTreeItemFlags.efTreeItemVisible, aProperties.TreeItemFlags)
        Assert.Equal(TParameterFlags.efParamVisible, aProperties.ParameterFlags)
        Assert.Equal(TSeparatorFlags.efSeparatorVisible, aProperties.SeparatorFlags)
    End Sub

    <Fact>
    Public Sub ArgPropertiesNullStateDefaultsAndArgumentOverride()
        ' A default-constructed instance is null, and all of its flag words are zero.
        Dim aNull As New CArgProperties
        Assert.True(aNull.IsNull)
        Assert.Equal(0, CInt(aNull.ParameterFlags) + CInt(aNull.DirectoryFlags) + CInt(aNull.TreeItemFlags))
        ' The Shared helpers accept Nothing and fall back to defaults: visible, writeable,
        ' readable and invalid are True; locked, modified and non-persistent are False.
        Assert.True(CArgProperties.IsVisible(Nothing) AndAlso CArgProperties.IsWriteable(Nothing) AndAlso CArgProperties.IsReadable(Nothing))
        Assert.True(CArgProperties.IsInvalid(Nothing))
        Assert.False(CArgProperties.IsLocked(Nothing) OrElse CArgProperties.IsModified(Nothing) OrElse CArgProperties.IsNonPersistent(Nothing))
        ' A parameter argument keeps a flag write only when it differs from the parameter.
        Dim aHost As CHostModel = CSampleModel.Build()
        Dim aTemperature As CParameter = aHost.GetParameter("P_TEMP")
        Dim aFlags As TParameterFlags = aTemperature.ArgProperties.ParameterFlags
        Assert.False(aTemperature.IsLocked)
        Dim aArgument As New CParamArgument(aTemperature)
        ' Writing the parameter's own flags counts as no change, so Detach reports ftNothing.
        aArgument.ParameterFlags = aFlags
        Assert.Equal(IFunctionNotify.ftEvent.ftNothing, aArgument.Detach())
        ' Writing the parameter's own flags back drops the earlier write.
        aArgument.ParameterFlags = aFlags Or TParameterFlags.efParamLocked
        aArgument.ParameterFlags = aFlags
        Assert.Equal(IFunctionNotify.ftEvent.ftNothing, aArgument.Detach())
        ' This write differs from the parameter's flags, so Detach reports ftArgState and locks
        ' P_TEMP.
        aArgument.ParameterFlags = aFlags Or TParameterFlags.efParamLocked
        Assert.Equal(IFunctionNotify.ftEvent.ftArgState, aArgument.Detach())
        Assert.True(aTemperature.IsLocked)
        ' So does a group item's own tree flags, written back to a separator argument.
        Dim aGroup As CHostGroup = aHost.GetGroup("2")
        ' The separator argument pairs group item "10" with that item's separator. Flipping its
        ' Locked bit and then writing the original back leaves the original flags.
        Dim aSeparator As New CGroupSeparatorArgument(aGroup.GetItem("10"), aGroup.IGIAGetSeparator("10"))
        Dim aTreeFlags As TTreeItemFlags = aSeparator.TreeItemFlags
        aSeparator.TreeItemFlags = aTreeFlags Xor TTreeItemFlags.efTreeItemLocked
        aSeparator.TreeItemFlags = aTreeFlags
        Assert.Equal(aTreeFlags, aSeparator.TreeItemFlags)
    End Sub

    <Fact>
    Public Sub CallContextMapsActionsAndInterimHidesOrigin()
        Assert.Equal(TCurrentAction.efNoCall, CCallContext.GetAction(CCallContext.eAction.aaDefault))
        Assert.Equal(TCurrentAction.efSetParam, CCallContext.GetAction(CCallContext.eAction.aaGUISetParam))
        Assert.Equal(TCurrentAction.efInitBlk, CCallContext.GetAction(CCallContext.eAction.aaLoadFile))
        Assert.Equal(TCurrentAction.efCheckBlk, CCallContext.GetAction(CCallContext.eAction.aaSaveFile))
        Assert.ThrowsAny(Of Exception)(Function() CCallContext.GetAction(CType(11, CCallContext.eAction)))
        Dim aContext As New CCallContext
        ' CurrentAction returns the interim action while one is set and falls back to the origin
        ' action once the interim is aaUnkown.
        aContext.OriginAction = CCallContext.eAction.aaReadDevice
        aContext.InterimsAction = CCallContext.eAction.aaGUISetParam
        Assert.Equal(CCallContext.eAction.aaGUISetParam, aContext.CurrentAction)
        aContext.InterimsAction = CCallContext.eAction.aaUnkown
        Assert.Equal(CCallContext.eAction.aaReadDevice, aContext.CurrentAction)
    End Sub

    <Fact>
    Public Sub WorkProgressKeepsOnlyValidProgressUntilFinished()
        Dim aProgress As IWorkProgress = New CWorkProgress("order")
        Assert.Equal("order", aProgress.Key)
        ' A new progress starts at -1. The setter accepts 40 but ignores 150, while SetMessage
        ' stores 150 without that check. Finished resets the value to IDLE.
        Assert.Equal(-1, aProgress.Progress)
        aProgress.Progress = 40
        aProgress.Progress = 150
        Assert.Equal(40, aProgress.Progress)
        aProgress.SetMessage(150, String.Empty)
        Assert.Equal(150, aProgress.Progress)
        aProgress.Finished(True)
        Assert.Equal(CWorkProgress.IDLE, aProgress.Progress)
    End Sub

    <Fact>
    Public Sub HostEnvironmentSettersShowThroughAppEnvironment()
        ' Built with language "deu" and user level 2. Each setter's value is then read back
        ' through the IAppEnvironment interface. The operation phase stays undefined and the event
        ' log stays Nothing.
        Dim aHostEnvironment As New CHostEnvironment("deu", 2)
        Dim aEnvironment As IAppEnvironment = aHostEnvironment
        aHostEnvironment.SetLanguageId("eng")
        aHostEnvironment.SetUserLevel(1)
        aHostEnvironment.SetAction(TCurrentAction.efWriteDevice)
        aHostEnvironment.SetInstanceInfo("TIC-1", "V1")
        Assert.Equal("eng", aEnvironment.Language)
        Assert.Equal(1, aEnvironment.UserLevel)
        Assert.Equal(TCurrentAction.efWriteDevice, aEnvironment.CurrentAction)
        Assert.Equal("TIC-1", aEnvironment.SystemTag)
        Assert.Equal("V1", aEnvironment.VersionInformationName)
        Assert.Equal(TOperationPhase.PHASE_UNDEFINED, aEnvironment.OperationPhase)
        Assert.Null(aEnvironment.EventLog)
    End Sub
End Class
