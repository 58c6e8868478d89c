' Reads inpatient data from an Oracle database over OleDb for the partial IPAdmissionDAL class. It
' returns an emergency flag for a patient's latest visit on a given day, the ward list of current
' admissions, and an organisation-unit code from the inpatient parameters. Each method opens its
' own connection from AppSettings.GetConnectionString, adds values for its positional ?
' placeholders in the order they appear in the SQL text, and disposes the command and connection
' in Finally. GetIPList also reads the hospital code from the web session and a table prefix from
' AppSettings.GetClinicalUser. Exceptions are logged through SaveTextToFile and turned into a
' fallback return value instead of being rethrown.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.CoreComponent
Partial Public Class IPAdmissionDAL
    ''' <summary>
    ''' Returns the EMERGENCY_REG value, read through NVL, of the patient's highest-numbered visit
    ''' dated on currdate. It returns "N" when that day has no visit, and a caught exception also
    ''' yields "N".
    ''' </summary>
    Public Function CheckForEmergency(ByVal ptNo As String, ByVal currdate As DateTime) As String
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim str As String = ""
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            ' The inner MAX picks the largest VSC_SLNO among that day's visits for the patient,
            ' and the outer query returns the VISITKEY row(s) with that number; only the first row
            ' is read below.
            sSql = "Select NVL(EMERGENCY_REG,'N') EMERGENCY, VSC_SLNO, VSD_DATE "
            sSql += " FROM VISITKEY "
            sSql += " WHERE PT_NO =? AND VSC_SLNO IN( (SELECT MAX(V.VSC_SLNO) FROM VISITKEY V WHERE  V.PT_NO =? "
            ' OleDb binds by position, not by name, so the two values fill the outer PT_NO ? and
            ' then the subquery's V.PT_NO ?. Appending "" turns a Nothing ptNo into an empty
            ' string.
            oleDbCommand.Parameters.AddWithValue("?", ptNo & "")
            oleDbCommand.Parameters.AddWithValue("?", ptNo & "")
            ' The day window is written into the text as literals, not parameters. currdate is
            ' formatted with the invariant culture so the text fits the 'dd/MM/yyyy' mask on any
            ' server culture. The window runs from midnight to 23:59:59 of that day, so the time
            ' part of currdate is ignored.
            sSql += " AND V.VSD_DATE BETWEEN TO_DATE('" & currdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            sSql += " and TO_DATE('" & currdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) )"
            oleDbCommand.Connection = oleDbConnection
            oleDbCommand.CommandText = sSql
            Using dr As OleDbDataReader = oleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            ' With no matching visit, dt has no rows, which is why "N" is set here; a row whose
            ' flag is null already arrives as 'N' through NVL.
            If dt.Rows.Count > 0 Then
                str = dt.Rows(0).Item("EMERGENCY").ToString()
            Else
                str = "N"
            End If
            oleDbConnection.Close()
            Return str
        Catch ex As Exception
            ' The log entry carries the declaring type and method name via reflection plus the raw
            ' URL of the current HTTP request.
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return "N"
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per matching bed allocation of current admissions at the session's hospital,
    ''' newest admission first, optionally limited to the comma-separated nursing-station codes in
    ''' nsCode. Dishours sets the look-back window, sFrom "BS" widens the accepted occupancy types,
    ''' and PatientType "REF" adds transfer and cross-visit rows.
    ''' </summary>
    Public Function GetIPList(ByVal Gddate As DateTime, Optional ByVal nsCode As String = "", Optional ByVal PatientType As String = "", Optional ByVal Dishours As String = "", Optional ByVal sFilter As String = "", Optional ByVal sFrom As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim usercode As String = ""
        Dim dataT As New DataTable
        Dim sSql As String = ""
        Dim nsCodes As String() = New String() {}
        Dim nsMarks As String = ""
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()
            ' Whatever GetClinicalUser returns is prepended directly to the IPPATIENTCONSULT and
            ' ippatientrounds table names in every branch, so it becomes part of those names.
            usercode = appSettings.GetClinicalUser()
            oleDbCommand.Connection = oleDbConnection
            ' Builds one ? per code so that each code binds as its own parameter. For example,
            ' "W1,W2" gives nsCodes {"W1","W2"} and nsMarks "?,?". The same array is bound again
            ' in every branch that repeats the IN list.
            If nsCode <> "" Then
                nsCodes = nsCode.Split(","c)
                nsMarks = String.Join(",", nsCodes.Select(Function(c) "?"))
            End If
            ' The first branch lists admissions under their admitting doctor. Its columns must
            ' match the two REF branches below in count and order. That is why constants such as
            ' NULL TRD_DATE and '' CV_SLNO stand in for columns only the other branches fill.
            sSql = "SELECT Rmall.Rmc_Occupby,IPADMISS.ip_no, "
            sSql += "       IPADMISS.pt_no, "
            sSql += "       IPADMISS.do_code Docode, "
            sSql += "       IPADMISS.IPD_DATE, "
            sSql += " initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) ptname ,"
            sSql += "       NURSTATION.nsc_alias, "
            sSql += "       IPADMISS.IPC_CURSTATUS, "
            sSql += "       NURSTATION.NSC_DESC, "
            sSql += "       IPADMISS.PTN_YEARAGE, "
            sSql += "       IPADMISS.ptn_monthage, "
            sSql += "       IPADMISS.ptn_dayage, "
            sSql += "       IPADMISS.PTC_SEX, "
            sSql += "       IPADMISS.PTD_DOB, "
            sSql += "       Rmall.bd_code, "
            sSql += "       bed.BDC_NO, "
            sSql += "       ADMNREASON.rsc_desc, "
            sSql += "       INITCAP (salutation.sac_alias) sac_alias, "
            sSql += "       ipadmiss.ipc_status, "
            sSql += "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
            sSql += "       ipadmiss.PTC_CARETYPE, "
            sSql += "       NULL TRD_DATE, "
            sSql += "       '' cvc_close, "
            sSql += "       '' CV_SLNO, "
            sSql += "       '' TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "
            ' OTHDIAGNOSIS is the trimmed diagnosis of the consult with the highest opn_key for
            ' this doctor, patient and admission number. RoundsCnt counts today's rounds for the
            ' same three keys, with "today" taken from the application server's clock.
            sSql += "        ( Select trim(DIAGNOSIS) From " & usercode & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & usercode & "IPPATIENTCONSULT where DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no)) OTHDIAGNOSIS, "
            sSql += "        (select count(*) RoundsCnt from " & usercode & "ippatientrounds where trunc(vsd_date)=TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  and DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no) RoundsCnt,Doc_Name, "
            ' InfectStatus is 'CN' when the patient's CN row has status 'Y', otherwise 'VL' when
            ' the VL row has 'Y', otherwise 'N'; CN wins if both are set. Each scalar subquery may
            ' return at most one row per patient and type, or Oracle raises an error.
            sSql += " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
            sSql += "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,  "
            sSql += "  NVL(patient.ptc_pttype,'NO') pttype ,CUSTOMER.CUC_NAME,CUSTOMER.CU_CODE, "
            ' SurgeryReqcount counts the patient's surgery requests dated from midnight today
            ' onward whose status is neither 'C' nor 'P'; a null status is read as 'N' and is
            ' therefore counted.
            sSql += "Nvl((Select Count(*) From Patsurreqmast Where Rq_Surdate >= To_date(to_char(Sysdate,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sSql += "And Patsurreqmast.Pt_No = Patient.Pt_No And Nvl(Rq_Status,'N') Not In ('C','P')),0) SurgeryReqcount,Ipadmiss.Ipc_Mlc,Ipadmiss.Pkc_Status,SCHEMEMAST.SCC_DESC,initcap(usc_name) usc_name "
            sSql += "  FROM IPADMISS, "
            sSql += "       ADMNREASON, "
            sSql += "       NURSTATION, "
            sSql += "       bed, "
            sSql += "       salutation, "
            sSql += "       Patient, "
            sSql += "       Doctor,CUSTOMER,SCHEMEMAST,Rmall,users "
            sSql += " WHERE  "
            sSql += "       IPADMISS.PT_NO = PATIENT.PT_NO "
            sSql += " AND IPADMISS.SA_CODE = SALUTATION.SA_CODE"
            sSql += "       AND IPADMISS.do_code = Doctor.do_code "
            ' A non-empty, non-zero Dishours moves the cutoff back that many hours. At 14:30 with
            ' "6", the cutoff text is 08:30:00 AM, written in 12-hour form with AM/PM to fit the
            ' 'hh:mi:ss am' mask. Otherwise the cutoff is midnight today. NVL treats a null
            ' IPD_DISC as SYSDATE, so such rows pass.
            If Dishours <> "" AndAlso Dishours <> 0 Then
                sSql += "       AND NVL (IPD_DISC, SYSDATE) >= TO_DATE ('" & DateTime.Now.AddHours(-Dishours).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
            Else
                sSql += "       AND NVL (IPD_DISC, SYSDATE) >= TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
            End If
            sSql += "       AND Rmall.bd_code = bed.bd_code "
            sSql += "       AND Rmall.Ip_No = Ipadmiss.Ip_No "
            ' Only Rmall rows with a null rmc_relesetype are joined, and an admission holding
            ' several such rows appears once per row.
            sSql += "       AND rmall.rmc_relesetype IS NULL "
            ' "BS" accepts occupancy types 'P' and 'B'; any other sFrom value, including the empty
            ' default, accepts 'P' only. Each branch repeats this switch.
            If sFrom = "BS" Then
                sSql += "       AND rmall.rmc_occupby IN ('P', 'B') "
            Else
                sSql += "       AND rmall.rmc_occupby IN ('P') "
            End If
            sSql += "       AND bed.ns_code = NURSTATION.ns_code "
            sSql += "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
            sSql += "       AND ipadmiss.sa_code = salutation.sa_code "
            ' This ? comes before any nursing-station ?s in the text, so hoCode is added before
            ' the codes. A null or 'N' IPC_STATUS passes the DECODE. Any other value equal to its
            ' own trim maps to '' and fails the comparison with 'N'.
            sSql += "       AND ipadmiss.IPC_MHCODE=? AND  DECODE(nvl(IPADMISS.IPC_STATUS,'N'),'N','N',Trim(IPADMISS.IPC_STATUS),'','N') ='N' "
            ' Each branch has its own hoCode ? and so adds its own value; a missing session entry
            ' binds as an empty string.
            oleDbCommand.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("hoCode")) & "")
            If nsCode <> "" Then
                sSql += "      And NURSTATION.ns_code in (" & nsMarks & ") "
                For Each code As String In nsCodes
                    oleDbCommand.Parameters.AddWithValue("?", code)
                Next
            End If
            ' The (+) marks Oracle outer joins, so admissions without a customer, scheme or user
            ' still appear, with null CUC_NAME, SCC_DESC or usc_name.
            sSql += "    AND IPADMISS.CU_CODE=CUSTOMER.CU_CODE(+) "
            sSql += "    AND ipadmiss.SC_CODE=SCHEMEMAST.SC_CODE(+) "
            sSql += "       AND IPADMISS.us_code = users.us_code(+) "
            ' "REF" appends two more branches with UNION ALL, which keeps duplicates. A patient
            ' can therefore appear under the admitting doctor, once per transferdoc row and once
            ' per qualifying cross visit, each with its own Docode.
            If PatientType = "REF" Then
                sSql += "UNION ALL "
                sSql += "SELECT Rmall.Rmc_Occupby,IPADMISS.ip_no, "
                sSql += "       IPADMISS.pt_no, "
                ' Here Docode, the consult diagnosis and the rounds count follow the doctor in
                ' transferdoc.tr_crdocode instead of the admitting doctor. TRD_DATE and TR_SLNO
                ' carry real values rather than placeholders.
                sSql += "       transferdoc.tr_crdocode Docode, "
                sSql += "       IPADMISS.IPD_DATE, "
                sSql += " initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) ptname ,"
                sSql += "       NURSTATION.nsc_alias, "
                sSql += "       IPADMISS.IPC_CURSTATUS, "
                sSql += "       NURSTATION.NSC_DESC, "
                sSql += "       IPADMISS.PTN_YEARAGE, "
                sSql += "       IPADMISS.ptn_monthage, "
                sSql += "       IPADMISS.ptn_dayage, "
                sSql += "       IPADMISS.PTC_SEX, "
                sSql += "       IPADMISS.PTD_DOB, "
                sSql += "       Rmall.bd_code, "
                sSql += "       bed.BDC_NO, "
                sSql += "       ADMNREASON.rsc_desc, "
                sSql += "       INITCAP (salutation.sac_alias) sac_alias, "
                sSql += "       ipadmiss.ipc_status, "
                sSql += "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
                sSql += "       ipadmiss.PTC_CARETYPE, "
                sSql += "       TRD_DATE, "
                sSql += "       '' cvc_close, "
                sSql += "       '' CV_SLNO, "
                sSql += "       TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "
                sSql += "        ( Select trim(DIAGNOSIS) From " & usercode & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & usercode & "IPPATIENTCONSULT where DO_CODE=  transferdoc.tr_crdocode AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no)) OTHDIAGNOSIS, "
                sSql += "        (select count(*) RoundsCnt from " & usercode & "ippatientrounds where trunc(vsd_date)=TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  and DO_CODE=  transferdoc.tr_crdocode AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no) RoundsCnt,Doc_Name, "
                sSql += " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
                sSql += "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,  "
                sSql += "  NVL(patient.ptc_pttype,'NO') pttype,CUSTOMER.CUC_NAME,CUSTOMER.CU_CODE, "
                sSql += "Nvl((Select Count(*) From Patsurreqmast Where Rq_Surdate >= To_date(to_char(Sysdate,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSql += "And Patsurreqmast.Pt_No = Patient.Pt_No And Nvl(Rq_Status,'N') Not In ('C','P')),0) SurgeryReqcount,Ipadmiss.Ipc_Mlc,Ipadmiss.Pkc_Status,SCHEMEMAST.SCC_DESC,initcap(usc_name) usc_name "
                sSql += "  FROM IPADMISS, "
                sSql += "       ADMNREASON, "
                sSql += "       NURSTATION, "
                sSql += "       bed, "
                sSql += "       salutation, "
                sSql += "       transferdoc, "
                sSql += "       Patient, "
                sSql += "       Doctor ,CUSTOMER,SCHEMEMAST,Rmall,users "
                sSql += " WHERE   "
                sSql += "       IPADMISS.PT_NO = PATIENT.PT_NO "
                sSql += " AND IPADMISS.SA_CODE = SALUTATION.SA_CODE"
                sSql += "       AND  transferdoc.tr_crdocode = Doctor.do_code "
                If Dishours <> "" AndAlso Dishours <> 0 Then
                    ' The same hour arithmetic as in the first branch applies, but to TRD_DATE; a
                    ' null TRD_DATE is compared as SYSDATE.
                    sSql += "       AND NVL (TRD_DATE, SYSDATE) >= TO_DATE ('" & DateTime.Now.AddHours(-Dishours).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
                Else
                    sSql += "       AND NVL (TRD_DATE, SYSDATE) >= TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                End If
                sSql += "       AND Rmall.bd_code = bed.bd_code "
                sSql += "       AND Rmall.Ip_No = Ipadmiss.Ip_No "
                sSql += "       AND rmall.rmc_relesetype IS NULL "
                If sFrom = "BS" Then
                    sSql += "       AND rmall.rmc_occupby IN ('P', 'B') "
                Else
                    sSql += "       AND rmall.rmc_occupby IN ('P') "
                End If
                sSql += "       AND bed.ns_code = NURSTATION.ns_code "
                sSql += "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
                sSql += "       AND ipadmiss.sa_code = salutation.sa_code "
                sSql += "       AND ipadmiss.ip_no = transferdoc.ip_no "
                ' As in the first branch, hoCode is bound before the nursing-station codes because
                ' its ? comes first in this branch's text.
                sSql += "       AND ipadmiss.IPC_MHCODE=? AND  DECODE(nvl(IPADMISS.IPC_STATUS,'N'),'N','N',Trim(IPADMISS.IPC_STATUS),'','N') ='N' "
                oleDbCommand.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("hoCode")) & "")
                If nsCode <> "" Then
                    sSql += "      And NURSTATION.ns_code in (" & nsMarks & ") "
                    For Each code As String In nsCodes
                        oleDbCommand.Parameters.AddWithValue("?", code)
                    Next
                End If
                sSql += "    AND IPADMISS.CU_CODE=CUSTOMER.CU_CODE(+) "
                sSql += "    AND ipadmiss.SC_CODE=SCHEMEMAST.SC_CODE(+) "
                sSql += "       AND ipadmiss.us_code = users.us_code(+) "
                sSql += "UNION ALL "
                ' The cross-visit branch takes ip_no, Docode and CV_SLNO from PATCROSSVISIT. It
                ' reports the cross visit's status in the ipc_status column, with null read as
                ' 'P', and shows cvc_close as 'N' when it is null.
                sSql += "SELECT Rmall.Rmc_Occupby,PATCROSSVISIT.ip_no, "
                sSql += "       IPADMISS.pt_no, "
                sSql += "       PATCROSSVISIT.DO_CODE Docode, "
                sSql += "       IPADMISS.IPD_DATE, "
                sSql += " initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || IPADMISS.PTC_PTNAME) ptname ,"
                sSql += "       NURSTATION.nsc_alias, "
                sSql += "       IPADMISS.IPC_CURSTATUS, "
                sSql += "       NURSTATION.NSC_DESC, "
                sSql += "       IPADMISS.PTN_YEARAGE, "
                sSql += "       IPADMISS.ptn_monthage, "
                sSql += "       IPADMISS.ptn_dayage, "
                sSql += "       IPADMISS.PTC_SEX, "
                sSql += "       IPADMISS.PTD_DOB, "
                sSql += "       Rmall.bd_code, "
                sSql += "       bed.BDC_NO, "
                sSql += "       ADMNREASON.rsc_desc, "
                sSql += "       INITCAP (salutation.sac_alias) sac_alias, "
                sSql += "       NVL (PATCROSSVISIT.CV_STATUS, 'P') ipc_status, "
                sSql += "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
                sSql += "       ipadmiss.PTC_CARETYPE, "
                sSql += "       NULL TRD_DATE, "
                sSql += "       NVL (cvc_close, 'N') cvc_close, "
                sSql += "       PATCROSSVISIT.CV_SLNO, "
                sSql += "       '' TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "
                sSql += "        ( Select trim(DIAGNOSIS) From " & usercode & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & usercode & "IPPATIENTCONSULT where DO_CODE=PATCROSSVISIT.DO_CODE AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no)) OTHDIAGNOSIS, "
                sSql += "        (select count(*) RoundsCnt from " & usercode & "ippatientrounds where trunc(vsd_date)=TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  and DO_CODE= PATCROSSVISIT.DO_CODE AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no) RoundsCnt,Doc_Name, "
                sSql += " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
                sSql += "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,  "
                sSql += "  NVL(patient.ptc_pttype,'NO') pttype ,CUSTOMER.CUC_NAME,CUSTOMER.CU_CODE, "
                sSql += "Nvl((Select Count(*) From Patsurreqmast Where Rq_Surdate >= To_date(to_char(Sysdate,'dd/MM/yyyy') || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sSql += "And Patsurreqmast.Pt_No = Patient.Pt_No And Nvl(Rq_Status,'N') Not In ('C','P')),0) SurgeryReqcount,Ipadmiss.Ipc_Mlc,Ipadmiss.Pkc_Status,SCHEMEMAST.SCC_DESC,initcap(usc_name) usc_name "
                sSql += "  FROM IPADMISS, "
                sSql += "       PATCROSSVISIT, "
                sSql += "       Salutation, "
                sSql += "       bed, "
                sSql += "       ADMNREASON, "
                sSql += "       NURSTATION, "
                sSql += "       Patient, "
                sSql += "       Doctor,CUSTOMER,SCHEMEMAST,Rmall,users "
                sSql += " WHERE     IPADMISS.IP_NO = PATCROSSVISIT.IP_NO "
                sSql += " AND IPADMISS.SA_CODE = SALUTATION.SA_CODE"
                sSql += "       AND IPADMISS.PT_NO = PATIENT.PT_NO "
                sSql += "       AND  PATCROSSVISIT.DO_CODE = Doctor.do_code "
                sSql += "       AND IPADMISS.SA_CODE = SALUTATION.SA_CODE "
                sSql += "       AND Rmall.bd_code = bed.bd_code "
                sSql += "       AND Rmall.Ip_No = Ipadmiss.Ip_No "
                sSql += "       AND rmall.rmc_relesetype IS NULL "
                If sFrom = "BS" Then
                    sSql += "       AND rmall.rmc_occupby IN ('P', 'B') "
                Else
                    sSql += "       AND rmall.rmc_occupby IN ('P') "
                End If
                sSql += "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
                sSql += "       AND bed.ns_code = NURSTATION.ns_code "
                ' In this branch the nursing-station ?s come before the hoCode ?, so the codes are
                ' added first and hoCode last. This keeps the parameter list in step with the
                ' placeholder order.
                If nsCode <> "" Then
                    sSql += "      And NURSTATION.ns_code in (" & nsMarks & ") "
                    For Each code As String In nsCodes
                        oleDbCommand.Parameters.AddWithValue("?", code)
                    Next
                End If
                ' The look-back rule is the same as in the other branches, applied to cv_date,
                ' with a null cv_date compared as SYSDATE.
                If Dishours <> "" AndAlso Dishours <> 0 Then
                    sSql += "       AND NVL (cv_date, SYSDATE) >= TO_DATE ('" & DateTime.Now.AddHours(-Dishours).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
                Else
                    sSql += "       AND NVL (cv_date, SYSDATE) >= TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
                End If
                ' Cross visits are kept only when their status is not 'C', their CVD_CLOSEDDATE is
                ' today or later or null, and cvc_IPOP is 'I'.
                sSql += "       AND NVL (PATCROSSVISIT.CV_STATUS, 'P') != 'C' "
                sSql += "       AND NVL (CVD_CLOSEDDATE, SYSDATE) >= "
                sSql += "               TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
                sSql += "       AND cvc_IPOP = 'I' "
                sSql += "       AND ipadmiss.IPC_MHCODE=? AND DECODE(nvl(IPADMISS.IPC_STATUS,'N'),'N','N',Trim(IPADMISS.IPC_STATUS),'','N') ='N'"
                oleDbCommand.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("hoCode")) & "")
                sSql += "    AND IPADMISS.CU_CODE=CUSTOMER.CU_CODE(+) "
                sSql += "    AND ipadmiss.SC_CODE=SCHEMEMAST.SC_CODE(+) "
                sSql += "       AND ipadmiss.us_code = users.us_code(+) "
            End If
            ' The ORDER BY follows the last branch, so it sorts the whole union by admission date,
            ' newest first.
            sSql += "ORDER BY IPD_DATE desc "
            oleDbCommand.CommandText = sSql
            Using dataReader As OleDbDataReader = oleDbCommand.ExecuteReader()
                dataT.Load(dataReader)
            End Using
            ' A query with no matches returns an empty table; Nothing comes only from the Catch
            ' below, so callers must handle both.
            oleDbConnection.Close()
            Return dataT
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns OU_CODE from ipparam, filtered by mh_code when mhcode is non-empty. ExecuteScalar
    ''' reads the first column of the first row, so without the filter, or when several rows match,
    ''' the first row the database returns wins. Returns Nothing when an exception is caught.
    ''' </summary>
    Public Function GetOuCode(Optional ByVal mhcode As String = "") As String
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbCommand As New OleDbCommand
        Dim appSettings As New AppSettings
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim str As String
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString
            oleDbConnection.Open()

            oleDbCommand.Connection = oleDbConnection
            sSql = "select OU_CODE from ipparam"
            If mhcode.Length <> 0 Then
                sSql += "   where mh_code =? "
                oleDbCommand.Parameters.AddWithValue("?", mhcode)
            End If
            oleDbCommand.CommandText = sSql
            str = CStr(oleDbCommand.ExecuteScalar)
            Return str
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function


End Class
