' Stand-in for the Jet OLE DB provider, a Windows DLL that can't be had here; Mono's own
' System.Data.OleDb is not implemented. These types are declared in the global namespace so that
' UploadDB's unqualified names bind to them ahead of its Imports System.Data.OleDb. Only the
' members that UploadDB calls: they hand its SQL to SQLite through Mono.Data.Sqlite, on the file
' that the connection string's Data Source names, the ? placeholders taking the parameters in
' their order.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public Enum OleDbType
    VarBinary
    VarWChar
End Enum

Public Class OleDbConnection
    Public ConnectionString As String
    Friend Sqlite As SqliteConnection

    Public Sub New(Optional ByVal connectionString As String = Nothing)
        Me.ConnectionString = connectionString
    End Sub

    Public Sub Open()
        Dim builder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
        Sqlite = New SqliteConnection("Data Source=" & CStr(builder("Data Source")))
        Sqlite.Open()
    End Sub

    Public Sub Close()
        Sqlite.Close()
    End Sub
End Class

Public Class OleDbParameter
    Public Value As Object
    Friend SourceColumn As String

    Public Sub New(ByVal name As String, ByVal type As OleDbType, ByVal size As Integer, Optional ByVal sourceColumn As String = Nothing)
        Me.SourceColumn = sourceColumn
    End Sub
End Class

Public Class OleDbParameterCollection
    Inherits List(Of OleDbParameter)

    Public Shadows Function Add(ByVal parameter As OleDbParameter) As OleDbParameter
        MyBase.Add(parameter)
        Return parameter
    End Function
End Class

Public Class OleDbCommand
    Public Connection As OleDbConnection
    Public Parameters As New OleDbParameterCollection
    Private sql As String

    Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
        Me.sql = sql
        Me.Connection = connection
    End Sub

    ' The SQLite command, its parameters bound in order, by value or from their source column.
    Friend Function ToSqlite() As SqliteCommand
        Dim command As New SqliteCommand(sql, Connection.Sqlite)
        For Each p As OleDbParameter In Parameters
            command.Parameters.Add(New SqliteParameter With {.Value = p.Value, .SourceColumn = p.SourceColumn})
        Next
        Return command
    End Function

    Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
        Return New OleDbDataReader With {.Reader = ToSqlite().ExecuteReader(behavior)}
    End Function
End Class

Public Class OleDbDataReader
    Friend Reader As SqliteDataReader

    Public Function Read() As Boolean
        Return Reader.Read()
    End Function

    Public Function GetValue(ByVal ordinal As Integer) As Object
        Return Reader.GetValue(ordinal)
    End Function
End Class

Public Class OleDbDataAdapter
    Public SelectCommand As OleDbCommand
    Public InsertCommand As OleDbCommand

    Public Function Fill(ByVal dataSet As DataSet, ByVal table As String) As Integer
        Return New SqliteDataAdapter(SelectCommand.ToSqlite()).Fill(dataSet, table)
    End Function

    ' Runs the insert command for each added row.
    Public Function Update(ByVal dataSet As DataSet, ByVal table As String) As Integer
        Return New SqliteDataAdapter With {.InsertCommand = InsertCommand.ToSqlite()}.Update(dataSet, table)
    End Function
End Class
