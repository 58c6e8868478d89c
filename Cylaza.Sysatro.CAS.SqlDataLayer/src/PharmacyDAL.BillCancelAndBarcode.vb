' Backs pharmacy billing with three OleDb data methods: cancelling a bill across the tables that
' depend on it, listing barcoded stock that is still sellable for an outlet, and listing
' customers. Cancellation first reads the bill header, because the flags and amounts it holds
' decide which later steps run. It then cancels the bill and its details, resets its token,
' cancels its advances and receipts, reverses its quantities on the drug requests, calls the
' credit limit routines and writes an APPLOG row, all in one transaction. Each method opens its
' own connection from AppSettings, disposes it in Finally, and logs failures through
' SaveTextToFile.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Returns the row count of the final APPLOG insert as a string ("1" when every step went
    ''' through), or Nothing after a rollback. usercode goes only into the log row, while
    ''' BMC_CANUSCODE on the bill comes from the session's UserCode. The insslno argument is
    ''' overwritten by the bill's INS_SLNO whenever the bill row is found, so a caller's value only
    ''' counts when no row matches.
    ''' </summary>
    Public Function PB_BillCancel(ByVal bmc_slno As String, ByVal usercode As String, Optional ByVal remarks As String = "", Optional ByVal ptno As String = "", Optional ByVal insslno As String = "") As String

        Dim aAppSettings As AppSettings = New AppSettings()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim transaction As OleDbTransaction
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim sSql As String = ""
        Dim sMaxSlno As String
        Dim sMaxValue As String
        Dim sInsert As String
        Dim sCreditBillNo As String
        Dim sCompany As String
        Dim sCashCredit As String
        Dim sIpNo As String
        Dim ChkBill As String
        Dim iCash As Double
        Dim ibmcOuCode As String
        Dim sBilltoken As String
        Dim dDocdate As DateTime
        Dim dtCreditDetl As DataTable
        Dim dtCancelItemDetl As DataTable
        Dim iRow As Integer

        Try
            cn.ConnectionString = aAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            transaction = cn.BeginTransaction()
            cmd.Transaction = transaction

            dtCreditDetl = New DataTable
            dtCancelItemDetl = New DataTable
            ' These defaults apply when no bill row matches: the cancel updates then touch
            ' nothing, every flag-driven branch is skipped unless the caller passed insslno, and
            ' the APPLOG row is still written.
            sCreditBillNo = ""
            sInsert = ""
            sCompany = ""
            sMaxValue = ""
            sCashCredit = ""
            sIpNo = ""
            iCash = 0
            ibmcOuCode = ""
            sBilltoken = ""

            sSql = " SELECT nvl(BMC_ARSLNO,'')BMC_ARSLNO,nvl(CU_CODE,'')CU_CODE,NVL(BMN_CREDIT,'0')BMN_CREDIT,  "
            sSql += " NVL(INS_SLNO,'')INS_SLNO, NVL(RPN_PTPAYABLE,'0')RPN_PTPAYABLE,NVL(BMC_CACR,'C')BMC_CACR, "
            sSql += " IP_NO,nvl(bmn_cash,0) bmn_cash,nvl(BMN_SALETAXCR,0) BMN_SALETAXCR,OU_CODE,Nvl(BMN_BILLTOCKEN,0) Bmn_Billtoken,Bmd_Date "
            sSql = sSql & " FROM pbillmast where   BMC_SLNO= '" & Replace(bmc_slno, "'", "''") & "' "
            cmd.CommandText = sSql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtCreditDetl.Load(dr)
            End Using

            If dtCreditDetl.Rows.Count > 0 Then
                sCreditBillNo = dtCreditDetl.Rows(0)("BMC_ARSLNO").ToString()
                ' The credit to release is BMN_CREDIT plus BMN_SALETAXCR, each defaulted to 0 by
                ' nvl. For example, 150 and 18 give 168, which is stored as the string "168" and
                ' read back with Val in the limit calls.
                sInsert = Val(dtCreditDetl.Rows(0)("BMN_CREDIT")) + Val(dtCreditDetl.Rows(0)("BMN_SALETAXCR"))
                sCompany = dtCreditDetl.Rows(0)("CU_CODE").ToString()
                insslno = dtCreditDetl.Rows(0)("INS_SLNO").ToString()
                sMaxValue = dtCreditDetl.Rows(0)("RPN_PTPAYABLE").ToString()
                sCashCredit = dtCreditDetl.Rows(0)("BMC_CACR").ToString()
                sIpNo = dtCreditDetl.Rows(0)("IP_NO").ToString()
                iCash = dtCreditDetl.Rows(0)("bmn_cash")
                ibmcOuCode = dtCreditDetl.Rows(0)("OU_CODE").ToString()
                sBilltoken = dtCreditDetl.Rows(0)("Bmn_Billtoken").ToString()
                ' dDocdate is assigned only when a row was found; the token step that reads it
                ' also runs only then, because an empty sBilltoken gives Val 0.
                dDocdate = dtCreditDetl.Rows(0)("Bmd_Date")
            End If

            sSql = " update PBILLMAST "
            sSql = sSql & "set BMC_CANCEL='Y',BMD_CANDATE=to_date('" & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),BMC_CANUSCODE='" & System.Web.HttpContext.Current.Session("UserCode") & "' "
            sSql = sSql & "where BMC_SLNO='" & Replace(bmc_slno, "'", "''") & " ' "
            cmd.CommandText = sSql
            ' Each update's row count lands in sMaxSlno and is overwritten by the next step; only
            ' the APPLOG insert's count is returned.
            sMaxSlno = cmd.ExecuteNonQuery()

            sSql = " update PBILLDETL "
            sSql = sSql & "set BDC_CANCEL='Y' "
            sSql = sSql & "where BMC_SLNO='" & Replace(bmc_slno, "'", "''") & " ' "
            cmd.CommandText = sSql
            sMaxSlno = cmd.ExecuteNonQuery()

            ' The token reset runs only for a positive token. The token goes into the SQL unquoted
            ' as a number, and the match uses the bill's own outlet, the session hospital and the
            ' bill date truncated to the day.
            If Val(sBilltoken) > 0 Then
                sSql = "Update Tvautotokens Set Ttc_Skipped = 'N',Ttc_Skipremarks = NULL "
                sSql = sSql & "Where Ou_Code = '" & Trim(ibmcOuCode) & "' "
                sSql = sSql & "And Ttn_Token = " & sBilltoken & " And Mh_Code = '" & System.Web.HttpContext.Current.Session("HoCode") & "' "
                sSql = sSql & "And Trunc(Ttd_Date) = To_Date('" & dDocdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
            End If

            sSql = " UPDATE OPBILLADV SET OAC_CANCEL = 'Y' WHERE OPC_SLNO IN ('" & Replace(bmc_slno, "'", "''") & "') AND OAC_MODULE = 'PBL'"
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            ' sMaxValue is text compared with the number 0, which VB converts before comparing, so
            ' "250" passes and "0" does not. The advance recorded under the bill's BMC_ARSLNO is
            ' then marked 'C'.
            If sCashCredit = "O" And sMaxValue > 0 Then
                ChkBill = ""

                sSql = " UPDATE ""OPADVANCE"" SET ""ARC_CANCEL""='C' WHERE ""AR_SLNO"" = '" & sCreditBillNo & "'"
                cmd.CommandText = sSql
                ChkBill = cmd.ExecuteNonQuery()
            End If

            dtCancelItemDetl = New DataTable
            ' Totals are summed per request and item across every detail row of this bill, so each
            ' Patdrgreqdet line is reversed once even when the bill holds it in several rows.
            sSql = "Select Dr_Slno,It_Code,Sum(Nvl(Drn_Saleqty,0)) Billed,Sum(Nvl(Drn_Canqty,0)) Cancelled, " & _
                    "Sum(Nvl(Drn_Saleloose,0)) Billedloose,Sum(Nvl(Drn_Canloose,0)) Cancelledloose " & _
                    "From Patdrgbilldet Where Bmc_Slno = '" & Replace(bmc_slno, "'", "''") & "' Group By Dr_Slno,It_Code"

            cmd.CommandText = sSql
            Using drCancelItem As OleDbDataReader = cmd.ExecuteReader
                dtCancelItemDetl.Load(drCancelItem)
            End Using

            If dtCancelItemDetl.Rows.Count > 0 Then
                For iRow = 0 To dtCancelItemDetl.Rows.Count - 1
                    ' Subtracts the bill's totals from the request line. A line billed as 3 and 2
                    ' in two rows has Billed 5, so a Drn_Saleqty of 5 drops to 0; Drc_Mark and
                    ' Rs_Code are reset to empty strings.
                    sSql = "Update Patdrgreqdet Set Drn_Saleqty = Nvl(Drn_Saleqty,0) - " & dtCancelItemDetl.Rows(iRow)("Billed") & ","
                    sSql = sSql & "Drn_Saleloose = Nvl(Drn_Saleloose,0) - " & dtCancelItemDetl.Rows(iRow)("Billedloose") & ","
                    sSql = sSql & "Drc_Mark = '',"
                    sSql = sSql & "Drn_Cancelqty = Nvl(Drn_Cancelqty,0) - " & dtCancelItemDetl.Rows(iRow)("Cancelled") & ", "
                    sSql = sSql & "Drn_Cancelloose = Nvl(Drn_Cancelloose,0) - " & dtCancelItemDetl.Rows(iRow)("Cancelledloose") & ", "
                    sSql = sSql & "Rs_Code = '' "
                    sSql = sSql & "Where Dr_Slno = '" & dtCancelItemDetl.Rows(iRow)("Dr_Slno") & "' And It_Code = '" & dtCancelItemDetl.Rows(iRow)("It_Code") & "' "
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()

                    ' The request header loses its link to this bill. This runs once per item row,
                    ' so a request with several items gets the same update repeated.
                    sSql = "Update Patdrgreqmst Set Bmc_Slno = '',Drc_Cancel = ''  "
                    sSql = sSql & "Where Dr_Slno = '" & dtCancelItemDetl.Rows(iRow)("Dr_Slno") & "' "
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                Next iRow
            End If

            ' Credit limits are touched when the bill is type "R" or carries an insurance serial.
            ' With insurance, the company is taken from the insurer's customer code instead of the
            ' bill's CU_CODE.
            If sCashCredit = "R" Or insslno <> "" Then
                If insslno <> "" Then
                    sSql = " select cu_code from insurancemaster where in_code =(select in_code from patinsurance where ins_slno='" + Replace(insslno, "'", "''") + "') "
                    cmd.CommandText = sSql
                    ' If no insurer row matches, ExecuteScalar returns Nothing, the ToString call
                    ' throws, and the whole cancellation rolls back.
                    sCompany = cmd.ExecuteScalar().ToString().Trim()
                End If
                sSql = "Select Fn_Getcustomercrlimit('" & sCompany & "',to_date('"
                sSql = sSql & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')," & Val(sInsert) & ",'" & System.Web.HttpContext.Current.Session("HoCode") & "') From Dual"
                cmd.CommandText = sSql
                Dim sLimit As String = cmd.ExecuteScalar().ToString()
                ' The function returns comma-separated text and only its first field is checked.
                ' Split always yields at least one element, so words(0) exists even for an empty
                ' result.
                Dim words As String() = sLimit.Split(New Char() {","c})
                If words(0) = "Y" Then
                    ' Passes 0, the bill's credit amount and a final argument of 2 to the update
                    ' procedure, inside the same transaction as the cancellation.
                    sSql = "Begin Proc_Customercrlimit_Upd('" & sCompany & "',to_date('"
                    sSql = sSql & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),0," & Val(sInsert) & ",'" & System.Web.HttpContext.Current.Session("HoCode") & "',2);End;"
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                End If

                ' The patient daily limit is handled only when a patient number was passed in,
                ' using the same company, date and amount as the customer limit.
                If Trim(ptno) <> "" Then
                    sSql = "Select Fn_Getptdailycrlimit('" & Replace(ptno, "'", "''") & "','" & sCompany & "',to_date('"
                    sSql = sSql & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')," & Val(sInsert) & ",'" & System.Web.HttpContext.Current.Session("HoCode") & "') From Dual"
                    cmd.CommandText = sSql
                    Dim sPtDailyLimit As String = cmd.ExecuteScalar().ToString()
                    Dim sPtDailySplit As String() = sPtDailyLimit.Split(New Char() {","c})
                    If sPtDailySplit(0) = "Y" Then
                        sSql = "Begin Proc_Ptdailycrlimit_Upd('" & Replace(ptno, "'", "''") & "','" & sCompany & "',to_date('"
                        sSql = sSql & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),0," & Val(sInsert) & ",2,'" & System.Web.HttpContext.Current.Session("HoCode") & "');End;"
                        cmd.CommandText = sSql
                        cmd.ExecuteNonQuery()
                    End If
                End If
            End If

            sSql = "update recpcollectiondetl set rcc_cancel = 'C' where modules = 'PBL' "
            sSql = sSql & "and moduleslno in ('" & Replace(bmc_slno, "'", "''") & "')"
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            ' The subquery finds receipts through their detail rows by module and serial, not by
            ' rcc_cancel, so it picks up the same receipts whose detail rows were just cancelled.
            sSql = "update recpcollectionmast set rcc_cancel = 'C' where rcc_slno in "
            sSql = sSql & "(select rcc_slno from recpcollectiondetl where modules = 'PBL' "
            sSql = sSql & "and moduleslno in ('" & Replace(bmc_slno, "'", "''") & "'))"
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            ' Only cash bills tied to an IP_NO pass the bill's cash amount to proc_collcash_upd;
            ' iCash comes from bmn_cash, which is 0 when null.
            If sIpNo <> "" And sCashCredit = "C" Then
                sSql = "begin proc_collcash_upd('" & sIpNo & "'," & Val(iCash) & ",'R',0); End;"
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
            End If

            ' The log row records the cancel under module 'PH' with action 'C'. The patient number
            ' goes into both APC_AFTER and PT_NO, and the reason keeps at most the first 50
            ' characters of the trimmed remarks.
            sSql = " INSERT INTO APPLOG ( "
            sSql = sSql & "   APC_MODULE, APD_DATE,  "
            sSql = sSql & "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            sSql = sSql & "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            sSql = sSql & "   PT_NO, US_CODE, APC_REASON,  "
            sSql = sSql & "   DA_CODE)  "
            sSql = sSql & "VALUES ("
            sSql = sSql & " 'PH', "
            sSql = sSql & " SYSDATE , "
            sSql = sSql & " '" & Replace(bmc_slno, "'", "''") & "', "
            sSql = sSql & " SYSDATE , "
            sSql = sSql & " 'PHARMACY BILLING', "
            sSql = sSql & " '', "
            sSql = sSql & " 'C', "
            sSql = sSql & " 'CANCEL BILLING " & Replace(ptno.Trim(), "'", "''") & "', "
            sSql = sSql & " '" & Replace(ptno.Trim(), "'", "''") & "', "
            sSql = sSql & " '" & Replace(usercode.Trim(), "'", "''") & "' , "
            sSql = sSql & " '" & Replace(Left(remarks.Trim(), 50), "'", "''") & "', "
            sSql = sSql & " ' ') "
            cmd.CommandText = sSql
            sMaxSlno = cmd.ExecuteNonQuery()

            transaction.Commit()
            cn.Close()
            Return sMaxSlno

        Catch ex As Exception
            aAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' transaction is still Nothing if the failure came before BeginTransaction, so no
            ' rollback is tried then; the caller receives Nothing instead of a count.
            If transaction IsNot Nothing Then transaction.Rollback()
            cn.Close()
            Return Nothing

        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the outlet's barcoded stock batches joined with their item, unit, category and tax.
    ''' A batch is kept when its expiry minus the outlet's Phn_Salesexpirygraceday (0 when null) is
    ''' on or after Exdate, which must be dd/MM/yyyy text. For example, a batch expiring 30 days
    ''' after Exdate passes with a grace of 20 days and is dropped with a grace of 45. Returns
    ''' Nothing after logging on failure.
    ''' </summary>
    Public Function PB_Barcode(ByVal oucode As String, ByVal searchval As String, ByVal Exdate As String) As DataTable
        Dim aAppSettings As AppSettings = New AppSettings()
        Dim dt As DataTable
        Dim cn As OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand()
        cn = New OleDbConnection()
        Dim sSql As String = ""
        dt = New DataTable

        Try
            cn.ConnectionString = aAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            sSql = " select PHAMEDSTOCK.ITC_BATCHNO ,PHAMEDSTOCK.PDN_BARCODE,PHAMEDSTOCK.IT_CODE ,MEDDESC.ITC_DESC ,UOM.UNC_ALIAS,PHAMEDSTOCK.ITD_EXPDATE, "
            sSql = sSql & "PHAMEDSTOCK.ITN_MRP,PHAMEDSTOCK.ITN_STRIP strip,TO_CHAR( PHAMEDSTOCK.ITD_DOCDT,'dd/mm/yyyy') docdt, PHAMEDSTOCK.SU_CODE Sucode,  "
            sSql = sSql & "PHAMEDSTOCK.ITC_MRPTYPE mrptype,PHAMEDSTOCK.ITN_PACK Pack,  PHAMEDSTOCK.TX_CODE txcode,   TAX.TXN_SALPER Salesperc,nvl(TAX.TXN_CESSPER,0) Cessperc, PHAMEDSTOCK.ITC_DOCNO docno, "
            sSql = sSql & "PHAMEDSTOCK.ITC_DOCTYPE doctype,PHAMEDSTOCK.ITC_SLNO itcslno, PHAMEDSTOCK.ITN_PRATE Rate, PHAMEDSTOCK.ITC_PURTYPE purtype, "
            sSql = sSql & " PHAMEDSTOCK.ITN_ORIGINALMRP Originalmrp,MEDDESC.ITC_BREAKABLE Breakable,MEDDESC.ITN_BREAKQTY BreakQty, "
            sSql = sSql & " MEDCATEGORY.MCC_STOCKABLE Stockable,MEDCATEGORY.MCC_BATCHRQD BatchReqrd      "
            ' PHAPARAM is tied in only through its OU_CODE filter, so each stock row appears once
            ' for every PHAPARAM row the outlet has.
            sSql = sSql & "from  PHAMEDSTOCK,MEDDESC,UOM,MEDCATEGORY,tax,PHAPARAM "
            sSql = sSql & "where PHAMEDSTOCK.IT_CODE =  MEDDESC.IT_CODE  and MEDDESC.UN_CODE =UOM.UN_CODE  and MEDCATEGORY.MC_CODE =MEDDESC.MC_CODE  and "
            sSql = sSql & "  PHAMEDSTOCK.TX_CODE = TAX.TX_CODE and  PHAMEDSTOCK.PDN_BARCODE is not null  "
            sSql = sSql & " and PHAMEDSTOCK.OU_CODE= '" & Replace(oucode, "'", "''") & "' and PHAPARAM.OU_CODE= '" & Replace(oucode, "'", "''") & "' and PHAMEDSTOCK.ITD_EXPDATE  is not null and PHAMEDSTOCK.ITD_EXPDATE-Nvl(Phn_Salesexpirygraceday,0) >=TO_DATE ('" & Replace(Exdate, "'", "''") & "','dd/MM/yyyy') "
            cmd.CommandText = sSql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            aAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns each customer's code, name and GSTIN, with line feeds and carriage returns stripped
    ''' from the GSTIN, sorted by name. sFilterConditions is appended as SQL text after "And", so it
    ''' must be a complete condition such as CU_CODE = 'X'; "1=1" lets that append work with or
    ''' without a filter. Unlike the other two methods, it rethrows a wrapped exception after
    ''' logging instead of returning Nothing.
    ''' </summary>
    Public Function GetDatatableForCustomer(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim oUserGroupDto As List(Of UserGroupDto) = New List(Of UserGroupDto)()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim aAppSettings As AppSettings = New AppSettings()
        Dim dt As DataTable = New DataTable()
        Dim sSql As String = ""

        Try
            cn.ConnectionString = aAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            sSql = "SELECT CU_CODE,CUC_NAME,replace(replace(CUC_GSTIN,chr(10),''),chr(13),'') CUC_GSTIN "
            sSql = sSql & " FROM CUSTOMER where 1=1"
            If sFilterConditions.Length > 0 Then
                sSql = sSql & " And " + sFilterConditions
            End If
            sSql = sSql & " order by CUC_NAME"

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt
        Catch ex As Exception
            aAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to PharmacyDAL GetDatatableForCustomer.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


End Class
