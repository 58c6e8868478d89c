' Builds one Oracle SELECT for investigation orders and their result states, runs it, and returns
' the rows as a DataTable, or Nothing after logging an exception. With _CallTab "NSTab" it runs a
' single lab query for tests whose sample collection is marked cancelled. Otherwise it can chain
' up to three parts with UNION ALL, chosen by Status: unbilled requests, billed lab tests, and
' billed radiology or procedure items. All parts bind caller values through the AddParam helper on
' one OracleCommand and read HoCode and UserCode from the ASP.NET session, so the method must run
' inside a web request. The chained parts line up column for column, which is why literal values
' fill positions that a part has no data for.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO
Imports System.Web.HttpServerUtility
Imports Cylaza.Sysatro.CAS.Core
Imports System.Math
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Net.Mail
Imports FentaVo.Mediware.CAS.Core
Imports System.Data.OracleClient

Partial Public Class InvestigationDAL

#Region "Get Investigation Results to display in Grid"

    ''Function to get Investigation results to display in Grid
    Public Function GetResults(Optional ByVal DoCode As String = Nothing, Optional ByVal PatientNo As String = "",
                               Optional ByVal PatientName As String = "",
                               Optional ByVal DateType As String = "", Optional ByVal FromDate As DateTime = Nothing,
                               Optional ByVal ToDate As DateTime = Nothing, Optional ByVal Status As Integer = 1, Optional ByVal nurStation As String = "", Optional ByVal callfrom As String = "", Optional ByVal DocList As String = Nothing, Optional ByVal _CallTab As String = "", Optional ByVal PntList As String = Nothing, Optional ByVal BillType As String = Nothing, Optional ByVal OuCode As String = "") As DataTable

        ' Supplies the connection string and the clinical user text, and writes the exception log
        ' in the Catch block.
        Dim ObjAppSettings As New AppSettings

        Dim oconn As OleDb.OleDbConnection = New OleDbConnection
        Dim ocmd As OleDbCommand = New OleDbCommand
        ' Filled from the data reader after the query runs and returned as the result; it stays
        ' empty until then.
        Dim dt As DataTable = New DataTable
        ' Receives every SQL fragment in order, so the appends below must follow SELECT, FROM,
        ' WHERE and ORDER BY order for the text to parse.
        Dim SelectSQL As String = ""
        Dim SelectSQl1 As String = ""
        ' These Oracle objects do the actual work and are disposed in Finally on both the success
        ' and the failure path.
        Dim oConn1 As New OracleConnection
        Dim oCmd1 As New OracleCommand

        Try
            ' Opening the connection first means a bad connection string goes straight to the
            ' Catch block, which logs it and returns Nothing.
            oConn1.ConnectionString = ObjAppSettings.GetConnectionStringForFunc()
            oConn1.Open()

            oCmd1.Connection = oConn1

            ' Adds a named parameter the first time a name is seen and always returns its ":name"
            ' placeholder. A later call with the same name keeps the first value bound, so pDoCode
            ' or pHoCode can appear many times in the text but is bound once. A Nothing value is
            ' bound as DBNull; in SQL, "do_code = NULL" matches no row.
            Dim AddParam As Func(Of String, Object, String) = Function(name As String, value As Object) As String
                                                                  If Not oCmd1.Parameters.Contains(name) Then
                                                                      ' If(value, DBNull) passes a non-null value through
                                                                      ' unchanged and turns Nothing into a database null,
                                                                      ' because AddWithValue cannot bind a bare Nothing.
                                                                      oCmd1.Parameters.AddWithValue(name, If(value, CObj(DBNull.Value)))
                                                                  End If
                                                                  Return ":" & name
                                                              End Function

            ' This text is joined directly in front of the pharmacysettings table name in every
            ' description subquery below, so it must already end in whatever separator that name
            ' needs.
            sClinicalUser = ObjAppSettings.GetClinicalUser()

            ' The "NSTab" shape is a single lab query with its own fixed filters. The Status,
            ' DateType and EMR or CD callfrom options are ignored here; only DoCode, patient,
            ' date, nurse station and bill type filters apply.
            If _CallTab = "NSTab" Then
                ' initcap keeps only the first letter of each word upper case, so salutation alias
                ' "MR" and name "JOHN DOE" show as "Mr.John Doe".
                SelectSQL += " SELECT distinct initcap(SALUTATION.sac_alias|| '.' ||patient.PTC_PTNAME) PTC_PTNAME , "
                SelectSQL += "       patient.pt_no, "
                SelectSQL += "       NVL (patient.PTC_MOBILE, '') PTC_MOBILE, "
                SelectSQL += "       Patient.PTC_SEX, "
                ' Each age unit is dropped when it is null or zero. For example, 34 years, 0
                ' months and 5 days gives "34Y 5D ".
                SelectSQL += "       DECODE (NVL (patient.PTN_YEARAGE, 0),  "
                SelectSQL += "               0, '', patient.PTN_YEARAGE || 'Y ') "
                SelectSQL += "       || DECODE (NVL (patient.PTN_MONTHAGE, 0), "
                SelectSQL += "                  0, '', "
                SelectSQL += "                  patient.PTN_MONTHAGE || 'M ') "
                SelectSQL += "       || DECODE (NVL (patient.PTN_DAYAGE, 0), "
                SelectSQL += "                  0, '', "
                SelectSQL += "                  patient.PTN_DAYAGE || 'D ') "
                SelectSQL += "          AS PtAge, "
                SelectSQL += "       Billdetl.BMD_DATE, "
                ' Scalar subquery that picks the latest request date among the requests linked to
                ' this bill; it is null when no request carries the bill number.
                SelectSQL += "      (select max(patprocdreqmst.prd_date) from patprocdreqmst where patprocdreqmst.bmc_slno=Billdetl.bmc_slno)  prd_date, "
                SelectSQL += "       tsd_checkdate, "
                SelectSQL += "       billdetl.bmc_slno, "
                SelectSQL += "       prodescription.CLINICALPROCCODE, "
                ' Status text is chosen in order: checked beats entered, which beats sample
                ' collected. Only when none apply does the bill state decide. For example,
                ' TSC_CHECKED 'N', TSC_entered 'Y' gives "Completed but not checked".
                SelectSQL += "       DECODE ( "
                SelectSQL += "          testresult.TSC_CHECKED, "
                SelectSQL += "          'Y', 'Completed', "
                SelectSQL += "          DECODE ( "
                SelectSQL += "             testresult.TSC_entered, "
                SelectSQL += "             'Y', 'Completed but not checked', "
                SelectSQL += "             DECODE ( "
                SelectSQL += "                NVL (testresult.SMC_SLNO, 'N'), "
                SelectSQL += "                'N', DECODE (NVL (billdetl.bmc_slno, 'N'), "
                SelectSQL += "                             'N', 'Pending', decode(nvl(billdetl.bmc_cancel,'N'),'C', 'Bill cancelled', "
                SelectSQL += "                             'Bill generated')), "
                SelectSQL += "                'Sample Collected But Not Entered'))) "
                SelectSQL += "          result, "
                SelectSQL += "       '' Bmc_nursremark, "
                SelectSQL += "      NVL (tsc_pdcodesub, testresult.pd_Code) tsc_pdcodesub, "
                SelectSQL += "       tsc_RSLTINFORMEDPATIENTRem remark, "
                SelectSQL += "       NVL (TSC_CHECKED, 'N') TSC_CHECKED, "
                ' In VB, "<> Nothing" is true only for a non-empty string, so an empty DocList
                ' takes the Else path just as Nothing does. With a DocList the plain description
                ' is used and the pharmacysettings lookup is skipped.
                If DocList <> Nothing Then
                    SelectSQL += " prodescription.pdc_desc pdc_desc,prodescription.pdc_desc subPdc_Desc,"
                Else
                    ' Shows the CPT description when the pharmacysettings row for this doctor and
                    ' hospital has PSC_SHOWCPTDESC 'Y'. When no row matches, which always happens
                    ' when DoCode is Nothing and binds as NULL, DECODE falls back to pdc_desc.
                    SelectSQL += " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=" & AddParam("pDoCode", DoCode) & " "

                    SelectSQL += "AND PHC_MHCODE   =" & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & " ),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc) pdc_desc,"

                    ' subPdc_Desc makes the same CPT-or-plain choice for the sub-test code. The
                    ' outer NVL falls back to the parent test's description when the sub-code has
                    ' no prodescription row.
                    SelectSQL += " NVL ( (SELECT (DECODE( (SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=" & AddParam("pDoCode", DoCode) & " "

                    SelectSQL += " AND PHC_MHCODE  =" & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & "),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc))   FROM prodescription     WHERE pd_code = tsc_pdcodesub), prodescription.pdc_desc)  subPdc_Desc,"

                End If
                SelectSQL += "       DECODE ( "
                SelectSQL += "          testresult.TSC_CHECKED, "
                SelectSQL += "          'Y', DECODE (NVL (TSC_RSLTINFORMEDPATIENT, 'N'), 'Y', 'Yes', 'No')) "
                SelectSQL += "          TSC_RSLTINFORMEDPATIENT, "
                SelectSQL += "       billdetl.pd_Code, "
                SelectSQL += "       testresult.BMC_CNT, "
                SelectSQL += "       DECODE (testresult.TSC_CHECKED, "
                SelectSQL += "               'Y', DECODE (NVL (TDC_DOCTORVIEW, 'N'), 'Y', 'Yes', 'No')) "
                SelectSQL += "          TDC_DOCTORVIEW, "
                SelectSQL += "       tgn_no, "
                SelectSQL += "       'N' bmc_nursmarked, "
                SelectSQL += "       'L' TYPE, "
                SelectSQL += "       SYSDATE bmd_nursmarkeddt, "
                SelectSQL += "       -1 SCAN_NO, "
                ' Literal columns here keep this result shaped like the other query parts, so grid
                ' code can read PAC_DENAIL, PR_SLNO and the other columns from any row.
                SelectSQL += "       doctor.doc_name AS DocName ,bmc_do_code as DoCode,'N' PAC_DENAIL,'' PAC_DENAILREM, '' PR_SLNO "
                ' These nurse-station and rejection columns refer to tables that the FROM clause
                ' adds only when callfrom is "NS".
                SelectSQL += " ,'Sample Rejected'  REJECTSTATUS, Nurstation.NSC_DESC, Nurstation.NS_CODE, SAMPLECOLLECTION.SMC_CANCELREASON AS REJECTREASON "
                SelectSQL += " ,TSN_RESULT,TSN_FROM_NORM ,TSN_TO_NORM,PANIC_FROM,PANIC_TO,nvl(billmast.ip_no,'') ip_no,nvl(billmast.vsc_slno,'') vsc_slno,nvl(billmast.bmc_ipop,'') bmc_ipop,nvl(testresult.TSC_RESULTHIDE,'N') TSC_RESULTHIDE "

                ' Old-style comma joins: (+) in the WHERE clause marks the optional side of an
                ' outer join, so bills without a test result still produce a row.
                SelectSQL += " FROM   billmast,Billdetl, testresult, doctor, patient,SALUTATION, prodescription "

                ' The callfrom "NS" tables add the admission, bed and nurse-station joins that the
                ' filters further down depend on.
                If callfrom = "NS" Then
                    SelectSQL += ",ipadmiss,Nurstation,Bed,SAMPLECOLLECTION "
                End If

                ' A bill line matches its result on bill number, test code and line count
                ' together. A bill with repeated lines of the same test therefore pairs each line
                ' with its own result.
                SelectSQL += "WHERE     billdetl.bmc_slno=testresult.bmc_slno(+) "
                SelectSQL += "and  patient.SA_CODE=SALUTATION.SA_CODE(+)  "
                SelectSQL += "and  billmast.bmc_slno = billdetl.bmc_slno "
                SelectSQL += "and  Billdetl.pd_code = testresult.pd_code(+) "
                SelectSQL += "and billdetl.BMC_cnt = testresult.BMC_cnt(+) "
                SelectSQL += "and testresult.tsc_Vieweddocode= doctor.do_code(+) "
                SelectSQL += "and billmast.pt_no = Patient.pt_no "
                SelectSQL += "and billdetl.pd_code=prodescription.pd_code "
                ' Restricts this query to laboratory tests; radiology and procedure lines never
                ' appear in the "NSTab" shape.
                SelectSQL += "and prodescription.CLINICALPROCCODE = 'LAB' "
                SelectSQL += "AND testresult.BMC_SLNO = samplecollection.BMC_SLNO(+) "
                SelectSQL += "AND testresult.tsc_pdcodesub = samplecollection.SMC_TSCPDCODE(+) "
                SelectSQL += "AND testresult.BMC_CNT = samplecollection.BMC_CNT(+) "

                ' A VB string compared "= Nothing" is true for both Nothing and "", so the doctor
                ' filter applies only to a real code other than "All".
                If Not DoCode = Nothing AndAlso Not DoCode = "All" Then
                    SelectSQL += "and BILLDETL.BMC_DO_CODE=" & AddParam("pDoCode", DoCode) & " "
                End If

                If PatientNo.Length > 0 Then
                    SelectSQL += " AND billmast.pt_no = " & AddParam("pPatientNo", PatientNo) & " "
                End If
                ' Both sides are upper-cased and wrapped in wildcards, so "ann" matches any stored
                ' name containing "ANN".
                If PatientName.Length > 0 Then
                    SelectSQL += "AND UPPER(patient.ptc_ptname) like '%' || " & AddParam("pPatientName", PatientName.ToUpper) & " || '%' "
                End If

                ' The date filter applies only when FromDate is set, since an omitted DateTime
                ' is DateTime.MinValue. An omitted ToDate leaves no upper limit. The range covers whole
                ' days: a FromDate on the 5th and a ToDate on the 7th cover the 5th at
                ' 00:00:00 through the 7th at 23:59:59. InvariantCulture keeps the text in the
                ' dd/MM/yyyy form that the TO_DATE mask expects, whatever the server culture.
                If FromDate > DateTime.MinValue Then
                    SelectSQL += " AND Billdetl.BMD_DATE BETWEEN "
                    SelectSQL += " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                    SelectSQL += " TO_DATE ('" & If(ToDate = Nothing, Date.MaxValue, ToDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                End If

                ' Limits rows to inpatient bills whose admission bed belongs to a nurse station; a
                ' bill without a matching admission is dropped.
                If callfrom = "NS" Then
                    SelectSQL += " AND ipadmiss.ip_no = billmast.ip_no "
                    SelectSQL += " AND ipadmiss.BD_CODE = Bed.BD_CODE "
                    SelectSQL += " AND Bed.NS_CODE = Nurstation.NS_CODE "
                    If nurStation <> "" Then
                        ' A substring match on the nurse-station code, so "W1" also matches a code
                        ' such as "W12".
                        SelectSQL += " AND Nurstation.NS_CODE like '%' || " & AddParam("pNurStation", nurStation) & " || '%' "
                    End If
                End If

                ' Together these keep results with no sample serial, not checked, not
                ' doctor-viewed and not informed. Because SMC_CANCEL carries no (+), rows without
                ' a matching cancelled samplecollection row are excluded, so only cancelled
                ' samples remain.
                SelectSQL += " AND NVL (testresult.TSC_SMPACCEPTED, 'N') <> 'Y' "
                SelectSQL += " AND testresult.SMC_SLNO IS NULL "
                SelectSQL += " AND NVL (TSC_CHECKED, 'N') = 'N' "
                SelectSQL += " AND NVL (TDC_DOCTORVIEW, 'N') = 'N' "
                SelectSQL += " AND NVL (TSC_RSLTINFORMEDPATIENT, 'N') = 'N' "
                SelectSQL += " AND samplecollection.SMC_CANCEL = 'C' "

                ' NVL counts a null bmc_ipop as matching either choice: a bill with no IP/OP flag
                ' passes both the "OP" and the "IP" filter. Any other BillType adds no condition.
                If BillType = "OP" Then
                    SelectSQL += " and nvl(billmast.bmc_ipop,'O')= 'O' "
                ElseIf BillType = "IP" Then
                    SelectSQL += " and nvl(billmast.bmc_ipop,'I')= 'I' "
                End If

                ' Newest bill date first, then description, to keep a stable order within one day.
                SelectSQL += " ORDER BY BMD_DATE DESC, pdc_desc "
            Else
                ' Status 1 and 0 start with the unbilled-request part; every other Status begins
                ' directly with the billed lab part.
                If Status = 1 Or Status = 0 Then
                    SelectSQL = " SELECT initcap(SALUTATION.sac_alias|| '.' ||patient.PTC_PTNAME) PTC_PTNAME ,       patient.pt_no, "
                    SelectSQL += "       NVL (patient.PTC_MOBILE, '') PTC_MOBILE, patient.PTC_SEX,  "
                    SelectSQL += "       DECODE (NVL (patient.PTN_YEARAGE, 0), 0, '', patient.PTN_YEARAGE || 'Y ') || DECODE (NVL (patient.PTN_MONTHAGE, 0), 0, '', patient.PTN_MONTHAGE || 'M ')  || DECODE (NVL (patient.PTN_DAYAGE, 0), 0, '', patient.PTN_DAYAGE || 'D ')  aS PtAge, "
                    ' Unbilled requests have no bill date, check date or result, so those
                    ' positions are NULL or ''. Result is "Denied" first, then "Request
                    ' Cancelled", then "Order cancelled from Billing", else "Pending".
                    SelectSQL += "      NULL BMD_DATE, prd_date, NULL tsd_checkdate, patprocdreqmst.bmc_slno, prodescription.CLINICALPROCCODE,  DECODE(NVL(pac_denail,'N'),'Y','Denied',DECODE(NVL(patprocdreqmst.PRC_CANCEL,'N'),'C','Request Cancelled', DECODE(pac_mark,'Y','Order cancelled from Billing','Pending'))) result, '' Bmc_nursremark, patprocdreqdet.pd_code tsc_pdcodesub, '' remark,  'N' TSC_CHECKED, "
                    ' Here the CPT-description choice depends on DoCode rather than DocList. With
                    ' no doctor code, plain pdc_desc is used for both description columns.
                    If DoCode <> Nothing Then
                        SelectSQL += " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=" & AddParam("pDoCode", DoCode) & " "
                        SelectSQL += "AND PHC_MHCODE   =" & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & " ),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc) pdc_desc,"
                        SelectSQL += " NVL ( (SELECT (DECODE( (SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=" & AddParam("pDoCode", DoCode) & " "
                        SelectSQL += " AND PHC_MHCODE  =" & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & "),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc))   FROM prodescription     WHERE pd_code = patprocdreqdet.pd_code), prodescription.pdc_desc)  subPdc_Desc,"
                    Else
                        SelectSQL += " prodescription.pdc_desc, pdc_desc  subPdc_Desc,"
                    End If

                    ' The bmc_ipop position is derived from whether the request carries an
                    ' inpatient number, since these rows have no bill to read the flag from.
                    SelectSQL += "     ''  TSC_RSLTINFORMEDPATIENT, patprocdreqdet.pd_Code,  '' BMC_CNT, " & _
                                 "     ''  TDC_DOCTORVIEW, 0 tgn_no, 'N' bmc_nursmarked,'L' TYPE, SYSDATE bmd_nursmarkeddt, -1 SCAN_NO, " & _
                                 "    ''  DocName  , patprocdreqmst.do_code as DoCode,NVL(PAC_DENAIL,'N') as PAC_DENAIL,PAC_DENAILREM As PAC_DENAILREM, " & _
                                 " patprocdreqdet.PR_SLNO AS PR_SLNO, ''  REJECTSTATUS, '' NSC_DESC, '' NS_CODE, '' REJECTREASON,0 TSN_RESULT,0 TSN_FROM_NORM ,0 TSN_TO_NORM,0 PANIC_FROM,0 PANIC_TO,'' ip_no,'' vsc_slno, CASE WHEN patprocdreqmst.IP_NO IS NOT NULL THEN 'I' ELSE 'O'  END as bmc_ipop,'N' TSC_RESULTHIDE "

                    SelectSQL += " from patprocdreqmst,patprocdreqdet,patient,SALUTATION, prodescription "


                    If callfrom = "NS" Then
                        SelectSQL += " ,ipadmiss,Nurstation,Bed "
                    End If

                    ' Unlike the billed parts, these joins are all inner joins apart from the
                    ' salutation, so a request line always needs its patient and test rows.
                    SelectSQL += "where patprocdreqmst.pr_slno =patprocdreqdet.pr_slno "
                    SelectSQL += "and  patient.SA_CODE=SALUTATION.SA_CODE(+)  "
                    SelectSQL += "and patprocdreqmst.pt_no= patient.pt_no "
                    SelectSQL += "and patprocdreqdet.pd_code=prodescription.pd_code "
                    ' A request line without a bill number has not been billed yet; once billed,
                    ' it shows in a billed part instead.
                    SelectSQL += "and patprocdreqdet.bmc_slno is null  "
                    ' This part covers all three categories in one query; the billed side needs
                    ' two parts because lab and scan results come from different tables.
                    SelectSQL += "AND prodescription.CLINICALPROCCODE in ( 'LAB','RADIOLOGY', 'PROCEDURE') "
                    If Not DoCode = Nothing AndAlso Not DoCode = "All" Then
                        SelectSQL += "AND patprocdreqmst.do_code = " & AddParam("pDoCode", DoCode) & " "
                    End If
                    ' For "CD" only requests from doctors linked to the current session user and
                    ' hospital are kept.
                    If callfrom = "CD" Then
                        SelectSQL += "AND patprocdreqmst.do_code in (select userdrlink.do_code from userdrlink where us_code=" & AddParam("pUserCode", HttpContext.Current.Session("UserCode")) & " and UD_MHCODE=" & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & ")"
                    End If
                    ' Keeps patients who are currently admitted, with a null IPC_STATUS, and
                    ' occupy an unreleased bed allocation held by a patient ('P') in a nurse
                    ' station of the given OuCode.
                    If callfrom = "NSHOME" Then
                        SelectSQL += " AND patprocdreqmst.pt_no IN (SELECT IPADMISS.PT_NO pt_no FROM IPADMISS,rmall,bed,nurstation WHERE  ipadmiss.ip_no= rmall.ip_no "
                        SelectSQL += "AND rmall.bd_code= bed.bd_code AND bed.ns_code = nurstation.ns_Code AND "
                        SelectSQL += "ipadmiss.IPC_MHCODE= " & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & "  AND nurstation.ou_code = " & AddParam("pOuCode", OuCode) & " AND IPADMISS.IPC_STATUS IS NULL "
                        SelectSQL += "AND rmall.rmc_relesetype IS NULL AND rmall.rmc_occupby = 'P' )"
                    End If
                    If PatientNo.Length > 0 Then
                        SelectSQL += " AND patprocdreqmst.pt_no = " & AddParam("pPatientNo", PatientNo) & " "
                    End If
                    If PatientName.Length > 0 Then
                        SelectSQL += "AND UPPER(patient.ptc_ptname) like '%' || " & AddParam("pPatientName", PatientName.ToUpper) & " || '%' "
                    End If
                    ' Same whole-day range as the lab filter, but measured on the request date,
                    ' since these rows have no bill date.
                    If FromDate > DateTime.MinValue Then
                        SelectSQL += " AND prd_date BETWEEN "
                        SelectSQL += " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                        SelectSQL += " TO_DATE ('" & If(ToDate = Nothing, Date.MaxValue, ToDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If callfrom = "NS" Then
                        SelectSQL += " AND ipadmiss.ip_no = patprocdreqmst.ip_no "
                        SelectSQL += " AND ipadmiss.BD_CODE = Bed.BD_CODE "
                        SelectSQL += " AND Bed.NS_CODE = Nurstation.NS_CODE "
                        If nurStation <> "" Then
                            SelectSQL += " AND Nurstation.NS_CODE like '%' || " & AddParam("pNurStation", nurStation) & " || '%' "
                        End If
                    End If

                    ' Inpatient or outpatient is decided by the presence of IP_NO here, so a null
                    ' flag cannot match both choices as it does in the billed parts.
                    If BillType = "OP" Then
                        SelectSQL += " and patprocdreqmst.IP_NO IS NULL "
                    ElseIf BillType = "IP" Then
                        SelectSQL += " and patprocdreqmst.IP_NO IS NOT NULL "
                    End If

                    ' UNION ALL keeps duplicates and joins columns by position, so the billed lab
                    ' part that follows must list its columns in exactly the order used above.
                    SelectSQL += "union all "
                End If
                ' Billed lab part. Its SELECT list and joins repeat the "NSTab" query, but
                ' rejection columns are blank and samplecollection is not joined.
                SelectSQL += " SELECT distinct initcap(SALUTATION.sac_alias|| '.' ||patient.PTC_PTNAME) PTC_PTNAME, "
                SelectSQL += "       patient.pt_no, "
                SelectSQL += "       NVL (patient.PTC_MOBILE, '') PTC_MOBILE, "
                SelectSQL += "       Patient.PTC_SEX, "
                SelectSQL += "       DECODE (NVL (patient.PTN_YEARAGE, 0),  "
                SelectSQL += "               0, '', patient.PTN_YEARAGE || 'Y ') "
                SelectSQL += "       || DECODE (NVL (patient.PTN_MONTHAGE, 0), "
                SelectSQL += "                  0, '', "
                SelectSQL += "                  patient.PTN_MONTHAGE || 'M ') "
                SelectSQL += "       || DECODE (NVL (patient.PTN_DAYAGE, 0), "
                SelectSQL += "                  0, '', "
                SelectSQL += "                  patient.PTN_DAYAGE || 'D ') "
                SelectSQL += "          AS PtAge, "
                SelectSQL += "       Billdetl.BMD_DATE, "
                SelectSQL += "      (select max(patprocdreqmst.prd_date) from patprocdreqmst where patprocdreqmst.bmc_slno=Billdetl.bmc_slno)  prd_date, "
                SelectSQL += "       tsd_checkdate, "
                SelectSQL += "       billdetl.bmc_slno, "
                SelectSQL += "       prodescription.CLINICALPROCCODE, "
                SelectSQL += "       DECODE ( "
                SelectSQL += "          testresult.TSC_CHECKED, "
                SelectSQL += "          'Y', 'Completed', "
                SelectSQL += "          DECODE ( "
                SelectSQL += "             testresult.TSC_entered, "
                SelectSQL += "             'Y', 'Completed but not checked', "
                SelectSQL += "             DECODE ( "
                SelectSQL += "                NVL (testresult.SMC_SLNO, 'N'), "
                SelectSQL += "                'N', DECODE (NVL (billdetl.bmc_slno, 'N'), "
                SelectSQL += "                             'N', 'Pending', decode(nvl(billdetl.bmc_cancel,'N'),'C', 'Bill cancelled', "
                SelectSQL += "                             'Bill generated')), "
                SelectSQL += "                'Sample Collected But Not Entered'))) "
                SelectSQL += "          result, "
                SelectSQL += "       '' Bmc_nursremark, "
                SelectSQL += "      NVL (tsc_pdcodesub, testresult.pd_Code) tsc_pdcodesub, "
                SelectSQL += "       tsc_RSLTINFORMEDPATIENTRem remark, "
                SelectSQL += "       NVL (TSC_CHECKED, 'N') TSC_CHECKED, "
                ' The DocList check and the pharmacysettings lookup behave exactly as in the
                ' "NSTab" branch above.
                If DocList <> Nothing Then
                    SelectSQL += " prodescription.pdc_desc pdc_desc,prodescription.pdc_desc subPdc_Desc,"
                Else
                    SelectSQL += " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=" & AddParam("pDoCode", DoCode) & " "

                    SelectSQL += "AND PHC_MHCODE   =" & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & " ),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc) pdc_desc,"

                    SelectSQL += " NVL ( (SELECT (DECODE( (SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=" & AddParam("pDoCode", DoCode) & " "

                    SelectSQL += " AND PHC_MHCODE  =" & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & "),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc))   FROM prodescription     WHERE pd_code = tsc_pdcodesub), prodescription.pdc_desc)  subPdc_Desc,"

                End If
                SelectSQL += "       DECODE ( "
                SelectSQL += "          testresult.TSC_CHECKED, "
                SelectSQL += "          'Y', DECODE (NVL (TSC_RSLTINFORMEDPATIENT, 'N'), 'Y', 'Yes', 'No')) "
                SelectSQL += "          TSC_RSLTINFORMEDPATIENT, "
                SelectSQL += "       billdetl.pd_Code, "
                SelectSQL += "       testresult.BMC_CNT, "
                SelectSQL += "       DECODE (testresult.TSC_CHECKED, "
                SelectSQL += "               'Y', DECODE (NVL (TDC_DOCTORVIEW, 'N'), 'Y', 'Yes', 'No')) "
                SelectSQL += "          TDC_DOCTORVIEW, "
                SelectSQL += "       tgn_no, "
                SelectSQL += "       'N' bmc_nursmarked, "
                SelectSQL += "       'L' TYPE, "
                SelectSQL += "       SYSDATE bmd_nursmarkeddt, "
                SelectSQL += "       -1 SCAN_NO, "
                SelectSQL += "       doctor.doc_name AS DocName ,bmc_do_code as DoCode,'N' PAC_DENAIL,'' PAC_DENAILREM, '' PR_SLNO "
                ' Blank values here keep the column count equal to the request and radiology parts
                ' of the union.
                SelectSQL += " ,''  REJECTSTATUS, '' NSC_DESC, '' NS_CODE, '' REJECTREASON "
                SelectSQL += " ,TSN_RESULT,TSN_FROM_NORM ,TSN_TO_NORM,PANIC_FROM,PANIC_TO,nvl(billmast.ip_no,'') ip_no,nvl(billmast.vsc_slno,'') vsc_slno,nvl(billmast.bmc_ipop,'') bmc_ipop,nvl(testresult.TSC_RESULTHIDE,'N') TSC_RESULTHIDE"


                SelectSQL += " FROM   billmast,Billdetl, testresult, doctor, patient,SALUTATION, prodescription "

                If callfrom = "NS" Then
                    SelectSQL += ",ipadmiss,Nurstation,Bed "
                End If

                SelectSQL += "WHERE     billdetl.bmc_slno=testresult.bmc_slno(+) "
                SelectSQL += "and  patient.SA_CODE=SALUTATION.SA_CODE(+)  "
                SelectSQL += "and  billmast.bmc_slno = billdetl.bmc_slno "
                SelectSQL += "and  Billdetl.pd_code = testresult.pd_code(+) "
                SelectSQL += "and billdetl.BMC_cnt = testresult.BMC_cnt(+) "
                SelectSQL += "and testresult.tsc_Vieweddocode= doctor.do_code(+) "
                SelectSQL += "and billmast.pt_no = Patient.pt_no "
                SelectSQL += "and billdetl.pd_code=prodescription.pd_code "
                ' Only lab lines reach this part; radiology and procedure lines are picked up by
                ' the scan-result part further down.
                SelectSQL += "and prodescription.CLINICALPROCCODE = 'LAB' "

                If Not DoCode = Nothing AndAlso Not DoCode = "All" Then
                    SelectSQL += "and BILLDETL.BMC_DO_CODE=" & AddParam("pDoCode", DoCode) & " "
                End If

                ' For "EMRIP" bills are limited to doctors linked to the session user with an
                ' inpatient link (a null udc_opip counts as 'I'). The IP bill filter is added as
                ' well when BillType is "IP".
                If callfrom = "EMRIP" Then
                    SelectSQL += "and BILLDETL.BMC_DO_CODE in (select do_code from userdrlink where nvl(udc_opip,'I')='I' and UD_MHCODE=" & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & " and US_CODE=" & AddParam("pUserCode", HttpContext.Current.Session("UserCode")) & ")"

                    If BillType = "IP" Then
                        SelectSQL += " and nvl(billmast.bmc_ipop,'I')= 'I' "
                    End If
                End If
                ' The OP filter here is appended again by the general BillType check below; the
                ' repeat gives the same rows.
                If callfrom = "EMROP" And BillType = "OP" Then
                    SelectSQL += " and nvl(billmast.bmc_ipop,'O')= 'O' "
                End If
                ' For "CD" the user's outpatient doctor links (a null udc_opip counts as 'O')
                ' replace the doctor filter only when no single doctor was chosen.
                If callfrom = "CD" And (DoCode = Nothing Or DoCode = "All") Then
                    SelectSQL += "and BILLDETL.BMC_DO_CODE in (select do_code from userdrlink where UD_MHCODE=" & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & " and US_CODE=" & AddParam("pUserCode", HttpContext.Current.Session("UserCode")) & " AND  nvl(udc_opip,'O')='O')"
                End If

                ' Same current-admission patient set as in the request part, applied here to the
                ' bill's patient.
                If callfrom = "NSHOME" Then
                    SelectSQL += " AND billmast.pt_no IN (SELECT IPADMISS.PT_NO pt_no FROM IPADMISS,rmall,bed,nurstation WHERE  ipadmiss.ip_no= rmall.ip_no "
                    SelectSQL += "AND rmall.bd_code= bed.bd_code AND bed.ns_code = nurstation.ns_Code AND "
                    SelectSQL += "ipadmiss.IPC_MHCODE= " & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & "  AND nurstation.ou_code = " & AddParam("pOuCode", OuCode) & " AND IPADMISS.IPC_STATUS IS NULL "
                    SelectSQL += "AND rmall.rmc_relesetype IS NULL AND rmall.rmc_occupby = 'P' )"
                End If

                If PatientNo.Length > 0 Then
                    SelectSQL += " AND billmast.pt_no = " & AddParam("pPatientNo", PatientNo) & " "
                End If
                If PatientName.Length > 0 Then
                    SelectSQL += "AND UPPER(patient.ptc_ptname) like '%' || " & AddParam("pPatientName", PatientName.ToUpper) & " || '%' "
                End If
                ' Whole-day range on the bill date, built the same way as the "NSTab" filter.
                If FromDate > DateTime.MinValue Then
                    SelectSQL += " AND Billdetl.BMD_DATE BETWEEN "
                    SelectSQL += " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                    SelectSQL += " TO_DATE ('" & If(ToDate = Nothing, Date.MaxValue, ToDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                End If
                If callfrom = "NS" Then
                    SelectSQL += " AND ipadmiss.ip_no = billmast.ip_no "
                    SelectSQL += " AND ipadmiss.BD_CODE = Bed.BD_CODE "
                    SelectSQL += " AND Bed.NS_CODE = Nurstation.NS_CODE "
                    If nurStation <> "" Then
                        SelectSQL += " AND Nurstation.NS_CODE like '%' || " & AddParam("pNurStation", nurStation) & " || '%' "
                    End If
                End If

                If BillType = "OP" Then
                    SelectSQL += " and nvl(billmast.bmc_ipop,'O')= 'O'"
                ElseIf BillType = "IP" Then
                    SelectSQL += " and nvl(billmast.bmc_ipop,'I')= 'I'"
                End If

                ' Status 1 is untouched results, 2 is checked but not yet doctor-viewed, 3 is
                ' viewed but not informed, and 4 is informed. Status 0 and 7 add no filter, so lab
                ' rows of every state appear.
                Select Case Status
                    Case 1
                        SelectSQL += " and nvl(TSC_CHECKED,'N') = 'N' AND NVL(TDC_DOCTORVIEW, 'N') = 'N' AND NVL(TSC_RSLTINFORMEDPATIENT, 'N') = 'N' "
                    Case 2
                        SelectSQL += " and nvl(TDC_DOCTORVIEW,'N') = 'N' and nvl(TSC_CHECKED,'N') = 'Y' "
                    Case 3
                        SelectSQL += "  AND nvl(TSC_CHECKED,'N') = 'Y' AND NVL(TDC_DOCTORVIEW, 'N') = 'Y'  AND NVL(TSC_RSLTINFORMEDPATIENT, 'N') = 'N' "
                    Case 4
                        SelectSQL += " AND nvl(TSC_CHECKED,'N') = 'Y' AND NVL(TDC_DOCTORVIEW, 'N') = 'Y' AND NVL(TSC_RSLTINFORMEDPATIENT, 'N') = 'Y' "
                    ' Status 5 keeps checked, unviewed results outside the normal range or flagged
                    ' abnormal. For example, with a range of 70 to 110 a result of 125 passes
                    ' because 125 > 110.
                    Case 5
                        SelectSQL += " and nvl(TDC_DOCTORVIEW,'N') = 'N' and nvl(TSC_CHECKED,'N') = 'Y' "
                        SelectSQL += " And (TSN_RESULT <TSN_FROM_NORM Or TSN_RESULT > TSN_TO_NORM or nvl(tsc_Abnormal,'N')='Y') "

                    ' Status 6 keeps panic values, with the limits inclusive. With PANIC_FROM 40
                    ' and PANIC_TO 400, a result of 35 passes because 35 <= 40. Rows where either
                    ' limit is 0 are excluded even when tsc_Panic is 'Y'.
                    Case 6
                        SelectSQL += " and nvl(TDC_DOCTORVIEW,'N') = 'N' and nvl(TSC_CHECKED,'N') = 'Y' "
                        SelectSQL += " And (TSN_RESULT <=PANIC_FROM Or TSN_RESULT >= PANIC_TO  or nvl(tsc_Panic,'N')='Y' ) "
                        SelectSQL += " AND PANIC_FROM <> 0 AND PANIC_TO <> 0 "
                    Case 7

                    ' Status 8 keeps every checked result not yet viewed by a doctor, with no
                    ' range test.
                    Case 8

                        SelectSQL += " and nvl(TDC_DOCTORVIEW,'N') = 'N' and nvl(TSC_CHECKED,'N') = 'Y' "
                End Select

                ' The radiology and procedure part is added only for Status values other than 5 to
                ' 8, because those statuses filter on lab result ranges that scan rows do not
                ' have.
                If Not Status = 5 And Not Status = 6 And Not Status = 7 And Not Status = 8 Then
                    SelectSQL += "union all "
                    SelectSQL += "SELECT initcap(SALUTATION.sac_alias|| '.' ||patient.PTC_PTNAME) PTC_PTNAME, "
                    SelectSQL += "       patient.pt_no, "
                    SelectSQL += "       NVL (patient.PTC_MOBILE, '') PTC_MOBILE, "
                    SelectSQL += "       patient.PTC_SEX, "
                    SelectSQL += "       DECODE (NVL (patient.PTN_YEARAGE, 0), "
                    SelectSQL += "               0, '', "
                    SelectSQL += "               patient.PTN_YEARAGE || 'Y ') "
                    SelectSQL += "       || DECODE (NVL (patient.PTN_MONTHAGE, 0), "
                    SelectSQL += "                  0, '', "
                    SelectSQL += "                  patient.PTN_MONTHAGE || 'M ') "
                    SelectSQL += "       || DECODE (NVL (patient.PTN_DAYAGE, 0), "
                    SelectSQL += "                  0, '', "
                    SelectSQL += "                  patient.PTN_DAYAGE || 'D ') "
                    SelectSQL += "          AS PtAge, "
                    SelectSQL += "       billdetl.BMD_DATE, "
                    SelectSQL += "       (select max(patprocdreqmst.prd_date) from patprocdreqmst where patprocdreqmst.bmc_slno=Billdetl.bmc_slno)  prd_date, "
                    ' The scan check date is aliased to tsd_checkdate so this part fills the same
                    ' position as the lab check date.
                    SelectSQL += "       SCAN_CHECKEDDATE tsd_checkdate, "
                    SelectSQL += "       billdetl.bmc_slno, "
                    SelectSQL += "       prodescription.CLINICALPROCCODE, "
                    ' Radiology status follows the scan result: checked, then entered, else bill
                    ' state. A procedure counts as "Completed" once the bill line is nurse-marked.
                    ' Any other category gives a null Result.
                    SelectSQL += "        DECODE ( "
                    SelectSQL += "          prodescription.CLINICALPROCCODE, "
                    SelectSQL += "          'RADIOLOGY', DECODE ( "
                    SelectSQL += "                          SCANRESULT.SCAN_CHECKED, "
                    SelectSQL += "                          'Y', 'Completed', "
                    SelectSQL += "                          DECODE ( "
                    SelectSQL += "                             SCANRESULT.scan_entered, "
                    SelectSQL += "                             'Y', 'completed but not checked', "
                    SelectSQL += "                             DECODE (NVL (billdetl.bmc_slno, 'N'), "
                    SelectSQL += "                                     'N', 'Pending', "
                    SelectSQL += "                                     'Bill Generated'))), "
                    SelectSQL += "          'PROCEDURE', DECODE ( "
                    SelectSQL += "                          NVL (billdetl.BMC_NURSMARKED, 'N'), "
                    SelectSQL += "                          'Y', 'Completed', "
                    SelectSQL += "                          DECODE (NVL (billdetl.bmc_slno, 'N'), "
                    SelectSQL += "                                  'N', 'Pending', decode(nvl(billdetl.bmc_cancel,'N'),'C', 'Bill cancelled', "
                    SelectSQL += "                                  'Bill Generated')))) "
                    SelectSQL += "          Result, "
                    SelectSQL += "       bmc_nursremark, "
                    SelectSQL += "       Billdetl.pd_Code tsc_pdcodesub, "
                    SelectSQL += "       SCAN_RSLTINFORMEDPATIENTRem remark, "
                    ' For procedures the nurse mark serves as the checked flag, so grid logic
                    ' reading TSC_CHECKED works for both categories.
                    SelectSQL += "       DECODE (prodescription.CLINICALPROCCODE, "
                    SelectSQL += "               'RADIOLOGY', NVL (SCANRESULT.SCAN_CHECKED, 'N'), "
                    SelectSQL += "               'PROCEDURE', NVL (billdetl.BMC_NURSMARKED, 'N')) "
                    SelectSQL += "          TSC_CHECKED, "
                    SelectSQL += "   DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=" & AddParam("pDoCode", DoCode) & " "
                    SelectSQL += "      AND PHC_MHCODE   =" & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & " ),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc) pdc_desc, "
                    SelectSQL += " NVL ( (SELECT (DECODE( (SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=" & AddParam("pDoCode", DoCode) & " "

                    SelectSQL += " AND PHC_MHCODE  =" & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & "),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc))   FROM prodescription     WHERE pd_code = tsc_pdcodesub), prodescription.pdc_desc)  subPdc_Desc,"
                    SelectSQL += "       DECODE ( "
                    SelectSQL += "          SCANRESULT.SCAN_CHECKED, "
                    SelectSQL += "          'Y', DECODE (NVL (SCAN_RSLTINFORMEDPATIENT, 'N'), 'Y', 'Yes', 'No')) "
                    SelectSQL += "          TSC_RSLTINFORMEDPATIENT, "
                    SelectSQL += "       Billdetl.pd_Code, "
                    SelectSQL += "       Billdetl.BMC_CNT, "
                    SelectSQL += "       DECODE (SCANRESULT.SCAN_CHECKED, "
                    SelectSQL += "               'Y', DECODE (NVL (SCAN_DOCTORVIEW, 'N'), 'Y', 'Yes', 'No')) "
                    SelectSQL += "          TDC_DOCTORVIEW, "
                    ' The constant 100000 and type 'R' separate these rows from lab rows, which
                    ' carry their own tgn_no and type 'L'.
                    SelectSQL += "       100000 tgn_no, "
                    SelectSQL += "       NVL (bmc_nursmarked, 'N') bmc_nursmarked, "
                    SelectSQL += "       'R' TYPE, "
                    SelectSQL += "       bmd_nursmarkeddt, "
                    SelectSQL += "       Scanresult.SCAN_NO, "
                    SelectSQL += "       doctor.doc_name AS DocName ,bmc_do_code as DoCode,'N' PAC_DENAIL,'' PAC_DENAILREM, '' PR_SLNO, ''  REJECTSTATUS, '' NSC_DESC, '' NS_CODE, '' REJECTREASON, "
                    SelectSQL += " 0 TSN_RESULT,0 TSN_FROM_NORM ,0 TSN_TO_NORM,0 PANIC_FROM,0 PANIC_TO,nvl(billmast.ip_no,'') ip_no,nvl(billmast.vsc_slno,'') vsc_slno,nvl(billmast.bmc_ipop,'') bmc_ipop,'N' TSC_RESULTHIDE "
                    ' Joins the bill lines to scanresult instead of testresult; the nurse-station
                    ' tables are added as in the lab part.
                    SelectSQL += "  FROM prodescription,       patient,SALUTATION,       Billdetl,       scanresult,       doctor, Billmast "
                    If callfrom = "NS" Then
                        SelectSQL += ",ipadmiss,Nurstation,Bed "
                    End If

                    SelectSQL += " WHERE       Billdetl.pd_code = prodescription.pd_code  "
                    SelectSQL += "AND  patient.SA_CODE=SALUTATION.SA_CODE(+)  "
                    SelectSQL += "            and BILLMAST.BMC_SLNO = billdetl.bmc_slno  "
                    SelectSQL += "       AND Billmast.pt_no = Patient.pt_no         "
                    ' Scan results are outer-joined on bill number, test code and line count, like
                    ' lab results.
                    SelectSQL += "       AND Billdetl.pd_code = scanresult.pd_code(+) "
                    SelectSQL += "       AND Billdetl.bmc_slno = scanresult.bmc_slno(+) "
                    SelectSQL += "       AND billdetl.BMC_cnt = scanresult.BMC_cnt(+) "
                    ' Because this condition carries (+), it is part of the outer join: only scan
                    ' rows without a sub-test code join, and bill lines with no such row still
                    ' appear with null scan columns.
                    SelectSQL += "       AND SCANRESULT.TSC_PDCODESUB(+)  IS NULL "
                    SelectSQL += "       AND scanresult.SRC_Vieweddocode = doctor.do_code(+)  "
                    SelectSQL += "       AND prodescription.CLINICALPROCCODE IN ('RADIOLOGY', 'PROCEDURE')   "
                    If Not DoCode = Nothing AndAlso Not DoCode = "All" Then
                        SelectSQL += "       AND Billdetl.bmc_do_code = " & AddParam("pDoCode", DoCode) & " "
                    End If

                    If callfrom = "NSHOME" Then
                        SelectSQL += " AND billmast.pt_no IN (SELECT IPADMISS.PT_NO pt_no FROM IPADMISS,rmall,bed,nurstation WHERE  ipadmiss.ip_no= rmall.ip_no "
                        SelectSQL += "AND rmall.bd_code= bed.bd_code AND bed.ns_code = nurstation.ns_Code AND "
                        SelectSQL += "ipadmiss.IPC_MHCODE= " & AddParam("pHoCode", HttpContext.Current.Session("HoCode")) & "  AND nurstation.ou_code = " & AddParam("pOuCode", OuCode) & " AND IPADMISS.IPC_STATUS IS NULL "
                        SelectSQL += "AND rmall.rmc_relesetype IS NULL AND rmall.rmc_occupby = 'P' )"
                    End If

                    If PatientNo.Length > 0 Then
                        SelectSQL += " AND Billmast.pt_no = " & AddParam("pPatientNo", PatientNo) & " "
                    End If
                    If PatientName.Length > 0 Then
                        SelectSQL += "AND UPPER(patient.ptc_ptname) like '%' || " & AddParam("pPatientName", PatientName.ToUpper) & " || '%' "
                    End If
                    If FromDate > DateTime.MinValue Then
                        SelectSQL += " AND Billdetl.BMD_DATE BETWEEN "
                        SelectSQL += " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                        SelectSQL += " TO_DATE ('" & If(ToDate = Nothing, Date.MaxValue, ToDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If callfrom = "NS" Then
                        SelectSQL += " AND ipadmiss.ip_no = billmast.ip_no "
                        SelectSQL += " AND ipadmiss.BD_CODE = Bed.BD_CODE "
                        SelectSQL += " AND Bed.NS_CODE = Nurstation.NS_CODE "
                        If nurStation <> "" Then
                            SelectSQL += " AND Nurstation.NS_CODE like '%' || " & AddParam("pNurStation", nurStation) & " || '%' "
                        End If
                    End If

                    If BillType = "OP" Then
                        SelectSQL += " and nvl(billmast.bmc_ipop,'O')= 'O' "
                    ElseIf BillType = "IP" Then
                        SelectSQL += " and nvl(billmast.bmc_ipop,'I')= 'I' "
                    End If

                    ' Status 1 to 3 match the lab meanings. Case 4 requires checked and informed
                    ' but, unlike the lab part, does not test doctor view. Status 0 adds no
                    ' filter.
                    Select Case Status
                        Case 1
                            SelectSQL += " and nvl(SCAN_CHECKED,'N') = 'N' AND NVL(SCAN_DOCTORVIEW, 'N') = 'N' AND NVL(SCAN_RSLTINFORMEDPATIENT, 'N') = 'N' "
                        Case 2
                            SelectSQL += " and nvl(SCAN_DOCTORVIEW,'N') = 'N' and nvl(SCAN_CHECKED,'N') = 'Y' "
                        Case 3
                            SelectSQL += " and nvl(SCAN_CHECKED,'N') = 'Y' AND NVL(SCAN_DOCTORVIEW, 'N') = 'Y' AND NVL(SCAN_RSLTINFORMEDPATIENT, 'N') = 'N'  "
                        Case 4
                            SelectSQL += " And nvl(SCAN_CHECKED,'N') = 'Y' AND NVL(SCAN_RSLTINFORMEDPATIENT, 'N') = 'Y' "
                    End Select
                End If

                ' The ORDER BY applies to the whole union. For "Billed", unbilled request rows
                ' have a null BMD_DATE, which Oracle sorts first in descending order.
                If DateType = "Billed" Then
                    SelectSQL += "ORDER BY BMD_DATE DESC, pdc_desc "
                Else
                    ' For Status 0 and 1 the request date is used, because only it is filled for
                    ' both unbilled requests and billed lines.
                    If Status = 1 Or Status = 0 Then
                        SelectSQL += "ORDER BY PRD_DATE DESC, pdc_desc "
                    Else
                        SelectSQL += "ORDER BY BMD_DATE DESC, pdc_desc "
                    End If
                End If

            End If

            ' The command already holds every parameter that AddParam bound while the text was
            ' built, so text and parameters must come from the same call.
            oCmd1.CommandText = SelectSQL

            ' DataTable.Load reads every row and builds the columns from the reader's schema, so
            ' the column names are the aliases chosen in the first SELECT of the union.
            Using orset As OracleDataReader = oCmd1.ExecuteReader
                dt.Load(orset)
            End Using


            ' Closing here returns the connection before the result is handed back; Finally
            ' disposes it again on every path.
            oConn1.Close()

            Return dt
        Catch ex As Exception
            ' Logs the class and method names, the exception message and the request URL through
            ' the app settings, so the caller receives no exception.
            ObjAppSettings.SaveTextToFile("Method : " & _
                                     System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
             System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                      HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing instead of an empty table on any failure, including SQL errors
            ' and a missing session, and must check for it.
            Return Nothing
        Finally
            ' Runs after both Return statements, so the command and connection are released
            ' whether the query succeeded or failed.
            oCmd1.Dispose()
            oConn1.Dispose()
        End Try
    End Function

#End Region

End Class
