' Reads and writes laboratory result data in an Oracle schema through OleDb for the clinical
' result screens: procedure units, lab and bill-counter lookups, the worklist detail grid, the
' bill header, and urine microscopy results. Each method opens its own connection from
' AppSettings, binds positional "?" parameters and loads the rows into a DataTable or reads a
' scalar. On any error the method logs through AppSettings.SaveTextToFile and returns Nothing, or
' a DTO with status "F". GetLastUrineMicroscopyResultSerial builds a hospital-prefixed serial.
' SaveUrineMicroscopyResult writes a URINEMICRO row keyed by URC_SLNO, then flags the matching
' TESTRESULT row, and GetRightDivDetailTable later reads those flags back as a status.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization
Partial Public Class LabResultDAL

#Region "Clinical"

#Region "Microbiology & Virology"

#Region "Manage Worklist"



#End Region

    ''' <summary>
    ''' Lists the trimmed units of one procedure whose text contains sFilter, in any case.
    ''' </summary>
    Public Function GetProcedureUnits(ByVal PD_code As String, Optional ByVal sFilter As String = "") As DataTable
        ' A Nothing code or filter becomes an empty string before binding. With an empty filter
        ' the pattern is just the two wildcards, so every non-null unit of the procedure is
        ' returned.
        Dim cSettings As New AppSettings : Dim Dt_Units As New DataTable : Dim cmd As New OleDbCommand : Dim cn As New OleDbConnection : Dim sql, sUnits, sActCode As String : sql = "" : sUnits = "" : sActCode = ""
        Try
            cn.ConnectionString = cSettings.GetConnectionString() : cn.Open()
            ' Sets the class-level sClinicalUser field as a side effect; the query below does not
            ' use it.
            sClinicalUser = cSettings.GetClinicalUser()
            cmd.Connection = cn
            sql = " SELECT TRIM(PDC_UNIT) PDC_UNIT "
            sql += "  FROM PRODESCUNIT "
            sql = sql & " WHERE PD_CODE = ? AND (UPPER(PDC_UNIT) LIKE '%' || ? || '%')"
            cmd.CommandText = sql
            ' OleDb binds parameters by position, not by name, so these two calls must stay in the
            ' same order as the placeholders: procedure code first, then filter.
            cmd.Parameters.AddWithValue("?", If(PD_code, ""))
            cmd.Parameters.AddWithValue("?", If(sFilter, "").ToUpper)
            Using dReader As OleDbDataReader = cmd.ExecuteReader()
                Dt_Units.Load(dReader)
            End Using
            cn.Close()
            Return Dt_Units
        Catch Ex As Exception
            ' The method name, message and request URL are logged, and the exception is swallowed,
            ' so callers get Nothing instead of an exception and must check for it.
            cSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and the failure path, so the connection is released even
            ' when Open or the query throws.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the description of an active bill counter for one hospital and outlet, or Nothing
    ''' when either code is missing or the query fails.
    ''' </summary>
    Public Function GetLabnameFRMcode(Optional ByVal MHcode As String = "", Optional ByVal LabCode As String = "") As String
        Dim cSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sLabName As String = "" : Dim sql As String = "" : Dim sActCode As String = ""

        Try
            cn.ConnectionString = cSettings.GetConnectionString()
            cn.Open()
            ' Len of Nothing is 0 in VB, so a Nothing code also throws here. The connection is
            ' already open at this point and is released by the Finally block.
            If Len(MHcode) = 0 Or Len(LabCode) = 0 Then Throw New Exception("Unable to identify Hospital or Lab Name")
            cmd.Connection = cn
            sql = "SELECT NVL (B.BCC_DESC, '') Laboratory "
            sql = sql & "FROM Billcounter B "
            sql = sql & "WHERE B.BCC_STATUS = 'Y' AND  "
            sql = sql & "B.MH_CODE = ? AND  "
            sql = sql & "B.OU_CODE = ? "
            sql = sql & "ORDER BY BCC_DESC "
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("?", MHcode)
            cmd.Parameters.AddWithValue("?", LabCode)
            ' ExecuteScalar returns only the first column of the first row, so when several active
            ' counters match, the alphabetically first description wins. When no row matches, the
            ' result is Nothing.
            sLabName = (cmd.ExecuteScalar())
            cn.Close()
            Return sLabName
        Catch Ex As Exception
            cSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every column of every BILLCOUNTER row for the hospital code, with no status filter,
    ''' so callers read the columns by name. A Nothing code is bound as an empty string.
    ''' </summary>
    Public Function GetBillCounters(ByVal MhCode As String) As DataTable
        Dim cSettings As New AppSettings() : Dim cn As New OleDbConnection() : Dim cmd As New OleDbCommand() : Dim dBillCounter As New DataTable()
        Dim sql As String = "" : Dim sActCode As String = ""
        Try
            cn.ConnectionString = cSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sql = " SELECT * "
            sql += "  FROM BILLCOUNTER "
            sql = sql & " WHERE MH_CODE = ? "
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            Using dReader As OleDbDataReader = cmd.ExecuteReader()
                dBillCounter.Load(dReader)
            End Using
            cn.Close()
            Return dBillCounter
        Catch Ex As Exception
            cSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds the worklist grid for one hospital, lab outlet and calendar day. BaseStr either adds
    ''' work-group columns or narrows rows to inpatients, outpatients, or one result state.
    ''' </summary>
    Public Function GetRightDivDetailTable(ByVal MHcode As String, ByVal OutletCode As String, ByVal ProcessDate As DateTime, ByVal BaseStr As String) As DataTable
        Dim cSettings As New AppSettings() : Dim cn As New OleDbConnection() : Dim cmd As New OleDbCommand() : Dim dGetDetailTable As New DataTable()
        Dim _WorkgroupSql As String
        Dim _InpatOutpatSql As String
        Dim _OrderBy As String
        Dim sSql As String = ""
        Try
            ' All four inputs are required. A DateTime compared with Nothing tests for its default
            ' value, so an unset date is rejected along with empty strings.
            If Len(MHcode) = 0 Or Len(OutletCode) = 0 Or ProcessDate = Nothing Or Len(BaseStr) = 0 Then Throw New Exception("Unable to identify base values")
            cn.ConnectionString = cSettings.GetConnectionString()
            cn.Open()
            sClinicalUser = cSettings.GetClinicalUser()
            cmd.Connection = cn

            ' Blank placeholder columns keep the same column names in the result whatever BaseStr
            ' is, so the grid's column layout does not change between views.
            _WorkgroupSql = "'' ""Work Group Code"", '' ""Work Group Name"", "
            ' The nested TRANSLATE keeps only the digits of the worklist number. For example,
            ' inner TRANSLATE('WL12') gives 'WL ', and outer TRANSLATE('WL12','WL ',' ') gives '
            ' 12', which trims to 12. This makes WL2 sort before WL10 within each work group.
            _OrderBy = "order by W.WGC_DESC, to_number(trim(translate(tsc_worklistno,translate(tsc_worklistno,'1234567890',' '),' '))) "
            _InpatOutpatSql = ""

            ' Matching is exact and case-sensitive. Any BaseStr other than these six cases adds no
            ' extra column and no filter, so all states and both patient types are listed.
            Select Case BaseStr
                Case "workgroup"
                    _WorkgroupSql = "a.wg_code ""Work Group Code"", W.WGC_DESC ""Work Group Name"", "
                Case "inpatient"
                    _InpatOutpatSql = "and b.BMC_IPOP='I' "
                Case "outpatient"
                    _InpatOutpatSql = "and b.BMC_IPOP='O' "
                ' The three result filters repeat the conditions of the Status CASE below, so each
                ' filter shows exactly the rows carrying one status label.
                Case "resultpending"
                    _InpatOutpatSql = "and (upper(nvl(a.TSC_ENTERED,'N'))='N' and upper(nvl(a.TSC_CHECKED,'N'))='N') "
                Case "resultunverified"
                    _InpatOutpatSql = "and (upper(nvl(a.TSC_ENTERED,'N'))='Y' and upper(nvl(a.TSC_CHECKED,'N'))<>'Y') "
                Case "resultverified"
                    _InpatOutpatSql = "and (upper(nvl(a.TSC_ENTERED,'N'))='Y' and upper(nvl(a.TSC_CHECKED,'N'))='Y') "
            End Select

            sSql = "SELECT "
            sSql = sSql & _WorkgroupSql
            sSql = sSql & "tsc_worklistno ""Worklist No"", "
            sSql = sSql & "MHC_ALIAS ""Clinic"", "
            sSql = sSql & "smc_slno ""Sample No"", "
            sSql = sSql & "bm_no ""Bill No"", "
            sSql = sSql & "bmd_date ""Bill Date"", "
            sSql = sSql & "a.pt_no ""Patient No"", "
            sSql = sSql & "ptc_name ""Name"", "
            sSql = sSql & "a.ip_no ""IP No"", "
            sSql = sSql & "pdc_desc ""Test"", "
            ' Missing flags count as 'N'. Entered N with checked N gives Result Pending. Entered Y
            ' with any checked value other than Y, including the 'P' written for provisional
            ' results, gives Verification Pending. Both Y gives Verified. Any other pair, such as
            ' entered N with checked Y, leaves Status null.
            sSql = sSql & "CASE "
            sSql = sSql & "WHEN UPPER (NVL (a.TSC_ENTERED, 'N')) = 'N' "
            sSql = sSql & "AND UPPER (NVL (a.TSC_CHECKED, 'N')) = 'N' "
            sSql = sSql & "THEN "
            sSql = sSql & "'Result Pending' "
            sSql = sSql & "ELSE "
            sSql = sSql & "CASE "
            sSql = sSql & "WHEN UPPER (NVL (a.TSC_ENTERED, 'N')) = 'Y' "
            sSql = sSql & "AND UPPER (NVL (a.TSC_CHECKED, 'N')) <> 'Y' "
            sSql = sSql & "THEN "
            sSql = sSql & "'Verification Pending' "
            sSql = sSql & "ELSE "
            sSql = sSql & "CASE "
            sSql = sSql & "WHEN UPPER (NVL (a.TSC_ENTERED, 'N')) = 'Y' "
            sSql = sSql & "AND UPPER (NVL (a.TSC_CHECKED, 'N')) = 'Y' "
            sSql = sSql & "THEN "
            sSql = sSql & "'Verified' "
            sSql = sSql & "END "
            sSql = sSql & "END "
            sSql = sSql & "END "
            sSql = sSql & """Status"" "
            sSql = sSql & "FROM testresult a, "
            sSql = sSql & "billmast b, "
            sSql = sSql & "prodescription c, "
            sSql = sSql & "multihospital d, "
            sSql = sSql & "worklistgeneration e, "
            sSql = sSql & "WORKGROUPMAST w "
            ' Old-style comma joins: every table listed in FROM needs its join condition here. A
            ' test row without a matching work group, bill, description, hospital or worklist
            ' batch drops out of the grid.
            sSql = sSql & "WHERE     w.WG_CODE = A.WG_CODE "
            sSql = sSql & "AND tsc_worklistno IS NOT NULL "
            ' The outlet placeholder comes before the hospital placeholder in the SQL text, so its
            ' parameter must also be added first for positional binding to line up.
            If Len(OutletCode) > 0 Then
                sSql = sSql & "AND a.LABOUTLET = ? "
                cmd.Parameters.AddWithValue("?", OutletCode)
            End If
            sSql = sSql & "AND a.TSC_MHCODE = e.WLC_MHCODE "
            sSql = sSql & "AND a.TSC_WLCSLNO = e.WLC_SLNO "
            If ProcessDate <> Nothing Then
                sSql = sSql & "AND (e.wld_date >= "
                ' The date is written into the SQL as invariant dd/MM/yyyy text, not bound. The
                ' window runs from 00:00:00 to 23:59:59 of that day; for 5 March 2024 that gives
                ' '05/03/2024 00:00:00' through '05/03/2024 23:59:59'.
                sSql = sSql & "TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00 ',  'dd/MM/yyyy hh24:mi:ss')"
                sSql = sSql & "AND e.wld_date <= "
                sSql = sSql & "TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59 ',  'dd/MM/yyyy hh24:mi:ss')) "
            End If
            sSql = sSql & "AND a.bmc_slno = b.bmc_slno "
            sSql = sSql & "AND a.tsc_pdcodesub = c.pd_code "
            sSql = sSql & "AND b.mh_code = d.mh_code "

            If Len(MHcode) > 0 Then
                sSql = sSql & "AND b.mh_code = ? "
                ' This is the second and last positional parameter; it matches the only
                ' placeholder after the outlet one.
                cmd.Parameters.AddWithValue("?", MHcode)
            End If
            ' The BaseStr filter goes after every join and before ORDER BY. Its fragment starts
            ' with "and", so it needs a preceding WHERE condition.
            sSql = sSql & _InpatOutpatSql
            sSql = sSql & _OrderBy

            cmd.CommandText = sSql
            Using dReader As OleDbDataReader = cmd.ExecuteReader()
                dGetDetailTable.Load(dReader)
            End Using
            cn.Close()
            Return dGetDetailTable
        Catch Ex As Exception
            cSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the header row for one bill book number: patient, doctor, sex, age and hospital,
    ''' each as display text plus the raw codes. An empty number throws, which is logged, and the
    ''' method returns Nothing.
    ''' </summary>
    Public Function GetHeaderDetailsForResultScreen(ByVal BillBookNo As String) As DataTable
        Dim cSettings As New AppSettings
        Dim cn As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim Dt_UmResult As New DataTable()
        Dim sql As String = "" : Dim sActCode As String = ""


        Try
            If Len(BillBookNo) <= 0 Then Throw New Exception("Unable to filter information")
            cn.ConnectionString = cSettings.GetConnectionString()
            cn.Open()
            sClinicalUser = cSettings.GetClinicalUser()
            cmd.Connection = cn
            sql = "SELECT B.BM_NO,B.BMC_IPOP, B.PT_NO PatientNo, "
            ' Salutation alias and name are joined with ". ", initcapped, and any doubled dot is
            ' collapsed. For example, alias 'Mr.' and name 'JOHN' give 'Mr.. John', which becomes
            ' 'Mr. John'.
            sql = sql & "REPLACE (INITCAP (S.SAC_ALIAS || '. ' || B.PTC_NAME), '..', '.') "
            sql = sql & "PatientName, "
            sql = sql & "INITCAP ('Dr. ' || D.DOC_NAME) DoctorName, B.DO_CODE DoctorCode, "
            ' Only 'M' and 'F' get display names; any other sex code yields an empty display
            ' value, while PatientSexCode keeps the raw value.
            sql = sql & "DECODE (B.PTC_SEX,  'M', 'Male',  'F', 'Female',  '') PatientSexName, B.PTC_SEX PatientSexCode, "
            ' The age parts are concatenated as text, so year 34, month 2, day 5 reads '34 Years,
            ' 2 Months, 5 Days'. The numeric parts are also returned separately for calculations.
            sql = sql & "B.PTN_YEARAGE "
            sql = sql & "|| ' Years, ' "
            sql = sql & "|| B.PTN_MONTHAGE "
            sql = sql & "|| ' Months, ' "
            sql = sql & "|| B.PTN_DAYAGE "
            sql = sql & "|| ' Days' "
            sql = sql & "PatientAge, B.PTN_YEARAGE, B.PTN_MONTHAGE,  B.PTN_DAYAGE , "
            sql = sql & "INITCAP(M.MHC_DESC) HospitalName, "
            sql = sql & "B.MH_CODE HospitalCode, "
            sql = sql & "B.BMC_SLNO BillBookNo "
            sql = sql & "FROM BillMast B, "
            sql = sql & "Doctor D, "
            sql = sql & "Salutation S, "
            sql = sql & "MultiHospital M "
            ' These are inner joins, so a bill whose doctor, salutation or hospital code has no
            ' matching row returns an empty table rather than a partial header.
            sql = sql & "WHERE B.DO_CODE = D.DO_CODE "
            sql = sql & "AND S.SA_CODE = B.SA_CODE "
            sql = sql & "AND M.MH_CODE = B.MH_CODE "
            sql = sql & "AND B.BMC_SLNO = ? "
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("?", BillBookNo)
            Using dReader As OleDbDataReader = cmd.ExecuteReader()
                Dt_UmResult.Load(dReader)
            End Using
            cn.Close()
            Return Dt_UmResult
        Catch Ex As Exception
            cSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#Region " Urine Microscopy"

    ''' <summary>
    ''' Produces a urine microscopy serial by calling the database function Gen_URCSlno with the
    ''' year and the upper-cased hospital code, then prefixing that code.
    ''' </summary>
    Public Function GetLastUrineMicroscopyResultSerial(ByVal MHcode As String, ByVal yearStr As String) As String
        Dim cSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sSlNo As String = "" : Dim sql As String = "" : Dim sActCode As String = ""
        Try
            cn.ConnectionString = cSettings.GetConnectionString()
            cn.Open() : cmd.Connection = cn

            ' A negative start position in SUBSTR counts from the end, so only the last 8
            ' characters of the generated value are kept.
            sql = "SELECT substr(Gen_URCSlno(?, ?),-8) from dual"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("?", If(yearStr, ""))
            ' MHcode is upper-cased without a Nothing check, so a Nothing code throws here. The
            ' exception is logged, and the method returns Nothing.
            cmd.Parameters.AddWithValue("?", MHcode.ToUpper)
            sSlNo = (cmd.ExecuteScalar())
            ' The same upper-cased code is prefixed to the 8-character tail. For a code 'ab' the
            ' result is 'AB' followed by those 8 characters.
            sSlNo = MHcode.ToUpper & sSlNo
            cn.Close()
            Return sSlNo
        Catch Ex As Exception
            cSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts ("I") or updates ("U") one URINEMICRO row, then marks the matching TESTRESULT row as
    ''' entered, all in one transaction. It returns the same DTO with ReturnStatus "T" on success,
    ''' "C" when the test is already verified, and "F" on failure.
    ''' </summary>
    Public Function SaveUrineMicroscopyResult(ByVal _UMparameters As Core.UrineMicroscopyResultEntryDto, ByVal RequiredAction As String) As Core.UrineMicroscopyResultEntryDto
        Dim cSettings As New AppSettings
        Dim cn As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim SqlTrx As OleDbTransaction = Nothing
        Dim sql As String = ""
        ' The connection and transaction are opened before Try, so a failure here reaches the
        ' caller as an exception instead of returning status "F".
        cn.ConnectionString = cSettings.GetConnectionString()
        cn.Open()
        cmd.Connection = cn
        SqlTrx = cn.BeginTransaction()
        cmd.Transaction = SqlTrx
        Try
            ' RequiredAction is trimmed before comparison. An empty value throws and ends in
            ' status "F".
            If Len(RequiredAction) <= 0 Then Throw New Exception("Unable to continue save action")
            If RequiredAction.Trim() = "I" Then
                sql = "INSERT INTO URINEMICRO (URC_PUS, "
                sql = sql & "URC_RBC, "
                sql = sql & "URC_EPITH, "
                sql = sql & "URC_CRYSTAL, "
                sql = sql & "URC_CAST, "
                sql = sql & "URC_PARASITE, "
                sql = sql & "REMARKS, "
                sql = sql & "URD_DONE, "
                sql = sql & "URC_SLNO, "
                sql = sql & "OU_CODE, "
                sql = sql & "URD_DATE, "
                sql = sql & "BMC_SLNO, "
                sql = sql & "US_CODE, "
                sql = sql & "PD_CODE, "
                sql = sql & "BMC_CNT,URC_MHCODE) "
                sql = sql & "VALUES (?, "
                sql = sql & "?, "
                sql = sql & "?, "
                sql = sql & "?, "
                sql = sql & "?, "
                sql = sql & "?, "
                sql = sql & "?, "
                sql = sql & "?, "
                sql = sql & "?, "
                sql = sql & "?, "
                ' The entry date is embedded as invariant text including the time, so the stored
                ' URD_DATE keeps seconds. It is the only value in the insert that is not bound.
                sql = sql & "TO_DATE ('" & _UMparameters.UMR_EntryDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                sql = sql & "?, "
                sql = sql & "?, "
                sql = sql & "?, "
                sql = sql & "?,?) "
                ' These 15 parameters follow the column list position by position, skipping
                ' URD_DATE, which is literal text. Reordering a column requires moving its
                ' parameter to match.
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_PusCells, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_RBC, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Epith, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Crystal, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Cast, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Parasite, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Remarks, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_EnteredBy, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_SerialNo, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_OutLet, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_BillBookNo, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_User, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Test, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_BillNo, ""))
                ' URC_MHCODE comes from the web session's HoCode, not from the DTO, so this method
                ' needs an active request session.
                cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session.Item("HoCode")), ""))
            ElseIf RequiredAction.Trim() = "U" Then
                sql = "UPDATE URINEMICRO "
                sql = sql & "SET URC_PUS = ?, "
                sql = sql & "URC_RBC = ?, "
                sql = sql & "URC_EPITH = ?, "
                sql = sql & "URC_CRYSTAL = ?, "
                sql = sql & "URC_CAST = ?, "
                sql = sql & "URC_PARASITE = ?, "
                sql = sql & "REMARKS = ?, "
                sql = sql & "URD_DONE = ?, "
                sql = sql & "URD_DATE = TO_DATE ('" & _UMparameters.UMR_EntryDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                sql = sql & "BMC_SLNO = ?, "
                sql = sql & "PD_CODE = ?, "
                sql = sql & "BMC_CNT = ? "
                ' The update finds the row by serial number alone and may change its bill, test
                ' and count columns. The serial is the last parameter because its placeholder is
                ' last.
                sql = sql & "WHERE URC_SLNO = ? "
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_PusCells, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_RBC, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Epith, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Crystal, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Cast, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Parasite, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Remarks, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_EnteredBy, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_BillBookNo, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Test, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_BillNo, ""))
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_SerialNo, ""))
            End If
            ' Any non-empty action other than "I" or "U" leaves the command text empty, so
            ' execution fails and the catch path returns "F".
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            '----- FINALLY UPDATE TESTRESULTS
            Dim dt As New DataTable
            ' Reads the test's verification flag inside the same transaction. If a verified test
            ' is found, the microscopy write just made can still be rolled back.
            sql = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
            sql = sql & "  initcap(Prodescription.Pdc_Desc) Pdc_Desc"
            sql = sql & "  FROM testresult, "
            sql = sql & "    Prodescription "
            sql = sql & "  WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub "
            sql = sql & "AND testresult.BMC_SLNO = ? "
            sql = sql & " AND testresult.BMC_CNT = ? "
            sql = sql & " AND testresult.PD_CODE = ? "
            sql = sql & " AND testresult.TSC_PDCODESUB = ? "
            cmd.CommandText = sql
            ' The command object is reused, so parameters from the insert or update must be
            ' cleared before binding the four keys of this query.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_BillBookNo, ""))
            cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_BillNo, ""))
            cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_GroupOfTest, ""))
            cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Test, ""))
            Using dReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dReader)
            End Using
            ' A missing TESTRESULT row makes Rows(0) throw, which ends in rollback and "F". A
            ' checked flag of "Y" rolls back the URINEMICRO change and returns "C", with the test
            ' description in ReturnRemark.
            If dt.Rows(0).Item("tsc_checked") = "Y" Then
                _UMparameters.ReturnStatus = "C"
                _UMparameters.ReturnRemark = dt.Rows(0).Item("Pdc_Desc")
                SqlTrx.Rollback()
                cn.Dispose()
                Return _UMparameters
            End If
            ' The statement and its parameters are built in step. Each placeholder's parameter is
            ' added as its fragment is appended: user, entered-by, optional provisional user, then
            ' the four key values.
            sql = Nothing
            sql = "UPDATE TESTRESULT "
            sql = sql & "SET TSC_PREPUSCODE = ?,LT_CODE=?, "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_User, ""))
            ' UMR_EnteredBy is trimmed without a Nothing check, so a missing value throws here and
            ' the whole transaction rolls back with "F".
            cmd.Parameters.AddWithValue("?", _UMparameters.UMR_EnteredBy.Trim)
            ' A provisional save sets the checked flag to 'P' and stamps the provisional user and
            ' date. A final save resets checked to 'N' and clears both provisional fields. Either
            ' way the result leaves the verified state.
            If _UMparameters.UMR_ProvisionalResult = True Then
                sql = sql & "TSC_ENTERED = 'Y', "
                sql = sql & "TSC_CHECKED = 'P', "
                sql = sql & "TSD_ENTDATE =sysdate, "
                sql = sql & "TSC_PROVRESULT_USCODE = ?, "
                cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_User, ""))
                sql = sql & "TSD_PROVRESULT_DATE =sysdate, "
            Else
                sql = sql & "TSC_ENTERED = 'Y', "
                sql = sql & "TSC_CHECKED = 'N', "
                sql = sql & "TSD_ENTDATE =sysdate, "
                sql = sql & "TSC_PROVRESULT_USCODE = '', "
                sql = sql & "TSD_PROVRESULT_DATE = NULL, "
            End If
            ' Writes the hide flag explicitly in both branches, so a previously hidden result
            ' becomes visible again when UMR_HideResult is False.
            If _UMparameters.UMR_HideResult = True Then
                sql = sql & "TSC_RESULTHIDE = 'Y' "
            Else
                sql = sql & "TSC_RESULTHIDE = 'N' "
            End If
            sql = sql & "WHERE BMC_SLNO = ? "
            sql = sql & "AND BMC_CNT = ? "
            sql = sql & "AND PD_CODE = ? "
            sql = sql & "AND TSC_PDCODESUB = ? "
            cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_BillBookNo, ""))
            cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_BillNo, ""))
            cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_GroupOfTest, ""))
            cmd.Parameters.AddWithValue("?", If(_UMparameters.UMR_Test, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' Only here do the URINEMICRO write and the TESTRESULT flags become permanent
            ' together. Every earlier exit rolls back both.
            SqlTrx.Commit()
            cn.Close()
            _UMparameters.ReturnStatus = "T"
            Return _UMparameters
        Catch Ex As Exception
            cSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' Undoes any partial write from either statement, and signals the failure through
            ' ReturnStatus "F" rather than by rethrowing.
            SqlTrx.Rollback()
            _UMparameters.ReturnStatus = "F"
            Return _UMparameters
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

#End Region
#End Region

#End Region

End Class
