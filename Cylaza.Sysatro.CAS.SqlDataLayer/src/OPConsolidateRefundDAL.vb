' Reads and updates the database rows behind consolidating outpatient bill and receipt refunds.
' Each public method opens its own OLE DB connection from AppSettings, runs one parameterised
' statement or a short fixed sequence, and disposes the command and connection in Finally. Lookups
' return a DataTable or a scalar string. On failure the method writes a line through
' AppSettings.SaveTextToFile and returns Nothing, so callers must tell Nothing apart from an empty
' table. Placeholders are positional, so every AddWithValue call must follow the order of the ?
' marks in the finished SQL text. The write methods wrap their statements in one transaction and
' report success as a Boolean.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Holds no fields, so nothing carries over between calls and each method builds its own
''' AppSettings, command and connection. Every catch block reads HttpContext.Current.Request.RawUrl,
''' and several queries read the session value HoCode, so these methods expect to run inside an
''' ASP.NET request.
''' </summary>
Public Class OPConsolidateRefundDAL
#Region "Select Methods"
    ''' <summary>
    ''' Returns opd_wdate from the VW_OPPARAM row whose MH_CODE equals the session value HoCode. The
    ''' database formats it as day/month/four-digit-year text, so callers receive a string rather
    ''' than a DateTime. ExecuteScalar reads the first column of the first row; with no matching row
    ''' the result is Nothing. Any exception also ends in Nothing after it is logged.
    ''' </summary>
    Public Function GetDate() As String
        Dim appsettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        Dim MaxSlno As String = ""
        Try
            ' The connection string is fetched on every call, and the connection lives only for
            ' this method; Finally disposes it even when Open or the query throws.
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = " select TO_CHAR(opd_wdate, 'dd/mm/YYYY') from VW_OPPARAM where MH_CODE=?"
            ' If(..., "") substitutes an empty string when the session has no HoCode, so
            ' AddWithValue always receives a value; the same guard wraps every bound argument in
            ' this class.
            cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            cmd.CommandText = Query
            ' ExecuteScalar returns Object, and assigning it to the String variable converts it
            ' implicitly.
            MaxSlno = cmd.ExecuteScalar()
            Return MaxSlno
        Catch ex As Exception
            ' The log line combines class name, method name, exception message and the current
            ' request URL. The exception is then swallowed and Nothing is returned, so even the
            ' failure path needs HttpContext.Current to be set. Every method below ends with this
            ' same handler.
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function gen_opbillrefundno for a value built from blcode and paymenttype.
    ''' Selecting from dual makes exactly one row come back. Whatever logic produces the value lives
    ''' in the database function, and the method returns it as a string, or Nothing if the call
    ''' fails.
    ''' </summary>
    Public Function GetRefundNo(ByVal blcode As String, ByVal paymenttype As String) As String
        Dim appsettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        Dim MaxSlno As String = ""
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = "Select gen_opbillrefundno( ?,?) from dual"
            ' Arguments bind in the order the function takes them: blcode first, then paymenttype.
            ' Swapping these two lines would swap the function's inputs.
            cmd.Parameters.AddWithValue("?", If(blcode, ""))
            cmd.Parameters.AddWithValue("?", If(paymenttype, ""))
            cmd.CommandText = Query
            MaxSlno = cmd.ExecuteScalar()
            Return MaxSlno
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same single-row pattern as GetRefundNo, but it calls gen_REFUNDSLNO with finyear first and
    ''' mhcode second, in the order of the two placeholders.
    ''' </summary>
    Public Function GetOPRefundSlNo(ByVal finyear As String, ByVal mhcode As String) As String
        Dim appsettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        Dim MaxSlno As String = ""
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = "Select gen_REFUNDSLNO( ?,?) from dual"
            cmd.Parameters.AddWithValue("?", If(finyear, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.CommandText = Query
            MaxSlno = cmd.ExecuteScalar()
            Return MaxSlno
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the header row for one outpatient bill. The bill is matched on op_no, opc_cacr,
    ''' MH_CODE and the calendar day of opd_date, and rows with opn_cancel set are left out.
    ''' Patient, salutation, doctor, customer, scheme and insurance text are joined in. opddate must
    ''' be dd/mm/yyyy text because the SQL converts it with to_date. mhcode defaults to an empty
    ''' string when the caller omits it.
    ''' </summary>
    Public Function GetPatientDetails(ByVal opno As String, ByVal opcacr As String, ByVal opddate As String, Optional ByVal mhcode As String = "") As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' The ages column joins only the non-zero parts: year 34, month 0, day 12 gives '34
            ' Yrs,  12 Days ', and all three zero or null gives nothing. Sex codes other than M,
            ' F, T and O map to 'Other'.
            Query = " select     opbillmast.pt_no,patient.PTC_PTNAME,salutation.sac_alias,decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')PTC_SEX,   decode(nvl(patient.PTN_YEARAGE,0),0,'',nvl(patient.PTN_YEARAGE,0) ||' Yrs,  ') || "
            Query += "decode( nvl(patient.PTN_MONTHAGE,0),0,'', nvl(patient.PTN_MONTHAGE,0)||' Months,  ') ||decode(nvl(patient.PTN_DAYAGE,0),0,'',nvl(patient.PTN_DAYAGE,0)||' Days ') ages,opbillmast.opc_slno,opbillmast.op_no, opbillmast.OPD_DATE,  opbillmast.OPC_CACR,  "
            ' NETAMT adds the refund back onto the stored net: OPN_NETAMT 500 and OPN_REFUND 100
            ' give 600. Neither column is wrapped in nvl, so a null in either makes the sum null.
            Query += "  opbillmast.do_code,opbillmast.OPN_GROSS, opbillmast.OPN_DISCOUNT, opbillmast.OPN_NETAMT, opbillmast.OPN_REFUND,(opbillmast.OPN_NETAMT + opbillmast.OPN_REFUND) NETAMT, "
            ' INC_DESC and RPN_NOTINSURED are correlated subqueries run per bill row. The first
            ' fetches the INSURANCEMASTER description through the bill's INS_SLNO. The second
            ' totals RPN_NOTINSURED over the bill's OPBILLdetl lines, with null lines counted as
            ' 0.
            Query += "    opbillmast.cu_code,opbillmast.ins_slno, opbillmast.sc_code,(select INC_DESC  from PATINSURANCE,INSURANCEMASTER  where PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE "
            Query += "     and PATINSURANCE.INS_SLNO= opbillmast.INS_SLNO) INC_DESC, opbillmast.RPN_TOTDEDUCT,  opbillmast.RPN_TOTCOPAYMENT,  (select sum(nvl(RPN_NOTINSURED,0)) from  "
            Query += "     OPBILLdetl where OPBILLdetl.opc_slno=OPBILLMAST.OPC_SLNO) RPN_NOTINSURED, opbillmast.OPN_ADVANCE, opbillmast.RPN_PTPAYABLE, opbillmast.OPN_CREDIT    ,op_vistno, "
            Query += "     DOCTOR.DOC_NAME,CUSTOMER.CUC_NAME,SCHEMEMAST.SCC_DESC,PATIENT.PTC_PATIENTIMAGENAME PtPhoto,HOSPITAL.HOC_WEB_IMAGEPATH path,Nvl(Opc_Copayded_Insslno,'') Opc_Copayded_Insslno, "
            ' The customer name for Opc_Copayded_Cucode comes from a scalar subquery, so a bill
            ' without that code still returns its row, with no name.
            Query += " Opc_Copayded_Cucode,nvl((Select Cuc_Name From Customer Where Customer.Cu_Code=Opbillmast.Opc_Copayded_Cucode),'')  Opc_Copayded_Custname "
            Query += "from opbillmast,salutation,patient ,doctor,customer,SCHEMEMAST ,hospital"
            ' The (+) markers make doctor and customer outer joins, and scheme follows the same
            ' way further down. A bill lacking DO_CODE, CU_CODE or SC_CODE is therefore still
            ' returned, with null names.
            Query = Query & " where opbillmast.op_no=? and opbillmast.opc_cacr=? and OPBILLMAST.MH_CODE = ? AND DOCTOR.DO_CODE(+) =OPBILLMAST.DO_CODE and CUSTOMER.CU_CODE(+) =OPBILLMAST.CU_CODE    "
            ' Values are bound positionally in placeholder order: op_no, opc_cacr and MH_CODE
            ' here, then the date once the next fragment, which holds its placeholder, is
            ' appended.
            cmd.Parameters.AddWithValue("?", If(opno, ""))
            cmd.Parameters.AddWithValue("?", If(opcacr, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' Comparing trunc(opd_date) with the date built from opddate drops the stored time, so
            ' a bill saved at any hour of that day matches.
            Query = Query & "and SCHEMEMAST.SC_CODE(+) =OPBILLMAST.SC_CODE  and   trunc(opbillmast.opd_date) = to_date(?,'dd/mm/yyyy') and opbillmast.pt_no= patient.pt_no(+)   "
            cmd.Parameters.AddWithValue("?", If(opddate, ""))
            Query = Query & "and patient.sa_code = salutation.sa_code(+)   and opn_cancel is null  "
            cmd.CommandText = Query
            ' DataTable.Load copies every row before the Using block closes the reader, so the
            ' table stays usable after the connection is disposed.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the receipts whose detail lines point at one outpatient bill through
    ''' Receiptdetl.Opc_Slno. Only receipts with Rpc_Cacr 'O' and Rpc_Cancel null or 'N' are
    ''' included, one row per receipt, ordered by Rp_No. Joining the detail table repeats each
    ''' receipt once per line. Every master expression is therefore repeated in GROUP BY, and the
    ''' detail columns are aggregated back into a single row.
    ''' </summary>
    Public Function Getreceiptmast(ByVal opcslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' Rpn_Netamt is returned net of the amount already refunded: a net of 1200 with
            ' Rpn_Refundop 200 gives 1000. Balance is total detail net minus total detail refund,
            ' so lines of 300 and 200 with 50 refunded give 450. REFUNDTAX totals RFN_TOTTAX over
            ' refund receipts whose Rfc_Cancel is null or 'N'. Max(Opc_Slno) only carries the bill
            ' key through the grouping, since every grouped line already matches the parameter.
            Query = "Select Receiptmast.Rpc_Slno,Receiptmast.Rp_No,Receiptmast.Rpd_Date,Nvl(Receiptmast.Rpn_Groamt,0) Rpn_Groamt," & _
                " Nvl(Receiptmast.Rpn_Disamt,0) Rpn_Disamt,Nvl(Receiptmast.Rpn_Refundop,0) Rpn_Refundop," & _
                " (Nvl(Receiptmast.Rpn_Netamt,0) - Nvl(Receiptmast.Rpn_Refundop,0)) Rpn_Netamt," & _
                " Nvl(Rpn_Totdeduct,0) Rpn_Totdeduct,Nvl(Rpn_Totcopayment,0) Rpn_Totcopayment," & _
                " Nvl(Rpn_Ptpayable,0) Rpn_Ptpayable,Nvl(Rpn_Credit,0) Rpn_Credit," & _
                " Receiptmast.Rpc_Cacr,Receiptmast.Bl_Code,Max(Receiptdetl.Opc_Slno) Opc_Slno," & _
                " (Sum(Nvl(Receiptdetl.Rpn_Netamt,0)) -" & _
                " Sum(Nvl(Receiptdetl.Rpn_Refund,0))) Balance," & _
                " Nvl(Receiptmast.Rpn_Refund,0) Rpn_Refund,Receiptmast.Cn_Code," & _
                " Nvl(Receiptmast.Rpn_Tottaxch,0) Rpn_Tottaxch,Nvl(Receiptmast.Rpn_Tottaxcr,0) Rpn_Tottaxcr," & _
                " NVL((SELECT SUM(RFN_TOTTAX) FROM REFUNDRECEIPTMAST WHERE REFUNDRECEIPTMAST.RPC_SLNO=Receiptmast.RPC_SLNO AND NVL(Refundreceiptmast.Rfc_Cancel,'N') = 'N' ),0) REFUNDTAX" & _
                " From Receiptmast,Receiptdetl" & _
                " Where Receiptmast.Rpc_Cacr = 'O'" & _
                " And Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno" & _
                " And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'" & _
                " And Receiptdetl.Opc_Slno = ?" & _
                " Group By Receiptmast.Rpc_Slno,Receiptmast.Rp_No,Receiptmast.Rpd_Date," & _
                " Nvl(Receiptmast.Rpn_Groamt,0),Nvl(Receiptmast.Rpn_Disamt,0),Nvl(Rpn_Refundop,0)," & _
                " Nvl(Receiptmast.Rpn_Netamt,0),Nvl(Rpn_Totdeduct,0),Nvl(Rpn_Totcopayment,0)," & _
                " Nvl(Rpn_Ptpayable,0),Nvl(Rpn_Credit,0),Nvl(Receiptmast.Rpn_Refund,0)," & _
                " Receiptmast.Cn_Code,Receiptmast.Rpc_Cacr,Receiptmast.Bl_Code," & _
                " Nvl(Receiptmast.Rpn_Tottaxch,0),Nvl(Receiptmast.Rpn_Tottaxcr,0)" & _
                " Order By Receiptmast.Rp_No"
            cmd.Parameters.AddWithValue("?", If(opcslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Bill-side counterpart of Getreceiptmast. It returns bills with Bmc_Cacr 'O' and Bmc_Cancel
    ''' null whose detail lines reference the outpatient bill, grouped to one row per bill and
    ''' ordered by Bm_No. Bcc_Desc comes from Billcounter, joined on Ou_Code.
    ''' </summary>
    Public Function GetBillmast(ByVal opcslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' Balance here counts quantities, not money. Detail quantities 2, null and 1 total 4,
            ' because a null counts as 1; with Bdn_Refund totalling 1 the balance is 3. Unlike the
            ' receipt query, Bmn_Netamt is returned as stored, with Bmn_Refundop as a separate
            ' column. REFUNDTAX totals RFN_TOTTAX over refund bills whose Rfc_Cancel is null or
            ' 'N'.
            Query = "Select Billmast.Bmc_Slno,Billmast.Bm_No,Billmast.Bmd_Date," & _
                " Nvl(Billmast.Bmn_Groamt,0) Bmn_Groamt,Nvl(Billmast.Bmn_Disamt,0) Bmn_Disamt," & _
                " Nvl(Billmast.Bmn_Refund,0) Bmn_Refund,Nvl(Billmast.Bmn_Netamt,0) Bmn_Netamt," & _
                " Nvl(Rpn_Totcopayment,0) Rpn_Totcopayment,Nvl(Rpn_Ptpayable,0) Rpn_Ptpayable," & _
                " Nvl(Bmn_Credit,0) Bmn_Credit,Bcc_Desc,Billmast.Bmc_Cacr,Billmast.Ou_Code," & _
                " Max(Billdetl.Opc_Slno) Opc_Slno,Billmast.Cn_Code," & _
                " (Sum(Nvl(Billdetl.Pdn_Qty,1)) -" & _
                " Sum(Nvl(Billdetl.Bdn_Refund,0))) Balance," & _
                " Nvl(Billmast.Bmn_Refundop,0) Bmn_Refundop,Nvl(Billmast.Bmn_Totdeduct,0) Bmn_Totdeduct," & _
                " Nvl(Billmast.Bmn_Tottaxch,0) Bmn_Tottaxch,Nvl(Billmast.Bmn_Tottaxcr,0) Bmn_Tottaxcr," & _
                " NVL((SELECT SUM(RFN_TOTTAX) FROM REFUNDBILLMAST WHERE REFUNDBILLMAST.BMC_SLNO=BILLMAST.BMC_SLNO AND NVL(REFUNDBILLMAST.Rfc_Cancel,'N') = 'N' ),0) REFUNDTAX" & _
                " From Billmast,Billcounter,Billdetl" & _
                " Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno" & _
                " And Billmast.Bmc_Cacr = 'O'" & _
                " And Billmast.Bmc_Cancel Is Null" & _
                " And Billmast.Ou_Code = Billcounter.Ou_Code" & _
                " And Billdetl.Opc_Slno = ?" & _
                " Group By Billmast.Bmc_Slno,Billmast.Bm_No,Billmast.Bmd_Date," & _
                " Nvl(Billmast.Bmn_Groamt,0),Nvl(Billmast.Bmn_Disamt,0)," & _
                " Nvl(Billmast.Bmn_Refund,0),Nvl(Billmast.Bmn_Netamt,0)," & _
                " Nvl(Rpn_Totcopayment,0),Nvl(Rpn_Ptpayable,0),Nvl(Bmn_Credit,0)," & _
                " Bcc_Desc,Billmast.Bmc_Cacr,Billmast.Ou_Code,Billmast.Cn_Code," & _
                " Nvl(Billmast.Bmn_Refundop,0),Nvl(Billmast.Bmn_Totdeduct,0)," & _
                " Nvl(Billmast.Bmn_Tottaxch,0),Nvl(Billmast.Bmn_Tottaxcr,0)" & _
                " Order By Billmast.Bm_No"
            ' The only placeholder in this statement is Billdetl.Opc_Slno, so a single value is
            ' bound.
            cmd.Parameters.AddWithValue("?", If(opcslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists refund bills (billmode 'BL') and refund receipts ('RP') for one VSC_SLNO. Each row
    ''' must be flagged for consolidation with 'Y', have roc_slno null and have RFC_CANCEL null, and
    ''' carries the USC_NAME of its us_code. sel is the constant 'Y' on every row. The billmode
    ''' values are the billtype values CancelPartialBill switches on.
    ''' </summary>
    Public Function GetRefundDetails(ByVal vscslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = " select RFC_SLNO,RF_NO,RFD_DATE,RFC_CACR,RFN_GROAMT, RFN_DISAMT,RFN_NETAMT, "
            Query += "RFC_CANCEL,RPN_RTPTPAYABLE ,BMN_RTCREDIT,'BL' billmode,USC_NAME,'Y' sel "
            Query += "from refundbillmast,billmast,users "
            Query += "where users.us_code =  refundbillmast.us_code and "
            Query += "billmast.BMC_SLNO = refundbillmast.bmc_slno and  "
            Query += "RFC_CONSOLIDATE ='Y' and  "
            Query += "roc_slno is null and RFC_CANCEL is null and  "
            ' The same vscslno is bound twice, because each UNION ALL branch has its own
            ' placeholder and OLE DB binds by position, not by name.
            Query = Query & "billmast.VSC_SLNO = ? "
            cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            ' UNION ALL takes column names from the first branch. Receipt-side RPN_RTCREDIT values
            ' therefore appear under the BMN_RTCREDIT name, and readers of this table must use
            ' that name for both modes.
            Query += "union all "
            Query += "select RFC_SLNO,RF_NO,RFD_DATE,RFC_CACR,RFN_GROAMT, RFN_DISAMT,RFN_NETAMT, "
            Query += "RFC_CANCEL,RPN_RTPTPAYABLE,RPN_RTCREDIT,'RP' billmode,USC_NAME,'Y' sel "
            Query += "from refundreceiptmast,receiptmast,users "
            Query += "where users.us_code =  refundreceiptmast.us_code and "
            Query += "receiptmast.RPC_SLNO = refundreceiptmast.RPC_SLNO and  "
            Query += "RPC_CONSOLIDATE ='Y' and  "
            Query += "roc_slno is null and RFC_CANCEL is null and  "
            Query = Query & "receiptmast.VSC_SLNO = ? "
            cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns refund receipt lines for a set of Rfc_Slno values, limited to one receipt (rpcslno)
    ''' and to receipt lines belonging to the outpatient bill opcslno; lines with Rfc_Cancel set are
    ''' skipped. Each refund line is paired with its receipt line on receipt, Pd_Code and Rpc_Cnt,
    ''' so a product repeated on one receipt matches the right line. Product, group and doctor are
    ''' inner joins, so a line missing any of them drops out.
    ''' </summary>
    Public Function GetRefundreceiptDetail(ByVal rfcslno As String, ByVal rpcslno As String, ByVal opcslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' The IN-list values must be added before rpcslno and opcslno, because their
            ' placeholders come first in the SQL text. Moving this call below the later
            ' AddWithValue calls would shift every binding by the length of the list.
            Dim rfcslnoList As String = AddInListParameters(cmd, rfcslno)
            Query = "Select Refundreceiptdetl.Rfc_Slno,Refundreceiptmast.Rf_No,Refundreceiptdetl.Rfd_Date," & _
                " Refundreceiptdetl.Pd_Code,Refundreceiptdetl.Do_Code,Nvl(Refundreceiptdetl.Rpn_Groamt,0) Rpn_Groamt," & _
                " Nvl(Refundreceiptdetl.Rpn_Disper,0) Rpn_Disper,Nvl(Refundreceiptdetl.Rpn_Disamt,0) Rpn_Disamt," & _
                " Nvl(Refundreceiptdetl.Rpn_Netamt,0) Rpn_Netamt,Nvl(Refundreceiptdetl.Rpc_Scheme,'N') Rpc_Scheme," & _
                " Progroup.Pc_Code,Refundreceiptdetl.Rpc_Slno,Prodescription.Pdc_Desc,Doctor.Doc_Name," & _
                " Nvl(Refundreceiptdetl.Rfn_Taxper,0) Rfn_Taxper,Nvl(Refundreceiptdetl.Rfn_Tottaxch,0) Rfn_Tottaxch," & _
                " Nvl(Refundreceiptdetl.Rfn_Tottaxcr,0) Rfn_Tottaxcr,Nvl(Refundreceiptdetl.Rfn_Tottax,0) Rfn_Tottax," & _
                " Nvl(Refundreceiptdetl.RPN_RTCOPAYMENT,0) RPN_RTCOPAYMENT,Nvl(Refundreceiptdetl.RPN_RTDEDUCT,0) RPN_RTDEDUCT" & _
                " From Refundreceiptdetl,Refundreceiptmast,Receiptdetl,Prodescription,Progroup,Doctor" & _
                " Where Refundreceiptdetl.Rfc_Slno = Refundreceiptmast.Rfc_Slno" & _
                " And Refundreceiptdetl.Rfc_Slno In (" & rfcslnoList & ") And Refundreceiptdetl.Rpc_Slno = ?" & _
                " And Receiptdetl.Opc_Slno = ?" & _
                " And Refundreceiptdetl.Rpc_Slno = Receiptdetl.Rpc_Slno" & _
                " And Refundreceiptdetl.Pd_Code = Receiptdetl.Pd_Code and Refundreceiptdetl.RPC_CNT = Receiptdetl.RPC_CNT" & _
                " And Prodescription.Pd_Code = Refundreceiptdetl.Pd_Code" & _
                " And Prodescription.Pg_Code = Progroup.Pg_Code" & _
                " And Refundreceiptdetl.Rfc_Cancel Is Null" & _
                " And Doctor.Do_Code = Receiptdetl.Do_Code"
            cmd.Parameters.AddWithValue("?", If(rpcslno, ""))
            cmd.Parameters.AddWithValue("?", If(opcslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Bill-side version of GetRefundreceiptDetail. It returns refund bill lines for the listed
    ''' Rfc_Slno values on bill bmcslno, restricted to bill lines of the outpatient bill, paired on
    ''' Pd_Code and Bmc_Cnt, with Rfc_Cancel null. Rfn_Qty reads as 1 when null, so a line without a
    ''' quantity still counts as one unit.
    ''' </summary>
    Public Function GetRefundBillDetail(ByVal rfcslno As String, ByVal bmcslno As String, ByVal opcslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' Called first for the same reason as in the receipt version: the IN list precedes the
            ' Bmc_Slno and Opc_Slno placeholders.
            Dim rfcslnoList As String = AddInListParameters(cmd, rfcslno)
            Query = "Select Refundbilldetl.Rfc_Slno,Refundbillmast.Rf_No,Refundbilldetl.Rfd_Date," & _
                " Nvl(Refundbilldetl.Rfn_Qty,1) Rfn_Qty,Nvl(Refundbilldetl.Pdn_Rate,0) Pdn_Rate," & _
                " Nvl(Refundbilldetl.Bmn_Disper,0) Bmn_Disper,Nvl(Refundbilldetl.Rfn_Disamt,0) Rfn_Disamt," & _
                " Nvl(Refundbilldetl.Rfn_Netamt,0) Rfn_Netamt,Nvl(Refundbilldetl.Rpc_Scheme,'N') Rpc_Scheme," & _
                " Refundbilldetl.Pd_Code,Progroup.Pc_Code,Refundbilldetl.Bmc_Slno,Prodescription.Pdc_Desc," & _
                " Nvl(Refundbilldetl.Rfn_Tottax,0) Rfn_Tottax,Nvl(Refundbilldetl.Rfn_Tottaxch,0) Rfn_Tottaxch," & _
                " Nvl(Refundbilldetl.Rfn_Tottaxcr,0) Rfn_Tottaxcr,Nvl(Refundbilldetl.Rfn_Taxper,0) Rfn_Taxper," & _
                " Nvl(Refundbilldetl.RPN_RTCOPAYMENT,0) RPN_RTCOPAYMENT,Nvl(Refundbilldetl.RPN_RTDEDUCT,0) RPN_RTDEDUCT" & _
                " From Refundbilldetl,Refundbillmast,Billdetl,Prodescription,Progroup" & _
                " Where Refundbilldetl.Rfc_Slno = Refundbillmast.Rfc_Slno" & _
                " And Refundbilldetl.Rfc_Slno In (" & rfcslnoList & ") And Refundbilldetl.Bmc_Slno = ?" & _
                " And Billdetl.Opc_Slno = ?" & _
                " And Refundbillmast.Bmc_Slno = Billdetl.Bmc_Slno" & _
                " And Refundbilldetl.Pd_Code = Billdetl.Pd_Code" & _
                " And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt" & _
                " And Prodescription.Pd_Code = Refundbilldetl.Pd_Code" & _
                " And Prodescription.Pg_Code = Progroup.Pg_Code" & _
                " And Refundbilldetl.Rfc_Cancel Is Null"
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            cmd.Parameters.AddWithValue("?", If(opcslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated string into one positional parameter per item and returns the
    ''' matching placeholder text for an IN (...) clause, so the items are bound rather than written
    ''' into the SQL. Spaces and single quotes are trimmed from both ends: "'101', '102'" binds 101
    ''' and 102 and returns "?,?". A repeated item is bound again, which an IN list tolerates.
    ''' </summary>
    Private Function AddInListParameters(ByVal cmd As OleDb.OleDbCommand, ByVal values As String) As String
        Dim placeholders As New List(Of String)
        ' If(values, "") keeps Split from being called on Nothing. Split on an empty string
        ' returns one empty element, so the clause still receives a single ? and one bound value.
        For Each item As String In If(values, "").Split(","c)
            placeholders.Add("?")
            ' Trim only strips the ends of each item; a quote or space inside an item is kept.
            cmd.Parameters.AddWithValue("?", item.Trim(" "c, "'"c))
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function

    ''' <summary>
    ''' Builds the starting grid for a new consolidation: one row per distinct product category
    ''' found on the outpatient bill's detail lines, with every amount column set to 0. DISTINCT
    ''' collapses the many detail lines of a category into one row. The zero columns carry the same
    ''' names as the totals GetRefundConsoleReLoad computes, so both tables share those columns.
    ''' </summary>
    Public Function GetRefundConsoleLoad(ByVal opcslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = " select distinct OPBILLDETL.OPC_SLNO, OPBILLDETL.PC_CODE, PROCATEGORY.PCC_DESC,0 opgro,0 opdis,0 oprefund,0 labgro, "
            Query += " 0 labdis,0 labrefund,0 totrefund from OPBILLDETL,procategory  where  PROCATEGORY.PC_CODE =OPBILLDETL.PC_CODE  "
            Query = Query & "  and  OPBILLDETL.OPC_SLNO=? "
            ' A single placeholder, OPBILLDETL.OPC_SLNO, so one value is bound.
            cmd.Parameters.AddWithValue("?", If(opcslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Totals refund lines with Roc_Slno null for one outpatient bill and one Rfc_Cacr value, by
    ''' product category and bill type. The inner query stacks receipt refund lines as 'OP' and bill
    ''' refund lines as 'LB'. The outer GROUP BY gives one row per category and type, with the Op*
    ''' columns filled only on 'OP' rows and the Lab* columns only on 'LB' rows. A category refunded
    ''' on both sides therefore appears twice. Totrefund and the copayment, deduction, credit,
    ''' patient-payable and tax sums cover whichever type the row holds.
    ''' </summary>
    Public Function GetRefundConsoleReLoad(ByVal opcslno As String, ByVal refundtype As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' Credit and Ptpay split each receipt refund line. With Rfc_Cacr 'R' and no Sc_Code on
            ' the receipt, all of Groamt minus Disamt goes to Credit. With Sc_Code set and
            ' Rpc_Scheme 'N', it all goes to Ptpay. Otherwise Groamt 1000, Disamt 100,
            ' Rpn_Rtdeduct 50 and Rpn_Rtcopayment 150 give Credit 700 and Ptpay 200. With 'C',
            ' Credit is 0 and Ptpay is Groamt minus Disamt; other values leave Ptpay null, which
            ' Sum skips. The 'LB' branch splits Rfn_Netamt the same way and takes Groamt as
            ' Rfn_Qty times Pdn_Rate.
            Query = "Select Pc_Code,Pcc_Desc,Billtype," & _
                " Case When Billtype='OP' Then Sum(Groamt)" & _
                " Else 0.00 End Opgro," & _
                " Case When Billtype='OP' Then Sum(Disamt)" & _
                " Else 0.00 End Opdis," & _
                " Case When Billtype='OP' Then Sum(Netamt)" & _
                " Else 0.00 End Oprefund," & _
                " Case When Billtype='LB' Then Sum(Groamt)" & _
                " Else 0.00 End Labgro," & _
                " Case When Billtype='LB' Then Sum(Disamt)" & _
                " Else 0.00 End Labdis," & _
                " Case When Billtype='LB' Then Sum(Netamt)" & _
                " Else 0.00 End Labrefund ," & _
                " Sum(Netamt) As Totrefund,Sum(Copayment) Copayment,Sum(Deduct) Deduct," & _
                " Sum(Credit) Credit,Sum(Ptpay) Ptpay,Sum(Rfn_Tottaxch) Taxch,Sum(Rfn_Tottaxcr) Taxcr," & _
                " Sum(Rfn_Taxsplit1ch) Taxsplit1ch,Sum(Rfn_Taxsplit2ch) Taxsplit2ch," & _
                " Sum(Rfn_Taxsplit1cr) Taxsplit1cr,Sum(Rfn_Taxsplit2cr) Taxsplit2cr," & _
                " Sum(NONINSUREDAMOUNT) NONINSUREDAMOUNT,Sum(NONINSUREDTAX) NONINSUREDTAX From(" & _
                " Select 'OP' Billtype,Receiptdetl.Rpc_Slno Billslno," & _
                " Procategory.Pc_Code,Procategory.Pcc_Desc,Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),0)  Credit," & _
                " Decode(Refundreceiptmast.Rfc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0)),(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))),'C',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) - Nvl(Refundreceiptdetl.Rpn_Disamt,0))) Ptpay," & _
                " Nvl(Refundreceiptdetl.Rpn_Groamt,0) Groamt," & _
                " DECODE (NVL (Receiptmast.Sc_Code, '-'),'-',0, DECODE(NVL(Refundreceiptdetl.Rpc_Scheme,'N'),'N',NVL(Refundreceiptdetl.RPN_NETAMT,0),0)) NONINSUREDAMOUNT," & _
                " DECODE (NVL (Receiptmast.Sc_Code, '-'),'-',0, DECODE(NVL(Refundreceiptdetl.Rpc_Scheme,'N'),'N',NVL(Refundreceiptdetl.RFN_TOTTAX,0),0)) NONINSUREDTAX,Nvl(Refundreceiptdetl.Rpn_Disamt,0) Disamt," & _
                " Nvl(Refundreceiptdetl.Rpn_Netamt,0) Netamt," & _
                " Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0) Copayment," & _
                " Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0) Deduct," & _
                " Nvl(Refundreceiptdetl.Rfn_Tottaxch,0) Rfn_Tottaxch," & _
                " Nvl(Refundreceiptdetl.Rfn_Tottaxcr,0) Rfn_Tottaxcr," & _
                " Nvl(Refundreceiptdetl.Rfn_Taxsplit1ch,0) Rfn_Taxsplit1ch," & _
                " Nvl(Refundreceiptdetl.Rfn_Taxsplit2ch,0) Rfn_Taxsplit2ch," & _
                " Nvl(Refundreceiptdetl.Rfn_Taxsplit1cr,0) Rfn_Taxsplit1cr," & _
                " Nvl(Refundreceiptdetl.Rfn_Taxsplit2cr,0) Rfn_Taxsplit2cr" & _
                " From Receiptmast,Receiptdetl,Refundreceiptmast,Refundreceiptdetl,Prodescription,Progroup,Procategory" & _
                " Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno" & _
                " And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno" & _
                " And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno" & _
                " And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code" & _
                " And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt" & _
                " And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code" & _
                " And Prodescription.Pg_Code = Progroup.Pg_Code" & _
                " And Progroup.Pc_Code = Procategory.Pc_Code" & _
                " And Refundreceiptmast.Rfc_Cacr = ?" & _
                " And Receiptdetl.Opc_Slno = ? And Refundreceiptmast.Roc_Slno Is Null" & _
                " And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'" & _
                " And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundreceiptdetl.Rpn_Netamt,0) <> 0" & _
                " Union All" & _
                " Select 'LB' Billtype,Billmast.Bmc_Slno Billslno,Procategory.Pc_Code," & _
                " Procategory.Pcc_Desc,Decode(Refundbillmast.Rfc_Cacr,'R'," & _
                " (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0)," & _
                " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))-" & _
                " (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0) Credit," & _
                " Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0," & _
                " Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+" & _
                " (Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),'C',(Nvl(Refundbilldetl.Rfn_Netamt,0))) Ptpay," & _
                " Nvl(Refundbilldetl.Rfn_Qty,0) * Nvl(Refundbilldetl.Pdn_Rate,0) Groamt," & _
                " DECODE (NVL (Billmast.Sc_Code, '-'),'-',0,DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',NVL(Refundbilldetl.RFN_NETAMT,0),0)) NONINSUREDAMOUNT,DECODE (NVL (Billmast.Sc_Code, '-'),'-',0," & _
                "   DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',NVL(Refundbilldetl.RFN_TOTTAX,0),0)) NONINSUREDTAX,Nvl(Refundbilldetl.Rfn_Disamt,0) Disamt," & _
                " Nvl(Refundbilldetl.Rfn_Netamt,0) Netamt," & _
                " Nvl(Refundbilldetl.Rpn_Rtcopayment,0) Copayment ," & _
                " Nvl(Refundbilldetl.Rpn_Rtdeduct,0) Deduct," & _
                " Nvl(Refundbilldetl.Rfn_Tottaxch,0) Rfn_Tottaxch," & _
                " Nvl(Refundbilldetl.Rfn_Tottaxcr,0) Rfn_Tottaxcr," & _
                " Nvl(Refundbilldetl.Rfn_Taxsplit1ch,0) Rfn_Taxsplit1ch," & _
                " Nvl(Refundbilldetl.Rfn_Taxsplit2ch,0) Rfn_Taxsplit2ch," & _
                " Nvl(Refundbilldetl.Rfn_Taxsplit1cr,0) Rfn_Taxsplit1cr," & _
                " Nvl(Refundbilldetl.Rfn_Taxsplit2cr,0) Rfn_Taxsplit2cr" & _
                " From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Progroup,Procategory" & _
                " Where Billmast.Bmc_Slno = Refundbilldetl.Bmc_Slno" & _
                " And Billmast.Bmc_Slno = Billdetl.Bmc_Slno" & _
                " And Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno" & _
                " And Refundbilldetl.Pd_Code = Billdetl.Pd_Code" & _
                " And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt" & _
                " And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno" & _
                " And Refundbilldetl.Pd_Code = Prodescription.Pd_Code" & _
                " And Prodescription.Pg_Code = Progroup.Pg_Code" & _
                " And Progroup.Pc_Code = Procategory.Pc_Code" & _
                " And Refundbillmast.Rfc_Cacr = ?" & _
                " And Billdetl.Opc_Slno = ?" & _
                " And Refundbillmast.Roc_Slno Is Null" & _
                " And Nvl(Billmast.Bmc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N'" & _
                " And Nvl(Refundbilldetl.Rfn_Netamt,0) <> 0" & _
                " ) Group By Pc_Code,Pcc_Desc,Billtype"
            ' Four positional values: Rfc_Cacr and Opc_Slno for the receipt branch, then the same
            ' pair again for the bill branch, in the order the ? marks appear.
            cmd.Parameters.AddWithValue("?", If(refundtype, ""))
            cmd.Parameters.AddWithValue("?", If(opcslno, ""))
            cmd.Parameters.AddWithValue("?", If(refundtype, ""))
            cmd.Parameters.AddWithValue("?", If(opcslno, ""))
            ' NONINSUREDAMOUNT and NONINSUREDTAX sum net and tax only for lines whose bill has an
            ' Sc_Code and whose Rpc_Scheme is 'N'. Every other line adds 0, and lines with zero
            ' net are excluded in both branches.
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists RFC_SLNO values with their source receipt or bill number and a type ('OP' for receipt
    ''' refunds, 'LB' for bill refunds). A row needs the given Rfc_Cacr, Roc_Slno null, Rfc_Cancel
    ''' null or 'N', and a link to detail lines of the outpatient bill whose refund amount is
    ''' non-zero. Each refund line joins every detail line of its receipt or bill, so UNION, which
    ''' removes duplicate rows, reduces the result to one row per refund, source and type.
    ''' </summary>
    Public Function GetRefundSlno(ByVal opcslno As String, ByVal refundtype As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = " SELECT RFC_SLNO,billslno,billtype "
            Query += "  FROM (SELECT REFUNDRECEIPTDETL.RFC_SLNO RFC_SLNO, "
            Query += "               RECEIPTDETL.RPC_SLNO billslno,'OP' billtype "
            Query += "          FROM receiptdetl, "
            Query += "               REFUNDRECEIPTDETL, "
            Query += "               refundreceiptmast "
            Query += "         WHERE (    REFUNDRECEIPTMAST.RFC_SLNO = REFUNDRECEIPTDETL.RFC_SLNO "
            Query += "                AND REFUNDRECEIPTMAST.RFC_CACR = ? "
            ' Each value is added right after the fragment that holds its placeholder, giving the
            ' order Rfc_Cacr, Opc_Slno, Rfc_Cacr, Opc_Slno.
            cmd.Parameters.AddWithValue("?", If(refundtype, ""))
            Query += "                AND REFUNDRECEIPTDETL.RPC_SLNO = RECEIPTDETL.RPC_SLNO "
            Query += "                AND NVL (REFUNDRECEIPTDETL.RFC_CANCEL, 'N') = 'N' "
            Query += "                AND RECEIPTDETL.OPC_SLNO = ? "
            cmd.Parameters.AddWithValue("?", If(opcslno, ""))
            Query += "                AND REFUNDRECEIPTMAST.ROC_SLNO IS NULL "
            Query += "                AND NVL (RECEIPTDETL.RPN_REFUND, 0) <> '0') "
            Query += "        UNION "
            Query += "        SELECT REFUNDBILLDETL.RFC_SLNO RFC_SLNO, "
            Query += "               BILLDETL.BMC_SLNO billslno ,'LB' billtype "
            Query += "          FROM billdetl, "
            Query += "               REFUNDBILLDETL, "
            Query += "               refundbillmast "
            Query += "         WHERE (    REFUNDBILLMAST.RFC_SLNO = REFUNDBILLDETL.RFC_SLNO "
            Query += "                AND REFUNDBILLMAST.RFC_CACR = ? "
            cmd.Parameters.AddWithValue("?", If(refundtype, ""))
            Query += "                AND REFUNDBILLDETL.BMC_SLNO = BILLDETL.BMC_SLNO "
            Query += "                AND NVL (REFUNDBILLDETL.RFC_CANCEL, 'N') = 'N' "
            Query += "                AND BILLDETL.OPC_SLNO = ? "
            cmd.Parameters.AddWithValue("?", If(opcslno, ""))
            Query += "                AND REFUNDBILLMAST.ROC_SLNO IS NULL "
            ' The closing brackets end both the bill branch and the outer FROM subquery.
            Query += "                AND NVL (BILLDETL.BDN_REFUND, 0) <> '0')) "
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Searches OPBILLREFUNDMAST headers for the session value HoCode, newest RO_NO first. Results
    ''' can be narrowed by part of RO_NO, part of the bill's PT_NO and a single refund day. The
    ''' filters are assembled before the connection opens. The HoCode value is inserted afterwards
    ''' at index 0, because its placeholder comes before every filter placeholder in the final text.
    ''' </summary>
    Public Function searchRefund(ByVal rfdate As DateTime, ByVal rfno As String, ByVal ptno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        Dim StrSolutionsLevelFilterExpression As String = ""
        dt = New DataTable
        Try
            ' In VB a Nothing string compares equal to "", so both Nothing and an empty rfno skip
            ' this filter. The % wrapping matches the text anywhere in RO_NO: '12' finds '0120'
            ' and '512'.
            If rfno <> "" Then
                StrSolutionsLevelFilterExpression = "AND OPBILLREFUNDMAST.RO_NO LIKE ?"
                cmd.Parameters.AddWithValue("?", "%" & rfno & "%")
            End If
            If ptno <> "" Then
                StrSolutionsLevelFilterExpression = StrSolutionsLevelFilterExpression + "AND OPBILLMAST.PT_NO LIKE ?"
                cmd.Parameters.AddWithValue("?", "%" & ptno & "%")
            End If
            ' Nothing for a DateTime is its default value, so a caller that passes no date skips
            ' this filter. Otherwise the range runs from 00:00:00 to 23:59:59 of that day. The day
            ' is written into the SQL as dd/MM/yyyy with the invariant culture, so the text does
            ' not change with the server's culture.
            If rfdate <> Nothing Then
                StrSolutionsLevelFilterExpression = StrSolutionsLevelFilterExpression + "AND OPBILLREFUNDMAST.ROD_DATE between to_date('" & rfdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')"
                StrSolutionsLevelFilterExpression = StrSolutionsLevelFilterExpression + " AND  to_date('" & rfdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            End If
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = " SELECT OPBILLREFUNDMAST.RO_NO, "
            Query += "       OPBILLREFUNDMAST.ROD_DATE, "
            Query += "       OPBILLREFUNDMAST.ROC_SLNO, "
            Query += "       OPBILLREFUNDMAST.ROC_CACR, "
            Query += "       OPBILLMAST.OP_NO BillNo, "
            Query += "       OPBILLMAST.PT_NO, "
            Query += "       OPBILLMAST.DO_CODE, "
            ' The listed amount includes tax: RON_NETAMT 1000 and RON_TOTTAX 50 show 1050, and a
            ' null RON_TOTTAX counts as 0.
            Query += "       OPBILLREFUNDMAST.RON_NETAMT+ nvl(OPBILLREFUNDMAST.RON_TOTTAX,0) RON_NETAMT, "
            Query += "       OPBILLREFUNDMAST.ROC_CANCEL, "
            Query += "       BILLSL.BLC_ALIAS, SALUTATION.SAC_ALIAS , "
            Query += "       PATIENT.PTC_PTNAME, "
            Query += "       PATIENT.PTC_LOADD1, "
            Query += "       PATIENT.PTC_LOADD2, "
            Query += "       PATIENT.PTC_LOADD3, "
            Query += "       PATIENT.PTC_LOADD4, "
            Query += "       PATIENT.PTC_LOPIN, "
            Query += "       PATIENT.PTC_LOPHONE, "
            Query += "       PATIENT.sa_code sa_code, "
            Query += "       INITCAP (users.usc_name) usc_name "
            Query += "  FROM OPBILLMAST, "
            Query += "       PATIENT,salutation, "
            Query += "       BILLSL, "
            Query += "       OPBILLREFUNDMAST, "
            Query += "       users "
            ' BILLSL, salutation, patient and users are inner joins, so a refund missing any of
            ' these rows is not listed.
            Query += " WHERE     (BILLSL.BL_CODE = OPBILLREFUNDMAST.BL_CODE) and SALUTATION.SA_CODE =PATIENT.SA_CODE  "
            Query += "       AND (OPBILLMAST.PT_NO = PATIENT.PT_NO) "
            Query += "       AND OPBILLMAST.OPC_SLNO = OPBILLREFUNDMAST.OPC_SLNO "
            Query += "       AND (OPBILLREFUNDMAST.US_CODE = USERS.US_CODE) "
            Query += "       AND (OPBILLREFUNDMAST.MH_CODE = ?)"
            ' Worked order: rfno '12' and ptno '' leave one parameter, '%12%'. Inserting HoCode at
            ' index 0 gives [HoCode, '%12%'], matching MH_CODE = ? followed by RO_NO LIKE ?.
            ' Appending instead would bind HoCode to the LIKE.
            cmd.Parameters.Insert(0, New OleDbParameter("?", CStr(If(HttpContext.Current.Session("HoCode"), ""))))
            Query += StrSolutionsLevelFilterExpression
            Query += " ORDER BY OPBILLREFUNDMAST.RO_NO DESC, OPBILLREFUNDMAST.ROD_DATE DESC "
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads one consolidated refund by roc_slno. It returns the header amounts and payment fields
    ''' from opbillrefundmast, the source outpatient bill, patient, doctor, customer, scheme and
    ''' insurance text, and four correlated totals taken from the refund receipts and refund bills
    ''' that carry the same Roc_Slno.
    ''' </summary>
    Public Function LoadRefund(ByVal rocslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = " select OPBILLMAST.OP_NO ,OPBILLMAST.OPD_DATE ,OPBILLMAST.OPC_CACR , "

            Query = Query & " opbillrefundmast.ROC_SLNO ,          "
            Query = Query & "          opbillrefundmast.RO_NO ,             "
            Query = Query & "          opbillrefundmast.ROC_CACR ,          "
            Query = Query & "          opbillrefundmast.ROD_DATE ,          "
            Query = Query & "          opbillrefundmast.ROC_CANCEL ,       "
            Query = Query & "          Nvl(opbillrefundmast.RON_GROSS,0) RON_GROSS ,        "
            Query = Query & "          Nvl(opbillrefundmast.RON_DISCOUNT,0) RON_DISCOUNT ,      "
            Query = Query & "          Nvl(opbillrefundmast.RON_NETAMT,0) RON_NETAMT,       "
            Query = Query & "          opbillrefundmast.OPC_SLNO ,         "
            Query = Query & "          opbillrefundmast.CN_CODE , "
            Query = Query & "          opbillrefundmast.US_CODE,  "
            Query = Query & "          opbillrefundmast.ROC_FINYEAR,         "
            Query = Query & "          Nvl(opbillrefundmast.RON_TOTDEDUCT,0) RON_TOTDEDUCT ,    "
            Query = Query & "          Nvl(opbillrefundmast.RON_TOTCOPAYMENT,0) RON_TOTCOPAYMENT ,  "
            Query = Query & "          Nvl(opbillrefundmast.RON_PTPAYABLE,0) RON_PTPAYABLE ,     "
            Query = Query & "          Nvl(opbillrefundmast.RON_CREDIT,0) RON_CREDIT,   "
            Query = Query & "          opbillrefundmast.BL_CODE ,       "
            Query = Query & "          opbillmast.pt_no, "
            Query = Query & "          patient.PTC_PTNAME,  "
            Query = Query & "          salutation.sac_alias, "
            Query = Query & "          decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')PTC_SEX,    "
            ' age shows only the largest non-zero unit: 0 years and 3 months gives '3 Months', and
            ' 0 years with 0 months gives the day count. ages joins every non-zero part, for
            ' example '2 Yrs,5 Months,'.
            Query = Query & "        decode(nvl(patient.PTN_YEARAGE,0),0,decode(nvl(patient.PTN_MONTHAGE,0),0,to_char(patient.PTN_DAYAGE)||' Days',to_char(patient.PTN_MONTHAGE)||' Months'),to_char(patient.PTN_YEARAGE)||' Years') age  , "
            Query = Query & "        decode(nvl(patient.PTN_YEARAGE,0),0,'',nvl(patient.PTN_YEARAGE,0) ||' Yrs,') || decode(nvl(patient.PTN_MONTHAGE,0),0,'',nvl(patient.PTN_MONTHAGE,0)||' Months,') || decode(nvl(patient.PTN_DAYAGE,0),0,'',nvl(patient.PTN_DAYAGE,0)||'Days,') ages, "
            Query = Query & "         opbillmast.do_code, "
            Query = Query & "         DOCTOR.DOC_NAME , "
            Query = Query & "          opbillmast.cu_code, "
            Query = Query & "          CUSTOMER.CUC_NAME , "
            Query = Query & "          opbillmast.sc_code, "
            Query = Query & "          (select INC_DESC  from PATINSURANCE,INSURANCEMASTER where PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE and PATINSURANCE.INS_SLNO = opbillmast.INS_SLNO) INC_DESC, "
            Query = Query & "          opbillrefundmast.RON_CASH, "
            Query = Query & "          opbillrefundmast.RON_CHEQUE, "
            Query = Query & "          opbillrefundmast.RON_CARD, "
            Query = Query & "            opbillrefundmast.ROC_CHQNO, "
            Query = Query & "          opbillrefundmast.ROD_CHQDATE, "
            Query = Query & "            opbillrefundmast.ROC_ACCNO, "
            Query = Query & "          opbillrefundmast.ROC_BANKNAME, "
            Query = Query & "        opbillrefundmast.ROC_CARDNO, "
            Query = Query & "          opbillrefundmast.ROC_CARDNAME, "
            Query = Query & "          opbillrefundmast.ROD_EXPDATE  ,opc_remarks ,opbillrefundmast.mh_code, "
            Query = Query & "          SCHEMEMAST.SCC_DESC,PATIENT.PTC_PATIENTIMAGENAME PtPhoto,HOSPITAL.HOC_WEB_IMAGEPATH path,OPBILLMAST.INS_SLNO,  "
            Query = Query & "          Nvl(opbillrefundmast.RON_SALETAXCOPAYDED,0) RON_SALETAXCOPAYDED ,  "
            Query = Query & "  NVL(opbillrefundmast.RON_TOTTAX,0) RON_TOTTAX,Nvl(RON_COPAYDED_CREDIT,0) RON_COPAYDED_CREDIT,Nvl(ROC_COPAYDED_SPLIT,'N') ROC_COPAYDED_SPLIT, "
            Query = Query & "OPBILLMAST.OPC_COPAYDED_INSSLNO,OPBILLMAST.OPC_COPAYDED_CUCODE,"
            Query = Query & "   (select CUC_NAME from CUSTOMER where CUSTOMER.CU_CODE=OPBILLMAST.OPC_COPAYDED_CUCODE)  OPC_COPAYDED_CUSTNAME, "
            ' NONINSUREDAMOUNT adds receipt-side and bill-side refund nets of lines whose
            ' Rpc_Scheme is 'N', but only when the outer bill has an SC_CODE. Receipt lines
            ' totalling 200 and bill lines totalling 300 give 500; a bill without SC_CODE gives 0.
            ' NONINSUREDTAX repeats this for RFN_TOTTAX. Each subquery filters on Roc_Slno and
            ' skips rows whose Rfc_Cancel is neither null nor 'N'.
            Query = Query & " NVL((SELECT SUM(decode(nvl(OPBILLMAST.SC_CODE,'-'),'-',0,DECODE(NVL(Refundreceiptdetl.Rpc_Scheme,'N'),'N',NVL(Refundreceiptdetl.RPN_NETAMT,0),0)))  "
            Query = Query & " FROM Refundreceiptmast,Refundreceiptdetl WHERE Refundreceiptdetl.rfc_slno=Refundreceiptmast.rfc_slno  "
            Query = Query & " AND NVL(Refundreceiptmast.Rfc_Cancel,'N') = 'N'  "
            Query = Query & " AND NVL(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' AND NVL(Refundreceiptdetl.Rpn_Netamt,0)  <> 0  "
            Query = Query & " AND Refundreceiptmast.Roc_Slno= ?),0) + "
            ' Five values in all, each the same rocslno: one per subquery in text order, and the
            ' last for the main WHERE clause.
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            Query = Query & " NVL((SELECT SUM(decode(nvl(OPBILLMAST.SC_CODE,'-'),'-',0,DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',NVL(Refundbilldetl.Rfn_Netamt,0),0))) FROM  "
            Query = Query & " Refundbillmast,Refundbilldetl WHERE  Refundbilldetl.Rfc_Slno=Refundbillmast.Rfc_Slno "
            Query = Query & " AND NVL(Refundbillmast.Rfc_Cancel,'N') = 'N' AND NVL(Refundbilldetl.Rfc_Cancel,'N') = 'N' "
            Query = Query & " AND NVL(Refundbilldetl.Rfn_Netamt,0)  <> 0  AND Refundbillmast.Roc_Slno= ?),0) NONINSUREDAMOUNT, "
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            Query = Query & " NVL((SELECT SUM(decode(nvl(OPBILLMAST.SC_CODE,'-'),'-',0,DECODE(NVL(Refundreceiptdetl.Rpc_Scheme,'N'),'N',NVL(Refundreceiptdetl.RFN_TOTTAX,0),0)))  "
            Query = Query & " FROM Refundreceiptmast,Refundreceiptdetl WHERE Refundreceiptdetl.rfc_slno=Refundreceiptmast.rfc_slno  "
            Query = Query & " AND NVL(Refundreceiptmast.Rfc_Cancel,'N') = 'N'  "
            Query = Query & " AND NVL(Refundreceiptdetl.Rfc_Cancel,'N') = 'N' AND NVL(Refundreceiptdetl.RFN_TOTTAX,0)  <> 0  "
            Query = Query & " AND Refundreceiptmast.Roc_Slno= ?),0) + NVL( "
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            Query = Query & " (SELECT SUM( decode(nvl(OPBILLMAST.SC_CODE,'-'),'-',0, DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',NVL(Refundbilldetl.RFN_TOTTAX,0),0))) FROM  "
            Query = Query & " Refundbillmast,Refundbilldetl WHERE  Refundbilldetl.Rfc_Slno=Refundbillmast.Rfc_Slno  "
            Query = Query & " AND NVL(Refundbillmast.Rfc_Cancel,'N') = 'N' AND NVL(Refundbilldetl.Rfc_Cancel,'N') = 'N' "
            Query = Query & " AND NVL(Refundbilldetl.RFN_TOTTAX,0)  <> 0  AND Refundbillmast.Roc_Slno= ?),0) NONINSUREDTAX, "
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            Query = Query & " Nvl(opbillrefundmast.RON_SALETAXCH,0) RON_SALETAXCH "
            Query = Query & "from opbillrefundmast,opbillmast,patient,salutation,doctor,customer,SCHEMEMAST ,hospital "
            ' Scheme, customer and doctor are outer joins, so a bill without those codes still
            ' returns the refund header with null names.
            Query = Query & "where SCHEMEMAST.SC_CODE(+) =OPBILLMAST.SC_CODE and  "
            Query = Query & "CUSTOMER.CU_CODE (+)=OPBILLMAST.CU_CODE and  DOCTOR.DO_CODE (+)=OPBILLMAST.DO_CODE  "

            Query = Query & " and  opbillrefundmast.opc_slno = opbillmast.opc_slno and opbillmast.pt_no = patient.pt_no(+) "
            Query = Query & "and patient.sa_code = salutation.sa_code and opbillrefundmast.roc_slno = ? "
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the refund receipt lines that consolidated refund rocslno holds for receipt rpcslno,
    ''' with product description and doctor name, ordered by Rfc_Slno. It selects through Roc_Slno
    ''' rather than a list of Rfc_Slno values and applies no Rfc_Cancel filter, so every line under
    ''' that refund is returned.
    ''' </summary>
    Public Function LoadRecieptDetailRefund(ByVal rocslno As String, ByVal rpcslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = "Select Refundreceiptdetl.Rfc_Slno,Refundreceiptmast.Rf_No,Refundreceiptdetl.Rfd_Date," & _
                " Refundreceiptdetl.Pd_Code,Refundreceiptdetl.Do_Code," & _
                " Nvl(Refundreceiptdetl.Rpn_Groamt,0) Rpn_Groamt,Nvl(Refundreceiptdetl.Rpn_Disper,0) Rpn_Disper," & _
                " Nvl(Refundreceiptdetl.Rpn_Disamt,0) Rpn_Disamt,Nvl(Refundreceiptdetl.Rpn_Netamt,0) Rpn_Netamt," & _
                " Nvl(Refundreceiptdetl.Rpc_Scheme,'N') Rpc_Scheme," & _
                " Refundreceiptdetl.Rpc_Slno,Prodescription.Pdc_Desc,Doctor.Doc_Name," & _
                " Nvl(Refundreceiptdetl.Rfn_Tottax,0) Rfn_Tottax,Nvl(Refundreceiptdetl.Rfn_Tottaxch,0) Rfn_Tottaxch," & _
                " Nvl(Refundreceiptdetl.Rfn_Tottaxcr,0) Rfn_Tottaxcr,Nvl(Refundreceiptdetl.Rfn_Taxper,0) Rfn_Taxper," & _
                " Nvl(Refundreceiptdetl.RPN_RTCOPAYMENT,0) RPN_RTCOPAYMENT,Nvl(Refundreceiptdetl.RPN_RTDEDUCT,0) RPN_RTDEDUCT" & _
                " From Refundreceiptdetl,Refundreceiptmast,Receiptdetl,Prodescription,Progroup,Doctor" & _
                " Where Refundreceiptdetl.Rfc_Slno = Refundreceiptmast.Rfc_Slno" & _
                " And Refundreceiptdetl.Rpc_Slno = Receiptdetl.Rpc_Slno" & _
                " And Refundreceiptdetl.Pd_Code = Receiptdetl.Pd_Code and Refundreceiptdetl.Rpc_cnt = Receiptdetl.Rpc_cnt" & _
                " And Prodescription.Pd_Code = Refundreceiptdetl.Pd_Code" & _
                " And Prodescription.Pg_Code = Progroup.Pg_Code" & _
                " And Refundreceiptmast.Rpc_Slno = ?" & _
                " And Refundreceiptmast.Roc_Slno = ?" & _
                " And Doctor.Do_Code = Receiptdetl.Do_Code Order By Refundreceiptmast.Rfc_Slno"
            ' Rpc_Slno is bound first because its placeholder comes before Roc_Slno in the text.
            cmd.Parameters.AddWithValue("?", If(rpcslno, ""))
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Bill-side version of LoadRecieptDetailRefund for bill bmcslno under a consolidated refund.
    ''' Lines are matched to bill lines on Pd_Code and Bmc_Cnt, and Rfn_Qty reads as 1 when null.
    ''' </summary>
    Public Function LoadBillDetailRefund(ByVal rocslno As String, ByVal bmcslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = "Select Refundbilldetl.Rfc_Slno,Refundbillmast.Rf_No,Refundbilldetl.Rfd_Date," & _
                " Refundbilldetl.Pd_Code,Nvl(Refundbilldetl.Rfn_Qty,1) Rfn_Qty," & _
                " Nvl(Refundbilldetl.Pdn_Rate,0) Pdn_Rate,Nvl(Refundbilldetl.Bmn_Disper,0) Bmn_Disper," & _
                " Nvl(Refundbilldetl.Rfn_Disamt,0) Rfn_Disamt,Nvl(Refundbilldetl.Rfn_Netamt,0) Rfn_Netamt," & _
                " Nvl(Refundbilldetl.Rpc_Scheme,'N') Rpc_Scheme," & _
                " Progroup.Pc_Code,Refundbilldetl.Bmc_Slno,Prodescription.Pdc_Desc," & _
                " Nvl(Refundbilldetl.Rfn_Tottax,0) Rfn_Tottax,Nvl(Refundbilldetl.Rfn_Tottaxch,0) Rfn_Tottaxch," & _
                " Nvl(Refundbilldetl.Rfn_Tottaxcr,0) Rfn_Tottaxcr,Nvl(Refundbilldetl.Rfn_Taxper,0) Rfn_Taxper," & _
                " Nvl(Refundbilldetl.RPN_RTCOPAYMENT,0) RPN_RTCOPAYMENT,Nvl(Refundbilldetl.RPN_RTDEDUCT,0) RPN_RTDEDUCT" & _
                " From Refundbilldetl,Refundbillmast,Billdetl,Prodescription,Progroup" & _
                " Where Refundbilldetl.Rfc_Slno = Refundbillmast.Rfc_Slno" & _
                " And Refundbillmast.Bmc_Slno = Billdetl.Bmc_Slno" & _
                " And Refundbilldetl.BMC_CNT = Billdetl.BMC_CNT " & _
                " And Refundbilldetl.Pd_Code = Billdetl.Pd_Code" & _
                " And Prodescription.Pd_Code = Refundbilldetl.Pd_Code" & _
                " And Prodescription.Pg_Code = Progroup.Pg_Code" & _
                " And Refundbillmast.Bmc_Slno = ?" & _
                " And Refundbillmast.Roc_Slno = ?" & _
                " Order By Refundbilldetl.Rfc_Slno"
            ' Bmc_Slno is bound first because its placeholder precedes Roc_Slno.
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    Public Function LoadConsoleRefund(ByVal rocslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = " SELECT PC_CODE, PCC_DESC, billtype,  "
            Query += "       case when billtype='OP' then sum(GROAMT) else 0.00 end opgro,  "
            Query += "        case when billtype='OP' then sum(DISAMT) else 0.00 end opdis,  "
            Query += "        case when billtype='OP' then sum(NETAMT) else 0.00 end oprefund,  "
            Query += "         case when billtype='LB' then sum(GROAMT) else 0.00 end labgro,  "
            Query += "        case when billtype='LB' then sum(DISAMT) else 0.00  end labdis,  "
            Query += "        case when billtype='LB' then sum(NETAMT)   else 0.00 end labrefund  "
            Query += "       ,sum(NETAMT) as totrefund,Sum(RPN_RTCOPAYMENT) RPN_RTCOPAYMENT,Sum(RPN_RTDEDUCT) RPN_RTDEDUCT,SUM(RFN_TOTTAXCH) RFN_TOTTAXCH,Sum(RFN_TOTTAXCR) RFN_TOTTAXCR,Sum(RFN_TOTTAX) RFN_TOTTAX  "
            ' The joins on RPC_SLNO, PD_CODE and RPC_CNT pair each refund receipt line with its
            ' own receipt line, so a receipt's other lines do not repeat the refund amount.
            Query += "  FROM (SELECT REFUNDRECEIPTDETL.RFC_SLNO RFC_SLNO,  "
            Query += "               PROCATEGORY.PC_CODE PC_CODE,  "
            Query += "               PROCATEGORY.PCC_DESC PCC_DESC,prodescription.pd_code,  "
            Query += "               'OP' billtype,  "
            Query += "               RECEIPTDETL.RPC_SLNO billslno,  "
            Query += "               NVL(REFUNDRECEIPTDETL.RPN_GROAMT,0) GROAMT,NVL(REFUNDRECEIPTDETL.RPN_DISAMT,0) DISAMT,  "
            Query += "               NVL(REFUNDRECEIPTDETL.RPN_NETAMT,0) NETAMT, NVL(REFUNDRECEIPTDETL.RPN_RTCOPAYMENT,0)  RPN_RTCOPAYMENT,  "
            Query += "               NVL(REFUNDRECEIPTDETL.RPN_RTDEDUCT,0) RPN_RTDEDUCT,  "
            Query += "               NVL(REFUNDRECEIPTDETL.RFN_TOTTAXCH,0) RFN_TOTTAXCH,  "
            Query += "               NVL(REFUNDRECEIPTDETL.RFN_TOTTAXCR,0) RFN_TOTTAXCR,NVL(REFUNDRECEIPTDETL.RFN_TOTTAX,0) RFN_TOTTAX  "
            Query += "          FROM receiptdetl,  "
            Query += "               prodescription,  "
            Query += "               progroup,  "
            Query += "               procategory,  "
            Query += "               REFUNDRECEIPTDETL,  "
            Query += "               refundreceiptmast  "
            Query += "         WHERE (  prodescription.pd_code = REFUNDRECEIPTDETL.pd_code  "
            Query += "                AND prodescription.pg_code = progroup.pg_code  "
            Query += "                AND PROGROUP.PC_CODE = PROCATEGORY.PC_CODE  "
            Query += "                AND RECEIPTDETL.RPC_SLNO  =REFUNDRECEIPTDETL.RPC_SLNO "
            Query += "                AND RECEIPTDETL.PD_CODE  =REFUNDRECEIPTDETL.PD_CODE "
            Query += "                AND RECEIPTDETL.RPC_CNT  =REFUNDRECEIPTDETL.RPC_CNT "
            Query += "                AND REFUNDRECEIPTDETL.RFC_SLNO =REFUNDRECEIPTMAST.RFC_SLNO  "
            Query += "                AND REFUNDRECEIPTMAST.ROC_SLNO =?)  "
            ' One rocslno per branch, each added right after its placeholder.
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            Query += "        UNION  "
            Query += "        SELECT REFUNDBILLDETL.RFC_SLNO RFC_SLNO,  "
            Query += "               PROCATEGORY.PC_CODE PC_CODE,  "
            Query += "               PROCATEGORY.PCC_DESC PCC_DESC, prodescription.pd_code, "
            Query += "               'LB' billtype,  "
            Query += "               BILLDETL.BMC_SLNO billslno,  "
            ' Bill refund lines have no stored gross here, so gross is quantity times rate with
            ' nulls as 0: 3 units at 40 give 120.
            Query += "               (NVL(REFUNDBILLDETL.RFN_QTY,0) * NVL(REFUNDBILLDETL.PDN_RATE,0)) GROAMT,  "
            Query += "               NVL(REFUNDBILLDETL.RFN_DISAMT,0) DISAMT,NVL(REFUNDBILLDETL.RFN_NETAMT,0) NETAMT,  "
            Query += "               NVL(REFUNDBILLDETL.RPN_RTCOPAYMENT,0) RPN_RTCOPAYMENT ,NVL(REFUNDBILLDETL.RPN_RTDEDUCT,0) RPN_RTDEDUCT,  "
            Query += "               NVL(REFUNDBILLDETL.RFN_TOTTAXCH,0) RFN_TOTTAXCH,    NVL(REFUNDBILLDETL.RFN_TOTTAXCR,0) RFN_TOTTAXCR,NVL(REFUNDBILLDETL.RFN_TOTTAX,0) RFN_TOTTAX  "
            Query += "          FROM billdetl,  "
            Query += "               prodescription,  "
            Query += "               progroup,  "
            Query += "               procategory,  "
            Query += "               REFUNDBILLDETL,  "
            Query += "               refundbillmast  "
            Query += "         WHERE (    prodescription.pd_code = REFUNDBILLDETL.pd_code  "
            Query += "                AND prodescription.pg_code = progroup.PG_CODE  "
            Query += "                AND PROGROUP.PC_CODE = PROCATEGORY.PC_CODE  "
            Query += "                AND BILLDETL.BMC_SLNO  =REFUNDBILLDETL.BMC_SLNO  "
            Query += "                AND BILLDETL.PD_CODE  =REFUNDBILLDETL.PD_CODE  "
            Query += "                AND BILLDETL.BMC_CNT  =REFUNDBILLDETL.BMC_CNT  "
            Query += "              AND  REFUNDBILLDETL.RFC_SLNO  =REFUNDBILLMAST.RFC_SLNO  "
            Query += "              AND  REFUNDBILLMAST.ROC_SLNO =?) ) "
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            ' Grouping sits outside the inner union, so each category and type sums across every
            ' refund bill or receipt under this rocslno.
            Query += "                group by PC_CODE, PCC_DESC, billtype Having SUM(NETAMT) > 0 "
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the RFC_SLNO of every refund receipt whose roc_slno matches, whatever its cancel
    ''' flag, in no set order since there is no ORDER BY.
    ''' </summary>
    Public Function LoadRecieptRfslno(ByVal rocslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = " select RFC_SLNO from refundreceiptmast where roc_slno =?  "
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as LoadRecieptRfslno, reading refundbillmast instead of refundreceiptmast.
    ''' </summary>
    Public Function LoadBillRfslno(ByVal rocslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = " select RFC_SLNO from refundbillmast where roc_slno =?  "
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Produces line-level rows for one consolidated refund: refund bill lines, plus refund receipt
    ''' lines labelled 'OP CHARGES'. Each row repeats patient, address, doctor, customer and the
    ''' OPBILLREFUNDMAST header totals. When flag is 'TC', CUC_NAME comes from the bill's
    ''' OPC_COPAYDED_CUCODE customer; any other value uses the bill's CU_CODE customer.
    ''' </summary>
    Public Function ConsolidatedRefundDetails(ByVal rocslno As String, Optional ByVal flag As String = "") As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = "SELECT 1 billtype, "
            Query += " BCC_DESC, "
            Query += "       salutation.sac_alias || ' ' || INITCAP (patient.ptc_ptname) ptc_name, "
            ' Age shows the largest non-zero unit with a suffix, followed by the sex word: 34
            ' years gives '34Y/Male', 0 years and 3 months gives '3M/Female', and all zero gives a
            ' single space before the word. A sex code outside the four listed adds nothing.
            Query += "       (DECODE ( "
            Query += "           NVL (patient.ptN_YEARAGE, 0), "
            Query += "           0, DECODE ( "
            Query += "                 NVL (patient.ptN_MONTHAGE, 0), "
            Query += "                 0, DECODE (NVL (patient.ptN_DAYAGE, 0), "
            Query += "                            0, ' ', "
            Query += "                            TO_CHAR (patient.ptN_DAYAGE) || 'D/'), "
            Query += "                 TO_CHAR (patient.ptN_MONTHAGE) || 'M/'), "
            Query += "           TO_CHAR (patient.ptN_YEARAGE) || 'Y/') "
            Query += "        || DECODE (patient.ptc_sex, 'M', 'Male', 'F','Female','T','Trasgender','O','Other')) "
            Query += "          Age, "
            Query += "       PATIENT.PTC_PATIENTIMAGENAME, "
            Query += "       PATIENT.PTC_PATIENTIMAGEPATH PATH, "
            Query += "       PATIENT.PTC_LOADD1, "
            Query += "       PATIENT.PTC_LOADD2, "
            Query += "       PATIENT.PTC_LOADD3, "
            Query += "       PATIENT.PTC_LOADD4, "
            Query += "       PATIENT.PTC_MOBILE,INITCAP (CURRANCY) CURRANCY, "
            Query += "       users.USC_ALIAS, "
            Query += "       refundbillmast.RF_NO, "
            ' RPC_CACR spells out the refund's RFC_CACR: C as Cash, R as Credit, M as
            ' Complementary, and anything else, including null, as OP Credit.
            Query += "       CASE "
            Query += "          WHEN refundbillmast.RFC_CACR = 'C' THEN 'Cash' "
            Query += "          WHEN refundbillmast.RFC_CACR = 'R' THEN 'Credit' "
            Query += "          WHEN refundbillmast.RFC_CACR = 'M' THEN 'Complementary' "
            Query += "          ELSE 'OP Credit' "
            Query += "       END "
            Query += "          AS RPC_CACR, "
            Query += "       refundbilldetl.RFD_DATE, "
            Query += "       INITCAP (PDC_DESC) PDC_DESC, "
            Query += "       refundbilldetl.PD_CODE, "
            Query += "       RFN_QTY, "
            Query += "       refundbilldetl.PDN_RATE rpn_rate, "
            Query += "       RFN_QTY * refundbilldetl.PDN_RATE GROAMT, "
            Query += "       refundbilldetl.RFN_DISAMT, "
            Query += "       refundbilldetl.RFN_NETAMT, "
            Query += "       NVL(refundbilldetl.RPN_RTDEDUCT,0) RPN_RTDEDUCT, "
            Query += "       Nvl(refundbilldetl.RPN_RTCOPAYMENT,0) RPN_RTCOPAYMENT, "
            Query += "       refundbilldetl.RPC_SCHEME, "
            ' Cramt and Paypay split each line by the header's Roc_Cacr. 'C' puts the whole net in
            ' Paypay, and 'M' gives 0 to both. With 'R', Sc_Code set and RPC_SCHEME not 'N', net
            ' 900, deduction 50 and copayment 150 give Cramt 700 and Paypay 200. With 'R' and no
            ' Sc_Code, all 900 goes to Cramt. With 'R' and scheme 'N', all 900 goes to Paypay. Any
            ' other Roc_Cacr leaves both null.
            Query += "       Decode(Roc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(refundbilldetl.RFN_NETAMT,0),Decode(Nvl(refundbilldetl.RPC_SCHEME,'N'),'N',0,Nvl(refundbilldetl.RFN_NETAMT,0) - (Nvl(refundbilldetl.RPN_RTDEDUCT,0) + Nvl(refundbilldetl.RPN_RTCOPAYMENT,0))))) Cramt,"
            Query += "       Decode(Roc_Cacr,'C',Nvl(refundbilldetl.RFN_NETAMT,0),'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code, '-'),'-',0,Decode(Nvl(refundbilldetl.RPC_SCHEME,'N'),'N',Nvl(refundbilldetl.RFN_NETAMT,0),Nvl(refundbilldetl.RPN_RTDEDUCT,0) + Nvl(refundbilldetl.RPN_RTCOPAYMENT,0)))) Paypay, "
            Query += "       NVL (PCN_OPORDER, 0) PCN_OPORDER, "
            Query += "       PCC_DESC, "
            Query += "       OPBILLMAST.OP_NO, "
            Query += "       doctor.DOC_NAME, "
            Query += "       PROGROUP.PC_CODE, "
            Query += "       CUSTOMER.CUC_NAME, "
            Query += "       OPBILLREFUNDMAST.RON_PTPAYABLE RON_PTPAYABLE, "
            Query += "       OPBILLREFUNDMAST.RON_CREDIT RON_CREDIT, "
            Query += "       OPBILLREFUNDMAST. RON_GROSS RON_GROSS, "
            Query += "      OPBILLREFUNDMAST.RON_DISCOUNT RON_DISCOUNT, "
            Query += "       OPBILLREFUNDMAST. RON_CASH  RON_CASH, "
            Query += "       OPBILLREFUNDMAST.RON_ROUND RON_ROUND, "
            Query += "       OPBILLREFUNDMAST.ROC_CANCEL ROC_CANCEL, "
            Query += "       OPBILLREFUNDMAST.RON_NETAMT RON_NETAMT, "
            Query += "       OPBILLREFUNDMAST.RON_TOTCOPAYMENT RON_TOTCOPAYMENT , "
            Query += "       OPBILLREFUNDMAST.RON_TOTDEDUCT RON_TOTDEDUCT , "
            Query += "       OPBILLMAST.INS_SLNO, "
            Query += "       OPBILLMAST.SC_CODE , CUSTOMER.CU_CODE,"
            Query += "       PATIENT.PTD_DOB,PATIENT.PT_NO,"
            Query += "       OPBILLREFUNDMAST.OPC_REMARKS, "
            Query += "       NVL(OPBILLREFUNDMAST.RON_SALETAXCH,0) SALETAXCH, "
            Query += "      nvl(OPBILLREFUNDMAST.RON_SALETAXCR,0) SALETAXCR, "
            Query += "       nvl(OPBILLREFUNDMAST.RON_TOTTAX,0) RON_TOTTAX,Nvl(ROC_COPAYDED_SPLIT,'N') ROC_COPAYDED_SPLIT,Nvl(RON_COPAYDED_CREDIT,0) RON_COPAYDED_CREDIT, "
            Query += "       nvl(refundbilldetl.RFN_TOTTAX,0)RFN_TOTTAX ,  nvl(refundbilldetl.RFN_TOTTAXCH,0) RFN_TOTTAXCH,nvl(refundbilldetl.RFN_TOTTAXCR,0) RFN_TOTTAXCR,"
            Query += "        OPBILLREFUNDMAST.RO_NO,nvl(OPBILLREFUNDMAST.RON_SALETAXCOPAYDED,0) RON_SALETAXCOPAYDED "
            Query += "  FROM refundbilldetl, "
            Query += "       prodescription, "
            Query += "       billcounter, "
            Query += "       procategory, "
            Query += "       progroup, "
            Query += "       refundbillmast, "
            Query += "       billmast, "
            Query += "       patient, "
            Query += "       opbillrefundmast, "
            Query += "       opbillmast, "
            Query += "       doctor,hospital, "
            Query += "       salutation, "
            Query += "       users, "
            Query += "       CUSTOMER "
            Query += " WHERE     refundbilldetl.pd_code = prodescription.pd_code "
            Query += "       AND refundbillmast.BMC_SLNO = billmast.BMC_SLNO "
            Query += "       AND patient.pt_no = billmast.pt_no "
            Query += "       AND REFUNDBILLMAST.ROC_SLNO = opbillrefundmast.ROC_SLNO "
            Query += "       AND opbillrefundmast.OPC_SLNO = opbillmast.OPC_SLNO "
            Query += "       AND billcounter.ou_code = refundbilldetl.ou_code "
            Query += "       AND prodescription.pg_code = progroup.pg_code "
            Query += "       AND progroup.pc_code = procategory.pc_code "
            Query += "       AND opbillmast.DO_CODE = doctor.DO_CODE(+) "
            Query += "       AND salutation.SA_CODE = patient.SA_CODE(+) "
            Query += "       AND users.US_CODE = refundbillmast.US_CODE(+) "
            ' The customer join is chosen in code, not by a parameter. Both variants are outer
            ' joins, so a bill without the chosen code keeps its rows with a null CUC_NAME.
            If flag = "TC" Then
                Query += "            and CUSTOMER.CU_CODE (+)= opbillmast.OPC_COPAYDED_CUCODE"
            Else
                Query += "            and CUSTOMER.CU_CODE (+)= opbillmast.cu_code"
            End If


            Query += "       AND refundbillmast.ROC_SLNO = ? "
            ' Each branch needs its own rocslno; the two values are bound in the order the
            ' branches appear.
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            Query += "       AND refundbilldetl.RFC_SLNO = refundbillmast.RFC_SLNO "
            ' Bill lines whose quantity times rate is 0 or less are left out.
            Query += "       AND RFN_QTY * refundbilldetl.PDN_RATE > 0 "
            ' UNION ALL keeps every line and takes its column names from the first branch. The
            ' receipt branch's RPN_GROAMT appears as GROAMT, rpn_qty as RFN_QTY, and 'OP CHARGES'
            ' under BCC_DESC.
            Query += "UNION ALL "
            Query += "SELECT 1 billtype, "
            Query += "       'OP CHARGES', "
            Query += "       salutation.SAC_ALIAS || ' ' || patient.PTC_PTNAME PTC_NAME, "
            Query += "       (DECODE ( "
            Query += "           NVL (patient.ptN_YEARAGE, 0), "
            Query += "           0, DECODE ( "
            Query += "                 NVL (patient.ptN_MONTHAGE, 0), "
            Query += "                 0, DECODE (NVL (patient.ptN_DAYAGE, 0), "
            Query += "                            0, ' ', "
            Query += "                            TO_CHAR (patient.ptN_DAYAGE) || 'D/'), "
            Query += "                 TO_CHAR (patient.ptN_MONTHAGE) || 'M/'), "
            Query += "           TO_CHAR (patient.ptN_YEARAGE) || 'Y/') "
            Query += "        || DECODE (patient.ptc_sex, 'M', 'Male', 'F','Female','T','Trasgender','O','Other')) "
            Query += "          Age, "
            Query += "       PATIENT.PTC_PATIENTIMAGENAME, "
            Query += "       PATIENT.PTC_PATIENTIMAGEPATH PATH, "
            Query += "       PATIENT.PTC_LOADD1, "
            Query += "       PATIENT.PTC_LOADD2, "
            Query += "       PATIENT.PTC_LOADD3, "
            Query += "       PATIENT.PTC_LOADD4, "
            Query += "       PATIENT.PTC_MOBILE, INITCAP (CURRANCY) CURRANCY, "
            Query += "       users.USC_ALIAS, "
            Query += "       refundreceiptmast.RF_NO, "
            Query += "       CASE "
            Query += "          WHEN REFUNDRECEIPTMAST.RFC_CACR = 'C' THEN 'Cash' "
            Query += "          WHEN REFUNDRECEIPTMAST.RFC_CACR = 'R' THEN 'Credit' "
            Query += "          WHEN REFUNDRECEIPTMAST.RFC_CACR = 'M' THEN 'Complementary' "
            Query += "          ELSE 'OP Credit' "
            Query += "       END "
            Query += "          AS RPC_CACR, "
            Query += "       refundreceiptdetl.RFD_DATE, "
            Query += "       INITCAP (PDC_DESC), "
            Query += "       refundreceiptdetl.PD_CODE, "
            ' Receipt lines carry no quantity, so each is shown as 1 unit with its gross as the
            ' rate, which keeps quantity times rate equal to gross.
            Query += "       1 rpn_qty, "
            Query += "       refundreceiptdetl.RPN_GROAMT rpn_rate, "
            Query += "       NVL (refundreceiptdetl.RPN_GROAMT, 0.00) RPN_GROAMT, "
            Query += "       refundreceiptdetl.RPN_DISAMT, "
            Query += "       refundreceiptdetl.RPN_NETAMT, "
            Query += "       Nvl(refundreceiptdetl.RPN_RTDEDUCT,0) RPN_RTDEDUCT, "
            Query += "       Nvl(refundreceiptdetl.RPN_RTCOPAYMENT,0) RPN_RTCOPAYMENT, "
            Query += "       refundreceiptdetl.RPC_SCHEME, "
            Query += "       Decode(Roc_Cacr,'C',0,'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(refundreceiptdetl.RPN_NETAMT,0),Decode(Nvl(refundreceiptdetl.RPC_SCHEME,'N'),'N',0,Nvl(refundreceiptdetl.RPN_NETAMT,0) - (Nvl(refundreceiptdetl.RPN_RTDEDUCT,0) + Nvl(refundreceiptdetl.RPN_RTCOPAYMENT,0))))) Cramt,"
            Query += "       Decode(Roc_Cacr,'C',Nvl(refundreceiptdetl.RPN_NETAMT,0),'M',0,'R',Decode(Nvl(Opbillmast.Sc_Code, '-'),'-',0,Decode(Nvl(refundreceiptdetl.RPC_SCHEME,'N'),'N',Nvl(refundreceiptdetl.RPN_NETAMT,0),Nvl(refundreceiptdetl.RPN_RTDEDUCT,0) + Nvl(refundreceiptdetl.RPN_RTCOPAYMENT,0)))) Paypay, "
            Query += "       NVL (PCN_OPORDER, 0), "
            Query += "       PCC_DESC, "
            Query += "       OPBILLMAST.OP_NO, "
            Query += "       doctor.DOC_NAME, "
            Query += "       PROGROUP.PC_CODE, "
            Query += "       CUSTOMER.CUC_NAME, "
            Query += "       OPBILLREFUNDMAST.RON_PTPAYABLE RON_PTPAYABLE, "
            Query += "       OPBILLREFUNDMAST.RON_CREDIT RON_CREDIT, "
            Query += "       OPBILLREFUNDMAST. RON_GROSS RON_GROSS, "
            Query += "       OPBILLREFUNDMAST.RON_DISCOUNT RON_DISCOUNT, "
            Query += "       OPBILLREFUNDMAST. RON_CASH  RON_CASH, "
            Query += "       OPBILLREFUNDMAST.RON_ROUND RON_ROUND, "
            Query += "       OPBILLREFUNDMAST.ROC_CANCEL ROC_CANCEL, "
            Query += "       OPBILLREFUNDMAST.RON_NETAMT RON_NETAMT, "
            Query += "       OPBILLREFUNDMAST.RON_TOTCOPAYMENT RON_TOTCOPAYMENT , "
            Query += "       OPBILLREFUNDMAST.RON_TOTDEDUCT RON_TOTDEDUCT , "
            Query += "       OPBILLMAST.INS_SLNO, "
            Query += "       OPBILLMAST.SC_CODE ,CUSTOMER.CU_CODE, "
            Query += "       PATIENT.PTD_DOB ,PATIENT.PT_NO,  "
            Query += "       OPBILLREFUNDMAST.OPC_REMARKS, "
            Query += "       NVL(OPBILLREFUNDMAST.RON_SALETAXCH,0) SALETAXCH, "
            Query += "      nvl(OPBILLREFUNDMAST.RON_SALETAXCR,0) SALETAXCR, "
            Query += "       Nvl(OPBILLREFUNDMAST.RON_TOTTAX,0) RON_TOTTAX,Nvl(ROC_COPAYDED_SPLIT,'N') ROC_COPAYDED_SPLIT,Nvl(RON_COPAYDED_CREDIT,0) RON_COPAYDED_CREDIT, "
            Query += "       nvl(refundreceiptdetl.RFN_TOTTAX,0)RFN_TOTTAX,  nvl(refundreceiptdetl.RFN_TOTTAXCH,0) RFN_TOTTAXCH,nvl(refundreceiptdetl.RFN_TOTTAXCR,0) RFN_TOTTAXCR, "
            Query += "        OPBILLREFUNDMAST.RO_NO,nvl(OPBILLREFUNDMAST.RON_SALETAXCOPAYDED,0) RON_SALETAXCOPAYDED "
            Query += "  FROM refundreceiptdetl, "
            Query += "       prodescription, "
            Query += "       progroup, "
            Query += "       procategory, "
            Query += "       refundreceiptmast, "
            Query += "       receiptmast, "
            Query += "       patient, "
            Query += "       opbillrefundmast, "
            Query += "       opbillmast, "
            Query += "       doctor,hospital, "
            Query += "       salutation, "
            Query += "       users, "
            Query += "       CUSTOMER "
            Query += " WHERE     refundreceiptdetl.pd_code = prodescription.pd_code "
            Query += "       AND refundreceiptmast.rpc_slno = receiptmast.rpc_slno "
            Query += "       AND patient.pt_no = receiptmast.pt_no "
            Query += "       AND refundreceiptmast.ROC_SLNO = opbillrefundmast.ROC_SLNO "
            Query += "       AND opbillrefundmast.OPC_SLNO = opbillmast.OPC_SLNO "
            Query += "       AND prodescription.pg_code = progroup.pg_code "
            Query += "       AND progroup.pc_code = procategory.pc_code "
            Query += "       AND opbillmast.DO_CODE = doctor.DO_CODE(+) "
            Query += "       AND salutation.SA_CODE = patient.SA_CODE(+) "
            Query += "       AND users.US_CODE = refundreceiptmast.US_CODE(+) "
            If flag = "TC" Then
                Query += "            and CUSTOMER.CU_CODE (+)= opbillmast.OPC_COPAYDED_CUCODE"
            Else
                Query += "            and CUSTOMER.CU_CODE (+)= opbillmast.cu_code"
            End If


            Query += "       AND refundreceiptmast.ROC_SLNO = ? "
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            Query += "       AND refundreceiptdetl.rfc_slno = refundreceiptmast.rfc_slno "
            ' Receipt lines with zero or negative gross are left out, mirroring the bill-side
            ' filter.
            Query += "       AND NVL (refundreceiptdetl.RPN_GROAMT, 0.00)  >0 "
            ' ORDER BY applies to the whole union, so bill and receipt lines interleave by
            ' category description.
            Query += " order by pcc_desc  "
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region

#Region "Transaction Methods"
    ''' <summary>
    ''' Writes or removes a transblcklog row keyed by module, screen and trc_pkslno that records
    ''' machine, OS user and user code. Mode 'S' inserts the row with sysdate and the trn_orasid and
    ''' trn_oraserial values. Mode 'D' deletes the row matching module, screen, key, user code and
    ''' machine. Any other mode runs no statement, commits an empty transaction and returns True. On
    ''' failure the method rolls back, logs and returns False.
    ''' </summary>
    Public Function SaveTransBlock(ByVal OPConsolidateRefundDto As OPConsolidateRefundDto, Optional ByVal mode As String = "") As Boolean
        Dim appsettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Trans As OleDbTransaction
        Dim cntRow As Integer = 0
        Dim str As String = ""

        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' The transaction begins only after Open succeeds. If Open throws, Trans is still
            ' Nothing, which is why the catch checks it before rolling back.
            Trans = conn.BeginTransaction
            cmd.Transaction = Trans
            If mode = "S" Then
                With OPConsolidateRefundDto
                    str = " insert into transblcklog ( trc_module , trc_screen , trc_pkslno , trc_MACHINE , trc_OSUSER , trc_EDUSCODE , trd_date , "
                    str = str + " TRN_ORASID , TRN_ORASERIAL ) values ( ? , ? , ? , ? , ? , ? , sysdate , ? , ? )  "
                    ' Eight values bound in column order; trd_date takes sysdate directly in the
                    ' SQL, so it has no placeholder.
                    cmd.Parameters.AddWithValue("?", If(.trc_module, ""))
                    cmd.Parameters.AddWithValue("?", If(.trc_screen, ""))
                    cmd.Parameters.AddWithValue("?", If(.trc_pkslno, ""))
                    cmd.Parameters.AddWithValue("?", If(.trc_MACHINE, ""))
                    cmd.Parameters.AddWithValue("?", If(.trc_OSUSER, ""))
                    cmd.Parameters.AddWithValue("?", If(.trc_EDUSCODE, ""))
                    cmd.Parameters.AddWithValue("?", If(.trn_orasid, ""))
                    cmd.Parameters.AddWithValue("?", If(.trn_oraserial, ""))

                    cmd.CommandText = str
                    cmd.ExecuteNonQuery()
                End With
            ElseIf mode = "D" Then
                With OPConsolidateRefundDto
                    ' All five conditions must hold, so a row is removed only when every bound
                    ' value agrees with it; a mismatch deletes nothing and still returns True.
                    str = " delete from transblcklog where trc_module =? and trc_screen =? and trc_pkslno =? and trc_EDUSCODE =? and  trc_MACHINE=? "
                    cmd.Parameters.AddWithValue("?", If(.trc_module, ""))
                    cmd.Parameters.AddWithValue("?", If(.trc_screen, ""))
                    cmd.Parameters.AddWithValue("?", If(.trc_pkslno, ""))
                    cmd.Parameters.AddWithValue("?", If(.trc_EDUSCODE, ""))
                    cmd.Parameters.AddWithValue("?", If(.trn_cur_user, ""))
                    cmd.CommandText = str
                    cmd.ExecuteNonQuery()
                End With
            End If
            ' Commit runs for every mode, including when no statement was executed.
            Trans.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts transblcklog rows for one module, screen and trc_pkslno, grouped by machine, OS user
    ''' and user name. An empty table means no row exists for that key, and each returned row shows
    ''' which machine and user wrote entries and how many. The users join is outer, so an entry
    ''' whose TRC_EDUSCODE has no user still counts, with a null USC_NAME.
    ''' </summary>
    Public Function GetBlockCount(ByVal OPConsolidateRefundDto As OPConsolidateRefundDto) As DataTable
        Dim appsettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As DataTable
        Dim Query As String = ""
        Dim cntRow As Integer = 0
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            With OPConsolidateRefundDto
                Query = " select count ( trc_module )counts ,trc_MACHINE,trc_OSUSER,USERS.USC_NAME  from transblcklog,users "
                Query = Query & "where USERS.US_CODE(+) = TRANSBLCKLOG.TRC_EDUSCODE and trc_module =?  "
                cmd.Parameters.AddWithValue("?", If(.trc_module, ""))
                Query = Query & "and trc_screen =? and trc_pkslno =? group by  trc_MACHINE,trc_OSUSER,USERS.USC_NAME "
                cmd.Parameters.AddWithValue("?", If(.trc_screen, ""))
                cmd.Parameters.AddWithValue("?", If(.trc_pkslno, ""))
            End With
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns INS_POLICYNO, POC_NAME and INC_DESC for one INS_SLNO and scheme code. The policy is
    ''' linked only through the shared IN_CODE, so every POLICYMASTER row of that insurer with the
    ''' given SC_CODE yields a row.
    ''' </summary>
    Public Function GetRefundInsurance(ByVal insslno As String, ByVal sccode As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = " select INS_POLICYNO, POC_NAME,INC_DESC from patinsurance,policymaster,insurancemaster "
            Query += "where POLICYMASTER.IN_CODE =INSURANCEMASTER.IN_CODE "
            Query += "and INSURANCEMASTER.IN_CODE =PATINSURANCE.IN_CODE  "
            Query = Query & "and PATINSURANCE.INS_SLNO =? and POLICYMASTER.SC_CODE =? "
            cmd.Parameters.AddWithValue("?", If(insslno, ""))
            cmd.Parameters.AddWithValue("?", If(sccode, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs the same query as GetRefundDetails, with the single vscslno bound twice. Its billmode
    ''' values 'BL' and 'RP' are the billtype values CancelPartialBill switches on.
    ''' </summary>
    Public Function GetCancelbilldetl(ByVal vscslno As String) As DataTable
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        dt = New DataTable
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = " select RFC_SLNO,RF_NO,RFD_DATE,RFC_CACR,RFN_GROAMT, RFN_DISAMT,RFN_NETAMT, "
            Query += "RFC_CANCEL,RPN_RTPTPAYABLE ,BMN_RTCREDIT,'BL' billmode,USC_NAME,'Y' sel "
            Query += "from refundbillmast,billmast,users "
            Query += "where users.us_code =  refundbillmast.us_code and "
            Query += "billmast.BMC_SLNO = refundbillmast.bmc_slno and  "
            Query += "RFC_CONSOLIDATE ='Y' and  "
            Query += "roc_slno is null and RFC_CANCEL is null and  "
            Query = Query & "billmast.VSC_SLNO = ? "
            cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            Query += "union all "
            Query += "select RFC_SLNO,RF_NO,RFD_DATE,RFC_CACR,RFN_GROAMT, RFN_DISAMT,RFN_NETAMT, "
            Query += "RFC_CANCEL,RPN_RTPTPAYABLE,RPN_RTCREDIT,'RP' billmode,USC_NAME,'Y' sel "
            Query += "from refundreceiptmast,receiptmast,users "
            Query += "where users.us_code =  refundreceiptmast.us_code and "
            Query += "receiptmast.RPC_SLNO = refundreceiptmast.RPC_SLNO and  "
            Query += "RPC_CONSOLIDATE ='Y' and  "
            Query += "roc_slno is null and RFC_CANCEL is null and  "
            Query = Query & "receiptmast.VSC_SLNO = ? "
            cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Sets RFC_CANCEL to 'C' on the master and all detail rows of each listed refund. 'BL' items
    ''' update refundbillmast and refundbilldetl; 'RP' items update refundreceiptmast and
    ''' refundreceiptdetl. All items share one transaction, so a failure on any item rolls back
    ''' those already updated and returns False. Items with any other billtype are skipped without
    ''' error. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function CancelPartialBill(ByVal ConsolidateRefundlist As List(Of OPConsolidateRefundDto)) As Boolean
        Dim appsettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Trans As OleDbTransaction
        Dim cntRow As Integer = 0
        Dim str As String = ""

        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Trans = conn.BeginTransaction
            cmd.Transaction = Trans

            For Each item In ConsolidateRefundlist
                With item
                    Select Case .billtype
                        Case "BL"
                            str = " update refundbillmast set RFC_CANCEL ='C' where RFC_SLNO =?  "
                            ' The command is reused for every statement, so its parameters are
                            ' cleared first. Otherwise the previous RFC_SLNO would stay first in
                            ' the collection and bind to the single placeholder.
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", If(.RFC_SLNO, ""))
                            cmd.CommandText = str
                            cmd.ExecuteNonQuery()
                            str = " update refundbilldetl set RFC_CANCEL ='C' where RFC_SLNO =?  "
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", If(.RFC_SLNO, ""))
                            cmd.CommandText = str
                            cmd.ExecuteNonQuery()
                        Case "RP"
                            str = " update refundreceiptmast set RFC_CANCEL ='C' where RFC_SLNO =?  "
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", If(.RFC_SLNO, ""))
                            cmd.CommandText = str
                            cmd.ExecuteNonQuery()

                            str = " update refundreceiptdetl set RFC_CANCEL ='C' where RFC_SLNO =?  "
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", If(.RFC_SLNO, ""))
                            cmd.CommandText = str
                            cmd.ExecuteNonQuery()

                    End Select
                End With
            Next
            Trans.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the closing records that already cover a consolidated refund and returns the count as
    ''' text, "0" when none is checked. The Mhc_Userwisecashclose flag of the Multihospital row for
    ''' session HoCode chooses the source: 'Y' checks user-wise cash closings, anything else checks
    ''' Opdayclose ranges for the given counter. Nothing is returned on error.
    ''' </summary>
    Public Function GetOPdaycloseOPBillRefund(ByVal rocslno As String, ByVal counter As String) As String
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        Dim Result As String = "0"
        Dim setonce As String = ""
        dt = New DataTable
        Dim ClassDbFunctions As New ClassDbFunctions
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            Query = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "
            cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            cmd.CommandText = Query
            ' setonce is Nothing when no Multihospital row matches, and Nothing = "Y" is False in
            ' VB, so that case falls to the Opdayclose check.
            setonce = cmd.ExecuteScalar()
            If setonce = "Y" Then
                Query = "Select Us_Code,Trunc(Rod_Date) Rod_Date From Opbillrefundmast Where Roc_Slno = ?"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(rocslno, ""))
                cmd.CommandText = Query
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
                ' If the refund row is not found, Result keeps its initial "0".
                If dt.Rows.Count > 0 Then
                    cmd.Parameters.Clear()
                    Query = "Select Count(*) "
                    Query += "From Cashclosemast, "
                    Query += "  Cashclosedetl "
                    Query += "Where Cashclosemast.Cmc_Slno    = Cashclosedetl.Cmc_Slno "
                    Query = Query & "And Cashclosemast.Us_Code       = ? "
                    ' The user code comes from the refund row, not the session, so only closings
                    ' by the user who saved the refund are checked.
                    cmd.Parameters.AddWithValue("?", dt.Rows(0)("Us_Code").ToString)
                    ' The refund's day is written into the SQL as dd/MM/yyyy text through
                    ' ClassDbFunctions.GetDateString, so only closings dated on or after that day
                    ' count.
                    Query = Query & "And Cashclosemast.Cmd_Date     >=  To_Date( '" & ClassDbFunctions.GetDateString(CDate(dt.Rows(0)("Rod_Date")), "dd/MM/yyyy") & "','dd/mm/yyyy hh12:mi:ss AM')"
                    Query += "And Cashclosedetl.Cdc_Transtype = 'OpRefund' "
                    ' A closing covers the refund when rocslno lies within Cdc_From_Sl to
                    ' Cdc_To_Sl, bounds included, and its transtype is 'OpRefund'; a range of 100
                    ' to 150 covers 120.
                    Query = Query & "And ? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl"
                    cmd.Parameters.AddWithValue("?", If(rocslno, ""))
                    cmd.CommandText = Query
                    Result = cmd.ExecuteScalar()
                End If
            Else
                ' Counter mode: rocslno must lie within Dac_From_Opbillref to Dac_To_Opbillref of
                ' a day-close row with the given Cn_Code.
                Query = "Select Count(*) From Opdayclose Where ? Between Opdayclose.Dac_From_Opbillref And Opdayclose.Dac_To_Opbillref And Opdayclose.Cn_Code =? "
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(rocslno, ""))
                cmd.Parameters.AddWithValue("?", If(counter, ""))
                cmd.CommandText = Query
                Result = cmd.ExecuteScalar()
            End If

            Return Result
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Decides whether a consolidated refund is too old to delete, returning the message to show or
    ''' Nothing when no limit is hit. The limit comes from VW_OPPARAM for the refund's own MH_CODE.
    ''' OPC_BACKDAYSEDITMODE 'D', the default, counts OPN_BACKDAYS as days; any other mode counts it
    ''' as hours; a null OPN_BACKDAYS becomes 365. Nothing is also returned when the refund is not
    ''' found or an exception is logged.
    ''' </summary>
    Public Function BackDaysEditing(ByVal rocslno As String) As String
        Dim appsettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim Query As String = ""
        Dim Result As String = ""
        Dim setonce As String = ""
        dt = New DataTable
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim apfoption As String
        Dim apfdays As Integer
        Try
            conn.ConnectionString = appsettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            Query = "Select Rod_Date,NVL(OPC_BACKDAYSEDITMODE,'D')OPC_BACKDAYSEDITMODE,NVL(OPN_BACKDAYS,365)OPN_BACKDAYS"
            Query = Query & " From Opbillrefundmast,VW_OPPARAM Where Roc_Slno = ? AND Opbillrefundmast.MH_CODE=VW_OPPARAM.MH_CODE"
            cmd.Parameters.AddWithValue("?", If(rocslno, ""))
            cmd.CommandText = Query
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            If dt.Rows.Count > 0 Then
                ' Both values arrive from the query with nvl defaults, so these casts see a mode
                ' letter and a number even when the parameters are unset.
                apfoption = CType(dt.Rows(0)("OPC_BACKDAYSEDITMODE"), String)
                apfdays = CType(dt.Rows(0)("OPN_BACKDAYS"), Integer)
                If apfoption = "D" Then
                    ' The refund is blocked when it is at least apfdays old. With 3 days and a
                    ' refund saved 4 days ago, now minus 3 days is still later than Rod_Date, so
                    ' the result is 'Cannot delete bills saved before 3 days '.
                    If (System.DateTime.Now.AddDays(0 - apfdays) >= dt.Rows(0)("Rod_Date")) Then
                        ' A limit of exactly 1 uses the singular unit word.
                        If apfdays = 1 Then
                            Result = "Cannot delete bills saved before " & CType(apfdays, String) & " day "
                            Return Result
                        Else
                            Result = "Cannot delete bills saved before " & CType(apfdays, String) & " days "
                            Return Result
                        End If

                    End If
                Else
                    ' Hour mode reuses the same count: OPN_BACKDAYS 24 blocks refunds saved 24 or
                    ' more hours ago.
                    If (System.DateTime.Now.AddHours(0 - apfdays) >= dt.Rows(0)("Rod_Date")) Then
                        If apfdays = 1 Then
                            Result = "Cannot delete bills saved before " & CType(apfdays, String) & " hour "
                            Return Result
                        Else
                            Result = "Cannot delete bills saved before " & CType(apfdays, String) & " hours "
                            Return Result
                        End If

                    End If
                End If
            End If

            ' Reached when the refund row is missing or is newer than the limit; Nothing tells the
            ' caller no message applies.
            Return Nothing
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

End Class
