''' <summary>
''' Returns, as a DataTable, the patients whose diagnosis still awaits verification for the hospital
''' code held in the web session under "hoCode". A PType of "OP" selects outpatient visits, and any
''' other value selects inpatient admissions with an unverified discharge diagnosis. The Oracle
''' query is built by string concatenation, with the schema prefix read from AppSettings into the
''' instance field first, and is then loaded through OleDb into a new DataTable. A failure is
''' written to the settings log file and rethrown wrapped, and the command and connection are
''' disposed on every path.
''' </summary>
Public Class MRDVerifyPendListDAL
    Public Function GetVerifyPendList(ByVal PType As String, Optional ByVal PatientNo As String = "", Optional ByVal ReqFromDate As DateTime = Nothing, Optional ByVal ReqToDate As DateTime = Nothing) As DataTable
        Dim mySettings As New AppSettings
        Dim _dt As DataTable

        Dim myConnection As New OleDb.OleDbConnection
        Dim Command As New OleDb.OleDbCommand
        _dt = New DataTable

        Dim iCount As Integer = 0
        Dim sSql As String = ""
        Try
            myConnection.ConnectionString = mySettings.GetConnectionString
            myConnection.Open()
            ' Kept in the field and concatenated directly before the diagnosis table names below
            ' with no separator added, so the prefix text must form a valid qualified name by
            ' itself.
            sClinicalUser = mySettings.GetClinicalUser()
            Command.Connection = myConnection
            If PType = "OP" Then

                ' ROW_NUMBER numbers the visits newest first, and the final ORDER BY slno keeps
                ' that order. The age expression skips zero or null parts, so 5 years, 0 months
                ' and 3 days reads "5Y 3D " with a trailing space.
                sSql = "SELECT ROW_NUMBER() OVER (ORDER BY VISITDETL.VSD_DATE DESC) slno,VISITDETL.PT_NO,initcap(PTC_PTNAME) PTC_PTNAME,VISITDETL.VSD_DATE,VISITDETL.VSC_SLNO,initcap(DOC_NAME) DOC_NAME,DP_CODE,VISITDETL.DO_CODE, "
                sSql += "     DECODE (NVL (patient.PTN_YEARAGE, 0), 0, '', patient.PTN_YEARAGE || 'Y ')"
                sSql += "  || DECODE (NVL (patient.PTN_MONTHAGE, 0), 0, '', patient.PTN_MONTHAGE || 'M ')"
                sSql += "  || DECODE (NVL (patient.PTN_DAYAGE, 0), 0, '', patient.PTN_DAYAGE || 'D ')"
                sSql += "     AS PtAge,"
                sSql += "  salutation.sac_alias Salutation,"
                ' A null sex code is treated as 'O' and shown as Other, while a code outside F, M,
                ' T and O falls through DECODE and yields null.
                sSql += "  DECODE (NVL (ptc_sex, 'O'),  'F', 'Female',  'M', 'Male',  'T','Transgender','O','Other')  PtGender "
                sSql += "From VISITDETL,DOCTOR,PATIENT,SPECIALITY,Salutation "
                ' Single quotes in the session value are doubled so the literal stays intact, and
                ' reading Session requires a live HTTP request context.
                sSql += "WHERE  VISITDETL.MH_CODE = '" & Replace(Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")), "'", "''") & "'  AND VISITDETL.DO_CODE = DOCTOR.DO_CODE AND VISITDETL.PT_NO = PATIENT.PT_NO "
                sSql += "AND  patient.sa_code = salutation.sa_code(+) "
                ' A visit qualifies when any of its opdiagnosis rows has OPC_VERIFY null or 'N';
                ' this branch does not apply the date range parameters.
                sSql += "AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE AND VISITDETL.VSC_SLNO IN (SELECT DISTINCT vsc_slno FROM " & sClinicalUser & "opdiagnosis WHERE NVL (OPC_VERIFY, 'N') = 'N') "
                If (Trim(PatientNo) <> "") Then
                    sSql = sSql & "AND VISITDETL.PT_NO = '" & Replace(PatientNo, "'", "''") & "' "
                End If
                sSql += "ORDER BY slno"
            Else
                ' Inpatient columns take the outpatient aliases VSD_DATE and VSC_SLNO so both
                ' result shapes read alike, though this branch has no slno column and adds
                ' IPD_DISC.
                sSql += "SELECT PT_NO,initcap(PTC_PTNAME) PTC_PTNAME,IPD_DATE VSD_DATE,IP_NO VSC_SLNO,initcap(DOC_NAME) DOC_NAME,DP_CODE,IPADMISS.Do_code, "
                sSql += " DECODE (NVL (IPADMISS.PTN_YEARAGE, 0), 0, '', IPADMISS.PTN_YEARAGE || 'Y ') "
                sSql += " || DECODE (NVL (IPADMISS.PTN_MONTHAGE, 0), 0, '', IPADMISS.PTN_MONTHAGE || 'M ') "
                sSql += " || DECODE (NVL (IPADMISS.PTN_DAYAGE, 0), 0, '', IPADMISS.PTN_DAYAGE || 'D ') "
                sSql += "    AS PtAge, "
                sSql += "  salutation.sac_alias Salutation, "
                sSql += "  DECODE (NVL (ptc_sex, 'O'),  'F', 'Female',  'M', 'Male',  'T','Transgender','O','Other')  PtGender,IPADMISS.IPD_DISC "
                sSql += "FROM IPADMISS,DOCTOR,SPECIALITY,Salutation "
                sSql += "WHERE IPADMISS.IPC_MHCODE =  '" & Replace(Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")), "'", "''") & "' AND IPADMISS.DO_CODE = DOCTOR.DO_CODE AND DOCTOR.SP_CODE = SPECIALITY.SP_CODE "
                sSql += "AND  IPADMISS.sa_code = salutation.sa_code(+) "
                sSql += "AND IP_NO IN (SELECT DISTINCT IPNO FROM " & sClinicalUser & "DISCHARGE_DIAGNOSIS "
                sSql += "WHERE NVL (DDC_VERIFY, 'N') = 'N') "
                If (Trim(PatientNo) <> "") Then
                    sSql = sSql & "AND PT_NO = '" & Replace(PatientNo, "'", "''") & "' "
                End If
                ' A date left as Nothing is DateTime.MinValue, so the inclusive discharge-date
                ' range applies only when both bounds are supplied.
                If Not ReqFromDate = Nothing And Not ReqToDate = Nothing Then
                    ' Both bounds use the same fixed day-month-year, 24-hour pattern with
                    ' invariant culture, so the text parses identically regardless of server
                    ' culture.
                    sSql = sSql & "         AND IPADMISS.IPD_DISC BETWEEN  to_date('" & ReqFromDate.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                    sSql = sSql & "                                          AND to_date('" & ReqToDate.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')  "
                End If
                sSql += "ORDER BY IPD_DATE DESC "
            End If

            Command.CommandText = sSql

            Using myReader As OleDb.OleDbDataReader = Command.ExecuteReader()
                _dt.Load(myReader)
            End Using
            myConnection.Close()
            Return _dt
        Catch ex As Exception
            mySettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Get VerifyPendList", ex)
        Finally
            Command.Dispose()
            myConnection.Dispose()
        End Try
    End Function
    Private sClinicalUser As String = ""
End Class
