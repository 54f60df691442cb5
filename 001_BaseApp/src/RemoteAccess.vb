Option Explicit On 

Imports System.Diagnostics
Imports System.IO
Imports btnaviReqHandler

Class RemoteAccess
    ''' <summary>
    ''' Opens a database connection and performs the operation chosen by Handy.requestID against the
    ''' database or the file system. It writes a result code into Handy.Response: 0 or a
    ''' non-negative helper value on success, -1100 on failure. It then closes the connection and
    ''' sends the response only if Handy is still valid. Ip is used only in the cancellation log
    ''' line; file and select-into-file work uses Handy.Ip.
    ''' </summary>
    Public Sub RequestArrival(ByVal Ip As String, ByRef Handy As BTHandy2)
        Dim access As AccessDB
        Dim sql As String = String.Empty
        Dim i As Integer
        Dim fp As Int16
        Dim pos As Long
        Dim pcname As String
        Dim databin() As Byte
        Dim rc As Integer

        Dim bthandyreq_db As BTRequestDB2
        Dim bthandyreq_file As BTRequestFile2
        Dim bthandyresp_db As BTResponseDB2
        Dim bthandyresp_file As BTResponseFile2
        Dim Res As Boolean
        access = New AccessDB
        access.InitDB()
        Select Case Handy.requestID
            Case RequestID.REQID_DB_INSERT
                bthandyreq_db = CType(Handy.Request, BTRequestDB2)
                bthandyresp_db = CType(Handy.Response, BTResponseDB2)
                Try
                    ' If MakeSql_Insert or Exec_insert throws, the exception goes to debug output
                    ' and execution falls through the End Try to CreateTable, the same place a
                    ' False insert result jumps to.
                    sql = access.MakeSql_Insert(bthandyreq_db.TableName, bthandyreq_db.NewValues)
                    If sql = "" Then
                        bthandyresp_db.Result = -1100
                        Exit Select
                    End If
                    Res = access.Exec_insert(sql)
                    If Res = False Then
                        GoTo CreateTable
                    End If
                    Handy.Response.Result = 0
                    Exit Select
                Catch x As Exception
                    Debug.WriteLine(x.ToString)
                End Try
' Treats a failed insert as a missing table: it creates the table from the same name/value set and
' retries the same SQL once. For example, a False first insert, a True CreateTable and a True
' retry give Result 0. A failed create or retry gives -1100.
CreateTable:
                Res = access.CreateTable(bthandyreq_db.TableName, bthandyreq_db.NewValues)
                If Res = False Then
                    Handy.Response.Result = -1100
                    Exit Select
                End If
                Res = access.Exec_insert(sql)
                If Res = True Then
                    Handy.Response.Result = 0
                Else
                    Handy.Response.Result = -1100
                End If
            Case RequestID.REQID_DB_SELECT
                bthandyreq_db = CType(Handy.Request, BTRequestDB2)
                bthandyresp_db = CType(Handy.Response, BTResponseDB2)
                ' When Option(1) begins with "extract", the plain select into ResultValues becomes
                ' an extract into a separate table. Mid from position 9 skips the seven letters
                ' plus one separator, so "extract_01" gives suffix "01" and the target name
                ' TableName_01.
                If Left(Handy.Request.Option(1), 7) <> "extract" Then
                    sql = access.MakeSql_Select(bthandyreq_db.TableName, bthandyreq_db.KeyValues, bthandyreq_db.NewValues)
                    If sql = "" Then
                        Handy.Response.Result = -1100
                        Exit Select
                    End If
                    ' A negative rc from the helper maps to -1100; otherwise rc itself becomes the
                    ' result.
                    rc = access.Exec_select(sql, bthandyreq_db.NewValues, bthandyresp_db.ResultValues)
                    If rc < 0 Then
                        Handy.Response.Result = -1100
                        Exit Select
                    Else
                        Handy.Response.Result = rc
                        Exit Select
                    End If
                Else
                    Dim suffix As String = Mid(Handy.Request.Option(1), 9)
                    sql = access.MakeSql_Select(bthandyreq_db.TableName, bthandyreq_db.KeyValues, bthandyreq_db.NewValues, bthandyreq_db.TableName + "_" + suffix)
                    If sql = "" Then
                        Handy.Response.Result = -1100
                        Exit Select
                    End If
                    rc = access.Exec_Extract(sql, bthandyreq_db.TableName, suffix)
                    If rc < 0 Then
                        Handy.Response.Result = -1100
                        Exit Select
                    Else
                        Handy.Response.Result = rc
                        Exit Select
                    End If
                End If
            Case RequestID.REQID_DB_SELECT_INTO_FILE
                bthandyreq_db = CType(Handy.Request, BTRequestDB2)
                bthandyresp_db = CType(Handy.Response, BTResponseDB2)
                sql = access.MakeSql_Select(bthandyreq_db.TableName, bthandyreq_db.KeyValues, bthandyreq_db.NewValues)
                If sql = "" Then
                    Handy.Response.Result = -1100
                    Exit Select
                End If
                ' Output goes to Handy.Ip. A negative rc triggers one rebuild of the SQL with the
                ' fifth MakeSql_Select argument set to False, followed by a second attempt. Only
                ' if that attempt is also negative does the result become -1100.
                rc = access.Exec_selectintofile(sql, Handy.Ip, bthandyresp_db.ResultValues)
                If rc < 0 Then
                    sql = access.MakeSql_Select(bthandyreq_db.TableName, bthandyreq_db.KeyValues, bthandyreq_db.NewValues, , False)
                    If sql = "" Then
                        Handy.Response.Result = -1100
                        Exit Select
                    End If
                    rc = access.Exec_selectintofile(sql, Handy.Ip, bthandyresp_db.ResultValues)
                    If rc < 0 Then
                        Handy.Response.Result = -1100
                        Exit Select
                    Else
                        Handy.Response.Result = rc
                        Exit Select
                    End If
                Else
                    Handy.Response.Result = rc
                    Exit Select
                End If
            Case RequestID.REQID_DB_SQLDIRECT
                bthandyreq_db = CType(Handy.Request, BTRequestDB2)
                bthandyresp_db = CType(Handy.Response, BTResponseDB2)
                ' Runs the client-supplied SQL text as given, with no building step and no retry.
                rc = access.Exec_selectintofile(bthandyreq_db.Sql, Handy.Ip, bthandyresp_db.ResultValues)
                If rc < 0 Then
                    Handy.Response.Result = -1100
                    Exit Select
                Else
                    Handy.Response.Result = rc
                End If
            Case RequestID.REQID_DB_DELETE
                bthandyreq_db = CType(Handy.Request, BTRequestDB2)
                bthandyresp_db = CType(Handy.Response, BTResponseDB2)
                ' Delete and update build a select from the key values only, passing Nothing in
                ' place of NewValues, and hand it to the executor with the table name. Each has
                ' the same single retry with the fifth argument set to False.
                sql = access.MakeSql_Select(bthandyreq_db.TableName, bthandyreq_db.KeyValues, Nothing)
                If sql = "" Then
                    Handy.Response.Result = -1100
                    Exit Select
                End If
                rc = access.Exec_delete(sql, bthandyreq_db.TableName)
                If rc < 0 Then
                    sql = access.MakeSql_Select(bthandyreq_db.TableName, bthandyreq_db.KeyValues, Nothing, , False)
                    If sql = "" Then
                        Handy.Response.Result = -1100
                        Exit Select
                    End If
                    rc = access.Exec_delete(sql, bthandyreq_db.TableName)
                    If rc < 0 Then
                        Handy.Response.Result = -1100
                    Else
                        Handy.Response.Result = rc
                    End If
                Else
                    Handy.Response.Result = rc
                End If

            Case RequestID.REQID_DB_UPDATE
                bthandyreq_db = CType(Handy.Request, BTRequestDB2)
                bthandyresp_db = CType(Handy.Response, BTResponseDB2)
                sql = access.MakeSql_Select(bthandyreq_db.TableName, bthandyreq_db.KeyValues, Nothing)
                If sql = "" Then
                    Handy.Response.Result = -1100
                    Exit Select
                End If
                rc = access.Exec_update(sql, bthandyreq_db.NewValues, bthandyreq_db.TableName)
                If rc < 0 Then
                    sql = access.MakeSql_Select(bthandyreq_db.TableName, bthandyreq_db.KeyValues, Nothing, , False)
                    If sql = "" Then
                        Handy.Response.Result = -1100
                        Exit Select
                    End If
                    rc = access.Exec_update(sql, bthandyreq_db.NewValues, bthandyreq_db.TableName)
                    If rc < 0 Then
                        Handy.Response.Result = -1100
                        Exit Select
                    End If
                    Handy.Response.Result = rc
                Else
                    Handy.Response.Result = rc
                End If

            Case RequestID.REQID_DB_COUNT
                bthandyreq_db = CType(Handy.Request, BTRequestDB2)
                bthandyresp_db = CType(Handy.Response, BTResponseDB2)
                sql = access.MakeSql_SelectCount(bthandyreq_db.TableName, bthandyreq_db.KeyValues)
                If sql = "" Then
                    Handy.Response.Result = -1100
                    Exit Select
                End If
                ' The non-negative return from Exec_selectcount becomes the result directly.
                rc = access.Exec_selectcount(sql)
                If rc < 0 Then
                    Handy.Response.Result = -1100
                Else
                    Handy.Response.Result = rc
                End If

            Case RequestID.REQID_F_READ
                bthandyreq_file = CType(Handy.Request, BTRequestFile2)
                bthandyresp_file = CType(Handy.Response, BTResponseFile2)
                Try
                    ' A zero-length read succeeds at once without opening the file. It returns Pos
                    ' and Size 0 and a two-byte placeholder, since ReDim databin(1) makes indexes
                    ' 0 and 1. Otherwise the buffer is sized to exactly the requested byte count.
                    If bthandyreq_file.Size = 0 Then
                        bthandyresp_file.Result = 0
                        bthandyresp_file.Pos = 0
                        bthandyresp_file.Size = 0
                        ReDim databin(1)
                        bthandyresp_file.DataBinary = databin
                        Exit Select
                    Else
                        ReDim databin(bthandyreq_file.Size - 1)
                    End If
                    ' Directory and Filename are joined with no separator added, so Directory must
                    ' end with one.
                    pcname = bthandyreq_file.Directory + bthandyreq_file.Filename
                    pos = bthandyreq_file.Position
                    fp = CType(FreeFile(), Int16)
                    FileOpen(fp, pcname, OpenMode.Binary, OpenAccess.Read)
                    ' FileGet positions are 1-based, so the zero-based Position is shifted by one.
                    ' For example, Position 100 and Size 50 request bytes 100 to 149 and return
                    ' Pos 150 for the next chunk.
                    FileGet(fp, databin, pos + 1)
                    FileClose(fp)
                    bthandyresp_file.Result = 0
                    bthandyresp_file.Pos = bthandyreq_file.Position + bthandyreq_file.Size
                    bthandyresp_file.Size = bthandyreq_file.Size
                    bthandyresp_file.DataBinary = databin
                Catch x As Exception
                    ' Any open or read error closes the handle and returns -1100 with the two-byte
                    ' placeholder.
                    FileClose(fp)
                    ReDim databin(1)
                    bthandyresp_file.DataBinary = databin
                    bthandyresp_file.Result = -1100
                End Try
            Case RequestID.REQID_F_WRITE
                bthandyreq_file = CType(Handy.Request, BTRequestFile2)
                bthandyresp_file = CType(Handy.Response, BTResponseFile2)
                ' The two-byte placeholder is set before the Try, so both success and failure
                ' return it.
                ReDim databin(1)
                bthandyresp_file.DataBinary = databin
                Try
                    pcname = bthandyreq_file.Directory + bthandyreq_file.Filename
                    ' The payload arrives as an untyped Array and is copied element by element
                    ' into a Byte array for FilePut.
                    Dim srcbin As Array = bthandyreq_file.Databinary
                    Dim hc((srcbin.Length - 1)) As Byte
                    For i = 0 To srcbin.Length - 1
                        hc(i) = CType(srcbin(i), Byte)
                    Next

                    fp = CType(FreeFile(), Int16)
                    ' Picks the zero-based write offset. WriteFilePosKeep uses the requested
                    ' Position. WriteFileAdd uses the current length, or 0 if FileLen throws, for
                    ' example when the file is absent. WriteFileCreated deletes any existing file
                    ' and starts at 0. Any other mode leaves pos at its initial 0. A negative
                    ' Position throws into the Catch for the first and third modes.
                    Select Case bthandyreq_file.Mode
                        Case UpDown_ModeCode.WriteFilePosKeep
                            '続きから開始
                            If bthandyreq_file.Position < 0 Then Throw New Exception("minus pos")
                            pos = bthandyreq_file.Position
                        Case UpDown_ModeCode.WriteFileAdd
                            '継ぎ足し
                            Try
                                pos = FileLen(pcname)
                            Catch
                                pos = 0
                            End Try
                        Case UpDown_ModeCode.WriteFileCreated
                            '新規ファイル作成
                            If bthandyreq_file.Position < 0 Then Throw New Exception("minus pos")
                            If File.Exists(pcname) Then
                                Kill(pcname)
                            End If
                            pos = 0
                    End Select
                    ' Binary mode creates a missing file and overwrites bytes in place from pos+1
                    ' without truncating, so any bytes past the written range stay in the file.
                    FileOpen(fp, pcname, OpenMode.Binary)
                    FilePut(fp, hc, pos + 1)
                    FileClose(fp)
                    bthandyresp_file.Result = 0
                    ' Size is the element count of hc, and Pos is the offset just after the last
                    ' byte written. For example, pos 200 with 64 bytes gives Size 64 and Pos 264.
                    ' A payload over 32767 bytes makes the Int16 conversion throw into the Catch
                    ' after the file has already been written.
                    bthandyresp_file.Size = CType(UBound(hc) - LBound(hc) + 1, Int16)
                    bthandyresp_file.Pos = CType((pos + bthandyresp_file.Size), Integer)
                Catch x As Exception
                    FileClose(fp)
                    ' Only Result is set here; Size and Pos keep whatever the response already
                    ' held.
                    Handy.Response.Result = -1100
                End Try

            Case RequestID.REQID_DB_FIN
                ' When Option(1) begins with "drop", its last 12 characters go to
                ' Exec_DropExtract; any other finish reports 0.
                If Left(Handy.Request.Option(1), 4) = "drop" Then
                    rc = access.Exec_DropExtract(Right(Handy.Request.Option(1), 12))
                    If rc < 0 Then
                        Handy.Response.Result = -1100
                        Exit Select
                    Else
                        Handy.Response.Result = rc
                        Exit Select
                    End If
                Else
                    Handy.Response.Result = 0
                End If
            Case RequestID.REQID_INFO
                Handy.Response.Result = 0
            Case RequestID.REQID_SECUCHECK
                Handy.Response.Result = 0
            Case RequestID.REQID_DLGCHECK
                Handy.Response.Result = 0
            ' These two request kinds assign no Result here.
            Case RequestID.REQID_BROADCAST
            Case RequestID.REQID_BCASTRPCGTWY
            Case RequestID.REQID_IPLIST
                Handy.Response.Result = 0
            Case RequestID.REQID_CREATE
                Handy.Response.Result = 0
            Case RequestID.REQID_IP2COMLIST
                Handy.Response.Result = 0
            ' An unknown request ID shows a modal message box on this thread and assigns no
            ' Result; the method continues only after the box is closed.
            Case Else
                MsgBox("想定しないイベントが発生しました")
        End Select
        ' Every Exit Select lands here, so on each path that does not throw, the connection is
        ' closed before the response is decided.
        access.ExitDB()
        'if Handy's seq has not value,do not send response
        If Handy.IsValid() Then
            Handy.SendResponse()
        Else
            ErrorLog(Ip + "の要求がキャンセルされました(2)" + Handy.SeqNo.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Appends a timestamped line to BTNaviBaseApp.log in the current directory, encoded in code
    ''' page 932 (Shift_JIS). The file is opened and closed on every call.
    ''' </summary>
    Public Shared Sub ErrorLog(ByVal errstr As String)
        Dim sw As New StreamWriter("BTNaviBaseApp.log", True, _
         System.Text.Encoding.GetEncoding(932))
        sw.WriteLine(Now.ToString() + ":" + errstr)
        sw.Close()
    End Sub

End Class
