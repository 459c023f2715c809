' Stand-in for VistaDB over SQLite (Microsoft.Data.Sqlite), with only the members that BpStrings.vb calls.
' A database is an SQLite file that keeps a hash of its password in PRAGMA user_version and opens only
' with that password. The VistaDB SQL that BpStrings sends is put into SQLite's form before it runs.

Public Enum VistaDBDatabaseOpenMode
  NonexclusiveReadWrite
End Enum

Namespace Provider

  Public Class VistaDBConnectionStringBuilder
    Inherits System.Data.Common.DbConnectionStringBuilder

    Public Property DataSource As String
      Get
        Return Text("Data Source")
      End Get
      Set(ByVal value As String)
        Item("Data Source") = value
      End Set
    End Property

    Public Property Password As String
      Get
        Return Text("Password")
      End Get
      Set(ByVal value As String)
        Item("Password") = value
      End Set
    End Property

    Public Property Pooling As Boolean
      Get
        Return Text("Pooling") = Boolean.TrueString
      End Get
      Set(ByVal value As Boolean)
        Item("Pooling") = value.ToString
      End Set
    End Property

    ' Every connection opens the file for reading and writing, so the mode is only kept.
    Public WriteOnly Property OpenMode As VistaDBDatabaseOpenMode
      Set(ByVal value As VistaDBDatabaseOpenMode)
        Item("Open Mode") = value.ToString
      End Set
    End Property

    Private Function Text(ByVal key As String) As String
      Dim lValue As Object = Nothing
      Return If(TryGetValue(key, lValue), CStr(lValue), "")
    End Function

  End Class

  Public Class VistaDBConnection
    Implements IDisposable

    ' Typeid 1 rows are tables (objectid, name); typeid 3 rows are their columns in column order,
    ' with foreignReference the table's objectid.
    Private Const SchemaView As String =
      "CREATE TEMP VIEW IF NOT EXISTS [database schema] AS" &
      " SELECT 1 AS typeid, t.rowid AS objectid, t.name AS name, 0 AS foreignReference" &
      " FROM main.sqlite_master t WHERE t.type = 'table'" &
      " UNION ALL SELECT 3, 0, c.name, t.rowid" &
      " FROM main.sqlite_master t, pragma_table_info(t.name) c WHERE t.type = 'table'"

    Friend ReadOnly Inner As SqliteConnection
    Private ReadOnly mPassword As String = ""

    Public Sub New()
      Inner = New SqliteConnection()
    End Sub

    Public Sub New(ByVal connectionString As String)
      Dim lSettings As New VistaDBConnectionStringBuilder With {.ConnectionString = connectionString}
      mPassword = lSettings.Password
      Inner = New SqliteConnection(New SqliteConnectionStringBuilder With {
        .DataSource = lSettings.DataSource, .Mode = SqliteOpenMode.ReadWrite, .Pooling = lSettings.Pooling}.ToString)
    End Sub

    Public Sub Open()
      Inner.Open()
      Try
        Using lCommand As SqliteCommand = Inner.CreateCommand()
          lCommand.CommandText = "PRAGMA user_version"
          If CLng(lCommand.ExecuteScalar()) <> PasswordHash(mPassword) Then
            Throw New InvalidOperationException("Wrong password for the database " & Inner.DataSource)
          End If
          lCommand.CommandText = SchemaView
          lCommand.ExecuteNonQuery()
        End Using
      Catch
        Inner.Close()
        Throw
      End Try
    End Sub

    Public Sub Close()
      Inner.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Inner.Dispose()
    End Sub

    Public Shared Sub ClearAllPools()
      SqliteConnection.ClearAllPools()
    End Sub

    Friend Shared Function PasswordHash(ByVal password As String) As Integer
      If String.IsNullOrEmpty(password) Then Return 0
      Using lSha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
        Return BitConverter.ToInt32(lSha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(password)), 0) And &H7FFFFFFF
      End Using
    End Function

  End Class

  Public Class VistaDBCommand
    Implements IDisposable

    Private Shared ReadOnly CreateDatabasePattern As New Regex(
      "^\s*CREATE\s+DATABASE\s+'((?:[^']|'')*)'(?:\s*,\s*PASSWORD\s+'((?:[^']|'')*)')?", RegexOptions.IgnoreCase)

    Public Property Connection As VistaDBConnection
    Public Property CommandText As String
    Public Property CommandTimeout As Integer = 30

    Public Sub New()
    End Sub

    Public Sub New(ByVal commandText As String, ByVal connection As VistaDBConnection)
      Me.CommandText = commandText
      Me.Connection = connection
    End Sub

    Public Function ExecuteNonQuery() As Integer
      Dim lCreate As Match = CreateDatabasePattern.Match(CommandText)
      If lCreate.Success Then
        CreateDatabase(lCreate.Groups(1).Value.Replace("''", "'"), lCreate.Groups(2).Value.Replace("''", "'"))
        Return 0
      End If
      Using lCommand As SqliteCommand = NewSqliteCommand()
        Return lCommand.ExecuteNonQuery()
      End Using
    End Function

    Public Function ExecuteScalar() As Object
      Using lCommand As SqliteCommand = NewSqliteCommand()
        Return lCommand.ExecuteScalar()
      End Using
    End Function

    ' The SQLite command lives as long as its reader.
    Public Function ExecuteReader(ByVal behavior As CommandBehavior) As VistaDBDataReader
      Return New VistaDBDataReader(NewSqliteCommand().ExecuteReader(behavior))
    End Function

    ' Each execute disposes its own SQLite command, so nothing is left to free.
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Private Function NewSqliteCommand() As SqliteCommand
      Return New SqliteCommand(ToSqlite(CommandText), Connection.Inner) With {.CommandTimeout = CommandTimeout}
    End Function

    ' VistaDB's "Insert [T](…)" without INTO and "select top N …" in SQLite's form.
    Private Shared Function ToSqlite(ByVal sql As String) As String
      ' Both rewrites look only at the start of the whole text. An INSERT without INTO further on
      ' in a batch, or a TOP in a subquery or after a leading comment, reaches SQLite unchanged
      ' and fails there. VistaDB accepts both forms wherever they appear in its SQL.
      sql = Regex.Replace(sql, "^\s*insert\s+(?!into\b)", "INSERT INTO ", RegexOptions.IgnoreCase)
      Dim lTop As Match = Regex.Match(sql, "^\s*select\s+top\s+(\d+)\s+(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      If lTop.Success Then
        sql = "SELECT " & lTop.Groups(2).Value & " LIMIT " & lTop.Groups(1).Value
      End If
      Return sql
    End Function

    Private Shared Sub CreateDatabase(ByVal fileName As String, ByVal password As String)
      If File.Exists(fileName) Then
        Throw New IOException("The database " & fileName & " already exists")
      End If
      Using lConnection As New SqliteConnection(New SqliteConnectionStringBuilder With {
        .DataSource = fileName, .Mode = SqliteOpenMode.ReadWriteCreate, .Pooling = False}.ToString)
        lConnection.Open()
        Using lCommand As SqliteCommand = lConnection.CreateCommand()
          lCommand.CommandText = "PRAGMA user_version = " & VistaDBConnection.PasswordHash(password)
          lCommand.ExecuteNonQuery()
        End Using
      End Using
    End Sub

  End Class

  Public Class VistaDBDataReader

    Private ReadOnly mReader As SqliteDataReader

    Friend Sub New(ByVal reader As SqliteDataReader)
      mReader = reader
    End Sub

    Public ReadOnly Property HasRows As Boolean
      Get
        Return mReader.HasRows
      End Get
    End Property

    Public ReadOnly Property IsClosed As Boolean
      Get
        Return mReader.IsClosed
      End Get
    End Property

    Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
      Get
        Return mReader.GetValue(ordinal)
      End Get
    End Property

    Public Function Read() As Boolean
      Return mReader.Read()
    End Function

    Public Sub Close()
      mReader.Close()
    End Sub

  End Class

End Namespace

Namespace DDA

  Public Class VistaDBEngine
    Public Shared ReadOnly Property Connections As New VistaDBEngine

    Public Function OpenDDA() As VistaDBDDA
      Return New VistaDBDDA
    End Function
  End Class

  Public Class VistaDBDDA
    ' Compacts the file after the same password check as an open. Callers pass no backup and no
    ' callback, so neither is used.
    Public Sub PackDatabase(ByVal fileName As String, ByVal password As String, ByVal backup As Boolean, ByVal callback As Object)
      Dim lSettings As New Provider.VistaDBConnectionStringBuilder With {.DataSource = fileName, .Password = password}
      Using lConnection As New Provider.VistaDBConnection(lSettings.ConnectionString)
        lConnection.Open()
        Using lCommand As New Provider.VistaDBCommand("VACUUM", lConnection)
          lCommand.ExecuteNonQuery()
        End Using
      End Using
    End Sub
  End Class

End Namespace
