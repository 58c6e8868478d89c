' Fetches inpatient discharge bills with their patient, doctor, insurance, policy, coding-status
' and review/audit details, and returns them as one DataTable for a date range and optional
' filters. The single method builds an Oracle-style UNION ALL query as text on an OleDb command,
' adding a positional parameter each time it appends a "?" filter. The query has four sub-selects
' when the "Multi" app setting and the "CentralHospital" session value are both "Y", and two
' otherwise. In each case the sub-selects cover main bills and co-pay split ("top-up") bills. The
' hospital code is read from session state and written into the SQL text, so an HTTP context with
' a session is required.
Imports System
Imports System.Data
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web
Imports System.Globalization

Partial Public Class DiagnoLinkDAL


    ''' <summary>
    ''' Each optional string filter means "no filter" when empty, and Length is called on TPScheme,
    ''' Insurance, spe and doc, so callers should pass empty strings rather than Nothing. FromDate
    ''' and ToDate filter on the bill date only when neither is DateTime.MinValue. DataType accepts
    ''' "Pending" or "Marked", and excludezeroclaim accepts "Y". On success the result is a filled
    ''' DataTable, possibly with no rows; on any exception the error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function GetIPBills(ByVal FromDate As DateTime, ByVal ToDate As DateTime, Optional ByVal TPScheme As String = "", Optional ByVal Insurance As String = "", Optional ByVal DataType As String = "",
                             Optional ByVal tpain As String = "", Optional ByVal billno As String = "", Optional ByVal patientno As String = "", Optional ByVal excludezeroclaim As String = "", Optional ByVal spe As String = "", Optional ByVal doc As String = "") As System.Data.DataTable


        ' AppSettings here is the project's own helper, which supplies the connection string and
        ' the error log writer used in the Catch block.
        Dim config As New AppSettings
        Dim dTable As New DataTable
        ' OleDb binds parameters by position, not by name, so every AddWithValue below must run in
        ' the same order as its "?" appears in the final SQL text.
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim sSQLstring As String = ""

        Try
            ' The connection is opened before the query is built, so a bad connection string fails
            ' straight into the Catch block and no SQL is ever composed.
            cn.ConnectionString = config.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            ' Session values come back as Object, and the comparison with "Y" below is late-bound;
            ' a missing session entry does not select the multi-hospital branch.
            Dim CentH As Object = HttpContext.Current.Session("CentralHospital")
            ' A missing "Multi" key is treated as "N", so only an explicit "Y" in configuration
            ' can enable the four-part query.
            Dim MultiChk As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(MultiChk) = True Then
                MultiChk = "N"
            End If
            ' The multi-hospital branch splits bills by whether the insurance row has a TPA code,
            ' and it restricts the policy master to the session hospital. The other branch uses
            ' outer joins to both policy keys and does not split by TPA.
            If MultiChk = "Y" And CentH = "Y" Then
                ' The first sub-select covers main bills whose insurance row carries a TPA code,
                ' with the TPA name and code taken from TPAMASTER.
                sSQLstring = " select  i.pt_no , "
                ' This step adds a trailing period to the salutation alias unless it already ends
                ' with one, so "Mr" becomes "Mr." and "Dr." stays "Dr.".
                sSQLstring &= " decode( substr(s.sac_alias,length(s.sac_alias),1),'.',s.sac_alias,s.sac_Alias||'.') Sal, "
                ' DECODE sends every value other than 'F', null included, to 'Male'.
                sSQLstring &= " initcap(i.ptc_ptname)ptc_ptname,decode(i.ptc_sex,'F','Female','Male') gender, "
                sSQLstring &= " i.ptn_yearage,i.ptn_monthage,i.ptn_dayage,i.ptc_mobile,TO_CHAR(i.ipd_date,'dd/mm/yyyy hh:mi:ss AM') admitdate,TO_CHAR(i.ipd_disc,'dd/mm/yyyy hh:mi:ss AM') DisDate,i.do_code, "
                sSQLstring &= " i.ip_no,i.ins_slno,initcap(Doc_Name)Doc_Name,ICD_MARKED,ICDCODES,p.Ins_Policyno,p.Inc_Memberid Cardno, "
                sSQLstring &= " d.Dmc_Insclaim ClaimNo,i.Ipc_Inspprovalcode ApprovalCode,d.DMC_SLNO moduleNo,PATIENT.PTC_PATIENTIMAGENAME PatientPhoto,NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc,NVL(TPAMASTER.TPA_NAME,'') TPADesc,nvl(TPAMASTER.TP_CODE,'')TP_CODE,nvl(INSURANCEMASTER.IN_CODE,'')IN_CODE, "
                sSQLstring &= " NVL(POLICYMASTER.POC_NAME,'') Policyname,NVL(Insurancemaster.INC_PAYERID,'') PayerID,NVL(Insurancemaster.INC_RECEIVERID,'') ReceiverID, "
                sSQLstring &= " DMD_FIRSTREVIEWDT FIRSTREVIEWDT,DMD_SECREVIEWDT SECREVIEWDT,NVL(DMC_AUDIT,'N') AUDITS, DMD_AUDITDT AUDITDT,DMC_FIRSTREVIEWUSCODE FIRSTREVIEWUSCODE,DMC_SECREVIEWUSCODE SECREVIEWUSCODE,DMC_AUDITUSCODE AUDITUSCODE, "
                sSQLstring &= " DMD_TPUPFIRSTREVDT TPUPFIRSTREVIEWDT,DMD_TPUPSECREVDT TPUPSECREVIEWDT,NVL(DMC_TPUPAUDIT,'N') TPUPAUDITS, DMD_TPUPAUDITDT TPUPAUDITDT,DMC_TPUPFIRSTREVUSCODE TPUPFIRSTREVIEWUSCODE,DMC_TPUPSECREVUSCODE TPUPSECREVIEWUSCODE,DMC_TPUPAUDITUSCODE TPUPAUDITUSCODE, "
                ' Each reviewer name is a scalar subquery on Users, so a bill with no reviewer
                ' code, or a code with no Users row, still appears, with a null name.
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_FIRSTREVIEWUSCODE) FIRSTREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_SECREVIEWUSCODE) SECREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_TPUPFIRSTREVUSCODE) TPUPFIRSTREVIEWUSER, "
                ' TOPUPBILL is 'N' in the main-bill sub-selects and 'Y' in the co-pay split
                ' sub-selects, which lets callers tell the two row kinds apart after the UNION
                ' ALL.
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_TPUPSECREVUSCODE) TPUPSECREVIEWUSER,initcap(ptc_pttype)ptype,'N' TOPUPBILL,dm_no "
                sSQLstring &= " ,nvl(DMC_CLAIM,'N') status "
                ' The joins use comma syntax with conditions in WHERE, and outer joins are marked
                ' with Oracle's (+) on the optional side.
                sSQLstring &= " from ipadmiss i, disbillmast d, salutation s,doctor,DiagnoLinkStatus,patinsurance p,PATIENT,Insurancemaster,TPAMASTER,POLICYMASTER,speciality  "
                sSQLstring &= " Where i.ip_no = d.ip_no "
                sSQLstring &= " AND i.PT_NO = PATIENT.PT_NO AND speciality.sp_code = doctor.sp_code "
                sSQLstring &= " AND d.DMC_CANCEL IS NULL "
                sSQLstring &= " AND s.sa_code=i.sa_code "
                sSQLstring &= " AND i.DO_CODE=doctor.DO_CODE "
                ' The (+) keeps admissions with no matching insurance row at this join, but later
                ' conditions on p without (+) can still remove them.
                sSQLstring &= " and i.INS_SLNO=p.ins_slno(+) "
                sSQLstring &= " AND D.IP_NO =DiagnoLinkStatus.ip_No(+) "
                ' NVL treats an admission with a null hospital code as belonging to the session
                ' hospital, so such rows pass alongside rows whose code matches exactly.
                sSQLstring &= " AND NVL(i.IPC_MHCODE,'" & HttpContext.Current.Session("HoCode") & "') = '" & HttpContext.Current.Session("hoCode") & "' "
                sSQLstring &= " AND p.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                sSQLstring &= " AND p.TP_CODE = TPAMASTER.TP_CODE(+) "
                sSQLstring &= " AND p.PO_CODE = POLICYMASTER.PO_CODE(+) "
                ' This condition has no (+), so in this sub-select only insurance rows whose TPA
                ' code equals the policy's TPA code survive. Together with the mh_code test below,
                ' rows without a matching policy for this hospital are dropped.
                sSQLstring &= " AND p.TP_CODE = POLICYMASTER.TP_CODE "
                sSQLstring &= "  and  NVL(d.MH_CODE,'" & HttpContext.Current.Session("HoCode") & "')='" & HttpContext.Current.Session("HoCode") & "'"
                sSQLstring &= " AND POLICYMASTER.mh_code='" & HttpContext.Current.Session("HoCode") & "' "
                ' Bill and patient filters are repeated in every sub-select, so each one adds one
                ' parameter per sub-select. For example, with billno and doc set in this branch,
                ' eight parameters are bound in the order billno, doc, billno, doc, billno, doc,
                ' billno, doc.
                If billno <> "" Then
                    sSQLstring &= " AND d.dm_no=? "
                    cmd.Parameters.AddWithValue("?", billno)
                End If
                If patientno <> "" Then
                    sSQLstring &= " AND i.pt_no=? "
                    cmd.Parameters.AddWithValue("?", patientno)
                End If
                ' Both bounds must be set for the range to apply, because setting only one adds no
                ' date filter at all. The time part of the arguments is discarded by the format: a
                ' FromDate at 14:30 still starts at 00:00:00, and ToDate is widened to 23:59:59 so
                ' bills from any time on its day are included.
                If FromDate <> DateTime.MinValue And ToDate <> DateTime.MinValue Then
                    sSQLstring &= " AND d.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                    sSQLstring &= " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                End If
                ' For main bills, "exclude zero claim" means a positive DMN_CREDIT; the co-pay
                ' sub-selects test DMN_COPAYDED_CREDIT instead.
                If excludezeroclaim = "Y" Then
                    sSQLstring &= " and d.DMN_CREDIT > 0 "
                End If
                ' The match is case-sensitive: "Pending" keeps uncoded rows, "Marked" keeps rows
                ' flagged 'Y', and any other value, including empty, applies no coding filter.
                If DataType = "Pending" Then
                    sSQLstring &= " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    sSQLstring &= " AND ICD_MARKED = 'Y' "
                Else
                    sSQLstring &= ""
                End If
                ' The TPA scheme filter is applied only to the sub-selects that join TPAMASTER;
                ' the non-TPA sub-selects ignore it and apply the Insurance filter instead.
                If TPScheme.Length > 0 Then
                    sSQLstring &= " AND p.TP_CODE = ? "
                    cmd.Parameters.AddWithValue("?", TPScheme)
                End If
                If spe.Length > 0 Then
                    sSQLstring &= " AND speciality.sp_code = ? "
                    cmd.Parameters.AddWithValue("?", spe)
                End If
                If doc.Length > 0 Then
                    sSQLstring &= " AND doctor.DO_CODE = ?  "
                    cmd.Parameters.AddWithValue("?", doc)
                End If

                ' UNION ALL keeps duplicates and requires every sub-select to return the same
                ' number of columns in the same order, so any column added to one sub-select must
                ' be added to all four.
                sSQLstring &= " Union All "
                sSQLstring &= " select  i.pt_no , "
                sSQLstring &= " decode( substr(s.sac_alias,length(s.sac_alias),1),'.',s.sac_alias,s.sac_Alias||'.') Sal, "
                sSQLstring &= " initcap(i.ptc_ptname)ptc_ptname,decode(i.ptc_sex,'F','Female','Male') gender, "
                sSQLstring &= " i.ptn_yearage,i.ptn_monthage,i.ptn_dayage,i.ptc_mobile,TO_CHAR(i.ipd_date,'dd/mm/yyyy hh:mi:ss AM') admitdate,TO_CHAR(i.ipd_disc,'dd/mm/yyyy hh:mi:ss AM') DisDate,i.do_code, "
                sSQLstring &= " i.ip_no,i.ins_slno,initcap(Doc_Name)Doc_Name,ICD_MARKED,ICDCODES,p.Ins_Policyno,p.Inc_Memberid Cardno, "
                ' With no TPAMASTER in this sub-select, TPADesc and TP_CODE are empty literals,
                ' which keeps the column list aligned with the TPA sub-selects.
                sSQLstring &= " d.Dmc_Insclaim ClaimNo,i.Ipc_Inspprovalcode ApprovalCode,d.DMC_SLNO moduleNo,PATIENT.PTC_PATIENTIMAGENAME PatientPhoto,NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc,'' TPADesc,'' TP_CODE,nvl(INSURANCEMASTER.IN_CODE,'')IN_CODE, "
                sSQLstring &= " NVL(POLICYMASTER.POC_NAME,'') Policyname,NVL(Insurancemaster.INC_PAYERID,'') PayerID,NVL(Insurancemaster.INC_RECEIVERID,'') ReceiverID, "
                sSQLstring &= " DMD_FIRSTREVIEWDT FIRSTREVIEWDT,DMD_SECREVIEWDT SECREVIEWDT,NVL(DMC_AUDIT,'N') AUDITS, DMD_AUDITDT AUDITDT,DMC_FIRSTREVIEWUSCODE FIRSTREVIEWUSCODE,DMC_SECREVIEWUSCODE SECREVIEWUSCODE,DMC_AUDITUSCODE AUDITUSCODE, "
                sSQLstring &= " DMD_TPUPFIRSTREVDT TPUPFIRSTREVIEWDT,DMD_TPUPSECREVDT TPUPSECREVIEWDT,NVL(DMC_TPUPAUDIT,'N') TPUPAUDITS, DMD_TPUPAUDITDT TPUPAUDITDT,DMC_TPUPFIRSTREVUSCODE TPUPFIRSTREVIEWUSCODE,DMC_TPUPSECREVUSCODE TPUPSECREVIEWUSCODE,DMC_TPUPAUDITUSCODE TPUPAUDITUSCODE, "
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_FIRSTREVIEWUSCODE) FIRSTREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_SECREVIEWUSCODE) SECREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_TPUPFIRSTREVUSCODE) TPUPFIRSTREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_TPUPSECREVUSCODE) TPUPSECREVIEWUSER,initcap(ptc_pttype)ptype,'N' TOPUPBILL,dm_no "
                sSQLstring &= " ,nvl(DMC_CLAIM,'N') status "
                ' TPAMASTER is left out because this sub-select keeps only insurance rows with no
                ' TPA code.
                sSQLstring &= " from ipadmiss i, disbillmast d, salutation s,doctor,DiagnoLinkStatus,patinsurance p,PATIENT,Insurancemaster,POLICYMASTER,speciality "
                sSQLstring &= " Where i.ip_no = d.ip_no "
                sSQLstring &= " AND i.PT_NO = PATIENT.PT_NO AND speciality.sp_code = doctor.sp_code "
                sSQLstring &= " AND d.DMC_CANCEL IS NULL "
                sSQLstring &= " AND s.sa_code=i.sa_code "
                sSQLstring &= " AND i.DO_CODE=doctor.DO_CODE "
                sSQLstring &= " and i.INS_SLNO=p.ins_slno(+) "
                sSQLstring &= " AND D.IP_NO =DiagnoLinkStatus.ip_No(+) "
                sSQLstring &= " AND NVL(i.IPC_MHCODE,'" & HttpContext.Current.Session("HoCode") & "') = '" & HttpContext.Current.Session("hoCode") & "' "
                sSQLstring &= " AND p.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                sSQLstring &= " AND p.PO_CODE = POLICYMASTER.PO_CODE(+) "
                ' Here the policy is matched on the insurer code, not the TPA code, and the next
                ' line limits the sub-select to insurance rows without a TPA. These rows therefore
                ' never overlap the first sub-select's rows.
                sSQLstring &= " AND p.IN_CODE = POLICYMASTER.IN_CODE "
                sSQLstring &= " AND p.TP_CODE is null "
                sSQLstring &= "  and  NVL(d.MH_CODE,'" & HttpContext.Current.Session("HoCode") & "')='" & HttpContext.Current.Session("HoCode") & "'"
                sSQLstring &= " AND POLICYMASTER.mh_code='" & HttpContext.Current.Session("HoCode") & "' "
                If billno <> "" Then
                    sSQLstring &= " AND d.dm_no=? "
                    cmd.Parameters.AddWithValue("?", billno)
                End If
                If patientno <> "" Then
                    sSQLstring &= " AND i.pt_no=? "
                    cmd.Parameters.AddWithValue("?", patientno)
                End If
                If FromDate <> DateTime.MinValue And ToDate <> DateTime.MinValue Then
                    sSQLstring &= " AND d.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                    sSQLstring &= " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                End If
                If excludezeroclaim = "Y" Then
                    sSQLstring &= " and d.DMN_CREDIT > 0 "
                End If
                If DataType = "Pending" Then
                    sSQLstring &= " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    sSQLstring &= " AND ICD_MARKED = 'Y' "
                Else
                    sSQLstring &= ""
                End If
                ' Only the non-TPA sub-selects filter by insurer code in this branch, so an
                ' Insurance value narrows these rows and leaves the TPA rows untouched.
                If Insurance.Length > 0 Then
                    sSQLstring &= " AND p.IN_CODE = ? "
                    cmd.Parameters.AddWithValue("?", Insurance)
                End If
                If spe.Length > 0 Then
                    sSQLstring &= " AND speciality.sp_code = ? "
                    cmd.Parameters.AddWithValue("?", spe)
                End If
                If doc.Length > 0 Then
                    sSQLstring &= " AND doctor.DO_CODE = ?  "
                    cmd.Parameters.AddWithValue("?", doc)
                End If

                ' The third sub-select covers the co-pay split portion of a bill, linked to its
                ' own insurance row through DMC_COPAYDED_INSSLNO rather than the admission's
                ' ins_slno.
                sSQLstring &= " Union All "
                sSQLstring &= " select  i.pt_no , "
                sSQLstring &= " decode( substr(s.sac_alias,length(s.sac_alias),1),'.',s.sac_alias,s.sac_Alias||'.') Sal, "
                sSQLstring &= " initcap(i.ptc_ptname)ptc_ptname,decode(i.ptc_sex,'F','Female','Male') gender, "
                sSQLstring &= " i.ptn_yearage,i.ptn_monthage,i.ptn_dayage,i.ptc_mobile,TO_CHAR(i.ipd_date,'dd/mm/yyyy hh:mi:ss AM') admitdate,TO_CHAR(i.ipd_disc,'dd/mm/yyyy hh:mi:ss AM') DisDate,i.do_code, "
                ' ins_slno is reported from the bill's co-pay insurance serial, so callers see the
                ' insurance row the split was billed to.
                sSQLstring &= " i.ip_no,d.DMC_COPAYDED_INSSLNO ins_slno,initcap(Doc_Name)Doc_Name,ICD_MARKED,ICDCODES,p.Ins_Policyno,p.Inc_Memberid Cardno, "
                sSQLstring &= " d.Dmc_Insclaim ClaimNo,i.Ipc_Inspprovalcode ApprovalCode,d.DMC_SLNO moduleNo,PATIENT.PTC_PATIENTIMAGENAME PatientPhoto,NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc,NVL(TPAMASTER.TPA_NAME,'') TPADesc,nvl(TPAMASTER.TP_CODE,'')TP_CODE,nvl(INSURANCEMASTER.IN_CODE,'')IN_CODE, "
                sSQLstring &= " NVL(POLICYMASTER.POC_NAME,'') Policyname,NVL(Insurancemaster.INC_PAYERID,'') PayerID,NVL(Insurancemaster.INC_RECEIVERID,'') ReceiverID, "
                sSQLstring &= " DMD_FIRSTREVIEWDT FIRSTREVIEWDT,DMD_SECREVIEWDT SECREVIEWDT,NVL(DMC_AUDIT,'N') AUDITS, DMD_AUDITDT AUDITDT,DMC_FIRSTREVIEWUSCODE FIRSTREVIEWUSCODE,DMC_SECREVIEWUSCODE SECREVIEWUSCODE,DMC_AUDITUSCODE AUDITUSCODE, "
                sSQLstring &= " DMD_TPUPFIRSTREVDT TPUPFIRSTREVIEWDT,DMD_TPUPSECREVDT TPUPSECREVIEWDT,NVL(DMC_TPUPAUDIT,'N') TPUPAUDITS, DMD_TPUPAUDITDT TPUPAUDITDT,DMC_TPUPFIRSTREVUSCODE TPUPFIRSTREVIEWUSCODE,DMC_TPUPSECREVUSCODE TPUPSECREVIEWUSCODE,DMC_TPUPAUDITUSCODE TPUPAUDITUSCODE, "
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_FIRSTREVIEWUSCODE) FIRSTREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_SECREVIEWUSCODE) SECREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_TPUPFIRSTREVUSCODE) TPUPFIRSTREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_TPUPSECREVUSCODE) TPUPSECREVIEWUSER,initcap(ptc_pttype)ptype,'Y' TOPUPBILL,dm_no "
                sSQLstring &= " ,nvl(DMC_CLAIM,'N') status "
                sSQLstring &= " from ipadmiss i, disbillmast d, salutation s,doctor,DiagnoLinkStatus,patinsurance p,PATIENT,Insurancemaster,TPAMASTER,POLICYMASTER,speciality  "
                sSQLstring &= " Where i.ip_no = d.ip_no "
                sSQLstring &= " AND i.PT_NO = PATIENT.PT_NO AND speciality.sp_code = doctor.sp_code "
                sSQLstring &= " AND d.DMC_CANCEL IS NULL "
                sSQLstring &= " AND s.sa_code=i.sa_code "
                sSQLstring &= " AND i.DO_CODE=doctor.DO_CODE "
                ' The insurance join goes through the bill's co-pay serial, and the next line
                ' keeps only bills whose split flag is 'Y'; a null flag counts as 'N'. One bill
                ' can therefore appear once as a main row and once as a top-up row.
                sSQLstring &= " and d.DMC_COPAYDED_INSSLNO=p.ins_slno(+) "
                sSQLstring &= " AND nvl(d.DMC_COPAYDED_SPLIT,'N')='Y' "
                sSQLstring &= " AND D.IP_NO =DiagnoLinkStatus.ip_No(+) "
                sSQLstring &= " AND NVL(i.IPC_MHCODE,'" & HttpContext.Current.Session("HoCode") & "') = '" & HttpContext.Current.Session("hoCode") & "' "
                sSQLstring &= " AND p.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                sSQLstring &= " AND p.TP_CODE = TPAMASTER.TP_CODE(+) "
                sSQLstring &= " AND p.PO_CODE = POLICYMASTER.PO_CODE(+) "
                sSQLstring &= " AND p.TP_CODE = POLICYMASTER.TP_CODE "
                sSQLstring &= "  and  NVL(d.MH_CODE,'" & HttpContext.Current.Session("HoCode") & "')='" & HttpContext.Current.Session("HoCode") & "'"
                sSQLstring &= " AND POLICYMASTER.mh_code='" & HttpContext.Current.Session("HoCode") & "' "
                If billno <> "" Then
                    sSQLstring &= " AND d.dm_no=? "
                    cmd.Parameters.AddWithValue("?", billno)
                End If
                If patientno <> "" Then
                    sSQLstring &= " AND i.pt_no=? "
                    cmd.Parameters.AddWithValue("?", patientno)
                End If
                If FromDate <> DateTime.MinValue And ToDate <> DateTime.MinValue Then
                    sSQLstring &= " AND d.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                    sSQLstring &= " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                End If
                If excludezeroclaim = "Y" Then
                    ' For top-up rows, zero exclusion tests the co-pay credit, so a bill can be
                    ' kept as a main row and dropped as a top-up row, or the reverse.
                    sSQLstring &= " and d.DMN_COPAYDED_CREDIT > 0 "
                End If
                If DataType = "Pending" Then
                    sSQLstring &= " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    sSQLstring &= " AND ICD_MARKED = 'Y' "
                Else
                    sSQLstring &= ""
                End If

                If TPScheme.Length > 0 Then
                    sSQLstring &= " AND p.TP_CODE = ? "
                    cmd.Parameters.AddWithValue("?", TPScheme)
                End If
                If spe.Length > 0 Then
                    sSQLstring &= " AND speciality.sp_code = ? "
                    cmd.Parameters.AddWithValue("?", spe)
                End If
                If doc.Length > 0 Then
                    sSQLstring &= " AND doctor.DO_CODE = ?  "
                    cmd.Parameters.AddWithValue("?", doc)
                End If

                ' The fourth sub-select covers co-pay split rows whose insurance has no TPA,
                ' mirroring the second sub-select with the co-pay serial and credit.
                sSQLstring &= " Union All "
                sSQLstring &= " select  i.pt_no , "
                sSQLstring &= " decode( substr(s.sac_alias,length(s.sac_alias),1),'.',s.sac_alias,s.sac_Alias||'.') Sal, "
                sSQLstring &= " initcap(i.ptc_ptname)ptc_ptname,decode(i.ptc_sex,'F','Female','Male') gender, "
                sSQLstring &= " i.ptn_yearage,i.ptn_monthage,i.ptn_dayage,i.ptc_mobile,TO_CHAR(i.ipd_date,'dd/mm/yyyy hh:mi:ss AM') admitdate,TO_CHAR(i.ipd_disc,'dd/mm/yyyy hh:mi:ss AM') DisDate,i.do_code, "
                sSQLstring &= " i.ip_no,d.DMC_COPAYDED_INSSLNO ins_slno,initcap(Doc_Name)Doc_Name,ICD_MARKED,ICDCODES,p.Ins_Policyno,p.Inc_Memberid Cardno, "
                sSQLstring &= " d.Dmc_Insclaim ClaimNo,i.Ipc_Inspprovalcode ApprovalCode,d.DMC_SLNO moduleNo,PATIENT.PTC_PATIENTIMAGENAME PatientPhoto,NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc,'' TPADesc,'' TP_CODE,nvl(INSURANCEMASTER.IN_CODE,'')IN_CODE, "
                sSQLstring &= " NVL(POLICYMASTER.POC_NAME,'') Policyname,NVL(Insurancemaster.INC_PAYERID,'') PayerID,NVL(Insurancemaster.INC_RECEIVERID,'') ReceiverID, "
                sSQLstring &= " DMD_FIRSTREVIEWDT FIRSTREVIEWDT,DMD_SECREVIEWDT SECREVIEWDT,NVL(DMC_AUDIT,'N') AUDITS, DMD_AUDITDT AUDITDT,DMC_FIRSTREVIEWUSCODE FIRSTREVIEWUSCODE,DMC_SECREVIEWUSCODE SECREVIEWUSCODE,DMC_AUDITUSCODE AUDITUSCODE, "
                sSQLstring &= " DMD_TPUPFIRSTREVDT TPUPFIRSTREVIEWDT,DMD_TPUPSECREVDT TPUPSECREVIEWDT,NVL(DMC_TPUPAUDIT,'N') TPUPAUDITS, DMD_TPUPAUDITDT TPUPAUDITDT,DMC_TPUPFIRSTREVUSCODE TPUPFIRSTREVIEWUSCODE,DMC_TPUPSECREVUSCODE TPUPSECREVIEWUSCODE,DMC_TPUPAUDITUSCODE TPUPAUDITUSCODE, "
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_FIRSTREVIEWUSCODE) FIRSTREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_SECREVIEWUSCODE) SECREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_TPUPFIRSTREVUSCODE) TPUPFIRSTREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_TPUPSECREVUSCODE) TPUPSECREVIEWUSER,initcap(ptc_pttype)ptype,'Y' TOPUPBILL,dm_no "
                sSQLstring &= " ,nvl(DMC_CLAIM,'N') status "
                ' TPAMASTER is again omitted, so TPADesc and TP_CODE come through as empty
                ' literals, as in the second sub-select.
                sSQLstring &= " from ipadmiss i, disbillmast d, salutation s,doctor,DiagnoLinkStatus,patinsurance p,PATIENT,Insurancemaster,POLICYMASTER ,speciality "
                sSQLstring &= " Where i.ip_no = d.ip_no "
                sSQLstring &= " AND i.PT_NO = PATIENT.PT_NO AND speciality.sp_code = doctor.sp_code "
                sSQLstring &= " AND d.DMC_CANCEL IS NULL "
                sSQLstring &= " AND s.sa_code=i.sa_code "
                sSQLstring &= " AND i.DO_CODE=doctor.DO_CODE "
                sSQLstring &= " and d.DMC_COPAYDED_INSSLNO=p.ins_slno(+) "
                sSQLstring &= " AND nvl(d.DMC_COPAYDED_SPLIT,'N')='Y' "
                sSQLstring &= " AND D.IP_NO =DiagnoLinkStatus.ip_No(+) "
                sSQLstring &= " AND NVL(i.IPC_MHCODE,'" & HttpContext.Current.Session("HoCode") & "') = '" & HttpContext.Current.Session("hoCode") & "' "
                sSQLstring &= " AND p.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                sSQLstring &= " AND p.PO_CODE = POLICYMASTER.PO_CODE(+) "
                sSQLstring &= " AND p.IN_CODE = POLICYMASTER.IN_CODE "
                sSQLstring &= " AND p.TP_CODE is null "
                sSQLstring &= "  and  NVL(d.MH_CODE,'" & HttpContext.Current.Session("HoCode") & "')='" & HttpContext.Current.Session("HoCode") & "'"
                sSQLstring &= " AND POLICYMASTER.mh_code='" & HttpContext.Current.Session("HoCode") & "' "
                If billno <> "" Then
                    sSQLstring &= " AND d.dm_no=? "
                    cmd.Parameters.AddWithValue("?", billno)
                End If
                If patientno <> "" Then
                    sSQLstring &= " AND i.pt_no=? "
                    cmd.Parameters.AddWithValue("?", patientno)
                End If
                If FromDate <> DateTime.MinValue And ToDate <> DateTime.MinValue Then
                    sSQLstring &= " AND d.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                    sSQLstring &= " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                End If
                If excludezeroclaim = "Y" Then
                    sSQLstring &= " and d.DMN_COPAYDED_CREDIT > 0 "
                End If
                If DataType = "Pending" Then
                    sSQLstring &= " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    sSQLstring &= " AND ICD_MARKED = 'Y' "
                Else
                    sSQLstring &= ""
                End If

                If Insurance.Length > 0 Then
                    sSQLstring &= " AND p.IN_CODE = ? "
                    cmd.Parameters.AddWithValue("?", Insurance)
                End If
                If spe.Length > 0 Then
                    sSQLstring &= " AND speciality.sp_code = ? "
                    cmd.Parameters.AddWithValue("?", spe)
                End If
                If doc.Length > 0 Then
                    sSQLstring &= " AND doctor.DO_CODE = ?  "
                    cmd.Parameters.AddWithValue("?", doc)
                End If

                ' ORDER BY follows the last sub-select and sorts the whole union by patient
                ' number, so a patient's main and top-up rows end up next to each other.
                sSQLstring &= " Order by PT_NO asc "
            Else
                ' In the default branch the first sub-select takes every main bill, with or
                ' without a TPA, and joins TPAMASTER and POLICYMASTER as optional rows.
                sSQLstring = " select  i.pt_no , "
                sSQLstring &= " decode( substr(s.sac_alias,length(s.sac_alias),1),'.',s.sac_alias,s.sac_Alias||'.') Sal, "
                sSQLstring &= " initcap(i.ptc_ptname)ptc_ptname,decode(i.ptc_sex,'F','Female','Male') gender, "
                sSQLstring &= " i.ptn_yearage,i.ptn_monthage,i.ptn_dayage,i.ptc_mobile,TO_CHAR(i.ipd_date,'dd/mm/yyyy hh:mi:ss AM') admitdate,TO_CHAR(i.ipd_disc,'dd/mm/yyyy hh:mi:ss AM') DisDate,i.do_code, "
                sSQLstring &= " i.ip_no,i.ins_slno,initcap(Doc_Name)Doc_Name,ICD_MARKED,ICDCODES,p.Ins_Policyno,p.Inc_Memberid Cardno, "
                sSQLstring &= " d.Dmc_Insclaim ClaimNo,i.Ipc_Inspprovalcode ApprovalCode,d.DMC_SLNO moduleNo,PATIENT.PTC_PATIENTIMAGENAME PatientPhoto,NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc,NVL(TPAMASTER.TPA_NAME,'') TPADesc,nvl(TPAMASTER.TP_CODE,'')TP_CODE,nvl(INSURANCEMASTER.IN_CODE,'')IN_CODE, "
                sSQLstring &= " NVL(POLICYMASTER.POC_NAME,'') Policyname,NVL(Insurancemaster.INC_PAYERID,'') PayerID,NVL(Insurancemaster.INC_RECEIVERID,'') ReceiverID, "
                sSQLstring &= " DMD_FIRSTREVIEWDT FIRSTREVIEWDT,DMD_SECREVIEWDT SECREVIEWDT,NVL(DMC_AUDIT,'N') AUDITS, DMD_AUDITDT AUDITDT,DMC_FIRSTREVIEWUSCODE FIRSTREVIEWUSCODE,DMC_SECREVIEWUSCODE SECREVIEWUSCODE,DMC_AUDITUSCODE AUDITUSCODE, "
                sSQLstring &= " DMD_TPUPFIRSTREVDT TPUPFIRSTREVIEWDT,DMD_TPUPSECREVDT TPUPSECREVIEWDT,NVL(DMC_TPUPAUDIT,'N') TPUPAUDITS, DMD_TPUPAUDITDT TPUPAUDITDT,DMC_TPUPFIRSTREVUSCODE TPUPFIRSTREVIEWUSCODE,DMC_TPUPSECREVUSCODE TPUPSECREVIEWUSCODE,DMC_TPUPAUDITUSCODE TPUPAUDITUSCODE, "
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_FIRSTREVIEWUSCODE) FIRSTREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_SECREVIEWUSCODE) SECREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_TPUPFIRSTREVUSCODE) TPUPFIRSTREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_TPUPSECREVUSCODE) TPUPSECREVIEWUSER,initcap(ptc_pttype)ptype,'N' TOPUPBILL,dm_no "
                sSQLstring &= " ,nvl(DMC_CLAIM,'N') status "
                sSQLstring &= " from ipadmiss i, disbillmast d, salutation s,doctor,DiagnoLinkStatus,patinsurance p,PATIENT,Insurancemaster,TPAMASTER,POLICYMASTER,speciality "
                sSQLstring &= " Where i.ip_no = d.ip_no "
                sSQLstring &= " AND i.PT_NO = PATIENT.PT_NO AND speciality.sp_code = doctor.sp_code "
                sSQLstring &= " AND d.DMC_CANCEL IS NULL "
                sSQLstring &= " AND s.sa_code=i.sa_code "
                sSQLstring &= " AND i.DO_CODE=doctor.DO_CODE "
                sSQLstring &= " and i.INS_SLNO=p.ins_slno(+) "
                sSQLstring &= " AND D.IP_NO =DiagnoLinkStatus.ip_No(+) "
                sSQLstring &= " AND NVL(i.IPC_MHCODE,'" & HttpContext.Current.Session("HoCode") & "') = '" & HttpContext.Current.Session("hoCode") & "' "
                sSQLstring &= " AND p.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                sSQLstring &= " AND p.TP_CODE = TPAMASTER.TP_CODE(+) "
                sSQLstring &= " AND p.PO_CODE = POLICYMASTER.PO_CODE(+) "
                ' Both policy conditions carry (+), and this branch has no POLICYMASTER hospital
                ' filter, so a bill without a matching policy still appears, with an empty
                ' Policyname.
                sSQLstring &= " AND p.IN_CODE = POLICYMASTER.IN_CODE(+) "
                sSQLstring &= "  and  NVL(d.MH_CODE,'" & HttpContext.Current.Session("HoCode") & "')='" & HttpContext.Current.Session("HoCode") & "'"
                If billno <> "" Then
                    sSQLstring &= " AND d.dm_no=? "
                    cmd.Parameters.AddWithValue("?", billno)
                End If
                If patientno <> "" Then
                    sSQLstring &= " AND i.pt_no=? "
                    cmd.Parameters.AddWithValue("?", patientno)
                End If
                If FromDate <> DateTime.MinValue And ToDate <> DateTime.MinValue Then
                    sSQLstring &= " AND d.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                    sSQLstring &= " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                End If
                If excludezeroclaim = "Y" Then
                    sSQLstring &= " and d.DMN_CREDIT > 0 "
                End If
                If DataType = "Pending" Then
                    sSQLstring &= " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    sSQLstring &= " AND ICD_MARKED = 'Y' "
                Else
                    sSQLstring &= ""
                End If
                ' In this branch both the TPA scheme and the insurer filters can apply to the same
                ' sub-select, so setting both keeps only rows that match both codes.
                If TPScheme.Length > 0 Then
                    sSQLstring &= " AND p.TP_CODE = ? "
                    cmd.Parameters.AddWithValue("?", TPScheme)
                End If
                If Insurance.Length > 0 Then
                    sSQLstring &= " AND p.IN_CODE = ? "
                    cmd.Parameters.AddWithValue("?", Insurance)
                End If
                If spe.Length > 0 Then
                    sSQLstring &= " AND speciality.sp_code = ? "
                    cmd.Parameters.AddWithValue("?", spe)
                End If
                If doc.Length > 0 Then
                    sSQLstring &= " AND doctor.DO_CODE = ?  "
                    cmd.Parameters.AddWithValue("?", doc)
                End If

                ' The second sub-select is the co-pay split counterpart of the first, keyed on
                ' DMC_COPAYDED_INSSLNO and marked with TOPUPBILL 'Y'.
                sSQLstring &= " Union All "
                sSQLstring &= " select  i.pt_no , "
                sSQLstring &= " decode( substr(s.sac_alias,length(s.sac_alias),1),'.',s.sac_alias,s.sac_Alias||'.') Sal, "
                sSQLstring &= " initcap(i.ptc_ptname)ptc_ptname,decode(i.ptc_sex,'F','Female','Male') gender, "
                sSQLstring &= " i.ptn_yearage,i.ptn_monthage,i.ptn_dayage,i.ptc_mobile,TO_CHAR(i.ipd_date,'dd/mm/yyyy hh:mi:ss AM') admitdate,TO_CHAR(i.ipd_disc,'dd/mm/yyyy hh:mi:ss AM') DisDate,i.do_code, "
                sSQLstring &= " i.ip_no,d.DMC_COPAYDED_INSSLNO ins_slno,initcap(Doc_Name)Doc_Name,ICD_MARKED,ICDCODES,p.Ins_Policyno,p.Inc_Memberid Cardno, "
                sSQLstring &= " d.Dmc_Insclaim ClaimNo,i.Ipc_Inspprovalcode ApprovalCode,d.DMC_SLNO moduleNo,PATIENT.PTC_PATIENTIMAGENAME PatientPhoto,NVL(INSURANCEMASTER.INC_DESC,'') InsuranceDesc,NVL(TPAMASTER.TPA_NAME,'') TPADesc,nvl(TPAMASTER.TP_CODE,'')TP_CODE,nvl(INSURANCEMASTER.IN_CODE,'')IN_CODE, "
                sSQLstring &= " NVL(POLICYMASTER.POC_NAME,'') Policyname,NVL(Insurancemaster.INC_PAYERID,'') PayerID,NVL(Insurancemaster.INC_RECEIVERID,'') ReceiverID, "
                sSQLstring &= " DMD_FIRSTREVIEWDT FIRSTREVIEWDT,DMD_SECREVIEWDT SECREVIEWDT,NVL(DMC_AUDIT,'N') AUDITS, DMD_AUDITDT AUDITDT,DMC_FIRSTREVIEWUSCODE FIRSTREVIEWUSCODE,DMC_SECREVIEWUSCODE SECREVIEWUSCODE,DMC_AUDITUSCODE AUDITUSCODE, "
                sSQLstring &= " DMD_TPUPFIRSTREVDT TPUPFIRSTREVIEWDT,DMD_TPUPSECREVDT TPUPSECREVIEWDT,NVL(DMC_TPUPAUDIT,'N') TPUPAUDITS, DMD_TPUPAUDITDT TPUPAUDITDT,DMC_TPUPFIRSTREVUSCODE TPUPFIRSTREVIEWUSCODE,DMC_TPUPSECREVUSCODE TPUPSECREVIEWUSCODE,DMC_TPUPAUDITUSCODE TPUPAUDITUSCODE, "
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_FIRSTREVIEWUSCODE) FIRSTREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_SECREVIEWUSCODE) SECREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME FROM Users where Users.US_CODE = d.DMC_TPUPFIRSTREVUSCODE) TPUPFIRSTREVIEWUSER, "
                sSQLstring &= " (Select Users.USC_NAME  FROM Users where Users.US_CODE = d.DMC_TPUPSECREVUSCODE) TPUPSECREVIEWUSER,initcap(ptc_pttype)ptype,'Y' TOPUPBILL,dm_no "
                sSQLstring &= " ,nvl(DMC_CLAIM,'N') status "
                sSQLstring &= " from ipadmiss i, disbillmast d, salutation s,doctor,DiagnoLinkStatus,patinsurance p,PATIENT,Insurancemaster,TPAMASTER,POLICYMASTER,speciality "
                sSQLstring &= " Where i.ip_no = d.ip_no "
                ' The column list matches the first sub-select one for one, so the UNION ALL lines
                ' up.
                sSQLstring &= " AND i.PT_NO = PATIENT.PT_NO AND speciality.sp_code = doctor.sp_code  "
                sSQLstring &= " AND d.DMC_CANCEL IS NULL "
                sSQLstring &= " AND s.sa_code=i.sa_code "
                sSQLstring &= " AND i.DO_CODE=doctor.DO_CODE "
                sSQLstring &= " and d.DMC_COPAYDED_INSSLNO=p.ins_slno(+) "
                sSQLstring &= " AND nvl(d.DMC_COPAYDED_SPLIT,'N')='Y' "
                sSQLstring &= " AND D.IP_NO =DiagnoLinkStatus.ip_No(+) "
                sSQLstring &= " AND NVL(i.IPC_MHCODE,'" & HttpContext.Current.Session("HoCode") & "') = '" & HttpContext.Current.Session("hoCode") & "' "
                sSQLstring &= " AND p.IN_CODE = INSURANCEMASTER.IN_CODE(+) "
                sSQLstring &= " AND p.TP_CODE = TPAMASTER.TP_CODE(+) "
                sSQLstring &= " AND p.PO_CODE = POLICYMASTER.PO_CODE(+) "
                sSQLstring &= " AND p.IN_CODE = POLICYMASTER.IN_CODE(+) "
                sSQLstring &= "  and  NVL(d.MH_CODE,'" & HttpContext.Current.Session("HoCode") & "')='" & HttpContext.Current.Session("HoCode") & "'"
                If billno <> "" Then
                    sSQLstring &= " AND d.dm_no=? "
                    cmd.Parameters.AddWithValue("?", billno)
                End If
                If patientno <> "" Then
                    sSQLstring &= " AND i.pt_no=? "
                    cmd.Parameters.AddWithValue("?", patientno)
                End If
                If FromDate <> DateTime.MinValue And ToDate <> DateTime.MinValue Then
                    sSQLstring &= " AND d.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                    sSQLstring &= " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                End If
                If excludezeroclaim = "Y" Then
                    sSQLstring &= " and d.DMN_COPAYDED_CREDIT > 0 "
                End If
                If DataType = "Pending" Then
                    sSQLstring &= " AND ICD_MARKED is null "
                ElseIf DataType = "Marked" Then
                    sSQLstring &= " AND ICD_MARKED = 'Y' "
                Else
                    sSQLstring &= ""
                End If
                If TPScheme.Length > 0 Then
                    sSQLstring &= " AND p.TP_CODE = ? "
                    cmd.Parameters.AddWithValue("?", TPScheme)
                End If
                If Insurance.Length > 0 Then
                    sSQLstring &= " AND p.IN_CODE = ? "
                    cmd.Parameters.AddWithValue("?", Insurance)
                End If
                If spe.Length > 0 Then
                    sSQLstring &= " AND speciality.sp_code = ? "
                    cmd.Parameters.AddWithValue("?", spe)
                End If
                If doc.Length > 0 Then
                    sSQLstring &= " AND doctor.DO_CODE = ?  "
                    cmd.Parameters.AddWithValue("?", doc)
                End If

                ' As in the other branch, the sort applies to the combined result of both
                ' sub-selects.
                sSQLstring &= " Order by PT_NO asc "
            End If

            ' The text is assigned only after all filters are appended, so the parameter
            ' collection and the "?" placeholders are complete and in matching order when the
            ' command runs.
            cmd.CommandText = sSQLstring

            ' The reader is closed by Using before the Finally block disposes the command and
            ' connection. DataTable.Load builds the columns from the reader's schema, using the
            ' aliases given in the SQL.
            Using myReader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dTable.Load(myReader)
            End Using
            Return dTable

        Catch ex As Exception
            ' The log entry records the declaring type, method name, exception message and request
            ' URL, and passes the exception object to the project's file logger.
            config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing rather than an empty table on failure, so they must test for
            ' Nothing before reading rows.
            Return Nothing
        Finally
            ' Finally also runs after the Return statements in Try and Catch, so the command and
            ' connection are disposed on both the success and the failure paths.
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function


End Class 'DiagnoLinkDAL
