' Stand-in for System.Data.OleDb, which Mono does not implement, and for the OLE DB provider and
' database server behind it. Compiled by BaseApp.vbproj under the framework's names, so that the
' program's own lines stay as they are. Only the members the program calls; the work is handed to
' SQLite (Mono.Data.Sqlite). The connection string's Data Source names the database file, and
' "?" parameters bind by position. Two SQL forms that SQLite lacks are carried out here:
' SELECT ... INTO table FROM ..., and the text-file tables [t#csv] IN "folder" "Text;HDR=YES;".
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Integer] = 3
        VarChar = 200
    End Enum

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As Guid = New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
    End Class

    Public Class OleDbConnection
        Implements IDisposable

        Private connectionString_ As String
        Friend Sqlite As SqliteConnection

        Public Property ConnectionString() As String
            Get
                Return connectionString_
            End Get
            Set(ByVal value As String)
                connectionString_ = value
                Dim m As Match = Regex.Match(value, "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
                ' Only Data Source is read from the string, and Provider and every other key are
                ' ignored here. The real OleDbConnection loads the provider the string names and
                ' fails when none is given.
                Sqlite = New SqliteConnection("Data Source=" & m.Groups(1).Value.Trim() & ";Version=3")
            End Set
        End Property

        ''' <summary>
        ''' Before ConnectionString is set, Sqlite is Nothing and State throws
        ''' NullReferenceException here, where the real connection reports Closed.
        ''' </summary>
        Public ReadOnly Property State() As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Sqlite.Dispose()
        End Sub

        ''' <summary>
        ''' The tables, one row each: TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE.
        ''' </summary>
        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
            ' Neither argument is used here: any schema Guid returns this table list, and
            ' restrictions filter nothing. The real method returns the schema asked for, filtered
            ' by each non-null restriction.
            Dim table As New DataTable("Tables")
            For Each name As String In New String() {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE"}
                table.Columns.Add(name, GetType(String))
            Next
            Using cmd As New SqliteCommand("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' ORDER BY name", Sqlite)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        table.Rows.Add(DBNull.Value, DBNull.Value, reader.GetString(0), "TABLE")
                    End While
                End Using
            End Using
            Return table
        End Function
    End Class

    Public Class OleDbParameter
        Public ParameterName As String
        Public SourceColumn As String
        Public OleDbType As OleDbType
        Public SourceVersion As DataRowVersion = DataRowVersion.Current
        Friend Value As Object
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Items As New List(Of OleDbParameter)

        Public Function Add(ByVal value As OleDbParameter) As OleDbParameter
            Items.Add(value)
            Return value
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public CommandText As String
        Public Connection As OleDbConnection
        Public ReadOnly Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Function Sqlite(ByVal sql As String) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, Connection.Sqlite)
            For Each p As OleDbParameter In Parameters.Items
                cmd.Parameters.Add(New SqliteParameter With {.Value = If(p.Value, DBNull.Value)})
            Next
            Return cmd
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd As SqliteCommand = Sqlite(CommandText)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(Sqlite(CommandText).ExecuteReader(behavior))
        End Function

        Private Shared ReadOnly SelectInto As New Regex( _
            "^\s*SELECT\s+(?<cols>.*?)\s*INTO\s*(?<into>\[[^\]]*\]|[^\s\[]+)\s*" & _
            "(IN\s*""(?<out>[^""]*)""\s*""Text;HDR=YES;""\s*)?" & _
            "FROM\s*(?<from>\[[^\]]*\]|[^\s;]+)\s*" & _
            "(IN\s*""(?<in>[^""]*)""\s*""Text;HDR=YES;""\s*)?(?<rest>.*?)[\s;]*$", _
            RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Public Function ExecuteNonQuery() As Integer
            Dim m As Match = SelectInto.Match(CommandText)
            If Not m.Success Then
                Using cmd As SqliteCommand = Sqlite(CommandText)
                    Return cmd.ExecuteNonQuery()
                End Using
            End If
            Dim into As String = m.Groups("into").Value
            If m.Groups("out").Success Then
                Return WriteCsv(CsvPath(m.Groups("out").Value, into), _
                                "SELECT " & m.Groups("cols").Value & " FROM " & m.Groups("from").Value & " " & m.Groups("rest").Value)
            ElseIf m.Groups("in").Success Then
                Return ReadCsv(CsvPath(m.Groups("in").Value, m.Groups("from").Value), into)
            End If
            Using cmd As SqliteCommand = Sqlite("CREATE TABLE " & into & " AS SELECT " & m.Groups("cols").Value & _
                                                " FROM " & m.Groups("from").Value & " " & m.Groups("rest").Value)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ' folder\[t#csv] -> folder/t.csv
        Private Shared Function CsvPath(ByVal folder As String, ByVal table As String) As String
            Return Path.Combine(folder.Replace("\", "/"), table.Trim("["c, "]"c).Replace("#", "."))
        End Function

        Private Shared Function Quote(ByVal value As String) As String
            Return """" & value.Replace("""", """""") & """"
        End Function

        ' A header line, then one line a row; text is quoted, numbers are not, NULL is empty.
        Private Function WriteCsv(ByVal file As String, ByVal sql As String) As Integer
            Dim rows As Integer = 0
            Using cmd As SqliteCommand = Sqlite(sql), reader As SqliteDataReader = cmd.ExecuteReader()
                Using writer As New StreamWriter(file, False, Encoding.GetEncoding(932))
                    Dim cells(reader.FieldCount - 1) As String
                    For i As Integer = 0 To reader.FieldCount - 1
                        cells(i) = Quote(reader.GetName(i))
                    Next
                    writer.WriteLine(String.Join(",", cells))
                    While reader.Read()
                        For i As Integer = 0 To reader.FieldCount - 1
                            Dim value As Object = reader.GetValue(i)
                            If IsDBNull(value) Then
                                cells(i) = ""
                            ElseIf TypeOf value Is String Then
                                cells(i) = Quote(CStr(value))
                            Else
                                cells(i) = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                            End If
                        Next
                        writer.WriteLine(String.Join(",", cells))
                        rows += 1
                    End While
                End Using
            End Using
            Return rows
        End Function

        ' The header names the columns. A column whose values are all unquoted whole numbers is Integer,
        ' any other Varchar.
        Private Function ReadCsv(ByVal file As String, ByVal table As String) As Integer
            Dim lines As New List(Of List(Of String))
            Dim quoted As New List(Of List(Of Boolean))
            For Each line As String In System.IO.File.ReadAllLines(file, Encoding.GetEncoding(932))
                If line = "" Then Continue For
                Dim cells As New List(Of String), wasQuoted As New List(Of Boolean)
                For Each c As Match In Regex.Matches(line, "(?<=^|,)(""(?<q>(?:[^""]|"""")*)""|(?<p>[^,]*))")
                    wasQuoted.Add(c.Groups("q").Success)
                    cells.Add(If(c.Groups("q").Success, c.Groups("q").Value.Replace("""""", """"), c.Groups("p").Value))
                Next
                lines.Add(cells)
                quoted.Add(wasQuoted)
            Next
            Dim header As List(Of String) = lines(0)
            Dim columns(header.Count - 1) As String
            Dim marks(header.Count - 1) As String
            For i As Integer = 0 To header.Count - 1
                Dim isInteger As Boolean = True
                For r As Integer = 1 To lines.Count - 1
                    If i < lines(r).Count AndAlso lines(r)(i) <> "" AndAlso _
                       (quoted(r)(i) OrElse Not Long.TryParse(lines(r)(i), Nothing)) Then isInteger = False
                Next
                columns(i) = "[" & header(i) & "] " & If(isInteger, "Integer", "Varchar")
                marks(i) = "?"
            Next
            Using cmd As SqliteCommand = Sqlite("CREATE TABLE " & table & " (" & String.Join(", ", columns) & ")")
                cmd.ExecuteNonQuery()
            End Using
            Using transaction As SqliteTransaction = Connection.Sqlite.BeginTransaction()
                For r As Integer = 1 To lines.Count - 1
                    Using cmd As SqliteCommand = Sqlite("INSERT INTO " & table & " VALUES (" & String.Join(", ", marks) & ")")
                        For i As Integer = 0 To header.Count - 1
                            Dim value As Object = DBNull.Value
                            If i < lines(r).Count AndAlso (lines(r)(i) <> "" OrElse quoted(r)(i)) Then value = lines(r)(i)
                            cmd.Parameters.Add(New SqliteParameter With {.Value = value})
                        Next
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                transaction.Commit()
            End Using
            Return lines.Count - 1
        End Function
    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private reader_ As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            reader_ = reader
        End Sub

        Public ReadOnly Property FieldCount() As Integer
            Get
                Return reader_.FieldCount
            End Get
        End Property

        Public Function GetName(ByVal i As Integer) As String
            Return reader_.GetName(i)
        End Function

        Public Function GetFieldType(ByVal i As Integer) As Type
            Return reader_.GetFieldType(i)
        End Function

        Public Sub Close()
            reader_.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            reader_.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public SelectCommand As OleDbCommand
        Public DeleteCommand As OleDbCommand
        Public UpdateCommand As OleDbCommand
        Public InsertCommand As OleDbCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Using cmd As SqliteCommand = SelectCommand.Sqlite(SelectCommand.CommandText), _
                  adapter As New SqliteDataAdapter(cmd)
                Return adapter.Fill(dataTable)
            End Using
        End Function

        ''' <summary>
        ''' Sends each added, changed and deleted row through its command, in the table's order, and
        ''' accepts the row once sent. An inserted row gives its current values, a deleted row its
        ''' original ones, a changed row the version each parameter names.
        ''' </summary>
        Public Function Update(ByVal dataTable As DataTable) As Integer
            Dim count As Integer = 0
            Dim rows(dataTable.Rows.Count - 1) As DataRow
            dataTable.Rows.CopyTo(rows, 0)
            For Each row As DataRow In rows
                Dim cmd As OleDbCommand
                Select Case row.RowState
                    Case DataRowState.Added
                        cmd = InsertCommand
                    Case DataRowState.Modified
                        cmd = UpdateCommand
                    Case DataRowState.Deleted
                        cmd = DeleteCommand
                    Case Else
                        Continue For
                End Select
                If cmd Is Nothing Then Throw New InvalidOperationException("No command for a " & row.RowState.ToString() & " row")
                For Each p As OleDbParameter In cmd.Parameters.Items
                    Dim version As DataRowVersion = p.SourceVersion
                    If row.RowState = DataRowState.Added Then version = DataRowVersion.Current
                    If row.RowState = DataRowState.Deleted Then version = DataRowVersion.Original
                    p.Value = row(p.SourceColumn, version)
                Next
                Using sqlite As SqliteCommand = cmd.Sqlite(cmd.CommandText)
                    ' The affected count is only summed here, so a command that touches no rows
                    ' still lets the row be accepted. The real adapter throws
                    ' DBConcurrencyException in that case.
                    count += sqlite.ExecuteNonQuery()
                End Using
                row.AcceptChanges()
            Next
            Return count
        End Function
    End Class

End Namespace
