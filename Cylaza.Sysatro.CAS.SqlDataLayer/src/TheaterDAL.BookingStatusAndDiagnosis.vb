' Reads operating-theatre bookings, patient consultations, diagnoses and one assessment setting
' from an Oracle-style database through OleDb. Each public function builds its own connection from
' the connection string given by AppSettings and builds its SQL by string concatenation with
' positional "?" placeholders. It loads the result into a new DataTable, or reads a scalar. On any
' exception it logs the method name, message and request URL through SaveTextToFile and returns
' Nothing, so callers must tell a failure (Nothing) apart from an empty result. Consultation rows
' from GetConsultationData carry the same OPN_KEY, VSC_SLNO and DO_CODE columns that
' GetIPDiagnosis and GetOPDiagnosis filter on, and their TYP value names the table they came from.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web


Partial Public Class TheaterDAL

    ''' <summary>
    ''' Returns bookings in an inclusive day range, with patient, theatre and optional surgery, ICD
    ''' and anaesthesia descriptions, sorted by theatre description and then booking date. An empty
    ''' range or no match gives an empty table, not Nothing.
    ''' </summary>
    Public Function GetOTBookingStatusMainDetails(ByVal ThCode As String, ByVal DateFrm As Date, ByVal DateTo As Date) As DataTable
        Dim ObjAppParam As New AppSettings
        Dim Ds As DataTable
        Dim sqlConn As New OleDbConnection
        Dim sqlComm As New OleDbCommand
        Dim strSql As String = ""

        Ds = New DataTable

        Try

            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()

            sqlComm.Connection = sqlConn

            strSql = "   SELECT THEATBOOK.TB_SLNO TbSlno, "
            strSql = strSql & "         THEATBOOK.TBD_DATE BookDate, "

            strSql = strSql & "         THEATBOOK.THN_HOURS Hours, "
            strSql = strSql & "         THEATBOOK.PT_NO PatientNo, "
            strSql = strSql & "         PATIENT.PTC_PTNAME PatientName, "
            strSql = strSql & "         PATIENT.PTC_SEX Sex, "
            strSql = strSql & "         PATIENT.ptn_yearage Age, "
            strSql = strSql & "         SURMAST.SRC_DESC Surgery, "
            strSql = strSql & "         SURMAST.SRC_TYPE SurgeryType, "
            strSql = strSql & "         THEATBOOK.th_code ThCode, "
            strSql = strSql & "         THEATRE.THC_DESC TheatreDesc, "
            strSql = strSql & "         ICDSCODES.ICC_DESC IccDesc, "
            strSql = strSql & "         THEATBOOK.TH_REMARK Remarks, "
            strSql = strSql & "         ANESTYPE.ANC_DESC  AnesthesiaType       "
            strSql = strSql & "    FROM THEATBOOK, "
            strSql = strSql & "         PATIENT, "
            strSql = strSql & "         THEATRE, "
            strSql = strSql & "         SURMAST, "
            strSql = strSql & "         ICDSCODES, "
            strSql = strSql & "         ANESTYPE          "
            strSql = strSql & "WHERE  "
            strSql = strSql & "      THEATBOOK.pt_no = patient.pt_no "
            strSql = strSql & "         AND THEATBOOK.th_code = theatre.th_code "
            ' The Oracle (+) marks make these outer joins, so a booking with no surgery, ICD or
            ' anaesthesia code still appears with null descriptions. The patient and theatre joins
            ' are inner joins, so a booking whose patient or theatre row is absent is dropped.
            strSql = strSql & "         AND THEATBOOK.sr_code = surmast.sr_code(+) "
            strSql = strSql & "         AND THEATBOOK.ic_code = icdscodes.ic_code(+) "
            strSql = strSql & "         AND THEATBOOK.AN_CODE = ANESTYPE.AN_CODE(+) "

            ' The match is exact and case-sensitive, so "all" is treated as a theatre code. A
            ' Nothing ThCode compares as an empty string, so it is not "All" and binds "" as the
            ' code through If(ThCode, "").
            If Not ThCode = "All" Then
                strSql = strSql & "         AND THEATBOOK.TH_CODE = ?"
                sqlComm.Parameters.AddWithValue("ThCode", If(ThCode, ""))
            End If

            ' TRUNC removes the time part, so both ends count as whole days: with DateFrm 3 March
            ' and DateTo 5 March, a booking at 5 March 23:30 is included. The string from
            ' GetDateString must match the dd/MM/yyyy mask given to TO_DATE.
            strSql = strSql & "                 AND TRUNC (THEATBOOK.TBD_DATE) >= TO_DATE ('" & New ClassDbFunctions().GetDateString(DateFrm, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            strSql = strSql & "                 AND TRUNC (THEATBOOK.TBD_DATE) <= TO_DATE ('" & New ClassDbFunctions().GetDateString(DateTo, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "

            strSql = strSql & "ORDER BY THEATRE.THC_DESC ASC, THEATBOOK.TBD_DATE "

            sqlComm.CommandText = strSql
            ' DataTable.Load reads the whole reader, and the Using block closes the reader before
            ' the connection is closed.
            Using BayReader = sqlComm.ExecuteReader
                Ds.Load(BayReader)
            End Using

            sqlConn.Close()

            Return Ds
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so these methods expect to run
            ' within a web request.
            ObjAppParam.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after Return as well, so command and connection are disposed on both
            ' the success and the failure path.
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns today's consultations for one patient at one MhCode from both the IP and OP
    ''' consultation tables, with TYP set to 'IP' or 'OP' to show which table each row came from.
    ''' </summary>
    Public Function GetConsultationData(ByVal PatCode As String, ByVal MhCode As String) As DataTable
        Dim ObjAppParam As New AppSettings
        Dim Ds As DataTable
        Dim sqlConn As New OleDbConnection
        Dim sqlComm As New OleDbCommand
        Dim strSql As String = ""

        Ds = New DataTable
        Dim clinicalUser As String
        ' clinicalUser is placed directly before table names, so it must carry any separator
        ' itself: a value of "CLIN." turns IPPATIENTCONSULT into CLIN.IPPATIENTCONSULT.
        clinicalUser = ObjAppParam.GetClinicalUser()

        Try

            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            strSql = " SELECT OPN_KEY, "
            strSql = strSql & "       VSC_SLNO, "
            strSql = strSql & "       DO_CODE, "
            strSql = strSql & "       TYP "
            strSql = strSql & "  FROM (SELECT OPN_KEY, "
            strSql = strSql & "               VSC_SLNO, "
            strSql = strSql & "               DO_CODE, "
            strSql = strSql & "               'IP' TYP "
            strSql = strSql & "          FROM " & clinicalUser & "IPPATIENTCONSULT "
            strSql = strSql & "         WHERE " & clinicalUser & "IPPATIENTCONSULT.PT_NO = ? "
            ' OleDb binds "?" by position and ignores parameter names, so the four AddWithValue
            ' calls must stay in text order (PatCode1, MhCode1, PatCode2, MhCode2). Moving one
            ' line swaps patient and MhCode values. Nothing inputs are bound as "".
            sqlComm.Parameters.AddWithValue("PatCode1", If(PatCode, ""))

            strSql = strSql & "               AND TRUNC (" & clinicalUser & "IPPATIENTCONSULT.VSD_DATE) = "
            ' Date.Now.Date uses the web server's clock, so only consultations dated on the
            ' server's current day are returned.
            strSql = strSql & "                      TO_DATE ('" & New ClassDbFunctions().GetDateString(Date.Now.Date, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            strSql = strSql & "               AND " & clinicalUser & "IPPATIENTCONSULT.IPC_MHCODE = ? "
            sqlComm.Parameters.AddWithValue("MhCode1", If(MhCode, ""))
            ' UNION ALL keeps every row from both halves without a duplicate-removing sort, and
            ' the TYP literal keeps IP and OP rows with equal keys apart.
            strSql = strSql & "        UNION ALL "

            strSql = strSql & "        SELECT OPN_KEY, "
            strSql = strSql & "               VSC_SLNO, "
            strSql = strSql & "               DO_CODE, "
            strSql = strSql & "               'OP' TYP "
            strSql = strSql & "          FROM " & clinicalUser & "OPPATIENTCONSULT "
            strSql = strSql & "         WHERE " & clinicalUser & "OPPATIENTCONSULT.PT_NO = ? "
            sqlComm.Parameters.AddWithValue("PatCode2", If(PatCode, ""))

            strSql = strSql & "               AND TRUNC (" & clinicalUser & "OPPATIENTCONSULT.VSD_DATE) = "
            strSql = strSql & "                      TO_DATE ('" & New ClassDbFunctions().GetDateString(Date.Now.Date, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            strSql = strSql & "               AND " & clinicalUser & "OPPATIENTCONSULT.OPC_MHCODE = ?) "
            sqlComm.Parameters.AddWithValue("MhCode2", If(MhCode, ""))

            sqlComm.CommandText = strSql
            Using BayReader = sqlComm.ExecuteReader
                Ds.Load(BayReader)
            End Using

            sqlConn.Close()

            Return Ds

        Catch ex As Exception
            ObjAppParam.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the diagnoses of one inpatient consultation, matched on five keys, with the ICD
    ''' description outer-joined so that a code absent from ICDSCODES still returns with a null
    ''' DiagnosisName. Every row carries a constant REMOVED column of 0.
    ''' </summary>
    Public Function GetIPDiagnosis(PtNo As String, OpnKey As String, DoCode As String, VscSlno As String, MhCode As String) As DataTable
        Dim ObjAppParam As New AppSettings
        Dim Ds As DataTable
        Dim sqlConn As New OleDbConnection
        Dim sqlComm As New OleDbCommand
        Dim strSql As String = ""

        Ds = New DataTable
        Dim clinicalUser As String
        clinicalUser = ObjAppParam.GetClinicalUser()

        Try

            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            strSql = " SELECT " & clinicalUser & "IPDIAGNOSIS.ICD_CODE DiagnosisCode, "
            strSql = strSql & "       " & clinicalUser & "IPDIAGNOSIS.ICD_VERSION DiagnosisVersion, "
            strSql = strSql & "       " & clinicalUser & "IPDIAGNOSIS.ODN_REPORT DiagnosisType, "
            strSql = strSql & "       " & clinicalUser & "IPDIAGNOSIS.PRIMARY DiagnosisLevel, "
            strSql = strSql & "       ICDSCODES.ICC_DESC DiagnosisName, "
            strSql = strSql & "       0 AS REMOVED "
            strSql = strSql & "  FROM " & clinicalUser & "IPDIAGNOSIS, ICDSCODES "
            strSql = strSql & " WHERE     " & clinicalUser & "IPDIAGNOSIS.ICD_CODE = ICDSCODES.IC_CODE(+) "
            strSql = strSql & "       AND " & clinicalUser & "IPDIAGNOSIS.PT_NO = ? "
            ' String.Trim on a Nothing argument throws, which is caught and gives a Nothing
            ' result. OpnKey goes through the VB Trim function instead, which turns Nothing into
            ' "" and runs the query.
            sqlComm.Parameters.AddWithValue("PtNo", PtNo.Trim)
            strSql = strSql & "       AND " & clinicalUser & "IPDIAGNOSIS.OPN_KEY = ? "
            sqlComm.Parameters.AddWithValue("OpnKey", Trim(OpnKey))
            strSql = strSql & "       AND " & clinicalUser & "IPDIAGNOSIS.DO_CODE = ? "
            sqlComm.Parameters.AddWithValue("DoCode", DoCode.Trim)
            strSql = strSql & "       AND " & clinicalUser & "IPDIAGNOSIS.VSC_SLNO = ? "
            sqlComm.Parameters.AddWithValue("VscSlno", VscSlno.Trim)
            strSql = strSql & "       AND " & clinicalUser & "IPDIAGNOSIS.IPC_MHCODE = ? "
            sqlComm.Parameters.AddWithValue("MhCode", MhCode.Trim)

            sqlComm.CommandText = strSql
            Using BayReader = sqlComm.ExecuteReader
                Ds.Load(BayReader)
            End Using

            sqlConn.Close()

            Return Ds

        Catch ex As Exception
            ObjAppParam.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same query shape as GetIPDiagnosis, run against OPDIAGNOSIS. The version comes from
    ''' ICC_VERSION and the MhCode match is on OPC_MHCODE. The output aliases are identical, so both
    ''' results have the same columns for callers.
    ''' </summary>
    Public Function GetOPDiagnosis(PtNo As String, OpnKey As String, DoCode As String, VscSlno As String, MhCode As String) As DataTable
        Dim ObjAppParam As New AppSettings
        Dim Ds As DataTable
        Dim sqlConn As New OleDbConnection
        Dim sqlComm As New OleDbCommand
        Dim strSql As String = ""

        Ds = New DataTable
        Dim clinicalUser As String
        clinicalUser = ObjAppParam.GetClinicalUser()

        Try

            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            strSql = " SELECT " & clinicalUser & "OPDIAGNOSIS.ICD_CODE DiagnosisCode, "
            strSql = strSql & "       " & clinicalUser & "OPDIAGNOSIS.ICC_VERSION DiagnosisVersion, "
            strSql = strSql & "       " & clinicalUser & "OPDIAGNOSIS.ODN_REPORT DiagnosisType, "
            strSql = strSql & "       " & clinicalUser & "OPDIAGNOSIS.PRIMARY DiagnosisLevel, "
            strSql = strSql & "       ICDSCODES.ICC_DESC DiagnosisName, "
            strSql = strSql & "       0 AS REMOVED "
            strSql = strSql & "  FROM " & clinicalUser & "OPDIAGNOSIS, ICDSCODES "
            strSql = strSql & " WHERE     " & clinicalUser & "OPDIAGNOSIS.ICD_CODE = ICDSCODES.IC_CODE(+) "
            strSql = strSql & "       AND " & clinicalUser & "OPDIAGNOSIS.PT_NO = ? "
            sqlComm.Parameters.AddWithValue("PtNo", PtNo.Trim)
            strSql = strSql & "       AND " & clinicalUser & "OPDIAGNOSIS.OPN_KEY = ? "
            sqlComm.Parameters.AddWithValue("OpnKey", Trim(OpnKey))
            strSql = strSql & "       AND " & clinicalUser & "OPDIAGNOSIS.DO_CODE = ? "
            sqlComm.Parameters.AddWithValue("DoCode", DoCode.Trim)
            strSql = strSql & "       AND " & clinicalUser & "OPDIAGNOSIS.VSC_SLNO = ? "
            sqlComm.Parameters.AddWithValue("VscSlno", VscSlno.Trim)
            strSql = strSql & "       AND " & clinicalUser & "OPDIAGNOSIS.OPC_MHCODE = ? "
            sqlComm.Parameters.AddWithValue("MhCode", MhCode.Trim)

            sqlComm.CommandText = strSql
            Using BayReader = sqlComm.ExecuteReader
                Ds.Load(BayReader)
            End Using

            sqlConn.Close()

            Return Ds

        Catch ex As Exception
            ObjAppParam.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the IPC_ENABLE_PATASSESSMENT value from IPPARAM for the HoCode held in the session,
    ''' as a string.
    ''' </summary>
    Public Function GetAssessmentEnabled() As String
        Dim ObjAppParam As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sqlComm As New OleDbCommand
        Dim strSql As String = ""
        Dim DoCode As String

        Try
            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()

            sqlComm.Connection = sqlConn
            strSql = "SELECT "
            strSql = strSql & " IPC_ENABLE_PATASSESSMENT  "
            strSql = strSql & "  FROM  "
            strSql = strSql & "  IPPARAM where mh_code=?"
            ' Concatenating with "" turns a missing session entry into an empty string, so the
            ' query runs and simply matches no row.
            sqlComm.Parameters.AddWithValue("HoCode", CStr(HttpContext.Current.Session("HoCode") & ""))
            sqlComm.CommandText = strSql
            ' ExecuteScalar returns the first column of the first row, Nothing when there is no
            ' row, or DBNull for a null value. The & "" turns both of the last two into "", so ""
            ' means no setting and Nothing means an error.
            DoCode = sqlComm.ExecuteScalar() & ""
            Return DoCode
        Catch ex As Exception

            ObjAppParam.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists uncancelled bookings whose resource-detail rows await approval. It can filter by
    ''' resource creation date and by one resource type and code. A booking appears once for each
    ''' matching theatbookresourcesdetl row.
    ''' </summary>
    Public Function GetBookingListBytype(Optional ByVal UserType As String = "", Optional ByVal usercode As String = "", Optional ByVal MHCode As String = "", Optional ByVal frmDt As Date = Nothing, Optional ByVal toDt As Date = Nothing) As DataTable
        Dim ObjAppParam As New AppSettings
        Dim sqlComm As OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim dt As DataTable
        sqlComm = New OleDbCommand
        dt = New DataTable()
        Dim strSql As String = ""
        Try

            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn


            ' ROW_NUMBER uses the same ordering as the final ORDER BY, so SLNO runs 1, 2, 3 down
            ' the returned rows.
            strSql = "SELECT   ROW_NUMBER() OVER ( ORDER BY THEATRE.THC_DESC ASC, THEATBOOK.TBD_DATE DESC) SLNO, "

            strSql = strSql & "THEATBOOK.PT_NO PatientNo, nvl(THEATBOOK.IP_NO,'') IPNO, THEATBOOK.TB_SLNO TB_SLNO, VSC_SLNOUNIQ, "
            strSql = strSql & "initcap(SALUTATION.sac_alias|| '.' ||PATIENT.PTC_PTNAME) PatientName, NVL(PATIENT.PTC_PTTYPE,'NO') PTC_PTTYPE, "
            strSql = strSql & "         NVL(PATIENT.PTN_YEARAGE,0) PTN_YEARAGE, "
            strSql = strSql & "         NVL(PATIENT.PTN_MONTHAGE,0) PTN_MONTHAGE, "
            strSql = strSql & "         NVL(PATIENT.PTN_DAYAGE,0) PTN_DAYAGE, "
            strSql = strSql & "       DECODE (PATIENT.PTC_SEX,  'M', 'Male',  'F', 'Female', 'T','Transgender','O','Other','') ptSex, "
            strSql = strSql & "PATIENT.PTC_SEX Gender, "
            strSql = strSql & "THEATRE.THC_DESC TheatreName, "
            strSql = strSql & "THEATBOOK.TBD_DATE ScheduledTime,   THEATBOOK.BKD_DATE BookedDate,            "
            strSql = strSql & "DOCTOR.DOC_NAME Surgon,DOCTOR.DO_CODE, "
            strSql = strSql & "THEATBOOK.th_code TheatreCode, "
            strSql = strSql & "SURMAST.SRC_DESC Surgery, "
            strSql = strSql & "THEATBOOK.ic_code ICDCode, "
            strSql = strSql & "ICDSCODES.ICC_DESC ICDDescription,  "
            ' The correlated subquery finds the surgery type of this booking through its TB_SLNO,
            ' with an outer join to SURTYPE, and is null when the booking has no surgery or the
            ' surgery has no type.
            strSql = strSql & "(SELECT SURTYPE.STC_DESC FROM SURMAST, THEATBOOK THEATBOOKINNER, SURTYPE WHERE SURMAST.SR_CODE = THEATBOOKINNER.SR_CODE AND "
            strSql = strSql & " SURMAST.ST_CODE=SURTYPE.ST_CODE(+) AND THEATBOOKINNER.TB_SLNO = THEATBOOK.TB_SLNO)  SurgeryType,nvl(THEATBOOK.TBC_EMERGENCY,'N') TBC_EMERGENCY  "
            strSql = strSql & "FROM THEATBOOK, "
            strSql = strSql & "PATIENT,SALUTATION, "
            strSql = strSql & "THEATRE, "
            strSql = strSql & "SURMAST, "
            strSql = strSql & "DOCTOR, "
            strSql = strSql & "ICDSCODES,theatbookresourcesdetl "

            ' Each optional filter below ends in "and", and the fixed join conditions always
            ' follow, so the WHERE clause is valid whether none, one or both optional parts are
            ' added.
            strSql = strSql & "where  "

            ' An omitted optional Date equals Nothing, which is DateTime.MinValue. The filter is
            ' added only when both dates are given: with only frmDt set, no date filter applies.
            ' InvariantCulture keeps "/" separators whatever the thread culture is.
            If Not frmDt = Nothing AndAlso Not toDt = Nothing Then
                strSql = strSql & " (theatbookresourcesdetl.TBN_CREATEDDATE >= "
                ' The range is inclusive, from 00:00:00 on frmDt to 23:59:59 on toDt, matching the
                ' 'dd/MM/yyyy hh24:mi:ss' mask.
                strSql = strSql & "TO_DATE ('" & frmDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                strSql = strSql & "   AND " & "theatbookresourcesdetl.TBN_CREATEDDATE <= "
                strSql = strSql & "TO_DATE ('" & toDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')) and "
            End If

            ' Both values must be non-blank. Matching on UserType is exact and case-sensitive, and
            ' a code outside the five cases adds no filter. SR and AN compare DO_CODE, SN and CN
            ' compare NR_SLNO, and EQ compares EQ_CODE. Each branch adds the query's only "?"
            ' parameter.
            If Len(Trim(UserType)) > 0 AndAlso Len(Trim(usercode)) > 0 Then
                Select Case UserType
                    Case "SR"
                        strSql = strSql & "theatbookresourcesdetl.TBC_TYPE='SR' and theatbookresourcesdetl.DO_CODE= ? and  "
                        sqlComm.Parameters.AddWithValue("usercode", usercode)
                    Case "AN"
                        strSql = strSql & "theatbookresourcesdetl.TBC_TYPE='AN' and theatbookresourcesdetl.DO_CODE= ? and  "
                        sqlComm.Parameters.AddWithValue("usercode", usercode)
                    Case "SN"
                        strSql = strSql & "theatbookresourcesdetl.TBC_TYPE='SN' and theatbookresourcesdetl.NR_SLNO= ? and "
                        sqlComm.Parameters.AddWithValue("usercode", usercode)
                    Case "CN"
                        strSql = strSql & "theatbookresourcesdetl.TBC_TYPE='CN' and theatbookresourcesdetl.NR_SLNO= ? and "
                        sqlComm.Parameters.AddWithValue("usercode", usercode)
                    Case "EQ"
                        strSql = strSql & "theatbookresourcesdetl.TBC_TYPE='EQ' and theatbookresourcesdetl.EQ_CODE= ? and  "
                        sqlComm.Parameters.AddWithValue("usercode", usercode)
                End Select

            End If
            strSql = strSql & " THEATBOOK.pt_no = patient.pt_no and  "
            strSql = strSql & "  patient.SA_CODE=SALUTATION.SA_CODE(+) and  "
            strSql = strSql & "THEATBOOK.TB_SLNO = theatbookresourcesdetl.TB_SLNO and  "
            ' Only resource rows still marked 'N' for approval and bookings with a null TB_CANCEL
            ' are kept.
            strSql = strSql & "theatbookresourcesdetl.TBC_APPROVED = 'N' and  "
            strSql = strSql & " THEATBOOK.TB_CANCEL is null and       "
            strSql = strSql & "THEATBOOK.th_code = theatre.th_code and "
            strSql = strSql & "THEATBOOK.sr_code = surmast.sr_code(+) and "
            strSql = strSql & "THEATBOOK.do_code = doctor.do_code(+)  and "
            strSql = strSql & " THEATBOOK.ic_code = icdscodes.ic_code (+) "
            strSql = strSql & "order by  "
            strSql = strSql & "THEATRE.THC_DESC asc, THEATBOOK.TBD_DATE DESC "

            sqlComm.CommandText = strSql

            Using BayReader = sqlComm.ExecuteReader
                dt.Load(BayReader)
            End Using
            sqlConn.Close()

            Return dt

        Catch ex As Exception
            ObjAppParam.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close here also covers the error path. Calling it on an already closed connection
            ' has no effect, and setting ObjAppParam to Nothing only clears the local variable.
            sqlConn.Close()
            sqlComm.Dispose()
            sqlConn.Dispose()
            ObjAppParam = Nothing
        End Try
    End Function

End Class
