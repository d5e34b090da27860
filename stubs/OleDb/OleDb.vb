' Stand-in for System.Data.OleDb, whose Access engine is a Windows host and which Mono leaves
' unimplemented. Only the members modDAL.vb calls; the work is handed on to SQLite through
' Mono.Data.Sqlite. The classes stand in the global namespace, so modDAL.vb finds them before its
' Imports.
Imports System.Data
Imports System.IO
Imports Mono.Data.Sqlite

Public Class OleDbConnection
    Friend ReadOnly Inner As SqliteConnection
    Private ReadOnly m_file As String

    Public Sub New(ByVal connectionString As String)
        Dim builder As New Common.DbConnectionStringBuilder()
        builder.ConnectionString = connectionString
        m_file = CStr(builder("Data Source"))
        Inner = New SqliteConnection("Data Source=" & m_file)
    End Sub

    Public ReadOnly Property State() As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Sub Open()
        ' Like the Access providers, a database file that does not exist is not created.
        If Not File.Exists(m_file) Then Throw New FileNotFoundException("Could not find file '" & m_file & "'.")
        Inner.Open()
    End Sub

    Public Sub Close()
        Inner.Close()
    End Sub
End Class

Public Class OleDbCommand
    Friend ReadOnly Inner As SqliteCommand

    Public Sub New(ByVal commandText As String)
        Inner = New SqliteCommand(commandText)
    End Sub

    ''' <summary>
    ''' CommandType, CommandTimeout and Connection are write-only here, while OleDbCommand also lets
    ''' them be read.
    ''' </summary>
    Public WriteOnly Property CommandType() As CommandType
        Set(ByVal value As CommandType)
            Inner.CommandType = value
        End Set
    End Property

    Public WriteOnly Property CommandTimeout() As Integer
        Set(ByVal value As Integer)
            Inner.CommandTimeout = value
        End Set
    End Property

    Public WriteOnly Property Connection() As OleDbConnection
        Set(ByVal value As OleDbConnection)
            ' Setting Nothing throws here, because value.Inner is read, while
            ' OleDbCommand.Connection accepts Nothing.
            Inner.Connection = value.Inner
        End Set
    End Property

    Public Function ExecuteNonQuery() As Integer
        Return Inner.ExecuteNonQuery()
    End Function

    Public Sub Dispose()
        Inner.Dispose()
    End Sub
End Class

Public Class OleDbDataAdapter
    Friend ReadOnly Inner As SqliteDataAdapter

    Public Sub New(ByVal selectCommand As OleDbCommand)
        Inner = New SqliteDataAdapter(selectCommand.Inner)
    End Sub

    Public Sub New(ByVal selectCommandText As String, ByVal connection As OleDbConnection)
        Inner = New SqliteDataAdapter(selectCommandText, connection.Inner)
    End Sub

    Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
        Return Inner.Fill(dataSet, srcTable)
    End Function

    Public Function Update(ByVal dataTable As DataTable) As Integer
        Return Inner.Update(dataTable)
    End Function

    Public Sub Dispose()
        Inner.Dispose()
    End Sub
End Class

Public Class OleDbCommandBuilder
    Private ReadOnly Inner As SqliteCommandBuilder

    Public Sub New(ByVal adapter As OleDbDataAdapter)
        Inner = New SqliteCommandBuilder(adapter.Inner)
    End Sub

    Public WriteOnly Property QuotePrefix() As String
        Set(ByVal value As String)
            Inner.QuotePrefix = value
        End Set
    End Property

    Public WriteOnly Property QuoteSuffix() As String
        Set(ByVal value As String)
            Inner.QuoteSuffix = value
        End Set
    End Property

    ''' <summary>
    ''' Returns nothing here, while OleDbCommandBuilder.GetInsertCommand returns the generated
    ''' OleDbCommand.
    ''' </summary>
    Public Sub GetInsertCommand(ByVal useColumnsForParameterNames As Boolean)
        Inner.GetInsertCommand(useColumnsForParameterNames)
    End Sub
End Class
