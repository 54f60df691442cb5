' The main window lets a user browse and edit tables in a local database through a grid, while
' requests from handheld terminals are handled alongside. On load it opens the database, creates
' the dialogs and the per-terminal thread table, opens the remote access object and fills the
' table-name combo; a failure in remote access ends the program. Choosing a table in the combo
' reloads the grid through ViewTable and ViewSqlResult. When CheckBox1 is checked (realtime mode)
' the grid is read-only, and RedrawTable marshals redraws from other threads onto the UI thread.
' Remote access events are routed by terminal IP to a ThreadControl, and on close grid edits are
' saved and every ThreadControl is told to quit.
Imports btnaviReqHandler

Public Class MainForm

    ''' <summary>
    ''' Holds the last name chosen in the combo so RefreshCombo can restore it after rebuilding the
    ''' list; "SQL結果" marks an ad-hoc query result instead of a table.
    ''' </summary>
    Dim SelectTableName As String
    Dim SqlDlg As InputSqlDlg
    Dim VersionDlg As HelpDialog
    Dim DlyDlg As DelayDlg
    Friend WithEvents BTRemoteAccess As BTRemoteAccess2
    Dim StsDlg As StatusDlg
    Private accessDB_ As AccessDB
    ''' <summary>
    ''' Maps a terminal IP to its ThreadControl; entries are added only by the BTRemoteAccess event
    ''' handlers and removed only on close, after each one is quit.
    ''' </summary>
    Private threadControls As System.Collections.Hashtable

    Public Sub New()
        MyBase.New()

        ' この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    Private Sub MainForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        'ＤＢ操作クラス取得
        accessDB_ = New AccessDB()
        'DBオープン
        accessDB_.InitDB()

        'ダイアログのオープン
        SqlDlg = New InputSqlDlg()
        'Version情報表示機能
        VersionDlg = New HelpDialog()
        DlyDlg = New DelayDlg(Me)

        StsDlg = New StatusDlg(Me)
        'スレッド制御管理テーブルをインスタンス化
        'WinFormのオブジェクト使ったら、UIスレッドでインスタンス化しろってメッセージ出たので対応
        threadControls = New Hashtable

        'モードレスダイアログ初期化
        StsDlg.Show()
        StsDlg.Hide()

        'BTRemoteAccess構造のアクセス用オブジェクトの作成
        Try
            BTRemoteAccess = New BTRemoteAccess2()
            ' A failure here or in creating the object is caught by the outer Catch, which reports
            ' it and ends the process with End.
            BTRemoteAccess.Open = True

            Try
                'テーブル名コンボボックスの設定
                RefreshCombo()
                ' Index 0 is the blank entry RefreshCombo always inserts, so the form starts with
                ' no table chosen; setting it raises SelectedIndexChanged.
                SelectTableName = ""
                ComboBox1.SelectedIndex = 0
            Catch ex As Exception
                ' A failure while filling the combo leaves it with no selection rather than ending
                ' the program.
                ComboBox1.SelectedIndex = -1
            End Try
        Catch ex As Exception
            MsgBox("リクエストマネージャの起動に失敗しました。" & ex.Message)
            End 'プログラム終了
        End Try
    End Sub

    Private Sub MainForm_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
        Dim tc As ThreadControl
        ' An exception ends the saving steps with a message; the terminal threads are still told to
        ' quit.
        Try
            BTRemoteAccess.Open = False '後ですといえばフォーム側でcloseをはじく様になる
            'UpDate不定のダイアログが出力されるため先にこっちを解除
            DataGrid1.Enabled = False

            'DB更新
            accessDB_.Update(DataGrid1.DataSource)
            ' The grid is detached only after a successful save.
            DataGrid1.DataSource = Nothing
        Catch ex As Exception
            MsgBox("更新失敗" & vbCrLf & ex.ToString())
        Finally
            '全ハンディにQuitを要求しスレッド終了を待つ
            For Each tc In threadControls.Values
                tc.Quit()
            Next
            threadControls.Clear()
        End Try
    End Sub

