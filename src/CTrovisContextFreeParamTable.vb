' Builds and reads a "context free" copy of a block's parameter table, stored under the block name
' plus ":ContextFree". Create reuses that copy if it can be opened. Otherwise it opens the block's
' own parameter table, creates the copy with the same columns, adds the block table and a
' PARAMCLASS column, and then adds the result to the database. While copying, each row whose Edit
' value is not an edit format has that value moved into PARAMCLASS. GetColType checks a short
' override list for the VALUE and CONTROL columns before deferring to the base table.
Option Explicit On 

Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog

Public Class CTrovisContextFreeParamTable
    Inherits CTrovisParameterTable
#Region " "
    Private Const CONTEXTFREE As String = ":ContextFree"

    ''' <summary>
    ''' Column types served through DataTypeTable; PARAMCLASS is typed Object, the other columns
    ''' String or Boolean.
    ''' </summary>
    Private Shared m_gColumnTypes As CTrovisTable.TItem() = { _
    New CTrovisTable.TItem(NAME, TypeCode.String), _
    New CTrovisTable.TItem(COMMENT, TypeCode.String), _
    New CTrovisTable.TItem([DEFAULT], TypeCode.String), _
    New CTrovisTable.TItem(RANGE, TypeCode.String), _
    New CTrovisTable.TItem(UNIT, TypeCode.String), _
    New CTrovisTable.TItem(PREEDIT, TypeCode.Boolean), _
    New CTrovisTable.TItem(POSTEDIT, TypeCode.Boolean), _
    New CTrovisTable.TItem(PREREAD, TypeCode.Boolean), _
    New CTrovisTable.TItem(POSTREAD, TypeCode.Boolean), _
    New CTrovisTable.TItem(PREWRITE, TypeCode.Boolean), _
    New CTrovisTable.TItem(POSTWRITE, TypeCode.Boolean), _
    New CTrovisTable.TItem(CONVERSION, TypeCode.String), _
    New CTrovisTable.TItem(PARAMCLASS, TypeCode.Object)}

    ''' <summary>
    ''' Consulted first by GetColType, so these types win over whatever the base class reports for
    ''' the same columns.
    ''' </summary>
    Private Shared m_gAmbiguousTypes As CTrovisTable.TItem() = { _
    New CTrovisTable.TItem(CVALUE, TypeCode.String), _
    New CTrovisTable.TItem("CONTROL", TypeCode.Object)}
#End Region
    Public Sub New()
        MyBase.New()
    End Sub
    Protected Overrides ReadOnly Property DataTypeTable() As CTrovisTable.TItem()
        Get
            Return m_gColumnTypes
        End Get
    End Property

    Public Shared Function IsContextFreeOf(ByVal aTable As CTrovisTable, ByVal astrTable As String) As Boolean
        Dim strCheckTable As String = aTable.TableName
        If Not strCheckTable.EndsWith(CONTEXTFREE) Then
            Return False
        End If
        ' For table "Valve:ContextFree" and astrTable "Valve", the suffix is stripped and the
        ' comparison gives True; any name without the suffix gives False.
        strCheckTable = strCheckTable.Substring(0, strCheckTable.Length - CONTEXTFREE.Length)
        Return strCheckTable = astrTable
    End Function

    Public Shared Overloads Function Create(ByVal aModelBase As CTrovisModelDatabase, ByVal astrBlock As String) As CTrovisContextFreeParamTable
        Try
            Dim strTable As String = astrBlock & CONTEXTFREE
            Dim aDatabase As CTrovisDatabase = aModelBase.Database
            Dim contextFreeParamTable As New CTrovisContextFreeParamTable()
            'the CTFP may already exist. 

            If contextFreeParamTable.TryOpen(aModelBase, strTable) Then

                Return contextFreeParamTable
            Else

                Dim parameterTable As New CTrovisParameterTable()
                ' A block without a parameter table gives Nothing, and nothing is added to the
                ' database.
                If Not parameterTable.Open(aModelBase, astrBlock) Then
                    Return Nothing
                End If

                ' The copy is created with the block table's columns before the block table and
                ' the extra PARAMCLASS column are added to it.
                contextFreeParamTable.[New](strTable, parameterTable.ColumnNames)
                contextFreeParamTable.AddTable(parameterTable)
                contextFreeParamTable.AddCol(PARAMCLASS)

                Dim nRow As Integer
                For nRow = 0 To contextFreeParamTable.RowCount - 1
                    ' Non-edit-format Edit values move to PARAMCLASS and Edit is cleared; rows
                    ' with an edit format keep their Edit value and get no class.
                    If Not contextFreeParamTable.IsEditFormat(nRow) Then
                        Dim strEdit As String = contextFreeParamTable.GetEdit(nRow)
                        contextFreeParamTable.SetItemString(nRow, PARAMCLASS, strEdit)
                        contextFreeParamTable.SetItemString(nRow, "Edit", String.Empty)
                    End If
                Next

                ' Added only after every row is rewritten, so the stored copy is complete when
                ' other code finds it.
                aDatabase.AddTable(contextFreeParamTable)
                Return contextFreeParamTable
            End If
        Catch e As System.Exception
            ' Exceptions are logged to the model's database event log and end in Nothing, the same
            ' result as a failed open.
            CTraceLog.TraceErrorExceptionCC(aModelBase.Database.EventLog, e)
        End Try
        Return Nothing
    End Function

    Public Function GetParamClass(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, PARAMCLASS)
    End Function

    Public Overrides Function GetColType(ByVal astrColumn As String) As System.TypeCode
        Dim nCol As Integer
        For nCol = 0 To m_gAmbiguousTypes.Length - 1
            ' Exact, case-sensitive match on the column name.
            If m_gAmbiguousTypes(nCol).strColumn = astrColumn Then
                Return m_gAmbiguousTypes(nCol).dataType
            End If
        Next
        Return MyBase.GetColType(astrColumn)
    End Function
End Class
