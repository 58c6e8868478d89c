' Runs the inpatient discharge-summary search and a doctor lookup against Oracle over OleDb,
' returning a DataTable, or Nothing after logging a failure. Each method opens its own connection
' from AppSettings and disposes it in Finally. SearchDischargeSummary builds one SQL string from
' up to four SELECTs joined by UNION ALL: admissions, a recent-discharge branch, transferdoc rows
' and PATCROSSVISIT rows. Each SELECT is left-joined to the dischargesummary table under the
' sClinicalUser prefix. Values are bound to positional ? markers, so each AddWithValue must run in
' the same order as its marker is appended to the text.
#If Not COMNCTDEV Then
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class DischargeSummaryDAL
    ''' <summary>
    ''' Flags count as set only when they equal "Y" exactly. Admitpatonly is trimmed first, but
    ''' showTrnsDisSumList and showReferenceDisSumList are not. A Nothing PtNo, DoCode or MHCODE
    ''' makes Trim throw inside the Try, so the call logs the error and returns Nothing.
    ''' </summary>
    Public Function SearchDischargeSummary(ByVal PtNo As String, ByVal DoCode As String, ByVal AdmitFrom As Date, ByVal AdmitTo As Date, ByVal DischargeFrom As Date, ByVal DischargeTo As Date, Optional ByVal showReferenceDisSumList As String = "N", Optional ByVal showTrnsDisSumList As String = "N", Optional ByVal MHCODE As String = "", Optional ByVal ListCount As Integer = -1, Optional ByVal PageNumber As Integer = -1, Optional ByVal DisHour As Integer = 0, Optional ByVal Admitpatonly As String = "N") As DataTable
        Dim VFSAppSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            cn.ConnectionString = VFSAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' sClinicalUser is a class field, reassigned on every call. It is joined directly
            ' before "dischargesummary", so its value has to carry any schema separator itself, or
            ' be empty.
            sClinicalUser = VFSAppSettings.GetClinicalUser

            ' UNION ALL pairs columns by position, so every branch must list the same number of
            ' columns in this order. The date 01/01/8000 23:59:59 replaces missing discharge,
            ' transfer and birth dates so these columns never come back null.
            sql = " SELECT IPADMISS.IPD_DATE,IPADMISS.ip_no,INITCAP(DOCTOR.Doc_Name) Doc_Name,IPADMISS.DO_CODE,SPECIALITY.DP_CODE,decode(IPADMISS.ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex ,nvl(IPADMISS.ptn_yearage,0) ptn_yearage,nvl(IPADMISS.ptn_monthage,0) ptn_monthage ,nvl(IPADMISS.ptn_dayage,0) ptn_dayage ,"
            sql &= " BED.bdc_no,NURSTATION.nsc_alias ,IPADMISS.IPC_STATUS,NVL (IPADMISS.IPD_DISC, to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss'))  IPD_DISC,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss') trd_date,'' CV_SLNO,'' cvc_close,'' tr_slno, NURSTATION.NSC_DESC Nsc_Desc,INITCAP(Patient.Ptc_ptname) Ptc_ptname,IPADMISS.PT_No ptno,nvl(Patient.PTD_DOB,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) PTD_DOB,Patient.PTC_MOBILE, "
            ' Disprepaid is 'Y' only when an outer-joined summary row exists with a nonzero
            ' DS_SLNO. A missing summary gives a null DS_SLNO, which becomes 0 and then 'N'.
            sql &= "Patient.PTC_PATIENTIMAGENAME PatientPhoto,decode(nvl(IPADMISS.IPC_STATUS,'N'),'N','Admitted','Discharged') Patstatus,decode(nvl(Ds_Slno,0),0,'N','Y') Disprepaid ,Dissum.DS_SLNO,INITCAP (salutation.sac_alias) sac_alias,"
            ' Sc_Status ranks the codes: 'I' when Ins_Slno is set, otherwise 'S' when Sc_Code is
            ' set, otherwise 'N'.
            sql &= " Case When Nvl(Ipadmiss.Ins_Slno,'N') <> 'N' Then 'I' Else Case When Nvl(Ipadmiss.Sc_Code,'N') <> 'N' Then 'S' Else 'N' End End Sc_Status,Nvl(Ipadmiss.Cu_Code,'N') Cu_Code "
            ' Uses comma joins with the WHERE clause. A (+) marks the optional side of an Oracle
            ' outer join, so rows from the other table are kept even without a match.
            sql &= " FROM IPADMISS,DOCTOR,SPECIALITY,BED,NURSTATION,salutation,Patient," & sClinicalUser & "dischargesummary Dissum WHERE "
            sql &= " IPADMISS.DO_CODE=DOCTOR.DO_CODE  AND  DOCTOR.SP_CODE=SPECIALITY.SP_CODE  and "
            sql &= " IPADMISS.Pt_no=Patient.Pt_no and  "
            sql &= " IPADMISS.bd_code=BED.bd_code and  BED.ns_code=NURSTATION.ns_code AND ipadmiss.sa_code = salutation.sa_code(+) "

            If Not PtNo.Trim() = "" Then
                ' The single marker inside IN binds the whole PtNo as one value. A string such as
                ' "A,B" is therefore compared as that literal text, not as two patient numbers.
                sql &= "  AND  IPADMISS.PT_NO in (?) "
                cmd.Parameters.AddWithValue("PtNo", PtNo)
            End If

            If Not DoCode.Trim() = "" Then
                sql &= " and IPADMISS.DO_CODE=?"
                cmd.Parameters.AddWithValue("DoCode", DoCode)
            End If
            '06.04    
            If Not MHCODE.Trim() = "" Then
                sql &= " and IPADMISS.IPC_MHCODE=?"
                cmd.Parameters.AddWithValue("MHCODE", MHCODE)
            Else
                ' With no MHCODE given, the hospital code is taken from the session. Appending ""
                ' turns a missing session value into an empty string before binding.
                sql &= " and IPADMISS.IPC_MHCODE=?"
                cmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode") & "")
            End If
            ' Outer-joining on both ip_no and DO_CODE links a summary only when it belongs to the
            ' admitting doctor. Admissions with no summary still appear, with Disprepaid 'N'.
            sql &= " And IPADMISS.ip_no=Dissum.ip_no(+) "
            sql &= " AND IPADMISS.DO_CODE = Dissum.do_code(+) "
            sql &= " And NVL(IPADMISS.IPC_PTFLAG,'N') = 'N' "
            ' Because of the (+), these conditions become part of the outer join, not a filter on
            ' the result. The admission row is kept, but it is matched only to a summary whose
            ' tr_slno and cv_slno are both null.
            sql &= " and tr_slno(+) is null "
            sql &= " and cv_slno(+) is null "

            ' A Date passed as Nothing equals Date.MinValue, so a default AdmitFrom skips the
            ' admission-date filter altogether. AdmitTo is read only when AdmitFrom is set.
            If Not AdmitFrom = Nothing Then
                ' Dates are written with the invariant culture and padded to whole days. A From
                ' and To on the same day cover 00:00:00 through 23:59:59 of that day, both ends
                ' included.
                sql &= "  and IPADMISS.ipd_date  between to_date('" & AdmitFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  and  to_date('" & AdmitTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            End If
            '06.04
            If Not DischargeFrom = Nothing Then
                sql &= " and IPADMISS.ipd_disc between to_date('" & DischargeFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  and  to_date('" & DischargeTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' Each SELECT of the union adds this condition for itself.
            If Admitpatonly.Trim() = "Y" Then
                ' Keeps only rows whose IPC_STATUS is null or 'N', which the SELECT lists show as
                ' 'Admitted'.
                sql &= " AND nvl(ipadmiss.ipc_status,'N')='N'"
            End If

            ' A nonzero DisHour limits the first SELECT to recent discharges, then appends a
            ' second SELECT that repeats the same joins for patients who are still admitted.
            If DisHour <> 0 Then
                ' The cutoff is the current time minus DisHour hours, written on a 12-hour clock
                ' with AM/PM, which the 'hh:mi:ss am' mask reads back. For example, DisHour 6 at
                ' 3:00:00 PM gives a cutoff of 9:00:00 AM the same day.
                sql &= "       AND IPADMISS.ipd_disc >= TO_DATE ('" & DateTime.Now.AddHours(-DisHour).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
                sql &= " UNION ALL "
                sql &= " SELECT IPADMISS.IPD_DATE,IPADMISS.ip_no,INITCAP(DOCTOR.Doc_Name) Doc_Name,IPADMISS.DO_CODE,SPECIALITY.DP_CODE,decode(IPADMISS.ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex ,nvl(IPADMISS.ptn_yearage,0) ptn_yearage,nvl(IPADMISS.ptn_monthage,0) ptn_monthage ,nvl(IPADMISS.ptn_dayage,0) ptn_dayage ,"
                sql &= " BED.bdc_no,NURSTATION.nsc_alias ,IPADMISS.IPC_STATUS,NVL (IPADMISS.IPD_DISC, to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss'))  IPD_DISC,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss') trd_date,'' CV_SLNO,'' cvc_close,'' tr_slno, NURSTATION.NSC_DESC Nsc_Desc,INITCAP(Patient.Ptc_ptname) Ptc_ptname,IPADMISS.PT_No ptno,nvl(Patient.PTD_DOB,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) PTD_DOB,Patient.PTC_MOBILE, "
                sql &= "Patient.PTC_PATIENTIMAGENAME PatientPhoto,decode(nvl(IPADMISS.IPC_STATUS,'N'),'N','Admitted','Discharged') Patstatus,decode(nvl(Ds_Slno,0),0,'N','Y') Disprepaid ,Dissum.DS_SLNO,INITCAP (salutation.sac_alias) sac_alias,"
                sql &= " Case When Nvl(Ipadmiss.Ins_Slno,'N') <> 'N' Then 'I' Else Case When Nvl(Ipadmiss.Sc_Code,'N') <> 'N' Then 'S' Else 'N' End End Sc_Status,Nvl(Ipadmiss.Cu_Code,'N') Cu_Code "
                sql &= " FROM IPADMISS,DOCTOR,SPECIALITY,BED,NURSTATION,salutation,Patient," & sClinicalUser & "dischargesummary Dissum WHERE "
                sql &= " IPADMISS.DO_CODE=DOCTOR.DO_CODE  AND  DOCTOR.SP_CODE=SPECIALITY.SP_CODE  and "
                sql &= " IPADMISS.Pt_no=Patient.Pt_no and  "
                sql &= " IPADMISS.bd_code=BED.bd_code and  BED.ns_code=NURSTATION.ns_code AND ipadmiss.sa_code = salutation.sa_code(+) "

                ' The markers appear again in this second SELECT's text, so their values must be
                ' added again here, in the same order as above.
                If Not PtNo.Trim() = "" Then
                    sql &= "  AND  IPADMISS.PT_NO in (?) "
                    cmd.Parameters.AddWithValue("PtNo", PtNo)
                End If

                If Not DoCode.Trim() = "" Then
                    sql &= " and IPADMISS.DO_CODE=?"
                    cmd.Parameters.AddWithValue("DoCode", DoCode)
                End If
                '06.04    
                If Not MHCODE.Trim() = "" Then
                    sql &= " and IPADMISS.IPC_MHCODE=?"
                    cmd.Parameters.AddWithValue("MHCODE", MHCODE)
                Else
                    sql &= " and IPADMISS.IPC_MHCODE=?"
                    cmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode") & "")
                End If
                sql &= " And IPADMISS.ip_no=Dissum.ip_no(+) "
                sql &= " AND IPADMISS.DO_CODE = Dissum.do_code(+) "
                sql &= " And NVL(IPADMISS.IPC_PTFLAG,'N') = 'N' "
                sql &= " and tr_slno(+) is null "
                sql &= " and cv_slno(+) is null "
                ' This branch takes only still-admitted rows and receives none of the
                ' admission-date or discharge-date filters. Matching patients therefore appear
                ' whatever their dates are.
                sql &= " AND nvl(ipadmiss.ipc_status,'N')='N'"
            End If

            'Admitted Transferd patients
            If showTrnsDisSumList = "Y" Then
                sql &= " UNION ALL "
                ' Each transfer row shows the transferdoc doctor (tr_crdocode) in place of the
                ' admitting doctor. trd_date comes from the transfer, and Patstatus reads
                ' 'Transferred' once trd_date is set.
                sql &= " SELECT IPADMISS.IPD_DATE,transferdoc.ip_no,INITCAP(DOCTOR.Doc_Name) Doc_Name,transferdoc.tr_crdocode,SPECIALITY.DP_CODE,decode(IPADMISS.ptc_sex,'M','Male','F','Female') ptc_sex ,IPADMISS.ptn_yearage,IPADMISS.ptn_monthage,IPADMISS.ptn_dayage,BED.bdc_no,NURSTATION.nsc_alias , IPADMISS.IPC_STATUS,NVL (IPADMISS.IPD_DISC, to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss'))  IPD_DISC, nvl(trd_date,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) trd_date,'' CV_SLNO,'' cvc_close,transferdoc.tr_slno tr_slno, NURSTATION.NSC_DESC Nsc_Desc,INITCAP(Patient.Ptc_ptname) Ptc_ptname,IPADMISS.PT_No ptno,nvl(Patient.PTD_DOB,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) PTD_DOB,Patient.PTC_MOBILE,  " & _
                " Patient.PTC_PATIENTIMAGENAME PatientPhoto,decode(trd_date,NULL,'Admitted','Transferred') Patstatus,decode(nvl(Ds_Slno,0),0,'N','Y') Disprepaid ,Dissum.DS_SLNO,INITCAP (salutation.sac_alias) sac_alias, " & _
                " Case When Nvl(Ipadmiss.Ins_Slno,'N') <> 'N' Then 'I' Else Case When Nvl(Ipadmiss.Sc_Code,'N') <> 'N' Then 'S' Else 'N' End End Sc_Status,Nvl(Ipadmiss.Cu_Code,'N') Cu_Code " & _
                "  FROM IPADMISS,DOCTOR,SPECIALITY,BED,NURSTATION,transferdoc,Patient,salutation," & sClinicalUser & "dischargesummary Dissum WHERE " & _
                " transferdoc.tr_crdocode=DOCTOR.DO_CODE  AND  DOCTOR.SP_CODE=SPECIALITY.SP_CODE  and " & _
                " IPADMISS.bd_code=BED.bd_code and  BED.ns_code=NURSTATION.ns_code and ipadmiss.ip_no = transferdoc.ip_no AND ipadmiss.sa_code = salutation.sa_code(+)  "

                sql &= " AND IPADMISS.Pt_no=Patient.Pt_no  "
                sql &= " And NVL(IPADMISS.IPC_PTFLAG,'N') = 'N' "

                If Not PtNo.Trim() = "" Then
                    sql &= "  AND  IPADMISS.PT_NO in (?) "
                    cmd.Parameters.AddWithValue("PtNo", PtNo)
                End If

                If Not DoCode.Trim() = "" Then
                    ' Here DoCode is matched against the doctor on the transfer, not the admitting
                    ' doctor.
                    sql &= " and transferdoc.tr_crdocode=?"
                    cmd.Parameters.AddWithValue("DoCode", DoCode)
                End If
                '06.04    
                If Not MHCODE.Trim() = "" Then
                    ' In this branch the hospital filter applies to transferdoc.MH_CODE, not to
                    ' the admission's IPC_MHCODE.
                    sql &= " and transferdoc.MH_CODE=?"
                    cmd.Parameters.AddWithValue("MHCODE", MHCODE)
                Else
                    sql &= " and transferdoc.MH_CODE=?"
                    cmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode") & "")
                End If
                ' A summary is linked through the transfer serial number, so each transfer can
                ' match its own summary.
                sql &= " AND transferdoc.tr_slno       =Dissum.tr_slno(+)"
                ' Without a (+) this is a plain filter on the joined row. Rows with no matching
                ' summary pass it, because their joined columns are null.
                sql &= " and cv_slno is null "
                If Admitpatonly.Trim() = "Y" Then
                    sql &= " AND nvl(ipadmiss.ipc_status,'N')='N'"
                End If

                If Not AdmitFrom = Nothing Then
                    sql &= "  and IPADMISS.ipd_date  between to_date('" & AdmitFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  and  to_date('" & AdmitTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
                End If
                '06.04
                If Not DischargeFrom = Nothing Then
                    sql &= " and IPADMISS.ipd_disc between to_date('" & DischargeFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  and  to_date('" & DischargeTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
            End If

            'Cross Visit
            If showReferenceDisSumList = "Y" Then
                sql &= " UNION ALL "
                ' Cross-visit rows take the doctor and serial number from PATCROSSVISIT. trd_date
                ' holds CV_DAte, and Patstatus reads 'Closed' when cvc_close is set to anything
                ' but 'N'.
                sql &= "SELECT IPADMISS.IPD_DATE,PATCROSSVISIT.ip_no,INITCAP(DOCTOR.Doc_Name) Doc_Name,PATCROSSVISIT.DO_CODE,SPECIALITY.DP_CODE,decode(IPADMISS.ptc_sex,'M','Male','F','Female') ptc_sex ,IPADMISS.ptn_yearage,IPADMISS.ptn_monthage,IPADMISS.ptn_dayage,BED.bdc_no,NURSTATION.nsc_alias , IPADMISS.IPC_STATUS,NVL (IPADMISS.IPD_DISC, to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss'))  IPD_DISC, nvl(CV_DAte,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) trd_date , PATCROSSVISIT.CV_SLNO,cvc_close,'' tr_slno, NURSTATION.NSC_DESC Nsc_Desc,INITCAP(Patient.Ptc_ptname) Ptc_ptname,IPADMISS.PT_No ptno,nvl(Patient.PTD_DOB,to_date('01/01/8000 23:59:59','dd/MM/yyyy hh24:mi:ss')) PTD_DOB,Patient.PTC_MOBILE,  "
                sql &= " Patient.PTC_PATIENTIMAGENAME PatientPhoto,decode(nvl(cvc_close,'N'),'N','Admitted','Closed') Patstatus,decode(nvl(Ds_Slno,0),0,'N','Y') Disprepaid ,Dissum.DS_SLNO,INITCAP (salutation.sac_alias) sac_alias, "
                sql &= "Case When Nvl(Ipadmiss.Ins_Slno,'N') <> 'N' Then 'I' Else Case When Nvl(Ipadmiss.Sc_Code,'N') <> 'N' Then 'S' Else 'N' End End Sc_Status,Nvl(Ipadmiss.Cu_Code,'N') Cu_Code  "
                sql &= " From IPADMISS, PATCROSSVISIT, Salutation,bed,DOCTOR,SPECIALITY,NURSTATION,Patient," & sClinicalUser & "dischargesummary Dissum "
                sql &= "  WHERE IPADMISS.IP_NO=PATCROSSVISIT.IP_NO AND "
                sql &= " IPADMISS.SA_CODE=SALUTATION.SA_CODE(+) AND "
                sql &= " IPADMISS.Pt_no=Patient.Pt_no AND "
                sql &= "  NVL(IPADMISS.IPC_PTFLAG,'N') = 'N' AND"
                sql &= " ipadmiss.bd_code=bed.bd_code and  BED.ns_code=NURSTATION.ns_code"
                ' A null CV_STATUS counts as 'P', so only rows explicitly marked 'C' are dropped.
                ' cvc_IPOP='I' limits the branch to inpatient cross visits.
                sql &= " AND  nvl(PATCROSSVISIT.CV_STATUS,'P')!='C' "
                sql &= " and cvc_IPOP='I' "

                If Not PtNo.Trim() = "" Then
                    sql &= "  AND  IPADMISS.PT_NO in (?) "
                    cmd.Parameters.AddWithValue("PtNo", PtNo)
                End If
                ' These join conditions add no marker, so placing them after the PtNo marker
                ' leaves the parameter order unchanged.
                sql &= " and PATCROSSVISIT.DO_CODE=DOCTOR.DO_CODE  AND  DOCTOR.SP_CODE=SPECIALITY.SP_CODE  "

                If Not DoCode.Trim() = "" Then
                    sql &= " and PATCROSSVISIT.DO_CODE=?"
                    cmd.Parameters.AddWithValue("DoCode", DoCode)
                End If
                '06.04    
                If Not MHCODE.Trim() = "" Then
                    ' This branch compares the hospital code with the cross visit's own
                    ' CVC_MHCODE.
                    sql &= " and PATCROSSVISIT.CVC_MHCODE=?"
                    cmd.Parameters.AddWithValue("MHCODE", MHCODE)
                Else
                    sql &= " and PATCROSSVISIT.CVC_MHCODE=?"
                    cmd.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode") & "")
                End If
                ' A summary is linked through the cross-visit serial number. The tr_slno check
                ' below is a plain filter, not part of the join.
                sql &= " AND PATCROSSVISIT.CV_SLNO=Dissum.CV_SLNO(+) "
                sql &= " and tr_slno is null "
                If Admitpatonly.Trim() = "Y" Then
                    sql &= " AND nvl(ipadmiss.ipc_status,'N')='N'"
                End If

                If Not AdmitFrom = Nothing Then
                    sql &= "  and IPADMISS.ipd_date  between to_date('" & AdmitFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  and  to_date('" & AdmitTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
                End If
                '06.04
                If Not DischargeFrom = Nothing Then
                    sql &= " and IPADMISS.ipd_disc between to_date('" & DischargeFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  and  to_date('" & DischargeTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
            End If

            ' The ORDER BY sorts the whole union: newest admissions first, then the latest
            ' trd_date. Within one admission date, a row holding the 8000 placeholder sorts ahead
            ' of rows with real transfer or cross-visit dates.
            sql &= " ORDER BY IPD_DATE DESC,trd_date desc"

            cmd.CommandText = sql
            ' Load reads every row into the DataTable before the Using block disposes the reader.
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt

        Catch ex As Exception
            ' The log entry records the class, the method, the message and the current request
            ' URL. This needs HttpContext.Current, as the session lookups above do.
            VFSAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing instead of an empty table on any failure, so they must check for
            ' it before use.
            Return Nothing
        Finally
            ' Finally runs after both Return statements, so the command and connection are
            ' disposed on success and on failure.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active doctors for one hospital code, sorted by name, or Nothing after logging a
    ''' failure. The rows depend only on mhCode.
    ''' </summary>
    Public Function GetDoctor(ByVal ip_no As String, Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal mhCode As String = "") As DataTable
        Dim VFSAppSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            cn.ConnectionString = VFSAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            sClinicalUser = VFSAppSettings.GetClinicalUser
            sql &= "  SELECT DOCTOR.DO_CODE, DOCTOR.DOC_NAME, DOCTOR.DOC_QUAL "
            sql &= "  FROM DOCTOR,doctor_multi  WHERE "
            ' A doctor is listed only when both the DOCTOR row and its doctor_multi row for this
            ' hospital have doc_status 'Y'. Appending "" binds a Nothing mhCode as an empty
            ' string.
            sql &= " Doctor.do_code = doctor_multi.do_code and DOCTOR.doc_status = 'Y'and doctor_multi.doc_status='Y' and doctor_multi.mh_code=?"
            cmd.Parameters.AddWithValue("mhCode", mhCode & "")

            sql &= " ORDER BY DOCTOR.DOC_NAME "
            cmd.CommandText = sql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ' The connection is closed here before returning, and Finally still disposes it.
            cn.Close()
            Return dt
        Catch ex As Exception
            VFSAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
#End If
