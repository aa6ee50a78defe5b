' Stand-in for SQL Server through the SQLOLEDB provider, which Mono does not have (every
' System.Data.OleDb member throws there). The server is a folder and each database a SQLite file in
' it: Data Source= names the folder and Initial Catalog= the file <folder>/<catalog>.db, which Open
' never creates. The file is attached again as xtender and dbo, so schema-qualified names resolve.
' SQL goes to SQLite as it is; ? markers take the parameters in the order they were added. A reader
' holds its whole result, so several may be open on one connection. Only the members that the
' program calls are here.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection

        Public Property ConnectionString As String
        Friend Sqlite As SqliteConnection

        Public Sub Open()
            Dim oBuilder As New DbConnectionStringBuilder()
            Dim oServer As Object = Nothing
            Dim oCatalog As Object = Nothing
            oBuilder.ConnectionString = ConnectionString
            oBuilder.TryGetValue("Data Source", oServer)
            oBuilder.TryGetValue("Initial Catalog", oCatalog)
            Dim sFile As String = IO.Path.Combine(oServer & "", oCatalog & ".db")
            If Not IO.File.Exists(sFile) Then Throw New IO.FileNotFoundException("Database not found", sFile)

            Sqlite = New SqliteConnection("Data Source=" & sFile)
            Sqlite.Open()
            Dim oCmd As New OleDbCommand
            oCmd.Connection = Me
            oCmd.Parameters.AddWithValue("@file", sFile)
            For Each sSchema As String In {"xtender", "dbo"}
                oCmd.CommandText = "ATTACH DATABASE ? AS " & sSchema
                oCmd.ExecuteNonQuery()
            Next
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
        End Sub

        Public Sub Dispose()
            Close()
        End Sub

    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Add(value)
        End Sub

    End Class

    Public Class OleDbCommand

        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Private Function ToSqlite() As SqliteCommand
            Dim oCmd As New SqliteCommand(CommandText, Connection.Sqlite)
            For Each oValue As Object In Parameters
                oCmd.Parameters.Add(New SqliteParameter With {.Value = oValue})
            Next
            Return oCmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using oCmd As SqliteCommand = ToSqlite()
                Return oCmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using oCmd As SqliteCommand = ToSqlite()
                Return oCmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Dim oTable As New DataTable
            Fill(oTable)
            Return New OleDbDataReader(oTable)
        End Function

        Friend Function Fill(ByVal oTable As DataTable) As Integer
            Using oAdapter As New SqliteDataAdapter(ToSqlite())
                Return oAdapter.Fill(oTable)
            End Using
        End Function

        Public Sub Dispose()
        End Sub

    End Class

    Public Class OleDbDataReader

        Private ReadOnly mTable As DataTable
        Private mRow As Integer = -1

        Friend Sub New(ByVal oTable As DataTable)
            mTable = oTable
        End Sub

        Public Function Read() As Boolean
            mRow += 1
            Return mRow < mTable.Rows.Count
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return mTable.Rows(mRow)(name)
            End Get
        End Property

        Public Sub Close()
        End Sub

    End Class

    Public Class OleDbDataAdapter

        Public Property SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return SelectCommand.Fill(dataTable)
        End Function

        Public Sub Dispose()
        End Sub

    End Class

End Namespace
