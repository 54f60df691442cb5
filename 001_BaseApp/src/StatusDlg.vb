Partial Public Class StatusDlg
    Inherits System.Windows.Forms.Form

    Public Sub New(ByRef mf As MainForm)
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    Public Delegate Sub RedrawDelegate(ByVal ip As String, ByVal enable As Boolean)
    ''' <summary>
    ''' Finds the list row whose text equals ip, adding one if none matches, then sets its icon:
    ''' image 0 when enable is True, image 1 otherwise. RedrawDelegate matches this signature.
    ''' </summary>
    Public Sub Redraw(ByVal ip As String, ByVal enable As Boolean)
        Dim item As ListViewItem
        For Each item In ListView1.Items
            If item.Text = ip Then
                GoTo ItemFound
            End If
        Next
        item = ListView1.Items.Add(ip)
ItemFound:
        If enable = True Then
            item.ImageIndex = 0
        Else
            item.ImageIndex = 1
        End If
    End Sub

End Class
