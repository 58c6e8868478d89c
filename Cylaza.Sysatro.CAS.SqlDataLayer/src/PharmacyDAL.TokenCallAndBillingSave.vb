' Pharmacy data-access routines that record a token call, a department return and a bill, each
' inside a single database transaction. UpdateCallTokenDetails and SaveDepartmentReturn pass a
' lambda to OPBillDAL.SaveInTransaction, and every statement in that lambda runs on the command it
' supplies. SaveBilling opens its own connection and transaction, so it can return the new serial
' number and rethrow failures. All statements use positional OleDb "?" placeholders, so parameters
' must be added in exactly the order the placeholders appear. Serial numbers are read as the
' table's maximum plus one on the same command, before the inserts that use them.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Calls today's pharmacy billing token iToken of the outlet (the Tvautotokens 'PB' queue that
    ''' GetTokenDetails and GetTokenListDetails read): the token called before at the same room
    ''' (trnSlno) is released, and this one is marked called at counter cnCode and room, not
    ''' skipped, with its call count raised by one and the call time. sMode "A" marks it arrived
    ''' instead. Returns "token,calls" like GetTokenDetails, or Nothing on failure.
    ''' </summary>
    Public Function UpdateCallTokenDetails(ByVal ouCode As String, ByVal cnCode As String, ByVal iToken As String, Optional ByVal sMode As String = "", Optional ByVal trnSlno As String = "") As String
        ' Read once, outside the lambda, so the update and the count query both filter on the same
        ' hospital code. This needs a current HTTP session.
        Dim hoCode As String = CStr(HttpContext.Current.Session("HoCode")) & ""
        ' Captured by the lambda and set only when the final select runs. It keeps its initial
        ' value if the lambda stops earlier.
        Dim sCalledCount As String = ""
        ' The flag SaveInTransaction returns decides between the "token,calls" result and Nothing.
        Dim bSaved As Boolean = OPBillDAL.SaveInTransaction("PharmacyDAL", "UpdateCallTokenDetails", Sub(cmd As OleDbCommand)
            Dim strSQL As String = ""
            ' Arrival mode sets only the arrival flag and time. The call count, counter and room
            ' are not touched, and no earlier call at the room is released.
            If sMode = "A" Then
                strSQL = "Update Tvautotokens Set Ttc_Arrived = 'Y', Ttd_Arrivedtime = Sysdate "
            Else
                ' The release runs only when a room is given. Its filter is just the room, today's
                ' date and the called flag, so any token called there today loses its flag before
                ' this one is marked. The room then ends with this token as its called one.
                If trnSlno <> "" Then
                    cmd.CommandText = "Update Tvautotokens Set Ttc_Called = 'N' Where Ttc_Called = 'Y' And Ttn_Trnslno = ? And Ttd_Date = Trunc(Sysdate)"
                    cmd.Parameters.AddWithValue("?", trnSlno)
                    cmd.ExecuteNonQuery()
                    ' Cleared so the room parameter is not carried into the placeholder list of
                    ' the main update.
                    cmd.Parameters.Clear()
                End If
                ' Nvl makes a first call count 1 rather than null. Resetting Ttc_Skipped means a
                ' token that was skipped and is called again no longer counts as skipped.
                strSQL = "Update Tvautotokens Set Ttc_Called = 'Y', Ttc_Skipped = 'N', Ttc_Noofcalls = Nvl(Ttc_Noofcalls,0) + 1, Ttd_Calltime = Sysdate, "
                strSQL = strSQL & "Cn_Code = ?, Ttn_Trnslno = ? "
                ' These two are added before the WHERE parameters to match placeholder order:
                ' counter, room, then outlet, hospital, token. In arrival mode the three WHERE
                ' parameters are the only ones.
                cmd.Parameters.AddWithValue("?", cnCode & "")
                cmd.Parameters.AddWithValue("?", trnSlno & "")
            End If
            ' The same WHERE clause is appended to either statement. Trim lets a padded type value
            ' still match 'PB'.
            strSQL = strSQL & "Where Ttd_Date = Trunc(Sysdate) And Ou_Code = ? And Trim(Ttc_Type) = 'PB' And Mh_Code = ? And Ttn_Token = ?"
            cmd.Parameters.AddWithValue("?", ouCode & "")
            cmd.Parameters.AddWithValue("?", hoCode)
            cmd.Parameters.AddWithValue("?", iToken & "")
            ' CommandText is assigned only once both the SQL text and its parameters are complete.
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            ' Read back inside the same transaction, so the count includes the increment just
            ' made. Max with Nvl yields one value, 0 when no row matched.
            cmd.CommandText = "Select Nvl(Max(Ttc_Noofcalls),0) From Tvautotokens Where Ttd_Date = Trunc(Sysdate) And Ou_Code = ? And Trim(Ttc_Type) = 'PB' And Mh_Code = ? And Ttn_Token = ?"
            cmd.Parameters.AddWithValue("?", ouCode & "")
            cmd.Parameters.AddWithValue("?", hoCode)
            cmd.Parameters.AddWithValue("?", iToken & "")
            ' Concatenation turns the scalar object into text for the result string.
            sCalledCount = cmd.ExecuteScalar() & ""
        End Sub)
        ' For example, token "17" called twice before and now called again returns "17,3".
        Return If(bSaved, iToken & "," & sCalledCount, Nothing)
    End Function

    ''' <summary>
    ''' Saves a department return in one transaction: per return header a DEPTRETMAST row (number
    ''' from gen_DEPTRETMASTDRNO of the receiving outlet, as GetDeptRetMastDrNo takes it, and the
    ''' next DRC_SLNO, set on the DTO) and its DEPTRETDETL lines (the header's pbilldetlDtoList, or
    ''' DeptReturnDetlList when that is empty), the rows SearchDepartmentReturn, LoadSearchData and
    ''' DeleteDeptReturn work on (the database adds the returned quantity to IDN_RETQTY of the
    ''' issue line it came from, which GetIssueDetails shows IDN_QTY less, and moves the stock:
    ''' functions/stock_quantities.sql), and OUT_MED_PROCESSDATE runs for the outlet as
    ''' SaveDepatmentIssue does. False after rollback and logging.
    ''' </summary>
    Public Function SaveDepartmentReturn(ByVal DeptReturnDtoList As List(Of DeptReturnDto), ByVal DeptReturnDetlList As List(Of DeptReturnDetl)) As Boolean
        ' The SaveInTransaction flag is returned directly. Every header runs in one transaction,
        ' so a failure on any header undoes all of them.
        Return OPBillDAL.SaveInTransaction("PharmacyDAL", "SaveDepartmentReturn", Sub(cmd As OleDbCommand)
            For Each mast As DeptReturnDto In DeptReturnDtoList
                ' The header's own lines win when it has any. Each header without its own lines
                ' falls back to the same shared DeptReturnDetlList.
                Dim lines As List(Of DeptReturnDetl) = If(mast.pbilldetlDtoList IsNot Nothing AndAlso mast.pbilldetlDtoList.Count > 0, mast.pbilldetlDtoList, DeptReturnDetlList)
                ' A header with no lines is skipped entirely: no number is drawn, no rows are
                ' written and the process-date call does not run.
                If lines Is Nothing OrElse lines.Count = 0 Then Continue For
                ' The header's outlet, and the outlet used for the return-number series, come from
                ' the first line. Detail rows still carry each line's own OU_CODE.
                Dim ouCode As String = lines(0).OU_CODE & ""
                ' Values set on the DTO take precedence. The first line supplies the hospital and
                ' user codes only when the DTO's are empty.
                Dim mhCode As String = If(String.IsNullOrEmpty(CType(mast, DTO).MultiHospitalCode), lines(0).DDC_MHCODE & "", CType(mast, DTO).MultiHospitalCode)
                Dim usCode As String = If(String.IsNullOrEmpty(CType(mast, DTO).UserCode), lines(0).US_CODE & "", CType(mast, DTO).UserCode)

                ' The return number is generated per header, inside the transaction, for the first
                ' line's outlet.
                Dim drNo As String = CStr(OPBillDAL.OpBillSql(cmd, "select gen_DEPTRETMASTDRNO(?) from dual", ouCode).ExecuteScalar())
                ' TO_NUMBER makes the maximum numeric, so "10" counts as higher than "9". For
                ' example, a highest DRC_SLNO of 41 gives "42". The value is written back to the
                ' DTO and links the detail rows inserted below.
                mast.DRC_SLNO = CStr(OPBillDAL.OpBillSql(cmd, "select NVL(MAX(TO_NUMBER(DRC_SLNO)),0)+1 from DEPTRETMAST").ExecuteScalar())
                ' The cancel flag is fixed at 'N' and the date is the database's SYSDATE. Val
                ' converts the amount text to a number before binding.
                OPBillDAL.OpBillSql(cmd, "INSERT INTO DEPTRETMAST (DR_NO,DRC_SLNO,DRD_DATE,OU_CODE,DRC_OUCODE,DRN_AMOUNT,DRC_CANCEL,US_CODE,DRC_TYPE,DRC_MRPTYPE,DRC_FINYEAR,DRC_MHCODE) " &
                                    "VALUES (?,?,SYSDATE,?,?,?,'N',?,?,?,?,?)",
                                    drNo, mast.DRC_SLNO, ouCode, lines(0).DRC_OUCODE & "", Val(mast.DRN_AMOUNT), usCode, mast.DRC_TYPE & "", mast.DRC_MRPTYPE & "", mast.DRC_FINYEAR & "", mhCode).ExecuteNonQuery()

                ' Every line is inserted under the header's DRC_SLNO. DRC_NO falls back to the
                ' line's ITC_SLNO when empty.
                For Each det As DeptReturnDetl In lines
                    ' Seventeen placeholders precede SYSDATE, and 'N' is fixed for DRC_CANCEL. The
                    ' argument list must keep this order. Quantities, rates and amounts pass
                    ' through Val.
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO DEPTRETDETL (DRC_SLNO,DRC_NO,IT_CODE,SU_CODE,DRC_BATCHNO,DRD_EXPDATE,DRN_QTY,DRC_MRPTYPE,DRN_MRP,TX_CODE,DRC_PURTYPE,DRN_PRATE," &
                                        "OU_CODE,OUC_STOCK,DRC_OUCODE,DRN_STRIP,DRC_BATCHRQD,DRD_DATE,DRN_AMOUNT,DRC_CANCEL,DRN_PACK,TXN_SALPER,ITC_DOCTYPE,ITC_DOCNO,IMC_SLNO," &
                                        "PDN_BARCODE,ITN_ORIGINALMRP,DPC_ITC_BREAKABLE,DPN_ITN_BREAKQTY,DDC_MHCODE) " &
                                        "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,SYSDATE,?,'N',?,?,?,?,?,?,?,?,?,?)",
                                        mast.DRC_SLNO, If(String.IsNullOrEmpty(det.DRC_NO), det.ITC_SLNO, det.DRC_NO), det.IT_CODE, det.SU_CODE, det.DRC_BATCHNO,
                                        det.DRD_EXPDATE, Val(det.DRN_QTY), det.DRC_MRPTYPE, Val(det.DRN_MRP),
                                        det.TX_CODE, det.DRC_PURTYPE, Val(det.DRN_PRATE), det.OU_CODE, det.OUC_STOCK, det.DRC_OUCODE, Val(det.DRN_STRIP),
                                        det.DRC_BATCHRQD, Val(det.DRN_AMOUNT), Val(det.DRN_PACK), Val(det.TXN_SALPER), det.ITC_DOCTYPE, det.ITC_DOCNO,
                                        det.IMC_SLNO, det.PDN_BARCODE, det.ITN_ORIGINALMRP, det.DPC_ITC_BREAKABLE, Val(det.DPN_ITN_BREAKQTY), mhCode).ExecuteNonQuery()
                Next

                ' Runs once per saved header after its lines are inserted, so an outlet with
                ' several headers in one call runs it several times.
                OPBillDAL.OpBillSql(cmd, "BEGIN OUT_MED_PROCESSDATE(SYSDATE,?);END;", ouCode).ExecuteNonQuery()
            Next
        End Sub)
    End Function

    ''' <summary>
    ''' Saves a pharmacy bill in one transaction. sFrom "HOLD" parks it in PBILLMAST_HOLD /
    ''' PBILLDETL_HOLD (the rows GetHoldBillDetails and LoadHoldBillDetails read) under the next
    ''' PBN_SLNO and returns it. Otherwise the bill gets the next BMC_SLNO (as SaveIssueToPatient
    ''' numbers PBILLMAST) and BM_NO from gen_pha_billno unless the DTO brings one (both set back
    ''' on the DTO); its PBILLMAST row and one PBILLDETL row per line not removed (the rows
    ''' PB_BilledDetails reads); for lines from a drug request (Dr_Slno, else prSlno) the billed
    ''' quantity goes to PATDRGBILLDET and PATDRGREQDET and the request carries the bill, closed
    ''' when IsCloseRequest is "Y" (what PB_BillCancel undoes); the adjusted advances go to
    ''' OPBILLADV (module PBL); sReason, when given, is logged to APPLOG; OUT_MED_PROCESSDATE runs
    ''' for the outlet. Returns BMC_SLNO. opcreditcoll and partpay are not used. On failure it rolls
    ''' back, logs and throws.
    ''' </summary>
    Public Function SaveBilling(ByVal _billingdto As PharmacyDTO, ByVal _ListBilling As List(Of PharmacyDTO), ByVal _ListAdvance As List(Of BillingDto), Optional ByVal sFrom As String = "", Optional ByVal opcreditcoll As String = "", Optional ByVal partpay As String = "", Optional ByVal prSlno As String = "", Optional ByVal sReason As String = "") As String
        ' Uses its own connection and transaction rather than SaveInTransaction. cmd and conn are
        ' disposed in Finally on every path, including the early return for a held bill.
        Dim appSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim trans As OleDbTransaction = Nothing
        ' Hold mode is decided once here and selects between two disjoint save paths.
        Dim holdMode As Boolean = (sFrom = "HOLD")
        Try
            conn.ConnectionString = appSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            trans = conn.BeginTransaction
            cmd.Transaction = trans
            Dim lines As New List(Of PharmacyDTO)
            ' Nothing entries and removed lines are dropped before either path runs. The line
            ' counters below therefore number only kept lines; with three lines and the middle one
            ' removed, the rest become 1 and 2.
            If _ListBilling IsNot Nothing Then lines.AddRange(_ListBilling.Where(Function(l) l IsNot Nothing AndAlso Not l.IsRemoved))
            With _billingdto
                ' The session's hospital code is written back onto the DTO. It then feeds the
                ' master rows and the OPBILLADV rows.
                If String.IsNullOrEmpty(.MH_Code) Then .MH_Code = HttpContext.Current.Session("HoCode") & ""
                ' An unset date (Date.MinValue) becomes the current time. It is stored on the DTO,
                ' so master, detail and log rows share it.
                If .BillDate = Date.MinValue Then .BillDate = DateTime.Now
                Dim sUser As String = If(String.IsNullOrEmpty(.UserCode), HttpContext.Current.Session("UserCode") & "", .UserCode)
                ' Each pair of alternate properties resolves the same way: the first one wins when
                ' it is non-empty, otherwise the second is used. This applies to the scheme,
                ' discount authority and counter.
                Dim sScheme As String = If(String.IsNullOrEmpty(.sccode), .scheme, .sccode)
                Dim sDaCode As String = If(String.IsNullOrEmpty(.DiscountAuthorty), .DiscountAthority, .DiscountAuthorty)
                Dim sCounter As String = If(String.IsNullOrEmpty(.CounterCode), .centrecode, .CounterCode)

                If holdMode Then
                    ' Held bills have their own serial series in PBILLMAST_HOLD, separate from
                    ' BMC_SLNO. The number is stored on the DTO and returned.
                    .SlNo = CStr(OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(PBN_SLNO),0)+1 FROM PBILLMAST_HOLD").ExecuteScalar())
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO PBILLMAST_HOLD (PBN_SLNO, OU_CODE, PC_CNTRCODE, BMD_DATE, BMC_CACR, BMC_IPOP, PT_NO, HOC_PTNAME, CU_CODE, DO_CODE, US_CODE, SA_CODE, " &
                          "DA_CODE, BMN_ADVAMOUNT, INS_SLNO, BMC_INSCLAME, CO_CODE, BMN_YEARAGE, BMN_MONTHAGE, BMN_DAYAGE, BMC_REMARK, MH_CODE, BMC_REFDOCODE, BMC_MOBILENO, " &
                          "BMC_LOADD1, BMC_LOADD2, DC_CODE, CA_CODE, BMC_PTCODE, PTC_SEX, BMN_BILLTOCKEN, INS_PHAPPROVALCODE, BMC_EMPCODE, SC_CODE) " &
                          "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                          Val(.SlNo), .OuCode, sCounter, .BillDate, .billType, .billMode, .PatientNo, .PatientName, .CustomerCode, .Doctor, sUser, .sa_Code,
                          sDaCode, .Advance, .insslno, .Bmc_Insclame, .cocode, Val(.Ptn_YearAge & ""), Val(.Ptn_MonthAge & ""), Val(.Ptn_DayAge & ""), .remarks, .MH_Code, .RefDoctor, .PtMobile,
                          .PtAddress1, .PtAddress2, .DiscountCategory, .CreditAuthorty, .PatientType, .Ptc_Sex, .Bmn_Billtoken, .Ins_Phapprovalcode, .Bmc_EmpCode, sScheme).ExecuteNonQuery()
                    ' Hold lines are numbered from 1 as ITN_SLNO, in list order.
                    Dim nHold As Integer = 0
                    For Each oLine As PharmacyDTO In lines
                        nHold += 1
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO PBILLDETL_HOLD (PBN_SLNO, ITN_SLNO, IT_CODE, BDN_QTY, BDN_LOOSE, RPC_SCHEME, BMN_DISAMT, BMN_DISPER, RPN_COPAYMENTPER, RPN_COPAYMENT, " &
                              "PDN_BARCODE, PBC_IPOPPAKAGE, BDC_SALETYPE, DR_SLNO, INS_PHDTLAPPROVALCODE, INS_MEDAPPREQ, TX_CODE) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                              Val(.SlNo), nHold, oLine.medicineCode, oLine.quantity, oLine.loose, oLine.Insured, oLine.DiscAmount, oLine.DiscPerc, oLine.copaymentperc, oLine.coPayment,
                              oLine.barcode, oLine.package, oLine.saleType, If(String.IsNullOrEmpty(oLine.Dr_Slno), prSlno, oLine.Dr_Slno), oLine.approvalCode, oLine.approvalReqrd,
                              oLine.txcode).ExecuteNonQuery()
                    Next
                    ' The hold path commits and returns here. No bill number is generated, and no
                    ' PBILLMAST, request, advance, log or process-date step runs for a held bill.
                    trans.Commit()
                    conn.Close()
                    Return .SlNo
                End If

                ' The next BMC_SLNO is computed numerically with TO_NUMBER and stored on the DTO.
                ' That is how the caller receives it, besides the return value.
                .SlNo = OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(TO_NUMBER(BMC_SLNO)),0)+1 FROM PBILLMAST").ExecuteScalar() & ""
                ' A bill number the caller already supplies is kept. Otherwise gen_pha_billno
                ' derives one from bill type, patient kind and outlet.
                If String.IsNullOrEmpty(.BillNo) Then
                    .BillNo = OPBillDAL.OpBillSql(cmd, "SELECT gen_pha_billno(?,?,?,?) FROM DUAL", .billType, .bmcPatient, .OuCode, "").ExecuteScalar() & ""
                End If
                ' NVL(?, FN_GETFINYEAR(SYSDATE)) lets the database derive the financial year when
                ' none is given. The cheque number falls back from bmcCheckNo to ChequeNo, and
                ' BMC_CANCEL is fixed at 'N'.
                OPBillDAL.OpBillSql(cmd, "INSERT INTO PBILLMAST (BMC_SLNO, BM_NO, BMD_DATE, PT_NO, HOC_PTNAME, SA_CODE, PTC_SEX, IP_NO, VSC_SLNO, OU_CODE, DO_CODE, BD_CODE, PC_CNTRCODE, " &
                      "BMC_CACR, BMC_IPOP, CU_CODE, INS_SLNO, SC_CODE, DA_CODE, DC_CODE, CA_CODE, BMN_DISPER, BMN_DISAMT, BMN_GRAMT, BMN_NETAMT, BMN_ROUND, BMN_COLLECTED, " &
                      "BMN_CREDIT, BMN_CASH, BMN_CHEQUE, BMN_CARD, RPN_PTPAYABLE, RPN_TOTCOPAYMENT, RPN_FINALPTPAYABLE, BMN_SALETAXCH, BMN_SALETAXCR, BMN_CESSCH, BMN_CESSCR, " &
                      "BMN_TAXSPLIT1CH, BMN_TAXSPLIT1CR, BMN_TAXSPLIT2CH, BMN_TAXSPLIT2CR, BMN_CGSTAMT, BMN_SGSTAMT, BMN_IGSTAMT, BMC_IGSTBILL, BMC_PATIENT, BMC_FINYEAR, " &
                      "BMC_PINHOUSE, BMC_PTCODE, BMC_MODULE, BMC_MACHINE, BMC_OSUSER, BMC_LOADD1, BMC_LOADD2, BMC_MOBILENO, BMC_NATIONALITY, BMC_CIVILCARDNO, US_CODE, MH_CODE, " &
                      "BMN_ADVAMOUNT, BMC_CASHTYPE, BMC_NAME, BMC_CHQNO, BMD_CHQDATE, BMC_ACCNO, BMC_CARDNO, BMC_CARDNAME, BMD_EXPDATE, BMC_CCAUTHCODE, BMN_PCOLLEDCASH, " &
                      "BMN_PBALANCECASHRETURN, BMC_INSCLAME, INS_PHAPPROVALCODE, BMC_EMPCODE, CO_CODE, BMN_YEARAGE, BMN_MONTHAGE, BMN_DAYAGE, BMC_REFDOCODE, BMC_REMARK, " &
                      "BMN_BILLTOCKEN, BMC_B2BCUSTOMER, BMC_BANKTRANSTYPE, SW_CODE, BP_CODE, BKC_CODE, BMC_SWBKCODE, BMC_COPAYDED_INSSLNO, BMC_COPAYDED_CUCODE, " &
                      "BMN_COPAYDED_CREDIT, BMC_COPAYDED_SPLIT, BMC_PONUMBER, BMC_EWAYBILLNO, BMC_CARRIERNAME, BMC_COLLUSCODE, BMD_COLLDATE, BMC_COLLCNCODE, CMT_CODE, " &
                      "BMC_BILLNOPREFIX, BMC_CANCEL) " &
                      "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " &
                      "NVL(?, FN_GETFINYEAR(SYSDATE)), ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " &
                      "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 'N')",
                      .SlNo, .BillNo, .BillDate, .PatientNo, .PatientName, .sa_Code, .Ptc_Sex, .IpNo, .vsc_slno, .OuCode, .Doctor, .bdcode, sCounter,
                      .billType, .billMode, .CustomerCode, .insslno, sScheme, sDaCode, .DiscountCategory, .CreditAuthorty, .DiscPerc, .DiscAmount, .GrossAmount, .NetAmount, .roundedAmt, .CollectedAmt,
                      .bmcCredit, .bmcCah, .cheque, .card, .ptPayable, .coPayment, Val(.finalptpayable & ""), .salesTaxCash, .salesTaxCredit, .cessCash, .cessCredit,
                      .Bmn_Taxsplit1Ch, .Bmn_Taxsplit1Cr, .Bmn_Taxsplit2Ch, .Bmn_Taxsplit2Cr, Val(.totCGSTAmt & ""), Val(.totSGSTAmt & ""), .IGSTAmt, .IGSTBill, .bmcPatient, .finyear,
                      .bmc_InHouse, .PatientType, .bmc_Module, .bmc_Machine, .bmc_OsUser, .PtAddress1, .PtAddress2, .PtMobile, .PtNationality, .civilCardNo, sUser, .MH_Code,
                      .Advance, .CashType, .bmcName, If(String.IsNullOrEmpty(.bmcCheckNo), .ChequeNo, .bmcCheckNo), .bmcCheckDate, .bmcAccountNo, .bmcCardNo, .bmcCardName, .cardexpirydate, .ccauthcode, .pcollectedcash,
                      .BalanceCashReturn, .Bmc_Insclame, .Ins_Phapprovalcode, .Bmc_EmpCode, .cocode, Val(.Ptn_YearAge & ""), Val(.Ptn_MonthAge & ""), Val(.Ptn_DayAge & ""), .RefDoctor, .remarks,
                      .Bmn_Billtoken, .bmc_b2bcustomer, .Bmc_Banktranstype, .Sw_Code, .Bp_Code, .Bkc_Code, .BMC_SWBKCODE, .Bmc_Copayded_Insslno, .Bmc_Copayded_Cucode,
                      .Bmn_Copayded_Credit, .Bmc_Copayded_Split, .PONumber, .EwayBillNo, .CarrierName, .collectedusercode, .collectiondate, .collectedcountercode, .ComplementCode,
                      .BillnoPrefix).ExecuteNonQuery()

                Dim nLine As Integer = 0
                ' Request numbers are collected once each, so every request header is updated a
                ' single time after all lines.
                Dim requests As New List(Of String)
                For Each oLine As PharmacyDTO In lines
                    nLine += 1
                    ' A line without its own outlet is stored under the bill's outlet. BDN_SLNO
                    ' takes the running counter, so the numbers follow the kept lines without
                    ' gaps.
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO PBILLDETL (BMC_SLNO, BM_NO, BMD_DATE, OU_CODE, BMC_CACR, IT_CODE, ITC_DOCNO, ITD_DOCDT, ITC_DOCTYPE, ITC_SLNO, ITC_BATCHNO, ITD_EXPDATE, " &
                          "ITN_PRATE, ITC_PURTYPE, ITN_MRP, ITN_ACTMRP, ITN_ORIGINALMRP, ITC_MRPTYPE, ITN_STRIP, ITN_PACK, SU_CODE, MCC_STOCKABLE, MCC_BATCHRQD, BDN_QTY, BDN_LOOSE, " &
                          "BDN_AMOUNT, TX_CODE, PBC_ACTTXCODE, TXN_SALPER, BMN_SALETAX, BMN_CESS, PBN_CESSPER, BDN_TOTTAXCH, BDN_TOTTAXCR, BDN_TAXSPLIT1CH, BDN_TAXSPLIT1CR, " &
                          "BDN_TAXSPLIT2CH, BDN_TAXSPLIT2CR, BDN_CGSTPER, BDN_CGSTAMT, BDN_SGSTPER, BDN_SGSTAMT, BDN_IGSTPER, BDN_IGSTAMT, BDC_TAXONNET, BMN_DISPER, BMN_DISAMT, " &
                          "RPN_COPAYMENTPER, RPN_COPAYMENT, RPC_SCHEME, PBC_ITC_BREAKABLE, PBN_ITN_BREAKQTY, PDN_BARCODE, BDN_SLNO, OPC_SLNO, BDC_SALETYPE, BDN_SALEQTY, " &
                          "INS_PHDTLAPPROVALCODE, INS_MEDAPPREQ, PBC_IPOPPAKAGE, PBC_IPOPPKCODE, BDC_CANCEL) " &
                          "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, " &
                      "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 'N')",
                          .SlNo, .BillNo, .BillDate, If(String.IsNullOrEmpty(oLine.OuCode), .OuCode, oLine.OuCode), .billType, oLine.medicineCode, oLine.docno, oLine.docDT,
                          oLine.docType, oLine.itcslno, oLine.batchNo, oLine.expiryDate,
                          oLine.prate, oLine.purtype, oLine.mrp, oLine.Actmrp, oLine.originalmrp, oLine.MRPtype, oLine.strip, Val(oLine.pack & ""), oLine.sucode, oLine.stockable,
                          oLine.batchrqd, oLine.quantity, oLine.loose,
                          oLine.amount, oLine.txcode, oLine.Acttxcode, Val(oLine.salesperc & ""), Val(oLine.salestax & ""), Val(oLine.cess & ""), Val(oLine.Cessperc & ""),
                          oLine.bdn_tottaxch, oLine.bdn_tottaxcr, oLine.Bmn_Taxsplit1Ch, oLine.Bmn_Taxsplit1Cr,
                          oLine.Bmn_Taxsplit2Ch, oLine.Bmn_Taxsplit2Cr, Val(oLine.CGSTPerc & ""), Val(oLine.CGSTAmt & ""), Val(oLine.SGSTPerc & ""), Val(oLine.SGSTAmt & ""),
                          oLine.IGSTPer, oLine.IGSTAmt, oLine.taxOnNet, oLine.DiscPerc, oLine.DiscAmount,
                          oLine.copaymentperc, oLine.coPayment, oLine.Insured, oLine.breakable, oLine.breakQty, oLine.barcode, nLine, oLine.opcslno, oLine.saleType, Val(oLine.saleQty & ""),
                          oLine.approvalCode, oLine.approvalReqrd, oLine.package, oLine.pkCode).ExecuteNonQuery()

                    ' A line billed against a drug request: the billed quantity is kept per
                    ' request and item, as PB_BillCancel gives it back.
                    Dim sDrSlno As String = If(String.IsNullOrEmpty(oLine.Dr_Slno), prSlno & "", oLine.Dr_Slno)
                    ' prSlno applies to every line that lacks its own Dr_Slno. When neither is
                    ' set, the line is billed with no request bookkeeping.
                    If sDrSlno <> "" Then
                        ' The requested item may differ from the one sold. Request rows are keyed
                        ' on the original code, while DRC_SALECODE records the code actually
                        ' dispensed.
                        Dim sReqItem As String = If(String.IsNullOrEmpty(oLine.OrgmedicineCode), oLine.medicineCode, oLine.OrgmedicineCode)
                        ' Cancelled quantities start at 0, so a later cancellation has a baseline
                        ' to add to.
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO PATDRGBILLDET (DR_SLNO, IT_CODE, BMC_SLNO, DRC_SALECODE, DRN_SALEQTY, DRN_SALELOOSE, DRN_CANQTY, DRN_CANLOOSE) VALUES (?, ?, ?, ?, ?, ?, 0, 0)",
                              sDrSlno, sReqItem, .SlNo, oLine.medicineCode, oLine.quantity, oLine.loose).ExecuteNonQuery()
                        ' Quantities accumulate, with Nvl treating a null as 0, so several bills
                        ' against one request line add up. The line is also marked and given the
                        ' line's Rs_Code.
                        OPBillDAL.OpBillSql(cmd, "UPDATE PATDRGREQDET SET DRN_SALEQTY = NVL(DRN_SALEQTY,0) + ?, DRN_SALELOOSE = NVL(DRN_SALELOOSE,0) + ?, DRC_MARK = 'Y', RS_CODE = ? WHERE DR_SLNO = ? AND IT_CODE = ?",
                              oLine.quantity, oLine.loose, oLine.Rs_Code, sDrSlno, sReqItem).ExecuteNonQuery()
                        ' Contains keeps the list distinct when several lines share one request.
                        If Not requests.Contains(sDrSlno) Then requests.Add(sDrSlno)
                    End If
                Next
                For Each sDrSlno As String In requests
                    ' DRC_CANCEL becomes "Y" only when IsCloseRequest is exactly "Y". Any other
                    ' value leaves the request without that mark while still linking it to the
                    ' bill.
                    OPBillDAL.OpBillSql(cmd, "UPDATE PATDRGREQMST SET BMC_SLNO = ?, DRC_CANCEL = ? WHERE DR_SLNO = ?", .SlNo, If(.IsCloseRequest = "Y", "Y", ""), sDrSlno).ExecuteNonQuery()
                Next

                ' A Nothing advance list is treated as empty. Advances without Ar_Slno are
                ' skipped, and each remaining one links to the bill under module 'PBL'.
                For Each oAdv As BillingDto In If(_ListAdvance, New List(Of BillingDto))
                    If String.IsNullOrEmpty(oAdv.Ar_Slno) Then Continue For
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO OPBILLADV (OPC_SLNO, AR_SLNO, OAC_AMOUNT, OAC_CANCEL, OAC_MHCODE, OAC_MODULE) VALUES (?, ?, ?, 'N', ?, 'PBL')",
                          .SlNo, oAdv.Ar_Slno, Val(oAdv.Oac_Amount & ""), .MH_Code).ExecuteNonQuery()
                Next

                ' The reason is trimmed and cut to 50 characters; a 70-character reason is stored
                ' as its first 50. The logged document is "BILLING " followed by the trimmed
                ' patient number.
                If Not String.IsNullOrEmpty(sReason) Then
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO APPLOG (APC_MODULE, APD_DATE, APC_DOCNO, APD_DOCDATE, APC_TYPE, APC_BEFORE, APC_ACTION, APC_AFTER, PT_NO, US_CODE, APC_REASON, DA_CODE) " &
                          "VALUES ('PH', SYSDATE, ?, ?, 'PHARMACY BILLING', '', 'I', ?, ?, ?, ?, ' ')",
                          .SlNo, .BillDate, "BILLING " & (.PatientNo & "").Trim, .PatientNo, sUser, Left(sReason.Trim, 50)).ExecuteNonQuery()
                End If

                ' Runs after every row is written and before the commit, so its effects commit or
                ' roll back with the bill.
                OPBillDAL.OpBillSql(cmd, "BEGIN OUT_MED_PROCESSDATE(SYSDATE,?); END;", .OuCode).ExecuteNonQuery()
                trans.Commit()
                conn.Close()
                Return .SlNo
            End With
        Catch ex As Exception
            ' Rollback happens only if a transaction was begun. A failure in opening the
            ' connection is just logged and rethrown.
            If trans IsNot Nothing Then trans.Rollback()
            ' Logs the class and method names, the message and the request URL. This needs a
            ' current HttpContext.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as the inner exception, so callers see a fixed
            ' message with the cause attached.
            Throw New Exception("Failed to save the bill", ex)
        Finally
            ' Finally disposes the command and connection after both the commit paths and the
            ' failure path.
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
