' Reads nursing-station lookups and procedure worklists from an Oracle database over OleDb and
' returns each result as a DataTable. Each public method opens its own connection from
' AppSettings.GetConnectionString, builds SQL text, binds any values to positional ? placeholders
' in the order they appear in the text, loads a reader into a DataTable, and disposes the command
' and connection in Finally. On an exception a method logs through AppSettings.SaveTextToFile and
' returns Nothing, so callers must treat Nothing as failure, which is different from an empty
' table. GetItems and GetPatientBillAsDt read the hospital code from the ASP.NET session key
' hoCode, and every error path reads the request URL, so these methods depend on a live
' HttpContext. No connection or command is shared between calls; the only instance state is
' sClinicalUser.
Imports System.Data
Imports System.Data.OleDb
Imports FentaVo.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Web
''' <summary>
''' Has no constructor logic, and each method is independent of the others, so they can be called in
''' any order on one instance.
''' </summary>
Public Class NSProcedureDAL
    ''' <summary>
    ''' Overwritten from AppSettings.GetClinicalUser at the start of GetItems and
    ''' GetProcedureFrequencyList, so it holds whatever the most recent of those calls fetched.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Returns active nursing stations (NSC_STATUS = 'Y') whose description contains _sFilter,
    ''' ignoring case, ordered by description, with columns NS_CODE, NSC_DESC and OU_CODE.
    ''' </summary>
    Public Function GetNursingStations(Optional ByVal _sFilter As String = "") As DataTable
        Dim dTbl As New DataTable
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim sSql As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            sSql = " SELECT NURSTATION.NS_CODE,NURSTATION.NSC_DESC,NURSTATION.OU_CODE FROM NURSTATION"
            sSql += " WHERE NSC_STATUS='Y' "
            ' The filter is placed inside the literal rather than bound as a parameter, so it is
            ' trimmed, upper-cased and has each single quote doubled first: a filter of ab'c
            ' becomes AB''C. An empty filter gives LIKE '%%', which matches every row whose
            ' NSC_DESC is not null.
            sSql &= " AND UPPER(NSC_DESC) like '%" & _sFilter.Trim().ToUpper.Replace("'", "''") & "%' "
            sSql += " ORDER BY NURSTATION.NSC_DESC ASC"
            objCommand.CommandText = sSql
            ' DataTable.Load builds the table's columns from the reader's schema, so the column
            ' names are the selected names.
            Using rdr As OleDbDataReader = objCommand.ExecuteReader()
                dTbl.Load(rdr)
            End Using
            Return dTbl
        Catch ex As Exception
            ' Logs the class name, the method name, the exception message and the current
            ' request's raw URL. This reads HttpContext.Current.Request, so the method has to run
            ' inside a web request.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A Nothing result means failure; a successful query with no matches still returns an
            ' empty table.
            Return Nothing
        Finally
            ' Finally runs on both the Return and the Catch path, so the connection is released
            ' either way.
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active users whose USC_NAME contains _sFilter, ignoring case, and optionally only
    ''' the one whose US_CODE equals Uscode exactly. RealName falls back to USC_NAME when
    ''' USC_REALNAME is null.
    ''' </summary>
    Public Function GetUsers(Optional ByVal _sFilter As String = "", Optional ByVal Uscode As String = "") As DataTable
        Dim dTbl As New DataTable
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim sSql As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            sSql = " SELECT USERS.US_CODE,USERS.USC_NAME,USERS.USC_ALIAS,nvl(USC_REALNAME,USC_NAME) RealName FROM USERS"
            sSql += " WHERE USC_STATUS = 'Y' "
            ' The name filter is escaped by doubling quotes, in the same way as in
            ' GetNursingStations, because it is spliced into the text. The user code below is
            ' bound as a parameter instead.
            sSql &= " AND UPPER(USC_NAME) like '%" & _sFilter.Trim().ToUpper.Replace("'", "''") & "%' "
            ' When Uscode is empty, the condition is left out entirely rather than bound as an
            ' empty value, so every matching user is returned.
            If Uscode <> "" Then
                sSql &= " AND US_CODE=? "
                ' OleDb binds ? placeholders by position, not by name. This query has only this
                ' one placeholder.
                objCommand.Parameters.AddWithValue("?", Uscode)
            End If
            sSql += " ORDER BY USERS.USC_NAME ASC "
            objCommand.CommandText = sSql
            Using rdr As OleDbDataReader = objCommand.ExecuteReader()
                dTbl.Load(rdr)
            End Using
            Return dTbl
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds the nursing worklist of requested investigations for the session's hospital code.
    ''' When _callFrom is SampleCount or _CallTab is NSTab, it returns only laboratory items whose
    ''' sample was rejected. Otherwise it returns laboratory items filtered by Status and, when
    ''' _callFrom is empty and Status is neither 5 nor 7, appends radiology and procedure items with
    ''' UNION ALL. Each optional filter is added only when it is supplied, and its value is bound
    ''' right after its text is appended, which keeps the parameter order the same as the
    ''' placeholder order.
    ''' </summary>
    Public Function GetItems(Optional ByVal PatientNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal DateType As String = "", Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal NurseStation As String = "", Optional ByVal User As String = "", Optional ByVal Status As Integer = 1, Optional ByVal _callFrom As String = "", Optional ByVal _Outlet As String = "", Optional ByVal _NSCode As String = "", Optional ByVal _CallTab As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim dTbl As New DataTable
        Dim sSql As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            ' Refreshes the shared field before any SQL is built.
            sClinicalUser = objAppSettings.GetClinicalUser
            objCommand.Connection = objConnection
            ' Rejected-sample branch: Status is not consulted here, and the checks added below are
            ' fixed.
            If _callFrom = "SampleCount" Or _CallTab = "NSTab" Then
                ' Oracle treats a null in || as empty text, so a patient without a salutation
                ' still gets a name, with a leading dot. initcap then capitalises the first letter
                ' of each word.
                sSql = " SELECT Distinct initcap(SALUTATION.sac_alias|| '.' ||patient.PTC_PTNAME) PTC_PTNAME,  "
                sSql += "       patient.pt_no,nvl(patient.PTC_MOBILE,'') PTC_MOBILE,PTC_SEX, "
                ' PtAge joins the year, month and day parts and drops any part that is null or
                ' zero. For example, ages 5, 0 and 3 give '5Y 3D '.
                sSql += "   decode(nvl(patient.PTN_YEARAGE,0),0,'',patient.PTN_YEARAGE ||'Y ') || decode(nvl(patient.PTN_MONTHAGE,0),0,'',patient.PTN_MONTHAGE || 'M ') || decode(nvl(patient.PTN_DAYAGE,0),0,'',patient.PTN_DAYAGE ||'D ') as PtAge,"
                sSql += "       BMD_DATE, "
                sSql += "       prd_date, "
                sSql += "       tsd_checkdate, "
                sSql += "       Nurstation.OU_CODE,Nurstation.NS_CODE,"
                sSql += "       patprocdreqmst.US_CODE,"
                sSql += "       Bed.NS_CODE,"
                sSql += "       billdetl.bmc_slno, "
                sSql += "       prodescription.CLINICALPROCCODE, "
                sSql += "       prodescription.pdc_desc, "
                ' Result is resolved in priority order. A cancelled request wins first. Then a
                ' checked result gives Completed, and an entered result gives Completed but not
                ' checked. If there is no sample number and no bill, the value is Pending. With a
                ' bill, it is Bill cancelled when the bill's cancel flag is 'C' and Bill generated
                ' otherwise. If a sample number exists, it is Sample Collected But Not Entered.
                sSql += "        DECODE(NVL(patprocdreqmst.PRC_CANCEL,'N'),'C','Request Cancelled', DECODE (testresult.TSC_CHECKED,'Y', 'Completed', DECODE ( "
                sSql += "             testresult.TSC_entered, "
                sSql += "             'Y', 'Completed but not checked', "
                sSql += "             DECODE ( NVL (testresult.SMC_SLNO, 'N'), "
                sSql += "                'N', DECODE (NVL (patprocdreqdet.bmc_slno, 'N'), "
                sSql += "                             'N', 'Pending', decode(nvl(billdetl.bmc_cancel,'N'),'C', 'Bill cancelled', "
                sSql += "                             'Bill generated')), "
                sSql += "                'Sample Collected But Not Entered')))) "
                sSql += "          result, "
                ' Constant columns such as Bmc_nursremark, bmc_nursmarked, TYPE 'L' and SCAN_NO
                ' keep this column list identical to the lists in the other branch, so consumers
                ' read one row shape.
                sSql += "       '' Bmc_nursremark, "
                sSql += "       NVL(tsc_pdcodesub,patprocdreqdet.pd_Code) tsc_pdcodesub, "
                ' The scalar subquery looks up the description of the sub-test code. When there is
                ' no sub-test, or it has no description, the main procedure description is used.
                sSql += "       NVL((SELECT pdc_desc "
                sSql += "          FROM prodescription "
                sSql += "         WHERE pd_code = tsc_pdcodesub),prodescription.pdc_desc) subPdc_Desc, "
                sSql += "       tsc_RSLTINFORMEDPATIENTRem remark, "
                sSql += "       nvl(TSC_CHECKED,'N') TSC_CHECKED, "
                ' DECODE has no default here, so the column holds Yes or No only when the result
                ' is checked, and null otherwise. TDC_DOCTORVIEW below follows the same rule.
                sSql += "       DECODE (testresult.TSC_CHECKED,'Y',Decode(NVL(TSC_RSLTINFORMEDPATIENT,'N'),'Y','Yes','No')) TSC_RSLTINFORMEDPATIENT, "
                sSql += "       patprocdreqdet.pd_Code, "
                sSql += "       testresult.BMC_CNT, "
                sSql += "       DECODE (testresult.TSC_CHECKED,'Y',Decode(NVL(TDC_DOCTORVIEW,'N'),'Y','Yes','No')) TDC_DOCTORVIEW, "
                sSql += "       tgn_no, "
                sSql += "       'N' bmc_nursmarked, "
                sSql += "       'L' TYPE, "
                sSql += "       SYSDATE bmd_nursmarkeddt, "
                sSql += "       -1 SCAN_NO, "
                sSql += "       doctor.doc_name as DocName, "
                sSql += "       Users.USC_NAME,bmc_do_code as DoCode, "
                ' Every row from this branch carries the fixed text 'Sample Rejected' together
                ' with the sample collection's cancel reason.
                sSql += " 'Sample Rejected' REJECTSTATUS,Nurstation.NSC_DESC,SAMPLECOLLECTION.SMC_CANCELREASON AS REJECTREASON "
                sSql += "  FROM patprocdreqmst, "
                sSql += "       patprocdreqdet, "
                sSql += "       prodescription, "
                sSql += "       patient,SALUTATION, "
                sSql += "       Billdetl, "
                sSql += "       testresult, "
                sSql += "       doctor, "
                sSql += "       Nurstation,"
                sSql += "       Bed, "
                sSql += "       Users, "
                sSql += "       samplecollection "
                sSql += " WHERE     patprocdreqmst.pr_slno = patprocdreqdet.pr_slno "
                ' In Oracle's outer-join notation, (+) marks the optional side. Patients without a
                ' salutation, unbilled items and items without test results still join.
                sSql += "       AND  patient.SA_CODE=SALUTATION.SA_CODE(+)  "
                sSql += "       AND prodescription.pd_code = patprocdreqdet.pd_code "
                sSql += "       AND patprocdreqmst.pt_no = Patient.pt_no "
                sSql += "       AND patprocdreqmst.BD_CODE = Bed.BD_CODE "
                sSql += "       AND Bed.NS_CODE = Nurstation.NS_CODE"
                ' Only LAB procedures are listed in this branch.
                sSql += "       AND prodescription.CLINICALPROCCODE = 'LAB' "
                sSql += "       AND patprocdreqdet.bmc_slno = Billdetl.bmc_slno(+) "
                sSql += "       AND billdetl.BMC_cnt = testresult.BMC_cnt(+) "
                sSql += "       AND patprocdreqdet.pd_code = Billdetl.pd_Code(+) "
                sSql += "       AND Billdetl.pd_code = testresult.pd_code(+) "
                sSql += "       AND Billdetl.bmc_slno = testresult.bmc_slno(+) "
                sSql += "       and testresult. tsc_Vieweddocode = doctor.do_code(+) "
                sSql += "       AND Nurstation.OU_CODE = patprocdreqmst.OU_CODE "
                sSql += "       AND Users.US_CODE = patprocdreqmst.US_CODE"
                ' The sample collection row is matched on the bill serial, the sub-test code and
                ' the count together.
                sSql += "       AND testresult.BMC_SLNO = samplecollection.BMC_SLNO(+) "
                sSql += "       AND testresult.tsc_pdcodesub = samplecollection.SMC_TSCPDCODE(+) "
                sSql += "       AND testresult.BMC_CNT = samplecollection.BMC_CNT(+) "
                ' This is the first placeholder, so the hospital code must be the first parameter
                ' added. Convert.ToString turns a missing session value into an empty string, and
                ' Oracle treats that as null, so no row would match.
                sSql += "       AND patprocdreqdet.PDC_MHCODE = ? "
                objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
                If PatientNo.Length > 0 Then
                    ' The value is bound and wrapped in % inside SQL, so a partial patient number
                    ' matches anywhere in pt_no, and any % or _ the caller types acts as a LIKE
                    ' wildcard.
                    sSql += " AND patprocdreqmst.pt_no like '%' || ? || '%' "
                    objCommand.Parameters.AddWithValue("?", PatientNo)
                End If
                If PatientName.Length > 0 Then
                    sSql += "AND UPPER(patient.ptc_ptname) like '%' || ? || '%'"
                    ' The name is upper-cased in .NET because the column side is compared through
                    ' UPPER.
                    objCommand.Parameters.AddWithValue("?", PatientName.ToUpper())
                End If

                ' An omitted Date defaults to Nothing, which is Date.MinValue, so the range is
                ' applied only when FromDate is later than that. ToDate is not checked and is used
                ' as given. DateType "Billed" selects the bill date, and any other value selects
                ' the request date.
                If FromDate > Nothing Then
                    If DateType = "Billed" Then
                        sSql += " AND Billdetl.BMD_DATE BETWEEN "
                    Else
                        sSql += " AND prd_date BETWEEN "
                    End If
                    ' InvariantCulture keeps the separators as slashes on any server culture, so
                    ' the text matches the TO_DATE mask. The range runs from 00:00:00 on FromDate
                    ' to 23:59:59 on ToDate, which covers both whole days.
                    sSql += " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                    sSql += " TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                End If
                ' Keeps results whose sample was not accepted and that carry no sample number.
                sSql += " AND NVL (testresult.TSC_SMPACCEPTED, 'N') <> 'Y' "
                sSql += " AND testresult.SMC_SLNO IS NULL "
                ' Only this branch filters by outlet.
                If _Outlet <> String.Empty Then
                    sSql += " AND Nurstation.OU_CODE = ? "
                    objCommand.Parameters.AddWithValue("?", _Outlet)
                End If
                If User.Length > 0 Then
                    ' The user code is matched as a substring, just like the nurse-station code
                    ' below.
                    sSql += " AND patprocdreqmst.US_CODE like '%' || ? || '%' "
                    objCommand.Parameters.AddWithValue("?", User)
                End If
                If NurseStation.Length > 0 Then
                    sSql += " AND Nurstation.NS_CODE like '%' || ? || '%' "
                    objCommand.Parameters.AddWithValue("?", NurseStation)
                End If
                ' These three fixed checks match Status 1 in the other branch: not checked, not
                ' viewed by a doctor, and the patient not informed.
                sSql += " AND NVL (TSC_CHECKED, 'N') = 'N' "
                sSql += " AND NVL (TDC_DOCTORVIEW, 'N') = 'N' "
                sSql += " AND NVL (TSC_RSLTINFORMEDPATIENT, 'N') = 'N' "
                ' This condition has no (+), so rows with no samplecollection match are dropped.
                ' The earlier samplecollection outer joins therefore keep only rows whose
                ' collection is marked 'C'.
                sSql += " AND samplecollection.SMC_CANCEL = 'C' "
                ' Newest bill date first, then by procedure description.
                sSql += " ORDER BY BMD_DATE DESC, pdc_desc   "
            Else
                ' Laboratory half of the general worklist; it has the same column list and joins
                ' as the rejected branch, but without samplecollection.
                sSql = " SELECT Distinct  initcap(SALUTATION.sac_alias|| '.' ||patient.PTC_PTNAME) PTC_PTNAME , "
                sSql += "       patient.pt_no,nvl(patient.PTC_MOBILE,'') PTC_MOBILE,PTC_SEX, "
                sSql += "   decode(nvl(patient.PTN_YEARAGE,0),0,'',patient.PTN_YEARAGE ||'Y ') || decode(nvl(patient.PTN_MONTHAGE,0),0,'',patient.PTN_MONTHAGE || 'M ') || decode(nvl(patient.PTN_DAYAGE,0),0,'',patient.PTN_DAYAGE ||'D ') as PtAge,"
                sSql += "       BMD_DATE, "
                sSql += "       prd_date, "
                sSql += "       tsd_checkdate, "
                sSql += "       Nurstation.OU_CODE,Nurstation.NS_CODE,"
                sSql += "       patprocdreqmst.US_CODE,"
                sSql += "       Bed.NS_CODE,"
                sSql += "       billdetl.bmc_slno, "
                sSql += "       prodescription.CLINICALPROCCODE, "
                sSql += "       prodescription.pdc_desc, "
                sSql += "        DECODE(NVL(patprocdreqmst.PRC_CANCEL,'N'),'C','Request Cancelled', DECODE (testresult.TSC_CHECKED,'Y', 'Completed', DECODE ( "
                sSql += "             testresult.TSC_entered, "
                sSql += "             'Y', 'Completed but not checked', "
                sSql += "             DECODE ( NVL (testresult.SMC_SLNO, 'N'), "
                sSql += "                'N', DECODE (NVL (patprocdreqdet.bmc_slno, 'N'), "
                sSql += "                             'N', 'Pending', decode(nvl(billdetl.bmc_cancel,'N'),'C', 'Bill cancelled', "
                sSql += "                             'Bill generated')), "
                sSql += "                'Sample Collected But Not Entered')))) "
                sSql += "          result, "
                sSql += "       '' Bmc_nursremark, "
                sSql += "       NVL(tsc_pdcodesub,patprocdreqdet.pd_Code) tsc_pdcodesub, "
                sSql += "       NVL((SELECT pdc_desc "
                sSql += "          FROM prodescription "
                sSql += "         WHERE pd_code = tsc_pdcodesub),prodescription.pdc_desc) subPdc_Desc, "
                sSql += "       tsc_RSLTINFORMEDPATIENTRem remark, "
                sSql += "       nvl(TSC_CHECKED,'N') TSC_CHECKED, "
                sSql += "       DECODE (testresult.TSC_CHECKED,'Y',Decode(NVL(TSC_RSLTINFORMEDPATIENT,'N'),'Y','Yes','No')) TSC_RSLTINFORMEDPATIENT, "
                sSql += "       patprocdreqdet.pd_Code, "
                sSql += "       testresult.BMC_CNT, "
                sSql += "       DECODE (testresult.TSC_CHECKED,'Y',Decode(NVL(TDC_DOCTORVIEW,'N'),'Y','Yes','No')) TDC_DOCTORVIEW, "
                sSql += "       tgn_no, "
                sSql += "       'N' bmc_nursmarked, "
                sSql += "       'L' TYPE, "
                sSql += "       SYSDATE bmd_nursmarkeddt, "
                sSql += "       -1 SCAN_NO, "
                sSql += "       doctor.doc_name as DocName, "
                sSql += "       Users.USC_NAME,bmc_do_code as DoCode, "
                ' Reject columns are empty here so that the row shape matches the rejected branch.
                sSql += "       '' " & " REJECTSTATUS, Nurstation.NSC_DESC, '' REJECTREASON "
                sSql += "  FROM patprocdreqmst, "
                sSql += "       patprocdreqdet, "
                sSql += "       prodescription, "
                sSql += "       patient,SALUTATION, "
                sSql += "       Billdetl, "
                sSql += "       testresult, "
                sSql += "       doctor, "
                sSql += "       Nurstation,"
                sSql += "       Bed, "
                sSql += "       Users "
                sSql += " WHERE     patprocdreqmst.pr_slno = patprocdreqdet.pr_slno "
                sSql += "       AND  patient.SA_CODE=SALUTATION.SA_CODE(+)  "
                sSql += "       AND prodescription.pd_code = patprocdreqdet.pd_code "
                sSql += "       AND patprocdreqmst.pt_no = Patient.pt_no "
                sSql += "       AND patprocdreqmst.BD_CODE = Bed.BD_CODE "
                sSql += "       AND Bed.NS_CODE = Nurstation.NS_CODE"
                sSql += "       AND prodescription.CLINICALPROCCODE = 'LAB' "
                sSql += "       AND patprocdreqdet.bmc_slno = Billdetl.bmc_slno(+) "
                sSql += "       AND billdetl.BMC_cnt = testresult.BMC_cnt(+) "
                sSql += "       AND patprocdreqdet.pd_code = Billdetl.pd_Code(+) "
                sSql += "       AND Billdetl.pd_code = testresult.pd_code(+) "
                sSql += "       AND Billdetl.bmc_slno = testresult.bmc_slno(+) "
                sSql += "       and testresult. tsc_Vieweddocode = doctor.do_code(+) "
                sSql += "       AND Nurstation.OU_CODE = patprocdreqmst.OU_CODE "
                sSql += "       AND Users.US_CODE = patprocdreqmst.US_CODE"
                ' Again the first placeholder, so the hospital code is bound first.
                sSql += "       AND patprocdreqdet.PDC_MHCODE = ? "
                objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
                If PatientNo.Length > 0 Then
                    sSql += " AND patprocdreqmst.pt_no like '%' || ? || '%' "
                    objCommand.Parameters.AddWithValue("?", PatientNo)
                End If
                If PatientName.Length > 0 Then
                    sSql += "AND UPPER(patient.ptc_ptname) like '%' || ? || '%'"
                    objCommand.Parameters.AddWithValue("?", PatientName.ToUpper())
                End If

                ' Same date-range logic as in the rejected branch.
                If FromDate > Nothing Then
                    If DateType = "Billed" Then
                        sSql += " AND Billdetl.BMD_DATE BETWEEN "
                    Else
                        sSql += " AND prd_date BETWEEN "
                    End If
                    sSql += " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                    sSql += " TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                End If

                If User.Length > 0 Then
                    sSql += " AND patprocdreqmst.US_CODE like '%' || ? || '%' "
                    objCommand.Parameters.AddWithValue("?", User)
                End If
                If NurseStation.Length > 0 Then
                    sSql += " AND Nurstation.NS_CODE like '%' || ? || '%' "
                    objCommand.Parameters.AddWithValue("?", NurseStation)
                End If

                ' Status selects a stage of the result: 1 means pending, 2 means checked but not
                ' viewed, 3 means viewed but the patient not informed, 4 means all three done, and
                ' 5 means checked but not viewed with the value outside the normal range. Any
                ' other value adds no stage filter.
                Select Case Status
                    Case 1
                        sSql += " and nvl(TSC_CHECKED,'N') = 'N' AND NVL(TDC_DOCTORVIEW, 'N') = 'N' AND NVL(TSC_RSLTINFORMEDPATIENT, 'N') = 'N' "
                    Case 2
                        sSql += " and nvl(TDC_DOCTORVIEW,'N') = 'N' and nvl(TSC_CHECKED,'N') = 'Y' "
                    Case 3
                        sSql += "  AND nvl(TSC_CHECKED,'N') = 'Y' AND NVL(TDC_DOCTORVIEW, 'N') = 'Y'  AND NVL(TSC_RSLTINFORMEDPATIENT, 'N') = 'N' "
                    Case 4
                        sSql += " AND nvl(TSC_CHECKED,'N') = 'Y' AND NVL(TDC_DOCTORVIEW, 'N') = 'Y' AND NVL(TSC_RSLTINFORMEDPATIENT, 'N') = 'Y' "
                    Case 5
                        sSql += " and nvl(TDC_DOCTORVIEW,'N') = 'N' and nvl(TSC_CHECKED,'N') = 'Y' "
                        ' A result below TSN_FROM_NORM or above TSN_TO_NORM qualifies. When a
                        ' bound or the result is null, that comparison is unknown and does not
                        ' qualify the row.
                        sSql += " And (TSN_RESULT <TSN_FROM_NORM Or TSN_RESULT > TSN_TO_NORM) "
                    Case Else
                End Select

                ' The radiology and procedure half is added only when _callFrom is empty and
                ' Status is neither 5 nor 7. For example, Status 1 gets both halves, Status 5 gets
                ' laboratory rows only, and Status 7 gets unfiltered laboratory rows only.
                If _callFrom = String.Empty AndAlso (Status <> 5 AndAlso Status <> 7) Then
                    ' UNION ALL needs the same number of columns, with compatible types, in the
                    ' same order, so changing one column list means changing the other. Only the
                    ' first SELECT is DISTINCT, and UNION ALL keeps any duplicates from this half.
                    sSql += "UNION ALL "
                    sSql += " SELECT  initcap(SALUTATION.sac_alias|| '.' ||patient.PTC_PTNAME) PTC_PTNAME , "
                    sSql += "       patient.pt_no,nvl(patient.PTC_MOBILE,'') PTC_MOBILE,patient.PTC_SEX, "
                    sSql += "   decode(nvl(patient.PTN_YEARAGE,0),0,'',patient.PTN_YEARAGE ||'Y ') || decode(nvl(patient.PTN_MONTHAGE,0),0,'',patient.PTN_MONTHAGE || 'M ') || decode(nvl(patient.PTN_DAYAGE,0),0,'',patient.PTN_DAYAGE ||'D ') as PtAge,"
                    sSql += "       BMD_DATE, "
                    sSql += "       prd_date, "
                    ' The scan check date is aliased to tsd_checkdate to line up with the
                    ' laboratory half; in a UNION, the first query's column names are the ones
                    ' returned.
                    sSql += "       SCAN_CHECKEDDATE tsd_checkdate, "
                    sSql += "       Nurstation.OU_CODE,Nurstation.NS_CODE,"
                    sSql += "       patprocdreqmst.US_CODE,"
                    sSql += "       Bed.NS_CODE,"
                    sSql += "       billdetl.bmc_slno, "
                    sSql += "       prodescription.CLINICALPROCCODE, "
                    sSql += "       prodescription.pdc_desc, "
                    ' RADIOLOGY rows follow the scan result. Checked gives Completed, entered
                    ' gives completed but not checked, no bill gives Pending, a cancelled bill
                    ' gives Bill cancelled, and otherwise the value is Bill Generated. PROCEDURE
                    ' rows give Completed when the nurse has marked the bill line, Pending when
                    ' there is no bill, and Bill Generated otherwise. The letter case of some
                    ' texts differs from the laboratory half.
                    sSql += "       DECODE(NVL(patprocdreqmst.PRC_CANCEL,'N'),'C','Request Cancelled',DECODE ( prodescription.CLINICALPROCCODE, 'RADIOLOGY',"
                    sSql += "                DECODE ( SCANRESULT.SCAN_CHECKED, 'Y', 'Completed', "
                    sSql += "                          DECODE ( SCANRESULT.scan_entered, 'Y', 'completed but not checked', "
                    sSql += "                             DECODE (NVL (patprocdreqdet.bmc_slno, 'N'), 'N', 'Pending', decode(nvl(billdetl.bmc_cancel,'N'),'C', 'Bill cancelled', 'Bill Generated')))), "
                    sSql += "          'PROCEDURE', DECODE (  NVL (billdetl.BMC_NURSMARKED, 'N'), 'Y', 'Completed', DECODE (NVL (billdetl.bmc_slno, 'N'), "
                    sSql += "                                  'N', 'Pending',  'Bill Generated'))))  Result, "
                    sSql += "       bmc_nursremark, "
                    sSql += "       patprocdreqdet.pd_Code tsc_pdcodesub, "
                    sSql += "       prodescription.pdc_desc subPdc_Desc, "
                    sSql += "       SCAN_RSLTINFORMEDPATIENTRem remark, "
                    ' For radiology, TSC_CHECKED is the scan's checked flag. For procedures it is
                    ' the nurse-marked flag, so one column drives both item types.
                    sSql += "       DECODE ( prodescription.CLINICALPROCCODE,'RADIOLOGY', nvl ( SCANRESULT.SCAN_CHECKED,'N'), 'PROCEDURE', NVL (billdetl.BMC_NURSMARKED, 'N')) TSC_CHECKED , "
                    sSql += "       DECODE (SCANRESULT.SCAN_CHECKED,'Y',Decode(NVL(SCAN_RSLTINFORMEDPATIENT,'N'),'Y','Yes','No')) TSC_RSLTINFORMEDPATIENT, "
                    sSql += "       patprocdreqdet.pd_Code, "
                    sSql += "       Billdetl.BMC_CNT, "
                    sSql += "       DECODE (SCANRESULT.SCAN_CHECKED,'Y',Decode(NVL(SCAN_DOCTORVIEW,'N'),'Y','Yes','No')) TDC_DOCTORVIEW, "
                    sSql += "       100000 tgn_no, "
                    sSql += "       NVL (bmc_nursmarked, 'N') bmc_nursmarked, "
                    ' TYPE 'R' marks rows from this half, while laboratory rows carry 'L'.
                    sSql += "       'R' TYPE, "
                    sSql += "       bmd_nursmarkeddt, "
                    sSql += "       Scanresult.SCAN_NO, "
                    sSql += "       doctor.doc_name as DocName, "
                    sSql += "       Users.USC_NAME,bmc_do_code as DoCode, "
                    sSql += "       ''  REJECTSTATUS, Nurstation.NSC_DESC, '' REJECTREASON "
                    sSql += "  FROM patprocdreqmst, "
                    sSql += "       patprocdreqdet, "
                    sSql += "       prodescription, "
                    sSql += "       patient,SALUTATION, "
                    sSql += "       Billdetl, "
                    sSql += "       scanresult, "
                    sSql += "       Bed,  "
                    sSql += "       doctor,"
                    sSql += "       Nurstation,"
                    sSql += "       Users"
                    sSql += " WHERE     patprocdreqmst.pr_slno = patprocdreqdet.pr_slno "
                    sSql += "       AND  patient.SA_CODE=SALUTATION.SA_CODE(+)  "
                    sSql += "       AND prodescription.pd_code = patprocdreqdet.pd_code "
                    ' The doctor is the one recorded as having viewed the scan, joined optionally.
                    sSql += "       AND doctor.do_code(+) = scanresult.SRC_Vieweddocode "
                    sSql += "       AND patprocdreqmst.pt_no = Patient.pt_no "
                    sSql += "       AND patprocdreqmst.BD_CODE = Bed.BD_CODE "
                    sSql += "       AND Bed.NS_CODE = Nurstation.NS_CODE"
                    ' Both radiology and procedure items come from this single half.
                    sSql += "       AND prodescription.CLINICALPROCCODE IN ('RADIOLOGY', 'PROCEDURE') "
                    sSql += "       AND patprocdreqdet.bmc_slno = Billdetl.bmc_slno(+) "
                    sSql += "       AND patprocdreqdet.pd_code = Billdetl.pd_Code(+) "
                    sSql += "       AND Billdetl.pd_code = scanresult.pd_code(+) "
                    sSql += "       AND Billdetl.bmc_slno = scanresult.bmc_slno(+) "
                    sSql += "       AND billdetl.BMC_cnt = scanresult.BMC_cnt(+) "
                    sSql += "       AND patprocdreqdet.PDC_MHCODE = ? "
                    ' Positional placeholders each need their own value, so the hospital code is
                    ' bound a second time. It is added here, after the first half's filters,
                    ' because that is where its ? falls in the text.
                    objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
                    ' Keeps only scan results without a sub-code. Rows with no scan result also
                    ' pass, because the outer-joined column is null.
                    sSql += "       AND SCANRESULT.TSC_PDCODESUB IS NULL "
                    sSql += "       AND Nurstation.OU_CODE = patprocdreqmst.OU_CODE "
                    sSql += "       AND Users.US_CODE = patprocdreqmst.US_CODE "

                    ' These filters repeat the laboratory half's filters, and their values are
                    ' bound again in the order of this half's text.
                    If PatientNo.Length > 0 Then
                        sSql += " AND patprocdreqmst.pt_no like '%' || ? || '%' "
                        objCommand.Parameters.AddWithValue("?", PatientNo)
                    End If

                    If PatientName.Length > 0 Then
                        sSql += " AND UPPER(patient.ptc_ptname) like '%' || ? || '%'"
                        objCommand.Parameters.AddWithValue("?", PatientName.ToUpper())
                    End If

                    If FromDate > Nothing Then
                        If DateType = "Billed" Then
                            sSql += " AND Billdetl.BMD_DATE BETWEEN "
                        Else
                            sSql += " AND prd_date BETWEEN "
                        End If
                        sSql += " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                        sSql += " TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                    End If
                    If User.Length > 0 Then
                        sSql += " AND patprocdreqmst.US_CODE like '%' || ? || '%' "
                        objCommand.Parameters.AddWithValue("?", User)
                    End If
                    If NurseStation.Length > 0 Then
                        sSql += " AND Nurstation.NS_CODE like '%' || ? || '%' "
                        objCommand.Parameters.AddWithValue("?", NurseStation)
                    End If

                    ' The stage filters use the scan columns. Status 4 here requires checked and
                    ' informed but, unlike the laboratory filter, does not test doctor view.
                    Select Case Status
                        Case 1
                            sSql += " and nvl(SCAN_CHECKED,'N') = 'N' AND NVL(SCAN_DOCTORVIEW, 'N') = 'N' AND NVL(SCAN_RSLTINFORMEDPATIENT, 'N') = 'N' "
                        Case 2
                            sSql += " and nvl(SCAN_DOCTORVIEW,'N') = 'N' and nvl(SCAN_CHECKED,'N') = 'Y' "
                        Case 3
                            sSql += " and nvl(SCAN_CHECKED,'N') = 'Y' AND NVL(SCAN_DOCTORVIEW, 'N') = 'Y' AND NVL(SCAN_RSLTINFORMEDPATIENT, 'N') = 'N'  "
                        Case 4
                            sSql += " And nvl(SCAN_CHECKED,'N') = 'Y' AND NVL(SCAN_RSLTINFORMEDPATIENT, 'N') = 'Y' "
                        Case Else
                    End Select
                End If
                ' The ORDER BY sorts the combined result, and it refers to output column names
                ' taken from the first SELECT.
                sSql += "ORDER BY BMD_DATE DESC, pdc_desc   "
            End If
            objCommand.CommandText = sSql
            Using rdr As OleDbDataReader = objCommand.ExecuteReader()
                dTbl.Load(rdr)
            End Using
            objConnection.Close()
            Return dTbl
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns inpatient procedure requests for the session hospital code that have no bill serial
    ''' yet and are not cancelled. Each row has the patient photo name, outlet, doctor, priority and
    ''' formatted dates, and the rows are sorted by priority, then by newest order date, then by
    ''' patient number.
    ''' </summary>
    Public Function GetPatientBillAsDt(ByVal sFilterConditions As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dTbl As New DataTable
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim sSql As String = ""

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            Dim dtPhoto As New DataTable
            sSql &= "   SELECT  patient.PTC_PATIENTIMAGENAME as PtPhoto,patprocdreqmst.ou_CODE,IPADMISS.PT_NO,to_char(patprocdreqmst.pRD_DATE,'dd/MM/yyyy hh24:mi:ss') PRD_DATE, OUTLET.OUC_DESC ,  "
            ' PRC_PRIORITY defaults to 'L' when it is null, and every row is labelled with
            ' ptc_type 'IP'.
            sSql &= "   patprocdreqmst.pR_SLNO pR_SLNO,initcap(IPADMISS.PTC_PTNAME) PTC_PTNAME,'','N','',  nvl(PRC_PRIORITY,'L') PRC_PRIORITY,  'IP' ptc_type,' ' pttype, "
            ' An admission type of 'C' shows as Cash, and every other type shows as Inpatient.
            sSql &= "   decode(IPADMISS.PTC_TYPE, 'C', 'Cash', 'Inpatient') PaymentMOde, "
            ' The order date falls back to the request date, so PRD_ORDERED_DATE is never null
            ' when a request date exists.
            sSql &= "   patprocdreqmst.INS_SLNO,'' lb_CODE,   initcap(DOC_NAME) DOC_NAME,DOCTOR.DO_CODE ,to_char(nvl(PRD_ORDERED_DATE,patprocdreqmst.pRD_DATE),'dd/MM/yyyy hh24:mi:ss') PRD_ORDERED_DATE , "
            sSql &= "   SALUTATION.SAC_ALIAS ,patprocdreqmst.pk_code,'N' ptc_inhouse,(select OUTLET.OUC_DESC  from outlet where OUTLET.OU_CODE (+)=PATPROCDREQMST.LB_CODE )outlets"
            sSql &= "   FROM patprocdreqmst,IPADMISS,doctor,patient,OUTLET,salutation"
            sSql &= "   WHERE   ( patprocdreqmst.BMC_SLNO IS NULL) AND  patprocdreqmst.IP_NO = IPADMISS.IP_NO and doctor.do_code = patprocdreqmst.do_code and "
            sSql &= "   patient.pt_no = ipadmiss.pt_no and  OUTLET.OU_CODE(+) = patprocdreqmst.ou_CODE and  PATIENT.SA_CODE = SALUTATION.SA_CODE  and"
            sSql &= "   patprocdreqmst.pRC_CANCEL IS NULL  AND nvl(PRC_CANCEL,'N')='N' and patprocdreqmst.PRC_MHCODE=? "
            ' Bound to the single placeholder in the fixed text.
            objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            ' sFilterConditions is inserted verbatim after the hospital code condition, so it must
            ' begin with a connector such as AND. Any ? it contained would have no value bound. An
            ' empty string leaves the fixed conditions alone.
            sSql &= sFilterConditions & " order by PRC_PRIORITY, to_date(PRD_ORDERED_DATE, 'DD-MM-RR HH24:MI:SS') desc,PT_NO"

            objCommand.CommandText = sSql
            Using dr1 As OleDbDataReader = objCommand.ExecuteReader
                dTbl.Load(dr1)
            End Using
            Return dTbl
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active frequency masters whose alias contains sFilter, ignoring case, ordered by
    ''' alias. An empty filter matches every active row whose alias is not null.
    ''' </summary>
    Public Function GetProcedureFrequencyList(Optional sFilter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim dTbl As New DataTable
        Dim sSql As String = ""
        Dim sFreqList As String = ""

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            objCommand.Connection = objConnection
            sSql = " Select FM_CODE,FMC_DESC, FMC_ALIAS from freqmast where"
            sSql &= " upper(FMC_ALIAS) like '%' || ? || '%' and "
            ' Added before the status text is appended, which matches the position of its ? in the
            ' final statement.
            objCommand.Parameters.AddWithValue("?", sFilter.ToUpper())
            sSql += "   FMC_STATUS='Y' order by FMC_ALIAS "
            objCommand.CommandText = sSql
            Using dr1 As OleDbDataReader = objCommand.ExecuteReader
                dTbl.Load(dr1)
            End Using
            objConnection.Close()
            Return dTbl
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the timed entries of one frequency, with columns FreqCode, FreqName and FreqTime;
    ''' the time is formatted on a 12-hour clock with AM or PM.
    ''' </summary>
    Public Function GetPrescFreqSubDetails(FMCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim userCode As String
        Dim sSql As String = ""
        Dim dt As New DataTable
        userCode = ""
        ' The columns are created before loading. The query's quoted aliases keep this exact case
        ' in Oracle, so Load fills these columns instead of adding new ones. A frequency with no
        ' entries returns an empty table with these three columns.
        dt.Columns.Add("FreqCode")
        dt.Columns.Add("FreqName")
        dt.Columns.Add("FreqTime")
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            userCode = objAppSettings.GetClinicalUser
            sSql = "SELECT FM_CODE ""FreqCode"",FMC_DESC ""FreqName"",to_char(FMN_TIME,'hh:mi:ss AM') ""FreqTime"" FROM FREQDETL WHERE FM_CODE=?"
            ' A Nothing code is bound as an empty string.
            objCommand.Parameters.AddWithValue("?", If(FMCode, ""))
            objCommand.CommandText = sSql
            Using dr1 As OleDbDataReader = objCommand.ExecuteReader
                dt.Load(dr1)
                dr1.Close()
            End Using
            Return dt
        Catch ex As Exception
            ' The Catch has no Return, so when the query fails the function ends and returns
            ' Nothing.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            ' Closing before Dispose runs on both paths; Dispose alone would also release the
            ' connection.
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
End Class
