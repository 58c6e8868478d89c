' Data-access routines for pharmacy billing that build Oracle SQL text, run it over a fresh OLE DB
' connection per call, and hand back row counts or DataTables. One call cancels a drug requisition
' and marks its open detail lines; another writes a cancellation row to APPLOG. The read methods
' list bills with their derived totals, fetch co-payment settings, list the pending items of
' requisitions and list stock batches of an item. Each method opens its own connection and
' disposes it in Finally, so calls share no state and need no order. On any exception the error is
' logged and Nothing is returned, so callers must test for Nothing.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Partial Public Class PharmacyDAL

#Region "Pharmacy Billing"
    ''' <summary>
    ''' Cancels requisition dr_slno: flags its header, then closes every unmarked detail line by
    ''' adding its outstanding balance to the cancelled amounts. Single quotes in every inlined
    ''' value are doubled so the SQL literal stays closed. The status argument is not read.
    ''' </summary>
    Public Function PB_PendRequisitionCancel(ByVal dr_slno As String, ByVal status As String, Optional ByVal _Remarks As String = "") As String
        Dim _AppSettings As New AppSettings
        Dim BalanceQty As DataTable
        Dim cnt As String
        Dim CMD As New OleDbCommand
        Dim CN1 As New OleDbConnection
        Dim sqlstr As String = ""
        BalanceQty = New DataTable
        Try
            CN1.ConnectionString = _AppSettings.GetConnectionString()
            CN1.Open()
            CMD.Connection = CN1
            'update flag
            sqlstr = " update PATDRGREQMST "
            sqlstr = sqlstr & "set DRC_CANCEL='C' "
            ' A blank or whitespace-only remark leaves DRC_CANCELREASON untouched rather than
            ' overwriting it with an empty string.
            If _Remarks.Trim.Length > 0 Then
                sqlstr = sqlstr & " ,DRC_CANCELREASON ='" & Replace(_Remarks, "'", "''") & "' "
            End If

            sqlstr = sqlstr & "where DR_SLNO='" & Replace(dr_slno, "'", "''") & "' "
            CMD.CommandText = sqlstr
            cnt = CMD.ExecuteNonQuery()


            'Insert To UPDATE In Details
            sqlstr = " SELECT PATDRGREQDET.DR_SLNO,PATDRGREQDET.IT_CODE,NVL(PATDRGREQDET.DRN_QTY-(NVL(PATDRGREQDET.DRN_SALEQTY,0)+NVL(PATDRGREQDET.DRN_CANCELQTY,0)),0) AS BALANCEQTY, "
            sqlstr += "NVL(PATDRGREQDET.DRN_LOOSE-(NVL(PATDRGREQDET.DRN_SALELOOSE,0)+NVL(PATDRGREQDET.DRN_CANCELLOOSE,0)),0) AS BALANCELOOSE,"
            sqlstr += " PATDRGREQDET.DRC_MARK, PATDRGREQDET.DRN_CANCELQTY,PATDRGREQDET.DRC_CANCELUSCODE FROM PATDRGREQDET "
            ' Only lines whose DRC_MARK is null or 'N' are read, so lines marked by an earlier run
            ' are not counted twice.
            sqlstr = sqlstr + " WHERE NVL( PATDRGREQDET.DRC_MARK,'N')='N' AND PATDRGREQDET.DR_SLNO = '" & Replace(dr_slno, "'", "''") & "' "
            CMD.CommandText = sqlstr
            ' The reader is fully loaded into the DataTable and closed before the loop, because
            ' the same command and connection then run the updates.
            Using DR As OleDbDataReader = CMD.ExecuteReader
                BalanceQty.Load(DR)
            End Using
            If BalanceQty.Rows.Count > 0 Then
                For Each BalRow As DataRow In BalanceQty.Rows
                    ' Adding the balance makes the line fully accounted for: in the example above
                    ' DRN_CANCELQTY goes from 1 to 6, so 10 - (4 + 6) = 0, and DRC_MARK = 'Y'
                    ' keeps the line out of later pending lists.
                    sqlstr = " UPDATE PATDRGREQDET SET DRC_MARK = 'Y', DRN_CANCELQTY = NVL(DRN_CANCELQTY,0) + '" & BalRow.Item("BALANCEQTY") & "', DRN_CANCELLOOSE = NVL(DRN_CANCELLOOSE,0) + '" & BalRow.Item("BALANCELOOSE") & "',  "
                    ' The cancelling user is read from the web session; Convert.ToString turns a
                    ' missing session value into an empty string.
                    sqlstr &= " DRC_CANCELUSCODE = '" & Replace(Convert.ToString(Web.HttpContext.Current.Session("UserCode")), "'", "''") & "' WHERE "
                    ' Each update is keyed by requisition and item code.
                    sqlstr = sqlstr & " DR_SLNO = '" & Replace(dr_slno, "'", "''") & "' AND IT_CODE = '" & Replace(Convert.ToString(BalRow.Item("IT_CODE")), "'", "''") & "' "
                    CMD.CommandText = sqlstr
                    cnt = CMD.ExecuteNonQuery()

                Next

            End If

            ' cnt holds the count from the last statement run: the last detail update, or the
            ' header update when no open lines were found. No transaction wraps the statements, so
            ' an exception midway leaves earlier updates in place.
            Return cnt

        Catch ex As Exception
            ' The log entry reads the current web request's RawUrl.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CMD.Dispose()
            CN1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes one APPLOG row describing a billing cancellation for document slno and patient ptno,
    ''' and returns the inserted row count.
    ''' </summary>
    Public Function PB_InsertRemarks(ByVal slno As String, ByVal usercode As String, Optional ByVal remarks As String = "", Optional ByVal ptno As String = "") As String
        Dim _AppSettings As New AppSettings
        Dim cnt As String
        Dim sqlstr As String = ""
        Dim cmd_AppLog As New OleDbCommand
        Dim cnAppLog As New OleDbConnection
        Try

            cnAppLog.ConnectionString = _AppSettings.GetConnectionString()
            cnAppLog.Open()
            cmd_AppLog.Connection = cnAppLog

            ' Fixed values: module 'BL', type 'LAB BILLING', action 'C', an empty before-value and
            ' a single space for DA_CODE; both dates come from the database clock through SYSDATE.
            sqlstr = " INSERT INTO APPLOG ( "
            sqlstr += "   APC_MODULE, APD_DATE,  "
            sqlstr += "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            sqlstr += "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            sqlstr += "   PT_NO, US_CODE, APC_REASON,  "
            sqlstr += "   DA_CODE)  "
            sqlstr += "VALUES ("
            sqlstr += " 'BL', "
            sqlstr += " SYSDATE , "
            sqlstr = sqlstr & " '" & Replace(slno, "'", "''") & "', "
            sqlstr += " SYSDATE , "
            sqlstr += " 'LAB BILLING', "
            sqlstr += " '', "
            sqlstr += " 'C', "
            ' The after-value is the text 'CANCEL BILLING ' followed by the trimmed patient
            ' number, which is also stored in PT_NO.
            sqlstr = sqlstr & " 'CANCEL BILLING " & Replace(ptno.Trim, "'", "''") & "', "
            sqlstr = sqlstr & " '" & Replace(ptno.Trim, "'", "''") & "', "
            ' usercode is trimmed without a Nothing check, so a Nothing value raises an exception,
            ' which is logged, and Nothing is returned.
            sqlstr = sqlstr & " '" & Replace(usercode.Trim, "'", "''") & "' , "
            ' Left keeps the first 50 characters of the remark before quotes are doubled, so a
            ' 60-character remark is stored as its first 50; the doubling only escapes the literal
            ' and does not lengthen the stored value.
            sqlstr = sqlstr & " '" & Replace(Left(remarks, 50), "'", "''") & "', "
            sqlstr += " ' ') "
            cmd_AppLog.CommandText = sqlstr
            cnt = cmd_AppLog.ExecuteNonQuery()
            Return cnt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd_AppLog.Dispose()
            cnAppLog.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns bill headers with display columns and derived amounts; filter is appended as raw SQL
    ''' right after the join conditions, so it must begin with AND and reference the tables named
    ''' here.
    ''' </summary>
    Public Function PB_DashBoard(ByVal filter As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim CMD As New OleDbCommand
        Dim CN1 As New OleDbConnection
        Dim sqlstr As String = ""
        Dim DT As DataTable
        DT = New DataTable
        Try
            CN1.ConnectionString = _AppSettings.GetConnectionString()
            CN1.Open()
            CMD.Connection = CN1
            ' BMC_CACR codes map to labels O, C, R, M and I; any other code gives a null
            ' PAYMENTTYPE.
            sqlstr = " SELECT PBILLMAST.OU_CODE,PBILLMAST.BM_NO,PBILLMAST.PC_CNTRCODE, PBILLMAST.BMD_DATE, TO_CHAR(PBILLMAST.BMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') BMD_DATE1,case when PBILLMAST.BMC_CACR = 'O' THEN 'OP-Credit'"
            sqlstr &= "  when PBILLMAST.BMC_CACR = 'C' THEN 'Cash' "
            sqlstr &= " when PBILLMAST.BMC_CACR = 'R' THEN 'Credit' "
            sqlstr &= "  when PBILLMAST.BMC_CACR = 'M' THEN 'Complimentary' "
            sqlstr &= "when PBILLMAST.BMC_CACR= 'I' THEN 'InPatient' "
            sqlstr &= " end PAYMENTTYPE,PBILLMAST.BMC_IPOP, PBILLMAST.PT_NO,SALUTATION.SAC_ALIAS , "
            sqlstr &= "initcap(PBILLMAST.HOC_PTNAME)HOC_PTNAME,initcap ((select sac_alias from salutation where salutation.sa_code  = doctor.sa_code) || ' ' || doctor.DOC_NAME ) DOC_NAME, PBILLMAST.BMN_GRAMT,PBILLMAST.BMN_NETAMT,nvl(PBILLMAST.do_code,'')do_code,"
            sqlstr &= "nvl(BMN_CESSCH,0)BMN_CESSCH, nvl(BMN_SALETAXCH,0)BMN_SALETAXCH ,nvl(BMN_CESSCR,0)BMN_CESSCR, nvl(BMN_SALETAXCR,0)BMN_SALETAXCR, "
            ' TOTALAMT is net amount plus charged and credit sales tax and cess, nulls as 0; e.g.
            ' net 200, BMN_SALETAXCH 10, BMN_CESSCH 2 and zero credits give 212.
            sqlstr &= "PBILLMAST.BMN_NETAMT + nvl(BMN_SALETAXCH,0)    + "
            sqlstr &= " nvl(BMN_CESSCH,0)    + nvl(BMN_SALETAXCR,0)    + nvl(BMN_CESSCR, 0) TOTALAMT ,"
            ' Cancel status null or 'N' shows a blank, 'Y' shows 'Cancelled', 'P' shows 'Bill Not
            ' Settled', and other values give null. indured is 'Y' whenever the bill carries a
            ' scheme code.
            sqlstr &= " CASE WHEN NVL(PBILLMAST.BMC_CANCEL,'N') = 'N' THEN  ' ' WHEN NVL(PBILLMAST.BMC_CANCEL,'N') = 'Y' THEN 'Cancelled' WHEN NVL(PBILLMAST.BMC_CANCEL,'N') = 'P' THEN  'Bill Not Settled' end BMC_CANCEL, PBILLMAST.BMC_SLNO,decode(nvl(PBILLMAST. sc_code,'-'),'-','N','Y') indured, "
            sqlstr &= " pbillmast.bmc_remark,PATIENT.PTC_PATIENTIMAGENAME PATIENTPHOTO,PBILLMAST.RPN_PTPAYABLE,nvl(PBILLMAST.BMD_COLLDATE,'')BMD_COLLDATE, NVL(PBILLMAST.BMN_MRETAMT,'0')BMN_MRETAMT,PBILLMAST.BMC_CACR, "
            ' RefundAmt totals the bill's non-cancelled return lines as amount minus discount plus
            ' tax plus cess; e.g. 100 - 10 + 5 + 1 = 96, and 0 when there are no such lines.
            sqlstr &= " (SELECT NVL((NVL (SUM (MRETDETL.MRN_AMOUNT), 0)-NVL (SUM (MRETDETL.MRN_DISAMT), 0))+NVL (SUM (MRETDETL.MRN_SALETAX),0)+ NVL(SUM (MRETDETL.MRN_CESS),0),0) FROM MRETDETL  WHERE MRETDETL.BMC_SLNO = PBILLMAST.BMC_SLNO AND NVL(MRETDETL.MRC_CANCEL,'N') <> 'Y') AS RefundAmt, "
            ' Detail lines with no OPC_SLNO count as 'BLANK', and MAX returns the greatest string,
            ' so 'BLANK' shows only when no detail carries a value sorting after it.
            sqlstr &= " (SELECT MAX(NVL(PBILLDETL.OPC_SLNO,'BLANK')) FROM PBILLDETL WHERE PBILLDETL.BMC_SLNO=PBILLMAST.BMC_SLNO ) AS OPC_SLNO,users.usc_name UserName,nvl(BMC_COLLCNCODE,'N')BMC_COLLCNCODE, "
            ' Closecount counts cash-close ranges of the bill's user and Mh_Code, dated on or
            ' after the bill, of type 'Pharmacy Billing', whose serial range contains the bill
            ' serial; a value above 0 means the bill lies inside a closed range.
            sqlstr &= " (Select Nvl(Count(*),0) From Cashclosemast, Cashclosedetl "
            sqlstr &= " Where Cashclosemast.Cmc_Slno = Cashclosedetl.Cmc_Slno "
            sqlstr &= " And Cashclosemast.Us_Code = Pbillmast.Us_Code  "
            sqlstr &= " And Cashclosemast.Cmd_Date >= Pbillmast.Bmd_Date "
            sqlstr &= " And Cashclosedetl.Cdc_Transtype = 'Pharmacy Billing' "
            sqlstr &= " And Cmc_Mhcode = Pbillmast.Mh_Code "
            sqlstr &= " And (Pbillmast.Bmc_Slno Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl)) Closecount,Nvl(Dmc_Slno,'N') Dmc_Slno "
            sqlstr &= " FROM PBILLMAST,doctor,salutation,patient,Users "
            ' Patient, doctor and user are outer joins, so bills lacking them still appear;
            ' salutation is an inner join, so a bill without a matching SA_CODE is left out.
            sqlstr &= " where PBILLMAST.PT_NO =PATIENT.PT_NO(+)  and PBILLMAST.SA_CODE =SALUTATION.SA_CODE  and  PBILLMAST.do_code=doctor.do_code(+)    "
            sqlstr &= " and PBILLMAST.US_CODE =USERS.US_CODE(+) "
            sqlstr = sqlstr & filter
            ' Newest bills come first, with bill number breaking ties on the same timestamp.
            sqlstr &= "  order by PBILLMAST.BMD_DATE DESC, bm_no DESC  "
            CMD.CommandText = sqlstr
            Using DR As OleDbDataReader = CMD.ExecuteReader
                DT.Load(DR)
            End Using
            CN1.Close()
            Return DT
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CMD.Dispose()
            CN1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the co-payment settings of insurance record InsSlNo for 'IP' or 'OP' patients.
    ''' </summary>
    Public Function PB_GetCopayment(ByVal InsSlNo As String, ByVal PtType As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim DtCopayment As DataTable
        Dim CmdCopayment As New OleDbCommand
        Dim CnCopayment As New OleDbConnection
        Dim sqlstr As String = ""
        Dim DT As DataTable
        DtCopayment = New DataTable
        Try
            CnCopayment.ConnectionString = _AppSettings.GetConnectionString()
            CnCopayment.Open()
            CmdCopayment.Connection = CnCopayment
            If PtType = "IP" Then
                ' The IP columns are aliased to the OP names, so callers read PH_COPAYMENTPER,
                ' OP_COPERBASEDON and Paytype the same way for both patient types; a null basis
                ' becomes 'N'.
                sqlstr = " SELECT PHIP_COPAYMENTPER PH_COPAYMENTPER, NVL (IP_COPERBASEDON, 'N') OP_COPERBASEDON,Ptc_Phip_Paytype Paytype "
                sqlstr &= "  FROM patinsurance "
                sqlstr &= " WHERE INS_SLNO = '" + Replace(InsSlNo, "'", "''") + "' "
            ElseIf PtType = "OP" Then
                sqlstr = " SELECT PH_COPAYMENTPER, NVL (OP_COPERBASEDON, 'N') OP_COPERBASEDON,Ptc_Phop_Paytype Paytype "
                sqlstr &= "  FROM patinsurance "
                sqlstr &= " WHERE INS_SLNO = '" + Replace(InsSlNo, "'", "''") + "' "
            End If
            ' When PtType is neither 'IP' nor 'OP' the command text stays empty, the reader call
            ' throws, and the method logs and returns Nothing.
            CmdCopayment.CommandText = sqlstr
            Using DR As OleDbDataReader = CmdCopayment.ExecuteReader
                DtCopayment.Load(DR)
            End Using
            DT = DtCopayment
            Return DT
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdCopayment.Dispose()
            CnCopayment.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the unmarked lines of one or more requisitions with item, tax, category and doctor
    ''' data, their pending quantities, and scheme columns when a scheme code is given. drslno is a
    ''' comma-separated list, optionally quoted, bound through BindInList.
    ''' </summary>
    Public Function PB_PendingItem(ByVal drslno As String, ByVal phCode As String, ByVal scCode As String, ByVal ip As String, ByVal phWiseReq As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim DtPendingItem As DataTable
        Dim CmdPendingItem As New OleDbCommand
        Dim CnPendingItem As New OleDbConnection
        Dim sqlstr As String = ""
        Dim DT As DataTable
        DtPendingItem = New DataTable
        Try
            CnPendingItem.ConnectionString = _AppSettings.GetConnectionString()
            CnPendingItem.Open()
            CmdPendingItem.Connection = CnPendingItem
            sqlstr = "Select Meddesc.It_Code, " & _
                        "  Meddesc.Itc_Desc, " & _
                        "  Medcategory.Mcc_Stockable, " & _
                        "  Medcategory.Mcc_Alias, " & _
                        "  Nvl(Meddesc.Itn_Mrp,0) Itn_Mrp, " & _
                        "  Nvl(Meddesc.Itn_Strip,1) Itn_Strip, " & _
                        "  Nvl(Meddesc.Itn_Pack,1) Itn_Pack, " & _
                        "  Nvl(Meddesc.Tx_Code,'') Tx_Code, " & _
                        "  Nvl(Tax.Txc_Desc,'') Txc_Desc, " & _
                        "  Nvl(Tax.Txn_Salper,0) Txn_Salper," & _
                        "Nvl(Tax.TXN_CESSPER,0) Cessperc, " & _
                        "  Nvl(Itn_Sgstper,0) Itn_Sgstper, " & _
                        "  Nvl(Itn_Cgstper,0) Itn_Cgstper, " & _
                        "  Nvl(Meddesc.Itn_Originalmrp,0) Itn_Originalmrp, " & _
                        "  Nvl(Meddesc.Itc_Defsaletype,'N') Itc_Defsaletype, " & _
                        "  Nvl(Meddesc.Itc_Breakable,'N') Itc_Breakable, " & _
                        "  Nvl(Meddesc.Itn_Breakqty,1) Itn_Breakqty, " & _
                        "  Nvl(Medcategory.Mcc_Batchrqd,'N') Mcc_Batchrqd, " & _
                        "  Patdrgreqmst.Drc_Billpaymode Drc_Billpaymode, " & _
                        "  Nvl(Patdrgreqmst.Vsc_Slno,'') Vsc_Slno, " & _
                        "  Nvl(Patdrgreqmst.Dr_Slno,'') Dr_Slno, " & _
                        "  Nvl(Patdrgreqmst.Do_Code,'') Do_Code, " & _
                        "  Doctor.Doc_Name, " & _
                        "  Nvl(Patdrgreqdet.Drn_Qty,0) " & _
                        "  - (Nvl(Patdrgreqdet.Drn_Saleqty,0) + Nvl(Drn_Cancelqty,0)) Pend_Qty, " & _
                        "  Nvl(Patdrgreqdet.Drn_Loose,0) - (Nvl(Patdrgreqdet.Drn_Saleloose,0) + Nvl(Drn_Cancelloose,0)) Pend_Loose, " & _
                        "Decode(Nvl(Meddesc.Itc_Hazardous,'N'),'Y','H','') || " & _
                        "Decode(Nvl(Meddesc.Itc_Highvalue,'N'),'Y','V','') || " & _
                        "Decode(Nvl(Meddesc.Itc_Highrisk,'N'),'Y','R','') || " & _
                        "Decode(Nvl(Itc_Controlleddrug,'N'),'Y','C','') Medtype,"
            ' With a scheme, IP requests (ip not empty) take the IP approval flag Smc_Ipappovalreq
            ' first and fall back to Ins_Approvalreq. Without a scheme, constant columns keep the
            ' result's column set identical.
            If scCode <> "" Then
                If ip = "" Then
                    sqlstr = sqlstr + "Nvl(Schememedicine.Sc_Status,'N') Sc_Status,Nvl(Schememedicine.Sc_Code,'') Sc_Code, Nvl(Schememedicine.Ins_Approvalreq,'N') Ins_Approvalreq "
                Else
                    sqlstr = sqlstr + "Nvl(Schememedicine.Sc_Status,'N') Sc_Status,Nvl(Schememedicine.Sc_Code,'') Sc_Code, Nvl(Smc_Ipappovalreq,Nvl(Schememedicine.Ins_Approvalreq,'N')) Ins_Approvalreq "
                End If

            Else
                sqlstr = sqlstr + "'N' Sc_Status,'' Sc_Code,'N' Ins_Approvalreq "
            End If
            sqlstr = sqlstr + "From Meddesc, " & _
                        "  Medcategory, " & _
                        "  Patdrgreqdet, " & _
                        "  Patdrgreqmst, " & _
                        "  Tax, " & _
                        "  Doctor "
            If scCode <> "" Then
                sqlstr = sqlstr + ",Schememedicine "
            End If
            ' The requisition numbers are the only positional ? parameters in this query, since
            ' every other value is inlined, so any parameter added later must follow their order.
            sqlstr = sqlstr + "Where Patdrgreqdet.Dr_Slno          In (" & BindInList(CmdPendingItem, drslno) & ") " & _
                        "And Meddesc.Tx_Code                  = Tax.Tx_Code(+) " & _
                        "And Patdrgreqmst.Dr_Slno             = Patdrgreqdet.Dr_Slno " & _
                        "And Medcategory.Mc_Code              = Meddesc.Mc_Code " & _
                        "And Meddesc.It_Code                  = Patdrgreqdet.It_Code " & _
                        "And Patdrgreqmst.Do_Code             = Doctor.Do_Code " & _
                        "And Nvl( Patdrgreqdet.Drc_Mark, 'N') = 'N' "
            ' When phWiseReq is 'Y', only requisitions raised against pharmacy phCode are
            ' returned.
            If phWiseReq = "Y" Then
                sqlstr = sqlstr + "And Patdrgreqmst.Ph_Code             = '" & Replace(phCode, "'", "''") & "'"
            End If
            ' The scheme table is outer-joined on item, scheme code and the session's HoCode, so
            ' items outside the scheme still appear with Sc_Status 'N' from the NVL.
            If scCode <> "" Then
                sqlstr = sqlstr + "And Meddesc.It_Code = Schememedicine.It_Code(+) And Schememedicine.Sc_Code(+) = '" + Replace(scCode, "'", "''") + "' " _
                                + "And Schememedicine.Scc_Mhcode(+)='" & Replace(Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            End If


            sqlstr = sqlstr + " Order By Drn_Order,It_Code"

            CmdPendingItem.CommandText = sqlstr
            Using DR As OleDbDataReader = CmdPendingItem.ExecuteReader
                DtPendingItem.Load(DR)
            End Using
            DT = DtPendingItem
            Return DT
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CmdPendingItem.Dispose()
            CnPendingItem.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into one "?" marker per entry and adds a matching VarChar
    ''' parameter to cmd, returning the markers for an IN list; e.g. "'R1', 'R2'" gives "?,?" bound
    ''' to R1 and R2.
    ''' </summary>
    Private Shared Function BindInList(ByVal cmd As OleDbCommand, ByVal values As String) As String
        Dim marks As New List(Of String)
        ' Convert.ToString maps Nothing to an empty string, which yields a single empty parameter,
        ' and empty entries still get a marker, so the IN list is never empty.
        For Each part As String In Convert.ToString(values).Split(","c)
            Dim v As String = part.Trim()
            ' One surrounding pair of single quotes is removed and doubled quotes are restored to
            ' single ones, so pre-quoted SQL lists and plain lists bind the same values. A value
            ' that itself contains a comma is split into two entries.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            marks.Add("?")
            cmd.Parameters.Add(New OleDbParameter("?", OleDbType.VarChar)).Value = v
        Next
        Return String.Join(",", marks.ToArray())
    End Function

    ''' <summary>
    ''' Returns every stock batch of itemcode with item, unit, tax and category details, optionally
    ''' limited to outlet oucode and to mhcode.
    ''' </summary>
    Public Function PB_BatchDetails(ByVal itemcode As String, ByVal oucode As String, ByVal itemdate As String, Optional ByVal mhcode As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim DTBatch As DataTable
        Dim CMDBatch As New OleDbCommand
        Dim CNBatch As New OleDbConnection
        Dim sqlstr As String = ""
        Dim DT As DataTable
        DTBatch = New DataTable
        Try
            CNBatch.ConnectionString = _AppSettings.GetConnectionString()
            CNBatch.Open()
            CMDBatch.Connection = CNBatch
            ' These leading columns are fixed literals the query never varies, giving each batch
            ' row the same default values; the general discount becomes '0' when not set.
            sqlstr = "  SELECT '1' Slno, NVL(MEDDESC.ITN_GENDISPER,'0') Disc,'0.00' DiscAmt,'0'Co,'0.00' CoPayAmt,'false' Insured,'false' PK,'0'Saved, '0' Removed,'0' Edited,'2' ItemSlno,''Value,"
            sqlstr += "meddesc.itc_desc Item,NVL(PHAMEDSTOCK.ITN_STRIP,1) strip,TO_CHAR( PHAMEDSTOCK.ITD_DOCDT,'dd/mm/yyyy') docdt, PHAMEDSTOCK.SU_CODE Sucode, "
            sqlstr += "  PHAMEDSTOCK.ITC_BATCHNO Batch, TO_CHAR(PHAMEDSTOCK.ITD_EXPDATE,'dd/mm/yyyy')  Expiry, PHAMEDSTOCK.ITC_MRPTYPE mrptype,PHAMEDSTOCK.ITN_MRP MRP,  "
            sqlstr += "         NVL(PHAMEDSTOCK.ITN_PACK,1) Pack,  PHAMEDSTOCK.TX_CODE txcode,   TAX.TXN_SALPER Salesperc, PHAMEDSTOCK.ITC_DOCNO docno, "
            sqlstr += "          PHAMEDSTOCK.ITC_DOCTYPE doctype, PHAMEDSTOCK.ITC_SLNO itcslno, PHAMEDSTOCK.ITN_PRATE Rate, PHAMEDSTOCK.ITC_PURTYPE purtype,"
            sqlstr += "         PHAMEDSTOCK.IT_CODE ItemCode,  PHAMEDSTOCK.OU_CODE,  PHAMEDSTOCK.ITN_LOOSE, PHAMEDSTOCK.ITN_QTY  , PHAMEDSTOCK.ITC_BATCHNO  ProMastSlNo,"
            ' quanty shows quantity and loose units together: no loose units gives ITN_QTY; a
            ' whole quantity joins the two as text, e.g. 5 and 3 give '5.3'; a fractional quantity
            ' adds them, e.g. 2.5 and 3 give 2.8. Loose 12 on quantity 5 reads as '5.12'.
            sqlstr += "            decode(nvl(PHAMEDSTOCK.ITN_LOOSE,0),0,PHAMEDSTOCK.ITN_QTY,decode(nvl(PHAMEDSTOCK.ITN_QTY,0)- trunc(nvl(PHAMEDSTOCK.ITN_QTY,0)),0, "
            sqlstr += "            nvl(PHAMEDSTOCK.ITN_QTY,0)||'.'||PHAMEDSTOCK.ITN_LOOSE, "
            sqlstr += "            to_number(nvl(PHAMEDSTOCK.ITN_QTY,0))+ to_number(0||'.'||PHAMEDSTOCK.ITN_LOOSE))) quanty, "
            sqlstr += "          PHAMEDSTOCK.ITN_ORIGINALMRP Originalmrp, PHAMEDSTOCK.pdn_barcode BarCode,UOM.UNC_ALIAS UOM,'0' Qty,'0' Loose, "
            sqlstr += "   MEDDESC.ITC_BREAKABLE Breakable,MEDDESC.ITN_BREAKQTY BreakQty,MEDCATEGORY.MCC_STOCKABLE Stockable,MEDCATEGORY.MCC_BATCHRQD BatchReqrd  "
            sqlstr += "    FROM PHAMEDSTOCK,meddesc,UOM,TAX,medcategory   "
            ' Tax is outer-joined, but unit and category are inner joins, so stock of an item
            ' lacking either is not returned.
            sqlstr += "   WHERE ( PHAMEDSTOCK.TX_CODE = TAX.TX_CODE(+) ) and   phamedstock.it_code=MEDDESC.IT_CODE  and UOM.UN_CODE =MEDDESC.UN_CODE and "
            sqlstr = sqlstr & "            MEDCATEGORY.MC_CODE =MEDDESC.MC_CODE  and    phamedstock.it_code = '" + Replace(itemcode, "'", "''") + "' "
            If oucode <> "" Then
                sqlstr = sqlstr & "       and  phamedstock.ou_code = '" & Replace(oucode, "'", "''") & "'  "
            End If
            If mhcode <> "" Then
                sqlstr = sqlstr & " and  phc_mhcode='" & Replace(mhcode, "'", "''") & "'  "
            End If
            ' Earliest expiry comes first, then batch number, so the first row is the batch that
            ' expires soonest.
            sqlstr += "ORDER BY PHAMEDSTOCK.ITD_EXPDATE ASC,    "
            sqlstr += "         PHAMEDSTOCK.ITC_BATCHNO ASC  "
            CMDBatch.CommandText = sqlstr
            Using DR As OleDbDataReader = CMDBatch.ExecuteReader
                DTBatch.Load(DR)
            End Using
            DT = DTBatch
            Return DT
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CMDBatch.Dispose()
            CNBatch.Dispose()
        End Try
    End Function

#End Region

End Class
