' Reads and updates laboratory sample, billing, equipment and test result tables in an
' Oracle-style database over OleDb, through part of LabPortalDAL (reject, revert, existence check,
' status procedure) and the LabResultApiDAL class (analyzer lookups, user check, radiology status
' update). Every method builds a fresh connection from AppSettings, writes SQL with positional ?
' placeholders, binds values with AddWithValue in placeholder order, runs it and disposes command
' and connection in Finally. The two list-based writes and the procedure call run in one
' transaction that is committed at the end and rolled back on exception. Caught exceptions are
' logged through AppSettings.SaveTextToFile and turned into a fallback return value instead of
' being rethrown.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


'FentaVo.Sysatro.CAS.SqlDataLayer
Partial Public Class LabPortalDAL


    ''' <summary>
    ''' SaveRejectSample
    ''' </summary>
    Public Function SaveRejectSample(ByVal DtoList As List(Of TestDeliveryMark), Optional ByVal rejectReason As String = "") As Boolean
        ' Sets the accept flag to J and stores the one shared reason on every listed sample row,
        ' all in a single transaction, so either every row changes or none does. Returns True
        ' after commit, even for an empty list where nothing is updated; any exception rolls back
        ' rows already changed in the batch and returns False. A row that matches nothing is not
        ' treated as an error.
        Dim settings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim DBCommand As New OleDbCommand
        Dim sqlTransact As OleDb.OleDbTransaction = Nothing
        Dim iRowsAffected As Integer
        Dim DbFunc As New ClassDbFunctions
        Dim SqlStr As String = ""
        Try
            cn.ConnectionString = settings.GetConnectionString
            cn.Open()
            DBCommand.Connection = cn
            ' The transaction must be attached to the command before any ExecuteNonQuery, because
            ' OleDb refuses to run a command on a connection with a pending local transaction
            ' unless the command carries it.
            sqlTransact = cn.BeginTransaction
            DBCommand.Transaction = sqlTransact
            For Each testdto As TestDeliveryMark In DtoList
                With testdto
                    SqlStr = "update LpSampleCollection set "
                    SqlStr = SqlStr + " SMC_ACCEPTED='J',SMC_REJREASON = ? where pr_slno=? AND  SMC_TSCPDCODE=? "
                    SqlStr = SqlStr + " and PRN_ITEMSLNO=? and pd_code=? "
                    DBCommand.CommandText = SqlStr
                    ' One command is reused for every row, so old parameters are cleared first;
                    ' OleDb binds ? placeholders by position and ignores the names, so the five
                    ' AddWithValue calls must stay in the order the placeholders appear.
                    DBCommand.Parameters.Clear()
                    DBCommand.Parameters.AddWithValue("@RejectReason", rejectReason.Trim())
                    ' BMC_SLNO and TSC_PDCODESUB are trimmed directly, so a null in either throws
                    ' and rolls back the whole batch, while a null bmc_cnt or pd_code is bound as
                    ' an empty string.
                    DBCommand.Parameters.AddWithValue("@PrSlNo", .BMC_SLNO.Trim)
                    DBCommand.Parameters.AddWithValue("@TscPdCode", .TSC_PDCODESUB.Trim)
                    DBCommand.Parameters.AddWithValue("@ItemSlNo", If(.bmc_cnt, ""))
                    DBCommand.Parameters.AddWithValue("@PdCode", If(.pd_code, ""))
                    iRowsAffected = DBCommand.ExecuteNonQuery()
                End With
            Next
            sqlTransact.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            ' sqlTransact is still Nothing when the failure came before BeginTransaction, for
            ' example when the connection could not open, so rollback is attempted only once a
            ' transaction exists.
            If sqlTransact IsNot Nothing Then
                If sqlTransact IsNot Nothing Then sqlTransact.Rollback()
            End If
            ' The log entry carries the class and method name, the exception message and the raw
            ' URL of the current web request.
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            DBCommand.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' CheckIfSampleNoGenerated
    ''' </summary>
    Public Function CheckIfSampleNoGenerated(ByVal PrSlNo As String, Optional ByVal PdCode As String = "") As Boolean
        ' Reports whether any LPSampleCollection row exists for the serial, optionally narrowed to
        ' one procedure code. A database error also returns False, so callers cannot tell a
        ' failure from an absent row.
        Dim settings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim DBCommand As New OleDbCommand
        Dim DbFunc As New ClassDbFunctions
        Dim sqlstring As String = ""
        Dim dt As New DataTable
        Try
            cn.ConnectionString = settings.GetConnectionString
            cn.Open()
            DBCommand.Connection = cn
            sqlstring = " select SMC_SLNO from LPSampleCollection   "
            sqlstring = sqlstring + "  where pr_slno=?   "
            DBCommand.Parameters.AddWithValue("@PrSlNo", PrSlNo.Trim)
            ' The PD_CODE clause and its parameter are added together so placeholders and
            ' parameters stay equal in number; a null or empty PdCode searches across all
            ' procedure codes.
            If Not String.IsNullOrEmpty(PdCode) Then
                sqlstring = sqlstring + "   AND  PD_CODE=?  "
                DBCommand.Parameters.AddWithValue("@PdCode", PdCode.Trim())
            End If
            DBCommand.CommandText = sqlstring
            Using dataReader = DBCommand.ExecuteReader
                dt.Load(dataReader)
            End Using

            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                      System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            DBCommand.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' RevertDispatchedSamples
    ''' </summary>
    Public Function RevertDispatchedSamples(ByVal DtoList As List(Of TestDeliveryMark)) As Boolean
        ' Resets dispatch state for each listed sample in one transaction: the dispatched flag is
        ' emptied, dispatch user and date are restamped, and the accept flag that SaveRejectSample
        ' sets to J goes back to null. Rows are selected by the same five-column key as in
        ' SaveRejectSample, and an exception rolls back every row already updated and returns
        ' False.
        Dim settings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim DBCommand As New OleDbCommand
        Dim sqlTransact As OleDb.OleDbTransaction = Nothing
        Dim iRowsAffected As Integer
        Dim DbFunc As New ClassDbFunctions
        Dim SqlStr As String = ""
        Try
            cn.ConnectionString = settings.GetConnectionString
            cn.Open()
            DBCommand.Connection = cn
            sqlTransact = cn.BeginTransaction
            DBCommand.Transaction = sqlTransact
            For Each testdto As TestDeliveryMark In DtoList
                With testdto
                    ' sysdate is the database server clock, so the dispatch date reflects database
                    ' time rather than the web server's time.
                    SqlStr = "update LpSampleCollection set SMN_DISPATCHUSER=?,SMC_DISPATCHED='',SMD_DISPATCHDATE=sysdate,"
                    SqlStr = SqlStr + " SMC_ACCEPTED=null where pr_slno=? AND  SMC_TSCPDCODE=? "
                    SqlStr = SqlStr + " and PRN_ITEMSLNO=? and pd_code=?"
                    DBCommand.CommandText = SqlStr
                    DBCommand.Parameters.Clear()
                    ' The dispatch user comes from the session entry LPUserCode; Convert.ToString
                    ' turns a missing entry into an empty string instead of failing.
                    DBCommand.Parameters.AddWithValue("@DispatchUser", Convert.ToString(HttpContext.Current.Session("LPUserCode")))
                    DBCommand.Parameters.AddWithValue("@PrSlNo", .BMC_SLNO.Trim)
                    DBCommand.Parameters.AddWithValue("@TscPdCode", .TSC_PDCODESUB.Trim)
                    DBCommand.Parameters.AddWithValue("@ItemSlNo", If(.bmc_cnt, ""))
                    DBCommand.Parameters.AddWithValue("@PdCode", If(.pd_code, ""))
                    iRowsAffected = DBCommand.ExecuteNonQuery()
                End With
            Next
            sqlTransact.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If sqlTransact IsNot Nothing Then
                If sqlTransact IsNot Nothing Then sqlTransact.Rollback()
            End If
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            DBCommand.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Runs the lab portal test status update procedure for the given serial number.
    ''' </summary>
    Public Sub SaveToLptestStatus(ByVal prslno As String)
        ' Calls PROC_LPTESTSTATUSUPDATION for one serial inside a transaction. Being a Sub whose
        ' errors are logged and swallowed, it gives callers no signal of failure.
        Dim settings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim DBCommand As New OleDbCommand
        Dim sqlTransact As OleDb.OleDbTransaction = Nothing
        Dim DbFunc As New ClassDbFunctions
        Dim strSQL As String = ""
        Try
            cn.ConnectionString = settings.GetConnectionString
            cn.Open()
            DBCommand.Connection = cn
            sqlTransact = cn.BeginTransaction
            DBCommand.Transaction = sqlTransact
            ' A null or empty serial skips the call, and the empty transaction is simply
            ' committed.
            If Not String.IsNullOrEmpty(prslno) Then
                ' The procedure is wrapped in an anonymous Begin ... End; block so it runs as one
                ' statement with its single positional argument.
                strSQL = "Begin PROC_LPTESTSTATUSUPDATION(?);" & "End;"
                DBCommand.CommandText = strSQL
                ' Single quotes are stripped before binding, so a serial such as 12'34 reaches the
                ' procedure as 1234.
                DBCommand.Parameters.AddWithValue("@PrSlNo", prslno.Replace("'", ""))
                DBCommand.ExecuteNonQuery()
            End If

            sqlTransact.Commit()
            cn.Close()

        Catch ex As Exception
            If sqlTransact IsNot Nothing Then
                If sqlTransact IsNot Nothing Then sqlTransact.Rollback()
            End If
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            DBCommand.Dispose()
            cn.Dispose()
        End Try
    End Sub
