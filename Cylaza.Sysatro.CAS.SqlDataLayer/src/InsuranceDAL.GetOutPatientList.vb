' Loads the outpatient visits that carry an insurance record into a DataTable, limited to a date
' range and to the hospital code held in the web session, and optionally to one doctor and one
' patient. A "Multi" application setting and the session's CentralHospital flag decide between two
' Oracle query shapes. One is a UNION ALL that reports direct-insurer visits and
' third-party-administrator visits separately. The other is a single query that outer-joins both
' masters. Filters are added as OleDb positional "?" markers, and each value is added to the
' command in the same order as its marker appears in the SQL text. The finished query is read into
' the table, and on any exception the error is logged and Nothing is returned.
#Region "Options"
Option Explicit On
#End Region

#Region "Imports"
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Configuration
#End Region

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Only DoCode, FromDate, ToDate and ptno change the SQL. The date defaults are midnight with
    ''' no date part, which is Date's minimum value, so a caller that omits them gets a range
    ''' starting and ending in year 0001. The method returns a filled table on success and Nothing
    ''' on failure, so callers must check for Nothing before reading rows.
    ''' </summary>
    Public Function GetOutPatientList(Optional ByVal DoCode As String = "", Optional ByVal FromDate As Date = #12:00:00 AM#, Optional ByVal ToDate As Date = #12:00:00 AM#, Optional ByVal ptno As String = "", Optional ByVal UserCode As String = "", Optional ByVal PageCallFrm As String = "", Optional ByVal ERList As String = "", Optional ByVal TriageCat As String = "") As DataTable
        Dim clsApp As New AppSettings
        Dim dCon As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim str As String = ""
        Dim DONAME As String = ""
        Dim Multi As String = ""
        ' ConfigurationManager.AppSettings returns Nothing when the "Multi" key is absent. The
        ' check below turns that into "N", so a missing key selects the single-query branch.
        Multi = System.Configuration.ConfigurationManager.AppSettings("Multi")

        If IsNothing(Multi) Then
            Multi = "N"
        End If

        Try
            ' The connection is opened before the session and clinical-user lookups, so a failure
            ' in any later step is handled by the Finally block, which disposes the open
            ' connection.
            dCon.ConnectionString = clsApp.GetConnectionString
            dCon.Open()
            ' The clinical user value is placed directly in front of the oppatientconsult table
            ' name inside the ConsultStartTime subqueries. It must therefore be empty or end in a
            ' form Oracle accepts as a schema prefix.
            sClinicalUser = clsApp.GetClinicalUser()
            cmd.Connection = dCon
            ' The session value is read as Object. If the key is missing, Central is Nothing, and
            ' VB's late-bound string comparison treats Nothing as an empty string, so the test
            ' against "Y" is False.
            Dim Central As Object = HttpContext.Current.Session("CentralHospital")
            dt.Clear()

            ' Both flags must be "Y" to use the UNION ALL form. Because "And" is used, both sides
            ' are always evaluated. Any other combination falls through to the single query.
            If (Multi = "Y" And Central = "Y") Then

                ' The first half of the union selects visits insured directly with an insurer,
                ' where the TP_CODE is null. It returns a blank TPA_NAME so its column list lines
                ' up with the second half, which selects the real TPA name.
                str = "     SELECT '' INC_SLNO,NULL INS_DATE,  visitdetl.vsc_slno,  "
                str += "     visitdetl.pt_no, visitdetl.do_Code,  "
                str += " INITCAP(doctor.doc_name) doc_name,patient.pt_no, "
                str += "         INITCAP (patient.ptc_ptname) PatientName,  "
                str += "         INITCAP (patient.PTC_NATIONALITY) Nationality,  "
                str += "         PATIENT.PTN_YEARAGE,  "
                str += "         PATIENT.ptc_sex,  "
                str += "         PATIENT.PTD_DOB,  "
                str += "         PATIENT.PTC_PATIENTIMAGENAME as PtPhoto,  "
                str += "         visitdetl.vsn_token,  "
                str += "         visitdetl.vsc_ent,  "
                str += "         INITCAP (csession.csc_alias) csc_alias,  "
                str += "         NVL (visitdetl.vsc_status, 'P') vsc_status,"
                ' A null visit status counts as 'P', so it shows as "Arrived". Both 'C' and 'V'
                ' map to "Consulted". Any code not listed leaves the status text null.
                str += "         Decode(NVL (visitdetl.vsc_status, 'P'),'P','Arrived','A','Pre-Consulted','B','Pre-Consulting','C','Consulted','V','Consulted') status,  "
                str += "         INITCAP (salutation.sac_alias) sac_alias,  "
                str += "         TO_CHAR (visitmast.VSD_DATE, 'HH:MI:SS PM') AS visit,  "
                str += "         visitmast.VSC_SLNOUNIQ,  "
                str += "         INITCAP (PTC_LANGUAGE) PTC_LANGUAGE,  "
                str += "         PTC_CARETYPE,  "
                str += "         ptc_alert,  "
                str += "         visitdetl.vsc_first,  "
                str += "         to_char(visitmast.VSD_DATE,'dd/MM/yyyy') VSD_DATE,  "
                str += "         visitmast.VSD_DATE VSD_DATE1,  "
                str += "         Patient.PTC_MOBILE,  "
                str += "         TO_CHAR (visitdetl.vsd_apptime, 'HH:MI:SS PM') AS vsd_apptime,"
                str += "         ptc_standby,  "
                str += "         visitmast.INS_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,  "
                str += "         NVL(patient.PTN_YEARAGE,0) YearAge, NVL(patient.PTN_MONTHAGE,0) MonthAge, NVL(patient.PTN_DAYAGE,0) DayAge,  "
                ' ConsultStartTime is the earliest consult start found for this visit and this
                ' doctor. It is null when no consult row exists yet.
                str += "         nvl(visitkey.EMERGENCY_REG,'N') EMERGENCY, visitkey.SC_CODE SchemeCode, (select min(CONSULT_START_DATE) from " & sClinicalUser & "oppatientconsult where vsc_slno=visitdetl.vsc_slno and do_code=visitdetl.do_code) ConsultStartTime,   "
                str += "         decode(VRQ_SLNO,null,'N','Y') RefRequest, "
                ' Nested DECODEs give priority to the 'CN' flag over the 'VL' flag. For example, a
                ' patient with CN status 'N' and VL status 'Y' yields 'VL'. If both are 'N' or
                ' absent, the result is 'N'. Each scalar subquery must find at most one row per
                ' patient, or Oracle raises an error.
                str += " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y', 'CN', "
                str += "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,  "
                str += "     NVL( VSC_EXTADMN,'N') VSC_EXTADMN,nvl(CRC_DESC,'') CRC_DESC ,"
                str += " nvl(patient.ptc_pttype,'NO') pttype, "
                str += " nvl(visitdetl.VSC_TRIAGE,'') VSC_TRIAGE,visitmast.VSC_MLC, "
                ' DOCVWSTATUS is 'Y' when the pending-document view has at least one row for this
                ' patient and this visit's doctor, and 'N' when it has none.
                str += "( SELECT DECODE (NVL (COUNT (*), 0), 0, 'N', 'Y') DOCVWSTATUS "
                str += "  FROM VW_PENDDOCVIEW "
                str += " WHERE VW_PENDDOCVIEW.pt_no = patient.pt_no "
                str += "       AND VW_PENDDOCVIEW.do_Code = visitdetl.do_Code ) DOCVWSTATUS, "
                str += "  NVL(VSC_RESULTREADY,'N') VSC_RESULTREADY ,"
                str += " NVL(VSC_RECONSULT,'N') VSC_RECONSULT,"
                str += "  INSURANCEMASTER.INC_DESC, "
                str += "  '' TPA_NAME, "
                str += "  POLICYMASTER.POC_NAME "
                str += "    FROM visitdetl,  "
                str += "         patient,  "
                str += "         csession,  "
                str += "         salutation,  "
                str += "         visitmast,  "
                str += "         visitkey,  "
                str += "  doctor,"
                str += "   VisitReqmast,Consultingroommaster,"
                str += "  PATINSURANCE, "
                str += "  INSURANCEMASTER, "
                str += "  POLICYMASTER "
                str += "   WHERE visitdetl.VSC_SLNO = visitmast.VSC_SLNO  "
                ' The (+) marks are Oracle outer joins. Visits with no visitkey, no referral
                ' request row or no consulting room still appear. In those cases EMERGENCY becomes
                ' 'N' and RefRequest becomes 'N'.
                str += "   AND visitmast.VSC_SLNOUNIQ=visitkey.VSC_SLNO(+)  "
                str += "   AND visitmast.VSC_SLNO=VisitReqmast.VSC_SLNO(+)  "
                str += "         AND visitdetl.pt_no = patient.pt_no  "
                str += "         AND visitdetl.cs_code = csession.cs_code  "
                str += "         AND Consultingroommaster.CRC_CODE(+)=visitdetl.Vsc_Roomcode"
                ' Cancelled visits are dropped. A null cancel flag is treated as not cancelled.
                str += "         AND NVL (visitdetl.vsc_cancel, 'N') = 'N'  "
                str += "         AND patient.sa_code = salutation.sa_code  "
                ' "All" is the only value that skips the doctor filter. Any other DoCode,
                ' including the default, adds a filter and a parameter. This keeps the parameter
                ' count equal to the number of markers.
                If DoCode = "All" Then
                    str += "   and doctor.do_code=   visitdetl.do_Code "
                Else
                    str += "   and doctor.do_code=   visitdetl.do_Code "
                    ' OleDb binds "?" markers by position, not by name. This parameter must be
                    ' added now, before the hospital-code parameter below, because its marker
                    ' comes first in the text.
                    str += "         AND visitdetl.do_Code = ?  "
                    cmd.Parameters.AddWithValue("?", If(DoCode, ""))
                End If
                ' The hospital code comes from the session's "hoCode". Convert.ToString turns a
                ' missing value into an empty string, not Nothing, so the parameter is always set.
                str += " And visitdetl.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
                ' Only the date part of each argument is used. FromDate starts at 00:00:00 and
                ' ToDate ends at 23:59:59, so both whole days are included. For example, a ToDate
                ' whose day is 7 and month is 4 becomes '07/04/' plus its four-digit year, then '
                ' 23:59:59'. The invariant culture keeps the separators as '/' whatever the server
                ' culture is.
                str += "         AND visitdetl.vsd_date >= TO_DATE ('" & (FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                str += "                                    AND visitdetl.vsd_date <=TO_DATE ('" & (ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                str += "AND visitdetl.vsc_slno        =visitmast.vsc_slno "
                ' These are inner joins to the patient's insurance record, matched on both the
                ' insurance serial and the patient number. A visit whose insurance record is
                ' missing is left out.
                str += "AND PATINSURANCE.INS_SLNO     = visitmast.INS_SLNO "
                str += "AND PATINSURANCE.PT_NO        = visitmast.PT_NO "
                ' The patient filter is added only when ptno is non-empty. When present, its
                ' parameter follows the hospital-code parameter, which matches where its marker
                ' sits in the text.
                If Not ptno = "" Then
                    str += "AND PATINSURANCE.PT_NO        = ? "
                    cmd.Parameters.AddWithValue("?", ptno)
                End If
                str += "AND PATINSURANCE.IN_CODE      = INSURANCEMASTER.IN_CODE "
                ' This half keeps only records with no TPA code, with an inner join to the
                ' insurer. A record that has a TPA code appears only in the second half, so no
                ' visit is listed twice.
                str += "AND PATINSURANCE.TP_CODE      is null "
                str += "AND POLICYMASTER.PO_CODE(+)   =PATINSURANCE.PO_CODE "
                str += "AND POLICYMASTER.IN_CODE(+)   = PATINSURANCE.IN_CODE "
                ' The policy lookup is an outer join restricted to the session hospital. Visits
                ' with no matching policy still appear with a null POC_NAME. This marker is the
                ' last one in the first half, so its parameter must be added before any parameter
                ' of the second half.
                str += "AND POLICYMASTER.mh_code(+)=? "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
                str += "  and visitmast.ins_slno is not null /*and NVL (visitdetl.vsc_status, 'P') <>'O' */     "

                ' UNION ALL keeps every row from both halves. Both halves must keep the same
                ' number, order and types of selected columns.
                str += "Union all "
                str += "     SELECT '' INC_SLNO,NULL INS_DATE,  visitdetl.vsc_slno,  "
                str += "     visitdetl.pt_no, visitdetl.do_Code,  "
                str += "  initcap(doctor.doc_name) doc_name,patient.pt_no, "
                str += "         INITCAP (patient.ptc_ptname) PatientName,  "
                str += "         INITCAP (patient.PTC_NATIONALITY) Nationality,  "
                str += "         PATIENT.PTN_YEARAGE,  "
                str += "         PATIENT.ptc_sex,  "
                str += "         PATIENT.PTD_DOB,  "
                str += "         PATIENT.PTC_PATIENTIMAGENAME as PtPhoto,  "
                str += "         visitdetl.vsn_token,  "
                str += "         visitdetl.vsc_ent,  "
                str += "         INITCAP (csession.csc_alias) csc_alias,  "
                str += "         NVL (visitdetl.vsc_status, 'P') vsc_status,"
                str += "         Decode(NVL (visitdetl.vsc_status, 'P'),'P','Arrived','A','Pre-Consulted','B','Pre-Consulting','C','Consulted','V','Consulted') status,  "
                str += "         INITCAP (salutation.sac_alias) sac_alias,  "
                str += "         TO_CHAR (visitmast.VSD_DATE, 'HH:MI:SS PM') AS visit,  "
                str += "         visitmast.VSC_SLNOUNIQ,  "
                str += "         INITCAP (PTC_LANGUAGE) PTC_LANGUAGE,  "
                str += "         PTC_CARETYPE,  "
                str += "         ptc_alert,  "
                str += "         visitdetl.vsc_first,  "
                str += "         to_char(visitmast.VSD_DATE,'dd/MM/yyyy') VSD_DATE,  "
                str += "         visitmast.VSD_DATE VSD_DATE1,  "
                str += "         Patient.PTC_MOBILE,  "
                str += "         TO_CHAR (visitdetl.vsd_apptime, 'HH:MI:SS PM') AS vsd_apptime,"
                str += "         ptc_standby,  "
                str += "         visitmast.INS_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,  "
                str += "         NVL(patient.PTN_YEARAGE,0) YearAge, NVL(patient.PTN_MONTHAGE,0) MonthAge, NVL(patient.PTN_DAYAGE,0) DayAge,  "
                str += "         nvl(visitkey.EMERGENCY_REG,'N') EMERGENCY, visitkey.SC_CODE SchemeCode, (select min(CONSULT_START_DATE) from " & sClinicalUser & "oppatientconsult where vsc_slno=visitdetl.vsc_slno and do_code=visitdetl.do_code) ConsultStartTime,   "
                str += "         decode(VRQ_SLNO,null,'N','Y') RefRequest, "
                str += " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y', 'CN', "
                str += "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,  "
                str += "     NVL( VSC_EXTADMN,'N') VSC_EXTADMN,nvl(CRC_DESC,'') CRC_DESC ,"
                str += " nvl(patient.ptc_pttype,'NO') pttype, "
                str += " nvl(visitdetl.VSC_TRIAGE,'') VSC_TRIAGE,visitmast.VSC_MLC, "
                str += "( SELECT DECODE (NVL (COUNT (*), 0), 0, 'N', 'Y') DOCVWSTATUS "
                str += "  FROM VW_PENDDOCVIEW "
                str += " WHERE VW_PENDDOCVIEW.pt_no = patient.pt_no "
                str += "       AND VW_PENDDOCVIEW.do_Code = visitdetl.do_Code ) DOCVWSTATUS, "
                str += "  NVL(VSC_RESULTREADY,'N') VSC_RESULTREADY ,"
                str += " NVL(VSC_RECONSULT,'N') VSC_RECONSULT,"
                str += "  INSURANCEMASTER.INC_DESC, "
                ' The second half takes the TPA name from TPAMASTER instead of a blank literal.
                ' This is its only selected column that differs from the first half.
                str += "  TPAMASTER.TPA_NAME, "
                str += "  POLICYMASTER.POC_NAME "
                str += "    FROM visitdetl,  "
                str += "         patient,  "
                str += "         csession,  "
                str += "         salutation,  "
                str += "         visitmast,  "
                str += "         visitkey,  "
                str += "  doctor,"
                str += "   VisitReqmast,Consultingroommaster,"
                str += "  PATINSURANCE, "
                str += "  INSURANCEMASTER, "
                str += "  TPAMASTER , "
                str += "  POLICYMASTER "
                str += "   WHERE visitdetl.VSC_SLNO = visitmast.VSC_SLNO  "
                str += "   AND visitmast.VSC_SLNOUNIQ=visitkey.VSC_SLNO(+)  "
                str += "   AND visitmast.VSC_SLNO=VisitReqmast.VSC_SLNO(+)  "
                str += "         AND visitdetl.pt_no = patient.pt_no  "
                str += "         AND visitdetl.cs_code = csession.cs_code  "
                str += "         AND Consultingroommaster.CRC_CODE(+)=visitdetl.Vsc_Roomcode"
                str += "         AND NVL (visitdetl.vsc_cancel, 'N') = 'N'  "
                str += "         AND patient.sa_code = salutation.sa_code  "
                If DoCode = "All" Then
                    str += "   and doctor.do_code=   visitdetl.do_Code "
                Else
                    str += "   and doctor.do_code=   visitdetl.do_Code "
                    str += "         AND visitdetl.do_Code = ?  "
                    cmd.Parameters.AddWithValue("?", If(DoCode, ""))
                End If
                str += " And visitdetl.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
                str += "         AND visitdetl.vsd_date >= TO_DATE ('" & (FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                str += "                                    AND visitdetl.vsd_date <=TO_DATE ('" & (ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                str += "AND visitdetl.vsc_slno        =visitmast.vsc_slno "
                str += "AND PATINSURANCE.INS_SLNO     = visitmast.INS_SLNO "
                str += "AND PATINSURANCE.PT_NO        = visitmast.PT_NO "
                If Not ptno = "" Then
                    str += "AND PATINSURANCE.PT_NO        = ? "
                    cmd.Parameters.AddWithValue("?", ptno)
                End If
                ' Here the insurer join is outer, so a TPA-managed record without an insurer code
                ' is still listed, with a null INC_DESC.
                str += "AND PATINSURANCE.IN_CODE      = INSURANCEMASTER.IN_CODE(+) "
                ' This rule is the opposite of the first half's "is null" rule, and it pairs with
                ' the inner join to TPAMASTER on the next line.
                str += "AND PATINSURANCE.TP_CODE is not null "
                str += "AND PATINSURANCE.TP_CODE      = TPAMASTER.TP_CODE "
                str += "AND POLICYMASTER.PO_CODE(+)   =PATINSURANCE.PO_CODE "
                ' In this half the policy is matched by TPA code rather than insurer code, again
                ' only for the session hospital.
                str += "AND POLICYMASTER.TP_CODE(+)   = PATINSURANCE.TP_CODE "
                str += "AND POLICYMASTER.mh_code(+)=? "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
                ' The ORDER BY sits at the end of the second half, so it sorts the combined union
                ' output. The newest visit date and time come first. It uses the VSD_DATE1 alias,
                ' which keeps the full date value, not the formatted VSD_DATE text.
                str += "  and visitmast.ins_slno is not null /*and NVL (visitdetl.vsc_status, 'P') <>'O' */    ORDER BY  VSD_DATE1 desc "

            Else

                ' The single-query form returns direct and TPA-managed visits together. Both
                ' masters are outer-joined, so either INC_DESC or TPA_NAME may be null.
                str = "     SELECT '' INC_SLNO,NULL INS_DATE,  visitdetl.vsc_slno,  "
                str += "     visitdetl.pt_no, visitdetl.do_Code,  "
                str += " INITCAP(doctor.doc_name) doc_name,patient.pt_no, "
                str += "         INITCAP (patient.ptc_ptname) PatientName,  "
                str += "         INITCAP (patient.PTC_NATIONALITY) Nationality,  "
                str += "         PATIENT.PTN_YEARAGE,  "
                str += "         PATIENT.ptc_sex,  "
                str += "         PATIENT.PTD_DOB,  "
                str += "         PATIENT.PTC_PATIENTIMAGENAME as PtPhoto,  "
                str += "         visitdetl.vsn_token,  "
                str += "         visitdetl.vsc_ent,  "
                str += "         INITCAP (csession.csc_alias) csc_alias,  "
                str += "         NVL (visitdetl.vsc_status, 'P') vsc_status,"
                str += "         Decode(NVL (visitdetl.vsc_status, 'P'),'P','Arrived','A','Pre-Consulted','B','Pre-Consulting','C','Consulted','V','Consulted') status,  "
                str += "         INITCAP (salutation.sac_alias) sac_alias,  "
                str += "         TO_CHAR (visitmast.VSD_DATE, 'HH:MI:SS PM') AS visit,  "
                str += "         visitmast.VSC_SLNOUNIQ,  "
                str += "         INITCAP (PTC_LANGUAGE) PTC_LANGUAGE,  "
                str += "         PTC_CARETYPE,  "
                str += "         ptc_alert,  "
                str += "         visitdetl.vsc_first,  "
                str += "         to_char(visitmast.VSD_DATE,'dd/MM/yyyy') VSD_DATE,  "
                str += "         visitmast.VSD_DATE VSD_DATE1,  "
                str += "         Patient.PTC_MOBILE,  "
                str += "         TO_CHAR (visitdetl.vsd_apptime, 'HH:MI:SS PM') AS vsd_apptime,"
                str += "         ptc_standby,  "
                str += "         visitmast.INS_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,  "
                str += "         NVL(patient.PTN_YEARAGE,0) YearAge, NVL(patient.PTN_MONTHAGE,0) MonthAge, NVL(patient.PTN_DAYAGE,0) DayAge,  "
                str += "         nvl(visitkey.EMERGENCY_REG,'N') EMERGENCY, visitkey.SC_CODE SchemeCode, (select min(CONSULT_START_DATE) from " & sClinicalUser & "oppatientconsult where vsc_slno=visitdetl.vsc_slno and do_code=visitdetl.do_code) ConsultStartTime,   "
                str += "         decode(VRQ_SLNO,null,'N','Y') RefRequest, "
                str += " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y', 'CN', "
                str += "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,  "
                str += "     NVL( VSC_EXTADMN,'N') VSC_EXTADMN,nvl(CRC_DESC,'') CRC_DESC ,"
                str += " nvl(patient.ptc_pttype,'NO') pttype, "
                str += " nvl(visitdetl.VSC_TRIAGE,'') VSC_TRIAGE,visitmast.VSC_MLC, "
                str += "( SELECT DECODE (NVL (COUNT (*), 0), 0, 'N', 'Y') DOCVWSTATUS "
                str += "  FROM VW_PENDDOCVIEW "
                str += " WHERE VW_PENDDOCVIEW.pt_no = patient.pt_no "
                str += "       AND VW_PENDDOCVIEW.do_Code = visitdetl.do_Code ) DOCVWSTATUS, "
                str += "  NVL(VSC_RESULTREADY,'N') VSC_RESULTREADY ,"
                str += " NVL(VSC_RECONSULT,'N') VSC_RECONSULT,"
                str += "  INSURANCEMASTER.INC_DESC, "
                ' Unlike the union form, this branch has no hospital filter on POLICYMASTER.
                ' Policy names are matched by policy and insurer code only.
                str += "  TPAMASTER.TPA_NAME, "
                str += "  POLICYMASTER.POC_NAME "
                str += "    FROM visitdetl,  "
                str += "         patient,  "
                str += "         csession,  "
                str += "         salutation,  "
                str += "         visitmast,  "
                str += "         visitkey,  "
                str += "  doctor,"
                str += "   VisitReqmast,Consultingroommaster,"
                str += "  PATINSURANCE, "
                str += "  INSURANCEMASTER, "
                str += "  TPAMASTER , "
                str += "  POLICYMASTER "
                str += "   WHERE visitdetl.VSC_SLNO = visitmast.VSC_SLNO  "
                str += "   AND visitmast.VSC_SLNOUNIQ=visitkey.VSC_SLNO(+)  "
                str += "   AND visitmast.VSC_SLNO=VisitReqmast.VSC_SLNO(+)  "
                str += "         AND visitdetl.pt_no = patient.pt_no  "
                str += "         AND visitdetl.cs_code = csession.cs_code  "
                str += "         AND Consultingroommaster.CRC_CODE(+)=visitdetl.Vsc_Roomcode"
                str += "         AND NVL (visitdetl.vsc_cancel, 'N') = 'N'  "
                str += "         AND patient.sa_code = salutation.sa_code  "
                If DoCode = "All" Then
                    str += "   and doctor.do_code=   visitdetl.do_Code "
                Else
                    str += "   and doctor.do_code=   visitdetl.do_Code "
                    str += "         AND visitdetl.do_Code = ?  "
                    cmd.Parameters.AddWithValue("?", If(DoCode, ""))
                End If
                str += " And visitdetl.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
                str += "         AND visitdetl.vsd_date >= TO_DATE ('" & (FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                str += "                                    AND visitdetl.vsd_date <=TO_DATE ('" & (ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                str += "AND visitdetl.vsc_slno        =visitmast.vsc_slno "
                str += "AND PATINSURANCE.INS_SLNO     = visitmast.INS_SLNO "
                str += "AND PATINSURANCE.PT_NO        = visitmast.PT_NO "
                If Not ptno = "" Then
                    str += "AND PATINSURANCE.PT_NO        = ? "
                    cmd.Parameters.AddWithValue("?", ptno)
                End If
                ' Both insurance-master joins are outer here, so a record with neither code set
                ' still produces a row, with null descriptions.
                str += "AND PATINSURANCE.IN_CODE      = INSURANCEMASTER.IN_CODE(+) "
                str += "AND PATINSURANCE.TP_CODE      = TPAMASTER.TP_CODE(+) "
                str += "AND POLICYMASTER.PO_CODE(+)   =PATINSURANCE.PO_CODE "
                str += "AND POLICYMASTER.IN_CODE(+)   = PATINSURANCE.IN_CODE "
                ' Rows are ordered newest first by full visit date. This branch has fewer
                ' parameters than the union branch, because it has no POLICYMASTER hospital
                ' marker.
                str += "  and visitmast.ins_slno is not null /*and NVL (visitdetl.vsc_status, 'P') <>'O' */    ORDER BY  VSD_DATE1 desc "
            End If

            ' The parameter collection was filled while the text was being built. The command is
            ' ready once the text is assigned, and no further parameters may be added.
            cmd.CommandText = str
            ' DataTable.Load creates its columns from the reader's result schema, so column names
            ' match the SQL aliases. The Using block closes the reader before the connection is
            ' closed.
            Using dataReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using
            ' The connection is also disposed in Finally, so this explicit close only releases it
            ' earlier on the success path.
            dCon.Close()
            Return dt

        Catch ex As Exception
            ' The log entry records the declaring class name, the method name, the exception
            ' message and the raw request URL. The exception object is passed along as well.
            clsApp.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors are not rethrown. Callers only see Nothing, so they cannot tell a database
            ' error apart from a missing session or configuration value.
            Return Nothing
        Finally
            ' Finally runs on both the success path and the failure path, so the command and
            ' connection are released either way.
            cmd.Dispose()
            dCon.Dispose()
        End Try

    End Function

End Class
