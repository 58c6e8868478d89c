' Reads and updates patient records over OleDb: doctor-wise remarks, a lookup by name, birth date
' and mobile, barcode detail rows, scheme details, and a transactional scheme change. Every method
' builds its own AppSettings, opens a fresh connection from its connection string, binds
' positional "?" parameters in the order they appear in the SQL text, and disposes the command and
' connection in Finally. The read methods return Nothing when an exception is caught and logged,
' and an empty DataTable when nothing matches, so callers must treat these two results
' differently. Dates are never bound as parameters. They are written into the SQL as
' invariant-culture dd/MM/yyyy literals and read back with TO_DATE using the same mask.
' ChangeScheme runs every statement on one transaction and also reads HOCODE and user codes from
' the ASP.NET session.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Data.OracleClient
Imports System.Reflection
Imports System.Web
Partial Public Class PatientDAL

    ''' <summary>
    ''' Returns a patient's remarks, newest first, that the given doctor may see. A remark is
    ''' included when its view status is 'A', when its author is the requesting doctor, or when its
    ''' status is 'D' and the requesting active doctor's department equals the remark's DP_CODE.
    ''' </summary>
    Public Function GetDoctorWisePatientRemarks(ByVal ptno As String, ByVal doccode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dtDetl As New DataTable
        Dim sCmd As New OleDbCommand
        Dim sSql As String = ""
        Dim ocon As New OleDbConnection

        Try
            ocon.ConnectionString = _AppSettings.GetConnectionString()

            ocon.Open()
            sCmd.Connection = ocon

            sSql = sSql & " SELECT DOCWISEPATREMARKS.PT_NO,DOCWISEPATREMARKS.DO_CODE,DOCWISEPATREMARKS.DRD_DATE,DOCWISEPATREMARKS.DRC_REMARKS,DOCWISEPATREMARKS.DRC_VIEWSTATUS,DOCWISEPATREMARKS.DP_CODE,DOCTOR.DOC_NAME from docwisepatremarks,DOCTOR where pt_no=? and "
            ' For status 'D', the inner DECODE yields 'Y' only when the requesting doctor's
            ' department, found through speciality, equals DP_CODE. Any other status yields 'N'.
            ' For example, a remark with DP_CODE X and a requester in department X passes, while a
            ' requester in department Z gets NULL and is filtered out. DECODE treats two NULLs as
            ' equal, so a 'D' remark with no DP_CODE also passes when no active doctor is found.
            sSql = sSql & "(decode(DRC_VIEWSTATUS,'D',decode((select Dp_code from speciality,doctor where speciality.sp_code=doctor.sp_code and do_code=? AND DOCTOR.DOC_STATUS='Y'),DP_CODE,'Y'),'N')='Y' "
            sSql = sSql & "or DRC_VIEWSTATUS='A' or  DOCTOR.do_code  =?) AND DOCWISEPATREMARKS.DO_CODE = DOCTOR.DO_CODE  ORDER BY DRD_DATE DESC "


            sCmd.CommandText = sSql
            ' OleDb binds "?" by position, so ptno goes first. doccode is then added twice: once
            ' for the department subquery and once for the author check on DOCTOR.do_code. A
            ' Nothing argument is sent as an empty string rather than DBNull.
            sCmd.Parameters.AddWithValue("?", If(ptno, ""))
            sCmd.Parameters.AddWithValue("?", If(doccode, ""))
            sCmd.Parameters.AddWithValue("?", If(doccode, ""))

            Using odr As OleDbDataReader = sCmd.ExecuteReader
                dtDetl.Load(odr)
            End Using

            ' Zero matching rows give an empty table here. Nothing is returned only from the Catch
            ' block.
            Return dtDetl

        Catch ex As Exception

            ' The log entry combines the class and method names, the exception message and the
            ' current request's raw URL, and the exception object is passed along with it.
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sCmd.Dispose()
            ocon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns only the remark text and view status written by one doctor for one patient. No
    ''' visibility rules and no ordering are applied, unlike GetDoctorWisePatientRemarks.
    ''' </summary>
    Public Function GetPatientRemarks(ByVal ptno As String, ByVal docode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim sCmd As New OleDbCommand
        Dim sSql As String = ""
        Dim ocon As New OleDbConnection
        Dim dtRemarks As New DataTable
        Try
            ocon.ConnectionString = _AppSettings.GetConnectionString()

            ocon.Open()
            sCmd.Connection = ocon

            sSql = "SELECT DRC_REMARKS,DRC_VIEWSTATUS FROM DOCWISEPATREMARKS  where  DOCWISEPATREMARKS.PT_NO =? "
            sSql = sSql & "AND DO_CODE = ?"


            sCmd.CommandText = sSql
            sCmd.Parameters.AddWithValue("?", If(ptno, ""))
            sCmd.Parameters.AddWithValue("?", If(docode, ""))

            Using odr As OleDbDataReader = sCmd.ExecuteReader
                dtRemarks.Load(odr)
            End Using


            Return dtRemarks

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sCmd.Dispose()
            ocon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Finds patients whose trimmed, upper-cased name, birth day and mobile number all match.
    ''' PATIENT and hospital have no join condition, so each matching patient comes back once per
    ''' hospital row, each time with that row's HOC_NAME.
    ''' </summary>
    Public Function GetPatientMrdNumber(ByVal name As String, ByVal dob As Date, ByVal mobno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim sCmd As New OleDbCommand
        Dim ocon As New OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable

        Try
            ocon.ConnectionString = _AppSettings.GetConnectionString()

            ocon.Open()
            sCmd.Connection = ocon
            sSql = "SELECT PT_NO, PTC_EMAIL,HOC_NAME FROM PATIENT,hospital WHERE upper(trim(PTC_PTNAME)) =upper(trim(?)) "
            ' TRUNC drops any time part of the stored birth date, and only the day of dob is sent.
            ' For example, 5 March 2001 becomes '05/03/2001' under the invariant culture and is
            ' parsed back by the same mask, whatever the server culture.
            sSql = sSql &
                "AND TRUNC(PTD_DOB) = TO_DATE('" & dob.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')" &
                " AND PTC_MOBILE= ? "
            sCmd.CommandText = sSql
            ' The birth date is a literal in the SQL text, so only two placeholders remain: the
            ' name first, then the mobile number.
            sCmd.Parameters.AddWithValue("?", If(name, ""))
            sCmd.Parameters.AddWithValue("?", If(mobno, ""))

            Using odr As OleDbDataReader = sCmd.ExecuteReader
                dt.Load(odr)
            End Using

            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sCmd.Dispose()
            ocon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per VISITDETL entry of the patient's highest visit serial. Each row carries
    ''' the patient's demographics and addresses, plus the doctor and department of that visit. The
    ''' name is prefixed with the salutation alias and a dot and then upper-cased, so alias Mr and
    ''' name John give MR.JOHN. A missing sex maps to Other, and missing age parts read as 0.
    ''' </summary>
    Public Function getbarcodeforvisit(ByVal ptno As String, Optional ByVal mhCode As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim sCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim ClinicalUser As String = ""
        Try
            ClinicalUser = _AppSettings.GetClinicalUser()
            ocon.ConnectionString = _AppSettings.GetConnectionString()

            ocon.Open()
            sCmd.Connection = ocon


            sSql &= "SELECT patient.pt_no, "
            sSql &= "  UPPER(Nvl2(sac_alias,sac_alias "
            sSql &= "  ||'.','') "
            sSql &= "  ||Ptc_ptname) ptc_ptname, "
            sSql &= "  DECODE (NVL (ptc_sex, 'N'),'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex, "
            sSql &= "  NVL (PTN_DAYAGE, 0) PTN_DAYAGE, "
            sSql &= "  NVL (PTN_MONTHAGE, 0) PTN_MONTHAGE, "
            sSql &= "  NVL (PTN_YEARAGE, 0) PTN_YEARAGE, "
            sSql &= "  PTD_DOB, "
            sSql &= "  PTC_LOADD1, "
            sSql &= "  PTC_LOADD2, "
            sSql &= "  PTC_LOADD3, "
            sSql &= "  PTC_LOADD4, "
            sSql &= "  PTC_LOPIN, "
            sSql &= "  PTC_LOPHONE, "
            sSql &= "  PTC_PRADD1, "
            sSql &= "  PTC_PRADD2, "
            sSql &= "  PTC_PRADD3, "
            sSql &= "  PTC_PRADD4, "
            sSql &= "  PTC_PRPIN, "
            sSql &= "  PTC_PRPHONE , "
            sSql &= "  VISITDETL.vsd_date, "
            sSql &= "  patient.ptd_date, "
            sSql &= "  doctor.doc_name, "
            sSql &= "  DEPARTMENT.DPC_DESC, "
            sSql &= " ptc_nationality, "
            sSql &= " ptc_lopin "
            sSql &= "FROM PATIENT, "
            sSql &= "  VISITDETL , "
            sSql &= "  SALUTATION , "
            sSql &= "  specialIty, "
            sSql &= "  doctor, "
            sSql &= "  department "
            sSql &= "WHERE PATIENT.PT_NO    = VISITDETL.PT_NO "
            sSql &= "AND patient.pt_no      =? "
            sSql &= "AND patient.PTC_MHCODE = ? "
            sSql &= "AND SALUTATION.SA_CODE = PATIENT.SA_CODE "
            sSql &= "AND visitdetl.DO_CODE  = doctor.DO_CODE "
            sSql &= "AND doctor.sp_code     = specialIty.sp_code "
            sSql &= "AND specialIty.dp_code = department.Dp_code "
            ' The subquery takes the maximum VSC_SLNO from visitmast for the same patient and
            ' matches it against visitdetl. All joins are inner joins, so a patient with no visit,
            ' or with a missing salutation, doctor, speciality or department link, returns no row.
            sSql &= "AND visitdetl.VSC_SLNO = (Select max(VSC_SLNO) "
            sSql &= " From visitmast Where pt_no=?) "

            sCmd.CommandText = sSql
            ' Placeholder order is patient number, hospital code (mhCode, which defaults to ""),
            ' and then the patient number again for the max-serial subquery.
            sCmd.Parameters.AddWithValue("?", If(ptno, ""))
            sCmd.Parameters.AddWithValue("?", If(mhCode, ""))
            sCmd.Parameters.AddWithValue("?", If(ptno, ""))

            Using odt As OleDbDataReader = sCmd.ExecuteReader
                dt.Load(odt)
            End Using

            ' The connection is closed before returning, and Finally still disposes both objects.
            ocon.Close()

            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sCmd.Dispose()
            ocon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the same patient columns as getbarcodeforvisit but without any visit join. Doctor
    ''' and department come from PATIENT.ptc_ladocode, so this yields a row for patients without
    ''' visits as long as that code resolves through doctor, speciality and department.
    ''' </summary>
    Public Function getbarcodepatientdetail(ByVal ptno As String, Optional ByVal mhCode As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim sCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim ClinicalUser As String = ""
        Try
            ClinicalUser = _AppSettings.GetClinicalUser()
            ocon.ConnectionString = _AppSettings.GetConnectionString()

            ocon.Open()
            sCmd.Connection = ocon


            sSql &= "SELECT patient.pt_no, "
            sSql &= "  UPPER(Nvl2(sac_alias,sac_alias "
            sSql &= "  ||'.','') "
            sSql &= "  ||Ptc_ptname) ptc_ptname, "
            sSql &= "  DECODE (NVL (ptc_sex, 'N'),'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex, "
            sSql &= "  NVL (PTN_DAYAGE, 0) PTN_DAYAGE, "
            sSql &= "  NVL (PTN_MONTHAGE, 0) PTN_MONTHAGE, "
            sSql &= "  NVL (PTN_YEARAGE, 0) PTN_YEARAGE, "
            sSql &= "  PTD_DOB, "
            sSql &= "  PTC_LOADD1, "
            sSql &= "  PTC_LOADD2, "
            sSql &= "  PTC_LOADD3, "
            sSql &= "  PTC_LOADD4, "
            sSql &= "  PTC_LOPIN, "
            sSql &= "  PTC_LOPHONE, "
            sSql &= "  PTC_PRADD1, "
            sSql &= "  PTC_PRADD2, "
            sSql &= "  PTC_PRADD3, "
            sSql &= "  PTC_PRADD4, "
            sSql &= "  PTC_PRPIN, "
            sSql &= "  PTC_PRPHONE , "
            sSql &= "  patient.ptd_date, "
            sSql &= " ptc_nationality, "
            sSql &= " ptc_lopin, "
            sSql &= "  doc_name, "
            sSql &= " DPC_DESC "
            sSql &= "FROM PATIENT, "
            sSql &= "  SALUTATION, "
            sSql &= "  doctor,"
            sSql &= " specialIty,"
            sSql &= " department "
            sSql &= "WHERE patient.pt_no    =? "
            sSql &= "AND SALUTATION.SA_CODE = PATIENT.SA_CODE "
            sSql &= "AND PATIENT.PTC_MHCODE =?  "
            sSql &= " AND PATIENT.ptc_ladocode  = doctor.DO_CODE "
            sSql &= " AND doctor.sp_code     = specialIty.sp_code "
            sSql &= " AND specialIty.dp_code = department.Dp_code "

            sCmd.CommandText = sSql
            ' Two placeholders bind here: the patient number first, then the hospital code
            ' compared with PTC_MHCODE.
            sCmd.Parameters.AddWithValue("?", If(ptno, ""))
            sCmd.Parameters.AddWithValue("?", If(mhCode, ""))

            Using odt As OleDbDataReader = sCmd.ExecuteReader
                dt.Load(odt)
            End Using

            ocon.Close()

            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sCmd.Dispose()
            ocon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the patient with each visit's scheme and date, newest visit first. The (+) outer
    ''' joins keep the patient row even when there is no visit, scheme master row or salutation,
    ''' leaving those columns null.
    ''' </summary>
    Public Function GetPatientScheme(ByVal PatientNo As String, ByVal VisitDate As Date) As DataTable
        Dim _AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim sCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim ClinicalUser As String = ""
        Try
            ClinicalUser = _AppSettings.GetClinicalUser()
            ocon.ConnectionString = _AppSettings.GetConnectionString()

            ocon.Open()
            sCmd.Connection = ocon

            sql = "SELECT A.PT_NO, "
            ' Dots are stripped from the alias, then '. ' and the name are appended and the whole
            ' string is INITCAP-ed. For example, alias MR. and name JOHN SMITH give Mr. John
            ' Smith. A null alias leaves the name starting with '. '.
            sql &= "  initcap(replace(sac_alias,'.','')|| '. ' ||A.PTC_PTNAME) PTC_PTNAME, "
            sql &= "  A.PTC_MOBILE, "
            sql &= " Initcap(A.PTC_LOADD1)|| DECODE(NVL(A.PTC_LOADD1,'N'),'N','',', ') "
            sql &= "  || Initcap(A.PTC_LOADD2) "
            sql &= "  ||DECODE(A.PTC_LOADD2,NULL,'',', ') "
            sql &= "  || Initcap(A.PTC_LOADD3) "
            sql &= "  ||DECODE(A.PTC_LOADD3,NULL,'',', ') "
            sql &= "  || Initcap(A.PTC_LOADD4) AS ADDRESS, "
            sql &= "  A.SC_CODE, "
            sql &= "  VISITDETL.SC_CODE VISITSCHEME, "
            sql &= "  SCHEMEMAST.SCC_DESC, "
            sql &= "  VISITDETL.VSD_DATE,VISITDETL.VSC_SLNO "
            sql &= "FROM PATIENT A, "
            sql &= "  VISITDETL, "
            sql &= "  SCHEMEMAST,SALUTATION "
            sql &= "WHERE A.pt_no        = VISITDETL.pt_no(+) "
            sql &= "AND A.SC_CODE=SCHEMEMAST.SC_CODE(+) "
            sql &= "AND A.SA_CODE=SALUTATION.SA_CODE(+) "
            sql &= "AND A.PT_NO          =? "
            ' Date.MinValue means all visits. Any other date adds a filter that keeps the (+)
            ' marker, so a patient with no visit on that day still returns one row with null visit
            ' columns instead of none.
            If VisitDate <> Date.MinValue Then
                sql &= "  AND VISITDETL.VSD_DATE(+)=to_date('" + VisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/MM/yyyy')"
            End If

            sql &= "ORDER BY VISITDETL.VSD_DATE DESC"

            sCmd.CommandText = sql
            sCmd.Parameters.AddWithValue("?", If(PatientNo, ""))

            Using odt As OleDbDataReader = sCmd.ExecuteReader
                dt.Load(odt)
            End Using


            ocon.Close()

            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sCmd.Dispose()
            ocon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Changes a patient's scheme inside one transaction and returns True once it commits, or False
    ''' after a rollback. The order is: patient scheme, then the listed visits, then the optional
    ''' payment-type row, then an APPLOG audit row.
    ''' </summary>
    Public Function ChangeScheme(ByVal _ChangePatientdto As ChangePatientDTO, Optional ByVal PatientPayment As Boolean = False) As Boolean
        Dim _AppSettings As New AppSettings
        Dim ocon As New OleDbConnection
        Dim sCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim ClinicalUser As String = ""
        Dim stn As OleDbTransaction = Nothing
        Try
            ocon.ConnectionString = _AppSettings.GetConnectionString()
            ocon.Open()
            ClinicalUser = _AppSettings.GetClinicalUser()
            sCmd.Connection = ocon
            ' The command must carry the transaction. OleDb refuses to run a command on a
            ' connection that has a pending transaction unless the command's Transaction is set.
            stn = ocon.BeginTransaction
            sCmd.Transaction = stn

            If Not _ChangePatientdto Is Nothing Then
                sql = "UPDATE PATIENT SET SC_CODE=? WHERE PT_NO=?"
                sCmd.CommandText = sql
                sCmd.Parameters.Clear()
                sCmd.Parameters.AddWithValue("?", If(_ChangePatientdto.SchemeCode, ""))
                sCmd.Parameters.AddWithValue("?", If(_ChangePatientdto.PatientNo, ""))
                sCmd.ExecuteNonQuery()
                If _ChangePatientdto.VisitNo <> "" Then
                    ' VisitNo is a comma-separated list of visit serials. For example, "101,102"
                    ' gives two values, visitParams "?,?", and parameters in the order scheme,
                    ' 101, 102.
                    Dim visitNos() As String = _ChangePatientdto.VisitNo.Split(","c)
                    Dim visitParams As String = String.Join(",", Enumerable.Repeat("?", visitNos.Length))
                    sCmd.Parameters.Clear()
                    sCmd.Parameters.AddWithValue("?", If(_ChangePatientdto.SchemeCode, ""))
                    For Each visitNo As String In visitNos
                        sCmd.Parameters.AddWithValue("?", visitNo)
                    Next

                    ' The same parameter collection serves all three updates, because each one has
                    ' the scheme placeholder first and then the same IN list. VISITKEY is matched
                    ' through the VSC_SLNOUNIQ of the listed VISITMAST rows.
                    sql = "UPDATE VISITMAST  SET SC_CODE=? WHERE VSC_SLNO IN (" & visitParams & ")"
                    sCmd.CommandText = sql
                    sCmd.ExecuteNonQuery()
                    sql = "UPDATE VISITDETL SET SC_CODE=? WHERE VSC_SLNO  IN (" & visitParams & ")"
                    sCmd.CommandText = sql
                    sCmd.ExecuteNonQuery()

                    sql = "UPDATE VISITKEY SET SC_CODE=? WHERE VSC_SLNO IN (SELECT VSC_SLNOUNIQ FROM VISITMAST WHERE VSC_SLNO IN (" & visitParams & "))"
                    sCmd.CommandText = sql
                    sCmd.ExecuteNonQuery()

                End If
            End If
            ' Looks for the patient's active payment-type row for this scheme and the session
            ' hospital code whose validity covers the requested range. For example, an existing
            ' 01/01–31/12 row covers a request for 01/03–30/06.
            If PatientPayment = True Then
                With _ChangePatientdto
                    Dim Retvalue As Integer
                    sql = "SELECT nvl(PTN_SLNO,0)ptnslno FROM PATIENT_PAYMENTTYPE WHERE PT_NO=? AND SC_CODE=?"
                    sql = sql & " AND NVL(PTC_STATUS,'N')='Y' and MH_CODE=? "
                    sql = sql & "       AND ( (PTD_VALIDFROM <= TO_DATE ('" & .Validfrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')  "
                    sql = sql & "              AND TO_DATE ('" & .Validto.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')  <= PTD_VALIDTO) "
                    sql = sql & "            OR (PTD_VALIDFROM <= TO_DATE ('" & .Validfrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')  "
                    sql = sql & "                AND TO_DATE ('" & .Validto.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')  <= PTD_VALIDTO))  "

                    sCmd.CommandText = sql
                    sCmd.Parameters.Clear()
                    sCmd.Parameters.AddWithValue("?", If(.PatientNo, ""))
                    sCmd.Parameters.AddWithValue("?", If(.SchemeCode, ""))
                    sCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HOCODE")), ""))

                    ' ExecuteScalar returns the first row's PTN_SLNO, and NVL keeps it from being
                    ' DBNull. When no row exists it returns Nothing, which CInt turns into 0 and
                    ' which sends control to the insert branch.
                    Retvalue = CInt(sCmd.ExecuteScalar)
                    '' Record Available
                    If Retvalue > 0 Then
                        ' The covering row keeps its serial, but its validity is narrowed or
                        ' changed to exactly the requested dates, and PTD_EDDATE is stamped. The
                        ' serial is written into the SQL as an integer literal.
                        sql = "UPDATE  PATIENT_PAYMENTTYPE SET PTD_VALIDFROM=to_date('" & .Validfrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sql = sql & " PTD_VALIDTO=to_date('" & .Validto.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sql = sql & " PTD_EDDATE=SYSDATE "
                        sql = sql & " WHERE PT_NO=? AND SC_CODE=? AND NVL(PTC_STATUS,'N')='Y'  and PTN_SLNO=" & Retvalue & ""
                        sql = sql & " and MH_CODE=?"

                        sCmd.CommandText = sql
                        sCmd.Parameters.Clear()
                        sCmd.Parameters.AddWithValue("?", If(.PatientNo, ""))
                        sCmd.Parameters.AddWithValue("?", If(.SchemeCode, ""))
                        sCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HOCODE")), ""))
                        sCmd.ExecuteNonQuery()
                    Else
                        ' The new serial is one above the largest serial in the whole table, so an
                        ' empty table starts at 1.
                        sql = "Select nvl(max(PTN_SLNO),0)+1 from PATIENT_PAYMENTTYPE"

                        sCmd.CommandText = sql
                        sCmd.Parameters.Clear()
                        Retvalue = CInt(sCmd.ExecuteScalar)

                        '' Update  Old records 
                        sql = "UPDATE PATIENT_PAYMENTTYPE SET PTC_STATUS='N' WHERE  PT_NO=? AND "
                        ' Every active row of this patient is switched to 'N', whatever its scheme
                        ' or hospital code. After the insert below, the new row is the only active
                        ' one.
                        sql = sql & "  NVL(PTC_STATUS,'N')='Y' "

                        sCmd.CommandText = sql
                        sCmd.Parameters.Clear()
                        sCmd.Parameters.AddWithValue("?", If(.PatientNo, ""))
                        sCmd.ExecuteNonQuery()

                        '' Insert New Record                           
                        sql = " INSERT INTO PATIENT_PAYMENTTYPE (PTN_SLNO,PT_NO,SC_CODE,PTD_VALIDFROM,PTD_VALIDTO,PTC_STATUS,MH_CODE,PTD_ADDDATE,US_CODE) VALUES( "
                        ' Binding order is patient number, scheme code, session HOCODE and session
                        ' USERCODE. The serial and both dates are literals in the SQL text.
                        sql = sql & " " & Retvalue & ",?,?,to_date('" & .Validfrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sql = sql & " to_date('" & .Validto.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'Y',"
                        sql = sql & " ?,SYSDATE,?)"

                        sCmd.CommandText = sql
                        sCmd.Parameters.Clear()
                        sCmd.Parameters.AddWithValue("?", If(.PatientNo, ""))
                        sCmd.Parameters.AddWithValue("?", If(.SchemeCode, ""))
                        sCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HOCODE")), ""))
                        sCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("USERCODE")), ""))
                        sCmd.ExecuteNonQuery()
                    End If
                End With
            End If
            ' The audit row is written on every successful path, whether or not the payment branch
            ' ran. It records module OP, action M, the previous and new scheme codes, and the
            ' session UserCode as both the acting and the creating user.
            sql = "INSERT  INTO APPLOG ("
            sql = sql & " APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE, "
            sql = sql & " APC_ACTION ,APC_AFTER ,PT_NO ,US_CODE ,APC_REASON ,CREATED_US_CODE ) "
            sql = sql & " VALUES ( 'OP',SYSDATE ,?,SYSDATE,'PATIENT SCHEME CHANGE', "
            sql = sql & " ?,'M',?, "
            sql = sql & " ?,?,'',? ) "


            sCmd.CommandText = sql
            sCmd.Parameters.Clear()
            sCmd.Parameters.AddWithValue("?", If(_ChangePatientdto.PatientNo, ""))
            ' VB's & treats Nothing as an empty string, so a missing previous scheme is logged as
            ' a single space.
            sCmd.Parameters.AddWithValue("?", _ChangePatientdto.PrevSchemeCode & " ")
            sCmd.Parameters.AddWithValue("?", If(_ChangePatientdto.SchemeCode, ""))
            sCmd.Parameters.AddWithValue("?", If(_ChangePatientdto.PatientNo, ""))
            sCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
            sCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
            sCmd.ExecuteNonQuery()

            ' The commit comes only after the audit insert, so a failure at any earlier step rolls
            ' back the patient, visit and payment changes together.
            stn.Commit()
            ocon.Close()

            Return True

        Catch ex As Exception
            ' Any exception after BeginTransaction undoes all pending statements before the error
            ' is logged and False is returned.
            If stn IsNot Nothing Then
                If stn IsNot Nothing Then stn.Rollback()
            End If
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sCmd.Dispose()
            ocon.Dispose()
        End Try

    End Function


End Class