End Class


''' <summary>
''' Lookups over sample collection, equipment mapping, billing, user and test result tables plus one
''' radiology status update; each method opens its own connection and returns a fallback value when
''' an exception is caught.
''' </summary>
Public Class LabResultApiDAL

    ''' <summary>
    ''' Lists collected samples whose procedures are mapped to the analyzer with serial analyzerId
    ''' at facility facilityId, with bill, patient and doctor details. A non-empty sampleId selects
    ''' that one sample; otherwise dFromDate sets the earliest collection time. Rows are ordered by
    ''' collection date, bill serial and bill count, and after an exception the same DataTable is
    ''' returned, empty if the query never ran.
    ''' </summary>
    Public Function GetProcedureList(ByVal analyzerId As String, ByVal sampleId As String, ByVal facilityId As String, ByVal dFromDate As Date) As DataTable

        Dim settings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim DBCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlstring As String = ""
        Try
            cn.ConnectionString = settings.GetConnectionString
            cn.Open()
            DBCommand.Connection = cn
            sqlstring = "select  e.EQ_CODE,e.EQ_TYPE_CODE,e.PD_CODE,d.SMC_MHCODE,d.SMC_SLNO,d.SMC_DATE, "
            sqlstring = sqlstring & "d.BMC_CNT,e.EPC_PDCODE,e.EPC_SMCODE,e.EPC_SEND, f.BMC_SLNO,f.PT_NO,f.PTC_NAME,f.PTC_SEX,  "
            ' Age comes back as separate year, month and day columns; the birth date is formatted
            ' as dd-MM-yyyy text, and Nvl makes it empty when no birth date is present, including
            ' when no patient row matches the (+) outer join added below.
            sqlstring = sqlstring & "f.PTN_YEARAGE,f.PTN_MONTHAGE, f.PTN_DAYAGE,Nvl(to_char(H.PTD_DOB,'dd-MM-yyyy'),'') DOB,F.DO_CODE,DC.DOC_NAME  from SAMPLECOLLECTION d,EQUIPMENT_PROCEDUREMAPPING e,Equipments g,BILLMAST f,PATIENT h,DOCTOR dc   "
            ' (+) is Oracle's outer-join marker on the mapping and bill sides; the equipment and
            ' doctor joins that follow are plain equality joins.
            sqlstring = sqlstring & " where d.SMC_TSCPDCODE=e.PD_CODE(+) and d.BMC_SLNO= f.BMC_SLNO(+)  "
            sqlstring = sqlstring & " and E.EQ_CODE=G.EQ_CODE and DC.DO_CODE= F.DO_CODE    "
            sqlstring = sqlstring & " and G.EQ_SLNO=? and  EPC_PDCODE IS NOT  NULL  "
            ' The analyzer value is bound first because its ? comes first; the optional filter and
            ' then the facility filter must append text in the same order their parameters are
            ' added.
            DBCommand.Parameters.AddWithValue("@AnalyzerId", analyzerId)
            If (Not String.IsNullOrEmpty(sampleId)) Then
                sqlstring = sqlstring & " and SMC_SLNO=?  "
                DBCommand.Parameters.AddWithValue("@SampleId", sampleId)
            Else
                ' A From time of 14:07:09 formats as day/month/year followed by 02:7:09 PM, which
                ' the hh12:mi:ss am mask reads back as 14:07:09; InvariantCulture keeps the AM/PM
                ' designator in English so the mask matches.
                sqlstring = sqlstring & " and  d.SMC_DATE >=  to_date(?,'dd/MM/yyyy hh12:mi:ss am')  "
                DBCommand.Parameters.AddWithValue("@FromDate", dFromDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            End If

            ' Appended after either branch, so the facility value is always the last parameter.
            sqlstring = sqlstring + "  and F.PT_NO=H.PT_NO(+)   and SMC_MHCODE=? order by SMC_DATE,bmc_slno,bmc_cnt "
            DBCommand.Parameters.AddWithValue("@FacilityId", facilityId)
            DBCommand.CommandText = sqlstring
            Using dataReader = DBCommand.ExecuteReader
                dt.Load(dataReader)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dt
        Finally
            cn.Dispose()
            DBCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts API users whose upper-cased name equals the trimmed, upper-cased UserName and whose
    ''' authorization id equals the trimmed AuthorizationID. The raw scalar is returned as Object,
    ''' so 0 means no match and Nothing means an exception was caught, including a null argument
    ''' failing on Trim; callers convert the value themselves.
    ''' </summary>
    Public Function ValidateUser(ByVal UserName As String, ByVal AuthorizationID As String) As Object
        Dim settings As New AppSettings(), sqlString As String = ""
        Dim dt As New DataTable(), cn As New OleDbConnection, DBCommand As New OleDbCommand

        Try
            cn.ConnectionString = settings.GetConnectionString
            cn.Open()
            DBCommand.Connection = cn
            ' Upper-casing both sides makes the name match case-insensitive, so input " LabUser "
            ' matches a stored labuser, while the authorization id is compared with its case
            ' intact.
            sqlString = " Select count(AUC_USERNAME) from APIUSERS where UPPER(AUC_USERNAME)=? and AUC_AUTHID=?"
            DBCommand.CommandText = sqlString
            DBCommand.Parameters.AddWithValue("@UserName", UserName.Trim.ToUpper())
            DBCommand.Parameters.AddWithValue("@AuthorizationID", AuthorizationID.Trim)
            Dim obj As Object = DBCommand.ExecuteScalar()
            Return obj
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            DBCommand.Dispose()
            cn.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Maps an analyzer serial to its equipment code, returning an empty string when no row matches
    ''' or an exception is caught.
    ''' </summary>
    Public Function GetAnalyzerCode(ByVal AnalyzerId As String) As String
        Dim settings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim DBCommand As New OleDbCommand
        Dim SqlStr As String = ""
        Dim dt As New DataTable
        Try
            cn.ConnectionString = settings.GetConnectionString
            cn.Open()
            DBCommand.Connection = cn
            SqlStr = " Select eq_code from equipments where EQ_SLNO=? "
            DBCommand.CommandText = SqlStr
            DBCommand.Parameters.AddWithValue("@AnalyzerId", AnalyzerId)
            ' ExecuteScalar returns Nothing when no equipment row matches, and concatenating with
            ' "" turns that into an empty string.
            Dim obj As Object = DBCommand.ExecuteScalar() & ""

            Return obj
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                      System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            DBCommand.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns TSC_PDCODESUB and PD_CODE joined by a vertical bar from the test result matching
    ''' bill serial, bill count, sample and procedure code; since the filter pins TSC_PDCODESUB to
    ''' procedureCode, procedureCode A10 with PD_CODE B20 yields "A10|B20". No match or an exception
    ''' gives "".
    ''' </summary>
    Public Function GetProcedureCode(ByVal sampleId As String, ByVal billSerial As String, ByVal billItemSerial As String, ByVal procedureCode As String) As String
        Dim settings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim DBCommand As New OleDbCommand
        Dim SqlStr As String = ""
        Dim dt As New DataTable
        Try
            cn.ConnectionString = settings.GetConnectionString
            cn.Open()
            DBCommand.Connection = cn
            SqlStr = " Select TSC_PDCODESUB || '|' ||PD_CODE from testresult where bmc_slno=? "
            SqlStr = SqlStr & " and bmc_cnt=? and SMC_SLNO=?   "
            SqlStr = SqlStr & " and TSC_PDCODESUB = ?  "
            DBCommand.CommandText = SqlStr
            ' Parameters bind in placeholder order, bill serial, bill count, sample, procedure,
            ' not in the order of the method's own arguments.
            DBCommand.Parameters.AddWithValue("@BillSerial", billSerial)
            DBCommand.Parameters.AddWithValue("@BillItemSerial", billItemSerial)
            DBCommand.Parameters.AddWithValue("@SampleId", sampleId)
            DBCommand.Parameters.AddWithValue("@ProcedureCode", procedureCode)
            Dim obj As Object = DBCommand.ExecuteScalar() & ""
            Return obj
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                      System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            DBCommand.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' for updating radiology status
    ''' </summary>
    Public Function UpdateStudyStatus(patientId As String, status As String, completedTime As DateTime, Optional accessionNo As String = "") As Boolean

        ' Sets study status and completion time on each bill detail row of the patient's RADIOLOGY
        ' procedures on non-cancelled bills whose detail date lies within the last two days of
        ' database time. Returns True when at least one row changed; no matching rows and a caught
        ' exception both give False. No transaction is attached, so the single update is committed
        ' by the provider on its own.
        Dim settings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim DBCommand As New OleDbCommand
        Dim sqlTransact As OleDb.OleDbTransaction = Nothing
        Dim dt As New DataTable
        Dim SqlStr As String = ""
        Dim iRowsAffected As Integer = 0
        Try
            cn.ConnectionString = settings.GetConnectionString
            cn.Open()
            DBCommand.Connection = cn
            SqlStr = "    update billdetl  set BMC_STUDYSTATUS=  ?,"
            SqlStr = SqlStr + " BMD_STUDYCOMPLETED =  to_date(?,'dd/MM/yyyy hh12:mi:ss am')   "

            ' The subquery refers back to billdetl's pd_code and bmc_slno, so each detail row is
            ' checked against its own procedure and bill.
            SqlStr = SqlStr & " where (bmc_slno,pd_code) in (select bmc_slno,pd_code from prodescription,billmast where prodescription.pd_code=billdetl.pd_code "
            SqlStr = SqlStr + " and billmast.bmc_slno=billdetl.bmc_slno and billmast.pt_no=? and billmast.bmc_cancel is null "
            ' sysdate-2 means exactly 48 hours before the database's current time, not the start
            ' of the day two days back.
            SqlStr = SqlStr + " and CLINICALPROCCODE ='RADIOLOGY')  and   billdetl.bmd_DATE > sysdate-2 "
            DBCommand.CommandText = SqlStr
            DBCommand.Parameters.AddWithValue("@Status", status)
            ' The completion time uses the same text format and mask as GetProcedureList, so
            ' 09:05:00 in the morning is sent as 09:5:00 AM.
            DBCommand.Parameters.AddWithValue("@CompletedTime", completedTime.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            DBCommand.Parameters.AddWithValue("@PatientId", patientId)
            iRowsAffected = DBCommand.ExecuteNonQuery()
            cn.Close()
            ' Any positive count is success; it exceeds 1 when the patient has several radiology
            ' lines inside the window.
            If (iRowsAffected >= 1) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cn.Dispose()
            DBCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns mapping rows for exactly one sample and one mapped test code on one analyzer at one
    ''' facility; unlike GetProcedureList every filter is required and no patient or doctor columns
    ''' are joined. After an exception the same DataTable is returned, empty if the query never ran.
    ''' </summary>
    Public Function GetItemBillDetails(ByVal analyzerId As String, ByVal sampleId As String, ByVal facilityId As String, ByVal testCode As String) As DataTable
        Dim settings As New AppSettings()
        Dim cn As New OleDbConnection
        Dim DBCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlstring As String = ""
        Try
            cn.ConnectionString = settings.GetConnectionString
            cn.Open()
            DBCommand.Connection = cn
            sqlstring = "select  e.EQ_CODE,e.EQ_TYPE_CODE,e.PD_CODE,d.SMC_MHCODE,d.SMC_SLNO,d.SMC_DATE, "
            sqlstring = sqlstring & "d.BMC_CNT,e.EPC_PDCODE,e.EPC_SMCODE, f.BMC_SLNO  "
            sqlstring = sqlstring & "  from SAMPLECOLLECTION d,EQUIPMENT_PROCEDUREMAPPING e,Equipments g,BILLMAST f   "
            sqlstring = sqlstring & " where d.SMC_TSCPDCODE=e.PD_CODE(+) and d.BMC_SLNO= f.BMC_SLNO(+)  "
            sqlstring = sqlstring & " and E.EQ_CODE=G.EQ_CODE   "
            sqlstring = sqlstring & " and G.EQ_SLNO=?   "
            sqlstring = sqlstring + " and SMC_SLNO=? and   EPC_PDCODE = ? "
            sqlstring = sqlstring + " and SMC_MHCODE=? order by SMC_DATE,bmc_slno,bmc_cnt "
            DBCommand.CommandText = sqlstring
            ' Binding follows the placeholder order analyzer, sample, test code, facility, which
            ' differs from the signature where facilityId precedes testCode; swapping the last two
            ' would compare each value against the wrong column.
            DBCommand.Parameters.AddWithValue("@AnalyzerId", analyzerId)
            DBCommand.Parameters.AddWithValue("@SampleId", sampleId)
            DBCommand.Parameters.AddWithValue("@TestCode", testCode)
            DBCommand.Parameters.AddWithValue("@FacilityId", facilityId)
            Using dataReader = DBCommand.ExecuteReader
                dt.Load(dataReader)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dt
        Finally
            cn.Dispose()
            DBCommand.Dispose()
        End Try
    End Function

End Class
