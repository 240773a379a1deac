' The project's own implementation of the shared data-layer helpers (ConnectionFactory, DbHelper)
' that the station and interpolation modules name.
Imports System.Data.SQLite

Namespace Global.MN8.[Shared].DataLayer

    ''' <summary>
    ''' Makes SQLite connections. Nothing is opened here: the modules build their helpers in field
    ''' initialisers, possibly before datadir is set, and DbHelper opens on first use.
    ''' </summary>
    Public Class ConnectionFactory
        ' The station database the entry points check for.
        Private Const StationDbName As String = "meteonorm8_small.sqlite"

        Private ReadOnly myDataDir As String

        ' dataDir ends with a separator, as everywhere in the project.
        Public Sub New(ByVal dataDir As String)
            myDataDir = If(dataDir, "")
        End Sub

        ''' <summary>
        ''' Connection (not opened) to the station database in the data directory.
        ''' </summary>
        Public Function GetConnection() As SQLiteConnection
            Return GetGenericConnection(myDataDir & StationDbName)
        End Function

        ''' <summary>
        ''' Connection (not opened) to the given SQLite file. A missing file fails when opened
        ''' instead of being created empty.
        ''' </summary>
        Public Function GetGenericConnection(ByVal fullPath As String) As SQLiteConnection
            Dim csb As New SQLiteConnectionStringBuilder()
            csb.DataSource = fullPath
            csb.FailIfMissing = True
            Return New SQLiteConnection(csb.ConnectionString)
        End Function
    End Class

    ''' <summary>
    ''' Runs the callers' SQL on one connection, which it opens on first use. Readers are left
    ''' open for the caller; several may be open at once.
    ''' </summary>
    Public Class DbHelper

        Private ReadOnly conn As SQLiteConnection

        ' The helpers live as long as the modules that hold them, so the connection stays open.
        Public Sub New(ByVal conn As SQLiteConnection, ByVal ownsConnection As Boolean)
            Me.conn = conn
        End Sub

        Private Sub EnsureOpen()
            If conn.State <> ConnectionState.Open Then conn.Open()
        End Sub

        ''' <summary>
        ''' All rows of the query in a table named tableName.
        ''' </summary>
        Public Function GetDataTable(ByVal sql As String, ByVal tableName As String) As DataTable
            EnsureOpen()
            Dim table As New DataTable(tableName)
            Using adapter As New SQLiteDataAdapter(sql, conn)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ''' <summary>
        ''' A forward-only reader over the query; the caller reads it and lets it go.
        ''' </summary>
        Public Function GetReader(ByVal sql As String) As SQLiteDataReader
            EnsureOpen()
            Dim cmd As New SQLiteCommand(sql, conn)
            Return cmd.ExecuteReader()
        End Function

        ''' <summary>
        ''' An adapter on the query for the caller to Fill.
        ''' </summary>
        Public Function GetDataAdapter(ByVal sql As String) As SQLiteDataAdapter
            EnsureOpen()
            Return New SQLiteDataAdapter(sql, conn)
        End Function
    End Class

End Namespace
