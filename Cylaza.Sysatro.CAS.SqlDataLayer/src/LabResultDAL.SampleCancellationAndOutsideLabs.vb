' Reads and updates laboratory sample records through OleDb against an Oracle schema: it lists
' collected samples that can still be cancelled, cancels a chosen set of them, lists active
' outside labs, and assigns samples to outside-lab batches. Each method opens its own connection
' from AppSettings.GetConnectionString. The two writing methods run all their statements on one
' command inside one transaction, which commits only after the last statement. Statements use
' positional ? placeholders, so parameters must be added in the order the placeholders appear in
' the text. Every method catches any exception, logs it with the current request URL, and returns
' Nothing or False instead of throwing.
Imports System.Data.OleDb
Imports System.Net
Imports System.Reflection
Imports System.Web
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

#Region "Sample Cancellation"

    ''' <summary>
    ''' Function To Get the data  
    ''' </summary>
    ''' <returns>Datatable</returns>
    Public Function GetSampleCancellationData(ByVal FilterString As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtSampleCancellation As DataTable
        Dim conObj As New OleDbConnection
        Dim cmdObj As New OleDb.OleDbCommand
        dtSampleCancellation = New DataTable
        Dim strSQL As String = ""
        Dim strCondition As String = ""
        Try
            conObj.ConnectionString = objAppSettings.GetConnectionString()
            conObj.Open()
            cmdObj.Connection = conObj
            strSQL = "SELECT testresult.BMC_SLNO, "
            strSQL = strSQL & "     testresult.BMC_CNT, "
            strSQL = strSQL & "     billmast.bm_no, "
            strSQL = strSQL & "     billmast.pt_no, "
            strSQL = strSQL & "     salutation.sac_alias, "
            strSQL = strSQL & "     billmast.ptc_name, "
            strSQL = strSQL & "     billmast.PTC_SEX , "
            strSQL = strSQL & "     billmast.bmd_date, "
            strSQL = strSQL & "     billmast.PTN_DAYAGE , "
            strSQL = strSQL & "     billmast.PTN_MONTHAGE , "
            strSQL = strSQL & "     billmast.PTN_YEARAGE , "
            strSQL = strSQL & "     prodescription.pdc_desc, "
            strSQL = strSQL & "     testresult.PD_CODE, "
            strSQL = strSQL & "     testresult.TSC_PDCODESUB, "
            strSQL = strSQL & "     testresult.TSC_UNITS, "
            strSQL = strSQL & "     testresult.TSC_RESULT, "
            strSQL = strSQL & "     testresult.TSN_RESULT, "
            strSQL = strSQL & "     testresult.TSC_NORMAL, "
            strSQL = strSQL & "     testresult.TSN_FROM_NORM, "
            strSQL = strSQL & "     testresult.TSN_TO_NORM , "
            strSQL = strSQL & "     testresult.TSC_ENTERED, "
            strSQL = strSQL & "     testresult.TSC_CHECKED, "
            strSQL = strSQL & "     testresult.TSC_printed, "
            ' These two columns take no table data and exist only to give the result table columns
            ' named can and remarks.
            strSQL = strSQL & "     '' can, "
            strSQL = strSQL & "     testresult.tsd_entdate , "
            ' Uses the test's own report type when one is set and falls back to PDC_REPTYPE
            ' otherwise. For example, a null PDC_testreptype becomes '.', so DECODE returns
            ' PDC_REPTYPE.
            strSQL = strSQL & "     DECODE(NVL(PDC_testreptype,'.'),'.',PDC_REPTYPE,PDC_testreptype) PDC_REPTYPE , "
            strSQL = strSQL & "     prodescription.PDC_NORMTYPE, "
            strSQL = strSQL & "     TSC_REPEAT , "
            strSQL = strSQL & "     TSD_CHECKDATE, "
            strSQL = strSQL & "     BMD_COLL , "
            strSQL = strSQL & "     smc_slno , "
            strSQL = strSQL & "     '' remarks, "
            ' A missing acceptance flag or outside-test flag is reported as N, so callers never
            ' see null for these two columns.
            strSQL = strSQL & "     nvl(testresult.TSC_SMPACCEPTED,'N') TSC_SMPACCEPTED , "
            strSQL = strSQL & "     testresult.TSD_SMPACCEPTEDDT,nvl(TSC_TESTOUTSIDE,'N') TSC_TESTOUTSIDE "
            strSQL = strSQL & "   FROM testresult, "
            strSQL = strSQL & "     billmast, "
            strSQL = strSQL & "     prodescription, "
            strSQL = strSQL & "     SALUTATION "
            ' Uses old-style comma joins: a test row appears only if its bill, its patient
            ' salutation and its sub-test description all exist.
            strSQL = strSQL & "   WHERE testresult.bmc_slno           = billmast.bmc_slno "
            strSQL = strSQL & "   AND SALUTATION.SA_CODE          = billmast.SA_CODE "
            strSQL = strSQL & "   AND prodescription.pd_code          = testresult.TSC_PDCODESUB "
            strSQL = strSQL & "   AND NVL(testresult.TSC_ENTERED,'N') ='N' "
            strSQL = strSQL & "   AND NVL(testresult.TSC_CHECKED,'N') ='N' "
            strSQL = strSQL & "   AND NVL(billmast.bmc_cancel,'N')    ='N' "
            ' Requiring a sample number restricts the list to samples that were actually
            ' collected. UpdateSampleCancellation clears this column again.
            strSQL = strSQL & "   AND testresult.smc_slno            IS NOT NULL "
            strSQL = strSQL & FilterString.Trim()
            strSQL = strSQL & "   ORDER BY billmast.bmd_date DESC , "
            strSQL = strSQL & "     billmast.bm_no, "
            strSQL = strSQL & "     testresult.PD_CODE, "
            strSQL = strSQL & "     prodescription.pdc_desc"
            cmdObj.CommandText = strSQL
            ' The reader is closed by Using before the connection is closed. Load copies all rows,
            ' so the table stays usable after both are gone.
            Using DR_sampleCancellation As OleDbDataReader = cmdObj.ExecuteReader()
                dtSampleCancellation.Load(DR_sampleCancellation)
            End Using
            conObj.Close()
            Return dtSampleCancellation
        Catch ex As Exception
            ' Any failure, including a bad FilterString, is logged and yields Nothing rather than
            ' an empty table, so callers must check for Nothing.
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdObj.Dispose()
            conObj.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Update Sample cancellation
    ''' </summary>
    ''' <returns>BooleanFunction</returns>
    Public Function UpdateSampleCancellation(ByVal lbVerDToList As List(Of LabResultVerifyDTO)) As Boolean
        Dim objAppSettings As New AppSettings
        Dim conObj As New OleDbConnection
        Dim cmdObj As New OleDb.OleDbCommand
        Dim transaction As OleDbTransaction = Nothing
        Dim objClassDbFunctions As New ClassDbFunctions
        Dim strSQL As String = ""
        Try
            conObj.ConnectionString = objAppSettings.GetConnectionString()
            conObj.Open()
            cmdObj.Connection = conObj
            transaction = conObj.BeginTransaction()
            cmdObj.Transaction = transaction
            For Each lbVerDTOObj As LabResultVerifyDTO In lbVerDToList
                With lbVerDTOObj
                    ' This INSERT has no column list, so the select list must match
                    ' samplecollectionlog's column order exactly. The three ? in the select list
                    ' take user code, reason and hospital code.
                    strSQL = "INSERT INTO samplecollectionlog "
                    strSQL = strSQL & "SELECT SMC_SLNO , "
                    strSQL = strSQL & "  SMC_TSCPDCODE , "
                    strSQL = strSQL & "  BMC_SLNO , "
                    strSQL = strSQL & "  ? , "
                    strSQL = strSQL & "  smc_date , "
                    strSQL = strSQL & "  sysdate , "
                    strSQL = strSQL & "  ? , "
                    strSQL = strSQL & "  pd_code , "
                    strSQL = strSQL & "  bmc_cnt , "
                    strSQL = strSQL & "  ? "
                    strSQL = strSQL & "FROM samplecollection "
                    strSQL = strSQL & "WHERE SMC_SLNO    =? "
                    strSQL = strSQL & "AND SMC_TSCPDCODE =? "
                    strSQL = strSQL & "AND pd_code       =? "
                    strSQL = strSQL & "AND BMC_SLNO      =? "
                    strSQL = strSQL & "AND bmc_cnt       =?"
                    cmdObj.CommandText = strSQL
                    cmdObj.Parameters.Clear()
                    ' The first three parameters fill the select-list placeholders in order, and
                    ' the last five fill the WHERE clause.
                    cmdObj.Parameters.AddWithValue("?", .UserCode.Trim())
                    ' Single quotes are stripped from the reason in all three places it is stored,
                    ' so the log, the sample row and APPLOG hold the same text.
                    cmdObj.Parameters.AddWithValue("?", .CancelReason.Trim().Replace("'", ""))
                    cmdObj.Parameters.AddWithValue("?", .MultiHospitalCode.Trim())
                    cmdObj.Parameters.AddWithValue("?", .SmcSlno.Trim())
                    cmdObj.Parameters.AddWithValue("?", .PdCodeSub)
                    cmdObj.Parameters.AddWithValue("?", .PdCode.Trim())
                    cmdObj.Parameters.AddWithValue("?", .BmcSlno.Trim())
                    cmdObj.Parameters.AddWithValue("?", .BmcCnt.Trim())
                    cmdObj.ExecuteNonQuery()
                    ' Unlike the log insert, this match does not include pd_code. Every sample row
                    ' with this sample number, sub test, bill and count is marked C.
                    strSQL = "UPDATE SAMPLECOLLECTION "
                    strSQL = strSQL & "SET SMC_CANCEL    ='C', "
                    strSQL = strSQL & "    SMC_CANCELREASON = ?, "
                    strSQL = strSQL & "    SMC_CANCELLEDUSER = ?, "
                    strSQL = strSQL & "    SMD_CANCELDATE = SYSDATE "
                    strSQL = strSQL & "WHERE SMC_SLNO    =? "
                    strSQL = strSQL & "AND SMC_TSCPDCODE =? "
                    strSQL = strSQL & "AND BMC_SLNO      =? "
                    strSQL = strSQL & "AND bmc_cnt       =?"
                    cmdObj.CommandText = strSQL
                    cmdObj.Parameters.Clear()
                    cmdObj.Parameters.AddWithValue("?", .CancelReason.Trim().Replace("'", ""))
                    cmdObj.Parameters.AddWithValue("?", .UserCode.Trim())
                    cmdObj.Parameters.AddWithValue("?", .SmcSlno.Trim())
                    cmdObj.Parameters.AddWithValue("?", .PdCodeSub.Trim())
                    cmdObj.Parameters.AddWithValue("?", .BmcSlno.Trim())
                    cmdObj.Parameters.AddWithValue("?", .BmcCnt.Trim())
                    cmdObj.ExecuteNonQuery()
                    ' Resets the collection flag on the bill detail line for this bill, count and
                    ' test.
                    strSQL = "UPDATE billdetl "
                    strSQL = strSQL & "SET bmc_scoll  ='N' "
                    strSQL = strSQL & "WHERE bmc_slno =? "
                    strSQL = strSQL & "AND bmc_cnt    =? "
                    strSQL = strSQL & "AND pd_code    =?"
                    cmdObj.CommandText = strSQL
                    cmdObj.Parameters.Clear()
                    cmdObj.Parameters.AddWithValue("?", .BmcSlno.Trim())
                    cmdObj.Parameters.AddWithValue("?", .BmcCnt.Trim())
                    cmdObj.Parameters.AddWithValue("?", .PdCode.Trim())
                    cmdObj.ExecuteNonQuery()

                    ' Environment.UserName is the account the running process uses, not the
                    ' application user. The application user is UserCode, which goes to US_CODE.
                    Dim CurrentUser As String = Environment.UserName



                    ' The audit row fixes the module as LR, the type as SAMPLE CANCELLATION, the
                    ' action as C and the after-text as Sample Cancelled. The nine ? take document
                    ' number, document date, before-text, patient number, user, reason, hospital
                    ' code, machine name and OS user, in that order.
                    strSQL = "insert INTO APPLOG ( APC_MODULE ,"
                    strSQL = strSQL & " APD_DATE ,"
                    strSQL = strSQL & " APC_DOCNO ,"
                    strSQL = strSQL & " APD_DOCDATE ,"
                    strSQL = strSQL & " APC_TYPE ,"
                    strSQL = strSQL & " APC_BEFORE , "
                    strSQL = strSQL & " APC_ACTION ,"
                    strSQL = strSQL & " APC_AFTER ,"
                    strSQL = strSQL & " PT_NO ,"
                    strSQL = strSQL & " US_CODE ,"
                    strSQL = strSQL & " APC_REASON ,"
                    strSQL = strSQL & " APC_MHCODE ,"
                    strSQL = strSQL & " apc_machine ,"
                    strSQL = strSQL & " apc_osuser ,"
                    strSQL = strSQL & " apc_modulefrom ) VALUES "

                    strSQL = strSQL & "( "
                    strSQL = strSQL & "  'LR' ,"
                    strSQL = strSQL & " SYSDATE ,"
                    strSQL = strSQL & "? ,"
                    ' The .NET format passed to GetDateString and this Oracle mask must describe
                    ' the same layout. The .NET mm and tt correspond to mi and am here.
                    strSQL = strSQL & "to_date(?,'dd/MM/yyyy hh:mi:ss am') ,"
                    strSQL = strSQL & "'SAMPLE CANCELLATION' ,"
                    strSQL = strSQL & "? ,"
                    strSQL = strSQL & "'C' ,"
                    strSQL = strSQL & "'Sample Cancelled' ,"
                    strSQL = strSQL & "? ,"
                    strSQL = strSQL & "? ,"
                    strSQL = strSQL & " ? ,"
                    strSQL = strSQL & "? ,"
                    strSQL = strSQL & "?, "
                    strSQL = strSQL & "?, "
                    strSQL = strSQL & "'labresult.web||Ver. 15.')  "

                    cmdObj.CommandText = strSQL
                    cmdObj.Parameters.Clear()
                    cmdObj.Parameters.AddWithValue("?", lbVerDTOObj.BmcSlno)
                    cmdObj.Parameters.AddWithValue("?", (New classDbFunctions()).GetDateString(lbVerDTOObj.BmDate, "dd/MM/yyyy hh:mm:ss tt"))
                    ' The before-text names the sample and test description. For example, SmcSlno
                    ' " 123 " and ProDescription "CBC" give "Cancelled Sample No.(123) of CBC".
                    cmdObj.Parameters.AddWithValue("?", "Cancelled Sample No.(" & lbVerDTOObj.SmcSlno.Trim() & ") of " & lbVerDTOObj.ProDescription.Trim())
                    cmdObj.Parameters.AddWithValue("?", .PtNo.Trim())
                    cmdObj.Parameters.AddWithValue("?", .UserCode.Trim())
                    cmdObj.Parameters.AddWithValue("?", .CancelReason.Trim().Replace("'", ""))
                    cmdObj.Parameters.AddWithValue("?", .MultiHospitalCode.Trim())
                    ' Records the host name of the machine running this code, which goes to
                    ' apc_machine.
                    cmdObj.Parameters.AddWithValue("?", Dns.GetHostName())
                    cmdObj.Parameters.AddWithValue("?", CurrentUser.Trim)
                    cmdObj.ExecuteNonQuery()

                    Dim intNo As Integer = 0
                    ' Computes the next cancel count for this test result. NVL makes the first
                    ' cancellation count 1, and a row whose current maximum is 2 gets 3.
                    strSQL = "SELECT NVL(MAX(TSN_SMPCANCOUNT),0) + 1 CNT FROM TESTRESULT WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ? "
                    cmdObj.CommandText = strSQL
                    cmdObj.Parameters.Clear()
                    cmdObj.Parameters.AddWithValue("?", lbVerDTOObj.BmcSlno)
                    cmdObj.Parameters.AddWithValue("?", lbVerDTOObj.BmcCnt)
                    cmdObj.Parameters.AddWithValue("?", lbVerDTOObj.PdCode)
                    cmdObj.Parameters.AddWithValue("?", lbVerDTOObj.PdCodeSub)
                    intNo = cmdObj.ExecuteScalar()
                    strSQL = "   UPDATE TESTRESULT"
                    strSQL = strSQL & " SET "

                    ' The collection date is kept only when SampCollRequired is exactly N. Any
                    ' other value clears it.
                    If lbVerDTOObj.SampCollRequired <> "N" Then
                        strSQL = strSQL & "   BMD_COLL      = NULL,"
                    End If

                    ' Detaches the sample number and resets acceptance, so the test result no
                    ' longer carries the cancelled sample. The count is an Integer and is
                    ' concatenated into the text rather than bound.
                    strSQL = strSQL & "   SMC_SLNO          = '',"
                    strSQL = strSQL & "   TSC_SMPACCEPTED   = 'N',"
                    strSQL = strSQL & "   TSD_SMPACCEPTEDDT = NULL,"
                    strSQL = strSQL & "   TSN_SMPCANCOUNT=" & intNo & " "
                    strSQL = strSQL & " WHERE BMC_SLNO     = ?"
                    strSQL = strSQL & " AND BMC_CNT        = ?"
                    strSQL = strSQL & " AND PD_CODE         = ?"
                    strSQL = strSQL & " AND TSC_PDCODESUB   = ?"
                    cmdObj.CommandText = strSQL
                    cmdObj.Parameters.Clear()
                    cmdObj.Parameters.AddWithValue("?", lbVerDTOObj.BmcSlno.Trim())
                    cmdObj.Parameters.AddWithValue("?", lbVerDTOObj.BmcCnt.Trim())
                    cmdObj.Parameters.AddWithValue("?", lbVerDTOObj.PdCode.Trim())
                    cmdObj.Parameters.AddWithValue("?", lbVerDTOObj.PdCodeSub.Trim())
                    cmdObj.ExecuteNonQuery()
                End With
            Next

            ' The commit runs only after every item has succeeded, so a partial list is never
            ' saved.
            transaction.Commit()
            conObj.Close()
            Return True
        Catch ex As Exception
            ' The rollback undoes all items already processed in this call before the failure is
            ' logged.
            If transaction IsNot Nothing Then transaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmdObj.Dispose()
            conObj.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns the code and description of every lab whose LBC_STATUS is Y. Any failure returns
    ''' Nothing.
    ''' </summary>
    Public Function GetLabs() As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdObj As New OleDbCommand
        Dim conObj As New OleDbConnection
        Dim strSQL As String = ""
        Dim dtLab As New DataTable
        Try
            conObj.ConnectionString = objAppSettings.GetConnectionString()
            conObj.Open()
            cmdObj.Connection = conObj


            strSQL = " SELECT LABMAST.LB_CODE,LABMAST.LBC_DESC "
            strSQL = strSQL & " FROM  LABMAST WHERE LABMAST.LBC_STATUS='Y' "
            cmdObj.CommandText = strSQL

            Using drLabs As OleDbDataReader = cmdObj.ExecuteReader()
                dtLab.Load(drLabs)
            End Using
            conObj.Close()
            Return dtLab
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdObj.Dispose()
            conObj.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active labs linked as the outside lab in PRODESCRIPTION_MULTI, optionally narrowed
    ''' by hospital code and test code. The result has no DISTINCT, so a lab linked to several rows
    ''' appears once per row.
    ''' </summary>
    Public Function GetLabsForTest(Optional ByVal MHCODE As Object = "", Optional ByVal PDCODE As Object = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdObj As New OleDbCommand
        Dim conObj As New OleDbConnection
        Dim strSQL As String = ""
        Dim dtLab As New DataTable
        Try
            conObj.ConnectionString = objAppSettings.GetConnectionString()
            conObj.Open()
            cmdObj.Connection = conObj


            strSQL = " SELECT LABMAST.LB_CODE,LABMAST.LBC_DESC "
            strSQL = strSQL & " FROM  LABMAST,PRODESCRIPTION_MULTI WHERE LABMAST.LBC_STATUS='Y' "
            strSQL = strSQL & " AND PRODESCRIPTION_MULTI.PDC_OUTLBCODE=LABMAST.LB_CODE "
            ' Each filter adds its placeholder and its parameter together, so positional binding
            ' stays aligned. For example, MHCODE "" with PDCODE "X" gives one placeholder and one
            ' parameter.
            If MHCODE <> "" Then
                strSQL = strSQL & " AND PRODESCRIPTION_MULTI.MH_CODE=? "
                cmdObj.Parameters.AddWithValue("?", MHCODE)
            End If
            If PDCODE <> "" Then
                strSQL = strSQL & " AND PRODESCRIPTION_MULTI.PD_CODE=? "
                cmdObj.Parameters.AddWithValue("?", PDCODE)
            End If
            cmdObj.CommandText = strSQL
            Using drLabs As OleDbDataReader = cmdObj.ExecuteReader()
                dtLab.Load(drLabs)
            End Using
            conObj.Close()
            Return dtLab
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdObj.Dispose()
            conObj.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Assigns outside labs and batch numbers to samples and stores each item's external lab rate
    ''' on the bill line. It then returns the lab name, batch number and batch date for the batches
    ''' just written, or Nothing on any failure after rolling back.
    ''' </summary>
    Public Function SaveOutSideLab(ByVal outsidetest As OutSideTestDto) As DataTable
        Dim transaction As OleDbTransaction = Nothing
        Dim conObj As New OleDbConnection
        Dim cmdObj As New OleDb.OleDbCommand
        Dim objAppSettings As New AppSettings
        Dim objAppsettingDAL As New SettingsDAL
        Dim strSQL As String = ""
        Dim strBatchnoList As String = ""
        Dim dtBatchOut As New DataTable
        Try
            conObj.ConnectionString = objAppSettings.GetConnectionString()
            conObj.Open()
            cmdObj.Connection = conObj
            transaction = conObj.BeginTransaction()
            cmdObj.Transaction = transaction
            ''To get the batch no
            cmdObj.CommandText = "LOCK TABLE SAMPLECOLLECTION IN EXCLUSIVE MODE"
            cmdObj.Parameters.Clear()
            cmdObj.ExecuteNonQuery()

            ' Reads the highest batch number for the session's HoCode. NVL makes rows with no
            ' hospital code count as matching, and with no batches the start value is 0.
            strSQL = "select NVL(MAX(SMN_BATCHOUTNO),0) from SAMPLECOLLECTION WHERE NVL(SMC_MHCODE,?) =?"
            cmdObj.CommandText = strSQL
            cmdObj.Parameters.Clear()
            ' Session must contain HoCode. If it is missing, ToString fails, the transaction is
            ' rolled back and Nothing is returned.
            cmdObj.Parameters.AddWithValue("?", CStr(System.Web.HttpContext.Current.Session("HoCode")))
            cmdObj.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim)
            Dim Batchno As Object = cmdObj.ExecuteScalar()

            Dim strLbcode As String = ""
            Dim FirstLab As String = ""

            ' Sorts the items by lab code and assigns the sorted list back to the caller's object.
            ' Items for the same lab are then adjacent and share one batch number.
            outsidetest.itemlist = outsidetest.itemlist.OrderBy(Function(s) (s.LBCode)).ToList()


            For Each objitem In outsidetest.itemlist
                strLbcode = objitem.LBCode
                ' A new batch number starts at each change of lab code. For example, with a
                ' maximum of 40 and items for labs A, A and B, the A items get 41 and B gets 42.
                If strLbcode <> FirstLab Then
                    Batchno = Batchno + 1
                    FirstLab = strLbcode
                End If

                ' The match uses test code, sub test and bill serial but not bill count. The batch
                ' number is concatenated into the text rather than bound.
                strSQL = "UPDATE SAMPLECOLLECTION  "
                strSQL = strSQL & "SET SMC_OUTLBCODE =?, "
                strSQL = strSQL & "  SMN_BATCHOUTNO   =" & Batchno & ",  "
                strSQL = strSQL & "  SMD_BATCHOUTDATE  =sysdate "
                strSQL = strSQL & "  WHERE PD_CODE   =? "
                strSQL = strSQL & "  AND SMC_TSCPDCODE   =? "
                strSQL = strSQL & "  AND BMC_SLNO   =? "
                cmdObj.CommandText = strSQL
                cmdObj.Parameters.Clear()
                cmdObj.Parameters.AddWithValue("?", objitem.LBCode)
                cmdObj.Parameters.AddWithValue("?", objitem.PDCode)
                cmdObj.Parameters.AddWithValue("?", objitem.SubPDCode)
                cmdObj.Parameters.AddWithValue("?", objitem.BMCSlno)
                cmdObj.ExecuteNonQuery()

                ' Adds one quoted entry per item, so repeats occur; the example above gives
                ' '41','41','42',. Repeats do not change the IN result.
                strBatchnoList = strBatchnoList & "'" & Batchno & "',"

                strSQL = "Update Billdetl Set Bdn_Extlabrate = ? Where Bmc_Slno = ? And Pd_Code = ? "
                cmdObj.CommandText = strSQL
                cmdObj.Parameters.Clear()
                cmdObj.Parameters.AddWithValue("?", objitem.Schemerate)
                cmdObj.Parameters.AddWithValue("?", objitem.BMCSlno)
                cmdObj.Parameters.AddWithValue("?", objitem.PDCode)
                cmdObj.ExecuteNonQuery()
            Next

            ' Removes the trailing comma. With an empty item list the IN list is empty, the query
            ' fails, and the method rolls back and returns Nothing.
            strBatchnoList = strBatchnoList.TrimEnd(",")


            ''''getting sent lab patients

            strSQL = ""
            strSQL = "            SELECT "
            ' Returns one row per distinct lab, batch and day, with the lab name in initial
            ' capitals and the date as dd/mm/yyyy.
            strSQL = strSQL & "           DISTINCT initcap(l.LBC_DESC) outlab,s.SMN_BATCHOUTNO batchno, TO_CHAR(s.SMD_BATCHOUTDATE,'dd/mm/yyyy') batchDate "
            strSQL = strSQL & "      FROM "
            strSQL = strSQL & "           samplecollection s,labmast l,testresult a "
            strSQL = strSQL & "     WHERE  "
            ' The outer join keeps a batch whose lab code has no LABMAST row, giving a null lab
            ' name. Only uncancelled samples that have a matching test result are listed.
            strSQL = strSQL & "            s.SMC_OUTLBCODE = l.LB_CODE(+)"
            strSQL = strSQL & "           AND s.SMC_CANCEL IS NULL"
            strSQL = strSQL & "         AND s.SMC_OUTLBCODE  IS NOT NULL"
            strSQL = strSQL & "         AND s.SMN_BATCHOUTNO IS NOT NULL"
            strSQL = strSQL & "  AND s.BMC_SLNO = a.bmc_slno AND s.PD_CODE = a.pd_code AND s.SMC_TSCPDCODE = a.TSC_PDCODESUB"
            strSQL = strSQL & "         AND s.SMN_BATCHOUTNO IN (" & strBatchnoList & ") "
            strSQL = strSQL & "          ORDER BY batchno DESC"


            ' This query runs inside the still-open transaction, so it sees the batch numbers
            ' written above before they are committed.
            cmdObj.CommandText = strSQL
            cmdObj.Parameters.Clear()
            Using drLabs As OleDbDataReader = cmdObj.ExecuteReader()
                dtBatchOut.Load(drLabs)
            End Using

            ' Committing also releases the exclusive lock taken on SAMPLECOLLECTION.
            transaction.Commit()
            conObj.Close()
            Return dtBatchOut
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rolling back discards every sample and bill update from this call and releases the
            ' table lock.
            If transaction IsNot Nothing Then transaction.Rollback()
            Return Nothing
        Finally
            cmdObj.Dispose()
            conObj.Dispose()
        End Try
    End Function

  
End Class
