' Reads and writes a patient portal's immunization schedule, doctor reviews, review reports, lab
' result charts, profile image path and feedback questions in an Oracle database through OleDb.
' Every method opens its own connection from AppSettings.GetConnectionString and disposes the
' command and connection in Finally. Most SQL is built by concatenating input with single quotes
' doubled. The write methods run in a transaction that is committed only on the success path and
' rolled back in Catch. Failures are logged through AppSettings.SaveTextToFile and reported as
' False or Nothing rather than thrown, so callers must check the return value.
Imports Cylaza.Sysatro.CAS.CoreComponents
Imports System.Data.OleDb
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Web.Mail
Imports System.Data.OracleClient

Partial Public Class PortalUserDAL

#Region "Family Member Immunization"


    ''' <summary>
    ''' Returns the vaccine schedule for one patient, one row per active vaccine, merged with that
    ''' patient's chart entries where they exist. showOptional is a String used as a condition, so
    ''' VB converts it: "True" adds optional ('O') vaccines to the general ('G') ones, and "False"
    ''' keeps only 'G'. Any text that does not convert throws, is logged, and the function returns
    ''' Nothing.
    ''' </summary>
    Public Function GetImmunizationChartDetails(ByVal PATID As String, ByVal showOptional As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objCommand As New OleDbCommand
        Dim objClassDBFunctions As ClassDbFunctions
        Dim objOptions As DataTable
        Dim objDTChart As DataTable
        Dim sSQLString As String = ""
        Dim objcn As New OleDbConnection

        objOptions = New DataTable
        objDTChart = New DataTable
        objClassDBFunctions = New ClassDbFunctions
        Try
            Dim ClinicalUser As String = objAppSettings.GetClinicalUser

            objcn.ConnectionString = objAppSettings.GetConnectionString()
            objcn.Open()
            objCommand.Connection = objcn

            ' ROW_NUMBER numbers the rows 1..n in SORTORDER then VACCINATION order, giving a
            ' display serial that does not depend on IMM_SLNO.
            sSQLString = "SELECT ROW_NUMBER () OVER (ORDER BY SORTORDER, VACCINATION) AS slno, "
            ' AGE and DURATION are joined with a space and trimmed, so a null DURATION leaves just
            ' the age text; the raw AGE is also returned as Yearage.
            sSQLString += "  Trim(AGE "
            sSQLString += "  || ' ' "
            sSQLString += "  || DURATION) AGE, "
            sSQLString += " AGE Yearage, "
            sSQLString += "  DISEASE, DURATION, "
            sSQLString += "  VACCINATION, "
            sSQLString += "  NO_DAYS, "
            sSQLString += "  immunization.IMM_SLNO, "
            sSQLString += "  IMMUNIZATION.IMM_GROUP ImmGroup, "
            sSQLString += "  VACC_TYPE, "
            sSQLString += "  SORTORDER, "
            sSQLString += "  END_NODAYS, "
            sSQLString += "  prodescription.ou_code, "
            ' given_date is formatted dd-mm-yyyy here, while GetVaccine formats the same column as
            ' dd/mm/yyyy, so callers parsing it depend on which method they used.
            sSQLString += "  TO_CHAR(given_date,'dd-mm-yyyy') given_date, "
            sSQLString += "  given_remarks, "
            sSQLString += "  immunization_chart.status, "
            sSQLString += "  immunization_chart.PR_SLNO, "
            sSQLString += "  immunization_chart.DR_SLNO, "
            sSQLString += "  immunization_chart.NURSE_REMARKS, "
            ' Oracle treats '' as NULL and DECODE matches NULL to NULL, so this branch runs when
            ' the patient has no chart row for the vaccine. The due date then falls back to birth
            ' date plus NO_DAYS when DURATION is set, and otherwise stays null. Example: NO_DAYS
            ' 42 gives a due date six weeks after PTD_DOB, shown as dd/mm/yyyy. When a chart row
            ' exists, Due_DATE is used as it is.
            sSQLString += "  TO_CHAR( DECODE(IMMUNIZATION_CHART.PT_NO,'',NVL(Due_DATE,nvl2(DURATION, "
            sSQLString += "  (SELECT PTD_DOB FROM PATIENT WHERE pt_no= '" & PATID.Trim().Replace("'", "''") & "'  "
            sSQLString += "  )+no_days,'')),Due_DATE),'dd/mm/yyyy') Due_DATE, "
            ' Same fallback for the end of the due window, using END_NODAYS and the yyyy-mm-dd
            ' format instead.
            sSQLString += "  TO_CHAR( DECODE(IMMUNIZATION_CHART.PT_NO,'',NVL(END_DueDATE,nvl2(DURATION, "
            sSQLString += "  (SELECT PTD_DOB FROM PATIENT WHERE pt_no = '" & PATID.Trim().Replace("'", "''") & "'  "
            sSQLString += "  )+END_NODAYS,'')),END_DueDATE),'yyyy-mm-dd') END_DueDATE, "
            sSQLString += "  USERS.USC_NAME, "
            sSQLString += "  NURSE_BATCH, "
            ' When the chart entry has no matching procedure request detail, the item serial
            ' defaults to 1.
            sSQLString += "  NVL(Patprocdreqdet.Prn_Itemslno,1) Prn_Itemslno "
            sSQLString += "FROM immunization, "
            sSQLString += "  prodescription, "
            sSQLString += "  immunization_chart, "
            sSQLString += "  patient, "
            sSQLString += "  Users, "
            sSQLString += "  PATPROCDREQDET "
            sSQLString += "WHERE immunization.imm_slno    = prodescription.pd_code "
            ' The (+) markers make immunization_chart and its lookups optional, so vaccines never
            ' given to the patient still appear with null chart columns.
            sSQLString += "AND IMMUNIZATION.IMM_SLNO      = IMMUNIZATION_CHART.IMM_SLNO(+) "
            sSQLString += "AND IMMUNIZATION_CHART.PT_NO   =PATIENT.PT_NO(+) "
            sSQLString += "AND IMMUNIZATION_CHART.US_CODE =USERS.US_CODE(+) "
            sSQLString += "AND Immunization_Chart.Pr_Slno =PATPROCDREQDET.PR_SLNO(+)"
            ' The patient filter is itself marked (+), which makes it part of the outer join
            ' condition; as a plain filter it would drop every vaccine without a chart row for
            ' this patient.
            sSQLString += " AND immunization_chart.pt_no (+)  = '" & PATID.Trim().Replace("'", "''") & "'  "


            ' Only vaccines whose master STATUS is 'Y' are listed.
            sSQLString += " AND IMMUNIZATION.STATUS = 'Y' "

            If showOptional Then
                sSQLString += " AND VACC_TYPE  in ( 'O','G')"

            Else
                sSQLString += " AND VACC_TYPE = 'G'"

            End If


            objCommand.CommandText = sSQLString
            ' Load reads all rows into the DataTable before the reader is disposed.
            Using dRead As OleDbDataReader = objCommand.ExecuteReader()
                objOptions.Load(dRead)
            End Using


            objcn.Close()
            Return objOptions
        Catch ex As Exception
            ' On failure the error is logged with the request URL, and the function falls through
            ' without a Return, so the caller gets Nothing.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                       " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                       " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            objCommand.Dispose()
            objcn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Creates or replaces the user's review of a doctor and refreshes the doctor's aggregate
    ''' rating, all in one transaction. One review per doctor and user is kept: an existing pair is
    ''' updated, and otherwise a new row is inserted. Returns True only after the doctor row is
    ''' updated and the transaction committed.
    ''' </summary>
    Public Function AddEditDoctor(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sConsultationId As String, ByVal sRating As String, ByVal nuserid As String, Optional ByVal scomment As String = "", Optional ByVal sReviewId As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim objClassDBFunctions As New ClassDbFunctions
        Dim objcn As New OleDbConnection
        Dim objtrans As OleDbTransaction
        Dim objCommand As New OleDbCommand
        Dim Questions As String
        Dim sSql As String = ""
        Dim sReviewCount As String = ""
        Dim sStrRating As String = ""
        Dim sReviewedSlno As String = ""
        Dim nRowsAffected As Integer
        Dim nResult As Integer
        Dim sNextNumber As String
        Dim cnt As Integer = 0
        Dim sbusy As Boolean = False
        Try
            objcn.ConnectionString = objAppSettings.GetConnectionString
            objcn.Open()

            objCommand.Connection = objcn
            objtrans = objcn.BeginTransaction
            objCommand.Transaction = objtrans

            ' The reader is used only to count matching rows, and that count decides between
            ' update and insert.
            sSql = " SELECT * FROM DOCTORREVIEW where do_code ='" & sDoctorCode.Trim().Replace("'", "''") & "' and pun_slno='" & nuserid.Trim().Replace("'", "''") & "'"
            objCommand.CommandText = sSql

            Dim ddr As OleDbDataReader = objCommand.ExecuteReader

            While ddr.Read()
                cnt += 1

            End While
            ' The reader must be closed before the same command and connection run the next
            ' statement.
            ddr.Close()
            If cnt > 0 Then
                ' The update rewrites rating, remarks and hospital for every row of this doctor
                ' and user. do_code and pun_slno are set to the values they already match, and
                ' drd_eddate keeps its original value.
                sSql = "update DOCTORREVIEW set do_code ='" & Replace(sDoctorCode, "'", "''") & "',don_rate='" & Replace(sRating, "'", "''") & "',doc_remarks='" & Replace(scomment, "'", "''") & "',mh_code='" & Replace(sHospitalCode, "'", "''") & "',pun_slno='" & Replace(nuserid, "'", "''") & "' where do_code ='" & Replace(sDoctorCode, "'", "''") & "' and pun_slno='" & Replace(nuserid, "'", "''") & "' "

            Else
                ' The next serial is MAX+1 over all reviews, or 1 when the table is empty; for
                ' example, existing serials 7 and 12 give 13. It runs inside this transaction,
                ' before the insert.
                sSql = " SELECT (NVL(MAX(TO_NUMBER(drn_slno)),0)+1) nxtnum FROM DOCTORREVIEW"
                objCommand.CommandText = sSql

                sReviewedSlno = objCommand.ExecuteScalar

                sSql = " INSERT INTO DOCTORREVIEW (drn_slno, "
                sSql += "                            do_code, "
                sSql += "                            don_rate, "
                sSql += "                            doc_remarks, "
                sSql += "                            mh_code,drd_eddate, "
                sSql += "                            pun_slno) "
                ' The serial is inserted unquoted, as a number, and SYSDATE stamps the review
                ' time.
                sSql += "     VALUES (" & sReviewedSlno & ", "
                sSql += "             '" & Replace(sDoctorCode, "'", "''") & "', "
                sSql += "             '" & Replace(sRating, "'", "''") & "', "
                sSql += "             '" & Replace(scomment, "'", "''") & "', "
                sSql += "             '" & Replace(sHospitalCode, "'", "''") & "', "
                sSql += "             SYSDATE, "
                sSql += "             '" & Replace(nuserid, "'", "''") & "') "
            End If
            objCommand.CommandText = sSql
            ' nResult holds the number of rows written, which gates the aggregate refresh below.
            nResult = objCommand.ExecuteNonQuery()


            ' A zero row count from the write skips the aggregate refresh and returns False
            ' without a commit.
            If nResult > 0 Then
                ' Count and average are taken after the write and inside the transaction, so they
                ' include this review. Example: ratings 4 and 5 give count 2 and average 4.5,
                ' stored as the strings '2' and '4.5'.
                sSql = " select count(don_rate) cnt from  DOCTORREVIEW where  do_code ='" & Replace(sDoctorCode, "'", "''") & "'"
                objCommand.CommandText = sSql
                sReviewCount = objCommand.ExecuteScalar

                sSql = " select avg(don_rate) avgvalue from  DOCTORREVIEW where  do_code ='" & Replace(sDoctorCode, "'", "''") & "'"
                objCommand.CommandText = sSql
                sStrRating = objCommand.ExecuteScalar

                sSql = "update doctor set DON_AVGREVIEW='" & sStrRating & "',don_reviewtotcount='" & sReviewCount & "' where  do_code ='" & Replace(sDoctorCode, "'", "''") & "' "
                objCommand.CommandText = sSql
                nRowsAffected = objCommand.ExecuteNonQuery()
                ' Commit happens only when a doctor row matched; if none did, the review change is
                ' left uncommitted and False is returned.
                If nRowsAffected > 0 Then
                    objtrans.Commit()
                    sbusy = True
                Else
                    sbusy = False
                End If
            Else
                sbusy = False
            End If

            Return sbusy
        Catch ex As Exception
            ' objtrans is Nothing when the failure occurs before BeginTransaction, for example
            ' when the connection cannot open.
            If objtrans IsNot Nothing Then objtrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                       " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                       " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            objCommand.Dispose()
            objcn.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Records a user's report against one review of a doctor as a new DOCTORREVIEWSPAM row, in its
    ''' own transaction. sReviewId is stored as drc_code, which links the report to the review.
    ''' Returns True after commit, or False after rollback and logging.
    ''' </summary>
    Public Function AddDoctorReviewReport(ByVal sUserId As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sReviewId As String, ByVal sRating As String, ByVal scomment As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim objClassDBFunctions As New ClassDbFunctions
        Dim objcn As New OleDbConnection
        Dim objtrans As OleDbTransaction
        Dim objCommand As New OleDbCommand
        Dim Questions As String
        Dim sSql As String = ""
        Dim sReviewCount As String
        Dim sStrRating As String
        Dim sNextNumber As String = ""
        Dim nRowsAffected As Integer

        Try
            objcn.ConnectionString = objAppSettings.GetConnectionString
            objcn.Open()

            objCommand.Connection = objcn
            objtrans = objcn.BeginTransaction
            objCommand.Transaction = objtrans

            ' The next dsc_code is MAX+1 over the table, or 1 if the table is empty, computed
            ' inside the transaction.
            sSql = " SELECT (NVL(MAX(TO_NUMBER(dsc_code)),0)+1) nxtnum FROM DOCTORREVIEWSPAM"
            objCommand.CommandText = sSql

            ' ExecuteScalar returns an Object that VB converts to String here; it is then spliced
            ' into the INSERT unquoted.
            sNextNumber = objCommand.ExecuteScalar

            sSql = " INSERT INTO DOCTORREVIEWSPAM (dsc_code, drc_code,"
            sSql += "                            do_code, "
            sSql += "                            dsc_remarks, "
            sSql += "                            mh_code, "
            sSql += "                            pun_slno) "
            sSql += "     VALUES (" & sNextNumber & ", "
            sSql += "             '" & Replace(sReviewId, "'", "''") & "', "
            sSql += "             '" & Replace(sDoctorCode, "'", "''") & "', "
            sSql += "             '" & Replace(scomment, "'", "''") & "', "
            sSql += "             '" & Replace(sHospitalCode, "'", "''") & "', "
            sSql += "             '" & Replace(sUserId, "'", "''") & "') "
            objCommand.CommandText = sSql

            ' The affected row count is not checked; reaching Commit is what makes the result
            ' True.
            objCommand.ExecuteNonQuery()

            objtrans.Commit()
            objcn.Close()
            Return True
        Catch ex As Exception
            If objtrans IsNot Nothing Then objtrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                       " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                       " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            objCommand.Dispose()
            objcn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the vaccines still outstanding for a patient, using the same columns and joins as
    ''' GetImmunizationChartDetails but keeping only rows with no given date. No VACC_TYPE filter is
    ''' applied here, so every vaccine type is returned.
    ''' </summary>
    Public Function GetVaccine(ByVal PATID As String, ByVal showOptional As String) As System.Data.DataTable
        Dim objAppSettings As New AppSettings
        Dim objCommand As New OleDbCommand
        Dim objClassDBFunctions As ClassDbFunctions
        Dim objOptions As DataTable
        Dim objDTChart As DataTable
        Dim sSQLString As String = ""
        Dim objcn As New OleDbConnection

        objOptions = New DataTable
        objDTChart = New DataTable
        objClassDBFunctions = New ClassDbFunctions
        Try
            Dim ClinicalUser As String = objAppSettings.GetClinicalUser

            objcn.ConnectionString = objAppSettings.GetConnectionString()
            objcn.Open()
            objCommand.Connection = objcn

            sSQLString = "SELECT ROW_NUMBER () OVER (ORDER BY SORTORDER, VACCINATION) AS slno, "
            sSQLString += "  Trim(AGE "
            sSQLString += "  || ' ' "
            sSQLString += "  || DURATION) AGE, "
            sSQLString += "  AGE Yearage, "
            sSQLString += "  DISEASE, DURATION, "
            sSQLString += "  VACCINATION, "
            sSQLString += "  NO_DAYS, "
            sSQLString += "  immunization.IMM_SLNO, "
            sSQLString += "  IMMUNIZATION.IMM_GROUP ImmGroup, "
            sSQLString += "  VACC_TYPE, "
            sSQLString += "  SORTORDER, "
            sSQLString += "  END_NODAYS, "
            sSQLString += "  prodescription.ou_code, "
            ' given_date uses dd/mm/yyyy here, unlike the dd-mm-yyyy of
            ' GetImmunizationChartDetails.
            sSQLString += "  TO_CHAR(given_date,'dd/mm/yyyy') given_date, "
            sSQLString += "  given_remarks, "
            sSQLString += "  immunization_chart.status, "
            sSQLString += "  immunization_chart.PR_SLNO, "
            sSQLString += "  immunization_chart.DR_SLNO, "
            sSQLString += "  immunization_chart.NURSE_REMARKS, "
            sSQLString += "  TO_CHAR( DECODE(IMMUNIZATION_CHART.PT_NO,'',NVL(Due_DATE,nvl2(DURATION, "
            sSQLString += "  (SELECT PTD_DOB FROM PATIENT WHERE pt_no=  '" & PATID.Trim().Replace("'", "''") & "' "
            sSQLString += "  )+no_days,'')),Due_DATE),'dd/mm/yyyy') Due_DATE, "
            sSQLString += "  TO_CHAR( DECODE(IMMUNIZATION_CHART.PT_NO,'',NVL(END_DueDATE,nvl2(DURATION, "
            sSQLString += "  (SELECT PTD_DOB FROM PATIENT WHERE pt_no=  '" & PATID.Trim().Replace("'", "''") & "' "
            sSQLString += "  )+END_NODAYS,'')),END_DueDATE),'yyyy-mm-dd') END_DueDATE, "
            sSQLString += "  USERS.USC_NAME, "
            sSQLString += "  NURSE_BATCH, "
            sSQLString += "  NVL(Patprocdreqdet.Prn_Itemslno,1) Prn_Itemslno "
            sSQLString += "FROM immunization, "
            sSQLString += "  prodescription, "
            sSQLString += "  immunization_chart, "
            sSQLString += "  patient, "
            sSQLString += "  Users, "
            sSQLString += "  PATPROCDREQDET "
            sSQLString += "WHERE immunization.imm_slno    = prodescription.pd_code "
            sSQLString += "AND IMMUNIZATION.IMM_SLNO      = IMMUNIZATION_CHART.IMM_SLNO(+) "
            sSQLString += "AND IMMUNIZATION_CHART.PT_NO   =PATIENT.PT_NO(+) "
            sSQLString += "AND IMMUNIZATION_CHART.US_CODE =USERS.US_CODE(+) "
            sSQLString += "AND Immunization_Chart.Pr_Slno =PATPROCDREQDET.PR_SLNO(+)"
            sSQLString += " AND immunization_chart.pt_no (+)  = '" & PATID.Trim().Replace("'", "''") & "'  "


            sSQLString += " AND IMMUNIZATION.STATUS = 'Y' "

            ' A vaccine with no chart row for this patient has a null given_date through the outer
            ' join, so it counts as outstanding along with charted but ungiven ones.
            sSQLString += " AND IMMUNIZATION_CHART.given_date is null"

            objCommand.CommandText = sSQLString
            Using dRead As OleDbDataReader = objCommand.ExecuteReader()
                objOptions.Load(dRead)
            End Using

            objcn.Close()
            Return objOptions
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                       " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                       " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            objCommand.Dispose()
            objcn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a patient's checked lab results of norm type 'N' for charting, oldest first. Results
    ''' can be narrowed to one test code (chartId) and to a check-date range. A failure is logged
    ''' and yields Nothing.
    ''' </summary>
    Public Function GetLabResultChartList(ByVal PATID As String, ByVal startDate As String, ByVal endDate As String, Optional ByVal chartId As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objCommand As New OleDbCommand
        Dim objClassDBFunctions As ClassDbFunctions
        Dim objOptions As DataTable
        Dim objDTChart As DataTable
        Dim sSQLString As String = ""
        Dim objcn As New OleDbConnection

        objOptions = New DataTable
        objDTChart = New DataTable
        objClassDBFunctions = New ClassDbFunctions
        Try
            Dim ClinicalUser As String = objAppSettings.GetClinicalUser

            objcn.ConnectionString = objAppSettings.GetConnectionString()
            objcn.Open()
            objCommand.Connection = objcn


            ' A null numeric result becomes 0, and null doctor-view, panic and abnormal flags
            ' become 'N', so callers see a value in every row.
            sSQLString = " select TESTRESULT.TSC_PDCODESUB ,PRODESCRIPTION.PDC_DESC, TESTRESULT.TSC_UNITS ,NVL(TESTRESULT.TSN_RESULT,0) TSN_RESULT ,TESTRESULT.TSC_RESULT,TESTRESULT.TSC_NORMTYPE, "
            sSQLString += " NVL(TESTRESULT.TSC_NORMAL,'') TSC_NORMAL ,NVL(TESTRESULT.TSN_FROM_NORM,'') TSN_FROM_NORM ,NVL(TESTRESULT.TSN_TO_NORM,'')TSN_TO_NORM,NVL(TESTRESULT.TDC_DOCTORVIEW,'N') DOCTORVIEW,  "
            sSQLString += " NVL(TESTRESULT.TSC_PANIC,'N')TSC_PANIC, NVL(TESTRESULT.TSC_ABNORMAL,'N') TSC_ABNORMAL ,TO_CHAR(TESTRESULT.TSD_CHECKDATE,'yyyy-mm-dd') TSD_CHECKDATE "
            sSQLString += " from TESTRESULT , PRODESCRIPTION where TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE AND  TESTRESULT.TSC_CHECKED = 'Y' "
            sSQLString += " AND TESTRESULT.PT_NO = '" & PATID.Trim().Replace("'", "''") & "'"
            sSQLString += " AND TESTRESULT.TSC_NORMTYPE = 'N'"
            ' An empty chartId returns every qualifying test for the patient.
            If chartId <> "" Then
                sSQLString += " AND TESTRESULT.TSC_PDCODESUB = '" & chartId.Trim().Replace("'", "''") & "'"
            End If
            ' The range applies only when startDate is non-empty. endDate must then also be a
            ' valid 'yyyy/mm/dd hh24:mi:ss' string, or TO_DATE fails and the call returns Nothing.
            ' BETWEEN includes both ends, so an end time of 23:59:59 covers the whole last day.
            If startDate <> "" Then
                sSQLString += " AND TESTRESULT.tsd_checkDATE BETWEEN TO_DATE ('" & Replace(startDate, "'", "''") & "', 'yyyy/mm/dd hh24:mi:ss')  "
                sSQLString += " AND TO_DATE ('" & Replace(endDate, "'", "''") & "', 'yyyy/mm/dd hh24:mi:ss') "
            End If
            ' Ascending check date puts the points left to right for a time-series chart, and the
            ' date is returned as yyyy-mm-dd text.
            sSQLString += " ORDER BY TESTRESULT.tsd_checkdate asc"
            objCommand.CommandText = sSQLString
            Using dRead As OleDbDataReader = objCommand.ExecuteReader()
                objOptions.Load(dRead)
            End Using

            objcn.Close()
            Return objOptions
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                       " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                       " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            objCommand.Dispose()
            objcn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets the profile image path of one family member, identified by userId plus memberId, in
    ''' portalpatients inside a transaction, and returns True after commit.
    ''' </summary>
    Public Function Updatedpprofile(ByVal userId As String, ByVal memberId As String, ByVal sImagePath As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim objTrans As OleDbTransaction
        Dim objcn As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objDR As OleDb.OleDbDataReader
        Dim objDtImage As New DataTable
        Dim sSql As String = ""
        Try
            objcn.ConnectionString = objAppSettings.GetConnectionString
            objcn.Open()

            objCommand.Connection = objcn
            objTrans = objcn.BeginTransaction
            objCommand.Transaction = objTrans

            ' With an empty memberId no statement is built and CommandText stays empty, so
            ' ExecuteReader throws and the catch path rolls back and returns False.
            If memberId <> "" Then
                sSql = "update portalpatients set PPC_IMAGEPATH ='" & sImagePath.Trim().Replace("'", "''") & "' where pun_slno='" & userId.Trim().Replace("'", "''") & "' and ppn_memberslno='" & memberId.Trim().Replace("'", "''") & "'"

            End If
            objCommand.CommandText = sSql
            ' ExecuteReader runs the UPDATE, which returns no result set, so the loaded table
            ' stays empty. True is returned even when no row matched.
            objDR = objCommand.ExecuteReader()
            Using objDR
                objDtImage.Load(objDR)

            End Using
            objTrans.Commit()
            objcn.Close()
            Return True
        Catch ex As Exception
            If objTrans IsNot Nothing Then objTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                      " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objcn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns up to 10 reviews per page for the "recent" sort, or the top 50 by rating for the
    ''' "highRating" sort. Each review is joined with the reviewer's name and the image path from
    ''' the reviewer's portalpatients row with member number 1. Any other sort value, or
    ''' "highRating" with a page id other than "0", leaves the SQL empty, so execution fails and
    ''' Nothing is returned. An empty result is also reported as Nothing, not as an empty table.
    ''' </summary>
    Public Function GetDoctorReviewListForApi(sUserId As String, sHospitalCode As String, sDoctorCode As String, spageId As String, sSort As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim sSql As String
        Dim objcn As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSqlString As String = ""
        Try
            objcn.ConnectionString = objAppSettings.GetConnectionString
            objcn.Open()
            objcmd.Connection = objcn


            If sSort = "recent" Then
                sSqlString = "select * from  (select dr.drn_slno,dr.don_rate,dr.DOC_REMARKS,dr.DRD_eddate,dr.pun_slno,dr.do_code,dr.mh_code,p.puc_name,pp.PPC_IMAGEPATH "
                sSqlString += " from doctorreview dr,portaluser p, portalpatients pp  where  "
                ' These inner joins exclude reviewers who have no portalpatients row for member 1.
                sSqlString += " dr.pun_slno=p.pun_slno and p.pun_slno=pp.pun_slno and pp.PPN_memberslno = 1 "
                ' With no doctor code, the recent list covers all doctors.
                If sDoctorCode <> "" Then
                    sSqlString += "and dr.DO_CODE='" & sDoctorCode.Trim().Replace("'", "''") & "'"
                End If
                ' The subquery sorts rows newest serial first, so the outer ROWNUM takes the first
                ' ten in that order.
                sSqlString += "  order  by dr.drn_slno desc ) "
                ' spageId is a String compared to a number, so VB converts it, and non-numeric
                ' text throws and returns Nothing. A positive value is the last serial already
                ' shown. Example: with serials 30 down to 1, page id 0 returns 30 to 21, and
                ' passing 21 returns 20 to 11.
                If spageId > 0 Then
                    sSqlString += "  where  drn_slno < ? and Rownum <= 10"
                    ' OleDb binds the ? placeholder by position, so the parameter name is only a
                    ' label.
                    objcmd.Parameters.AddWithValue("@pageId", spageId)
                Else
                    sSqlString += " where Rownum <= 10"
                End If

            ElseIf sSort = "highRating" And spageId = "0" Then
                sSqlString = "select * from  (select dr.drn_slno,dr.don_rate,dr.DOC_REMARKS,dr.DRD_eddate,dr.pun_slno,dr.do_code,dr.mh_code,p.puc_name,pp.PPC_IMAGEPATH "
                sSqlString += " from doctorreview dr,portaluser p, portalpatients pp  where "
                sSqlString += " dr.pun_slno=p.pun_slno and p.pun_slno=pp.pun_slno and pp.PPN_memberslno = 1 "
                ' Here the doctor filter is required. An empty code compares to '', which is NULL
                ' in Oracle, so it matches no row and the method returns Nothing. Rows are ranked
                ' by rating only, with no secondary order among ties.
                sSqlString += " and  dr.DO_CODE='" & sDoctorCode.Trim().Replace("'", "''") & "'  and dr.pun_slno=p.pun_slno  order by dr.don_rate desc ) WHERE Rownum <= 50 "
            End If


            objcmd.CommandText = sSqlString
            Using objdr As OleDbDataReader = objcmd.ExecuteReader

                dt.Load(objdr)
            End Using
            objcn.Close()
            ' Callers must handle Nothing both for no rows and for errors.
            If dt.Rows.Count > 0 Then
                Return dt
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' This log call passes Nothing for the exception and records only the message and
            ' source.
            objAppSettings.SaveTextToFile("" & Me.GetType().Name & " - MethodName : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objcn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active feedback questionnaire configured for the mobile app, one row per answer
    ''' option with its group and subgroup codes and descriptions. Returns Nothing when there are no
    ''' rows or on error.
    ''' </summary>
    Public Function GetFeedBackListForApi() As DataTable

        Dim objAppSettings As New AppSettings
        Dim sSql As String
        Dim objcn As New OleDbConnection
        Dim objcmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSqlString As String = ""
        Try
            objcn.ConnectionString = objAppSettings.GetConnectionString
            objcn.Open()
            objcmd.Connection = objcn

            ' The join to Mobappsettings on MSN_FBSLNO selects which feedback master is used.
            ' Subgroups are matched on both SG_CODE and GR_CODE, so a subgroup code reused in
            ' another group is not mixed in.
            sSqlString = "SELECT B.GR_CODE ,D.GRC_DESC, B.SG_CODE,E.SGC_DESC,B.PFOP_SLNO,C.PFC_OPTION FROM Feedbackmaster A ,feedbackdetl B, pfOptions C ,  FBGroup D ,  FBSubgroup E, Mobappsettings M WHERE A.FB_SLNO = B.FB_SLNO And B.PFOP_SLNO = C.PFOP_SLNO AND B.GR_CODE   = D.GR_CODE "
            ' All five status flags must be 'Y'. Ordering by group, subgroup and option lets the
            ' caller build nested lists in a single pass.
            sSqlString += "AND B.SG_CODE  = E.SG_CODE AND B.GR_code   = E.GR_CODE And A.FB_SLNO = M.MSN_FBSLNO " & _
                         " AND B.FBC_STATUS = 'Y' AND A.FBC_STATUS = 'Y' AND C.PFC_STATUS = 'Y' AND  D.GRC_STATUS= 'Y' AND E.SGC_STATUS='Y' " & _
                         " ORDER BY gr_code,   sg_code, pfop_slno"

            objcmd.CommandText = sSqlString
            Using objdr As OleDbDataReader = objcmd.ExecuteReader

                dt.Load(objdr)
            End Using
            objcn.Close()
            If dt.Rows.Count > 0 Then
                Return dt
            Else
                Return Nothing
            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("" & Me.GetType().Name & " - MethodName : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            objcmd.Dispose()
            objcn.Dispose()
        End Try
    End Function
#End Region

End Class
