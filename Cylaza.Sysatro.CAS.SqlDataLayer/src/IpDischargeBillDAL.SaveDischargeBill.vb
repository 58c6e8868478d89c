' Writes discharge billing data in two independent operations: one creates a complete discharge
' bill and links the admission's charges to it, the other moves billed items into or out of
' packages. Each method opens its own OleDb connection and a single transaction. Every statement
' goes through OPBillDAL.OpBillSql on that one command, with positional ? parameters. Both methods
' commit only at the end; on any error they roll back, log through AppSettings.SaveTextToFile and
' rethrow wrapped as "Failed". The session supplies the user code, and Save_Disbill also reads the
' fallback hospital code from it, so both need a live web request.
Partial Public Class IpDischargeBillDAL

    ''' <summary>
    ''' Saves a new discharge bill in one transaction and returns its DMC_SLNO: numbers it
    ''' (GEN_DISCHARGE_SLNO, GEN_DIS_BILLNO), writes DISBILLMAST, DISBILLDETL, Disroomdetl,
    ''' DISRMRENTDETL and the adjusted advances (Opbilladv), links the admission's surgeries,
    ''' bills, visits and services to it and marks the admission billed (DBC), the rows that
    ''' UpdateDischargeBill and the edit screens read back. Unless allowMultiCredit is "Y", an
    ''' admission that already has a discharge bill is refused. Throws on failure.
    ''' </summary>
    Public Function Save_Disbill(ByVal objdisbill As Cylaza.Sysatro.CAS.Core.DischargebillDto, ByVal _RmListBilling As List(Of Cylaza.Sysatro.CAS.Core.RoomRentdetlDto), ByVal _disRmListBilling As List(Of Cylaza.Sysatro.CAS.Core.RoomRentdetlDto), Optional ByVal allowMultiCredit As String = "") As String
        ' AppSettings supplies both the connection string and the error log used in Catch.
        Dim appSett As New AppSettings
        Dim ocnn As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        ' sqlTrans stays Nothing until BeginTransaction succeeds; Catch relies on this to decide
        ' whether there is anything to roll back.
        Dim sqlTrans As OleDb.OleDbTransaction = Nothing
        Dim sMhCode As String
        Dim j As Integer = 0
        Try
            ocnn.ConnectionString = appSett.GetConnectionString
            ocnn.Open()
            ocmd.Connection = ocnn
            ' The command must be enlisted in the transaction before the first query, because
            ' every later statement reuses this same command.
            sqlTrans = ocnn.BeginTransaction
            ocmd.Transaction = sqlTrans
            With objdisbill
                ' IIf evaluates both branches, so Session("HoCode") is read even when MH_CODE is
                ' set. The chosen code is used for numbering and is also stored as the master's
                ' MH_CODE.
                sMhCode = IIf(.MH_CODE = "", System.Web.HttpContext.Current.Session("HoCode") & "", .MH_CODE)
                ' The duplicate check runs before any write, so a refused admission rolls back
                ' with nothing inserted. Passing "Y" skips the check entirely.
                If allowMultiCredit <> "Y" AndAlso CInt(OPBillDAL.OpBillSql(ocmd, "select count(*) from ipadmiss where ip_no = ? and dmc_slno is not null", .IP_NO).ExecuteScalar()) > 0 Then
                    Throw New Exception("Discharge bill already prepared for this admission.")
                End If
                ' The serial depends on the calendar year of the server clock and the hospital
                ' code. It is written back into the DTO, and the caller also receives it as the
                ' return value.
                .DMC_SLNO = OPBillDAL.OpBillSql(ocmd, "select GEN_DISCHARGE_SLNO(?, ?) from dual", DateTime.Now.Year.ToString(), sMhCode).ExecuteScalar() & ""
                ' The bill number is derived from the credit/cash flag, the patient number and the
                ' hospital code, so DMC_CACR must already be set on the DTO.
                .DM_NO = OPBillDAL.OpBillSql(ocmd, "select GEN_DIS_BILLNO(?, ?, ?) from dual", .DMC_CACR, .PT_NO, sMhCode).ExecuteScalar() & ""
                ' The database's FN_GETFINYEAR(sysdate) is used only when the caller left the
                ' financial year empty.
                If .DMC_FINYEAR = "" Then .DMC_FINYEAR = OPBillDAL.OpBillSql(ocmd, "select FN_GETFINYEAR(sysdate) from dual").ExecuteScalar() & ""
                ' For a Date, comparing to Nothing tests for the type's default value, so an unset
                ' date becomes the current time. Detail rows reuse this date.
                If .DMD_DATE = Nothing Then .DMD_DATE = DateTime.Now

                ' Columns and values are matched by position only. Adding or moving a name here
                ' requires the same change at the same index in aVals.
                Dim aCols() As String = {"DMC_SLNO", "DM_NO", "DMD_DATE", "IP_NO", "PT_NO", "US_CODE", "DMC_FINYEAR", "DMC_REF", "SC_CODE", "DMC_CACR", "CU_CODE", "DMC_DESC", "DMN_TMPADV", "DMN_ROOM", "DMN_SERVICE", "DO_CODE",
                    "DMN_SURGERY", "DMN_NURSING", "DMN_DISCOUNT", "DMN_ADVANCE", "DMC_PATIENT", "RS_CODE", "DMN_GROSS", "DMN_NETAMT", "DMN_VISIT", "DMN_OTHER", "DMC_PRINT", "DMN_PART", "DMN_RECVD",
                    "DMD_FROM", "DMD_UPTO", "DMC_TYPE", "DMC_NAME", "DMC_ADDRESS", "DMC_WESTBILL", "DMC_DISDETLS", "CN_CODE", "DMN_PTPAYABLE", "DMN_CREDIT", "RPN_TOTCOPAYMENT", "DMN_ADVANCECR",
                    "DMN_ADVANCECH", "DMC_INSCLAIM", "DMC_EMPCODE", "DMN_SERVICETAX", "DMN_SERVICETAXPER", "DMN_EDCESSTAXPER", "DMN_SHEDCESSTAXPER", "DMN_EDCESSTAX", "DMN_SHEDCESSTAX",
                    "DMN_SERVICEAPPAMT", "DMC_DACODE", "DMN_FINALPTPAYABLE", "DMN_SALESTAXCH", "DMN_SALESTAXCR", "DMN_CESSCH", "DMN_CESSCR", "PK_CODE", "DMN_PACKAGEAMT", "DMN_PACKAGEADJAMT",
                    "DMN_FINALCREDIT", "DMC_COPAYDED_SPLIT", "DMC_COPAYDED_INSSLNO", "DMN_COPAYDED_CREDIT", "DMC_COPAYDED_CUCODE", "DMC_CRCODE", "DMN_EXRATE", "MH_CODE", "DMC_ADMITTYPCODE",
                    "DMC_ADMITTYPE", "DMN_FINALSALESTAXCR", "DMN_FINALCESSCR", "DMC_INHOUSE", "DMN_TAXSPLIT1", "DMN_TAXSPLIT2", "DMN_TAXSPLIT1CH", "DMN_TAXSPLIT2CH", "DMN_TAXSPLIT1CR",
                    "DMN_TAXSPLIT2CR", "DMC_STAFFCREDIT", "DMC_SENDFORAPPROVAL", "DMC_MULTICREDITDISBILL", "DMC_PRINTCOPY"}
                ' US_CODE is taken from Session("UserCode") and MH_CODE from sMhCode, not from the
                ' DTO.
                Dim aVals() As Object = {.DMC_SLNO, .DM_NO, .DMD_DATE, .IP_NO, .PT_NO, System.Web.HttpContext.Current.Session("UserCode") & "", .DMC_FINYEAR, .DMC_REF, .SC_CODE, .DMC_CACR, .CU_CODE, .DMC_DESC, .DMN_TMPADV, .DMN_ROOM, .DMN_SERVICE, .DO_CODE,
                    .DMN_SURGERY, .DMN_NURSING, .DMN_DISCOUNT, .DMN_ADVANCE, .DMC_PATIENT, .RS_CODE, .DMN_GROSS, .DMN_NETAMT, .DMN_VISIT, .DMN_OTHER, .DMC_PRINT, .DMN_PART, .DMN_RECVD,
                    .DMD_FROM, .DMD_UPTO, .DMC_TYPE, .DMC_NAME, .DMC_ADDRESS, .DMC_WESTBILL, .DMC_DISDETLS, .CN_CODE, .DMN_PTPAYABLE, .DMN_CREDIT, .RPN_TOTCOPAYMENT, .DMN_ADVANCECR,
                    .DMN_ADVANCECH, .DMC_INSCLAIM, .DMC_EMPCODE, .DMN_SERVICETAX, .DMN_SERVICETAXPER, .DMN_EDCESSTAXPER, .DMN_SHEDCESSTAXPER, .DMN_EDCESSTAX, .DMN_SHEDCESSTAX,
                    .DMN_SERVICEAPPAMT, .DMC_DACODE, .DMN_FINALPTPAYABLE, .DMN_SALESTAXCH, .DMN_SALESTAXCR, .DMN_CESSCH, .DMN_CESSCR, .PK_CODE, .DMN_PACKAGEAMT, .DMN_PACKAGEADJAMT,
                    .DMN_FINALCREDIT, .DMC_COPAYDED_SPLIT, .DMC_COPAYDED_INSSLNO, .DMN_COPAYDED_CREDIT, .DMC_COPAYDED_CUCODE, .DMC_CRCODE, .DMN_EXRATE, sMhCode, .DMC_ADMITTYPCODE,
                    .DMC_ADMITTYPE, .DMN_FINALSALESTAXCR, .DMN_FINALCESSCR, .DMC_INHOUSE, .DMN_TAXSPLIT1, .DMN_TAXSPLIT2, .DMN_TAXSPLIT1CH, .DMN_TAXSPLIT2CH, .DMN_TAXSPLIT1CR,
                    .DMN_TAXSPLIT2CR, .DMC_STAFFCREDIT, .DMC_SENDFORAPPROVAL, .DMC_MULTICREDITDISBILL, .DMC_PRINTCOPY}
                ' One placeholder is generated per column name, so three columns would give "?, ?,
                ' ?". DMD_EDDATE is appended outside the arrays and filled with sysdate by the
                ' database.
                OPBillDAL.OpBillSql(ocmd, "insert into DISBILLMAST(" & String.Join(", ", aCols) & ", DMD_EDDATE) values(" & String.Join(", ", Enumerable.Repeat("?", aCols.Length)) & ", sysdate)", aVals).ExecuteNonQuery()

                ' Each detail row takes DMC_SLNO, DM_NO and DMD_DATE from the master, but DMC_CACR
                ' from the row itself.
                For Each p As Cylaza.Sysatro.CAS.Core.DischargebilldetlDto In .disbilldetlist
                    ' The value list must follow the column list position by position. PK_STATUS
                    ' feeds DSC_PKSTATUS, which decides whether a line is treated as a package
                    ' line.
                    OPBillDAL.OpBillSql(ocmd, "insert into DISBILLDETL(DMC_SLNO, PC_CODE, DM_NO, DSN_DSPER, DSN_DISCOUNT, DMD_DATE, DMC_CACR, DSN_SERVICE, DSN_ROOM, DSN_SURGERY, DSN_NURSING, DSC_CANCEL, DSC_PATIENT, " &
                               "DSN_VISIT, DSC_DESC, DSN_OTHER, DSN_NOTINSURED, RPN_COPAYMENT, DSN_PTPAYABLE, DSN_RETGROSS, DSN_RETDIS, DSN_SERVICEAPPAMT, DSN_NONINSSALETAX, DSN_NONINSCESS, DSN_INSSALETAX, " &
                               "DSN_INSCESS, DSN_PACKAGEAMT, DSN_PACKAGEADJAMT, DSC_MHCODE, DSN_TOTTAX, DSN_COPAYTAXCH, DSN_TAXSPLIT1CH, DSN_TAXSPLIT2CH, DSN_TAXSPLIT1CR, DSN_TAXSPLIT2CR, PK_CODE, DSC_PKSTATUS) " &
                               "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                               .DMC_SLNO, p.PC_CODE, .DM_NO, p.DSN_DSPER, p.DSN_DISCOUNT, .DMD_DATE, p.DMC_CACR, p.DSN_SERVICE, p.DSN_ROOM, p.DSN_SURGERY, p.DSN_NURSING, p.DSC_CANCEL, p.DSC_PATIENT,
                               p.DSN_VISIT, p.DSC_DESC, p.DSN_OTHER, p.DSN_NOTINSURED, p.RPN_COPAYMENT, p.DSN_PTPAYABLE, p.DSN_RETGROSS, p.DSN_RETDIS, p.DSN_SERVICEAPPAMT, p.DSN_NONINSSALETAX, p.DSN_NONINSCESS,
                               p.DSN_INSSALETAX, p.DSN_INSCESS, p.DSN_PACKAGEAMT, p.DSN_PACKAGEADJAMT, p.DSC_MHCODE, p.DSN_TOTTAX, p.DSN_COPAYTAXCH, p.DSN_TAXSPLIT1CH, p.DSN_TAXSPLIT2CH, p.DSN_TAXSPLIT1CR,
                               p.DSN_TAXSPLIT2CR, p.PK_CODE, p.PK_STATUS).ExecuteNonQuery()
                Next
                ' Room stays, numbered in list order unless the row carries its own number.
                For Each q As Cylaza.Sysatro.CAS.Core.RoomRentdetlDto In _RmListBilling
                    ' j advances for every row, including rows that carry their own number. For
                    ' example, rows with drslno "", "7", "" are stored as 1, 7, 3.
                    j += 1
                    ' Rent is stored as trimmed text, and an empty rent becomes an empty string.
                    OPBillDAL.OpBillSql(ocmd, "insert into Disroomdetl(DMC_SLNO, DRN_SLNO, IP_NO, RM_SLNO, RT_CODE, BD_CODE, DMC_OCCUPBY, DRD_STDATE, DRD_ENDATE, DRN_RENT, DRN_DAYS, DRS_PKCODE) values(?,?,?,?,?,?,?,?,?,?,?,?)",
                               .DMC_SLNO, IIf(q.drslno & "" = "", j.ToString, q.drslno), .IP_NO, q.rmslno, q.rtcode, q.bdcode, q.rmcoccupby, q.stdate, q.enddate, Trim(q.rent & ""), q.drndays, q.pkcode).ExecuteNonQuery()
                Next
                For Each q As Cylaza.Sysatro.CAS.Core.RoomRentdetlDto In _disRmListBilling
                    ' IP_NO is taken from each row (trimmed), not from the bill, so every row must
                    ' carry its admission number.
                    OPBillDAL.OpBillSql(ocmd, "insert into DISRMRENTDETL(RMC_RENTSHARETYPE, RPC_SCHEME, RMC_OCCUPBY, RM_SLNO, IP_NO, DMC_SLNO, RDC_MHCODE, DC_CODE, RT_CODE, PC_CODE, BD_CODE, RDN_COPAYAMT, RDN_HOSAMOUNT, " &
                               "RDN_REFNETAMT, RDN_DISAMT, RDN_AMOUNT, RDN_DOCSHPER, RDN_DISPER, RDN_DAYS, RDN_COPER, RDC_REMARKS, RDC_MODIFIER, RDC_ACTIVITYID, RDC_CPTCODE, RDC_TAXCODE, RDN_TAXPER, RDN_TOTTAX, " &
                               "RDN_TOTTAXCH, RDN_TOTTAXCR, RDN_TAXSPLITPER, RDN_TAXSPLIT1, RDN_TAXSPLIT2, RDN_TAXSPLIT1CH, RDN_TAXSPLIT2CH, RDN_TAXSPLIT1CR, RDN_TAXSPLIT2CR) " &
                               "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                               q.rentsharetype, Trim(q.rpcscheme & ""), Trim(q.rmcoccupby & ""), Trim(q.rmslno & ""), Trim(q.ipno & ""), .DMC_SLNO, q.mhcode, q.dccode, q.rtcode, q.pccode, q.bdcode, q.copayamt, q.hospitalamt,
                               q.rdnrefnetamt, q.disamt, q.rdnamount, q.docshperc, q.discountperc, q.days, q.coperc, q.remarks, q.modifier, q.actvityid, q.cptcode, q.Taxcode, q.Taxper, q.Tottax,
                               q.Tottaxch, q.Tottaxcr, q.Taxsplitper, q.Taxsplit1, q.Taxsplit2, q.Taxsplit1ch, q.Taxsplit2ch, q.Taxsplit1cr, q.Taxsplit2cr).ExecuteNonQuery()
                Next
                For Each p As Cylaza.Sysatro.CAS.Core.DisbillAdvanceDto In .disbillAdvance
                    ' Opc_Slno holds the discharge serial, and Oac_Module is fixed to 'IPC' for
                    ' every advance adjusted here.
                    OPBillDAL.OpBillSql(ocmd, "insert into Opbilladv(Opc_Slno, Ar_Slno, Oac_Amount, Oac_Cancel, Oac_Mhcode, Oac_Module) values(?,?,?,?,?,'IPC')",
                               .DMC_SLNO, p.AR_SLNO, p.OAC_AMOUNT, p.OAC_CANCEL, p.OAC_MHCODE).ExecuteNonQuery()
                Next
                For Each SrSlno As String In .SR_SLNOlist
                    ' Surgeries are linked only by the listed SR_SLNO values, not by admission, so
                    ' an omitted surgery stays unlinked.
                    OPBillDAL.OpBillSql(ocmd, "update PATSURGERY set DMC_SLNO = ? where SR_SLNO = ?", .DMC_SLNO, SrSlno).ExecuteNonQuery()
                Next
                ' Each fragment links the admission's non-cancelled rows. Bills are linked only
                ' when their CACR is 'I'. No fragment filters on an existing DMC_SLNO, so rows
                ' already linked to another discharge bill are re-pointed.
                For Each sLink As String In New String() {"PBILLMAST set DMC_SLNO = ? where ip_no = ? and nvl(BMC_CANCEL,'N') = 'N' and BMC_CACR = 'I'",
                                                          "BILLMAST set DMC_SLNO = ? where ip_no = ? and nvl(BMC_CANCEL,'N') = 'N' and BMC_CACR = 'I'",
                                                          "PATVISIT set DMC_SLNO = ? where ip_no = ? and nvl(VSC_CANCEL,'N') = 'N'",
                                                          "PATSERVICE set DMC_SLNO = ? where ip_no = ? and nvl(SVC_CANCEL,'N') = 'N'"}
                    ' The fragment is prefixed with "update ". Every fragment binds DMC_SLNO first
                    ' and IP_NO second, so their placeholders must keep that order.
                    OPBillDAL.OpBillSql(ocmd, "update " & sLink, .DMC_SLNO, .IP_NO).ExecuteNonQuery()
                Next
                ' Besides storing the serial and the approval and end codes, this nulls the
                ' Disbillprocess/Orasid/Oraserial/Processeddate columns and sets the current
                ' status to 'DBC'.
                OPBillDAL.OpBillSql(ocmd, "update ipadmiss set DMC_SLNO = ?, IPC_INSPPROVALCODE = ?, ipc_eccode_end = ?, Ipc_Disbillprocess_Uscode = NULL, Ipc_Disbillpros_Usrterminal = NULL, " &
                           "Ipc_Disbillpros_Osuser = NULL, Ipc_Orasid = NULL, Ipc_Oraserial = NULL, Ipd_Processeddate = NULL, IPC_CURSTATUS = 'DBC' where ip_no = ?",
                           .DMC_SLNO, .IPC_INSPPROVALCODE, .EC_CODE, .IP_NO).ExecuteNonQuery()
                ' If the admission has no Ins_Slno, the subquery yields NULL and no insurance row
                ' is updated.
                OPBillDAL.OpBillSql(ocmd, "update Patinsurance set Inc_Used = 'Y' where Ins_Slno = (select Ins_Slno from Ipadmiss where Ip_No = ?)", .IP_NO).ExecuteNonQuery()
            End With
            ' Commit is reached only after every insert and update above has succeeded. Any
            ' exception before it leaves the whole bill uncommitted.
            sqlTrans.Commit()
            ocnn.Close()
            Return objdisbill.DMC_SLNO
        Catch ex As Exception
            ' A failure while opening the connection or starting the transaction leaves sqlTrans
            ' Nothing, so no rollback is attempted.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            ' Logging reads HttpContext.Current.Request.RawUrl, so it needs a live request.
            appSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException; callers get a generic message.
            Throw New Exception("Failed ", ex)
        Finally
            ' This runs on success and on failure. Disposing the connection also closes it.
            ocmd.Dispose()
            ocnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Assigns the admission's billed items to packages: each item's package code (Pkcode, empty
    ''' to release it) is written on its own row by Transtype, the rows GetPackageBillingDetails
    ''' and GetPackageBillDetails read (SVR patservice, VST patvisit, BIL billdetl, PHB pbilldetl,
    ''' SUR patsurgery, ROM rmall). The selected package of the admission then gets its approved
    ''' amount, amount and remarks. One transaction; returns "True" or throws.
    ''' </summary>
    Public Function SavePatientPackageBillDetails(ByRef _ListPackage As List(Of Cylaza.Sysatro.CAS.Core.PatientPackageBillDto), ByVal sRemarks As String, ByVal selpkCode As String, ByVal pknAppamount As Double, ByVal ipNo As String, ByVal pkgAmount As Double) As String
        Dim ObjAppSettings As New AppSettings()
        Dim ConnObj As New OleDb.OleDbConnection()
        Dim Objcmd As New OleDb.OleDbCommand()
        ' ECLTrans stays Nothing until BeginTransaction succeeds, which is what the rollback in
        ' Catch tests.
        Dim ECLTrans As OleDb.OleDbTransaction = Nothing
        Try
            ConnObj.ConnectionString = ObjAppSettings.GetConnectionString()
            ConnObj.Open()
            Objcmd.Connection = ConnObj
            ECLTrans = ConnObj.BeginTransaction
            Objcmd.Transaction = ECLTrans
            For Each oItem As Cylaza.Sysatro.CAS.Core.PatientPackageBillDto In _ListPackage
                ' An empty or missing package code is written as DBNull, which clears pk_code and
                ' releases the item from its package.
                Dim sPk As Object = IIf(oItem.Pkcode & "" = "", DBNull.Value, oItem.Pkcode)
                ' An item whose Transtype matches none of these cases is skipped without error.
                Select Case oItem.Transtype
                    ' Services are matched by serial and product code together, so one serial with
                    ' several products is updated line by line.
                    Case "SVR" : OPBillDAL.OpBillSql(Objcmd, "update patservice set pk_code = ? where sv_slno = ? and pd_code = ?", sPk, oItem.Billslno, oItem.Itemcode).ExecuteNonQuery()
                    Case "VST" : OPBillDAL.OpBillSql(Objcmd, "update patvisit set pk_code = ? where vs_slno = ?", sPk, oItem.Billslno).ExecuteNonQuery()
                    ' Ward bill lines need the bill serial, line count and product code to hit a
                    ' single detail row.
                    Case "BIL" : OPBillDAL.OpBillSql(Objcmd, "update billdetl set pk_code = ? where bmc_slno = ? and bmc_cnt = ? and pd_code = ?", sPk, oItem.Billslno, oItem.Billcnt, oItem.Itemcode).ExecuteNonQuery()
                    ' Pharmacy lines are identified by five values: bill serial, item, document
                    ' type, its serial and its number.
                    Case "PHB" : OPBillDAL.OpBillSql(Objcmd, "update pbilldetl set pk_code = ? where bmc_slno = ? and it_code = ? and itc_doctype = ? and itc_slno = ? and itc_docno = ?",
                                            sPk, oItem.Billslno, oItem.Itemcode, oItem.Doctype, oItem.Itcslno, oItem.Itcdocno).ExecuteNonQuery()
                    Case "SUR" : OPBillDAL.OpBillSql(Objcmd, "update patsurgery set pk_code = ? where sr_slno = ?", sPk, oItem.Billslno).ExecuteNonQuery()
                    ' A room item without its own Ipno falls back to the ipNo argument. The room
                    ' is matched by admission, serial and occupant.
                    Case "ROM" : OPBillDAL.OpBillSql(Objcmd, "update rmall set pk_code = ? where ip_no = ? and rm_slno = ? and rmc_occupby = ?", sPk, IIf(oItem.Ipno & "" = "", ipNo, oItem.Ipno), oItem.Billslno, oItem.Occupby).ExecuteNonQuery()
                End Select
            Next
            ' When no package is selected, only the item assignments are saved, and the amount and
            ' remarks arguments are ignored.
            If selpkCode <> "" Then
                ' The editing user comes from Session("UserCode"), and the edit date is the
                ' database's sysdate.
                OPBillDAL.OpBillSql(Objcmd, "update Patient_Packagedetl set Pkn_Appamount = ?, Pkn_Amount = ?, Pkc_Remarks = ?, Edit_Us_Code = ?, Edd_Date = sysdate where Ip_No = ? and Pk_Code = ?",
                           pknAppamount, pkgAmount, sRemarks, System.Web.HttpContext.Current.Session("UserCode") & "", ipNo, selpkCode).ExecuteNonQuery()
            End If
            ECLTrans.Commit()
            ConnObj.Close()
            ' Success is reported as the string "True", not a Boolean.
            Return "True"
        Catch ex As Exception
            ' A rollback here undoes all item reassignments made before the failure.
            If ECLTrans IsNot Nothing Then ECLTrans.Rollback()
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ' This runs on success and on failure. Disposing the connection also closes it.
            Objcmd.Dispose()
            ConnObj.Dispose()
        End Try
    End Function

End Class
