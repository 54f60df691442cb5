''' <summary>
''' Holds one incoming request, made of the sender IP, its sequence number, the handler object and
''' the main form, and runs it. DoAction passes the handler to RemoteAccess.RequestArrival, which
''' fills in the response and sends it. After that, if the form's CheckBox1 is ticked and the
''' request was a table-changing kind, DoAction asks the form to redraw that table.
''' </summary>
Public Class Request
    Private ip_ As String
    Private seq_ As UInt32
    Private handy_ As btnaviReqHandler.BTHandy2
    Private mainForm_ As MainForm

    Public ReadOnly Property Ip() As String
        Get
            Return ip_
        End Get
    End Property
    <CLSCompliant(False)> Public ReadOnly Property SeqNo() As UInt32
        Get
            Return seq_
        End Get
    End Property

    <CLSCompliant(False)> _
    Public Sub New(ByVal ip As String, ByVal seq As UInt32, _
                   ByRef handy As btnaviReqHandler.BTHandy2, ByRef mainFm As MainForm)
        Me.ip_ = ip
        seq_ = seq
        Me.handy_ = handy
        mainForm_ = mainFm


    End Sub

    Public Sub DoAction()
        Dim r As New RemoteAccess
        r.RequestArrival(ip_, handy_)
        ' VB And/Or do not short-circuit, so Option(1) is read for every request kind. A redraw
        ' follows only inserts, deletes, updates, "extract" selects and "drop" finishes, and it
        ' runs after the response has been handled.
        If mainForm_.CheckBox1.Checked = True And _
            (handy_.requestID = btnaviReqHandler.RequestID.REQID_DB_INSERT Or _
            handy_.requestID = btnaviReqHandler.RequestID.REQID_DB_DELETE Or _
            handy_.requestID = btnaviReqHandler.RequestID.REQID_DB_UPDATE Or _
            (handy_.requestID = btnaviReqHandler.RequestID.REQID_DB_SELECT And _
            Left(handy_.Request.Option(1), 7) = "extract") Or _
            (handy_.requestID = btnaviReqHandler.RequestID.REQID_DB_FIN And _
            Left(handy_.Request.Option(1), 4) = "drop")) Then
            With CType(handy_.Request, btnaviReqHandler.BTRequestDB2)
                mainForm_.RedrawTable(.TableName)
            End With
        End If
    End Sub
End Class
