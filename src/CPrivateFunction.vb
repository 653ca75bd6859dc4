' Loads a function from an assembly named by a module string, checks that its return type matches
' what the caller expects, and later invokes it through reflection. Create, or Parse, which first
' looks the function up in the function table, must run before any Execute, because it sets the
' flag and return type that Execute and IsExecutable test. Create and Execute resolve the module
' string the same way. They validate its parts, choose between loading by name or from a file
' path, then load through CRemoteLoader. AttachArgs runs before each call to attach argument
' objects to the user level, and DetachArgs runs after it to collect their notify flags.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog
Imports MIDETRA.DTM.PrivateFunctions

Public Class CPrivateFunction
	Public Const MODULENAME As String = "ModuleName"
	Public Const FUNCNAME As String = "Name"
	Public Const APPPATH As String = "AppPath"

	Private m_strModulName As String = String.Empty
	Private m_strName As String = String.Empty
	''' <summary>
	''' True only after Create found the method and its return type equaled the requested one;
	''' Execute and IsExecutable check it first.
	''' </summary>
	Private m_Exists As Boolean = False
	''' <summary>
	''' Return type the loader actually reported, kept even on a mismatch so Parse can name it in
	''' its error text.
	''' </summary>
	Private m_ReturnType As TypeCode = TypeCode.Empty

	Private m_EventLog As IEventLog = Nothing

	''' <summary>
	''' Keys a four-part assembly string must carry after its name; GetAssemblyString clones this
	''' array per call because it clears matched entries.
	''' </summary>
	Private Shared ReadOnly ASSEMBLYKEYS() As String = _
		New String() {"Version", "Culture", "PublicKeyToken"}

	Public Sub New()

	End Sub

	Public Sub New(ByVal aEventLog As IEventLog)
		m_EventLog = aEventLog
	End Sub

	Private Function GetAssemblyString(ByVal astrAssemblyString As String) As String
		Dim strAss() As String = astrAssemblyString.Split(","c)
		If strAss.Length < 1 Then Return String.Empty
		' Only a four-part string is checked; any other part count is returned unchanged.
		If strAss.Length = 4 Then
			Dim strCheck() As String = ASSEMBLYKEYS.Clone
			Dim nFound As Integer = 0
			For i As Integer = 1 To strAss.Length - 1
				Dim strPart As String = strAss(i).Trim
				For j As Integer = 0 To strCheck.Length - 1
					Dim strKey As String = strCheck(j)
					' Cleared slots compare equal to Nothing, so each key can match at most one
					' part; a repeated key leaves another key unmatched.
					If strKey <> Nothing AndAlso strPart.StartsWith(strKey) Then
						Array.Clear(strCheck, j, 1)
						strPart = String.Empty
						nFound += 1
						Exit For
					End If
				Next
			Next
			' strCheck keeps its length of three after clearing, so all three keys must be found,
			' e.g. "Name, Version=..., Culture=..., PublicKeyToken=..." gives nFound 3 and passes.
			If nFound <> strCheck.Length Then
				CTraceLog.TraceErrorCC(m_EventLog, "Invalid Assemblystring: {0}", astrAssemblyString)
				Return String.Empty
			End If
		End If
		Return astrAssemblyString
	End Function

	''' <summary>
	''' Chooses between loading from a file and loading by name, judged on the first comma part.
	''' </summary>
	Private Function CheckLoadFromMethode(ByVal astrAssemblyString As String) As Boolean
		Dim strAss() As String = astrAssemblyString.Split(","c)
		Dim strPrimary As String = strAss(0)
		' Text that cannot be a path is loaded by name.
		If strPrimary.IndexOfAny(IO.Path.InvalidPathChars) <> -1 Then Return False
		Dim Loader As New CRemoteLoader(m_EventLog)
		If Loader.HasExtention(strPrimary) Then Return True
		If Not Loader.HasFullPath(strPrimary) Then Return False
		' A full path without an extension counts as a file only when no further comma parts
		' follow it.
		Return strAss.Length <= 1
	End Function

	Private Function GetLoadFromFullPath(ByVal astrAssemblyString As String, ByVal aStrAppPath As String) As String
		Dim Loader As New CRemoteLoader(m_EventLog)
		If Loader.HasFullPath(astrAssemblyString) Then
			Return astrAssemblyString
		Else
			' The application path is prefixed as is with no separator added, so it must already
			' end in one.
			Return aStrAppPath & astrAssemblyString
		End If
	End Function

	Protected Function Execute(ByVal aFuncArguments As IFunctionArgument(), _
			ByVal aEnvironment As IAppEnvironment, ByVal aReturnTypes As TypeCode()) As CProcessValue
		' Also returns Empty when AttachArgs yielded Nothing because an argument had no
		' FuncArgument.
		If Not m_Exists OrElse aFuncArguments Is Nothing Then Return CProcessValue.Empty
		Dim strAssemblyString As String = GetAssemblyString(m_strModulName)
		Dim bCheckFromMethode As Boolean = CheckLoadFromMethode(strAssemblyString)
		' Same resolution as Create, except that relative file names are taken against the
		' environment's AppPath instead of the path given to Create.
		If bCheckFromMethode Then strAssemblyString = GetLoadFromFullPath(strAssemblyString, aEnvironment.AppPath)
		Dim Loader As New CRemoteLoader(m_EventLog)
		Dim Assembly As System.Reflection.Assembly = Nothing
		If bCheckFromMethode Then
			Assembly = Loader.LoadFromAssembly(strAssemblyString)
		Else
			Assembly = Loader.LoadAssembly(strAssemblyString)
		End If
		If Assembly Is Nothing Then Return CProcessValue.Empty

		' The method is matched against the same two-element argument array that is later passed
		' to it, and against the accepted return types.
		Dim mi As Reflection.MethodInfo = Loader.GetInvokeMethode(Assembly, m_strName, New Object() {aFuncArguments, aEnvironment}, aReturnTypes)
		If mi Is Nothing Then Return CProcessValue.Empty

		Dim Result As Object = Nothing
		If Not Loader.InvokeFunction(mi, New Object() {aFuncArguments, aEnvironment}, Result) Then Return CProcessValue.Empty
		Return New CProcessValue(Result)
	End Function

	Protected Function Execute(ByVal aFuncArgs As IPrivateFunctionArg(), ByVal aEnvironment As IAppEnvironment, _
			ByVal aReturnTypes As TypeCode(), ByRef anNotifyEvent As IFunctionNotify.ftEvent) As CProcessValue
		If Not m_Exists Then Return CProcessValue.Empty
		Dim Args As IFunctionArgumentEx() = AttachArgs(aFuncArgs, aEnvironment)
		Dim Result As CProcessValue = Execute(Args, aEnvironment, aReturnTypes)
		' The reference test against the shared Empty instance means a failed call leaves
		' anNotifyEvent as the caller passed it.
		If Result Is CProcessValue.Empty Then Return CProcessValue.Empty
		' Assigns rather than ORs, unlike the second Update overload, so earlier flags in
		' anNotifyEvent are replaced.
		anNotifyEvent = DetachArgs(Args)
		Return Result
	End Function

	''' <summary>
	''' Signature of in-process functions run through Update; it matches the argument pair Execute
	''' hands to reflected methods.
	''' </summary>
	Public Delegate Sub PrivFuncDelegate(ByVal aParameters As IFunctionArgument(), ByVal aEnvironment As IAppEnvironment)

	Public Shared Function AttachArgs( _
			ByVal aFuncArgs As IPrivateFunctionArg(), _
			ByVal aEnvironment As IAppEnvironment) As IFunctionArgumentEx()
		Dim Result As IFunctionArgumentEx() = Nothing
		If aFuncArgs Is Nothing Then
			Result = New IFunctionArgumentEx() {}
		Else
			' Sized to match the input; an empty input array gives an empty result.
			Result = New IFunctionArgumentEx(aFuncArgs.Length - 1) {}

			For i As Integer = 0 To aFuncArgs.Length - 1
				Dim Arg As IFunctionArgumentEx = aFuncArgs(i).FuncArgument
				' One missing argument discards the whole list; the caller receives Nothing, which
				' Execute turns into Empty.
				If Arg Is Nothing Then Return Nothing
				Arg.Attach(aEnvironment.UserLevel)
				Result(i) = Arg
			Next
		End If

		Return Result
	End Function

	Public Shared Function DetachArgs(ByVal aFuncArgs As IFunctionArgumentEx()) As IFunctionNotify.ftEvent
		Dim Result As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
		For i As Integer = 0 To aFuncArgs.Length - 1
			' Flags from every argument are OR-ed, so an empty array yields ftNothing.
			Result = Result Or aFuncArgs(i).Detach
		Next
		Return Result
	End Function

	Public Shared Function Update(ByVal apFunction As PrivFuncDelegate, ByVal aFuncArgs As IFunctionArgument(), _
			ByVal aEnvironment As IAppEnvironment) As Boolean
		Try
			' Any exception from the function is logged and reported as False instead of
			' propagating.
			apFunction.Invoke(aFuncArgs, aEnvironment)
			Return True
		Catch e As Exception
			CTraceLog.TraceErrorException(e)
		End Try
		Return False
	End Function

	Public Shared Function Update(ByVal apFunction As PrivFuncDelegate, ByVal aFuncArgs As IPrivateFunctionArg(), _
			ByVal aEnvironment As IAppEnvironment, ByRef anNotifyEvent As IFunctionNotify.ftEvent) As Boolean
		Try
			Dim FuncArguments As IFunctionArgumentEx() = AttachArgs(aFuncArgs, aEnvironment)
			apFunction.Invoke(FuncArguments, aEnvironment)
			' ORs into the caller's value so flags accumulate over several Update calls.
			anNotifyEvent = anNotifyEvent Or DetachArgs(FuncArguments)
			Return True
		Catch e As Exception
			CTraceLog.TraceErrorException(e)
		End Try
		Return False
	End Function

	Public ReadOnly Property Name() As String
		Get
			Return m_strName
		End Get
	End Property

	Public Function IsExecutable(ByVal aReturnTypes As TypeCode()) As Boolean
		If Not m_Exists Then Return False
		' Nothing means no restriction on the return type.
		If aReturnTypes Is Nothing Then Return True
		Return Array.IndexOf(aReturnTypes, m_ReturnType) <> -1
	End Function

	Public Function IsExecutable(ByVal aReturnType As TypeCode) As Boolean
		Return IsExecutable(New TypeCode() {aReturnType})
	End Function

	''' <summary>
	''' Returns -1 for an empty module string, a failed load or a method the loader cannot find, 0
	''' when the method exists with another return type, and 1 on a match.
	''' </summary>
	Public Function Create( _
			ByVal astrModulName As String, _
			ByVal astrName As String, _
			ByVal astrAppPath As String, _
			ByVal aReturnType As TypeCode _
			) As Integer
		' State is reset before loading so any failed attempt leaves the function not executable.
		m_strModulName = astrModulName
		m_strName = astrName
		m_ReturnType = TypeCode.Empty
		m_Exists = False
		Dim strAssemblyString As String = GetAssemblyString(m_strModulName)
		If strAssemblyString = String.Empty Then Return -1
		Dim bCheckFromMethode As Boolean = CheckLoadFromMethode(strAssemblyString)
		If bCheckFromMethode Then strAssemblyString = GetLoadFromFullPath(strAssemblyString, astrAppPath)
		Dim Loader As New CRemoteLoader(m_EventLog)
		Dim Asembly As System.Reflection.Assembly = Nothing
		If bCheckFromMethode Then
			Asembly = Loader.LoadFromAssembly(strAssemblyString)
		Else
			Asembly = Loader.LoadAssembly(strAssemblyString)
		End If
		If Asembly Is Nothing Then Return -1
		Dim FctReturnType As TypeCode = TypeCode.Empty
		If Not Loader.GetMethodeReturnType(Asembly, m_strName, FctReturnType) Then Return -1
		m_Exists = (FctReturnType = aReturnType)
		m_ReturnType = FctReturnType
		If Not m_Exists Then Return 0
		Return 1
	End Function

	Public Function Parse(ByVal aParser As CTrovisDependParser, _
			ByVal astrFuncId As String, ByRef astrFuncArgs As String, _
			ByVal aReturnType As TypeCode) As Boolean
		Dim fctTbl As New CTrovisFunctionTable
		If Not fctTbl.Open(aParser.Database) Then Return False
		' Finds the row by trimmed function ID in the ID column, searching from row 0.
		Dim nRow As Integer = fctTbl.Find("ID", astrFuncId.Trim, 0)
		If nRow = -1 Then Return False
		Dim strName As String = fctTbl.GetName(nRow)
		Dim strFileName As String = fctTbl.GetFileName(nRow)
		m_Exists = False
		' The marker DLL_PRIVATE is replaced by the private DLL stored in the main table.
		If strFileName = "DLL_PRIVATE" Then
			Dim mainTbl As New CTrovisMainTable
			If Not mainTbl.Open(aParser.Database) Then Return False
			strFileName = mainTbl.GetDllPrivate
		End If
		' astrFuncArgs is ByRef: an empty value is replaced with the structure stored for this
		' function, and the caller receives it.
		If astrFuncArgs = String.Empty Then astrFuncArgs = fctTbl.GetStructure(nRow)
		Dim nRet As Integer = Create(strFileName, strName, aParser.AppPath, aReturnType)
		If nRet < 0 Then Return False
		' A return-type mismatch is reported to the parser context, and Parse then returns False
		' through m_Exists.
		If nRet = 0 Then
			Dim strError As String = String.Format("invalid return type {0} of function {1} must be {2}", _
				m_ReturnType, astrFuncId, aReturnType)
			aParser.Context.TraceError(strError)
		End If
		Return m_Exists
	End Function

	Public Function Execute(ByVal aFuncArgs As IPrivateFunctionArg(), ByVal aEnvironment As IAppEnvironment, _
			ByRef anNotifyEvent As IFunctionNotify.ftEvent) As CProcessValue
		' Public overloads accept only the return type recorded by Create.
		Return Execute(aFuncArgs, aEnvironment, New TypeCode() {m_ReturnType}, anNotifyEvent)
	End Function

	Public Function Execute(ByVal aFuncArguments As IFunctionArgument(), ByVal aEnvironment As IAppEnvironment) As CProcessValue
		Return Execute(aFuncArguments, aEnvironment, New TypeCode() {m_ReturnType})
	End Function

	Public Function GetFunctionInfo() As IDictionary
		Dim Result As New Hashtable
		Result.Add(MODULENAME, m_strModulName)
		Result.Add(FUNCNAME, m_strName)
		Return Result
	End Function

End Class
