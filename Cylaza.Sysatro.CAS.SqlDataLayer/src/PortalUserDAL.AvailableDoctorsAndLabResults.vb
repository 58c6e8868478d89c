' Reads doctor availability, lab result bills, printable test results and the advance-booking day
' limit from the database, and returns each as a DataTable to portal callers. Every method follows
' the same path: it takes a connection string from AppSettings, builds SQL text piece by piece,
' and adds positional "?" parameters through OleDb in the same order as their placeholders in the
' final text. It then loads the reader into a DataTable and closes the connection. On any
' exception it logs the method name, message and request URL through SaveTextToFile and returns
' Nothing, and Finally disposes the command and connection. GetAvailableDoctors chooses one of
' four queries from the hospital settings (appointment mode crossed with central hospital), and in
' scheduled mode it also filters the loaded rows in memory by day of week.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.HttpContext
Imports System.Reflection.MethodBase
Imports System.Globalization
Partial Public Class PortalUserDAL

#Region "PortalUserDAL --> GetAvailableDoctors"
    ''' <summary>
    ''' Purpose : To select all doctors of the selected multihospital for the selected date
    '''           who have appointments in any time slot of the hospital appointment schedule plan.
    ''' Parameters : Multihospital code and Date
    '''            : The hospital's appointment mode decides whether the query selects on time slots.
    '''              Plan is the order in which the doctor should see the patients.
    '''              Without appointment schedule the time of day is not considered.
    '''              With appointment schedule only doctors with sessions in the requested slots are shown.
    '''              Select : Doctor details
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Calling Method - GetAvailableDoctors in CylazaPortalEnterprise.dll
    ''' </remarks>
    Public Function GetAvailableDoctors(ByVal MhCode As String, ByVal dDate As Date) As DataTable
        ' AppSettings supplies both the connection string and the SaveTextToFile logger used in
        ' the Catch block.
        Dim objClassSettings As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
        Dim dtDoctorDetails As DataTable, dr_Doctor As OleDbCommand, con_OleDbConnection As New OleDbConnection
        dr_Doctor = New OleDbCommand
        Dim sSQL As String = ""
        dtDoctorDetails = New DataTable
        Try
            con_OleDbConnection.ConnectionString = objClassSettings.GetConnectionString
            con_OleDbConnection.Open()
            dr_Doctor.Connection = con_OleDbConnection
            Dim dtTime As DataTable, objHosSetting As HospitalSettingsDto
            dtTime = GetHospitalTableSettings()
            objHosSetting = New HospitalSettingsDto
            ' AppointmentMode and CentralHospital from these settings pick which of the four
            ' queries is built and whether the rows are filtered by day after loading.
            objHosSetting = (New SettingsDAL).GetHospitalSettings("")
            ' In this mode availability comes from DOCAPPSCHEDULEDETL/DOCAPPSCHEDULEMAST rows
            ' dated on dDate; the Else branch uses the DOCSESSION/CSESSION session setup instead.
            If objHosSetting.AppointmentMode = HospitalSettingsDto.AppointmentModes.WithoutAppointmentSchedule Then
                ' The central variant limits doctors to the given multihospital through VW_DOCTOR
                ' and takes the active flag from VW_DOCTOR; the non-central variant below uses
                ' DOCTOR's own flag and binds no parameters.
                If objHosSetting.CentralHospital = True Then
                    sSQL = " SELECT DOCODE, "
                    sSQL = sSQL & "         DOC_NAME, "
                    sSQL = sSQL & "         DOC_QUAL, "
                    sSQL = sSQL & "         SPC_DESC, "
                    sSQL = sSQL & "         SP_CODE, "
                    ' A blank SESSIONNAME gives this mode the column the session-based queries
                    ' fill with the session description.
                    sSQL = sSQL & "         '' SESSIONNAME, "
                    sSQL = sSQL & "         DOCAPPSCHEDULEMAST.DOD_CON_FROM CSN_STIME, "
                    sSQL = sSQL & "         DOCAPPSCHEDULEMAST.DOD_CON_TO CSN_ETIME, "
                    sSQL = sSQL & "         DOCAPPSCHEDULEMAST.DOD_BREAK_FROM BREAK_FROM, "
                    sSQL = sSQL & "         DOCAPPSCHEDULEMAST.DOD_BREAK_TO BREAK_TO "
                    ' The inner select keeps active doctors of the multihospital who are not
                    ' excluded from appointments; the outer join then needs at least one schedule
                    ' row on dDate.
                    sSQL = sSQL & "    FROM (  SELECT DOCTOR.DO_CODE DOCODE, "
                    sSQL = sSQL & "                   DOCTOR.DOC_NAME, "
                    sSQL = sSQL & "                   NVL (DOCTOR.DOC_QUAL, '') DOC_QUAL, "
                    sSQL = sSQL & "                   SPECIALITY.SPC_DESC, "
                    sSQL = sSQL & "                   SPECIALITY.SP_CODE "
                    sSQL = sSQL & "              FROM DOCTOR, SPECIALITY, VW_DOCTOR "
                    sSQL = sSQL & "             WHERE     DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
                    sSQL = sSQL & "                   AND VW_DOCTOR.DO_CODE = DOCTOR.DO_CODE "
                    sSQL = sSQL & "                   AND VW_DOCTOR.MH_CODE = ? "
                    ' The first and only parameter of this query; If turns a Nothing MhCode into
                    ' an empty string before binding.
                    dr_Doctor.Parameters.AddWithValue("?", If(MhCode, ""))
                    sSQL = sSQL & "                   AND NVL (VW_DOCTOR.DOC_STATUS, 'N') = 'Y' "
                    sSQL = sSQL & "                   AND NVL (DOCTOR.DOC_NOTINAPPOIMENT, 'N') = 'N' "
                    sSQL = sSQL & "          ORDER BY DOCTOR.DOC_NAME) DOCVIEW, "
                    sSQL = sSQL & "         DOCAPPSCHEDULEDETL, "
                    sSQL = sSQL & "         DOCAPPSCHEDULEMAST "
                    sSQL = sSQL & "   WHERE DOCAPPSCHEDULEDETL.DO_CODE = DOCVIEW.DOCODE "
                    sSQL = sSQL & "         AND DOCAPPSCHEDULEMAST.DOC_SLNO = DOCAPPSCHEDULEDETL.DOC_SLNO "
                    ' The date is formatted dd/MM/yyyy, so its time part is dropped; the pair of
                    ' bounds covers the whole day, from 00:00:00 to 23:59:59.
                    sSQL = sSQL & "         AND DOCAPPSCHEDULEDETL.DOD_DATE >= "
                    sSQL = sSQL & "                TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
                    sSQL = sSQL & "         AND DOCAPPSCHEDULEDETL.DOD_DATE <= "
                    sSQL = sSQL & "               TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    ' A schedule master with a null DOC_CANCEL counts as not cancelled.
                    sSQL = sSQL & "         AND (NVL (DOCAPPSCHEDULEMAST.DOC_CANCEL, 'N') = 'N') "
                    ' The exclusion applies to the doctor as a whole, so any leave row on the day
                    ' removes every schedule row for that doctor.
                    sSQL = sSQL & "         AND DOCODE NOT IN "
                    'Leaves of all hospitals are considered
                    sSQL = sSQL & "                (SELECT DOCLEAVE.DO_CODE "
                    sSQL = sSQL & "                   FROM DOCLEAVE "
                    sSQL = sSQL & "                  WHERE DOCLEAVE.DO_DATE >= "
                    sSQL = sSQL & "                           TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
                    sSQL = sSQL & "                        AND DOCLEAVE.DO_DATE <= "
                    sSQL = sSQL & "                              TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) "
                    sSQL = sSQL & "ORDER BY DOC_NAME "
                Else
                    ' No multihospital filter here, so this command carries no parameters and
                    ' every active doctor with an uncancelled schedule row on dDate is returned.
                    sSQL = "  SELECT DOCTOR.DO_CODE DOCODE, DOCTOR.DOC_NAME,  "
                    sSQL = sSQL & "         NVL (DOCTOR.DOC_QUAL, '') DOC_QUAL,  "
                    sSQL = sSQL & "         SPECIALITY.SPC_DESC,  "
                    sSQL = sSQL & "         SPECIALITY.SP_CODE, "
                    sSQL = sSQL & "         '' SESSIONNAME, "
                    sSQL = sSQL & "         DOCAPPSCHEDULEMAST.DOD_CON_FROM CSN_STIME, "
                    sSQL = sSQL & "         DOCAPPSCHEDULEMAST.DOD_CON_TO CSN_ETIME, "
                    sSQL = sSQL & "         DOCAPPSCHEDULEMAST.DOD_BREAK_FROM BREAK_FROM, "
                    sSQL = sSQL & "         DOCAPPSCHEDULEMAST.DOD_BREAK_TO BREAK_TO "
                    sSQL = sSQL & "    FROM DOCTOR,  "
                    sSQL = sSQL & "         SPECIALITY,  "
                    sSQL = sSQL & "        DOCAPPSCHEDULEDETL, "
                    sSQL = sSQL & "        DOCAPPSCHEDULEMAST "
                    sSQL = sSQL & "   WHERE DOCTOR.SP_CODE = SPECIALITY.SP_CODE  "
                    sSQL = sSQL & "     AND DOCAPPSCHEDULEDETL.DO_CODE = DOCTOR.DO_CODE  "
                    sSQL = sSQL & "     AND DOCAPPSCHEDULEMAST.DOC_SLNO = DOCAPPSCHEDULEDETL.DOC_SLNO "
                    sSQL = sSQL & "      AND DOCAPPSCHEDULEDETL.DOD_DATE >=  "
                    sSQL = sSQL & "            TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy')  "
                    sSQL = sSQL & "         AND DOCAPPSCHEDULEDETL.DOD_DATE <=  "
                    sSQL = sSQL & "                TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
                    sSQL = sSQL & "         AND NVL (DOCTOR.DOC_STATUS, 'N') = 'Y'  "
                    sSQL = sSQL & "         AND (NVL(DOCAPPSCHEDULEMAST.DOC_CANCEL,'N') = 'N')  "
                    sSQL = sSQL & "        AND NVL (DOCTOR.DOC_NOTINAPPOIMENT, 'N') = 'N'  "
                    sSQL = sSQL & "         AND DOCTOR.DO_CODE NOT IN  "
                    sSQL = sSQL & "                (SELECT DOCLEAVE.DO_CODE  "
                    sSQL = sSQL & "                   FROM DOCLEAVE  "
                    sSQL = sSQL & "                  WHERE DOCLEAVE.DO_DATE >=  "
                    sSQL = sSQL & "                           TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy')  "
                    sSQL = sSQL & "                        AND DOCLEAVE.DO_DATE <=  "
                    sSQL = sSQL & "                               TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "
                    sSQL = sSQL & "ORDER BY DOC_NAME  "
                End If
            Else
                If objHosSetting.CentralHospital = True Then
                    ' DISTINCT only removes identical rows; a doctor with two sessions still
                    ' yields two rows, because SESSIONNAME and the times differ.
                    sSQL = "   SELECT DISTINCT DOCODE,DOC_NAME, "
                    sSQL = sSQL & "                  DOC_QUAL, "
                    sSQL = sSQL & "                  SPC_DESC, "
                    sSQL = sSQL & "                  DOC_NONCON, "
                    sSQL = sSQL & "                  SP_CODE, "
                    sSQL = sSQL & "                  CSC_DESC SESSIONNAME, "
                    sSQL = sSQL & "                  CSN_STIME, "
                    sSQL = sSQL & "                  CSN_ETIME,SESSIONNONCON "
                    sSQL = sSQL & "    FROM (SELECT DOCTOR.DO_CODE DOCODE, DOCTOR.DOC_NAME, "
                    sSQL = sSQL & "                 DOCTOR.DOC_QUAL, "
                    sSQL = sSQL & "                 SPECIALITY.SPC_DESC, "
                    sSQL = sSQL & "                 VW_DOCTOR.DOC_NONCON, "
                    sSQL = sSQL & "                 SPECIALITY.SP_CODE, "
                    ' A doctor-specific start or end time on DOCSESSION overrides the session's
                    ' default time; when it is null the CSESSION time is used.
                    sSQL = sSQL & "                 CSESSION.CSC_DESC,NVL(DOCSESSION.DOD_CON_STARTDT,CSESSION.CSN_STIME) CSN_STIME,NVL(DOCSESSION.DOD_CON_ENDDT,CSESSION.CSN_ETIME) CSN_ETIME , "
                    sSQL = sSQL & "                 DOCSESSION.DOC_NONCON SESSIONNONCON "
                    sSQL = sSQL & "            FROM DOCTOR, "
                    sSQL = sSQL & "                 SPECIALITY, "
                    sSQL = sSQL & "                 DOCSESSION, "
                    sSQL = sSQL & "                 CSESSION, "
                    sSQL = sSQL & "                 VW_DOCTOR "
                    sSQL = sSQL & "           WHERE     DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
                    sSQL = sSQL & "                 AND DOCTOR.DO_CODE = VW_DOCTOR.DO_CODE "
                    sSQL = sSQL & "                 AND DOCTOR.DO_CODE = DOCSESSION.DO_CODE "
                    sSQL = sSQL & "                 AND DOCSESSION.CS_CODE = CSESSION.CS_CODE "
                    ' Three placeholders follow in this order: DOCSESSION.SSC_MHCODE,
                    ' VW_DOCTOR.MH_CODE, then the leave subquery's SSC_MHCODE. All three are bound
                    ' to MhCode, and OleDb matches them by position.
                    sSQL = sSQL & "                 AND DOCSESSION.SSC_MHCODE = ? "
                    dr_Doctor.Parameters.AddWithValue("?", If(MhCode, ""))
                    sSQL = sSQL & "                 AND VW_DOCTOR.MH_CODE = ? "
                    dr_Doctor.Parameters.AddWithValue("?", If(MhCode, ""))
                    sSQL = sSQL & "                 AND NVL (DOCTOR.DOC_NOTINAPPOIMENT, 'N') = 'N' "
                    sSQL = sSQL & "                 AND NVL (VW_DOCTOR.DOC_STATUS, 'N') = 'Y' "
                    ' A doctor is dropped when any DOCLEAVE row on dDate has a CS_CODE that
                    ' belongs to a session of this multihospital; the doctor's other sessions are
                    ' dropped too.
                    sSQL = sSQL & "                 AND DOCTOR.DO_CODE NOT IN "
                    sSQL = sSQL & "                        (SELECT DOCLEAVE.DO_CODE "
                    sSQL = sSQL & "                           FROM DOCLEAVE, DOCSESSION "
                    sSQL = sSQL & "                          WHERE DOCSESSION.CS_CODE = DOCLEAVE.CS_CODE "
                    sSQL = sSQL & "                                AND DOCSESSION.SSC_MHCODE = ?"
                    dr_Doctor.Parameters.AddWithValue("?", If(MhCode, ""))
                    sSQL = sSQL & "                                AND DOCLEAVE.DO_DATE >= "
                    sSQL = sSQL & "                                       TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
                    sSQL = sSQL & "                                AND DOCLEAVE.DO_DATE <= "
                    sSQL = sSQL & "                                       TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))) DOCVIEW "
                    sSQL = sSQL & "ORDER BY DOC_NAME "
                Else
                    ' The non-central scheduled query binds MhCode once, for
                    ' DOCSESSION.SSC_MHCODE; its leave subquery has no multihospital condition.
                    sSQL = "   SELECT DISTINCT DOCODE , DOC_NAME, "
                    sSQL = sSQL & "                  DOC_QUAL, "
                    sSQL = sSQL & "                  SPC_DESC, "
                    sSQL = sSQL & "                  DOC_NONCON, "
                    sSQL = sSQL & "                  SP_CODE, "
                    sSQL = sSQL & "                  CSC_DESC SESSIONNAME, "
                    sSQL = sSQL & "                  CSN_STIME, "
                    sSQL = sSQL & "                  CSN_ETIME,SESSIONNONCON "
                    sSQL = sSQL & "    FROM (SELECT DOCTOR.DO_CODE DOCODE, DOCTOR.DOC_NAME, "
                    sSQL = sSQL & "                 DOCTOR.DOC_QUAL, "
                    sSQL = sSQL & "                 SPECIALITY.SPC_DESC, "
                    sSQL = sSQL & "                 VW_DOCTOR.DOC_NONCON, "
                    sSQL = sSQL & "                 SPECIALITY.SP_CODE, "
                    sSQL = sSQL & "                 CSESSION.CSC_DESC, "
                    sSQL = sSQL & "                 NVL(DOCSESSION.DOD_CON_STARTDT,CSESSION.CSN_STIME) CSN_STIME, "
                    sSQL = sSQL & "                  NVL(DOCSESSION.DOD_CON_ENDDT,CSESSION.CSN_ETIME)CSN_ETIME, "
                    sSQL = sSQL & "                 DOCSESSION.DOC_NONCON SESSIONNONCON "
                    sSQL = sSQL & "            FROM DOCTOR, "
                    sSQL = sSQL & "                 SPECIALITY, "
                    sSQL = sSQL & "                 DOCSESSION, "
                    sSQL = sSQL & "                 CSESSION,VW_DOCTOR "
                    sSQL = sSQL & "           WHERE     DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
                    sSQL = sSQL & "                 AND DOCTOR.DO_CODE = DOCSESSION.DO_CODE "
                    sSQL = sSQL & "                 AND DOCTOR.DO_CODE = VW_DOCTOR.DO_CODE "
                    sSQL = sSQL & "                 AND DOCSESSION.CS_CODE = CSESSION.CS_CODE "
                    sSQL = sSQL & "                 AND NVL (DOCTOR.DOC_NOTINAPPOIMENT, 'N') = 'N' "
                    ' The active flag comes from DOCTOR here, while the central variant reads it
                    ' from VW_DOCTOR.
                    sSQL = sSQL & "                 AND NVL (DOCTOR.DOC_STATUS, 'N') = 'Y' "
                    sSQL = sSQL & "                 AND DOCSESSION.SSC_MHCODE = ? "
                    dr_Doctor.Parameters.AddWithValue("?", If(MhCode, ""))
                    sSQL = sSQL & "                 AND DOCTOR.DO_CODE NOT IN "
                    sSQL = sSQL & "                        (SELECT DOCLEAVE.DO_CODE "
                    sSQL = sSQL & "                           FROM DOCLEAVE, DOCSESSION "
                    sSQL = sSQL & "                          WHERE DOCSESSION.CS_CODE = DOCLEAVE.CS_CODE "
                    sSQL = sSQL & "                                AND DOCLEAVE.DO_DATE >= "
                    sSQL = sSQL & "                                      TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
                    sSQL = sSQL & "                                AND DOCLEAVE.DO_DATE <= "
                    sSQL = sSQL & "                                       TO_DATE('" & New ClassDbFunctions().GetDateString(dDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))) DOCVIEW "
                    sSQL = sSQL & "ORDER BY DOC_NAME "
                End If
            End If
            ' CommandText is set only after all placeholders are appended, and the parameters were
            ' added in the same sequence.
            dr_Doctor.CommandText = sSQL

            Using dr_OleDbDatReader = dr_Doctor.ExecuteReader()
                ' Load takes its column names from the SQL aliases (DOCODE, CSN_STIME,
                ' SESSIONNAME, and so on), which callers read by name.
                dtDoctorDetails.Load(dr_OleDbDatReader)
            End Using
            Dim NewDt As New DataTable
            ' The connection is closed here because the day filter below works only on the loaded
            ' table.
            con_OleDbConnection.Close()
            ' The unscheduled queries select no DOC_NONCON or SESSIONNONCON columns, so their rows
            ' are returned as loaded.
            If objHosSetting.AppointmentMode = HospitalSettingsDto.AppointmentModes.WithoutAppointmentSchedule Then
                'If hospital is running without any appointment schedule check non concurrent for day only
                GetAvailableDoctors = dtDoctorDetails
            Else
                'If hospital is running with appointment schedule check both for day and session
                NewDt = dtDoctorDetails.Clone
                Dim NewRow As DataRow
                Dim sToday As String = ""
                ' Invariant culture gives English abbreviations whatever the server locale. For
                ' example, a Monday gives "MON" after ToUpper, which is the text searched for in
                ' the DOC_NONCON and SESSIONNONCON values.
                sToday = dDate.ToString("ddd", CultureInfo.InvariantCulture).ToUpper()
                Dim sDoc As String = ""
                Dim sSession As String = ""
                For Each dr As DataRow In dtDoctorDetails.Rows
                    ' A DBNull value becomes an empty string, so IndexOf returns -1 and the row is
                    ' not excluded on that column.
                    If Not IsDBNull(dr("DOC_NONCON")) Then
                        sDoc = dr("DOC_NONCON").ToString.ToUpper
                    Else
                        sDoc = ""
                    End If
                    If Not IsDBNull(dr("SESSIONNONCON")) Then
                        sSession = dr("SESSIONNONCON").ToString.ToUpper
                    Else
                        sSession = ""
                    End If
                    ' A row is kept only when neither value contains the day text. For a Monday,
                    ' DOC_NONCON "SAT,SUN" with a null SESSIONNONCON keeps the row, while
                    ' SESSIONNONCON "mon" becomes "MON" and drops it. The match is a plain
                    ' substring test.
                    If (sDoc.IndexOf(sToday) < 0) AndAlso (sSession.IndexOf(sToday) <= -1) Then
                        NewRow = NewDt.NewRow
                        NewRow = dr
                        ' ImportRow copies the row's values into NewDt, which has the same columns
                        ' because it was cloned from dtDoctorDetails.
                        NewDt.ImportRow(NewRow)
                    End If
                Next
                GetAvailableDoctors = NewDt
            End If
        Catch ex As Exception
            ' The log line includes the raw URL of the current web request alongside the declaring
            ' type and method name.
            objClassSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " " + "Exception Path : " + Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, rather than an empty table, tells callers the query failed, so they need a
            ' null check.
            GetAvailableDoctors = Nothing
        Finally
            'Dispose objects
            dr_Doctor.Dispose() : con_OleDbConnection.Dispose()
        End Try
    End Function

