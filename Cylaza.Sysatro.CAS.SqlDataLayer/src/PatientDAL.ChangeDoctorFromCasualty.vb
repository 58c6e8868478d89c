' Reads and updates patient, visit and admission rows in an Oracle database through OleDb for card
' printing, casualty doctor changes, same-day visit checks and assessment plans. Each method opens
' its own connection from AppSettings.GetConnectionString, disposes the command and connection in
' Finally, and on any exception logs through SaveTextToFile and returns Nothing. Hospital and user
' context come from the web Session ("hoCode"/"HoCode", "UserCode"), so every method needs a live
' HttpContext. Clinical tables are prefixed with sClinicalUser, a class member that a method must
' assign from GetClinicalUser before it builds SQL naming those tables. ChangePTDoctorFromCasualty
' runs all its reads and writes on one command inside one transaction and commits only after the
' audit insert.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer.HelperDAL
Imports System.Web

Partial Public Class PatientDAL
#Region "Patient Card print"
    ''' <summary>
    ''' Returns the patient's admissions at the session hospital that have no discharge date
    ''' (IPD_DISC IS NULL), so an empty table means the patient is not currently admitted there and
    ''' Nothing means the query failed.
    ''' </summary>
    Public Function GetPatientIPDetails(ByVal PtNo As String) As DataTable
        Dim dt As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim lt As New List(Of PatientDto)

        Dim sSql As String = ""
        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSql = " SELECT IP_NO, "
            sSql = sSql & "       IPD_DATE, "
            sSql = sSql & "       PT_NO, "
            sSql = sSql & "       DO_CODE "
            sSql = sSql & "  FROM IPADMISS "

            sSql = sSql & " WHERE PT_NO = ? " &
                          "AND IPD_DISC IS NULL " &
                          "AND IPC_MHCODE = ? "

            cmd.CommandText = sSql
            ' OleDb binds parameters by position against the ? marks, not by name, so the order of
            ' AddWithValue calls must match the order of ? in the SQL. A missing value is bound as
            ' an empty string, which Oracle treats as NULL, so the WHERE then matches no row.
            cmd.Parameters.AddWithValue("PT_NO", If(PtNo, ""))
            cmd.Parameters.AddWithValue("IPC_MHCODE", If(CStr(HttpContext.Current.Session("hoCode")), ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                ' Load reads the whole result into the table before the reader is closed by Using,
                ' so the connection can be closed right after.
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            ' The message combines the type and method names with the request URL, so it needs
            ' HttpContext.Current. Returning Nothing means callers must test for Nothing before
            ' using the table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' sFilter is pasted into the WHERE clause as raw SQL, so callers must pass a complete boolean
    ''' expression over PATIENT A / salutation B columns. RowSet is a page number of five rows, and
    ''' a value of 0 or less is treated as 1.
    ''' </summary>
    Public Function GetPatientCardListDt(ByVal sFilter As String, ByVal RowSet As Integer) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' The inner query numbers every matching patient by name with ROW_NUMBER, and the
            ' outer WHERE keeps one window of those numbers.
            sSql = "  select * from(SELECT ROW_NUMBER() OVER(ORDER BY  PTC_PTNAME) as RowSlno, A.PT_NO AS PtNo, "
            ' PtAge joins the year, month and day parts and leaves out any part that is zero or
            ' NULL, so 5 years, 0 months and 3 days gives "5Y 3D ". HospitalCode comes from a
            ' scalar subquery on HOSPITAL, which Oracle rejects if that table holds more than one
            ' row.
            sSql = sSql & "         PTD_DATE AS PtDate, " &
                          "         (SELECT HO_CODE FROM HOSPITAL) AS HospitalCode, " &
                         "         B.SA_CODE AS SalutationCode, " &
                         "         INITCAP (B.SAC_ALIAS) AS Salutation, " &
                         "         INITCAP (PTC_PTNAME) AS PtFullName, " &
                         "         FIRSTNAME AS PtFirstName, " &
                         "         MIDDLENAME AS PtMiddleName, " &
                         "         LASTNAME AS PtLastName, " &
                         "         PTC_SEX AS PtGender, " &
                         "        to_char(PTD_DOB,'dd/MM/yyyy') AS PtDOB, " &
                         "            DECODE (NVL (A.PTN_YEARAGE, 0), 0, '', A.PTN_YEARAGE || 'Y ') " &
                         "         || DECODE (NVL (A.PTN_MONTHAGE, 0), 0, '', A.PTN_MONTHAGE || 'M ') " &
                         "         || DECODE (NVL (A.PTN_DAYAGE, 0), 0, '', A.PTN_DAYAGE || 'D ') " &
                         "            AS PtAge, " &
                         "         PTC_LOADD1 AS PtAddress1, " &
                         "         PTC_LOADD2 AS PtAddress2, " &
                         "         PTC_LOADD3 AS PtAddress3, " &
                         "         PTC_LOADD4 AS PtAddress4, " &
                         "         PTC_LOPIN AS PtPinCode, " &
                         "         PTC_LOPHONE AS PtPhone, " &
                         "         PTC_MOBILE AS PtMobile, " &
                         "         PTC_EMAIL AS PtEmail, " &
                         "         PTC_SERVNO AS PtServiceNo, " &
                         "         PTC_CIVILCARDNO AS PtCivilCardNo, " &
                         "         PTC_PATIENTIMAGENAME AS PtPhoto, " &
                         "         A.PTD_EDDATE AS EditDate, " &
                         "         INITCAP (PTC_NATIONALITY) AS PtNationality, " &
                         "         IS_CODE SourceInfoCode, " &
                         "         NVL (Ptc_alert, 'N') PtAlert, " &
                         "         NVL (ptc_alertrem, '') PtAlertRemarks, " &
                         "         NVL (ptc_relation, '') ptc_relation, " &
                         "         A.PT_CODE AS PTCODE " &
                         "    FROM PATIENT A, salutation B "
            ' The (+) makes an outer join, so patients without a matching salutation still appear,
            ' with a null Salutation.
            sSql += "   WHERE (" & sFilter & ") " &
                         "            AND A.SA_CODE = B.SA_CODE(+) " &
                         "ORDER BY PTC_PTNAME )"


            ' The window is [(RowSet-1)*5, RowSet*5). RowSet 3 gives RowSlno 10 to 14. RowSet 1
            ' gives 0 to 4, and because ROW_NUMBER starts at 1 that page holds rows 1 to 4.
            sSql = sSql & "            WHERE RowSlno >= " & (IIf(RowSet <= 0, 1, RowSet) - 1) * 5
            sSql = sSql & "            AND RowSlno < " & IIf(RowSet <= 0, 1, RowSet) * 5

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Moves a visit from CasualtyDoCode to the logged-in user's default doctor. It gets a new
    ''' session code, token and serial number, then rewrites visitdetl, VISIT_DOCTORS, nurse
    ''' assessment and investigation rows and writes an APPLOG entry in one transaction. On success
    ''' it returns "True|&lt;message&gt;|&lt;new doctor code&gt;", which callers split on "|". Any
    ''' failure rolls back and returns Nothing.
    ''' </summary>
    Public Function ChangePTDoctorFromCasualty(ByVal PtNo As String, ByVal VisitNo As String, ByVal CasualtyDoCode As String, ByVal UserCode As String) As String
        Dim tn As OleDbTransaction
        Dim sOpCode As String
        Dim obj As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sSQL As String = ""
        Dim sAfterDoDoCode As String = ""
        Dim sSlnoUniq As String = ""
        Dim sNaSlno As String = ""
        Dim sReqSlno As String
        Try
            cn.ConnectionString = obj.GetConnectionString()
            cn.Open()
            ' This must be set before any SQL that names NURSE_ASSESSMENT or nurse_invgst, because
            ' it is used as their schema prefix.
            sClinicalUser = obj.GetClinicalUser()
            cmd.Connection = cn
            ' Every statement below runs on this one command, so each one runs inside the
            ' transaction. That is why Parameters.Clear is called before each new statement.
            tn = cn.BeginTransaction
            cmd.Transaction = tn


            '*************Check Default Doctor******** 
            sSQL = "SELECT DO_CODE FROM USERS WHERE US_CODE=?"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("US_CODE", If(UserCode, ""))
            ' Only a DBNull DO_CODE throws here. If the user has no USERS row, ExecuteScalar
            ' returns Nothing, which passes the check, leaves the code Nothing, and later binds as
            ' an empty string.
            Dim objfindDoc As Object = cmd.ExecuteScalar
            If IsDBNull(objfindDoc) = False Then
                sAfterDoDoCode = CType(objfindDoc, String)
            Else
                Throw New Exception("Default Doctor not Set For User")
            End If
            Dim iSerial As Integer
            Dim bTok As String = ""
            Dim vTok As String = ""
            ' opc_token_chk defaults to 'N' when null. Only the value "T" selects gen_time_token
            ' below; any other value uses gen_token.
            sSQL = "select  nvl(opc_token_chk,'N') " & _
                                " from VW_OPPARAM where MH_CODE=?"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("MH_CODE", If(CStr(System.Web.HttpContext.Current.Session("HoCode")), ""))
            bTok = CType(cmd.ExecuteScalar(), String)
            Dim curdate As DateTime = DateTime.Now
            ' Builds an Oracle date literal for today with the invariant culture, so the
            ' dd/MM/yyyy text always matches the to_date mask whatever the server locale.
            Dim sOPDate As String = "to_date('" & curdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            Dim sSess As String = ""

            ' Finds the clinic session whose start and end times contain the current time as an
            ' HHmm number. At 14:35 the test is 1435 BETWEEN start and end. "order by 1" with
            ' ExecuteScalar takes the lowest cs_code when sessions overlap, and yields Nothing
            ' when none match.
            sSQL = "select cs_code " &
                        " from csession " &
                        " where " & curdate.ToString("HHmm") & " between " &
                        " TO_NUMBER(to_char(CSN_STIME, 'hh24mi')) "

            sSQL = sSQL & " and " & _
                     " TO_NUMBER(to_char(CSN_ETIME, 'hh24mi')) order by 1"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            sSess = CType(cmd.ExecuteScalar(), String)


            ' Both token functions receive today's date, the new doctor, the current session and
            ' the hospital, in that positional order.
            If bTok = "T" Then
                sSQL = "select " &
                   " gen_time_token(" & sOPDate & ",?,?,?)  from dual"
                cmd.CommandText = sSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("DO_CODE", If(sAfterDoDoCode, ""))
                cmd.Parameters.AddWithValue("CS_CODE", If(sSess, ""))
                cmd.Parameters.AddWithValue("MH_CODE", If(CStr(System.Web.HttpContext.Current.Session("HoCode")), ""))
                vTok = CType(cmd.ExecuteScalar(), String)
            Else
                sSQL = "select  gen_token(" & sOPDate & ",?,?,?)  from dual"
                cmd.CommandText = sSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("DO_CODE", If(sAfterDoDoCode, ""))
                cmd.Parameters.AddWithValue("CS_CODE", If(sSess, ""))
                cmd.Parameters.AddWithValue("MH_CODE", If(CStr(System.Web.HttpContext.Current.Session("HoCode")), ""))

                vTok = CType(cmd.ExecuteScalar(), String)
            End If

            Dim VMdtTblCasualty As New DataTable
            ' Reads the visit's unique serial and request serial for the row still held by the
            ' casualty doctor. If no row matches, sSlnoUniq stays "", so the VISIT_DOCTORS steps
            ' below match nothing.
            sSQL = "SELECT VM.VSC_SLNOUNIQ,VM.RPC_SLNO FROM VISITMAST VM,VISITDETL VD WHERE VM.VSC_SLNO=VD.VSC_SLNO AND VM.PT_NO=? AND VM.VSC_SLNO=? AND VD.DO_CODE=?"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("PT_NO", If(PtNo, ""))
            cmd.Parameters.AddWithValue("VSC_SLNO", If(VisitNo, ""))
            cmd.Parameters.AddWithValue("DO_CODE", If(CasualtyDoCode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                VMdtTblCasualty.Load(dr)
            End Using

            If VMdtTblCasualty.Rows.Count > 0 Then
                sSlnoUniq = VMdtTblCasualty.Rows(0)("VSC_SLNOUNIQ")
                If IsDBNull(VMdtTblCasualty.Rows(0)("RPC_SLNO")) = False Then
                    sReqSlno = VMdtTblCasualty.Rows(0)("RPC_SLNO")
                Else
                    sReqSlno = ""
                End If
            End If

#Region "Nurse Assesmant Slno"
            ' sNaSlno becomes "" when there is no assessment row (Nothing) or its serial is NULL.
            ' The nurse_invgst update below runs only when sNaSlno is not "".
            sSQL = "SELECT NA_SLNO FROM " & sClinicalUser & "NURSE_ASSESSMENT WHERE PT_NO=? AND VSC_SLNO=? AND DO_CODE=?"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("PT_NO", If(PtNo, ""))
            cmd.Parameters.AddWithValue("VSC_SLNO", If(VisitNo, ""))
            cmd.Parameters.AddWithValue("DO_CODE", If(CasualtyDoCode, ""))
            Dim objAssnSlno As Object = cmd.ExecuteScalar
            If IsNothing(objAssnSlno) = False AndAlso IsDBNull(objAssnSlno) = False Then
                sNaSlno = CType(objAssnSlno, String)
            Else
                sNaSlno = ""
            End If

#End Region
#Region "SerialNo"
            Dim VMdtTblOPD As New DataTable

            ' sOpCode is read from the visit row under the old doctor and is passed with today's
            ' date, hospital and the new doctor to RegistrationDAL.GetSerialNo. If no row is
            ' found, sOpCode is never assigned and Nothing is passed.
            sSQL = "Select Vsc_Opdcode From Visitdetl Where Pt_No = ? And Vsc_Slno = ? And Do_Code = ?"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("Pt_No", If(PtNo, ""))
            cmd.Parameters.AddWithValue("Vsc_Slno", If(VisitNo, ""))
            cmd.Parameters.AddWithValue("Do_Code", If(CasualtyDoCode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                VMdtTblOPD.Load(dr)
            End Using
            If VMdtTblOPD.Rows.Count > 0 Then
                sOpCode = IIf(IsDBNull(VMdtTblOPD.Rows(0)("Vsc_Opdcode")), "", VMdtTblOPD.Rows(0)("Vsc_Opdcode"))
            End If

            Dim cDAL As New RegistrationDAL
            iSerial = cDAL.GetSerialNo(curdate, System.Web.HttpContext.Current.Session("HoCode"), sOpCode, sAfterDoDoCode)

#End Region
            ' The WHERE uses the old doctor code, so this update must run before anything else
            ' changes that code. iSerial is an Integer and is inserted into the SQL text, while
            ' the other values go through positional parameters: SET values first, then WHERE
            ' values.
            sSQL = "UPDATE visitdetl SET "
            sSQL += " DO_CODE=?,"
            sSQL += " CS_CODE=?,"
            sSQL += " VSN_TOKEN=?,"
            sSQL += " Vsn_Serialno = " & iSerial
            sSQL += " WHERE PT_NO=?"
            sSQL += " AND VSC_SLNO=?"
            sSQL += " AND DO_CODE=?"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("NEW_DO_CODE", If(sAfterDoDoCode, ""))
            cmd.Parameters.AddWithValue("CS_CODE", If(sSess, ""))
            cmd.Parameters.AddWithValue("VSN_TOKEN", If(vTok, ""))
            cmd.Parameters.AddWithValue("PT_NO", If(PtNo, ""))
            cmd.Parameters.AddWithValue("VSC_SLNO", If(VisitNo, ""))
            cmd.Parameters.AddWithValue("DO_CODE", If(CasualtyDoCode, ""))
            cmd.ExecuteNonQuery()

#Region "Visit Doctor"

            ' Checks whether the new doctor already has a VISIT_DOCTORS row for this visit. If
            ' that row is billed ('Y'), the exception rolls back the visitdetl update above. If
            ' the row exists unbilled, nothing changes here. Only when no row exists is the
            ' casualty doctor's row renamed to the new doctor.
            Dim VDdtTbl As New DataTable
            sSQL = " SELECT NVL (VSC_BILLSTATUS, 'N') vsc_billstatus "
            sSQL += "  FROM VISIT_DOCTORS "
            sSQL += " WHERE VSC_SLNOUNIQ = ? AND do_code = ? "
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("VSC_SLNOUNIQ", If(sSlnoUniq, ""))
            cmd.Parameters.AddWithValue("do_code", If(sAfterDoDoCode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                VDdtTbl.Load(dr)
            End Using
            If VDdtTbl.Rows.Count > 0 Then
                If VDdtTbl.Rows(0)("vsc_billstatus") = "Y" Then
                    Throw New Exception("Consolidate Bill already generated, Change doctor is not permitted")
                End If
            Else
                sSQL = "UPDATE VISIT_DOCTORS SET "
                sSQL += " DO_CODE=?"
                sSQL += " WHERE VSC_SLNOUNIQ=?"
                sSQL += " AND DO_CODE=?"
                cmd.CommandText = sSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("NEW_DO_CODE", If(sAfterDoDoCode, ""))
                cmd.Parameters.AddWithValue("VSC_SLNOUNIQ", If(sSlnoUniq, ""))
                cmd.Parameters.AddWithValue("DO_CODE", If(CasualtyDoCode, ""))
                cmd.ExecuteNonQuery()
            End If

#End Region
            ' Moves the nurse assessment for this visit to the new doctor. If no assessment
            ' exists, this affects zero rows and does not fail.
            sSQL = "UPDATE " & sClinicalUser & "Nurse_assessment SET"
            sSQL += "  DO_CODE=?"
            sSQL += "  WHERE PT_NO=?"
            sSQL += "  AND VSC_SLNO=?"
            sSQL += "  AND DO_CODE=?"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("NEW_DO_CODE", If(sAfterDoDoCode, ""))
            cmd.Parameters.AddWithValue("PT_NO", If(PtNo, ""))
            cmd.Parameters.AddWithValue("VSC_SLNO", If(VisitNo, ""))
            cmd.Parameters.AddWithValue("DO_CODE", If(CasualtyDoCode, ""))
            cmd.ExecuteNonQuery()


            ' nurse_invgst is keyed by assessment serial, so it can only be updated when an
            ' assessment row was found above.
            If sNaSlno <> "" Then
                sSQL = "UPDATE " & sClinicalUser & "nurse_invgst SET"
                sSQL += " DO_CODE=?"
                sSQL += " WHERE NA_SLNO=?"
                sSQL += " AND PT_NO=?"
                sSQL += " AND DO_CODE=?"
                cmd.CommandText = sSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("NEW_DO_CODE", If(sAfterDoDoCode, ""))
                cmd.Parameters.AddWithValue("NA_SLNO", If(sNaSlno, ""))
                cmd.Parameters.AddWithValue("PT_NO", If(PtNo, ""))
                cmd.Parameters.AddWithValue("DO_CODE", If(CasualtyDoCode, ""))
                cmd.ExecuteNonQuery()
            End If

#Region "Cur Do"
            Dim sCurDoDoCode As String
            ' Despite its name, sCurDoDoCode holds the new doctor's display name, with "Dr." when
            ' the doctor has no salutation. It is used only in the returned message.
            sSQL = " SELECT nvl(SALUTATION.SAC_ALIAS,'Dr.')||' '||DOCTOR.DOC_NAME as DocName"
            sSQL += "  FROM DOCTOR, SALUTATION "
            sSQL += " WHERE DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
            sSQL += " AND DO_CODE=?"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("DO_CODE", If(sAfterDoDoCode, ""))
            Dim objCurDo As Object = cmd.ExecuteScalar
            If IsDBNull(objCurDo) = False Then
                sCurDoDoCode = CType(objCurDo, String)
            Else
                sCurDoDoCode = ""
            End If
#End Region
            Dim sPtName As String
            ' Fetches the patient's display name for the success message; a missing patient gives
            ' "".
            sSQL = "   SELECT nvl(SALUTATION.SAC_ALIAS,'') || '  ' || PATIENT.ptc_ptname as PtName "
            sSQL += "  FROM PATIENT, SALUTATION  "
            sSQL += " WHERE PATIENT.SA_CODE = SALUTATION.SA_CODE(+)  "
            sSQL += " AND PT_NO=?"
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("PT_NO", If(PtNo, ""))
            Dim objPtname As Object = cmd.ExecuteScalar
            If IsDBNull(objPtname) = False Then
                sPtName = CType(objPtname, String)
            Else
                sPtName = ""
            End If

#Region "Audit"
            ' Writes one APPLOG row recording the before and after doctor codes for the patient.
            ' The user columns take Session("UserCode"), not the UserCode argument that was used
            ' to find the default doctor.
            sSQL = "INSERT  INTO APPLOG ("
            sSQL += " APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE, "
            sSQL += " APC_ACTION ,APC_AFTER ,PT_NO ,US_CODE ,APC_REASON ,CREATED_US_CODE ) "
            sSQL += " VALUES ( 'WE',SYSDATE ,?,SYSDATE,'EMERGENCY VISIT DOC CHANGE', "
            sSQL += " ?,'M',?, "
            sSQL += " ?,?,'',? ) "
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("APC_DOCNO", If(PtNo, ""))
            cmd.Parameters.AddWithValue("APC_BEFORE", "DOCODE " & CasualtyDoCode & " ")
            cmd.Parameters.AddWithValue("APC_AFTER", "DOCODE " & sAfterDoDoCode)
            cmd.Parameters.AddWithValue("PT_NO", If(PtNo, ""))
            cmd.Parameters.AddWithValue("US_CODE", If(CStr(HttpContext.Current.Session("UserCode")), ""))
            cmd.Parameters.AddWithValue("CREATED_US_CODE", If(CStr(HttpContext.Current.Session("UserCode")), ""))
            cmd.ExecuteNonQuery()
#End Region

            ' Commit comes only after every update and the audit insert, so a failure at any
            ' earlier step leaves no partial change.
            tn.Commit()
            cn.Close()
            ' Example return value: "True|Consultation doctor of <name>, <PtNo> changed to <doctor
            ' name>|<new DO_CODE>".
            Return "True|Consultation doctor of " & sPtName & ", " & PtNo & " changed to " & sCurDoDoCode & "|" & sAfterDoDoCode
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' tn is Nothing if the failure happened before BeginTransaction, for example on
            ' cn.Open, so the check avoids a second exception inside Catch.
            If tn IsNot Nothing Then tn.Rollback()
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns True when the patient has at least one visit with this doctor dated today. Because
    ''' Nothing converts to False for a Boolean, an error returns the same value as "no visit".
    ''' </summary>
    Public Function CheckIfPatientVisitForDoctorToday(ByVal PtNo As String, ByVal DoCode As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sSql = "SELECT vm.vsc_slno from visitmast vm,visitdetl vd "
            sSql += " where vm.vsc_slno=vd.vsc_slno"
            sSql = sSql & " and vm.pt_no=? "
            sSql = sSql & " and vd.do_code=?"
            ' trunc drops the time part of vsd_date, so a visit at any time today matches the date
            ' literal built from the server clock.
            sSql = sSql & " and trunc(vm.vsd_date)=to_date('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("pt_no", If(PtNo, ""))
            cmd.Parameters.AddWithValue("do_code", If(DoCode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct assessment/plan entries of one entry type for an admission, joined to
    ''' their descriptions and sorted by entry date. An empty table means no entries and Nothing
    ''' means failure.
    ''' </summary>
    Public Function GetAssesmentPlan(ByVal IpNo As String, ByVal EdnType As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            ' Must be set before the SQL is built, because both table names below are prefixed
            ' with it.
            sClinicalUser = objAppSettings.GetClinicalUser
            cn.ConnectionString = objAppSettings.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sSql = " SELECT distinct(ICC_DATA),ICD_ENTDATE, IPCOMPLAINTEXAM.EDN_SLNO,EDC_DESC"
            sSql += "  FROM " & sClinicalUser & "IPCOMPLAINTEXAM," & sClinicalUser & "EMR_DATAMAST "
            sSql += " WHERE IPCOMPLAINTEXAM.EDN_TYPE = ? AND IP_NO =? "
            sSql += "              AND IPCOMPLAINTEXAM.EDN_SLNO=EMR_DATAMAST.EDN_SLNO AND EMR_DATAMAST.EDN_TYPE=? "
            sSql += "  order  by ICD_ENTDATE "

            cmd.CommandText = sSql
            ' EdnType is bound twice because the SQL has two positional ? for it: one filters
            ' IPCOMPLAINTEXAM and the other filters EMR_DATAMAST.
            cmd.Parameters.AddWithValue("EDN_TYPE", If(EdnType, ""))
            cmd.Parameters.AddWithValue("IP_NO", If(IpNo, ""))
            cmd.Parameters.AddWithValue("DATAMAST_EDN_TYPE", If(EdnType, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
