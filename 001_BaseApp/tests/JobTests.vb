Imports System.IO
Imports BaseApp.Tests.ProgramFixture

''' <summary>
''' The window's jobs, on a MainForm opened as the program opens it, with the terminal stand-in
''' sending requests to it.
''' </summary>
<Collection("program")>
Partial Public Class JobTests
    Implements IDisposable

    Private ReadOnly form As MainForm

    ''' <summary>
    ''' Every test starts from the same data: all tables are dropped, then items gets three rows,
    ''' two of them apple, which later counts rely on (ret=3, two extracted). Show and DoEvents let
    ''' the form's Load run before the test, and the first test shows that Load lists the tables and
    ''' starts answering the terminal.
    ''' </summary>
    Public Sub New()
        TextUtility.DeleteAllTable()
        Dim access As New AccessDB()
        access.InitDB()
        access.Exec_Sql("CREATE TABLE items (field1 Varchar, field2 Varchar)")
        access.Exec_Sql("INSERT INTO items VALUES ('A01', 'apple'), ('A02', 'pear'), ('A03', 'apple')")
        form = New MainForm()
        form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' IsWaitTime is shared, so a delay set by one test is turned off here instead of slowing the
    ''' next. Closing the form leaves the next constructor to open its own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        AccessDB.IsWaitTime = False
        form.Close()
    End Sub

    ''' <summary>
    ''' Gives Nothing once DataSource has been cleared, as in ExtractByChosenCell.
    ''' </summary>
    Private Function Grid() As DataTable
        Return CType(form.DataGrid1.DataSource, DataTable)
    End Function

    ''' <summary>
    ''' Setting SelectedItem runs the combo's change handling, and DoEvents lets the grid fill
    ''' before the caller reads it.
    ''' </summary>
    Private Sub Choose(ByVal table As String)
        form.ComboBox1.SelectedItem = table
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub StartOpensDatabaseRequestManagerAndTableList()
        Assert.Contains("items", form.ComboBox1.Items.Cast(Of String)())
        ' ret= carries the number of matching rows, all three here.
        Assert.Contains("ret=3", Terminal("count", "table=items"))
    End Sub

    <Fact>
    Public Sub ChosenTableShowsInGrid()
        Choose("items")
        Assert.Equal("items", Grid().TableName)
        Assert.Equal(3, Grid().Rows.Count)
        ' An empty choice, then focus moving from the combo to the grid and away, must pass with
        ' no table shown. The only check is that the window is still open.
        Choose("")
        form.ComboBox1.Focus()
        form.DataGrid1.Focus()
        Application.DoEvents()
        Assert.True(form.Visible)
    End Sub

    <Fact>
    Public Sub GridEditsReachDatabaseWhenGridIsLeft()
        Choose("items")
        Grid().Rows(0)("field2") = "APPLE"
        ' Delete only marks the row, so saving sends a delete for its original key, A02.
        Grid().Rows(1).Delete()
        Grid().Rows.Add("A04", "plum")
        ' Focusing the grid and then the combo makes the grid lose focus, which saves all three
        ' edits to the database, where the terminal then finds them.
        form.DataGrid1.Focus()
        form.ComboBox1.Focus()
        Application.DoEvents()
        Dim output As String = Terminal("select", "table=items", "key=0:A01")
        ' field=1@0 is column 1 of the first matching row.
        Assert.Contains("field=1@0:APPLE", output)
        Assert.Contains("ret=1", Terminal("count", "table=items", "key=0:A04"))
        Assert.Contains("ret=0", Terminal("count", "table=items", "key=0:A02"))
    End Sub

    <Fact>
    Public Sub ExtractByChosenCell()
        Choose("items")
        ' DataGridCell takes the row, then the column, so the chosen cell holds apple. Extracting
        ' by it leaves A01 and A03, two rows.
        form.DataGrid1.CurrentCell = New DataGridCell(0, 1)
        form.Button1.PerformClick()
        Assert.Equal(2, Grid().Rows.Count)

        Dim shown As Boolean = False
        ' With no table shown, Button1 opens a message box instead. Answer closes it with OK and
        ' records that it opened.
        form.DataGrid1.DataSource = Nothing
        Answer(Sub(f) shown = True, DialogResult.OK)
        form.Button1.PerformClick()
        Assert.True(shown)
    End Sub

    <Fact>
    Public Sub DropChosenTableAfterConfirmation()
        Choose("items")
        ' Yes answers the confirmation and OK the message after it. Afterwards, a count on the
        ' missing table answers -1100.
        Answer(Nothing, DialogResult.Yes, DialogResult.OK)
        form.Button2.PerformClick()
        Assert.DoesNotContain("items", form.ComboBox1.Items.Cast(Of String)())
        Assert.Contains("ret=-1100", Terminal("count", "table=items"))
    End Sub

    <Fact>
    Public Sub RealtimeRefreshRedrawsShownTable()
        Choose("items")
        ' In realtime mode the grid and Button1 are disabled, and terminal changes redraw the
        ' shown table. The insert makes 4 rows, extracting the two apples under suffix
        ' 000000000001 leaves 2, and dropping that suffix brings back 4.
        form.MenuSelRealtime.PerformClick()
        Assert.False(form.DataGrid1.Enabled)
        Assert.False(form.Button1.Enabled)
        Terminal("insert", "table=items", "new=0:A05", "new=1:kiwi")
        ' The redraw may come after the terminal has ended, so the row count is polled for up to
        ' three seconds.
        Assert.True(WaitFor(Function() Grid().Rows.Count = 4))
        Terminal("select", "table=items", "key=1:apple", "opt1=extract:000000000001")
        Assert.True(WaitFor(Function() Grid().Rows.Count = 2))
        Terminal("fin", "table=items", "opt1=drop000000000001")
        Assert.True(WaitFor(Function() Grid().Rows.Count = 4))
    End Sub

    <Fact>
    Public Sub FontChangesGridFontAndColour()
        Dim chosen As New Font(FontFamily.GenericSerif, 14, FontStyle.Bold)
        ' setup runs on the font dialog before its OK, in place of the user's choice.
        Answer(Sub(f)
                                    form.FontDialog1.Font = chosen
                                    form.FontDialog1.Color = Color.Red
                                End Sub, DialogResult.OK)
        form.FontChange.PerformClick()
        Assert.Equal(chosen, form.DataGrid1.Font)
        Assert.Equal(Color.Red, form.DataGrid1.ForeColor)
    End Sub

    <Fact>
    Public Sub CsvOutClearAndBackIn()
        Dim access As New AccessDB()
        access.InitDB()
        ' A numeric column and a note holding quotes and a comma make the CSV round trip carry
        ' both a number and quoted text.
        access.Exec_Sql("CREATE TABLE orders (code Varchar, qty Integer, note Varchar)")
        access.Exec_Sql("INSERT INTO orders VALUES ('O1', 5, 'say ""hi"", ok')")
        Answer(Nothing, DialogResult.Yes, DialogResult.OK)
        form.Table2Csv.PerformClick()
        ' Table2Csv writes each table into table_data as name.csv, with the quoted column names on
        ' the first line.
        Assert.Equal("""field1"",""field2""", File.ReadAllLines(Path.Combine(Application.StartupPath, "table_data", "items.csv"))(0))

        Answer(Nothing, DialogResult.Yes, DialogResult.OK)
        form.TableAllClear.PerformClick()
        Assert.Contains("ret=-1100", Terminal("count", "table=items"))

        Answer(Nothing, DialogResult.Yes, DialogResult.OK)
        ' Reading the files back gives items its three rows again. It also gives orders its row,
        ' with qty 5 and the note's quotes and comma intact.
        form.Csv2Table.PerformClick()
        Assert.Contains("ret=3", Terminal("count", "table=items"))
        Assert.Contains("ret=1", Terminal("count", "table=orders", "key=1:5"))
        Assert.Contains("field=2@0:say ""hi"", ok", Terminal("select", "table=orders"))

        ' A header naming column a twice fails when its table is created, and Text2Table then
        ' shows a message. The file is deleted before the assert so that a failure cannot leave it
        ' for later imports.
        Dim bad As String = Path.Combine(Application.StartupPath, "table_data", "bad.csv")
        File.WriteAllText(bad, "a,a" & vbCrLf)
        Dim shown As Boolean = False
        Answer(Sub(f) shown = True, DialogResult.OK)
        TextUtility.Text2Table()
        File.Delete(bad)
        Assert.True(shown)
    End Sub

    <Fact>
    Public Sub SqlResultShowsInGrid()
        ' The grouped query gives one row for apple and one for pear. The combo then names the
        ' result SQL結果 and Button1 is disabled.
        Answer(Sub(f) CType(f, InputSqlDlg).TextBox1.Text = "SELECT field2, COUNT(*) AS n FROM items GROUP BY field2", DialogResult.OK)
        form.InputSql.PerformClick()
        Assert.Equal("SQL結果", form.ComboBox1.Text)
        Assert.Equal(2, Grid().Rows.Count)
        Assert.False(form.Button1.Enabled)
    End Sub

    <Fact>
    Public Sub VersionDialogNamesProgramAndVersion()
        Dim text As String = Nothing
        Answer(Sub(f) text = CType(f, HelpDialog).Label1.Text, DialogResult.OK)
        form.MenuVersion.PerformClick()
        Assert.Equal("BaseApp" & vbCrLf & "バージョン 1.0.0", text)
    End Sub

    <Fact>
    Public Sub AccessDelaySlowsTerminalDatabaseWork()
        Answer(Sub(f)
                                    Dim dlg As DelayDlg = CType(f, DelayDlg)
                                    dlg.CheckBox1.Checked = True
                                    ' The value is set through the dialog's own OK handler, so one
                                    ' select must then take at least 700 ms. The 5000 ms bound
                                    ' allows time for starting the terminal.
                                    dlg.NumericUpDown1.Value = 700
                                    dlg.OK_Button.PerformClick()
                                End Sub, DialogResult.OK)
        form.Menu_Delay.PerformClick()
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Terminal("select", "table=items", "key=0:A01")
        Assert.InRange(watch.ElapsedMilliseconds, 700, 5000)
    End Sub

    <Fact>
    Public Sub StatusDialogShowsTerminalBusyThenIdle()
        ' Last picks the most recently opened status dialog.
        Dim status As StatusDlg = Application.OpenForms.OfType(Of StatusDlg)().Last()
        AccessDB.IsWaitTime = True
        AccessDB.WaitTime = 1500
        Dim busy As Integer = -1
        Dim t As New Windows.Forms.Timer With {.Interval = 700}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               busy = status.ListView1.Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = "127.0.0.7").ImageIndex
                           End Sub
        t.Start()
        Terminal("-b", "127.0.0.7", "select", "table=items")
        Assert.Equal(0, busy)
        Assert.True(WaitFor(Function() status.ListView1.Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = "127.0.0.7").ImageIndex = 1))
    End Sub

    <Fact>
    Public Sub ExitClosesRequestManagerAndSavesGrid()
        Choose("items")
        Grid().Rows(2)("field2") = "grape"
        form.MenuExit.PerformClick()
        ' After exit no request is answered, so the reply carries no result=. A fresh connection
        ' then finds grape, which shows the edit was saved on the way out.
        Assert.DoesNotContain("result=", Terminal("count", "table=items"))
        Dim access As New AccessDB()
        access.InitDB()
        Assert.Equal(1, access.Exec_selectcount("SELECT COUNT(*) FROM items WHERE field2 = 'grape'"))
    End Sub
End Class
