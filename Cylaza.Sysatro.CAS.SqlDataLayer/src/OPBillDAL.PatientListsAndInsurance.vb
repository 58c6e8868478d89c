' Reads outpatient visit data for the hospital code in the session, and reads and changes a
' patient's insurance, all against an Oracle-style database over OleDb. Every method opens its own
' connection from AppSettings.GetConnectionString and builds SQL text with positional "?" markers.
' OleDb binds these by order, so each AddWithValue call has to follow the order of the markers in
' the finished statement. Failures are written through AppSettings.SaveTextToFile along with the
' request's RawUrl, so each method needs an active HttpContext. Readers return Nothing on failure,
' and ChangeInsurance returns False.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Partial Public Class OPBillDAL

    ''' <summary>
    ''' Returns one row per non-cancelled visit line for the day of FromDate in the session's
    ''' hospital, optionally limited to some doctors. Only FromDate's date is used for the filter.
    ''' The result is ordered by appointment time.
    ''' </summary>
    Public Function GetOutPatientList(ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal UserCode As String = "") As DataTable
        Dim appset As New AppSettings(), cmd As OleDbCommand, Conn As New OleDbConnection(), tbl As New DataTable()
        cmd = New OleDbCommand()
        Dim clinicaluser As String
        Dim SQL As String = ""
        Try
            Conn.ConnectionString = appset.GetConnectionString()
            Conn.Open()
            ' The value from GetClinicalUser is put straight in front of the oppatientconsult
            ' table name in the ConsultStartTime subquery.
            clinicaluser = appset.GetClinicalUser()
            cmd.Connection = Conn


            ' Derived columns: vsc_ent1 is 'C' when vsc_status is set to anything other than 'N';
            ' otherwise it is 'I' if the visit has an INS_SLNO and 'V' if not. The age column uses
            ' years if they are non-zero, then months, then days, so year 0 and month 3 gives "3
            ' M". InfectStatus is 'CN' when the patient's CN row has status 'Y', otherwise 'VL'
            ' for a VL 'Y', and 'N' when neither applies. The date travels as dd/MM/yyyy in the
            ' invariant culture and TO_DATE reads it back with the same mask, so the server
            ' culture does not affect it.
            SQL = SQL & "select to_char(VSD_APPTIME, 'hh12:mi:ss AM') VSD_APPTIME,  " &
            "decode(nvl(SAC_ALIAS,''),'','',SAC_ALIAS||' ')|| INITCAP(PTC_PTNAME) PTC_PTNAME, " &
             "PTC_PTNAME PATIENTNAME, initcap(doctor.DOC_NAME) DOC_NAME, visitdetl.pt_no,  " &
            "nvl(PTC_STANDBY,'N') PTC_STANDBY,  INITCAP (salutation.sac_alias) sac_alias, visitkey.SC_CODE SchemeCode, " &
            "decode(nvl(vsc_status,'N'), 'N',  decode(nvl(visitmast.INS_SLNO,'N'),'N','V','I'),'C')  vsc_ent1, " &
            "VSD_APPTIME VSD_APPDATETIME,  patient.PTC_LOADD1 ,  ptc_mobile, " &
            "ptd_dob,decode(nvl(patient.PTN_YEARAGE,0),0,decode(nvl(patient.PTN_MONTHAGE,0),0, " &
                "to_char(patient.PTN_DAYAGE)||' D', " &
            "to_char(patient.PTN_MONTHAGE)||' M'),to_char(patient.PTN_YEARAGE)||' Yrs') age  , " &
            "decode(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX,  " &
            "VSD_toAPPTIME appto ,to_char(VSD_TOAPPTIME, 'hh12:mi') VSD_TOAPPTIME , VSC_SLNOUNIQ,VSD_BILLGENERATED , " &
            "visitkey.INS_SLNO,visitdetl.do_code,visitmast.VSD_DATE,trunc(visitmast.VSD_DATE)visitdate, " &
            "visitmast.vsc_ent,nvl(vsc_status,'P') vsc_status,nvl((select max(nvl(VSC_INSPENDAPPROVAL,'N')) from " &
            "visit_doctors where visit_doctors.VSC_SLNOUNIQ = visitmast.VSC_SLNOUNIQ and  " &
            "visit_doctors.do_code = visitdetl.do_code ),'N') ins_pendapproal, " &
            "nvl((select max(nvl(vsc_reopened,'N')) from visit_doctors  " &
            "where visit_doctors.VSC_SLNOUNIQ = visitmast.VSC_SLNOUNIQ and  " &
            "visit_doctors.do_code = visitdetl.do_code ),'N') vsc_reopen,to_char(visitmast.VSD_DATE, 'hh12:mi:ss AM')visit,visitdetl.vsn_token, " &
        "PATIENT.PTC_PATIENTIMAGENAME PATIENTPHOTO,VSC_FIRST, INITCAP (patient.PTC_NATIONALITY) Nationality, " &
            "NVL (visitkey.EMERGENCY_REG, 'N') EMERGENCY,NVL (VISITMAST.EMERGENCY_VISIT, 'N') EMERGENCY_VISIT,visitdetl.vsc_slno,patient.PTN_YEARAGE,patient.PTN_MONTHAGE MONTHAGE,patient.PTN_DAYAGE DAYAGE,nvl(patient.ptc_pttype,'NO') pttype, " &
            " Nvl(Vsc_Followup,'N') Vsc_Followup,nvl(vsc_reopenstatus,'N') vsc_reopenstatus,visitdetl.VSN_SERIALNO,Nvl(Visitdetl.Bk_Slno,0) Bk_Slno, " &
            " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y', 'CN', " &
            " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,  " &
            " (select min(CONSULT_START_DATE) from " & clinicaluser & "oppatientconsult where vsc_slno=visitdetl.vsc_slno and do_code=visitdetl.do_code) ConsultStartTime, " &
            " (select nvl(ADC_APPTYPE,'D') ADC_APPTYPE from advbookblck where advbookblck.bk_slno=Visitdetl.Bk_Slno And Visitdetl.Mh_Code = advbookblck.mh_code And Nvl(Adc_Cancel,'N') = 'N') ADC_APPTYPE,visitmast.VSC_MLC  " &
           "from visitmast, visitdetl, patient,doctor,salutation ,visitkey  " &
            "where visitmast.vsc_slno= visitdetl.vsc_slno and visitdetl.pt_no = patient.pt_no and " &
            "doctor.do_code =   visitdetl.do_code and salutation.sa_code = patient.sa_code and " &
            "visitkey.VSC_SLNO = VSC_SLNOUNIQ and visitmast.mh_code = ? and  " &
            "nvl(visitdetl.vsc_cancel,'N')='N'  and visitdetl.vsd_date = TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            ' This value binds to the "visitmast.mh_code = ?" marker. It is added before any
            ' doctor codes because that marker comes earlier in the text than the IN list.
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))

            ' A DoCode of "0" means all doctors. Any other value is treated as a comma-separated
            ' list of doctor codes.
            If DoCode <> "0" Then
                Dim codeMarks As New List(Of String)
                ' Each code gets its own marker and parameter, in the same order. For example,
                ' "D1,D2" produces "in (?,?)" bound to D1 and D2 after the hospital code. The
                ' codes are not trimmed, so a space after a comma stays part of the next code.
                For Each code As String In DoCode.Split(","c)
                    codeMarks.Add("?")
                    cmd.Parameters.AddWithValue("?", code)
                Next
                SQL = SQL & "         AND visitdetl.do_Code in (" & String.Join(",", codeMarks) & ")  "

            End If

            ' VSD_APPDATETIME is the raw appointment time selected above, so rows sort by time of
            ' day first and then by visit date.
            SQL = SQL & " ORDER BY VSD_APPDATETIME, visitmast.VSD_DATE "


            cmd.CommandText = SQL
            Using drVis As OleDbDataReader = cmd.ExecuteReader()
                tbl.Load(drVis)
            End Using
            Conn.Close()
            Return tbl
        Catch ex As Exception
            ' The error is logged with the declaring type, method name, message and request URL.
            ' The caller gets Nothing rather than an exception.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, , )
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts non-cancelled visit lines for one hospital between two dates, giving one row per
    ''' status label (opdefin) with its count (opcount).
    ''' </summary>
    Public Function getDashboard(ByVal Hospital As String, dFromDate As Date, dTodate As Date) As DataTable
        Dim appSet As New AppSettings(), Conn As New OleDbConnection(), cmd As New OleDbCommand(), tbl As New DataTable()
        Dim SQL As String = ""

        Try
            Conn.ConnectionString = appSet.GetConnectionString()
            Conn.Open()

            cmd.Connection = Conn

            ' A null status counts as 'P' (Pending). Any status other than P, O, C or S gets a
            ' NULL label, and all such rows form a single group. COUNT is taken over the NVL'd
            ' value, so every row in a group is counted. The GROUP BY repeats the CASE because a
            ' column alias cannot be used there.
            SQL = SQL & "  SELECT CASE " &
            "            WHEN NVL (visitdetl.vsc_status, 'P') = 'P' " &
            "            THEN " &
            "               'Pending Out-Patients' " &
            "            WHEN NVL (visitdetl.vsc_status, 'P') = 'O' " &
            "            THEN " &
            "               'Completed' " &
            "            WHEN NVL (visitdetl.vsc_status, 'P') = 'C' " &
            "            THEN " &
            "               'Consulted' " &
            "            WHEN NVL (visitdetl.vsc_status, 'P') = 'S' " &
            "            THEN " &
            "               'Being Seen' " &
            "         END " &
            "            opdefin, " &
            "       COUNT (NVL (visitdetl.vsc_status, 'P'))      opcount " &
            "    FROM visitdetl " &
            "   WHERE    NVL (visitdetl.vsc_cancel, 'N') <> 'C' " &
            "         AND visitdetl.vsd_date BETWEEN TO_DATE ('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') " &
            "                                    AND TO_DATE ('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') " &
            "         AND visitdetl.MH_CODE = ? " &
            "GROUP BY CASE " &
            "            WHEN NVL (visitdetl.vsc_status, 'P') = 'P' " &
            "            THEN " &
            "               'Pending Out-Patients' " &
            "            WHEN NVL (visitdetl.vsc_status, 'P') = 'O' " &
            "            THEN " &
            "               'Completed' " &
            "            WHEN NVL (visitdetl.vsc_status, 'P') = 'C' " &
            "            THEN " &
            "               'Consulted' " &
            "            WHEN NVL (visitdetl.vsc_status, 'P') = 'S' " &
            "            THEN " &
            "               'Being Seen' " &
            "         END "
            ' A Nothing hospital code is bound as an empty string. It goes to the only marker, the
            ' MH_CODE filter, since both dates are inlined as literals.
            cmd.Parameters.AddWithValue("?", If(Hospital, ""))


            cmd.CommandText = SQL
            Using dreader As OleDbDataReader = cmd.ExecuteReader()
                tbl.Load(dreader)
            End Using
            Conn.Close()
            Return tbl

        Catch ex As Exception
            ' On failure this block does not return a value, so the function ends and returns
            ' Nothing.
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, , )
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Splits non-cancelled visit lines for one hospital between two dates into Old Patient and New
    ''' Patient counts.
    ''' </summary>
    Public Function GetPatientList(ByVal Hospital As String, dFromDate As Date, dTodate As Date) As DataTable
        Dim appSet As New AppSettings(), Conn As New OleDbConnection(), cmd As New OleDbCommand(), tbl As New DataTable()
        Dim SQL As String = ""

        Try
            Conn.ConnectionString = appSet.GetConnectionString()
            Conn.Open()

            cmd.Connection = Conn

            ' A VSC_FIRST of 'R' is labelled Old Patient, and every other value, including null,
            ' is labelled New Patient. COUNT takes the raw VSC_FIRST, so rows with a null
            ' VSC_FIRST fall into New Patient but do not add to opcount.
            SQL = " SELECT CASE " &
            "            WHEN NVL (visitdetl.VSC_FIRST, 'N') = 'R'  " &
            "            THEN " &
            "               'Old Patient' " &
            "           else " &
            "           'New Patient' " &
            "         END " &
            "            opdefin, " &
            "               COUNT (visitdetl.VSC_FIRST ) opcount " &
            "    FROM visitdetl " &
            "   WHERE    NVL (visitdetl.vsc_cancel, 'N') <> 'C' " &
            "         AND visitdetl.vsd_date BETWEEN TO_DATE ('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') " &
            "                                    AND TO_DATE ('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') " &
            "         AND visitdetl.MH_CODE = ? " &
            "         GROUP BY  CASE " &
            "            WHEN NVL (visitdetl.VSC_FIRST, 'N') = 'R'  " &
            "            THEN " &
            "               'Old Patient' " &
            "           else " &
            "           'New Patient' " &
            "         END  "
            ' This is the only positional marker, the MH_CODE filter. A Nothing hospital code is
            ' bound as an empty string.
            cmd.Parameters.AddWithValue("?", If(Hospital, ""))


            cmd.CommandText = SQL
            Using dreader As OleDbDataReader = cmd.ExecuteReader()
                tbl.Load(dreader)
            End Using
            Conn.Close()
            Return tbl

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, , )
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a patient's insurance policies with a status column. Policies whose IND_PTO is before
    ''' the database's current time show as Expired. All others show as Active, including those with
    ''' a null IND_PTO, because that comparison is not true.
    ''' </summary>
    Public Function GetInsuranceList(ByVal ptno As String, ByVal mhcode As String) As DataTable
        Dim appSet As New AppSettings(), Conn As New OleDbConnection(), cmd As New OleDbCommand(), tbl As New DataTable()
        Dim SQL As String = ""

        Try
            Conn.ConnectionString = appSet.GetConnectionString()
            Conn.Open()

            cmd.Connection = Conn

            ' A missing "Multi" app setting is treated as "N". That value selects the single-query
            ' form below, and any other value selects the UNION form.
            Dim dsval As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(dsval) Then
                dsval = "N"
            End If

            ' ExecuteScalar returns the first column of the first HOSPITAL row. Convert.ToString
            ' turns a missing row or a null value into an empty string, which counts as not
            ' central. This runs before any parameters are added, so the same command can be
            ' reused afterwards.
            SQL = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = SQL
            Dim hochk As Object = Convert.ToString(cmd.ExecuteScalar())
            ' In this branch the TPA join is an outer join (+). Policies with no TPA therefore
            ' still appear, with a null TPA_NAME, and policies are matched to the patient's policy
            ' on IN_CODE.
            If dsval = "N" Then

                SQL = " select distinct PATINSURANCE.INS_SLNO ,PATINSURANCE.TP_CODE ,PATINSURANCE.IN_CODE ,PATINSURANCE.PO_CODE ,PATINSURANCE.INS_POLICYNO , " &
              "PATINSURANCE.POC_TYPE ,PATINSURANCE.IND_PFDATE ,to_char(PATINSURANCE.IND_PTO,'dd/MM/yyyy')IND_PTO ,INSURANCEMASTER.INC_DESC , " &
              "TPAMASTER.TPA_NAME,POLICYMASTER.POC_NAME, POLICYMASTER.SC_CODE, " &
              " CASE  " &
              "            WHEN PATINSURANCE.IND_PTO <sysdate  " &
              "            THEN  " &
              "              'Expired' " &
              "              else " &
              "               'Active'  " &
              "         END  stat " &
              "from patinsurance,insurancemaster,TPAMASTER ,POLICYMASTER " &
              "where INSURANCEMASTER.IN_CODE =PATINSURANCE.IN_CODE  and " &
              "(POLICYMASTER.IN_CODE =PATINSURANCE.IN_CODE and POLICYMASTER.PO_CODE =PATINSURANCE.PO_CODE ) and " &
              "TPAMASTER.TP_CODE (+)=PATINSURANCE.TP_CODE  and " &
              "PATINSURANCE.PT_NO =? "
                cmd.Parameters.AddWithValue("?", If(ptno, ""))
                ' Only when the HOSPITAL flag is "Y" is the list narrowed to the given hospital,
                ' on both the patient policy and the policy master. The two mhcode parameters
                ' follow ptno in marker order.
                If hochk = "Y" Then
                    SQL = SQL & " and PATINSURANCE.PTC_MHCODE =? "
                    cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                    SQL = SQL & " and policymaster.mh_code = ?"
                    cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                End If
            Else

                ' The first half of the UNION covers policies without a TPA (tp_code is null).
                ' These are matched on IN_CODE, and blank TP_CODE and TPA_NAME columns are
                ' supplied so both halves have the same shape.
                SQL = " select distinct PATINSURANCE.INS_SLNO ,'' TP_CODE ,PATINSURANCE.IN_CODE ,PATINSURANCE.PO_CODE ,PATINSURANCE.INS_POLICYNO , " &
            "PATINSURANCE.POC_TYPE ,PATINSURANCE.IND_PFDATE ,to_char(PATINSURANCE.IND_PTO,'dd/MM/yyyy')IND_PTO ,INSURANCEMASTER.INC_DESC , " &
            "'' TPA_NAME,POLICYMASTER.POC_NAME, POLICYMASTER.SC_CODE, " &
            " CASE  " &
                "            WHEN PATINSURANCE.IND_PTO <sysdate  " &
                "            THEN  " &
                "              'Expired' " &
                "              else " &
                "               'Active'  " &
                "         END  stat " &
            "from patinsurance,insurancemaster,POLICYMASTER " &
            "where INSURANCEMASTER.IN_CODE =PATINSURANCE.IN_CODE  and " &
            " POLICYMASTER.IN_CODE =PATINSURANCE.IN_CODE and POLICYMASTER.PO_CODE =PATINSURANCE.PO_CODE and " &
            " patinsurance.tp_code is null and PATINSURANCE.PT_NO =? "
                ' The parameter order has to follow the markers across both halves: ptno, mhcode,
                ' mhcode for this half, then the same three again for the TPA half.
                cmd.Parameters.AddWithValue("?", If(ptno, ""))
                SQL = SQL & " and PATINSURANCE.PTC_MHCODE =? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                SQL = SQL & " and policymaster.mh_code = ?"
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                ' The second half covers TPA policies. These are matched to the policy master on
                ' tp_code and PO_CODE, with an inner join to TPAMASTER. UNION ALL keeps rows that
                ' both halves might return.
                SQL = SQL & " Union all " & _
             "  select distinct PATINSURANCE.INS_SLNO ,PATINSURANCE.TP_CODE ,PATINSURANCE.IN_CODE ,PATINSURANCE.PO_CODE ,PATINSURANCE.INS_POLICYNO , " &
             "PATINSURANCE.POC_TYPE ,PATINSURANCE.IND_PFDATE ,to_char(PATINSURANCE.IND_PTO,'dd/MM/yyyy')IND_PTO ,INSURANCEMASTER.INC_DESC , " &
             "TPAMASTER.TPA_NAME,POLICYMASTER.POC_NAME, POLICYMASTER.SC_CODE, " &
             " CASE  " &
             "            WHEN PATINSURANCE.IND_PTO <sysdate  " &
             "            THEN  " &
             "              'Expired' " &
             "              else " &
             "               'Active'  " &
             "         END  stat " &
             " from patinsurance,insurancemaster,TPAMASTER ,POLICYMASTER " &
             " where INSURANCEMASTER.IN_CODE =PATINSURANCE.IN_CODE  and " &
             " (POLICYMASTER.tp_CODE =PATINSURANCE.tp_CODE and POLICYMASTER.PO_CODE =PATINSURANCE.PO_CODE ) and " &
             " TPAMASTER.TP_CODE=PATINSURANCE.TP_CODE  and " &
             " PATINSURANCE.PT_NO =? "
                cmd.Parameters.AddWithValue("?", If(ptno, ""))
                SQL = SQL & " and PATINSURANCE.PTC_MHCODE =? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                SQL = SQL & " and policymaster.mh_code = ?"
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))

            End If
            ' CommandText is set only here, after the scalar lookup above, so the parameters added
            ' in either branch bind to this statement.
            cmd.CommandText = SQL
            Using dreader As OleDbDataReader = cmd.ExecuteReader()
                tbl.Load(dreader)
            End Using
            Conn.Close()
            Return tbl

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, , )
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Moves a visit onto another insurance, or clears it, inside one transaction. It first calls
    ''' Proc_Changeinsurance and then updates the insurance serial and scheme code on VISITKEY and
    ''' VISITMAST. It returns True only if all three statements run and the commit succeeds.
    ''' </summary>
    Public Function ChangeInsurance(ByVal ptno As String, ByVal mhcode As String, ByVal vscslno As String, ByVal sccode As String, ByVal docode As String, ByVal insslno As String) As Boolean
        Dim appset As New AppSettings(), cmd As New OleDbCommand(), Conn As New OleDbConnection(), trans As OleDbTransaction
        Dim strSql As String = ""

        Dim setdal As SettingsDAL
        setdal = New SettingsDAL()

        Try
            Conn.ConnectionString = appset.GetConnectionString()
            Conn.Open()
            cmd.Connection = Conn
            ' The transaction has to be attached to the command before the first execute. After
            ' that, all three statements share it, and the later failure paths never reach Commit.
            trans = Conn.BeginTransaction()
            cmd.Transaction = trans


            ' The procedure is wrapped in an anonymous PL/SQL block. Its six positional arguments
            ' are bound in the order visit serial, patient number, doctor code, hospital code,
            ' scheme code, insurance serial.
            strSql = " BEGIN Proc_Changeinsurance(?,?,?,?,?,?); END;"
            cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(docode, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.Parameters.AddWithValue("?", If(sccode, ""))
            cmd.Parameters.AddWithValue("?", If(insslno, ""))

            cmd.CommandText = strSql
            Dim i1, j, k As Integer

            i1 = cmd.ExecuteNonQuery()

            ' The parameters are cleared before each statement so that earlier values do not shift
            ' onto the next statement's positional markers.
            cmd.Parameters.Clear()
            ' Both insslno and sccode have to be non-empty to set values. If either is empty or
            ' Nothing (VB compares Nothing as equal to ""), both columns are set to NULL, which
            ' detaches the visit from insurance.
            If insslno <> "" And sccode <> "" Then
                strSql = " update VISITKEY set ins_slno=? ,sc_code=? where VSC_SLNO=?"
                cmd.Parameters.AddWithValue("?", insslno)
                cmd.Parameters.AddWithValue("?", sccode)
                cmd.Parameters.AddWithValue("?", If(vscslno, ""))

            Else
                strSql = " update VISITKEY set ins_slno=NULL ,sc_code=NULL where VSC_SLNO=?"
                cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            End If


            cmd.CommandText = strSql
            j = cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            ' VISITMAST is keyed by VSC_SLNOUNIQ, while VISITKEY above is keyed by VSC_SLNO. Both
            ' use the same vscslno value and follow the same set-or-clear rule, so the two tables
            ' stay consistent.
            If insslno <> "" And sccode <> "" Then
                strSql = " update Visitmast set ins_slno=? ,sc_code=? where VSC_SLNOUNIQ=?"
                cmd.Parameters.AddWithValue("?", insslno)
                cmd.Parameters.AddWithValue("?", sccode)
                cmd.Parameters.AddWithValue("?", If(vscslno, ""))

            Else
                strSql = " update Visitmast set ins_slno=NULL ,sc_code=NULL where VSC_SLNOUNIQ=?"
                cmd.Parameters.AddWithValue("?", If(vscslno, ""))
            End If

            cmd.CommandText = strSql
            k = cmd.ExecuteNonQuery()

            ' Commit runs only after all three statements succeed. If any of them throws, control
            ' goes to Catch without committing, and the Finally block disposes the connection.
            trans.Commit()

            Conn.Close()
            Return True

        Catch ex As Exception
            ' Logs the error and returns False, so callers must check the result.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, , )
            Return False
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the validity dates (IND_PFDATE, IND_PTO) of the insurance policy with the given
    ''' serial. The result is an empty table if no policy has that serial, and Nothing if the query
    ''' fails.
    ''' </summary>
    Public Function CheckInsDate(ByVal insslno As String) As DataTable
        Dim appSet As New AppSettings(), Conn As New OleDbConnection(), cmd As New OleDbCommand()
        Dim SQL As String = ""
        Dim tbl As New DataTable()
        Try
            Conn.ConnectionString = appSet.GetConnectionString()
            Conn.Open()

            cmd.Connection = Conn


            ' A Nothing serial is bound as an empty string.
            SQL = " Select INS_SLNO,IND_PTO,IND_PFDATE from PATINSURANCE where INS_SLNO = ?  "
            cmd.Parameters.AddWithValue("?", If(insslno, ""))


            cmd.CommandText = SQL

            Using dReader As OleDbDataReader = cmd.ExecuteReader()
                tbl.Load(dReader)
            End Using
            ' The connection is not closed here. The Finally block disposes it after the table has
            ' been filled.
            Return tbl

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, , )
            Return Nothing

        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function

End Class
