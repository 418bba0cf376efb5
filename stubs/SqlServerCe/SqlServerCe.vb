' A stand-in for SQL Server Compact (System.Data.SqlServerCe). It holds only what the program calls
' and hands each statement on to SQLite through Mono.Data.Sqlite (Debian's libmono-sqlite4.0-cil).
' The data file IxbeBexDATA.sdf is an SQLite file. A reader holds all its rows once executed, since
' the modules run ALTER TABLE and other statements on the same connection and command while it is
' still being read. SQL Server Compact's INFORMATION_SCHEMA.Columns is answered from SQLite's own
' table information.
Namespace System.Data.SqlServerCe

    Public Class SqlCeException
        Inherits Common.DbException

        Friend Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Takes "DataSource = ...; password = ..."; the password is ignored. |DataDirectory| is the
    ''' AppDomain's DataDirectory when set, else the program's folder.
    ''' </summary>
    Public Class SqlCeConnection
        Implements IDisposable

        Friend ReadOnly Inner As SqliteConnection
        Private ReadOnly fileName As String = ""

        Public Sub New(ByVal connectionString As String)
            For Each part As String In connectionString.Split(";"c)
                Dim pair() As String = part.Split(New Char() {"="c}, 2)
                If pair.Length = 2 AndAlso pair(0).Replace(" ", "").ToLowerInvariant() = "datasource" Then
                    fileName = pair(1).Trim()
                End If
            Next
            Dim dataDir As String = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
            If String.IsNullOrEmpty(dataDir) Then dataDir = AppDomain.CurrentDomain.BaseDirectory
            fileName = fileName.Replace("|DataDirectory|", dataDir.TrimEnd("\"c, "/"c)).Replace("\"c, Path.DirectorySeparatorChar)
            Inner = New SqliteConnection("Data Source=" & fileName)
        End Sub

        ''' <summary>
        ''' Fails when the file is missing, as SQL Server Compact does (SQLite would make a new one).
        ''' The busy timeout lets the UI's and a worker's connection share the file.
        ''' </summary>
        Public Sub Open()
            If Not File.Exists(fileName) Then
                Throw New SqlCeException("The database file cannot be found. Check the path to the database. [ Data Source = " & fileName & " ]")
            End If
            Inner.Open()
            Using busy As New SqliteCommand("PRAGMA busy_timeout = 30000", Inner)
                busy.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeParameter
        Public Property ParameterName As String
        Public Property Value As Object
    End Class

    Public Class SqlCeParameterCollection
        Friend ReadOnly Items As New List(Of SqlCeParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqlCeParameter
            Dim p As New SqlCeParameter With {.ParameterName = parameterName, .Value = value}
            Items.Add(p)
            Return p
        End Function

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Each statement runs as a new SQLite command, so the object holds nothing between statements.
    ''' </summary>
    Public Class SqlCeCommand
        Implements IDisposable

        Private Shared ReadOnly SchemaQuery As New Regex("^\s*SELECT\s+COLUMN_NAME\s+FROM\s+INFORMATION_SCHEMA\.Columns\s+WHERE\s+TABLE_NAME\s*=\s*'(\w+)'\s*$", RegexOptions.IgnoreCase)

        Public Property Connection As SqlCeConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New SqlCeParameterCollection

        Public Sub New()
        End Sub

        Friend Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        ''' <summary>
        ''' Reading sqlite_master first makes SQLite reload its schema when another connection has
        ''' changed it, or "SELECT *" would still give the old columns.
        ''' </summary>
        Friend Function ToSqlite() As SqliteCommand
            Dim cmd As New SqliteCommand("SELECT count(*) FROM sqlite_master", Connection.Inner)
            cmd.ExecuteScalar()
            cmd.CommandText = CommandText
            Dim m As Match = SchemaQuery.Match(CommandText)
            If m.Success Then
                cmd.CommandText = "SELECT name AS COLUMN_NAME FROM pragma_table_info(@TableName) ORDER BY cid"
                cmd.Parameters.AddWithValue("@TableName", m.Groups(1).Value)
            End If
            For Each p As SqlCeParameter In Parameters.Items
                cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = ToSqlite()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd As SqliteCommand = ToSqlite()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader() As SqlCeDataReader
            Dim rows As New List(Of Object())
            Using cmd As SqliteCommand = ToSqlite(), rdr As SqliteDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    Dim row(rdr.FieldCount - 1) As Object
                    rdr.GetValues(row)
                    rows.Add(row)
                End While
            End Using
            Return New SqlCeDataReader(rows)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Serves the rows read by ExecuteReader from memory.
    ''' </summary>
    Public Class SqlCeDataReader
        Implements IDisposable

        Private rows As List(Of Object())
        Private current As Integer = -1

        Friend Sub New(ByVal rows As List(Of Object()))
            Me.rows = rows
        End Sub

        Public Function Read() As Boolean
            current += 1
            Return current < rows.Count
        End Function

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return rows(current)(ordinal)
            End Get
        End Property

        ''' <summary>
        ''' The data file keeps Yes/No values as text ("True"/"False"), which CBool reads.
        ''' </summary>
        Public Function GetSqlBoolean(ByVal ordinal As Integer) As SqlBoolean
            If Item(ordinal) Is DBNull.Value Then Return SqlBoolean.Null
            Return New SqlBoolean(CBool(Item(ordinal)))
        End Function

        Public Sub Close()
            rows = New List(Of Object())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class SqlCeDataAdapter
        Implements IDisposable

        Private ReadOnly selectCommand As SqlCeCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As SqlCeConnection)
            selectCommand = New SqlCeCommand(selectCommandText, selectConnection)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Using cmd As SqliteCommand = selectCommand.ToSqlite(), adapter As New SqliteDataAdapter(cmd)
                Return adapter.Fill(dataSet, srcTable)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
