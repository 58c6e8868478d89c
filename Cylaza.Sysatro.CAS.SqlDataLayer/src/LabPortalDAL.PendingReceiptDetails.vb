' Runs one Oracle query through OLE DB that lists lab sample collections in a request-date range,
' joined to procedure, sample type, patient, salutation, group and referring doctor. Each
' non-blank filter appends a condition to the SQL text, and the acceptance flag picks accepted or
' not-yet-accepted dispatched samples. Rows come back in a DataTable; any failure is logged and
' yields Nothing.
Imports System.Windows
Imports System.IO
Imports Cylaza.Sysatro.CAS.CoreServices
Imports Cylaza.Sysatro.CAS.Oracle.SqlDataLayer.ClassDbFunctions

Partial Public Class LabPortalDAL

#Region "LabPortal Web Site"


    Public Function GetLabPendingReceiptDetails(ByVal FDate As Date, ByVal ToDate As Date, ByVal SelLbCode As String, ByVal MhCode As String, _
                                                                              ByVal RhCode As String, Optional ByVal patientId As String = "", _
                                                                              Optional ByVal PatientName As String = "", Optional ByVal SampleId As String = "", _
                                                                              Optional ByVal MobileNo As String = "", Optional ByVal RefClinicId As String = "", Optional ByVal sAccepted As String = "") As DataTable

        Dim oMySetting As New AppSettings
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim oConnection As New System.Data.OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim oDataTable As New DataTable

        Dim sFClinicalSMC_RLBCODE As String
        sFClinicalSMC_RLBCODE = oMySetting.GetClinicalUser
        Try
            oConnection.ConnectionString = oMySetting.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection

            ' Several columns get fixed aliases (bm_no, BMD_DATE, sub, MainAlias), and the
            ' constants 'R' and 'OP' are added, so callers read these names rather than the table
            ' columns.
            sSql = " Select  A.pr_slno bmc_slno,A.smc_slno,A.SMC_MARKED,A.SMC_DATE,C.SMC_DESC,A.PD_CODE,A.SMC_TSCPDCODE,PRN_ITEMSLNO,d.pdc_desc sub, "
            sSql = sSql & "     f.pt_no,f.ptc_ptname ptc_name,E.PRD_DATE BMD_DATE,f.ptn_yearage,f.ptn_monthage,f.ptn_dayage,f.ptc_sex,A.pr_slno bm_no,'R' BMC_CACR, "
            sSql = sSql & "     G.SAC_DESC Prefix,'OP' bmc_ipop,h.pgc_alias,b.PDC_BARCODECHAR,I.DOC_NAME,f.ptc_servno,b.SM_CODE,b.PDC_ALIAS MainAlias,A.SMC_MHCODE,b.pdc_desc, "
            sSql = sSql & "     f.PTC_MOBILE,f.PTC_REFCLINICPTNO REFCLINICID     "
            ' Oracle's (+) makes sample type and salutation outer joins, so a row with neither
            ' still returns with blank columns; every other join drops unmatched rows.
            sSql = sSql & "      from LPSampleCollection A,Prodescription B,SampleType C ,prodescription d,patprocdreqmst e,patient f,salutation g,progroup h,refdoctor i "
            sSql = sSql & "     where A.pd_code=B.pd_code and b.SM_CODE=C.SM_CODE(+) and A.SMC_CANCEL is null "
            sSql = sSql & "     and A.SMC_TSCPDCODE=d.pd_code and a.pr_slno=e.pr_slno "
            sSql = sSql & "     and e.pt_no=f.pt_no and F.SA_CODE=g.sa_code(+) "
            sSql = sSql & "     and B.PG_CODE=h.pg_code and e.PRC_RFDOCODE=I.DO_CODE "

            ' The range runs from midnight of FDate to 23:59:59 of ToDate, so both end days are
            ' covered whole whatever their time part.
            sSql = sSql & "       AND (e.prd_date) >= TO_DATE ('" & New ClassDbFunctions().GetDateString(FDate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql & "       AND (e.prd_date) <= TO_DATE ('" & New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"

            ' Code filters match exactly after trimming; doubling each quote keeps the value
            ' inside the SQL literal.
            If RhCode.Trim.Length > 0 Then
                sSql = sSql & "      and e.PRC_RHCODE  ='" & RhCode.Trim.Replace("'", "''") & "' "
            End If
            If SelLbCode.Trim.Length > 0 Then
                sSql = sSql & "      and A.SMC_LABOUTLET  ='" & SelLbCode.Trim.Replace("'", "''") & "' "
            End If
            ' Both sides are uppercased and the value is wrapped in % wildcards, so a mobile entry
            ' of 987 matches any number containing those digits.
            If patientId.Trim.Length <> 0 Then
                sSql &= " AND  UPPER(f.Pt_No) LIKE '%" & patientId.ToUpper.Replace("'", "''") & "%'  "
            End If
            If PatientName.Trim.Length > 0 Then
                sSql &= "  AND UPPER(f.PTC_PTNAME) LIKE '%" & PatientName.ToUpper.Replace("'", "''") & "%'"
            End If
            If MobileNo.Trim.Length > 0 Then
                sSql &= "  AND UPPER(f.PTC_MOBILE) LIKE '%" & MobileNo.ToUpper.Replace("'", "''") & "%'"
            End If
            If SampleId.Trim.Length > 0 Then
                sSql &= "  AND UPPER(A.smc_slno) LIKE '%" & SampleId.ToUpper.Replace("'", "''") & "%'"
            End If
            If RefClinicId.Trim.Length > 0 Then
                sSql &= "  AND UPPER(f.PTC_REFCLINICPTNO) LIKE '%" & RefClinicId.ToUpper.Replace("'", "''") & "%'"
            End If

            ' Only the exact value "Y" selects accepted samples; the default empty string or
            ' anything else selects those with SMC_ACCEPTED null, so a stored 'N' appears in
            ' neither list.
            If sAccepted = "Y" Then
                sSql += "      and A.SMC_DISPATCHED='Y' and nvl(A.SMC_ACCEPTED,'N')='Y' "
            Else
                sSql += "      and A.SMC_DISPATCHED='Y' and A.SMC_ACCEPTED is null "
            End If

            sSql += "     order by smc_slno,prn_itemslno "

            oCommand.CommandText = sSql

            Using objOdrObj As System.Data.OleDb.OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(objOdrObj)
            End Using
            oConnection.Close()
            Return oDataTable

        Catch exp As Exception
            ' The log text reads the current web request's raw URL, so this path expects to run
            ' inside an HTTP request.
            oMySetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            ' Nothing means failure, while an empty table means no matches.
            Return Nothing
        Finally
            ' Disposal runs on success and failure alike; on success the connection was already
            ' closed.
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

#End Region


End Class
