Partial Public Class HelpDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The label shows the assembly's product name, then its version, for example BaseApp and
    ''' 1.0.0.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します。
        Label1.Text = Application.ProductName & vbCrLf & "バージョン " & Application.ProductVersion
    End Sub

End Class
