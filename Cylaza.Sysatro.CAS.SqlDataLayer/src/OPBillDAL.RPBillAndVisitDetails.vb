' Reads out-patient billing data from an Oracle database through OleDb: receipt serial numbers,
' co-pay and deductible terms, receipt lines, unbilled visits, doctor comments, refund totals and
' appointment bookings. Each method opens its own connection from the AppSettings connection
' string, builds SQL with positional "?" placeholders and disposes the command and connection in
' Finally, so no state is shared between calls and they can run in any order. OleDb binds "?" by
' position, so each method adds its parameters in the same order as their placeholders appear in
' the final SQL text. On error, each method logs the message with the current request URL through
' SaveTextToFile; all but GetReundedAmount then return Nothing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreLayer

Partial Public Class OPBillDAL

    ''' <summary>
    ''' Gets the next receipt serial number from the database function GEN_RPCSLNO for a financial
    ''' year and head-office code. It returns Nothing on any error, so callers must check for it
    ''' before using the number.
    ''' </summary>
    Public Function GetRPSlNo(finyear As String, HoCode As String) As String
        Dim objAppSett As New AppSettings()
        Dim objconn As New OleDbConnection()
        Dim objcmdIP As New OleDbCommand()
        Dim strSql As String = ""
        Dim CSlNo As String = ""
        Try
            objconn.ConnectionString = objAppSett.GetConnectionString()
            objconn.Open()
            objcmdIP.Connection = objconn

            ' Selecting from dual runs the function once and yields one value; ExecuteScalar reads
            ' it.
            strSql = "Select GEN_RPCSLNO(?,?) from dual"
            objcmdIP.CommandText = strSql
            ' A Nothing argument is sent as DBNull, because AddWithValue cannot infer a type from
            ' Nothing.
            objcmdIP.Parameters.AddWithValue("?", If(finyear, CObj(DBNull.Value)))
            objcmdIP.Parameters.AddWithValue("?", If(HoCode, CObj(DBNull.Value)))

            CSlNo = objcmdIP.ExecuteScalar
            Return CSlNo
        Catch Ex As Exception
            objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                "Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            objcmdIP.Dispose()
            objconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the co-pay and deductible settings of one patient insurance record, joined to its
    ''' insurance master row. The result is usually zero or one row, or Nothing after an error.
    ''' </summary>
    Public Function GetRPCoPayDeductPercg(insslno As String) As DataTable
        Dim objAppSet As New AppSettings()
        Dim dt As New DataTable()
        Dim objconn As New OleDbConnection()
        Dim objcmdIP As New OleDbCommand()
        Dim strSql As String = ""
        Try
            objconn.ConnectionString = objAppSet.GetConnectionString()
            objconn.Open()
            objcmdIP.Connection = objconn

            ' Nvl turns a missing basis flag into 'N', so callers can compare against a known
            ' value instead of testing for DBNull.
            strSql = "Select Nvl(Op_Coperbasedon,'N') Op_Coperbasedon,Op_Copaymentper,Op_Concopaymentper,Opn_Prodeductper,Opn_Deductper,"
            ' Inc_Claim comes from insurancemaster through the IN_CODE join and also defaults to
            ' 'N'. Ins_Slno is the only bound parameter.
            strSql = strSql & "Opn_Prodeductamt,Op_Deductamt,ptc_copayded_insslno,Nvl(insurancemaster.Inc_Claim,'N') Inc_Claim From Patinsurance,insurancemaster Where Ins_Slno = ? and Patinsurance.IN_CODE=insurancemaster.IN_CODE"

            objcmdIP.CommandText = strSql
            objcmdIP.Parameters.AddWithValue("?", If(insslno, CObj(DBNull.Value)))
            Using dr As OleDbDataReader = objcmdIP.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            objAppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmdIP.Dispose()
            objconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads every line of one receipt with its header totals, tax, payment and discount columns,
    ''' for display or editing as a bill. When opcSlno is given, the Billitem column marks which
    ''' lines belong to that bill.
    ''' </summary>
    Public Function GetRPLoadOPBill(rpcslno As String, Optional opcSlno As String = "") As DataTable
        Dim objAppSet As New AppSettings()
        Dim objconn As New OleDbConnection()
        Dim objcmdIP As New OleDbCommand()
        Dim strSql As String = ""
        Dim dt As New DataTable()
        Dim opcnt As Integer = 0
        Dim PayrollExists As String = "N"
        Try
            objconn.ConnectionString = objAppSet.GetConnectionString()
            objconn.Open()
            objcmdIP.Connection = objconn

            ' The payroll flag for the session's hospital decides, further down, how the EmpName
            ' column is built.
            strSql = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE=?"

            objcmdIP.CommandText = strSql
            ' The session value is passed as an object, so a missing HoCode is sent as DBNull.
            objcmdIP.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            ' If no vw_opparam row matches, PayrollExists becomes Nothing, and the later
            ' comparison with "Y" is False.
            PayrollExists = objcmdIP.ExecuteScalar()
            ' The same command object is reused for the main query, so the payroll parameter must
            ' be cleared; otherwise it would bind to the first "?" of the next statement.
            objcmdIP.Parameters.Clear()

            ' The alias column joins the CPT code and the alias, e.g. "C1 (AL)". With no CPT code
            ' it holds the alias alone, and with neither value it is null.
            strSql = " SELECT distinct RECEIPTMAST.PT_NO , RECEIPTDETL.PD_CODE,PRODESCRIPTION.PDC_DESC,Case When Nvl(Cpt_Code,'N') <> 'N' Then Cpt_Code || Case When Nvl(Pdc_Alias,'N') <> 'N' Then ' (' || Pdc_Alias || ')' End Else Case When Nvl(Pdc_Alias,'N') <> 'N' Then Pdc_Alias End End Pdc_Alias,RECEIPTDETL.DO_CODE,DOCTOR.DOC_NAME  , nvl(receiptdetl.rpn_qty,'1')rpn_qty,    "
            strSql += " nvl(receiptdetl.rpn_rate,nvl(RECEIPTDETL.RPN_GROAMT,'0'))rpn_rate, nvl(RECEIPTDETL.RPN_DISPER,'0')RPN_DISPER ,nvl(RECEIPTDETL.RPN_DISAMT,'0')RPN_DISAMT ,RECEIPTDETL.DA_CODE, "
            strSql += " DISCOUNTAUTHORITY.DAC_DESC  , nvl(RECEIPTDETL.RPN_NETAMT,'0') RPN_NETAMT,nvl(RECEIPTDETL.RPN_GROAMT,'0')RPN_GROAMT ,RECEIPTDETL.RP_NO , "
            strSql += " RECEIPTDETL.RPD_DATE , RECEIPTDETL.RPC_SLNO , RECEIPTDETL.RPC_CNT ,RECEIPTDETL.RPC_CACR , RECEIPTDETL.RPC_CODE ,  "
            strSql += "  nvl(RECEIPTDETL.RPN_REFUND,'0')RPN_REFUND ,RECEIPTDETL.RPC_CANCEL , RECEIPTDETL.US_CODE ,RECEIPTDETL.BL_CODE ,RECEIPTDETL.RPC_PATIENT, "
            strSql += "   nvl(RPN_DEDUCT,'0')RPN_DEDUCT, nvl( OPN_DEDUCTPER,'0')OPN_DEDUCTPER ,RPC_SCHEME,nvl(RPN_COPAYMENT,0)RPN_COPAYMENT , nvl(RPN_COPAYMENTPER,0) RPN_COPAYMENTPER, "
            ' billed is 'N' for a line not yet on a bill, and otherwise holds the bill's serial
            ' number.
            strSql += "  nvl(opc_slno,'N') billed,rpn_cost,rpn_actual,RECEIPTDETL.MH_CODE ,RECEIPTDETL.DC_CODE,DISCOUNTCATEGORY.DCC_DESC ,  "
            strSql += "  nvl(OPC_ACCEPTAUTHORITY,'N') disauth,nvl(OPC_ACCEPTDISCOUNTCATEGORY, 'N') discat ,  nvl(RECEIPTMAST.RPN_NETAMT,'0')NETAMT, nvl(RECEIPTMAST.RPN_GROAMT,'0') GROAMT, "
            strSql += "    nvl(RECEIPTMAST.RPN_DISAMT,'0')DISAMT ,RECEIPTMAST.VSC_SLNO ,nvl(RECEIPTMAST.RPN_TOTDEDUCT,'0')RPN_TOTDEDUCT, "
            strSql += "  nvl(RECEIPTMAST.RPN_TOTCOPAYMENT,'0')RPN_TOTCOPAYMENT, nvl(RECEIPTMAST.RPN_PTPAYABLE,'0')RPN_PTPAYABLE , nvl(RECEIPTMAST.RPN_CREDIT,'0')RPN_CREDIT, nvl(RECEIPTMAST.RPN_ACTCREDIT,'0')RPN_ACTCREDIT, "
            ' rpn_noninsred adds up the net amounts of the receipt's lines whose scheme flag is
            ' empty or 'N', and is 0 when there are none.
            strSql += "  RECEIPTMAST.INS_SLNO,RECEIPTMAST.sc_code, RECEIPTMAST.RPN_ROUND,nvl((select nvl(sum(RPN_NETAMT),0) from  receiptdetl  "
            ' saved, edited and removed are fixed '0' columns on every row, so the returned table
            ' already has these fields for the caller to set.
            strSql += "  where nvl(rpc_scheme,'N')='N' and receiptdetl.rpc_slno = RECEIPTMAST.rpc_slno ),0) rpn_noninsred,'0'saved,'0'edited,'0'removed,Nvl(Receiptmast.RPC_COPERBASEDON,'N') Basedon,    "
            strSql += "(Select Nvl(PDC_RATEDIT,'N') From Prodescription_Multi Where Prodescription_Multi.Pd_Code = Prodescription.Pd_Code And Prodescription_Multi.Mh_Code = Receiptmast.Mh_Code) PDC_RATEDIT, "
            strSql += "  Rpn_Cash,Rpn_Card,Rpn_Cheque,Rpc_Banktranstype,Bp_Code,Rpc_No, "
            strSql += "  Rpd_ChqDate,Rpc_AccNo,Rpc_Name,Rpc_CardNo,Rpc_CardName,Rpd_Expdate,Rpc_CcAuthCode,"
            strSql += "  Bkc_Code,Sw_Code,  "
            If opcSlno <> "" Then
                ' Nvl puts opcSlno in place of an empty Opc_Slno before the comparison. With
                ' opcSlno "B1", a line with no bill and a line on "B1" both give 'Y', while a line
                ' on "B2" gives 'N'.
                strSql += " Decode(Nvl(Receiptdetl.Opc_Slno,?),?,'Y','N') Billitem, "
                ' These two values are added before rpcslno because their placeholders come
                ' earlier in the SQL text.
                objcmdIP.Parameters.AddWithValue("?", opcSlno)
                objcmdIP.Parameters.AddWithValue("?", opcSlno)
            Else
                ' Without opcSlno, every line is flagged 'Y', so the column still exists for
                ' callers.
                strSql += " 'Y' Billitem, "
            End If
            strSql += " NVL(RECEIPTMAST.RPN_TOTTAX,0) RPN_TOTTAX,NVL(RECEIPTMAST.RPN_TOTTAXCH,0) RPN_TOTTAXCH,NVL(RECEIPTMAST.RPN_TOTTAXCR,0) RPN_TOTTAXCR,NVL(RECEIPTMAST.RPC_TAXONNET,'N') RPC_TAXONNET,  "
            strSql += " RECEIPTDETL.RPC_TAXCODE TaxCode,TAX.TXC_DESC TaxDesc,NVL(RECEIPTDETL.RPN_TAXPER,0) TaxPerc,NVL(RECEIPTDETL.RPN_TOTTAX,0) TotTaxAmount,  "
            strSql += " NVL(RECEIPTDETL.RPN_TOTTAXCH,0) TotTaxAmountCash,NVL(RECEIPTDETL.RPN_TOTTAXCR,0) TotTaxAmountCredit,NVL(VISITKEY.VSC_TAXREQ,'Y')VSC_TAXREQ,   "
            strSql += " NVL(DOCTOR_MULTI.DON_TAXSPLITPER,0)TaxSplitPerc,NVL(RECEIPTDETL.RPC_ZERORATE,'N')AllowZeroRate,NVL(RECEIPTMAST.rpn_advamount,0) rpn_advamount, "
            strSql += " Receiptmast.Rpc_Staffcredit,Receiptmast.Rpc_Empcode, "
            If PayrollExists = "Y" Then
                ' The employee name is looked up in the payroll table only when payroll is
                ' enabled, matching on trimmed codes.
                strSql += "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Receiptmast.Rpc_Empcode)) EmpName "
            Else
                ' An empty literal keeps the same EmpName column when payroll is off, so callers
                ' need only one table layout.
                strSql += "'' EmpName "
            End If
            strSql += "   FROM RECEIPTDETL, vw_opparam,PRODESCRIPTION ,RECEIPTMAST,doctor,discountcategory,discountauthority,TAX,VISITKEY,DOCTOR_MULTI      "
            ' The (+) marks are Oracle outer joins: lines with no doctor, discount authority,
            ' discount category, tax, visit or doctor-hospital row are still returned, with nulls
            ' in those columns.
            strSql += "   WHERE PRODESCRIPTION.PD_CODE =RECEIPTDETL.PD_CODE  and DOCTOR.DO_CODE(+) =RECEIPTDETL.DO_CODE      "
            strSql += "   and  DISCOUNTAUTHORITY.DA_CODE(+)=RECEIPTDETL.DA_CODE  and  DISCOUNTCATEGORY.DC_CODE(+)= RECEIPTDETL.DC_CODE    "
            ' The receipt serial parameter is bound last, after any Billitem values, in
            ' placeholder order.
            strSql += "     and RECEIPTMAST.RPC_SLNO =RECEIPTDETL.RPC_SLNO  and   RECEIPTDETL.RPC_SLNO = ?     "
            objcmdIP.Parameters.AddWithValue("?", If(rpcslno, CObj(DBNull.Value)))
            strSql += "  and RECEIPTDETL.RPC_TAXCODE=TAX.TX_CODE(+) "
            strSql += "  and RECEIPTMAST.VSC_SLNO=VISITKEY.VSC_SLNO(+) "
            ' The inner join to vw_opparam keeps only receipts whose hospital has a parameter row.
            strSql += "  And RECEIPTMAST.MH_CODE    = vw_Opparam.MH_CODE "
            strSql += "  and RECEIPTDETL.DO_CODE=DOCTOR_MULTI.DO_CODE(+) and RECEIPTDETL.MH_CODE = DOCTOR_MULTI.MH_CODE(+) "
            objcmdIP.CommandText = strSql

            Using objReader As OleDbDataReader = objcmdIP.ExecuteReader
                dt.Load(objReader)
            End Using

            Return dt

        Catch ex As Exception
            objAppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            objcmdIP.Dispose()
            objconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists a patient's visit-doctor entries on one date at one hospital that have no bill yet,
    ''' highest visit serial first.
    ''' </summary>
    Public Function GetRPVisitDetail(visitdate As String, ptno As String, mhcode As String) As DataTable
        Dim objAppsett As New AppSettings()
        Dim dt As New DataTable()
        Dim objconn As New OleDbConnection()
        Dim objcmdIP As New OleDbCommand()
        Dim strSql As String = ""
        Try
            objconn.ConnectionString = objAppsett.GetConnectionString()
            objconn.Open()
            objcmdIP.Connection = objconn

            strSql = " select vsc_slno,nvl(visit_doctors.VSC_BILLSTATUS,'N') VSC_BILLSTATUS,do_code, "
            strSql += "nvl(VSD_BILLGENERATED,'N')VSD_BILLGENERATED,OPC_VISITCOMPLETION,vsd_date "
            strSql += "from  visitkey,visit_doctors  "
            strSql += "where visitkey.vsc_slno = visit_doctors.VSC_SLNOUNIQ(+) and "
            strSql += "vsd_billgenerated='N' and pt_no=? and  "
            ' visitdate must hold month, day and year separated by spaces, as the 'MM dd yyyy'
            ' mask expects; other text makes to_date fail, and the method returns Nothing.
            strSql += "vsd_date=to_date( ?,'MM dd yyyy') and  "
            strSql += "visitkey.VSC_MHCODE = ? "
            strSql += "order by vsc_slno desc "
            objcmdIP.CommandText = strSql
            ' Parameters are added in SQL order (patient, date, hospital), not in the method's
            ' argument order.
            objcmdIP.Parameters.AddWithValue("?", If(ptno, CObj(DBNull.Value)))
            objcmdIP.Parameters.AddWithValue("?", If(visitdate, CObj(DBNull.Value)))
            objcmdIP.Parameters.AddWithValue("?", If(mhcode, CObj(DBNull.Value)))
            Using objReader As OleDbDataReader = objcmdIP.ExecuteReader
                dt.Load(objReader)
            End Using

            Return dt
        Catch ex As Exception
            objAppsett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            objcmdIP.Dispose()
            objconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the doctor comments recorded on one visit for a comma-separated list of doctor
    ''' codes, each row labelled "Dr. &lt;name&gt; Says". Visits without a comment are left out.
    ''' </summary>
    Public Function CheckDoctorMessage(docode As String, vscslno As String) As DataTable
        Dim objAppSett As New AppSettings()
        Dim dt As New DataTable()
        Dim objconn As New OleDbConnection()
        Dim objcmdIP As New OleDbCommand()
        Dim strSql As String = ""
        Try
            objconn.ConnectionString = objAppSett.GetConnectionString()
            objconn.Open()
            objcmdIP.Connection = objconn

            strSql += "select 'Dr. ' || DOC_NAME || ' Says' drname,   "
            strSql += "VSC_DRCOMMENTS from visitmast ,visitdetl, doctor "
            strSql += "where  "
            strSql += "visitmast.vsc_slno  = visitdetl.vsc_slno and "
            strSql += "visitdetl.do_code    = doctor.do_code and  "
            strSql += "visitmast.VSC_SLNOUNIQ = ? and "
            ' The visit parameter is added before the doctor codes because its placeholder comes
            ' first.
            objcmdIP.Parameters.AddWithValue("?", If(vscslno, CObj(DBNull.Value)))
            ' A Nothing docode becomes a one-item list holding "", which produces one placeholder
            ' bound to an empty string.
            Dim doctorCodes As String() = If(docode, "").Split(","c)
            ' One "?" is generated per code, so the list length can vary while every value is
            ' still bound as a parameter.
            strSql += "visitdetl.do_code in (" & String.Join(",", Enumerable.Repeat("?", doctorCodes.Length)) & ") and "
            For Each doctorCode As String In doctorCodes
                ' Spaces and single quotes around each code are removed, so "'D1', 'D2'" binds the
                ' values D1 and D2.
                objcmdIP.Parameters.AddWithValue("?", doctorCode.Trim().Trim("'"c))
            Next
            strSql += "VSC_DRCOMMENTS is not null "
            strSql += "order by visitdetl.vsc_slno desc "

            objcmdIP.CommandText = strSql

            Using objReader As OleDbDataReader = objcmdIP.ExecuteReader()
                dt.Load(objReader)
            End Using

            Return dt

        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcmdIP.Dispose()
            objconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the total net amount of the bill's refunds that are not cancelled, as a whole
    ''' number.
    ''' </summary>
    Public Function GetReundedAmount(opcslno As String) As Integer
        Dim objAppSett As New AppSettings()
        Dim objconn As New OleDbConnection()
        Dim objcmdIP As New OleDbCommand()
        Dim strSql As String = ""
        Dim amtRound As Decimal = 0
        Try
            objconn.ConnectionString = objAppSett.GetConnectionString()
            objconn.Open()
            objcmdIP.Connection = objconn
            ' Nvl around the sum gives 0 when the bill has no active refunds, so the scalar is
            ' never null.
            strSql = " select nvl(sum(RON_NETAMT),0)RON_NETAMT from OPBILLREFUNDMAST where OPBILLREFUNDMAST.OPC_SLNO=? And Nvl(Roc_Cancel,'N') = 'N' "
            objcmdIP.CommandText = strSql
            objcmdIP.Parameters.AddWithValue("?", If(opcslno, CObj(DBNull.Value)))

            amtRound = CDec(objcmdIP.ExecuteScalar)
            ' Convert.ToInt32 rounds halves to even: 12.5 becomes 12 and 13.5 becomes 14. On
            ' an error the exception is logged and passed on to the caller.
            Return Convert.ToInt32(amtRound)
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw
        Finally
            objcmdIP.Dispose()
            objconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads appointment bookings for one hospital within a date range, with doctor, speciality,
    ''' session, hospital, editor and patient details. The doctor, patient number and patient name
    ''' filters are optional.
    ''' </summary>
    Public Function GetAppointmentDetails(Hospital As String, sDoctors As String, dFromDate As Date, dTodate As Date, Optional Ptno As String = "", Optional Ptname As String = "") As DataTable
        Dim objAppSett As New AppSettings()
        Dim objconn As New OleDbConnection()
        Dim objcommand As New OleDbCommand()
        Dim AdvDT As New DataTable()
        Dim strSql As String = ""
        Try
            objconn.ConnectionString = objAppSett.GetConnectionString()
            objconn.Open()
            objcommand.Connection = objconn
            strSql = " SELECT "
            strSql += "A.BK_SLNO ApBk_SLNO,A.LH_CODE ApBk_LocalHospitalCode,A.DO_CODE ApBk_DoctorCode,A.PTD_DATE ApBk_AppDate,to_char(A.PTD_DATE,'dd/MM/yyyy') ApBk_CAppDate, "
            strSql += "A.DON_TOKEN ApBk_AppToken, A.CS_CODE ApBk_SessionCode, A.PT_NO ApBk_PtNo, A.PTD_DATETIME ApBk_AppFrom, A.PTD_TODATETIME ApBk_AppTo,  "
            ' Times are converted to HHMM numbers, e.g. 09:05 becomes 905 and 14:30 becomes 1430,
            ' so they can be compared as numbers.
            strSql += " TO_NUMBER(TO_CHAR(A.PTD_DATETIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(A.PTD_TODATETIME,'HH24MI')) ApBk_AppNTo, "
            strSql += "A.MH_CODE ApBk_AppHospitalCode,A.SA_CODE ApBk_PtSalutationCode,INITCAP(replace(I.SAC_ALIAS,'.','') || '. ' || A.PTC_NAME) ApBk_PtName,nvl(A.PTC_ADD1,' ') ApBk_PtAddress,nvl(A.PTC_EMAIL,' ') ApBk_PtEmail,  "
            strSql += "nvl(A.PTC_MOBILE,'') ApBk_PtMobile,nvl(A.PTC_CONTACT,'') ApBk_PtPhone, nvl(A.PTC_REMARKS,'') ApBk_AppRemarks, "
            strSql += "nvl(A.ADD_DATE,A.DOD_EDDATE) ApBk_AppCreatedOn,A.US_CODE ApBk_AppUserCode,nvl(A.PTC_STANDBY,'N') ApBk_AppStandBy,nvl(A.PTC_CONFIRM,'N') ApBk_AppConfirm, nvl(A.ADC_CANCEL,'N') ApBk_AppCancel,  "
            strSql += "A.ADV_CANCELREMARK ApBk_AppCancelRemark,nvl(A.PTC_MARK,'N') ApBk_AppArrivalMark, A.ADV_FROM ApBk_AppFromModule, A.ADV_EDDATE EditDate , "
            ' Sex codes M, F, T and O map to words, and any other value maps to "Other".
            strSql += "INITCAP(B.DOC_NAME) DOC_NAME,INITCAP(C.SPC_DESC) SPC_DESC, INITCAP(D.CSC_DESC) CSC_DESC,E.MHC_DESC AppHospital,F.MHC_DESC LocalHosiptal,INITCAP(nvl(G.USC_NAME,'')) EditedBy,decode(H.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Sex, H.PTD_DOB Dob, "
            strSql += "INITCAP(NVL(H.PTC_NATIONALITY,' ')) Nationality, NVL(PTN_YEARAGE,0) YearAge, NVL(PTN_MONTHAGE,0) MonthAge, NVL(PTN_DAYAGE,0) DayAge,H.PTC_PATIENTIMAGENAME PatientPhoto, NVL(A.ADC_LOPHONE,H.ptc_lophone) ptc_lophone ,"
            ' InfectStatus is 'CN' when the patient's CN status is 'Y'; otherwise it is 'VL' when
            ' the VL status is 'Y'; and it is 'N' when neither status row exists or is 'Y'.
            strSql += " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no= A.PT_NO),'N'),'Y', 'CN', "
            strSql += "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no= A.PT_NO),'N'),'Y','VL','N','N')) InfectStatus  "
            strSql += "from advbookblck A, Doctor B, Speciality C, CSession D,MultiHospital E,MultiHospital F,Users G,Patient H,salutation I where  "
            strSql += "A.DO_CODE=B.DO_CODE and B.SP_CODE=C.SP_CODE and A.CS_CODE=D.CS_CODE AND "
            strSql += "A.MH_CODE=E.MH_CODE and A.CS_CODE=D.CS_CODE AND A.US_CODE=G.US_CODE(+) AND "
            strSql += "A.PT_NO=H.PT_NO(+) and A.SA_CODE=I.SA_CODE(+) AND "
            strSql += "A.LH_CODE= F.MH_CODE "
            ' Dates are written into the SQL as dd/MM/yyyy with the invariant culture, so the text
            ' matches the to_date mask whatever the server culture.
            strSql += "and A.PTD_DATE between to_date('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"


            ' Adding 23:59:59 to the end date includes the whole last day. A range of the 1st to
            ' the 3rd covers bookings up to 23:59:59 on the 3rd.
            strSql += " and  to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' An empty string or "0" means all doctors, and no doctor filter is added.
            If (sDoctors <> "") And (sDoctors <> "0") Then
                Dim doctorCodes As String() = sDoctors.Split(","c)
                strSql += " and  A.DO_CODE in (" & String.Join(",", Enumerable.Repeat("?", doctorCodes.Length)) & ")"
                For Each doctorCode As String In doctorCodes
                    objcommand.Parameters.AddWithValue("?", doctorCode)
                Next
            End If
            If Ptno <> "" Then
                ' The patient number matches as a substring: "12" finds any number containing 12.
                strSql += " and  A.PT_NO Like ('%' || ? || '%')  "
                objcommand.Parameters.AddWithValue("?", Ptno)
            End If
            If Ptname <> "" Then
                ' Only the search text is upper-cased; PTC_NAME is compared exactly as stored.
                strSql += " and  A.PTC_NAME Like Upper('%' || ? || '%')  "
                objcommand.Parameters.AddWithValue("?", Ptname)
            End If
            ' The hospital placeholder comes last, so its value is added after all the optional
            ' filter values.
            strSql += " and  A.MH_CODE =?"
            objcommand.Parameters.AddWithValue("?", If(Hospital, CObj(DBNull.Value)))
            strSql += " order by A.PTD_DATE, A.PTD_DATETIME"
            objcommand.CommandText = strSql
            Using rdr As OleDbDataReader = objcommand.ExecuteReader
                AdvDT.Load(rdr)
            End Using
            objconn.Close()

            Return AdvDT
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & _
                "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objcommand.Dispose()
            objconn.Dispose()
        End Try
    End Function

End Class
