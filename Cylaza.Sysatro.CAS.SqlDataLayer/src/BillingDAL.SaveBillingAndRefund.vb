' Writes patient bills and their refunds, each in its own OleDb transaction on a fresh connection,
' with one command bound to that transaction. Every statement goes through OPBillDAL.OpBillSql as
' SQL with positional "?" markers and an ordered value list; the column lists come from the two
' constants or are written inline, and Marks and Append build the matching markers and values. A
' bill is written either to the hold tables or to the final tables, and saving it deletes any held
' copy it replaces. Cancelling refund lines subtracts from the bill lines what adding them added.
' Both methods commit before returning and roll back and log on any exception, but SaveBilling
' rethrows while SaveRefundEntry returns an empty string.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BillingDAL
    ''' <summary>
    ''' Shared column list for BILLMAST and BILLMAST_HOLD. The 61 names must stay in the same order
    ''' as the mastVals array in SaveBilling, because OleDb "?" markers bind by position; adding a
    ''' column means adding its value at the same index.
    ''' </summary>
    Private Const BillMastCols As String = "OU_CODE, BMD_DATE, CN_CODE, BMC_CACR, BMC_IPOP, PT_NO, SA_CODE, PTC_NAME, CU_CODE, DO_CODE, BD_NO, PTC_SEX, PTN_DAYAGE, " &
        "PTN_MONTHAGE, PTN_YEARAGE, BMN_GROAMT, BMN_DISAMT, BMN_NETAMT, US_CODE, IP_NO, BMC_REMARKS, PK_CODE, BMN_ADVAMOUNT, SC_CODE, RPN_TOTCOPAYMENT, RPN_PTPAYABLE, " &
        "BMC_CHQNO, BMC_CARDNO, BMC_CARDNAME, BMC_NATIONALITY, MH_CODE, BMN_TOTDEDUCT, BMN_BALANCECASHRETURN, BMC_PTCODE, BMC_LOADD1, BMC_LOADD2, BMC_MOBILENO, " &
        "BMN_CREDIT, VSC_SLNO, INS_SLNO, BMN_CASH, BMN_CHEQUE, BMN_CARD, BMC_NAME, BMC_ACCNO, BMC_DOCODE, RH_CODE, BMN_TOTTAX, BMN_TAXSPLIT1, BMN_TAXSPLIT2, " &
        "BMN_TOTTAXCH, BMN_TAXSPLIT1CH, BMN_TAXSPLIT2CH, BMN_TOTTAXCR, BMN_TAXSPLIT1CR, BMN_TAXSPLIT2CR, BMC_TAXONNET, BMN_TOTCESS, BMN_TOTCESSCH, BMN_TOTCESSCR, BMC_EMAIL"
    ''' <summary>
    ''' Shared column list for BILLDETL and BILLDETL_HOLD, paired by position with the 50 entries of
    ''' detlVals. Each insert appends its own extra columns after these.
    ''' </summary>
    Private Const BillDetlCols As String = "OU_CODE, BMD_DATE, BMC_CACR, PD_CODE, LB_CODE, PDN_RATE, PDN_QTY, BMN_DISPER, BMN_DISAMT, BMN_NETAMT, US_CODE, PR_SLNO, " &
        "BDN_ACTUAL, PK_CODE, RPN_COPAYMENT, RPN_COPAYMENTPER, BMC_DO_CODE, MH_CODE, BMN_DEDUCTPER, BMN_HOSPITALRATE, BMC_CNT, BMN_DEDUCT, RPC_SCHEME, DA_CODE, " &
        "DC_CODE, BDC_PICKUPBY, BMC_APPROVALREQ, INS_APPROVALCODE, BMC_SCOLL, BDC_REMARKS, BDC_TOOTHNO, BDC_TAXCODE, BDN_TAXPER, BDN_TAXSPLITPER, BDN_TOTTAX, " &
        "BDN_TAXSPLIT1, BDN_TAXSPLIT2, BDN_TOTTAXCH, BDN_TAXSPLIT1CH, BDN_TAXSPLIT2CH, BDN_TOTTAXCR, BDN_TAXSPLIT1CR, BDN_TAXSPLIT2CR, BDC_ZERORATE, BDN_CESSPER, " &
        "BDN_TOTCESS, BDN_TOTCESSCH, BDN_TOTCESSCR, PP_CODE, BDC_PRODESC"

    ''' <summary>
    ''' Saves a lab/procedure bill in one transaction. SaveFrom "HOLD" parks it in
    ''' BILLMAST_HOLD/BILLDETL_HOLD (the rows GetHoldBillDetails and LoadHoldBillDetails read)
    ''' under the next BMN_SLNO, replacing the held bill BmnSlno names, and returns BMN_SLNO.
    ''' Otherwise the bill gets BMC_SLNO from gen_bmcslno and BM_NO from GEN_BILLNO (both set back
    ''' on the DTO), a visit key when it has neither visit (nor vscslnoforconsldt) nor admission,
    ''' its BILLMAST row, one BILLDETL row per line not removed (read by GetBillItem and
    ''' GetBillDetail), the requested procedures it bills are marked billed, the adjusted advances
    ''' go to OPBILLADV and a bill it comes from is taken off hold; returns BMC_SLNO. On failure
    ''' it rolls back, logs and rethrows.
    ''' </summary>
    Public Function SaveBilling(ByVal _billingdto As BillingDto, ByVal _ListBilling As List(Of BillingDto), ByVal _ListAdvance As List(Of BillingDto), Optional ByVal SaveFrom As String = "", Optional ByVal vscslnoforconsldt As String = "", Optional ByVal reason As String = "", Optional ByVal opcreditcoll As String = "", Optional ByVal isSettled As String = "", Optional ByVal partpay As String = "", Optional ByVal prSlno As String = "") As String
        ' The command and connection are disposed in Finally on every path, and trans stays
        ' Nothing until BeginTransaction succeeds, so the Catch rolls back only a transaction that
        ' exists.
        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim trans As OleDbTransaction = Nothing
        Dim holdMode As Boolean = (SaveFrom = "HOLD")
        Try
            conn.ConnectionString = appSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            trans = conn.BeginTransaction
            ' Every statement below goes through this one command, so all of them join this
            ' transaction and commit or roll back together.
            cmd.Transaction = trans
            With _billingdto
                ' An empty unit code falls back to the session's "HoCode"; this needs a live
                ' HttpContext, and the value is reused for numbering, the visit key and the
                ' advance rows.
                If String.IsNullOrEmpty(.MH_Code) Then .MH_Code = HttpContext.Current.Session("HoCode") & ""
                If .BillDate = Date.MinValue Then .BillDate = DateTime.Now
                ' If(x, "") replaces only Nothing, so a BmnSlno of Nothing or "" both skip the
                ' delete. Any held bill is removed in both modes: a final save takes it off hold,
                ' and a hold save replaces it with a new number.
                Dim oldHold As String = If(.BmnSlno, "")
                If oldHold <> "" Then
                    ' Detail rows are deleted before the master rows, and both deletes are inside
                    ' the transaction, so a failed save restores the held bill.
                    OPBillDAL.OpBillSql(cmd, "DELETE FROM BILLDETL_HOLD WHERE BMN_SLNO = ?", Val(oldHold)).ExecuteNonQuery()
                    OPBillDAL.OpBillSql(cmd, "DELETE FROM BILLMAST_HOLD WHERE BMN_SLNO = ?", Val(oldHold)).ExecuteNonQuery()
                End If
                Dim sKey As String
                If holdMode Then
                    ' The next hold number is the highest existing one plus one; NVL makes it 1
                    ' when BILLMAST_HOLD is empty. It is also written back to the DTO so the
                    ' caller can reopen the hold.
                    .BmnSlno = CStr(OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(BMN_SLNO),0)+1 FROM BILLMAST_HOLD").ExecuteScalar())
                    sKey = .BmnSlno
                Else
                    ' The serial uses the current calendar year, not BillDate. The first two
                    ' characters of the result are replaced by the unit code: with MH_Code "H1"
                    ' and a result "2400057", SlNo becomes "H100057". Math.Min stops Remove from
                    ' throwing on results shorter than two characters.
                    Dim sSlno As String = OPBillDAL.OpBillSql(cmd, "SELECT gen_bmcslno(?,?) FROM DUAL", Date.Now.Year.ToString, .MH_Code).ExecuteScalar() & ""
                    .SlNo = .MH_Code & sSlno.Remove(0, Math.Min(2, sSlno.Length))
                    ' The active counter's BLC_BILLNO for this unit is passed on to GEN_BILLNO,
                    ' and a database null is sent as "". If GEN_BILLNO yields nothing, the bill
                    ' number falls back to "000001".
                    Dim billSrNo As Object = OPBillDAL.OpBillSql(cmd, "SELECT BLC_BILLNO FROM BILLCOUNTER WHERE BCC_STATUS = 'Y' AND OU_CODE = ?", .OuCode).ExecuteScalar()
                    .BillNo = OPBillDAL.OpBillSql(cmd, "SELECT GEN_BILLNO(?,?,'N',?,?) FROM DUAL", .OuCode, .billType, .billMode, If(IsDBNull(billSrNo), "", billSrNo)).ExecuteScalar() & ""
                    If .BillNo = "" Then .BillNo = "000001"
                    ' A bill with no visit of its own takes vscslnoforconsldt. Only when it still
                    ' has no visit and no IP number is a new visit key generated, recorded in
                    ' VISITKEY and VISIT_DOCTORS, and stamped on the DTO so BILLMAST and each
                    ' BILLDETL row carry it.
                    If String.IsNullOrEmpty(.vscslno) Then .vscslno = If(vscslnoforconsldt, "")
                    If .vscslno = "" AndAlso String.IsNullOrEmpty(.IpNo) Then
                        Dim sVisit As String = OPBillDAL.OpBillSql(cmd, "SELECT gen_visitkey(?,?) FROM DUAL", .BillDate.Date, .MH_Code).ExecuteScalar() & ""
                        ' Same two-character prefix swap as the serial above: the first two
                        ' characters of the generated key are replaced by the unit code.
                        .vscslno = .MH_Code & sVisit.Substring(Math.Min(2, sVisit.Length))
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO VISITKEY (VSC_SLNO, VSD_DATE, PT_NO, VSD_BILLGENERATED, VSC_FROM, VSC_MHCODE, INS_SLNO, SC_CODE) VALUES (?, ?, ?, 'N', 'B', ?, ?, ?)",
                                .vscslno, .BillDate, .PatientNo, .MH_Code, .insslno, .scheme).ExecuteNonQuery()
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO VISIT_DOCTORS (VSC_SLNOUNIQ, DO_CODE, VSC_BILLSTATUS, DOC_MHCODE, OPC_USCODE, OPC_DIRECTBL) VALUES (?, ?, 'N', ?, ?, 'B')",
                                .vscslno, .Do_Code, .MH_Code, .UserCode).ExecuteNonQuery()
                    End If
                    sKey = .SlNo
                End If

                ' Val turns the age strings into numbers. A non-numeric age becomes 0, and "12y"
                ' becomes 12.
                Dim mastVals() As Object = {.OuCode, .BillDate, .Cn_Code, .billType, .billMode, .PatientNo, .sa_Code, .PatientName, .CustomerCode, .DoctorCode, .BedNo, .Ptc_Sex,
                    Val(.Ptn_DayAge), Val(.Ptn_MonthAge), Val(.Ptn_YearAge), .GrossAmount, .DiscAmount, .NetAmount, .UserCode, .IpNo, .remarks, .pkCode, .Advance, .scheme,
                    .coPayment, .PatientPayable, .bmcCheckNo, .bmcCardNo, .bmcCardName, .PtNationality, .MH_Code, .TotDeduct, .BalanceCashReturn, .PatientType, .PtAddress1,
                    .PtAddress2, .PtMobile, .Credit, .vscslno, .insslno, .bmc_cash, .bmc_cheque, .bmc_card, .bank, .bmcAccountNo, .bmcDocode, .refHospitalCode, .BMN_TOTTAX,
                    .BMN_TAXSPLIT1, .BMN_TAXSPLIT2, .BMN_TOTTAXCH, .BMN_TAXSPLIT1CH, .BMN_TAXSPLIT2CH, .BMN_TOTTAXCR, .BMN_TAXSPLIT1CR, .BMN_TAXSPLIT2CR, .BMC_TAXONNET,
                    .Bmn_Totcess, .Bmn_Totcessch, .Bmn_Totcesscr, .Bmc_Email}
                If holdMode Then
                    ' Hold rows add only BMN_SLNO, giving 61 + 1 = 62 markers. Final rows add ten
                    ' columns, giving 61 + 10 = 71 markers, and Append keeps the ten extra values
                    ' in the order those columns are listed.
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO BILLMAST_HOLD (" & BillMastCols & ", BMN_SLNO) VALUES (" & Marks(mastVals.Length + 1) & ")", Append(mastVals, Val(sKey))).ExecuteNonQuery()
                Else
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO BILLMAST (" & BillMastCols & ", BM_NO, BMC_SLNO, BMC_FINYEAR, BMN_ROUND, BMN_COLLEDCASH, BMC_COLLECT, BMC_CANCEL, BMC_MACHINE, BMC_OSUSER, BMC_MODULE) " &
                            "VALUES (" & Marks(mastVals.Length + 10) & ")",
                            Append(mastVals, .BillNo, sKey, .FinYr, .roundedAmt, .pcollectedcash, .CollectedAmt, .bmc_cancel, .bmc_Machine, .bmc_OsUser, .bmc_Module)).ExecuteNonQuery()
                End If

                ' nCnt counts only the lines that are kept. With three lines where the second is
                ' removed, the generated line numbers are "001" and "002", with no gap.
                Dim nCnt As Integer = 0
                For Each oLine As BillingDto In _ListBilling
                    If oLine.IsRemoved Then Continue For
                    nCnt += 1
                    With oLine
                        ' A line that already has BMCCNT keeps it. Otherwise it gets nCnt padded
                        ' to three digits, for example 7 becomes "007".
                        Dim sCnt As String = If(String.IsNullOrEmpty(.BMCCNT), nCnt.ToString("000"), .BMCCNT)
                        ' Line-level OuCode and UserCode fall back to the bill's values only when
                        ' they are Nothing. The request number falls back to prSlno when the
                        ' line's own is null or empty.
                        Dim detlVals() As Object = {If(.OuCode, _billingdto.OuCode), _billingdto.BillDate, _billingdto.billType, .procedureCode, .LabCode, .actualRate, .quantity,
                            .DiscPerc, .DiscAmount, .NetAmount, If(.UserCode, _billingdto.UserCode), If(String.IsNullOrEmpty(.promastslNo), prSlno, .promastslNo), .actual, .package,
                            .coPayment, .copaymentperc, .DoctorCode, _billingdto.MH_Code, .deductperc, .hospitalRate, sCnt, .deduct, .Insured, .DiscountAuthorty,
                            .DiscountCategory, .pickupby, .approvalreqd, .approvalCode, .bmc_scoll, .prRemark, .toothNo, .BDC_TAXCODE, .BDN_TAXPER, .BDN_TAXSPLITPER, .BDN_TOTTAX,
                            .BDN_TAXSPLIT1, .BDN_TAXSPLIT2, .BDN_TOTTAXCH, .BDN_TAXSPLIT1CH, .BDN_TAXSPLIT2CH, .BDN_TOTTAXCR, .BDN_TAXSPLIT1CR, .BDN_TAXSPLIT2CR, .AllowZeroRate,
                            .Bdn_Cessper, .Bdn_Totcess, .Bdn_Totcessch, .Bdn_Totcesscr, .Pp_Code, .BDC_PRODESC}
                        If holdMode Then
                            OPBillDAL.OpBillSql(cmd, "INSERT INTO BILLDETL_HOLD (" & BillDetlCols & ", BMN_SLNO) VALUES (" & Marks(detlVals.Length + 1) & ")", Append(detlVals, Val(sKey))).ExecuteNonQuery()
                        Else
                            ' Final detail rows add 6 columns to the 50 shared ones, giving 56
                            ' markers. The line's own OuCode is stored again as ORIGINAL_OUCODE.
                            OPBillDAL.OpBillSql(cmd, "INSERT INTO BILLDETL (" & BillDetlCols & ", BM_NO, BMC_SLNO, BMC_IPNO, BDC_VSCSLNOUNIQ, OPC_SLNO, ORIGINAL_OUCODE) VALUES (" & Marks(detlVals.Length + 6) & ")",
                                    Append(detlVals, _billingdto.BillNo, sKey, _billingdto.IpNo, _billingdto.vscslno, .OPC_SLNO, If(.OuCode, _billingdto.OuCode))).ExecuteNonQuery()
                            ' Request lines are marked only in final mode. Each billed procedure
                            ' row is flagged and its billed quantity is added to, so billing part
                            ' of a request several times accumulates PRN_BILLQTY.
                            Dim sReq As String = If(String.IsNullOrEmpty(.promastslNo), If(prSlno, ""), .promastslNo)
                            If sReq <> "" Then
                                OPBillDAL.OpBillSql(cmd, "UPDATE PATPROCDREQDET SET PAC_MARK = 'Y', BMC_SLNO = ?, PRN_BILLQTY = NVL(PRN_BILLQTY,0) + ? WHERE PD_CODE = ? AND PR_SLNO = ?",
                                        sKey, .quantity, .procedureCode, sReq).ExecuteNonQuery()
                                ' Once no row of the request is left with PAC_MARK 'N' (a null
                                ' counts as 'N'), the request master is closed with this bill's
                                ' serial.
                                If CInt(OPBillDAL.OpBillSql(cmd, "SELECT COUNT(PR_SLNO) FROM PATPROCDREQDET WHERE PR_SLNO = ? AND NVL(PAC_MARK,'N') = 'N'", sReq).ExecuteScalar()) = 0 Then
                                    OPBillDAL.OpBillSql(cmd, "UPDATE PATPROCDREQMST SET PRC_CANCEL = 'Y', BMC_SLNO = ? WHERE PR_SLNO = ?", sKey, sReq).ExecuteNonQuery()
                                End If
                            End If
                        End If
                    End With
                Next

                ' Advances are recorded only for final bills. Entries without Ar_Slno are skipped,
                ' and Val makes a non-numeric amount 0.
                If Not holdMode AndAlso _ListAdvance IsNot Nothing Then
                    For Each oAdv As BillingDto In _ListAdvance
                        If String.IsNullOrEmpty(oAdv.Ar_Slno) Then Continue For
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO OPBILLADV (OPC_SLNO, AR_SLNO, OAC_AMOUNT, OAC_CANCEL, OAC_MHCODE, OAC_MODULE) VALUES (?, ?, ?, 'N', ?, 'BIL')",
                                sKey, oAdv.Ar_Slno, Val(oAdv.Oac_Amount), .MH_Code).ExecuteNonQuery()
                    Next
                End If
                ' The commit happens before the return, so the caller receives a key only when
                ' every row above is stored.
                trans.Commit()
                conn.Close()
                Return sKey
            End With
        Catch ex As Exception
            ' After the rollback the exception is logged with the request URL and wrapped, so
            ' callers must catch it. This differs from SaveRefundEntry, which swallows the error.
            If trans IsNot Nothing Then trans.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to save the bill", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a lab bill refund in one transaction. mode "D" cancels the listed refund lines
    ''' (RFC_CANCEL from each line), gives their quantity and amount back to the bill lines, cancels
    ''' the refund when no line is left and logs to APPLOG; returns "1". Any other mode adds a
    ''' refund: RFC_SLNO from GEN_RFSLNO and RF_NO from GEN_REFUND_NO when the DTO has none (both set
    ''' back), its REFUNDBILLMAST row and one REFUNDBILLDETL row per line (the rows SearchLabRefund,
    ''' LoadPatientDetails and LoadRefundProcedureDetails read), the refunded quantity and amount
    ''' on the bill lines and the bill, and the refund requests it answers closed; returns
    ''' RFC_SLNO. On failure it rolls back, logs and returns "".
    ''' </summary>
    Public Function SaveRefundEntry(ByVal LabRefundDto As LabRefundDto, ByVal LabRefundDetl As List(Of LabRefundDto), ByVal _ApplogDTO As ApplogDto, Optional ByVal mode As String = "", Optional ByVal insslno As String = "", Optional ByVal opcreditcoll As String = "", Optional ByVal ptno As String = "", Optional ByVal _IsBasedOnRequest As Boolean = False, Optional ByVal _RequestSlnos As String = "") As String
        ' Uses the same connection, transaction and disposal pattern as SaveBilling: every
        ' statement below shares one transaction.
        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim trans As OleDbTransaction = Nothing
        Try
            conn.ConnectionString = appSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            trans = conn.BeginTransaction
            cmd.Transaction = trans
            With LabRefundDto
                ' As in SaveBilling, an empty unit code falls back to the session's "HoCode". It
                ' is later stored on the refund rows and the log row.
                If String.IsNullOrEmpty(.MH_CODE) Then .MH_CODE = HttpContext.Current.Session("HoCode") & ""
                ' Cancel mode takes its keys from the master DTO (RFC_SLNO, BMC_SLNO) and from
                ' each line (BMC_CNT, PD_CODE). It never reaches the insert path below because it
                ' commits and returns early.
                If mode = "D" Then
                    For Each oLine As LabRefundDto In LabRefundDetl
                        ' A line without its own cancel flag is marked "C".
                        OPBillDAL.OpBillSql(cmd, "UPDATE REFUNDBILLDETL SET RFC_CANCEL = ? WHERE RFC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ?",
                                If(String.IsNullOrEmpty(oLine.RFC_CANCEL), "C", oLine.RFC_CANCEL), .RFC_SLNO, oLine.BMC_CNT, oLine.PD_CODE).ExecuteNonQuery()
                        ' Subtracts the line's quantity and net amount that the add path added to
                        ' BILLDETL. The amounts come from the DTO, so they must match what was
                        ' stored. Each line's net amount is also taken off the bill's BMN_REFUND.
                        OPBillDAL.OpBillSql(cmd, "UPDATE BILLDETL SET BDN_REFUND = NVL(BDN_REFUND,0) - ?, BDN_REFUNDAMT = NVL(BDN_REFUNDAMT,0) - ? WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ?",
                                Val(oLine.RFN_QTY), Val(oLine.RFN_NETAMT), .BMC_SLNO, oLine.BMC_CNT, oLine.PD_CODE).ExecuteNonQuery()
                        OPBillDAL.OpBillSql(cmd, "UPDATE BILLMAST SET BMN_REFUND = NVL(BMN_REFUND,0) - ? WHERE BMC_SLNO = ?", Val(oLine.RFN_NETAMT), .BMC_SLNO).ExecuteNonQuery()
                    Next
                    ' The refund master is cancelled only when none of its lines is left with
                    ' RFC_CANCEL 'N' (a null counts as 'N'). A partial cancel leaves the master
                    ' open.
                    If CInt(OPBillDAL.OpBillSql(cmd, "SELECT COUNT(*) FROM REFUNDBILLDETL WHERE RFC_SLNO = ? AND NVL(RFC_CANCEL,'N') = 'N'", .RFC_SLNO).ExecuteScalar()) = 0 Then
                        OPBillDAL.OpBillSql(cmd, "UPDATE REFUNDBILLMAST SET RFC_CANCEL = 'Y' WHERE RFC_SLNO = ?", .RFC_SLNO).ExecuteNonQuery()
                    End If
                    ' The log row is optional. The document number, document date and patient fall
                    ' back to the refund number, the refund date and the ptno argument when they
                    ' are empty or Date.MinValue.
                    If _ApplogDTO IsNot Nothing Then
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO APPLOG (APC_MODULE, APD_DATE, APC_DOCNO, APD_DOCDATE, APC_TYPE, APC_BEFORE, APC_ACTION, APC_AFTER, PT_NO, US_CODE, APC_REASON, CREATED_US_CODE, APC_MHCODE) " &
                                "VALUES (?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                                _ApplogDTO.APC_MODULE, If(String.IsNullOrEmpty(_ApplogDTO.APC_DOCNO), .RF_NO, _ApplogDTO.APC_DOCNO), If(_ApplogDTO.APD_DOCDATE = Date.MinValue, .RFD_DATE, _ApplogDTO.APD_DOCDATE),
                                _ApplogDTO.APC_TYPE, _ApplogDTO.APC_BEFORE, _ApplogDTO.APC_ACTION, _ApplogDTO.APC_AFTER, If(String.IsNullOrEmpty(_ApplogDTO.PT_NO), ptno, _ApplogDTO.PT_NO),
                                _ApplogDTO.US_CODE, _ApplogDTO.APC_REASON, _ApplogDTO.CREATED_US_CODE, .MH_CODE).ExecuteNonQuery()
                    End If
                    trans.Commit()
                    conn.Close()
                    Return "1"
                End If

                ' RFC_SLNO and RF_NO are generated only when empty, so a caller that supplies them
                ' keeps its own. The serial gets the same two-character unit-code prefix swap as
                ' bills.
                If .RFD_DATE = Date.MinValue Then .RFD_DATE = DateTime.Now
                If String.IsNullOrEmpty(.RFC_SLNO) Then
                    Dim sSlno As String = OPBillDAL.OpBillSql(cmd, "SELECT GEN_RFSLNO(?,?) FROM DUAL", Date.Now.Year.ToString, .MH_CODE).ExecuteScalar() & ""
                    .RFC_SLNO = .MH_CODE & sSlno.Remove(0, Math.Min(2, sSlno.Length))
                End If
                If String.IsNullOrEmpty(.RF_NO) Then
                    .RF_NO = OPBillDAL.OpBillSql(cmd, "SELECT GEN_REFUND_NO(?,?,?) FROM DUAL", .RFC_CACR, .CN_CODE, .blcode).ExecuteScalar() & ""
                End If
                ' Unset cheque and expiry dates (Date.MinValue) are stored as DBNull. CObj gives
                ' both If branches the type Object. The order of this array must match the inline
                ' column list below.
                Dim mastVals() As Object = {.RFC_SLNO, .RF_NO, .RFD_DATE, .BMC_SLNO, .RFC_CACR, Val(.RFN_GROAMT), Val(.RFN_DISAMT), Val(.RFN_NETAMT), .RFC_FINYEAR, .RFC_PATIENT,
                    .DMC_SLNO, .RC_CODE, .US_CODE, .OU_CODE, .CN_CODE, .RFC_COLLPRINT, Val(.RPN_RTPTPAYABLE), Val(.RPN_RTTOTCOPAYMENT), Val(.BMN_RTCREDIT), .RFN_CASH,
                    .RFN_CHEQUE, .RFC_CHQNO, If(.RFD_CHQDATE = Date.MinValue, DBNull.Value, CObj(.RFD_CHQDATE)), .RFC_ACCNO, .RFC_BANKNAME, .RFN_CARD, .RFC_CARDNO,
                    .RFC_CARDNAME, If(.RFD_EXPDATE = Date.MinValue, DBNull.Value, CObj(.RFD_EXPDATE)), .RFC_CU_CODE, .MH_CODE, .RFC_MACHINE, .RFC_OSUSER, .RFC_MODULE,
                    Val(.RPN_RTTOTDEDUCT), .RFC_INHOUSE, .RFC_PTCODE, .RFC_REMARKS, .RFN_TOTTAXMast, .RFN_TOTTAXCHMast, .RFN_TOTTAXCRMast, .RFC_TAXONNET, .Rfn_Totcessmast,
                    .Rfn_Totcesschmast, .Rfn_Totcesscrmast, .Sw_Code, .Bp_Code, .Bkc_Code}
                OPBillDAL.OpBillSql(cmd, "INSERT INTO REFUNDBILLMAST (RFC_SLNO, RF_NO, RFD_DATE, BMC_SLNO, RFC_CACR, RFN_GROAMT, RFN_DISAMT, RFN_NETAMT, RFC_FINYEAR, RFC_PATIENT, DMC_SLNO, RC_CODE, " &
                        "US_CODE, OU_CODE, CN_CODE, RFC_COLLPRINT, RPN_RTPTPAYABLE, RPN_RTTOTCOPAYMENT, BMN_RTCREDIT, RFN_CASH, RFN_CHEQUE, RFC_CHQNO, RFD_CHQDATE, RFC_ACCNO, " &
                        "RFC_BANKNAME, RFN_CARD, RFC_CARDNO, RFC_CARDNAME, RFD_EXPDATE, RFC_CU_CODE, MH_CODE, RFC_MACHINE, RFC_OSUSER, RFC_MODULE, RPN_RTTOTDEDUCT, RFC_INHOUSE, " &
                        "RFC_PTCODE, RFC_REMARKS, RFN_TOTTAX, RFN_TOTTAXCH, RFN_TOTTAXCR, RFC_TAXONNET, RFN_TOTCESS, RFN_TOTCESSCH, RFN_TOTCESSCR, SW_CODE, BP_CODE, BKC_CODE) " &
                        "VALUES (" & Marks(mastVals.Length) & ")", mastVals).ExecuteNonQuery()

                For Each oLine As LabRefundDto In LabRefundDetl
                    With oLine
                        ' Line-level OU_CODE, RFC_PATIENT and US_CODE fall back to the master's
                        ' values when they are null or empty. The 30 values match the 30 markers,
                        ' and RFC_CANCEL is fixed as 'N' after them.
                        Dim detlVals() As Object = {LabRefundDto.RFC_SLNO, LabRefundDto.RFD_DATE, If(String.IsNullOrEmpty(.OU_CODE), LabRefundDto.OU_CODE, .OU_CODE), LabRefundDto.BMC_SLNO, .BMC_CNT, .PD_CODE, .LB_CODE,
                            Val(.PDN_RATE), Val(.PDN_QTY), Val(.RFN_QTY), Val(.BMN_DISPER), Val(.RFN_DISAMT), Val(.RFN_NETAMT), If(String.IsNullOrEmpty(.RFC_PATIENT), LabRefundDto.RFC_PATIENT, .RFC_PATIENT),
                            .RPC_SCHEME, Val(.RPN_RTCOPAYMENT), Val(.RPN_RTDEDUCT), .RFC_IPOPPKCODE, .RFC_IPOPPACKAGE, If(String.IsNullOrEmpty(.US_CODE), LabRefundDto.US_CODE, .US_CODE), LabRefundDto.MH_CODE,
                            .RFC_TAXCODE, .RFN_TAXPER, .RFN_TOTTAX, .RFN_TOTTAXCH, .RFN_TOTTAXCR, .Rfn_Cessper, .Rfn_Totcess, .Rfn_Totcessch, .Rfn_Totcesscr}
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO REFUNDBILLDETL (RFC_SLNO, RFD_DATE, OU_CODE, BMC_SLNO, BMC_CNT, PD_CODE, LB_CODE, PDN_RATE, PDN_QTY, RFN_QTY, BMN_DISPER, RFN_DISAMT, " &
                                "RFN_NETAMT, RFC_PATIENT, RPC_SCHEME, RPN_RTCOPAYMENT, RPN_RTDEDUCT, RFC_IPOPPKCODE, RFC_IPOPPACKAGE, US_CODE, MH_CODE, RFC_TAXCODE, RFN_TAXPER, " &
                                "RFN_TOTTAX, RFN_TOTTAXCH, RFN_TOTTAXCR, RFN_CESSPER, RFN_TOTCESS, RFN_TOTCESSCH, RFN_TOTCESSCR, RFC_CANCEL) VALUES (" & Marks(detlVals.Length) & ", 'N')",
                                detlVals).ExecuteNonQuery()
                        ' Adds the refunded quantity and amount to the matching bill line; cancel
                        ' mode reverses exactly this. The bill total is increased once, after the
                        ' loop, by the master's RFN_NETAMT.
                        OPBillDAL.OpBillSql(cmd, "UPDATE BILLDETL SET BDN_REFUND = NVL(BDN_REFUND,0) + ?, BDN_REFUNDAMT = NVL(BDN_REFUNDAMT,0) + ? WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ?",
                                Val(.RFN_QTY), Val(.RFN_NETAMT), LabRefundDto.BMC_SLNO, .BMC_CNT, .PD_CODE).ExecuteNonQuery()
                    End With
                Next
                OPBillDAL.OpBillSql(cmd, "UPDATE BILLMAST SET BMN_REFUND = NVL(BMN_REFUND,0) + ? WHERE BMC_SLNO = ?", Val(.RFN_NETAMT), .BMC_SLNO).ExecuteNonQuery()

                ' Request numbers arrive as one comma-separated string, and spaces and single
                ' quotes are stripped from each. For example, "'A1', 'A2'" gives the values A1 and
                ' A2. With the user code and refund serial first, the list holds 4 values, so
                ' Marks(4 - 2) produces the two IN markers.
                If _IsBasedOnRequest AndAlso Not String.IsNullOrEmpty(_RequestSlnos) Then
                    Dim reqVals As New List(Of Object) From {.US_CODE, .RFC_SLNO}
                    For Each sReq As String In _RequestSlnos.Split(","c)
                        reqVals.Add(sReq.Trim().Trim("'"c).Trim())
                    Next
                    OPBillDAL.OpBillSql(cmd, "UPDATE REFUNDREQMAST SET RFC_CLOSE = 'Y', RFC_CLS_USCODE = ?, RFD_CLS_DATE = SYSDATE, RFC_MODULECONVSLNO = ? WHERE RRC_SLNO IN (" & Marks(reqVals.Count - 2) & ")",
                            reqVals.ToArray()).ExecuteNonQuery()
                End If
                trans.Commit()
                conn.Close()
                ' The serial is returned only after the commit; on failure the result is "".
                Return .RFC_SLNO
            End With
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' No exception reaches the caller, so an empty string is the only sign that nothing
            ' was saved.
            Return ""
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds count comma-separated "?" markers, for example Marks(3) gives "?, ?, ?" and Marks(0)
    ''' gives an empty string. It keeps marker counts tied to the length of the value arrays.
    ''' </summary>
    Private Shared Function Marks(ByVal count As Integer) As String
        Return String.Join(", ", Enumerable.Repeat("?", count).ToArray())
    End Function

    ''' <summary>
    ''' Returns a new array with the extra values after the originals, so one base array can feed
    ''' both the hold insert and the final insert.
    ''' </summary>
    Private Shared Function Append(ByVal values() As Object, ByVal ParamArray more() As Object) As Object()
        Return values.Concat(more).ToArray()
    End Function
End Class
