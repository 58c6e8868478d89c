' Reads lab test results and lab reference lists from an Oracle database through OLE DB, and each
' method returns its rows as a DataTable. All four methods follow the same steps. Each opens a new
' connection from the AppSettings connection string, builds the SQL text, loads a data reader into
' the table and closes the connection. On any exception they log through SaveTextToFile and return
' Nothing, and the Finally block disposes the command and connection on both paths.
' GetNormalValueResult is the main query: it first reads the lab settings for the hospital and
' outlet, then joins result, bill, patient, procedure, sample and interpretation data, narrowed by
' whichever optional arguments are non-blank.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.IO

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns one row per test result line with patient, procedure, sample-timing and
    ''' interpretation columns, ordered by bill count and then test group number. Blank optional
    ''' arguments add no condition, so passing only _BmcSlno returns every result line of that bill
    ''' that passes the settings-driven filters. _Filter is appended verbatim after the other
    ''' conditions, so it must begin with its own AND. Callers must handle a Nothing result, because
    ''' any failure is logged and swallowed.
    ''' </summary>
    Public Function GetNormalValueResult(ByVal _BmcSlno As String, Optional ByVal pg_codes As String = "", _
                                         Optional ByVal LB_Outlet As String = "", Optional ByVal MH_CODE As String = "", Optional ByVal Pd_Code As String = "", _
                                         Optional ByVal bmc_cnt As String = "", Optional ByVal ResultType As String = "", Optional ByVal _Filter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim _SQL As String = ""
        Dim _Filstr As String = ""
        Try
            Dim oLabParameterSet As New LABParameterSettingDTO

            ' The lab settings are read before the SQL is built, because three of their flags
            ' decide which WHERE conditions are added: OutsideResultEntry, TestGroupWiseFilter and
            ' SCRequired.
            oLabParameterSet = GetLabParameter(MH_CODE, LB_Outlet)

            cn.ConnectionString = _AppSettings.GetConnectionString
            cn.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            cmd.Connection = cn
            _SQL = " SELECT TESTRESULT.BMC_SLNO, "
            _SQL += "progroup.PGN_ORDER,"
            _SQL += "progroup.PGC_DESC,"
            _SQL += "  TESTRESULT.BMC_CNT, "
            _SQL += "  TESTRESULT.TSC_WORKLISTNO, "
            _SQL += "  TESTRESULT.PD_CODE, "
            _SQL += "  TESTRESULT.TSC_MAIN_PDCODESUB, "
            _SQL += "  TESTRESULT.TSC_PDCODESUB, "
            _SQL += "  TESTRESULT.TSC_UNITS, "
            _SQL += "  TESTRESULT.TSC_RESULT, "
            _SQL += "  TESTRESULT.TSN_RESULT, "
            _SQL += "  TESTRESULT.TSC_NORMAL, "
            _SQL += "  NVL (TESTRESULT.TSN_FROM_NORM, 0) TSN_FROM_NORM, "
            _SQL += "  NVL (TESTRESULT.TSN_TO_NORM, 0) TSN_TO_NORM, "
            ' When the result line has no LT_CODE, or has 'N', the LT_CODE of the session's user
            ' is taken from the users table instead.
            _SQL += "  DECODE (NVL (TESTRESULT.LT_CODE, 'N'), 'N', "
            _SQL += "  (SELECT LT_CODE FROM users WHERE us_code = ? "
            ' OLE DB binds "?" markers by position, not by name, so this value must be added first
            ' because its marker is the first in the text. Every later AddWithValue has to follow
            ' the order in which its marker is appended. A missing session UserCode is sent as
            ' DBNull, so the subquery matches no user and yields NULL.
            cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), DBNull.Value))
            _SQL += "  ), TESTRESULT.LT_CODE) LT_CODE, "
            _SQL += "  NVL (TESTRESULT.TSC_ENTERED, 'N') TSC_ENTERED, "
            _SQL += "  NVL (TESTRESULT.TSC_CHECKED, 'N') TSC_CHECKED, "

            _SQL += "  TESTRESULT.TSC_PRINTED, "
            _SQL += "  TESTRESULT.TSC_PREPUSCODE, "
            _SQL += "  TESTRESULT.TSD_ENTDATE, "
            _SQL += "  TESTRESULT.tdc_resultflag, "
            _SQL += "  BILLMAST.BM_NO, "
            _SQL += "  BILLMAST.PT_NO, "
            _SQL += "  BILLMAST.BMC_IPOP,BILLMAST.IP_NO,BILLMAST.DO_CODE, "
            _SQL += "  SALUTATION.SAC_ALIAS, "
            _SQL += "  BILLMAST.PTC_NAME, "
            _SQL += "  DOCTOR.DOC_NAME, "
            _SQL += "  BILLMAST.PTN_YEARAGE, "
            _SQL += "  BILLMAST.PTN_MONTHAGE, "
            _SQL += "  BILLMAST.PTN_DAYAGE, "
            _SQL += "  BILLMAST.PTC_SEX, "
            _SQL += "  prodescription.pdc_desc Test, "
            ' A normal type stored on the result line overrides the one defined on the procedure.
            _SQL += "  NVL (TESTRESULT.TSC_normtype, prodescription.pdc_normtype) pdc_normtype, "
            _SQL += "  TESTRESULT.TGN_NO, "
            _SQL += "  NVL (pdc_viewinchecking, 'N') pdc_viewinchecking, "
            _SQL += "  NVL (PDC_RESULTROUND, 'N') PDC_RESULTROUND, "
            _SQL += "  NVL (PDN_RESULTROUND, 0) PDN_RESULTROUND, "
            _SQL += "  NVL (PDC_FORMULA, '') PDC_FORMULA, "
            _SQL += "  TESTRESULT.testremarks, "
            _SQL += "  testresult.tsc_method, "
            _SQL += "  NVL (testresult.smc_slno, 'N') smc_slno, "
            ' Builds a readable age of the sample collection as "hours, minutes", folding whole
            ' days into hours. A sample taken 1 day 3 hours 15 minutes ago gives "27 Hours, 15
            ' Minutes". Cancelled collections are ignored, and the value is NULL when no
            ' collection matches.
            _SQL += "(Select Distinct (Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date))||' Hours, '"
            _SQL += "||Extract(Minute From Systimestamp - Smc_Date) ||' Minutes' "
            _SQL += "From Samplecollection "
            _SQL += "Where Smc_Slno = Testresult.Smc_Slno "
            _SQL += "And Nvl(Smc_Cancel,'N') = 'N' "
            _SQL += "And Samplecollection.Bmc_Slno = Billmast.Bmc_Slno "
            _SQL += "And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Elapsetime,"
            ' Gives the sample age in minutes, with precision set by the procedure's Pdn_Durtype.
            ' With the same age of 1 day 3 hours 15 minutes, 'D' gives 1440 (whole days only), 'H'
            ' gives 1620, 'M' gives 1635 and any other type gives 0.
            _SQL += "(Select Distinct Decode(Prodescription.Pdn_Durtype,'D',Extract(Day From Systimestamp - Smc_Date) * 24 * 60,"
            _SQL += "'H',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60,'M',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60 + Extract(Minute From Systimestamp - Smc_Date),0) "
            _SQL += "From Samplecollection "
            _SQL += "Where Smc_Slno = Testresult.Smc_Slno "
            _SQL += "And Nvl(Smc_Cancel,'N') = 'N' "
            _SQL += "And Samplecollection.Bmc_Slno = Billmast.Bmc_Slno "
            _SQL += "And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Actelapsetime, "
            ' Converts the procedure's allowed duration into minutes so that it can be compared
            ' directly with Actelapsetime. For example, a duration of 2 gives 2880 for 'D', 120
            ' for 'H' and 2 for 'M'.
            _SQL += "Decode(Prodescription.Pdn_Durtype,'D',Prodescription.Pdn_Duration * 24 * 60,"
            _SQL += "'H',Prodescription.Pdn_Duration * 60,'M',Prodescription.Pdn_Duration,0) Pdn_Duration, "
            ' '.' marks a missing test-level report type, so the procedure's own PDC_REPTYPE is
            ' used only when PDC_testreptype is NULL.
            _SQL += "  DECODE (NVL (PDC_testreptype, '.'), '.', PDC_REPTYPE, PDC_testreptype) PDC_REPTYPE, "
            ' The current result values are selected a second time under OLD aliases, so the
            ' returned table carries both the value as loaded and a column that can be edited.
            _SQL += "  TESTRESULT.TSC_RESULT TSC_RESULTOLD, "
            _SQL += "  TESTRESULT.TSN_RESULT TSN_RESULTOLD, "
            _SQL += "  TSC_MACHINERESULT, "
            _SQL += "  billmast.bmd_date, "
            _SQL += "  Panic_From, "
            _SQL += "  Panic_To, "
            _SQL += "  NVL (tsc_panic, 'N') tsc_panic, "
            _SQL += "  BILLMAST.mh_code, "
            _SQL += "  TESTRESULT.BMD_COLL BMD_COLL, "
            _SQL += "  TESTRESULT.tsc_provresult_uscode, "
            _SQL += "  TESTRESULT.tsd_provresult_date, "
            _SQL += "  TESTRESULT.TSC_advice, "
            _SQL += "  TESTRESULT.TSC_DRREMARKS, "
            _SQL += "  NVL (BILLMAST.BMC_MLC, 'N') BMC_MLC, "
            _SQL += "  TESTRESULT.TM_CODE, "
            ' A symbol stored on the result line wins. Otherwise the symbol linked to the
            ' procedure through LSN_ID is used.
            _SQL += "  NVL (TESTRESULT.TSC_RESULTSYMBOL, "
            _SQL += "  (SELECT LABRESULTSYMBOLS.LSC_SYMBOL "
            _SQL += "  FROM LABRESULTSYMBOLS "
            _SQL += "  WHERE PRODESCRIPTION.LSN_ID = LABRESULTSYMBOLS.LSN_ID "
            _SQL += "  )) TSC_RESULTSYMBOL, "
            _SQL += "  TESTRESULT.TSC_TESTGROUPREMARK, "
            _SQL += "  NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
            _SQL += "  NVL (TESTRESULT.TTC_PTTYPE, 'NO') TTC_PTTYPE, "
            _SQL += "  (SELECT PDC_DESC FROM prodescription WHERE pd_code = tsc_main_pdcodesub "
            _SQL += "  ) AS SubProcedure, "
            _SQL += "  (SELECT PDC_DESC "
            _SQL += "  FROM prodescription "
            _SQL += "  WHERE prodescription.pd_code = TESTRESULT.PD_CODE "
            _SQL += "  ) AS MainProcedure, "
            _SQL += "  TESTRESULT.PANIC_FROM, "
            _SQL += "  TESTRESULT.PANIC_TO, "
            _SQL += "  prodescription.PDC_RESULTREMARK, "
            _SQL += "  testresult.TSC_INTERPRETATION, "
            _SQL += "  NVL (testresult.TSC_NORMTYPE, 'C') TSC_NORMTYPE, "
            _SQL += "  INITCAP (MultiHospital.MHC_DESC) HospitalName, "
            _SQL += "  testresult.bmd_coll, "
            _SQL += "  'false' DfltMthd, "
            _SQL += "  NVL (prodescription.PDC_INTERPRETATION, 'N') PDC_INTERPRETATION, "
            _SQL += "  BILLMAST.BMC_DOCODE, "
            _SQL += "  (SELECT DOC_NAME FROM doctor WHERE do_code = BILLMAST.BMC_DOCODE "
            _SQL += "  ) AS RefDocotr, "
            _SQL += "  BILLMAST.SA_CODE, "
            _SQL += "  SAMPLECOLLECTION.SMC_DATE, "
            _SQL += "  (SELECT PDC_INTERPRETATION "
            _SQL += "  FROM VW_PRODESCRIPTION "
            _SQL += "  WHERE VW_PRODESCRIPTION.pd_code = PRODESCRIPTION.PD_CODE "
            _SQL += "  AND VW_PRODESCRIPTION.MH_CODE   = BILLMAST.MH_CODE "
            _SQL += "  ) PDC_INTERPRETATION_MULTI, "
            _SQL += "  (SELECT PDC_INTERPRETATION "
            _SQL += "  FROM VW_PRODESCRIPTION "
            _SQL += "  WHERE VW_PRODESCRIPTION.pd_code = testresult.PD_CODE "
            _SQL += "  AND VW_PRODESCRIPTION.MH_CODE   = BILLMAST.MH_CODE "
            _SQL += "  ) GroupInterPretationView, "
            _SQL += "  NVL (TSC_ABNORMAL, 'N') TSC_ABNORMAL, "
            _SQL += "  BILLMAST.DO_CODE, "
            ' A NULL panic-information date is first turned into a fixed sentinel date and then
            ' mapped to an empty string, so the column is either '' or text in dd/MM/yyyy form,
            ' never NULL.
            _SQL += "  DECODE (NVL (TSD_PANICINFODATE, TO_DATE ('01/01/0001', 'dd/MM/yyyy')), TO_DATE ('01/01/0001', 'dd/MM/yyyy'), '', TO_CHAR (TSD_PANICINFODATE, 'dd/MM/yyyy')) TSD_PANICINFODATE, "
            _SQL += "  TSC_PANICTOWHOM, "
            _SQL += "  (SELECT EQ_NAME FROM equipments WHERE EQUIPMENTS.EQ_CODE = TESTRESULT.EQ_CODE "
            _SQL += "  ) EQ_NAME, "
            _SQL += "  TESTRESULT.EQ_CODE, "
            ' If no interpretation row has been saved for this exact bill, count, procedure and
            ' sub-procedure, the hospital-level procedure interpretation is shown. Otherwise the
            ' saved text is shown.
            _SQL += "  CASE "
            _SQL += "      (SELECT COUNT (*) "
            _SQL += "      FROM testresultinterpretation A "
            _SQL += "      WHERE A.bmc_slno    = TESTRESULT.bmc_slno "
            _SQL += "      AND A.bmc_cnt       = TESTRESULT.bmc_cnt "
            _SQL += "      AND A.pd_code       = TESTRESULT.pd_code "
            _SQL += "      AND A.TSC_PDCODESUB = TESTRESULT.TSC_PDCODESUB "
            _SQL += "      ) "
            _SQL += "    WHEN 0 "
            _SQL += "    THEN procinterpretation.PDC_INTERPRETATION "
            _SQL += "    ELSE testresultinterpretation.tsc_interepretation "
            _SQL += "  END tsc_interepretation, "
            ' Gives the same choice for the whole group: a saved row with tsc_group 'Y' whose
            ' sub-procedure equals the main procedure code wins over the group procedure's default
            ' interpretation held in the NP alias.
            _SQL += "  CASE "
            _SQL += "      (SELECT COUNT (*) "
            _SQL += "      FROM testresultinterpretation A "
            _SQL += "      WHERE A.bmc_slno         = TESTRESULT.bmc_slno "
            _SQL += "      AND A.bmc_cnt            = TESTRESULT.bmc_cnt "
            _SQL += "      AND A.pd_code            = TESTRESULT.pd_code "
            _SQL += "      AND A.TSC_PDCODESUB      = TESTRESULT.pd_code "
            _SQL += "      AND NVL (tsc_group, 'N') = 'Y' "
            _SQL += "      ) "
            _SQL += "    WHEN 0 "
            _SQL += "    THEN NP.PDC_INTERPRETATION "
            _SQL += "    ELSE SI.tsc_interepretation "
            _SQL += "  END GroupInterpretation, "
            _SQL += " Progroup.Pg_Code "
            ' The tables are joined in old Oracle style. Tables marked (+) in the WHERE clause are
            ' optional, while SALUTATION, DOCTOR, prodescription, MultiHospital and progroup are
            ' inner joins, so a result line missing any of those rows is not returned.
            _SQL += " FROM TESTRESULT,progroup, "
            _SQL += "   BILLMAST, "
            _SQL += "   SALUTATION, "
            _SQL += "   DOCTOR, "
            _SQL += "   prodescription, "
            _SQL += "   MultiHospital, "
            _SQL += "   samplecollection, "
            _SQL += "   testresultinterpretation, "
            _SQL += "   procinterpretation, "
            _SQL += "   testresultinterpretation SI, "
            _SQL += "   procinterpretation NP "
            _SQL += " WHERE BILLMAST.BMC_SLNO      = TESTRESULT.BMC_SLNO "
            ' The sample collection is outer-joined, so results without a collected sample still
            ' appear, with NULL sample columns.
            _SQL += " AND TESTRESULT.SMC_SLNO      = SAMPLECOLLECTION.SMC_SLNO(+) "
            _SQL += " AND testresult.BMC_SLNO      = SAMPLECOLLECTION.BMC_SLNO(+) "
            _SQL += " AND TESTRESULT.BMC_CNT       = SAMPLECOLLECTION.BMC_CNT(+) "
            _SQL += " AND testresult.TSC_PDCODESUB = SAMPLECOLLECTION.PD_CODE(+) "
            _SQL += " AND SALUTATION.SA_CODE       = BILLMAST.SA_CODE "
            _SQL += " AND DOCTOR.DO_CODE           = BILLMAST.DO_CODE "
            _SQL += " AND testresult.TSC_PDCODESUB = prodescription.pd_code "
            _SQL += " AND MultiHospital.MH_CODE    = BILLMAST.MH_CODE "
            _SQL += " AND TESTRESULT.bmc_slno      = testresultinterpretation.bmc_slno(+) "
            _SQL += " AND testresult.bmc_cnt       = testresultinterpretation.bmc_cnt(+) "
            _SQL += " AND TESTRESULT.pd_code       = testresultinterpretation.pd_code(+) "
            _SQL += " AND TESTRESULT.TSC_PDCODESUB = testresultinterpretation.TSC_PDCODESUB(+) "
            ' The default interpretation is matched on the result line's hospital code as well as
            ' the sub-procedure, so each hospital can keep its own default text.
            _SQL += " AND TESTRESULT.TSC_PDCODESUB = PROCINTERPRETATION.PD_CODE(+) "
            _SQL += " AND TESTRESULT.tsc_mhcode    = PROCINTERPRETATION.mh_code(+) "
            _SQL += " AND TESTRESULT.bmc_slno      = SI.bmc_slno(+) "
            _SQL += " AND testresult.bmc_cnt       = SI.bmc_cnt(+) "
            _SQL += " AND TESTRESULT.pd_code       = Si.pd_code(+) "
            _SQL += " AND TESTRESULT.pd_code       = SI.TSC_PDCODESUB(+) "
            ' Keeping the constant condition with (+) leaves SI optional. Without the (+), result
            ' lines that have no group interpretation would be dropped.
            _SQL += " AND SI.tsc_group(+)          = 'Y' "
            _SQL += " AND TESTRESULT.PD_CODE       = NP.PD_CODE(+) "
            _SQL += " AND TESTRESULT.tsc_mhcode    = NP.mh_code(+)"
            _SQL += "   and prodescription.pg_code=progroup.pg_code  "

            ' When outside result entry is switched off, lines flagged as tested outside are
            ' excluded, and a NULL flag counts as 'N'.
            If oLabParameterSet.OutsideResultEntry = "N" Then
                _SQL &= "            and nvl(TESTRESULT.TSC_TESTOUTSIDE,'N')='N' "
            End If

            ' Each filter is trimmed before binding, and blank values add neither text nor a
            ' parameter, which keeps markers and parameters in step.
            If _BmcSlno.Trim.Length > 0 Then
                _SQL &= " AND  testresult.bmc_slno = ?   "
                cmd.Parameters.AddWithValue("?", _BmcSlno.Trim)
            End If
            If Pd_Code.Trim.Length > 0 Then
                _SQL &= " AND  testresult.pd_code = ?   "
                cmd.Parameters.AddWithValue("?", Pd_Code.Trim)
            End If

            If bmc_cnt.Trim.Length > 0 Then
                _SQL &= " AND  testresult.bmc_cnt = ?      "
                cmd.Parameters.AddWithValue("?", bmc_cnt.Trim)
            End If

            If LB_Outlet.Trim.Length > 0 Then
                _SQL &= " AND testresult.LABOUTLET = ?   "
                cmd.Parameters.AddWithValue("?", LB_Outlet.Trim)
            End If

            ' The codes are also trimmed of a trailing comma.
            If pg_codes.Trim.Length > 0 Then
                Dim pgPlaceholders As New System.Collections.Generic.List(Of String)
                ' The codes arrive as a comma list that may be quoted. For example, "'01','02',"
                ' becomes 01 and 02, which are bound as two parameters, and pg_codes becomes "?,?"
                ' for the IN list.
                For Each pgCode As String In pg_codes.Replace("'", "").TrimEnd(","c).Split(","c)
                    pgPlaceholders.Add("?")
                    cmd.Parameters.AddWithValue("?", pgCode)
                Next
                pg_codes = String.Join(",", pgPlaceholders.ToArray())
                ' The group filter is applied either to the group stored on the result line or to
                ' the group of the procedure, depending on the lab setting.
                If oLabParameterSet.TestGroupWiseFilter = "Y" Then
                    _SQL &= " AND testresult.pg_code in (" & pg_codes.Trim & ")    "
                Else
                    _SQL &= " and prodescription.PG_CODE in ( "
                    _SQL &= pg_codes
                    _SQL &= ")"
                End If

            End If

            If ResultType.Trim() = "N" Then
                _SQL &= " and ( decode(nvl(PDC_testreptype,'.'),'.',PDC_REPTYPE,PDC_testreptype)='N' or "
                _SQL &= " decode(nvl(PDC_testreptype,'.'),'.',PDC_REPTYPE,PDC_testreptype)='I' OR "
                _SQL &= " decode(nvl(PDC_testreptype,'.'),'.',PDC_REPTYPE,PDC_testreptype)='X' )  "
            End If

            ' _Filter is not parameterised, and it comes after all the bound filters. Any "?"
            ' inside it would shift the positional binding of the parameters.
            If _Filter.Trim.Length > 0 Then
                _SQL &= _Filter
            End If

            ' With "A", only results whose sample was accepted are returned. With "Y", only
            ' results with a linked sample number are returned. Any other value applies no sample
            ' filter.
            If oLabParameterSet.SCRequired = "A" Then
                _SQL &= " and nvl(testresult.TSC_SMPACCEPTED,'N')='Y'"
            ElseIf oLabParameterSet.SCRequired = "Y" Then
                _SQL &= " and nvl(testresult.SMC_SLNO,'N') <> 'N'"
            End If

            _SQL &= "   ORDER BY TESTRESULT.BMC_CNT,TESTRESULT.TGN_NO  "
            cmd.CommandText = _SQL
            ' DataTable.Load reads the whole reader, so the connection is only needed until this
            ' block ends.
            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            ' The log entry records the declaring type, the method name, the exception message and
            ' the request URL. Reading HttpContext.Current.Request assumes that the call runs
            ' inside a web request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposal runs whether the query succeeded or failed, so no connection stays open
            ' after an exception.
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the lab methods together with the user who set each one as default and the date it was
    ''' set. Methods are ordered with TSC_DEFAULT descending, so 'Y' sorts before 'N' and the
    ''' default comes first, followed by the rest by name. An empty table means no rows matched.
    ''' </summary>
    Public Function GetLabMethod(Optional ByVal _FIlter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim _SQL As String = ""
        Dim _Filstr As String = ""
        Try

            cn.ConnectionString = _AppSettings.GetConnectionString
            cn.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            cmd.Connection = cn
            _SQL = "  Select distinct"
            _SQL += "   LABMETHOD.TSC_METHOD,"
            _SQL += "    LABMETHOD.TM_CODE,"
            _SQL += "      LABMETHOD.TSC_DEFAULT ,TSC_DEFAULTUSCODE,USERS.USC_NAME,TSD_DEFAULTDATE  "
            _SQL += "       FROM LABMETHOD ,users"
            _SQL += " Where  "
            ' The users table is outer-joined, so methods that no user has marked as default still
            ' appear, with NULL user columns.
            _SQL += "  LABMETHOD.TSC_DEFAULTUSCODE=USERS.US_CODE(+) "

            ' The join condition is the only fixed WHERE clause, so a non-blank filter must begin
            ' with AND. The filter is trimmed and appended as raw SQL.
            If _FIlter.Trim.Length > 0 Then
                _SQL &= _FIlter.Trim
            End If

            _SQL &= "     ORDER BY TSC_DEFAULT DESC, LABMETHOD.TSC_METHOD ASC"


            cmd.CommandText = _SQL
            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns only the active methods, those with TSC_STATUS 'Y', as code, name and default flag
    ''' sorted by name. Unlike GetLabMethod, it does not join users.
    ''' </summary>
    Public Function GetLabMethodFill(Optional ByVal _FIlter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim _SQL As String = ""
        Dim _Filstr As String = ""
        Try

            cn.ConnectionString = _AppSettings.GetConnectionString
            cn.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            cmd.Connection = cn
            _SQL = "  SELECT DISTINCT  LABMETHOD.TM_CODE, LABMETHOD.TSC_METHOD,"
            _SQL += "        LABMETHOD.TSC_DEFAULT"
            _SQL += "       FROM LABMETHOD "
            ' Any extra filter is appended right after the status condition, so it has to start
            ' with AND.
            _SQL += " Where TSC_STATUS= 'Y'  "

            If _FIlter.Trim.Length > 0 Then
                _SQL &= _FIlter.Trim
            End If

            _SQL &= "     ORDER by LABMETHOD.TSC_METHOD ASC"


            cmd.CommandText = _SQL
            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns every result symbol with surrounding spaces removed. It reads the same table that
    ''' supplies the fallback TSC_RESULTSYMBOL in GetNormalValueResult.
    ''' </summary>
    Public Function GetSymbol() As DataTable
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim _SQL As String = ""
        Dim _Filstr As String = ""
        Try
            cn.ConnectionString = _AppSettings.GetConnectionString
            cn.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            cmd.Connection = cn
            ' No ORDER BY is used, so rows come back in whatever order the database returns them.
            _SQL = "SELECT trim(LABRESULTSYMBOLS.LSC_SYMBOL) LSC_SYMBOL FROM LABRESULTSYMBOLS    "
            cmd.CommandText = _SQL
            Using rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function


End Class
