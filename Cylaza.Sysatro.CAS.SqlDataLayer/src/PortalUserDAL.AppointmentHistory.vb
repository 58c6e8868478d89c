' Reads portal users, appointment bookings and a schedule's slot length from an Oracle database
' over OLE DB. Each method opens its own connection from AppSettings.GetConnectionString, builds
' its SQL text, runs it once, and returns the result as a DataTable or an integer. On any
' exception the catch block writes the message, the method name and the current request URL
' through AppSettings.SaveTextToFile, then returns Nothing, which is 0 for the integer lookup, so
' callers must check for it. The Finally block disposes the command and connection on both paths,
' because the explicit Close inside Try is skipped when an error is thrown.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Get All User Data
    ''' </summary>
    ''' <returns> DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetAllPortalUsers() As DataTable
        ' Returns the PORTALUSER rows whose PUN_ACTIVE equals 1. SELECT * means the DataTable
        ' columns follow the table definition, so a schema change changes what callers see. On
        ' failure the result is Nothing, not an empty table.
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objDALCommand As New OleDbCommand
        Dim tableUsers As New DataTable
        Dim drUsers As DataTable
        Dim strSQL As String = ""

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            ' The connection must be open before ExecuteReader runs on the command bound to it
            ' below.
            objConnection.Open()
            objDALCommand.Connection = objConnection
            strSQL = " SELECT *  "
            ' PUN_ACTIVE=1 leaves out users with any other value, including null.
            strSQL &= "  FROM PORTALUSER WHERE PUN_ACTIVE=1 "
            objDALCommand.CommandText = strSQL

            ' DataTable.Load reads the reader to its end and builds columns from the reader's
            ' schema. The Using block closes the reader before the connection is closed on the
            ' next line.
            Using DRPortalUsers As OleDbDataReader = objDALCommand.ExecuteReader()
                tableUsers.Load(DRPortalUsers)
            End Using
            objConnection.Close()

            ' drUsers refers to the loaded table and is the value returned. The Catch sets it to
            ' Nothing instead.
            drUsers = tableUsers
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so this logging relies on a
            ' current web request being present.
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            drUsers = Nothing
        Finally
            objDALCommand.Dispose()
            objConnection.Dispose()
        End Try
        Return drUsers
    End Function

    ''' <summary>
    ''' Loads booking rows from advbookblck and renames the columns to ApBk_* aliases that callers
    ''' read by name. An empty PunCode returns every booking. A non-empty one keeps only the
    ''' patients linked to that portal user in PORTALPATIENTS. A null PunCode fails on .Length, is
    ''' logged, and gives Nothing.
    ''' </summary>
    Public Function GetAppointmentDt(ByVal PunCode As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objDALCommand As New OleDbCommand
        Dim listly As New List(Of UserGroupDto)
        Dim dtPuAppAll As New DataTable

        Dim strSQL As String = ""

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objDALCommand.Connection = objConnection
            strSQL = " SELECT "
            ' ApBk_CAppDate holds the booking date as dd/MM/yyyy text, alongside the raw date in
            ' ApBk_AppDate.
            strSQL &= "BK_SLNO ApBk_SLNO,LH_CODE ApBk_LocalHospitalCode,DO_CODE ApBk_DoctorCode,PTD_DATE ApBk_AppDate,to_char(PTD_DATE,'dd/MM/yyyy') ApBk_CAppDate,"
            strSQL &= "DON_TOKEN ApBk_AppToken, CS_CODE ApBk_SessionCode, PT_NO ApBk_PtNo, PTD_DATETIME ApBk_AppFrom, PTD_TODATETIME ApBk_AppTo, "
            ' The start and end times become HHMM integers for numeric comparison, e.g. 14:30
            ' becomes 1430 and 09:05 becomes 905.
            strSQL &= " TO_NUMBER(TO_CHAR(PTD_DATETIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(PTD_TODATETIME,'HH24MI')) ApBk_AppNTo,"
            strSQL &= "MH_CODE ApBk_AppHospitalCode, SA_CODE ApBk_PtSalutationCode, PTC_NAME ApBk_PtName,PTC_ADD1 ApBk_PtAddress,PTC_EMAIL ApBk_PtEmail, "
            strSQL &= "PTC_MOBILE ApBk_PtMobile,PTC_CONTACT ApBk_PtPhone, PTC_REMARKS ApBk_AppRemarks,"
            ' The nvl calls turn null flags into 'N'. The created-on value falls back to
            ' DOD_EDDATE when ADD_DATE is null.
            strSQL &= "nvl(ADD_DATE,DOD_EDDATE) ApBk_AppCreatedOn,US_CODE ApBk_AppUserCode,nvl(PTC_STANDBY,'N') ApBk_AppStandBy,nvl(PTC_CONFIRM,'N') ApBk_AppConfirm, nvl(ADC_CANCEL,'N') ApBk_AppCancel, "
            strSQL &= "ADV_CANCELREMARK ApBk_AppCancelRemark,nvl(PTC_MARK,'N') ApBk_AppArrivalMark, ADV_FROM ApBk_AppFromModule, ADV_EDDATE EditDate, OPDC_CODE,ADC_LOPHONE "
            strSQL &= "from advbookblck "

            ' The filter is added only for a non-empty code. OLE DB binds ? markers by position
            ' and ignores the name given, so this single AddWithValue must stay matched to the one
            ' ? in the text. The value is trimmed, but the length test runs on the untrimmed
            ' string.
            If PunCode.Length > 0 Then
                strSQL = strSQL & " where PT_NO IN(SELECT PT_NO FROM PORTALPATIENTS WHERE PUN_SLNO=?)"
                objDALCommand.Parameters.AddWithValue("?", PunCode.Trim)
            End If


            ' Sorting by date, then start time, then the standby flag places 'N' rows before 'Y'
            ' rows within the same slot.
            strSQL &= " order by PTD_DATE ,PTD_DATETIME,nvl(PTC_STANDBY,'N')"
            objDALCommand.CommandText = strSQL

            Using DRPortalUsers As OleDbDataReader = objDALCommand.ExecuteReader()
                dtPuAppAll.Load(DRPortalUsers)
            End Using
            objConnection.Close()
            ' Assigning to the function name sets the return value. The Catch replaces it with
            ' Nothing.
            GetAppointmentDt = dtPuAppAll
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetAppointmentDt = Nothing
        Finally
            objDALCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds one of three queries over ADVBOOKBLCK, chosen by Ptno. "All" covers every active
    ''' patient of portal user Punslno. A value containing M whose length is not 10 selects one
    ''' family member by serial number. Any other value selects a single patient number. Rows start
    ''' at FromDate, or at today when FutureApp is True. The branches return different column sets:
    ''' only "All" adds SLNO and a newest-first order, and only "All" and the member branch include
    ''' Clinic.
    ''' </summary>
    Public Function GetAppointmentHistory(ToDate As DateTime, nBackDays As Integer, Punslno As Long, Optional ByVal Ptno As String = "All", Optional ByVal FutureApp As Boolean = False) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objDALCommand As New OleDbCommand
        Dim listly As New List(Of UserGroupDto)
        Dim dtPuAppAll As New DataTable

        Dim strSQL As String = ""
        Dim FromDate As System.DateTime
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            ' FromDate is read only by the non-future date filters, so it is computed only when
            ' FutureApp is False. For example, nBackDays 30 sets it 30 days before ToDate, and a
            ' negative nBackDays moves it after ToDate.
            If Not FutureApp = True Then
                FromDate = ToDate.AddDays(-1 * nBackDays)
            End If
            objDALCommand.Connection = objConnection
            ' The branch is chosen by an exact, case-sensitive comparison with "All", which is
            ' also the parameter's default.
            If Ptno = "All" Then
                ' The outer query numbers the merged rows 1, 2, 3 and so on from the latest
                ' appointment down. It formats date text and 12-hour time text, adds the clinic
                ' name from multihospital, and turns STATUS into 'Rescheduled' when the cancel
                ' remark equals 'Cancelled Against Move'.
                strSQL = "   SELECT ROW_NUMBER () OVER (ORDER BY PTD_DATETIME DESC) SLNO, "
                strSQL &= "         PTD_DATETIME PTD_DATETIME, "
                strSQL &= "       TO_CHAR (PTD_DATETIME,'dd/MM/yyyy') APPDATE,"
                strSQL &= "      TO_CHAR (PTD_DATETIME,'hh:mi AM') APPTIME,"
                strSQL &= "         INITCAP (DOC_NAME) DOC_NAME, "
                strSQL &= "         CASE "
                strSQL &= "         WHEN ADV_CANCELREMARK='Cancelled Against Move' THEN "
                strSQL &= "           'Rescheduled' "
                strSQL &= "         ELSE "
                strSQL &= "           STATUS "
                strSQL &= "         END"
                strSQL &= "         STATUS, "
                strSQL &= "         PTC_REMARKS, "
                strSQL &= "         VAL, "
                strSQL &= "         APPSTATUS, "
                strSQL &= "         PT_NO, "
                strSQL &= "         PATIENTNAME, "
                strSQL &= "         TOKEN, "
                strSQL &= "         SESSIONNAME, "
                strSQL &= "         SESSIONCODE, "
                strSQL &= "         DO_CODE, "
                strSQL &= "         MH_CODE, "
                strSQL &= "         BK_SLNO, "
                strSQL &= "         LH_CODE,RPC_SLNO,(select initcap(mhc_desc) from multihospital where multihospital.mh_code=App.MH_CODE) Clinic "
                strSQL &= "    FROM (SELECT ADVBOOKBLCK.PTD_DATE, "
                ' PTD_DATETIME is rebuilt from the calendar day of PTD_DATE and the hour and
                ' minute of PTD_DATETIME, with seconds set to 00. For example, a stored time of
                ' 09:45:37 becomes 09:45:00 on the booking day.
                strSQL &= "                 TO_DATE ( "
                strSQL &= "                       TO_CHAR (ADVBOOKBLCK.PTD_DATE, 'dd/MM/yyyy') "
                strSQL &= "                    || ' ' "
                strSQL &= "                    || TO_CHAR (PTD_DATETIME, 'hh24:mi') "
                strSQL &= "                    || ':00', "
                strSQL &= "                    'dd/MM/yyyy hh24:mi:ss') "
                strSQL &= "                    PTD_DATETIME, "
                strSQL &= "                 DOC_NAME, "
                ' STATUS is decided in order. Arrival mark 'Y' gives Visited; otherwise cancel
                ' flag 'Y' gives Cancelled. Otherwise SIGN of the day difference decides: -1, a
                ' booking day before today, gives Not Visited, while 0 or 1, today or later, gives
                ' Pending.
                strSQL &= "                 DECODE ( "
                strSQL &= "                    PTC_MARK, "
                strSQL &= "                    'Y', 'Visited', "
                strSQL &= "                    DECODE ( "
                strSQL &= "                       ADC_CANCEL, "
                strSQL &= "                       'Y', 'Cancelled', "
                strSQL &= "                       DECODE ( "
                strSQL &= "                          SIGN (TRUNC (ADVBOOKBLCK.PTD_DATE) - TRUNC (SYSDATE)), "
                strSQL &= "                          -1, 'Not Visited', "
                strSQL &= "                          'Pending'))) "
                strSQL &= "                    STATUS, "
                strSQL &= "                 PTC_REMARKS,ADV_CANCELREMARK, "
                ' VAL is 1 only when PTC_MARK is 'Y' or ADC_CANCEL is 'Y'. Any other combination
                ' gives 0.
                strSQL &= "                 DECODE (PTC_MARK, 'Y', 1, DECODE (ADC_CANCEL, 'Y', 1, 0)) VAL, "
                ' APPSTATUS is 'R' while the booking's end time is still after the database clock,
                ' and 'O' once it has passed.
                strSQL &= "                 CASE WHEN PTD_TODATETIME > SYSDATE THEN 'R' ELSE 'O' END "
                strSQL &= "                    AS APPSTATUS, "
                strSQL &= "                 ADVBOOKBLCK.PT_NO, "
                ' PATIENTNAME takes the salutation alias from the booking's salutation, or else
                ' the patient's, and strips its dots. It then appends '. ' and the registered
                ' name, falling back to the name typed on the booking, and INITCAP capitalises
                ' each word. For example, 'MR.' and 'TEST NAME' give 'Mr. Test Name'.
                strSQL &= "   INITCAP ( REPLACE (NVL (C.SAC_ALIAS, D.SAC_ALIAS), '.', '')  || '. ' || NVL (PATIENT.PTC_PTNAME, ADVBOOKBLCK.PTC_NAME)) PATIENTNAME,"
                strSQL &= "                 DON_TOKEN TOKEN, "
                strSQL &= "                 (SELECT CSESSION.CSC_DESC "
                strSQL &= "                    FROM CSESSION "
                strSQL &= "                   WHERE CSESSION.CS_CODE = ADVBOOKBLCK.CS_CODE) "
                strSQL &= "                    SESSIONNAME, "
                strSQL &= "                 CS_CODE SESSIONCODE, "
                strSQL &= "                 ADVBOOKBLCK.DO_CODE, "
                strSQL &= "                 ADVBOOKBLCK.MH_CODE, "
                strSQL &= "                 BK_SLNO, "
                strSQL &= "                 ADVBOOKBLCK.LH_CODE,NVL(ADVBOOKBLCK.RPC_SLNO,'N') RPC_SLNO "
                ' This half outer-joins DOCTOR and PATIENT, so bookings with no doctor or no
                ' registered patient row still appear. The plain join to salutation C drops
                ' bookings whose SA_CODE has no match.
                strSQL &= "            FROM ADVBOOKBLCK, DOCTOR, PATIENT ,  SALUTATION C, SALUTATION D"
                strSQL &= "           WHERE  DOCTOR.DO_CODE(+) = ADVBOOKBLCK.DO_CODE   "
                strSQL &= "       AND ADVBOOKBLCK.SA_CODE=C.SA_CODE AND PATIENT.SA_CODE = D.SA_CODE(+)"
                strSQL &= "                 AND ADVBOOKBLCK.PT_NO = PATIENT.PT_NO(+) "

                ' Each date filter ends with AND because the patient filter is appended directly
                ' after it.
                If FutureApp = True Then
                    strSQL &= "                 AND ADVBOOKBLCK.PTD_DATE >= TRUNC (SYSDATE) AND "
                Else
                    strSQL &= "                 AND ADVBOOKBLCK.PTD_DATE >= To_Date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') AND "
                End If
                If Ptno <> "All" Then
                    strSQL = strSQL & "   ADVBOOKBLCK.PT_NO = ?"
                    objDALCommand.Parameters.AddWithValue("?", Ptno.Trim)
                Else
                    ' The patients are those linked to Punslno in PORTALPATIENTS whose PPN_ACTIVE
                    ' is 1 or null.
                    strSQL &= "                  ADVBOOKBLCK.PT_NO IN (SELECT PT_NO "
                    strSQL &= "                                             FROM PORTALPATIENTS "
                    strSQL &= "                                            WHERE PUN_SLNO = " & Punslno & " AND  NVL(PPN_ACTIVE,1) = 1) "
                End If
                ' UNION ALL appends the second set without removing rows that also matched the
                ' first. The second set finds bookings made under the portal user itself, matched
                ' by PUN_SLNO and an active member serial number rather than by patient number.
                strSQL &= "          UNION ALL "
                strSQL &= "          (SELECT ADVBOOKBLCK.PTD_DATE, "
                strSQL &= "                  TO_DATE ( "
                strSQL &= "                        TO_CHAR (ADVBOOKBLCK.PTD_DATE, 'dd/MM/yyyy') "
                strSQL &= "                     || ' ' "
                strSQL &= "                     || TO_CHAR (PTD_DATETIME, 'hh24:mi') "
                strSQL &= "                     || ':00', "
                strSQL &= "                     'dd/MM/yyyy hh24:mi:ss') "
                strSQL &= "                     PTD_DATETIME, "
                strSQL &= "                  DOC_NAME, "
                strSQL &= "                  DECODE ( "
                strSQL &= "                     PTC_MARK, "
                strSQL &= "                     'Y', 'Visited', "
                strSQL &= "                     DECODE ( "
                strSQL &= "                        ADC_CANCEL, "
                strSQL &= "                        'Y', 'Cancelled', "
                strSQL &= "                        DECODE ( "
                strSQL &= "                           SIGN ( "
                strSQL &= "                              TRUNC (ADVBOOKBLCK.PTD_DATE) - TRUNC (SYSDATE)), "
                strSQL &= "                           -1, 'Not Visited', "
                strSQL &= "                           'Pending'))) "
                strSQL &= "                     STATUS, "
                strSQL &= "                  PTC_REMARKS,ADV_CANCELREMARK, "
                strSQL &= "                  DECODE (PTC_MARK, 'Y', 1, DECODE (ADC_CANCEL, 'Y', 1, 0)) VAL, "
                strSQL &= "                  CASE WHEN PTD_TODATETIME > SYSDATE THEN 'R' ELSE 'O' END "
                strSQL &= "                     AS APPSTATUS, "
                strSQL &= "                  ADVBOOKBLCK.PT_NO, "
                strSQL &= "   INITCAP ( REPLACE (NVL (C.SAC_ALIAS, D.SAC_ALIAS), '.', '')  || '. ' || NVL (PATIENT.PTC_PTNAME, ADVBOOKBLCK.PTC_NAME)) PATIENTNAME,"
                strSQL &= "                  DON_TOKEN TOKEN, "
                strSQL &= "                  (SELECT CSESSION.CSC_DESC "
                strSQL &= "                     FROM CSESSION "
                strSQL &= "                    WHERE CSESSION.CS_CODE = ADVBOOKBLCK.CS_CODE) "
                strSQL &= "                     SESSIONNAME, "
                strSQL &= "                  CS_CODE SESSIONCODE, "
                strSQL &= "                  ADVBOOKBLCK.DO_CODE, "
                strSQL &= "                  ADVBOOKBLCK.MH_CODE, "
                strSQL &= "                  BK_SLNO, "
                strSQL &= "                  ADVBOOKBLCK.LH_CODE,NVL(ADVBOOKBLCK.RPC_SLNO,'N') RPC_SLNO "
                strSQL &= "             FROM ADVBOOKBLCK, DOCTOR, PATIENT , SALUTATION C,SALUTATION D"
                ' Unlike the first half, DOCTOR is joined without (+), so these rows need a
                ' matching doctor.
                strSQL &= "            WHERE     DOCTOR.DO_CODE = ADVBOOKBLCK.DO_CODE "
                strSQL &= "                  AND ADVBOOKBLCK.PT_NO = PATIENT.PT_NO(+) "
                If FutureApp = True Then
                    strSQL &= "                 AND ADVBOOKBLCK.PTD_DATE >= TRUNC (SYSDATE) "
                Else
                    strSQL &= "                 AND ADVBOOKBLCK.PTD_DATE >= To_Date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')  "

                End If
                ' Punslno is written into the text as its decimal digits.
                strSQL &= "                  AND ADVBOOKBLCK.PUN_SLNO = " & Punslno & ""
                strSQL &= "     AND ADVBOOKBLCK.SA_CODE=C.SA_CODE AND PATIENT.SA_CODE = D.SA_CODE(+)"
                strSQL &= "                  AND ADVBOOKBLCK.PPN_MEMBERSLNO IN "
                strSQL &= "                         (SELECT PORTALPATIENTS.PPN_MEMBERSLNO "
                strSQL &= "                            FROM PORTALPATIENTS "
                strSQL &= "                           WHERE PUN_SLNO = " & Punslno & " AND NVL(PPN_ACTIVE,1) = 1) "
                ' The closing brackets end the second SELECT and the inline view aliased App,
                ' which the outer query reads from.
                strSQL &= " )) App "
                strSQL &= "ORDER BY PTD_DATETIME DESC "


            ElseIf Ptno.Length <> 10 AndAlso Ptno.IndexOf("M") > -1 Then
                Dim removefirstchar = Ptno.TrimStart("M"c)

                ' strSQL is still empty here, so appending builds the statement from the start.
                ' This branch has no outer query, so it has no SLNO column and no ORDER BY.
                strSQL &= "          SELECT ADVBOOKBLCK.PTD_DATE, "
                strSQL &= "                  TO_DATE ( "
                strSQL &= "                        TO_CHAR (ADVBOOKBLCK.PTD_DATE, 'dd/MM/yyyy') "
                strSQL &= "                     || ' ' "
                strSQL &= "                     || TO_CHAR (PTD_DATETIME, 'hh24:mi') "
                strSQL &= "                     || ':00', "
                strSQL &= "                     'dd/MM/yyyy hh24:mi:ss') "
                strSQL &= "                     PTD_DATETIME, "
                strSQL &= "       TO_CHAR (PTD_DATETIME,'dd/MM/yyyy') APPDATE,"
                strSQL &= "      TO_CHAR (PTD_DATETIME,'hh:mi AM') APPTIME,"
                strSQL &= "                  DOC_NAME, "
                ' The 'Rescheduled' override is applied inline here because there is no outer
                ' query to apply it.
                strSQL &= "       CASE  WHEN ADV_CANCELREMARK='Cancelled Against Move' THEN "
                strSQL &= "           'Rescheduled' "
                strSQL &= "         ELSE "
                strSQL &= "                  DECODE ( "
                strSQL &= "                     PTC_MARK, "
                strSQL &= "                     'Y', 'Visited', "
                strSQL &= "                     DECODE ( "
                strSQL &= "                        ADC_CANCEL, "
                strSQL &= "                        'Y', 'Cancelled', "
                strSQL &= "                        DECODE ( "
                strSQL &= "                           SIGN ( "
                strSQL &= "                              TRUNC (ADVBOOKBLCK.PTD_DATE) - TRUNC (SYSDATE)), "
                strSQL &= "                           -1, 'Not Visited', "
                strSQL &= "                           'Pending'))) "
                strSQL &= "         END"
                strSQL &= "                     STATUS, "
                strSQL &= "                  PTC_REMARKS,ADV_CANCELREMARK, "
                strSQL &= "                  DECODE (PTC_MARK, 'Y', 1, DECODE (ADC_CANCEL, 'Y', 1, 0)) VAL, "
                strSQL &= "                  CASE WHEN PTD_TODATETIME > SYSDATE THEN 'R' ELSE 'O' END "
                strSQL &= "                     AS APPSTATUS, "
                strSQL &= "                  ADVBOOKBLCK.PT_NO, "
                strSQL &= "   INITCAP ( REPLACE (NVL (C.SAC_ALIAS, D.SAC_ALIAS), '.', '')  || '. ' || NVL (PATIENT.PTC_PTNAME, ADVBOOKBLCK.PTC_NAME)) PATIENTNAME,"
                strSQL &= "                  DON_TOKEN TOKEN, "
                strSQL &= "                  (SELECT CSESSION.CSC_DESC "
                strSQL &= "                     FROM CSESSION "
                strSQL &= "                    WHERE CSESSION.CS_CODE = ADVBOOKBLCK.CS_CODE) "
                strSQL &= "                     SESSIONNAME, "
                strSQL &= "                  CS_CODE SESSIONCODE, "
                strSQL &= "                  ADVBOOKBLCK.DO_CODE, "
                strSQL &= "                  ADVBOOKBLCK.MH_CODE, "
                strSQL &= "                  BK_SLNO, "
                ' Clinic is looked up from multihospital by the booking's own MH_CODE.
                strSQL &= "                  ADVBOOKBLCK.LH_CODE,NVL(ADVBOOKBLCK.RPC_SLNO,'N') RPC_SLNO ,(select initcap(mhc_desc) from multihospital where multihospital.mh_code=ADVBOOKBLCK.MH_CODE) Clinic "
                strSQL &= "             FROM ADVBOOKBLCK, DOCTOR, PATIENT, SALUTATION C, SALUTATION D"
                strSQL &= "            WHERE     DOCTOR.DO_CODE = ADVBOOKBLCK.DO_CODE "
                strSQL &= "                  AND ADVBOOKBLCK.PT_NO = PATIENT.PT_NO(+) "
                If FutureApp = True Then
                    strSQL &= "                 AND ADVBOOKBLCK.PTD_DATE >= TRUNC (SYSDATE) "
                Else
                    strSQL &= "                 AND ADVBOOKBLCK.PTD_DATE >= To_Date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')  "
                End If
                ' Rows are limited to bookings made under Punslno for that one member, within the
                ' date filter above.
                strSQL &= "                  AND ADVBOOKBLCK.PUN_SLNO = " & Punslno & ""
                strSQL &= "     AND ADVBOOKBLCK.SA_CODE=C.SA_CODE AND PATIENT.SA_CODE = D.SA_CODE(+)"
                strSQL &= "                  AND ADVBOOKBLCK.PPN_MEMBERSLNO =" & CInt(removefirstchar) & " "

            Else

                ' Any other Ptno is taken as a single patient number. strSQL is reassigned, and
                ' the query carries the inline date and time text but no Clinic.
                strSQL = "    SELECT ADVBOOKBLCK.PTD_DATE, "
                strSQL &= "                 TO_DATE ( "
                strSQL &= "                       TO_CHAR (ADVBOOKBLCK.PTD_DATE, 'dd/MM/yyyy') "
                strSQL &= "                    || ' ' "
                strSQL &= "                    || TO_CHAR (PTD_DATETIME, 'hh24:mi') "
                strSQL &= "                    || ':00', "
                strSQL &= "                    'dd/MM/yyyy hh24:mi:ss') "
                strSQL &= "                    PTD_DATETIME, "
                strSQL &= "       TO_CHAR (PTD_DATETIME,'dd/MM/yyyy') APPDATE,"
                strSQL &= "      TO_CHAR (PTD_DATETIME,'hh:mi AM') APPTIME,"
                strSQL &= "                 DOC_NAME, "
                strSQL &= "      CASE   WHEN ADV_CANCELREMARK='Cancelled Against Move' THEN "
                strSQL &= "           'Rescheduled' "
                strSQL &= "         ELSE "
                strSQL &= "                 DECODE ( "
                strSQL &= "                    PTC_MARK, "
                strSQL &= "                    'Y', 'Visited', "
                strSQL &= "                    DECODE ( "
                strSQL &= "                       ADC_CANCEL, "
                strSQL &= "                       'Y', 'Cancelled', "
                strSQL &= "                       DECODE ( "
                strSQL &= "                           SIGN ( "
                strSQL &= "                              TRUNC (ADVBOOKBLCK.PTD_DATE) - TRUNC (SYSDATE)), "
                strSQL &= "                          -1, 'Not Visited', "
                strSQL &= "                          'Pending'))) "
                strSQL &= "         END"
                strSQL &= "                    STATUS, "
                strSQL &= "                 PTC_REMARKS,ADV_CANCELREMARK, "
                strSQL &= "                 DECODE (PTC_MARK, 'Y', 1, DECODE (ADC_CANCEL, 'Y', 1, 0)) VAL, "
                strSQL &= "                 CASE WHEN PTD_TODATETIME > SYSDATE THEN 'R' ELSE 'O' END "
                strSQL &= "                    AS APPSTATUS, "
                strSQL &= "                 ADVBOOKBLCK.PT_NO, "
                strSQL &= "   INITCAP ( REPLACE (NVL (C.SAC_ALIAS, D.SAC_ALIAS), '.', '')  || '. ' || NVL (PATIENT.PTC_PTNAME, ADVBOOKBLCK.PTC_NAME)) PATIENTNAME,"
                strSQL &= "                 DON_TOKEN TOKEN, "
                strSQL &= "                 (SELECT CSESSION.CSC_DESC "
                strSQL &= "                    FROM CSESSION "
                strSQL &= "                   WHERE CSESSION.CS_CODE = ADVBOOKBLCK.CS_CODE) "
                strSQL &= "                    SESSIONNAME, "
                strSQL &= "                 CS_CODE SESSIONCODE, "
                strSQL &= "                 ADVBOOKBLCK.DO_CODE, "
                strSQL &= "                 ADVBOOKBLCK.MH_CODE, "
                strSQL &= "                 BK_SLNO, "
                strSQL &= "                 ADVBOOKBLCK.LH_CODE,NVL(ADVBOOKBLCK.RPC_SLNO,'N') RPC_SLNO "
                strSQL &= "            FROM ADVBOOKBLCK, DOCTOR, PATIENT ,SALUTATION C, SALUTATION D"
                ' Salutation C is again an inner join, so a booking without a matching SA_CODE is
                ' left out.
                strSQL &= "           WHERE     DOCTOR.DO_CODE(+) = ADVBOOKBLCK.DO_CODE "
                strSQL &= "                 AND ADVBOOKBLCK.PT_NO = PATIENT.PT_NO(+) "
                strSQL &= "     AND ADVBOOKBLCK.SA_CODE=C.SA_CODE AND PATIENT.SA_CODE = D.SA_CODE(+)"
                If FutureApp = True Then
                    strSQL &= "                 AND ADVBOOKBLCK.PTD_DATE >= TRUNC (SYSDATE) AND "
                Else
                    strSQL &= "                 AND ADVBOOKBLCK.PTD_DATE >= To_Date('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') AND "
                End If

                ' In this branch Ptno is bound after trimming as the one positional ? parameter,
                ' so surrounding spaces do not prevent a match.
                If Ptno <> "All" Then
                    strSQL = strSQL & "   ADVBOOKBLCK.PT_NO = ?"
                    objDALCommand.Parameters.AddWithValue("?", Ptno.Trim)
                Else
                    strSQL &= "                  ADVBOOKBLCK.PT_NO IN (SELECT PT_NO "
                    strSQL &= "                                             FROM PORTALPATIENTS "
                    strSQL &= "                                            WHERE PUN_SLNO = " & Punslno & " AND  NVL(PPN_ACTIVE,1) = 1) "
                End If
            End If

            objDALCommand.CommandText = strSQL

            Using DRPortalUsers As OleDb.OleDbDataReader = objDALCommand.ExecuteReader()
                dtPuAppAll.Load(DRPortalUsers)
            End Using
            objConnection.Close()
            GetAppointmentHistory = dtPuAppAll
        Catch ex As Exception
            ' On failure the full SQL text is logged first, so the exact statement built for the
            ' chosen branch and dates sits beside the exception logged next.
            objAppSettings.SaveTextToFile(strSQL, Nothing, "", "")
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetAppointmentHistory = Nothing
        Finally
            objDALCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ' Day schedule slot duration
    Public Function GetSheduleSlotDuration(ByVal ScheduleId As String) As Integer
        ' Returns DON_DURATION for the DOCAPPSCHEDULEMAST row whose DOC_SLNO matches ScheduleId,
        ' with nvl turning a null duration into 0. With no matching row, ExecuteScalar returns
        ' Nothing and CInt turns it into 0. Return Nothing in the Catch also yields 0 for an
        ' Integer, so missing, null and failed lookups all give 0.
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objDALCommand As New OleDbCommand
        Dim strSQL As String

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objDALCommand.Connection = objConnection
            strSQL = "Select nvl(DON_DURATION,0) DON_DURATION from DOCAPPSCHEDULEMAST where DOC_SLNO=?"
            ' A null ScheduleId is sent as an empty string rather than as a null parameter.
            objDALCommand.Parameters.AddWithValue("?", If(ScheduleId, ""))
            objDALCommand.CommandText = strSQL
            ' Returning inside Try still runs the Finally block, so the command and connection are
            ' disposed before the value leaves. The connection is not closed explicitly here;
            ' Dispose closes it.
            Return CInt(objDALCommand.ExecuteScalar())
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objDALCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

End Class
