' Runs queued requests one at a time on a background thread. AddRequest appends to a shared list
' and signals an event; the worker takes the oldest entry under the list's SyncRoot, flags that IP
' busy on the form while it runs, then waits for the next signal. Cancel drops an entry not yet
' taken, and Quit stops and joins the worker.
Imports System
Imports System.Threading
Imports System.Collections
Imports btnaviReqHandler

Public Class ThreadControl
    Private mainForm_ As MainForm
    Private reqQueue_ As ArrayList
    Private thread_ As Thread
    Private waitObj_ As AutoResetEvent
    Private runFlg_ As Boolean

    Public Sub New(ByRef mainFm As MainForm)
        mainForm_ = mainFm
        reqQueue_ = New ArrayList
        thread_ = New Thread(AddressOf ThreadMain)
        waitObj_ = New AutoResetEvent(False)
        runFlg_ = True
        thread_.IsBackground = True

        thread_.Start()
    End Sub

    Public Sub Quit()
        runFlg_ = False
        ' Wakes the timed wait so Join returns without the 10-second delay, after any running
        ' request finishes.
        waitObj_.Set()
        thread_.Join()
    End Sub

    <CLSCompliant(False)>
    Public Sub AddRequest(ByVal ip As String, ByVal seq As UInteger, ByRef handy As BTHandy2)
        Dim req As Request = New Request(ip, seq, handy, mainForm_)
        Dim syncArray As ArrayList
        ' The wrapper locks the same SyncRoot as Cancel and ThreadMain.
        syncArray = ArrayList.Synchronized(reqQueue_)
        syncArray.Add(req)
        waitObj_.Set()
    End Sub

    <CLSCompliant(False)>
    Public Sub AddResult(ByVal ip As String, ByVal seq As UInteger, ByVal result As String)
        RemoteAccess.ErrorLog(ip & "の処理結果(" & seq.ToString() & "):" & result)
    End Sub

    <CLSCompliant(False)>
    Public Sub Cancel(ByVal ip As String, ByVal seq As UInteger)
        SyncLock reqQueue_.SyncRoot
            Dim req As Request
            Dim r As Boolean
            For Each req In reqQueue_
                r = (req.Ip = ip) And (req.SeqNo.Equals(seq))
                If (r) Then
                    reqQueue_.Remove(req)
                    ' Stopping here matters, since continuing the For Each after Remove would
                    ' fail.
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

    Private Sub ThreadMain()
        While (runFlg_)
            Dim req As Request
            If (reqQueue_.Count > 0) Then
                SyncLock reqQueue_.SyncRoot
                    Try
                        req = CType(reqQueue_(0), Request)
                        reqQueue_.RemoveAt(0)
                    Catch
                        Continue While
                    End Try
                End SyncLock

                mainForm_.UpdateStatusDlg(req.Ip, True)
                req.DoAction()
                mainForm_.UpdateStatusDlg(req.Ip, False)
            End If
            ' One request runs per pass, so any others queued wait for another signal or this
            ' timeout.
            waitObj_.WaitOne(10000, False)
        End While
    End Sub
End Class
