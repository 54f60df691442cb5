' Stand-in for System.Threading.Mutex: Mono keeps a named mutex within one process, so a second
' start of the program would not see the first. Here a named mutex is an exclusive lock (flock)
' on a file of that name in the temporary folder, held until ReleaseMutex or the process ends.
' Compiled by BaseApp.vbproj; only the members the program calls.
Namespace Global.System.Threading

    Public Class Mutex
        Private Declare Function flock Lib "libc" (ByVal fd As Integer, ByVal operation As Integer) As Integer
        Private Const LOCK_EX As Integer = 2
        Private Const LOCK_NB As Integer = 4
        Private Const LOCK_UN As Integer = 8

        Private file_ As IO.FileStream

        Public Sub New(ByVal initiallyOwned As Boolean, ByVal name As String, ByRef createdNew As Boolean)
            file_ = New IO.FileStream(IO.Path.Combine(IO.Path.GetTempPath(), name & ".lock"), _
                                      IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            createdNew = flock(Handle(), LOCK_EX Or LOCK_NB) = 0
        End Sub

        Private Function Handle() As Integer
            Return file_.SafeFileHandle.DangerousGetHandle().ToInt32()
        End Function

        Public Sub ReleaseMutex()
            flock(Handle(), LOCK_UN)
        End Sub

        Public Sub Close()
            file_.Close()
        End Sub
    End Class

End Namespace