#End Region

#Region "PortalUserDAL --> GetLabResultBillsData"

    ''' <summary>
    ''' Returns one row per grouping of bill, print flag and SMC_SLNO for lab results that were
    ''' entered on bills from the last 1825 days, where at least one test is checked as 'Y' or 'P'.
    ''' The rows can be limited to one multihospital's lab outlets, to one patient or the portal
    ''' user's patients, and to one IP/OP type.
    ''' </summary>
    Public Function GetLabResultBillsData(ByVal sPparamter As String, ByVal sTparamater As String, ByVal PortalUserCode As String, ByVal MhCode As String) As DataTable
        Dim objClassSettings As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
        Dim dtQueryBillMasterData As New DataTable, dr As OleDbCommand, con As New OleDbConnection
        dr = New OleDbCommand
        Dim sSql As String = "", sSqlWhere As String = ""

        Try
            con.ConnectionString = objClassSettings.GetConnectionString()
            con.Open()
            dr.Connection = con

            ' TSC_PRINTED and SMC_SLNO are grouped columns too, so a bill whose tests differ in
            ' either value appears as more than one row.
            sSql = "   SELECT TESTRESULT.TSC_MHCODE, " 'Multihospital code
            sSql += "         TESTRESULT.BMC_SLNO, "
            sSql += "         BILLMAST.BM_NO, "
            sSql += "         BILLMAST.BMD_DATE, "
            sSql += "         BILLMAST.PTC_NAME, "
            ' The constant 'N' flags (r_protect, select_flg, SELECT_ALL) are fixed starting values
            ' for the caller and do not come from stored data.
            sSql += "         'N' r_protect, "
            sSql += "         'N' select_flg, "
            sSql += "         TESTRESULT.PT_NO, "
            sSql += "         'N' SELECT_ALL, "
            sSql += "         BILLMAST.BMC_IPOP, "
            sSql += "         MAX (TSC_URGENT) TSC_URGENT, "
            sSql += "         BILLMAST.IP_NO, "
            sSql += "         BILLMAST.BMC_CACR, "
            sSql += "         MAX (NVL (BMC_MLC, 'N')) PTC_MLC,initcap(doctor.DOC_NAME) DOC_NAME, "
            sSql += "         MAX (NVL (TTC_PTTYPE, 'NO')) PTC_PTTYPE, "
            ' verify_status counts the tests whose TSC_CHECKED is not 'Y', with null and 'P' both
            ' counted. For tests checked Y, P and N it is 2.
            sSql += "         SUM (CASE WHEN TESTRESULT.TSC_CHECKED = 'Y' THEN 0 ELSE 1 END) "
            sSql += "            verify_status,TESTRESULT.TSC_PRINTED,(SELECT MHC_ALIAS FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE = TESTRESULT.TSC_MHCODE) CLINIC,TESTRESULT.SMC_SLNO, "
            ' MOBILE is the bill's mobile number, or the patient's mobile when the bill has none.
            sSql += "            NVL (BILLMAST.BMC_MOBILENO,"
            sSql += "          (SELECT patient.PTC_MOBILE"
            sSql += "        FROM(patient)"
            sSql += "            WHERE patient.pt_no = TESTRESULT.PT_NO))"
            ' The salutation alias has its dots removed, then ". " and the bill name are appended
            ' and the whole is InitCapped; for example, alias "Dr." and name "ABC" give "Dr. Abc".
            ' With no salutation the result starts with ". ".
            sSql += "        AS MOBILE,Initcap(Replace((SELECT SAC_ALIAS FROM SALUTATION WHERE BILLMAST.SA_CODE = SALUTATION.SA_CODE),'.','') || '. ' || BILLMAST.PTC_NAME) PatientName "
            sSql += "    FROM TESTRESULT, BILLMAST,doctor "
            sSql += "   WHERE TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            ' 1825 days is five 365-day years, counted from midnight of today; the upper bound is
            ' the current moment.
            sSql += "         AND  BILLMAST.BMD_DATE >= TRUNC(SYSDATE)- 1825 "
            sSql += "              AND  BILLMAST.BMD_DATE <= SYSDATE AND BILLMAST.DO_CODE=doctor.do_code "
            ' The test's lab outlet, or the hospital's outlet when the test has none, must be one
            ' of the MULTIHOSPITAL outlets. The IN subquery closes after the optional WHERE, and
            ' the parenthesis opened before NVL closes only after the patient and IP/OP
            ' conditions.
            sSql += "             AND TESTRESULT.TSC_ENTERED = 'Y'  AND (NVL(TESTRESULT.LABOUTLET,(SELECT HOSPITAL.LABOUTLET FROM HOSPITAL)) IN (SELECT MULTIHOSPITAL.LABOUTLET FROM MULTIHOSPITAL "

            'Joined condition on TESTRESULT, BILLMAST and MULTIHOSPITAL for the lab result query
            If MhCode <> "-1" Then
                ' When MhCode is "-1" this WHERE is skipped and any multihospital's outlet
                ' qualifies; otherwise MhCode is the first bound parameter.
                sSql += "      WHERE MULTIHOSPITAL.MH_CODE=? "
                dr.Parameters.AddWithValue("?", If(MhCode, ""))
            End If
            sSql += " ) "

            If sPparamter = "A" Then
                ' "A" selects every patient linked to the portal user in PORTALPATIENTS. Val reads
                ' the leading number of PortalUserCode, so "12" gives 12 and a blank string gives
                ' 0.
                sSql += "  AND  TESTRESULT.PT_NO IN (SELECT PT_NO FROM PORTALPATIENTS WHERE PUN_SLNO=" & Val(PortalUserCode) & ") "
            Else
                ' Any other value is taken as a single patient number and bound after MhCode, when
                ' MhCode was bound.
                sSql += "  AND  TESTRESULT.PT_NO =? "
                dr.Parameters.AddWithValue("?", If(sPparamter, ""))
            End If

            ' "A" means every IP/OP type; any other value must equal BMC_IPOP and is bound as the
            ' last parameter.
            If sTparamater <> "A" Then
                sSql += "  AND BMC_IPOP = ? "
                dr.Parameters.AddWithValue("?", If(sTparamater, ""))
            End If
            sSql += " )"
            ' Every non-aggregated column in the select, plus DO_CODE and SA_CODE, must appear
            ' here for the grouped query to be accepted.
            sSql += "GROUP BY TESTRESULT.TSC_MHCODE, " 'Multihospital code
            sSql += "         TESTRESULT.BMC_SLNO, "
            sSql += "         BILLMAST.BM_NO, "
            sSql += "         BILLMAST.BMC_CACR, "
            sSql += "         BILLMAST.BMD_DATE, "
            sSql += "         TESTRESULT.PT_NO, "
            sSql += "         BILLMAST.PTC_NAME, "
            sSql += "         BILLMAST.BMC_IPOP,BILLMAST.DO_CODE,doctor.DOC_NAME, "
            sSql += "         BILLMAST.IP_NO,TESTRESULT.TSC_PRINTED,TESTRESULT.SMC_SLNO,  BILLMAST.BMC_MOBILENO,BILLMAST.SA_CODE "

            ' The bill is kept when fewer tests are unchecked than it has in total, meaning at
            ' least one test is 'Y' or 'P'. Tests N, N, P give 2 < 3 and are kept; N, N, N give 3
            ' = 3 and are dropped.
            sSql += "  HAVING SUM ( "
            sSql += "            CASE "
            sSql += "               WHEN TESTRESULT.TSC_CHECKED = 'Y' "
            sSql += "                    OR TESTRESULT.TSC_CHECKED = 'P' "
            sSql += "               THEN "
            sSql += "                  0 "
            sSql += "               ELSE "
            sSql += "                  1 "
            sSql += "            END) < COUNT (*) "

            ' The sort is ascending on the MAX(TSC_URGENT) value per group.
            sSql += "            ORDER BY TSC_URGENT "

            dr.CommandText = sSql

            Using dr_OleDbDatReader = dr.ExecuteReader()
                dtQueryBillMasterData.Load(dr_OleDbDatReader)

            End Using

            con.Close()
            GetLabResultBillsData = dtQueryBillMasterData
        Catch ex As Exception

            objClassSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " " + "Exception Path : " + Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing is returned on any failure, so callers need a null check, just as for the
            ' other methods.
            GetLabResultBillsData = Nothing

        Finally

            'Dispose Objects
            dr.Dispose() : con.Dispose()
        End Try
    End Function
