' Provides the theatre module's read-only lookups against an Oracle database through OleDb: a
' patient's insurance and policy details, a scheme description, the theatre bookings on a given
' day, the resources assigned to a booking's surgery request, and the active non-doctor staff of
' the current hospital. Each method opens its own connection from AppSettings.GetConnectionString,
' binds positional "?" parameters in the order the placeholders appear in the SQL, and loads the
' reader into a new DataTable. On any exception each method logs the method name, message and
' request URL through AppSettings.SaveTextToFile and returns Nothing instead of rethrowing.
' Callers must therefore check for Nothing as well as for an empty table.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web
Partial Public Class TheaterDAL

    ''' <summary>
    ''' Returns at most the patsurance rows matching INS_SLNO and MHCode, with the insurer, policy
    ''' and TPA names resolved by scalar subqueries. A non-blank IPNo selects the inpatient
    ''' co-payment columns (IP_*); a blank IPNo selects the outpatient ones (OP_*). Either way the
    ''' caller gets the same column names, COPAYMENTPER and COPERBASEDON. A Nothing argument makes
    ''' Trim throw, which lands in the Catch and yields Nothing.
    ''' </summary>
    Public Function GetInsuranceDetails(ByVal INS_SLNO As String, ByVal MHCode As String, ByVal IPNo As String) As DataTable
        Dim _appsettings As New AppSettings

        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _DataTable As New DataTable
        Dim _Sql As String = ""
        Dim FFM_HO_TPALINK As String = ""
        Dim IsNewLogic As String = "N"
        Try
            ' AppSettings.Item returns Nothing when the "Multi" key is absent, which is why the
            ' next check falls back to "N"; the later test is a case-sensitive match on "Y".
            IsNewLogic = ConfigurationManager.AppSettings.Item("Multi")
            If IsNothing(IsNewLogic) Then
                IsNewLogic = "N"
            End If
            _oleDbConnection.ConnectionString = _appsettings.GetConnectionString
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            ' Reads the hospital's central-hospital flag first. When this flag or the "Multi"
            ' setting is "Y", the policy subquery below must also match on TPA code.
            _oleDbCommand.CommandText = "select HOC_CENTRALHOSPITAL from HOSPITAL WHERE HO_CODE=? "
            _oleDbCommand.Parameters.AddWithValue("?", MHCode.Trim)
            ' Convert.ToString turns both a missing row (Nothing) and a database null into "", so
            ' only an exact "Y" turns on the TPA match.
            FFM_HO_TPALINK = Convert.ToString(_oleDbCommand.ExecuteScalar)
            ' The same command object is reused for the main query, so the hospital parameter must
            ' be removed before the three parameters below are added.
            _oleDbCommand.Parameters.Clear()

            If IPNo.Trim.Length > 0 Then
                _Sql = "              SELECT PATINSURANCE.INS_POLICYNO,"
                _Sql = _Sql & "         (SELECT INSURANCEMASTER.INC_DESC"
                _Sql = _Sql & "            FROM INSURANCEMASTER"
                _Sql = _Sql & "           WHERE INSURANCEMASTER.IN_CODE = PATINSURANCE.IN_CODE)"
                _Sql = _Sql & "            insurance,"
                _Sql = _Sql & "         (SELECT POLICYMASTER.POC_NAME"
                _Sql = _Sql & "            FROM POLICYMASTER"
                _Sql = _Sql & "           WHERE POLICYMASTER.IN_CODE = PATINSURANCE.IN_CODE"
                _Sql = _Sql & "                 AND POLICYMASTER.PO_CODE = PATINSURANCE.PO_CODE "
                _Sql = _Sql & "    AND POLICYMASTER.MH_CODE=? "
                ' Adds the TPA condition only under the flag. Without it a policy code shared by
                ' several TPAs of the same insurer could make the scalar subquery return more than
                ' one row.
                If IsNewLogic = "Y" Or FFM_HO_TPALINK = "Y" Then
                    _Sql = _Sql & "    AND POLICYMASTER.tp_code=PATINSURANCE.tp_code "
                End If
                _Sql = _Sql & ")"

                _Sql = _Sql & "            policy,"
                _Sql = _Sql & "         (SELECT TPAMASTER.TPA_NAME"
                _Sql = _Sql & "            FROM TPAMASTER"
                _Sql = _Sql & "           WHERE TPAMASTER.TP_CODE = PATINSURANCE.TP_CODE)"
                ' Inpatient branch: a null co-payment percentage is reported as 0 and a null basis
                ' as 'N'.
                _Sql = _Sql & "            TPA,nvl(patinsurance.IP_COPAYMENTPER,0) COPAYMENTPER,nvl(patinsurance.IP_COPERBASEDON,'N') COPERBASEDON"
                _Sql = _Sql & "    FROM patinsurance"
                _Sql = _Sql & "   WHERE PATINSURANCE.INS_SLNO = ? AND PATINSURANCE.PTC_MHCODE = ?"
            Else
                _Sql = "              SELECT PATINSURANCE.INS_POLICYNO,"
                _Sql = _Sql & "         (SELECT INSURANCEMASTER.INC_DESC"
                _Sql = _Sql & "            FROM INSURANCEMASTER"
                _Sql = _Sql & "           WHERE INSURANCEMASTER.IN_CODE = PATINSURANCE.IN_CODE)"
                _Sql = _Sql & "            insurance,"
                _Sql = _Sql & "         (SELECT POLICYMASTER.POC_NAME"
                _Sql = _Sql & "            FROM POLICYMASTER"
                _Sql = _Sql & "           WHERE POLICYMASTER.IN_CODE = PATINSURANCE.IN_CODE"
                _Sql = _Sql & "                 AND POLICYMASTER.PO_CODE = PATINSURANCE.PO_CODE"
                _Sql = _Sql & "    AND POLICYMASTER.MH_CODE=? "
                If IsNewLogic = "Y" Or FFM_HO_TPALINK = "Y" Then
                    _Sql = _Sql & "    AND POLICYMASTER.tp_code=PATINSURANCE.tp_code "
                End If
                _Sql = _Sql & ")"

                _Sql = _Sql & "            policy,"
                _Sql = _Sql & "         (SELECT TPAMASTER.TPA_NAME"
                _Sql = _Sql & "            FROM TPAMASTER"
                _Sql = _Sql & "           WHERE TPAMASTER.TP_CODE = PATINSURANCE.TP_CODE)"
                ' Outpatient branch: the percentage is returned without an NVL default, so a null
                ' stays null; only the basis defaults to 'N'.
                _Sql = _Sql & "            TPA,patinsurance.OP_COPAYMENTPER COPAYMENTPER,nvl(patinsurance.OP_COPERBASEDON,'N') COPERBASEDON"
                _Sql = _Sql & "    FROM patinsurance"
                _Sql = _Sql & "   WHERE PATINSURANCE.INS_SLNO = ? AND PATINSURANCE.PTC_MHCODE = ?"
            End If
            _oleDbCommand.CommandText = _Sql
            ' OleDb binds by position, so these three values follow the placeholders in text
            ' order: POLICYMASTER.MH_CODE in the subquery, then INS_SLNO, then PTC_MHCODE. For
            ' MHCode " H1 " and INS_SLNO "5", the bound values are "H1", "5" and "H1".
            _oleDbCommand.Parameters.AddWithValue("?", MHCode.Trim)
            _oleDbCommand.Parameters.AddWithValue("?", INS_SLNO.Trim)
            _oleDbCommand.Parameters.AddWithValue("?", MHCode.Trim)
            Using _dbReader As OleDbDataReader = _oleDbCommand.ExecuteReader()
                _DataTable.Load(_dbReader)
            End Using
            _oleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so this path expects to run inside a
            ' web request.
            _appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close on an already closed connection has no effect, so the Finally block can close
            ' unconditionally after the success path has closed it too.
            _oleDbConnection.Close()
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
            _appsettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one scheme's description by code and returns it in column SCHEME_DESC. An unknown
    ''' code gives an empty table rather than Nothing.
    ''' </summary>
    Public Function GetSchemeDetails(ByVal sc_code As String) As DataTable
        Dim _appsettings As New AppSettings
        Dim _oleDbConnection As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Dim _DataTable As New DataTable
        Dim _Sql As String = ""
        Try
            _oleDbConnection.ConnectionString = _appsettings.GetConnectionString
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection
            _Sql = "  select schememast.SCC_DESC SCHEME_DESC from schememast where schememast.SC_CODE=? "
            _oleDbCommand.CommandText = _Sql
            _oleDbCommand.Parameters.AddWithValue("?", sc_code.Trim)
            Using _dbReader As OleDbDataReader = _oleDbCommand.ExecuteReader()
                _DataTable.Load(_dbReader)
            End Using
            _oleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbConnection.Close()
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
            _appsettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the non-cancelled primary theatre bookings of hospital sMhCode that touch the day
    ''' dCurDate, with patient, doctor and surgery names attached, sorted by TB_SLNO descending.
    ''' Unlike the other parameters, the date is written into the SQL text as a literal rather than
    ''' bound.
    ''' </summary>
    Public Function GetAppointmentDetails(ByVal dCurDate As DateTime, ByVal sOuCode As String, ByVal sMhCode As String) As DataTable
        Dim _DataTable As New DataTable
        Dim _appsettings As New AppSettings
        Dim _oleDbCommand As New OleDbCommand
        Dim _oleDbConnection As New OleDbConnection
        Dim _Sql As String = ""
        Try
            _oleDbConnection.ConnectionString = _appsettings.GetConnectionString
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            _Sql = "   SELECT TB_SLNO, "
            _Sql = _Sql & "         THEATBOOK.PT_NO, "
            _Sql = _Sql & "         TH_CODE, "
            _Sql = _Sql & "         THEATBOOK.SR_CODE, "
            _Sql = _Sql & "         THEATBOOK.DO_CODE, "
            _Sql = _Sql & "         THN_HOURS, "
            _Sql = _Sql & "         AN_CODE, "
            _Sql = _Sql & "         IC_CODE, "
            _Sql = _Sql & "         TH_REMARK, "
            _Sql = _Sql & "         TBD_DATE, "
            _Sql = _Sql & "         TBD_ENDDATE, "
            _Sql = _Sql & "         IP_NO, "
            _Sql = _Sql & "         BK_STATUS, "
            _Sql = _Sql & "         VSC_SLNOUNIQ, "
            _Sql = _Sql & "         OT_CODE, "
            _Sql = _Sql & "         TBC_STATUS, "

            'Start time and end time
            _Sql = _Sql & "          ROUND(TO_NUMBER (TO_CHAR (TBD_DATE, 'HH24')) "
            _Sql = _Sql & "         + TO_NUMBER (TO_CHAR (TBD_DATE, 'MI')) / 60,3) "
            _Sql = _Sql & "            STHOUR, "
            _Sql = _Sql & "          ROUND(TO_NUMBER (TO_CHAR (TBD_ENDDATE, 'HH24')) "
            _Sql = _Sql & "         + TO_NUMBER (TO_CHAR (TBD_ENDDATE, 'MI')) / 60,3) "
            _Sql = _Sql & "            ENDHOUR, "

            _Sql = _Sql & "         INITCAP (PATIENT.PTC_PTNAME) PTC_PTNAME, "
            _Sql = _Sql & "         INITCAP (SALUTATION.SAC_ALIAS) SAC_ALIAS, "
            _Sql = _Sql & "         INITCAP (DOCTOR.DOC_NAME) DOC_NAME, "

            'Patient name with salutation
            _Sql = _Sql & "         (REPLACE (INITCAP (SALUTATION.SAC_ALIAS), "
            _Sql = _Sql & "                   INITCAP (SALUTATION.SAC_ALIAS), "
            _Sql = _Sql & "                   RTRIM (INITCAP (SALUTATION.SAC_ALIAS), '.') || '.') "
            _Sql = _Sql & "          ||' '|| INITCAP (PATIENT.PTC_PTNAME)) "
            _Sql = _Sql & "            PTC_PTFULLNAME, "

            _Sql = _Sql & "         PATIENT.PTC_SEX, "
            ' Gender codes other than M, F, T and O fall through the CASE and give a null
            ' GenderDesc.
            _Sql = _Sql & "         (CASE "
            _Sql = _Sql & "             WHEN PATIENT.PTC_SEX = 'M' THEN 'Male' "
            _Sql = _Sql & "             WHEN PATIENT.PTC_SEX = 'F' THEN 'Female' "
            _Sql = _Sql & "             WHEN PATIENT.PTC_SEX = 'T' THEN 'Transgender' "
            _Sql = _Sql & "             WHEN PATIENT.PTC_SEX = 'O' THEN 'Others' "
            _Sql = _Sql & "          END) "
            _Sql = _Sql & "            GenderDesc, "

            _Sql = _Sql & "         INITCAP (SURMAST.SRC_DESC) SRC_DESC, "
            'TBC_EMERGENCY & TBC_RESAPPROVSTATUS fields
            _Sql = _Sql & "         PATIENT.PTN_YEARAGE,NVL(THEATBOOK.TBC_EMERGENCY,'N') TBC_EMERGENCY, "
            ' Surgerycnt counts the bookings whose TB_SLNOUQ points back to this booking's
            ' TB_SLNO. Bookings with no such rows get 0.
            _Sql = _Sql & "         NVL(TBC_RESAPPROVSTATUS,'N') TBC_RESAPPROVSTATUS ,PAT_TYPE,(select count(tb_slno) from THEATBOOK mast where mast.TB_SLNOUQ=THEATBOOK.TB_SLNO) Surgerycnt"
            _Sql = _Sql & "    FROM THEATBOOK, "
            _Sql = _Sql & "         PATIENT, "
            _Sql = _Sql & "         SALUTATION, "
            _Sql = _Sql & "         DOCTOR, "
            _Sql = _Sql & "         SURMAST "
            ' The (+) outer joins keep a booking even when its patient, salutation, doctor or
            ' surgery row is missing; the joined columns then come back null.
            _Sql = _Sql & "   WHERE     THEATBOOK.PT_NO = PATIENT.PT_NO(+) "
            _Sql = _Sql & "         AND PATIENT.SA_CODE = SALUTATION.SA_CODE(+) "
            _Sql = _Sql & "         AND THEATBOOK.DO_CODE = DOCTOR.DO_CODE(+) "
            _Sql = _Sql & "         AND THEATBOOK.SR_CODE = SURMAST.SR_CODE(+) "
            ' A booking qualifies when its start day or end day equals the date, or when the date
            ' lies between them. A booking from 22:00 on the 10th to 02:00 on the 11th therefore
            ' appears for both days. GetDateString must produce text in the same dd/MM/yyyy mask
            ' that TO_DATE parses.
            _Sql = _Sql & "  AND ( (TRUNC (THEATBOOK.TBD_DATE) = "
            _Sql = _Sql & "                   TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            _Sql = _Sql & "              OR TRUNC (THEATBOOK.TBD_ENDDATE) = "
            _Sql = _Sql & "                    TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy')) "
            _Sql = _Sql & "              OR (TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') >= "
            _Sql = _Sql & "                     TRUNC (THEATBOOK.TBD_DATE) "
            _Sql = _Sql & "                  AND TO_DATE ('" & New ClassDbFunctions().GetDateString(dCurDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') <= "
            _Sql = _Sql & "                         TRUNC (THEATBOOK.TBD_ENDDATE))) "
            ' A null TB_CANCEL counts as not cancelled and a null TBC_PRIMARY counts as primary,
            ' so rows missing those flags are still listed.
            _Sql = _Sql & "         AND THEATBOOK.TBC_MHCODE = ? AND NVL(TB_CANCEL,'N')='N' AND NVL(TBC_PRIMARY,'Y') ='Y' "
            _Sql = _Sql & "ORDER BY TB_SLNO DESC "
            _oleDbCommand.CommandText = _Sql
            ' A Nothing hospital code is bound as an empty string. Oracle treats that as null, so
            ' the equality matches no rows and the result is an empty table.
            _oleDbCommand.Parameters.AddWithValue("?", If(sMhCode, ""))
            Using _dbReader As OleDbDataReader = _oleDbCommand.ExecuteReader()
                _DataTable.Load(_dbReader)
            End Using

            Return _DataTable
        Catch ex As Exception
            _appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the doctors and other resources attached to the surgery request behind one theatre
    ''' booking, with their speciality, order and type. Two constant zero columns, Saved and
    ''' Removed, are included in the result.
    ''' </summary>
    Public Function GetResourceAssignFromSurgeryRequestByTb_Slno(Optional ByVal TheatBookingSlNo As String = "") As DataTable
        Dim _DataTable As New DataTable
        Dim _appsettings As New AppSettings
        Dim _oleDbCommand As New OleDbCommand
        Dim _oleDbConnection As New OleDbConnection
        Dim _Sql As String = ""
        Try
            _oleDbConnection.ConnectionString = _appsettings.GetConnectionString
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            _Sql = ""
            _Sql = "  SELECT TB_SLNO,PATSURREQRESOURCEDETL.DO_CODE,(CASE  "
            ' Prefixes the doctor's name with the salutation, using "Dr." when the doctor has
            ' none. When no doctor row joined, the result is the empty string, which Oracle
            ' returns as null.
            _Sql = _Sql & " WHEN DOCTOR.DOC_NAME IS NOT NULL THEN INITCAP (NVL (SALUTATION.SAC_ALIAS, 'Dr.'))|| ' '|| DOCTOR.DOC_NAME ELSE '' END)  "
            _Sql = _Sql & " DOC_NAME,INITCAP (SPECIALITY.SPC_DESC) SPECIALITY, "
            _Sql = _Sql & " PATSURREQRESOURCEDETL.SRN_ORDER Priority,PATSURREQRESOURCEDETL.SRC_TYPE TBC_TYPE  ,0 Saved,0 Removed,PATSURREQRESOURCEDETL.SRC_RESOURCETYPE ResourcePriority "
            _Sql = _Sql & " FROM PATSURREQRESOURCEDETL,THEATBOOK, DOCTOR, SPECIALITY, SALUTATION "
            _Sql = _Sql & " WHERE PATSURREQRESOURCEDETL.DO_CODE = DOCTOR.DO_CODE(+)  "
            ' Because of this outer join, a booking with no resource rows still returns one row,
            ' with null doctor and resource columns.
            _Sql = _Sql & "  AND THEATBOOK.SR_SLNO = PATSURREQRESOURCEDETL.SR_SLNO(+)  "
            _Sql = _Sql & " AND DOCTOR.SP_CODE = SPECIALITY.SP_CODE(+)  "
            _Sql = _Sql & " AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+)  "
            _Sql = _Sql & " AND THEATBOOK.TB_SLNO = ?  "


            _oleDbCommand.CommandText = _Sql
            ' An omitted or Nothing booking number binds as "", which matches no TB_SLNO and
            ' returns an empty table.
            _oleDbCommand.Parameters.AddWithValue("?", If(TheatBookingSlNo, ""))

            Using _dbReader As OleDbDataReader = _oleDbCommand.ExecuteReader()
                _DataTable.Load(_dbReader)

            End Using

            Return _DataTable
        Catch ex As Exception
            _appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active users of the session's hospital who are not linked to a doctor and belong to a
    ''' non-zero group. The result excludes the IDs in SelStaffID and keeps only usernames
    ''' containing SearchVal, ignoring case. The session's "HoCode" is used as the hospital.
    ''' </summary>
    Public Function GetOtherStaffs(Optional ByVal SearchVal As String = "", Optional ByVal SelStaffID As String = "") As DataTable
        Dim _DataTable As New DataTable
        Dim _appsettings As New AppSettings
        Dim _oleDbCommand As New OleDbCommand
        Dim _oleDbConnection As New OleDbConnection
        Dim _Sql As String = ""
        Try
            _oleDbConnection.ConnectionString = _appsettings.GetConnectionString
            _oleDbConnection.Open()
            _oleDbCommand.Connection = _oleDbConnection

            _Sql = "  SELECT INITCAP (USERS.USC_NAME) USERNAME,  "
            _Sql = _Sql & " INITCAP(SALUTATION.SAC_ALIAS) ||' '||INITCAP(USERS.USC_REALNAME) REALNAME, "
            _Sql = _Sql & " USERS.US_CODE "
            _Sql = _Sql & " FROM USERS, SALUTATION,USERCLINICS "
            ' A null status counts as 'N', so only users explicitly marked 'Y' are returned.
            _Sql = _Sql & " WHERE     NVL(USC_STATUS,'N') = 'Y' "
            _Sql = _Sql & " AND DO_CODE IS NULL AND USERS.US_CODE=USERCLINICS.US_CODE "
            _Sql = _Sql & " AND USERCLINICS.MH_CODE=? "
            _Sql = _Sql & " AND USERS.SA_CODE = SALUTATION.SA_CODE(+) "
            _Sql = _Sql & " AND NVL(USERCLINICS.GRP_KEY,0)<>0 "

            ' SelStaffID is a list joined by the three-character separator ',' without outer
            ' quotes. For example, "U1','U2','U3" splits into U1, U2 and U3, and the loop then
            ' builds "?,?,?". Empty pieces are dropped, so "" or Nothing gives no IDs.
            Dim _staffIds As String() = If(SelStaffID, "").Split(New String() {"','"}, StringSplitOptions.RemoveEmptyEntries)
            Dim _staffPlaceholders As String = ""
            For _i As Integer = 0 To _staffIds.Length - 1
                If _i > 0 Then
                    _staffPlaceholders = _staffPlaceholders & ","
                End If
                _staffPlaceholders = _staffPlaceholders & "?"
            Next
            ' The number of placeholders must equal _staffIds.Length, and the parameters below are
            ' added in the same order. With no ID the filter is left out, as NOT IN with an empty
            ' ID (bound as NULL) would exclude every row.
            If _staffIds.Length > 0 Then
                _Sql = _Sql & " AND USERS.US_CODE NOT IN (" & _staffPlaceholders & ") "
            End If
            ' Concatenating the bound value inside the wildcards keeps the search text a
            ' parameter. An empty SearchVal gives '%%', which matches every non-null username.
            _Sql = _Sql & " AND UPPER (USERS.USC_NAME) LIKE '%' || ? || '%' "
            _Sql = _Sql & "ORDER BY USC_NAME ASC "
            _oleDbCommand.CommandText = _Sql
            ' Parameters follow the placeholder order: hospital code first, then each excluded ID,
            ' then the search text last. A missing session value binds as "", which matches no
            ' clinic.
            _oleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session.Item("HoCode")), ""))
            For Each _staffId As String In _staffIds
                _oleDbCommand.Parameters.AddWithValue("?", _staffId)
            Next
            ' Upper-casing here matches the UPPER applied to USC_NAME. Passing Nothing explicitly
            ' instead of the default makes ToUpper throw, so the method logs the error and returns
            ' Nothing.
            _oleDbCommand.Parameters.AddWithValue("?", SearchVal.ToUpper)

            Using _dbReader As OleDbDataReader = _oleDbCommand.ExecuteReader()
                _DataTable.Load(_dbReader)

            End Using

            Return _DataTable
        Catch ex As Exception
            _appsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try
    End Function

End Class
