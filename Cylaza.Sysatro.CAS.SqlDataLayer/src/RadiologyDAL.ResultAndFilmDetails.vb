' Reads radiology data for the screens: film lines and booking rows for a bill item, the full scan
' result record, scan numbers, bill header data for result entry, doctor lists, and the contrast
' and film-size masters. Every function opens its own connection, builds one SQL string, adds
' parameters in the same order as its placeholders, loads the reader into a new DataTable, and
' closes the connection. Any exception is logged through AppSettings.SaveTextToFile and the
' function returns Nothing rather than throwing, so callers must treat Nothing as failure and an
' empty table as no match. All functions except one use OleDb with positional "?" placeholders;
' GetRadiologyResult uses OracleClient with its own connection string and a named bind variable.
Imports System.Data.SqlClient

Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OleDb

Imports System.Data.OracleClient

Partial Public Class RadiologyDAL
    ''' <summary>
    ''' Returns the saved film lines for one bill item, keyed by bill serial, procedure code and
    ''' bill count, with the film size description joined in. A Nothing argument makes Trim throw
    ''' inside the Try, so the call is logged and returns Nothing.
    ''' </summary>
    Public Function GetRadiologyFilimDetails(ByVal BmcSlno As String, ByVal pd_code As String, ByVal BmcCnt As String) As DataTable
        Dim objAppSetting As New AppSettings
        ' The connection and command are created outside the Try, so the Finally block can always
        ' dispose them, whether the query succeeded or failed.
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dtAccount As New DataTable
        Dim strSql As String = ""
        Dim strCriteria As String = ""


        Try
            objCon.ConnectionString = objAppSetting.GetConnectionString()

            objCon.Open()
            objCmd.Connection = objCon

            ' The constant columns Saved = 1 and Removed = 0 are added to every row, so each line
            ' loaded from the database starts with those flag values for the caller.
            strSql = "   SELECT radiologyfilmdetl.*, FLC_DESC,1 Saved,0 Removed"
            strSql += "     FROM radiologyfilmdetl, filmsize"
            ' This is an inner join on FL_CODE, so a film line whose film code has no filmsize row
            ' is left out of the result.
            strSql += "    WHERE radiologyfilmdetl.FL_CODE = filmsize.FL_CODE"
            ' Each IN list holds a single placeholder, so it matches one value exactly, like an
            ' equality test; a comma-separated argument is compared as one whole string.
            strSql += "      and  bmc_slno in (?) AND pd_code in (?) AND bmc_cnt in (?)"
            ' OleDb binds "?" placeholders by position and ignores these names, so the Add calls
            ' must stay in the order slno, pd_code, cnt to match the WHERE clause above.
            objCmd.Parameters.AddWithValue("@BmcSlno", BmcSlno.Trim())
            objCmd.Parameters.AddWithValue("@PdCode", pd_code.Trim)
            objCmd.Parameters.AddWithValue("@BmcCnt", BmcCnt.Trim())

            strSql += "   ORDER BY FLC_DESC "
            objCmd.CommandText = strSql
            ' DataTable.Load reads the whole reader, and the Using block closes it before the
            ' connection is closed on the next steps.
            Using dtrResults As OleDbDataReader = objCmd.ExecuteReader
                dtAccount.Load(dtrResults)
            End Using
            ' Close runs only on the success path; if anything throws, the connection is released
            ' by Dispose in the Finally block.
            objCon.Close()

            Return dtAccount
        Catch ex As Exception
            ' The log entry builds the class and method names by reflection and adds the request
            ' URL from HttpContext.Current, so this path expects to run inside a web request.
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing instead of an empty table tells the caller the query failed rather
            ' than found no rows.
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Loads one scan result by scan number from the Oracle source, joined with the bill header,
    ''' salutation and optional report form, plus looked-up names for the referring doctor,
    ''' radiologist, anaesthetist, equipment, procedure and bed.
    ''' </summary>
    Public Function GetRadiologyResult(ByVal ScanNo As String) As DataTable
        Dim objAppSetting As New AppSettings
        Dim objCon As New OracleConnection
        Dim objCmd As New OracleCommand
        Dim dtAccount As New DataTable
        Dim strSql As String = ""
        Dim strCriteria As String = ""


        Try
            ' This uses a different connection string from the OleDb functions, and an
            ' OracleConnection, so the SQL below can use Oracle syntax such as NVL, DECODE and
            ' (+).
            objCon.ConnectionString = objAppSetting.GetConnectionStringForFunc() ' oracle connection

            objCon.Open()
            objCmd.Connection = objCon

            strSql = "             SELECT scanresult.src_repeatremarks,scanresult.SRC_RADORDERNO,"
            ' NVL turns a null preliminary flag into 'N', so the caller always sees Y or N;
            ' BMC_MLC, SRC_HTMLDATA and SCAN_CHECKED are defaulted in the same way.
            strSql += "         scanresult.scn_repeatcount,Nvl(scanresult.SRC_PRILIMINARY,'N') SRC_PRILIMINARY,"
            strSql += "         billmast.bm_no,"
            strSql += "         billmast.bmd_date,"
            strSql += "         billmast.bmc_docode,"
            strSql += "         billmast.do_code,"
            strSql += "         scanresult.pd_code,"
            strSql += "         billmast.ip_no,"
            strSql += "         scanresult.BMC_SLNO,"
            strSql += "         scanresult.SCAN_NO,"
            strSql += "         scanresult.scandata,"
            strSql += "         scanresult.PT_NO,"
            strSql += "         scanresult.SCAN_DATE,"
            strSql += "         (billmast.PTC_NAME) PTC_PTNAME,"
            strSql += "         scanresult.SA_CODE,"
            strSql += "         billmast.ptc_sex,"
            ' DECODE maps 'F' to Female and every other value, including null, to Male. For
            ' example, ptc_sex 'M' or an empty value both give Male.
            strSql += "         DECODE (billmast.ptc_sex, 'F', 'Female', 'Male') sex,"
            strSql += "         billmast.PTN_YEARAGE,"
            strSql += "         billmast.PTN_MONTHAGE,"
            strSql += "         billmast.PTN_DAYAGE,"
            strSql += "         scanresult.FORMID,"
            strSql += "         scanresult.impression,"
            strSql += "         salutation.sac_alias,"
            strSql += "         formatedform.data_code,"
            strSql += "         billmast.bmc_nationality,"
            strSql += "         SRC_RADDOCODE,"
            strSql += "         SRC_EQCODE,"
            strSql += "         NVL (BMC_MLC, 'N') BMC_MLC,"
            strSql += "         nvl(scanresult.SRC_HTMLDATA,'N') SRC_HTMLDATA, (select DOC_NAME from doctor where DOCTOR.DO_CODE=BILLMAST.DO_CODE) DOC_NAME,SCAN_ENTDATE,"
            ' This is a scalar subquery on the bill detail for the same serial, count and
            ' procedure. No match gives null. More than one matching row makes Oracle raise an
            ' error, which reaches the catch block and returns Nothing.
            strSql += "          (SELECT NVL (BDC_ONCALL, 'N') FROM (BILLDETL) WHERE(BILLDETL.BMC_SLNO = scanresult.BMC_SLNO) and BILLDETL.BMC_CNT=scanresult.BMC_CNT      AND BILLDETL.PD_CODE = SCANRESULT.PD_CODE) BDC_ONCALL, "
            strSql += "         (SELECT DOC_NAME FROM DOCTOR WHERE DOCTOR.DO_CODE=SCANRESULT.SRC_RADDOCODE) Radiologist,"
            strSql += "         (select EQ_NAME  from  equipments where equipments.EQ_CODE=SCANRESULT.SRC_EQCODE) Equipment,FORMATEDFORM.REPORTNAME,   "
            strSql += "             (Select pdc_desc From prodescription Where pd_code=scanresult.pd_code) pdc_desc,SCAN_ENTUSCODE,salutation.sa_code,"
            strSql += "   (select pg_code from prodescription where pd_code=scanresult.PD_CODE) PG_CODE,nvl(SCAN_CHECKED,'N') SCAN_CHECKED,SCANRESULT.AN_CODE,SCANRESULT.SRC_ANAESTHESIA,SCANRESULT.SRC_REMARKS, "
            strSql += "  (SELECT DOC_NAME FROM DOCTOR WHERE scanresult.SRC_ANDOCODE = doctor.DO_CODE)  Anesthesiologist,"
            ' The bed number comes from the admission of the bill's IP number. An outpatient bill
            ' with no admission gives a null BedNo, and more than one matching admission row
            ' raises an error, as above.
            strSql += "   (SELECT BED.BDC_NO "
            strSql += "          FROM IPADMISS, BED "
            strSql += "         WHERE     IPADMISS.IP_NO=BILLMAST.IP_NO                "
            strSql += "               AND IPADMISS.BD_CODE = BED.BD_CODE              "
            strSql += "        ) BedNo,"
            strSql += " SRC_ANDOCODE "

            strSql += "    FROM FORMATEDFORM,"
            strSql += "         scanresult,"
            strSql += "         salutation,"
            strSql += "         billmast"

            ' The bill and salutation joins are inner joins, so a scan whose bill serial or
            ' salutation code has no match returns no row at all.
            strSql += "   WHERE     billmast.bmc_slno = scanresult.bmc_slno"
            strSql += "         AND salutation.sa_code = scanresult.sa_code"
            ' The (+) makes the form join an outer join, so a scan with no form still returns,
            ' with data_code and REPORTNAME null.
            strSql += "         AND scanresult.formid = formatedform.formid(+)"
            ' Oracle binds by name here, so the order of the Add call does not matter. The value
            ' is trimmed, so " 123 " matches scan_no '123'.
            strSql += "         AND scan_no = :ScanNo"
            objCmd.Parameters.AddWithValue("ScanNo", ScanNo.Trim)
            objCmd.CommandText = strSql
            Using dtrResults As OracleDataReader = objCmd.ExecuteReader
                dtAccount.Load(dtrResults)
            End Using
            objCon.Close()

            Return dtAccount
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Finds the scan numbers recorded for one bill item. The result can have zero rows if no scan
    ''' has been entered yet, or several rows if the same item has more than one scan.
    ''' </summary>
    Public Function GetScanNo(ByVal bmcsalno As String, ByVal bmccnt As String, ByVal pdCode As String) As DataTable
        Dim objAppSetting As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dtAccount As New DataTable
        Dim strSql As String = ""
        Dim strCriteria As String = ""


        Try
            objCon.ConnectionString = objAppSetting.GetConnectionString()

            objCon.Open()
            objCmd.Connection = objCon

            strSql = "              SELECT scanresult.scan_no"
            strSql += "    FROM scanresult"
            strSql += "   WHERE     SCANRESULT.BMC_SLNO in (?)"
            ' Each parameter is added right after its placeholder is appended to the SQL text,
            ' which keeps the positional order correct when clauses are added or removed.
            objCmd.Parameters.AddWithValue("@BmcSlno", bmcsalno.Trim())
            strSql += "         AND SCANRESULT.BMC_CNT in (?)"
            objCmd.Parameters.AddWithValue("@BmcCnt", bmccnt.Trim())
            strSql += "         AND SCANRESULT.PD_CODE in (?) "
            objCmd.Parameters.AddWithValue("@PdCode", pdCode.Trim)
            objCmd.CommandText = strSql
            Using dtrResults As OleDbDataReader = objCmd.ExecuteReader
                dtAccount.Load(dtrResults)
            End Using
            objCon.Close()

            Return dtAccount
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the patient and bill header data for a bill serial and procedure code straight from the
    ''' bill tables, with procedure, doctor, group and bed looked up through scalar subqueries.
    ''' </summary>
    Public Function GetResultEntryDetailsFromBill(ByVal bmcsalno As String, ByVal pdCode As String) As DataTable
        Dim objAppSetting As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dtAccount As New DataTable
        Dim strSql As String = ""
        Dim strCriteria As String = ""


        Try
            objCon.ConnectionString = objAppSetting.GetConnectionString()

            objCon.Open()
            objCmd.Connection = objCon

            strSql = "               SELECT salutation.sac_alias,"
            strSql += "           billmast.bmd_date,"
            strSql += "           billmast.bm_no,"
            strSql += "           billmast.pt_no,"
            strSql += "           billmast.PTC_NAME,"
            strSql += "           billmast.ptc_sex,"
            ' Same gender mapping as in the scan result query: only 'F' gives Female.
            strSql += "           DECODE (billmast.ptc_sex, 'F', 'Female', 'Male') sex,"
            strSql += "           billmast.ptn_yearage,"
            strSql += "           billmast.ptn_monthage,"
            strSql += "           billmast.ptn_dayage,"
            strSql += "           billmast.sa_code,"
            strSql += "           billmast.do_code,"
            strSql += "           billmast.bmc_docode,"
            strSql += "           billmast.bmc_nationality,"
            strSql += "           BILLDETL.PD_CODE,"
            strSql += "           (SELECT pdc_desc"
            strSql += "              FROM prodescription"
            strSql += "             WHERE pd_code = BILLDETL.pd_code)"
            strSql += "              pdc_desc,"
            strSql += "           (SELECT DOC_NAME"
            strSql += "              FROM doctor"
            strSql += "             WHERE DOCTOR.DO_CODE = BILLMAST.DO_CODE)"
            strSql += "              DOC_NAME,"
            ' PG_CODE comes from a second subquery on prodescription instead of being joined, so a
            ' procedure missing from prodescription still returns its bill row, with pdc_desc and
            ' PG_CODE null.
            strSql += "           BILLDETL.BDC_RADORDERNO,billmast.ip_no,salutation.sa_code,(select pg_code from prodescription where pd_code=BILLDETL.PD_CODE) PG_CODE,"
            strSql += "   (SELECT BED.BDC_NO "
            strSql += "          FROM IPADMISS, BED "
            strSql += "         WHERE     IPADMISS.IP_NO=BILLMAST.IP_NO                "
            strSql += "               AND IPADMISS.BD_CODE = BED.BD_CODE              "
            strSql += "        ) BedNo, NVL(BMC_MLC,'N') BMC_MLC "

            strSql += "      FROM billmast, salutation, billdetl"
            ' The salutation join is an inner join, so a bill whose sa_code has no salutation row
            ' returns nothing.
            strSql += "     WHERE     billmast.sa_code = salutation.sa_code"
            strSql += "           AND BILLDETL.BMC_SLNO = billmast.bmc_slno"

            strSql += "           AND billmast.bmc_slno in (?)"
            objCmd.Parameters.AddWithValue("@BmcSlno", bmcsalno.Trim())

            ' The bill count is not filtered here, so one serial with the same procedure on
            ' several detail rows returns one row per detail line.
            strSql += "           AND BILLDETL.PD_CODE in (?)"
            objCmd.Parameters.AddWithValue("@PdCode", pdCode.Trim)
            objCmd.CommandText = strSql
            Using dtrResults As OleDbDataReader = objCmd.ExecuteReader
                dtAccount.Load(dtrResults)
            End Using
            objCon.Close()

            Return dtAccount
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active doctors whose department type matches DpcType, which defaults to 'R'. An
    ''' optional name filter narrows the list, and MH_Code is applied only when the hospital row is
    ''' flagged as central.
    ''' </summary>
    Public Function GetRadiologyDoctors(ByVal MH_Code As String, Optional ByVal _Filter As String = "", Optional ByVal DpcType As Char = "R"c) As DataTable
        Dim objAppSetting As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dtAccount As New DataTable
        Dim strSql As String = ""
        Dim strCriteria As String = ""


        Try
            objCon.ConnectionString = objAppSetting.GetConnectionString()

            objCon.Open()
            objCmd.Connection = objCon

            ' The first statement reads the hospital flag with no parameters. The same command
            ' object is then reused, so only the parameters added afterwards belong to the doctor
            ' query.
            strSql = "select nvl(HOSPITAL.HOC_CENTRALHOSPITAL,'N') from hospital"
            objCmd.CommandText = strSql
            ' ExecuteScalar returns the first column of the first row. NVL makes a null flag read
            ' as 'N', and any value other than "Y" selects the plain query in the Else branch.
            Dim chrHOCENTRALHOSPITAL = objCmd.ExecuteScalar
            If chrHOCENTRALHOSPITAL = "Y" Then
                ' In the central case, doctors are joined through doctor_multi and restricted to
                ' the given MH_CODE; DEFADOCTOR is a constant 'N' on every row.
                strSql = "            SELECT doctor.DOC_NAME,doctor.do_Code,'N' DEFADOCTOR"
                strSql += "      FROM doctor,"
                strSql += "           doctor_multi,"
                strSql += "           department,"
                strSql += "           speciality"
                strSql += "     WHERE     Doctor.do_code = doctor_multi.do_code"
                strSql += "           AND doctor.doc_STATUS = 'Y'"
                strSql += "           AND doctor.sp_code = speciality.sp_code"
                strSql += "           AND department.dp_code = speciality.dp_code"
                strSql += "           AND department.DPC_DPTYPE = ?"
                ' The parameters must be added in the order DpcType, MH_Code, filter, matching the
                ' "?" placeholders in the central query.
                objCmd.Parameters.AddWithValue("@DpcType", CStr(DpcType))
                strSql += "           AND doctor_multi.MH_CODE = ?"
                objCmd.Parameters.AddWithValue("@MhCode", MH_Code.Trim())
                If _Filter.Trim.Length > 0 Then
                    strSql += " and  upper(doctor.DOC_NAME) like ?"
                    ' The filter is trimmed, uppercased and wrapped in %, so " ab " becomes "%AB%"
                    ' and matches any name containing AB, whatever its case. A % or _ typed by the
                    ' user also acts as a wildcard.
                    objCmd.Parameters.AddWithValue("@Filter", "%" + _Filter.Trim.ToUpper + "%")
                End If
                strSql += "  ORDER BY doc_name"
            Else
                ' Without the central flag, MH_Code is ignored and the query has one or two
                ' placeholders, for the type and the optional filter.
                strSql = "            SELECT doctor.DOC_NAME,doctor.do_Code,'N' DEFADOCTOR"
                strSql += "      FROM doctor,"
                strSql += "           department,"
                strSql += "           speciality"
                strSql += "     WHERE   "
                strSql += "            doctor.doc_STATUS = 'Y'"
                strSql += "           AND doctor.sp_code = speciality.sp_code"
                strSql += "           AND department.dp_code = speciality.dp_code"
                strSql += "           AND department.DPC_DPTYPE = ?"
                objCmd.Parameters.AddWithValue("@DpcType", CStr(DpcType))
                If _Filter.Trim.Length > 0 Then
                    strSql += " and  upper(doctor.DOC_NAME) like ?"
                    objCmd.Parameters.AddWithValue("@Filter", "%" + _Filter.Trim.ToUpper + "%")
                End If
                strSql += "  ORDER BY doc_name"
            End If
            objCmd.CommandText = strSql
            Using dtrResults As OleDbDataReader = objCmd.ExecuteReader
                dtAccount.Load(dtrResults)
            End Using
            objCon.Close()

            Return dtAccount
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function


    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' This function fetch the booked Equipment and Doctor for Radiology.
    ''' This is used in Radiological Booking screen.
    ''' </summary>
    ''' <param name="BmcSlNo"></param>
    ''' <param name="BmcCnt"></param>
    ''' <param name="Pd_Code"></param>
    ''' <returns>Datatable</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' ------------------------------------------------------------------------------------------------

    Public Function GetRadiologyBookingDetails(ByVal BmcSlNo As String, ByVal BmcCnt As String, ByVal Pd_Code As String) As DataTable
        ' Returns the equipment and doctor booked for one bill item. Both joins are inner joins,
        ' so a booking whose equipment or doctor code has no master row is dropped.
        Dim objAppSetting As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dtAccount As New DataTable
        Dim strSql As String = ""
        Dim strCriteria As String = ""


        Try
            objCon.ConnectionString = objAppSetting.GetConnectionString()

            objCon.Open()
            objCmd.Connection = objCon

            strSql = "             SELECT EQ_NAME,"
            strSql += "          EQUIPMENTS.eq_code,"
            strSql += "          radiologybooking.DO_CODE,"
            strSql += "          DOCTOR.DOC_NAME"
            strSql += "     FROM EQUIPMENTS, radiologybooking, doctor"
            strSql += "    WHERE     EQUIPMENTS.eq_code = radiologybooking.eq_code"
            strSql += "          AND radiologybooking.DO_CODE = DOCTOR.DO_CODE"
            ' The parameter order is serial, procedure code, count, which is not the same as this
            ' function's argument order; the Add calls follow the placeholders, not the signature.
            strSql += "          AND bmc_slno in (?)"
            objCmd.Parameters.AddWithValue("@BmcSlno", BmcSlNo.Trim())
            strSql += "          AND pd_code in (?)"
            objCmd.Parameters.AddWithValue("@PdCode", Pd_Code.Trim)
            strSql += "          AND bmc_cnt in (?)"
            objCmd.Parameters.AddWithValue("@BmcCnt", BmcCnt.Trim())

            objCmd.CommandText = strSql
            Using dtrResults As OleDbDataReader = objCmd.ExecuteReader
                dtAccount.Load(dtrResults)
            End Using
            objCon.Close()

            Return dtAccount
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' This function fetch Contrast which are located on grid in Radiological Booking screen.
    ''' </summary>
    ''' <param name="_Filter"></param>
    ''' <returns>Datatable</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' The _Filter is used to fetach items by typing name in cell(2) in Grid.
    ''' </history>
    ''' ------------------------------------------------------------------------------------------------

    Public Function GetContrastsMaster(ByVal MhCode As String, Optional ByVal _Filter As String = "") As DataTable
        ' Lists active procedures flagged as contrast that the view links to the given MH_CODE.
        ' The optional filter does a case-insensitive substring match on the description.
        Dim objAppSetting As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dtAccount As New DataTable
        Dim strSql As String = ""
        Dim strCriteria As String = ""


        Try
            objCon.ConnectionString = objAppSetting.GetConnectionString()

            objCon.Open()
            objCmd.Connection = objCon

            strSql = "            SELECT prodescription.pd_Code, prodescription.pdc_desc"
            strSql += "       FROM prodescription, vw_prodescription"
            ' The inner join with vw_prodescription restricts contrasts to those mapped in the
            ' view for the requested MH_CODE; a procedure mapped twice there would appear twice.
            strSql += "      WHERE     PRODESCRIPTION.pd_code = vw_prodescription.pd_code"
            strSql += "            AND prodescription.pdc_status = 'Y'"
            strSql += "            AND prodescription.pdc_contrast = 'Y'"
            strSql += "            AND vw_prodescription.MH_CODE = ?"
            objCmd.Parameters.AddWithValue("@MhCode", MhCode.Trim())
            ' With an empty or all-blank filter, no second placeholder or parameter is added, so
            ' the placeholder count and the parameter count stay equal.
            If _Filter.Trim.Length > 0 Then
                strSql += "    and upper(prodescription.pdc_desc) like ?        "
                objCmd.Parameters.AddWithValue("@Filter", "%" + _Filter.Trim.ToUpper + "%")
            End If
            strSql += "   ORDER BY prodescription.pdc_desc"
            objCmd.CommandText = strSql
            Using dtrResults As OleDbDataReader = objCmd.ExecuteReader
                dtAccount.Load(dtrResults)
            End Using
            objCon.Close()

            Return dtAccount
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' This function fetch Film Details which are located on TextBox_005 in Radiological Booking screen.
    ''' </summary>
    ''' <param name="_Filter"></param>
    ''' <returns>Datatable</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' The _Filter is used to fetach items by typing in txtOther.
    ''' </history>
    ''' ------------------------------------------------------------------------------------------------

    Public Function GetFilmDetailsMaster(Optional ByVal _Filter As String = "") As DataTable
        ' Lists active film sizes ordered by description, optionally narrowed by a
        ' case-insensitive substring of the description.
        Dim objAppSetting As New AppSettings
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dtAccount As New DataTable
        Dim strSql As String = ""
        Dim strCriteria As String = ""


        Try
            objCon.ConnectionString = objAppSetting.GetConnectionString()

            objCon.Open()
            objCmd.Connection = objCon

            strSql = "                SELECT fl_Code, flc_desc"
            strSql += "        FROM filmsize"
            strSql += "       WHERE filmsize.flc_status = 'Y'"
            ' With an empty or blank filter, the command runs with no parameters at all, and every
            ' active film size is returned.
            If _Filter.Trim.Length > 0 Then
                strSql += "    and upper(flc_desc) like ?        "
                ' As with the doctor filter, "a4" becomes "%A4%", so matching ignores case and
                ' finds the text anywhere in flc_desc.
                objCmd.Parameters.AddWithValue("@Filter", "%" + _Filter.Trim.ToUpper + "%")
            End If
            strSql += "    ORDER BY flc_desc"
            objCmd.CommandText = strSql
            Using dtrResults As OleDbDataReader = objCmd.ExecuteReader
                dtAccount.Load(dtrResults)
            End Using
            objCon.Close()

            Return dtAccount
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure, the caller gets Nothing rather than an empty list, so it must check for
            ' Nothing before binding the result.
            Return Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function
End Class
