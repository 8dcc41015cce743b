' STAND-IN for System.Data.OleDb with the Jet 4.0 provider, which Mono does not implement.
' Only the members that CardManager calls. The classes sit in namespace CardManager, so both
' OleDb.X (App.vbproj imports OleDb = CardManager) and the unqualified names under
' "Imports System.Data.OleDb" bind here. The work is handed on to SQLite (Mono.Data.Sqlite):
' the "Data Source" of the Jet connection string is opened as a SQLite database file, and the
' Jet SQL that the program sends is translated (@@IDENTITY, the column name Index).
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace CardManager

''' <summary>
''' The OleDbType members that the column definitions use.
''' </summary>
Public Enum OleDbType
    [Boolean]
    [Char]
    [Integer]
    [Single]
    SmallInt
End Enum

Public Class OleDbConnectionStringBuilder
    Inherits DbConnectionStringBuilder
End Class

Public Class OleDbConnection
    Implements IDisposable

    Friend ReadOnly Inner As SqliteConnection

    Public Sub New(ByVal ConnectionString As String)
        Dim Jet As New DbConnectionStringBuilder()
        Jet.ConnectionString = ConnectionString
        Dim Sqlite As New SqliteConnectionStringBuilder()
        Sqlite.DataSource = CStr(Jet("Data Source"))
        ' Jet fails to open a missing file rather than creating an empty one.
        Sqlite.FailIfMissing = True
        Inner = New SqliteConnection(Sqlite.ConnectionString)
    End Sub

    Public Sub Open()
        Inner.Open()
    End Sub

    Public Function BeginTransaction() As OleDbTransaction
        Return New OleDbTransaction(Me)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub
End Class

Public Class OleDbTransaction
    Implements IDisposable

    Friend ReadOnly Inner As SqliteTransaction
    Private ReadOnly mConnection As OleDbConnection

    Friend Sub New(ByVal Connection As OleDbConnection)
        mConnection = Connection
        Inner = Connection.Inner.BeginTransaction()
    End Sub

    Public ReadOnly Property Connection As OleDbConnection
        Get
            Return mConnection
        End Get
    End Property

    Public Sub Commit()
        Inner.Commit()
    End Sub

    Public Sub Rollback()
        Inner.Rollback()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub
End Class

Public Class OleDbCommand
    Inherits DbCommand

    Private ReadOnly Inner As New SqliteCommand()
    Private mConnection As OleDbConnection
    Private mTransaction As OleDbTransaction

    Public Sub New()
    End Sub

    Public Sub New(ByVal CommandText As String)
        Me.CommandText = CommandText
    End Sub

    ''' <summary>
    ''' Jet SQL to SQLite: quoted strings stay as they are, @@IDENTITY becomes last_insert_rowid()
    ''' and a bare Index, a keyword in SQLite, is bracketed.
    ''' </summary>
    Public Overrides Property CommandText As String
        Get
            Return Inner.CommandText
        End Get
        Set(ByVal value As String)
            Inner.CommandText = Regex.Replace(value, "'(?:[^']|'')*'|@@IDENTITY|(?<![\w@\[])Index(?![\w\]])", _
                Function(m As Match)
                    If m.Value.StartsWith("'") Then Return m.Value
                    If m.Value.StartsWith("@@") Then Return "last_insert_rowid()"
                    Return "[" & m.Value & "]"
                End Function, RegexOptions.IgnoreCase)
        End Set
    End Property

    Public Shadows Property Connection As OleDbConnection
        Get
            Return mConnection
        End Get
        Set(ByVal value As OleDbConnection)
            mConnection = value
            Inner.Connection = value.Inner
        End Set
    End Property

    Public Shadows Property Transaction As OleDbTransaction
        Get
            Return mTransaction
        End Get
        Set(ByVal value As OleDbTransaction)
            mTransaction = value
            Inner.Transaction = value.Inner
        End Set
    End Property

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Inner.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return Inner.ExecuteScalar()
    End Function

    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
        Return Inner.ExecuteReader(behavior)
    End Function

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return Inner.CreateParameter()
    End Function

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return Inner.Parameters
        End Get
    End Property

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return Inner.Connection
        End Get
        Set(ByVal value As DbConnection)
            Inner.Connection = value
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return Inner.Transaction
        End Get
        Set(ByVal value As DbTransaction)
            Inner.Transaction = value
        End Set
    End Property

    Public Overrides Property CommandTimeout As Integer
        Get
            Return Inner.CommandTimeout
        End Get
        Set(ByVal value As Integer)
            Inner.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return Inner.CommandType
        End Get
        Set(ByVal value As CommandType)
            Inner.CommandType = value
        End Set
    End Property

    Public Overrides Property UpdatedRowSource As UpdateRowSource
        Get
            Return Inner.UpdatedRowSource
        End Get
        Set(ByVal value As UpdateRowSource)
            Inner.UpdatedRowSource = value
        End Set
    End Property

    Public Overrides Property DesignTimeVisible As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overrides Sub Cancel()
        Inner.Cancel()
    End Sub

    Public Overrides Sub Prepare()
        Inner.Prepare()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then Inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class OleDbDataAdapter
    Inherits DbDataAdapter

    Public Sub New(ByVal SelectCommand As OleDbCommand)
        Me.SelectCommand = SelectCommand
    End Sub
End Class

End Namespace
