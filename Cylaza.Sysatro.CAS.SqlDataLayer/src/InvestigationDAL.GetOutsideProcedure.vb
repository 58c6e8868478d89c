' Builds and runs one Oracle query through OleDb that lists lab procedures on patients' bills
' whose results were done outside, are checked, and belong to the hospital held in the web
' session's HoCode, then returns them as a DataTable. GetOutsideProcedure appends SQL fragments
' and their positional "?" parameters side by side, so each AddWithValue call must come in the
' same order as its placeholder in the final text. The callfrom value picks both the doctor filter
' and whether the nursing-station tables are joined. The method reads HoCode and UserCode from
' HttpContext.Current.Session, so it needs a live web request.
Imports Cylaza.Sysatro.CAS.CoreObjects
Imports System.Data.OleDb
Imports System.Web
Partial Public Class InvestigationDAL

#Region "Get Outside Lab Investigations"
    ''' <summary>
    ''' Gets the checked Lab Investigations done outside for the given filters
    ''' </summary>
    ''' <returns>The checked outside Investigations for the Patient - Procedure as Data Table</returns>
    Public Function GetOutsideProcedure(Optional ByVal DoCode As String = Nothing, Optional ByVal PatientNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal DateType As String = "", Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal Status As Integer = 1, Optional ByVal nurStation As String = "", Optional ByVal callfrom As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable

        Dim strQuery As String = ""
        Dim strCurrentUser As String = ""
        Try
            cn.ConnectionString = oAppSettings.GetConnectionString
            cn.Open()

            ' sClinicalUser is not a local, so each call overwrites it; it is put straight in
            ' front of pharmacysettings and PHYCATEGORYMAST as a prefix to those table names.
            sClinicalUser = oAppSettings.GetClinicalUser
            cmd.Connection = cn

            strQuery += " SELECT initcap(salutation.sac_alias) || ' '|| initcap(patient.ptc_ptname) ptc_ptname, "
            strQuery += "       patient.pt_no, "
            strQuery += "       NVL (patient.PTC_MOBILE, '') PTC_MOBILE, "
            strQuery += "       Patient.PTC_SEX, "
            ' Each age part is shown only when non-zero, e.g. year 34, month 0, day 5 gives "34Y
            ' 5D ".
            strQuery += "       DECODE (NVL (patient.PTN_YEARAGE, 0),  "
            strQuery += "               0, '', patient.PTN_YEARAGE || 'Y ') "
            strQuery += "       || DECODE (NVL (patient.PTN_MONTHAGE, 0), "
            strQuery += "                  0, '', "
            strQuery += "                  patient.PTN_MONTHAGE || 'M ') "
            strQuery += "       || DECODE (NVL (patient.PTN_DAYAGE, 0), "
            strQuery += "                  0, '', "
            strQuery += "                  patient.PTN_DAYAGE || 'D ') "
            strQuery += "          AS PtAge, "
            strQuery += "       Billdetl.BMD_DATE, "
            strQuery += "      billdetl.BM_NO, "
            strQuery += "      (select max(patprocdreqmst.prd_date) from patprocdreqmst where patprocdreqmst.bmc_slno=Billdetl.bmc_slno)  prd_date, "
            strQuery += "       tsd_checkdate, "
            strQuery += "       billdetl.bmc_slno, "
            strQuery += "       NVL (prodescription.CLINICALPROCCODE, 'LAB'), "
            ' The status is chosen in priority order: checked, then entered, then no sample (bill
            ' missing gives Pending, cancel flag 'C' gives Bill cancelled, otherwise Bill
            ' generated), and finally a sample that exists but has no entry.
            strQuery += "       DECODE ( "
            strQuery += "          testresult.TSC_CHECKED, "
            strQuery += "          'Y', 'Completed', "
            strQuery += "          DECODE ( "
            strQuery += "             testresult.TSC_entered, "
            strQuery += "             'Y', 'Completed but not checked', "
            strQuery += "             DECODE ( "
            strQuery += "                NVL (testresult.SMC_SLNO, 'N'), "
            strQuery += "                'N', DECODE (NVL (billdetl.bmc_slno, 'N'), "
            strQuery += "                             'N', 'Pending', decode(nvl(billdetl.bmc_cancel,'N'),'C', 'Bill cancelled', "
            strQuery += "                             'Bill generated')), "
            strQuery += "                'Sample Collected But Not Entered'))) "
            strQuery += "          result, "
            strQuery += "       '' Bmc_nursremark, "
            strQuery += "      NVL (testresult.tsc_pdcodesub, testresult.pd_Code) tsc_pdcodesub, "
            strQuery += "       tsc_RSLTINFORMEDPATIENTRem remark, "
            strQuery += "       NVL (TSC_CHECKED, 'N') TSC_CHECKED, "

            ' These subqueries sit in the SELECT list, which comes before FROM and WHERE in the
            ' text, so their parameters are added first. A Nothing DoCode is sent as an empty
            ' string.
            strQuery += " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code in (?)"
            strQuery += "AND PHC_MHCODE   =? ),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc) pdc_desc,"
            cmd.Parameters.AddWithValue("?", If(DoCode, ""))
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            ' The same setting decides whether a result's sub-procedure is shown by its CPT text
            ' or its plain text; when there is no sub-procedure row, NVL falls back to the main
            ' description.
            strQuery += " NVL ( (SELECT (DECODE( (SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
            strQuery += " AND PHC_MHCODE  =?),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc))   FROM prodescription     WHERE pd_code = testresult.tsc_pdcodesub), prodescription.pdc_desc)  subPdc_Desc,"
            cmd.Parameters.AddWithValue("?", If(DoCode, ""))
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            strQuery += "       DECODE ( "
            strQuery += "          testresult.TSC_CHECKED, "
            strQuery += "          'Y', DECODE (NVL (TSC_RSLTINFORMEDPATIENT, 'N'), 'Y', 'Yes', 'No')) "
            strQuery += "          TSC_RSLTINFORMEDPATIENT, "
            strQuery += "       billdetl.pd_Code, "
            strQuery += "       testresult.BMC_CNT, "
            strQuery += "       DECODE (testresult.TSC_CHECKED, "
            strQuery += "               'Y', DECODE (NVL (TDC_DOCTORVIEW, 'N'), 'Y', 'Yes', 'No')) "
            strQuery += "          TDC_DOCTORVIEW, "
            strQuery += "       tgn_no, "
            strQuery += "       'N' bmc_nursmarked, "
            strQuery += "       'L' TYPE, "
            strQuery += "       SYSDATE bmd_nursmarkeddt, "
            strQuery += "       -1 SCAN_NO, "
            strQuery += "       doctor.doc_name AS DocName, "
            strQuery += "       testresult.TSC_TESTOUTSIDEREMARKS, "
            ' A correlated subquery returns the folder name for each attached file; rows without a
            ' file get nulls through the outer join on Patientfiles.
            strQuery += "       Patientfiles.FILENAME,Patientfiles.FTP_FILENAME,Patientfiles.pd_code PatFilePdCode,(SELECT Initcap(PHY_DESC) Name FROM " & sClinicalUser & "PHYCATEGORYMAST  WHERE PHY_SLNO=Patientfiles.PHY_SLNO) CatFolderName"
            strQuery += " FROM   billmast,Billdetl, testresult, doctor, patient, prodescription,Patientfiles, salutation "
            ' The three nursing tables are added to FROM only here; their join conditions are
            ' appended further down under the same "NS" check.
            If callfrom = "NS" Then
                strQuery += ",ipadmiss,Nurstation,Bed "
            End If
            ' The (+) marks make testresult and Patientfiles optional, but the later testresult
            ' conditions without (+) drop rows that have no matching result.
            strQuery += "WHERE     billdetl.bmc_slno=testresult.bmc_slno(+) "
            strQuery += "and  billmast.bmc_slno = billdetl.bmc_slno "
            strQuery += "and  Billdetl.pd_code = testresult.pd_code(+) "
            strQuery += "and billdetl.BMC_cnt = testresult.BMC_cnt(+) "
            strQuery += "and testresult.tsc_Vieweddocode= doctor.do_code(+) "
            strQuery += "and billmast.pt_no = Patient.pt_no "
            strQuery += "and  patient.sa_code= salutation.sa_code (+) "
            strQuery += "and billdetl.pd_code=prodescription.pd_code "
            strQuery += "and prodescription.CLINICALPROCCODE = 'LAB' "
            strQuery += "and testresult.TSC_PDCODESUB=Patientfiles.TSC_PDCODESUB(+) "
            strQuery += "and testresult.bmc_slno=Patientfiles.bmc_slno(+) "
            strQuery += "and testresult.bmc_cnt=Patientfiles.bmc_cnt(+) "
            strQuery += " AND testresult.TSC_MHCODE=? "
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            If callfrom = "EMR" Then
                ' In VB a String compared with Nothing is also equal when it is empty, so the
                ' filter applies only to a non-empty DoCode.
                If Not DoCode = Nothing Then
                    strQuery += "and BILLDETL.BMC_DO_CODE in (? )"
                    cmd.Parameters.AddWithValue("?", DoCode)
                End If
            Else
                If callfrom = "CD" Then
                    ' "All" widens the list to every outpatient doctor linked to the session user
                    ' in this hospital; a null udc_opip counts as outpatient.
                    If DoCode = "All" Then
                        strQuery += "and BILLDETL.BMC_DO_CODE in (select do_code from userdrlink where nvl(udc_opip,'O')='O' and UD_MHCODE=? and US_CODE=?)"
                        cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                        cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                    Else
                        strQuery += "and BILLDETL.BMC_DO_CODE  in (? )"
                        cmd.Parameters.AddWithValue("?", If(DoCode, ""))
                    End If
                Else
                    If callfrom = "EMRIP" Then
                        ' Same as the "All" case but for inpatient links, where a null udc_opip
                        ' counts as inpatient. Any other callfrom value adds no doctor filter.
                        strQuery += "and BILLDETL.BMC_DO_CODE in (select do_code from userdrlink where nvl(udc_opip,'I')='I' and UD_MHCODE=? and US_CODE=?)"
                        cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                        cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
                    End If
                End If
            End If
         

            If PatientNo.Length > 0 Then
                strQuery += " AND billmast.pt_no = ? "
                cmd.Parameters.AddWithValue("?", PatientNo)
            End If

            If PatientName.Length > 0 Then
                ' Case-insensitive substring match: "ram" is sent as "%RAM%".
                strQuery += "AND UPPER(patient.ptc_ptname) like ?"
                cmd.Parameters.AddWithValue("?", "%" & PatientName.ToUpper & "%")
            End If

            ' An unset Date equals Date.MinValue, so the range is added only when FromDate was
            ' given; ToDate alone has no effect.
            If FromDate > Nothing Then

                strQuery += " AND Billdetl.BMD_DATE BETWEEN "

                ' Dates use the invariant culture to match the 'dd/MM/yyyy' mask. The range covers
                ' all of FromDate through ToDate 23:59:59, with no upper limit when ToDate is not given.
                strQuery += " TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') " _
                         & " AND " _
                         & " TO_DATE ('" & If(ToDate = Nothing, Date.MaxValue, ToDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "

            End If

            If callfrom = "NS" Then
                ' These joins limit rows to bills with an admission and tie each to its bed's
                ' nursing station.
                strQuery += " AND ipadmiss.ip_no = billmast.ip_no "
                strQuery += " AND ipadmiss.BD_CODE = Bed.BD_CODE "
                strQuery += " AND Bed.NS_CODE = Nurstation.NS_CODE "
                If nurStation <> "" Then
                    ' The station code is matched as a substring, so a short code can match
                    ' several stations.
                    strQuery += " AND Nurstation.NS_CODE like ? "
                    cmd.Parameters.AddWithValue("?", "%" & nurStation & "%")
                End If
            End If

            ' The checked and outside-test conditions plus the ordering are appended last so that
            ' every optional filter above sits before ORDER BY.
            strQuery += " And Nvl(Testresult.Tsc_Checked,'N') = 'Y' AND testresult.TSC_TESTOUTSIDE = 'Y' order by billmast.BMC_SLNO "
            cmd.CommandText = strQuery

            ' The reader is disposed as soon as Load has copied every row into the table.
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            cn.Close()
            Return dt


        Catch ex As Exception
            ' The log message names the method and the request's raw URL; the method then returns
            ' Nothing, so callers have to tell that case apart from an empty table.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both paths, so the connection is released even when the query fails before
            ' the Close above.
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
#End Region


End Class
