' Writes a return request header and all its item lines on one OleDb connection and transaction,
' drawing both identifiers before connecting and stamping them on every row so the header and its
' lines share one key.
Partial Public Class NSMedRefundReqDAL

    ''' <summary>
    ''' Saves a medicine return request (MRETREQMAST with its lines in MRETREQDETL), numbered by
    ''' GenMedReqSlno and GenMedReqno, open (no cancel, close or return serial) as GetItemWiseList
    ''' and LoadRefundList read it. One transaction; False after a logged failure.
    ''' </summary>
    Public Function SaveMedRefundReq(ByVal _MedDtoMast As Cylaza.Sysatro.CAS.Core.NSMedRefundReqMastDto, ByVal _mhcode As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim objConn As New OleDb.OleDbConnection
        Dim objComm As New OleDb.OleDbCommand
        Dim objTrans As OleDb.OleDbTransaction = Nothing
        Try
            ' Both numbers are drawn before the connection opens and outside the transaction, so a
            ' blank result aborts before any row is written.
            Dim sSlno As String = GenMedReqSlno(DateTime.Now.Year, _mhcode)
            Dim sReqNo As String = GenMedReqno(_mhcode)
            If sSlno = "" Or sReqNo = "" Then Throw New Exception("Failed to number the request.")
            objConn.ConnectionString = objAppSettings.GetConnectionString
            objConn.Open()
            objComm.Connection = objConn
            ' The command is bound to the transaction so every insert below commits or rolls back
            ' together.
            objTrans = objConn.BeginTransaction
            objComm.Transaction = objTrans
            With _MedDtoMast
                ' OleDb placeholders are positional, so the values must follow the column order;
                ' MRD_DATE comes from the database clock via SYSDATE, not from the application
                ' server.
                OPBillDAL.OpBillSql(objComm, "INSERT INTO MRETREQMAST (MRQ_SLNO, MRQ_NO, MRD_DATE, PT_NO, IP_NO, DO_CODE, US_CODE, OU_CODE, PH_CODE, BD_CODE, MRC_REQBY, MRN_NETAMT, MRC_REMARK, MRC_FINYEAR, MH_CODE) " &
                          "VALUES (?, ?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                          sSlno, sReqNo, .PT_NO, .IPNO, .DO_CODE, .US_CODE, .OU_CODE, .PH_CODE, .BD_CODE, .ReqBy, .NETAMT, .Remarks, GetFinYear().ToString, _mhcode).ExecuteNonQuery()
                ' An empty list saves a header with no lines, while a Nothing list throws and
                ' rolls the header back.
                For Each oItem As Cylaza.Sysatro.CAS.Core.NSMedRefundReqDto In .NsMedReqList
                    ' Appending "" turns Nothing into "", so a blank line OU_CODE falls back to
                    ' the header PH_CODE (Nothing with PH_CODE "P1" gives "P1"), and a blank
                    ' DO_CODE falls back to the header DO_CODE.
                    OPBillDAL.OpBillSql(objComm, "INSERT INTO MRETREQDETL (MRQ_SLNO, MRQ_NO, IT_CODE, BMC_SLNO, ITC_DOCTYPE, ITC_SLNO, ITC_DOCNO, ITD_DOCDT, ITC_BATCHNO, ITD_EXPDATE, ITN_MRP, ITC_MRPTYPE, " &
                              "ITC_PURTYPE, ITN_PRATE, ITN_STRIP, ITN_PACK, TX_CODE, TXN_SALPER, MRN_QTY, MRN_LOOSE, MRN_AMOUNT, MRN_QOH, MRN_LQOH, OU_CODE, DO_CODE) " &
                              "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                              sSlno, sReqNo, oItem.IT_CODE, oItem.BMC_SLNO, oItem.DOCTYPE, oItem.ITC_SLNO, oItem.DOCNO, oItem.DOCDT, oItem.BATCHNO, oItem.EXPDATE, oItem.MRP, oItem.MTYPE,
                              oItem.PTYPE, oItem.PRATE, oItem.STRIP, oItem.PACK, oItem.TX_CODE, oItem.SALEPER, oItem.ReqQty, oItem.ReqLse, oItem.MRNAMT, oItem.AVBQTY, oItem.AVBLSE,
                              IIf(oItem.OU_CODE & "" = "", .PH_CODE, oItem.OU_CODE), IIf(oItem.DO_CODE & "" = "", .DO_CODE, oItem.DO_CODE)).ExecuteNonQuery()
                Next
            End With
            ' True is returned only after the commit succeeds.
            objTrans.Commit()
            objConn.Close()
            Return True
        Catch ex As Exception
            ' objTrans stays Nothing when numbering or opening failed, so there is nothing to roll
            ' back.
            If objTrans IsNot Nothing Then objTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Runs on both the success and failure paths, releasing the command and connection.
            objComm.Dispose()
            objConn.Dispose()
        End Try
    End Function

End Class
