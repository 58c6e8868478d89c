' Reads a patient's insurance data from an Oracle database over OleDb and returns it as DataTables
' for the CRM layer. LoadInsuranceApproval creates its own connection and command, joins bill
' master, bill detail and package billing rows to a derived set of the patient's package bills,
' and on failure logs the error and returns Nothing. GetPatientInsuranceInormation instead uses
' the class-level _sqlCon, _OleDbCommand and _appSetting, returns the patient's unexpired policies
' with their lookup names, and rethrows after logging. Both methods dispose their command and
' connection in Finally, whether they succeed or fail.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web


Partial Public Class CrmDAL


#Region "Insurance approval status"
    ''' <summary>
    ''' Method for Loading Insurance Approval Status
    ''' </summary>
    Public Function LoadInsuranceApproval(Optional ByVal PTNO As String = "", Optional ByVal MHCode As String = "") As DataTable
        ' This local _appSetting hides the class-level member of the same name, so this method
        ' reads its connection string and writes its log through a fresh AppSettings instance.
        Dim _appSetting As New AppSettings
        Dim SQLcon As New OleDbConnection
        Dim OleDbCommand As New OleDbCommand
        Dim datatable As New DataTable
        Dim DynSQL As String = ""
        Try

            SQLcon.ConnectionString = _appSetting.GetConnectionString()
            SQLcon.Open()
            OleDbCommand.Connection = SQLcon
            ' The derived table MSTDAT gathers bills that carry a package code for the given
            ' patient and MH code. The outer query then keeps only bill and package-billing rows
            ' tied to those bills, matching on bill number, package code and detail count.
            DynSQL = DynSQL & "SELECT BILLDETL.PD_CODE,BILLDETL.PKC_STATUS APPRVALBILLSTAT,   "
            DynSQL = DynSQL & "     PACKAGEBILLINGDETAILS.PKC_STATUS APPRVLPKGSTATUS,"
            DynSQL = DynSQL & "      PACKAGEBILLINGDETAILS.PKD_APPROVEDDT ApprDate,  "
            DynSQL = DynSQL & "    PRODESCRIPTION.PDC_DESC,MSTDAT.BILLDATE,MSTDAT.PKCODE,MSTDAT.PKGDESC   "
            DynSQL = DynSQL & " FROM BILLMAST, BILLDETL, PACKAGEBILLINGDETAILS, PRODESCRIPTION, "
            DynSQL = DynSQL & " (SELECT PACKAGEMASTER.PK_CODE PKCODE, PACKAGEMASTER.PKC_DESC PKGDESC,BILLMAST.BMC_SLNO,  "
            DynSQL = DynSQL & "  BILLMAST.BMD_DATE BILLDATE    "
            DynSQL = DynSQL & "    FROM BILLMAST,PACKAGEMASTER   "
            DynSQL = DynSQL & "WHERE PT_NO=? AND BILLMAST.PK_CODE IS NOT NULL AND PACKAGEMASTER .PK_CODE =BILLMAST.PK_CODE "
            DynSQL = DynSQL & "  AND BILLMAST.MH_CODE=? ORDER BY BMD_DATE DESC)MSTDAT  "
            DynSQL = DynSQL & " WHERE BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO"
            DynSQL = DynSQL & "   AND BILLMAST.BMC_SLNO =PACKAGEBILLINGDETAILS.BMC_SLNO  "
            DynSQL = DynSQL & "  AND BILLMAST.PK_CODE  =BILLDETL.PK_CODE   "
            DynSQL = DynSQL & "  AND BILLMAST.PK_CODE =PACKAGEBILLINGDETAILS.PK_CODE    "
            DynSQL = DynSQL & "     AND BILLDETL.BMC_CNT  =PACKAGEBILLINGDETAILS.BMC_CNT  "
            DynSQL = DynSQL & "     AND BILLDETL.PD_CODE =PRODESCRIPTION.PD_CODE   "
            DynSQL = DynSQL & "     AND BILLMAST.BMC_SLNO  =MSTDAT.BMC_SLNO"
            DynSQL = DynSQL & "           AND BILLMAST.PT_NO  =?"
            DynSQL = DynSQL & "     AND BILLMAST.PK_CODE=MSTDAT.PKCODE"
            DynSQL = DynSQL & "     AND BILLMAST.MH_CODE=? "
            DynSQL = DynSQL & "     AND BILLDETL.MH_CODE=? "
            DynSQL = DynSQL & "     AND PACKAGEBILLINGDETAILS.PKC_MHCODE=? "
            OleDbCommand.CommandText = DynSQL
            ' OleDb binds parameters by position, not by name, so these six values must follow the
            ' order of the ? marks in the SQL. For PTNO "P1" and MHCode "M1" that order is P1, M1
            ' for the subquery, then P1, M1, M1, M1 for the outer filters. A Nothing argument is
            ' sent as "".
            OleDbCommand.Parameters.AddWithValue("?", If(PTNO, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(PTNO, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
            OleDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
            ' Load reads every row before the Using block closes the reader. The reader therefore
            ' finishes before the connection is closed below.
            Using dr As OleDb.OleDbDataReader = OleDbCommand.ExecuteReader()
                datatable.Load(dr)
            End Using
            ' Close runs only on success. On the error path, the Dispose calls in Finally release
            ' the connection instead.
            SQLcon.Close()
            Return datatable
        Catch ex As Exception

            ' The log text reads HttpContext.Current.Request.RawUrl, so this handler expects to
            ' run inside a web request.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the caller receives Nothing, not an empty table, and must check for it
            ' before reading rows.
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            SQLcon.Dispose()

        End Try

    End Function
#End Region

#Region "Get PatiInsurance"
    Public Function GetPatientInsuranceInormation(ByVal ptno As String) As DataTable
        Dim _DSQL As String = ""
        Dim _DataTable As New DataTable
        Try
            ' Unlike the method above, this one works on the shared connection and command fields,
            ' which it disposes in Finally.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' TPAREQ is 'Y' when TP_CODE holds a value and 'N' when it is null. NVL first turns a
            ' null into 'N', so a stored TP_CODE of 'N' also yields 'N'.
            _DSQL = _DSQL & "SELECT DECODE (NVL (A.TP_CODE, 'N'), 'N', 'N', 'Y') TPAREQ, "
            _DSQL = _DSQL & "  A.TP_CODE, "
            _DSQL = _DSQL & "  A.TPA_ID, "
            _DSQL = _DSQL & "  A.IN_CODE, "
            _DSQL = _DSQL & "  A.INS_POLICYNO, "
            _DSQL = _DSQL & "  A.PO_CODE, "
            _DSQL = _DSQL & "  A.OR_CODE, "
            ' The date comes back as text in day/month/year form, for example 05/03/2024. Callers
            ' that need a date value must parse it themselves.
            _DSQL = _DSQL & "  TO_CHAR(A.IND_PFDATE,'dd/MM/yyyy') IND_PFDATE , "
            _DSQL = _DSQL & "  A.IND_PTO IND_PTO , "
            _DSQL = _DSQL & "  ROUND(A.OP_DEDUCTAMT,2) OP_DEDUCTAMT , "
            _DSQL = _DSQL & "  ROUND(A.OP_COPAYMENTPER,2) OP_COPAYMENTPER, "
            _DSQL = _DSQL & "  ROUND(A.OP_COPAYMENT,2) OP_COPAYMENT, "
            _DSQL = _DSQL & "  ROUND(A.IND_MAXLIMIT,2) IND_MAXLIMIT, "
            _DSQL = _DSQL & "  A.US_CODE, "
            _DSQL = _DSQL & "  A.INS_SLNO, "
            _DSQL = _DSQL & "  A.PT_NO, "
            _DSQL = _DSQL & "  A.INC_MEMBERID, "
            _DSQL = _DSQL & "  A.POC_TYPE, "
            ' Oracle treats '' as NULL, so SC_CODE is always empty here. The effective scheme is
            ' returned in SCHEMECODE.
            _DSQL = _DSQL & "  '' SC_CODE, "
            _DSQL = _DSQL & "  A.VISIT_REASON, "
            _DSQL = _DSQL & "  ROUND(A.PH_COPAYMENTPER,2) PH_COPAYMENTPER, "
            _DSQL = _DSQL & "  A.EDDATE, "
            _DSQL = _DSQL & "  ROUND(A.IP_COPAYMENTPER,2) IP_COPAYMENTPER, "
            _DSQL = _DSQL & "  ROUND(A.PHIP_COPAYMENTPER,2) PHIP_COPAYMENTPER, "
            _DSQL = _DSQL & "  ROUND(A.IND_IPMAXLIMIT,2) IND_IPMAXLIMIT, "
            _DSQL = _DSQL & "  ROUND(A.OP_CONCOPAYMENTPER,2) OP_CONCOPAYMENTPER, "
            _DSQL = _DSQL & "  A.OP_COPAYFORALL, "
            _DSQL = _DSQL & "  A.IP_COPERBASEDON, "
            _DSQL = _DSQL & "  A.INS_CARDFILENAME, "
            _DSQL = _DSQL & "  A.INS_CARDPATH, "
            _DSQL = _DSQL & "  NVL(PTC_OP_PAYTYPE,'N') PTC_OP_PAYTYPE, "
            _DSQL = _DSQL & "  NVL(PTC_BLOP_PAYTYPE,'N') PTC_BLOP_PAYTYPE, "
            _DSQL = _DSQL & "  NVL(PTC_PHOP_PAYTYPE,'N') PTC_PHOP_PAYTYPE, "
            _DSQL = _DSQL & "  NVL(PTC_IP_PAYTYPE,'N') PTC_IP_PAYTYPE, "
            _DSQL = _DSQL & "  NVL(PTC_BLIP_PAYTYPE,'N') PTC_BLIP_PAYTYPE, "
            _DSQL = _DSQL & "  NVL(PTC_PHIP_PAYTYPE,'N') PTC_PHIP_PAYTYPE, "
            _DSQL = _DSQL & "  NVL(PTC_DIETIP_PAYTYPE,'N') PTC_DIETIP_PAYTYPE, "
            _DSQL = _DSQL & "  NVL (A.OP_COPERBASEDON, 'N') OP_COPERBASEDON, "
            _DSQL = _DSQL & "  ROUND(A.OP_MAXCEILING,2)OP_MAXCEILING , "
            _DSQL = _DSQL & "  A.INS_CARDFILENAME, "
            _DSQL = _DSQL & "  ROUND(A.OPN_DEDUCTPER,2) OPN_DEDUCTPER, "
            _DSQL = _DSQL & "  ROUND(A.OPN_PRODEDUCTPER,2) OPN_PRODEDUCTPER, "
            _DSQL = _DSQL & "  ROUND(A.OPN_PHDEDUCTPER,2) OPN_PHDEDUCTPER, "
            _DSQL = _DSQL & "  ROUND(A.OPN_PRODEDUCTAMT,2) OPN_PRODEDUCTAMT, "
            _DSQL = _DSQL & "  ROUND(A.OPN_PHDEDUCTAMT,2) OPN_PHDEDUCTAMT, "
            _DSQL = _DSQL & "  NVL (A.INC_SCHEMEBASEDON, 'P') INC_SCHEMEBASEDON, "
            _DSQL = _DSQL & "  B.INC_DESC INSCOMPANY, "
            _DSQL = _DSQL & "  C.POC_NAME POLICYNAME, "
            _DSQL = _DSQL & "  A.TP_CODE TPCODE, "
            _DSQL = _DSQL & "  D.TPA_NAME TPANAME, "
            ' When INC_SCHEMEBASEDON is null or 'P', the scheme comes from the policy (F, joined
            ' through C.SC_CODE). Any other value takes the scheme attached to the TPA (E, joined
            ' through D.TPA_SCCODE). For example, 'T' returns E.SC_CODE and E.SCC_DESC.
            _DSQL = _DSQL & "  DECODE (NVL (A.INC_SCHEMEBASEDON, 'P'), 'P', F.SC_CODE, E.SC_CODE) SCHEMECODE, "
            _DSQL = _DSQL & "  DECODE (NVL (A.INC_SCHEMEBASEDON, 'P'), 'P', F.SCC_DESC, E.SCC_DESC) SCHEMENAME, "
            _DSQL = _DSQL & "  ORGANISATION.ORC_DESC "
            _DSQL = _DSQL & "FROM PATINSURANCE A, "
            _DSQL = _DSQL & "  INSURANCEMASTER B, "
            _DSQL = _DSQL & "  POLICYMASTER C, "
            _DSQL = _DSQL & "  TPAMASTER D, "
            _DSQL = _DSQL & "  SCHEMEMAST E, "
            _DSQL = _DSQL & "  SCHEMEMAST F, "
            _DSQL = _DSQL & "  ORGANISATION "
            ' The (+) marks are Oracle outer joins. A patient row with no matching insurer,
            ' policy, TPA, scheme or organisation is still returned, with nulls in those columns.
            _DSQL = _DSQL & "WHERE A.IN_CODE =B.IN_CODE(+) "
            _DSQL = _DSQL & "AND A.IN_CODE   =C.IN_CODE(+) "
            _DSQL = _DSQL & "AND A.PO_CODE   =C.PO_CODE(+) "
            _DSQL = _DSQL & "AND A.TP_CODE   =D.TP_CODE(+) "
            _DSQL = _DSQL & "AND D.TPA_SCCODE=E.SC_CODE(+) "
            _DSQL = _DSQL & "AND C.SC_CODE   = F.SC_CODE(+) "
            _DSQL = _DSQL & "AND A.OR_CODE   =ORGANISATION.OR_CODE(+) "
            _DSQL = _DSQL & "AND PT_NO       = ? "
            ' Only policies whose end date is at or after the database server's current date and
            ' time are returned, in ascending INS_SLNO order.
            _DSQL = _DSQL & "AND A.IND_PTO  >= SYSDATE "
            _DSQL = _DSQL & "ORDER BY A.INS_SLNO"

            _OleDbCommand.CommandText = _DSQL
            ' The command object is shared across calls, so earlier parameters are cleared first.
            ' Without this, the single ? mark could bind to a stale value.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(dr)
            End Using

            ' There is no explicit Close here. Returning from inside Try still runs Finally, which
            ' disposes the connection.
            Return _DataTable
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive a plain Exception that carries only the message. The original
            ' exception object goes only to the log call above.
            Throw New Exception(ex.Message)
        Finally
            ' These are the class-level fields, so this call disposes the connection and command
            ' that other members of the same instance also use.
            _OleDbCommand.Dispose()

            _sqlCon.Dispose()
        End Try
    End Function

#End Region

End Class
