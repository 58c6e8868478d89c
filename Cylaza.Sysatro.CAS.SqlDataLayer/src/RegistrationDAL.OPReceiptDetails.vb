' Reads outpatient receipt and visit data from an Oracle-style database over OLE DB and returns it
' as DataTables. Each public function opens its own connection from the AppSettings connection
' string, builds the SQL text and binds values to positional "?" placeholders. It then loads the
' whole reader into a new DataTable and disposes the command and connection in Finally. The two
' receipt queries pick their driving key the same way: a non-empty visit serial number filters by
' visit, otherwise the receipt serial number is used. Any failure is logged through AppSettings
' with the current request URL and rethrown, wrapped in an exception whose message is "Failed ".
' No state is kept between calls, so the functions can be called in any order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.TransferObjects
Imports Cylaza.Sysatro.CAS.Core.Constants
Imports System.Web
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Data.SqlClient
Partial Public Class RegistrationDAL
    ''' <summary>
    ''' Returns one row per distinct combination of receipt header, receipt line, visit and doctor
    ''' data, for a single receipt or a single visit. A non-empty vscslno wins and rpcslno is then
    ''' not bound at all. For example, vscslno "V1" with rpcslno "R9" filters only on visit V1. An
    ''' empty or Nothing vscslno falls back to the receipt serial number. A key that matches nothing
    ''' gives a table with the columns but no rows.
    ''' </summary>
    Public Function OPReceiptDetail(ByVal rpcslno As String, ByVal ptno As String, ByVal vscslno As String) As DataTable
        ' This one AppSettings instance supplies both the connection string and the log writer
        ' used in Catch.
        Dim objSettings As New AppSettings
        Dim muOLEDBConnection As New OleDbConnection
        Dim muCommand As New OleDbCommand
        Dim oUserGroupDtls As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim strsql As String = ""
        ' Opening the connection, running the query and loading the table all sit inside the Try.
        ' A bad connection string, a SQL error or an unknown column therefore all reach the same
        ' logging Catch.
        Try
            muOLEDBConnection.ConnectionString = objSettings.GetConnectionString
            muOLEDBConnection.Open()
            muCommand.Connection = muOLEDBConnection

            ' DISTINCT only removes rows that are identical in every selected column. Rows that
            ' differ in any detail column stay separate, so a receipt with three different lines
            ' yields three rows with the header columns repeated.
            strsql = " SELECT distinct RECEIPTMAST.RP_NO, "
            strsql = strsql + "        VISITMAST.PT_NO , "
            strsql = strsql + "       RECEIPTMAST.RPD_DATE, "
            strsql = strsql + "       RECEIPTMAST.RPC_SLNO, "
            strsql = strsql + "       VISITDETL.DO_CODE  , "
            strsql = strsql + "       RECEIPTMAST.RPC_CACR, "
            ' An unqualified name like this must exist in exactly one table of the FROM list.
            ' Adding a table that has a column of the same name makes Oracle reject the statement
            ' as ambiguous.
            strsql = strsql + "       RPC_ENT, "
            strsql = strsql + "       RECEIPTMAST.CN_CODE, "
            strsql = strsql + "       RECEIPTMAST.PT_NO patientno, "
            strsql = strsql + "       PTC_NAME, "
            strsql = strsql + "       RECEIPTMAST.CU_CODE, "
            ' NVL to 0 keeps the amounts numeric even when the receipt side of the outer join is
            ' missing. In that case every RECEIPTMAST column would otherwise be null.
            strsql = strsql + "       NVL (RECEIPTMAST.RPN_GROAMT, 0) AS togrossamt, "
            strsql = strsql + "       NVL (RECEIPTMAST.RPN_DISAMT, 0) AS totdiscamt, "
            strsql = strsql + "       NVL (RECEIPTMAST.RPN_NETAMT, 0) AS totnetamount, "
            strsql = strsql + "       NVL (RECEIPTMAST.RPN_REFUND, 0) AS totrefund, "
            strsql = strsql + "       NVL (RPN_COLLECTED, 0) AS totcollected, "
            strsql = strsql + "       NVL (RPN_ADJPAID, 0) AS totadjpaid, "
            strsql = strsql + "       NVL (RPN_ADJRECV, 0) totadjreceived, "
            strsql = strsql + "       NVL (RPN_BALANCE, 0) AS balance, "
            strsql = strsql + "       NVL (RPN_OUTSTAND, 0) AS totoutstanding, "
            strsql = strsql + "       RECEIPTMAST.US_CODE uscode, "
            strsql = strsql + "       RECEIPTMAST.RPC_CANCEL, "
            strsql = strsql + "       RECEIPTMAST.BL_CODE, "
            strsql = strsql + "       RECEIPTMAST.RPC_PATIENT, "
            strsql = strsql + "       RPC_FINYEAR, "
            strsql = strsql + "       RPC_TYPE, "
            strsql = strsql + "       RPC_COLLPRINT, "
            strsql = strsql + "       RPC_CASHTYPE, "
            strsql = strsql + "       RPC_NAME, "
            strsql = strsql + "       RPC_ACCNO, "
            strsql = strsql + "       RPD_CHQDATE, "
            strsql = strsql + "       RPC_NO, "
            strsql = strsql + "       RECEIPTMAST.VSC_SLNO, "
            strsql = strsql + "       RECEIPTMAST.SA_CODE, "
            strsql = strsql + "       RECEIPTMAST.INS_SLNO, "
            strsql = strsql + "       RECEIPTMAST.SC_CODE, "
            strsql = strsql + "       NVL (RPN_TOTDEDUCT, 0) AS TOTDEDUCT, "
            strsql = strsql + "       NVL (RPN_TOTCOPAYMENT, 0) AS RPN_TOTCOPAYMENT, "
            strsql = strsql + "       NVL (RPN_PTPAYABLE, 0) AS RPN_PTPAYABLE, "
            strsql = strsql + "       NVL (RPN_CREDIT, 0) AS RPN_CREDIT, "
            strsql = strsql + "       NVL (RPN_CASH, 0) AS RPN_CASH, "
            strsql = strsql + "       NVL (RPN_CHEQUE, 0) AS RPN_CHEQUE, "
            strsql = strsql + "       NVL (RPN_CARD, 0) AS RPN_CARD, "
            strsql = strsql + "       RPC_EMPCODE, "
            strsql = strsql + "       RECEIPTMAST.CMT_CODE, "
            strsql = strsql + "       RPC_CARDNO, "
            strsql = strsql + "       RPC_CARDNAME, "
            strsql = strsql + "       RPD_EXPDATE, "
            strsql = strsql + "       RECEIPTMAST.MH_CODE, "
            strsql = strsql + "       RPC_MACHINE, "
            strsql = strsql + "       RPC_OSUSER, "
            strsql = strsql + "       RPC_MODULE, "
            strsql = strsql + "       RPC_INHOUSE, "
            strsql = strsql + "       RPC_OPDCODE, "
            strsql = strsql + "       RPC_CARDAPPCODE, "
            strsql = strsql + "       RPC_CCAUTHCODE, "
            strsql = strsql + "       NVL (RPN_COLLEDCASH, 0) AS RPN_COLLEDCASH, "
            strsql = strsql + "       NVL (RPN_BALANCECASHRETURN, 0) AS RPN_BALANCECASHRETURN, "
            strsql = strsql + "       RPC_CANREMARKS, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPC_CNT, 0) AS RPC_CNT, "
            strsql = strsql + "       RECEIPTDETL.RPC_CODE, "
            strsql = strsql + "       RECEIPTDETL.DO_CODE, "
            strsql = strsql + "       RECEIPTDETL.PD_CODE, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_GROAMT, 0) AS RPN_GROAMT, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_DISPER, 0) AS RPN_DISPER, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_DISAMT, 0) AS RPN_DISAMT, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_NETAMT, 0) AS RPN_NETAMT, "
            strsql = strsql + "       RECEIPTDETL.pt_no, "
            strsql = strsql + "       RECEIPTDETL.DA_CODE, "
            strsql = strsql + "       RECEIPTDETL.DC_CODE, "
            ' A detail line with no scheme flag reads as 'N', so consumers can test the flag
            ' without a null check.
            strsql = strsql + "       nvl(RECEIPTDETL.RPC_SCHEME,'N')RPC_SCHEME, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_DEDUCT, 0) AS RPN_DEDUCT, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_COPAYMENT, 0) AS RPN_COPAYMENT, "
            strsql = strsql + "       RECEIPTDETL.MH_CODE, "
            strsql = strsql + "       DOCTOR.DOC_NAME, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_REFUND, 0) AS RPN_REFUND, "
            strsql = strsql + "       RECEIPTDETL.RPC_CANCEL, "
            strsql = strsql + "       DOCTOR.DOC_NAME, "
            strsql = strsql + "       RECEIPTMAST.RPN_CARD, "
            strsql = strsql + "       NVL (RECEIPTDETL.OPN_DEDUCTPER, 0) AS OPN_DEDUCTPER, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_COPAYMENTPER, 0) AS RPN_COPAYMENTPER, "
            strsql = strsql + "       RECEIPTDETL.MH_CODE, "
            strsql = strsql + "       CSESSION.CSC_DESC, "
            strsql = strsql + "       CSESSION.CS_CODE, "
            strsql = strsql + "       visitdetl.VSC_ROOMCODE, "
            strsql = strsql + "       visitdetl.VSC_ECCODE, "
            strsql = strsql + "       visitdetl.VSC_ECCODE_START, "
            strsql = strsql + "       CONSULTINGROOMMASTER.CRC_DESC, "
            strsql = strsql + "       visitdetl.VSN_TOKEN, "
            strsql = strsql + "       visitmast.EMERGENCY_VISIT, "
            strsql = strsql + "       visitmast.VS_NO, "
            strsql = strsql + "       visitmast.VSD_DATE AS VSD_DATE, "
            strsql = strsql + "       visitmast.VSC_SLNO VisitmastSlNo, "
            strsql = strsql + "       visitmast.VSC_SLNOUNIQ, "
            strsql = strsql + "       visitmast.VSC_TYPE, "
            strsql = strsql + "       visitmast.VSC_MLC, "
            strsql = strsql + "       VISITDETL.VSD_APPTIME, "
            strsql = strsql + "       DEPARTMENT.DP_CODE, "
            strsql = strsql + "       DEPARTMENT.DPC_DESC, "
            strsql = strsql + "       DOCTOR.SP_CODE, "
            strsql = strsql + "       NVL (COMPLIMENTARYTYPE.CMT_DESC,'') CMT_DESC ,nvl(CUSTOMER.CUC_NAME ,'')CUC_NAME,nvl(SCHEMEMAST.SCC_DESC ,'')SCC_DESC, VISITMAST.PTC_MRDSERNO,  "
            strsql = strsql + "  VISITMAST.VSC_ENT,RECEIPTMAST.RPC_COLLCNCODE ,  RECEIPTMAST.RPC_COLLUSCODE,  "
            strsql = strsql + "  Rpn_Cash,Rpn_Card,Rpn_Cheque,Rpc_Banktranstype,Bp_Code,Rpc_No, "
            strsql = strsql + "  Rpd_ChqDate,Rpc_AccNo,Rpc_Name,Rpc_CardNo,Rpc_CardName,Rpd_Expdate,Rpc_CcAuthCode,"
            strsql = strsql + "  Bkc_Code,Sw_Code,Rpc_swbkcode,"
            ' This correlated subquery returns null when no MLCTYPE row has the visit's
            ' VSC_MLCODE. It fails at run time if more than one row shares that ML_CODE.
            strsql = strsql + "  VSC_MLCODE,(SELECT MLC_DESC FROM MLCTYPE WHERE ML_CODE = VISITMAST.VSC_MLCODE) MLC_DESC,visitdetl.vsc_fees, "
            ' VSC_TAXREQ defaults to 'Y' when unset, unlike the scheme flag above, which defaults
            ' to 'N'.
            strsql = strsql + "  NVL(VISITDETL.VSC_TAXREQ,'Y') VSC_TAXREQ, "
            strsql = strsql + "  nvl(RECEIPTMAST.RPN_TOTTAX,0) MASTTOTTAX, "
            strsql = strsql + "  nvl(RECEIPTMAST.RPN_TOTTAXCH,0) MASTTOTTAXCH, "
            strsql = strsql + "  nvl(RECEIPTMAST.RPN_TOTTAXCR,0) MASTTOTTAXCR, "
            strsql = strsql + "  RECEIPTMAST.RPC_TAXONNET , "
            strsql = strsql + "  nvl(RECEIPTDETL.RPC_TAXCODE,'') DETLTAXCODE, "
            ' The same scalar-subquery rule as MLC_DESC applies: there must be at most one TAX row
            ' per TX_CODE, and the description is null when the line has no tax code.
            strsql = strsql + "  (SELECT TAX.TXC_DESC FROM TAX WHERE TAX.TX_CODE=RECEIPTDETL.RPC_TAXCODE "
            strsql = strsql + "  ) DETLTXC_DESC, "
            strsql = strsql + "  nvl(RECEIPTDETL.RPN_TAXPER,0) DETLTAXPER, "
            strsql = strsql + "  nvl(RECEIPTDETL.RPN_TAXSPLITPER,0) DETLTAXSPLITPER, "
            strsql = strsql + "  nvl(RECEIPTDETL.RPN_TOTTAX,0) DETLTOTTAX, "
            strsql = strsql + "  nvl(RECEIPTDETL.RPN_TOTTAXCH,0) DETLTOTTAXCH, "
            strsql = strsql + "  nvl(RECEIPTDETL.RPN_TOTTAXCR,0) DETLTOTTAXCR ,"
            ' Aliasing the visit's RPC_CACR as PAYMENTTYPE keeps it apart from
            ' RECEIPTMAST.RPC_CACR, which is selected earlier under its own name.
            strsql = strsql + "  VISITDETL.RPC_CACR as PAYMENTTYPE, "
            strsql = strsql + "  nvl(VISITDETL.VSC_CONFEE_RENEWED,'N') VSC_CONFEE_RENEWED , visitmast.VSC_USERREMARKS,RECEIPTMAST.RPC_USERREMARKS , VISITMAST.VSC_WHOBROUGHT, "
            strsql = strsql + "  VISITMAST.VSC_MLC , VISITDETL.VSC_TRIAGE,Visitdetl.BK_SLNO, "
            strsql = strsql + "       NVL (RECEIPTMAST.rpn_advamount, 0) AS Advance ,Rpc_swbkcode  "
            ' This is a comma join, so every relationship is written in the WHERE clause below. A
            ' table added here without a join condition would multiply the row count by that
            ' table's size.
            strsql = strsql + "  FROM RECEIPTMAST, "
            strsql = strsql + "       RECEIPTDETL, "
            strsql = strsql + "       DOCTOR, "
            strsql = strsql + "       opcounter, "
            strsql = strsql + "       users, "
            strsql = strsql + "       CSESSION, "
            strsql = strsql + "       visitmast, "
            strsql = strsql + "       visitdetl, "
            strsql = strsql + "       CONSULTINGROOMMASTER, "
            strsql = strsql + "       department, "
            strsql = strsql + "       speciality, "
            strsql = strsql + "       complimentarytype, customer,schememast "
            ' The (+) marks the optional side of each outer join. A receipt keeps its row even
            ' when its user, counter, complimentary type, customer or scheme code has no match.
            strsql = strsql + "  WHERE  users.us_code(+) = receiptmast.us_code "
            strsql = strsql + "       AND opcounter.cn_code(+) = receiptmast.cn_code "
            strsql = strsql + "       AND COMPLIMENTARYTYPE.CMT_CODE(+) = RECEIPTMAST.CMT_CODE "
            strsql = strsql + "       AND CUSTOMER.CU_CODE(+) = RECEIPTMAST.CU_CODE "
            strsql = strsql + "       AND SCHEMEMAST.SC_CODE(+) = RECEIPTMAST.SC_CODE "
            strsql = strsql + "      AND  RECEIPTDETL.RPC_SLNO(+)=RECEIPTMAST.RPC_SLNO  "
            ' The department is reached through the speciality, and the speciality through the
            ' visit doctor. DPC_DESC is therefore null whenever any link from doctor to speciality
            ' to department is missing.
            strsql = strsql + "        AND DEPARTMENT.DP_CODE(+) = SPECIALITY.DP_CODE "
            strsql = strsql + "         AND SPECIALITY.SP_CODE(+) = DOCTOR.SP_CODE "
            strsql = strsql + "            AND CSESSION.CS_CODE(+) = visitdetl.CS_CODE "
            strsql = strsql + "      AND  DOCTOR.DO_CODE(+)= visitdetl.do_code  "
            strsql = strsql + "       AND CONSULTINGROOMMASTER.CRC_CODE(+) = VISITDETL.VSC_ROOMCODE "
            ' Visit detail rows are optional, so a visit without detail rows still returns its
            ' master columns.
            strsql = strsql + "        AND visitdetl.vsc_slno(+)  = visitmast.vsc_slno "
            ' This test alone decides which table drives the query. VB string comparison treats
            ' Nothing as an empty string, so a Nothing vscslno takes the Else branch instead of
            ' throwing.
            If vscslno <> "" Then
                ' Here the visit drives and the receipt is optional. A visit with no receipt still
                ' comes back, with its NVL'd amounts as 0.
                strsql = strsql + " AND receiptmast.rpc_slno(+)= visitmast.rpc_slno "
                strsql = strsql + "   AND visitmast.vsc_slno=? "
                ' OLE DB binds "?" placeholders by position, not by name. Every placeholder added
                ' to the SQL text needs a matching AddWithValue, in the same order as the
                ' placeholders appear.
                muCommand.Parameters.AddWithValue("?", vscslno)
            Else
                ' In this branch the receipt drives and the visit is optional. A receipt with no
                ' linked visit still returns its header and detail rows.
                strsql = strsql + "         AND  visitmast.rpc_slno(+)=receiptmast.rpc_slno "
                strsql = strsql + "       AND RECEIPTMAST.RPC_SLNO = ? "
                ' A Nothing receipt number is bound as an empty string.
                muCommand.Parameters.AddWithValue("?", If(rpcslno, ""))
            End If

            muCommand.CommandText = strsql
            ' Load builds the columns from the reader's schema and reads every row. The Using
            ' closes the reader before the connection is closed below.
            Using rdrProvider = muCommand.ExecuteReader()
                dt.Load(rdrProvider)
            End Using

            muOLEDBConnection.Close()
            Return dt
        Catch ex As Exception
            ' Building the log line reads HttpContext.Current.Request, so this method expects to
            ' run inside a web request.
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers see only the generic "Failed " message. The database error is kept as the
            ' InnerException.
            Throw New Exception("Failed ", ex)
        Finally
            ' Finally runs on both the return path and the rethrow, so the connection is disposed
            ' even when the query fails.
            muCommand.Dispose()
            muOLEDBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns receipt and visit data for one receipt or visit, keyed exactly as in
    ''' OPReceiptDetail. The column set differs: there is no DISTINCT, it adds visit-detail fields
    ''' and the scheme name, and it has a Name column whose content depends on a payroll setting.
    ''' Two statements run on the same connection and command: the setting lookup first, then the
    ''' main query.
    ''' </summary>
    Public Function OPReceiptMastDetail(ByVal rpcslno As String, ByVal vscslno As String) As DataTable
        Dim objSettings As New AppSettings
        Dim muOLEDBConnection As New OleDbConnection
        Dim muCommand As New OleDbCommand
        Dim dt As New DataTable
        ' Starts as "N" and is overwritten by the scalar lookup below.
        Dim strPayroll As String = "N"
        Dim strsql As String = ""
        Try
            muOLEDBConnection.ConnectionString = objSettings.GetConnectionString
            muOLEDBConnection.Open()
            muCommand.Connection = muOLEDBConnection
            ' NVL turns an unset OPC_PAYROLL into 'N' for the MH_CODE being looked up.
            strsql = " select nvl(OPC_PAYROLL,'N') " & _
           "OPC_PAYROLL from vw_opparam where  MH_CODE=?"
            muCommand.CommandText = strsql
            ' The MH_CODE value comes from the web session key "HoCode", so this method depends on
            ' session state. A missing key is bound as an empty string.
            muCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            ' ExecuteScalar returns the first column of the first row. With no matching vw_opparam
            ' row it returns Nothing, and the comparison below treats that as not "Y".
            strPayroll = muCommand.ExecuteScalar()
            ' The command is reused, so this Clear is required. Without it, the HoCode value would
            ' stay bound as the first positional parameter of the main query, and the receipt or
            ' visit key would fall into a second slot that has no placeholder.
            muCommand.Parameters.Clear()

            ' With no DISTINCT, every receipt line and every visit detail row it joins to produces
            ' its own row.
            strsql = " SELECT RECEIPTMAST.RPC_USERREMARKS, "
            strsql = strsql + "       RECEIPTMAST.RP_NO, "
            ' The patient number falls back to the visit. When RECEIPTMAST.PT_NO is null, for
            ' example for a visit with no receipt in the visit branch, pt_no is taken from
            ' VISITMAST.
            strsql = strsql + "       Nvl(RECEIPTMAST.PT_NO,VISITMAST.PT_NO) pt_no, "
            strsql = strsql + "       RECEIPTMAST.RPD_DATE, "
            strsql = strsql + "       RECEIPTMAST.RPC_SLNO, "
            strsql = strsql + "       visitdetl.do_code, "
            strsql = strsql + "       RECEIPTMAST.RPC_CACR, "
            strsql = strsql + "       RPC_ENT, "
            strsql = strsql + "       RECEIPTMAST.CN_CODE, "
            strsql = strsql + "       RECEIPTMAST.PT_NO patientno, "
            strsql = strsql + "       PTC_NAME, "
            strsql = strsql + "       CU_CODE, "
            strsql = strsql + "       NVL (RECEIPTMAST.RPN_GROAMT, 0) AS togrossamt, "
            strsql = strsql + "       NVL (RECEIPTMAST.RPN_DISAMT, 0) AS totdiscamt, "
            strsql = strsql + "       NVL (RECEIPTMAST.RPN_NETAMT, 0) AS totnetamount, "
            strsql = strsql + "       NVL (RECEIPTMAST.RPN_REFUND, 0) AS totrefund, "
            strsql = strsql + "       NVL (RPN_COLLECTED, 0) AS totcollected, "
            strsql = strsql + "       NVL (RPN_ADJPAID, 0) AS totadjpaid, "
            strsql = strsql + "       NVL (RPN_ADJRECV, 0) totadjreceived, "
            strsql = strsql + "       NVL (RPN_BALANCE, 0) AS balance, "
            strsql = strsql + "       NVL (RPN_OUTSTAND, 0) AS totoutstanding, "
            strsql = strsql + "       RECEIPTMAST.US_CODE uscode, "
            strsql = strsql + "       RECEIPTMAST.RPC_CANCEL, "
            strsql = strsql + "       RECEIPTMAST.BL_CODE, "
            strsql = strsql + "       RECEIPTMAST.RPC_PATIENT, "
            strsql = strsql + "       RPC_FINYEAR, "
            strsql = strsql + "       RPC_TYPE, "
            strsql = strsql + "       RPC_COLLPRINT, "
            strsql = strsql + "       RPC_CASHTYPE, "
            strsql = strsql + "       RPC_NAME, "
            strsql = strsql + "       RPC_ACCNO, "
            strsql = strsql + "       RPD_CHQDATE, "
            strsql = strsql + "       RPC_NO, "
            strsql = strsql + "       RECEIPTMAST.VSC_SLNO, "
            strsql = strsql + "       RECEIPTMAST.SA_CODE, "
            strsql = strsql + "       RECEIPTMAST.INS_SLNO, "
            strsql = strsql + "       RECEIPTMAST.SC_CODE, "
            strsql = strsql + "       NVL (RPN_TOTDEDUCT, 0) AS TOTDEDUCT, "
            strsql = strsql + "       NVL (RPN_TOTCOPAYMENT, 0) AS RPN_TOTCOPAYMENT, "
            strsql = strsql + "       NVL (RPN_PTPAYABLE, 0) AS RPN_PTPAYABLE, "
            strsql = strsql + "       NVL (RPN_CREDIT, 0) AS RPN_CREDIT, "
            strsql = strsql + "       NVL (RPN_CASH, 0) AS RPN_CASH, "
            strsql = strsql + "       NVL (RPN_CHEQUE, 0) AS RPN_CHEQUE, "
            strsql = strsql + "       NVL (RPN_CARD, 0) AS RPN_CARD, "
            strsql = strsql + "       RPC_EMPCODE, "
            strsql = strsql + "       CMT_CODE, "
            strsql = strsql + "       RPC_CARDNO, "
            strsql = strsql + "       RPC_CARDNAME, "
            strsql = strsql + "       RPD_EXPDATE, "
            ' MH_CODE uses the same fallback: the receipt's value first, then the visit's value
            ' when the receipt side is null.
            strsql = strsql + "       NVL(RECEIPTMAST.MH_CODE,VISITMAST.MH_CODE) MH_CODE, "
            strsql = strsql + "       RPC_MACHINE, "
            strsql = strsql + "       RPC_OSUSER, "
            strsql = strsql + "       RPC_MODULE, "
            strsql = strsql + "       RPC_INHOUSE, "
            strsql = strsql + "       RPC_OPDCODE, "
            strsql = strsql + "       RPC_CARDAPPCODE, "
            strsql = strsql + "       RPC_CCAUTHCODE, "
            strsql = strsql + "       NVL (RPN_COLLEDCASH, 0) AS RPN_COLLEDCASH, "
            strsql = strsql + "       NVL (RPN_BALANCECASHRETURN, 0) AS RPN_BALANCECASHRETURN, "
            strsql = strsql + "       RPC_CANREMARKS, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPC_CNT, 0) AS RPC_CNT, "
            strsql = strsql + "       RECEIPTDETL.RPC_CODE, "
            strsql = strsql + "       visitdetl.do_code, "
            strsql = strsql + "       RECEIPTDETL.PD_CODE, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_GROAMT, 0) AS RPN_GROAMT, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_DISPER, 0) AS RPN_DISPER, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_DISAMT, 0) AS RPN_DISAMT, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_NETAMT, 0) AS RPN_NETAMT, "
            strsql = strsql + "       RECEIPTMAST.RPN_CARD, "
            strsql = strsql + "       RECEIPTDETL.DA_CODE, "
            strsql = strsql + "       RECEIPTDETL.DC_CODE, "
            strsql = strsql + "       RECEIPTDETL.RPC_SCHEME, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_DEDUCT, 0) AS RPN_DEDUCT, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_COPAYMENT, 0) AS RPN_COPAYMENT, "
            strsql = strsql + "       RECEIPTDETL.MH_CODE, "
            strsql = strsql + "       DOCTOR.DOC_NAME, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_REFUND, 0) AS RPN_REFUND, "
            strsql = strsql + "       RECEIPTDETL.RPC_CANCEL, "
            strsql = strsql + "       DOCTOR.DOC_NAME, "
            strsql = strsql + "       NVL (RECEIPTDETL.OPN_DEDUCTPER, 0) AS OPN_DEDUCTPER, "
            strsql = strsql + "       NVL (RECEIPTDETL.RPN_COPAYMENTPER, 0) AS RPN_COPAYMENTPER, "
            strsql = strsql + "       RECEIPTDETL.MH_CODE, "
            strsql = strsql + "       CSESSION.CSC_DESC, "
            strsql = strsql + "       CSESSION.CS_CODE, "
            strsql = strsql + "       visitdetl.VSC_ROOMCODE, "
            strsql = strsql + "          NVL (CONSULTINGROOMMASTER.CRC_DESC,'') CRC_DESC , "
            strsql = strsql + "       visitdetl.VSN_TOKEN, "
            strsql = strsql + "       visitmast.EMERGENCY_VISIT, "
            strsql = strsql + "       visitmast.VSC_USERREMARKS, "
            strsql = strsql + "       visitmast.VS_NO, "
            strsql = strsql + "       visitmast.VSD_DATE, "
            strsql = strsql + "       visitmast.VSC_SLNO VisitmastSlNo, "
            strsql = strsql + "       visitmast.VSC_SLNOUNIQ, "
            strsql = strsql + "       visitmast.VSC_TYPE, "
            strsql = strsql + "       visitmast.VSC_MLC, "
            strsql = strsql + "       visitdetl.DOC_CONTYPE, "
            strsql = strsql + "       visitdetl.VSC_IND, "
            strsql = strsql + "       visitdetl.VSN_ORDER, "
            strsql = strsql + "       visitdetl.VSC_ADVBKFEE, "
            strsql = strsql + "       visitdetl.VSC_ENTRY, "
            strsql = strsql + "       visitdetl.VSC_FIRST, "
            strsql = strsql + "       visitdetl.PRIORITY, "
            strsql = strsql + "       visitdetl.VSD_APPTIME, "
            strsql = strsql + "       visitdetl.PTC_STANDBY, "
            strsql = strsql + "       visitdetl.VSD_TOAPPTIME, "
            strsql = strsql + "       visitdetl.VSC_CONFEE_RENEWED, "
            strsql = strsql + "       visitdetl.BK_SLNO, "
            strsql = strsql + "       visitdetl.VSC_ROOMCODE, "
            strsql = strsql + "       visitmast.VSC_PATIENT, "
            strsql = strsql + "       visitdetl.do_code, "
            ' Aliased as SCHEMENAME here, whereas OPReceiptDetail returns the same description as
            ' SCC_DESC.
            strsql = strsql + "       SCHEMEMAST.SCC_DESC SCHEMENAME, "
            strsql = strsql + "       Receiptmast.Rpc_Staffcredit,Receiptmast.Rpc_Empcode,"
            ' The employee lookup is added only when the setting is "Y". It compares trimmed
            ' codes, so "E01 " matches "E01". It yields null when no employee row matches and
            ' fails if more than one row matches.
            If strPayroll = "Y" Then
                strsql = strsql + "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Receiptmast.Rpc_Empcode)) Name, "
            Else
                ' The empty Name column keeps the column list identical in both cases, so callers
                ' can always read "Name" without checking the setting.
                strsql = strsql + "'' Name, "
            End If
            strsql = strsql + "       Receiptmast.Rpc_Custapprovalno,Rpd_Custapprovaldt,   "
            strsql = strsql + "  VSC_MLCODE,(SELECT MLC_DESC FROM MLCTYPE WHERE ML_CODE = VISITMAST.VSC_MLCODE) MLC_DESC "
            strsql = strsql + "  FROM RECEIPTMAST, "
            strsql = strsql + "       RECEIPTDETL, "
            strsql = strsql + "       DOCTOR, "
            strsql = strsql + "       opcounter, "
            strsql = strsql + "       users, "
            strsql = strsql + "       CSESSION, "
            strsql = strsql + "       visitmast, "
            strsql = strsql + "       visitdetl, "
            strsql = strsql + "       CONSULTINGROOMMASTER, "
            strsql = strsql + "       SCHEMEMAST "
            ' Unlike OPReceiptDetail, this statement has no customer, complimentary-type,
            ' department or speciality joins. CU_CODE and CMT_CODE therefore come back as bare
            ' codes without descriptions.
            strsql = strsql + " WHERE      RECEIPTDETL.RPC_SLNO(+)=RECEIPTMAST.RPC_SLNO "
            strsql = strsql + "     AND visitdetl.vsc_slno(+) = visitmast.vsc_slno "
            strsql = strsql + "       AND DOCTOR.DO_CODE(+) = visitdetl.do_code "
            strsql = strsql + "       AND CSESSION.CS_CODE(+) = visitdetl.CS_CODE "
            strsql = strsql + "       AND users.us_code(+) = receiptmast.us_code "
            strsql = strsql + "       AND opcounter.cn_code(+) = receiptmast.cn_code "
            strsql = strsql + "       AND CONSULTINGROOMMASTER.CRC_CODE(+) = VISITDETL.VSC_ROOMCODE "
            strsql = strsql + "       AND SCHEMEMAST.SC_CODE(+) = RECEIPTMAST.SC_CODE "
            ' The driving key is chosen as in OPReceiptDetail. A non-empty visit serial number
            ' filters by visit with the receipt optional; otherwise the receipt serial number
            ' filters with the visit optional.
            If vscslno <> "" Then
                strsql = strsql + " AND receiptmast.rpc_slno(+)= visitmast.rpc_slno "
                strsql = strsql + "   AND visitmast.vsc_slno=? "
                ' After the Clear above, this is again the only parameter, matching the single "?"
                ' in the SQL text.
                muCommand.Parameters.AddWithValue("?", vscslno)
            Else
                strsql = strsql + "         AND  visitmast.rpc_slno(+)=receiptmast.rpc_slno "
                strsql = strsql + "       AND RECEIPTMAST.RPC_SLNO = ? "
                muCommand.Parameters.AddWithValue("?", If(rpcslno, ""))
            End If

            muCommand.CommandText = strsql
            dt.Clear()
            Using rdrProvider = muCommand.ExecuteReader()
                dt.Load(rdrProvider)
            End Using
            muOLEDBConnection.Close()
            Return dt
        Catch ex As Exception
            ' The log line here also reads the current request's URL, as in the other methods.
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            muCommand.Dispose()
            muOLEDBConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the doctor codes recorded in VISIT_DOCTORS for one visit and one DOC_MHCODE value.
    ''' vsc_slno is compared with VSC_SLNOUNIQ, which the receipt queries also return, not with
    ''' VSC_SLNO. An unmatched pair gives an empty table with the two columns.
    ''' </summary>
    Public Function GetVisitDoctors(ByVal vsc_slno As String, ByVal mhcode As String) As DataTable
        Dim objSettings As New AppSettings
        Dim muCommand As New OleDbCommand
        Dim muOLEDBConnection As New OleDbConnection
        Dim strsql As String = ""
        Dim dt As New DataTable
        Try
            muOLEDBConnection.ConnectionString = objSettings.GetConnectionString
            muOLEDBConnection.Open()
            muCommand.Connection = muOLEDBConnection
            strsql = " select VISIT_DOCTORS.DO_CODE, VISIT_DOCTORS.VSC_SLNOUNIQ"
            strsql = strsql & " FROM  VISIT_DOCTORS WHERE"
            ' The first placeholder is DOC_MHCODE and the second is VSC_SLNOUNIQ. The AddWithValue
            ' calls below must follow that order.
            strsql = strsql & " DOC_MHCODE=? AND VISIT_DOCTORS.VSC_SLNOUNIQ=?"
            ' Parameters are bound by position, so swapping these two lines would silently swap
            ' the two filters. Nothing for either argument is bound as an empty string.
            muCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            muCommand.Parameters.AddWithValue("?", If(vsc_slno, ""))
            muCommand.CommandText = strsql
            Using rdrVisitDoctors = muCommand.ExecuteReader()
                dt.Load(rdrVisitDoctors)
            End Using

            ' The connection is not closed here; the Dispose in Finally releases it after the
            ' table has been loaded.
            Return dt
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            muCommand.Dispose()
            muOLEDBConnection.Dispose()
        End Try
    End Function
End Class
