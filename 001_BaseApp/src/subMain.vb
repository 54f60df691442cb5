Imports System.Threading

Module subMain

    <STAThread()> _
    Sub Main()
        Dim createdNew As Boolean
        ' A named mutex requested already owned: createdNew is False when another instance holds
        ' it, and then only a message is shown.
        Dim m As Mutex = New Mutex(True, "MyMutex", createdNew)

        If createdNew Then
            'mutexへの参照がなくなるのを防ぐ
            'このようなコードがない場合、アプリケーションの実行中にMutexがゴミとして収集されてしまう
            'System.GC.KeepAlive(obj)を使うほうがよい
            GC.KeepAlive(m)

            '多重起動してない場合
            ChDrive(Left(Application.StartupPath, 1))
            ' Relative paths such as the log file resolve in the executable's folder.
            ChDir(Application.StartupPath)
            Dim fm As New MainForm
            Call fm.ShowDialog()

            ' Released only after the modal main form closes, so the single-instance lock is held
            ' for the whole run.
            m.ReleaseMutex()
        Else
            '多重起動している
            MsgBox("BTNaviBaseAppはすでに起動しています")
        End If

        '閉じる
        m.Close()
    End Sub

End Module
