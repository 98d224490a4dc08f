' Stand-in for System.Data.OleDb with the Jet 4.0 provider, which Mono does not implement and no
' registry serves for Linux. It opens the file that Data Source names as a SQLite database through
' Mono.Data.Sqlite and turns the Access SQL that the program writes into SQLite's. Only the members
' that the program calls are here.
Imports System.Configuration
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Boolean]
        [Double]
        [Integer]
        LongVarWChar
        Numeric
        [Single]
    End Enum

    ''' <summary>
    ''' Binds by position, in the order it was added to a command; its name and type play no part.
    ''' </summary>
    Public Class OleDbParameter
        Public Property Value As Object

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType)
        End Sub
    End Class

    Public Class OleDbConnection
        Friend ReadOnly Sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim builder As New SqliteConnectionStringBuilder()
            builder.DataSource = FilePath(connectionString)
            builder.FailIfMissing = True
            Sqlite = New SqliteConnection(builder.ConnectionString)
        End Sub

        ''' <summary>
        ''' The file that Data Source names, quoted or not. The setting JetFolder ("folder=folder")
        ''' points a Windows folder at one here; backslashes are folder separators and a relative
        ''' path is taken from the site folder.
        ''' </summary>
        Friend Shared Function FilePath(ByVal connectionString As String) As String
            Dim m As Match = Regex.Match(connectionString, "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
            Dim sPath As String = m.Groups(1).Value.Trim().Trim("'"c, """"c)
            Dim folders() As String = Split(ConfigurationManager.AppSettings("JetFolder") & "", "=", 2)
            If folders.Length = 2 AndAlso sPath.StartsWith(folders(0), StringComparison.OrdinalIgnoreCase) Then
                sPath = folders(1) & sPath.Substring(folders(0).Length)
            End If
            sPath = sPath.Replace("\"c, "/"c)
            Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sPath))
        End Function

        Public Sub Open()
            Sqlite.Open()
        End Sub

        ''' <summary>
        ''' SQLite rolls back a transaction still pending when its connection closes.
        ''' </summary>
        Public Sub Close()
            Sqlite.Close()
        End Sub

        ''' <summary>
        ''' SQLite knows no isolation levels such as ReadUncommitted: whatever the level, a plain
        ''' (deferred) transaction begins.
        ''' </summary>
        Public Function BeginTransaction(ByVal level As IsolationLevel) As OleDbTransaction
            Return New OleDbTransaction(Sqlite.BeginTransaction(IsolationLevel.ReadCommitted))
        End Function
    End Class

    Public Class OleDbTransaction
        Private ReadOnly Sqlite As SqliteTransaction

        Friend Sub New(ByVal transaction As SqliteTransaction)
            Sqlite = transaction
        End Sub

        Public Sub Commit()
            Sqlite.Commit()
        End Sub

        Public Sub Rollback()
            Sqlite.Rollback()
        End Sub
    End Class

    ''' <summary>
    ''' Runs on its connection, inside the transaction pending there, if any.
    ''' </summary>
    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New List(Of OleDbParameter)

        Public Sub New(ByVal sql As String, Optional ByVal conn As OleDbConnection = Nothing, Optional ByVal tr As OleDbTransaction = Nothing)
            CommandText = sql
            Connection = conn
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = ToSqlite()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' LCASE and Mid become lower and substr, and an UPDATE loses the table names before the
        ''' columns that it sets (SET Diario.Factura=…), which SQLite refuses.
        ''' </summary>
        Friend Function ToSqlite() As SqliteCommand
            Dim sql As String = Regex.Replace(CommandText, "\bLCASE\s*\(", "lower(", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bMid\s*\(", "substr(", RegexOptions.IgnoreCase)
            If Regex.IsMatch(sql, "^\s*UPDATE\b", RegexOptions.IgnoreCase) Then
                sql = Regex.Replace(sql, "(\bSET\s+|,\s*)\[?\w+\]?\.", "$1", RegexOptions.IgnoreCase)
            End If
            Dim cmd As SqliteCommand = Connection.Sqlite.CreateCommand()
            cmd.CommandText = sql
            For Each p As OleDbParameter In Parameters
                Dim sp As New SqliteParameter()
                sp.Value = If(p.Value, DBNull.Value)
                cmd.Parameters.Add(sp)
            Next
            Return cmd
        End Function
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Public Property SelectCommand As OleDbCommand

        ''' <summary>
        ''' Adds the rows to the table of that name, made when missing. A column that two joined
        ''' tables both hold is named Table.Column, any other by its plain name.
        ''' </summary>
        Public Function Fill(ByVal ds As DataSet, Optional ByVal srcTable As String = "Table") As Integer
            Dim table As DataTable = If(ds.Tables.Contains(srcTable), ds.Tables(srcTable), ds.Tables.Add(srcTable))
            Dim count As Integer = 0
            Using cmd As SqliteCommand = SelectCommand.ToSqlite(), reader As SqliteDataReader = cmd.ExecuteReader()
                Dim plain(reader.FieldCount - 1) As String
                Dim names(plain.Length - 1) As String
                Dim schema As DataTable = Nothing
                For i As Integer = 0 To plain.Length - 1
                    plain(i) = reader.GetName(i)
                Next
                For i As Integer = 0 To names.Length - 1
                    Dim name As String = plain(i)
                    names(i) = name
                    If Array.FindAll(plain, Function(s) String.Equals(s, name, StringComparison.OrdinalIgnoreCase)).Length > 1 Then
                        If schema Is Nothing Then schema = reader.GetSchemaTable()
                        names(i) = schema.Rows(i)("BaseTableName") & "." & name
                    End If
                    If Not table.Columns.Contains(names(i)) Then table.Columns.Add(names(i), GetType(Object))
                Next
                Dim values(names.Length - 1) As Object
                While reader.Read()
                    reader.GetValues(values)
                    Dim row As DataRow = table.NewRow()
                    For i As Integer = 0 To names.Length - 1
                        row(names(i)) = values(i)
                    Next
                    table.Rows.Add(row)
                    count += 1
                End While
            End Using
            Return count
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
