' Writes surgery release requests into PatReleaseDocReq as one unit: either every row is inserted
' and committed, or none is. Each row gets the next serial, read inside the same transaction just
' before its insert. Any field an item leaves empty is filled from _surgerydto, and a few fields
' then fall back to session values or fixed defaults.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class SurgeryRequestDAL

    ''' <summary>
    ''' Records surgery release requests in PatReleaseDocReq (the rows GetSurgeryRequsetStatus,
    ''' CancelSurgeryReleaseRequest and TheaterDAL.GetPendingReleaseRequest read), one per item of
    ''' _ListSurgery, or one for _surgerydto alone when the list is empty. An item's empty fields
    ''' take the values of _surgerydto. Each row gets the next PDC_SLNO (set on the item) and
    ''' status REQ unless one is given. One transaction; False after rollback and logging.
    ''' </summary>
    Public Function SaveSurgeryReleaseRequest(ByVal _surgerydto As SurgeryReleaseRequestDTO, ByVal _ListSurgery As List(Of SurgeryReleaseRequestDTO)) As Boolean
        Dim _AppSettings As New AppSettings
        Dim Tran As OleDbTransaction = Nothing
        Dim Conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sqL As String = ""
        ' Returns a unless it is Nothing or empty, then b, then "", so no parameter below is ever
        ' Nothing; for example, pick("", Nothing) gives "".
        Dim pick = Function(a As String, b As String) If(String.IsNullOrEmpty(a), If(b, ""), a)
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            Tran = Conn.BeginTransaction
            cmd.Transaction = Tran
            Dim rows As New List(Of SurgeryReleaseRequestDTO)
            If _ListSurgery IsNot Nothing Then rows.AddRange(_ListSurgery)
            ' _surgerydto is still read for every row's fallbacks below, so it must be set even
            ' when the list has items.
            If rows.Count = 0 Then rows.Add(_surgerydto)
            For Each req As SurgeryReleaseRequestDTO In rows
                cmd.Parameters.Clear()
                ' The serial is read again for each row after the previous insert in the same
                ' transaction, so with a current maximum of 41 two items get 42 and 43; TO_NUMBER
                ' makes MAX follow numeric rather than text order.
                cmd.CommandText = "SELECT NVL(MAX(TO_NUMBER(PDC_SLNO)),0)+1 FROM PatReleaseDocReq"
                ' The number is written back to the item, so the caller can see which serial each
                ' request received.
                req.pdcSlno = Convert.ToString(cmd.ExecuteScalar())
                sqL = "INSERT INTO PatReleaseDocReq (PDC_SLNO,PDD_REQDATE,PDD_EDDATE,PDC_REQDOCODE,PT_NO,IP_NO,TH_CODE,OT_CODE,TB_SLNO,MH_CODE,PDC_STATUS,"
                ' PDD_EDDATE is stamped by the database, so 15 placeholders remain, and the
                ' AddWithValue calls below must keep exactly this column order because OleDb binds
                ' "?" by position.
                sqL = sqL & "PDC_REQUSCODE,PDC_DIRECTSHIFT,RM_SLNO,BMC_SLNO,DO_CODE) VALUES (?,?,SYSDATE,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                cmd.CommandText = sqL
                cmd.Parameters.AddWithValue("?", req.pdcSlno)
                ' Date.MinValue means unset here: the item's date is used first, then the
                ' header's, then the current time.
                cmd.Parameters.AddWithValue("?", If(req.reqDate <> Date.MinValue, req.reqDate, If(_surgerydto.reqDate <> Date.MinValue, _surgerydto.reqDate, Now)))
                cmd.Parameters.AddWithValue("?", pick(req.reqDocode, _surgerydto.reqDocode))
                cmd.Parameters.AddWithValue("?", pick(req.ptNo, _surgerydto.ptNo))
                cmd.Parameters.AddWithValue("?", pick(req.ipNo, _surgerydto.ipNo))
                cmd.Parameters.AddWithValue("?", pick(req.thCode, _surgerydto.thCode))
                cmd.Parameters.AddWithValue("?", pick(req.otCode, _surgerydto.otCode))
                cmd.Parameters.AddWithValue("?", pick(req.tbSlNo, _surgerydto.tbSlNo))
                ' Nested picks give three levels, in order: the item, the header, then the session
                ' hospital code.
                cmd.Parameters.AddWithValue("?", pick(req.mhCode, pick(_surgerydto.mhCode, Convert.ToString(HttpContext.Current.Session("HoCode")))))
                cmd.Parameters.AddWithValue("?", pick(req.pdcStatus, pick(_surgerydto.pdcStatus, "REQ")))
                cmd.Parameters.AddWithValue("?", pick(req.reqUserCode, pick(_surgerydto.reqUserCode, Convert.ToString(HttpContext.Current.Session("UserCode")))))
                cmd.Parameters.AddWithValue("?", pick(req.directShift, _surgerydto.directShift))
                cmd.Parameters.AddWithValue("?", pick(req.rmSlo, _surgerydto.rmSlo))
                cmd.Parameters.AddWithValue("?", pick(req.bmcSlno, _surgerydto.bmcSlno))
                cmd.Parameters.AddWithValue("?", pick(req.docode, _surgerydto.docode))
                cmd.ExecuteNonQuery()
            Next
            Tran.Commit()
            Conn.Close()
            SaveSurgeryReleaseRequest = True
        Catch ex As Exception
            ' Tran is still Nothing if the failure came before BeginTransaction; otherwise the
            ' rollback undoes every row inserted in this call.
            If Tran IsNot Nothing Then Tran.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : SaveSurgeryReleaseRequest , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            SaveSurgeryReleaseRequest = False
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
End Class
