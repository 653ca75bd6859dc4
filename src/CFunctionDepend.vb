' Parses function text of the form "<prefix>Name(arg, ...)" into a CPrivateFunction and a
' one-column table of argument depends. The first character is always dropped as a prefix.
' Serialize later flattens that table, including nested tables, into the ordered argument array
' that the execution members pass to the function. The function and argument table are kept only
' when every argument parses.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.TrovisCore
Imports MIDETRA.DTM.PrivateFunctions


Partial Public Class CFunctionDepend
    Inherits CDependFuncArg
    Implements IFunctionDepend
    ''' <summary>
    ''' Stays Nothing until Parse succeeds and is reset when any argument is invalid.
    ''' </summary>
    Private m_Function As CPrivateFunction = Nothing
    ''' <summary>
    ''' One row per explicit argument, with the depend in column 0.
    ''' </summary>
    Private m_ArgDepend As CProcessDependTable = Nothing
    ''' <summary>
    ''' Set by UnpackArgValues; these always come before the explicit arguments.
    ''' </summary>
    Private m_ImplizitArgs() As CConstValueDepend = Nothing
    Private m_GlobalData As IMirrorGlobalData = Nothing
    Private m_FuncNotify As IFunctionNotify = Nothing


'/**************************************************************************
'* Funktion: SplitFuncArgs
'*
'* Beschreibung: Parsen eines angegebenen Strings in eine Aktion und
'*               Argumenten.
'*
'* Returnwert:     boolscher Wert, TRUE wenn OK
'******************************************************************************
Private Function SplitFuncArgs(ByVal astrFunc As String, ByRef astrFuncId As String, ByRef astrFuncArgs As String) As Boolean
    ' For "#Foo(a, b)", the open parenthesis is at 4 and the close at 9, so the id is "Foo" and
    ' the arguments are "a, b".
    Dim nArgStart As Integer = astrFunc.IndexOf("("c)
    Dim nArgEnd As Integer = astrFunc.LastIndexOf(")"c)
    ' Fails when ")" comes before "(", when only ")" is present, or when "(" has no closing ")".
    If (nArgStart > nArgEnd) OrElse (nArgStart = -1) AndAlso (nArgEnd <> -1) Then Return False
    ' Without parentheses, everything after the first character is the id and the argument text
    ' stays empty.
    If nArgStart = -1 Then nArgStart = astrFunc.Length
    astrFuncId = astrFunc.Substring(1, nArgStart - 1).Trim
    astrFuncArgs = String.Empty
    If nArgEnd <> -1 Then _
    astrFuncArgs = astrFunc.Substring(nArgStart + 1, nArgEnd - (nArgStart + 1)).Trim
    Return True
End Function

'/*************************************************************************
'**  Methode     :   Serialize
'**************************************************************************
Private Function Serialize(ByVal aDependList As CProcessDependTable, ByVal aArgList As ArrayList) As Boolean
    ' A missing table means no arguments and counts as success.
    If aDependList Is Nothing Then Return True
    For nRow As Integer = 0 To aDependList.RowCount - 1
        Dim aDepend As CProcessDepend = aDependList.GetDepend(nRow, 0)
        ' Each row is resolved first, so references reach the depend that actually supplies the
        ' value.
        aDepend = aDepend.Resolve(Nothing)
        If aDepend Is CInvalidDepend.Exemplar Then
            CTraceLog.TraceError("Error executing function {0} argument {1} can not be resolved", New Object() {m_Function.Name, aDepend.ValueIfString})
            Return False
        End If
        If aDepend Is CNullDepend.Exemplar Then _
        aDepend = New CConstValueDepend(String.Empty)
        If TypeOf aDepend Is IPrivateFunctionArg Then
            Dim aControlDepent As IPrivateFunctionArg = DirectCast(aDepend, IPrivateFunctionArg)
            ' A non-Nothing table marks a composite argument; its rows are flattened inline at
            ' this position by recursion.
            Dim aDependTable As CProcessDependTable = aControlDepent.Dependences()
            If aDependTable Is Nothing Then
                ' FuncArgument is read only to check validity; the depend itself goes into the
                ' list, so its value is produced again later.
                Dim aFuncArg As MIDETRA.DTM.PrivateFunctions.IFunctionArgument = aControlDepent.FuncArgument
                If aFuncArg Is Nothing Then
                    CTraceLog.TraceError("Error executing function {0}: invalid parameter", New Object() {m_Function.Name})
                    Return False
                End If
                aArgList.Add(aControlDepent)
            Else
                If Not Serialize(aDependTable, aArgList) Then Return False
            End If
        Else
            CTraceLog.TraceError("Error executing function {0}: invalid argument {1}", New Object() {m_Function.Name, aDepend.ValueIfString})
            Return False
        End If
    Next
    Return True
End Function

'/*************************************************************************
'**  Methode     :   Serialize
'**************************************************************************
Private Function Serialize(ByVal aDependList As CProcessDependTable, ByVal aImplizitArgs() As IPrivateFunctionArg, ByRef aFuncArgs() As IPrivateFunctionArg) As Boolean
    aFuncArgs = Nothing
    ' With neither list present, aFuncArgs stays Nothing; callers such as Parameters treat this as
    ' no arguments.
    If aDependList Is Nothing AndAlso aImplizitArgs Is Nothing Then Return True
    Dim aArgList As New ArrayList
    If Not Serialize(aDependList, aArgList) Then Return False
    Dim nNoOfImpliz As Integer = 0
    If aImplizitArgs IsNot Nothing _
            Then nNoOfImpliz = aImplizitArgs.Length
    ' Two implicit and three explicit arguments give five slots: implicit ones at 0 and 1,
    ' explicit ones at 2 to 4.
    ReDim aFuncArgs(nNoOfImpliz + aArgList.Count - 1)
    For nIdx As Integer = 0 To nNoOfImpliz - 1
        aFuncArgs(nIdx) = aImplizitArgs(nIdx)
    Next
    For nIdx As Integer = 0 To aArgList.Count - 1
        aFuncArgs(nIdx + nNoOfImpliz) = DirectCast(aArgList(nIdx), IPrivateFunctionArg)
    Next
    Return True
End Function

'/*************************************************************************
'**  Methode     :   Parse
'**************************************************************************
Public Function Parse(ByVal aParser As CTrovisDependParser, ByVal aParam As CParameter, ByVal astrFunc As String, ByVal astrProperty As String, ByVal aReturnType As TypeCode) As Boolean
    Dim strFuncId As String = String.Empty
    Dim strFuncArgs As String = String.Empty
    If Not SplitFuncArgs(astrFunc, strFuncId, strFuncArgs) Then
        Dim strMsg As String = String.Format("{0}", astrFunc)
        ' The raw text is reported, since no id could be extracted from it.
        aParser.Context.TraceError(aParam, astrProperty, strMsg)
        Return False
    End If
    Dim aFunction As New CPrivateFunction(aParser.Context.EventLog)
    If Not aFunction.Parse(aParser, strFuncId, strFuncArgs, aReturnType) Then
        Dim strMsg As String = String.Format("can not create function {0}", strFuncId)
        aParser.Context.TraceError(aParam, astrProperty, strMsg)
        Return False
    End If
    m_Function = aFunction
    ' A function with no arguments keeps m_ArgDepend unset.
    If strFuncArgs = String.Empty Then Return True
    ' Only commas outside parentheses split: "a, g(b, c)" gives the two pieces "a" and
    ' "g(b, c)".
    Dim aChars() As Char = strFuncArgs.ToCharArray()
    Dim nDepth As Integer = 0
    For nPos As Integer = 0 To aChars.Length - 1
        If aChars(nPos) = "("c Then nDepth += 1
        If aChars(nPos) = ")"c Then nDepth -= 1
        ' The null character marks the top-level commas, which the Split below then cuts at.
        If aChars(nPos) = ","c AndAlso nDepth = 0 Then aChars(nPos) = ControlChars.NullChar
    Next
    Dim strArgs() As String = New String(aChars).Split(ControlChars.NullChar)
    Dim aArgTable As New CTrovisDependTable
    aArgTable.Create(strArgs.Length, 1)
    Dim nValidArgs As Integer = 0
    For nArg As Integer = 0 To strArgs.Length - 1
        Dim aDepend As CProcessDepend = aParser.ParseProperty(astrProperty, strArgs(nArg))
        ' Independent values that cannot serve as function arguments are replaced by the invalid
        ' exemplar. Parsing continues, so every bad argument is traced before the parse fails.
        If aDepend.IsIndepend AndAlso Not TypeOf aDepend Is IPrivateFunctionArg Then
            Dim strMsg As String = String.Format("function {0} has an invalid argument {1}", strFuncId, strArgs(nArg))
            aParser.Context.TraceError(aParam, astrProperty, strMsg)
            aDepend = CInvalidDepend.Exemplar
        End If
        aArgTable.SetDepend(nArg, 0, aDepend)
        If aDepend IsNot CInvalidDepend.Exemplar Then nValidArgs += 1
    Next
    If nValidArgs <> strArgs.Length Then
        ' Clearing the function leaves no half-built function in place; the argument table is
        ' stored only on full success.
        m_Function = Nothing
        Return False
    End If
    m_ArgDepend = aArgTable
    Return True
End Function

End Class
