' Keeps a DataTable subclass in step with a database table, over Jet (OleDb) or SQL Server
' (SqlClient) connections, using column and key definitions held by the subclass. Shared routines
' build the SQL text from a DbColumnInfoArray, and each provider gets thin wrappers around two
' common workers: ExecuteUpdate, which writes only the pending row changes, and ExecuteExport,
' which writes every row. Wrappers taking a connection open their own transaction, commit it, or
' roll it back and rethrow. Wrappers taking a transaction run inside the caller's transaction and
' leave commit to the caller. Instance methods read rows, build the schema and primary key, and
' track a sticky Changed flag that is cleared only through AcceptChangesEx or RejectChangesEx.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Common

Namespace CardManager
''' <summary>
''' DataTable whose schema, SQL column lists and parameters all come from ColumnDefinitions, with
''' KeyDefinitions naming the primary-key columns.
''' </summary>
Public Class TableBasedOnDataTable : Inherits DataTable

  ''' <summary>
  ''' Columns that make up the primary key; when Nothing, SetupPrimaryKeyConstraints leaves the
  ''' table without a key.
  ''' </summary>
  Protected KeyDefinitions As DbColumnInfoArray
  ''' <summary>
  ''' Column definitions used both to build the DataColumns and to generate every CREATE, INSERT,
  ''' UPDATE and DELETE statement; they must be set before InitializeSchema or any database call.
  ''' </summary>
  Protected ColumnDefinitions As DbColumnInfoArray

  ''' <summary>
  ''' Writes the table's pending changes through one command, which the caller has already bound to
  ''' a connection and transaction.
  ''' </summary>
  Private Shared Sub ExecuteUpdate(ByVal Table As DataTable, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Command As DbCommand)

    Dim TableName As String = Table.TableName

    ' Setting the parameters.
    Dim FilterDefinitions = ColumnDefinitions.Clone
    For Each Column As DbColumnInfo In FilterDefinitions
      ' Filter parameters get their own names so they cannot collide with the SET parameters of an
      ' UPDATE; for example "@Id" becomes "@Filter_Id", because Substring(1) drops only the first
      ' character.
      Column.ParameterName = "@Filter_" + Column.ParameterName.Substring(1)
    Next

    ' Classifying the rows for updating.
    Dim Deleted As New List(Of DataRow)
    Dim Modified As New List(Of DataRow)
    Dim Added As New List(Of DataRow)
    ' Rows in the Unchanged or Detached state fall through the Select and are not written.
    For Each Row As DataRow In Table.Rows
      Select Case Row.RowState
        Case DataRowState.Deleted
          Deleted.Add(Row)
        Case DataRowState.Modified
          Modified.Add(Row)
        Case DataRowState.Added
          Added.Add(Row)
      End Select
    Next

    ' All deletes run before any update, and all updates before any insert.
    If Deleted.Count > 0 Then

      ' Deleteing
      Dim Declaration As String = "DELETE FROM " + TableName
      For Each Row In Deleted
        ' Parameters are rebuilt for every row because the same command object is reused across
        ' all three phases.
        Command.Parameters.Clear()
        FilterDefinitions.AppendParameters(Command)
        ' The WHERE filter matches the row's original values, so a row changed in the database
        ' since it was read matches nothing.
        FilterDefinitions.SetParameterValues(Command, Row, DataRowVersion.Original)
        Command.CommandText = Declaration + FilterDefinitions.GetFilterText(Command) + ";"
        FilterDefinitions.SetParameterValues(Command, Row, DataRowVersion.Original)
        ' Zero affected rows means the original values no longer matched, so the whole update is
        ' aborted with a concurrency exception; in the connection-based wrappers this rolls back
        ' everything written so far.
        If Command.ExecuteNonQuery() <= 0 Then Throw New DBConcurrencyException("更新が競合したため、処理は中断されました。")
      Next
    End If

    Dim RowColumns As DbColumnInfoArray
    If Modified.Count > 0 Then

      Dim Declaration As String = "UPDATE " + TableName

      ' Modifing
      For Each Row In Modified
        Command.Parameters.Clear()

        ' Only the columns ExtructForUpdate returns go into the SET list; a row for which it
        ' returns none is skipped without touching the database.
        RowColumns = ColumnDefinitions.ExtructForUpdate(Row)
        If RowColumns.Length <= 0 Then Continue For

        RowColumns.AppendParameters(Command, Row)
        FilterDefinitions.AppendParameters(Command)
        FilterDefinitions.SetParameterValues(Command, Row, DataRowVersion.Original)
        ' The statement combines the SET list built from the current values with the WHERE filter
        ' built from the original values.
        Command.CommandText = Declaration + RowColumns.GetUpdateColumnListText() + FilterDefinitions.GetFilterText(Command) + ";"

        If Command.ExecuteNonQuery() <= 0 Then Throw New DBConcurrencyException("更新が競合したため、処理は中断されました。")
      Next
    End If

    If Added.Count > 0 Then

      Dim Declaration As String = "INSERT INTO " + TableName + "("

      ' Adding
      For Each Row In Added
        Command.Parameters.Clear()

        ' The column list is chosen per row, so different added rows can insert different sets of
        ' columns.
        RowColumns = ColumnDefinitions.ExtructForInsert(Row)
        If RowColumns.Length <= 0 Then Continue For

        RowColumns.AppendParameters(Command, Row)
        Command.CommandText = Declaration + RowColumns.GetInsertColumnListText() + ") VALUES(" + RowColumns.GetInsertValueListText() + ");"

        ' Unlike deletes and updates, the affected row count of an insert is not checked.
        Command.ExecuteNonQuery()
      Next
    End If
  End Sub

  ''' <summary>
  ''' Inserts every row of the table, whatever its RowState, with one statement and one parameter
  ''' set prepared before the loop; only the parameter values change per row.
  ''' </summary>
  Private Shared Sub ExecuteExport(ByVal Table As DataTable, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Command As DbCommand)
    Command.CommandText = "INSERT INTO " + Table.TableName + "(" + ColumnDefinitions.GetInsertColumnListText() + ") VALUES(" + ColumnDefinitions.GetInsertValueListText() + ");"
    ColumnDefinitions.AppendParameters(Command)
    For Each Row As DataRow In Table.Rows
      ColumnDefinitions.SetParameterValues(Command, Row)
      Command.ExecuteNonQuery()
    Next

  End Sub

