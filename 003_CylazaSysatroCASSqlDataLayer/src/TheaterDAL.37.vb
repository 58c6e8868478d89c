Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web


Partial Public Class TheaterDAL

    Public Function GetOTBookingStatusMainDetails(ByVal ThCode As String, ByVal DateFrm As Date, ByVal DateTo As Date) As DataTable
        Dim ObjAppParam As New AppSettings
        Dim Ds As DataTable
        Dim sqlConn As New OleDbConnection
        Dim sqlComm As New OleDbCommand
        Dim Userstring As String = ""

        Ds = New DataTable

        Try

            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()

            sqlComm.Connection = sqlConn

            Userstring = "   SELECT THEATBOOK.TB_SLNO TbSlno, "
            Userstring = Userstring & "         THEATBOOK.TBD_DATE BookDate, "

            Userstring = Userstring & "         THEATBOOK.THN_HOURS Hours, "
            Userstring = Userstring & "         THEATBOOK.PT_NO PatientNo, "
            Userstring = Userstring & "         PATIENT.PTC_PTNAME PatientName, "
            Userstring = Userstring & "         PATIENT.PTC_SEX Sex, "
            Userstring = Userstring & "         PATIENT.ptn_yearage Age, "
            Userstring = Userstring & "         SURMAST.SRC_DESC Surgery, "
            Userstring = Userstring & "         SURMAST.SRC_TYPE SurgeryType, "
            Userstring = Userstring & "         THEATBOOK.th_code ThCode, "
            Userstring = Userstring & "         THEATRE.THC_DESC TheatreDesc, "
            Userstring = Userstring & "         ICDSCODES.ICC_DESC IccDesc, "
            Userstring = Userstring & "         THEATBOOK.TH_REMARK Remarks, "
            Userstring = Userstring & "         ANESTYPE.ANC_DESC  AnesthesiaType       "
            Userstring = Userstring & "    FROM THEATBOOK, "
            Userstring = Userstring & "         PATIENT, "
            Userstring = Userstring & "         THEATRE, "
            Userstring = Userstring & "         SURMAST, "
            Userstring = Userstring & "         ICDSCODES, "
            Userstring = Userstring & "         ANESTYPE          "
            Userstring = Userstring & "WHERE  "
            Userstring = Userstring & "      THEATBOOK.pt_no = patient.pt_no "
            Userstring = Userstring & "         AND THEATBOOK.th_code = theatre.th_code "
            ' The (+) marks Oracle outer joins, so bookings with no surgery, ICD code or
            ' anaesthesia type are still returned with nulls there. Patient and theatre are inner
            ' joins, so a booking without a matching patient or theatre row is dropped.
            Userstring = Userstring & "         AND THEATBOOK.sr_code = surmast.sr_code(+) "
            Userstring = Userstring & "         AND THEATBOOK.ic_code = icdscodes.ic_code(+) "
            Userstring = Userstring & "         AND THEATBOOK.AN_CODE = ANESTYPE.AN_CODE(+) "

            ' The comparison is exact and case-sensitive. Only "All" skips the theatre filter;
            ' "all" is bound as a theatre code.
            If Not ThCode = "All" Then
                Userstring = Userstring & "         AND THEATBOOK.TH_CODE = ?"
                ' OleDb binds ? placeholders by position, not by name, so each AddWithValue must
                ' come in the same order as its ? in the text. This is the only placeholder in
                ' this query. A Nothing code is sent as an empty string.
                sqlComm.Parameters.AddWithValue("ThCode", If(ThCode, ""))
            End If

            ' TRUNC drops the time of day, so both bounds include whole days. With DateFrm 1 March
            ' and DateTo 3 March, a booking at 3 March 23:30 is included. The format passed to
            ' GetDateString must match the TO_DATE mask.
            Userstring = Userstring & "                 AND TRUNC (THEATBOOK.TBD_DATE) >= TO_DATE ('" & New ClassDbFunctions().GetDateString(DateFrm, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            Userstring = Userstring & "                 AND TRUNC (THEATBOOK.TBD_DATE) <= TO_DATE ('" & New ClassDbFunctions().GetDateString(DateTo, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "

            Userstring = Userstring & "ORDER BY THEATRE.THC_DESC ASC, THEATBOOK.TBD_DATE "

            sqlComm.CommandText = Userstring
            Using BayReader = sqlComm.ExecuteReader
                Ds.Load(BayReader)
            End Using

            sqlConn.Close()

            Return Ds
        Catch ex As Exception
            ' Logging reads HttpContext.Current.Request, so these methods expect to run inside an
            ' ASP.NET request. On any error they return Nothing, while a query with no matches
            ' returns an empty table.
            ObjAppParam.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    Public Function GetConsultationData(ByVal PatCode As String, ByVal MhCode As String) As DataTable
        Dim ObjAppParam As New AppSettings
        Dim Ds As DataTable
        Dim sqlConn As New OleDbConnection
        Dim sqlComm As New OleDbCommand
        Dim UserString As String = ""

        Ds = New DataTable
        Dim clinicalUser As String
        ' This is read before the Try, so a failure here propagates to the caller instead of being
        ' logged.
        clinicalUser = ObjAppParam.GetClinicalUser()

        Try

            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            UserString = " SELECT OPN_KEY, "
            UserString = UserString & "       VSC_SLNO, "
            UserString = UserString & "       DO_CODE, "
            UserString = UserString & "       TYP "
            UserString = UserString & "  FROM (SELECT OPN_KEY, "
            UserString = UserString & "               VSC_SLNO, "
            UserString = UserString & "               DO_CODE, "
            UserString = UserString & "               'IP' TYP "
            ' clinicalUser is prepended to table names with no separator. It must be empty or
            ' already end in whatever makes a valid qualified name.
            UserString = UserString & "          FROM " & clinicalUser & "IPPATIENTCONSULT "
            UserString = UserString & "         WHERE " & clinicalUser & "IPPATIENTCONSULT.PT_NO = ? "
            ' The same patient and MhCode values are added twice because each branch of the UNION
            ' ALL has its own placeholders. Parameters are bound by position: PatCode1, MhCode1,
            ' PatCode2, MhCode2.
            sqlComm.Parameters.AddWithValue("PatCode1", If(PatCode, ""))

            UserString = UserString & "               AND TRUNC (" & clinicalUser & "IPPATIENTCONSULT.VSD_DATE) = "
            ' "Today" comes from the web server's clock, not the database's. Consultations dated
            ' on another day are never returned.
            UserString = UserString & "                      TO_DATE ('" & New ClassDbFunctions().GetDateString(Date.Now.Date, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            UserString = UserString & "               AND " & clinicalUser & "IPPATIENTCONSULT.IPC_MHCODE = ? "
            sqlComm.Parameters.AddWithValue("MhCode1", If(MhCode, ""))
            ' UNION ALL keeps duplicates across the inpatient and outpatient tables. The TYP
            ' column ('IP' or 'OP') shows which table each row came from.
            UserString = UserString & "        UNION ALL "

            UserString = UserString & "        SELECT OPN_KEY, "
            UserString = UserString & "               VSC_SLNO, "
            UserString = UserString & "               DO_CODE, "
            UserString = UserString & "               'OP' TYP "
            UserString = UserString & "          FROM " & clinicalUser & "OPPATIENTCONSULT "
            UserString = UserString & "         WHERE " & clinicalUser & "OPPATIENTCONSULT.PT_NO = ? "
            sqlComm.Parameters.AddWithValue("PatCode2", If(PatCode, ""))

            UserString = UserString & "               AND TRUNC (" & clinicalUser & "OPPATIENTCONSULT.VSD_DATE) = "
            UserString = UserString & "                      TO_DATE ('" & New ClassDbFunctions().GetDateString(Date.Now.Date, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            UserString = UserString & "               AND " & clinicalUser & "OPPATIENTCONSULT.OPC_MHCODE = ?) "
            sqlComm.Parameters.AddWithValue("MhCode2", If(MhCode, ""))

            sqlComm.CommandText = UserString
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

    Public Function GetIPDiagnosis(PtNo As String, OpnKey As String, DoCode As String, VscSlno As String, MhCode As String) As DataTable
        Dim ObjAppParam As New AppSettings
        Dim Ds As DataTable
        Dim sqlConn As New OleDbConnection
        Dim sqlComm As New OleDbCommand
        Dim UserString As String = ""

        Ds = New DataTable
        Dim clinicalUser As String
        clinicalUser = ObjAppParam.GetClinicalUser()

        Try

            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            UserString = " SELECT " & clinicalUser & "IPDIAGNOSIS.ICD_CODE DiagnosisCode, "
            UserString = UserString & "       " & clinicalUser & "IPDIAGNOSIS.ICD_VERSION DiagnosisVersion, "
            UserString = UserString & "       " & clinicalUser & "IPDIAGNOSIS.ODN_REPORT DiagnosisType, "
            UserString = UserString & "       " & clinicalUser & "IPDIAGNOSIS.PRIMARY DiagnosisLevel, "
            UserString = UserString & "       ICDSCODES.ICC_DESC DiagnosisName, "
            ' REMOVED is always 0 here. GetOPDiagnosis returns the same column aliases, so callers
            ' see one shape for inpatient and outpatient diagnoses.
            UserString = UserString & "       0 AS REMOVED "
            UserString = UserString & "  FROM " & clinicalUser & "IPDIAGNOSIS, ICDSCODES "
            UserString = UserString & " WHERE     " & clinicalUser & "IPDIAGNOSIS.ICD_CODE = ICDSCODES.IC_CODE(+) "
            UserString = UserString & "       AND " & clinicalUser & "IPDIAGNOSIS.PT_NO = ? "
            ' PtNo, DoCode, VscSlno and MhCode must not be Nothing, because .Trim on Nothing
            ' throws; the exception is logged and Nothing is returned. OpnKey goes through the
            ' Trim function, which turns Nothing into an empty string.
            sqlComm.Parameters.AddWithValue("PtNo", PtNo.Trim)
            UserString = UserString & "       AND " & clinicalUser & "IPDIAGNOSIS.OPN_KEY = ? "
            sqlComm.Parameters.AddWithValue("OpnKey", Trim(OpnKey))
            UserString = UserString & "       AND " & clinicalUser & "IPDIAGNOSIS.DO_CODE = ? "
            sqlComm.Parameters.AddWithValue("DoCode", DoCode.Trim)
            UserString = UserString & "       AND " & clinicalUser & "IPDIAGNOSIS.VSC_SLNO = ? "
            sqlComm.Parameters.AddWithValue("VscSlno", VscSlno.Trim)
            UserString = UserString & "       AND " & clinicalUser & "IPDIAGNOSIS.IPC_MHCODE = ? "
            sqlComm.Parameters.AddWithValue("MhCode", MhCode.Trim)

            sqlComm.CommandText = UserString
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

    Public Function GetOPDiagnosis(PtNo As String, OpnKey As String, DoCode As String, VscSlno As String, MhCode As String) As DataTable
        Dim ObjAppParam As New AppSettings
        Dim Ds As DataTable
        Dim sqlConn As New OleDbConnection
        Dim sqlComm As New OleDbCommand
        Dim UserString As String = ""

        Ds = New DataTable
        Dim clinicalUser As String
        clinicalUser = ObjAppParam.GetClinicalUser()

        Try

            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            UserString = " SELECT " & clinicalUser & "OPDIAGNOSIS.ICD_CODE DiagnosisCode, "
            ' The source column name differs from the inpatient table, but it is aliased to the
            ' same DiagnosisVersion.
            UserString = UserString & "       " & clinicalUser & "OPDIAGNOSIS.ICC_VERSION DiagnosisVersion, "
            UserString = UserString & "       " & clinicalUser & "OPDIAGNOSIS.ODN_REPORT DiagnosisType, "
            UserString = UserString & "       " & clinicalUser & "OPDIAGNOSIS.PRIMARY DiagnosisLevel, "
            UserString = UserString & "       ICDSCODES.ICC_DESC DiagnosisName, "
            UserString = UserString & "       0 AS REMOVED "
            UserString = UserString & "  FROM " & clinicalUser & "OPDIAGNOSIS, ICDSCODES "
            UserString = UserString & " WHERE     " & clinicalUser & "OPDIAGNOSIS.ICD_CODE = ICDSCODES.IC_CODE(+) "
            UserString = UserString & "       AND " & clinicalUser & "OPDIAGNOSIS.PT_NO = ? "
            sqlComm.Parameters.AddWithValue("PtNo", PtNo.Trim)
            UserString = UserString & "       AND " & clinicalUser & "OPDIAGNOSIS.OPN_KEY = ? "
            sqlComm.Parameters.AddWithValue("OpnKey", Trim(OpnKey))
            UserString = UserString & "       AND " & clinicalUser & "OPDIAGNOSIS.DO_CODE = ? "
            sqlComm.Parameters.AddWithValue("DoCode", DoCode.Trim)
            UserString = UserString & "       AND " & clinicalUser & "OPDIAGNOSIS.VSC_SLNO = ? "
            sqlComm.Parameters.AddWithValue("VscSlno", VscSlno.Trim)
            UserString = UserString & "       AND " & clinicalUser & "OPDIAGNOSIS.OPC_MHCODE = ? "
            sqlComm.Parameters.AddWithValue("MhCode", MhCode.Trim)

            sqlComm.CommandText = UserString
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

    Public Function GetAssessmentEnabled() As String
        Dim ObjAppParam As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sqlComm As New OleDbCommand
        Dim UserString As String = ""
        Dim DoCode As String

        Try
            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()

            sqlComm.Connection = sqlConn
            UserString = "SELECT "
            UserString = UserString & " IPC_ENABLE_PATASSESSMENT  "
            UserString = UserString & "  FROM  "
            UserString = UserString & "  IPPARAM where mh_code=?"
            ' The parameter name is ignored by OleDb; the value binds to mh_code. A missing
            ' session entry becomes an empty string.
            sqlComm.Parameters.AddWithValue("HoCode", CStr(HttpContext.Current.Session("HoCode") & ""))
            sqlComm.CommandText = UserString
            ' ExecuteScalar gives the first column of the first row, or Nothing when there is no
            ' row. Appending "" turns Nothing and DBNull into "", so "no IPPARAM row" and "null
            ' setting" both come back as "". Nothing is returned only on error.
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

    Public Function GetBookingListBytype(Optional ByVal UserType As String = "", Optional ByVal usercode As String = "", Optional ByVal MHCode As String = "", Optional ByVal frmDt As Date = Nothing, Optional ByVal toDt As Date = Nothing) As DataTable
        Dim ObjAppParam As New AppSettings
        Dim sqlComm As OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim dt As DataTable
        sqlComm = New OleDbCommand
        dt = New DataTable()
        Dim UserString As String = ""
        Try

            sqlConn.ConnectionString = ObjAppParam.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn


            ' SLNO numbers the result rows 1..n in the same order as the final ORDER BY. It is
            ' computed after the joins, so repeated bookings get separate numbers.
            UserString = "SELECT   ROW_NUMBER() OVER ( ORDER BY THEATRE.THC_DESC ASC, THEATBOOK.TBD_DATE DESC) SLNO, "

            UserString = UserString & "THEATBOOK.PT_NO PatientNo, nvl(THEATBOOK.IP_NO,'') IPNO, THEATBOOK.TB_SLNO TB_SLNO, VSC_SLNOUNIQ, "
            UserString = UserString & "initcap(SALUTATION.sac_alias|| '.' ||PATIENT.PTC_PTNAME) PatientName, NVL(PATIENT.PTC_PTTYPE,'NO') PTC_PTTYPE, "
            UserString = UserString & "         NVL(PATIENT.PTN_YEARAGE,0) PTN_YEARAGE, "
            UserString = UserString & "         NVL(PATIENT.PTN_MONTHAGE,0) PTN_MONTHAGE, "
            UserString = UserString & "         NVL(PATIENT.PTN_DAYAGE,0) PTN_DAYAGE, "
            ' Sex codes other than M, F, T and O fall through to the empty default.
            UserString = UserString & "       DECODE (PATIENT.PTC_SEX,  'M', 'Male',  'F', 'Female', 'T','Transgender','O','Other','') ptSex, "
            UserString = UserString & "PATIENT.PTC_SEX Gender, "
            UserString = UserString & "THEATRE.THC_DESC TheatreName, "
            UserString = UserString & "THEATBOOK.TBD_DATE ScheduledTime,   THEATBOOK.BKD_DATE BookedDate,            "
            UserString = UserString & "DOCTOR.DOC_NAME Surgon,DOCTOR.DO_CODE, "
            UserString = UserString & "THEATBOOK.th_code TheatreCode, "
            UserString = UserString & "SURMAST.SRC_DESC Surgery, "
            UserString = UserString & "THEATBOOK.ic_code ICDCode, "
            UserString = UserString & "ICDSCODES.ICC_DESC ICDDescription,  "
            ' This correlated subquery finds the surgery type for the outer booking. The outer
            ' join on SURTYPE yields null when the surgery has no type.
            UserString = UserString & "(SELECT SURTYPE.STC_DESC FROM SURMAST, THEATBOOK THEATBOOKINNER, SURTYPE WHERE SURMAST.SR_CODE = THEATBOOKINNER.SR_CODE AND "
            UserString = UserString & " SURMAST.ST_CODE=SURTYPE.ST_CODE(+) AND THEATBOOKINNER.TB_SLNO = THEATBOOK.TB_SLNO)  SurgeryType,nvl(THEATBOOK.TBC_EMERGENCY,'N') TBC_EMERGENCY  "
            UserString = UserString & "FROM THEATBOOK, "
            UserString = UserString & "PATIENT,SALUTATION, "
            UserString = UserString & "THEATRE, "
            UserString = UserString & "SURMAST, "
            UserString = UserString & "DOCTOR, "
            UserString = UserString & "ICDSCODES,theatbookresourcesdetl "

            UserString = UserString & "where  "

            ' An omitted Date is Nothing, which is 1 January 0001. Both dates must be given for
            ' this filter to apply; if only one is supplied, there is no date filter at all.
            If Not frmDt = Nothing AndAlso Not toDt = Nothing Then
                UserString = UserString & " (theatbookresourcesdetl.TBN_CREATEDDATE >= "
                ' InvariantCulture keeps "/" as a literal separator so the text matches the
                ' TO_DATE mask. For example, frmDt = toDt = 5 March covers 05/03 00:00:00 through
                ' 05/03 23:59:59.
                UserString = UserString & "TO_DATE ('" & frmDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                UserString = UserString & "   AND " & "theatbookresourcesdetl.TBN_CREATEDDATE <= "
                UserString = UserString & "TO_DATE ('" & toDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')) and "
            End If

            ' The resource filter applies only when both UserType and usercode are non-blank. A
            ' UserType other than exactly "SR", "AN", "SN", "CN" or "EQ" (case-sensitive) adds no
            ' filter. Every placeholder in this query comes from this block, so at most one
            ' parameter is bound.
            If Len(Trim(UserType)) > 0 AndAlso Len(Trim(usercode)) > 0 Then
                Select Case UserType
                    Case "SR"
                        ' SR and AN match the user code against DO_CODE, SN and CN against
                        ' NR_SLNO, and EQ against EQ_CODE. Each fragment ends in "and" so the
                        ' fixed join conditions that follow complete the WHERE clause.
                        UserString = UserString & "theatbookresourcesdetl.TBC_TYPE='SR' and theatbookresourcesdetl.DO_CODE= ? and  "
                        sqlComm.Parameters.AddWithValue("usercode", usercode)
                    Case "AN"
                        UserString = UserString & "theatbookresourcesdetl.TBC_TYPE='AN' and theatbookresourcesdetl.DO_CODE= ? and  "
                        sqlComm.Parameters.AddWithValue("usercode", usercode)
                    Case "SN"
                        UserString = UserString & "theatbookresourcesdetl.TBC_TYPE='SN' and theatbookresourcesdetl.NR_SLNO= ? and "
                        sqlComm.Parameters.AddWithValue("usercode", usercode)
                    Case "CN"
                        UserString = UserString & "theatbookresourcesdetl.TBC_TYPE='CN' and theatbookresourcesdetl.NR_SLNO= ? and "
                        sqlComm.Parameters.AddWithValue("usercode", usercode)
                    Case "EQ"
                        UserString = UserString & "theatbookresourcesdetl.TBC_TYPE='EQ' and theatbookresourcesdetl.EQ_CODE= ? and  "
                        sqlComm.Parameters.AddWithValue("usercode", usercode)
                End Select

            End If
            ' The optional filters above are appended before these fixed conditions. Keeping them
            ' in this order keeps every "and" between two conditions.
            UserString = UserString & " THEATBOOK.pt_no = patient.pt_no and  "
            UserString = UserString & "  patient.SA_CODE=SALUTATION.SA_CODE(+) and  "
            ' This is an inner join on resource rows still pending approval. A booking with
            ' several unapproved resources appears once per resource row unless a type filter
            ' narrows it.
            UserString = UserString & "THEATBOOK.TB_SLNO = theatbookresourcesdetl.TB_SLNO and  "
            UserString = UserString & "theatbookresourcesdetl.TBC_APPROVED = 'N' and  "
            ' Cancelled bookings are excluded: only rows with TB_CANCEL null are listed.
            UserString = UserString & " THEATBOOK.TB_CANCEL is null and       "
            UserString = UserString & "THEATBOOK.th_code = theatre.th_code and "
            UserString = UserString & "THEATBOOK.sr_code = surmast.sr_code(+) and "
            UserString = UserString & "THEATBOOK.do_code = doctor.do_code(+)  and "
            UserString = UserString & " THEATBOOK.ic_code = icdscodes.ic_code (+) "
            UserString = UserString & "order by  "
            UserString = UserString & "THEATRE.THC_DESC asc, THEATBOOK.TBD_DATE DESC "

            sqlComm.CommandText = UserString

            Using BayReader = sqlComm.ExecuteReader
                dt.Load(BayReader)
            End Using
            sqlConn.Close()

            Return dt

        Catch ex As Exception
            ObjAppParam.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlConn.Close()
            sqlComm.Dispose()
            sqlConn.Dispose()
            ObjAppParam = Nothing
        End Try
    End Function

End Class
