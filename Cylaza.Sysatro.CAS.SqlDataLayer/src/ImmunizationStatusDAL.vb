' Reads and updates immunization chart records in an Oracle database through OleDb, returning
' query results as DataTables and update outcomes as Booleans. Each public method creates its own
' AppSettings, opens a fresh connection from its connection string, runs one command, and disposes
' the command and connection in Finally. Calls therefore share no open connection and can run in
' any order. Failures are logged through AppSettings.SaveTextToFile with the current request's raw
' URL and are turned into Nothing or False instead of being rethrown. Parameters use positional
' "?" markers, so the order of AddWithValue calls must match the order in which the markers appear
' in the SQL text.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Public Class ImmunizationStatusDAL
    ''' <summary>
    ''' Each query method overwrites this with AppSettings.GetClinicalUser() at its start, and as an
    ''' instance field it is shared by every call made on the same object.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Returns chart rows whose due window touches the range, or Nothing on error. A row is kept
    ''' when DueDate falls between the two dates, or when _EndDate falls between DueDate and
    ''' EndDate. For a range of 1 March to 31 March, a dose due 10 March is kept. A dose due 15
    ''' February with an end of 10 April is also kept. A dose due 15 February ending 20 March is
    ''' dropped.
    ''' </summary>
    Public Function GetImmunizationStatus(ByVal _StartDate As Date, _EndDate As Date, Optional ByVal PtNo As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDB As OleDbConnection = New OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim strQuery As String = "", dtImmunization As New DataTable
        Try

            sClinicalUser = objAppSettings.GetClinicalUser()
            objDB.ConnectionString = objAppSettings.GetConnectionString()
            objDB.Open()

            ocmd.Connection = objDB

            ' The detail query is wrapped as a derived table because Oracle cannot use the column
            ' aliases DueDate, EndDate, PtNo and PtcName in the WHERE or ORDER BY of the same
            ' level.
            strQuery = " SELECT * "
            strQuery += "    FROM (SELECT DISTINCT "
            strQuery += "                 IMMUNIZATION_CHART.IMM_SLNO AS ImmunSlno, "
            strQuery += "                 IMMUNIZATION_CHART.PT_NO AS PtNo,                  "


            ' Salutation is outer-joined, and Oracle concatenation treats NULL as empty, so a
            ' patient without a salutation still appears, with the name preceded by a space.
            strQuery += "                 (SALUTATION.SAC_ALIAS || ' ' || PATIENT.PTC_PTNAME) AS PtcName, "
            strQuery += "                 patient.PTC_SEX AS PtSex, "
            strQuery += "                 patient.PTC_EMAIL AS PtEmail, "
            strQuery += "                 patient.ptd_dob AS PtDoB, "
            strQuery += "                 patient.PTC_MOBILE AS ptcMobile, "
            ' Concatenation treats NULL as empty here too, so blank address lines leave only their
            ' separating spaces.
            strQuery += "                 (   PATIENT.PTC_LOADD1 "
            strQuery += "                  || ' ' "
            strQuery += "                  || PATIENT.PTC_LOADD2 "
            strQuery += "                  || ' ' "
            strQuery += "                  || PATIENT.PTC_LOADD3 "
            strQuery += "                  || ' ' "
            strQuery += "                  || PATIENT.PTC_LOADD4) "
            strQuery += "                    AS PtcAdrs, "


            strQuery += "                 VACCINATION, "
            strQuery += "                 immunization.IMM_SLNO, "
            strQuery += "                 IMMUNIZATION.IMM_GROUP ImmGroup, "
            strQuery += "                 END_NODAYS, "
            strQuery += "                 TO_CHAR (given_date, 'dd/mm/yyyy') given_date, "
            strQuery += "                 given_remarks, "
            strQuery += "                 immunization_chart.status, "
            strQuery += "                 immunization_chart.NURSE_REMARKS, "
            ' When the chart's Due_DATE is NULL and DURATION is set, the due date is derived as
            ' the patient's date of birth plus no_days. For example, a birth on the 1st of a month
            ' plus 42 days gives a date six weeks later. With no DURATION it falls back to
            ' 01/01/1900. A stored Due_DATE is used as it is.
            strQuery += "                 TO_DATE ( "
            strQuery += "                    DECODE ( "
            strQuery += "                       IMMUNIZATION_CHART.Due_DATE, "
            strQuery += "                       NULL, NVL2 ( "
            strQuery += "                                DURATION, "
            strQuery += "                                (SELECT PTD_DOB "
            strQuery += "                                   FROM PATIENT "
            strQuery += "                                  WHERE PATIENT.pt_no = "
            strQuery += "                                           IMMUNIZATION_CHART.PT_NO) "
            strQuery += "                                + no_days, "
            strQuery += "                                TO_DATE ('01/01/1900', 'dd/MM/yyyy')), "
            strQuery += "                       IMMUNIZATION_CHART.Due_DATE), "
            strQuery += "                    'dd/MM/yy') "
            strQuery += "                    AS DueDate, "
            ' The end of the window is built the same way, but with END_NODAYS and END_DueDATE in
            ' place of no_days and Due_DATE.
            strQuery += "                 TO_DATE ( "
            strQuery += "                    DECODE ( "
            strQuery += "                       IMMUNIZATION_CHART.END_DueDATE, "
            strQuery += "                       NULL, NVL2 ( "
            strQuery += "                                DURATION, "
            strQuery += "                                (SELECT PTD_DOB "
            strQuery += "                                   FROM PATIENT "
            strQuery += "                                  WHERE PATIENT.pt_no = "
            strQuery += "                                           IMMUNIZATION_CHART.PT_NO) "
            strQuery += "                                + END_NODAYS, "
            strQuery += "                                TO_DATE ('01/01/1900', 'dd/MM/yyyy')), "
            strQuery += "                       END_DueDATE), "
            strQuery += "                    'dd/MM/yy') "
            strQuery += "                    AS EndDate, "
            strQuery += "                 immunization_chart.IMC_InformedRem AS InformedRemark, "
            ' The 12-hour am/pm text mask is the same one PatientImmunizationInformed uses when it
            ' writes this column.
            strQuery += "                 TO_CHAR (immunization_chart.IMD_InformedDate, "
            strQuery += "                          'dd/MM/yyyy hh:mi:ss am') "
            strQuery += "                    AS InformedDate "
            ' These are inner joins. A chart row is therefore dropped when it lacks a patient, a
            ' prodescription entry whose pd_code equals the vaccine serial, or an immunization
            ' definition with STATUS 'Y'. DISTINCT collapses identical rows that repeated matches
            ' would produce.
            strQuery += "            FROM immunization, prodescription, immunization_chart,patient,salutation "
            strQuery += "           WHERE     immunization.imm_slno = prodescription.pd_code "
            strQuery += "                 AND patient.pt_no = IMMUNIZATION_CHART.pt_no "

            ' The (+) marks salutation as the optional side, so patients whose sa_code has no
            ' salutation row are still returned.
            strQuery += "                 AND patient.sa_code=salutation.sa_code(+) "
            strQuery += "                 AND IMMUNIZATION.IMM_SLNO = IMMUNIZATION_CHART.IMM_SLNO                  "
            strQuery += "                 AND IMMUNIZATION.STATUS = 'Y') "
            ' Both dates are formatted with the invariant culture so the text always matches the
            ' 'dd/MM/yyyy' mask whatever the server culture is. Any time of day is dropped, so
            ' comparisons use midnight.
            strQuery += "         WHERE (DueDate BETWEEN TO_DATE ('" & _StartDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            strQuery += "                          AND TO_DATE ('" & _EndDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            strQuery += "              OR TO_DATE ('" & _EndDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') BETWEEN DueDate "
            strQuery += "                                                          AND EndDate) "
            ' This filter is appended after the closing parenthesis of the date condition, so it
            ' narrows the whole result with AND. It is the only "?" marker in the query, which
            ' makes it the only parameter.
            If Not String.IsNullOrEmpty(PtNo) Then
                strQuery += " AND PtNo=?"
                ocmd.Parameters.AddWithValue("@PtNo", PtNo)
            End If
            ' Latest due dates come first, and rows with the same date are ordered by patient
            ' name.
            strQuery += " ORDER BY DueDate desc, PtcName "

            ocmd.CommandText = strQuery

            ' DataTable.Load consumes every row before the reader is disposed, so the returned
            ' table does not depend on the connection closed in Finally.
            Using objReader As OleDbDataReader = ocmd.ExecuteReader()
                dtImmunization.Load(objReader)
            End Using

            Return dtImmunization
        Catch ex As Exception
            ' Returning Nothing rather than an empty table lets callers tell a failed query from a
            ' query with no matching rows.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            objDB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stamps the informed date and remark on the chart rows for one patient and vaccine serial. It
    ''' returns True whenever the UPDATE and commit complete without an exception, even if no row
    ''' matched.
    ''' </summary>
    Public Function PatientImmunizationInformed(ByVal ImmunStatusDto As ImmunizationStatusDto) As Boolean
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim objDB As OleDbConnection = New OleDbConnection
        Dim objTran As OleDbTransaction = Nothing
        Dim strQuery As String
        Dim objAppSettings As New AppSettings
        Dim bResult As Boolean = False
        Try
            objDB.ConnectionString = objAppSettings.GetConnectionString()
            objDB.Open()
            ocmd.Connection = objDB

            ' The single UPDATE runs inside a transaction, so a failure before Commit is rolled
            ' back in the Catch block.
            objTran = objDB.BeginTransaction()
            ocmd.Transaction = objTran

            strQuery = "UPDATE IMMUNIZATION_CHART SET "
            ' The invariant culture and the "hh:mm:ss tt" format produce text such as "05/03/yyyy
            ' 02:30:00 PM". That matches the Oracle mask 'dd/MM/yyyy hh:mi:ss am', which also
            ' accepts PM.
            strQuery += " IMD_INFORMEDDATE=to_date('" & ImmunStatusDto.InformDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am'),"
            ' Single quotes are doubled so that a remark containing an apostrophe stays inside the
            ' SQL string literal.
            strQuery += " IMC_INFORMEDREM='" & ImmunStatusDto.InformRemarks.Replace("'", "''") & "'"
            strQuery += " WHERE PT_NO=?"
            strQuery += " AND IMM_SLNO=?"
            ' Patient number is added before serial because PT_NO=? comes before IMM_SLNO=? in the
            ' text. A Nothing value is sent as an empty string.
            ocmd.Parameters.AddWithValue("@PtNo", If(ImmunStatusDto.ptNo, ""))
            ocmd.Parameters.AddWithValue("@ImmSlno", If(ImmunStatusDto.ImmunSlno, ""))

            ocmd.CommandText = strQuery
            ocmd.ExecuteNonQuery()
            objTran.Commit()
            bResult = True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The Nothing check covers failures that happen before BeginTransaction runs, such as
            ' the connection failing to open.
            If objTran IsNot Nothing Then objTran.Rollback()
            bResult = False
        Finally
            ocmd.Dispose()
            objDB.Dispose()
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Lists distinct patients who have chart entries with status 'P' that match a procedure
    ''' request line with the same pd_code. Results are limited to the given hospital code and to
    ''' doctors linked to UserCode, and are narrowed further by the optional filters. Returns
    ''' Nothing on error.
    ''' </summary>
    Public Function PendingImmunoRequest(ByVal HoCode As String, ByVal UserCode As String, Optional ByVal PatNumber As String = "", Optional ByVal PatName As String = "", Optional ByVal DocCode As String = "", Optional ByVal Type As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDB As OleDbConnection = New OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim strQuery As String = "", dtPendingImmunoRequest As New DataTable
        Try

            sClinicalUser = objAppSettings.GetClinicalUser()
            objDB.ConnectionString = objAppSettings.GetConnectionString()
            objDB.Open()
            ocmd.Connection = objDB
            ' The patient name is the salutation alias followed by a period, then the name in
            ' initial capitals.
            strQuery = "SELECT Distinct  immunization_chart.pt_no,INITCAP (sac_alias) sac_alias, ( SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE)|| INITCAP (PATIENT.PTC_PTNAME) ptc_ptname,"
            ' Builds a compact age text in which zero parts are left out. For example, 2 years, 3
            ' months and 0 days gives "2Y 3M ".
            strQuery += "DECODE (NVL (patient.PTN_YEARAGE, 0), 0, '', patient.PTN_YEARAGE || 'Y ')" +
                          "|| DECODE (NVL (patient.PTN_MONTHAGE, 0), 0, '', patient.PTN_MONTHAGE|| 'M ')|| DECODE (NVL (patient.PTN_DAYAGE, 0), 0, '', patient.PTN_DAYAGE|| 'D ') AS ptn_yearage, ptc_sex,ptd_dob, INITCAP (doc_name) doc_name,immunization_chart.do_code"
            strQuery += " FROM immunization_chart, patient, Doctor, Salutation, PATPROCDREQMST,PATPROCDREQDET"
            strQuery += " WHERE  PATPROCDREQMST.pr_slno = PATPROCDREQDET.pr_slno and (immunization_chart.pt_no = patient.pt_no)"
            ' HoCode is the first positional value because it fills the first "?" in the query.
            strQuery += " and immunization_chart.IMC_MHCODE=? AND doctor.do_code = immunization_chart.do_code"
            ocmd.Parameters.AddWithValue("@HoCode", If(HoCode, ""))
            strQuery += " AND patient.sa_code = salutation.sa_code and PATPROCDREQMST.pt_no=immunization_chart.pt_no"
            ' When Type is "All", request lines without a bmc_slno are kept. Any other value,
            ' including the default empty string, requires bmc_slno to be present.
            If Type <> "All" Then
                strQuery += "  and PATPROCDREQDET.bmc_slno is not null "
            End If
            strQuery += " and PATPROCDREQDET.pd_code=immunization_chart.imm_slno and status='P'"

            ' Positional markers cannot be reused, so HoCode is bound a second time for ud_mhcode.
            ' UserCode is added first because us_code comes first in the subquery.
            strQuery += " AND immunization_chart.do_code IN (SELECT do_code FROM userdrlink WHERE us_code = ? and ud_mhcode=?)"
            ocmd.Parameters.AddWithValue("@UserCode", If(UserCode, ""))
            ocmd.Parameters.AddWithValue("@MhCode", If(HoCode, ""))
            ' Each optional filter is skipped when its string is empty. When used, its marker and
            ' its value are appended together, so the parameter order keeps pace with the text.
            If PatNumber.Length > 0 Then
                strQuery += " AND patient.pt_no = ?"
                ocmd.Parameters.AddWithValue("@PatNumber", PatNumber)
            End If
            If PatName.Length > 0 Then
                ' Uppercasing both the column and the value gives a case-insensitive substring
                ' match. The % wildcards are concatenated on the database side around the bound
                ' value.
                strQuery += " AND UPPER(patient.ptc_ptname) like '%' || ? || '%'"
                ocmd.Parameters.AddWithValue("@PatName", PatName.ToUpper())
            End If
            If DocCode.Length > 0 Then
                strQuery += " AND doctor.do_code = ? "
                ocmd.Parameters.AddWithValue("@DocCode", DocCode)
            End If
            strQuery += " ORDER BY ptc_ptname, doc_name"

            ocmd.CommandText = strQuery

            Using objReader As OleDbDataReader = ocmd.ExecuteReader()
                dtPendingImmunoRequest.Load(objReader)
            End Using

            Return dtPendingImmunoRequest
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            objDB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one patient's name with salutation prefix, date of birth, sex and age parts. The
    ''' table is empty when PT_NO matches nothing, and Nothing is returned on error.
    ''' </summary>
    Public Function GetImmunoPatientDetails(ByVal PatNumber As String) As DataTable
        Dim dtImmunoPatientDetails As New DataTable()
        Dim objAppSettings As New AppSettings
        Dim objDB As OleDbConnection = New OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim strQuery As String = ""
        Try

            sClinicalUser = objAppSettings.GetClinicalUser()
            objDB.ConnectionString = objAppSettings.GetConnectionString()
            objDB.Open()
            ocmd.Connection = objDB
            strQuery = "SELECT ( SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE)||INITCAP(PTC_PTNAME) PTC_PTNAME,PTD_DOB,PTC_SEX,PTN_DAYAGE,PTN_MONTHAGE,PTN_YEARAGE FROM PATIENT WHERE PT_NO = ?"
            ocmd.Parameters.AddWithValue("@PatNumber", If(PatNumber, ""))

            ocmd.CommandText = strQuery

            Using objReader As OleDbDataReader = ocmd.ExecuteReader()
                dtImmunoPatientDetails.Load(objReader)
            End Using

            Return dtImmunoPatientDetails
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            objDB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns chart entries with status 'P' and a given_date for one patient, doctor and hospital
    ''' code, each with its description from VW_prodescription, newest entry first. Returns Nothing
    ''' on error.
    ''' </summary>
    Public Function ImmunoIdDetails(ByVal PatNumber As String, ByVal DoCode As String, ByVal MHCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDB As OleDbConnection = New OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim strQuery As String = "", dtImmunoIdDetails As New DataTable
        Try

            sClinicalUser = objAppSettings.GetClinicalUser()
            objDB.ConnectionString = objAppSettings.GetConnectionString()
            objDB.Open()

            ocmd.Connection = objDB
            strQuery = "SELECT do_code,ent_date,Pdc_desc,given_remarks,imm_slno,Nurse_remarks"
            strQuery += " FROM immunization_chart,VW_prodescription"
            ' MHCode fills two markers, one for the chart and one for the view. DoCode is added
            ' after them because its marker is appended later in the text.
            strQuery += " where pt_no=? and immunization_chart.IMC_MHCODE=?  AND VW_prodescription.mh_code = ? "
            ocmd.Parameters.AddWithValue("@PatNumber", If(PatNumber, ""))
            ocmd.Parameters.AddWithValue("@MHCode", If(MHCode, ""))
            ocmd.Parameters.AddWithValue("@ViewMHCode", If(MHCode, ""))
            strQuery += " and do_code=? and status='P' and given_date is not null"
            ocmd.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            strQuery += " and VW_prodescription.pd_code=immunization_chart.imm_slno"
            strQuery += " order by ent_date desc"
            ocmd.CommandText = strQuery

            Using objReader As OleDbDataReader = ocmd.ExecuteReader()
                dtImmunoIdDetails.Load(objReader)
            End Using

            Return dtImmunoIdDetails
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            objDB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks one chart entry for a patient and vaccine serial as completed. It writes the nurse
    ''' remarks and batch, sets status 'C' and stamps the nurse date. Because the status leaves 'P',
    ''' the entry stops appearing in PendingImmunoRequest and ImmunoIdDetails.
    ''' </summary>
    Public Function SaveRemarks(ByVal PatNumber As String, ByVal Serial As String, ByVal NurseRemarks As String, ByVal batch As String) As Boolean
        Dim ocmd As OleDbCommand = New OleDbCommand
        Dim objDB As OleDbConnection = New OleDbConnection
        Dim objTran As OleDbTransaction = Nothing
        Dim strQuery As String
        Dim objAppSettings As New AppSettings
        Dim bResult As Boolean = False
        Try
            objDB.ConnectionString = objAppSettings.GetConnectionString()
            objDB.Open()
            ocmd.Connection = objDB

            objTran = objDB.BeginTransaction()
            ocmd.Transaction = objTran

            strQuery = "UPDATE IMMUNIZATION_CHART SET "
            ' Both remarks and batch have their single quotes doubled before being embedded as
            ' string literals.
            strQuery += "NURSE_REMARKS='" & NurseRemarks.Replace("'", "''") & "'"
            ' SYSDATE takes the database server's clock, not the web server's.
            strQuery += ",NURSE_DATE= SYSDATE,STATUS='C'"
            strQuery += ",NURSE_BATCH='" & batch.Replace("'", "''") & "' "
            ' Serial is compared with IMM_SLNO, and its value is bound after the patient number to
            ' follow the marker order.
            strQuery += "WHERE PT_NO = ? AND IMM_SLNO = ?"
            ocmd.Parameters.AddWithValue("@PatNumber", If(PatNumber, ""))
            ocmd.Parameters.AddWithValue("@Serial", If(Serial, ""))

            ocmd.CommandText = strQuery
            ' As in PatientImmunizationInformed, the result is True once the commit succeeds, even
            ' if the UPDATE matched no row.
            ocmd.ExecuteNonQuery()
            objTran.Commit()
            bResult = True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If objTran IsNot Nothing Then objTran.Rollback()
            bResult = False
        Finally
            ocmd.Dispose()
            objDB.Dispose()
        End Try
        Return bResult
    End Function
End Class
