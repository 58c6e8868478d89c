' Reads and updates outpatient visit requisitions, active salutations, visit counts and receipt
' checks in an Oracle database through OleDb, as part of the partial RegistrationDAL class. Each
' method opens its own connection from AppSettings.GetConnectionString, binds values to positional
' "?" placeholders, and disposes the command and connection in Finally, so the methods share no
' state between calls. Failures are written to the text log through AppSettings.SaveTextToFile and
' rethrown wrapped in an Exception with the message "Failed ". GetPendingVisitRequisitionDetails
' lists requisitions by their VRC_CLOSE and VRC_CANCEL columns, and SetCancelFlag and
' SaveVisitCloseEntry change exactly those columns, which decides whether a row still appears in
' that list.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection


Partial Public Class RegistrationDAL


    ''' <summary>
    ''' Returns the scalar from the database function CHK_VISIT_DETL for the three given keys, or
    ''' '0' when the function yields NULL; selecting from dual gives exactly one row, so the caller
    ''' gets one string it can compare with '0'.
    ''' </summary>
    Public Function GetVisitDetailsForDeletion(ByVal vscslno As String, ByVal ptno As String, ByVal docode As String) As String

        Dim appSettings As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sqlCmd As New OleDbCommand

        Dim isVisitAvail As String
        Dim sVisit As String = ""


        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            ' OleDb ignores parameter names and binds by position, so the three AddWithValue calls
            ' must stay in the order vscslno, ptno, docode to match the function's arguments;
            ' Nothing arguments are sent as empty strings, which Oracle treats as NULL.
            sVisit = "Select NVL(CHK_VISIT_DETL(?,?,?),'0') from dual "
            sqlCmd.Parameters.AddWithValue("?", If(vscslno, ""))
            sqlCmd.Parameters.AddWithValue("?", If(ptno, ""))
            sqlCmd.Parameters.AddWithValue("?", If(docode, ""))


            sqlCmd.CommandText = sVisit

            isVisitAvail = sqlCmd.ExecuteScalar
            Return isVisitAvail
        Catch ex As Exception
            ' Logs the class name, method name, message and the current request's raw URL, then
            ' wraps the exception so callers see "Failed " with the database error as its
            ' InnerException.
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " +
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ' Runs on success and failure alike; disposing the connection also closes it, so the
            ' methods without an explicit Close still release it here.
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Calls the database function UPD_RECEIPTDETL with the patient number, receipt date and mode
    ''' and returns its scalar, defaulting to 'N' when the function returns NULL.
    ''' </summary>
    Public Function GetReceiptDetailsForDeletion(ByVal ptno As String, ByVal receiptdate As Date, ByVal mode As String) As String

        Dim appSettings As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sqlCmd As New OleDbCommand

        Dim receiptqty As String
        Dim sReceipt As String = ""


        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            sReceipt = "Select NVL(UPD_RECEIPTDETL(?,?,?),'N') from dual "
            sqlCmd.Parameters.AddWithValue("?", If(ptno, ""))
            ' CStr formats the Date using the current thread culture, so the text the database
            ' function receives depends on the server's regional settings rather than on a fixed
            ' pattern.
            sqlCmd.Parameters.AddWithValue("?", CStr(receiptdate))
            sqlCmd.Parameters.AddWithValue("?", If(mode, ""))


            sqlCmd.CommandText = sReceipt

            receiptqty = sqlCmd.ExecuteScalar
            Return receiptqty
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " +
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)

        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads active salutations (SAC_STATUS 'Y') ordered by SAN_ORDER, then alias; a non-empty
    ''' argument is a single SA_CODE value to match, not a SQL fragment, and it is bound as a
    ''' parameter.
    ''' </summary>
    Public Function GetSalutationForRegistration(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim salutationDataSet As New DataTable
        Dim userGroupDTO As New List(Of UserGroupDto)
        Dim sQuery As String = ""

        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            sQuery &= "    SELECT SALUTATION.SA_CODE AS SaCode "
            sQuery &= "  , SALUTATION.SAC_DESC "
            sQuery &= "  , SALUTATION.SAC_SEX , "
            sQuery &= "    SALUTATION.SAC_ALIAS AS SaAlias "
            sQuery &= "    FROM SALUTATION WHERE ( SALUTATION.SAC_STATUS = 'Y' ) "
            ' The default empty string skips the code filter and returns every active row; passing
            ' Nothing makes .Length throw, which reaches the caller as the wrapped "Failed "
            ' exception.
            If sFilterConditions.Length > 0 Then
                sQuery = sQuery & " AND SALUTATION.SA_CODE= ?"
                sqlCmd.Parameters.AddWithValue("?", sFilterConditions)
            End If
            ' The ORDER BY is appended after the optional filter so that the AND clause stays
            ' inside the WHERE.
            sQuery &= "    ORDER BY SALUTATION.SAN_ORDER,SALUTATION.SAC_ALIAS  ASC "

            sqlCmd.CommandText = sQuery
            ' DataTable.Load reads all rows before the reader is disposed, so the table remains
            ' usable after the connection closes.
            Using sqlDatareader As OleDbDataReader = sqlCmd.ExecuteReader
                salutationDataSet.Load(sqlDatareader)
            End Using
            sqlConn.Close()
            Return salutationDataSet
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " +
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Uses the same salutation source as GetSalutationForRegistration, but only rows whose SAC_SEX
    ''' is M, F or O; the optional argument filters by sex code, e.g. "F" returns only active rows
    ''' with SAC_SEX 'F', and the result is sorted by alias only.
    ''' </summary>
    Public Function GetTitleForRegistration(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim titleDataSet As New DataTable
        Dim userGroupDTO As New List(Of UserGroupDto)
        Dim sQuery As String = ""

        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            sQuery &= "    SELECT SALUTATION.SA_CODE AS SaCode "
            sQuery &= "  , SALUTATION.SAC_DESC "
            sQuery &= "  , SALUTATION.SAC_SEX , "
            sQuery &= "    SALUTATION.SAC_ALIAS AS SaAlias "
            sQuery &= "    FROM SALUTATION WHERE ( SALUTATION.SAC_STATUS = 'Y' ) and SAC_SEX in ('M','F','O')  "
            ' Because SAC_SEX is already limited to M, F or O, any other filter value returns an
            ' empty table rather than an error.
            If sFilterConditions.Length > 0 Then
                sQuery = sQuery & " AND SALUTATION.SAC_SEX= ?"
                sqlCmd.Parameters.AddWithValue("?", sFilterConditions)
            End If
            sQuery &= "    ORDER BY SALUTATION.SAC_ALIAS  ASC "

            sqlCmd.CommandText = sQuery
            Using sqlDatareader As OleDbDataReader = sqlCmd.ExecuteReader
                titleDataSet.Load(sqlDatareader)
            End Using
            sqlConn.Close()
            Return titleDataSet
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " +
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds one query over VISITREQMAST joined to patient, salutation, assigned doctor,
    ''' requesting doctor and organisation rows, returning requisitions with VRC_CLOSE NULL for one
    ''' VRC_REQTOMHCODE, newest first; callFrom, vsctype and sFilterConditions each add WHERE
    ''' clauses, so the rows depend on all four arguments together.
    ''' </summary>
    Public Function GetPendingVisitRequisitionDetails(Optional ByVal sFilterConditions As String = "", Optional ByVal mhcode As String = "", Optional ByVal vsctype As String = "", Optional ByVal callFrom As String = "") As DataTable
        Dim appSettings As New AppSettings
        Dim sqlConn As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim salutationDataSet As New DataTable
        Dim sQuery As String = ""

        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            sQuery = "  select     VISITREQMAST.VRQ_SLNO    , "
            sQuery &= "      to_char(VISITREQMAST.VRD_DATE,'dd/MM/yyyy hh:mi:ss AM')VRD_DATE   , "
            sQuery &= "      VISITREQMAST.PT_NO        , "
            sQuery &= "      initcap(SALUTATION.SAC_ALIAS ||'  '|| PATIENT.PTC_PTNAME)PTC_PTNAME, "
            sQuery &= "      VISITREQMAST.do_code     , "

            sQuery &= "      VISITREQMAST.VRC_REQBY    ,   "
            sQuery &= "      nvl(VISITREQMAST.VRC_REMARKS,'NIL') as VRC_REMARKS  , to_char(VISITREQMAST.VRD_VISITDATE,'dd/mm/yyyy')  AS VRD_VISITDATE,"

            sQuery &= "      VISITREQMAST.VSC_TYPE visittype, "
            ' Maps the raw type code to a label; codes other than V, B and P produce NULL in this
            ' column, while the raw code is still returned as visittype.
            sQuery &= "  case   when VISITREQMAST.VSC_TYPE ='V'  then 'Visit'  "
            sQuery &= "         when VISITREQMAST.VSC_TYPE ='B'  then 'Appointment' "
            sQuery &= "          when VISITREQMAST.VSC_TYPE ='P'  then 'OpBooking' "
            sQuery &= "           end as VSC_TYPE,   "
            sQuery &= "      VISITREQMAST.VRC_CANCEL   , "
            sQuery &= "      VISITREQMAST.VRC_CLOSE   , "
            sQuery &= "      VISITREQMAST.VSC_SLNO    ,  "
            sQuery &= "      VISITREQMAST.US_CODE     , "
            sQuery &= "      VISITREQMAST.VRC_CLOSEDUSCODE , "
            sQuery &= "      VISITREQMAST.VRD_CLOSEDDATE ,VRC_MHCODE,Nvl(patient.ptc_pttype,'NO') ptc_pttype,"
            sQuery &= "      nvl(VRC_PREMEDICAL,'N') VRC_PREMEDICAL, "
            sQuery &= "      nvl(PATIENT.PTC_INHOUSE,'N') PTC_INHOUSE, "
            sQuery &= "      patient.or_code or_code, ' Dr. '|| DOCTOR.DOC_NAME AS DOCTORNAME,' Dr. '|| PENDINGDOCTOR.DOC_NAME AS  VRC_REQBYDOCTOR,"
            ' PatientStatusType reads the raw PTC_PTTYPE, so values other than VI, VV and NO,
            ' including NULL, give NULL here even though the ptc_pttype column above is defaulted
            ' to 'NO'.
            sQuery &= "    case   when PATIENT.PTC_PTTYPE ='VI'  then 'VIP' "
            sQuery &= "          when PATIENT.PTC_PTTYPE  ='VV'  then 'VVIP'      "
            sQuery &= "     when PATIENT.PTC_PTTYPE    ='NO'  then 'NIL'            end as PatientStatusType, "
            sQuery &= "    case  "
            sQuery &= "     when VISITREQMAST.PK_CODE IS NOT NULL  then 'PK' else 'NIL'  "
            sQuery &= "END AS PK  ,VISITREQMAST.PK_CODE,NVL(VISITREQMAST.VRC_REQTYPE,'R')VRC_REQTYPE "
            ' Oracle's (+) marks the outer-joined side, so requisitions with no matching doctor,
            ' requesting doctor, salutation or organisation still appear with NULLs in those
            ' columns; only PATIENT is joined as an inner join.
            sQuery &= "      FROM VISITREQMAST,PATIENT,SALUTATION,DOCTOR,  DOCTOR PENDINGDOCTOR,ORGANISATION "
            sQuery &= "      WHERE VISITREQMAST.PT_NO=PATIENT.PT_NO  AND"
            sQuery &= "      VISITREQMAST.DO_CODE = DOCTOR.DO_CODE(+) AND"
            ' Each WHERE fragment ends with AND so that the next clause can be appended directly;
            ' any new branch has to keep that trailing AND or the statement will not parse.
            sQuery &= "      VISITREQMAST.VRC_CLOSE IS NULL AND"
            ' For "MRD" the list holds only requisitions whose cancel flag is 'P' and that were
            ' requested today (trunc drops the time on both sides); every other caller sees only
            ' requisitions with no cancel flag at all.
            If callFrom = "MRD" Then
                sQuery &= "  VISITREQMAST.VRC_CANCEL  = 'P' AND trunc(VISITREQMAST.VRD_DATE) = trunc(sysdate) AND"
            Else
                sQuery &= "      VISITREQMAST.VRC_CANCEL IS NULL AND"
            End If
            ' "CA" further limits rows to those requested by a doctor whose DOC_ERMANAGER is 'Y';
            ' this condition stacks on the cancel-flag condition above instead of replacing it.
            If callFrom = "CA" Then
                sQuery &= "  visitreqmast.vrc_reqby in (SELECT do_code FROM doctor where NVL(DOCTOR.DOC_ERMANAGER,'N')='Y') AND "

            End If
            sQuery &= "      PATIENT.SA_CODE=SALUTATION.SA_CODE(+) AND "
            sQuery &= "      VISITREQMAST.VRC_REQBY=PENDINGDOCTOR.DO_CODE(+) AND ORGANISATION.or_code(+)=PATIENT.or_code and"
            ' mhcode is the first positional parameter and, when vsctype is neither "All" nor
            ' "premedical", vsctype is the second; no other "?" may be placed before them.
            sQuery = sQuery & "      VISITREQMAST.VRC_REQTOMHCODE = ? and"
            sqlCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' "All" covers only types V and B, not P; "premedical" ignores the type and filters on
            ' VRC_PREMEDICAL 'Y'; any other value, e.g. "P", is matched exactly against VSC_TYPE,
            ' and an empty vsctype binds as NULL, so that case returns no rows.
            If vsctype = "All" Then
                sQuery &= "     (VISITREQMAST.VSC_TYPE  = 'V' or  VISITREQMAST.VSC_TYPE  = 'B') "
            ElseIf vsctype = "premedical" Then
                sQuery &= "  VISITREQMAST.VRC_PREMEDICAL  = 'Y' "

            Else
                sQuery = sQuery & "  VISITREQMAST.VSC_TYPE  = ? "
                sqlCmd.Parameters.AddWithValue("?", If(vsctype, ""))
            End If

            ' sFilterConditions is inserted as raw SQL after "and", so it must be a complete
            ' boolean condition over these tables and must not contain "?" placeholders, because
            ' no parameters are added for it.
            If sFilterConditions.Length > 0 Then
                sQuery &= "      and "
                sQuery &= sFilterConditions
            End If
            sQuery &= "    ORDER BY VISITREQMAST.VRD_DATE  DESC "

            sqlCmd.CommandText = sQuery
            Using sqlDatareader As OleDbDataReader = sqlCmd.ExecuteReader
                salutationDataSet.Load(sqlDatareader)
            End Using
            sqlConn.Close()
            Return salutationDataSet
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " +
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Reads opn_crossconsult_freeevisits from VW_OPPARAM for one mh_code and returns it as an
    ''' Integer.
    ''' </summary>
    Public Function GetCrossConsultationFreeVisitCount(ByVal mhcode As String) As Integer

        Dim appSettings As New AppSettings
        Dim sqlCmd As New OleDbCommand
        Dim sqlConn As New OleDbConnection

        Dim visitCount As Integer
        Dim sQuery As String = ""
        Dim visitcountresult As Integer = 0


        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            sQuery = "Select opn_crossconsult_freeevisits from VW_OPPARAM where mh_code=? "
            sqlCmd.Parameters.AddWithValue("?", If(mhcode, ""))


            sqlCmd.CommandText = sQuery
            ' ExecuteScalar returns Object and is converted implicitly: no matching row gives
            ' Nothing, which becomes 0, whereas a NULL column value arrives as DBNull and fails
            ' the conversion, which sends control to the Catch block.
            visitcountresult = sqlCmd.ExecuteScalar
            visitCount = visitcountresult
            sqlConn.Close()
            Return visitCount
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " +
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts visitmast rows for the patient on one calendar day whose vsc_ent is 'C'.
    ''' </summary>
    Public Function GetTotalVisitCount(ByVal pt_no As String, ByVal visitDate As String) As Integer

        Dim appSettings As New AppSettings
        Dim sqlCmd As New OleDbCommand
        Dim sqlConn As New OleDbConnection

        Dim visitCount As Integer
        Dim sQuery As String = ""
        Dim VisitCountResult As Integer = 0


        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn
            ' visitDate must be text in Oracle's DD-Mon-YY form (two-digit day, abbreviated month
            ' name, two-digit year); trunc removes the time from vsd_date so that every visit on
            ' that day is counted, whatever its hour.
            sQuery = "select count (*) from visitmast where vsc_ent='C' and pt_no =? and trunc(vsd_date) = TO_DATE(?,'DD-Mon-YY')"
            sqlCmd.Parameters.AddWithValue("?", If(pt_no, ""))
            sqlCmd.Parameters.AddWithValue("?", If(visitDate, ""))

            sqlCmd.CommandText = sQuery
            ' COUNT(*) always returns one numeric row, so the conversion yields 0 when nothing
            ' matches instead of failing.
            VisitCountResult = sqlCmd.ExecuteScalar
            visitCount = VisitCountResult
            sqlConn.Close()
            Return visitCount
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " +
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Clears vrc_cancel to NULL and records userCode in VRC_MRDUSCODE for one requisition; with
    ''' the flag cleared, the row no longer matches the MRD branch of
    ''' GetPendingVisitRequisitionDetails (which needs 'P') and, while it stays open, appears in the
    ''' other callers' list.
    ''' </summary>
    Public Function SetCancelFlag(ByVal vrqSlNo As String, ByVal userCode As String) As Boolean

        Dim appSettings As New AppSettings
        Dim sqlCmd As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim sqlTrans As OleDbTransaction
        Dim sQuery As String = ""
        Dim isDeleted As Boolean = False

        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            ' OleDb requires the command's Transaction to be set to the connection's pending
            ' transaction; otherwise ExecuteNonQuery throws.
            sqlTrans = sqlConn.BeginTransaction()
            sqlCmd.Transaction = sqlTrans

            sQuery = "Update visitreqmast set vrc_cancel = NULL , VRC_MRDUSCODE = ? where vrq_slno = ?"
            sqlCmd.Parameters.AddWithValue("?", If(userCode, ""))
            sqlCmd.Parameters.AddWithValue("?", If(vrqSlNo, ""))


            sqlCmd.CommandText = sQuery
            ' The affected-row count is converted to Boolean: 0 (no row with that vrq_slno) gives
            ' False, and any other count gives True.
            isDeleted = sqlCmd.ExecuteNonQuery

            sqlTrans.Commit()
            sqlConn.Close()
            Return isDeleted
        Catch ex As Exception
            ' sqlTrans is Nothing when the failure happened before BeginTransaction, for example
            ' while opening the connection, so the rollback is skipped in that case.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " +
                                    System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function
#Region "Visit Entry"
    ''' <summary>
    ''' Closes each requisition in the list inside one transaction and writes an APPLOG row for each
    ''' single-row close; all updates commit together or, on any exception, all roll back.
    ''' </summary>
    Public Function SaveVisitCloseEntry(ByVal VisitList As List(Of OPVisitCloseDto)) As Boolean
        Dim appSettings As New AppSettings
        Dim sqlTrans As OleDbTransaction
        Dim sqlConn As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim classDBFunctions As New ClassDbFunctions
        Dim nErr As Integer = 0

        Dim sSQL As String = ""
        Dim nResult As Boolean

        Try
            sqlConn.ConnectionString = appSettings.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn

            sqlTrans = sqlConn.BeginTransaction()
            sqlCmd.Transaction = sqlTrans

            ' The same command object is reused for every statement, so Parameters.Clear before
            ' each one is required; leftover values would otherwise shift the positional bindings.
            For Each visitDTO As OPVisitCloseDto In VisitList
                With visitDTO

                    sSQL = " UPDATE ""VISITREQMAST"" SET ""VRC_CLOSE"" = 'Y', "

                    ' CLOSEDDATE must already be text in the mask's layout (two-digit day,
                    ' two-digit month, four-digit year, then 24-hour time with seconds), or
                    ' to_date raises an error and the whole list rolls back.
                    sSQL = sSQL & """VRC_CLOSEDUSCODE"" = ?, ""VRD_CLOSEDDATE"" = to_date(?,'dd-MM-yyyy hh24:mi:ss') "

                    sSQL = sSQL & " WHERE ""VRQ_SLNO"" = ?  "
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("?", If(.CLOSEDUSCODE, ""))
                    sqlCmd.Parameters.AddWithValue("?", If(.CLOSEDDATE, ""))
                    sqlCmd.Parameters.AddWithValue("?", If(.VISITDTLSLNO, ""))
                    sqlCmd.CommandText = sSQL
                    nErr = sqlCmd.ExecuteNonQuery()
                    ' nResult becomes True once any update touches a row and never returns to
                    ' False; an empty list, or one in which no VRQ_SLNO matches, returns False.
                    If nErr <> 0 Then nResult = True

                    ' The log row is written only when exactly one requisition was updated: a
                    ' count of zero writes nothing, and a count above one sets nResult but skips
                    ' the log.
                    If nErr = 1 Then
                        sSQL = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        sSQL = sSQL & " APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE,APC_MACHINE "
                        sSQL = sSQL & ", apc_mhcode  ) "
                        sSQL = sSQL & "VALUES ( 'OP' , SYSDATE ,  "
                        sSQL = sSQL & "? , to_date(?,'dd-MM-yyyy hh24:mi:ss'), 'PENDING VISIT REQUISITION', 'C' , 'Request Closed' ,  "
                        sSQL = sSQL & "? , ? ,? , ? ,?  )  "
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("?", If(.VISITDTLSLNO, ""))
                        ' APD_DOCDATE is formatted with the .NET pattern dd-MM-yyyy HH:mm:ss,
                        ' which matches the Oracle mask in the statement; values must follow the
                        ' column order: document number, document date, patient, user twice
                        ' (US_CODE and CREATED_US_CODE), machine, then mhcode.
                        sqlCmd.Parameters.AddWithValue("?", If(classDBFunctions.GetDateString(.APD_DOCDATE, "dd-MM-yyyy HH:mm:ss"), ""))
                        sqlCmd.Parameters.AddWithValue("?", If(.PAT_id, ""))
                        sqlCmd.Parameters.AddWithValue("?", If(.UserCode, ""))
                        sqlCmd.Parameters.AddWithValue("?", If(.UserCode, ""))
                        sqlCmd.Parameters.AddWithValue("?", If(.IP, ""))
                        sqlCmd.Parameters.AddWithValue("?", If(.MHCODE, ""))
                        sqlCmd.CommandText = sSQL
                        sqlCmd.ExecuteNonQuery()
                    End If
                End With
            Next
            sqlTrans.Commit()
            sqlConn.Close()
            Return nResult
        Catch ex As Exception
            ' A failure on any element also undoes the updates and log rows already written for
            ' the earlier elements, because they share the same uncommitted transaction.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            appSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                        System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try
    End Function
#End Region


End Class