#Region " OleDb static methods"
  ''' <summary>
  ''' Builds a Jet 4.0 OleDb connection string for the database file at Path.
  ''' </summary>
  Public Shared Function GetTypicalOleDbConnectionString(ByVal Path As String) As String
    Dim Result As New OleDbConnectionStringBuilder
    Result.Add("Provider", "Microsoft.Jet.Oledb.4.0")
    Result.Add("Data Source", Path)
    Return Result.ConnectionString
  End Function

  ''' <summary>
  ''' Returns True when the table was dropped; any failure, such as a missing table, is shown in a
  ''' message box and reported as False instead of thrown.
  ''' </summary>
  Public Shared Function DropTable(ByVal TableName As String, ByVal Connection As OleDbConnection) As Boolean

    Try
      Using Command As New OleDbCommand
        Command.Connection = Connection
        Command.CommandText = "DROP TABLE " + TableName + ";"
        Command.ExecuteNonQuery()
      End Using
      Return True
    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Exclamation)
    End Try

    Return False
  End Function

  Public Shared Sub CreateTable(ByVal TableName As String, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Connection As OleDbConnection)
    Using Command As New OleDbCommand
      Command.Connection = Connection
      ' GetCreateOleDbColumnListText supplies the column list, which is appended directly after
      ' the table name.
      Command.CommandText = "CREATE TABLE " + TableName + ColumnDefinitions.GetCreateOleDbColumnListText() + ";"
      Command.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Runs inside the caller's transaction and neither commits nor rolls back; the transaction's
  ''' connection is reused for the command.
  ''' </summary>
  Public Shared Sub UpdateTable(ByVal Table As DataTable, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Transaction As OleDbTransaction)

    Using Command As New OleDbCommand
      Command.Transaction = Transaction
      Command.Connection = Transaction.Connection
      ExecuteUpdate(Table, ColumnDefinitions, Command)
    End Using
  End Sub

  ''' <summary>
  ''' Connection must already be open, since BeginTransaction needs an open connection; either every
  ''' change is committed or none is.
  ''' </summary>
  Public Shared Sub UpdateTable(ByVal Table As DataTable, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Connection As OleDbConnection)

    ' Starting the transaction,
    Using Transaction = Connection.BeginTransaction

      Try
        ' Updating,
        UpdateTable(Table, ColumnDefinitions, Transaction)

        ' Comitting.
        Transaction.Commit()
      Catch ex As Exception
        Transaction.Rollback()
        Throw ex
      End Try

    End Using
  End Sub

  ''' <summary>
  ''' Deletes every row of the table within the given transaction.
  ''' </summary>
  Public Shared Sub ClearTable(ByVal TableName As String, ByVal Transaction As OleDbTransaction)
    ' Clearing the table.
    Using Command As New OleDbCommand
      Command.Transaction = Transaction
      Command.Connection = Transaction.Connection
      Command.CommandText = "DELETE FROM " + TableName + ";"
      Command.ExecuteNonQuery()
    End Using
  End Sub

  Public Shared Sub ClearTable(ByVal TableName As String, ByVal Connection As OleDbConnection)
    ' Starting the transaction,
    Using Transaction = Connection.BeginTransaction

      Try
        ' Updating,
        ClearTable(TableName, Transaction)

        ' Comitting.
        Transaction.Commit()
      Catch ex As Exception
        Transaction.Rollback()
        Throw ex
      End Try

    End Using
  End Sub

  ''' <summary>
  ''' Clears the target table first, then inserts every row within the same transaction, so that
  ''' once committed the database table holds exactly this DataTable's rows.
  ''' </summary>
  Public Shared Sub ExportTable(ByVal Table As DataTable, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Transaction As OleDbTransaction)
    ClearTable(Table.TableName, Transaction)
    Using Command As New OleDbCommand
      Command.Transaction = Transaction
      Command.Connection = Transaction.Connection
      ExecuteExport(Table, ColumnDefinitions, Command)
    End Using
  End Sub

  ''' <summary>
  ''' Wraps the clear-and-insert export in its own transaction, so a failure part way leaves the old
  ''' contents in place.
  ''' </summary>
  Public Shared Sub ExportTable(ByVal Table As DataTable, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Connection As OleDbConnection)
    ' Starting the transaction,
    Using Transaction = Connection.BeginTransaction

      Try
        ' Exporting,
        ExportTable(Table, ColumnDefinitions, Transaction)

        ' Comitting.
        Transaction.Commit()
      Catch ex As Exception
        Transaction.Rollback()
        Throw ex
      End Try

    End Using
  End Sub
