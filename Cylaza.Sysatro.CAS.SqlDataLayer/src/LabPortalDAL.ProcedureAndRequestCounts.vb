' Reporting queries for a lab portal, each scoped to a single hospital code and run over an OleDb
' connection built from the application's connection string. Every method opens its own connection
' and builds Oracle SQL text. It binds the hospital code by position to the ? placeholders, then
' loads rows into a DataTable or reads one scalar count. Date limits are written into the SQL as
' dd/MM/yyyy text using the invariant culture, and to_date reads them back with the same mask. The
' list methods log failures and return Nothing, while the hospital lookup and both count methods
' log and then throw, so callers must handle both styles.
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Web
Imports FentaVo.Sysatro.CAS.Core
Partial Public Class LabPortalDAL

    ''' <summary>
    ''' Counts billed procedures per test name and procedure group for one hospital. Lab results
    ''' (category type L, TESTRESULT entered Y) and scan results (type R, SCANRESULT entered Y) are
    ''' combined with UNION ALL, so a test name found in both halves yields two rows. COUNT(*)
    ''' counts joined rows, so a bill with several matching detail lines adds once per line.
    ''' </summary>
    Public Function GetProcedureWisecounts(ByVal refHospital As String, Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal type As String = "") As DataTable
        Dim cmdText As String = ""
        Dim Thedata As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim objClassDbFunctions As New ClassDbFunctions
        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            cmdText = "SELECT PRODESCRIPTION.PDC_DESC ""Test Name"", "
            cmdText += "  COUNT(*)""Count"", "
            cmdText += "  PROGROUP.PGC_DESC ""Procedure Group"" "
            cmdText += "FROM PROCATEGORY, "
            cmdText += "  PROGROUP, "
            cmdText += "  PRODESCRIPTION, "
            cmdText += "  BILLMAST, "
            cmdText += "  TESTRESULT, "
            cmdText += "  BILLDETL "
            cmdText += "WHERE BILLMAST.RH_CODE = ?"
            ' TRUNC drops the time of day from the bill date, so whole days are included: a bill
            ' at 18:30 on Todate still matches. An omitted Fromdate or Todate arrives as Date's
            ' default value, year 0001, and that value bounds the range.
            cmdText += "  AND TRUNC (BILLMAST.BMD_DATE) between to_date('" & Fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and to_date('" & Todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            cmdText += "AND BILLMAST.BMC_SLNO         =TESTRESULT.BMC_SLNO "
            cmdText += "AND BILLMAST.BMC_SLNO         = BILLDETL.BMC_SLNO "
            cmdText += "AND TESTRESULT.TSC_PDCODESUB  = PRODESCRIPTION. PD_CODE "
            cmdText += "AND testresult.pd_code        =billdetl.pd_code "
            cmdText += "AND PROCATEGORY.PC_CODE       =PROGROUP.PC_CODE "
            cmdText += "AND PROGROUP.PG_CODE          =PRODESCRIPTION.PG_CODE "
            cmdText += "AND PROCATEGORY.PCC_TYPE      ='L' "
            cmdText += "AND TESTRESULT.TSC_ENTERED    ='Y' "
            cmdText += "GROUP BY PROGROUP.PGC_DESC, "
            cmdText += "  PRODESCRIPTION.PDC_DESC "
            ' Each half groups on its own, and the ORDER BY after the second half sorts the
            ' combined result by the quoted Test Name alias.
            cmdText += "UNION ALL "
            cmdText += "SELECT PRODESCRIPTION.PDC_DESC ""Test Name"", "
            cmdText += "  COUNT(*)""Count"", "
            cmdText += "  PROGROUP.PGC_DESC ""Procedure Group"" "
            cmdText += "FROM PROCATEGORY, "
            cmdText += "  PROGROUP, "
            cmdText += "  PRODESCRIPTION, "
            cmdText += "  BILLMAST, "
            cmdText += "  SCANRESULT, "
            cmdText += "  BILLDETL "
            cmdText += "WHERE BILLMAST.RH_CODE = ?"
            cmdText += "  AND TRUNC (BILLMAST.BMD_DATE) between to_date('" & Fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and to_date('" & Todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            cmdText += "AND BILLMAST.BMC_SLNO         =SCANRESULT.BMC_SLNO "
            cmdText += "AND BILLMAST.BMC_SLNO         = BILLDETL.BMC_SLNO "
            cmdText += "AND SCANRESULT.PD_CODE  = PRODESCRIPTION. PD_CODE "
            cmdText += "AND SCANRESULT.pd_code        =billdetl.pd_code "
            cmdText += "AND PROCATEGORY.PC_CODE       =PROGROUP.PC_CODE "
            cmdText += "AND PROGROUP.PG_CODE          =PRODESCRIPTION.PG_CODE "
            cmdText += "AND PROCATEGORY.PCC_TYPE      ='R' "
            cmdText += "AND SCANRESULT.SCAN_ENTERED    ='Y' "
            cmdText += "GROUP BY PROGROUP.PGC_DESC, "
            cmdText += "  PRODESCRIPTION.PDC_DESC "
            cmdText += " ORDER BY ""Test Name"""
            cmd.CommandText = cmdText
            ' OleDb binds ? placeholders by position, not by name, so these two values fill the
            ' RH_CODE check in the lab half and then in the scan half. Adding or moving a ? in the
            ' text needs the same change here. If() binds an empty string when refHospital is
            ' Nothing, so the parameter always has a value.
            cmd.Parameters.AddWithValue("RH_CODE1", If(refHospital, ""))
            cmd.Parameters.AddWithValue("RH_CODE2", If(refHospital, ""))

            ' Load reads the whole result before the Using block disposes the reader, and the
            ' connection is closed only after that.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Thedata.Load(dr)
            End Using
            cn.Close()
            Return Thedata
        Catch ex As Exception
            ' The log text reads the current request's RawUrl, so this handler expects to run
            ' inside an HTTP request. After logging, the method returns Nothing rather than
            ' throwing, so callers must check for it.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposal runs on both the success and failure paths, so the connection is released
            ' even when the query throws.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists request lines for one hospital over an inclusive request-date range, optionally
    ''' narrowed by substring filters. Only requests whose cancel flag is N or null and lines whose
    ''' Pac_Mark is N or null are included. Rows are ordered by request and item serial, so each
    ''' request's lines stay together. Returns Nothing on failure.
    ''' </summary>
    Public Function GetRequestcounts(ByVal refHospital As String, Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal PatientId As String = "", Optional ByVal PatientName As String = "", Optional ByVal SampleId As String = "", Optional ByVal MobileNo As String = "", Optional ByVal RefClinicId As String = "") As DataTable
        Dim cmdText As String = ""
        Dim Thedata As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim objClassDbFunctions As New ClassDbFunctions
        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' Prodescription appears twice: promain for the ordered procedure and prosub for the
            ' sub-procedure that LPTestStatus tracks. Quoted aliases such as "Sample Number#"
            ' become the DataTable column names exactly as written, spaces and # included.
            cmdText += " Select  promain.Pdc_Desc ,prosub.Pdc_Desc  ""Procedure Name"",LPTestStatus.TSC_PDCODESUB, "
            cmdText += " Nvl(Patprocdreqdet.Prn_Qty,0) Units,   SAMPLETYPE.SMC_DESC Sample,LPTestStatus.SMC_SLNO ""Sample Number#"",  "
            cmdText += " (Patprocdreqmst.Prd_Date) ""Request Date"",   Patprocdreqdet.PRN_ITEMSLNO Itemslno,Patprocdreqmst.Pr_Slno  Promastslno, "
            cmdText += "  Patprocdreqmst.Pt_No ""Patient#"",    Patprocdreqmst.Do_Code, Doctor.Doc_Name,  "
            ' The salutation alias loses its dots, then a dot, a space and the patient name are
            ' appended, and initcap capitalises each word. An alias with a trailing dot and an
            ' upper-case name therefore come out as alias, dot, space, name, each word with one
            ' leading capital.
            cmdText += "  (SELECT initcap(REPLACE(salutation.sac_alias,'.','') || '. '  || PATIENT.PTC_PTNAME)"
            cmdText += "  FROM PATIENT,salutation   WHERE PATIENT.PT_NO(+)= Patprocdreqmst.PT_NO  "
            cmdText += "  AND PATIENT.sa_code = salutation.sa_code    ) ""PatientName"",  "
            cmdText += "  Patprocdreqdet.Pd_Code,RefDoctor.DO_CODE ""Doctor ref"" ,RefDoctor.DOC_NAME RefDocName,"
            cmdText += "  (SELECT LABOUTLET FROM MULTIHOSPITAL WHERE MH_CODE=Patprocdreqmst.PRC_MHCODE) LABOUTLET,"
            ' decode maps a Y dispatched flag to Yes, and maps N or a null flag (through NVL) to
            ' No. Any other stored value has no match and yields null. The request, sample number
            ' and sub-procedure correlation must find at most one collection row, since a scalar
            ' subquery returning several rows makes the whole query fail.
            cmdText += "   (select decode(NVl(SMC_DISPATCHED,'N'),'Y','Yes','N','No')   from LpSampleCollection "
            cmdText += "   where  LPSAMPLECOLLECTION.PR_SLNO(+) = Patprocdreqdet.Pr_Slno "
            cmdText += "    and  LPSAMPLECOLLECTION.PR_SLNO = LPTestStatus.Pr_Slno  and LPSAMPLECOLLECTION.SMC_SLNO = LPTestStatus.SMC_SLNO "
            cmdText += "    and LPSAMPLECOLLECTION.SMC_TSCPDCODE = LPTestStatus.TSC_PDCODESUB) SampleDispatched , "
            cmdText += "  PATIENT.PTC_MOBILE,patient.PTC_REFCLINICPTNO REFCLINICID "
            ' Joins are written in the WHERE clause, with Oracle's (+) marking the optional side.
            ' The master is marked optional for each detail line, but the patient, hospital and
            ' date conditions all test master columns, so a line without a master row does not
            ' reach the result.
            cmdText += "  From Patprocdreqmst  ,Patprocdreqdet ,LPTestStatus ,Prodescription promain,"
            cmdText += "  prodescription prosub ,Doctor   ,RefDoctor ,Patient ,SAMPLETYPE  "
            cmdText += "  Where Nvl( Patprocdreqmst.Prc_Cancel,'N')='N'     "
            cmdText += "  and Patprocdreqdet.Pr_Slno = Patprocdreqmst.Pr_Slno(+) and Patprocdreqmst.PT_NO = PATIENT.PT_NO  "
            cmdText += "  and Patprocdreqdet.pr_slno=LPTestStatus.pr_slno and Patprocdreqdet.PRN_ITEMSLNO=LPTestStatus.PRN_ITEMSLNO "
            cmdText += "   and  LPTestStatus.Pd_Code    =promain.Pd_Code    and  LPTestStatus.TSC_PDCODESUB    =prosub.Pd_Code   "
            ' A filter is added only when its text is not blank after Trim, but the untrimmed text
            ' goes into the pattern, so surrounding spaces are matched literally. The value is
            ' upper-cased, each single quote is doubled to stay inside the literal, and % is added
            ' on both sides for a contains match: ab'c becomes LIKE '%AB''C%'. Passing Nothing for
            ' a filter makes Trim throw, and the Catch then returns Nothing.
            If PatientId.Trim().Length() <> 0 Then
                cmdText += " AND  UPPER(PATIENT.Pt_No) LIKE '%" + PatientId.ToUpper().Replace("'", "''") + "%'  "
            End If
            If PatientName.Trim().Length() > 0 Then
                cmdText += "  AND UPPER(patient.PTC_PTNAME) LIKE '%" + PatientName.ToUpper().Replace("'", "''") + "%'"
            End If
            ' Both NVL branches give the same upper-cased mobile, so patients with no mobile
            ' number never match this filter.
            If MobileNo.Trim().Length() > 0 Then
                cmdText += "  AND NVL(UPPER(patient.PTC_MOBILE),UPPER(patient.PTC_MOBILE)) LIKE '%" + MobileNo.ToUpper().Replace("'", "''") + "%'"
            End If
            If SampleId.Trim().Length() > 0 Then
                cmdText += "  AND UPPER(LPTestStatus.SMC_SLNO) LIKE '%" + SampleId.ToUpper().Replace("'", "''") + "%'"
            End If
            If RefClinicId.Trim().Length() > 0 Then
                cmdText += "  AND UPPER(patient.PTC_REFCLINICPTNO) LIKE '%" + RefClinicId.ToUpper().Replace("'", "''") + "%'"
            End If
            ' SAMPLETYPE is outer joined, so lines whose main procedure has no sample type still
            ' appear with an empty Sample column.
            cmdText += "  AND promain.SM_CODE = SAMPLETYPE.SM_CODE(+)     and Doctor.Do_Code =Patprocdreqmst.Do_Code  "
            ' The hospital code is the only ? in this statement, because the filters above are
            ' literal text. Any placeholder added among them needs a parameter added in the same
            ' position order.
            cmdText += "  And Nvl(Patprocdreqdet.Pac_Mark,'N')='N'  And Patprocdreqmst.PRC_RHCODE = ?  "
            cmdText += "  AND TRUNC (PATPROCDREQMST.PRD_DATE) between to_date('" & Fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            cmdText += "  and to_date('" & Todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            cmdText += "  and  Patprocdreqmst.PRC_RFDOCODE = RefDoctor.DO_CODE(+)  order by Patprocdreqdet.Pr_Slno,Patprocdreqdet.PRN_ITEMSLNO "
            cmd.CommandText = cmdText
            cmd.Parameters.AddWithValue("PRC_RHCODE", If(refHospital, ""))


            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Thedata.Load(dr)
            End Using
            cn.Close()
            Return Thedata
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the same request-line columns as GetRequestcounts plus the raw dispatched, accepted
    ''' and rejection-reason fields, but only for samples whose collection row has SMC_ACCEPTED
    ''' equal to J. The filters, the single hospital parameter, the date range and the ordering work
    ''' as in GetRequestcounts. Failures are logged and return Nothing.
    ''' </summary>
    Public Function GetRejectedSamples(ByVal refHospital As String, Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal patientId As String = "", Optional ByVal PatientName As String = "", Optional ByVal SampleId As String = "", Optional ByVal MobileNo As String = "", Optional ByVal RefClinicId As String = "") As DataTable
        Dim cmdText As String = ""
        Dim Thedata As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim objClassDbFunctions As New ClassDbFunctions
        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn


            cmdText += "  Select  promain.Pdc_Desc ,prosub.Pdc_Desc  ""Procedure Name"",LPTestStatus.TSC_PDCODESUB,  "
            cmdText += " Nvl(Patprocdreqdet.Prn_Qty,0) Units,   SAMPLETYPE.SMC_DESC Sample,LPTestStatus.SMC_SLNO ""Sample Number#"",  "
            cmdText += " (Patprocdreqmst.Prd_Date) ""Request Date"",   Patprocdreqdet.PRN_ITEMSLNO Itemslno,Patprocdreqmst.Pr_Slno  Promastslno, "
            cmdText += "  Patprocdreqmst.Pt_No ""Patient#"",    Patprocdreqmst.Do_Code, Doctor.Doc_Name,  "
            cmdText += "  (SELECT initcap(REPLACE(salutation.sac_alias,'.','') || '. '  || PATIENT.PTC_PTNAME)"
            cmdText += "  FROM PATIENT,salutation   WHERE PATIENT.PT_NO(+)= Patprocdreqmst.PT_NO  "
            cmdText += "  AND PATIENT.sa_code = salutation.sa_code    ) ""PatientName"",  "
            cmdText += "  Patprocdreqdet.Pd_Code,RefDoctor.DO_CODE ""Doctor ref"" ,RefDoctor.DOC_NAME RefDocName,"
            cmdText += "  (SELECT LABOUTLET FROM MULTIHOSPITAL WHERE MH_CODE=Patprocdreqmst.PRC_MHCODE) LABOUTLET,"
            cmdText += "  LPSAMPLECOLLECTION.SMC_DISPATCHED SampleDispatched,LPSAMPLECOLLECTION.SMC_ACCEPTED SampleAccepted, "
            cmdText += "  LPSAMPLECOLLECTION.SMC_REJREASON RejectReason,PATIENT.PTC_MOBILE,patient.PTC_REFCLINICPTNO REFCLINICID "
            cmdText += "  From Patprocdreqmst  ,Patprocdreqdet ,LPTestStatus ,Prodescription promain,"
            cmdText += "  prodescription prosub ,Doctor   ,RefDoctor ,Patient ,SAMPLETYPE,LpSampleCollection  "
            cmdText += "  Where Nvl( Patprocdreqmst.Prc_Cancel,'N')='N'     "
            ' LpSampleCollection is joined directly rather than through a subquery. The J check on
            ' its column removes lines without a collection row, so despite the (+) markers only
            ' matched lines are returned, and a line with several matching collection rows appears
            ' once per row.
            cmdText += "  and  LPSAMPLECOLLECTION.PR_SLNO(+) = Patprocdreqdet.Pr_Slno  and  LPSAMPLECOLLECTION.PR_SLNO = LPTestStatus.Pr_Slno "
            cmdText += "  and LPSAMPLECOLLECTION.SMC_SLNO = LPTestStatus.SMC_SLNO  and LPSAMPLECOLLECTION.SMC_TSCPDCODE = LPTestStatus.TSC_PDCODESUB(+) "
            cmdText += "  And LPSAMPLECOLLECTION.SMC_ACCEPTED = 'J'  "
            If patientId.Trim().Length() <> 0 Then
                cmdText += " AND  UPPER(PATIENT.Pt_No) LIKE '%" + patientId.ToUpper().Replace("'", "''") + "%'  "
            End If
            If PatientName.Trim().Length() > 0 Then
                cmdText += "  AND UPPER(patient.PTC_PTNAME) LIKE '%" + PatientName.ToUpper().Replace("'", "''") + "%'"
            End If
            If MobileNo.Trim().Length() > 0 Then
                cmdText += "  AND NVL(UPPER(patient.PTC_MOBILE),UPPER(patient.PTC_MOBILE)) LIKE '%" + MobileNo.ToUpper().Replace("'", "''") + "%'"
            End If
            If SampleId.Trim().Length() > 0 Then
                cmdText += "  AND UPPER(LPTestStatus.SMC_SLNO) LIKE '%" + SampleId.ToUpper().Replace("'", "''") + "%'"
            End If
            If RefClinicId.Trim().Length() > 0 Then
                cmdText += "  AND UPPER(patient.PTC_REFCLINICPTNO) LIKE '%" + RefClinicId.ToUpper().Replace("'", "''") + "%'"
            End If
            cmdText += "  and Patprocdreqdet.Pr_Slno = Patprocdreqmst.Pr_Slno(+) and Patprocdreqmst.PT_NO = PATIENT.PT_NO  "
            cmdText += "  and Patprocdreqdet.pr_slno=LPTestStatus.pr_slno and Patprocdreqdet.PRN_ITEMSLNO=LPTestStatus.PRN_ITEMSLNO "
            cmdText += "   and  LPTestStatus.Pd_Code    =promain.Pd_Code    and  LPTestStatus.TSC_PDCODESUB    =prosub.Pd_Code   "
            ' Unlike GetRequestcounts, SAMPLETYPE is an inner join here, so a line whose main
            ' procedure has no sample type is left out.
            cmdText += "  AND promain.SM_CODE = SAMPLETYPE.SM_CODE     and Doctor.Do_Code =Patprocdreqmst.Do_Code  "
            cmdText += "  And Nvl(Patprocdreqdet.Pac_Mark,'N')='N'  And Patprocdreqmst.PRC_RHCODE = ?  "
            cmdText += "  AND TRUNC (PATPROCDREQMST.PRD_DATE) between to_date('" & Fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            cmdText += "  and to_date('" & Todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            cmdText += "   and  Patprocdreqmst.PRC_RFDOCODE = RefDoctor.DO_CODE(+)  order by Patprocdreqdet.Pr_Slno,Patprocdreqdet.PRN_ITEMSLNO "
            cmd.CommandText = cmdText
            cmd.Parameters.AddWithValue("PRC_RHCODE", If(refHospital, ""))


            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Thedata.Load(dr)
            End Using
            cn.Close()
            Return Thedata
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the description and two address lines of one referring hospital, binding RHCode as
    ''' given, or an empty string for Nothing. Failures are logged and rethrown as a new Exception
    ''' carrying only the message.
    ''' </summary>
    Public Function GetLPHospital(ByVal RHCode As Object) As DataTable
        Dim cmdText As String = ""
        Dim Thedata As New DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim objClassDbFunctions As New ClassDbFunctions

        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            cmdText = cmdText & "SELECT RHC_DESC,RHC_ADD1,RHC_ADD2 FROM REFHOSP WHERE RH_CODE=?"
            cmd.CommandText = cmdText
            cmd.Parameters.AddWithValue("RH_CODE", If(RHCode, ""))
            ' There is no explicit Close; the Dispose in Finally closes the connection after the
            ' table is loaded.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Thedata.Load(dr)
            End Using
            Return Thedata
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message())
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts bill detail lines with a non-null bmc_cnt on one hospital's bills for a single day,
    ''' where the bill has at least one TESTRESULT row. It counts lines, not bills: a bill with
    ''' three detail lines and any test result adds three.
    ''' </summary>
    Public Function GetTotalTest(ByVal ProcessDate As Date, ByVal RHCode As Object) As Long
        Dim cmdText As String = ""
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim objClassDbFunctions As New ClassDbFunctions
        Dim lngTest As Long

        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            cmdText += "  SELECT COUNT(billdetl.bmc_cnt ) cnt FROM BILLMAST,billdetl  where BILLMAST.bmc_slno = billdetl.bmc_slno  "
            ' Comparing a Date to Nothing tests for Date's default value, so an omitted date means
            ' today by the database's SYSDATE, not the web server's clock. Both branches span
            ' 00:00:00 to 23:59:59 of the day, and Oracle DATE values hold whole seconds, so the
            ' full day is covered.
            If (ProcessDate = Nothing) Then
                cmdText += "               and  ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                cmdText += "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            Else
                cmdText += "       and  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                cmdText += "                                AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
            End If

            ' The correlated IN only checks that the bill has some test result; it does not tie
            ' that result to a particular detail line.
            cmdText += " and BILLMAST.bmc_slno  in (select testresult.bmc_slno from testresult where testresult.bmc_slno = BILLMAST.bmc_slno) "
            cmdText += "AND BILLMAST.RH_CODE        =?"
            cmd.CommandText = cmdText
            cmd.Parameters.AddWithValue("RH_CODE", If(RHCode, ""))
            ' COUNT without GROUP BY returns exactly one row, with 0 when nothing matches, so
            ' ExecuteScalar yields a number for CLng to convert.
            lngTest = CLng(cmd.ExecuteScalar())
            cn.Close()
            Return lngTest
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message())
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same day and hospital window as GetTotalTest, but a detail line counts only if its
    ''' bill has a TESTRESULT with the same BMC_CNT whose TSC_CHECKED is Y. A null flag counts as N.
    ''' Every line counted here also meets GetTotalTest's condition, so over the same data and day
    ''' this count cannot exceed that one.
    ''' </summary>
    Public Function GetTestRdyCnt(ByVal ProcessDate As Date, ByVal RHCode As Object) As Long
        Dim cmdText As String = ""
        Dim objAppSettings As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim objClassDbFunctions As New ClassDbFunctions
        Dim lngTest As Long

        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            cmdText += "  SELECT COUNT(billdetl.bmc_cnt ) cnt FROM BILLMAST,billdetl  where BILLMAST.bmc_slno = billdetl.bmc_slno  "
            If (ProcessDate = Nothing) Then
                cmdText += "               and  ((BILLMAST.BMD_DATE) >= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '00:00:00','dd/MM/yyyy hh24:mi:ss') "
                cmdText += "                AND (BILLMAST.BMD_DATE) <= TO_DATE(TO_CHAR (SYSDATE,'dd/MM/yyyy')  || ' ' || '23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            Else
                cmdText += "       and  (BILLMAST.BMD_DATE BETWEEN TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                cmdText += "                                AND TO_DATE ('" & ProcessDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
            End If

            cmdText += " and BILLMAST.bmc_slno  in (select testresult.bmc_slno from testresult where testresult.bmc_slno = BILLMAST.bmc_slno  "
            ' The subquery refers to the outer billdetl row, so it is checked per detail line. The
            ' RH_CODE check and its ? come after the closing parenthesis and apply to the outer
            ' bill.
            cmdText += " And billdetl.BMC_CNT = testresult.BMC_CNT AND NVL(TESTRESULT.TSC_CHECKED,'N')='Y'   ) AND BILLMAST.RH_CODE        =?"
            cmd.CommandText = cmdText
            cmd.Parameters.AddWithValue("RH_CODE", If(RHCode, ""))
            lngTest = CLng(cmd.ExecuteScalar())
            cn.Close()
            Return lngTest
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The new Exception keeps only the message text; the full original exception goes only
            ' to the log entry written just above.
            Throw New Exception(ex.Message())
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
