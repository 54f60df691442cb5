Partial Public Class InputSqlDlg
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' 入力されたSQL文
    ''' </summary>
    Public ReadOnly Property Sql() As String
        Get
            ' Returns the box's text as typed, neither trimmed nor checked, so an invalid
            ' statement fails only when it is run.
            Return TextBox1.Text
        End Get
    End Property

End Class
