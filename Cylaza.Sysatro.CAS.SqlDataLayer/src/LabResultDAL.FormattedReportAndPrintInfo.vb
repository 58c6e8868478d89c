' Reads and saves the data behind formatted lab and radiology reports and their printed headers:
' checked results for a bill, report form types, lists of orderable tests, stored report
' templates, patient and sample details for the print header, admission status and patient type.
' Each method stands alone: it opens its own connection, builds its SQL, loads the rows into a
' DataTable and disposes the command and connection in Finally, so the methods can be called in
' any order. The OleDb readers also copy GetClinicalUser into the instance field sClinicalUser,
' while GetFormatedReportForm uses the Oracle client and GetConnectionStringForFunc instead. On
' any exception the readers log and return Nothing, so a failed query (Nothing) must be told apart
' from a query with no matches (an empty table). SaveFormatedFormTemplate is the only writer; it
' inserts or updates one FORMATEDFORM row in a transaction and returns success as a Boolean.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient
Imports System.Data.OleDb

Partial Public Class LabResultDAL

#Region "Global Variable declaration"
#End Region
#Region "Data Retrieval"
#Region "For Combo Box- Author Of Report"

    ''' <summary>
    ''' Returns the result rows for one bill, each joined with its bill header (bill number, e-mail,
    ''' patient name) and its sub-test's report type, but only rows whose entry flag is 'Y' or 'J'
    ''' and whose checked flag is 'Y'.
    ''' </summary>
    Public Function GetSelectedResultForMail(ByVal BmcSlno As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim _DbCon As New OleDb.OleDbConnection
        Dim _DbCmd As New OleDb.OleDbCommand
        Dim _DT As New DataTable
        Dim _Sql As String = ""
        Dim _filter As String = ""

        Try
            _DbCon.ConnectionString = _appSettings.GetConnectionString
            _DbCon.Open()
            ' The clinical user is stored on the instance; nothing in this query reads it, so the
            ' assignment only matters to code that reads the field afterwards.
            Me.sClinicalUser = _appSettings.GetClinicalUser
            _DbCmd.Connection = _DbCon

            ' NVL turns a null printed flag or result-hide flag into 'N', so callers can test
            ' these columns against 'Y' without checking for DBNull first.
            _Sql = " SELECT TESTRESULT.*, billmast.BM_NO, prodescription.PDC_REPTYPE,nvl(TESTRESULT.tsc_printed,'N') tsc_printed ,nvl(TESTRESULT.tsc_resulthide,'N') tsc_resulthideParam,"
            _Sql = _Sql & "  billmast.BMC_EMAIL,billmast.PTC_NAME "
            _Sql = _Sql & "  FROM TESTRESULT, billmast, prodescription "
            _Sql = _Sql & " WHERE TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            _Sql = _Sql & "       AND TESTRESULT.TSC_PDCODESUB = prodescription.pd_code "
            ' The bill serial is trimmed and each single quote is doubled before being placed
            ' inside the literal, so O'X becomes 'O''X' in the SQL text.
            _Sql = _Sql & "         and testresult.bmc_slno ='" & Replace(BmcSlno.Trim, "'", "''") & "' "
            _Sql = _Sql & "       and TESTRESULT.TSC_ENTERED in ('Y','J') and TESTRESULT.TSC_CHECKED='Y' "

            _DbCmd.CommandText = _Sql
            ' DataTable.Load pulls every row from the reader before the Using block closes it, so
            ' the table is complete before the connection is closed.
            Using _DbDataReader As OleDb.OleDbDataReader = _DbCmd.ExecuteReader()
                _DT.Load(_DbDataReader)
            End Using
            _DbCon.Close()
            Return _DT
        Catch ex As Exception
            ' The log entry reads the URL of the current web request, so these methods expect to
            ' run inside an ASP.NET request.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, marks a failure; callers that go straight to .Rows will
            ' fail on it.
            Return Nothing
        Finally
            _DbCmd.Dispose()
            _DbCon.Dispose()
        End Try
    End Function
#End Region
#Region "Formated Form Retrieval"


    ''' <summary>
    ''' Returns every row of FORMTYPE with no filter or ordering, so the row order is whatever the
    ''' database gives.
    ''' </summary>
    Public Function GetFormatedReportType() As DataTable
        Dim _appSettings As New AppSettings
        Dim _DbCon As New OleDb.OleDbConnection
        Dim _DbCmd As New OleDb.OleDbCommand
        Dim _DT As New DataTable
        Dim _Sql As String = ""
        Dim _filter As String = ""

        Try
            _DbCon.ConnectionString = _appSettings.GetConnectionString
            _DbCon.Open()
            Me.sClinicalUser = _appSettings.GetClinicalUser
            _DbCmd.Connection = _DbCon

            _Sql = " SELECT * FROM FORMTYPE "

            _DbCmd.CommandText = _Sql
            Using _DbDataReader As OleDb.OleDbDataReader = _DbCmd.ExecuteReader()
                _DT.Load(_DbDataReader)
            End Using
            _DbCon.Close()
            Return _DT
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _DbCmd.Dispose()
            _DbCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the active tests (code and description, sorted by description) that the view links to
    ''' the given MH_CODE, keeping only those whose group is active and whose category type equals
    ''' ReptType.
    ''' </summary>
    Public Function GetRadiologyTestDescription(ByVal mh_code As String, ByVal ReptType As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim _DbCon As New OleDb.OleDbConnection
        Dim _DbCmd As New OleDb.OleDbCommand
        Dim _DT As New DataTable
        Dim _Sql As String = ""
        Dim _filter As String = ""

        Try
            _DbCon.ConnectionString = _appSettings.GetConnectionString
            _DbCon.Open()
            Me.sClinicalUser = _appSettings.GetClinicalUser
            _DbCmd.Connection = _DbCon

            _Sql = "              SELECT PRODESCRIPTION.PDC_DESC  PDC_DESC,PRODESCRIPTION.PD_CODE"
            _Sql = _Sql + "       FROM PRODESCRIPTION,"
            _Sql = _Sql + "            vw_prodescription,"
            _Sql = _Sql + "            procategory,"
            _Sql = _Sql + "            progroup"
            _Sql = _Sql + "      WHERE     PRODESCRIPTION.PDC_STATUS = 'Y'"
            _Sql = _Sql + "            AND PRODESCRIPTION.pd_code = vw_prodescription.pd_code"
            _Sql = _Sql + "            AND vw_prodescription.MH_CODE = '" & Replace(mh_code.Trim, "'", "''") & "'"
            _Sql = _Sql + "            AND progroup.pg_code = prodescription.pg_code"
            _Sql = _Sql + "            AND progroup.pc_code = procategory.pc_code"
            _Sql = _Sql + "            AND pgc_status = 'Y'"
            ' ReptType is compared with the category type, not with the product's own PDC_REPTYPE;
            ' that is how this query differs from GetLabTestDescription.
            _Sql = _Sql + "            AND procategory.pcc_type = '" & Replace(ReptType.Trim, "'", "''") & "'"
            _Sql = _Sql + "   ORDER BY PDC_DESC ASC"

            _DbCmd.CommandText = _Sql
            Using _DbDataReader As OleDb.OleDbDataReader = _DbCmd.ExecuteReader()
                _DT.Load(_DbDataReader)
            End Using
            _DbCon.Close()
            Return _DT
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _DbCmd.Dispose()
            _DbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active tests for an MH_CODE like GetRadiologyTestDescription, but it skips the group
    ''' and category joins and keeps only products whose own report type is 'R'.
    ''' </summary>
    Public Function GetLabTestDescription(ByVal mh_code As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim _DbCon As New OleDb.OleDbConnection
        Dim _DbCmd As New OleDb.OleDbCommand
        Dim _DT As New DataTable
        Dim _Sql As String = ""
        Dim _filter As String = ""

        Try
            _DbCon.ConnectionString = _appSettings.GetConnectionString
            _DbCon.Open()
            Me.sClinicalUser = _appSettings.GetClinicalUser
            _DbCmd.Connection = _DbCon

            _Sql = "              SELECT PRODESCRIPTION.PDC_DESC  PDC_DESC,PRODESCRIPTION.PD_CODE"
            _Sql = _Sql + "       FROM PRODESCRIPTION,vw_prodescription"
            _Sql = _Sql + "      WHERE     PRODESCRIPTION.PDC_STATUS = 'Y'"
            _Sql = _Sql + "            AND PRODESCRIPTION.pd_code = vw_prodescription.pd_code"
            _Sql = _Sql + "            AND vw_prodescription.MH_CODE = '" & Replace(mh_code.Trim, "'", "''") & "'"
            _Sql = _Sql + "            AND PRODESCRIPTION.PDC_REPTYPE = 'R'"
            _Sql = _Sql + "   ORDER BY PDC_DESC ASC"

            _DbCmd.CommandText = _Sql
            Using _DbDataReader As OleDb.OleDbDataReader = _DbCmd.ExecuteReader()
                _DT.Load(_DbDataReader)
            End Using
            _DbCon.Close()
            Return _DT
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _DbCmd.Dispose()
            _DbCon.Dispose()
        End Try
    End Function


#End Region
#End Region
#Region "Data Insert/Update"
#Region "Insert Update Formated Form Template"
    ''' <summary>
    ''' Inserts a new template when FormId is zero, otherwise updates the row with that FormId; both
    ''' paths run in one transaction and return True only after the commit.
    ''' </summary>
    Public Function SaveFormatedFormTemplate(ByVal FrmDTO As FormatedFormTemplate) As Boolean
        Dim _AppSettings As New AppSettings()
        Dim DbCon As New OleDb.OleDbConnection
        Dim DbCmd As New OleDb.OleDbCommand
        Dim DbTrans As OleDb.OleDbTransaction

        Dim NewCode As Object
        Dim sqlCode As String = ""
' Jump target for the duplicate-key retry in the Catch block; everything from here down, including
' the connection, the transaction and the cleared parameter list, is set up again on each pass.
SetPrimaryKey:
        DbCon.ConnectionString = _AppSettings.GetConnectionString()
        DbCon.Open()
        DbCmd.Connection = DbCon
        DbTrans = DbCon.BeginTransaction()
        DbCmd.Transaction = DbTrans
        ' Clearing matters on a retry, because the command object is reused and the positional
        ' parameters from the failed attempt would otherwise stay ahead of the new ones.
        DbCmd.Parameters.Clear()

        Try
            With FrmDTO
                ' For a numeric FormId, Nothing and 0 compare equal, so both tests pick the insert
                ' path for a record that has no key yet.
                If .FormId = Nothing Or .FormId = 0 Then
                    ' The next key is the highest existing FORMID plus one: with 41 as the maximum
                    ' it yields 42, and on an empty table NVL turns the null MAX into 0, giving 1.
                    sqlCode = "SELECT nvl(MAX( NVL(FORMID, 0)),0)+1  MaxSlNo  FROM FORMATEDFORM"
                    DbCmd.CommandText = sqlCode
                    NewCode = DbCmd.ExecuteScalar
                    ' The chosen key is written back into the DTO, so after a successful insert
                    ' the caller's object holds the new FormId.
                    If IsNothing(NewCode) Then .FormId = 1 Else .FormId = NewCode
                    If IsNothing(.FormId) Then Throw New Exception("Primary Key Generated Error")
                    sqlCode = "          INSERT INTO formatedform (formid,"
                    sqlCode = sqlCode & "                        datatype,"
                    sqlCode = sqlCode & "                        reportname,"
                    sqlCode = sqlCode & "                        data_code,"
                    sqlCode = sqlCode & "                        pd_code,"
                    sqlCode = sqlCode & "                        us_code,FORMATEDDATA,FORMATEDIMP,EDDATE,SRC_HTMLDATA,STATUS)"
                    ' FormId and ReportTypeCode go into the SQL text as bare numbers, while PdCode
                    ' and UserCode are trimmed, quote-doubled literals.
                    sqlCode = sqlCode & "   VALUES (" & .FormId & ","
                    sqlCode = sqlCode & "           ?,"
                    sqlCode = sqlCode & "           ?,"
                    sqlCode = sqlCode & "           " & .ReportTypeCode & ","
                    sqlCode = sqlCode & "          '" & Replace(.PdCode.Trim, "'", "''") & "',"
                    sqlCode = sqlCode & "          '" & Replace(.UserCode.Trim, "'", "''") & "',"
                    sqlCode = sqlCode & "          ?,"
                    sqlCode = sqlCode & "          ?,"
                    ' New rows always get the database's current time in EDDATE and 'Y' in
                    ' SRC_HTMLDATA; Status is placed inside quotes as given.
                    sqlCode = sqlCode & "          sysdate,'Y','" & .Status & "')"


                    DbCmd.CommandText = sqlCode
                    ' OleDb binds '?' markers by position, not name, so the four parameters must
                    ' be added in the order of the markers: datatype (ReportType), reportname,
                    ' FORMATEDDATA, then FORMATEDIMP.
                    Dim par3 As New OleDb.OleDbParameter("?", OleDbType.VarChar)
                    par3.Value = .ReportType
                    DbCmd.Parameters.Add(par3)

                    Dim par2 As New OleDb.OleDbParameter("?", OleDbType.VarChar)
                    par2.Value = .ReportName
                    DbCmd.Parameters.Add(par2)

                    ' The template body is sent as LongVarChar so that large formatted content is
                    ' not limited to a plain VarChar size.
                    Dim par As New OleDb.OleDbParameter("?", OleDbType.LongVarChar)
                    par.Value = .FormatedData
                    DbCmd.Parameters.Add(par)

                    Dim par1 As New OleDb.OleDbParameter("?", OleDbType.VarChar)
                    par1.Value = .FormatedImpression
                    DbCmd.Parameters.Add(par1)

                Else
                    ' The update uses a different marker order from the insert (FORMATEDDATA,
                    ' FORMATEDIMP, reportname), and the three parameters below are added in that
                    ' order; the datatype column is left unchanged on update.
                    sqlCode = " update formatedform set FORMATEDDATA=?"
                    sqlCode = sqlCode & "  ,FORMATEDIMP=? "
                    sqlCode = sqlCode & "  ,reportname=? "


                    sqlCode = sqlCode & "   ,pd_code='" & Replace(.PdCode.Trim, "'", "''") & "'"
                    sqlCode = sqlCode & "  ,data_code='" & .ReportTypeCode & "'"
                    sqlCode = sqlCode & "  ,EDDATE=sysdate "
                    sqlCode = sqlCode & "  ,SRC_HTMLDATA ='Y' "
                    sqlCode = sqlCode & "  ,STATUS ='" & .Status & "' "


                    ' Only the row whose FORMID matches is changed; an unknown FormId updates no
                    ' rows, yet the method still commits and returns True.
                    sqlCode = sqlCode & "  where  formid=" & .FormId & ""

                    DbCmd.CommandText = sqlCode

                    Dim par As New OleDb.OleDbParameter("?", OleDbType.LongVarChar)
                    par.Value = .FormatedData
                    DbCmd.Parameters.Add(par)

                    Dim par1 As New OleDb.OleDbParameter("?", OleDbType.VarChar)
                    par1.Value = .FormatedImpression
                    DbCmd.Parameters.Add(par1)

                    Dim par2 As New OleDb.OleDbParameter("?", OleDbType.VarChar)
                    par2.Value = .ReportName
                    DbCmd.Parameters.Add(par2)
                End If

            End With
            ' The single insert or update runs inside the transaction; the commit makes it
            ' visible, and any failure before that point goes to the rollback.
            DbCmd.ExecuteNonQuery()
            DbTrans.Commit()
            Return True

        Catch ex As Exception
            ' The rollback undoes the pending insert or update before any retry or logging.
            DbTrans.Rollback()
            '--------If Document ID Contains Duplicate value---------------
            If ex.Message.Contains("SYS_C0013256") Then
                ' FormId is set back to 0 so the retried pass takes the insert path again and
                ' reads a fresh MAX+1, which picks up a key inserted meanwhile by another save.
                FrmDTO.FormId = 0
                GoTo SetPrimaryKey
            End If
            ' Any other error is logged and reported as False, with no exception passed on to the
            ' caller.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' The connection is closed and disposed on every path, including after a successful
            ' commit.
            DbCon.Close()
            DbCmd.Dispose()
            DbCon.Dispose()
        End Try
    End Function
#End Region


#End Region
#Region "Selecting Stored data for BillMaster"
    ''' <summary>
    ''' Returns FORMATEDFORM rows sorted by report name; a non-empty filter is trimmed and added
    ''' word for word after WHERE, so the caller must pass valid SQL condition text.
    ''' </summary>
    Public Function GetFormatedReportForm(Optional ByVal _filter As String = "") As DataTable
        Dim _appSettings As New AppSettings
        Dim _DbCon As New OracleClient.OracleConnection
        Dim _DbCmd As New OracleClient.OracleCommand
        Dim _DT As New DataTable
        Dim _Sql As String = ""

        Try
            ' This reader uses the Oracle client and a separate connection string, unlike the
            ' OleDb methods in this class.
            _DbCon.ConnectionString = _appSettings.GetConnectionStringForFunc()
            _DbCon.Open()
            _DbCmd.Connection = _DbCon
            _Sql = "select * from FORMATEDFORM "
            ' An empty or whitespace filter adds no WHERE clause, so every stored template is
            ' returned.
            If _filter.Trim.Length > 0 Then
                _Sql = _Sql & " where  "
                _Sql = _Sql & _filter.Trim
            End If
            _Sql = _Sql & " ORDER BY REPORTNAME ASC "
            _DbCmd.CommandText = _Sql
            Using _DbDataReader As OracleClient.OracleDataReader = _DbCmd.ExecuteReader()
                _DT.Load(_DbDataReader)
            End Using
            _DbCon.Close()
            Return _DT
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _DbCon.Close()
            _DbCmd.Dispose()
            _DbCon.Dispose()
            _appSettings = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds the print-header rows for one bill: patient, ages, doctor, department, bed and ward,
    ''' sample and result dates, address and referring doctor, limited to the given counters and
    ''' sub-test codes when they are supplied. bmno is not used in the query.
    ''' </summary>
    Public Function GetPatientInfoInPrint(ByVal bmcslno As String, ByVal bmccnt As String, Optional ByVal bmno As String = "", Optional ByVal pdcode As String = "") As DataTable
        Dim _appSettings As New AppSettings
        Dim _DbCon As New OleDb.OleDbConnection
        Dim _DbCmd As New OleDb.OleDbCommand
        Dim _DT As New DataTable
        Dim _Sql As String = ""
        Dim _filter As String = ""

        Try
            _DbCon.ConnectionString = _appSettings.GetConnectionString
            _DbCon.Open()
            Me.sClinicalUser = _appSettings.GetClinicalUser
            _DbCmd.Connection = _DbCon

            ' DISTINCT folds together rows that are the same in every selected column, such as
            ' several results of one bill line with equal dates.
            _Sql = " SELECT DISTINCT BILLMAST.PT_NO, "
            _Sql = _Sql + "       SALUTATION.SAC_ALIAS, "
            _Sql = _Sql + "       BILLMAST.PTC_NAME, "
            _Sql = _Sql + "       BILLMAST.BM_NO, "
            _Sql = _Sql + "       BILLMAST.BMD_DATE, "
            _Sql = _Sql + "       BILLMAST.PTN_DAYAGE, "
            _Sql = _Sql + "       BILLMAST.PTN_MONTHAGE, "
            ' Oracle treats '' as NULL, so NURSE, NURSE1, BED, BED1, STARTCHAR and DP_CODE always
            ' come back as null columns.
            _Sql = _Sql + "       '' NURSE, "
            _Sql = _Sql + "       '' NURSE1, "
            _Sql = _Sql + "       '' BED, "
            _Sql = _Sql + "       '' BED1, "
            _Sql = _Sql + "       BILLMAST.PTN_YEARAGE, "
            _Sql = _Sql + "       BILLMAST.DO_CODE, "
            _Sql = _Sql + "       BILLMAST.PTC_SEX, "
            _Sql = _Sql + "       BILLMAST.BMC_IPOP, "
            _Sql = _Sql + "       BILLMAST.IP_NO IP_NO, "
            _Sql = _Sql + "       BILLMAST.BMC_SLNO, "
            _Sql = _Sql + "       '' STARTCHAR, "
            _Sql = _Sql + "       SAMPLECOLLECTION.SMC_DATE SAMPLEDT, "
            _Sql = _Sql + "       TESTRESULT.TSD_ENTDATE RSLTEDT, "
            _Sql = _Sql + "       TESTRESULT.TSD_CHECKDATE RSLTCKT, "
            _Sql = _Sql + "       nvl(BILLMAST.BMC_MLC,'N') BMC_MLC, "
            ' The patient-type description comes from a scalar subquery, so a bill whose type code
            ' has no match still returns a row, with ptc_desc null.
            _Sql = _Sql + "       BILLMAST.BMC_PTCODE,(Select ptc_desc from pattype where pt_code= BILLMAST.BMC_PTCODE) ptc_desc, "
            _Sql = _Sql + "       BILLMAST.UT_CODE, "
            _Sql = _Sql + "       '' DP_CODE, "
            _Sql = _Sql + "       DOCTOR.DOC_NAME, "
            _Sql = _Sql + "       BED.BDC_NO, "
            _Sql = _Sql + "       DEPARTMENT.DPC_DESC, "
            ' INSURED is 'Y' whenever the bill has an insurance serial and 'N' when it is null; a
            ' serial of 'N' would also give 'N'.
            _Sql = _Sql + "       TESTRESULT.SMC_SLNO,DECODE(NVL(BILLMAST.INS_SLNO,'N'),'N','N','Y') INSURED,  "
            _Sql = _Sql + "       BILLMAST.BMN_TOKEN  OPN_TOKEN, "
            _Sql = _Sql + "       NURSTATION.NSC_DESC,  "
            ' SECSAMDATE is the latest collection date among the bill's non-cancelled samples,
            ' narrowed by the same sub-test and counter lists as the main query.
            _Sql = _Sql + "       (SELECT MAX(SMC_DATE) FROM SAMPLECOLLECTION WHERE BMC_SLNO = '" & Replace(bmcslno, "'", "''") & "' "
            ' pdcode is placed inside IN (...) unchanged, so it must already be a comma-separated
            ' list of quoted codes such as 'A1','B2'; an empty string skips the condition.
            If Len(pdcode) > 0 Then
                _Sql = _Sql + "      AND SMC_TSCPDCODE IN (" & pdcode & ") "
            End If
            If Len(bmccnt) > 0 Then
                _Sql = _Sql + "      AND   BMC_CNT in (" & bmccnt & ") "
            End If
            _Sql = _Sql + "        AND SMC_CANCEL IS NULL) SECSAMDATE,"
            _Sql = _Sql + "       TESTRESULT.TSC_WORKLISTNO,PATIENT.PTD_DOB PTD_DOB,PATIENT.PTC_SERVNO,TESTRESULT.TSC_PDCODESUB,BILLMAST.BMC_MOBILENO ,  "
            ' SAMACCEPTDATE repeats the SECSAMDATE filters but takes the latest sample acceptance
            ' time.
            _Sql = _Sql + "       (SELECT MAX(SMD_ACCEPTEDDT) FROM SAMPLECOLLECTION WHERE BMC_SLNO = '" & Replace(bmcslno, "'", "''") & "' "
            If Len(pdcode) > 0 Then
                _Sql = _Sql + "      AND SMC_TSCPDCODE IN (" & pdcode & ") "
            End If
            If Len(bmccnt) > 0 Then
                _Sql = _Sql + "      AND   BMC_CNT in (" & bmccnt & ") "
            End If
            _Sql = _Sql + "        AND SMC_CANCEL IS NULL) SAMACCEPTDATE, "
            _Sql = _Sql + "   (initcap(nvl(billmast.BMC_LOADD1,''))  || ', ' || initcap(nvl(billmast.BMC_LOADD2,''))) Address, "
            _Sql = _Sql + "  (select Doc_name from refdoctor where do_code=BILLMAST.BMC_DOCODE) RefDoctor, "
            _Sql = _Sql + "  billdetl.Bdc_PickupDate SAMPLEPICKUPDT "
            _Sql = _Sql + "  FROM TESTRESULT, "
            _Sql = _Sql + "       BILLMAST, "
            _Sql = _Sql + "       SALUTATION, "
            _Sql = _Sql + "       DOCTOR, "
            _Sql = _Sql + "       SPECIALITY, "
            _Sql = _Sql + "       DEPARTMENT, "
            _Sql = _Sql + "       BED,"
            _Sql = _Sql + "       SAMPLECOLLECTION, "
            _Sql = _Sql + "       BILLDETL, "
            _Sql = _Sql + "       NURSTATION,IPADMISS,PATIENT "
            _Sql = _Sql + " WHERE     TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            _Sql = _Sql + "       AND BILLMAST.BMC_SLNO   = BILLDETL.BMC_SLNO "
            _Sql = _Sql + "       AND BILLDETL.PD_CODE = TESTRESULT.PD_CODE "
            _Sql = _Sql + "       AND BILLDETL.BMC_CNT = TESTRESULT.BMC_CNT "
            _Sql = _Sql + "       AND BILLMAST.SA_CODE = SALUTATION.SA_CODE "
            ' The (+) outer joins keep the result row when there is no sample, doctor, specialty,
            ' department, admission, bed, ward or patient record, with those columns null; the
            ' billing detail join is required, so each result must match a bill line on the same
            ' code and counter.
            _Sql = _Sql + "       AND SAMPLECOLLECTION.SMC_SLNO(+) = TESTRESULT.SMC_SLNO "
            _Sql = _Sql + "       AND BILLMAST.DO_CODE = DOCTOR.DO_CODE(+) "
            _Sql = _Sql + "       AND DOCTOR.SP_CODE = SPECIALITY.SP_CODE(+) "
            _Sql = _Sql + "       AND SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE(+) "
            _Sql = _Sql + "       AND BILLMAST.IP_NO = IPADMISS.IP_NO(+) AND IPADMISS.BD_CODE = BED.BD_CODE(+) "
            _Sql = _Sql + "       AND BED.NS_CODE = NURSTATION.NS_CODE(+) "
            ' Unlike the other readers, bmcslno is not trimmed here, so surrounding spaces make
            ' the match fail.
            _Sql = _Sql + "       AND TESTRESULT.BMC_SLNO = '" & Replace(bmcslno, "'", "''") & "' "
            _Sql = _Sql + "       AND BILLMAST.PT_NO = PATIENT.PT_NO(+) "

            ' bmccnt is a raw comma-separated list for IN (...), for example 1,2; an empty string
            ' returns the results of every counter on the bill.
            If Len(bmccnt) > 0 Then
                _Sql = _Sql + "       AND TESTRESULT.BMC_CNT IN ( " & bmccnt & ") "
            End If
            If Len(pdcode) > 0 Then
                _Sql = _Sql + "       AND TESTRESULT.TSC_PDCODESUB IN (" & pdcode & ") "
            End If

            ' The most recently checked result comes first, so callers reading row 0 get its
            ' dates.
            _Sql = _Sql + "       ORDER BY TESTRESULT.TSD_CHECKDATE DESC "
            _DbCmd.CommandText = _Sql
            Using _DbDataReader As OleDb.OleDbDataReader = _DbCmd.ExecuteReader()
                _DT.Load(_DbDataReader)
            End Using
            _DbCon.Close()
            Return _DT
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _DbCmd.Dispose()
            _DbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the IPC_STATUS column for one admission number; an unknown number gives an empty
    ''' table, not Nothing.
    ''' </summary>
    Public Function GetIpStatus(ByVal ipno As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim _DbCon As New OleDb.OleDbConnection
        Dim _DbCmd As New OleDb.OleDbCommand
        Dim _DT As New DataTable
        Dim _Sql As String = ""
        Dim _filter As String = ""

        Try
            _DbCon.ConnectionString = _appSettings.GetConnectionString
            _DbCon.Open()
            Me.sClinicalUser = _appSettings.GetClinicalUser
            _DbCmd.Connection = _DbCon

            _Sql = "SELECT IPC_STATUS FROM IPADMISS WHERE IP_NO='" & Replace(ipno, "'", "''") & "'"

            _DbCmd.CommandText = _Sql
            Using _DbDataReader As OleDb.OleDbDataReader = _DbCmd.ExecuteReader()
                _DT.Load(_DbDataReader)
            End Using
            _DbCon.Close()
            Return _DT
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _DbCmd.Dispose()
            _DbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's type description only when that type's status is 'Y'; an unknown
    ''' patient or inactive type gives an empty table.
    ''' </summary>
    Public Function GetPatType(ByVal ptno As String) As DataTable
        Dim _appSettings As New AppSettings
        Dim _DbCon As New OleDb.OleDbConnection
        Dim _DbCmd As New OleDb.OleDbCommand
        Dim _DT As New DataTable
        Dim _Sql As String = ""
        Dim _filter As String = ""

        Try
            _DbCon.ConnectionString = _appSettings.GetConnectionString
            _DbCon.Open()
            Me.sClinicalUser = _appSettings.GetClinicalUser
            _DbCmd.Connection = _DbCon

            _Sql = "select PATTYPE.PTC_DESC from PATTYPE,PATIENT  WHERE PATTYPE.PT_CODE=PATIENT.PT_CODE and PTC_STATUS='Y' and PATIENT.PT_NO='" & Replace(ptno, "'", "''") & "'"
            _DbCmd.CommandText = _Sql
            Using _DbDataReader As OleDb.OleDbDataReader = _DbCmd.ExecuteReader()
                _DT.Load(_DbDataReader)
            End Using
            _DbCon.Close()
            Return _DT
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _DbCmd.Dispose()
            _DbCon.Dispose()
        End Try
    End Function

#End Region



End Class