#Region "メニュー処理"
#Region "機能メニュー"
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        SelectView()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If MsgBox("テーブル削除を行います。よろしいですか？", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        If Not (ComboBox1.Text = "") Then
            ' Drops the table named by the combo text.
            accessDB_.Exec_Sql("DROP TABLE " & ComboBox1.Text)
            ' Calling the DropDown handler rebuilds the list and, when no tables remain, clears
            ' the grid.
            ComboBox1_DropDown(ComboBox1, New System.EventArgs())
            RefreshCombo()
        End If
        ' Shown even when the combo was blank and nothing was dropped.
        MsgBox("テーブル削除が終了しました。")
    End Sub

    Private Sub ComboBox1_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.DropDown
        RefreshCombo()
        ' With no tables left, the grid is reloaded with an empty table name.
        If accessDB_.GetTableCount() = 0 Then
            ViewTable("")
        End If
        ' Re-enables extraction only outside realtime mode, undoing the disable done after an
        ' ad-hoc SQL query.
        If CheckBox1.Checked = False Then
            Button1.Enabled = True
        End If
    End Sub


    '変更後処理
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        ReflectCombo()
    End Sub
#End Region

#Region "表示メニュー"
    Private Sub CheckBox1_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckStateChanged
        If CheckBox1.Checked = False Then
            DataGrid1.Enabled = True
            ' The OLE color values set the normal background here and a distinct tint in realtime
            ' mode.
            DataGrid1.BackColor = ColorTranslator.FromOle(&H80000005)
            Button1.Enabled = True
            Button2.Enabled = True
            MenuSelRealtime.Checked = False
        Else
            DataGrid1.Enabled = False
            DataGrid1.BackColor = ColorTranslator.FromOle(&HC0E0FF)
            Button1.Enabled = False
            Button2.Enabled = False
            MenuSelRealtime.Checked = True
            ' Entering realtime mode redraws the current table at once, unless nothing or an SQL
            ' result is shown.
            If Not (ComboBox1.Text = "") And Not (ComboBox1.Text = "SQL結果") Then
                RedrawTable(ComboBox1.Text)
            End If
        End If
    End Sub

    Private Sub FontChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FontChange.Click
        Try
            ' The dialog starts from the grid's current font and color; Cancel leaves the grid
            ' unchanged, and any exception is ignored.
            FontDialog1.Font = DataGrid1.Font
            FontDialog1.Color = DataGrid1.ForeColor
            FontDialog1.FontMustExist = True
            FontDialog1.ShowColor = True
            If Not (FontDialog1.ShowDialog() = Windows.Forms.DialogResult.Cancel) Then
                DataGrid1.Font = FontDialog1.Font
                DataGrid1.ForeColor = FontDialog1.Color
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "ツールメニュー"
    Private Sub Csv2Table_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Csv2Table.Click
        If MsgBox("テーブル変換を行います。よろしいですか？", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        ' The previous enabled state is restored afterwards so a grid locked by realtime mode
        ' stays locked.
        Dim abuf As Boolean = DataGrid1.Enabled
        DataGrid1.Enabled = False
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        TextUtility.Text2Table()
        ' Runs the DropDown handler so newly created tables appear in the combo.
        ComboBox1_DropDown(Me, New System.EventArgs())

        DataGrid1.Enabled = abuf
        Me.Cursor = System.Windows.Forms.Cursors.Default

        MsgBox("テーブル変換が終了しました。")
    End Sub

    Private Sub Table2Csv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Table2Csv.Click
        If MsgBox("CSV変換を行います。よろしいですか？", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        TextUtility.Table2Text()
        Me.Cursor = System.Windows.Forms.Cursors.Default

        MsgBox("CSV変換が終了しました。")
    End Sub

    Private Sub TableAllClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TableAllClear.Click
        If MsgBox("テーブル全削除を行います。よろしいですか？", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        TextUtility.DeleteAllTable()
        ' With every table gone, the DropDown handler finds a count of zero and clears the grid.
        ComboBox1_DropDown(Me, New System.EventArgs())
        Me.Cursor = System.Windows.Forms.Cursors.Default


        MsgBox("テーブル全削除が終了しました。")
    End Sub

    Private Sub InputSql_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InputSql.Click
        If Not (SqlDlg.ShowDialog() = DialogResult.OK) Then
            Exit Sub
        End If
        ' The result is shown with an empty table name, then "SQL結果" is inserted and selected;
        ' ReflectCombo skips reloading for that text, so the query result stays on the grid.
        ViewSqlResult(SqlDlg.Sql, "")
        ComboBox1.Items.Insert(0, "SQL結果")
        ComboBox1.SelectedIndex = 0

        ' SelectView builds its WHERE clause from the combo text, which is no longer a table name.
        Button1.Enabled = False
    End Sub

    Private Sub MenuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuExit.Click
        Me.Close()
    End Sub

    Private Sub MenuVersion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuVersion.Click
        VersionDlg.ShowDialog()
    End Sub

    Private Sub Menu_Delay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Menu_Delay.Click
        DlyDlg.ShowDialog()
    End Sub

    Private Sub MenuSelRealtime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuSelRealtime.Click
        ' CheckBox1's CheckStateChanged handler sets this menu's check mark, so the two stay in
        ' step.
        If CheckBox1.Checked Then
            CheckBox1.Checked = False
        Else
            CheckBox1.Checked = True
        End If
    End Sub
#End Region

    Private Sub DataGrid1_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.Leave
        ' Leaving the grid writes its pending edits back to the database.
        accessDB_.Update(DataGrid1.DataSource)
    End Sub

    Private Sub DispStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DispStatus.Click
        ' The check mark is refreshed by MenuItem1_Popup just before the menu opens, so clicking a
        ' checked item hides the dialog.
        If DispStatus.Checked Then
            StsDlg.Hide()
        Else
            StsDlg.Show()
        End If
    End Sub

    Private Sub MenuItem1_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Popup
        DispStatus.Checked = StsDlg.Visible
    End Sub
#End Region


#Region "テーブル名コンボボックス処理"
    ''' <summary>
    ''' コンボボックスの変更時の処理
    ''' </summary>
    ''' <remarks>新規作成</remarks>
    Private Sub ReflectCombo()
        ' Stored so RefreshCombo can restore the choice after rebuilding the list.
        SelectTableName = ComboBox1.Text
        If Not (SelectTableName = "SQL結果") Then ViewTable(SelectTableName)
    End Sub

    ''' <summary>
    ''' コンボボックスの内容のリフレッシュ
    ''' </summary>
    ''' <remarks>新規作成</remarks>
    Private Sub RefreshCombo()
        Dim lp As Short
        ' UpdateTableName rereads the names, then the list is rebuilt with a blank entry first;
        ' tables A and B give "", "A", "B".
        ComboBox1.Items.Clear()
        accessDB_.UpdateTableName()
        ComboBox1.Items.Insert(0, "")
        With accessDB_
            For lp = 0 To .GetTableCount() - 1
                ComboBox1.Items.Insert(lp + 1, .GetTableName(lp))
            Next
            Try
                ' Restores the previous choice, or a blank when there are no tables; if that
                ' throws, falls back to the first table name.
                If .GetTableCount() <> 0 Then ComboBox1.Text = SelectTableName Else ComboBox1.Text = ""
            Catch ex As Exception
                ComboBox1.Text = .GetTableName(0)
            End Try
        End With
    End Sub
#End Region

#Region "データグリッド ビュー処理"
    Private Delegate Sub RedrawTableDelegate(ByRef tablename As String)
    Public Sub RedrawTable(ByRef tablename As String)
        ' Invoke is synchronous, so a calling thread waits until the redraw has finished on the UI
        ' thread.
        If Me.InvokeRequired Then
            Me.Invoke(New RedrawTableDelegate(AddressOf RedrawTableSub), tablename)
        Else
            RedrawTableSub(tablename)
        End If
    End Sub

    Private Sub RedrawTableSub(ByRef tablename As String)
        ' Redraws only in realtime mode and only for the table currently shown; a change to table
        ' X while table Y is shown is ignored.
        If CheckBox1.Checked And tablename = ComboBox1.Text Then
            ViewTable(tablename)
        End If
    End Sub

    ''' <summary>
    ''' 処理状態ダイアログの端末表示の更新(端末のスレッドから呼ばれる)
    ''' </summary>
    ''' <remarks>終了時にUIスレッドが端末スレッドの終了を待つので、表示の更新は待たずに依頼する</remarks>
    Public Sub UpdateStatusDlg(ByVal ip As String, ByVal enable As Boolean)
        If Me.InvokeRequired Then
            ' StsDlg.Redraw is queued on the UI thread with the IP and enable flag as arguments.
            Me.BeginInvoke(New StatusDlg.RedrawDelegate(AddressOf StsDlg.Redraw), ip, enable)
        Else
            StsDlg.Redraw(ip, enable)
        End If
    End Sub

    ''' <summary>
    ''' テーブルをデータグリッドビューにロードする処理
    ''' </summary>
    ''' <remarks>新規作成</remarks>
    Public Sub ViewTable(ByRef tablename As String)
        ' Loads the whole table, passing the name as the second argument of ViewSqlResult.
        ViewSqlResult("select * from " & tablename, tablename)
    End Sub

    ''' <summary>
    ''' SQL文の実行
    ''' </summary>
    ''' <remarks>新規作成</remarks>
    Public Sub ViewSqlResult(ByRef sql As String, ByRef Tablename As String)
        ' The grid is bound directly to the returned source, which DataGrid1_Leave and
        ' MainForm_Closed later pass to Update.
        DataGrid1.DataSource = accessDB_.GetSqlResult(sql, Tablename)
    End Sub

    ''' <summary>
    ''' 選択した項目の値で抽出して表示する処理
    ''' </summary>
    ''' <remarks>新規作成</remarks>
    Public Sub SelectView()
        Dim dbuf As String
        Dim sql_buf As String
        Dim pDataCell As DataGridCell
        Dim pDataColumn As DataColumn
        Dim tablename As String
        Try
            pDataCell = DataGrid1.CurrentCell
            ' A negative column number means no cell is selected, so the method exits without a
            ' message.
            If pDataCell.ColumnNumber < 0 Then Exit Sub
            dbuf = DataGrid1.Item(pDataCell.RowNumber, pDataCell.ColumnNumber)
            pDataColumn = DataGrid1.DataSource.Columns(pDataCell.ColumnNumber)
            tablename = ComboBox1.Text
            sql_buf = "SELECT * FROM " & tablename
            sql_buf = sql_buf & " WHERE " & tablename & "." & pDataColumn.ColumnName
            ' String values are wrapped in double quotes with embedded quotes doubled, so ab"c on
            ' column Name of table T gives SELECT * FROM T WHERE T.Name = "ab""c"; other types are
            ' inserted as their text.
            If pDataColumn.DataType.ToString() = "System.String" Then
                dbuf = """" & dbuf.Replace("""", """""") & """"
            End If
            sql_buf = sql_buf & " = " & dbuf
            ViewSqlResult(sql_buf, tablename)
        Catch ex As Exception
            ' Any failure, such as a null cell or no data source, is reported as a column that
            ' cannot be extracted.
            MsgBox("その項目は抽出できません。")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' ハンディからの要求受付イベント
    ''' </summary>
    Private Sub BTRemoteAccess_RequestArrival(ByVal sender As Object, ByVal e As btnaviReqHandler.BTRemoteAccessRequestEventArgs) Handles BTRemoteAccess.RequestArrival
        ' A request without a Handy counts as cancelled and is only logged.
        If e.Handy Is Nothing Then
            RemoteAccess.ErrorLog(e.Ip & "の要求がキャンセルされました")
        Else
            'まだ登録されていなければスレッド制御クラスの登録
            If Me.threadControls(e.Ip) Is Nothing Then
                ' A ThreadControl is created the first time an IP is seen; the Result and Cancel
                ' handlers do the same, so any of the three events can arrive first.
                Me.threadControls.Add(e.Ip, New ThreadControl(Me))
            End If

            'スレッド制御の要求処理に丸投げ
            Me.threadControls(e.Ip).AddRequest(e.Ip, e.SeqNo, e.Handy)
        End If
    End Sub

    ''' <summary>
    ''' 結果出力イベント
    ''' </summary>
    Private Sub BTRemoteAccess_Result(ByVal sender As Object, ByVal e As btnaviReqHandler.BTRemoteAccessResultEventArgs) Handles BTRemoteAccess.Result
        If Me.threadControls(e.Ip) Is Nothing Then
            Me.threadControls.Add(e.Ip, New ThreadControl(Me))
        End If

        ' The result is passed to the same IP's ThreadControl along with its sequence number.
        Me.threadControls(e.Ip).AddResult(e.Ip, e.SeqNo, e.Result)
    End Sub

    ''' <summary>
    ''' ハンディからの要求キャンセルイベント
    ''' </summary>
    Private Sub BTRemoteAccess_Cancel(ByVal sender As Object, ByVal e As btnaviReqHandler.BTRemoteAccessCancelEventArgs) Handles BTRemoteAccess.Cancel
        If Me.threadControls(e.Ip) Is Nothing Then
            Me.threadControls.Add(e.Ip, New ThreadControl(Me))
        End If

        ' The cancel is passed on to that IP's ThreadControl by sequence number.
        Me.threadControls(e.Ip).Cancel(e.Ip, e.SeqNo)
    End Sub

End Class
