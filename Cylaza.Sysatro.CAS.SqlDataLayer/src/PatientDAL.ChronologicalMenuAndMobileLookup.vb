' Builds and runs two Oracle queries through OleDb for patient screens: a newest-first timeline of
' one patient's clinical records, and a lookup of living patients by phone number.
' GetChronologicalMenuforPR builds one large UNION ALL query from the patient number, the
' configured clinical user prefix and the session doctor code, then loads the rows into a
' DataTable. getPatientInfoByMobileNumber matches the number against both phone columns and
' returns formatted name, age and address rows. Both methods open their own connection from
' AppSettings and dispose it in Finally. On any exception they log through
' AppSettings.SaveTextToFile and return Nothing rather than an empty table, so callers must check
' for Nothing.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PatientDAL


    ''' <summary>
    ''' Every branch of the union returns the same sixteen columns in the same order: MENUNAME,
    ''' DOCODE, OPNKEY, ADMITDATE, EDN_TYPE, DYNAMICPAGE, MHCODE, DISCHARGE, EMERGENCY,
    ''' RestrictedDoc, SLNO, ENTDATE, PAGE, OPIP, Doctor, USERNAME. Adding or moving a column means
    ''' changing every branch, because UNION ALL needs matching column counts and compatible types.
    ''' </summary>
    Public Function GetChronologicalMenuforPR(ByVal PtNo As String) As System.Data.DataTable

        Dim objAppSettings As New AppSettings()
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim sQry As String = ""
        Dim dtTemp As New DataTable
        Dim sCentralHosp As String = ""
        Dim sDoCode As String = ""
        ' Starts as "N" and is not reassigned, so the hidden-doctor filter further down is
        ' appended on every call.
        Dim sRestrictedDoCode As String = "N"
        Try
            objConn.ConnectionString = objAppSettings.GetConnectionString()
            ' The clinical user is stored on the instance, and the query below puts it in front of
            ' many table names (oppatientconsult, doctorHideSettings, DYNFORMDATAMAST and others).
            ' It must be set before the query text is built.
            Me.sClinicalUser = objAppSettings.GetClinicalUser
            objConn.Open()
            objCmd.Connection = objConn

            sQry = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            objCmd.CommandText = sQry
            ' ExecuteScalar returns the first column of the first row. If HOSPITAL has no rows it
            ' returns Nothing, ToString throws, and control goes to the Catch, which returns
            ' Nothing.
            sCentralHosp = objCmd.ExecuteScalar.ToString
            sQry = ""
            If sDoCode = "" Then
                ' This needs a live ASP.NET request with session state. A missing session value
                ' gives Nothing, and VB's string comparison treats Nothing as equal to "", so a
                ' missing value acts like having no doctor code.
                sDoCode = HttpContext.Current.Session("DoCode")
            End If
            ' Single quotes are doubled because PtNo is put straight into SQL literals in every
            ' branch. For example, AB'1 becomes 'AB''1' in the query text.
            PtNo = Replace(PtNo, "'", "''")
            ' The outer SELECT wraps the whole union so that the final ORDER BY on ENTDATE applies
            ' across all branches.
            sQry = "     select * from("

            ' This branch lists nurses' progress notes. It reaches the patient through the
            ' admission, so only notes tied to an IPADMISS row for this patient appear.
            sQry += "     select 'Admission Record' MENUNAME,'' DOCODE,NT_SLNO OPNKEY,IPADMISS.IPD_DATE ADMITDATE,'' EDN_TYPE,'' DYNAMICPAGE,"
            sQry += " '' MHCODE,IPADMISS.IPD_DISC DISCHARGE,'' EMERGENCY,'N' RestrictedDoc,"
            sQry += " PATNURSNOTES.IP_NO SLNO,NTD_DATE ENTDATE,'Progress Notes: Nurses' PAGE,'IP' OPIP,'' Doctor, NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME"
            sQry += " From PATNURSNOTES,IPADMISS,USERS where"
            sQry += " PATNURSNOTES.ip_no=ipadmiss.ip_no and PATNURSNOTES.EM_CODE=users.us_code and ipadmiss.pt_no='" & PtNo & "' "

            sQry += "          union all"


            ' In this first OP branch, VISITMAST supplies the emergency flag, and a null flag
            ' counts as N.
            sQry += " select 'OP History Record' MENUNAME,oppatientconsult.DO_CODE DOCODE,to_char(OPN_KEY) OPNKEY,VSD_DATE ADMITDATE,'' EDN_TYPE,'' DYNAMICPAGE,"
            sQry += " '' MHCODE,null DISCHARGE,(select  nvl(Visitmast.emergency_visit, 'N') from visitmast where vsc_slno=oppatientconsult.vsc_slno) EMERGENCY, "
            ' RestrictedDoc is Y when the consulting doctor has any row in doctorHideSettings.
            ' Every other branch hard-codes N.
            sQry += "case when (SELECT count(*) FROM " & Me.sClinicalUser & "doctorHideSettings WHERE do_code=oppatientconsult.Do_CODE)>0 then 'Y' else 'N' end RestrictedDoc, "
            sQry += " VSC_SLNO SLNO,nvl(CONSULT_START_DATE,VSD_DATE) ENTDATE,'OP History Record' PAGE,'OP' OPIP,INITCAP(nvl(SALUTATION.SAC_ALIAS,'Dr')||'.'||DOCTOR.DOC_NAME) Doctor,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from " & Me.sClinicalUser & "oppatientconsult,DOCTOR,SALUTATION,users where  "
            sQry += " oppatientconsult.do_code=doctor.do_code and DOCTOR.SA_CODE=SALUTATION.SA_CODE and oppatientconsult.us_code=users.us_code and oppatientconsult.pt_no='" & PtNo & "'"
            If sRestrictedDoCode = "N" Then
                ' This removes consultations by hidden doctors, except the session doctor's own.
                ' Example: if D1 and D2 are hidden and the session doctor is D1, the subquery
                ' yields only D2, so D1's consultations stay and D2's drop out. With no session
                ' doctor, the WHERE is left off and all hidden doctors are excluded.
                sQry += " and   oppatientconsult.do_code not in(select do_code from " & Me.sClinicalUser & "doctorHideSettings  "
                If sDoCode <> "" Then
                    sQry += " where do_code<>'" & Replace(sDoCode, "'", "''") & "' "
                End If
                sQry += "  ) "
            End If
            sQry += "        union all"

            ' Doctors' orders come from investigations and medicine prescriptions together. The
            ' visit serial is joined to the admission number, so only inpatient orders match.
            sQry += "     select  'Admission Record' MENUNAME,A.do_code DOCODE,to_char(opn_key) OPNKEY,IPADMISS.IPD_DATE ADMITDATE,'' EDN_TYPE,'' DYNAMICPAGE,"
            sQry += "    '' MHCODE,IPADMISS.IPD_DISC DISCHARGE,'' EMERGENCY,'N' RestrictedDoc, "
            sQry += "        VSC_SLNO SLNO,VSD_DATE ENTDATE,'Doctors Orders' PAGE,'IP' OPIP,initcap(nvl(SALUTATION.SAC_ALIAS,'Dr')||'.'||DOCTOR.DOC_NAME) Doctor"
            sQry += "      ,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from "
            ' SELECT DISTINCT over the inner UNION ALL merges identical rows from the two order
            ' tables. An order key with both investigations and medicines on the same visit, date,
            ' doctor and user therefore gives one row.
            sQry += "      ( SELECT DISTINCT * FROM (select VSD_DATE,VSC_SLNO,DO_CODE,OPN_KEY,US_CODE,PT_NO FROM " & Me.sClinicalUser & "ippatientinvgst where pt_no='" & PtNo & "'"
            sQry += "       UNION ALL"
            sQry += "       select VSD_DATE,VSC_SLNO,DO_CODE,OPN_KEY,US_CODE,PT_NO FROM " & Me.sClinicalUser & "ipmedicinepresc where pt_no='" & PtNo & "')) A,"
            sQry += "       doctor,salutation,users,IPADMISS  where   a.vsc_slno=ipadmiss.ip_no and "
            sQry += "     A.DO_CODE= DOctor.do_code and DOCTOR.SA_CODE=SALUTATION.SA_CODE and A.us_code=users.us_code AND A.pt_no='" & PtNo & "'"
            sQry += "        union all "

            ' Doctors' progress notes for inpatients. The consult's visit serial must match an
            ' admission number.
            sQry += " select  'Admission Record' MENUNAME,ippatientconsult.do_code DOCODE,to_char(opn_key) OPNKEY,IPADMISS.IPD_DATE ADMITDATE,'' EDN_TYPE,'' DYNAMICPAGE,"
            sQry += " '' MHCODE,IPADMISS.IPD_DISC DISCHARGE,'' EMERGENCY,'N' RestrictedDoc, "
            sQry += " VSC_SLNO SLNO,VSD_DATE ENTDATE,'Progress notes: Doctors' PAGE,'IP' OPIP,initcap(nvl(SALUTATION.SAC_ALIAS,'Dr')||'.'||DOCTOR.DOC_NAME) Doctor,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from " & Me.sClinicalUser & "ippatientconsult,doctor,salutation,users,IPADMISS where "
            sQry += " ippatientconsult.do_code=doctor.do_code and DOCTOR.SA_CODE=SALUTATION.SA_CODE and ippatientconsult.us_code=users.us_code AND IPPATIENTCONSULT.VSC_SLNO=IPADMISS.IP_NO and ippatientconsult.pt_no='" & PtNo & "'"


            sQry += "       union ALL"
            ' Vital signs are tied to the admission the same way as the nurses' notes. Each
            ' vital-sign row becomes its own timeline entry.
            sQry += " select 'Admission Record' MENUNAME,'' DOCODE, VT_SLNO OPNKEY,IPADMISS.IPD_DATE ADMITDATE,'' EDN_TYPE,'' DYNAMICPAGE,"
            sQry += " '' MHCODE,IPADMISS.IPD_DISC DISCHARGE,'' EMERGENCY,'N' RestrictedDoc, "
            sQry += " ipadmiss.ip_no SLNO,VTD_DATE ENTDATE,'Vital Signs' PAGE , 'IP' OPIP,'' DOCTOR,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from PATVITALSIGNS,IPADMISS,users where  "
            sQry += " PATVITALSIGNS.ip_no=ipadmiss.ip_no and PATVITALSIGNS.US_CODE=users.us_code and ipadmiss.pt_no='" & PtNo & "'"

            sQry += "         UNION ALL"

            ' For dynamic forms, a null VSC_SLNO marks an inpatient form. In that case the
            ' admission and discharge dates are looked up from IP_NO, SLNO takes IP_NO, and OPIP
            ' is IP. Otherwise the dates are null and SLNO is the visit serial. This EDN_TYPE
            ' column has no alias, and the union takes its column names from the first branch.
            sQry += " select distinct 'Admission Record' MENUNAME,'' DOCODE,DFC_SLNO OPNKEY,case when vsc_slno is null then (select ipd_date from ipadmiss where ip_no=DYNFORMDATAMAST.ip_no) else Null end  ADMITDATE,to_char(DYNFORMDATAMAST.EDN_TYPE),EMR_DATAMAST.EDC_REPKEY DYNAMICPAGE,"
            sQry += " '' MHCODE, case when vsc_slno is null then (select ipd_disc from ipadmiss where ip_no=DYNFORMDATAMAST.ip_no) else Null end  DISCHARGE,'' EMERGENCY,'N' RestrictedDoc, "
            sQry += " case when VSC_SLNO IS NULL THEN IP_NO ELSE VSC_SLNO END SLNO,DFD_DATE ENTDATE,'Dynamic Forms' PAGE , case when VSC_SLNO IS NULL THEN 'IP' ELSE 'OP' END OPIP,'' DOCTOR,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from " & Me.sClinicalUser & "DYNFORMDATAMAST,users," & Me.sClinicalUser + "EMR_DATAMAST  where  "
            ' A null EDC_DISPLAYTYPE is treated as N, so forms without a display type are
            ' included.
            sQry += "  DYNFORMDATAMAST.EDN_TYPE = EMR_DATAMAST.EDN_TYPE  AND   DYNFORMDATAMAST.US_CODE=users.us_code and nvl(EMR_DATAMAST.EDC_DISPLAYTYPE,'N') = 'N' and DYNFORMDATAMAST.pt_no='" & PtNo & "'"

            sQry += "         UNION ALL"

            ' This branch uses the same source tables and filters as the Dynamic Forms branch;
            ' only the PAGE label differs.
            sQry += " select distinct 'Admission Record' MENUNAME,'' DOCODE,DFC_SLNO OPNKEY,case when vsc_slno is null then (select ipd_date from ipadmiss where ip_no=DYNFORMDATAMAST.ip_no) else Null end  ADMITDATE,to_char(DYNFORMDATAMAST.EDN_TYPE),EMR_DATAMAST.EDC_REPKEY DYNAMICPAGE,"
            sQry += " '' MHCODE, case when vsc_slno is null then (select ipd_disc from ipadmiss where ip_no=DYNFORMDATAMAST.ip_no) else Null end  DISCHARGE,'' EMERGENCY,'N' RestrictedDoc, "
            sQry += " case when VSC_SLNO IS NULL THEN IP_NO ELSE VSC_SLNO END SLNO,DFD_DATE ENTDATE,'Hand Over' PAGE , case when VSC_SLNO IS NULL THEN 'IP' ELSE 'OP' END OPIP,'' DOCTOR,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from " & Me.sClinicalUser & "DYNFORMDATAMAST,users," & Me.sClinicalUser + "EMR_DATAMAST  where  "
            sQry += "  DYNFORMDATAMAST.EDN_TYPE = EMR_DATAMAST.EDN_TYPE  AND   DYNFORMDATAMAST.US_CODE=users.us_code and nvl(EMR_DATAMAST.EDC_DISPLAYTYPE,'N') = 'N' and DYNFORMDATAMAST.pt_no='" & PtNo & "'"
            sQry += "          union all"

            ' The registration entry uses the patient number as both OPNKEY and SLNO, and the
            ' registration date as its timeline date.
            sQry += " select 'Registration Form' MENUNAME,'' DOCODE,PT_NO OPNKEY,NULL ADMITDATE,'' EDN_TYPE,'' DYNAMICPAGE,"
            sQry += " '' MHCODE,null DISCHARGE,'' EMERGENCY,'N' RestrictedDoc, "
            sQry += " PT_NO SLNO,PTD_DATE ENTDATE,'Registration Form' PAGE,'OP' OPIP,'' Doctor,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from PATIENT,users where  "
            sQry += "  PATIENT.us_code=users.us_code and PATIENT.pt_no='" & PtNo & "'"


            sQry += "         UNION ALL   "

            ' Several assessment rows that agree on every other column collapse to one. That row
            ' keeps the earliest ENT_DATE, because of min() with GROUP BY over the remaining
            ' fifteen columns.
            sQry += " select MENUNAME, DOCODE, OPNKEY, ADMITDATE, EDN_TYPE, DYNAMICPAGE, MHCODE, DISCHARGE, EMERGENCY, RESTRICTEDDOC, SLNO,min(ENTDATE) ENTDATE, PAGE, OPIP, DOCTOR, USERNAME from ( "
            sQry += " select 'Nurses Assessment Summary' MENUNAME,NURSE_ASSESSMENT.DO_CODE DOCODE,NVL(TO_CHAR(OPN_KEY),'0') OPNKEY,VISITMAST.VSD_DATE ADMITDATE,'' EDN_TYPE,'' DYNAMICPAGE,"
            sQry += " MULTIHOSPITAL.mh_code MHCODE,null DISCHARGE,'' EMERGENCY,'N' RestrictedDoc, "
            sQry += " NURSE_ASSESSMENT.VSC_SLNO SLNO,NURSE_ASSESSMENT.ENT_DATE ENTDATE,'Nurses Assessment Summary' PAGE,'OP' OPIP,'' Doctor,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from " & Me.sClinicalUser & "NURSE_ASSESSMENT,VISITMAST,users,MULTIHOSPITAL,DOCTOR D  where  "
            ' The (+) outer joins on VISITMAST keep assessments with no matching visit, leaving
            ' ADMITDATE null. OPNKEY falls back to '0' when OPN_KEY is null. DOCTOR D is joined
            ' only to require that the doctor code exists.
            sQry += "  VISITMAST.VSC_SLNO(+) = NURSE_ASSESSMENT.VSC_SLNO AND VISITMAST.PT_NO(+) = NURSE_ASSESSMENT.PT_NO  AND NURSE_ASSESSMENT.DO_CODE = D.DO_CODE  AND NURSE_ASSESSMENT.us_code=users.us_code AND NURSE_ASSESSMENT.nac_mhcode=MULTIHOSPITAL.mh_code and NURSE_ASSESSMENT.pt_no='" & PtNo & "'"
            sQry += "  )  group by MENUNAME, DOCODE, OPNKEY, ADMITDATE, EDN_TYPE, DYNAMICPAGE, MHCODE, DISCHARGE, EMERGENCY, RESTRICTEDDOC, SLNO, PAGE, OPIP, DOCTOR, USERNAME"

            sQry += "         UNION ALL   "

            sQry += " select 'Admission Record' MENUNAME,DISCHARGESUMMARY.DO_CODE DOCODE,to_char(DS_SLNO) OPNKEY,DISCHARGESUMMARY.IPD_DATE ADMITDATE,'' EDN_TYPE,'' DYNAMICPAGE,"
            sQry += " DISCHARGESUMMARY.DSC_MHCODE MHCODE,nvl(IPADMISS.IPD_DISC,'') DISCHARGE,'' EMERGENCY,'N' RestrictedDoc, "
            ' The discharge summary is dated by its discharge date if present, otherwise by its
            ' edit date.
            sQry += " DISCHARGESUMMARY.IP_NO SLNO,NVL(DISCHARGESUMMARY.IPD_DISC,DISCHARGESUMMARY.EDT_DATE) ENTDATE,'Discharge Summary' PAGE,'IP' OPIP,initcap(nvl(SALUTATION.SAC_ALIAS,'Dr')||'.'||DOCTOR.DOC_NAME) Doctor,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from " & Me.sClinicalUser & "DISCHARGESUMMARY,users,DOCTOR,SALUTATION,IPADMISS where  "
            sQry += "  DISCHARGESUMMARY.DO_CODE=doctor.do_code and ipadmiss.ip_no=DISCHARGESUMMARY.ip_no and DOCTOR.SA_CODE=SALUTATION.SA_CODE AND DISCHARGESUMMARY.us_code=users.us_code and DISCHARGESUMMARY.pt_no='" & PtNo & "'  "
            sQry += "union all "

            ' DECODE turns the single-letter VSC_TYPE into a readable label in EDN_TYPE; a letter
            ' not listed yields null. When the referral carries a requested IP number, its
            ' admission and discharge dates are used, otherwise the request date.
            sQry += " select 'Referral History' MENUNAME,VISITREQMAST.DO_CODE DOCODE,to_char(VISITREQMAST.VRQ_SLNO) OPNKEY,(case when VRC_REQIPNO is not null then (select ipadmiss.IPD_DATE from ipadmiss where ip_no=VRC_REQIPNO) else VISITREQMAST.VRD_DATE end) ADMITDATE,DECODE(VISITREQMAST.VSC_TYPE,'B','Advance Booking','V','Consultation','A','Admission','D','Diet Counseling','O','Reference to OP','I','Reference to IP','R','Direct Referral') EDN_TYPE,'' DYNAMICPAGE,"
            sQry += " MULTIHOSPITAL.mh_code MHCODE,(case when VRC_REQIPNO is not null then (select ipadmiss.IPD_DISC from ipadmiss where ip_no=VRC_REQIPNO) else null end) DISCHARGE,'' EMERGENCY,'N' RestrictedDoc, "
            ' SLNO takes the requested IP number first, then the requested visit serial, then the
            ' request's own serial. OPIP is OP only when REQ_VISITSLNO is present. Example:
            ' REQ_IPNO null and REQ_VISITSLNO 500 gives SLNO 500 and OPIP OP.
            sQry += " (case when VRC_REQIPNO is not null then VRC_REQIPNO When REQ_VISITSLNO is not null then REQ_VISITSLNO else VISITREQMAST.vrq_slno  end) SLNO,VISITREQMAST.VRD_DATE ENTDATE,'Referral History' PAGE,(case when REQ_VISITSLNO is null then 'IP' else 'OP' end) OPIP,initcap(nvl(SALUTATION.SAC_ALIAS,'Dr')||'.'||DOCTOR.DOC_NAME) Doctor,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from VISITREQMAST,USERS,SALUTATION,PatcrossVisit,MULTIHOSPITAL,DOCTOR   where  "
            ' A null cancel flag counts as P, so requests with no flag are listed. The outer joins
            ' keep referrals with no cross-visit row or no target hospital.
            sQry += "  NVL(VRC_CANCEL,'P') = 'P' AND   VISITREQMAST.VRQ_SLNO = PATCROSSVISIT.CVC_VRQSLNO (+)  AND VISITREQMAST.DO_CODE = DOCTOR.DO_CODE AND DOCTOR.SA_CODE=SALUTATION.SA_CODE  AND VISITREQMAST.us_code=users.us_code AND VISITREQMAST.VRC_REQTOMHCODE = MULTIHOSPITAL.MH_CODE (+) and VISITREQMAST.pt_no='" & PtNo & "'"



            sQry += "  union all "
            ' DISTINCT together with the per-bill MAX subqueries reduces the many test rows of one
            ' bill to one row per bill and checking user. For inpatient bills, ADMITDATE is the
            ' admission date; otherwise it is the latest check date on the bill.
            sQry += "       select distinct  'Investigation Results' MENUNAME,'' DOCODE,testresult.bmc_slno OPNKEY,(case when testresult.IP_NO is not null then  (select ipadmiss.IPD_DATE from ipadmiss where ip_no=testresult.IP_NO) else (select max(T.TSD_CHECKDATE) from testresult T where T.bmc_slno=testresult.bmc_slno) end) ADMITDATE,'' EDN_TYPE,'' DYNAMICPAGE,"
            sQry += "  '' MHCODE,( case when testresult.IP_NO is not null then  (select ipd_disc from ipadmiss where ip_no=testresult.IP_NO)else null end ) DISCHARGE,'' EMERGENCY,'N' RestrictedDoc, "
            sQry += "   ( case when testresult.IP_NO is not null then testresult.IP_NO else testresult.bmc_slno  end)SLNO,(select max(T.TSD_ENTDATE) from testresult T where T.bmc_slno=testresult.bmc_slno)  ENTDATE,'Lab Results' PAGE , decode(billmast.bmc_ipop,'O','OP','I','IP') OPIP,'' DOCTOR,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from "
            sQry += "  billmast,Billdetl,testresult,prodescription,users where  "
            sQry += "   billdetl.bmc_slno = testresult.bmc_slno (+) AND   billmast.bmc_slno = billdetl.bmc_slno AND   Billdetl.pd_code = testresult.pd_code (+)"
            sQry += "       AND   billdetl.BMC_cnt = testresult.BMC_cnt (+)"
            sQry += "      AND   testresult.TSC_CHEKUSCODE=users.us_code "
            sQry += "      AND   billdetl.pd_code = prodescription.pd_code"
            sQry += "      AND   prodescription.CLINICALPROCCODE = 'LAB'"

            sQry += "   AND   testresult.pt_no = '" & PtNo & "'"
            ' Only LAB procedures with results marked checked are listed. A null checked flag
            ' counts as not checked.
            sQry += "      AND   nvl(testresult.TSC_CHECKED,'N') = 'Y'"


            sQry += "  union all "

            ' Radiology results follow the same per-bill pattern as lab results, using scan dates
            ' and the RADIOLOGY procedure code.
            sQry += "          Select distinct  'Investigation Results' MENUNAME,'' DOCODE,scanresult.bmc_slno OPNKEY,"
            sQry += " (case when scanresult.IP_NO is not null then  (select ipadmiss.IPD_DATE from ipadmiss where ip_no=scanresult.IP_NO) else (select max(T.scan_checkeddate) from scanresult T where T.bmc_slno=scanresult.bmc_slno) end) ADMITDATE,'' EDN_TYPE,'' DYNAMICPAGE,"
            sQry += "          '' MHCODE,( case when scanresult.IP_NO is not null then  (select ipd_disc from ipadmiss where ip_no=scanresult.IP_NO) else null end ) DISCHARGE,'' EMERGENCY,'N' RestrictedDoc, "
            sQry += "   (case when scanresult.IP_NO is not null then scanresult.IP_NO else  scanresult.bmc_slno end ) SLNO,(select max(T.SCAN_DATE) from scanresult T where T.bmc_slno=scanresult.bmc_slno) ENTDATE,'Radiology Results' PAGE ,"
            sQry += "   decode(billmast.bmc_ipop,'O','OP','I','IP') OPIP,'' DOCTOR,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME from "
            sQry += "  billmast,Billdetl,scanresult,prodescription,users where  billdetl.bmc_slno = scanresult.bmc_slno (+) AND "
            sQry += "  billmast.bmc_slno = billdetl.bmc_slno AND   Billdetl.pd_code = scanresult.pd_code (+)"
            sQry += "      AND   billdetl.BMC_cnt = scanresult.BMC_cnt (+)  AND   scanresult.SCAN_CHECKUSCODE=users.us_code     AND   billdetl.pd_code = prodescription.pd_code"
            sQry += "      AND   prodescription.CLINICALPROCCODE = 'RADIOLOGY'  AND   scanresult.pt_no = '" & PtNo & "' AND   nvl(scanresult.SCAN_CHECKED,'N') = 'Y'"

            sQry += "              UNION ALL"
            ' Surgery bookings are joined to IPADMISS with an outer join, so bookings without an
            ' admission still appear with OPIP set to OP.
            sQry += "    SELECT 'Surgery Schedule' MENUNAME,"
            sQry += "      THEATBOOK.DO_CODE DOCODE,"
            sQry += "      TO_CHAR(TB_SLNO) OPNKEY,"
            sQry += "      IPADMISS.IPD_DATE ADMITDATE,"
            sQry += "                  '' EDN_TYPE,"
            sQry += "                  '' DYNAMICPAGE,"
            sQry += "      THEATBOOK.TBC_MHCODE MHCODE,"
            sQry += "      NVL(IPADMISS.IPD_DISC,'') DISCHARGE,"
            sQry += "                  TBC_EMERGENCY EMERGENCY,"
            sQry += "                  'N' RestrictedDoc,"
            sQry += "      THEATBOOK.IP_NO SLNO,"
            sQry += "      THEATBOOK.BKD_DATE ENTDATE,"
            sQry += "                  'Surgery Schedule' PAGE,"
            sQry += "      decode(THEATBOOK.ip_no,null,'OP','IP') OPIP,"
            sQry += "      initcap(NVL(SALUTATION.SAC_ALIAS,'Dr')"
            sQry += "      ||'.'"
            sQry += "      ||DOCTOR.DOC_NAME) Doctor,"
            sQry += "      NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME"
            sQry += "    FROM THEATBOOK,"
            sQry += "      users,"
            sQry += "      DOCTOR,"
            sQry += "      SALUTATION,"
            sQry += "      IPADMISS"
            ' Only the primary booking row is shown, and a null primary flag counts as primary.
            ' Cancelled bookings are dropped; a null cancel flag counts as not cancelled.
            sQry += "    WHERE THEATBOOK.DO_CODE=doctor.do_code and nvl(TBC_PRIMARY,'Y')='Y' "
            sQry += "    AND ipadmiss.ip_no   (+)         =THEATBOOK.ip_no"
            sQry += "    AND DOCTOR.SA_CODE            =SALUTATION.SA_CODE"
            sQry += "    AND THEATBOOK.TBC_ARRIVEDBY(+)  =users.us_code"
            sQry += "    AND THEATBOOK.pt_no    ='" & PtNo & "' AND nvl(TB_CANCEL,'N')='N'"
            sQry += "  UNION ALL "
            ' Operation notes are dated by the operation start time. Like surgery bookings, they
            ' are marked OP when there is no IP number.
            sQry += "    SELECT 'Operation Note' MENUNAME,"
            sQry += "      OPERATIONNOTES.DO_CODE DOCODE,"
            sQry += "      TO_CHAR(OTNOTE_CODE) OPNKEY,"
            sQry += "      IPADMISS.IPD_DATE ADMITDATE,"
            sQry += "                  '' EDN_TYPE,"
            sQry += "                  '' DYNAMICPAGE,"
            sQry += "      OPERATIONNOTES.ONC_MHCODE MHCODE,"
            sQry += "      NVL(IPADMISS.IPD_DISC,'') DISCHARGE,"
            sQry += "                  '' EMERGENCY,"
            sQry += "                  'N' RestrictedDoc,"
            sQry += "      OPERATIONNOTES.IP_NO SLNO,"
            sQry += "      OPERATIONNOTES.OTSTARTTIME ENTDATE,"
            sQry += "                  'Operation Note' PAGE,"
            sQry += "      decode(OPERATIONNOTES.ip_no,null,'OP','IP') OPIP,"
            sQry += "      initcap(NVL(SALUTATION.SAC_ALIAS,'Dr')"
            sQry += "      ||'.'"
            sQry += "      ||DOCTOR.DOC_NAME) Doctor,"
            sQry += "      NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME"
            sQry += "    FROM " & Me.sClinicalUser & "OPERATIONNOTES,"
            sQry += "      users,"
            sQry += "      DOCTOR,"
            sQry += "      SALUTATION,"
            sQry += "      IPADMISS"
            sQry += "    WHERE OPERATIONNOTES.DO_CODE=doctor.do_code "
            sQry += "    AND ipadmiss.ip_no(+)= OPERATIONNOTES.ip_no"
            sQry += "    AND DOCTOR.SA_CODE =SALUTATION.SA_CODE"
            sQry += "    AND OPERATIONNOTES.US_CODE(+)  =users.us_code"
            sQry += "    AND OPERATIONNOTES.pt_no    ='" & PtNo & "'"
            sQry += " ) "
            ' In Oracle a descending sort puts nulls first by default, so entries with a null
            ' ENTDATE appear before the newest dated ones.
            sQry += " order by  entdate  desc"




            objCmd.CommandText = sQry
            ' Load reads the whole result set into the DataTable. The Using block closes the
            ' reader before the DataTable is returned.
            Using reader As OleDbDataReader = objCmd.ExecuteReader()
                dtTemp.Load(reader)
            End Using
            Return dtTemp

        Catch ex As Exception
            ' The log line records the class and method name, the exception message and the
            ' current request URL, so it also needs HttpContext.Current. Returning Nothing lets
            ' callers tell a failure from a patient with no records.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Command and connection are disposed on every path, including after the Return inside
            ' Try.
            objCmd.Dispose()
            objConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The only table prefix this lookup uses is none: it reads unprefixed tables and does not
    ''' touch the instance's clinical user.
    ''' </summary>
    Public Function getPatientInfoByMobileNumber(ByVal mobileNumber As String) As System.Data.DataTable
        Dim objAppSettings As New AppSettings()
        Dim objConn As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dtTemp As New DataTable
        Dim strQry As String = ""
        Try

            objConn.ConnectionString = objAppSettings.GetConnectionString

            objConn.Open()


            objCmd.Connection = objConn

            strQry += " select * from (SELECT  PTC_PTNAME,PTC_SEX,"
            strQry += "  PTC_MOBILE,PTC_LOPHONE,PT_NO,to_char(PTD_DOB,'dd-MM-yyyy') DOB,   "
            strQry += "  (PATIENT.PTC_LOADD1 ||  DECODE(PATIENT.PTC_LOADD2, NULL, '', ',' )   "
            strQry += "  || PATIENT.PTC_LOADD2 || DECODE(PATIENT.PTC_LOADD3, NULL, '', ',' )   "
            strQry += "  || PATIENT.PTC_LOADD3  || DECODE(PATIENT.PTC_LOADD4, NULL, '', ',' )   "
            strQry += "  || PATIENT.PTC_LOADD4  || DECODE(PATIENT.PTC_LOPIN, NULL, '', '-' )   "
            strQry += "  || PATIENT.PTC_LOPIN) as Address,    "
            ' Age is the first non-null of years, months and days, with a unit suffix. Example:
            ' years null and months 7 give "7 M"; all three null give an empty value.
            strQry += "  (  DECODE(PTN_YEARAGE, NULL,  DECODE(PTN_MONTHAGE, NULL,  "
            strQry += "  DECODE(PTN_DAYAGE, NULL, '', PTN_DAYAGE||' D' ), PTN_MONTHAGE||' M' ), PTN_YEARAGE||' Y' )   )  as  AGE,  "
            ' The outer WHERE deathCnt=0 leaves out any patient with a death register entry.
            strQry += " (select count(pt_no) from DEATHREGMAST where pt_no=patient.pt_no) deathCnt, "
            strQry += " (Select SAC_ALIAS from Salutation where SA_CODE = patient.SA_CODE) salutation "
            strQry += "   FROM patient "
            ' The number is trimmed and its quotes doubled before it goes into the literal, and it
            ' is matched against both the mobile and the landline column. In Oracle an empty
            ' string is null, so a blank number matches nothing and yields an empty table.
            strQry += " WHERE PTC_MOBILE='" & mobileNumber.Trim.Replace("'", "''") & "'  "
            strQry += " or PTC_LOPHONE='" & mobileNumber.Trim.Replace("'", "''") & "' ) where deathCnt=0 "
            objCmd.CommandText = strQry
            Using objrdr As OleDbDataReader = objCmd.ExecuteReader
                dtTemp.Load(objrdr)
            End Using
            ' The connection is closed here on success and disposed again in Finally on every
            ' path.
            objConn.Close()
            Return dtTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function
End Class
