' Writes an inpatient consultation's investigation orders and their requests through one OleDb
' connection and transaction, which IPConsultDAL.Save, InvestigationDAL.SaveInvRow and every
' OPBillDAL.OpBillSql statement share. The list is walked twice. The first pass writes or deletes
' each order row and clears request lines left by removed items. The second pass, only for kept
' items without a request serial, re-times their rows and creates request masters and details. A
' failure inside the transaction rolls everything back, is logged, and is rethrown.
Partial Public Class IpInvestigationDAL

    ''' <summary>
    ''' Saves an inpatient consultation's orders in one transaction. With VonSlno set they go to the
    ''' verbal order (IPPATIENTINVGST_VERBALORDER, no requests until it is approved); otherwise the
    ''' consultation is saved when it has no key yet, the listed items are written to
    ''' IPPATIENTINVGST (keyed by OPN_KEY, PD_CODE and VisitOrder, stored ones updated in place) and, with bSendRequest, each new item gets
    ''' a request line (PATPROCDREQMST/DET, or INSPROCREQMST/DETL where approval is required) under
    ''' one master per approval need, due date, outlet and type. A current request carries the
    ''' order's own time, a future one its due day and the order day, as LoadIpInvestigations reads
    ''' them back. Returns True or throws.
    ''' </summary>
    Public Function Save(ByVal _IPinvDtoList As List(Of Core.IpInvestigationDTO), ByVal _IpConsultDto As Core.IPConsultDto, ByVal bSendRequest As Boolean, ByVal Comment As String,
                         Optional ByVal PageFrom As String = "", Optional ByVal VonSlno As Long = 0, Optional ByVal _IpverbalDto As Core.IPVerbalOrderDto = Nothing) As Boolean
        Dim objAppSettings As New AppSettings()
        Dim oConn As New OleDb.OleDbConnection()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim oTrans As OleDb.OleDbTransaction = Nothing
        ' Both session values are read through HttpContext, so a web request must be in progress.
        ' Appending "" turns a missing value into an empty string.
        Dim sHoCode As String = System.Web.HttpContext.Current.Session("HoCode") & ""
        Dim sUser As String = System.Web.HttpContext.Current.Session("UserCode") & ""
        Dim sPriority As String = _IpConsultDto.Priority & ""
        ' Only a positive VonSlno selects verbal mode; zero or a negative value saves a normal
        ' consultation.
        Dim bVerbal As Boolean = VonSlno > 0
        Dim sTable As String, sKey As String, sPrevKey As String = "", sSlno As String = "", sOutlet As String
        Dim dNow As DateTime
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction()
            oCmd.Transaction = oTrans
            If Not bVerbal AndAlso _IpConsultDto.OpnKey = 0 Then
                ' The consultation is saved on the same connection and transaction, and the
                ' returned DTO supplies the OpnKey that keys every row below.
                _IpConsultDto = New IPConsultDAL().Save(_IpConsultDto, oConn, oTrans)
            End If
            ' One server time, to the second, is both the orders' time and their requests' date.
            dNow = CDate(OPBillDAL.OpBillSql(oCmd, "select sysdate from dual").ExecuteScalar())
            ' Removing the sub-second ticks truncates the time, so 10:15:30.678 becomes
            ' 10:15:30.000.
            dNow = New DateTime(dNow.Ticks - dNow.Ticks Mod TimeSpan.TicksPerSecond)
            sOutlet = OPBillDAL.OpBillSql(oCmd, "select CPC_OUCODE from " & sClinicalUser & "clinicalparam where MH_CODE = ?", sHoCode).ExecuteScalar() & ""
            ' If the clinical parameter has no outlet, the outlet described as 'CLINICAL' is used;
            ' if neither exists, sOutlet stays empty.
            If sOutlet = "" Then sOutlet = OPBillDAL.OpBillSql(oCmd, "select ou_code from outlet where ouc_desc = 'CLINICAL'").ExecuteScalar() & ""
            sTable = sClinicalUser & IIf(bVerbal, "IPPATIENTINVGST_VERBALORDER", "IPPATIENTINVGST")
            For Each oInv As Core.IpInvestigationDTO In _IPinvDtoList
                ' A stored order is updated in place, keeping its order time (VSD_DATE), which its
                ' request lines are matched on; a removed one is deleted.
                Dim aKeyCols() As String = {IIf(bVerbal, "VON_SLNO", "OPN_KEY"), "PD_CODE", "VSN_ORDER"}
                ' In verbal mode the first key column is VON_SLNO and takes VonSlno; otherwise it
                ' is OPN_KEY with the consultation key.
                Dim aKeyVals() As Object = {IIf(bVerbal, VonSlno, _IpConsultDto.OpnKey), oInv.ProcedureCode, oInv.VisitOrder}
                If oInv.Removed Then
                    ' String.Join yields "VON_SLNO = ? and PD_CODE = ? and VSN_ORDER = ?" (or
                    ' OPN_KEY first), matching aKeyVals in order.
                    OPBillDAL.OpBillSql(oCmd, "delete from " & sTable & " where " & String.Join(" = ? and ", aKeyCols) & " = ?", aKeyVals).ExecuteNonQuery()
                Else
                    ' An item without Outletcode1 gets the clinical outlet. Any approval flag
                    ' other than "Y" is stored as "N". A missing due date is stored as NULL, and
                    ' any other due date keeps only its date part.
                    InvestigationDAL.SaveInvRow(oCmd, sTable, aKeyCols, aKeyVals,
                                                New String() {IIf(bVerbal, "IP_NO", "VSC_SLNO"), "PT_NO", "OU_CODE", "RATE", "DO_CODE", "OUCODE1", "RC_CODE", "SC_CODE", "INS_SLNO", "REMARKS", "SC_APPROVALREQ",
                                                              "PROCNAME", "FUTURE_DATE", "US_CODE", "IPC_PRIORITY"},
                                                New Object() {_IpConsultDto.VisitSlNo, _IpConsultDto.PatientNo, If(oInv.Outletcode1 <> "", oInv.Outletcode1, sOutlet), oInv.Rate, _IpConsultDto.DoctorCode, oInv.OutletCode,
                                                              oInv.RoomCode, oInv.Schemecode, oInv.InsuranceSlno, oInv.Remarks, IIf(oInv.ApprovalReq = "Y", "Y", "N"), oInv.ProcedureName,
                                                              IIf(oInv.FutureReqDate = Nothing, DBNull.Value, oInv.FutureReqDate.Date), sUser, oInv.ProcdPriority},
                                                New String() {"VSD_DATE"}, New Object() {dNow})
                End If
                ' PRSlno does not say which request family holds the lines, so both are cleared.
                ' Each master is deleted only once no detail lines remain under it.
                If oInv.Removed AndAlso oInv.PRSlno <> "" Then
                    OPBillDAL.OpBillSql(oCmd, "delete from patprocdreqdet where PR_SLNO = ? and PD_CODE = ?", oInv.PRSlno, oInv.ProcedureCode).ExecuteNonQuery()
                    OPBillDAL.OpBillSql(oCmd, "delete from patprocdreqmst where PR_SLNO = ? and not exists (select 1 from patprocdreqdet where patprocdreqdet.PR_SLNO = patprocdreqmst.PR_SLNO)", oInv.PRSlno).ExecuteNonQuery()
                    OPBillDAL.OpBillSql(oCmd, "delete from insprocreqdetl where INC_SLNO = ? and PD_CODE = ?", oInv.PRSlno, oInv.ProcedureCode).ExecuteNonQuery()
                    OPBillDAL.OpBillSql(oCmd, "delete from insprocreqmst where INC_SLNO = ? and not exists (select 1 from insprocreqdetl where insprocreqdetl.INC_SLNO = insprocreqmst.INC_SLNO)", oInv.PRSlno).ExecuteNonQuery()
                End If
            Next
            If bSendRequest And Not bVerbal Then
                ' The sort follows the same fields as sKey, so items sharing a key are adjacent
                ' and the key-change test below opens one master per group.
                For Each oInv As Core.IpInvestigationDTO In (From I In _IPinvDtoList Where Not I.Removed And I.PRSlno & "" = "" Order By I.ApprovalReq, I.FutureReqDate, I.OutletCode, I.ProcedureName Select I)
                    Dim bFuture As Boolean = oInv.FutureReqDate <> Nothing
                    ' The order takes the request's time, which LoadIpInvestigations matches them on.
                    OPBillDAL.OpBillSql(oCmd, "update " & sTable & " set VSD_DATE = ? where OPN_KEY = ? and PD_CODE = ? and VSN_ORDER = ?", dNow, _IpConsultDto.OpnKey, oInv.ProcedureCode, oInv.VisitOrder).ExecuteNonQuery()
                    ' A missing due date is Date.MinValue with 0 ticks, giving a key such as
                    ' "N|0|L01|CBC". Differing procedure names therefore start separate masters.
                    sKey = oInv.ApprovalReq & "|" & oInv.FutureReqDate.Date.Ticks & "|" & oInv.OutletCode & "|" & oInv.ProcedureName
                    If sKey <> sPrevKey Then
                        ' The generator is picked by approval need and called with the year string
                        ' and HoCode. NVL maps a null result to 0.
                        sSlno = OPBillDAL.OpBillSql(oCmd, "select NVL(" & IIf(oInv.ApprovalReq = "Y", "gen_ins_proc_req_slno", "gen_procd_req_slno") & "(?, ?),0) from dual", dNow.Year.ToString, sHoCode).ExecuteScalar() & ""
                        ' The fallback serial is the year followed by "000001".
                        If sSlno = "" OrElse sSlno = "0" Then sSlno = dNow.Year & "000001"
                        If oInv.ApprovalReq = "Y" Then
                            OPBillDAL.OpBillSql(oCmd, "insert into insprocreqmst(INC_SLNO, INS_SLNO, PT_NO, INS_DATE, IND_ORDERED_DATE, OU_CODE, DO_CODE, INS_PRIORITY, US_CODE, INC_CLOSE, INC_MHCODE, IP_NO) values(?,?,?,?,?,?,?,?,?,'N',?,?)",
                                     sSlno, _IpConsultDto.InsuranceNo, _IpConsultDto.PatientNo, IIf(bFuture, oInv.FutureReqDate.Date, dNow), IIf(bFuture, dNow.Date, DBNull.Value), sOutlet,
                                     _IpConsultDto.DoctorCode, sPriority, sUser, sHoCode, _IpConsultDto.VisitSlNo).ExecuteNonQuery()
                        Else
                            OPBillDAL.OpBillSql(oCmd, "insert into patprocdreqmst(PR_SLNO, IP_NO, PRD_DATE, PRD_ORDERED_DATE, OU_CODE, DO_CODE, PT_NO, LB_CODE, US_CODE, PRC_PRIORITY, PRC_MHCODE) values(?,?,?,?,?,?,?,?,?,?,?)",
                                     sSlno, _IpConsultDto.VisitSlNo, IIf(bFuture, oInv.FutureReqDate.Date, dNow), IIf(bFuture, dNow.Date, DBNull.Value), sOutlet, _IpConsultDto.DoctorCode,
                                     _IpConsultDto.PatientNo, oInv.OutletCode, sUser, sPriority, sHoCode).ExecuteNonQuery()
                        End If
                        ' Later items with the same key reuse sSlno and add detail lines under the
                        ' master just inserted.
                        sPrevKey = sKey
                    End If
                    If oInv.ApprovalReq = "Y" Then
                        ' A non-empty Comment replaces every item's own remarks. Quantity is fixed
                        ' at 1, and the visit order becomes the item serial.
                        OPBillDAL.OpBillSql(oCmd, "insert into insprocreqdetl(INC_SLNO, PD_CODE, PRN_QTY, LB_CODE, REMARKS, IDC_MHCODE, PRN_ITEMSLNO) values(?,?,1,?,?,?,?)",
                                 sSlno, oInv.ProcedureCode, oInv.OutletCode, If(Comment <> "", Comment, oInv.Remarks), sHoCode, oInv.VisitOrder).ExecuteNonQuery()
                    Else
                        OPBillDAL.OpBillSql(oCmd, "insert into patprocdreqdet(PR_SLNO, PD_CODE, REMARKS, PAC_MARK, PRN_QTY, PRN_ITEMSLNO, PDC_MHCODE, PRC_LBCODE, PRC_APPROVEDDOCTOR) values(?,?,?,'N',1,?,?,?,?)",
                                 sSlno, oInv.ProcedureCode, If(Comment <> "", Comment, oInv.Remarks), oInv.VisitOrder, sHoCode, oInv.OutletCode, _IpConsultDto.DoctorCode).ExecuteNonQuery()
                    End If
                    ' Writing the serial back lets a later save skip this item in the request pass
                    ' and find its lines if it is removed.
                    oInv.PRSlno = sSlno
                Next
            End If
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            ' oTrans is Nothing only if the failure came before BeginTransaction, when there is
            ' nothing to undo.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers see a generic message; the cause stays as the inner exception.
            Throw New Exception("Failed to Save Investigation.", ex)
        Finally
            ' Disposal runs on success and on failure alike.
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

End Class
