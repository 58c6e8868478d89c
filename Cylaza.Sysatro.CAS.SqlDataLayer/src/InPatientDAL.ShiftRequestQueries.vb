' Reads in-patient bed shift requests and a VIP in-patient list for doctors from the hospital
' database over OLE DB. Each function opens its own connection from the AppSettings connection
' string, builds its SQL by concatenation with single quotes doubled in every quoted string value,
' and reads the result into a DataTable or a scalar. The hospital is chosen either by an MhCode
' argument or by the hospital code in the web session, so the session-based functions need a live
' HttpContext. Each function logs any exception through AppSettings.SaveTextToFile and returns
' Nothing or 0 instead of throwing, and disposes its command and connection in Finally.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core.Shared
Imports Cylaza.Sysatro.CAS.Core.BusinessEntities
Imports Cylaza.Sysatro.CAS.Core.DataTransfer
Imports System.Reflection

Partial Public Class InPatientDAL

#Region "Bed Shift Request"

    ''' <summary>
    ''' Returns every non-cancelled shift request for one admission of one patient in one hospital,
    ''' oldest first, or Nothing if the query fails, so callers must tell Nothing apart from an
    ''' empty table.
    ''' </summary>
    Public Function GetDetailsForShiftRequest(ByVal Pt_no As String, ByVal Ip_no As String, ByVal MhCode As String) As DataTable
        Dim dtResult As New DataTable, Settings As New AppSettings
        Dim cmdToExecute As OleDbCommand, cnNEWS As OleDbConnection
        cmdToExecute = New OleDbCommand
        cnNEWS = New OleDbConnection
        Dim StrSQL As String = ""

        Try
            cnNEWS.ConnectionString = Settings.GetConnectionString
            cnNEWS.Open()
            cmdToExecute.Connection = cnNEWS
            StrSQL = "  SELECT BSC_SLNO AS ReqNo,BSD_DATE AS RequestDate,    "
            StrSQL = StrSQL & "           BD_CODE,RT_CODE,RC_CODE,BSC_REQRTCODE,BSC_REQRCCODE,BSC_OCCUPTYPE,   "
            StrSQL = StrSQL & "         BSC_ASSESSTATUS AS AssetStatus, BSC_IPAPROVSTATUS AS IpStatus,BSC_SHIFTSTATUS AS ShiftStatus,BSC_REMARKS,   "
            ' ROOMCATNAME and ROOMTYPENAME describe the requested room (BSC_REQRCCODE,
            ' BSC_REQRTCODE), while ROOMCCATNAME and ROOMCTYPENAME on the next line describe the
            ' current room (RC_CODE, RT_CODE); REQUSER is the name of the user who raised the
            ' request.
            StrSQL = StrSQL & "   (SELECT ROOMCATEGORY.RCC_DESC FROM ROOMCATEGORY WHERE ROOMCATEGORY.RC_CODE=BEDSHIFTREQUEST.BSC_REQRCCODE) AS ROOMCATNAME,(SELECT ROOMTYPE.RTC_DESC FROM ROOMTYPE WHERE ROOMTYPE.RT_CODE=BEDSHIFTREQUEST.BSC_REQRTCODE) AS ROOMTYPENAME,PAN_CODE,  "
            StrSQL = StrSQL & "   (SELECT ROOMCATEGORY.RCC_DESC FROM ROOMCATEGORY WHERE ROOMCATEGORY.RC_CODE=BEDSHIFTREQUEST.RC_CODE) AS ROOMCCATNAME,(SELECT ROOMTYPE.RTC_DESC FROM ROOMTYPE WHERE ROOMTYPE.RT_CODE=BEDSHIFTREQUEST.RT_CODE) AS ROOMCTYPENAME,(SELECT USC_NAME FROM USERS WHERE USERS.US_CODE=BEDSHIFTREQUEST.BSD_REQUSCODE) AS REQUSER  "
            StrSQL = StrSQL & "     FROM BEDSHIFTREQUEST "
            ' Doubling each single quote keeps a value such as O'Neil inside its SQL string
            ' literal rather than ending the literal early.
            StrSQL = StrSQL & "     WHERE    PT_NO='" & Replace(Pt_no, "'", "''") & "' AND IP_NO='" & Replace(Ip_no, "'", "''") & "'   "
            StrSQL = StrSQL & "  AND BSC_CANCEL='N' AND MH_CODE='" & Replace(MhCode, "'", "''") & "' "
            StrSQL = StrSQL & "               ORDER BY BSD_DATE"

            cmdToExecute.CommandText = StrSQL

            Using drResult As OleDbDataReader = cmdToExecute.ExecuteReader()
                dtResult.Load(drResult)
            End Using

            Return dtResult
        Catch ex As Exception
            ' The log entry joins the declaring type, method name, exception message and current
            ' request URL, so it reads HttpContext.Current.Request.
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnNEWS.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the admission already has a pending, non-cancelled shift request in the
    ''' hospital: 1 if at least one exists, 0 if none or if the query fails.
    ''' </summary>
    Public Function ValidateShiftRequest(ByVal Pt_No As String, ByVal IP_No As String, ByVal MhCode As String, Optional ByVal EditMode As String = "", Optional ByVal CancelMode As String = "") As Integer
        Dim dtResult As New DataTable, Settings As New AppSettings
        Dim cmdToExecute As OleDbCommand, cnNEWS As OleDbConnection
        cmdToExecute = New OleDbCommand
        cnNEWS = New OleDbConnection
        Dim strSQL As String = ""
        Dim dt As Object

        Try
            cnNEWS.ConnectionString = Settings.GetConnectionString
            cnNEWS.Open()
            cmdToExecute.Connection = cnNEWS
            ' The count query is built only when neither EditMode nor CancelMode is supplied.
            If EditMode = "" And CancelMode = "" Then
                strSQL = " SELECT COUNT(*) "
                strSQL = strSQL & " FROM   BEDSHIFTREQUEST "
                strSQL = strSQL & " WHERE    PT_NO='" & Replace(Pt_No, "'", "''") & "' AND IP_NO='" & Replace(IP_No, "'", "''") & "' "
                strSQL = strSQL & " AND MH_CODE='" & Replace(MhCode, "'", "''") & "' AND BSC_SHIFTSTATUS='P' AND BSC_CANCEL='N'    "
            End If
            cmdToExecute.CommandText = strSQL

            dt = cmdToExecute.ExecuteScalar
            ' ExecuteScalar returns the COUNT(*) value as Object and the comparison is late bound;
            ' a count of 3 gives 1 and a count of 0 gives 0.
            If dt >= 1 Then
                Return 1
            Else
                Return 0
            End If


        Catch ex As Exception
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure also yields 0, the same result as finding no pending request.
            Return 0
        Finally
            cmdToExecute.Dispose()
            cnNEWS.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the IPC_ENABLE_PATASSESSMENT setting from IPPARAM for the hospital held in the
    ''' session, or Nothing if the query throws.
    ''' </summary>
    Public Function GetAssessmentEnabled() As String
        Dim Settings As New AppSettings

        Dim cmdToExecute As OleDbCommand, cnNEWS As OleDbConnection
        cmdToExecute = New OleDbCommand
        cnNEWS = New OleDbConnection
        Dim strSQL As String = ""

        Try

            cnNEWS.ConnectionString = Settings.GetConnectionString
            cnNEWS.Open()
            cmdToExecute.Connection = cnNEWS
            strSQL = "SELECT "
            strSQL = strSQL & " IPC_ENABLE_PATASSESSMENT  "
            strSQL = strSQL & "  FROM  "

            ' The hospital code is read from Session("HoCode") rather than passed in;
            ' Convert.ToString turns a missing session value into an empty string before quoting.
            strSQL = strSQL & "  IPPARAM where MH_CODE='" & Replace(Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")), "'", "''") & "'"

            cmdToExecute.CommandText = strSQL
            Dim dt As String
            dt = cmdToExecute.ExecuteScalar

            Return dt

        Catch ex As Exception
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnNEWS.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists shift requests ready for the move: assessment and in-patient approval both 'C', shift
    ''' still 'P', not cancelled, for the given hospital, oldest first.
    ''' </summary>
    Public Function GetPendingShiftRequests(Optional ByVal MhCode As String = "", Optional ByVal OuCode As String = "", Optional ByVal ShiftMarked As String = "") As DataTable
        Dim dtResult As New DataTable, Settings As New AppSettings
        Dim cmdToExecute As OleDbCommand, cnNEWS As OleDbConnection
        cmdToExecute = New OleDbCommand
        cnNEWS = New OleDbConnection
        Dim StrSQL As String = ""

        Try
            cnNEWS.ConnectionString = Settings.GetConnectionString
            cnNEWS.Open()
            cmdToExecute.Connection = cnNEWS
            ' PATNAME strips dots from the salutation alias and adds one dot before the name, then
            ' applies INITCAP; the Oracle (+) outer join keeps patients whose SA_CODE has no
            ' SALUTATION row.
            StrSQL = "  SELECT PT_NO,IP_NO,BSC_SLNO AS ReqNo,BSD_DATE AS RequestDate,(SELECT initcap(replace(SALUTATION.sac_alias,'.','') || '.' ||PATIENT.PTC_PTNAME) FROM PATIENT,SALUTATION WHERE PATIENT.PT_NO=BEDSHIFTREQUEST.PT_NO and  patient.SA_CODE=SALUTATION.SA_CODE(+)) AS PATNAME,     "
            StrSQL = StrSQL & "           BD_CODE,RT_CODE,RC_CODE,BSC_REQRTCODE,BSC_REQRCCODE,BSC_OCCUPTYPE,NS_CODE,BSC_REQBDCODE,BSC_REQNSCODE,   "
            StrSQL = StrSQL & "         BSC_ASSESSTATUS AS AssetStatus, BSC_IPAPROVSTATUS AS IpStatus,BSC_SHIFTSTATUS AS ShiftStatus,BSC_REMARKS,BSC_REQBDCODE,BSC_REQNSCODE,    "
            StrSQL = StrSQL & "   (SELECT ROOMCATEGORY.RCC_DESC FROM ROOMCATEGORY WHERE ROOMCATEGORY.RC_CODE=BEDSHIFTREQUEST.BSC_REQRCCODE) AS ROOMCATNAME,(SELECT ROOMTYPE.RTC_DESC FROM ROOMTYPE WHERE ROOMTYPE.RT_CODE=BEDSHIFTREQUEST.BSC_REQRTCODE) AS ROOMTYPENAME,PAN_CODE, "
            StrSQL = StrSQL & "   (SELECT ROOMCATEGORY.RCC_DESC FROM ROOMCATEGORY WHERE ROOMCATEGORY.RC_CODE=BEDSHIFTREQUEST.RC_CODE) AS ROOMCCATNAME,(SELECT ROOMTYPE.RTC_DESC FROM ROOMTYPE WHERE ROOMTYPE.RT_CODE=BEDSHIFTREQUEST.RT_CODE) AS ROOMCTYPENAME, "
            ' CBED and CNSNAME give the current bed number and nursing station, and RBED and
            ' RNSNAME on the next line give the requested ones.
            StrSQL = StrSQL & "   (SELECT BED.BDC_NO FROM BED WHERE BED.BD_CODE =BEDSHIFTREQUEST.BD_CODE) AS CBED,(SELECT NURSTATION.NSC_DESC FROM NURSTATION WHERE NURSTATION.NS_CODE =BEDSHIFTREQUEST.NS_CODE) AS CNSNAME,  "
            StrSQL = StrSQL & "   (SELECT BED.BDC_NO FROM BED WHERE BED.BD_CODE =BEDSHIFTREQUEST.BSC_REQBDCODE ) AS RBED,(SELECT NURSTATION.NSC_DESC FROM NURSTATION WHERE NURSTATION.NS_CODE =BEDSHIFTREQUEST.BSC_REQNSCODE ) AS RNSNAME, "
            ' rmallslno is the highest RMALL serial for this admission, occupancy type and current
            ' bed that has no release date, so it is NULL when no unreleased allocation matches.
            StrSQL = StrSQL & "   (SELECT max(rm_slno) FROM rmall WHERE rmall.ip_no = BEDSHIFTREQUEST.ip_no AND rmall.RMC_OCCUPBY=BEDSHIFTREQUEST.BSC_OCCUPTYPE AND RMALL.BD_CODE=BEDSHIFTREQUEST.BD_CODE AND RMD_RELESEDATE IS NULL) rmallslno "
            StrSQL = StrSQL & "     FROM BEDSHIFTREQUEST "
            StrSQL = StrSQL & "     WHERE BSC_ASSESSTATUS='C' AND  BSC_IPAPROVSTATUS='C' AND BSC_SHIFTSTATUS='P'  "
            StrSQL = StrSQL & "   AND BSC_CANCEL='N' AND MH_CODE='" & Replace(MhCode, "'", "''") & "' "

            ' ShiftMarked "P" keeps requests whose requested-station approval is still 'P' and
            ' matches OuCode against the current station; "Y" keeps approved ('C') requests and
            ' matches OuCode against the requested station; any other value skips the approval
            ' filter and matches the current station.
            If ShiftMarked = "P" Then
                StrSQL = StrSQL & " AND BSC_REQNSAPPROVAL='P'"

                If OuCode <> "" Then
                    StrSQL = StrSQL & " AND (SELECT OU_CODE FROM NURSTATION WHERE NURSTATION.NS_CODE=BEDSHIFTREQUEST.NS_CODE)='" & Replace(OuCode, "'", "''") & "'"
                End If

            ElseIf ShiftMarked = "Y" Then
                StrSQL = StrSQL & " AND BSC_REQNSAPPROVAL='C'"

                If OuCode <> "" Then
                    ' After approval the request is filtered by the unit of the requested station
                    ' (BSC_REQNSCODE), not the station the patient occupies now.
                    StrSQL = StrSQL & " AND (SELECT OU_CODE FROM NURSTATION WHERE NURSTATION.NS_CODE=BEDSHIFTREQUEST.BSC_REQNSCODE)='" & Replace(OuCode, "'", "''") & "'"
                End If
            Else
                If OuCode <> "" Then
                    StrSQL = StrSQL & " AND (SELECT OU_CODE FROM NURSTATION WHERE NURSTATION.NS_CODE=BEDSHIFTREQUEST.NS_CODE)='" & Replace(OuCode, "'", "''") & "'"
                End If
            End If


            StrSQL = StrSQL & "               ORDER BY BSD_DATE"

            cmdToExecute.CommandText = StrSQL

            Using drResult As OleDbDataReader = cmdToExecute.ExecuteReader()
                dtResult.Load(drResult)
            End Using

            Return dtResult
        Catch ex As Exception
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnNEWS.Dispose()
        End Try
    End Function

#End Region
#Region "EMR VIP Patient"
    ''' <summary>
    ''' Returns admissions of the given doctors in the session's hospital whose patient type is
    ''' 'VI', with diagnosis, today's rounds count and infection flag, ordered by admission date
    ''' then doctor name; Gddate, PatientType and SFilter are not read.
    ''' </summary>
    Public Function GetEMRVIPInPatientList(ByVal DoCode As String, ByVal Gddate As Date, Optional ByVal nsCode As String = "", Optional ByVal PatientType As String = "", Optional ByVal Dishours As String = "", Optional ByVal SFilter As String = "") As DataTable
        Dim dtList As New DataTable
        Dim Settings As New AppSettings
        Dim cmdToExecute As OleDbCommand
        Dim cnNEWS As New OleDbConnection
        cmdToExecute = New OleDbCommand
        Dim strSQL As String = ""

        Try
            cnNEWS.ConnectionString = Settings.GetConnectionString
            cnNEWS.Open()
            ' sClinicalUser is put directly in front of the clinical table names
            ' (IPPATIENTCONSULT, IPDIAGNOSIS, ippatientrounds), so it must be empty or end in a
            ' schema separator.
            sClinicalUser = Settings.GetClinicalUser

            cmdToExecute.Connection = cnNEWS

            ' A comma-separated list becomes the inside of an IN list: "N1,N2" turns into N1','N2,
            ' which the later ('...') wrapping makes ('N1','N2').
            If nsCode <> "" Then
                nsCode = Replace(nsCode, "'", "''").Replace(",", "','")
            End If
            If DoCode <> "" Then
                DoCode = Replace(DoCode, "'", "''").Replace(",", "','")
            End If

            strSQL = "select * from (SELECT IPADMISS.ip_no, "
            strSQL = strSQL & "       IPADMISS.pt_no, "
            strSQL = strSQL & "       IPADMISS.do_code Docode, "
            strSQL = strSQL & "       IPADMISS.IPD_DATE, "
            strSQL = strSQL & "       INITCAP (IPADMISS.ptc_ptname) ptname, "
            strSQL = strSQL & "       NURSTATION.nsc_alias, "
            strSQL = strSQL & "       IPADMISS.PTN_YEARAGE, "
            strSQL = strSQL & "       IPADMISS.ptn_monthage, "
            strSQL = strSQL & "       IPADMISS.ptn_dayage, "
            strSQL = strSQL & "       IPADMISS.PTC_SEX, "
            strSQL = strSQL & "       IPADMISS.PTD_DOB, "
            strSQL = strSQL & "       bed.BDC_NO, "
            strSQL = strSQL & "       ADMNREASON.rsc_desc, "
            strSQL = strSQL & "       INITCAP (salutation.sac_alias) sac_alias, "
            strSQL = strSQL & "       ipadmiss.ipc_status, "
            strSQL = strSQL & "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
            strSQL = strSQL & "       ipadmiss.PTC_CARETYPE, "
            strSQL = strSQL & "       NULL TRD_DATE, "
            strSQL = strSQL & "       '' cvc_close, "
            strSQL = strSQL & "       '' CV_SLNO, "
            strSQL = strSQL & "       '' TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "

            ' OTHDIAGNOSIS is the trimmed diagnosis text of the consult with the highest opn_key
            ' for this doctor, patient and admission (VSC_SLNO holds the IP number) whose
            ' diagnosis is not null.
            strSQL = strSQL & "        ( Select trim(DIAGNOSIS) From " & sClinicalUser & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & sClinicalUser & "IPPATIENTCONSULT where DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no and DIAGNOSIS is not null)) OTHDIAGNOSIS, "

            ' Diagnosis joins "description(code)" for every ICD code on the highest-opn_key
            ' diagnosis entry for this doctor, patient and admission, and keeps the first 3000
            ' characters of the result.
            strSQL = strSQL & "        (select  DBMS_LOB.SUBSTR(wm_concat (ICC_DESC||'('|| trim(ic_code)||')'),3000,1) from " & sClinicalUser & "IPDIAGNOSIS,ICDSCODES  where IPDIAGNOSIS.ICD_CODE=ICDSCODES.IC_CODE   and  opn_key in (select max(opn_key) from " & sClinicalUser & "IPDIAGNOSIS where DO_CODE=IPADMISS.DO_CODE AND PT_NO =IPADMISS.PT_NO AND VSC_SLNO=IPADMISS.ip_no)) Diagnosis,"

            ' RoundsCnt counts this doctor's rounds on this admission dated from midnight to
            ' 23:59:59 of the database's current day.
            strSQL = strSQL & "        (select count(*) RoundsCnt from " & sClinicalUser & "ippatientrounds where vsd_date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no) RoundsCnt,Doc_Name, "

            ' InfectStatus is 'CN' when the patient's CN status is 'Y'; otherwise 'VL' when the VL
            ' status is 'Y', and 'N' when the VL status is 'N' or has no row.
            strSQL = strSQL & " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "

            strSQL = strSQL & "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus  ,"

            ' Patients with no type get 'NO', so they fail the outer PTTYPE='VI' filter.
            strSQL = strSQL & " nvl(patient.ptc_pttype,'NO') pttype, "
            strSQL = strSQL & "       NURSTATION.Nsc_Desc Nurstation, "
            strSQL = strSQL & " IPADMISS.IPC_DISSUMSTATUS Dissumstatus "
            strSQL = strSQL & "  FROM IPADMISS, "

            strSQL = strSQL & "       ADMNREASON, "
            strSQL = strSQL & "       NURSTATION, "
            strSQL = strSQL & "       bed, "
            strSQL = strSQL & "       salutation, "
            strSQL = strSQL & "       Patient, "
            strSQL = strSQL & "       Doctor "

            strSQL = strSQL & " WHERE     IPADMISS.do_code in ('" & DoCode & "') "
            strSQL = strSQL & "       AND IPADMISS.PT_NO = PATIENT.PT_NO "
            strSQL = strSQL & "       AND IPADMISS.do_code = Doctor.do_code "

            ' With Dishours set, e.g. "6" at 14:30, the cutoff is 08:30 today, written in
            ' invariant culture as "dd/MM/yyyy 08:30:00 AM" to match the Oracle 'hh:mi:ss am'
            ' mask.
            If (Dishours <> "" AndAlso Dishours <> 0) Then
                strSQL = strSQL & "       AND NVL (IPD_DISC, SYSDATE) >= TO_DATE ('" & Date.Now.AddHours(-Dishours).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
            Else
                ' Without Dishours the cutoff is today's midnight; NVL(IPD_DISC, SYSDATE) treats
                ' patients not yet discharged as discharged now, so they always pass.
                strSQL = strSQL & "       AND NVL (IPD_DISC, SYSDATE) >= TO_DATE ('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
            End If

            strSQL = strSQL & "       AND ipadmiss.bd_code = bed.bd_code "
            strSQL = strSQL & "       AND bed.ns_code = NURSTATION.ns_code "
            strSQL = strSQL & "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
            strSQL = strSQL & "       AND ipadmiss.sa_code = salutation.sa_code "
            strSQL = strSQL & "       AND ipadmiss.IPC_MHCODE='" & Replace(Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")), "'", "''") & "'  "

            If (nsCode <> "") Then
                strSQL = strSQL & "      And NURSTATION.ns_code in ('" & nsCode & "') "
            End If

            ' The derived table is needed because the PTTYPE alias from the select list cannot be
            ' used in that same query's WHERE clause.
            strSQL = strSQL & " ) a where PTTYPE='VI' "

            strSQL = strSQL & "ORDER BY IPD_DATE,Doc_Name "
            cmdToExecute.CommandText = strSQL


            Using drList As OleDbDataReader = cmdToExecute.ExecuteReader()
                dtList.Load(drList)
            End Using

            cnNEWS.Close()
            Return dtList
        Catch ex As Exception
            Settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnNEWS.Dispose()
        End Try
    End Function
#End Region

End Class
