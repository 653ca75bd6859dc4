' A small stand-in for the outside library IXRIRIO.TurboDataSet: only the members this project uses.

Namespace IXRIRIO.TurboDataSet

    ''' <summary>
    ''' A DataTable of String columns.
    ''' </summary>
    Public Class CTurboDataTable
        Inherits DataTable

        Public Sub New()
        End Sub

        Public Sub New(ByVal astrName As String)
            MyBase.New(astrName)
        End Sub

        ''' <summary>
        ''' Lets Clone and Copy make a CTurboDataTable.
        ''' </summary>
        Protected Overrides Function CreateInstance() As DataTable
            Return New CTurboDataTable()
        End Function
    End Class

    ''' <summary>
    ''' A set of CTurboDataTables read from and written to DataSet XML.
    ''' </summary>
    Public Class CTurboDataSet
        Private m_DataSet As New DataSet()

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Replaces the earlier content by the file's tables, each copied into a CTurboDataTable.
        ''' Throws when the file cannot be read; the earlier content then stays.
        ''' </summary>
        Public Sub readXml(ByVal astrFileName As String)
            Dim aFileSet As New DataSet()
            aFileSet.ReadXml(astrFileName)
            Dim aDataSet As New DataSet(aFileSet.DataSetName)
            For Each aFileTable As DataTable In aFileSet.Tables
                Dim aTable As New CTurboDataTable(aFileTable.TableName)
                aTable.Merge(aFileTable)
                aDataSet.Tables.Add(aTable)
            Next
            m_DataSet = aDataSet
        End Sub

        ''' <summary>
        ''' Writes the tables with their schema.
        ''' </summary>
        Public Sub saveXml(ByVal astrFileName As String)
            m_DataSet.WriteXml(astrFileName, XmlWriteMode.WriteSchema)
        End Sub

        ''' <summary>
        ''' The same instance on every call, so edits are shared; Nothing when absent.
        ''' </summary>
        Public Function getTable(ByVal astrTableName As String) As CTurboDataTable
            If Not m_DataSet.Tables.Contains(astrTableName) Then Return Nothing
            Return DirectCast(m_DataSet.Tables(astrTableName), CTurboDataTable)
        End Function

        ''' <summary>
        ''' Adds aTable under astrTableName; throws for a duplicate name or a table of another set.
        ''' </summary>
        Public Sub addTable(ByVal aTable As CTurboDataTable, ByVal astrTableName As String)
            aTable.TableName = astrTableName
            m_DataSet.Tables.Add(aTable)
        End Sub

        ''' <summary>
        ''' The DataSetName: the root element of the file read.
        ''' </summary>
        Public ReadOnly Property name() As String
            Get
                Return m_DataSet.DataSetName
            End Get
        End Property
    End Class

End Namespace