#End Region

#Region " SqlClient static methods"

  ''' <summary>
  ''' Same as the OleDb DropTable, but over a SqlConnection: failures are shown in a message box and
  ''' reported as False.
  ''' </summary>
  Public Shared Function DropTable(ByVal TableName As String, ByVal Connection As SqlConnection) As Boolean

    Try
      Using Command As New SqlCommand
        Command.Connection = Connection
        Command.CommandText = "DROP TABLE " + TableName + ";"
        Command.ExecuteNonQuery()
      End Using
      Return True
    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Exclamation)
    End Try

    Return False
  End Function

  Public Shared Sub CreateTable(ByVal TableName As String, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Connection As SqlConnection)
    Using Command As New SqlCommand
      Command.Connection = Connection
      ' SQL Server uses its own column list text, because column type names differ from Jet's.
      Command.CommandText = "CREATE TABLE " + TableName + ColumnDefinitions.GetCreateSqlColumnListText() + ";"
      Command.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' SqlClient counterpart of the transaction-based UpdateTable; the caller owns commit and
  ''' rollback.
  ''' </summary>
  Public Shared Sub UpdateTable(ByVal Table As DataTable, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Transaction As SqlTransaction)

    Using Command As New SqlCommand
      Command.Transaction = Transaction
      Command.Connection = Transaction.Connection
      ExecuteUpdate(Table, ColumnDefinitions, Command)
    End Using
  End Sub

  ''' <summary>
  ''' Connection must already be open; the whole update commits or rolls back as one unit.
  ''' </summary>
  Public Shared Sub UpdateTable(ByVal Table As DataTable, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Connection As SqlConnection)

    ' Starting the transaction,
    Using Transaction = Connection.BeginTransaction

      Try
        ' Updating,
        UpdateTable(Table, ColumnDefinitions, Transaction)

        ' Comitting.
        Transaction.Commit()
      Catch ex As Exception
        Transaction.Rollback()
        Throw ex
      End Try

    End Using
  End Sub

  Public Shared Sub ClearTable(ByVal TableName As String, ByVal Transaction As SqlTransaction)
    ' Clearing the table.
    Using Command As New SqlCommand
      Command.Transaction = Transaction
      Command.Connection = Transaction.Connection
      Command.CommandText = "DELETE FROM " + TableName + ";"
      Command.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Clears the table inside its own transaction and rolls back on failure.
  ''' </summary>
  Public Shared Sub ClearTable(ByVal TableName As String, ByVal Connection As SqlConnection)
    ' Starting the transaction,
    Using Transaction = Connection.BeginTransaction
      Try
        ' Updating,
        ClearTable(TableName, Transaction)

        ' Comitting.
        Transaction.Commit()
      Catch ex As Exception
        Transaction.Rollback()
        Throw ex
      End Try

    End Using
  End Sub

  ''' <summary>
  ''' Clears the table, then inserts every row, all inside the caller's transaction.
  ''' </summary>
  Public Shared Sub ExportTable(ByVal Table As DataTable, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Transaction As SqlTransaction)
    ClearTable(Table.TableName, Transaction)
    Using Command As New SqlCommand
      Command.Transaction = Transaction
      Command.Connection = Transaction.Connection
      ExecuteExport(Table, ColumnDefinitions, Command)
    End Using
  End Sub

  ''' <summary>
  ''' Wraps the clear-and-insert export in its own SqlTransaction, which is committed only if every
  ''' insert succeeds.
  ''' </summary>
  Public Shared Sub ExportTable(ByVal Table As DataTable, ByVal ColumnDefinitions As DbColumnInfoArray, ByVal Connection As SqlConnection)
    ' Starting the transaction,
    Using Transaction = Connection.BeginTransaction

      Try
        ' Exporting,
        ExportTable(Table, ColumnDefinitions, Transaction)

        ' Comitting.
        Transaction.Commit()
      Catch ex As Exception
        Transaction.Rollback()
        Throw ex
      End Try

    End Using
  End Sub
#End Region

#Region " instance methods "
  ''' <summary>
  ''' Rebuilds the columns from ColumnDefinitions, then calls SetupConstraints; the columns must
  ''' exist before the key is set, because the key looks them up by name.
  ''' </summary>
  Protected Sub InitializeSchema(ByVal TableName As String)
    Me.TableName = TableName
    With Me
      .Columns.Clear()
      For Each ColumnDefinition As DbColumnInfo In ColumnDefinitions
        Dim Column As DataColumn = ColumnDefinition.CreateColumn()
        Column.AllowDBNull = ColumnDefinition.IsNullable
        Column.AutoIncrement = ColumnDefinition.AutoIncrement
        .Columns.Add(Column)
      Next
    End With
    SetupConstraints()
  End Sub

  ''' <summary>
  ''' Sets PrimaryKey from KeyDefinitions, in order; each key's ColumnName must match a column added
  ''' by InitializeSchema.
  ''' </summary>
  Private Sub SetupPrimaryKeyConstraints()
    PrimaryKey = Nothing
    If KeyDefinitions Is Nothing Then Return
    ' This is the upper bound of the array, not its length; with two key columns it is 1, giving
    ' an array of two.
    Dim ColumnCount = KeyDefinitions.Length - 1
    Dim PrimaryKeyColumns(ColumnCount) As DataColumn
    With Columns()
      For Index As Integer = 0 To ColumnCount
        PrimaryKeyColumns(Index) = .Item(KeyDefinitions(Index).ColumnName)
      Next
    End With
    PrimaryKey = PrimaryKeyColumns
  End Sub

  ''' <summary>
  ''' Subclasses can override this to add further constraints, and should call the base method to
  ''' keep the primary key.
  ''' </summary>
  Protected Overridable Sub SetupConstraints()
    SetupPrimaryKeyConstraints()
  End Sub

  Private mChanged As Boolean
  ''' <summary>
  ''' Once the flag is true it stays true until it is set to False, AcceptChangesEx or
  ''' RejectChangesEx runs; while it is false, each read rescans the rows.
  ''' </summary>
  Public Property Changed() As Boolean
    Get
      If mChanged = False Then
        For Each Row As DataRow In Rows
          Select Case Row.RowState
            ' An added or deleted row counts as a change without comparing any values.
            Case System.Data.DataRowState.Added, DataRowState.Deleted
              mChanged = True
            Case System.Data.DataRowState.Modified
              For ColumnIndex As Integer = 0 To Columns.Count - 1
                ' A Modified row counts only if some cell's current value differs from its
                ' original by Equals; a cell edited from "A" to "B" and back to "A" still leaves
                ' the row Modified, but it is not reported as changed.
                If Row(ColumnIndex, DataRowVersion.Current).Equals(Row(ColumnIndex, DataRowVersion.Original)) = False Then
                  mChanged = True
                End If
              Next
          End Select
        Next
      End If

      Return mChanged
    End Get
    Set(ByVal value As Boolean)
      mChanged = value
    End Set
  End Property

  ''' <summary>
  ''' Clears the sticky flag as well as the row states, since a plain AcceptChanges would leave
  ''' Changed true.
  ''' </summary>
  Public Sub AcceptChangesEx()
    mChanged = False
    AcceptChanges()
  End Sub

  ''' <summary>
  ''' Discards the pending edits and clears the sticky flag, for the same reason as AcceptChangesEx.
  ''' </summary>
  Public Sub RejectChangesEx()
    mChanged = False
    RejectChanges()
  End Sub

