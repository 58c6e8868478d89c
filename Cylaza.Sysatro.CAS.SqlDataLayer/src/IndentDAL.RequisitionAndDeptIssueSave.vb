' Writes and reads indent documents for an outlet: a new store requisition with its lines, a
' combined list of outlet stock movements, and a department issue taken from batch stock. Each
' method opens its own OleDbConnection from AppSettings and builds its statements through
' OPBillDAL.OpBillSql with positional "?" values, so the values must follow the placeholder order.
' The two save methods run every statement on one command inside one transaction and commit only
' after the last statement succeeds. On any exception they roll back, log through
' AppSettings.SaveTextToFile and return an empty result. Session keys HoCode, UserCode and
' IndentOutletCode and the request URL come from HttpContext.Current, so callers must be inside a
' web request.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class IndentDAL

    ''' <summary>
    ''' Saves a new store requisition in one transaction: the STRMEDMAST header under a serial
    ''' from GEN_STOREREQ (also its SR_NO when the DTO brings none) and one STRMEDDETL line per
    ''' item, authorised as UpdateRequisitionRequest authorises a new line. Returns the DTO with
    ''' StoreReqSlno and SrCode set, or Nothing after a logged failure.
    ''' </summary>
    Public Function InsertRequisitionRequest(ByVal _StoreReq As StoreNewRequisitionDto) As StoreNewRequisitionDto
        Dim _DbCommand As New OleDbCommand
        Dim _DbConnection As New OleDbConnection
        Dim _DbTransaction As OleDbTransaction = Nothing
        Dim _AppSettings As New AppSettings
        ' Stays "N" unless the approval lookup below runs, so a request not sent to a store gets
        ' "Y" in both authorisation columns.
        Dim approvalStatus As String = "N"
        ' Appending "" turns a missing session value into an empty string.
        Dim sMhCode As String = HttpContext.Current.Session("HoCode") & ""
        Try
            _DbConnection.ConnectionString = _AppSettings.GetConnectionString
            _DbConnection.Open()
            _DbCommand.Connection = _DbConnection
            _DbTransaction = _DbConnection.BeginTransaction
            _DbCommand.Transaction = _DbTransaction
            ' GetHospitalSettings opens its own connection outside this transaction. If it returns
            ' Nothing, reading CentralHospital throws, and the catch rolls back and returns
            ' Nothing.
            Dim centralHospitalStatus As Boolean = GetHospitalSettings().CentralHospital
            With _StoreReq
                ' The serial generator receives the current calendar year as text. A NULL result
                ' becomes "" through the append.
                .StoreReqSlno = OPBillDAL.OpBillSql(_DbCommand, "SELECT GEN_STOREREQ(?) FROM DUAL", Date.Now.Year.ToString).ExecuteScalar() & ""
                ' SR_NO falls back to the serial only when SrCode is Nothing or blank. For
                ' example, SrCode "  " makes SR_NO equal StoreReqSlno.
                If (.SrCode & "").Trim = "" Then .SrCode = .StoreReqSlno
                ' SRC_CANCEL is the literal NULL, so 14 placeholders take the 14 values in column
                ' order. The user code falls back to the session's UserCode when the DTO has none.
                OPBillDAL.OpBillSql(_DbCommand, "INSERT INTO STRMEDMAST ( OU_CODE, SRC_TYPE, SRC_REQUEST, SRC_REQTO, ST_CODE, SRC_PHACODE, SR_NO, SRD_DATE, SRC_SLNO, US_CODE, " &
                          "SRC_CANCEL, SRC_FINYEAR, SRD_PRIORITY, SRC_MHCODE, SRC_DESTMHCODE ) VALUES ( ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, NULL, ?, ?, ?, ? )",
                          .outletCode, .StoreRqsType, .StoreRqtBy, .StoreRqtTo, .StoreCode, .PharmCode, .SrCode, .ReqDate, .StoreReqSlno,
                          If(.UserCode & "" <> "", .UserCode, HttpContext.Current.Session("UserCode") & ""), .StoreReqFinYear, .StoreReqPriority, sMhCode, .StoreDestMhcode).ExecuteNonQuery()

                ' Runs only when the request-to code begins with "S" and an outlet code is
                ' present. Both sides are evaluated, which is harmless because the appends guard
                ' against Nothing.
                If (.StoreRqtTo & "").Trim.StartsWith("S") And (.outletCode & "").Trim.Length > 0 Then
                    ' The outer join from OUTLET returns a row with 'N' even when no approval row
                    ' exists for this store. An unknown outlet returns no row, and ExecuteScalar
                    ' then gives Nothing.
                    Dim oApproval As Object = OPBillDAL.OpBillSql(_DbCommand, "SELECT NVL(OUTLETSTOREAPPROVAL.OUC_APPROVAL,'N') APPROVE FROM OUTLET,OUTLETSTOREAPPROVAL " &
                                                        "WHERE OUTLET.OU_CODE = OUTLETSTOREAPPROVAL.OU_CODE(+) AND OUTLETSTOREAPPROVAL.ST_CODE(+) = ? AND OUTLET.OU_CODE = ?",
                                                        (.StoreCode & "").Trim, .outletCode.Trim).ExecuteScalar()
                    ' Both DBNull and Nothing map to "N". Any other code, such as "Y", is not B, D
                    ' or G, so it leaves both columns preset to "Y".
                    approvalStatus = If(IsDBNull(oApproval) OrElse oApproval Is Nothing, "N", oApproval.ToString)
                End If
                ' As UpdateRequisitionRequest: B leaves both authorisations open, D presets only the
                ' general one, G only the departmental one and N presets both.
                Dim sDepAuth As Object = If(approvalStatus = "B" Or approvalStatus = "D", DBNull.Value, CObj("Y"))
                ' DBNull.Value binds as SQL NULL. CObj keeps both branches of If typed as Object.
                Dim sGenAuth As Object = If(approvalStatus = "B" Or approvalStatus = "G", DBNull.Value, CObj("Y"))

                ' An empty item list commits the header alone. A Nothing list throws and rolls
                ' back the header.
                For Each _ReqItem As StoreNewRequisItem In .ReqStoreItem
                    ' Fifteen placeholders, with SRC_CANCEL as NULL. Every line repeats the
                    ' header's serial, SR_NO and date. The clinic codes are filled only for a
                    ' central hospital and are "" otherwise.
                    OPBillDAL.OpBillSql(_DbCommand, "INSERT INTO STRMEDDETL ( IT_CODE, SRN_QTY, SRC_SLNO, SR_NO, SRD_DATE, SRN_REMARK, SRC_CANCEL, SRN_ORDER, SRN_QOH, SRD_DEPAUTH, SRD_GENAUTH, " &
                              "SRN_SALEQTY, SDC_MHCODE, SRC_DESTMHCODE, SRC_UOMTYPE, SRN_UOMQTY ) VALUES ( ?, ?, ?, ?, ?, ?, NULL, ?, ?, ?, ?, ?, ?, ?, ?, ? )",
                              _ReqItem.Item_Code.Trim, CStr(_ReqItem.Srn_Qty), .StoreReqSlno, .SrCode, .ReqDate, _ReqItem.StoreReqRemarks, _ReqItem.SrItem_Order,
                              _ReqItem.Srn_Qoh, sDepAuth, sGenAuth, _ReqItem.Srn_SaleQty, If(centralHospitalStatus, sMhCode, ""),
                              If(centralHospitalStatus, .StoreDestMhcode, ""), _ReqItem.Uom_Type, CStr(_ReqItem.Uom_Qty)).ExecuteNonQuery()
                Next
            End With
            ' The commit comes after every line is inserted, so a failure on any line also removes
            ' the header.
            _DbTransaction.Commit()
            _DbConnection.Close()
            Return _StoreReq
        Catch ex As Exception
            ' The transaction is still Nothing if the connection failed to open, so there is
            ' nothing to roll back.
            If _DbTransaction IsNot Nothing Then _DbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Finally block runs after either Return and releases the command and connection.
            _DbCommand.Dispose()
            _DbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the item movements of outlet OuCode between TransFrom and TransTo (whole days), one
    ''' row per line, from the documents this class writes: consumptions (CON), stock adjustments
    ''' (ADJ), damages (DAM) and returns to store (RET). Type picks one of them; any other value
    ''' lists all. Cancelled lines are left out. sFilter is appended as raw SQL on the combined
    ''' rows (columns TRANSTYPE, DOCNO, TRANSDATE, IT_CODE, ITC_BATCHNO, QTY, LOOSE). Returns
    ''' Nothing on error.
    ''' </summary>
    Public Function GetOutletTransaction(ByVal OuCode As String, ByVal Type As String, ByVal TransFrom As DateTime, ByVal TransTo As DateTime, Optional ByVal sFilter As String = "") As DataTable
        Dim Appset As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim DtTable As New DataTable
        Dim lstParts As New List(Of String)
        Dim lstValues As New List(Of Object)
        ' Example: TransFrom 5 March 2024 gives "05/03/2024 00:00:00", and the matching sTo ends
        ' at 23:59:59, so both end days are included whole.
        Dim sFrom As String = TransFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00"
        Dim sTo As String = TransTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59"
        ' Appended directly after each part's trailing date column, so every part ends as "… AND
        ' DED_DATE BETWEEN … AND …".
        Dim sWindow As String = " BETWEEN TO_DATE(?,'dd/MM/yyyy hh24:mi:ss') AND TO_DATE(?,'dd/MM/yyyy hh24:mi:ss') "
        Try
            oledbConn.ConnectionString = Appset.GetConnectionString
            oledbConn.Open()
            Cmd.Connection = oledbConn
            ' Each part holds exactly three placeholders, in the order outlet, from and to, which
            ' matches the three values added per part below.
            Dim sParts As String()() = {
                New String() {"CON", "SELECT 'CON' TRANSTYPE, DEC_NO DOCNO, DED_DATE TRANSDATE, IT_CODE, ITC_BATCHNO, DCN_QTY QTY, DCN_LOOSE LOOSE FROM DEPTCONSUMPTIONDETL WHERE OU_CODE = ? AND NVL(DCC_CANCEL,'N') = 'N' AND DED_DATE"},
                New String() {"ADJ", "SELECT 'ADJ' TRANSTYPE, ST_SLNO DOCNO, STD_DATE TRANSDATE, IT_CODE, ITC_BATCHNO, ITN_QTY QTY, ITN_LOOSE LOOSE FROM STKADJPH WHERE OU_CODE = ? AND STD_DATE"},
                New String() {"DAM", "SELECT 'DAM' TRANSTYPE, DM_NO DOCNO, DMD_DATE TRANSDATE, IT_CODE, ITC_BATCHNO, DAN_QTY QTY, 0 LOOSE FROM PHADADETL WHERE OU_CODE = ? AND NVL(DMC_CANCEL,'N') = 'N' AND DMD_DATE"},
                New String() {"RET", "SELECT 'RET' TRANSTYPE, SM_NO DOCNO, SMD_DATE TRANSDATE, IT_CODE, ITC_BATCHNO, SDN_QTY QTY, 0 LOOSE FROM STORERETDETL WHERE OU_CODE = ? AND NVL(SMC_CANCEL,'N') = 'N' AND SMD_DATE"}}
            ' True when Type is Nothing, blank or not one of the four codes. Type "dam " is
            ' trimmed and upper-cased to "DAM" and selects only damages.
            Dim bAll As Boolean = Not sParts.Any(Function(p) p(0) = (Type & "").Trim.ToUpper)
            For Each sPart As String() In sParts
                ' When Type is Nothing, bAll is True and OrElse skips Type.Trim, so it cannot
                ' throw here.
                If bAll OrElse sPart(0) = Type.Trim.ToUpper Then
                    lstParts.Add(sPart(1) & sWindow)
                    ' Selecting all four parts binds 12 values, in the same order as the parts are
                    ' joined.
                    lstValues.AddRange(New Object() {OuCode, sFrom, sTo})
                End If
            Next
            ' The outer join keeps movement rows whose item has no MEDDESC entry; such rows have a
            ' null description. The outer TRANSDATE is text, but ORDER BY T.TRANSDATE sorts on the
            ' inner date column.
            Dim sSql As String = "SELECT T.TRANSTYPE, T.DOCNO, TO_CHAR(T.TRANSDATE,'dd/MM/yyyy hh:mi:ss AM') TRANSDATE, T.IT_CODE, INITCAP(MEDDESC.ITC_DESC) ITC_DESC, T.ITC_BATCHNO, T.QTY, T.LOOSE " &
                                 "FROM (" & String.Join(" UNION ALL ", lstParts.ToArray()) & ") T, MEDDESC WHERE MEDDESC.IT_CODE(+) = T.IT_CODE "
            ' sFilter is appended right after the join condition with no connective, so it has to
            ' begin with one, such as " AND T.QTY > 0". A Nothing filter throws on Trim and the
            ' method returns Nothing.
            If sFilter.Trim.Length > 0 Then sSql &= sFilter
            sSql &= " ORDER BY T.TRANSDATE, T.DOCNO"
            OPBillDAL.OpBillSql(Cmd, sSql, lstValues.ToArray())
            Using DtReader As OleDbDataReader = Cmd.ExecuteReader
                ' No matching movements give an empty table, not Nothing.
                DtTable.Load(DtReader)
            End Using
            Return DtTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            oledbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Issues items from the session's indent outlet to outlet ImcOuCodeVal of clinic DestClinic
    ''' in one transaction, in the rows GetDeptIssueHistory and GetDeptWiseIssueItemDetails read:
    ''' a DEPTISSUEMAST header (serial from GEN_ISSUE_SLNO, number from GEN_ISSUE_NO), one
    ''' DEPTISSUEDETL row per batch, its stock details taken from the PHAMEDSTOCK row the line
    ''' names, and one DEPTMEDISSUEDETL row per item (an AltItcode is the item requested, Itcode
    ''' the one issued). Returns the issue's IMC_SLNO, or "" after a logged failure.
    ''' </summary>
    Public Function SaveDeptWiseIssue(ByVal _objDeptWiseIssueDtoc As DeptWiseIssueDto, ByVal ImcRecvd As String, ByVal GrantAmount As Double, ByVal ImcOuCodeVal As String, ByVal DestClinic As String, Optional ByVal SrcSlno As String = "") As String
        Dim AppSet As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim oledbTrans As OleDbTransaction = Nothing
        ' The session outlet is the issuing OU_CODE and also the outlet whose PHAMEDSTOCK rows are
        ' read. ImcOuCodeVal is the receiving IMC_OUCODE.
        Dim sOuCode As String = HttpContext.Current.Session("IndentOutletCode") & ""
        Dim sMhCode As String = HttpContext.Current.Session("HoCode") & ""
        Dim sImcSlno, sImNo As String
        Dim lstItems As New List(Of String)
        Try
            oledbConn.ConnectionString = AppSet.GetConnectionString
            oledbConn.Open()
            Cmd.Connection = oledbConn
            oledbTrans = oledbConn.BeginTransaction
            Cmd.Transaction = oledbTrans

            ' The slno generator takes the year and hospital code, and the issue number is
            ' generated per issuing outlet. Both run inside the transaction.
            sImcSlno = OPBillDAL.OpBillSql(Cmd, "SELECT GEN_ISSUE_SLNO(?,?) FROM DUAL", Date.Now.Year.ToString, sMhCode).ExecuteScalar() & ""
            sImNo = OPBillDAL.OpBillSql(Cmd, "SELECT GEN_ISSUE_NO(?) FROM DUAL", sOuCode).ExecuteScalar() & ""
            ' The date is the database's SYSDATE, and the financial year comes from FN_GETFINYEAR
            ' on the server, not from GetFinancialYear.
            OPBillDAL.OpBillSql(Cmd, "INSERT INTO DEPTISSUEMAST (IMC_OUCODE, IM_NO, IMD_DATE, IMN_AMOUNT, IMC_CANCEL, US_CODE, IMC_SLNO, OU_CODE, IMC_TYPE, IMC_FINYEAR, IMC_MHCODE, IMC_DESTMHCODE, IMC_RECV, SRC_SLNO) " &
                      "VALUES (?, ?, SYSDATE, ?, 'N', ?, ?, ?, 'D', FN_GETFINYEAR(SYSDATE), ?, ?, ?, ?)",
                      ImcOuCodeVal, sImNo, GrantAmount, HttpContext.Current.Session("UserCode") & "", sImcSlno, sOuCode, sMhCode, DestClinic, ImcRecvd, SrcSlno).ExecuteNonQuery()

            ' An empty issue list still saves the header, runs the process-date call and commits.
            For Each oItem As DeptWiseIssueItemList In _objDeptWiseIssueDtoc.DeptWiseIssue
                With oItem
                    ' INSERT … SELECT copies the batch's purchase data from the stock row matching
                    ' outlet, item, doc type, doc no, slno and batch. The 24 values bind in order:
                    ' 4 header values, 13 line values, the hospital code, then the 6 key values. A
                    ' line's own ImcOuCode overrides ImcOuCodeVal.
                    Dim iRows As Integer = OPBillDAL.OpBillSql(Cmd, "INSERT INTO DEPTISSUEDETL (IMC_SLNO, IM_NO, IMD_DATE, OU_CODE, IMC_OUCODE, IT_CODE, ITC_DOCNO, ITC_DOCTYPE, ITC_SLNO, ITC_BATCHNO, " &
                              "ITD_DOCDT, ITD_EXPDATE, ITN_PRATE, ITC_PURTYPE, SU_CODE, ITN_ORIGINALMRP, IDN_QTY, IDN_LOOSE, IDN_AMOUNT, IDN_QOH, IDN_LQOH, ITN_MRP, ITC_MRPTYPE, " &
                              "ITN_STRIP, ITN_PACK, MCC_STOCKABLE, MCC_BATCHRQD, TX_CODE, TXN_SALPER, IMC_CANCEL, IDC_MHCODE) " &
                              "SELECT ?, ?, SYSDATE, ?, ?, PHAMEDSTOCK.IT_CODE, PHAMEDSTOCK.ITC_DOCNO, PHAMEDSTOCK.ITC_DOCTYPE, PHAMEDSTOCK.ITC_SLNO, PHAMEDSTOCK.ITC_BATCHNO, " &
                              "PHAMEDSTOCK.ITD_DOCDT, PHAMEDSTOCK.ITD_EXPDATE, PHAMEDSTOCK.ITN_PRATE, PHAMEDSTOCK.ITC_PURTYPE, PHAMEDSTOCK.SU_CODE, PHAMEDSTOCK.ITN_ORIGINALMRP, " &
                              "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 'N', ? FROM PHAMEDSTOCK " &
                              "WHERE PHAMEDSTOCK.OU_CODE = ? AND PHAMEDSTOCK.IT_CODE = ? AND PHAMEDSTOCK.ITC_DOCTYPE = ? AND PHAMEDSTOCK.ITC_DOCNO = ? AND PHAMEDSTOCK.ITC_SLNO = ? AND PHAMEDSTOCK.ITC_BATCHNO = ?",
                              sImcSlno, sImNo, sOuCode, If(.ImcOuCode & "" <> "", .ImcOuCode, ImcOuCodeVal), .PhyQty, .LooseQty, .ItAmount, .QOH, .QOHLoose, .ItnMrp, .MrpType,
                              .ItnStrip, .ItnPack, .MccStockable, .Mcc_batchrqd, .TxCode, .Txn_Salper, sMhCode,
                              sOuCode, .Itcode, .Doctype, .Docno, .ItcSlno, .ItcBatchNo).ExecuteNonQuery()
                    ' Zero rows means no stock row matched the key. Throwing rolls back the header
                    ' and every earlier line.
                    If iRows = 0 Then
                        Throw New Exception("Stock not found for item " & .Itcode & " batch " & .ItcBatchNo)
                    End If
                    ' Without an alternative, the requested item is the issued item.
                    Dim sReqItem As String = If(.AltItcode & "" <> "", .AltItcode, .Itcode)
                    ' The key "requested|issued" keeps one DEPTMEDISSUEDETL row per pair. Two
                    ' batches of A give "A|A" once, while A issued for B adds "B|A".
                    If Not lstItems.Contains(sReqItem & "|" & .Itcode) Then
                        lstItems.Add(sReqItem & "|" & .Itcode)
                        ' IMC_ISSITCODE is NULL unless an alternative was requested.
                        OPBillDAL.OpBillSql(Cmd, "INSERT INTO DEPTMEDISSUEDETL (IMC_SLNO, IT_CODE, IMC_ISSITCODE, IMC_CANCEL) VALUES (?, ?, ?, 'N')",
                                  sImcSlno, sReqItem, If(.AltItcode & "" <> "", CObj(.Itcode), DBNull.Value)).ExecuteNonQuery()
                    End If
                End With
            Next

            ' The procedure runs before the commit, so its failure undoes the whole issue.
            OPBillDAL.OpBillSql(Cmd, "BEGIN OUT_MED_PROCESSDATE(SYSDATE,?); END;", sOuCode).ExecuteNonQuery()
            oledbTrans.Commit()
            oledbConn.Close()
            ' Returns the serial IMC_SLNO, not the issue number IM_NO.
            Return sImcSlno
        Catch ex As Exception
            If oledbTrans IsNot Nothing Then oledbTrans.Rollback()
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Callers detect failure by the empty string.
            Return ""
        Finally
            Cmd.Dispose()
            oledbConn.Dispose()
        End Try
    End Function

End Class
