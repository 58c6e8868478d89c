' Reads the data a discharge summary needs: the doctors set for a discharge, the lab results
' chosen for it, its diagnoses, the admission's discharge status, the recorded causes of death and
' the raw status code of an admission. Each function opens its own OleDb connection from the
' AppSettings connection string and binds positional "?" parameters. It then loads the reader into
' a new DataTable or reads one scalar, and disposes the command and connection in Finally, so no
' connection outlives a call. All but CheckDischarge first store AppSettings.GetClinicalUser() in
' the class field sClinicalUser, a prefix the queries put before some table names. On error each
' logs through SaveTextToFile with HttpContext.Current.Request.RawUrl, so these functions expect
' to run inside a web request; LoadDepartmentDoctors rethrows, the table loaders return Nothing
' and CheckDischarge returns an empty string.
Imports System
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports Cylaza.Sysatro.CAS.Utilities
Imports System.IO
Imports System.Web
Imports System.Reflection
Partial Public Class IPDischargeDAL

    ''' <summary>
    ''' Returns the doctors of one discharge, identified by admission number Ipno and discharge
    ''' serial DsSlno, ordered by department rank. DeptSettingsOnly chooses where the doctor columns
    ''' come from: "Y" reads them from the Doctor master through DEPTSETTINGS.MAINDO_CODE, while any
    ''' other value, including the default "N", joins DEPTDOCTORS on department code and main doctor
    ''' name. Unlike the other loaders here it rethrows on failure instead of returning Nothing.
    ''' </summary>
    Public Function LoadDepartmentDoctors(ByVal DsSlno As Int64, ByVal Ipno As String, Optional ByVal DeptSettingsOnly As String = "N") As DataTable

        Dim oAppSettings As AppSettings = New AppSettings

        Dim odbConx As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim odbComm As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim tblDoctors As DataTable = New DataTable
        Dim tblDeptDoctors As DataTable = New DataTable
        Dim strQuery As String = ""
        Try

            odbConx.ConnectionString = oAppSettings.GetConnectionString
            odbConx.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            odbComm.Connection = odbConx

            Select Case DeptSettingsOnly
                Case "Y"
                    ' The Doctor columns are aliased ASSTDOC_NAME, DOC_QUAL and MAINDOC_QUAL, and
                    ' doctype supplies DTC_DESC, so this result carries the same column names as
                    ' the DEPTDOCTORS branch and callers can read either shape by name; only
                    ' doctors with DOC_STATUS 'Y' are kept.
                    strQuery = " SELECT Distinct DEPTSETTINGS.IP_NO,DEPTSETTINGS.MAINDOC_NAME,DEPTSETTINGS.SPC_DESC,DEPTSETTINGS.RANK,DEPTSETTINGS.LEFTRIGHT,DEPTSETTINGS.DS_SLNO,"
                    strQuery = strQuery & " A.DO_CODE,A.DOC_NAME ASSTDOC_NAME,"
                    strQuery = strQuery & " DEPTSETTINGS.RANK DocRank,A.DOC_QUAL MainDocQual,A.DOC_QUAL MAINDOC_QUAL,"
                    strQuery = strQuery & " A.DOC_QUAL DOC_QUAL, doctype.DTC_DESC "
                    strQuery = strQuery & " FROM  " & sClinicalUser & " DEPTSETTINGS,Doctor A,Speciality,doctype "
                    strQuery = strQuery & " WHERE DEPTSETTINGS.IP_NO = ? "
                    strQuery = strQuery & " AND DEPTSETTINGS.DS_SLNO = ? "
                    strQuery = strQuery & " AND  A.DO_CODE = DEPTSETTINGS.MAINDO_CODE and A.dt_code=doctype.dt_code "
                    strQuery = strQuery & " AND A.DOC_STATUS = 'Y' "
                    strQuery = strQuery & " ORDER BY DEPTSETTINGS.RANK ASC, DocRank ASC "
                    ' OleDb binds "?" markers by position, not by name, so the IP_NO value must be
                    ' added before the DS_SLNO value; a Nothing Ipno is sent as an empty string so
                    ' the parameter always has a value.
                    odbComm.Parameters.AddWithValue("?", If(Ipno, ""))
                    ' This branch binds the serial as text through CStr, while the other branch
                    ' binds the Int64 itself, in the same IP_NO-then-DS_SLNO order.
                    odbComm.Parameters.AddWithValue("?", CStr(DsSlno))

                Case Else
                    strQuery = " SELECT  "
                    strQuery = strQuery & "    DEPTSETTINGS.IP_NO, DEPTSETTINGS.MAINDOC_NAME, DEPTSETTINGS.SPC_DESC, DEPTSETTINGS.RANK, DEPTSETTINGS.LEFTRIGHT, DEPTSETTINGS.DS_SLNO, DEPTDOCTORS.DOC_QUAL, DEPTDOCTORS.ASSTDOC_NAME, DEPTDOCTORS.RANK, DEPTDOCTORS.MAINDOC_QUAL,DEPTDOCTORS.DTC_DESC  "
                    strQuery = strQuery & "FROM "
                    strQuery = strQuery & "    " & sClinicalUser & "DEPTSETTINGS, "
                    strQuery = strQuery & "    " & sClinicalUser & "DEPTDOCTORS "
                    strQuery = strQuery & "WHERE "
                    strQuery = strQuery & "    DEPTSETTINGS.DEPT_CODE = DEPTDOCTORS.DEPT_CODE AND "
                    strQuery = strQuery & "    DEPTSETTINGS.MAINDOC_NAME = DEPTDOCTORS.MAINDOC_NAME AND "
                    strQuery = strQuery & "    DEPTSETTINGS.IP_NO = ? AND "
                    strQuery = strQuery & "    DEPTSETTINGS.DS_SLNO = ? "
                    strQuery = strQuery & "ORDER BY "
                    strQuery = strQuery & "    DEPTSETTINGS.RANK ASC, "
                    strQuery = strQuery & "    DEPTDOCTORS.RANK ASC "
                    odbComm.Parameters.AddWithValue("?", If(Ipno, ""))
                    odbComm.Parameters.AddWithValue("?", DsSlno)
            End Select

            odbComm.CommandText = strQuery
            ' DataTable.Load reads every row, and the Using closes the reader before Finally
            ' disposes the command and connection.
            Using rdr As OleDb.OleDbDataReader = odbComm.ExecuteReader()
                tblDeptDoctors.Load(rdr)
            End Using

            ' The result is set through the function name and Exit Function leaves at once;
            ' Finally still runs and disposes the command and connection.
            LoadDepartmentDoctors = tblDeptDoctors
            Exit Function

        Catch exp As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            ' The error is logged first, then wrapped so the caller sees the failure, with the
            ' original exception kept as InnerException.
            Throw New Exception("Failed to Load Load Department Doctors", exp)

        Finally
            odbComm.Dispose()
            odbConx.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the checked lab results (TSC_CHECKED = 'Y') of patient PatientNo that
    ''' DISCHARGEINVGST lists for discharge DsSlno, matched on bill serial and test sub-code. DsSlno
    ''' is declared ByRef but only read, so the caller's value is unchanged. Returns Nothing on
    ''' error, which callers must tell apart from an empty table meaning no results.
    ''' </summary>
    Public Function GetDischargeLabResults(ByVal PatientNo As String, ByRef DsSlno As Int64) As DataTable

        Dim oAppSettings As AppSettings = New AppSettings
        Dim oDbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim oDbCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim oDatatable As DataTable = New DataTable

        Dim strQuery As String = ""
        Dim strwhereCondition As String = ""
        Try

            oDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oDbConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            oDbCommand.Connection = oDbConnection

            strQuery = "  SELECT  "
            strQuery = strQuery & "         testresult.bmc_slno, "
            strQuery = strQuery & "         testresult.bmc_cnt, "
            strQuery = strQuery & "         testresult.pd_code, "
            strQuery = strQuery & "         testresult.tsc_pdcodesub, "
            strQuery = strQuery & "         TESTRESULT.TSC_MAIN_PDCODESUB, "
            strQuery = strQuery & "         testresult.TESTREMARKS, "
            strQuery = strQuery & "         testresult.tsc_units, "
            strQuery = strQuery & "         testresult.tsc_result, "
            strQuery = strQuery & "         testresult.tsn_result, "
            strQuery = strQuery & "         testresult.tsc_normal, "
            strQuery = strQuery & "         testresult.tsn_from_norm, "
            strQuery = strQuery & "         testresult.tsn_to_norm, "
            ' NVL turns a null result flag into 'N'; the same is done below for tsc_resultinfile.
            strQuery = strQuery & "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG, "
            ' The report type comes from the test result itself; when that is null NVL gives '-',
            ' and DECODE then falls back to the product's pdc_reptype, so a null PDC_TESTREPTYPE
            ' yields prodescription.pdc_reptype.
            strQuery = strQuery & "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)   pdc_reptype, "
            strQuery = strQuery & "         prodescription.pdc_desc,prodescription.PDC_PRINT, "
            strQuery = strQuery & "         progroup.pgc_Desc, "
            strQuery = strQuery & "         progroup.pg_code, "
            strQuery = strQuery & "         testresult.bmd_coll, "
            strQuery = strQuery & "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile, "
            strQuery = strQuery & "         testresult.tsc_resultfilePATH, "
            strQuery = strQuery & "         testresult.tsc_resultfilename,  billdetl.bmd_date , testresult.pt_no, "
            strQuery = strQuery & "         prosub.PDC_DESC  TestGroupDesc, promain.PDC_DESC  TestMainGroupDesc, "
            strQuery = strQuery & "         testresult.TDC_DOCTORVIEWREM DoctorViewRemarks , testresult.TSC_RSLTINFORMEDPATIENTREM PatientInformRemarks "
            strQuery = strQuery & "    FROM testresult, "
            strQuery = strQuery & "         prodescription, "
            ' prodescription is joined three times under different aliases: on tsc_pdcodesub for
            ' the sub-test description and group, as prosub on pd_code for the test itself, and as
            ' promain on TSC_MAIN_PDCODESUB.
            strQuery = strQuery & "         prodescription prosub, "
            strQuery = strQuery & "         prodescription promain, "
            strQuery = strQuery & "         progroup, "
            strQuery = strQuery & "         billdetl, "
            ' Only DISCHARGEINVGST gets the sClinicalUser prefix; the other tables in this query
            ' are named without it.
            strQuery = strQuery & "         " & sClinicalUser & "DISCHARGEINVGST"
            strQuery = strQuery & "   WHERE   testresult.bmc_slno = billdetl.bmc_slno "
            strQuery = strQuery & "         AND testresult.pd_code = billdetl.pd_code "
            strQuery = strQuery & "         AND testresult.tsc_pdcodesub = prodescription.pd_code "
            strQuery = strQuery & "         AND DISCHARGEINVGST.bmc_slno =testresult.bmc_slno "
            strQuery = strQuery & "         AND DISCHARGEINVGST.tsc_pdcodesub = testresult.tsc_pdcodesub "
            strQuery = strQuery & "         AND testresult.pd_code = prosub.pd_code "
            ' The Oracle (+) outer join keeps results that have no main sub-code, leaving
            ' TestMainGroupDesc null for them.
            strQuery = strQuery & "         AND TESTRESULT.TSC_MAIN_PDCODESUB = PROMAIN.PD_CODE(+) "
            strQuery = strQuery & "          AND prodescription.pg_Code = progroup.pg_code "
            strQuery = strQuery & "         AND testresult.TSC_CHECKED = 'Y' "
            strQuery = strQuery & "         AND testresult.pt_no = ? "
            strQuery = strQuery & "         AND DISCHARGEINVGST.ds_slno = ? "
            ' Bound in marker order: patient number first, then the discharge serial as text.
            oDbCommand.Parameters.AddWithValue("?", If(PatientNo, ""))
            oDbCommand.Parameters.AddWithValue("?", CStr(DsSlno))

            oDbCommand.CommandText = strQuery
            Using rdr As OleDb.OleDbDataReader = oDbCommand.ExecuteReader()
                oDatatable.Load(rdr)
            End Using
            oDbConnection.Close()
            Return oDatatable

        Catch exp As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a patient's recorded ICD diagnoses with their descriptions, optionally narrowed to
    ''' one discharge and one admission. ODN_REPORT and PRIMARY come back as 2 where they are null.
    ''' Returns Nothing on error.
    ''' </summary>
    Public Function LoadDischargeDiagnosis(ByVal PatientNo As String, Optional ByVal DsSlno As Int64 = 0, Optional ByVal Ipno As String = "") As DataTable

        Dim oAppSettings As AppSettings = New AppSettings
        Dim oDbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim oDbCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim oDatatable As DataTable = New DataTable

        Dim strQuery As String = ""
        Dim strwhereCondition As String = ""
        Try

            oDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oDbConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            oDbCommand.Connection = oDbConnection

            strQuery = " Select nvl(ODN_REPORT,2) ODN_REPORT,DISCHARGE_DIAGNOSIS.ICD_CODE, nvl(PRIMARY,2) Primary,icc_desc "
            strQuery = strQuery & "from  " & sClinicalUser & "DISCHARGE_DIAGNOSIS ,ICDSCODES  "
            strQuery = strQuery & " where DISCHARGE_DIAGNOSIS.ICD_CODE=ICDSCODES.IC_CODE "
            strQuery = strQuery & " AND DISCHARGE_DIAGNOSIS.ICD_VERSION=ICDSCODES.ICC_VERSION(+)  "
            strQuery = strQuery & "and DISCHARGE_DIAGNOSIS.PT_NO=? "
            oDbCommand.Parameters.AddWithValue("?", If(PatientNo, ""))

            ' Each optional filter appends its marker and its parameter together, keeping markers
            ' and values in step; e.g. DsSlno = 0 with Ipno = "IP1" gives two parameters, PT_NO
            ' then ipno, and the ds_slno filter is left out.
            If Not DsSlno = 0 Then
                strQuery = strQuery & "and DISCHARGE_DIAGNOSIS.ds_slno=? "
                oDbCommand.Parameters.AddWithValue("?", DsSlno)
            End If
            ' In Visual Basic Nothing = "" is True, so a Nothing Ipno also skips this filter.
            If Not Ipno = "" Then
                strQuery = strQuery & "and DISCHARGE_DIAGNOSIS.ipno=? "
                oDbCommand.Parameters.AddWithValue("?", Ipno)
            End If

            strQuery = strQuery & "order by ODN_REPORT "

            oDbCommand.CommandText = strQuery
            Using rdr As OleDb.OleDbDataReader = oDbCommand.ExecuteReader()
                oDatatable.Load(rdr)
            End Using
            oDbConnection.Close()
            Return oDatatable

        Catch exp As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one column, disstatus, holding the text for the admission's IPC_STATUS code; e.g.
    ''' 'E' gives 'Expired' and 'H' gives 'Transfer to Other Hospital', while any other code falls
    ''' to DECODE's final default. The table is empty when no admission matches both patient and
    ''' admission number. Returns Nothing on error.
    ''' </summary>
    Public Function LoadDischargeStatus(ByVal PatientNo As String, ByVal Ipno As String) As DataTable

        Dim oAppSettings As AppSettings = New AppSettings
        Dim oDbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim oDbCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim oDatatable As DataTable = New DataTable

        Dim strQuery As String = ""
        Dim strwhereCondition As String = ""
        Try

            oDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oDbConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            oDbCommand.Connection = oDbConnection

            strQuery = "Select decode(IPADMISS.IPC_STATUS,'R','Recovered','E','Expired','Q','Discharge On Request','U','Unchanged','D','Diagnosis Only','A','Absconded','T','Autopsy','H','Transfer to Other Hospital','O','Others','') as disstatus "

            strQuery = strQuery & "From ipadmiss where pt_no=? and ip_no=?"
            oDbCommand.Parameters.AddWithValue("?", If(PatientNo, ""))
            oDbCommand.Parameters.AddWithValue("?", If(Ipno, ""))
            oDbCommand.CommandText = strQuery
            Using rdr As OleDb.OleDbDataReader = oDbCommand.ExecuteReader()
                oDatatable.Load(rdr)
            End Using
            oDbConnection.Close()
            Return oDatatable

        Catch exp As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the ICD codes and descriptions recorded as causes of death for the patient, linking
    ''' the death register to its ICD rows by dr_slno and those rows to Icdscodes by code and
    ''' version. None of these tables gets the sClinicalUser prefix. Returns Nothing on error.
    ''' </summary>
    Public Function LoadCauseofDeath(ByVal PatientNo As String) As DataTable

        Dim oAppSettings As AppSettings = New AppSettings
        Dim oDbConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim oDbCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim oDatatable As DataTable = New DataTable

        Dim strQuery As String = ""
        Dim strwhereCondition As String = ""
        Try

            oDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oDbConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            oDbCommand.Connection = oDbConnection


            strQuery = "Select icc_desc,Deathicds.ic_code from Deathicds,Deathregmast,Icdscodes where " & _
                        "Deathregmast.dr_slno=Deathicds.dr_slno and "

            strQuery = strQuery & "Deathicds.ic_code =Icdscodes.ic_code and Deathicds.ICC_VERSION =Icdscodes.ICC_VERSION(+) and "
            strQuery = strQuery & "Deathregmast.pt_no=?"
            oDbCommand.Parameters.AddWithValue("?", If(PatientNo, ""))
            oDbCommand.CommandText = strQuery
            Using rdr As OleDb.OleDbDataReader = oDbCommand.ExecuteReader()
                oDatatable.Load(rdr)
            End Using
            oDbConnection.Close()
            Return oDatatable

        Catch exp As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the raw IPC_STATUS code of admission IPNO for the hospital code held in the session
    ''' under "HoCode", whereas LoadDischargeStatus translates the code to text. It does not set
    ''' sClinicalUser. It returns an empty string on error, so a failure reads the same as a DBNull
    ''' status.
    ''' </summary>
    Public Function CheckDischarge(ByVal IPNO As String) As String
        Dim response As String
        Dim status As String = ""
        Dim oDbCommandd As New OleDb.OleDbCommand
        Dim oDbConn As New OleDb.OleDbConnection
        Dim oDbConnector As AppSettings
        oDbConnector = New AppSettings()

        Try
            oDbConn.ConnectionString = oDbConnector.GetConnectionString
            oDbConn.Open()
            oDbCommandd.Connection = oDbConn

            status = "SELECT IPC_STATUS IPC_STATUS from IPADMISS WHERE IP_NO=? AND IPC_MHCODE=?"
            oDbCommandd.Parameters.AddWithValue("?", If(IPNO, ""))
            ' A missing session value converts to Nothing and is sent as an empty string; this
            ' line reads HttpContext.Current.Session, so it needs session state.
            oDbCommandd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))

            oDbCommandd.CommandText = status
            ' A DBNull status becomes an empty string before CStr.
            response = CStr(IIf(IsDBNull(oDbCommandd.ExecuteScalar), "", oDbCommandd.ExecuteScalar))

        Catch exp As Exception
            oDbConnector.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            response = ""
        Finally
            oDbCommandd.Dispose()
            oDbConn.Dispose()
        End Try

        Return response


    End Function

End Class
