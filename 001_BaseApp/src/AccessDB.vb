''' <summary>
''' DBアダプタークラス
''' </summary>
Class AccessDB
    ''' <summary>
    ''' The one OleDb connection every method in the class uses. It stays Nothing until InitDB runs,
    ''' so InitDB must be called before any method that reads cnt.
    ''' </summary>
    Private cnt As System.Data.OleDb.OleDbConnection

    ''' <summary>
    ''' The settings file is DataBase.ini in the application's startup folder. All four InitDB
    ''' lookups read its "DATABASE SETTING" section.
    ''' </summary>
    Private ReadOnly Property m_strIniFileName() As String
        Get
            Return System.Windows.Forms.Application.StartupPath & "\DataBase.ini"
        End Get
    End Property

    ''' <summary>
    ''' This is the ANSI Win32 call. The native side writes the value and a terminating null into
    ''' lpReturnedString, so callers pass a preallocated buffer and cut it at the first vbNullChar.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" _
                         Alias "GetPrivateProfileStringA" ( _
                        ByVal lpApplicationName As String, _
                        ByVal lpKeyName As String, _
                        ByVal lpDefault As String, _
                        ByVal lpReturnedString As String, _
                        ByVal nSize As Integer, _
                        ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' A delay in milliseconds, shared by all instances. Exec_Sql and GetSqlResult sleep for it
    ''' only when IsWaitTime is True and the calling thread is a background thread.
    ''' </summary>
    Public Shared WaitTime As Short
    Public Shared IsWaitTime As Boolean
    ''' <summary>
    ''' Filled by InitDB and used by UpdateTableName to limit the schema query to this schema's
    ''' tables.
    ''' </summary>
    Private m_strSchemaName As System.String

    ''' <summary>
    ''' Nothing connects here; the connection is built and opened by InitDB.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the listener name, user and password from the ini file and builds an OraOLEDB
    ''' connection string from them. It also reads the schema name into m_strSchemaName, then opens
    ''' the connection that all other methods share.
    ''' </summary>
    Public Sub InitDB()
        ' iniファイルからDB名とユーザー情報取得
        Dim strConstring As String
        ' Each buffer is 1024 characters, and that length is passed as nSize, so a value longer
        ' than the buffer is cut off by the API.
        Dim strDBNameBuf As New String(" ", 1024)
        Dim strUserID As New String(" ", 1024)
        Dim strPassword As New String(" ", 1024)
        Dim strSchemaName As New String(" ", 1024)

        Dim strDBName As String
        Dim strUser As String
        Dim strPswd As String

        GetPrivateProfileString("DATABASE SETTING", "ListenerName", "", strDBNameBuf, strDBNameBuf.Length, m_strIniFileName)
        ' The API leaves the value followed by a null. The Substring keeps only the part before
        ' the first null and drops the unused padding spaces after it.
        strDBName = strDBNameBuf.Substring(0, strDBNameBuf.IndexOf(vbNullChar))

        GetPrivateProfileString("DATABASE SETTING", "UserID", "", strUserID, strUserID.Length, m_strIniFileName)
        strUser = strUserID.Substring(0, strUserID.IndexOf(vbNullChar))

        GetPrivateProfileString("DATABASE SETTING", "Password", "", strPassword, strPassword.Length, m_strIniFileName)
        strPswd = strPassword.Substring(0, strPassword.IndexOf(vbNullChar))

        GetPrivateProfileString("DATABASE SETTING", "SchemaName", "", strSchemaName, strSchemaName.Length, m_strIniFileName)
        m_strSchemaName = strSchemaName.Substring(0, strSchemaName.IndexOf(vbNullChar))

        ' An example: a listener "ORCL", user "u" and password "p" give
        ' "Provider=OraOLEDB.Oracle;Data Source=ORCL;User Id=u;Password=p;".
        strConstring = "Provider=OraOLEDB.Oracle;Data Source=" & strDBName & ";User Id=" & strUser & ";Password=" & strPswd & ";"


        cnt = New System.Data.OleDb.OleDbConnection
        cnt.ConnectionString = strConstring

        ''// データベース接続
        Try
            cnt.Open()
        Catch e As Exception
            ' If opening fails, the user sees a short message and then the full exception. The End
            ' that follows stops the whole application.
            MsgBox("データベースが開けませんでした")
            MsgBox(e.ToString)
            End
        End Try

    End Sub

    ''' <summary>
    ''' The state check means calling ExitDB on a connection that is already closed does nothing.
    ''' </summary>
    Public Sub ExitDB()
        If cnt.State = ConnectionState.Open Then
            cnt.Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs a statement that returns no rows. It returns True on success and False on any
    ''' exception, and it logs the failing SQL text with the error message through
    ''' RemoteAccess.ErrorLog.
    ''' </summary>
    Public Function Exec_Sql(ByRef SqlData As String) As Boolean


        ' A connection closed by ExitDB or by the provider is reopened here, so callers need not
        ' reopen it themselves.
        Try
            ' mod_20160521 
            If cnt.State = ConnectionState.Closed Then
                cnt.Open()
            End If
            Dim cmd As New System.Data.OleDb.OleDbCommand(SqlData, cnt)
            ' The optional pause happens before execution and only on background threads, so
            ' UI-thread calls never wait.
            If IsWaitTime = True Then
                If System.Threading.Thread.CurrentThread.IsBackground = True Then
                    System.Threading.Thread.Sleep(WaitTime)
                End If
            End If
            cmd.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            RemoteAccess.ErrorLog("[SQL ERROR] '" & SqlData & "' -> " & ex.Message)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills a new DataTable from the query and names it TableName. The Create*Command builders
    ''' later build their SQL from that name. Any failure returns Nothing instead of throwing, so
    ''' callers must check for Nothing.
    ''' </summary>
    Public Function GetSqlResult(ByRef SqlData As String, ByVal TableName As String) As DataTable
        Try
            Dim dt As New DataTable
            ' mod_20160521 
            If cnt.State = ConnectionState.Closed Then
                cnt.Open()
            End If
            Dim da As New System.Data.OleDb.OleDbDataAdapter(SqlData, cnt)
            If IsWaitTime = True Then
                If System.Threading.Thread.CurrentThread.IsBackground = True Then
                    System.Threading.Thread.Sleep(WaitTime)
                End If
            End If
            da.Fill(dt)
            ' The name must be a real table name whenever the table is later passed to a
            ' DataAdapter update, because the generated DELETE, UPDATE and INSERT statements use
            ' it.
            dt.TableName = TableName
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a positional DELETE that matches a row on every column, using the values the row had
    ''' when it was loaded (Original version). For each column it adds two parameters in the same
    ''' order as its two "?" marks, so parameter order must follow column order.
    ''' </summary>
    Private Function CreateDeleteCommand(ByVal dt As DataTable, ByVal AddTablename As Boolean) As System.Data.OleDb.OleDbCommand
        Dim cmd As New System.Data.OleDb.OleDbCommand
        cmd.CommandText = "DELETE FROM " & dt.TableName & " WHERE "
        Dim i As Integer = 1
        Dim WhereCommand As String = ""

        ' For a table T with columns A and B, this gives "DELETE FROM T WHERE  ( T.A = ? OR ( ? IS
        ' NULL AND T.A IS NULL ) ) AND  ( T.B = ? OR ( ? IS NULL AND T.B IS NULL ) )" once the
        ' trailing " AND " is trimmed.
        For Each col As DataColumn In dt.Columns
            If AddTablename = True Then
                WhereCommand = _
                WhereCommand & " ( " & dt.TableName & "." & col.ColumnName & " = ? OR ( ? IS NULL AND " & dt.TableName & "." & col.ColumnName & " IS NULL ) ) AND "
            Else
                WhereCommand = WhereCommand & " ( " & col.ColumnName & " = ? OR ( ? IS NULL AND " & col.ColumnName & " IS NULL ) ) AND "
            End If
            Dim param As New System.Data.OleDb.OleDbParameter
            param.ParameterName = "@p" & CStr(i)
            param.SourceColumn = col.ColumnName
            ' Only two provider types are used: String columns bind as VarChar and every other
            ' column type binds as Integer.
            If col.DataType Is System.Type.GetType("System.String") Then
                param.OleDbType = OleDb.OleDbType.VarChar
            Else
                param.OleDbType = OleDb.OleDbType.Integer
            End If
            param.SourceVersion = DataRowVersion.Original
            cmd.Parameters.Add(param)
            ' NULL どうしも一致とするため、同じ値をもう一度渡す
            Dim nullParam As New System.Data.OleDb.OleDbParameter
            ' The second parameter feeds the "? IS NULL" test. Without it, a column that is NULL
            ' in the row could never match, because NULL = NULL is not true in SQL.
            nullParam.ParameterName = "@n" & CStr(i)
            nullParam.SourceColumn = col.ColumnName
            nullParam.OleDbType = param.OleDbType
            nullParam.SourceVersion = DataRowVersion.Original
            cmd.Parameters.Add(nullParam)
        Next
        ' The conditions end with " AND ", which is five characters, so Len - 5 removes exactly
        ' that ending.
        cmd.CommandText = cmd.CommandText & Left(WhereCommand, Len(WhereCommand) - 5)
        cmd.Connection = cnt
        Return cmd
    End Function

    ''' <summary>
    ''' Builds "INSERT INTO T VALUES ( ?,  ?)" with one placeholder per column and no column list.
    ''' The DataTable's column order must therefore match the database table's column order.
    ''' </summary>
    Private Function CreateInsertCommand(ByVal dt As DataTable) As System.Data.OleDb.OleDbCommand
        Dim cmd As New System.Data.OleDb.OleDbCommand
        cmd.CommandText = "INSERT INTO " & dt.TableName & " VALUES ("
        Dim i As Integer = 1
        Dim ValueCommand As String = ""

        For Each col As DataColumn In dt.Columns
            ValueCommand = ValueCommand & " ?, "
            Dim param As New System.Data.OleDb.OleDbParameter
            param.ParameterName = "@p" & CStr(i)
            param.SourceColumn = col.ColumnName
            If col.DataType Is System.Type.GetType("System.String") Then
                param.OleDbType = OleDb.OleDbType.VarChar
            Else
                param.OleDbType = OleDb.OleDbType.Integer
            End If
            param.SourceVersion = DataRowVersion.Original
            cmd.Parameters.Add(param)
        Next

        ' Len - 2 removes the final ", " before the closing parenthesis.
        cmd.CommandText = cmd.CommandText & Left(ValueCommand, Len(ValueCommand) - 2) & ")"
        cmd.Connection = cnt
        Return cmd
    End Function

    ''' <summary>
    ''' Builds an UPDATE whose SET values come from each row's Current version. Its WHERE clause
    ''' matches every column against the Original version in the same null-safe way as the DELETE.
    ''' There are N SET parameters, then 2N WHERE parameters, for a table with N columns.
    ''' </summary>
    Private Function CreateUpdateCommand(ByVal dt As DataTable, ByVal AddTablename As Boolean) As System.Data.OleDb.OleDbCommand
        Dim cmd As New System.Data.OleDb.OleDbCommand
        cmd.CommandText = "UPDATE " & dt.TableName & " SET "
        Dim i As Integer = 1
        Dim ValueUpdate As String = ""
        For Each col As DataColumn In dt.Columns
            If AddTablename = True Then
                ValueUpdate = _
                ValueUpdate & dt.TableName & "." & col.ColumnName & " = ?, "
            Else
                ValueUpdate = ValueUpdate & col.ColumnName & " = ?, "
            End If
            Dim param As New System.Data.OleDb.OleDbParameter
            param.ParameterName = "@p" & CStr(i)
            param.SourceColumn = col.ColumnName
            If col.DataType Is System.Type.GetType("System.String") Then
                param.OleDbType = OleDb.OleDbType.VarChar
            Else
                param.OleDbType = OleDb.OleDbType.Integer
            End If
            ' Current version: the values the row has now, after Exec_update or a caller has
            ' changed it.
            param.SourceVersion = DataRowVersion.Current
            cmd.Parameters.Add(param)
        Next
        cmd.CommandText = _
            cmd.CommandText & Left(ValueUpdate, Len(ValueUpdate) - 2) & " WHERE "

        Dim WhereCommand As String = ""
        i = 1
        For Each col As DataColumn In dt.Columns
            If AddTablename = True Then
                WhereCommand = _
                WhereCommand & " ( " & dt.TableName & "." & col.ColumnName & " = ? OR ( ? IS NULL AND " & dt.TableName & "." & col.ColumnName & " IS NULL ) ) AND "
            Else
                WhereCommand = WhereCommand & " ( " & col.ColumnName & " = ? OR ( ? IS NULL AND " & col.ColumnName & " IS NULL ) ) AND "
            End If
            Dim param As New System.Data.OleDb.OleDbParameter
            param.ParameterName = "@p" & CStr(i)
            param.SourceColumn = col.ColumnName
            If col.DataType Is System.Type.GetType("System.String") Then
                param.OleDbType = OleDb.OleDbType.VarChar
            Else
                param.OleDbType = OleDb.OleDbType.Integer
            End If
            ' Original version: the values as loaded, so the row is found by what it held before
            ' the edit.
            param.SourceVersion = DataRowVersion.Original
            cmd.Parameters.Add(param)
            ' NULL どうしも一致とするため、同じ値をもう一度渡す
            Dim nullParam As New System.Data.OleDb.OleDbParameter
            nullParam.ParameterName = "@n" & CStr(i)
            nullParam.SourceColumn = col.ColumnName
            nullParam.OleDbType = param.OleDbType
            nullParam.SourceVersion = DataRowVersion.Original
            cmd.Parameters.Add(nullParam)
        Next
        ' This trims the trailing " AND " in the same way as the DELETE builder.
        cmd.CommandText = cmd.CommandText & Left(WhereCommand, Len(WhereCommand) - 5)
        cmd.Connection = cnt
        Return cmd
    End Function

    ''' <summary>
    ''' Reads only the column names and .NET types of a table without fetching rows, because the
    ''' reader is opened with SchemaOnly. It returns the column count, or -1 on any error.
    ''' </summary>
    Private Function CreateFieldTable(ByRef FieldNames As String(), ByRef Types As Type(), ByRef tablename As String) As Int16
        Dim SelectCommand As String = String.Empty
        Dim i As Integer
        Try
            SelectCommand = "SELECT * FROM " & tablename & ";"
            ' mod_20160521 
            If cnt.State = ConnectionState.Closed Then
                cnt.Open()
            End If

            Dim cmd As New System.Data.OleDb.OleDbCommand(SelectCommand, cnt)
            Using dr As System.Data.OleDb.OleDbDataReader = _
                  cmd.ExecuteReader(CommandBehavior.SchemaOnly)
                ' The arrays get FieldCount + 1 slots. Only indexes 0 to FieldCount - 1 are
                ' filled, which is the range that MakeSql_MakeKeyWord and MakeSql_MakeWhere check
                ' against.
                ReDim FieldNames(dr.FieldCount)
                ReDim Types(dr.FieldCount)
                For i = 0 To dr.FieldCount - 1
                    FieldNames(i) = dr.GetName(i)
                    Types(i) = dr.GetFieldType(i)
                Next
                CreateFieldTable = dr.FieldCount
                dr.Close()
            End Using
        Catch ex As Exception
            CreateFieldTable = -1
        End Try
    End Function

    Public Function GetDBPath() As String
        GetDBPath = System.Windows.Forms.Application.StartupPath
    End Function

    ''' <summary>
    ''' Creates a table whose column count comes from the highest Index in NewRecords. It returns
    ''' False when the records are empty, when SearchTable finds the name in the cached list, or
    ''' when the CREATE fails.
    ''' </summary>
    Public Function CreateTable(ByRef tablename As String, ByRef NewRecords As btnaviReqHandler.BTDBRecords2) As Boolean
        Dim i As Int16, SqlStr As String, FieldStr As String, RTNResult As Boolean, FieldCount As Int16

        If NewRecords.Count < 1 Then
            CreateTable = False
            Exit Function
        End If

        ' SearchTable reads the cached tableNames, so this check is only as current as the last
        ' UpdateTableName call.
        If SearchTable(tablename) = True Then
            CreateTable = False
            Exit Function
        End If

        ' For example, record indexes 0 and 2 give FieldCount 2. The loop below then makes three
        ' columns: field1, field2 and field3.
        FieldCount = -1
        For i = 0 To NewRecords.Count - 1
            If NewRecords.Item(i).Index > FieldCount Then
                FieldCount = NewRecords.Item(i).Index
            End If
        Next
        SqlStr = "CREATE TABLE " & tablename & "("
        For i = 0 To FieldCount
            FieldStr = i + 1
            ' Every column is created as Varchar, whatever the record values hold.
            SqlStr = SqlStr & "field" & FieldStr & " Varchar,"
        Next
        SqlStr = Left(SqlStr, Len(SqlStr) - 1)
        SqlStr = SqlStr + ")"

        RTNResult = Exec_Sql(SqlStr)
        If RTNResult = False Then
            CreateTable = False
        Else
            CreateTable = True
        End If
    End Function


    ''' <summary>
    ''' A table-name cache shared by all instances and filled by UpdateTableName. Readers and the
    ''' writer go through tableNamesLock.
    ''' </summary>
    Private Shared tableNames() As String
    Private Shared ReadOnly tableNamesLock As New Object
    ''' <summary>
    ''' There is no bounds check, so position must be below the array length.
    ''' </summary>
    Public Function GetTableName(ByVal position As Int16)
        SyncLock tableNamesLock
            Return tableNames(position)
        End SyncLock
    End Function
    ''' <summary>
    ''' The array has one spare trailing slot, so Length - 1 is the number of real names. Three
    ''' tables give an array of length 4 and a count of 3.
    ''' </summary>
    Public Function GetTableCount() As Integer
        If tableNames Is Nothing Then
            Return 0
        Else
            SyncLock tableNamesLock
                Return tableNames.Length - 1
            End SyncLock
        End If
    End Function
    ''' <summary>
    ''' Refreshes the shared cache from the provider's schema rowset, limited to objects of type
    ''' TABLE in m_strSchemaName. The connection must already be open, because the schema call does
    ''' not open it.
    ''' </summary>
    Public Sub UpdateTableName()
        Dim table As DataTable = cnt.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, _
                                                         New Object() {Nothing, m_strSchemaName, Nothing, "TABLE"})

        If tableNames Is Nothing Then
            ReDim tableNames(0)
            tableNames(0) = ""
        End If
        SyncLock tableNamesLock
            ' The array is sized Rows.Count + 1, which leaves the final slot that GetTableCount
            ' subtracts.
            ReDim tableNames(table.Rows.Count)
            For i As Integer = 0 To table.Rows.Count - 1
                ' Column 2 of the OLE DB Tables schema rowset is TABLE_NAME.
                tableNames(i) = CType(table.Rows(i).ItemArray(2), System.String)
            Next
        End SyncLock
    End Sub

    ' テーブルがあるかのサーチ
    Public Function SearchTable(ByRef tablename As String) As Boolean
        ' The method returns True as soon as any cached name equals tablename. Otherwise it
        ' returns False.
        Dim bRet As Boolean = False
        Dim tmpTableName As String

        SyncLock tableNamesLock
            For Each tmpTableName In tableNames
                If tmpTableName = tablename Then
                    bRet = True
                    Exit For
                End If
            Next
        End SyncLock
        Return bRet
    End Function

    ' Insert実行（Sql文の作成）
    Public Function MakeSql_Insert(ByRef tablename As String, ByRef NewRecords As btnaviReqHandler.BTDBRecords2) As String
        ' Builds an INSERT with literal values placed by each record's Index. Indexes with no
        ' record become empty strings, and every value is wrapped in double quotes with inner
        ' double quotes doubled.
        Dim i As Int16, SqlStr As String, RecList() As String

        ReDim RecList(0)
        If NewRecords.Count < 1 Then
            MakeSql_Insert = ""
            Exit Function
        End If

        Dim FieldCount As Int16 = -1
        For i = 0 To NewRecords.Count - 1
            If NewRecords.Item(i).Index > FieldCount Then
                ' The array only grows when a larger index appears, so records may arrive in any
                ' order. When two records share an index, the later one wins.
                ReDim Preserve RecList(NewRecords.Item(i).Index)
                FieldCount = NewRecords.Item(i).Index
            End If
            RecList(NewRecords.Item(i).Index) = NewRecords.Item(i).Value
        Next
        ' SQL文の作成
        SqlStr = "INSERT INTO " & tablename & " VALUES ("""

        ' For example, Index 0 "a" and Index 2 "b" give ("a","","b"). The unfilled slot 1 is
        ' Nothing, and EscapeQuotes turns it into "".
        For i = 0 To FieldCount
            SqlStr = SqlStr & EscapeQuotes(RecList(i)) & ""","""
        Next
        ' The loop leaves a trailing `","`. Removing its last two characters keeps the value's
        ' closing quote, and ")" closes the list.
        MakeSql_Insert = Left(SqlStr, Len(SqlStr) - 2) & ")"
    End Function

    ' Select実行(その１)
    Public Function MakeSql_Select(ByRef tablename As String, ByRef KeyRecords As btnaviReqHandler.BTDBRecords2, _
                                   Optional ByRef NewRecords As btnaviReqHandler.BTDBRecords2 = Nothing, _
                                   Optional ByVal newtablename As String = "", _
                                   Optional ByVal AddTablename As Boolean = True) As String
        Dim SqlStr As String, Types(0) As Type
        Dim FieldCount As Int16, FieldNames(0) As String

        ' The schema lookup supplies the column names and types that the key-word and WHERE
        ' builders index into. A -1 here means the table could not be read, and the method returns
        ' "".
        FieldCount = CreateFieldTable(FieldNames, Types, tablename)
        If FieldCount < 0 Then
            MakeSql_Select = ""
            Exit Function
        End If
        SqlStr = "SELECT "

        ' Key部分の作成
        If MakeSql_MakeKeyWord(SqlStr, NewRecords, tablename, FieldCount, FieldNames) = False Then
            MakeSql_Select = ""
            Exit Function
        End If
        ' A non-empty newtablename turns the statement into "SELECT ... INTO newtablename FROM
        ' tablename".
        If newtablename <> "" Then
            SqlStr = SqlStr & " INTO " & newtablename
        End If
        SqlStr = SqlStr & " FROM " & tablename

        ' WHERE文の作成
        If MakeSql_MakeWhere(SqlStr, KeyRecords, tablename, FieldCount, FieldNames, Types, AddTablename) = False Then
            MakeSql_Select = ""
            Exit Function
        End If
        MakeSql_Select = SqlStr

    End Function

    ''' <summary>
    ''' Gives "SELECT COUNT(*) FROM T" followed by the same WHERE clause MakeSql_Select would build.
    ''' It uses the default table-name prefix.
    ''' </summary>
    Public Function MakeSql_SelectCount(ByRef tablename As String, ByRef KeyRecords As btnaviReqHandler.BTDBRecords2) As String
        Dim SqlStr As String, Types(0) As Type
        Dim FieldCount As Int16, FieldNames(0) As String

        FieldCount = CreateFieldTable(FieldNames, Types, tablename)
        If FieldCount < 0 Then
            MakeSql_SelectCount = ""
            Exit Function
        End If

        SqlStr = "SELECT COUNT(*) FROM " & tablename
        If MakeSql_MakeWhere(SqlStr, KeyRecords, tablename, FieldCount, FieldNames, Types) = False Then
            MakeSql_SelectCount = ""
            Exit Function
        End If
        MakeSql_SelectCount = SqlStr
    End Function


    ' Keyに該当するレコードの作成
    Private Function MakeSql_MakeKeyWord(ByRef SqlStr As String, ByRef NewRecords As btnaviReqHandler.BTDBRecords2, _
                                         ByRef tablename As String, ByRef FieldCount As Int16, ByRef FieldNames As String()) As Boolean
        Dim i As Integer
        ' With no records, or an empty set, the select list is "*".
        If NewRecords Is Nothing Then
            SqlStr = SqlStr & "*"
            Return True
        End If
        If NewRecords.Count = 0 Then
            SqlStr = SqlStr & "*"
            Return True
        End If

        For i = 0 To NewRecords.Count - 1
            ' Each Index must be below FieldCount. A record pointing past the last column makes
            ' the whole build fail with False.
            If (FieldCount - 1) < NewRecords.Item(i).Index Then
                Return False
            End If
            ' Column names appear in NewRecords order, and Exec_select relies on that order to map
            ' result columns back to indexes.
            SqlStr = SqlStr & FieldNames(NewRecords.Item(i).Index) & ","
        Next
        SqlStr = Left(SqlStr, Len(SqlStr) - 1)

        Return True
    End Function

    ' WHERE文の作成
    Private Function MakeSql_MakeWhere(ByRef SqlStr As String, ByRef KeyRecords As btnaviReqHandler.BTDBRecords2, _
                                       ByRef tablename As String, ByRef FieldCount As Int16, ByRef FieldNames As String(), ByRef Types As Type(), _
                                       Optional ByVal AddTablename As Boolean = True) As Boolean
        ' Turns each key record into one condition joined with AND. An empty value becomes "is
        ' NULL". A non-empty value on a String column becomes = "quoted". Any other non-empty
        ' value must parse as a number and is written unquoted.
        Dim i As Int16, WhereStr As String, IsStr As String, ValueStr As String, WhereParts() As String

        ' An empty key set leaves SqlStr unchanged and counts as success, so the query selects
        ' every row.
        If KeyRecords.Count <= 0 Then
            Return True
        End If

        WhereStr = " WHERE "
        ' With the prefix on, conditions read "T.col". With it off, they read "col".
        If AddTablename = True Then
            tablename = tablename & "."
        Else
            tablename = ""
        End If
        For i = 0 To KeyRecords.Count - 1
            If (FieldCount - 1) < KeyRecords.Item(i).Index Then
                MakeSql_MakeWhere = False
                Exit Function
            End If

            ' SQL文の種類の例 is or =
            If KeyRecords.Item(i).Value = "" Then
                ' An empty value asks for NULL, so a String column with an empty key matches NULL
                ' rather than an empty string.
                IsStr = " is "
                ValueStr = "NULL"
            Else
                IsStr = " = "
                ValueStr = KeyRecords.Item(i).Value
            End If

            ' A non-empty value on a String column is quoted and escaped. For example, Index 0
            ' with value a"b on column NAME gives T.NAME = "a""b".
            If (Types(KeyRecords.Item(i).Index) Is System.Type.GetType("System.String")) _
                And Len(KeyRecords.Item(i).Value) > 0 Then
                WhereParts = New String() {WhereStr, tablename, FieldNames(KeyRecords.Item(i).Index), IsStr, """", EscapeQuotes(ValueStr), """" & " And "}
                WhereStr = String.Concat(WhereParts)
            Else
                ' Non-string values go into the SQL unquoted, so only values that parse as a
                ' decimal number are allowed. Any other value fails the whole build.
                If Len(KeyRecords.Item(i).Value) > 0 AndAlso Not IsNumericLiteral(ValueStr) Then
                    MakeSql_MakeWhere = False
                    Exit Function
                End If
                WhereParts = New String() {WhereStr, tablename, FieldNames(KeyRecords.Item(i).Index), IsStr, ValueStr, " AND "}
                WhereStr = String.Concat(WhereParts)
            End If
        Next
        ' Both joiners, " And " and " AND ", are five characters. For example, A empty and numeric
        ' B "5" give " WHERE T.A is NULL AND T.B = 5".
        SqlStr = SqlStr & Left(WhereStr, Len(WhereStr) - 5)

        Return True
    End Function

    ' 引用符で囲む値の中の引用符を二重にする
    Private Shared Function EscapeQuotes(ByVal value As String) As String
        ' Nothing becomes an empty string, which lets MakeSql_Insert pass unfilled slots straight
        ' through.
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("""", """""")
    End Function

    ' 数値として解釈できる値かを判定する
    Private Shared Function IsNumericLiteral(ByVal value As String) As Boolean
        Dim parsed As Decimal
        ' NumberStyles.Float allows surrounding white space, a leading sign, a decimal point and
        ' an exponent. The invariant culture fixes "." as the decimal point. For example, "-1.5e3"
        ' passes, while "1,000" fails because thousands separators are not allowed.
        Return Decimal.TryParse(value, System.Globalization.NumberStyles.Float, _
                                System.Globalization.CultureInfo.InvariantCulture, parsed)
    End Function

    ''' <summary>
    ''' This is a thin wrapper with the same True/False result and error logging as Exec_Sql.
    ''' </summary>
    Public Function Exec_insert(ByRef SqlStr As String) As Boolean
        Return Exec_Sql(SqlStr)
    End Function

    ' Select実行(その２)
    Public Function Exec_select(ByRef SqlStr As String, _
                                ByRef NewValues As btnaviReqHandler.BTDBRecords2, _
                                ByRef ResultValues As btnaviReqHandler.BTDBRecords2) As Int32
        ' Copies only the first result row into ResultValues as Index/Value pairs and returns the
        ' total row count. It returns 0 when there are no rows and -1 on any exception.
        Dim dtb As DataTable, Index As Integer
        Dim CreateFieldNumber As Integer


        Try

            ' A failed query gives Nothing here. The exception raised when Rows is read on Nothing
            ' then ends in the Catch, which returns -1.
            dtb = GetSqlResult(SqlStr, "")
            If dtb.Rows.Count = 0 Then
                Exec_select = 0
                Exit Function
            End If

            With dtb.Rows(0)
                ResultValues.Count = .ItemArray.Length
                For Index = 0 To .ItemArray.Length - 1
                    ' With no NewValues the column position is used as the index. Otherwise result
                    ' column k takes the Index of NewValues(k), which matches the select list
                    ' MakeSql_MakeKeyWord built from the same records.
                    If NewValues.Count = 0 Then
                        CreateFieldNumber = Index
                    Else
                        CreateFieldNumber = NewValues(Index).Index
                    End If
                    ' NULL columns come back as empty strings, the same convention
                    ' MakeSql_MakeWhere uses to ask for NULL.
                    If (.ItemArray(Index)).GetType Is GetType(System.DBNull) Then
                        ResultValues(Index).Index = CreateFieldNumber
                        ResultValues(Index).Value = ""
                    Else
                        ResultValues(Index).Index = CreateFieldNumber
                        ResultValues(Index).Value = CType(.ItemArray(Index), String)
                    End If
                Next
            End With
            Exec_select = dtb.Rows.Count
        Catch ex As Exception
            Exec_select = -1
        End Try

    End Function

    'Sql文を実行し、レコード数を返す
    Public Function Exec_selectcount(ByRef SqlStr As String) As Int32
        ' This method does not reopen a closed connection, unlike Exec_Sql and GetSqlResult. Any
        ' failure, including a closed connection, returns -1.
        Dim count As Integer
        Try
            Dim cmd As New Data.OleDb.OleDbCommand(SqlStr, cnt)
            ' The COUNT(*) scalar is converted to Integer by this assignment.
            count = cmd.ExecuteScalar()

            Exec_selectcount = count
        Catch ex As Exception
            Return -1
        End Try

    End Function

    ' SelectResult実行
    Public Function Exec_selectintofile(ByRef SqlStr As String, ByRef Ip As String, ByRef ResultValues As btnaviReqHandler.BTDBRecords2) As Int32
        Dim dtb As DataTable, dr As DataRow, tmpStr As String, filepath As String, filenumber As Integer
        Dim Index As Integer, ret As Integer
        ' The file goes into the current working directory, not the startup path, and is named DL_
        ' followed by Ip and ".txt".
        filepath = CurDir() & "\DL_" & Ip & ".txt"
        filenumber = FreeFile()

        dtb = GetSqlResult(SqlStr, "")
        Try
            Try
                ' Any earlier file is removed first. A missing file throws, and that error is
                ' ignored on purpose.
                Kill(filepath)
            Catch ex As Exception
            End Try
            ' Binary mode with a write lock keeps other readers and writers out until the Finally
            ' closes the file.
            FileOpen(filenumber, filepath, OpenMode.Binary, OpenAccess.Write, OpenShare.LockReadWrite)

            ' A failed query gives Nothing here. The loop then throws, the method returns -1, and
            ' the Finally still closes the file.
            For Each dr In dtb.Rows
                For Index = 0 To dr.ItemArray.Length - 1
                    If dr.ItemArray(Index).GetType Is GetType(System.DBNull) Then
                        tmpStr = ""
                    Else
                        tmpStr = CType(dr.ItemArray(Index), String)
                    End If
                    ' Writing at LOF + 1 appends at the current end, because positions in binary
                    ' mode are 1-based byte offsets. Each value is followed by a comma.
                    FilePut(filenumber, tmpStr, LOF(filenumber) + 1, False)
                    FilePut(filenumber, ",", LOF(filenumber) + 1, False)
                Next
                ' The row terminator is written at LOF rather than LOF + 1, so it starts on the
                ' last byte already written instead of after it.
                FilePut(filenumber, vbCrLf, LOF(filenumber), False)
            Next
            ret = dtb.Rows.Count
        Catch ex As Exception
            ret = -1
        Finally
            FileClose(filenumber)
        End Try

        Exec_selectintofile = ret

    End Function

    ' Delete実行
    Public Function Exec_delete(ByRef SqlStr As String, ByVal tablename As String) As Integer
        ' Loads the rows the query selects, marks only the first one deleted, and lets a
        ' DataAdapter send the null-safe DELETE built from that row's loaded values.
        Dim dt As DataTable
        Dim dr As DataRow, RecCnt As Integer
        ' The table name given here is the one the DELETE statement targets.
        dt = GetSqlResult(SqlStr, tablename)
        If dt Is Nothing Then Return -1

        Dim da As System.Data.OleDb.OleDbDataAdapter = _
            New System.Data.OleDb.OleDbDataAdapter
        ' The result is the number of rows the query found, taken before the delete, or -1 if both
        ' delete attempts fail.
        RecCnt = dt.Rows.Count
        Try
            If dt.Rows.Count = 0 Then
                Exec_delete = 0
                Exit Function
            End If

            dr = dt.Rows(0)
            dr.Delete()
            ' The first attempt uses table-qualified column names. If that throws, the Catch
            ' retries with bare column names.
            da.DeleteCommand = CreateDeleteCommand(dt, True)
            da.Update(dt)
        Catch ex As Exception
            Try
                da.DeleteCommand = CreateDeleteCommand(dt, False)
                da.Update(dt)
            Catch ex2 As Exception
                RecCnt = -1
            End Try
        End Try

        Exec_delete = RecCnt
    End Function

    ' Update実行
    Public Function Exec_update(ByRef SqlStr As String, _
                                ByRef NewValues As btnaviReqHandler.BTDBRecords2, _
                                ByVal tablename As String) As Integer
        ' Applies NewValues to the first row the query returns and writes that row back with a
        ' null-safe UPDATE. It returns the adapter's count of updated rows, 0 when no row or a bad
        ' index is found, or -1 on error.
        Dim dt As DataTable = GetSqlResult(SqlStr, tablename), a As Integer
        Dim da As System.Data.OleDb.OleDbDataAdapter = New System.Data.OleDb.OleDbDataAdapter

        Try
            If dt.Rows.Count = 0 Then
                Exec_update = 0
                Exit Function
            End If

            For a = 0 To (NewValues.Count - 1)
                ' An index at or beyond the column count stops the whole update before anything is
                ' written, and the loaded table is cleared.
                If (dt.Columns.Count <= NewValues.Item(a).Index) Then
                    Exec_update = 0
                    dt.Reset() ' 20090928  dt.Reset() 追加
                    Exit Function
                End If

                ' String columns always take the value as given, whatever the operation is.
                If dt.Columns.Item(NewValues.Item(a).Index).DataType Is System.Type.GetType("System.String") Then
                    dt.Rows(0).Item(NewValues.Item(a).Index) = NewValues.Item(a).Value
                Else

                    ' mod_20160521 
                    ' 直接設定
                    If NewValues.Item(a).Operation = btnaviReqHandler.ArithmeticOperation.SET Then
                        ' For other columns, SET replaces the value, ADD adds and SUBTRACT
                        ' subtracts the value converted with CInt. For example, 10 with ADD "3"
                        ' becomes 13. Any other operation leaves the column unchanged.
                        dt.Rows(0).Item(NewValues.Item(a).Index) = NewValues.Item(a).Value
                        ' 加算
                    ElseIf NewValues.Item(a).Operation = btnaviReqHandler.ArithmeticOperation.ADD Then
                        dt.Rows(0).Item(NewValues.Item(a).Index) += CInt(NewValues.Item(a).Value)
                        ' 減算
                    ElseIf NewValues.Item(a).Operation = btnaviReqHandler.ArithmeticOperation.SUBTRACT Then
                        dt.Rows(0).Item(NewValues.Item(a).Index) -= CInt(NewValues.Item(a).Value)
                    End If

                End If
            Next

            Try
                ' The update is tried with qualified column names first, then with bare names if
                ' that throws.
                da.UpdateCommand = CreateUpdateCommand(dt, True)
                Exec_update = da.Update(dt)
            Catch ex As Exception
                da.UpdateCommand = CreateUpdateCommand(dt, False)
                Exec_update = da.Update(dt)
            End Try
        Catch ex As Exception
            Exec_update = -1
        End Try

    End Function

    '
    ' SQLで指示された条件をもとにレコードを抽出する
    '   SqlStr : 条件を指示 ex)Exec_Extract(" WHERE (c2(’1’) = ’3’)")
    '   tablename : テーブル名
    '   Ip : サフィックス
    '   戻り : 抽出したレコードの数
    Public Function Exec_Extract(ByRef SqlStr As String, ByRef tablename As String, ByRef Ip As String) As Integer
        ' Moves the rows picked by SqlStr out of tablename. The rows go into the tablename_Ip
        ' table that SqlStr is expected to create, then they are deleted from the source with the
        ' same WHERE text. The result is the row count of tablename_Ip, or -1.
        Dim i As Integer, SqlResult As String, RecCnt As Integer

        ' 前の過去データーを削除
        SqlResult = "DROP TABLE " & tablename & "_" & Ip
        ' The old tablename_Ip is dropped first, and a failure there is ignored, so the first run
        ' works even when that table does not exist.
        Exec_Sql(SqlResult)

        ' 抽出、'*_IP'へデータ変換
        If Exec_Sql(SqlStr) = False Then
            Exec_Extract = -1
            Exit Function
        End If

        ' 元のデータを消去
        SqlResult = "DELETE FROM " & tablename
        ' Everything from the first "WHERE" in SqlStr onward is reused. For example, "SELECT *
        ' INTO T_X FROM T WHERE (c = 1)" gives "DELETE FROM T WHERE (c = 1)". When no WHERE is
        ' found, the statement stays "DELETE FROM T" and empties the table.
        For i = 1 To Len(SqlStr) - 5
            If Mid(SqlStr, i, 5) = "WHERE" Then
                SqlResult = SqlResult & " " & Right(SqlStr, Len(SqlStr) - i + 1)
                Exit For
            End If
        Next

        If Exec_Sql(SqlResult) = False Then
            Exec_Extract = -1
            Exit Function
        End If

        ' 再抽出したレコード数を表示
        Dim CountSql As String
        CountSql = "SELECT COUNT(*) FROM " & tablename & "_" & Ip
        RecCnt = Exec_selectcount(CountSql)

        Return RecCnt
    End Function

    ' '*_Ip'というテーブルを全てinsertして削除
    Public Function Exec_DropExtract(ByRef Ip As String) As Integer
        ' Returns every row from each table ending in Ip to its source table, then drops that
        ' table. It returns -1 on the first failure, otherwise the loop's final i.
        Dim i As Int16, SqlResult As String
        ' The cache is refreshed first, so tables created by Exec_Extract are seen.
        Call UpdateTableName()

        For i = 0 To GetTableCount() - 1
            ' 一致するテーブル名のレコードを戻し、'*_Ip'が削除する。
            If Right(GetTableName(i), 12) = Ip Then
                ' Right(…, 12) can only equal Ip when Ip is exactly 12 characters long. Dropping
                ' 13 characters removes that suffix and its "_"; for example, "ORDERS_" followed
                ' by the 12-character Ip gives "ORDERS".
                SqlResult = "INSERT INTO " & Left(GetTableName(i), Len(GetTableName(i)) - 13)
                SqlResult = SqlResult & " SELECT * FROM " & GetTableName(i)


                If Exec_Sql(SqlResult) = False Then
                    Exec_DropExtract = -1
                    Exit Function
                End If
                ' データーを消去する
                SqlResult = "DROP TABLE " & GetTableName(i)
                If Exec_Sql(SqlResult) = False Then
                    Exec_DropExtract = -1
                    Exit Function
                End If
            End If
        Next
        ' After a completed For loop, i is one past the last index, so this returns
        ' GetTableCount(), the number of cached tables checked, not the number moved.
        Exec_DropExtract = i
    End Function

    ''' <summary>
    ''' Writes every pending change in dt back to the table named dt.TableName. The adapter picks
    ''' the INSERT, UPDATE or DELETE command from each row's RowState.
    ''' </summary>
    Public Sub Update(ByVal dt As DataTable)
        Dim da As OleDb.OleDbDataAdapter
        'データが更新されていないか、初期化されていない場合
        If IsNothing(dt) Then
            Exit Sub
        End If

        ' The SELECT only supplies the adapter's base command. Pending changes go through the
        ' three commands set below.
        da = New System.Data.OleDb.OleDbDataAdapter _
                       ("SELECT * FROM " & dt.TableName, cnt)
        Try
            ' The first attempt uses table-qualified names. The Catch retries all three commands
            ' with bare column names; INSERT has no column names, so it is the same both times.
            da.DeleteCommand = CreateDeleteCommand(dt, True)
            da.UpdateCommand = CreateUpdateCommand(dt, True)
            da.InsertCommand = CreateInsertCommand(dt)
            da.Update(dt)
        Catch ex As Exception
            Try
                da.DeleteCommand = CreateDeleteCommand(dt, False)
                da.UpdateCommand = CreateUpdateCommand(dt, False)
                da.InsertCommand = CreateInsertCommand(dt)
                da.Update(dt)
            Catch ex2 As Exception
                ' The message box shows the first attempt's exception, not the second one.
                MsgBox("更新失敗" & vbCrLf & ex.ToString())
            End Try
        End Try
    End Sub
End Class
