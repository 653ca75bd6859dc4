Imports System.Reflection
Imports ICS.Libraries.EventLog
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' Loads the assembly of a private function and finds and invokes the function in it. It works
''' in the caller's AppDomain. Every failure is traced to the event log and reported by the
''' result (Nothing or False); no member throws.
''' </summary>
Public Class CRemoteLoader
    Private m_EventLog As IEventLog = Nothing

    Public Sub New(ByVal aEventLog As IEventLog)
        m_EventLog = aEventLog
    End Sub

    ''' <summary>
    ''' True only for the extensions .dll and .exe (any case), so a dotted display name such as
    ''' "Company.Functions" is not taken for a file.
    ''' </summary>
    Public Function HasExtention(ByVal astrName As String) As Boolean
        Dim strExt As String = IO.Path.GetExtension(astrName).ToLowerInvariant()
        Return strExt = ".dll" OrElse strExt = ".exe"
    End Function

    Public Function HasFullPath(ByVal astrName As String) As Boolean
        Return IO.Path.IsPathRooted(astrName)
    End Function

    Public Function LoadFromAssembly(ByVal astrPath As String) As System.Reflection.Assembly
        Try
            Return System.Reflection.Assembly.LoadFrom(astrPath)
        Catch e As Exception
            CTraceLog.TraceErrorCC(m_EventLog, "Cannot load assembly from {0}: {1}", astrPath, e.Message)
        End Try
        Return Nothing
    End Function

    Public Function LoadAssembly(ByVal astrName As String) As System.Reflection.Assembly
        Try
            Return System.Reflection.Assembly.Load(astrName)
        Catch e As Exception
            CTraceLog.TraceErrorCC(m_EventLog, "Cannot load assembly {0}: {1}", astrName, e.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the return type of the named function; a Sub gives TypeCode.Empty. False when the
    ''' assembly has no such function.
    ''' </summary>
    Public Function GetMethodeReturnType(ByVal aAssembly As System.Reflection.Assembly, ByVal astrName As String, _
            ByRef anReturnType As TypeCode) As Boolean
        Dim Methods As ArrayList = FindMethods(aAssembly, astrName)
        If Methods.Count = 0 Then
            CTraceLog.TraceErrorCC(m_EventLog, "Function {0} not found in {1}", astrName, aAssembly.FullName)
            Return False
        End If
        Dim mi As MethodInfo = DirectCast(Methods(0), MethodInfo)
        For Each Candidate As MethodInfo In Methods
            If IsFunctionSignature(Candidate) Then
                mi = Candidate
                Exit For
            End If
        Next
        anReturnType = GetReturnTypeCode(mi)
        Return True
    End Function

    ''' <summary>
    ''' The first function of that name that takes the arguments and returns one of the types
    ''' (Nothing accepts any type), or Nothing.
    ''' </summary>
    Public Function GetInvokeMethode(ByVal aAssembly As System.Reflection.Assembly, ByVal astrName As String, _
            ByVal aArgs As Object(), ByVal aReturnTypes As TypeCode()) As System.Reflection.MethodInfo
        For Each mi As MethodInfo In FindMethods(aAssembly, astrName)
            If Not AcceptsArgs(mi, aArgs) Then Continue For
            If aReturnTypes Is Nothing OrElse Array.IndexOf(aReturnTypes, GetReturnTypeCode(mi)) <> -1 Then Return mi
        Next
        CTraceLog.TraceErrorCC(m_EventLog, "No matching function {0} in {1}", astrName, aAssembly.FullName)
        Return Nothing
    End Function

    ''' <summary>
    ''' An exception of the function is traced and gives False with aResult Nothing.
    ''' </summary>
    Public Function InvokeFunction(ByVal aMethod As System.Reflection.MethodInfo, ByVal aArgs As Object(), _
            ByRef aResult As Object) As Boolean
        Try
            aResult = aMethod.Invoke(Nothing, aArgs)
            Return True
        Catch e As TargetInvocationException
            CTraceLog.TraceErrorExceptionCC(m_EventLog, If(e.InnerException, e))
        Catch e As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, e)
        End Try
        aResult = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Public Shared methods named astrName. A name with a dot is "type full name.method" and
    ''' searches that type only; otherwise all exported types are searched in order.
    ''' </summary>
    Private Function FindMethods(ByVal aAssembly As System.Reflection.Assembly, ByVal astrName As String) As ArrayList
        Dim Result As New ArrayList
        Try
            Dim strMethod As String = astrName
            Dim Types() As Type = Nothing
            Dim nDot As Integer = astrName.LastIndexOf("."c)
            If nDot <> -1 Then
                strMethod = astrName.Substring(nDot + 1)
                Dim aType As Type = aAssembly.GetType(astrName.Substring(0, nDot))
                If aType Is Nothing Then Return Result
                Types = New Type() {aType}
            Else
                Types = aAssembly.GetExportedTypes()
            End If
            For Each aType As Type In Types
                For Each mi As MethodInfo In aType.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                    If mi.Name = strMethod Then Result.Add(mi)
                Next
            Next
        Catch e As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, e)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' True for parameters (IFunctionArgument(), IAppEnvironment).
    ''' </summary>
    Private Function IsFunctionSignature(ByVal aMethod As MethodInfo) As Boolean
        Dim Params() As ParameterInfo = aMethod.GetParameters()
        Return Params.Length = 2 AndAlso Params(0).ParameterType Is GetType(IFunctionArgument()) _
            AndAlso Params(1).ParameterType Is GetType(IAppEnvironment)
    End Function

    Private Function AcceptsArgs(ByVal aMethod As MethodInfo, ByVal aArgs As Object()) As Boolean
        Dim Params() As ParameterInfo = aMethod.GetParameters()
        If Params.Length <> aArgs.Length Then Return False
        For i As Integer = 0 To Params.Length - 1
            Dim aType As Type = Params(i).ParameterType
            If aArgs(i) Is Nothing Then
                If aType.IsValueType Then Return False
            ElseIf Not aType.IsInstanceOfType(aArgs(i)) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Type.GetTypeCode gives Object for Void, so a Sub is mapped to TypeCode.Empty here.
    ''' </summary>
    Private Function GetReturnTypeCode(ByVal aMethod As MethodInfo) As TypeCode
        If aMethod.ReturnType Is GetType(System.Void) Then Return TypeCode.Empty
        Return Type.GetTypeCode(aMethod.ReturnType)
    End Function
End Class