#Region " CreateTable*"
  Public Sub CreateTableMdb(ByVal Connection As OleDbConnection)
    CreateTable(TableName, ColumnDefinitions, Connection)
  End Sub
  ''' <summary>
  ''' Opens its own connection, which is disposed when the table has been created.
  ''' </summary>
  Public Sub CreateTableMdb(ByVal ConnectionString As String)
    Using Connection As New OleDbConnection(ConnectionString)
      Connection.Open()
      CreateTable(TableName, ColumnDefinitions, Connection)
    End Using
  End Sub
#End Region

#Region " Read*"
  ''' <summary>
  ''' A null or empty CommandText reads the whole table; any rows already held are cleared before
  ''' Fill, so the result replaces them.
  ''' </summary>
  Public Sub ReadMdb(ByVal ConnectionString As String, ByVal CommandText As String)
    If String.IsNullOrEmpty(CommandText) Then
      CommandText = "SELECT * FROM " + TableName + ";"
    End If

    Using OleDbConnection As New OleDbConnection(ConnectionString)
      OleDbConnection.Open()
      Using OleDbCommand As New OleDbCommand
        OleDbCommand.Connection = OleDbConnection
        Using Adapter As New OleDbDataAdapter(OleDbCommand)
          OleDbCommand.CommandText = CommandText
          Clear()
          Adapter.Fill(Me)
        End Using
      End Using
    End Using

    ' 空白を除去。
    Dim buff As Object
    ' Only columns whose definition has the String data type are trimmed, and DBNull cells are
    ' left as they are.
    For Each Row As DataRow In Rows
      For Each Column As DbColumnInfo In ColumnDefinitions
        If Column.DataType Is GetType(String) Then
          buff = Row(Column.ColumnName)
          If buff Is DBNull.Value = False Then
            Row(Column.ColumnName) = CType(buff, String).Trim()
          End If
        End If
      Next
    Next

    ' Marks the table as changed after every read, even when the query returned no rows.
    Changed = True
  End Sub

#End Region

#Region " Update*"
  ''' <summary>
  ''' Row states are accepted only after UpdateTable has committed; if it throws, the pending
  ''' changes stay in the table so they can be retried.
  ''' </summary>
  Public Sub UpdateMdb(ByVal ConnectionString As String)
    Using Connection As New OleDbConnection(ConnectionString)

      Connection.Open()
      UpdateTable(Me, ColumnDefinitions, Connection)
    End Using
    AcceptChangesEx()
  End Sub

  ''' <summary>
  ''' Leaves the row states as they are, so the caller accepts changes after committing its own
  ''' transaction.
  ''' </summary>
  Public Sub UpdateMdb(ByVal Transaction As OleDbTransaction)
    UpdateTable(Me, ColumnDefinitions, Transaction)
  End Sub

#End Region

#Region " Export*"
  ''' <summary>
  ''' Replaces the whole database table with this table's rows; row states and the Changed flag are
  ''' not reset.
  ''' </summary>
  Public Sub ExportMdb(ByVal ConnectionString As String)
    Using Connection As New OleDbConnection(ConnectionString)

      Connection.Open()
      ExportTable(Me, ColumnDefinitions, Connection)
    End Using
  End Sub

  Public Sub ExportMdb(ByVal Transaction As OleDbTransaction)
    ExportTable(Me, ColumnDefinitions, Transaction)
  End Sub

#End Region


#Region " CreateTable*"
  Public Sub CreateTableSql(ByVal Connection As SqlConnection)
    CreateTable(TableName, ColumnDefinitions, Connection)
  End Sub
  ''' <summary>
  ''' Opens a dedicated SqlConnection to create the table from ColumnDefinitions, and disposes it
  ''' afterwards.
  ''' </summary>
  Public Sub CreateTableSql(ByVal ConnectionString As String)
    Using Connection As New SqlConnection(ConnectionString)
      Connection.Open()
      CreateTable(TableName, ColumnDefinitions, Connection)
    End Using
  End Sub
#End Region

#Region " Read*"

  ''' <summary>
  ''' Same as ReadMdb, except that string values are not trimmed after Fill.
  ''' </summary>
  Public Sub ReadSql(ByVal ConnectionString As String, ByVal CommandText As String)
    If String.IsNullOrEmpty(CommandText) Then
      CommandText = "SELECT * FROM " + TableName + ";"
    End If

    Using Connection As New SqlConnection(ConnectionString)
      Connection.Open()
      Using Command As New SqlCommand
        Command.Connection = Connection
        Using Adapter As New SqlDataAdapter(Command)
          Command.CommandText = CommandText
          Clear()
          Adapter.Fill(Me)
        End Using
      End Using
    End Using

    Changed = True
  End Sub

