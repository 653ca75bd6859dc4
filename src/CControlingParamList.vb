' Collects the parameters behind process depends into a block parameter list. Each depend is
' traced into its resolved chain, and every link that implements IControlingDepend adds its
' Parameters through the inherited Add. CreateKey builds the string key used to group these lists.
Imports System.Math
Imports System.Diagnostics.Debug

Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.TrovisCore

Public Class CControlingParamList
    Inherits CBlockParamList

Protected Sub New(ByVal aParamList As CControlingParamList)
    MyBase.New(aParamList)
End Sub

Public Sub New(ByVal aBlockList As CProcessBlockList)
    MyBase.New(aBlockList)
End Sub

''' <summary>
''' Context value 2, trigger "T" and group "G" give "2:T:G"; the numeric enum value comes first, not
''' its name.
''' </summary>
Public Shared Function CreateKey(ByVal anContext As CParameter.eControlingContext, ByVal astrGroupId As String, ByVal aTrigger As CProcessTrigger) As String
    Return String.Join(":", New String() {CInt(anContext).ToString, aTrigger.Name, astrGroupId})
End Function


''' <summary>
''' Returns the sum of what Add reports for each controlling link. The shared null and invalid
''' exemplars add nothing and give 0.
''' </summary>
Public Function AddParams(ByVal aDepend As CProcessDepend) As Integer
    If aDepend Is CNullDepend.Exemplar OrElse aDepend Is CInvalidDepend.Exemplar Then Return 0
    Dim nCount As Integer = 0
    Dim aDependList As CProcessDependList = aDepend.ResolvedTrace(Nothing)
    For nIdx As Integer = 0 To aDependList.Count - 1
        Dim aListDepend As CProcessDepend = aDependList(nIdx)
        If TypeOf aListDepend Is IControlingDepend Then
            Dim aControlDepend As IControlingDepend = DirectCast(aListDepend, IControlingDepend)
            nCount += Add(aControlDepend.Parameters)
        End If
    Next
    Return nCount
End Function


Public Function AddParams(ByVal astrColumns() As String, ByVal aDependences As CTrovisDependRecord) As Integer
    Dim nParams As Integer = 0
    For nCol As Integer = 0 To astrColumns.Length - 1
        Dim aDepend As CProcessDepend = aDependences.GetDepend(astrColumns(nCol))
        ' Columns the record has no depend for are skipped rather than failing the call.
        If aDepend IsNot Nothing Then nParams += AddParams(aDepend)
    Next
    Return nParams
End Function

End Class
