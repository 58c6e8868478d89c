' Reads and saves lab result data in an Oracle database over OLE DB: urine microscopy rows,
' provisional/hide flags with elapsed sample time, GTT normal values and patient headers,
' free-form report templates, and free-form report text. Every method opens its own connection
' from AppSettings, builds SQL with positional "?" placeholders, and loads the rows into a
' DataTable or runs updates. On any exception it logs the method, class and request URL through
' SaveTextToFile and returns Nothing instead of rethrowing. SaveFreeFormResult is the only writer:
' it inserts or updates a REPORTDEF row and then marks the matching TESTRESULT row, both inside
' one transaction. GetFreeFormResult reads those saved rows back.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Collections.Generic

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns the urine microscopy row for one bill, bill count and procedure, joined to the
    ''' technician who did it. The bill count is passed as BillNo.
    ''' </summary>
    Public Function GetExistingUrineMicroscopyResult(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As DataTable
        Dim oAppSett As New AppSettings()
        Dim oCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim OutDT As New DataTable
        Dim sSQL As String = "", sSQL2 As String = ""

        Try


            ' Len returns 0 for Nothing as well as for an empty string, so either input raises
            ' this exception. The Catch block then logs it, and the caller gets Nothing rather
            ' than an empty table.
            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Then
                Throw New Exception("Unable to filter information")
            End If

            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            sClinicalUser = oAppSett.GetClinicalUser()

            cmd.Connection = oCon

            sSQL = "SELECT URC_PUS , "
            sSQL = sSQL & "URC_RBC, "
            sSQL = sSQL & "URC_EPITH, "
            sSQL = sSQL & "URC_CRYSTAL, "
            sSQL = sSQL & "URC_CAST, "
            sSQL = sSQL & "URC_PARASITE  , "
            sSQL = sSQL & "REMARKS,  "
            sSQL = sSQL & "URD_DONE, "
            sSQL = sSQL & "URC_SLNO,  "
            sSQL = sSQL & "OU_CODE, "
            sSQL = sSQL & "URD_DATE, "
            sSQL = sSQL & "BMC_SLNO, "
            sSQL = sSQL & "urinemicro.US_CODE, "
            sSQL = sSQL & "PD_CODE, bmc_cnt, "
            ' The constant 'U' gives every row a PDC_REPTYPE column, just as GetFreeFormResult
            ' tags its rows 'F'.
            sSQL = sSQL & "'U' PDC_REPTYPE, T.LTC_DESC "
            sSQL = sSQL & "FROM urinemicro, labtechnician T "
            sSQL = sSQL & "WHERE ( urinemicro.bmc_slno = ?) and  "
            sSQL = sSQL & "( urinemicro.pd_code = ?)  and "
            sSQL = sSQL & "( urinemicro.bmc_cnt = ?) and "
            sSQL = sSQL & "(T.LT_CODE=URINEMICRO.URD_DONE) "

            ' OLE DB binds "?" placeholders by position and ignores the names, so the order of the
            ' Add calls must match the WHERE clause: bmc_slno, pd_code, then bmc_cnt.
            cmd.Parameters.Add("?", OleDbType.VarChar).Value = BillBookNo
            cmd.Parameters.Add("?", OleDbType.VarChar).Value = Test
            cmd.Parameters.Add("?", OleDbType.VarChar).Value = BillNo
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                OutDT.Load(dr)
            End Using
            oCon.Close()
            Return OutDT
        Catch ex As Exception
            ' Shared by every method here. Failures are logged with the method name and the
            ' current request's RawUrl, then swallowed. Callers must treat Nothing as an error,
            ' and an empty table as no matching rows.
            oAppSett.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the checked/hide flags, panic details, how long ago the sample was collected, and
    ''' the allowed turnaround for one sub-procedure (Test) under a main procedure (mainPro) on one
    ''' bill.
    ''' </summary>
    Public Function GetProvionalAndHideStatus(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String, ByVal mainPro As String) As DataTable
        Dim oAppSett As New AppSettings()
        Dim oCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim OutDT As New DataTable
        Dim sSQL As String = "", sSQL2 As String = ""

        Try


            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Or Len(mainPro) <= 0 Then
                Throw New Exception("Unable to filter information")
            End If

            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            sClinicalUser = oAppSett.GetClinicalUser()

            cmd.Connection = oCon

            ' NVL turns a missing checked, hide, worklist or sample number into 'N', so callers
            ' can compare against 'N' without testing for NULL.
            sSQL = "SELECT NVL (TSC_CHECKED, 'N') ProvisionalResult,NVL(TSC_WORKLISTNO,'N') WorkNum,NVL(smc_slno,'N') SampleNum, "
            sSQL = sSQL & "NVL (TSC_RESULTHIDE, 'N') HideResult, LT_CODE LabTech,TSC_PANIC,TSC_ABNORMAL,To_Char(TSD_PANICINFODATE,'dd/MM/yyyy') TSD_PANICINFODATE,TSC_PANICTOWHOM, "
            ' Elapsetime is readable text built from the interval since the uncancelled sample was
            ' collected. For example, 1 day 3 hours 20 minutes gives (1*24+3) = "27 Hours, 20
            ' Minutes".
            sSQL = sSQL & "(Select Distinct (Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date))||' Hours, '||Extract(Minute From Systimestamp - Smc_Date) ||' Minutes' From Samplecollection Where Smc_Slno = Testresult.Smc_Slno And Nvl(Smc_Cancel,'N') = 'N' And Samplecollection.Bmc_Slno = Testresult.Bmc_Slno And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Elapsetime, "
            ' Actelapsetime gives the same interval in minutes, but rounded according to the
            ' procedure's duration type. With 1 day 3 hours 20 minutes: 'D' gives 1*24*60 = 1440,
            ' 'H' gives 27*60 = 1620, 'M' gives 1620+20 = 1640, and any other type gives 0.
            sSQL = sSQL & "(Select Distinct Decode(Prodescription.Pdn_Durtype,'D',Extract(Day From Systimestamp - Smc_Date) * 24 * 60, "
            sSQL = sSQL & "'H',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60,'M',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60 + Extract(Minute From Systimestamp - Smc_Date),0) "
            sSQL = sSQL & "From Samplecollection "
            sSQL = sSQL & " Where(Smc_Slno = Testresult.Smc_Slno) "
            sSQL = sSQL & "And Nvl(Smc_Cancel,'N') = 'N' "
            sSQL = sSQL & "And Samplecollection.Bmc_Slno = Testresult.Bmc_Slno "
            sSQL = sSQL & "And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Actelapsetime,"
            ' Pdn_Duration is also converted to minutes so it can be compared with Actelapsetime.
            ' A duration of 2 with type 'D' gives 2880, type 'H' gives 120, type 'M' stays 2, and
            ' any other type gives 0.
            sSQL = sSQL & "Decode(Prodescription.Pdn_Durtype,'D',Prodescription.Pdn_Duration * 24 * 60, "
            sSQL = sSQL & "'H',Prodescription.Pdn_Duration * 60,'M',Prodescription.Pdn_Duration,0) Pdn_Duration "
            sSQL = sSQL & "FROM testresult,Prodescription "
            sSQL = sSQL & "WHERE Testresult.Tsc_Pdcodesub = Prodescription.Pd_Code "
            sSQL = sSQL & "AND Testresult.BMC_SLNO = ? "
            sSQL = sSQL & "AND Testresult.BMC_CNT = ? "
            sSQL = sSQL & "AND Testresult.PD_CODE = ? "
            sSQL = sSQL & "AND Testresult.TSC_PDCODESUB = ?  "

            ' Positional order must follow the WHERE clause. BillNo binds to BMC_CNT, mainPro to
            ' PD_CODE and Test to TSC_PDCODESUB.
            cmd.Parameters.Add("?", OleDbType.VarChar).Value = BillBookNo
            cmd.Parameters.Add("?", OleDbType.VarChar).Value = BillNo
            cmd.Parameters.Add("?", OleDbType.VarChar).Value = mainPro
            cmd.Parameters.Add("?", OleDbType.VarChar).Value = Test

            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                OutDT.Load(dr)
            End Using
            oCon.Close()
            Return OutDT
        Catch ex As Exception
            oAppSett.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the normal-value entries for one procedure, optionally narrowed to descriptions
    ''' containing sFilter. This method has no empty-input check, unlike the two above.
    ''' </summary>
    Public Function GetGttDataForProcedure(ByVal PdCode As String, Optional sFilter As String = "") As DataTable
        Dim oAppSett As New AppSettings()
        Dim oCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim OutDT As New DataTable
        Dim sSQL As String = "", sSQL2 As String = ""

        Try


            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            sClinicalUser = oAppSett.GetClinicalUser()

            cmd.Connection = oCon

            sSQL = " SELECT NVL_DESC, "
            sSQL = sSQL & "       NVL_TYPE, "
            sSQL = sSQL & "       PDC_NORMTYPE, "
            ' Each DECODE has no default, so the character column CVAL is NULL unless PDC_NORMTYPE
            ' is 'C', and the numeric columns are NULL unless it is 'N'.
            sSQL = sSQL & "       DECODE (PDC_NORMTYPE, 'C', NRC_VAL) CVAL, "
            sSQL = sSQL & "       DECODE (PDC_NORMTYPE, 'N', NRN_VAL_FROM) NFROM, "
            sSQL = sSQL & "       DECODE (PDC_NORMTYPE, 'N', NRN_VAL_TO) NTO, "
            ' NCH joins the numeric range into one string, e.g. a from-value 70 and to-value 110
            ' give "70-110".
            sSQL = sSQL & "       DECODE (PDC_NORMTYPE, 'N', NRN_VAL_FROM || '-' || NRN_VAL_TO) NCH "
            sSQL = sSQL & "  FROM IMMUNOLOGYNORMVALUE, PRODESCRIPTION "
            sSQL = sSQL & " WHERE IMMUNOLOGYNORMVALUE.PD_CODE = PRODESCRIPTION.PD_CODE "
            ' The match is case-insensitive because both NVL_DESC and the bound filter are
            ' upper-cased. The filter is wrapped in '%' on both sides, so it matches anywhere in
            ' the description.
            sSQL = sSQL & "       AND IMMUNOLOGYNORMVALUE.PD_CODE = ?  AND(UPPER(NVL_DESC) LIKE '%' || ? || '%')"

            cmd.Parameters.Add("?", OleDbType.VarChar).Value = If(PdCode, "")
            cmd.Parameters.Add("?", OleDbType.VarChar).Value = If(sFilter, "").ToUpper
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                OutDT.Load(dr)
            End Using
            oCon.Close()
            Return OutDT
        Catch ex As Exception
            oAppSett.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the bill and patient header used for a GTT report, one row per TESTRESULT row on the
    ''' bill, so the header columns repeat for each test.
    ''' </summary>
    Public Function GetPatientDetailsforGtt(ByVal BmcSlno As String) As DataTable
        Dim oAppSett As New AppSettings()
        Dim oCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim OutDT As New DataTable
        Dim sSQL As String = "", sSQL2 As String = ""

        Try


            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            sClinicalUser = oAppSett.GetClinicalUser()

            cmd.Connection = oCon

            sSQL = " SELECT BILLMAST.BMD_DATE, "
            sSQL = sSQL & "       BILLMAST.BMC_CACR, "
            sSQL = sSQL & "       BILLMAST.PT_NO, "
            sSQL = sSQL & "       BILLMAST.BM_NO, "
            sSQL = sSQL & "       BILLMAST.PTC_NAME, "
            sSQL = sSQL & "       BILLMAST.PTC_SEX, "
            sSQL = sSQL & "       BILLMAST.PTN_YEARAGE, "
            sSQL = sSQL & "       BILLMAST.PTN_MONTHAGE, "
            sSQL = sSQL & "       BILLMAST.PTN_DAYAGE, "
            sSQL = sSQL & "       BILLMAST.DO_CODE, "
            sSQL = sSQL & "       GTTREPORT.GTD_DATE, "
            sSQL = sSQL & "       GTTREPORT.GTT_TIME, "
            sSQL = sSQL & "       GTTREPORT.GTC_DONE, "
            sSQL = sSQL & "       GTTREPORT.GTC_CHECK, "
            sSQL = sSQL & "       GTTREPORT.US_CODE, "
            sSQL = sSQL & "       GTTREPORT.GTC_CANCEL, "
            sSQL = sSQL & "       GTTREPORT.BDC_PRINTED, "
            sSQL = sSQL & "       BILLMAST.BMC_DOCODE, "
            sSQL = sSQL & "       BILLMAST.BMC_IPOP, "
            ' DOCTOR_CODE and SMC_SLNO are fixed literals, so the table always contains these
            ' columns even though this query does not read them from any table.
            sSQL = sSQL & "       ' ' DOCTOR_CODE, "
            sSQL = sSQL & "       SALUTATION.SAC_ALIAS, "
            sSQL = sSQL & "       '' SMC_SLNO, "
            sSQL = sSQL & "       NVL (BILLMAST.BMC_MLC, 'N') BMC_MLC ,"
            sSQL = sSQL & "       NVL(TESTRESULT.TSC_WORKLISTNO,'N') TSC_WORKLISTNO, PDC_DESC AS MainProcedure "
            sSQL = sSQL & "  FROM BILLMAST, GTTREPORT, SALUTATION,TESTRESULT,prodescription"
            ' The Oracle (+) makes GTTREPORT an outer join, so a bill with no GTT report still
            ' returns rows, with NULL GTT columns. The other joins are inner, so a missing
            ' salutation, test result or procedure drops the row.
            sSQL = sSQL & " WHERE     (GTTREPORT.BMC_SLNO(+) = BILLMAST.BMC_SLNO) "
            sSQL = sSQL & "  AND (BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO) "
            sSQL = sSQL & "       AND SALUTATION.SA_CODE = BILLMAST.SA_CODE "
            sSQL = sSQL & "    AND prodescription.pd_code = TESTRESULT.PD_CODE"
            sSQL = sSQL & "       AND (BILLMAST.BMC_SLNO = ?) "

            cmd.Parameters.Add("?", OleDbType.VarChar).Value = If(BmcSlno, "")
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                OutDT.Load(dr)
            End Using
            oCon.Close()
            Return OutDT
        Catch ex As Exception
            oAppSett.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active (DFC_STATUS = 'Y') free-form report templates, sorted by description,
    ''' optionally limited to one procedure.
    ''' </summary>
    Public Function GetReport(Optional ByVal _FIlter As String = "", Optional PD_Code As String = "") As DataTable
        Dim oAppSett As New AppSettings()
        Dim oCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim OutDT As New DataTable
        Dim sSQL As String = "", sSQL2 As String = ""
        Try


            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            sClinicalUser = oAppSett.GetClinicalUser()
            cmd.Connection = oCon

            sSQL = "  SELECT DEFREPO.DF_CODE, DEFREPO.DFC_DESC,DEFREPO.DFC_HEAD,DEFREPO.DFC_DETAILS,DEFREPO.PD_CODE  FROM DEFREPO WHERE DFC_STATUS = 'Y' "
            ' _FIlter is raw SQL text appended straight after the status condition, so it must
            ' start with its own connector such as " and ...". If it is Nothing, .Trim throws, and
            ' the method logs the error and returns Nothing.
            If _FIlter.Trim.Length > 0 Then
                sSQL = sSQL & _FIlter.Trim
            End If
            ' The placeholder and its parameter are added together only when PD_Code is non-blank,
            ' so the number of "?" always equals the number of parameters.
            If PD_Code.Trim.Length > 0 Then
                sSQL = sSQL & " and  DEFREPO.PD_CODE=? "
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = PD_Code.Trim
            End If

            sSQL = sSQL & "     ORDER BY DEFREPO.DFC_DESC"
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                OutDT.Load(dr)
            End Using
            oCon.Close()
            Return OutDT
        Catch ex As Exception
            oAppSett.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Creates or updates one free-form report in REPORTDEF and marks the matching TESTRESULT row
    ''' as entered. Both writes commit together or roll back together. On success it returns the
    ''' same DTO, with RPC_SLNO filled in when a new record was created; on failure it returns
    ''' Nothing.
    ''' </summary>
    Public Function SaveFreeFormResult(ByVal FreFormDTO As FreeFormDTO) As FreeFormDTO
        Dim oAppSett As New AppSettings()
        Dim oDbCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim oDBtransaction As OleDbTransaction
        Dim sSQL As String = ""
        ' The connection is opened and the transaction started before the Try. A failure here goes
        ' straight to the caller instead of being logged, and there is no transaction to roll
        ' back.
        oDbCon.ConnectionString = oAppSett.GetConnectionString
        oDbCon.Open()
        cmd.Connection = oDbCon
        oDBtransaction = oDbCon.BeginTransaction
        cmd.Transaction = oDBtransaction
        Try
            With FreFormDTO
                ' A blank RPC_SLNO means a new record. Any non-blank value is treated as the key
                ' of an existing row to update. A Nothing value makes .Trim throw, which rolls the
                ' transaction back.
                If .RPC_SLNO.Trim.Length <= 0 Then
                    ' The key comes from the database function GEN_DEFINE_SLNO, given the current
                    ' four-digit year and MH_CODE. The year is formatted with InvariantCulture so
                    ' the culture's calendar cannot change the number. The query runs inside the
                    ' transaction because cmd.Transaction is already set.
                    sSQL = " SELECT GEN_DEFINE_SLNO(" & CType(Date.Now.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture), Integer) & ",?) from dual "
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = If(.MH_CODE, "")
                    cmd.CommandText = sSQL
                    ' The scalar result is written back into the DTO. The INSERT below and the
                    ' caller both use this key.
                    .RPC_SLNO = cmd.ExecuteScalar
                    If .RPC_SLNO.Trim.Length <= 0 Then
                        Throw New Exception("Error on Generating Primary Key")
                    End If
                    ' The DTO's RPC_DETAILS text goes into the RPC_DETAILS1 column. RPD_DATE takes
                    ' the server's sysdate, and RPC_DETAILS, RPC_CHECK, RPC_CANCEL and BDC_PRINTED
                    ' are inserted as NULL.
                    sSQL = " INSERT INTO REPORTDEF (DF_CODE, "
                    sSQL = sSQL & "                        RPC_HEAD, "
                    sSQL = sSQL & "                        RPC_DETAILS1, "
                    sSQL = sSQL & "                        RPC_DONE, "
                    sSQL = sSQL & "                        RPC_SLNO, "
                    sSQL = sSQL & "                        RPD_DATE, "
                    sSQL = sSQL & "                        US_CODE, "
                    sSQL = sSQL & "                        OU_CODE, "
                    sSQL = sSQL & "                        RPC_DETAILS, "
                    sSQL = sSQL & "                        RPC_CHECK, "
                    sSQL = sSQL & "                        BMC_SLNO, "
                    sSQL = sSQL & "                        RPC_CANCEL, "
                    sSQL = sSQL & "                        BDC_PRINTED, "
                    sSQL = sSQL & "                        PD_CODE, "
                    sSQL = sSQL & "                        BMC_CNT,RPC_MHCODE) "
                    sSQL = sSQL & "     VALUES ( "
                    sSQL = sSQL & "               ?,?,?, "
                    sSQL = sSQL & "               ?, "
                    sSQL = sSQL & "               ?, "
                    sSQL = sSQL & "               sysdate, "
                    sSQL = sSQL & "               ?, "
                    sSQL = sSQL & "               ?, "
                    sSQL = sSQL & "               NULL, "
                    sSQL = sSQL & "               NULL, "
                    sSQL = sSQL & "               ?, "
                    sSQL = sSQL & "               NULL, "
                    sSQL = sSQL & "               NULL, "
                    sSQL = sSQL & "               ?, "
                    sSQL = sSQL & "               ?,?) "

                    ' Parameters are cleared because the command was reused for the key query. The
                    ' 11 values follow the 11 placeholders in column order.
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .DF_CODE.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .RPC_HEAD
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .RPC_DETAILS
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .RPC_DONE.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .RPC_SLNO.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .US_CODE.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .OU_CODE.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .BMC_SLNO.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .PD_CODE.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .BMC_CNT.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = If(.MH_CODE, "")

                Else
                    ' The row is located by RPC_SLNO together with the bill, procedure and count,
                    ' and those same three columns are set to the same values again. If no row
                    ' matches, zero rows change, no error is raised, and the TESTRESULT update and
                    ' commit still run.
                    sSQL = " UPDATE REPORTDEF "
                    sSQL = sSQL & "   SET DF_CODE=?, RPD_DATE =sysdate, "
                    sSQL = sSQL & "       BMC_SLNO = ?, "
                    sSQL = sSQL & "       PD_CODE = ?, "
                    sSQL = sSQL & "       BMC_CNT = ?, "
                    sSQL = sSQL & "       RPC_HEAD = ?, "
                    sSQL = sSQL & "       RPC_DETAILS1 = ?, "
                    sSQL = sSQL & "       RPC_DONE = ? "
                    sSQL = sSQL & " WHERE    "
                    sSQL = sSQL & "       RPC_SLNO = ? "
                    sSQL = sSQL & "       AND BMC_SLNO = ? "
                    sSQL = sSQL & "       AND PD_CODE = ? "
                    sSQL = sSQL & "       AND BMC_CNT = ? "

                    ' The first seven parameters feed the SET list and the last four feed the
                    ' WHERE clause, so BMC_SLNO, PD_CODE and BMC_CNT are each bound twice.
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .DF_CODE.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .BMC_SLNO.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .PD_CODE.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .BMC_CNT.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .RPC_HEAD
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .RPC_DETAILS
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .RPC_DONE.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .RPC_SLNO.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .BMC_SLNO.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .PD_CODE.Trim
                    cmd.Parameters.Add("?", OleDbType.VarChar).Value = .BMC_CNT.Trim

                End If
            End With
            ' sSQL holds either the INSERT or the UPDATE, depending on the branch taken above.
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()


            With FreFormDTO
                ' Second statement in the same transaction. It flags the test result as entered,
                ' stamps the entry date, stores the hide and checked flags, and records RPC_DONE
                ' as the lab technician.
                sSQL = " UPDATE TESTRESULT  SET "
                sSQL = sSQL & "       TSC_RESULTHIDE = ?, "
                sSQL = sSQL & "       tsc_checked = ? ,"
                sSQL = sSQL & "       TSC_ENTERED = 'Y' ,"
                sSQL = sSQL & "       TSD_ENTDATE = sysdate,lt_code=? "
                sSQL = sSQL & " WHERE    "
                sSQL = sSQL & "       testresult.bmc_slno = ?"
                sSQL = sSQL & "       AND testresult.pd_code = ?"
                sSQL = sSQL & "       AND testresult.TSC_PDCODESUB = ?"
                sSQL = sSQL & "      AND testresult.bmc_cnt = ?"
                sSQL = sSQL & "     AND testresult.LABOUTLET = ?"

                cmd.Parameters.Clear()
                ' CStr converts ResultHide and ProResult to the text stored in the flag columns.
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = CStr(.ResultHide)
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = CStr(.ProResult)
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = If(.RPC_DONE, "")
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = .BMC_SLNO.Trim
                ' TESTRESULT is matched on PD_CODEmain as the main procedure and PD_CODE as the
                ' sub-procedure, and the lab outlet is matched to OU_CODE.
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = .PD_CODEmain.Trim
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = .PD_CODE.Trim
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = .BMC_CNT.Trim
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = .OU_CODE.Trim
            End With

            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

            'Commit Here          

            oDBtransaction.Commit()
            ' This point is reached only after both statements and the commit succeed. Any earlier
            ' exception lands in the Catch, which rolls back both writes.
            oDbCon.Close()
            Return FreFormDTO
        Catch ex As Exception
            oAppSett.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            ' The rollback runs after logging, so neither REPORTDEF nor TESTRESULT keeps a partial
            ' change from this call.
            oDBtransaction.Rollback()
            Return Nothing
        Finally
            cmd.Dispose()
            oDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads saved free-form reports with their template description, the technician who did them,
    ''' the test group name, and the printed/checked flags. Rows are linked to TESTRESULT by bill,
    ''' count and sub-procedure code.
    ''' </summary>
    Public Function GetFreeFormResult(ByVal FreFormDTO As FreeFormDTO) As DataTable
        Dim oAppSett As New AppSettings()
        Dim oCon As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim OutDT As New DataTable
        Dim sSQL As String = "", sSQL2 As String = ""

        Try
            oCon.ConnectionString = oAppSett.GetConnectionString
            oCon.Open()
            sClinicalUser = oAppSett.GetClinicalUser()

            cmd.Connection = oCon


            sSQL = " SELECT REPORTDEF.DF_CODE, "
            sSQL = sSQL & "     REPORTDEF.RPC_HEAD,"
            sSQL = sSQL & "     REPORTDEF.RPC_DETAILS1,"
            sSQL = sSQL & "     REPORTDEF.RPC_DONE,"
            sSQL = sSQL & "     REPORTDEF.RPC_SLNO,"
            sSQL = sSQL & "     REPORTDEF.RPD_DATE,"
            sSQL = sSQL & "     REPORTDEF.US_CODE,"
            sSQL = sSQL & "     REPORTDEF.OU_CODE,"
            sSQL = sSQL & "     REPORTDEF.RPC_DETAILS,"
            sSQL = sSQL & "     REPORTDEF.RPC_CHECK,"
            sSQL = sSQL & "     REPORTDEF.BMC_SLNO,"
            sSQL = sSQL & "     REPORTDEF.RPC_CANCEL,"
            sSQL = sSQL & "     REPORTDEF.BDC_PRINTED,"
            sSQL = sSQL & "     REPORTDEF.pd_code,(select pdc_desc from prodescription where pd_code=REPORTDEF.pd_code) PDC_DESC,"
            sSQL = sSQL & "     REPORTDEF.BMC_CNT,"
            ' The constant 'F' tags every row's PDC_REPTYPE, as the urine microscopy query tags
            ' its rows 'U'. NVL makes a missing printed or checked flag read as 'N'.
            sSQL = sSQL & "             'F' PDC_REPTYPE,       DEFREPO.DFC_DESC,       LABTECHNICIAN.LTC_DESC,(SELECT PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE=testresult.PG_CODE) TESTGROUPNAME,nvl(testresult.TSC_PRINTED,'N') TSC_PRINTED,nvl(testresult.TSC_CHECKED,'N') TSC_CHECKED,TESTRESULT.LT_CODE  "
            sSQL = sSQL & "          FROM REPORTDEF,DEFREPO,labtechnician,testresult "


            sSQL = sSQL & "    WHERE  LABTECHNICIAN.LT_CODE=REPORTDEF.RPC_DONE   and   REPORTDEF.DF_CODE=DEFREPO.DF_CODE "
            sSQL = sSQL & "       and REPORTDEF.bmc_slno =testresult.bmc_slno"
            sSQL = sSQL & "       and REPORTDEF.BMC_CNT =testresult.BMC_CNT"
            sSQL = sSQL & "       and REPORTDEF.pd_code =testresult.TSC_PDCODESUB"

            ' When Fprint is exactly "N", one report is fetched by exact bill, procedure and
            ' count. Any other value, including Nothing (which VB compares as an empty string),
            ' takes the list branch.
            If FreFormDTO.Fprint = "N" Then
                sSQL = sSQL & "       and(REPORTDEF.bmc_slno = ?)"
                sSQL = sSQL & "          AND (REPORTDEF.pd_code = ?)"
                sSQL = sSQL & "          AND (REPORTDEF.BMC_CNT = ?)"
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = If(FreFormDTO.BMC_SLNO, "")
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = If(FreFormDTO.PD_CODE, "")
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = If(FreFormDTO.BMC_CNT, "")
            Else
                ' The BMC_SLNO parameter is added before AddInListParameters runs. Any parameters
                ' that call adds to cmd therefore come after it, matching the order of the
                ' placeholders in the text.
                sSQL = sSQL & "       and REPORTDEF.bmc_slno =? "
                cmd.Parameters.Add("?", OleDbType.VarChar).Value = If(FreFormDTO.BMC_SLNO, "")
                ' The text returned for PD_CODE and then BMC_CNT is spliced inside the IN (...)
                ' lists in that order, so the procedure list must be built before the count list.
                sSQL = sSQL & "          AND REPORTDEF.pd_code in (" & AddInListParameters(cmd, FreFormDTO.PD_CODE) & ")"
                sSQL = sSQL & "          AND REPORTDEF.BMC_CNT in (" & AddInListParameters(cmd, FreFormDTO.BMC_CNT) & ")"
            End If


            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                OutDT.Load(dr)
            End Using
            oCon.Close()
            Return OutDT
        Catch ex As Exception
            oAppSett.SaveTextToFile(("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

End Class
