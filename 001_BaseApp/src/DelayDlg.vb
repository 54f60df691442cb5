Partial Public Class DelayDlg
    Inherits System.Windows.Forms.Form

    Public Sub New(ByRef mf As MainForm)
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    '表示時に現在の設定を反映
    Private Sub DelayDlg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Filled from AccessDB's shared settings on each load, so the dialog opens showing the
        ' delay last set by any code.
        CheckBox1.Checked = AccessDB.IsWaitTime
        NumericUpDown1.Value = AccessDB.WaitTime
    End Sub

    'ハンディからのDBアクセスごとの待ち時間を設定
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' CShort rounds the Decimal and throws above 32767. These values are shared, so every
        ' later terminal database access is slowed.
        AccessDB.WaitTime = CShort(NumericUpDown1.Value)
        AccessDB.IsWaitTime = CheckBox1.Checked
    End Sub

End Class