#End Region

#Region "PortalUserDAL --> GetTestDataForPrint"


    ''' <summary>
    ''' Returns the entered and verified test rows of one bill serial for printing, optionally
    ''' limited to doctor-viewable tests and to one multihospital. With multidbclinic "Y" it can
    ''' read from that clinic's own database.
    ''' </summary>
    Public Function GetTestDataForPrint(ByVal BillNo As String, Optional ByVal DrViewEnabled As String = "N", Optional ByVal multidbclinic As String = "N", Optional ByVal mhcode As String = "") As DataTable
        Dim objClassSettings As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings


        Dim dtTestResult As New DataTable, dr As OleDbCommand, con As New OleDbConnection
        dr = New OleDbCommand
        Dim sSql As String = "", sSqlWhere As String = ""
        Try
            ' A Nothing mhcode compares equal to "" in Visual Basic, so it falls through to the
            ' default connection string just as an empty one does.
            If multidbclinic = "Y" AndAlso mhcode <> "" Then
                con.ConnectionString = objClassSettings.GetDefaultConnectionString(mhcode)
            Else
                con.ConnectionString = objClassSettings.GetConnectionString()
            End If
            con.Open()
            dr.Connection = con

            sSql = " SELECT TESTRESULT.BMC_SLNO, "
            sSql += "       TESTRESULT.BMC_CNT, "
            sSql += "       TESTRESULT.PT_NO, "
            sSql += "       TESTRESULT.PD_CODE, "
            sSql += "       TESTRESULT.TSC_PDCODESUB, "
            ' ResultTest is the description of the sub-test code, not of PD_CODE.
            sSql += "       (SELECT PRODESCRIPTION.PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE =  TESTRESULT.TSC_PDCODESUB) ResultTest, "
            sSql += "       BILLMAST.BM_NO, "
            sSql += "       BILLMAST.BMD_DATE, "
            sSql += "       BILLMAST.PTC_NAME, "
            sSql += "       TESTRESULT.TSC_PRINTED, "
            sSql += "       'Y' select_flg, "
            sSql += "       'N' r_protect, "
            sSql += "       TESTRESULT.TSC_UNITS, "
            ' The result symbol is appended after a space; "5.2" with symbol "H" gives "5.2 H",
            ' and with no symbol the value keeps a trailing space.
            sSql += "       TESTRESULT.TSC_RESULT || ' ' || NVL (TESTRESULT.TSC_RESULTSYMBOL, '') "
            sSql += "          TSC_RESULT, "
            sSql += "       TESTRESULT.TSN_RESULT || ' ' || NVL (TESTRESULT.TSC_RESULTSYMBOL, '') "
            sSql += "          TSN_RESULT, "
            sSql += "       TESTRESULT.TSC_NORMAL, "
            sSql += "       NVL(TESTRESULT.TSC_CHECKED,'N') TSC_CHECKED, "
            sSql += "       TESTRESULT.PDC_TESTREPTYPE PDC_REPTYPE, "
            sSql += "       TESTRESULT.PG_CODE, "
            sSql += "       'Y' SELECT_ALL, "
            sSql += "       TESTRESULT.TSC_DOUBLEVERIFICATION, "
            sSql += "       TESTRESULT.TSC_NORMTYPE, "
            sSql += "       NVL (TTC_PTTYPE, 'NO') ptc_pttype, "
            sSql += "       NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
            sSql += "       TESTRESULT.IP_NO, TESTRESULT.SMC_SLNO,"
            sSql += "          TSC_PRINTED "
            sSql += "  FROM TESTRESULT, BILLMAST "
            ' BillNo is matched against the bill serial BMC_SLNO, the same key
            ' GetLabResultBillsData returns, and is the first bound parameter.
            sSql += " WHERE (TESTRESULT.BMC_SLNO = ?) "
            dr.Parameters.AddWithValue("?", If(BillNo, ""))
            sSql += "       AND (NVL(TESTRESULT.TSC_ENTERED,'N') = 'Y') "
            ' Only 'Y' passes here, so tests checked 'P' are left out, although
            ' GetLabResultBillsData counts 'P' when it keeps a bill.
            sSql += "       AND (NVL(TESTRESULT.TSC_CHECKED,'N') = 'Y') "
            sSql += "       AND (BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO) "



            ' With "Y", only tests flagged for doctor view are included; any other value adds no
            ' condition.
            If DrViewEnabled = "Y" Then
                sSql += "   AND NVL(TDC_DOCTORVIEW,'N') = 'Y' "
            End If
            ' A non-empty mhcode adds the bill's multihospital as the second parameter; it is
            ' bound directly because it cannot be empty here.
            If mhcode <> "" Then
                sSql += "   AND BILLMAST.MH_CODE = ? "
                dr.Parameters.AddWithValue("?", mhcode)
            End If

            dr.CommandText = sSql

            Using dr_OleDbDatReader = dr.ExecuteReader()
                dtTestResult.Load(dr_OleDbDatReader)

            End Using
            con.Close()
            GetTestDataForPrint = dtTestResult
        Catch ex As Exception

            objClassSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " " + "Exception Path : " + Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetTestDataForPrint = Nothing

        Finally
            'Dispose objects
            dr.Dispose() : con.Dispose()
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Reads the maximum number of days ahead that appointments may be booked for one
    ''' multihospital, defaulting to 7 when the column is null. An unknown MhCode gives an empty
    ''' table, and a failure gives Nothing.
    ''' </summary>
    Public Function GetAdvanceBookingParameter(ByVal MhCode As String) As DataTable


        Dim objClassSettings As New Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
        Dim dtCount As New DataTable, dr As OleDbCommand, con As New OleDbConnection
        dr = New OleDbCommand
        Dim sSql As String = "", sSqlWhere As String = ""


        Try
            con.ConnectionString = objClassSettings.GetConnectionString()
            con.Open()
            dr.Connection = con
            ' NVL supplies 7 only when the row exists but its value is null; it cannot create a
            ' row for a missing MH_CODE.
            sSql = "   SELECT NVL(MHN_MAXFUTUREAPPOINTDAYS,7) MHN_MAXFUTUREAPPOINTDAYS  "
            sSql += "         FROM MULTIHOSPITAL  "
            sSql += "         WHERE  "
            sSql += "         MH_CODE = ? "
            ' If turns a Nothing MhCode into an empty string before it is bound to the single
            ' placeholder.
            dr.Parameters.AddWithValue("?", If(MhCode, ""))
            dr.CommandText = sSql

            Using dr_OleDbDatReader = dr.ExecuteReader()
                dtCount.Load(dr_OleDbDatReader)

            End Using
            con.Close()
            GetAdvanceBookingParameter = dtCount
        Catch ex As Exception

            objClassSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " " + "Exception Path : " + Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            GetAdvanceBookingParameter = Nothing

        Finally
            'Dispose objects
            dr.Dispose() : con.Dispose()
        End Try
    End Function

End Class
