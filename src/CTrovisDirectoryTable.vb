' Gives typed access to the database's directory table. Both Open overloads open the table named
' by the inherited DIRECTORY constant, on a plain database or on a model database. Each getter
' reads one named column of a given row as a string.
Option Explicit On 

Imports ICS.Libraries.VirtDatabase

Public Class CTrovisDirectoryTable
    Inherits CTrovisTable
#Region " "
    ''' <summary>
    ''' Column names in the directory table, one per getter below.
    ''' </summary>
    Public Const VIEW As String = "View"
    Public Const STATE As String = "State"
    Public Const PREREAD As String = "PreRead"
    Public Const PREEDIT As String = "PreEdit"
    Public Const PREWRITE As String = "PreWrite"
    Public Const POSTREAD As String = "PostRead"
    Public Const POSTEDIT As String = "PostEdit"
    Public Const POSTWRITE As String = "PostWrite"
#End Region
    Public Overloads Function Open(ByVal aDatabase As CTrovisDatabase) As Boolean
        Return MyBase.Open(aDatabase, DIRECTORY)
    End Function
    Public Overloads Function Open(ByVal aModelDatabase As CTrovisModelDatabase) As Boolean
        Return MyBase.Open(aModelDatabase, DIRECTORY)
    End Function


    Public ReadOnly Property Properties() As String()
        Get
            ' Gives the column names, i.e. the property names, not any row's values.
            Return Me.ColumnNames
        End Get
    End Property

    Public Function GetView(ByVal anRow As Int32) As String
        ' Each getter reads through GetItemString, so the row index must lie within the opened
        ' table.
        Return GetItemString(anRow, VIEW)
    End Function
    Public Function GetState(ByVal anRow As Int32) As String
        Return GetItemString(anRow, STATE)
    End Function
    Public Function GetPreRead(ByVal anRow As Int32) As String
        Return GetItemString(anRow, PREREAD)
    End Function
    Public Function GetPreEdit(ByVal anRow As Int32) As String
        Return GetItemString(anRow, PREEDIT)
    End Function
    Public Function GetPreWrite(ByVal anRow As Int32) As String
        Return GetItemString(anRow, PREWRITE)
    End Function
    Public Function GetPostRead(ByVal anRow As Int32) As String
        Return GetItemString(anRow, POSTREAD)
    End Function
    Public Function GetPostEdit(ByVal anRow As Int32) As String
        Return GetItemString(anRow, POSTEDIT)
    End Function
    Public Function GetPostWrite(ByVal anRow As Int32) As String
        Return GetItemString(anRow, POSTWRITE)
    End Function
End Class
