Imports System.IO
Imports System.Text
Imports BaseApp.Tests.ProgramFixture

''' <summary>
''' The terminal's requests, sent by the terminal stand-in to the open MainForm.
''' </summary>
Partial Public Class JobTests

    ''' <summary>
    ''' The log is read as code page 932 because its lines are Japanese. A missing log gives an
    ''' empty string, so the Contains checks fail instead of throwing.
    ''' </summary>
    Private Shared Function Log() As String
        Dim file As String = Path.Combine(Here, "BTNaviBaseApp.log")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file, Encoding.GetEncoding(932)), "")
    End Function

    <Fact>
    Public Sub InsertCreatesMissingTableThenSelectFindsFirstRow()
        ' Inserting into a missing table creates fruit, and the first row's absent field 1 comes
        ' back empty. The select answers the number of matches, 2, in ret, followed by the fields
        ' of the first match, F1.
        Assert.Contains("ret=0", Terminal("insert", "table=fruit", "new=0:F1", "new=2:red"))
        Assert.Contains("ret=0", Terminal("insert", "table=fruit", "new=0:F2", "new=1:pear", "new=2:red"))
        Dim output As String = Terminal("select", "table=fruit", "key=2:red")
        Assert.Contains("ret=2" & vbLf & "field=0@0:F1" & vbLf & "field=1@0:" & vbLf & "field=2@0:red" & vbLf, output)
        ' A select by key=0:F2 matches one row and reports its field 1, pear.
        Assert.Contains("ret=1" & vbLf & "field=1@0:pear" & vbLf, Terminal("select", "table=fruit", "key=0:F2", "new=1:"))
    End Sub

    <Fact>
    Public Sub ExtractMovesRowsAndDropMovesThemBack()
        ' Extracting with a suffix moves the two apple rows into items_000000000009 and leaves one
        ' in items. fin with drop and the same suffix moves them back, making 3 again, and removes
        ' the extract table, whose count then answers -1100.
        Assert.Contains("ret=2", Terminal("select", "table=items", "key=1:apple", "opt1=extract:000000000009"))
        Assert.Contains("ret=1", Terminal("count", "table=items"))
        Assert.Contains("ret=2", Terminal("count", "table=items_000000000009"))
        Terminal("fin", "table=items", "opt1=drop000000000009")
        Assert.Contains("ret=3", Terminal("count", "table=items"))
        Assert.Contains("ret=-1100", Terminal("count", "table=items_000000000009"))
        ' a key value holding WHERE still removes the extracted rows, and an option without a suffix is answered
        Terminal("insert", "table=items", "new=0:A04", "new=1:NOWHERE")
        Assert.Contains("ret=1", Terminal("select", "table=items", "key=1:NOWHERE", "opt1=extract:000000000009"))
        Assert.Contains("ret=0", Terminal("count", "table=items", "key=1:NOWHERE"))
        Assert.Contains("ret=1", Terminal("select", "table=items", "key=0:A01", "opt1=extract"))
    End Sub

    <Fact>
    Public Sub SelectIntoFileAndDirectSqlWriteTheRows()
        ' selectinto writes the matching rows, unquoted and comma-separated, to DL_ plus the
        ' terminal's address, beside the test host. The sql request then overwrites that file with
        ' its one row.
        Dim file As String = Path.Combine(Here, "DL_127.0.0.1.txt")
        Assert.Contains("ret=2", Terminal("selectinto", "table=items", "key=1:apple"))
        Assert.Equal("A01,apple" & vbCrLf & "A03,apple" & vbCrLf, IO.File.ReadAllText(file))
        Assert.Contains("ret=1", Terminal("sql", "sql=SELECT field2 FROM items WHERE field1 = 'A02'"))
        Assert.Equal("pear" & vbCrLf, IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub DeleteRemovesFirstMatchAndCountFollows()
        ' delete removes only the first match: of the two apples one stays, and items falls from 3
        ' rows to 2.
        Terminal("delete", "table=items", "key=1:apple")
        Assert.Contains("ret=1", Terminal("count", "table=items", "key=1:apple"))
        Assert.Contains("ret=2", Terminal("count", "table=items"))
        Dim access As New AccessDB()
        access.InitDB()
        ' A row whose field2 is NULL can still be deleted by its key in field 0.
        access.Exec_Sql("INSERT INTO items (field1) VALUES ('A09')")
        Terminal("delete", "table=items", "key=0:A09")
        Assert.Contains("ret=0", Terminal("count", "table=items", "key=0:A09"))
        access.Exec_Sql("CREATE TABLE big AS WITH RECURSIVE c(x) AS (SELECT 1 UNION ALL SELECT x + 1 FROM c WHERE x < 40000) SELECT x AS field1 FROM c")
        Assert.Contains("ret=40000", Terminal("count", "table=big"))
        ' Without a key, delete on 40000 rows answers ret=40000 yet removes a single row, leaving
        ' 39999. The ret field holds numbers beyond 16 bits.
        Assert.Contains("ret=40000", Terminal("delete", "table=big"))
        Assert.Contains("ret=39999", Terminal("count", "table=big"))
    End Sub

    <Fact>
    Public Sub UpdateSetsAddsAndSubtracts()
        Dim access As New AccessDB()
        access.InitDB()
        access.Exec_Sql("CREATE TABLE stock (code Varchar, qty Integer)")
        access.Exec_Sql("INSERT INTO stock VALUES ('S1', 10), ('S2', 10)")
        ' new=1@7:5 adds and new=1@9:3 subtracts: 10 + 5 = 15, then 15 - 3 = 12, as the select
        ' shows.
        Assert.Contains("ret=1", Terminal("update", "table=stock", "key=0:S1", "new=1@7:5"))
        Terminal("update", "table=stock", "key=0:S1", "new=1@9:3")
        Assert.Contains("field=1@0:12", Terminal("select", "table=stock", "key=0:S1"))
        ' new=1:4 sets qty outright, and @7 on the text column leaves code as X. The row is then
        ' found by its new qty.
        Terminal("update", "table=stock", "key=0:S2", "new=1:4", "new=0@7:X")
        Assert.Contains("field=0@0:X" & vbLf & "field=1@0:4", Terminal("select", "table=stock", "key=1:4"))
        access.Exec_Sql("INSERT INTO stock (code) VALUES ('S3')")
        ' A row whose qty is NULL is still updated by key, answering ret=1.
        Assert.Contains("ret=1", Terminal("update", "table=stock", "key=0:S3", "new=1:7"))
        ' rows alike in every column all change
        access.Exec_Sql("CREATE TABLE alike (field1 Varchar)")
        access.Exec_Sql("INSERT INTO alike WITH RECURSIVE c(x) AS (SELECT 1 UNION ALL SELECT x + 1 FROM c WHERE x < 40000) SELECT 'a' FROM c")
        ' Each of the 40000 identical rows changes, and ret counts them all.
        Assert.Contains("ret=40000", Terminal("update", "table=alike", "key=0:a", "new=0:b"))
    End Sub

    <Fact>
    Public Sub FilesAreWrittenAndRead()
        Dim dir As String = Here & "/"
        File.Delete(Path.Combine(Here, "f.txt"))
        ' The file requests go with -p 65003. On the fresh file, mode 0x10 writes hello and
        ' answers pos=5 and size=5. Mode 0x08 then appends at the end, giving pos 11, and 0x02
        ' with pos=0 overwrites one byte, turning hello into Jello.
        Assert.Contains("pos=5" & vbLf & "size=5", Terminal("-p", "65003", "write", "path=" & dir, "name=f.txt", "mode=0x10", "data=hello"))
        Assert.Contains("pos=11", Terminal("-p", "65003", "write", "path=" & dir, "name=f.txt", "mode=0x08", "data=-world"))
        Terminal("-p", "65003", "write", "path=" & dir, "name=f.txt", "mode=0x02", "pos=0", "data=J")
        Assert.Equal("Jello-world", File.ReadAllText(Path.Combine(Here, "f.txt")))
        ' Reading 5 bytes at pos 6 gives world and leaves pos at 11.
        Assert.Contains("data=world" & vbLf & "ret=0" & vbLf & "pos=11" & vbLf & "size=5", _
                        Terminal("-p", "65003", "read", "path=" & dir, "name=f.txt", "pos=6", "size=5"))
        ' a size beyond the request's 16 bits arrives negative
        Assert.Contains("ret=-1100", Terminal("-p", "65003", "read", "path=" & dir, "name=f.txt", "pos=0", "size=40000"))
    End Sub

    <Fact>
    Public Sub CancelledRequestsAreDroppedOrLoggedNotAnswered()
        AccessDB.IsWaitTime = True
        AccessDB.WaitTime = 1000
        Dim running As Process = StartTerminal("-t", "3", "-b", "127.0.0.8", "-s", "200", "select", "table=items", "key=1:apple", "opt1=extract:000000000008")
        Threading.Thread.Sleep(300)
        Dim queued As Process = StartTerminal("-t", "3", "-b", "127.0.0.8", "-s", "201", "select", "table=items")
        Threading.Thread.Sleep(300)
        Terminal("-b", "127.0.0.8", "-s", "201", "cancel")
        Assert.DoesNotContain("result=", Output(queued))
        Assert.DoesNotContain("result=", Output(running))
        Assert.Contains("127.0.0.8の要求がキャンセルされました(2)200", Log())
        Assert.DoesNotContain("(2)201", Log())
    End Sub

    <Fact>
    Public Sub ResultNoticesReachAddResult()
        ' With -a, the count's answer is followed by a result notice, logged as response reached.
        ' The error request under the same number 300 logs error(5), possibly after the terminal
        ' has ended, so the log is polled.
        Terminal("-a", "-s", "300", "count", "table=items")
        Terminal("-s", "300", "error", "type=5")
        Assert.True(WaitFor(Function() Log().Contains("127.0.0.1の処理結果(300):error(5)")))
        Assert.Contains("127.0.0.1の処理結果(300):response reached", Log())
    End Sub

    <Fact>
    Public Sub UnhandledRequestShowsMessageAndIsStillAnswered()
        Dim shown As Boolean = False
        Answer(Sub(f) shown = True, DialogResult.OK)
        ' init is not handled: a message box opens, and the terminal is still answered with ret=0.
        Assert.Contains("ret=0", Terminal("init", "table=items"))
        Assert.True(shown)
    End Sub

    <Fact>
    Public Sub HarmlessMistakesAnswerMinus1100AndProgramGoesOn()
        ' A missing table, field index 5 of a two-column table and a column name with a space each
        ' answer -1100. A count after each shows the program still serves requests.
        Assert.Contains("ret=-1100", Terminal("select", "table=nosuch", "key=0:x"))
        Assert.Contains("ret=-1100", Terminal("select", "table=items", "key=5:x"))
        Assert.Contains("ret=1", Terminal("count", "table=items", "key=0:A01"))
        Dim access As New AccessDB()
        access.InitDB()
        access.Exec_Sql("CREATE TABLE spaced ([a b] Varchar)")
        Assert.Contains("ret=-1100", Terminal("delete", "table=spaced", "key=0:x"))
        Assert.Contains("ret=1", Terminal("count", "table=items", "key=0:A01"))
    End Sub
End Class
