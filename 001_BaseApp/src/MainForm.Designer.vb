Partial Class MainForm
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    ' メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    ' Windows フォーム デザイナを使用して変更できます。  
    ' コード エディタを使って変更しないでください。
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents FontDialog1 As System.Windows.Forms.FontDialog
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents DataGrid1 As System.Windows.Forms.DataGrid
    Friend WithEvents FontChange As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents Csv2Table As System.Windows.Forms.MenuItem
    Friend WithEvents Table2Csv As System.Windows.Forms.MenuItem
    Friend WithEvents TableAllClear As System.Windows.Forms.MenuItem
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents CheckBox1 As MonoCheckBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Public WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents InputSql As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuExit As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuVersion As System.Windows.Forms.MenuItem
    Friend WithEvents Menu_Delay As System.Windows.Forms.MenuItem
    Friend WithEvents MenuSelRealtime As System.Windows.Forms.MenuItem
    Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
    Friend WithEvents DispStatus As System.Windows.Forms.MenuItem
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.MenuExit = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.Csv2Table = New System.Windows.Forms.MenuItem
        Me.Table2Csv = New System.Windows.Forms.MenuItem
        Me.TableAllClear = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.FontChange = New System.Windows.Forms.MenuItem
        Me.MenuSelRealtime = New System.Windows.Forms.MenuItem
        Me.DispStatus = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.InputSql = New System.Windows.Forms.MenuItem
        Me.Menu_Delay = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.MenuVersion = New System.Windows.Forms.MenuItem
        Me.FontDialog1 = New System.Windows.Forms.FontDialog
        Me.DataGrid1 = New MonoDataGrid
        Me.Button1 = New System.Windows.Forms.Button
        Me.CheckBox1 = New MonoCheckBox
        Me.Button2 = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.ToolBar1 = New System.Windows.Forms.ToolBar
        CType(Me.DataGrid1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem5, Me.MenuItem2, Me.MenuItem1, Me.MenuItem3, Me.MenuItem6})
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 0
        Me.MenuItem5.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuExit})
        Me.MenuItem5.Text = "ファイル"
        '
        'MenuExit
        '
        Me.MenuExit.Index = 0
        Me.MenuExit.Text = "終了"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.Csv2Table, Me.Table2Csv, Me.TableAllClear})
        Me.MenuItem2.Text = "CSV変換"
        '
        'Csv2Table
        '
        Me.Csv2Table.Index = 0
        Me.Csv2Table.Text = "CSV→テーブル"
        '
        'Table2Csv
        '
        Me.Table2Csv.Index = 1
        Me.Table2Csv.Text = "テーブル→CSV"
        '
        'TableAllClear
        '
        Me.TableAllClear.Index = 2
        Me.TableAllClear.Text = "テーブルクリア"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 2
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.FontChange, Me.MenuSelRealtime, Me.DispStatus})
        Me.MenuItem1.Text = "表示"
        '
        'FontChange
        '
        Me.FontChange.Index = 0
        Me.FontChange.Text = "フォント変更"
        '
        'MenuSelRealtime
        '
        Me.MenuSelRealtime.Index = 1
        Me.MenuSelRealtime.Text = "リアルタイム表示更新"
        '
        'DispStatus
        '
        Me.DispStatus.Index = 2
        Me.DispStatus.Text = "処理状態表示"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 3
        Me.MenuItem3.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.InputSql, Me.Menu_Delay})
        Me.MenuItem3.Text = "ツール"
        '
        'InputSql
        '
        Me.InputSql.Index = 0
        Me.InputSql.Text = "SQL入力"
        '
        'Menu_Delay
        '
        Me.Menu_Delay.Index = 1
        Me.Menu_Delay.Text = "アクセスディレイ設定"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 4
        Me.MenuItem6.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuVersion})
        Me.MenuItem6.Text = "バージョン"
        '
        'MenuVersion
        '
        Me.MenuVersion.Index = 0
        Me.MenuVersion.Text = "ベースアプリケーションのバージョン情報"
        '
        'DataGrid1
        '
        Me.DataGrid1.CaptionBackColor = System.Drawing.SystemColors.Window
        Me.DataGrid1.CaptionVisible = False
        Me.DataGrid1.DataMember = ""
        Me.DataGrid1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGrid1.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.DataGrid1.Location = New System.Drawing.Point(0, 42)
        Me.DataGrid1.Name = "DataGrid1"
        Me.DataGrid1.Size = New System.Drawing.Size(792, 509)
        Me.DataGrid1.TabIndex = 11
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(248, 8)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(136, 24)
        Me.Button1.TabIndex = 18
        Me.Button1.Text = "選択した項目で抽出"
        '
        'CheckBox1
        '
        Me.CheckBox1.Location = New System.Drawing.Point(520, 8)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(136, 24)
        Me.CheckBox1.TabIndex = 19
        Me.CheckBox1.Text = "リアルタイム表示更新"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(392, 8)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(104, 24)
        Me.Button2.TabIndex = 20
        Me.Button2.Text = "テーブル削除"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(65, 16)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "テーブル名："
        '
        'ComboBox1
        '
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.Location = New System.Drawing.Point(80, 8)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(160, 20)
        Me.ComboBox1.TabIndex = 22
        '
        'ToolBar1
        '
        Me.ToolBar1.DropDownArrows = True
        Me.ToolBar1.Location = New System.Drawing.Point(0, 0)
        Me.ToolBar1.Name = "ToolBar1"
        Me.ToolBar1.ShowToolTips = True
        Me.ToolBar1.Size = New System.Drawing.Size(792, 42)
        Me.ToolBar1.TabIndex = 23
        '
        'MainForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(792, 551)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.DataGrid1)
        Me.Controls.Add(Me.ToolBar1)
        Me.Menu = Me.MainMenu1
        Me.Name = "MainForm"
        Me.Text = "BT-Navigator ベースアプリケーション"
        CType(Me.DataGrid1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
