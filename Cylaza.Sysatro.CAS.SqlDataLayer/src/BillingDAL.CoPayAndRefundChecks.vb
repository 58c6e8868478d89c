' Reads co-payment, visit, bill-serial, refund, outlet and linked-patient data for billing through
' OleDb, using Oracle-style SQL (NVL, the (+) outer join and TO_DATE). Every function opens its
' own connection from AppSettings and builds its SQL text step by step. It adds positional "?"
' parameters in the same order as their placeholders, then returns a DataTable or a single scalar,
' and disposes the command and connection in Finally. The methods share no state and need no
' calling order. Failures are logged through SaveTextToFile: most DataTable methods then return
' Nothing, while GetLastBMCSLNO, GetOutlet and GetLinkedPatient rethrow a wrapped exception.
Imports System.Data.OleDb
Imports FentaVo.Mediware.CAS.Core
Imports System.Web
Imports System.Globalization

Partial Public Class BillingDAL
#Region "Hospital Origin Module Methods"

#Region "Co-Pay"

    ''' <summary>
    ''' Returns the outpatient co-pay and deduction settings of a patient's visits, left-joined to
    ''' PATINSURANCE. With a visit serial and ipop "op", it reads that one visit and applies no date
    ''' limit. Otherwise it returns every visit at the facility on or before billdate, newest first,
    ''' optionally narrowed by scheme and insurance serial. Callers must test for Nothing, which
    ''' signals a failure, separately from an empty table.
    ''' </summary>
    Public Function GetCoPayDetailsFromPatInsurance(ByVal ptno As String, ByVal mhcode As String, ByVal billdate As Date, Optional ByVal sccode As String = "", Optional ByVal insslno As String = "", Optional ByVal flag As String = "", Optional ByVal vscslno As String = "", Optional ByVal ipop As String = "", Optional ByVal ins_consult As String = "") As DataTable
        Dim dt As New DataTable
        Dim settings As New AppSettings()
        Dim sSql As String = ""
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim oDB As New ClassDbFunctions()
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' A Nothing vscslno compares equal to "" in VB, so it takes the date-filtered branch
            ' below just as an empty string does.
            If vscslno <> "" And ipop = "op" Then
                sSql = " SELECT VISITKEY.ins_slno,nvl(VISITKEY.SC_CODE,'')SC_CODE,nvl(PATINSURANCE.OP_COPERBASEDON,'') COPAY_BASEDON, "
                ' For consultations the consult-specific percentage and deduction fields are read
                ' but aliased to the same column names as the other branch, so callers always read
                ' COPAYMENTPER, OPN_PRODEDUCTPER and OPN_PRODEDUCTAMT whichever source was used.
                If ins_consult = "Y" Then
                    sSql = sSql & "nvl(PATINSURANCE.OP_CONCOPAYMENTPER,'') COPAYMENTPER ,NVL(PATINSURANCE.OPN_DEDUCTPER,'0')OPN_PRODEDUCTPER, "
                    sSql = sSql & "nvl(PATINSURANCE.OP_DEDUCTAMT,'') OPN_PRODEDUCTAMT , "
                Else
                    sSql = sSql & "nvl(PATINSURANCE.OP_COPAYMENTPER,'') COPAYMENTPER , NVL(PATINSURANCE.OPN_PRODEDUCTPER,'0')OPN_PRODEDUCTPER,"
                    sSql = sSql & "NVL(PATINSURANCE.OPN_PRODEDUCTAMT,'0')OPN_PRODEDUCTAMT, "
                End If
                sSql = sSql & "nvl(PH_COPAYMENTPER,'')PH_COPAYMENTPER, "
                sSql = sSql & "NVL(PATINSURANCE.OPN_PHDEDUCTPER,'0')OPN_PHDEDUCTPER,NVL(PATINSURANCE.OPN_PHDEDUCTAMT,'0')OPN_PHDEDUCTAMT "
                ' The (+) makes PATINSURANCE optional: a visit without an insurance row is still
                ' returned, with the NVL defaults, '' for the percentage columns and '0' for most
                ' deduction columns.
                sSql = sSql & "FROM VISITKEY,PATINSURANCE WHERE VISITKEY.INS_SLNO=PATINSURANCE.INS_SLNO(+)  "
                sSql = sSql & "AND VISITKEY.pt_no=? AND VISITKEY.vsc_mhcode= ? "
                ' OleDb binds parameters by position, not by name, so the Add order (ptno, mhcode,
                ' vscslno) must match the order of the "?" marks. If(x, "") turns a Nothing
                ' argument into an empty string.
                cmd.Parameters.Add("ptno", OleDbType.VarChar).Value = If(ptno, "")
                cmd.Parameters.Add("mhcode", OleDbType.VarChar).Value = If(mhcode, "")
                ' In this branch the visit serial alone narrows the result; billdate is not used.
                sSql = sSql & "AND VISITKEY.vsc_slno=?"
                cmd.Parameters.Add("vscslno", OleDbType.VarChar).Value = If(vscslno, "")
            Else
                sSql = " SELECT VISITKEY.ins_slno,nvl(VISITKEY.SC_CODE,'')SC_CODE,nvl(PATINSURANCE.OP_COPERBASEDON,'') COPAY_BASEDON, nvl(PATINSURANCE.OP_COPAYMENTPER,'') COPAYMENTPER ,nvl(PH_COPAYMENTPER,'')PH_COPAYMENTPER, "
                sSql = sSql & "NVL(PATINSURANCE.OPN_PRODEDUCTPER,'0')OPN_PRODEDUCTPER, NVL(PATINSURANCE.OPN_PHDEDUCTPER,'0')OPN_PHDEDUCTPER, NVL(PATINSURANCE.OPN_PRODEDUCTAMT,'0')OPN_PRODEDUCTAMT,  NVL(PATINSURANCE.OPN_PHDEDUCTAMT,'0')OPN_PHDEDUCTAMT "
                sSql = sSql & "FROM VISITKEY,PATINSURANCE WHERE VISITKEY.INS_SLNO=PATINSURANCE.INS_SLNO(+)  "
                sSql = sSql & "AND VISITKEY.pt_no=? AND VISITKEY.vsc_mhcode= ? "
                cmd.Parameters.Add("ptno", OleDbType.VarChar).Value = If(ptno, "")
                cmd.Parameters.Add("mhcode", OleDbType.VarChar).Value = If(mhcode, "")
                ' With flag "1" the scheme and insurance filters are dropped, returning all visits
                ' of the patient at that facility. For any other flag both filters are added
                ' together, even when their values are empty.
                If flag <> "1" Then
                    sSql = sSql & "AND VISITKEY.SC_CODE=? "
                    cmd.Parameters.Add("sccode", OleDbType.VarChar).Value = If(sccode, "")
                    sSql = sSql & "AND VISITKEY.ins_slno=?"
                    cmd.Parameters.Add("insslno", OleDbType.VarChar).Value = If(insslno, "")
                End If
                ' billdate is written into the SQL as an invariant-culture dd/MM/yyyy literal with
                ' 23:59:59 appended, so a billdate with any time of day still includes every visit
                ' on that whole day.
                sSql = sSql & "  and visitkey.VSD_DATE <= TO_DATE('" & billdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
                ' Newest first, so row 0 is the latest visit on or before billdate.
                sSql = sSql & " order by visitkey.VSD_DATE desc"
            End If
            cmd.CommandText = sSql
            ' The Using block closes the reader once Load has consumed it, before Finally disposes
            ' the command and connection.
            Using MyDataReader = cmd.ExecuteReader()
                dt.Load(MyDataReader)
            End Using
            GetCoPayDetailsFromPatInsurance = dt
        Catch Exp As Exception
            ' The log entry includes the raw URL of the current HTTP request, so this logging
            ' depends on HttpContext.Current being available; the same pattern repeats in every
            ' method here.
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            GetCoPayDetailsFromPatInsurance = Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region
#Region "Visit Status"
    ''' <summary>
    ''' Returns the unbilled visits of a patient at a facility on exactly the bill date, each joined
    ''' to its doctors. The outer join keeps a visit with no visit_doctors row, showing
    ''' VSC_BILLSTATUS 'N' and a null do_code, while a visit with several doctors yields one row per
    ''' doctor. Rows are ordered by visit serial, highest first.
    ''' </summary>
    Public Function GetVisitStatus(ByVal ptno As String, ByVal billdate As Date, ByVal mhcode As String) As DataTable
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim settings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim oDB As New ClassDbFunctions()
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSql = "   SELECT vsc_slno, "
            sSql = sSql & "         NVL (visit_doctors.VSC_BILLSTATUS, 'N') VSC_BILLSTATUS, "
            sSql = sSql & "         do_code, "
            sSql = sSql & "         NVL (VSD_BILLGENERATED, 'N') VSD_BILLGENERATED "
            sSql = sSql & "    FROM visitkey, visit_doctors "
            sSql = sSql & "   WHERE     visitkey.vsc_slno = visit_doctors.VSC_SLNOUNIQ(+) "
            ' Rows whose bill-generated flag is null or anything other than 'N' are excluded here.
            sSql = sSql & "         AND vsd_billgenerated = 'N' "
            sSql = sSql & "         AND pt_no = ? "
            cmd.Parameters.Add("ptno", OleDbType.VarChar).Value = If(ptno, "")
            ' The range runs from 00:00:00 to 23:59:59 of billdate inclusive, so only visits on
            ' that calendar day match. The ptno parameter is added before mhcode because its
            ' placeholder comes first in the text.
            sSql = sSql & "  and visitkey.VSD_DATE between TO_DATE('" & billdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & " and TO_DATE('" & billdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & "         AND visitkey.vsc_mhcode = ? "
            cmd.Parameters.Add("mhcode", OleDbType.VarChar).Value = If(mhcode, "")
            sSql = sSql & "ORDER BY vsc_slno DESC "
            cmd.CommandText = sSql
            Using MyDataReader = cmd.ExecuteReader()
                dt.Load(MyDataReader)
            End Using
            con.Close()
            GetVisitStatus = dt
        Catch Exp As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            GetVisitStatus = Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the bmc_slno of the first row, by descending order, for a bill number within a
    ''' facility and outlet, optionally limited to one patient. The result defaults to "0" when that
    ''' value is DBNull. Oracle sorts nulls first in a descending order, so a null bmc_slno among
    ''' the matches also yields "0". Errors are logged and rethrown, not swallowed.
    ''' </summary>
    Public Function GetLastBMCSLNO(ByVal billno As String, ByVal mhcode As String, ByVal oucode As String, ByVal Pt_No As String) As String
        Dim settings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim BMCSLNO, strlastno As String
        Dim strclinicalUser As String = ""
        Dim sSql As String = ""
        strlastno = "0"
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            strclinicalUser = settings.GetClinicalUser()
            cmd.Connection = con
            sSql = " select  bmc_slno  from billmast where BM_NO=? and mh_code=?  "
            cmd.Parameters.Add("billno", OleDbType.VarChar).Value = If(billno, "")
            cmd.Parameters.Add("mhcode", OleDbType.VarChar).Value = If(mhcode, "")
            sSql = sSql & "and ou_code=? "
            cmd.Parameters.Add("oucode", OleDbType.VarChar).Value = If(oucode, "")
            ' The patient filter is added only for a non-empty Pt_No; Nothing compares equal to ""
            ' and is skipped too.
            If Pt_No <> "" Then
                sSql = sSql & "AND PT_NO=? "
                cmd.Parameters.Add("ptno", OleDbType.VarChar).Value = Pt_No
            End If
            sSql = sSql & "ORDER BY bmc_slno DESC "

            cmd.CommandText = sSql
            ' ExecuteScalar reads the first column of the first row. The query runs twice here:
            ' once to test for DBNull and once more to read the value.
            If IsDBNull(cmd.ExecuteScalar) Then

            Else
                strlastno = CStr(cmd.ExecuteScalar)
            End If
            BMCSLNO = strlastno
        Catch Exp As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            ' The caller receives an exception with the message "Failed " and the original error
            ' as its inner exception.
            Throw New Exception("Failed ", Exp)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
        GetLastBMCSLNO = BMCSLNO
    End Function

#Region "Co-Pay for IPBILL"

    ''' <summary>
    ''' Inpatient counterpart of GetCoPayDetailsFromPatInsurance, reading admissions in IPADMISS on
    ''' or before billdate, newest first. The scheme and IP number filters are added only when
    ''' non-empty. ins_consult switches only the product deduction columns; COPAYMENTPER always
    ''' comes from IP_COPAYMENTPER. SC_CODE is read without NVL, so it can be null. The method
    ''' returns Nothing on failure.
    ''' </summary>
    Public Function GetCoPayDetailsofIPFromPatInsurance(ByVal ptno As String, ByVal mhcode As String, ByVal billdate As Date, Optional ByVal schemecode As String = "", Optional ByVal ipno As String = "", Optional ByVal ins_consult As String = "") As DataTable
        Dim dt As New DataTable
        Dim settings As New AppSettings()
        Dim sSql As String = ""
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim oDB As New ClassDbFunctions()
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSql = " SELECT IPADMISS.ins_slno,IPADMISS.SC_CODE,nvl(PATINSURANCE.IP_COPERBASEDON,'') COPAY_BASEDON, "
            If ins_consult = "Y" Then
                sSql = sSql & "NVL(PATINSURANCE.OPN_DEDUCTPER,'0')OPN_PRODEDUCTPER, "
                sSql = sSql & "nvl(PATINSURANCE.OP_DEDUCTAMT,'') OPN_PRODEDUCTAMT , "
            Else
                sSql = sSql & "NVL(PATINSURANCE.OPN_PRODEDUCTPER,'0')OPN_PRODEDUCTPER,"
                sSql = sSql & "NVL(PATINSURANCE.OPN_PRODEDUCTAMT,'0')OPN_PRODEDUCTAMT, "
            End If
            sSql = sSql & "nvl(PATINSURANCE.IP_COPAYMENTPER,'') COPAYMENTPER, "
            sSql = sSql & "NVL(PATINSURANCE.OPN_PHDEDUCTPER,'0')OPN_PHDEDUCTPER,NVL(PATINSURANCE.OPN_PHDEDUCTAMT,'0')OPN_PHDEDUCTAMT "
            ' The outer join keeps admissions without a PATINSURANCE row, so those rows carry only
            ' the NVL defaults.
            sSql = sSql & "FROM IPADMISS,PATINSURANCE WHERE IPADMISS.INS_SLNO=PATINSURANCE.INS_SLNO(+)  "
            sSql = sSql & "AND IPADMISS.pt_no=? AND IPADMISS.IPC_MHCODE= ? "
            cmd.Parameters.Add("ptno", OleDbType.VarChar).Value = If(ptno, "")
            cmd.Parameters.Add("mhcode", OleDbType.VarChar).Value = If(mhcode, "")
            ' The date condition is inlined text, not a parameter, so the later "?" marks for
            ' schemecode and ipno stay third and fourth, matching their Add order.
            sSql = sSql & "  and IPADMISS.IPD_DATE <= TO_DATE('" & billdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            If schemecode <> "" Then
                sSql = sSql & "AND IPADMISS.sc_code=?"
                cmd.Parameters.Add("schemecode", OleDbType.VarChar).Value = schemecode
            End If
            If ipno <> "" Then
                sSql = sSql & " AND IPADMISS.ip_no=?"
                cmd.Parameters.Add("ipno", OleDbType.VarChar).Value = ipno
            End If
            sSql = sSql & " order by IPADMISS.IPD_DATE desc"
            cmd.CommandText = sSql
            Using MyDataReader = cmd.ExecuteReader()
                dt.Load(MyDataReader)
            End Using
            GetCoPayDetailsofIPFromPatInsurance = dt

        Catch Exp As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            GetCoPayDetailsofIPFromPatInsurance = Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region

