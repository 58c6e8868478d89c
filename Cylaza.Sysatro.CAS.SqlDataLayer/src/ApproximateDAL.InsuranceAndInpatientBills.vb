' Reads insurance-policy, co-payment and inpatient charge figures from the hospital database and
' hands each result back as a DataTable. Every method runs the same pattern on its own: open a
' fresh OLE DB connection from AppSettings, build Oracle-dialect SQL with positional "?"
' placeholders, load the reader into a new table and return it. On any exception the method logs
' the message with the current request's raw URL and returns Nothing. No state is shared between
' calls, but within each method parameters must be added in the exact order their "?" marks appear
' in the final SQL, because OLE DB binds by position, not by name.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Reflection
Imports FentaVo.Mediware.CAS.Core
Imports System.Web
Imports System.Configuration
Imports FentaVo.Mediware.CAS.Model
Imports Cylaza.Sysatro.CAS.Model
Imports FentaVo.Mediware.CAS.SqlDataLayer.ClsCommFunctions
Imports Cylaza.Sysatro.CAS.SqlDataLayer.ClsCommFunctions

Partial Public Class ApproximateDAL

    ''' <summary>
    ''' Returns one row per insurance record linked to the admission ipno, with the policy name,
    ''' policy number, insurance serial and co-payment basis, where a null basis is reported as 'G'.
    ''' </summary>
    Public Function GetPolicyDetails(ByVal ipno As String, ByVal mhcode As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql = ""
        Dim tab = New DataTable
        Try
            con.ConnectionString = appSet.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' A missing "Multi" setting is treated as "N" and takes the single-center query; any
            ' other value, not only "Y", takes the multi-center query.
            Dim multccnt = ConfigurationManager.AppSettings("Multi")
            If IsNothing(multccnt) Then
                multccnt = "N"
            End If
            strSql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = strSql
            ' ExecuteScalar yields the first column of the first HOSPITAL row, or Nothing when the
            ' table is empty; Convert.ToString turns Nothing into "", which does not equal "Y", so
            ' the center filters are then skipped.
            Dim maincenter = cmd.ExecuteScalar()
            ' Single-center query: insurance is matched to the policy on IN_CODE, and the ipno
            ' parameter is bound first because IP_NO is the first placeholder in the text.
            If multccnt = "N" Then
                strSql = "SELECT POC_NAME,INS_POLICYNO,PATINSURANCE.INS_SLNO,NVL(IP_COPERBASEDON,'G') IP_COPERBASEDON "
                strSql &= " FROM PATINSURANCE,POLICYMASTER,IPADMISS "
                strSql &= " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                strSql &= " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                strSql &= " AND PATINSURANCE.INS_SLNO = IPADMISS.INS_SLNO "
                strSql &= " AND IPADMISS.IP_NO = ?"
                cmd.Parameters.AddWithValue("?", If(ipno, ""))
                ' Only when the hospital row is flagged "Y" are both the policy's and the patient
                ' insurance's center codes restricted to mhcode, adding two more placeholders
                ' after IP_NO for three parameters in all.
                If Convert.ToString(maincenter) = "Y" Then
                    strSql &= " AND POLICYMASTER.MH_CODE = ? "
                    cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                    strSql &= " AND PATINSURANCE.PTC_MHCODE = ? "
                    cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                End If
            Else
                ' Multi-center query: the first branch matches insurance to policy on TP_CODE, and
                ' here mhcode is bound twice before ipno to follow the placeholder order MH_CODE,
                ' PTC_MHCODE, IP_NO.
                strSql = " SELECT POC_NAME,INS_POLICYNO,PATINSURANCE.INS_SLNO,NVL(IP_COPERBASEDON,'G') IP_COPERBASEDON "
                strSql &= " FROM PATINSURANCE,POLICYMASTER,IPADMISS "
                strSql &= " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                strSql &= " AND PATINSURANCE.TP_CODE = POLICYMASTER.TP_CODE"
                strSql &= " AND POLICYMASTER.MH_CODE = ? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                strSql &= " AND PATINSURANCE.PTC_MHCODE = ? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                strSql &= " AND PATINSURANCE.INS_SLNO = IPADMISS.INS_SLNO "
                strSql &= " AND IPADMISS.IP_NO = ?"
                cmd.Parameters.AddWithValue("?", If(ipno, ""))

                ' The second branch picks up insurance rows with no TP_CODE and matches them on
                ' IN_CODE instead, so each record is found by exactly one branch; its three
                ' placeholders repeat the same order, giving six parameters in total.
                strSql &= " UNION ALL "
                strSql &= "SELECT POC_NAME,INS_POLICYNO,PATINSURANCE.INS_SLNO,NVL(IP_COPERBASEDON,'G') IP_COPERBASEDON "
                strSql &= " FROM PATINSURANCE,POLICYMASTER,IPADMISS "
                strSql &= " WHERE PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE "
                strSql &= " AND PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE "
                strSql &= " AND PATINSURANCE.TP_CODE IS NULL "
                strSql &= " AND POLICYMASTER.MH_CODE = ? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                strSql &= " AND PATINSURANCE.PTC_MHCODE = ? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                strSql &= " AND PATINSURANCE.INS_SLNO = IPADMISS.INS_SLNO "
                strSql &= " AND IPADMISS.IP_NO = ?"
                cmd.Parameters.AddWithValue("?", If(ipno, ""))
            End If
            cmd.CommandText = strSql
            ' The reader is closed by Using before the Finally block disposes the command and
            ' connection.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                tab.Load(dr)
            End Using
            Return tab
        Catch ex As Exception
            ' The log text combines the class and method names with the exception message and the
            ' raw URL of the current HTTP request.
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on every path, including the early Return from inside Try, so the connection
            ' never outlives the call.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the co-payment percentage and its basis for one insurance serial, with nulls reported
    ''' as 0 and 'N'.
    ''' </summary>
    Public Function GetPatInsuranceDetails(ByVal insslno As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql = ""
        Dim tab = New DataTable
        Try
            con.ConnectionString = appSet.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' The two NVL expressions carry no column aliases, so callers should read the result
            ' by position rather than by column name.
            strSql = "    select nvl ( IP_COPAYMENTPER , 0 ) , nvl ( IP_COPERBASEDON , 'N' ) from patinsurance where ins_slno =?  "
            cmd.Parameters.AddWithValue("?", If(insslno, ""))
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                tab.Load(dr)
            End Using
            Return tab
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Totals the medicine returns against the patient's bills for this admission and center up to
    ''' the end of billdate: the net amount, return co-payment, the part not covered by a scheme,
    ''' and the charged and credited tax.
    ''' </summary>
    Public Function GetMedicineReturnAmount(ByVal ptno As String, ByVal IpNo As String, ByVal mhcode As String, ByVal billdate As DateTime) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql = ""
        Dim tab = New DataTable
        Try
            con.ConnectionString = appSet.GetConnectionString
            con.Open()
            cmd.Connection = con
            strSql = "    select sum(nvl(B.MRN_AMOUNT,0)-nvl(B.MRN_DISAMT,0)) MRN_NETAMT,SUM(NVL(Rpn_Rtcopayment,0)) Rpn_Rtcopayment, "
            ' RetNoninsured counts a line's net amount when its bill has no Sc_Code, or when the
            ' line's Rpc_Scheme is null or 'N'; otherwise it counts 0. For example, amount 100
            ' with discount 10 adds 90 on a bill without a scheme code and 0 on a scheme bill
            ' whose Rpc_Scheme is 'Y'.
            strSql &= "SUM(DECODE(NVL(C.Sc_Code,'-'),'-',(NVL(B.Mrn_Amount,0)-NVL(B.Mrn_Disamt,0)),DECODE(NVL(B.Rpc_Scheme,'N'),'N', (NVL(B.Mrn_Amount,0)    -NVL(B.Mrn_Disamt,0)),0))) RetNoninsured,Sum(Nvl(MRN_TOTTAXCH,0)) Tottaxch,SUM(NVL(MRN_TOTTAXCR,0)) Tottaxcr "
            ' The three placeholders come in the order PT_NO, IP_NO, mh_code, matching the order
            ' of the AddWithValue calls below.
            strSql &= "  from mretmast A,mretdetl B, pbillmast C where A.MRC_SLNO=B.MRC_SLNO and  B.bmc_slno=c.bmc_slno and   C.PT_NO=?  and C.IP_NO=?   and C.mh_code=?  and  "
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(IpNo, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            strSql &= "   (A.MRC_CANCEL='N' or A.MRC_CANCEL is null) and  A.mrc_cacr ='I' and  "
            ' The date is formatted with the invariant culture and the literal time 23:59:59, so a
            ' bill date at any hour includes every return made later that same day. Because the
            ' outer sums have no NVL, the single result row holds DBNull values when nothing
            ' matches.
            strSql &= "   A.MRD_DATE <= TO_DATE('" & billdate.ToString("dd/MM/yyyy 23:59:59", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')   "
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                tab.Load(dr)
            End Using
            Return tab
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Totals the refunds on this patient's bills for the admission and center up to the end of
    ''' billdate, as net amount and tax figures.
    ''' </summary>
    Public Function GetRefundAmount(ByVal ptno As String, ByVal IpNo As String, ByVal mhcode As String, ByVal billdate As DateTime) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql = ""
        Dim tab = New DataTable
        Try
            con.ConnectionString = appSet.GetConnectionString
            con.Open()
            cmd.Connection = con

            ' Every sum is wrapped in NVL, so this aggregate always returns exactly one row,
            ' holding zeros when no refund matches.
            strSql = " Select nvl(Sum(A.RFN_NETAMT),0) bmn_refund,Nvl(Sum(A.RFN_TOTTAX),0) TOTTAX,Nvl(Sum(A.RFN_TOTTAXCH),0) TOTTAXCH,Nvl(Sum(A.RFN_TOTTAXCR),0) TOTTAXCR "
            strSql &= " from refundbillmast A, billmast B where "
            strSql &= "A.BMC_SLNO=B.bmc_slno  and "
            ' Only refunds whose RFC_CANCEL is null are counted, and only those with RFC_CACR 'I'.
            strSql &= "A.RFC_CACR='I' and A.RFC_CANCEL is null "
            strSql &= "and A.MH_CODE=? "
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' The placeholder order is MH_CODE, then IP_NO, then pt_no; the three parameters are
            ' added in that same order. The date bound is the end of billdate, as in
            ' GetMedicineReturnAmount.
            strSql &= " and B.IP_NO=? and B.pt_no=? and A.RFD_DATE<=TO_DATE('" & billdate.ToString("dd/MM/yyyy 23:59:59", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')  "
            cmd.Parameters.AddWithValue("?", If(IpNo, ""))
            cmd.Parameters.AddWithValue("?", If(ptno, ""))

            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                tab.Load(dr)
            End Using
            Return tab
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sums the service charges for the admission and center that have no dmc_slno and are not
    ''' cancelled: quantity times rate, minus discount, minus co-payment.
    ''' </summary>
    Public Function GetInpatientServiceDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql = ""
        Dim tab = New DataTable
        Try
            con.ConnectionString = appSet.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' Worked example: quantity 2 at rate 150 with discount 20 and co-payment 30 gives 300
            ' - 20 - 30 = 250 for that line.
            strSql = "SELECT SUM ( ( (NVL (PATSERVICE.SVN_QTY, 0) * NVL (PATSERVICE.SVN_RATE, 0)) - NVL (patservice.svn_disamt, 0)) - NVL (IP_COPAYMENT, 0)) AMOUNT, "
            strSql &= "  SVC_MHCODE MHCODE "
            strSql &= "FROM PATSERVICE "
            strSql &= "WHERE ( (PATSERVICE.IP_NO          = ?) "
            ' ipno is trimmed without a null check, so a Nothing ipno throws here and the method
            ' logs the error and returns Nothing.
            cmd.Parameters.AddWithValue("?", ipno.Trim)
            strSql &= "AND (PATSERVICE.SVC_CANCEL        IS NULL) "
            ' NVL to a single space makes rows with a null dmc_slno pass, so only lines not yet
            ' tied to a dmc_slno are summed.
            strSql &= "AND NVL (patservice.dmc_slno, ' ') = ' ') "
            strSql &= "AND TRUNC (patservice.svd_date)   <= sysdate  and SVC_MHCODE=? "
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            ' Because of the GROUP BY, the table has no rows at all when nothing matches, rather
            ' than one row with a zero amount.
            strSql &= "GROUP BY SVC_MHCODE "
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                tab.Load(dr)
            End Using
            con.Close()
            Return tab
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sums the visit charges for the admission and center, as rate minus discount minus
    ''' co-payment, over uncancelled visits with no dmc_slno dated up to today; no matches give an
    ''' empty table.
    ''' </summary>
    Public Function GetInpatientVisitDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql = ""
        Dim tab = New DataTable
        Try
            con.ConnectionString = appSet.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' For example, a visit at rate 500 with discount 50 and co-payment 100 adds 350.
            strSql = "SELECT SUM ( (NVL (PATVISIT.VSN_RATE, 0) - NVL (PATVISIT.VSN_DISAMT, 0)) - NVL (VSN_COPAYMENT, 0)) AMOUNT, "
            strSql &= "  IVC_MHCODE MHCODE "
            strSql &= "FROM PATVISIT "
            strSql &= "WHERE ( (PATVISIT.IP_NO          = ?) "
            cmd.Parameters.AddWithValue("?", ipno.Trim)
            strSql &= "AND (PATVISIT.VSC_CANCEL        IS NULL) "
            ' This parenthesis closes the group opened after WHERE, and the date and center
            ' conditions follow outside it.
            strSql &= "AND NVL (PATVISIT.dmc_slno, ' ') = ' ') "
            strSql &= "AND TRUNC (PATVISIT.VSD_DATE)   <=  sysdate  and IVC_MHCODE=? "
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            strSql &= "GROUP BY IVC_MHCODE"
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                tab.Load(dr)
            End Using
            con.Close()
            Return tab
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sums PBILLMAST amounts for the admission and center, as patient payable minus the inpatient
    ''' return amount minus total co-payment, over bills with BMC_CACR 'I' and no dmc_slno.
    ''' </summary>
    Public Function GetInpatientPharmacyBillDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql = ""
        Dim tab = New DataTable
        Try
            con.ConnectionString = appSet.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' For example, payable 1,000 with returns of 120 and co-payment 80 adds 800 for that
            ' bill.
            strSql = "SELECT SUM ( (NVL (RPN_PTPAYABLE, 0) - NVL (BMN_MRETAMTIP, 0)) - NVL (RPN_TOTCOPAYMENT, 0)) AMOUNT, "
            strSql &= "  MH_CODE "
            strSql &= "FROM PBILLMAST "
            strSql &= "WHERE (PBILLMAST.IP_NO               = ?) "
            cmd.Parameters.AddWithValue("?", ipno.Trim)
            ' A null BMC_CANCEL counts as 'N', so bills whose cancel flag was never set are still
            ' included.
            strSql &= "AND (NVL (PBILLMAST.BMC_CANCEL, 'N') = 'N' "
            strSql &= "AND NVL (PBILLMAST.dmc_slno, ' ')    = ' ') AND PBILLMAST.BMC_CACR='I' "
            strSql &= "AND TRUNC (PBILLMAST.BMD_DATE)      <= sysdate  and MH_CODE=? "
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            strSql &= "GROUP BY MH_CODE"
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                tab.Load(dr)
            End Using
            con.Close()
            Return tab
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Does the same as the PBILLMAST query but over BILLMAST, subtracting BMN_REFUND instead of a
    ''' return amount; it returns no rows when nothing matches.
    ''' </summary>
    Public Function GetInpatientLabAdGeneralBillDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql = ""
        Dim tab = New DataTable
        Try
            con.ConnectionString = appSet.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' For example, payable 2,000 with a refund of 200 and co-payment 300 adds 1,500.
            strSql = "SELECT SUM ( (NVL (RPN_PTPAYABLE, 0) - NVL (BMN_REFUND, 0)) - NVL (RPN_TOTCOPAYMENT, 0)) AMOUNT, "
            strSql &= " MH_CODE "
            strSql &= "FROM BILLMAST "
            strSql &= "WHERE (BILLMAST.IP_NO               = ?) "
            cmd.Parameters.AddWithValue("?", ipno.Trim)
            strSql &= "AND (NVL (BILLMAST.BMC_CANCEL, 'N') = 'N' "
            strSql &= "AND NVL (BILLMAST.dmc_slno, ' ')    = ' ') AND BILLMAST.BMC_CACR='I' "
            strSql &= "AND TRUNC (BILLMAST.BMD_DATE)      <= sysdate  and MH_CODE=? "
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            strSql &= "GROUP BY MH_CODE"
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                tab.Load(dr)
            End Using
            con.Close()
            Return tab
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sums the surgery charges for the admission and center over uncancelled rows with no dmc_slno
    ''' dated up to today, returning no rows when nothing matches.
    ''' </summary>
    Public Function GetInpatientPatSurgeryBetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSql = ""
        Dim tab = New DataTable
        Try
            con.ConnectionString = appSet.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' Each row adds nine fee columns, then subtracts three discount columns and nine
            ' co-payment columns, each null read as 0. For example, operation 5,000 plus theatre
            ' 2,000 minus operation discount 500 minus operation co-payment 1,000 gives 5,500.
            strSql = "SELECT SUM ( ( NVL (SRN_OPERATION, 0) + NVL (SRN_THEATER, 0) + NVL (srn_chief, 0) + NVL (SRN_GUEST, 0) + NVL (srn_1stasst, 0) + NVL (srn_2ndasst, 0) + NVL (srn_3rdasst, 0) + NVL (SRN_ANTEST, 0) + NVL (SRN_ANTEST2, 0)) - ( NVL (srn_operdis, 0) + NVL (srn_theardis, 0) + NVL (srn_antdis, 0)) - ( NVL (SRN_CHIEFCOPAYAMT, 0) + NVL (SRN_GUESTOPAYAMT, 0) + NVL (SRN_1STACOPAYAMT, 0) + NVL (SRN_2NDACOPAYAMT, 0) + NVL (SRN_3RDAOPAYAMT, 0) + NVL (SRN_ANT1OPAYAMT, 0) + NVL (SRN_ANT2OPAYAMT, 0) + NVL (SRN_OPERCOPAYAMT, 0) + NVL (SRN_THERCOPAYAMT, 0))) AMOUNT, "
            strSql &= "  PTC_MHCODE "
            strSql &= "FROM PATSURGERY "
            strSql &= "WHERE (patsurgery.IP_NO            = ?) "
            cmd.Parameters.AddWithValue("?", ipno.Trim)
            strSql &= "AND (patsurgery.SRC_CANCEL        IS NULL) "
            strSql &= "AND NVL (patsurgery.dmc_slno, ' ') = ' ' "
            ' TRUNC removes the time from srd_date before the comparison with sysdate.
            strSql &= "AND TRUNC (patsurgery.srd_date)   <= sysdate  and PTC_MHCODE=? "
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            strSql &= "GROUP BY PTC_MHCODE"
            cmd.CommandText = strSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                tab.Load(dr)
            End Using
            con.Close()
            Return tab
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
