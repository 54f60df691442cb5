Option Explicit ON 

Imports System.IO

Module TextUtility
    ''' <summary>
    ''' Exports each database table to table_data\&lt;table&gt;.csv through a text-driver SELECT
    ''' INTO with a header row, deleting the old CSV first. On Error Resume Next lets a missing old
    ''' file or any failing step pass on to the next table.
    ''' </summary>
    Sub Table2Text()
        On Error Resume Next
        Dim i As Short
        Dim table As String
        Dim cur_db_path As String
        Dim accessdb As AccessDB

        accessdb = New AccessDB()
        cur_db_path = accessdb.GetDBPath()
        accessdb.InitDB()
        For i = 0 To accessdb.GetTableCount - 1
            table = CType(accessdb.GetTableName(i), String)
            Kill(cur_db_path + "\table_data\" + table + ".csv")
            If accessdb.Exec_Sql("SELECT " + table + ".*" + _
                              "INTO [" + table + "#csv]" + _
                              "IN """ + cur_db_path + "\table_data" + """ ""Text;HDR=YES;""" + _
                              "FROM " + table + ";") = False Then
                MsgBox(table + "のCSV変換に失敗しました。")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds tables from the CSV files in table_data: for each one it drops the existing table,
    ''' then runs SELECT INTO from the CSV. Errors are ignored only after the file list has been
    ''' read.
    ''' </summary>
    Sub Text2Table()
        Dim i As Short
        Dim tables() As String = New String(0) {}
        Dim accessdb As AccessDB = New AccessDB

        accessdb.InitDB()
        Call GetCsvTableNames(accessdb.GetDBPath() + "\table_data\", tables)
        On Error Resume Next

        For i = 0 To UBound(tables)
            accessdb.Exec_Sql("DROP TABLE " + tables(i))
            If accessdb.Exec_Sql("SELECT [" & tables(i) & "#csv].* INTO [" & tables(i) & "] FROM [" & tables(i) & "#csv] IN """ & _
                    accessdb.GetDBPath + "\table_data"" ""Text;HDR=YES;"";") = False Then
                MsgBox(tables(i) & "のテーブル変換に失敗しました。")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drops tables by index as listed by the database, with no error handling of its own.
    ''' </summary>
    Sub DeleteAllTable()
        Dim i As Short
        Dim accessdb As AccessDB
        accessdb = New AccessDB()
        accessdb.InitDB()

        For i = 0 To accessdb.GetTableCount - 1
            accessdb.Exec_Sql("DROP TABLE " + accessdb.GetTableName(i))
        Next i
    End Sub

    ''' <summary>
    ''' Collects the names of files ending in .csv, without the extension, by stepping through Dir.
    ''' The array is kept one slot ahead and the last slot trimmed, so a.csv and b.csv give {a, b}.
    ''' With no matches it ends empty, and the caller's loop runs zero times.
    ''' </summary>
    Private Sub GetCsvTableNames(ByVal Path As String, ByRef TBL() As String)
        Dim temp As String

        ReDim TBL(0)

        temp = Dir(Path)
        Do Until temp = ""
            If Right(temp, 4) = ".csv" Then
                TBL(UBound(TBL)) = Left(temp, Len(temp) - 4)
                ReDim Preserve TBL(UBound(TBL) + 1)
            End If
            temp = Dir()


        Loop
        ' 最後に足した空の枠を除く
        ReDim Preserve TBL(UBound(TBL) - 1)
    End Sub
End Module
