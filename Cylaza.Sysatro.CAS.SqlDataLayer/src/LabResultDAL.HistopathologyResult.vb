' Reads and saves histopathology report records in an Oracle database for the lab result data
' layer. GetHistoPathologyResult joins the report table with bill, test result, test description
' and doctor tables into one DataTable. It filters on a single test code, or, when FPrint is not
' "N", on comma-separated lists that BindInListValues turns into bind parameters.
' SaveHistopathologyResult runs every write in one transaction: it updates or inserts the report,
' saves the footer interpretation and writes an audit row. It then rolls everything back if the
' test is already checked, and otherwise updates the test result status. Both methods open their
' own connection per call and, on failure, log through AppSettings.SaveTextToFile and return
' Nothing or an "F" status instead of throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.DatabaseContants
Imports Cylaza.Sysatro.CAS.Core.Patient
Imports Cylaza.Sysatro.CAS.Core.EDVCharacteristic
Imports Cylaza.Sysatro.CAS.Core.Doctor

Imports System.Data.OracleClient
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns the joined report rows for one bill, or Nothing after any exception, so callers must
    ''' test for Nothing. With FPrint "N", pd_Code and Bmc_cnt are single exact values. Any other
    ''' FPrint value treats them as comma-separated lists, for example pd_Code "A1,B2" matching
    ''' either code. An empty Bmc_cnt drops the count filter, so every count of that bill and test
    ''' comes back.
    ''' </summary>
    Public Function GetHistoPathologyResult(ByVal Bmc_Slno As String, ByVal pd_Code As String, ByVal Bmc_cnt As String, Optional ByVal FPrint As Char = "N") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oledbcon As New OleDbConnection()
        Dim oledbcommand As New OleDbCommand()
        Dim oOrconnection As New OracleConnection()
        Dim OraCommand As New OracleCommand()
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim sOperator As String = ""
        Try
            ' The connection is opened before the query is built; a failure here lands in the
            ' Catch and yields Nothing.
            oOrconnection.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            oOrconnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            OraCommand.Connection = oOrconnection
            strSql = "  SELECT  HISTOPATHOLOGY.LAB_NO,     "
            strSql = strSql & "            HISTOPATHOLOGY.HDC_ADDITIONAL,     "
            strSql = strSql & "         HISTOPATHOLOGY.HPD_COLLECT,                "
            strSql = strSql & "         HISTOPATHOLOGY.HPD_RECVD,    "
            strSql = strSql & "         HISTOPATHOLOGY.HPD_REPORTON,  "
            strSql = strSql & "            HISTOPATHOLOGY.HPC_SPECIMEN,          "
            strSql = strSql & "            HISTOPATHOLOGY.HPC_HISTORY,    "
            strSql = strSql & "         HISTOPATHOLOGY.HPC_CLINICAL,          "
            strSql = strSql & "         HISTOPATHOLOGY.HPC_MACROSCOPIC,    "
            strSql = strSql & "         HISTOPATHOLOGY.HPC_MICROSCOPIC,    "
            strSql = strSql & "         HISTOPATHOLOGY.HPC_DIAGNOSIS,    "
            strSql = strSql & "            HISTOPATHOLOGY.HDC_COMMENT, "
            strSql = strSql & "            HISTOPATHOLOGY.DONE_BY, "
            strSql = strSql & "          HISTOPATHOLOGY.hpc_done, "
            strSql = strSql & "            HISTOPATHOLOGY.HPC_SLNO,    "
            strSql = strSql & "         HISTOPATHOLOGY.HPD_DATE,    "
            strSql = strSql & "         HISTOPATHOLOGY.US_CODE,    "
            strSql = strSql & "         HISTOPATHOLOGY.OU_CODE,    "
            strSql = strSql & "         HISTOPATHOLOGY.BMC_SLNO,     "
            strSql = strSql & "            HISTOPATHOLOGY.pd_code, "
            strSql = strSql & "          HISTOPATHOLOGY.HPC_CANCEL, "
            strSql = strSql & "          HISTOPATHOLOGY.HPC_DOCTOR, "
            strSql = strSql & "          HISTOPATHOLOGY.HDC_HOSP,           "
            strSql = strSql & "          HISTOPATHOLOGY.HDC_COMMENTDETL, "
            strSql = strSql & "            HISTOPATHOLOGY.HPC_SITETAKEN,             "
            ' nvl turns each unset check flag into 'N', so callers read 'N' rather than DBNull for
            ' unchecked sections.
            strSql = strSql & "           nvl(HISTOPATHOLOGY.HPC_HISCHECK,'N') HPC_HISCHECK, "
            strSql = strSql & "           nvl(HISTOPATHOLOGY.HPC_CLICHECK,'N') HPC_CLICHECK, "
            strSql = strSql & "            nvl(HISTOPATHOLOGY.HPC_SPECHECK,'N') HPC_SPECHECK, "
            strSql = strSql & "            nvl(HISTOPATHOLOGY.HPC_MACCHECK,'N') HPC_MACCHECK, "
            strSql = strSql & "            nvl(HISTOPATHOLOGY.HPC_MICCHECK,'N') HPC_MICCHECK, "
            strSql = strSql & "            nvl(HISTOPATHOLOGY.HPC_DIACHECK,'N') HPC_DIACHECK, "
            strSql = strSql & "            nvl(HISTOPATHOLOGY.HPC_SITCHECK,'N') HPC_SITCHECK, "
            strSql = strSql & "            nvl(HISTOPATHOLOGY.HPC_COMCHECK,'N') HPC_COMCHECK, "
            strSql = strSql & "            nvl(HISTOPATHOLOGY.HPC_CLINICALYCORELATED,'N') HPC_CLINICALYCORELATED, "
            ' entered and flg_prov_result are constant columns, and hpd_collectold repeats
            ' HPD_COLLECT, giving callers an untouched copy of the collection date beside the
            ' editable one.
            strSql = strSql & "            ''entered,HISTOPATHOLOGY.HPD_COLLECT hpd_collectold, "
            ' The scalar subquery must find at most one PROGROUP row per PG_CODE, otherwise Oracle
            ' raises an error for the whole query; no match just yields a null group name.
            strSql = strSql & "            'N' flg_prov_result,prodescription.pdc_desc,(SELECT PROGROUP.PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE = TESTRESULT.PG_CODE ) TESTGROUPNAME,nvl(testresult.TSC_PRINTED,'N') TSC_PRINTED,nvl(testresult.TSC_CHECKED,'N') TSC_CHECKED,TESTRESULT.LT_CODE , "
            ' ALIASNAME falls back to 'Dr.' when the double-check doctor has no salutation row.
            strSql = strSql & "  HISTOPATHOLOGY.HPC_FCHECKDOCODE, DOCTOR.DOC_QUAL,DOCTYPE.DTC_DESC,NVL(SALUTATION.SAC_ALIAS,'Dr.') ALIASNAME, "
            ' FCHECKDOCTOR strips dots from the alias and re-adds ". ", then initcaps the result.
            ' For example, alias "Dr." with name "ABC XYZ" gives "Dr. Abc Xyz". With no
            ' salutation, Oracle's null concatenation leaves ". Abc Xyz".
            strSql = strSql & "     initcap(replace(SALUTATION.SAC_ALIAS,'.','')|| '. ' ||  DOCTOR.DOC_NAME) FCHECKDOCTOR , HISTOPATHOLOGY.HPC_ADDENDUM,Nvl(Tsc_Addendumentered,'N') Tsc_Addendumentered "
            ' Comma joins make BILLMAST, testresult, HISTOPATHOLOGY and prodescription inner
            ' joins, so a report appears only when all four rows exist.
            strSql = strSql & "    FROM BILLMAST,testresult  , "
            strSql = strSql & "         HISTOPATHOLOGY ,prodescription ,DOCTOR,DOCTYPE,SALUTATION "
            strSql = strSql & "   WHERE ( HISTOPATHOLOGY.BMC_SLNO = BILLMAST.BMC_SLNO ) and HISTOPATHOLOGY.pd_code=prodescription.pd_code and "
            strSql = strSql & "          testresult.bmc_slno =BILLMAST.BMC_SLNO  and "
            strSql = strSql & "          TESTRESULT.TSC_PDCODESUB = HISTOPATHOLOGY.pd_code and "
            strSql = strSql & "          testresult.BMC_CNT  =HISTOPATHOLOGY.BMC_CNT AND "
            ' The (+) outer joins keep reports that have no double-check doctor code; the doctor,
            ' type and salutation columns then come back null.
            strSql = strSql & "              HISTOPATHOLOGY.HPC_FCHECKDOCODE=DOCTOR.DO_CODE(+) AND "
            ' DOCTYPE and SALUTATION hang off DOCTOR's outer-joined columns, so they are null
            ' whenever the doctor is.
            strSql = strSql & "               DOCTOR.DT_CODE=DOCTYPE.DT_CODE(+) AND  "
            strSql = strSql & "      DOCTOR.SA_CODE=SALUTATION.SA_CODE(+) AND "
            ' The bill number is trimmed and its quotes doubled before being placed inside the
            ' literal.
            strSql = strSql & "            ( HISTOPATHOLOGY.bmc_slno = '" & Bmc_Slno.Trim.Replace("'", "''") & "') and  "
            If FPrint = "N" Then
                ' Exact-match mode compares the trimmed code.
                strSql = strSql & "            ( HISTOPATHOLOGY.pd_code = '" & pd_Code.Trim.Replace("'", "''") & "')  "
            Else
                ' BindInListValues adds its parameters to OraCommand now, so this must run on the
                ' same command that is executed below. For example, "A1,B2" becomes
                ' ":pdcode0,:pdcode1".
                strSql = strSql & "             HISTOPATHOLOGY.pd_code in (" & BindInListValues(OraCommand, "pdcode", pd_Code.Trim) & ")  "
            End If

            ' A Nothing Bmc_cnt throws here, and the Catch turns that into a Nothing result.
            If Bmc_cnt.Length > 0 Then
                If FPrint = "N" Then
                    ' In single mode both tables are filtered on the same count. Unlike the bill
                    ' and code, the count is not trimmed.
                    strSql = strSql & " and  testresult.BMC_CNT='" & Bmc_cnt.Replace("'", "''") & "'"
                    strSql = strSql & " and  HISTOPATHOLOGY.BMC_CNT='" & Bmc_cnt.Replace("'", "''") & "'"
                Else
                    ' Only testresult.BMC_CNT is filtered in list mode; the testresult.BMC_CNT =
                    ' HISTOPATHOLOGY.BMC_CNT join applies the same set to the report. The distinct
                    ' "bmccnt" prefix keeps these parameter names apart from the ":pdcode" ones.
                    strSql = strSql & " and  testresult.BMC_CNT in (" & BindInListValues(OraCommand, "bmccnt", Bmc_cnt) & ")"
                End If
            End If
            OraCommand.CommandText = strSql
            ' DataTable.Load reads every row before the Using block disposes the reader.
            Using reader = OraCommand.ExecuteReader()
                dt.Load(reader)
            End Using
            oOrconnection.Close()
            Return dt
        Catch ex As Exception
            ' The log message reads HttpContext.Current.Request, so this path assumes a live web
            ' request. Without one, the Catch itself throws instead of returning Nothing.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Finally disposes the command and connection on both the success path and the
            ' failure path.
            OraCommand.Dispose()
            oOrconnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Splits a comma-separated list, honouring single-quoted items with '' as an escaped quote,
    ''' and binds each item as a separate parameter named ":" &amp; prefix &amp; index. It returns
    ''' the names joined by commas for an IN clause. For example, "'A,1', B" binds "A,1" and "B" and
    ''' returns ":p0,:p1" for prefix "p". An empty list still yields one empty-string parameter, and
    ''' a trailing comma adds an empty item.
    ''' </summary>
    Private Shared Function BindInListValues(ByVal cmd As OracleCommand, ByVal prefix As String, ByVal list As String) As String
        Dim values As New System.Collections.Generic.List(Of String)
        Dim current As New System.Text.StringBuilder()
        ' inQuote records whether the scanner is between an opening and a closing quote; commas
        ' inside quotes are kept as text.
        Dim inQuote As Boolean = False
        Dim idx As Integer = 0
        Do While idx < list.Length
            Dim c As Char = list(idx)
            If inQuote Then
                If c = "'"c Then
                    ' Inside quotes, a doubled quote stands for one literal quote, and idx skips
                    ' the second character. For example, 'O''K' gives O'K.
                    If idx + 1 < list.Length AndAlso list(idx + 1) = "'"c Then
                        current.Append("'"c)
                        idx += 1
                    Else
                        ' A lone quote closes the quoted run; characters after it up to the next
                        ' comma still join the same item, so 'A'B gives AB.
                        inQuote = False
                    End If
                Else
                    current.Append(c)
                End If
            ElseIf c = "'"c Then
                ' A quote outside a quoted run opens one wherever it appears and is not itself
                ' stored.
                inQuote = True
            ElseIf c = ","c Then
                ' Each item is trimmed as a whole, so spaces at the edges of quoted text are
                ' removed too: ' A ' becomes A.
                values.Add(current.ToString().Trim())
                ' Setting Length to 0 empties the builder so it can be reused for the next item.
                current.Length = 0
            Else
                current.Append(c)
            End If
            idx += 1
        Loop
        ' The text after the last comma always forms the final item, even when it is empty.
        values.Add(current.ToString().Trim())

        Dim names As New System.Collections.Generic.List(Of String)
        For n As Integer = 0 To values.Count - 1
            ' Invariant culture keeps the index digits plain, so names read like ":pdcode0".
            ' Reusing a prefix on the same command would add duplicate names.
            Dim name As String = ":" & prefix & n.ToString(System.Globalization.CultureInfo.InvariantCulture)
            cmd.Parameters.AddWithValue(name, values(n))
            names.Add(name)
        Next
        Return String.Join(",", names.ToArray())
    End Function

    ''' <summary>
    ''' Saves one histopathology report and returns the same DTO with ReturnStatus set. "T" means
    ''' committed. "F" means an exception occurred and was rolled back. "C" means the test was
    ''' already checked, so everything was rolled back and ReturnRemark holds the test description.
    ''' A non-empty HPC_SLNO selects update; an empty one generates a key and inserts. A Nothing
    ''' HPC_SLNO throws and ends as "F".
    ''' </summary>
    Public Function SaveHistopathologyResult(ByVal HistoDTo As HistopathologyDTO) As HistopathologyDTO
        Dim sqlTrans As OracleClient.OracleTransaction
        Dim objAppSettings As New AppSettings
        Dim objDB As New ClassDbFunctions
        Dim oOrconnection As New OracleConnection
        Dim OraCommand As New OracleCommand
        Dim oOraDataAdapter As New OracleDataAdapter
        Dim strSql As String = ""
        Dim dtAck As New DataTable("dtFormDet")
        Dim intResult As Integer

        Try

            sClinicalUser = objAppSettings.GetClinicalUser
            oOrconnection.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            oOrconnection.Open()
            OraCommand.Connection = oOrconnection
            ' Every command below is enlisted in this transaction, so the report, the
            ' interpretation, the audit row and the test status commit or roll back together.
            sqlTrans = oOrconnection.BeginTransaction()
            OraCommand.Transaction = sqlTrans

            Dim objHisto As HistopathologyDTO
            ' objHisto and HistoDTo point to the same object, so the generated HPC_SLNO and the
            ' status fields are visible to the caller.
            objHisto = HistoDTo
            Dim blnUpdate As Boolean = False
            If objHisto.HPC_SLNO.Trim.Length > 0 Then
                blnUpdate = True
                ' The update leaves BMC_SLNO, PD_CODE, BMC_CNT and HPC_MHCODE untouched; only the
                ' insert sets them.
                strSql = "                      UPDATE HISTOPATHOLOGY"
                strSql = strSql & "     SET   "

                strSql = strSql & "            LAB_NO =:labno,"
                ' Dates are written with an invariant dd/MM/yyyy pattern, and to_date reads them
                ' back with the same mask, so server culture cannot reorder day and month. The
                ' time of day is dropped.
                strSql = strSql & "            HPD_COLLECT=to_date('" & objHisto.HPD_COLLECT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                strSql = strSql & "            HPD_RECVD=to_date('" & objHisto.HPD_RECVD.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                strSql = strSql & "            HPD_REPORTON=to_date('" & objHisto.HPD_REPORTON.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                strSql = strSql & "            HPC_HISTORY=:history,"
                strSql = strSql & "            HPC_CLINICAL=:clinical,"
                strSql = strSql & "            HPC_SPECIMEN=:specimen,"
                strSql = strSql & "            HPC_MACROSCOPIC=:macroscopic,"
                strSql = strSql & "            HPC_MICROSCOPIC=:microscopic,"
                strSql = strSql & "            HPC_DIAGNOSIS=:diagnosis,"
                strSql = strSql & "            DONE_BY=:doneby,"
                ' HPD_DATE takes the database server's clock, not the web server's.
                strSql = strSql & "            HPD_DATE=sysdate,"
                strSql = strSql & "            US_CODE='" & objHisto.UserCode.Trim.Replace("'", "''") & "',"
                strSql = strSql & "            OU_CODE='" & objHisto.OuCode.Trim.Replace("'", "''") & "',"
                strSql = strSql & "            HPC_CANCEL='" & objHisto.HPC_CANCEL & "',"
                strSql = strSql & "            HPC_DOCTOR=:doctor,"
                strSql = strSql & "            HDC_HOSP=:hosp,"
                strSql = strSql & "            HDC_ADDITIONAL=:additional,"
                strSql = strSql & "            HDC_COMMENT=:comments,"
                strSql = strSql & "            HDC_COMMENTDETL=:commentdetl,"
                strSql = strSql & "            HPC_SITETAKEN=:sitetaken,"
                strSql = strSql & "            HPC_ADDENDUM=:addendum,"
                strSql = strSql & "            HPC_HISCHECK='" & objHisto.HPC_HISCHECK & "',"
                strSql = strSql & "            HPC_CLICHECK='" & objHisto.HPC_CLICHECK & "',"
                strSql = strSql & "            HPC_SPECHECK='" & objHisto.HPC_SPECHECK & "',"
                strSql = strSql & "            HPC_MACCHECK='" & objHisto.HPC_MACCHECK & "',"
                strSql = strSql & "            HPC_MICCHECK='" & objHisto.HPC_MICCHECK & "',"
                strSql = strSql & "            HPC_DIACHECK='" & objHisto.HPC_DIACHECK & "',"
                strSql = strSql & "            HPC_SITCHECK='" & objHisto.HPC_SITCHECK & "',"
                strSql = strSql & "            HPC_COMCHECK='" & objHisto.HPC_COMCHECK & "',"
                strSql = strSql & "            HPC_CLINICALYCORELATED='" & objHisto.HPC_CLINICALYCORELATED & "',"
                strSql = strSql & "            HPC_FCHECKDOCODE='" & Replace(objHisto.DoubleCheckDoCode, "'", "''") & "'"

                ' If no row has this HPC_SLNO, intResult becomes 0. The audit and test-status
                ' steps are then skipped, but the interpretation is still saved and the
                ' transaction commits as "T".
                strSql = strSql & "   WHERE HPC_SLNO = '" & objHisto.HPC_SLNO.Trim.Replace("'", "''") & "'"

            Else
                blnUpdate = False
                ' The database function builds the key from the web server's four-digit current
                ' year and the hospital code, inside the open transaction.
                strSql = " select GEN_HISTOPATHOLOGY_SLNO(" & DateTime.Now.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & objHisto.MultiHospitalCode.Trim.Replace("'", "''") & "') from dual "
                OraCommand.CommandText = strSql
                ' ExecuteScalar returns an Object. A DBNull result cannot convert to String, so it
                ' throws and the save ends as "F".
                objHisto.HPC_SLNO = OraCommand.ExecuteScalar()
                ' An empty key is turned into an explicit exception, so no row is inserted without
                ' a primary key.
                If objHisto.HPC_SLNO.Trim.Length > 0 Then
                    strSql = ""
                    strSql = "               INSERT INTO       HISTOPATHOLOGY (LAB_NO ,HPD_COLLECT,"
                    strSql = strSql & "                           HPD_RECVD,"
                    strSql = strSql & "                           HPD_REPORTON,"
                    strSql = strSql & "                           HPC_HISTORY,"
                    strSql = strSql & "                           HPC_CLINICAL,"
                    strSql = strSql & "                           HPC_SPECIMEN,"
                    strSql = strSql & "                           HPC_MACROSCOPIC,"
                    strSql = strSql & "                           HPC_MICROSCOPIC,"
                    strSql = strSql & "                           HPC_DIAGNOSIS,"
                    strSql = strSql & "                           DONE_BY,"
                    strSql = strSql & "                           HPC_SLNO,"
                    strSql = strSql & "                           HPD_DATE,"
                    strSql = strSql & "                           US_CODE,"
                    strSql = strSql & "                           OU_CODE,"
                    strSql = strSql & "                           BMC_SLNO,"
                    strSql = strSql & "                           PD_CODE,"
                    strSql = strSql & "                           HPC_CANCEL,"
                    strSql = strSql & "                           HPC_DOCTOR,"
                    strSql = strSql & "                           HDC_HOSP,"
                    strSql = strSql & "                           HDC_ADDITIONAL,"
                    strSql = strSql & "                           HDC_COMMENT,"
                    strSql = strSql & "                           HDC_COMMENTDETL,"
                    strSql = strSql & "                           HPC_SITETAKEN,"
                    strSql = strSql & "                           HPC_ADDENDUM,"
                    strSql = strSql & "                           BMC_CNT,"
                    strSql = strSql & "                      HPC_HISCHECK,"
                    strSql = strSql & "                      HPC_CLICHECK,"
                    strSql = strSql & "                      HPC_SPECHECK,"
                    strSql = strSql & "                      HPC_MACCHECK,"
                    strSql = strSql & "                      HPC_MICCHECK,"
                    strSql = strSql & "                      HPC_DIACHECK,"
                    strSql = strSql & "                      HPC_SITCHECK,"
                    strSql = strSql & "                      HPC_COMCHECK,"
                    strSql = strSql & "                      HPC_CLINICALYCORELATED,"
                    ' HPC_MHCODE and HPC_FCHECKDOCODE come last, matching the last two values of
                    ' the VALUES list.
                    strSql = strSql & "                      HPC_MHCODE,HPC_FCHECKDOCODE)"
                    strSql = strSql & " VALUES ("
                    strSql = strSql & " :labno,"
                    strSql = strSql & " to_date('" & objHisto.HPD_COLLECT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strSql = strSql & " to_date('" & objHisto.HPD_RECVD.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strSql = strSql & "  to_date('" & objHisto.HPD_REPORTON.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    strSql = strSql & " :history,"
                    strSql = strSql & " :clinical,"
                    strSql = strSql & " :specimen,"
                    strSql = strSql & " :macroscopic,"
                    strSql = strSql & " :microscopic,"
                    strSql = strSql & " :diagnosis,"
                    strSql = strSql & " :doneby,"
                    strSql = strSql & " '" & objHisto.HPC_SLNO.Trim.Replace("'", "''") & "',"
                    strSql = strSql & " sysdate,"
                    strSql = strSql & " '" & objHisto.UserCode.Trim.Replace("'", "''") & "',"
                    strSql = strSql & " '" & objHisto.OuCode.Trim.Replace("'", "''") & "',"
                    strSql = strSql & " '" & objHisto.BillNo.Trim.Replace("'", "''") & "',"
                    strSql = strSql & " '" & objHisto.PdCode.Trim.Replace("'", "''") & "',"
                    strSql = strSql & " '" & objHisto.HPC_CANCEL & "',"
                    strSql = strSql & " :doctor,"
                    strSql = strSql & " :hosp,"
                    strSql = strSql & " :additional,"
                    strSql = strSql & " :comments,"
                    strSql = strSql & " :commentdetl,"
                    strSql = strSql & " :sitetaken,"
                    strSql = strSql & " :addendum,"
                    strSql = strSql & " '" & objHisto.BmcCnt.Trim.Replace("'", "''") & "',"
                    strSql = strSql & " '" & objHisto.HPC_HISCHECK & "',"
                    strSql = strSql & " '" & objHisto.HPC_CLICHECK & "',"
                    strSql = strSql & " '" & objHisto.HPC_SPECHECK & "',"
                    strSql = strSql & " '" & objHisto.HPC_MACCHECK & "',"
                    strSql = strSql & " '" & objHisto.HPC_MICCHECK & "',"
                    strSql = strSql & " '" & objHisto.HPC_DIACHECK & "',"
                    strSql = strSql & " '" & objHisto.HPC_SITCHECK & "',"
                    strSql = strSql & " '" & objHisto.HPC_COMCHECK & "',"
                    strSql = strSql & " '" & objHisto.HPC_CLINICALYCORELATED & "',"
                    strSql = strSql & " '" & objHisto.MultiHospitalCode.Trim.Replace("'", "''") & "','" & Replace(objHisto.DoubleCheckDoCode, "'", "''") & "')"
                Else
                    Throw New System.Exception("Error on Generating HPC_SLNO Primary Key")
                End If
            End If
            ' The update and insert texts both use exactly these fifteen bind names, so one
            ' parameter set serves either branch.
            OraCommand.CommandText = strSql
            ' Clearing first ensures no parameter from the key query or an earlier statement is
            ' bound twice.
            OraCommand.Parameters.Clear()
            OraCommand.Parameters.AddWithValue(":labno", objHisto.LAB_NO)
            OraCommand.Parameters.AddWithValue(":history", objHisto.HPC_HISTORY)
            OraCommand.Parameters.AddWithValue(":clinical", objHisto.HPC_CLINICAL)
            OraCommand.Parameters.AddWithValue(":specimen", objHisto.HPC_SPECIMEN)
            OraCommand.Parameters.AddWithValue(":macroscopic", objHisto.HPC_MACROSCOPIC)
            OraCommand.Parameters.AddWithValue(":microscopic", objHisto.HPC_MICROSCOPIC)
            OraCommand.Parameters.AddWithValue(":diagnosis", objHisto.HPC_DIAGNOSIS)
            ' DONE_BY is filled from EntryDone, not from a field named after the column.
            OraCommand.Parameters.AddWithValue(":doneby", objHisto.EntryDone)
            OraCommand.Parameters.AddWithValue(":doctor", objHisto.HPC_DOCTOR)
            OraCommand.Parameters.AddWithValue(":hosp", objHisto.HDC_HOSP)
            OraCommand.Parameters.AddWithValue(":additional", objHisto.HDC_ADDITIONAL)
            OraCommand.Parameters.AddWithValue(":comments", objHisto.HDC_COMMENT)
            OraCommand.Parameters.AddWithValue(":commentdetl", objHisto.HDC_COMMENTDETL)
            OraCommand.Parameters.AddWithValue(":sitetaken", objHisto.HPC_SITETAKEN)
            OraCommand.Parameters.AddWithValue(":addendum", objHisto.HPC_ADDENDUM)

            ' intResult holds the rows changed by the report statement and gates the audit and
            ' test-status steps below.
            intResult = OraCommand.ExecuteNonQuery()
            OraCommand.Parameters.Clear()

            ' Any returned row means an interpretation already exists for this bill, count and
            ' code, so it is overwritten. Otherwise one is inserted only when there is footer
            ' text.
            If GetSavedInterPretationForEditing(objHisto.BillNo, objHisto.BmcCnt, objHisto.PdCode, objHisto.PdCode, "N", "N").Rows.Count > 0 Then

                strSql = " UPDATE testresultinterpretation "
                ' The interpretation is marked as template type 'F' whenever this save writes it.
                strSql = strSql & "   SET  TSC_TEMPLATETYPE='F',tsc_interepretation = :interepretation "
                strSql = strSql & " WHERE     bmc_slno = '" & objHisto.BillNo.Trim.Replace("'", "''") & "' "
                strSql = strSql & "       AND bmc_cnt = '" & objHisto.BmcCnt.Trim.Replace("'", "''") & "' "
                strSql = strSql & "       AND pd_code = '" & objHisto.PdCode.Trim.Replace("'", "''") & "' "
                strSql = strSql & "       AND TSC_PDCODESUB = '" & objHisto.PdCode.Trim.Replace("'", "''") & "' "
                ' Only the non-group interpretation row is touched; rows whose tsc_group is 'Y'
                ' stay as they are.
                strSql = strSql & "       AND NVL (tsc_group, 'N') = 'N' "
                OraCommand.CommandText = strSql
                OraCommand.Parameters.Clear()
                ' The update writes the trimmed footer even when it is empty. A Nothing FooterNote
                ' throws on Trim and ends as "F".
                OraCommand.Parameters.AddWithValue(":interepretation", objHisto.FooterNote.Trim)
                OraCommand.ExecuteNonQuery()
            Else
                ' In VB, Nothing = "" is True, so a Nothing footer also skips the insert. A
                ' whitespace-only footer passes this test and is inserted trimmed to empty.
                If objHisto.FooterNote = "" Then
                Else
                    strSql = " INSERT INTO testresultinterpretation (tsc_interepretation, "
                    strSql = strSql & "                                      bmc_slno, "
                    strSql = strSql & "                                      bmc_cnt, "
                    strSql = strSql & "                                      pd_code, "
                    strSql = strSql & "                                      TSC_PDCODESUB, "
                    strSql = strSql & "                                      tsc_group,TSC_TEMPLATETYPE) "
                    strSql = strSql & "     VALUES ( :interepretation , "
                    strSql = strSql & "             '" & objHisto.BillNo.Trim.Replace("'", "''") & "', "
                    strSql = strSql & "             '" & objHisto.BmcCnt.Trim.Replace("'", "''") & "', "
                    strSql = strSql & "             '" & objHisto.PdCode.Trim.Replace("'", "''") & "', "
                    strSql = strSql & "             '" & objHisto.PdCode.Trim.Replace("'", "''") & "', "
                    ' New rows get tsc_group 'N' and template type 'F', matching the filter the
                    ' update branch uses.
                    strSql = strSql & "             'N','F') "

                    OraCommand.CommandText = strSql
                    OraCommand.Parameters.Clear()
                    OraCommand.Parameters.AddWithValue(":interepretation", objHisto.FooterNote.Trim)
                    OraCommand.ExecuteNonQuery()
                End If
            End If

            ' The audit and test-status steps run only when the report statement changed a row.
            If intResult > 0 Then

                ' Environment.UserName is the operating-system account of the server process,
                ' stored separately from the application user in US_CODE.
                Dim userName As String = System.Environment.UserName

                strSql = "  INSERT INTO APPLOG (APC_MODULE, "
                strSql = strSql & "                    APD_DATE, "
                strSql = strSql & "                    APC_DOCNO, "
                strSql = strSql & "                    APD_DOCDATE, "
                strSql = strSql & "                    APC_TYPE, "
                strSql = strSql & "                    APC_BEFORE, "
                strSql = strSql & "                    APC_ACTION, "
                strSql = strSql & "                    APC_AFTER, "
                strSql = strSql & "                    PT_NO, "
                strSql = strSql & "                    US_CODE, "
                strSql = strSql & "                    APC_REASON, "
                strSql = strSql & "                    APC_MHCODE, "
                strSql = strSql & "                    apc_machine, "
                strSql = strSql & "                    apc_osuser, "
                strSql = strSql & "                    apc_modulefrom) "
                strSql = strSql & "     VALUES ( "
                strSql = strSql & "               'LR', "
                strSql = strSql & "               sysdate, "
                ' The audit document number uses BilSlNo, while the other statements key on
                ' BillNo.
                strSql = strSql & "               '" & Replace(objHisto.BilSlNo, "'", "''") & "', "
                strSql = strSql & "              to_date('" & objHisto.BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                strSql = strSql & "               'HISTOPATHOLOGY REPORT', "
                strSql = strSql & "               'Histopathology Report of Patient # " & Replace(objHisto.Pt_NO, "'", "''") & " Bill # " & Replace(objHisto.BilSlNo, "'", "''") & " Sample No: ', "
                strSql = strSql & "               'M', "
                ' IIf labels the action from the branch taken above: "Edited" for an update,
                ' "Insert" for a new report.
                strSql = strSql & "               '" & IIf(blnUpdate, "Edited", "Insert") & "', "
                strSql = strSql & "               '" & Replace(objHisto.Pt_NO, "'", "''") & "', "
                strSql = strSql & "               '" & objHisto.UserCode.Trim.Replace("'", "''") & "', "
                strSql = strSql & "               '  ', "
                strSql = strSql & "               '" & objHisto.MultiHospitalCode.Trim.Replace("'", "''") & "', "
                ' The host name is that of the machine running this code, not the client's.
                strSql = strSql & "               '" & Replace(System.Net.Dns.GetHostName, "'", "''") & "', "
                strSql = strSql & "               '" & Replace(userName, "'", "''") & "', "
                strSql = strSql & "               'labresult.web' || 'Ver. 15.')  "
                OraCommand.CommandText = strSql
                OraCommand.Parameters.Clear()
                ' intResult is reused here, so the test-status update below depends on the audit
                ' insert succeeding.
                intResult = OraCommand.ExecuteNonQuery()
                Dim dtchecked = New DataTable
                ' This check filters on PdSubCode, outlet and hospital code, while the status
                ' update below keys on PdCode without outlet or hospital.
                strSql = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
                strSql = strSql & "  initcap(Prodescription.Pdc_Desc) Pdc_Desc"
                strSql = strSql & "  FROM testresult, "
                strSql = strSql & "    Prodescription "
                strSql = strSql & "  WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"
                strSql = strSql & "    AND   testresult.bmc_slno = '" & objHisto.BillNo.Trim.Replace("'", "''") & "'"
                strSql = strSql & "       AND testresult.TSC_PDCODESUB = '" & objHisto.PdSubCode.Trim.Replace("'", "''") & "'"
                strSql = strSql & "      AND testresult.bmc_cnt = '" & objHisto.BmcCnt.Trim.Replace("'", "''") & "'"
                strSql = strSql & "     AND testresult.LABOUTLET = '" & objHisto.OuCode.Trim.Replace("'", "''") & "'"
                strSql = strSql & "     AND testresult.TSC_MHCODE = '" & objHisto.MultiHospitalCode.Trim.Replace("'", "''") & "'"
                OraCommand.CommandText = strSql
                OraCommand.Parameters.Clear()
                Using reader = OraCommand.ExecuteReader()
                    dtchecked.Load(reader)
                End Using

                ' With no matching test row, Rows(0) throws and the whole save rolls back as "F".
                ' A 'Y' value rolls back every write made so far, including the report, the
                ' interpretation and the audit row.
                If dtchecked.Rows(0)("tsc_checked") = "Y" Then
                    objHisto.ReturnStatus = "C"
                    objHisto.ReturnRemark = dtchecked.Rows(0)("Pdc_Desc")
                    sqlTrans.Rollback()
                    ' Disposing here and again in Finally is harmless because connection disposal
                    ' can be repeated.
                    oOrconnection.Dispose()
                    Return HistoDTo
                End If

                If intResult > 0 Then
                    strSql = ""
                    ' TSC_CHECKED is taken from ProvisionalResult, and TSD_ENTDATE uses the
                    ' database clock.
                    strSql = "UPDATE TESTRESULT SET TSC_CHECKED='" & Replace(objHisto.ProvisionalResult, "'", "''") & "',LT_CODE='" & objHisto.LT_CODE.Trim.Replace("'", "''") & "',TSC_RESULTHIDE='" & Replace(objHisto.HideResult, "'", "''") & "',TSC_ENTERED='" & objHisto.TSC_ENTERED & "',TSD_ENTDATE=SYSDATE "
                    strSql = strSql & " WHERE BMC_SLNO='" & Replace(objHisto.BillNo, "'", "''") & "' AND BMC_CNT='" & Replace(objHisto.BmcCnt, "'", "''") & "' AND TSC_PDCODESUB='" & Replace(objHisto.PdCode, "'", "''") & "'"
                    OraCommand.CommandText = strSql
                    OraCommand.Parameters.Clear()
                    OraCommand.ExecuteNonQuery()

                End If

            End If

            ' Clearing objHisto drops only the local reference; HistoDTo still holds the same
            ' object for the return.
            objHisto = Nothing
            ' The commit happens only after every earlier step has succeeded or been skipped by
            ' its condition.
            sqlTrans.Commit()
            oOrconnection.Close()
            HistoDTo.ReturnStatus = "T"
            Return HistoDTo

        Catch ex As Exception
            ' Like the read method, logging here assumes a current HTTP request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' sqlTrans is still Nothing if the failure came before BeginTransaction, for example
            ' when Open fails, so there is nothing to roll back.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            HistoDTo.ReturnStatus = "F"
            Return HistoDTo
        Finally
            ' The connection is disposed even after the early "C" return, because Finally runs on
            ' that path too.
            OraCommand.Dispose()
            oOrconnection.Dispose()
        End Try

    End Function

End Class
