' Reads and updates dialysis records through OLE DB using Oracle SQL. Each public method opens its
' own connection from the AppSettings connection string and runs one query, or, in the two write
' methods, statements inside a local transaction. It then closes and disposes the connection and
' command in Finally. Lookups return a scalar, a string or a loaded DataTable, and writes return a
' Boolean; no connection or state is carried between calls, so the methods can be called in any
' order. On an exception each method logs the failure through AppSettings.SaveTextToFile and
' returns Nothing or False instead of rethrowing.
Imports Cylaza.Sysatro.CAS.Web.BaseClasses
Imports System.Data.OleDb
Partial Public Class DialysisDAL

    ''' <summary>
    ''' Looks up the name stored for a user code. The code is trimmed before binding, so surrounding
    ''' spaces in the caller's value do not change the match. Returns Nothing both when no row
    ''' matches (ExecuteScalar yields Nothing) and when the query fails.
    ''' </summary>
    Public Function GetUser(ByVal userCode As String) As String

        Dim objAppSettings As New AppSettings
        Dim dt As DataTable
        Dim oledbConn As OleDbConnection
        Dim cmd As New OleDbCommand
        oledbConn = New OleDbConnection      'Initializing the Connection object
        Dim sQuery As String = ""
        Dim sUserName As String = ""
        dt = New DataTable

        Try
            oledbConn.ConnectionString = objAppSettings.GetConnectionString 'connecting to the database
            oledbConn.Open()
            cmd.Connection = oledbConn

            sQuery = "select USC_NAME "
            sQuery = sQuery & " from  users"
            sQuery = sQuery & " where US_CODE=? "

            cmd.CommandText = sQuery
            ' OLE DB binds each '?' placeholder by position, not by the name given here, so in
            ' every method the order of AddWithValue calls must follow the order of the '?' marks
            ' in the command text.
            cmd.Parameters.AddWithValue("US_CODE", userCode.Trim)
            sUserName = cmd.ExecuteScalar
            Return sUserName
        Catch ex As Exception
            ' The log entry combines the declaring type and method name from reflection, the
            ' exception message and the raw URL of the current HTTP request; the same pattern is
            ' repeated in every method below.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs even after the Return inside Try, so the connection is closed and both
            ' objects disposed on success and on failure alike.
            oledbConn.Close()
            cmd.Dispose()
            oledbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the next scheduled date of one visit together with its session description, found by
    ''' joining the visit's DS_CODE to DIALYSISSESSION. The date is formatted as dd/MM/yyyy inside
    ''' the query, so the column arrives as text, not as a Date. An unknown serial gives an empty
    ''' table; a failure gives Nothing.
    ''' </summary>
    Public Function GetNextDialysisDateDt(ByVal DVslno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dt As DataTable
        Dim oledbConn As OleDbConnection
        Dim cmd As New OleDbCommand
        oledbConn = New OleDbConnection      'Initializing the Connection object
        Dim sNextVisitDate As String
        Dim sQuery As String = ""
        sNextVisitDate = ""
        dt = New DataTable

        Try
            oledbConn.ConnectionString = objAppSettings.GetConnectionString 'connecting to the database
            oledbConn.Open()
            cmd.Connection = oledbConn

            sQuery = "select TO_CHAR(DL_VISIT.DVD_NEXTSCHDATE,'dd/MM/yyyy') DVD_NEXTSCHDATE,DL_SESSION.DSC_DESC "
            sQuery = sQuery & " from  dialysisvisit DL_VISIT,"
            sQuery = sQuery & " DIALYSISSESSION DL_SESSION"
            sQuery = sQuery & " where DL_VISIT.DS_CODE=DL_SESSION.DS_CODE "
            sQuery = sQuery & " AND DL_VISIT.DV_SLNO=? "

            cmd.CommandText = sQuery
            cmd.Parameters.AddWithValue("DV_SLNO", DVslno.Trim)
            ' Load copies every row before the reader is disposed, so the returned table stays
            ' usable after the connection is closed in Finally.
            Using darReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(darReader)
            End Using
            Return dt

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbConn.Close()
            cmd.Dispose()
            oledbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns only the next scheduled date of a visit as dd/MM/yyyy text. A NULL date gives an
    ''' empty string, while a serial with no row makes ExecuteScalar return Nothing, which passes
    ''' the DBNull test and comes back as Nothing, the same value returned on failure.
    ''' </summary>
    Public Function GetNextDialysisDate(ByVal DVslno As String) As String

        Dim objAppSettings As New AppSettings
        Dim dt As DataTable
        Dim oledbConn As OleDbConnection
        Dim cmd As New OleDbCommand
        oledbConn = New OleDbConnection      'Initializing the Connection object
        Dim sNextVisitDate As String
        Dim sQuery As String = ""
        sNextVisitDate = ""
        dt = New DataTable

        Try
            oledbConn.ConnectionString = objAppSettings.GetConnectionString 'connecting to the database
            oledbConn.Open()
            cmd.Connection = oledbConn

            sQuery = "select TO_CHAR(DVD_NEXTSCHDATE,'dd/MM/yyyy') DVD_NEXTSCHDATE "
            sQuery = sQuery & " from  dialysisvisit"
            sQuery = sQuery & " where DV_SLNO=? "

            cmd.CommandText = sQuery
            cmd.Parameters.AddWithValue("DV_SLNO", DVslno.Trim)
            If Not (IsDBNull(cmd.ExecuteScalar)) Then
                sNextVisitDate = cmd.ExecuteScalar
            Else
                sNextVisitDate = ""
            End If
            Return sNextVisitDate

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbConn.Close()
            cmd.Dispose()
            oledbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active blood groups (BGC_STATUS 'Y') as a code plus a display label. DECODE turns RH
    ''' type 'P' into '+VE' and 'N' into '-VE' and passes any other value through, so name A with
    ''' type P gives 'A +VE' and with type X gives 'A X'.
    ''' </summary>
    Public Function GetBloodGroups() As DataTable
        Dim AppSettings As AppSettings
        Dim adoCn As OleDb.OleDbConnection
        Dim adoCmd As OleDb.OleDbCommand
        Dim dt As DataTable
        Dim Query As String = ""
        dt = New DataTable
        AppSettings = New AppSettings
        adoCmd = New OleDb.OleDbCommand
        adoCn = New OleDb.OleDbConnection
        Try
            adoCn.ConnectionString = AppSettings.GetConnectionString
            adoCn.Open()
            adoCmd.Connection = adoCn
            Query = " SELECT BG_CODE, BGC_NAME ||' ' || DECODE(BGC_RHTYPE,'P','+VE','N','-VE',BGC_RHTYPE) BLOODGROUP  FROM BLOODGROUP WHERE BGC_STATUS='Y'"

            adoCmd.CommandText = Query
            Using dr As OleDbDataReader = adoCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adoCn.Close()
            adoCmd.Dispose()
            adoCn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one medication row by serial inside a transaction. The Integer from ExecuteNonQuery
    ''' is converted to Boolean, so a count of 1 or more returns True and 0, for a serial with no
    ''' row, returns False.
    ''' </summary>
    Public Function DeleteMedicine(ByVal MedSlno As Integer) As Boolean
        Dim appSettings As New AppSettings
        Dim adocn As OleDbConnection
        Dim adocmd As New OleDbCommand
        adocn = New OleDbConnection
        Dim adotran As OleDbTransaction
        Dim nRtn As Boolean = False
        Dim Query As String = ""
        Try
            adocn.ConnectionString = appSettings.GetConnectionString
            adocn.Open()
            adocmd.Connection = adocn
            adotran = adocn.BeginTransaction
            adocmd.Transaction = adotran
            Query = "Delete from dialysis_medication where DMN_SLNO=" & MedSlno & ""
            adocmd.CommandText = Query
            nRtn = adocmd.ExecuteNonQuery()
            adotran.Commit()
            adocn.Close()
            Return nRtn
        Catch ex As Exception
            ' The delete is rolled back before logging, so nothing from this call is committed
            ' when it fails.
            If adotran IsNot Nothing Then adotran.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            adocmd.Dispose()
            adocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns checked test results (TSC_CHECKED 'Y') for one patient, described through three
    ''' joins of PRODESCRIPTION: the sub-test row for pdc_desc, the test's own row as TestGroupDesc,
    ''' and an optional main row as TestMainGroupDesc. With an empty BillSerial the rows are
    ''' filtered by bill date range; otherwise by bill serial, narrowed by each non-empty count,
    ''' product code or sub code. The declared type is Object, but the value is the loaded
    ''' DataTable, or Nothing on failure.
    ''' </summary>
    Public Function GetDialysisTests(ByVal PatientNo As String, Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal BillSerial As String = "", Optional ByVal BmcCount As String = "", Optional ByVal PdCode As String = "", Optional ByVal PdCodeSub As String = "") As Object
        Dim objAppSettings As New AppSettings
        Dim dt As DataTable
        Dim cmd As OleDbCommand
        Dim sqlConn As OleDbConnection = New OleDbConnection
        cmd = New OleDbCommand
        dt = New DataTable
        Dim srtQuery As String = ""
        Dim srtWhereQuery As String = ""

        Try
            sqlConn.ConnectionString = objAppSettings.GetConnectionString
            sqlConn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            cmd.Connection = sqlConn
            srtQuery = "  SELECT " + " "
            srtQuery = srtQuery & "         testresult.bmc_slno," + " "
            srtQuery = srtQuery & "         testresult.bmc_cnt," + " "
            srtQuery = srtQuery & "         testresult.pd_code," + " "
            srtQuery = srtQuery & "         testresult.tsc_pdcodesub," + " "
            srtQuery = srtQuery & "         TESTRESULT.TSC_MAIN_PDCODESUB," + " "
            srtQuery = srtQuery & "         testresult.TESTREMARKS," + " "
            srtQuery = srtQuery & "         testresult.tsc_units," + " "
            srtQuery = srtQuery & "         testresult.tsc_result," + " "
            srtQuery = srtQuery & "         testresult.tsn_result," + " "
            srtQuery = srtQuery & "         testresult.tsc_normal," + " "
            srtQuery = srtQuery & "         testresult.tsn_from_norm," + " "
            srtQuery = srtQuery & "         testresult.tsn_to_norm," + " "
            ' Result flag and in-file flag become 'N' when NULL, so callers get 'Y' or 'N' rather
            ' than DBNull for a missing value.
            srtQuery = srtQuery & "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG," + " "
            ' NVL first maps a NULL report type on the result to '-', and DECODE then replaces '-'
            ' with the report type of the product description, so the result row's own value wins
            ' whenever it is set.
            srtQuery = srtQuery & "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE) " & "  pdc_reptype," + " "
            srtQuery = srtQuery & "         prodescription.pdc_desc,prodescription.PDC_PRINT," + " "
            srtQuery = srtQuery & "         progroup.pgc_Desc," + " "
            srtQuery = srtQuery & "         progroup.pg_code," + " "
            srtQuery = srtQuery & "         testresult.bmd_coll," + " "
            srtQuery = srtQuery & "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile," + " "
            srtQuery = srtQuery & "         testresult.tsc_resultfilePATH," + " "
            srtQuery = srtQuery & "         testresult.tsc_resultfilename, " + " billdetl.bmd_date , testresult.pt_no," + " "
            srtQuery = srtQuery & "         prosub.PDC_DESC  TestGroupDesc, promain.PDC_DESC  TestMainGroupDesc," + " "
            srtQuery = srtQuery & "         testresult.TDC_DOCTORVIEWREM DoctorViewRemarks , testresult.TSC_RSLTINFORMEDPATIENTREM PatientInformRemarks,progroup.PGN_ORDER,prodescription.PDN_ORDER" + " "
            srtQuery = srtQuery & "    FROM testresult," + " "
            srtQuery = srtQuery & "         prodescription," + " "
            srtQuery = srtQuery & "         prodescription prosub," + " "
            srtQuery = srtQuery & "         prodescription promain," + " "
            srtQuery = srtQuery & "         progroup," + " "
            srtQuery = srtQuery & "         billdetl" + " "
            srtQuery = srtQuery & "   WHERE   testresult.bmc_slno = billdetl.bmc_slno" + " "
            srtQuery = srtQuery & "         AND testresult.pd_code = billdetl.pd_code" + " "
            srtQuery = srtQuery & "         AND testresult.tsc_pdcodesub = prodescription.pd_code" + " "
            srtQuery = srtQuery & "         AND testresult.pd_code = prosub.pd_code" + " "
            ' The Oracle (+) marker makes this an outer join, so results without a main group are
            ' still returned, with TestMainGroupDesc NULL.
            srtQuery = srtQuery & "         AND TESTRESULT.TSC_MAIN_PDCODESUB = PROMAIN.PD_CODE(+)" + " "
            srtQuery = srtQuery & "          AND  prodescription.pg_Code = progroup.pg_code" + " "
            srtQuery = srtQuery & "         AND testresult.TSC_CHECKED = 'Y'" + " "

            ' The patient number is the first '?' and so must be the first parameter added; the
            ' bill filters below append their parameters in the same order as their placeholders.
            srtQuery = srtQuery & "         AND testresult.pt_no = ?" + " "
            cmd.Parameters.AddWithValue("pt_no", If(PatientNo, ""))

            ' FromDate and ToDate are only read in this branch. Their default of Nothing becomes
            ' Date.MinValue, so a call with neither a bill serial nor dates collapses the range to
            ' that single day.
            If BillSerial.Length = 0 Then
                ' Dates are formatted with the invariant culture so the text always matches the
                ' 'dd/MM/yyyy' mask. The lower bound starts at 00:00:00 of FromDate and the upper
                ' ends at 23:59:59 of ToDate, so equal dates cover that whole day.
                srtQuery = srtQuery & "        AND billdetl.bmd_date BETWEEN TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                srtQuery = srtQuery & "                                   AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss')" + " "
            Else
                srtQuery = srtQuery & " AND testresult.bmc_slno=? "
                cmd.Parameters.AddWithValue("bmc_slno", BillSerial)
                ' Each optional filter is added only when its string is non-empty; Len returns 0
                ' for Nothing, so Nothing also skips the filter.
                If Len(BmcCount) > 0 Then
                    srtQuery = srtQuery & " AND testresult.BMC_CNT=? "
                    cmd.Parameters.AddWithValue("BMC_CNT", BmcCount)
                End If
                If Len(PdCode) > 0 Then
                    srtQuery = srtQuery & " AND testresult.pd_code=? "
                    cmd.Parameters.AddWithValue("pd_code", PdCode)
                End If
                If Len(PdCodeSub) > 0 Then
                    srtQuery = srtQuery & " AND testresult.tsc_pdcodesub=? "
                    cmd.Parameters.AddWithValue("tsc_pdcodesub", PdCodeSub)
                End If
            End If
            cmd.CommandText = srtQuery
            Using darReader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(darReader)
            End Using

            sqlConn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns completed visits (DVC_STATUS 'C') of one patient in a date range, oldest first, each
    ''' joined with its prescription, plan and post-assessment rows. Those joins are inner, so a
    ''' visit lacking any of them is left out, while the dialysate type is outer-joined. Observed
    ''' blood pressures default to 0 when NULL, and the bath code becomes Bicarbonate or Acetate,
    ''' with any other code giving NULL.
    ''' </summary>
    Public Function GetdialysisRecords(ByVal patientNo As String, ByVal fromDate As Date, ByVal toDate As Date) As DataTable
        Dim AppSettings As AppSettings
        Dim adoCn As OleDb.OleDbConnection
        Dim adoCmd As OleDb.OleDbCommand
        Dim dt As DataTable
        Dim Query As String = ""
        dt = New DataTable
        AppSettings = New AppSettings
        adoCmd = New OleDb.OleDbCommand
        adoCn = New OleDb.OleDbConnection
        Try
            adoCn.ConnectionString = AppSettings.GetConnectionString
            adoCn.Open()
            adoCmd.Connection = adoCn
            Query = "SELECT  DV.*, " & _
                " DP.PRN_DIALYSATE,DP.DPN_DRYWEIGHT,DP.DT_CODE,D.DPN_DURATION,DP.DPN_DRYWEIGHT,H.*,nvl(D.DPN_OBSBP,0) DPN_OBSBP,nvl(D.DPN_OBDBP,0) DPN_OBDBP,D.DPC_ACC_TYPE,D.DPN_CONDUCTIVITY,D.DPC_DIALYSATEKPLUS,D.DPC_EDEMA,DECODE(D.DPC_BATHCOND,'B','Bicarbonate','A','Acetate') DPC_BATHCOND,  initcap(DT.DTC_DESC) DTC_DESC,D.DPN_OBPREWGT" & _
                " FROM DIALYSISVISIT DV,DIALYSIS_PRESCRIPTION DP,"
            Query = Query & " DIALYSISPLAN D,HD_POSTASSESSMENT H ,dialysatetype DT"
            Query = Query & " WHERE DV.PT_NO=? AND DV.DP_SLNO= DP.DP_SLNO AND D.DV_SLNO=DV.DV_SLNO  "
            Query = Query & " AND H.DV_SLNO=DV.DV_SLNO and DV.DVC_STATUS='C'  and DV.DVC_PDDIALYSERTYPE =DT.DT_CODE(+)"
            ' Unlike GetDialysisTests, both bounds here carry no time part, so each one is
            ' midnight of its day.
            Query = Query & " AND DV.DVD_DATE BETWEEN TO_DATE ('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') "
            Query = Query & " AND TO_DATE ('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',   'dd/MM/yyyy') "
            Query = Query & " ORDER BY DVD_DATE ASC "
            adoCmd.CommandText = Query
            ' The only '?' is PT_NO; adding the parameter after setting CommandText works because
            ' binding happens when the command executes.
            adoCmd.Parameters.AddWithValue("PT_NO", If(patientNo, ""))
            Using dr As OleDbDataReader = adoCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adoCn.Close()
            adoCmd.Dispose()
            adoCn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the HQ_VALUE stored for one item (HQ_ID) of a visit in DIALYSISPLAN_LIST. The Object
    ''' from ExecuteScalar is converted to String on return, and a missing row gives Nothing.
    ''' dialvisitno is ByRef, but this method only reads it.
    ''' </summary>
    Public Function Checkstatus(ByRef dialvisitno As String, ByVal code As String) As String
        Dim AppSettings As AppSettings
        Dim adoCn As OleDb.OleDbConnection
        Dim adoCmd As OleDb.OleDbCommand
        Dim dt As DataTable
        Dim Query As String = ""
        dt = New DataTable
        AppSettings = New AppSettings
        adoCmd = New OleDb.OleDbCommand
        adoCn = New OleDb.OleDbConnection
        Try
            adoCn.ConnectionString = AppSettings.GetConnectionString
            adoCn.Open()
            adoCmd.Connection = adoCn
            Query = "SELECT HQ_VALUE FROM DIALYSISPLAN_LIST WHERE DV_SLNO=? AND HQ_ID=?"

            adoCmd.CommandText = Query
            ' If(x, "") binds an empty string instead of Nothing when the caller passes Nothing.
            adoCmd.Parameters.AddWithValue("DV_SLNO", If(dialvisitno, ""))
            adoCmd.Parameters.AddWithValue("HQ_ID", If(code, ""))
            Dim quotedata As Object
            quotedata = adoCmd.ExecuteScalar

            Return quotedata
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adoCn.Close()
            adoCmd.Dispose()
            adoCn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the patient's most recent earlier completed visit with its machine, dialyser brand,
    ''' dialysate type, reuse number, pre-dialysis and post-assessment weight and blood pressure,
    ''' and dialyser usage. Every detail table is outer-joined, so the visit still appears when a
    ''' detail row is absent. Several usage rows give several result rows, newest usage date first,
    ''' and no earlier visit gives an empty table.
    ''' </summary>
    Public Function GetPreviousDialDetails(ByVal Pt_No As String, ByVal DV_No As String) As DataTable
        Dim AppSettings As AppSettings
        Dim adoCn As OleDb.OleDbConnection
        Dim adoCmd As OleDb.OleDbCommand
        Dim dt As DataTable
        Dim Query As String = ""
        dt = New DataTable
        AppSettings = New AppSettings
        adoCmd = New OleDb.OleDbCommand
        adoCn = New OleDb.OleDbConnection
        Try
            adoCn.ConnectionString = AppSettings.GetConnectionString
            adoCn.Open()
            adoCmd.Connection = adoCn
            ' The inner query ranks the patient's completed visits with a serial below DV_No and a
            ' date before now by serial, descending, and keeps rank 1. Example: with completed
            ' serials 100, 115 and 130 and DV_No '120', 130 fails the comparison and 115 is
            ' chosen. TO_NUMBER makes the comparison numeric, so serial 99 counts as below '120'.
            Query = "Select Dv.Dvc_Pdmachine,Eq.Eq_Name,Dv.Dvc_Pddialyzerbrand,Db.Dbc_Desc,Dv.Dvc_Pddialysertype,Dt.Dtc_Desc, " & _
            "Dv.Dvn_Pdreuseno, Dv.Dv_Slno, Dialysisplan.Dpn_Obprewgt, Dpn_Obsbp, Dpn_Obdbp, " & _
            "Hd_Postassessment.Hpn_Ldprewgt, Hpn_Ldsbp, Hpn_Lddbp, Dv.Dvd_Date Dvd_Lddate, Dvc_Bg_Code, " & _
            "Hd_Dialyserusage.Dun_Bloodtubings,Hd_Dialyserusage.Dun_Fbv,Hd_Dialyserusage.Dud_Date " & _
            "From Dialysisvisit Dv,Equipments Eq,Dialyzerbrand Db,Dialysatetype Dt,Dialysisplan,Hd_Postassessment, " & _
            "(Select Dun_Bloodtubings,Dun_Fbv,Dv_Slno,Dud_Date From Hd_Dialyserusage) Hd_Dialyserusage " & _
            "Where Dv.Dvc_Pdmachine = Eq.Eq_Code(+) And Dv.Dvc_Pddialyzerbrand = Db.Db_Code(+) And Dv.Dv_Slno = Dialysisplan.Dv_Slno(+) " & _
            "And Dv.Dv_Slno = Hd_Postassessment.Dv_Slno(+) And Dv.Dvc_Pddialysertype = Dt.Dt_Code(+) " & _
            "And Hd_Dialyserusage.Dv_Slno(+) = Dv.Dv_Slno " & _
            "And Dv.Dv_Slno In (Select Dv_Slno From (Select Dvd_Date,Dv_Slno,Row_Number() Over(Order By Dv_Slno Desc) Rmno " & _
            "From Dialysisvisit Where Dv_Slno < To_Number(?) And Dvc_Status = 'C' " & _
            "And Dvd_Date < Sysdate And Pt_No = ?) Where Rmno = 1) Order By Dud_Date Desc"
            adoCmd.CommandText = Query
            ' Dv_Slno is added before Pt_No because its '?' comes first in the inner query. In the
            ' other order the serial would be compared with the patient number.
            adoCmd.Parameters.AddWithValue("Dv_Slno", DV_No.Trim)
            adoCmd.Parameters.AddWithValue("Pt_No", Pt_No.Trim)
            Using dr As OleDbDataReader = adoCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            adoCn.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            adoCn.Close()
            adoCmd.Dispose()
            adoCn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Toggles confirmation of a visit and its booking together in one transaction. A current
    ''' status 'N' sets both flags to 'Y', and a current 'Y' sets both back to 'N', with the booking
    ''' update also writing a remark. Any other status leaves both command texts empty, so the first
    ''' execution throws, the transaction is rolled back and False is returned.
    ''' </summary>
    Public Function ConfirmVisit(ByVal Dvslno As String, ByVal status As Char) As Boolean
        Dim appSettings As New AppSettings
        Dim adocn As OleDbConnection
        Dim adocmd As New OleDbCommand
        adocn = New OleDbConnection
        Dim adotrans As OleDbTransaction
        Dim bRtn As Boolean = False
        Dim sColumnQuery As String = ""
        Try
            adocn.ConnectionString = appSettings.GetConnectionString
            adocn.Open()
            adocmd.Connection = adocn
            adotrans = adocn.BeginTransaction
            adocmd.Transaction = adotrans

            Dim Bookinsert As String = ""
            If status = "N" Then
                sColumnQuery = "update dialysisvisit set DVC_CONFIRM='Y' where DV_SLNO=?"
                Bookinsert = "update dialysisbooking set DBC_CONFIRM='Y',DBC_CONFIRMREMARKS='Confrimed From Request' where DV_SLNO=?"
            ElseIf status = "Y" Then
                sColumnQuery = "update dialysisvisit set DVC_CONFIRM='N' where DV_SLNO=?"
                Bookinsert = "update dialysisbooking set DBC_CONFIRM='N',DBC_CONFIRMREMARKS='Cancel From Request' where DV_SLNO=?"
            End If
            ' The parameter stays on the command, so both UPDATE statements reuse the same DV_SLNO
            ' value for their single '?'.
            adocmd.Parameters.AddWithValue("DV_SLNO", Dvslno)
            adocmd.CommandText = sColumnQuery
            bRtn = adocmd.ExecuteNonQuery

            adocmd.CommandText = Bookinsert
            ' bRtn is overwritten here, so the return value reports only whether the booking
            ' update touched a row; the visit update's count is discarded.
            bRtn = adocmd.ExecuteNonQuery

            ' Commit happens only after both updates succeed. An exception in either one sends
            ' control to Catch, where Rollback also undoes the visit update.
            adotrans.Commit()
            adocn.Close()
            Return bRtn
        Catch ex As Exception
            If adotrans IsNot Nothing Then adotrans.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            adocmd.Dispose()
            adocn.Dispose()
        End Try
    End Function
End Class
