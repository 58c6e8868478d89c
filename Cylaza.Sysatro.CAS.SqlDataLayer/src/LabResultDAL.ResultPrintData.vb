' Builds and runs two read-only SQL queries that feed lab result printing. GetDataForResultPrint
' returns one summary row per bill grouping over an Oracle connection, for a date window and lab
' outlet. GetTestDataForPrint returns per-test result rows over an OleDb connection, for a
' comma-separated list of bill serial numbers matched on TESTRESULT.BMC_SLNO, the same column the
' summary lists. Both read the DefaultAllInLabResultPrint app setting to decide which entry states
' count, and both set sClinicalUser. Both log and return Nothing when anything fails, rather than
' throwing, so callers must tell Nothing apart from an empty table.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Patient
Imports Cylaza.Sysatro.CAS.Core.LabResults
Imports System.Data.OracleClient
Imports System.Web
Partial Public Class LabResultDAL


#Region " Public Functions "

    ''' <summary>
    ''' Runs a hospital settings lookup first, then assembles the main query from the results and
    ''' the optional arguments. DateFilterType "V" filters on verification date and any other value
    ''' on bill date. PgCodes applies only when the hospital's test-group filter setting is "Y".
    ''' sFilterDt is raw condition text placed after an outer WHERE.
    ''' </summary>
    Public Function GetDataForResultPrint(ByVal FromDate As Date, ByVal ToDate As Date, ByVal OuCode As String, Optional ByVal PgCodes As String = "", Optional ByVal DateFilterType As String = "B", Optional ByVal sFilterDt As String = "", Optional ByVal sPtno As String = "", Optional ByVal sRhCode As String = "") As DataTable
        Dim AppSett As AppSettings = New AppSettings()
        Dim dt As DataTable
        Dim dr As OracleClient.OracleDataReader
        Dim connSql As OracleClient.OracleConnection = New OracleClient.OracleConnection()
        Dim comm As OracleClient.OracleCommand = New OracleClient.OracleCommand()
        dt = New DataTable
        Dim Str_Sql As String = ""
        Dim strDeptAlias As String = ""
        Dim LabTgWise As String = ""
        Dim DtblSqlRes As New DataTable
        Dim sDiagnostic As String
        Try
            ' Uses GetConnectionStringForFunc with the OracleClient provider, unlike
            ' GetTestDataForPrint, which uses GetConnectionString over OleDb.
            connSql.ConnectionString = AppSett.GetConnectionStringForFunc
            connSql.Open()

            sClinicalUser = AppSett.GetClinicalUser()

            comm.Connection = connSql

            Str_Sql = " SELECT NVL(MHC_LABTGWISEFILTER,'Y') MHC_LABTGWISEFILTER,nvl(MHC_DIAGNOSTICCenter,'N') MHC_DIAGNOSTICCenter FROM MULTIHOSPITAL WHERE MH_CODE = :HoCode"
            ' The hospital code comes from the web session. If that value is missing, ToString
            ' throws and the method ends in the Catch, returning Nothing.
            comm.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
            comm.CommandText = Str_Sql
            LabTgWise = ""
            sDiagnostic = ""
            Using dr1 As OracleClient.OracleDataReader = comm.ExecuteReader
                DtblSqlRes.Load(dr1)
            End Using
            ' The command object is reused for the main query, so the HoCode binding is removed
            ' here before new parameters are added.
            comm.Parameters.Clear()
            ' With no MULTIHOSPITAL row, both flags stay blank. The PgCodes filter is then skipped
            ' and the clinic columns take the non-diagnostic branch.
            If DtblSqlRes.Rows.Count > 0 Then
                LabTgWise = DtblSqlRes.Rows(0).Item("MHC_LABTGWISEFILTER").ToString()
                sDiagnostic = DtblSqlRes.Rows(0).Item("MHC_DIAGNOSTICCenter").ToString()

            End If


            Str_Sql = ""
            ' The grouped query is wrapped in an outer SELECT so that sFilterDt can refer to
            ' derived aliases such as verify_status or MOBILE.
            Str_Sql = " SELECT * FROM ( "
            Str_Sql += "   SELECT TESTRESULT.TSC_MHCODE,billmast.mh_code,(SELECT PATIENT.PTC_SERVNO FROM PATIENT WHERE PATIENT.PT_NO    =TESTRESULT.pt_no ) PTC_SERVNO, "
            Str_Sql += "         TESTRESULT.BMC_SLNO, "
            Str_Sql += "         BILLMAST.BM_NO, "
            Str_Sql += "         BILLMAST.BMD_DATE, "
            Str_Sql += "          (SELECT SALUTATION.SAC_ALIAS||'.' FROM SALUTATION,PATIENT WHERE PATIENT.PT_NO=TESTRESULT.PT_NO AND PATIENT.SA_CODE=SALUTATION.SA_CODE)||BILLMAST.PTC_NAME PTC_NAME, "
            Str_Sql += "         'N' r_protect, "
            Str_Sql += "         'N' select_flg, "
            Str_Sql += "         TESTRESULT.PT_NO, "
            Str_Sql += "         'N' SELECT_ALL, "
            Str_Sql += "         BILLMAST.BMC_IPOP, "
            Str_Sql += "         NVL(MAX (TSC_URGENT),'L') TSC_URGENT, "
            Str_Sql += "         BILLMAST.IP_NO, "
            Str_Sql += "         BILLMAST.BMC_CACR, "
            Str_Sql += "         MAX (NVL (BMC_MLC, 'N')) PTC_MLC, "
            Str_Sql += "         MAX (NVL (TTC_PTTYPE, 'NO')) PTC_PTTYPE, "
            ' TSC_CHECKED is also a grouping column, so each output row holds either checked or
            ' unchecked tests only. A bill with two checked tests and one unchecked test gives two
            ' rows, with verify_status values 0 and 1.
            Str_Sql += "         SUM (CASE WHEN TESTRESULT.TSC_CHECKED = 'Y' THEN 0 ELSE 1 END) "
            Str_Sql += "            verify_status,TESTRESULT.TSC_PRINTED,"
            ' For diagnostic-centre hospitals, both CLINIC and MHC_DESC show the referring
            ' hospital's description. That description comes from an outer join and can be null.
            ' Otherwise they show the alias and description of the bill's own hospital.
            If sDiagnostic = "Y" Then
                Str_Sql += " REFHOSP.RHC_DESC CLINIC, REFHOSP.RHC_DESC MHC_DESC,"
            Else
                Str_Sql += " (SELECT MHC_ALIAS FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE = billmast.mh_code) CLINIC,(SELECT MHC_DESC FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE = billmast.mh_code) MHC_DESC,"

            End If

            Str_Sql += " BMC_PTCODE, TESTRESULT.SMC_SLNO, "
            ' Prefers the mobile number stored on the bill and falls back to the patient record's
            ' mobile number.
            Str_Sql += "            NVL (BILLMAST.BMC_MOBILENO,"
            Str_Sql += "          (SELECT patient.PTC_MOBILE"
            Str_Sql += "        FROM(patient)"
            Str_Sql += "            WHERE patient.pt_no = TESTRESULT.PT_NO))"
            Str_Sql += "        AS MOBILE,NVL(TESTRESULT.TSC_TESTOUTSIDEREMARKS, '') TSC_TESTOUTSIDEREMARKS,TSC_CHECKED,REFHOSP.RHC_DESC "
            Str_Sql += "    FROM TESTRESULT, BILLMAST,REFHOSP "
            ' REFHOSP is outer-joined with (+), so bills without a referring hospital are still
            ' returned.
            Str_Sql += "   WHERE (TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO AND BILLMAST.RH_CODE = REFHOSP.RH_CODE(+) ) "
            If DateFilterType.Trim() = "V" Then
                ' The date and outlet conditions share one opening parenthesis, which the final
                ' ")" on the outlet line closes. The .NET pattern and the TO_DATE mask list day,
                ' month, year, hour and minute in the same order.
                Str_Sql += "         AND (( (TESTRESULT.TSD_CHECKDATE) >= TO_DATE('" & (New ClassDbFunctions).GetDateString(FromDate, "dd/MM/yyyy HH:mm") & "','dd/MM/yyyy HH24:MI')) "
                Str_Sql += "              AND ( (TESTRESULT.TSD_CHECKDATE) <= TO_DATE('" & (New ClassDbFunctions).GetDateString(ToDate, "dd/MM/yyyy HH:mm") & "','dd/MM/yyyy HH24:MI')) "
            Else
                Str_Sql += "         AND (( (BILLMAST.BMD_DATE) >= TO_DATE('" & (New ClassDbFunctions).GetDateString(FromDate, "dd/MM/yyyy HH:mm") & "','dd/MM/yyyy HH24:MI')) "
                Str_Sql += "              AND ( (BILLMAST.BMD_DATE) <= TO_DATE('" & (New ClassDbFunctions).GetDateString(ToDate, "dd/MM/yyyy HH:mm") & "','dd/MM/yyyy HH24:MI')) "
            End If

            Dim iDefaultAllInLabResultPrint As String = System.Configuration.ConfigurationManager.AppSettings("DefaultAllInLabResultPrint")

            ' When the setting is absent it is treated as 0, which keeps only tests whose
            ' TSC_ENTERED is exactly 'Y'.
            If IsNothing(iDefaultAllInLabResultPrint) Then
                iDefaultAllInLabResultPrint = 0
            End If
            If iDefaultAllInLabResultPrint = 0 Then
                Str_Sql += "             AND TESTRESULT.TSC_ENTERED = 'Y'  "

            Else
                ' The NVL means tests with no entry flag count as 'N' and are therefore included.
                Str_Sql += "             AND (NVL(TESTRESULT.TSC_ENTERED,'N') IN ('Y','N','J'))  "

            End If
            Str_Sql += "             AND BILLMAST.BMC_CANCEL is null  "


            ' A test qualifies if either its lab outlet or its TSC_FRLABOUTLET equals OuCode, so
            ' the same value is bound twice.
            Str_Sql += " AND ((TESTRESULT.LABOUTLET = :OuCode1) OR (TESTRESULT.TSC_FRLABOUTLET = :OuCode2))) "
            comm.Parameters.AddWithValue("OuCode1", OuCode)
            comm.Parameters.AddWithValue("OuCode2", OuCode)

            If sPtno <> "" Then
                Str_Sql += "   AND BILLMAST.PT_NO=:Ptno "
                comm.Parameters.AddWithValue("Ptno", sPtno)
            End If

            If sRhCode <> "" Then
                Str_Sql += "   AND BILLMAST.RH_CODE=:RhCode "
                comm.Parameters.AddWithValue("RhCode", sRhCode)
            End If

            If PgCodes <> "" AndAlso LabTgWise = "Y" Then
                ' Turns a comma list into quoted SQL literals. For example, "01,02," loses any
                ' quotes, then the trailing comma, giving "01,02", and finally becomes
                ' "'01','02'".
                PgCodes = "'" & PgCodes.Replace("'", "").TrimEnd(CChar(",")).Replace(",", "','") & "'"
                Str_Sql += " AND TESTRESULT.PG_CODE IN (" & PgCodes & ")  "
            End If

            Str_Sql += "GROUP BY TESTRESULT.TSC_MHCODE,billmast.mh_code, "
            Str_Sql += "         TESTRESULT.BMC_SLNO, "
            Str_Sql += "         BILLMAST.BM_NO, "
            Str_Sql += "         BILLMAST.BMC_CACR, "
            Str_Sql += "         BILLMAST.BMD_DATE, "
            Str_Sql += "         TESTRESULT.PT_NO, "
            Str_Sql += "         BILLMAST.PTC_NAME, "
            Str_Sql += "         BILLMAST.BMC_IPOP, "
            Str_Sql += "         BILLMAST.IP_NO,TESTRESULT.TSC_PRINTED,BMC_PTCODE,TESTRESULT.SMC_SLNO,"
            Str_Sql += "         BILLMAST.BMC_MOBILENO,TESTRESULT.TSC_TESTOUTSIDEREMARKS,TSC_CHECKED,Testresult.Pdc_Testreptype,REFHOSP.RHC_DESC "
            Str_Sql += "            ORDER BY  BILLMAST.BMD_DATE desc "
            Str_Sql += " ) "
            ' The caller's condition must be written against column names of the inner SELECT,
            ' because it is applied outside the GROUP BY.
            If sFilterDt.Trim.Length > 0 Then
                Str_Sql += " WHERE "
                Str_Sql += sFilterDt
            End If
            Str_Sql += "            ORDER BY  BMD_DATE desc "
            comm.CommandText = Str_Sql

            dr = comm.ExecuteReader
            Using dr
                dt.Load(dr)
            End Using

            connSql.Close()
            GetDataForResultPrint = dt
        Catch ex As Exception
            ' Logs the method name, exception message and request URL, then returns Nothing
            ' instead of rethrowing.
            AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            GetDataForResultPrint = Nothing
        Finally
            ' Runs on both success and failure, so the connection is released even when the query
            ' throws.
            comm.Dispose()
            connSql.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per test result line for the given bills, joined to its bill detail, product
    ''' and product group. SmcSlno narrows the rows to one sample serial when it is given.
    ''' </summary>
    Public Function GetTestDataForPrint(ByVal BillNo As String, Optional ByVal pgCode As String = "", Optional ByVal SmcSlno As String = "") As DataTable
        Dim AppSett As AppSettings = New AppSettings()
        Dim dt As DataTable
        Dim connSql As OleDbConnection = New OleDbConnection()
        Dim comm As OleDbCommand = New OleDbCommand()
        dt = New DataTable
        Dim Str_Sql As String = ""
        Dim Str_Sql1 As String = ""
        Try
            connSql.ConnectionString = AppSett.GetConnectionString
            connSql.Open()

            ' Sets the same sClinicalUser field that GetDataForResultPrint sets.
            sClinicalUser = AppSett.GetClinicalUser()

            comm.Connection = connSql

            Str_Sql = " SELECT TESTRESULT.BMC_SLNO, "
            Str_Sql += "       TESTRESULT.BMC_CNT, "
            Str_Sql += "       TESTRESULT.PT_NO, "
            Str_Sql += "       TESTRESULT.PD_CODE, "
            Str_Sql += "       TESTRESULT.TSC_PDCODESUB,TESTRESULT.TSC_MAIN_PDCODESUB,TESTRESULT.SMC_SLNO, "
            Str_Sql += "       (SELECT PRODESCRIPTION.PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE =  TESTRESULT.TSC_PDCODESUB) ResultTest, "
            Str_Sql += "       (SELECT PRODESCRIPTION.PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE =  TESTRESULT.TSC_MAIN_PDCODESUB) ResultGrpTest, "
            Str_Sql += "       BILLMAST.BM_NO, "
            Str_Sql += "       BILLMAST.BMD_DATE, "
            Str_Sql += "       (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION,PATIENT  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE  AND PATIENT.PT_NO    =TESTRESULT.pt_no)||BILLMAST.PTC_NAME PTC_NAME, "
            Str_Sql += "       TESTRESULT.TSC_PRINTED, "
            Str_Sql += "       'Y' select_flg, "
            Str_Sql += "       'N' r_protect, "
            Str_Sql += "       TESTRESULT.TSC_UNITS, "
            Str_Sql += "       TESTRESULT.TSC_RESULT || ' ' || NVL (TESTRESULT.TSC_RESULTSYMBOL, '') "
            Str_Sql += "          TSC_RESULT, "
            Str_Sql += "       TESTRESULT.TSN_RESULT || ' ' || NVL (TESTRESULT.TSC_RESULTSYMBOL, '') "
            Str_Sql += "          TSN_RESULT, "
            Str_Sql += "       TESTRESULT.TSC_NORMAL, "
            Str_Sql += "       NVL(TESTRESULT.TSC_CHECKED,'N') TSC_CHECKED ,NVL(TESTRESULT.TSC_ENTERED,'N') TSC_ENTERED, "
            Str_Sql += "       TESTRESULT.PDC_TESTREPTYPE PDC_REPTYPE, "
            Str_Sql += "       TESTRESULT.PG_CODE, "
            Str_Sql += "       'Y' SELECT_ALL, "
            Str_Sql += "       TESTRESULT.TSC_DOUBLEVERIFICATION, "
            Str_Sql += "       TESTRESULT.TSC_NORMTYPE, "
            Str_Sql += "       NVL (TTC_PTTYPE, 'NO') ptc_pttype, "
            Str_Sql += "       NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
            Str_Sql += "       TESTRESULT.IP_NO, "
            ' Gives seq_no 1 to the listed report types and 2 to every other PDC_TESTREPTYPE
            ' value, including null.
            Str_Sql += "       DECODE (TESTRESULT.PDC_TESTREPTYPE, "
            Str_Sql += "               'N', 1, "
            Str_Sql += "               'B', 1, "
            Str_Sql += "               'G', 1, "
            Str_Sql += "               'F', 1, "
            Str_Sql += "               'U', 1, "
            Str_Sql += "               'S', 1, "
            Str_Sql += "               'D', 1, "
            Str_Sql += "               'A', 1, "
            Str_Sql += "               'Y', 1, "
            Str_Sql += "               'X', 1, "
            Str_Sql += "               'I', 1, "
            Str_Sql += "               2) "
            Str_Sql += "          seq_no,TSC_PRINTED,TGN_NO "
            Str_Sql += "  FROM TESTRESULT, BILLMAST, BILLDETL,PRODESCRIPTION,PROGROUP"
            Dim billParams As New System.Collections.Generic.List(Of String)
            ' Each comma-separated bill number is trimmed of spaces and single quotes, and empty
            ' entries are skipped. For example, "'B1', 'B2'" becomes IN(?,?) with the parameters
            ' BillNo1=B1 and BillNo2=B2.
            For Each sBill As String In If(BillNo, "").Split(","c)
                Dim sBillValue As String = sBill.Trim().Trim("'"c).Trim()
                If sBillValue <> "" Then
                    billParams.Add("?")
                    ' OleDb binds "?" markers by position, not by name. The bill values must
                    ' therefore be added before SmcSlno, in the same order the markers appear in
                    ' the text.
                    comm.Parameters.AddWithValue("BillNo" & billParams.Count.ToString(), sBillValue)
                End If
            Next
            Str_Sql += " WHERE ( (TESTRESULT.BMC_SLNO IN(" & String.Join(",", billParams.ToArray()) & ")) "
            If SmcSlno.Trim() <> "" Then
                Str_Sql += "       AND TESTRESULT.SMC_SLNO=? "
                comm.Parameters.AddWithValue("SmcSlno", SmcSlno)
            End If

            Dim iDefaultAllInLabResultPrint As String = System.Configuration.ConfigurationManager.AppSettings("DefaultAllInLabResultPrint")

            If IsNothing(iDefaultAllInLabResultPrint) Then
                iDefaultAllInLabResultPrint = 0
            End If
            ' Here only a setting value of 1 admits unentered tests ('N' or null). Any other value
            ' keeps 'Y' and 'J' only. In GetDataForResultPrint, by contrast, any value other than
            ' 0 widens the filter.
            If iDefaultAllInLabResultPrint = 1 Then
                ' The closing ")" ends the group opened by the bill IN condition.
                Str_Sql += " AND ( NVL(TESTRESULT.TSC_ENTERED,'N')  IN ('Y','J','N') ) )      "
            Else
                Str_Sql += " AND ( NVL(TESTRESULT.TSC_ENTERED,'N') IN ('Y','J') ) )      "
            End If
            Str_Sql += "       AND (BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO) "
            Str_Sql += "    AND BILLMAST.BMC_SLNO=BILLDETL.BMC_SLNO "
            Str_Sql += "AND TESTRESULT.BMC_SLNO=BILLDETL.BMC_SLNO "
            ' Matching on bill, product code and BMC_CNT ties each result to its own bill detail
            ' line, so repeated products on one bill are not cross-joined.
            Str_Sql += "AND TESTRESULT.PD_CODE=BILLDETL.PD_CODE "
            Str_Sql += "AND TESTRESULT.BMC_CNT=BILLDETL.BMC_CNT "
            Str_Sql += "AND BILLDETL.PD_CODE=PRODESCRIPTION.PD_CODE "
            Str_Sql += "AND PRODESCRIPTION.PG_CODE=PROGROUP.PG_CODE "
            ' Drops products whose report type is 'O' and keeps only groups whose PGC_RESULT is
            ' 'L'.
            Str_Sql += "AND PRODESCRIPTION.PDC_REPTYPE<>'O' "
            Str_Sql += "AND PROGROUP.PGC_RESULT='L' "
            Str_Sql += "AND BILLMAST.BMC_CANCEL is null "
            ' Keeps lines with a positive amount left after refunds, and lines with a zero net
            ' amount. For example, net 100 with refund 100 gives 0 and is excluded, while net 0 is
            ' kept.
            Str_Sql += "AND (((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0) OR (NVL(BILLDETL.BMN_NETAMT,0)=0)) "

            ' Rows come back ordered by TGN_NO, with no secondary sort key.
            Str_Sql += "       ORDER BY TGN_NO ASC "
            comm.CommandText = Str_Sql

            Using dr As OleDbDataReader = comm.ExecuteReader
                dt.Load(dr)
            End Using
            connSql.Close()
            GetTestDataForPrint = dt

        Catch ex As Exception
            ' Uses the same logging and Nothing return as GetDataForResultPrint, so callers handle
            ' a failure the same way in both methods.
            AppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            GetTestDataForPrint = Nothing
        Finally
            comm.Dispose()
            connSql.Dispose()
        End Try

    End Function

#End Region

End Class