#End Region

#Region " Update*"
  ''' <summary>
  ''' Commits the pending changes in one SqlTransaction, then accepts them and clears Changed.
  ''' </summary>
  Public Sub UpdateSql(ByVal ConnectionString As String)
    Using Connection As New SqlConnection(ConnectionString)

      Connection.Open()
      UpdateTable(Me, ColumnDefinitions, Connection)
    End Using
    AcceptChangesEx()
  End Sub

  ''' <summary>
  ''' Writes the changes inside the caller's transaction; commit and AcceptChangesEx are left to the
  ''' caller.
  ''' </summary>
  Public Sub UpdateSql(ByVal Transaction As SqlTransaction)
    UpdateTable(Me, ColumnDefinitions, Transaction)
  End Sub

#End Region

#Region " Export*"
  ''' <summary>
  ''' Clears and refills the SQL Server table from every row, in a transaction of its own.
  ''' </summary>
  Public Sub ExportSql(ByVal ConnectionString As String)
    Using Connection As New SqlConnection(ConnectionString)

      Connection.Open()
      ExportTable(Me, ColumnDefinitions, Connection)
    End Using
  End Sub

  Public Sub ExportSql(ByVal Transaction As SqlTransaction)
    ExportTable(Me, ColumnDefinitions, Transaction)
  End Sub

#End Region

#End Region

End Class
End Namespace
