' Builds and runs one Oracle query that lists a doctor's current inpatients, with display columns,
' the latest diagnosis, today's rounds count, infection flags and several status flags, and
' returns the rows as a DataTable. The SQL is assembled as text, with the caller's codes quoted
' and inlined. For PatientType "REF" the query becomes a UNION ALL of three branches: direct
' admissions, admissions transferred to the doctor, and open cross-visits to the doctor. The
' hospital code comes from the web session when one is set, so the method expects to run inside an
' HTTP request. Failures are logged and reported to the caller as Nothing instead of an exception.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data.OleDb
Partial Public Class InPatientDAL
    ''' <summary>
    ''' Returns the rows sorted by admission date and doctor name, or Nothing if anything fails.
    ''' DoCode and nsCode may hold several codes separated by commas. Dishours widens the discharge
    ''' window to that many hours back, and MHCODE is used only when the session has no hoCode.
    ''' </summary>
    Function GetEMRInPatientList(DoCode As String, Gddate As Date, Optional nsCode As String = "", Optional PatientType As String = "", Optional Dishours As String = "", Optional SFilter As String = "", Optional MHCODE As String = "") As DataTable
        Dim ConString As New AppSettings
        Dim Conn = New OleDbConnection
        Dim DAL As New OleDbCommand
        Dim dt As New DataTable
        Dim OracleVersion As String
        Dim Sqlquery As String = ""
        Try
            ' The connection string, clinical user prefix and Oracle version are all read from the
            ' same AppSettings instance before any SQL is built, because the prefix and the
            ' version both shape the query text.
            Conn.ConnectionString = ConString.GetConnectionString()
            Conn.Open()
            ' sClinicalUser is placed directly in front of table names such as IPPATIENTCONSULT,
            ' so any separator those names need must already be part of the value.
            sClinicalUser = ConString.GetClinicalUser()
            OracleVersion = ConString.GetOracleVersion()
            DAL.Connection = Conn

            ' Turns a comma list into the inside of a quoted IN list, for example N1,N2 becomes
            ' N1','N2, which the query wraps as ('N1','N2'). Quotes are doubled first; reversing
            ' the order would also double the quotes added around each comma.
            If nsCode <> "" Then
                nsCode = nsCode.Replace("'", "''").Replace(",", "','")
            End If

            ' Handled the same way as nsCode, so D1,D2 ends up as in ('D1','D2') in every branch
            ' that filters on a doctor.
            If DoCode <> "" Then
                DoCode = DoCode.Replace("'", "''").Replace(",", "','")
            End If
            ' Only quotes are doubled here, because MHCODE is compared with = against a single
            ' value and is not treated as a list.
            MHCODE = Replace(MHCODE, "'", "''")
            ' The first branch lists admissions whose attending doctor is in DoCode. Its column
            ' order and count set the shape that any UNION ALL branch added below must match.
            Sqlquery = "SELECT IPADMISS.ip_no, "
            Sqlquery = Sqlquery & "       IPADMISS.pt_no, "
            Sqlquery = Sqlquery & "       IPADMISS.do_code Docode, "
            Sqlquery = Sqlquery & "       NURSTATION.ns_code, "
            Sqlquery = Sqlquery & "       department.dp_code,department.DPC_DESC,"
            Sqlquery = Sqlquery & "       pattype.pt_code,pattype.PTC_DESC,doctor.doc_qual DocQualification,"
            Sqlquery = Sqlquery & "       IPADMISS.IPD_DATE, "
            Sqlquery = Sqlquery & "       INITCAP (IPADMISS.ptc_ptname) ptname, "
            Sqlquery = Sqlquery & "       NURSTATION.nsc_alias, "
            Sqlquery = Sqlquery & "       IPADMISS.PTN_YEARAGE, "
            Sqlquery = Sqlquery & "       IPADMISS.ptn_monthage, "
            Sqlquery = Sqlquery & "       IPADMISS.ptn_dayage, "
            Sqlquery = Sqlquery & "       IPADMISS.PTC_SEX, "
            Sqlquery = Sqlquery & "       IPADMISS.PTD_DOB, "
            Sqlquery = Sqlquery & "       bed.BDC_NO, "
            Sqlquery = Sqlquery & "       ADMNREASON.rsc_desc, "
            Sqlquery = Sqlquery & "       INITCAP (salutation.sac_alias) sac_alias, "
            Sqlquery = Sqlquery & "       ipadmiss.ipc_status, "
            Sqlquery = Sqlquery & "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
            Sqlquery = Sqlquery & "       ipadmiss.PTC_CARETYPE, "
            ' These constant columns exist only so that this branch lines up with the transfer and
            ' cross-visit branches, which fill TRD_DATE, TR_SLNO, cvc_close and CV_SLNO with real
            ' values.
            Sqlquery = Sqlquery & "       NULL TRD_DATE, "
            Sqlquery = Sqlquery & "       '' cvc_close, "
            Sqlquery = Sqlquery & "       '' CV_SLNO, "
            Sqlquery = Sqlquery & "       '' TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "
            ' Picks the DIAGNOSIS text from the consult row with the highest opn_key among this
            ' doctor's non-null diagnoses for this patient and admission. If no such row exists,
            ' the column is null.
            Sqlquery = Sqlquery & "        ( Select trim(DIAGNOSIS) From " & sClinicalUser & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & sClinicalUser & "IPPATIENTCONSULT where DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no and DIAGNOSIS is not null)) OTHDIAGNOSIS, "

            ' Both forms join every diagnosis under the latest opn_key into "description(code)"
            ' items and keep at most 3900 characters. Version "10" uses wm_concat, and any other
            ' version uses listagg with commas, ordered by ICD_CODE.
            If OracleVersion = "10" Then
                Sqlquery = Sqlquery & "        (select  DBMS_LOB.SUBSTR(wm_concat (ICC_DESC||'('|| trim(ic_code)||')'),3900,1) from " & sClinicalUser & "IPDIAGNOSIS,ICDSCODES  where IPDIAGNOSIS.ICD_CODE=ICDSCODES.IC_CODE and IPDIAGNOSIS.ICD_VERSION=ICDSCODES.ICC_VERSION(+)  and  opn_key in (select max(opn_key) from " & sClinicalUser & "IPDIAGNOSIS where DO_CODE=IPADMISS.DO_CODE AND PT_NO =IPADMISS.PT_NO AND VSC_SLNO=IPADMISS.ip_no)) Diagnosis,"
            Else
                Sqlquery = Sqlquery & "        (select DBMS_LOB.SUBSTR(listagg(ICC_DESC||'('|| trim(ic_code)||')',',') within group(order by ICD_CODE),3900,1) from " & sClinicalUser & "IPDIAGNOSIS,ICDSCODES  where IPDIAGNOSIS.ICD_CODE=ICDSCODES.IC_CODE  and IPDIAGNOSIS.ICD_VERSION=ICDSCODES.ICC_VERSION(+)  and  opn_key in (select max(opn_key) from " & sClinicalUser & "IPDIAGNOSIS where DO_CODE=IPADMISS.DO_CODE AND PT_NO =IPADMISS.PT_NO AND VSC_SLNO=IPADMISS.ip_no)) Diagnosis,"
            End If

            ' Counts rounds entries from midnight today to 23:59:59 today for this doctor, patient
            ' and admission. The entries must have neither a cross-visit nor a transfer serial, so
            ' rounds logged under those branches are not counted here.
            Sqlquery = Sqlquery & "        (select count(OPN_KEY) RoundsCnt from " & sClinicalUser & "ippatientrounds where vsd_date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')  and DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no and ippatientrounds.cv_slno is null and  ippatientrounds.tr_slno is null) RoundsCnt,Doc_Name, "
            ' Nested DECODE gives CN priority over VL. A Y on the CN row yields 'CN'. A missing or
            ' non-Y CN row falls through to VL, where Y yields 'VL' and N or a missing row yields
            ' 'N'.
            Sqlquery = Sqlquery & " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
            Sqlquery = Sqlquery & "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,  "
            ' Nulls in these flag columns are replaced with defaults ('NO' for pttype and 'N' for
            ' the status flags), so callers can compare against fixed values without checking for
            ' null.
            Sqlquery = Sqlquery & " nvl(patient.ptc_pttype,'NO') pttype, "
            Sqlquery = Sqlquery & "       IPADMISS.IPC_OPERSTATUS as OprStatus,"
            Sqlquery = Sqlquery & "       NURSTATION.Nsc_Desc Nurstation,"
            Sqlquery = Sqlquery & "       nvl(IPADMISS.IPC_DICREQSTATUS,'N') IPC_DICREQSTATUS"
            Sqlquery = Sqlquery & "       ,nvl(PATIENT.PTC_SCANNED,'N') PTC_SCANNED"
            Sqlquery = Sqlquery & "       ,nvl(IPC_DISSUMSTATUS,'N') Dissumstatus,"
            Sqlquery = Sqlquery & " (select scc_desc from schememast where sc_code=ipadmiss.SC_CODE) SchemeName,nvl(IPADMISS.ipc_mlc,'N')ipc_mlc "
            ' The tables are joined with comma syntax, and every join condition lives in the WHERE
            ' clause below. Dropping one of those conditions would multiply the rows by that
            ' table.
            Sqlquery = Sqlquery & "  FROM IPADMISS, "
            Sqlquery = Sqlquery & "       ADMNREASON, "
            Sqlquery = Sqlquery & "       NURSTATION, "
            Sqlquery = Sqlquery & "       bed, "
            Sqlquery = Sqlquery & "       salutation, "
            Sqlquery = Sqlquery & "       Patient, "
            Sqlquery = Sqlquery & "       department, "
            Sqlquery = Sqlquery & "       Speciality, "
            Sqlquery = Sqlquery & "       pattype, "
            Sqlquery = Sqlquery & "       Doctor "
            ' DoCode was already reshaped into a quoted list, so this expands to in ('D1','D2')
            ' for two codes.
            Sqlquery = Sqlquery & " WHERE     IPADMISS.do_code in ('" & DoCode & "') "
            Sqlquery = Sqlquery & "       AND IPADMISS.PT_NO = PATIENT.PT_NO "
            Sqlquery = Sqlquery & "       AND IPADMISS.do_code = Doctor.do_code "
            Sqlquery = Sqlquery & "        AND Doctor.sp_code = speciality.sp_code "
            Sqlquery = Sqlquery & "        AND speciality.dp_code = department.dp_code "
            Sqlquery = Sqlquery & "         AND patient.pt_code = pattype.pt_code "

            ' Val reads the leading number of Dishours, so an empty or non-numeric value gives 0
            ' and takes the else branch. With "24" at 3:00 PM, rows qualify if they were
            ' discharged after 3:00 PM the previous day or have no discharge date.
            If Val(Dishours) <> 0 Then
                Sqlquery = Sqlquery & "       AND NVL (IPD_DISC, SYSDATE) >= TO_DATE ('" & DateTime.Now.AddHours(-Dishours).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
            Else
                ' With no hours given, the cutoff is midnight today: patients who are still
                ' admitted (null IPD_DISC becomes SYSDATE) and patients discharged today both
                ' qualify.
                Sqlquery = Sqlquery & "       AND NVL (IPD_DISC, SYSDATE) >= TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
            End If

            Sqlquery = Sqlquery & "       AND ipadmiss.bd_code = bed.bd_code "
            Sqlquery = Sqlquery & "       AND bed.ns_code = NURSTATION.ns_code "
            Sqlquery = Sqlquery & "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
            Sqlquery = Sqlquery & "       AND ipadmiss.sa_code = salutation.sa_code "
            ' The session's hoCode overrides the MHCODE argument. Its quotes are doubled inline
            ' because it never passed through the escaping applied to MHCODE above.
            If HttpContext.Current.Session("hoCode") IsNot Nothing Then
                Sqlquery = Sqlquery & "       AND ipadmiss.IPC_MHCODE='" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "
            Else
                Sqlquery = Sqlquery & "       AND ipadmiss.IPC_MHCODE='" & MHCODE & "' "
            End If
            ' The ward filter is added only when codes were given; otherwise every nursing station
            ' is included.
            If nsCode <> "" Then
                Sqlquery = Sqlquery & "      And NURSTATION.ns_code in ('" & nsCode & "') "
            End If

            ' Only "REF" appends the transfer and cross-visit branches. Any other PatientType
            ' value returns the direct admissions alone.
            If PatientType = "REF" Then

                ' UNION ALL keeps duplicates, so a patient who is both admitted under and
                ' transferred to the same doctor appears once per branch.
                Sqlquery = Sqlquery & "UNION ALL "

                Sqlquery = Sqlquery & "SELECT IPADMISS.ip_no, "
                Sqlquery = Sqlquery & "       IPADMISS.pt_no, "
                ' In this branch the doctor is the transfer's tr_crdocode rather than the
                ' admitting doctor. Every per-doctor subquery below therefore filters on it.
                Sqlquery = Sqlquery & "       transferdoc.tr_crdocode Docode, "
                Sqlquery = Sqlquery & "       NURSTATION.ns_code, "
                Sqlquery = Sqlquery & "       department.dp_code,department.DPC_DESC,"
                Sqlquery = Sqlquery & "       pattype.pt_code,pattype.PTC_DESC,doctor.doc_qual DocQualification,"
                Sqlquery = Sqlquery & "       IPADMISS.IPD_DATE, "
                Sqlquery = Sqlquery & "       INITCAP (IPADMISS.ptc_ptname) ptname, "
                Sqlquery = Sqlquery & "       NURSTATION.nsc_alias, "
                Sqlquery = Sqlquery & "       IPADMISS.PTN_YEARAGE, "
                Sqlquery = Sqlquery & "       IPADMISS.ptn_monthage, "
                Sqlquery = Sqlquery & "       IPADMISS.ptn_dayage, "
                Sqlquery = Sqlquery & "       IPADMISS.PTC_SEX, "
                Sqlquery = Sqlquery & "       IPADMISS.PTD_DOB, "
                Sqlquery = Sqlquery & "       bed.BDC_NO, "
                Sqlquery = Sqlquery & "       ADMNREASON.rsc_desc, "
                Sqlquery = Sqlquery & "       INITCAP (salutation.sac_alias) sac_alias, "
                Sqlquery = Sqlquery & "       ipadmiss.ipc_status, "
                Sqlquery = Sqlquery & "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
                Sqlquery = Sqlquery & "       ipadmiss.PTC_CARETYPE, "
                ' TRD_DATE comes from transferdoc, so the same column that was NULL in the first
                ' branch carries the transfer date here.
                Sqlquery = Sqlquery & "       TRD_DATE, "
                Sqlquery = Sqlquery & "       '' cvc_close, "
                Sqlquery = Sqlquery & "       '' CV_SLNO, "
                Sqlquery = Sqlquery & "       TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "

                ' The latest-diagnosis lookup matches the transfer doctor's code against
                ' IPPATIENTCONSULT.DO_CODE, so it shows what that doctor recorded, not what the
                ' admitting doctor recorded.
                Sqlquery = Sqlquery & "        ( Select trim(DIAGNOSIS) From " & sClinicalUser & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & sClinicalUser & "IPPATIENTCONSULT where DO_CODE=  transferdoc.tr_crdocode AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no and DIAGNOSIS is not null)) OTHDIAGNOSIS, "

                If OracleVersion = "10" Then
                    Sqlquery = Sqlquery & "        (select  DBMS_LOB.SUBSTR(wm_concat (ICC_DESC||'('|| trim(ic_code)||')'),3900,1) from " & sClinicalUser & "IPDIAGNOSIS,ICDSCODES  where IPDIAGNOSIS.ICD_CODE=ICDSCODES.IC_CODE and IPDIAGNOSIS.ICD_VERSION=ICDSCODES.ICC_VERSION(+)  and  opn_key in (select max(opn_key) from " & sClinicalUser & "IPDIAGNOSIS where DO_CODE= transferdoc.tr_crdocode AND PT_NO =IPADMISS.PT_NO AND VSC_SLNO=IPADMISS.ip_no)) Diagnosis,"
                Else
                    Sqlquery = Sqlquery & "        (select  DBMS_LOB.SUBSTR(listagg(ICC_DESC||'('|| trim(ic_code)||')',',') within group(order by ICD_CODE),3900,1) from " & sClinicalUser & "IPDIAGNOSIS,ICDSCODES  where IPDIAGNOSIS.ICD_CODE=ICDSCODES.IC_CODE  and IPDIAGNOSIS.ICD_VERSION=ICDSCODES.ICC_VERSION(+) and  opn_key in (select max(opn_key) from " & sClinicalUser & "IPDIAGNOSIS where DO_CODE= transferdoc.tr_crdocode AND PT_NO =IPADMISS.PT_NO AND VSC_SLNO=IPADMISS.ip_no)) Diagnosis,"
                End If
                ' Unlike the first branch, rounds must carry this transfer's tr_slno, so each
                ' transfer row counts only its own rounds for today.
                Sqlquery = Sqlquery & "        (select count(OPN_KEY) RoundsCnt from " & sClinicalUser & "ippatientrounds where vsd_date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE=  transferdoc.tr_crdocode AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no  and ippatientrounds.cv_slno is null and  ippatientrounds.tr_slno=transferdoc.tr_slno) RoundsCnt,Doc_Name, "
                Sqlquery = Sqlquery & " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
                Sqlquery = Sqlquery & "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus , "
                Sqlquery = Sqlquery & " nvl(patient.ptc_pttype,'NO') pttype, "
                Sqlquery = Sqlquery & "       IPADMISS.IPC_OPERSTATUS as OprStatus,"
                Sqlquery = Sqlquery & "       NURSTATION.Nsc_Desc Nurstation,"
                Sqlquery = Sqlquery & "       nvl(IPADMISS.IPC_DICREQSTATUS,'N') IPC_DICREQSTATUS"
                Sqlquery = Sqlquery & "       ,nvl(PATIENT.PTC_SCANNED,'N') PTC_SCANNED"
                ' The discharge-summary flag here comes from the transfer record's
                ' TRC_DISSUMSTATUS, with 'N' when it is null.
                Sqlquery = Sqlquery & "       ,nvl(TRC_DISSUMSTATUS,'N') Dissumstatus, "
                Sqlquery = Sqlquery & " (select scc_desc from schememast where sc_code=ipadmiss.SC_CODE) SchemeName,nvl(IPADMISS.ipc_mlc,'N')ipc_mlc "
                Sqlquery = Sqlquery & "  FROM IPADMISS, "
                Sqlquery = Sqlquery & "       ADMNREASON, "
                Sqlquery = Sqlquery & "       NURSTATION, "
                Sqlquery = Sqlquery & "       bed, "
                Sqlquery = Sqlquery & "       salutation, "
                Sqlquery = Sqlquery & "       transferdoc, "
                Sqlquery = Sqlquery & "       Patient, "
                Sqlquery = Sqlquery & "       department, "
                Sqlquery = Sqlquery & "       Speciality, "
                Sqlquery = Sqlquery & "       pattype, "
                Sqlquery = Sqlquery & "       Doctor "
                ' Selects transfers whose receiving doctor is in DoCode, whoever admitted the
                ' patient.
                Sqlquery = Sqlquery & " WHERE     transferdoc.tr_crdocode in ('" & DoCode & "') "
                Sqlquery = Sqlquery & "       AND IPADMISS.PT_NO = PATIENT.PT_NO "
                Sqlquery = Sqlquery & "       AND  transferdoc.tr_crdocode = Doctor.do_code "
                ' The same window rule as the first branch, applied to TRD_DATE: transfers with a
                ' null date always qualify, and dated ones must fall after the cutoff.
                If Val(Dishours) <> 0 Then
                    Sqlquery = Sqlquery & "       AND NVL (TRD_DATE, SYSDATE) >= TO_DATE ('" & DateTime.Now.AddHours(-Dishours).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
                Else
                    Sqlquery = Sqlquery & "       AND NVL (TRD_DATE, SYSDATE) >= TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
                End If

                Sqlquery = Sqlquery & "        AND Doctor.sp_code = speciality.sp_code "
                Sqlquery = Sqlquery & "        AND speciality.dp_code = department.dp_code "
                Sqlquery = Sqlquery & "       AND ipadmiss.bd_code = bed.bd_code "
                Sqlquery = Sqlquery & "       AND bed.ns_code = NURSTATION.ns_code "
                Sqlquery = Sqlquery & "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
                Sqlquery = Sqlquery & "       AND ipadmiss.sa_code = salutation.sa_code "
                ' This links each transfer to its admission; without it, every transfer would pair
                ' with every admission.
                Sqlquery = Sqlquery & "       AND ipadmiss.ip_no = transferdoc.ip_no "
                Sqlquery = Sqlquery & "         AND patient.pt_code = pattype.pt_code "
                If HttpContext.Current.Session("hoCode") IsNot Nothing Then
                    Sqlquery = Sqlquery & "       AND ipadmiss.IPC_MHCODE='" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "
                Else
                    Sqlquery = Sqlquery & "       AND ipadmiss.IPC_MHCODE='" & MHCODE & "' "
                End If
                If nsCode <> "" Then
                    Sqlquery = Sqlquery & "      And NURSTATION.ns_code in ('" & nsCode & "') "
                End If

                Sqlquery = Sqlquery & "UNION ALL "

                ' The third branch lists cross-visits to the doctor. ip_no and Docode come from
                ' PATCROSSVISIT, and the patient details come from the linked admission.
                Sqlquery = Sqlquery & "SELECT PATCROSSVISIT.ip_no, "
                Sqlquery = Sqlquery & "       IPADMISS.pt_no, "
                Sqlquery = Sqlquery & "       PATCROSSVISIT.DO_CODE Docode, "
                Sqlquery = Sqlquery & "       NURSTATION.ns_code, "
                Sqlquery = Sqlquery & "       department.dp_code,department.DPC_DESC,"
                Sqlquery = Sqlquery & "       pattype.pt_code,pattype.PTC_DESC,doctor.doc_qual DocQualification,"
                Sqlquery = Sqlquery & "       IPADMISS.IPD_DATE, "
                Sqlquery = Sqlquery & "       INITCAP (IPADMISS.ptc_ptname) ptname, "
                Sqlquery = Sqlquery & "       NURSTATION.nsc_alias, "
                Sqlquery = Sqlquery & "       IPADMISS.PTN_YEARAGE, "
                Sqlquery = Sqlquery & "       IPADMISS.ptn_monthage, "
                Sqlquery = Sqlquery & "       IPADMISS.ptn_dayage, "
                Sqlquery = Sqlquery & "       IPADMISS.PTC_SEX, "
                Sqlquery = Sqlquery & "       IPADMISS.PTD_DOB, "
                Sqlquery = Sqlquery & "       bed.BDC_NO, "
                Sqlquery = Sqlquery & "       ADMNREASON.rsc_desc, "
                Sqlquery = Sqlquery & "       INITCAP (salutation.sac_alias) sac_alias, "
                ' A cross-visit without a status is reported as 'P'. The filter below drops visits
                ' whose status is 'C'.
                Sqlquery = Sqlquery & "       NVL (PATCROSSVISIT.CV_STATUS, 'P') ipc_status, "
                Sqlquery = Sqlquery & "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
                Sqlquery = Sqlquery & "       ipadmiss.PTC_CARETYPE, "
                Sqlquery = Sqlquery & "       NULL TRD_DATE, "
                ' Null close flags become 'N', so open visits show 'N' rather than null.
                Sqlquery = Sqlquery & "       NVL (cvc_close, 'N') cvc_close, "
                Sqlquery = Sqlquery & "       PATCROSSVISIT.CV_SLNO, "
                Sqlquery = Sqlquery & "       '' TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "
                Sqlquery = Sqlquery & "        ( Select trim(DIAGNOSIS) From " & sClinicalUser & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & sClinicalUser & "IPPATIENTCONSULT where DO_CODE=PATCROSSVISIT.DO_CODE AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no and DIAGNOSIS is not null)) OTHDIAGNOSIS, "

                If OracleVersion = "10" Then
                    Sqlquery = Sqlquery & "        (select  DBMS_LOB.SUBSTR(wm_concat (ICC_DESC||'('|| trim(ic_code)||')'),3900,1) from " & sClinicalUser & "IPDIAGNOSIS,ICDSCODES  where IPDIAGNOSIS.ICD_CODE=ICDSCODES.IC_CODE and IPDIAGNOSIS.ICD_VERSION=ICDSCODES.ICC_VERSION(+)  and  opn_key in (select max(opn_key) from " & sClinicalUser & "IPDIAGNOSIS where DO_CODE=PATCROSSVISIT.DO_CODE AND PT_NO =IPADMISS.PT_NO AND VSC_SLNO=IPADMISS.ip_no)) Diagnosis,"
                Else
                    Sqlquery = Sqlquery & "        (select  DBMS_LOB.SUBSTR(listagg(ICC_DESC||'('|| trim(ic_code)||')',',') within group(order by ICD_CODE),3900,1) from " & sClinicalUser & "IPDIAGNOSIS,ICDSCODES  where IPDIAGNOSIS.ICD_CODE=ICDSCODES.IC_CODE and IPDIAGNOSIS.ICD_VERSION=ICDSCODES.ICC_VERSION(+)  and  opn_key in (select max(opn_key) from " & sClinicalUser & "IPDIAGNOSIS where DO_CODE=PATCROSSVISIT.DO_CODE AND PT_NO =IPADMISS.PT_NO AND VSC_SLNO=IPADMISS.ip_no)) Diagnosis,"
                End If
                ' Rounds must carry this visit's cv_slno and no transfer serial, so they are split
                ' per cross-visit.
                Sqlquery = Sqlquery & "        (select count(opn_key) RoundsCnt from " & sClinicalUser & "ippatientrounds where vsd_date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE= PATCROSSVISIT.DO_CODE AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no and ippatientrounds.cv_slno =PATCROSSVISIT.cv_slno and  ippatientrounds.tr_slno is null) RoundsCnt,Doc_Name, "
                Sqlquery = Sqlquery & " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
                Sqlquery = Sqlquery & "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus , "
                Sqlquery = Sqlquery & " nvl(patient.ptc_pttype,'NO') pttype, "
                Sqlquery = Sqlquery & "       IPADMISS.IPC_OPERSTATUS as OprStatus,"
                Sqlquery = Sqlquery & "       NURSTATION.Nsc_Desc Nurstation,"
                Sqlquery = Sqlquery & "       nvl(IPADMISS.IPC_DICREQSTATUS,'N') IPC_DICREQSTATUS"
                Sqlquery = Sqlquery & "       ,nvl(PATIENT.PTC_SCANNED,'N') PTC_SCANNED"
                ' The discharge-summary flag comes from the cross-visit's own CVC_DISSUMSTATUS
                ' column.
                Sqlquery = Sqlquery & "       ,nvl(CVC_DISSUMSTATUS,'N') Dissumstatus,"
                Sqlquery = Sqlquery & " (select scc_desc from schememast where sc_code=ipadmiss.SC_CODE) SchemeName,nvl(IPADMISS.ipc_mlc,'N')ipc_mlc "
                Sqlquery = Sqlquery & "  FROM IPADMISS, "
                Sqlquery = Sqlquery & "       PATCROSSVISIT, "
                Sqlquery = Sqlquery & "       Salutation, "
                Sqlquery = Sqlquery & "       bed, "
                Sqlquery = Sqlquery & "       ADMNREASON, "
                Sqlquery = Sqlquery & "       NURSTATION, "
                Sqlquery = Sqlquery & "       Patient, "
                Sqlquery = Sqlquery & "       department, "
                Sqlquery = Sqlquery & "       Speciality, "
                Sqlquery = Sqlquery & "       pattype, "
                Sqlquery = Sqlquery & "       Doctor "
                ' PATCROSSVISIT must join to IPADMISS by IP_NO, because the hospital code,
                ' discharge date and bed all come from the admission.
                Sqlquery = Sqlquery & " WHERE     IPADMISS.IP_NO = PATCROSSVISIT.IP_NO "
                Sqlquery = Sqlquery & "         AND patient.pt_code = pattype.pt_code "
                Sqlquery = Sqlquery & "       AND IPADMISS.PT_NO = PATIENT.PT_NO "
                Sqlquery = Sqlquery & "       AND  PATCROSSVISIT.DO_CODE = Doctor.do_code "
                Sqlquery = Sqlquery & "       AND IPADMISS.SA_CODE = SALUTATION.SA_CODE "
                Sqlquery = Sqlquery & "       AND PATCROSSVISIT.DO_CODE in ('" & DoCode & "') "
                Sqlquery = Sqlquery & "       AND ipadmiss.bd_code = bed.bd_code "
                Sqlquery = Sqlquery & "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
                Sqlquery = Sqlquery & "       AND bed.ns_code = NURSTATION.ns_code "
                Sqlquery = Sqlquery & "        AND Doctor.sp_code = speciality.sp_code "
                Sqlquery = Sqlquery & "        AND speciality.dp_code = department.dp_code "
                If nsCode <> "" Then
                    Sqlquery = Sqlquery & "      And NURSTATION.ns_code in ('" & nsCode & "') "
                End If
                ' The closing-date window and the discharge window below must both hold. A visit
                ' is kept only if neither the visit nor the admission closed before the cutoff.
                If Val(Dishours) <> 0 Then
                    Sqlquery = Sqlquery & "       AND NVL (CVD_CLOSEDDATE, SYSDATE) >= TO_DATE ('" & DateTime.Now.AddHours(-Dishours).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
                Else
                    Sqlquery = Sqlquery & "       AND NVL (CVD_CLOSEDDATE, SYSDATE) >= TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
                End If
                ' This is the same cutoff computation as above, repeated for IPD_DISC. Both
                ' windows use the same Dishours value.
                If Val(Dishours) <> 0 Then
                    Sqlquery = Sqlquery & "       AND NVL (ipadmiss.IPD_DISC, SYSDATE) >= TO_DATE ('" & DateTime.Now.AddHours(-Dishours).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
                Else
                    Sqlquery = Sqlquery & "       AND NVL (ipadmiss.IPD_DISC, SYSDATE) >= TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
                End If

                ' Together with the date limit below, this keeps visits that are not completed and
                ' that started no later than the end of today. A null CV_DATE counts as now.
                Sqlquery = Sqlquery & "       AND NVL (PATCROSSVISIT.CV_STATUS, 'P') != 'C' "
                Sqlquery = Sqlquery & "       AND NVL (CV_DATE, SYSDATE) <= "
                ' The end of today is written in 24-hour form, so 23:59:59 is read with hh24
                ' rather than with the am/pm format used for the Dishours cutoffs.
                Sqlquery = Sqlquery & "               TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                ' Only inpatient cross-visits ('I') are listed here.
                Sqlquery = Sqlquery & "       AND cvc_IPOP = 'I' "
                If HttpContext.Current.Session("hoCode") IsNot Nothing Then
                    Sqlquery = Sqlquery & "       AND ipadmiss.IPC_MHCODE='" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "' "
                Else
                    Sqlquery = Sqlquery & "       AND ipadmiss.IPC_MHCODE='" & MHCODE & "' "
                End If
            End If

            ' The ORDER BY is appended after every branch, so it sorts the whole UNION ALL result
            ' by admission date and then doctor name.
            Sqlquery = Sqlquery & "ORDER BY IPD_DATE,Doc_Name "

            DAL.CommandText = Sqlquery
            ' DataTable.Load reads all rows before the Using block ends, so the reader closes
            ' before the connection does.
            Using dr = DAL.ExecuteReader()
                dt.Load(dr)
            End Using
            ' Closing here releases the connection on success. The Finally block disposes it
            ' again, which also covers the failure path.
            Conn.Close()
            Return dt
        Catch ex As Exception
            ' Logs the class name, method name, error message and request URL. Because it reads
            ' HttpContext.Current.Request, it also relies on being inside a web request.
            ConString.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing rather than an empty table on any failure, including a
            ' connection or SQL error, so they must check for Nothing before using the result.
            Return Nothing
        Finally

            ' Runs on both success and failure, releasing the command and then the connection
            ' whether or not the query succeeded.
            DAL.Dispose()
            Conn.Dispose()
        End Try
    End Function


End Class