#Region "GetCategoryWiseCopaymentDetails"
    ''' <summary>
    ''' For one insurance serial, expands each category-wise co-pay row through PROGROUP into every
    ''' procedure description in that category's groups. It returns the OP and IP co-pay percentages
    ''' per PD_CODE, sorted by PD_CODE. These are inner joins, so a category with no groups or
    ''' descriptions contributes no rows. If two categories reach the same PD_CODE, that code
    ''' appears more than once. The method returns Nothing on failure.
    ''' </summary>
    Public Function GetCategoryWiseCopaymentDetails(ByVal insslno As String) As DataTable
        Dim dt As New DataTable
        Dim settings As New AppSettings()
        Dim sSql As String = ""
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim oDB As New ClassDbFunctions()
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSql = "  select "
            sSql = sSql & " INS_SLNO , "
            sSql = sSql & " INS_CATEGWISECOPAY.PC_CODE , "
            sSql = sSql & " PRODESCRIPTION.PD_CODE , "
            sSql = sSql & " INS_OPCOPAYPER , "
            sSql = sSql & " INS_IPCOPAYPER  "
            sSql = sSql & "from "
            sSql = sSql & "INS_CATEGWISECOPAY  ,PROGROUP, PRODESCRIPTION "
            sSql = sSql & "where  "
            sSql = sSql & "INS_CATEGWISECOPAY.PC_CODE = PROGROUP.PC_CODE AND "
            sSql = sSql & "PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE AND "
            sSql = sSql & "INS_SLNO = ? "
            cmd.Parameters.Add("insslno", OleDbType.VarChar).Value = If(insslno, "")
            sSql = sSql & "ORDER BY PRODESCRIPTION.PD_CODE  "
            cmd.CommandText = sSql

            Using MyDataReader = cmd.ExecuteReader()
                dt.Load(MyDataReader)
            End Using
            GetCategoryWiseCopaymentDetails = dt
        Catch Exp As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            GetCategoryWiseCopaymentDetails = Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region

#Region "CheckDuplicates for Refund For Services and Medicines"
    ''' <summary>
    ''' Returns the refund request lines for a module serial, procedure code and facility whose
    ''' RFC_CANCEL is 'N'. A non-empty table means an uncancelled request already exists for that
    ''' item; an empty one means none does. Lines whose cancel flag is null are not matched. The
    ''' method returns Nothing on failure.
    ''' </summary>
    Function CheckDuplicateforRefundRequest(ByVal moduleslno As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim settings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim oDB As New ClassDbFunctions()
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            sSql = "   select  RFC_CANCEL,PD_CODE    "
            sSql = sSql & "  from   REFUNDREQDETL      "
            sSql = sSql & "  WHERE     RFC_MODULESLNO= ?  and      "
            cmd.Parameters.Add("moduleslno", OleDbType.VarChar).Value = If(moduleslno, "")
            sSql = sSql & "   PD_CODE= ? and      "
            cmd.Parameters.Add("pdcode", OleDbType.VarChar).Value = If(pdcode, "")
            sSql = sSql & "   MH_CODE= ?    and  "
            cmd.Parameters.Add("mhcode", OleDbType.VarChar).Value = If(mhcode, "")
            sSql = sSql & "   RFC_CANCEL= 'N'      "
            cmd.CommandText = sSql
            Using MyDataReader = cmd.ExecuteReader()
                dt.Load(MyDataReader)
            End Using
            con.Close()
            CheckDuplicateforRefundRequest = dt
        Catch Exp As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            CheckDuplicateforRefundRequest = Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

#Region "ProcedurerefundAmount Providerwise for Save"
    ''' <summary>
    ''' Reads the refund amount already recorded against a bill, receipt or IP advance, selected by
    ''' billtype. "BIL" sums BILLDETL refunds for one procedure on a bill serial, and "OPR" sums
    ''' RECEIPTDETL refunds for one procedure on a receipt serial. "IPA" reads ARN_REFUND from the
    ''' matching IPADVANCE rows without summing or filtering by pdcode. Each row carries the
    ''' billtype as a constant BillType column.
    ''' </summary>
    Function GetProcedurerefundAmountForSave(ByVal bmcslno As String, ByVal billtype As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim settings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim oDB As New ClassDbFunctions()
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' Any billtype other than the three handled leaves CommandText empty, so ExecuteReader
            ' fails and the Catch returns Nothing.
            If billtype = "BIL" Then

                ' A SUM without GROUP BY always returns one row; when no detail lines match,
                ' REFUNDAMT in that row is null rather than zero.
                sSql = "   SELECT 'BIL' BillType,sum(BDN_REFUNDAMT) REFUNDAMT "
                sSql = sSql & "   FROM BILLDETL WHERE "
                sSql = sSql & "   PD_CODE = ? AND "
                cmd.Parameters.Add("pdcode", OleDbType.VarChar).Value = If(pdcode, "")
                sSql = sSql & "   BMC_CANCEL is null  "
                ' The single placeholder binds one value, so this IN list holds exactly one
                ' serial.
                sSql = sSql & "   AND BMC_SLNO IN(?) "
                cmd.Parameters.Add("bmcslno", OleDbType.VarChar).Value = If(bmcslno, "")
                sSql = sSql & "   AND MH_CODE = ?"
                cmd.Parameters.Add("mhcode", OleDbType.VarChar).Value = If(mhcode, "")
                cmd.CommandText = sSql


            ElseIf billtype = "OPR" Then

                ' Same shape as the BIL branch, but on receipt details, with the receipt serial
                ' passed in bmcslno.
                sSql = "   SELECT 'OPR' BillType,sum(RPN_REFUND) REFUNDAMT "
                sSql = sSql & "   FROM RECEIPTDETL WHERE "
                sSql = sSql & "   PD_CODE = ? AND "
                cmd.Parameters.Add("pdcode", OleDbType.VarChar).Value = If(pdcode, "")
                sSql = sSql & "     RPC_CANCEL is null  "
                sSql = sSql & "   AND RPC_SLNO =? "
                cmd.Parameters.Add("bmcslno", OleDbType.VarChar).Value = If(bmcslno, "")
                sSql = sSql & "   AND MH_CODE =?"
                cmd.Parameters.Add("mhcode", OleDbType.VarChar).Value = If(mhcode, "")
                cmd.CommandText = sSql

            ElseIf billtype = "IPA" Then

                ' No aggregate here, so zero rows come back when no uncancelled advance matches,
                ' and one row per match otherwise.
                sSql = "   SELECT 'IPA' BillType,ARN_REFUND REFUNDAMT"
                sSql = sSql & "   FROM IPADVANCE "
                sSql = sSql & "   WHERE "
                sSql = sSql & "   ARC_CANCEL is null  "
                sSql = sSql & "   AND AR_SLNO =? "
                cmd.Parameters.Add("bmcslno", OleDbType.VarChar).Value = If(bmcslno, "")
                sSql = sSql & "   AND IAC_MHCODE =?"
                cmd.Parameters.Add("mhcode", OleDbType.VarChar).Value = If(mhcode, "")
                cmd.CommandText = sSql

            End If

            Using MyDataReader = cmd.ExecuteReader()
                dt.Load(MyDataReader)
            End Using
            con.Close()
            GetProcedurerefundAmountForSave = dt
        Catch Exp As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            GetProcedurerefundAmountForSave = Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

#Region "GetOutlet"
    ''' <summary>
    ''' Returns the outlet description for an outlet code from the first row ExecuteScalar reads.
    ''' The initial "0" is always overwritten when the query succeeds. A DBNull description makes
    ''' CStr throw InvalidCastException, which is logged and rethrown like any database error.
    ''' </summary>
    Public Function GetOutlet(ByVal oucode As String) As String

        Dim settings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim Outletdesc, strlastno As String
        Dim sSql As String = ""
        strlastno = "0"
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSql = " select OUTLET.OUC_DESC from outlet where ou_code=? "
            cmd.Parameters.Add("oucode", OleDbType.VarChar).Value = If(oucode, "")

            cmd.CommandText = sSql
            strlastno = CStr(cmd.ExecuteScalar)
            Outletdesc = strlastno
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
        GetOutlet = Outletdesc
    End Function
#End Region

#Region "Get Linked Patient Based Main PatientNo "

    ''' <summary>
    ''' Returns the patients merged under a main patient number, with a readable relation label and
    ''' name. It also returns four address lines, where null becomes a single space, the mobile
    ''' number, a Male or Female label, and the family doctor. The DOCTOR outer join keeps patients
    ''' who have no doctor, with a null DOC_NAME. Relation or sex codes not listed in the CASE
    ''' expressions give null labels. Errors are rethrown, not turned into Nothing.
    ''' </summary>
    Public Function GetLinkedPatient(ByVal mainptno As String) As DataTable

        Dim settings As New AppSettings
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sSql As String = ""
        Try
            con.ConnectionString = settings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSql = " select PATIENTMERGEDETL.PTC_SUBPTNO , "
            sSql = sSql & "case when PATIENTMERGEDETL.PTC_RELATION ='FT' then 'Father' "
            sSql = sSql & "when  PATIENTMERGEDETL.PTC_RELATION ='UL' then 'Uncle' "
            sSql = sSql & " when PATIENTMERGEDETL.PTC_RELATION ='MT' then 'Mother' "
            sSql = sSql & " when PATIENTMERGEDETL.PTC_RELATION ='UL' then 'Uncle' "
            sSql = sSql & " end as relations , "
            sSql = sSql & " PATIENT.PTC_PTNAME ,nvl(PATIENT.PTC_LOADD1,' ')PTC_LOADD1 ,nvl(PATIENT.PTC_LOADD2,' ')PTC_LOADD2 , "
            sSql = sSql & " nvl(PATIENT.PTC_LOADD3,' ')PTC_LOADD3,nvl(PATIENT.PTC_LOADD4,' ')PTC_LOADD4, "
            sSql = sSql & " PATIENT.PTC_MOBILE,case when PATIENT.PTC_SEX='F' then 'Female' "
            sSql = sSql & "when PATIENT.PTC_SEX='M' then 'Male' "
            sSql = sSql & " end as Gender , PATIENT.DO_CODE ,DOCTOR.DOC_NAME   "
            sSql = sSql & "  from patientmergedetl,patient,doctor "
            sSql = sSql & "where DOCTOR.DO_CODE (+)=PATIENT.DO_CODE  "
            sSql = sSql & "and  PATIENT.PT_NO =PATIENTMERGEDETL.PTC_SUBPTNO   "
            sSql = sSql & "and  PATIENTMERGEDETL.PTC_MAINPTNO =? "
            cmd.Parameters.Add("mainptno", OleDbType.VarChar).Value = If(mainptno, "")
            ' Rows with relation 'SF' are excluded; rows with a null relation are also dropped,
            ' because a null compared with <> is never true.
            sSql = sSql & " and PATIENTMERGEDETL.PTC_RELATION <>'SF' "

            cmd.CommandText = sSql
            dt.Clear()
            Using MyDataReader = cmd.ExecuteReader()
                dt.Load(MyDataReader)
            End Using
            con.Close()
            GetLinkedPatient = dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

#End Region


#Region "Cylaza Origin Module Methods"

#Region " INPATIENT BILL REGISTER "


#End Region

#End Region

End Class
