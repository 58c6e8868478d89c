' Accepts or rejects batches of lab samples by writing to SAMPLECOLLECTION, TESTRESULT and related
' tables through OLE DB. Each public function opens its own connection and runs every statement
' for every list item on one shared command inside one transaction. It commits only after the
' whole list is processed, so a failure on any item rolls back the whole batch and the function
' returns Nothing instead of True. The shared helper AddSampleParameter binds each value by
' position as a string, so the order of its calls must match the order of the ? markers in each
' statement. RejectSample also reads web session values and writes audit rows to APPLOG and
' SAMPLECOLLECTIONLOG.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class SampleCollectionDAL

    ''' <summary>
    ''' Appends one positional parameter to Comm. Every value is bound as VarChar from its ToString
    ''' form, so an Integer 5 is sent as "5" and the database does any conversion. Nothing and
    ''' DBNull both become DBNull, so the column receives NULL. OLE DB ignores the "?" name and
    ''' matches parameters by position, so callers must clear the collection first and then add
    ''' values in the exact order of the markers.
    ''' </summary>
    Private Shared Sub AddSampleParameter(ByVal Comm As OleDbCommand, ByVal Value As Object)
        Dim Para As New OleDbParameter("?", OleDbType.VarChar)
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Para.Value = DBNull.Value
        Else
            Para.Value = Value.ToString
        End If
        Comm.Parameters.Add(Para)
    End Sub

    ''' <summary>
    ''' Marks each sample in the list as accepted and updates its test result rows, returning True
    ''' after the commit or Nothing when any step throws. For each item it first fetches a number
    ''' from the GEN_REPOLASTYEARLY database function and then updates SAMPLECOLLECTION. It then
    ''' takes one of two TESTRESULT paths, chosen by whether the item carries a worklist number. The
    ''' function has no declared return type, so it returns Object.
    ''' </summary>
    Public Function AcceptSample(ByVal SamplAcceptList As List(Of SampleCollectionDto))
        Dim appSetting As New AppSettings

        Dim dbConnection As New OleDbConnection()
        ' One command object is reused for every statement below. CommandText and Parameters are
        ' replaced before each execution, so each statement must clear the parameters before
        ' adding its own values.
        Dim Comm As New OleDbCommand()

        Dim strQuery As String = ""

        Dim SettingsDAl As New SettingsDAL

        Dim trans As OleDbTransaction

        Try

            ' The connection is opened before BeginTransaction, and the command is bound to both
            ' the connection and the transaction. A command on a connection with an open OLE DB
            ' transaction must carry that transaction or execution fails.
            dbConnection.ConnectionString = appSetting.GetConnectionString()
            dbConnection.Open()
            Comm.Connection = dbConnection
            trans = dbConnection.BeginTransaction

            Comm.Transaction = trans

            ' Takes the first distinct hospital code in the list as a string, computed once before
            ' the loop. The statements below bind each item's own MultiHospitalCode rather than
            ' this value.
            Dim HoCode As String = SamplAcceptList.Select(Function(x) x.MultiHospitalCode).Distinct()(0).ToString

            For Each SamplAcceptItem As SampleCollectionDto In SamplAcceptList
                With SamplAcceptItem

                    ' Asks the database function for a number, using the current year, the item's
                    ' hospital code and the fixed third argument 'WLG'. The scalar result is kept
                    ' as LastNo and bound later as TSC_WLCSLNO on TESTRESULT and as WLC_SLNO on
                    ' the WORKLISTGENERATION row, which ties those rows together. It is fetched
                    ' for every item, including items that take the no-worklist path.
                    strQuery = "SELECT GEN_REPOLASTYEARLY(?,?,'WLG') FROM DUAL "

                    Comm.CommandText = strQuery
                    Comm.Parameters.Clear()
                    AddSampleParameter(Comm, Date.Now.Year)
                    AddSampleParameter(Comm, SamplAcceptItem.MultiHospitalCode)

                    Dim LastNo As Object = Comm.ExecuteScalar
                    strQuery = ""

                    ' Marks the sample accepted ('Y') with the database clock and the accepting
                    ' user. The row is found by bill serial, sample number and sub test code, and
                    ' the four Add calls follow that marker order: the user first, then the three
                    ' keys. A key that matches no row updates nothing, and processing moves on to
                    ' the next statement.
                    strQuery = " UPDATE SAMPLECOLLECTION "
                    strQuery = strQuery & "   SET SMC_ACCEPTED = 'Y', "
                    strQuery = strQuery & "       SMD_ACCEPTEDDT = SYSDATE, "
                    strQuery = strQuery & "       SMC_ACCEPTEDUSCODE = ? "


                    strQuery = strQuery & " WHERE BMC_SLNO = ? AND SMC_SLNO = ? AND SMC_TSCPDCODE = ?  "

                    Comm.CommandText = strQuery
                    Comm.Parameters.Clear()
                    AddSampleParameter(Comm, SamplAcceptItem.UserCode)
                    AddSampleParameter(Comm, SamplAcceptItem.BillSlno)
                    AddSampleParameter(Comm, SamplAcceptItem.SampleNo)
                    AddSampleParameter(Comm, SamplAcceptItem.SubPdCode)


                    Dim intCount As Integer = Comm.ExecuteNonQuery()


                    strQuery = ""

                    ' A non-empty WorkListNo chooses the worklist path. On that path the test
                    ' result gets the worklist number, the work group and the database-function
                    ' number, the work group's last number is stored, and a WORKLISTGENERATION row
                    ' is inserted. In VB a Nothing string compares equal to "", so Nothing also
                    ' takes the Else path.
                    If SamplAcceptItem.WorkListNo <> "" Then

                        strQuery = " UPDATE TESTRESULT "
                        strQuery = strQuery & "   SET TSC_WORKLISTNO = ?, "
                        strQuery = strQuery & "       WG_CODE = ?, "
                        strQuery = strQuery & "       TSC_SMPACCEPTED = 'Y', "

                        strQuery = strQuery & "       TSD_SMPACCEPTEDDT = SYSDATE, "

                        strQuery = strQuery & "       TSC_WLCSLNO = ? "

                        strQuery = strQuery & " WHERE     BMC_SLNO = ? "
                        strQuery = strQuery & "       AND BMC_CNT = ? "
                        strQuery = strQuery & "       AND PD_CODE = ? "
                        strQuery = strQuery & "       AND TSC_PDCODESUB = ?  "


                        Comm.CommandText = strQuery
                        Comm.Parameters.Clear()
                        ' Parameters follow marker order: the three SET values (worklist number,
                        ' work group, database-function LastNo), then the four WHERE keys (bill
                        ' serial, bill count, main and sub product code).
                        AddSampleParameter(Comm, SamplAcceptItem.WorkListNo)
                        AddSampleParameter(Comm, SamplAcceptItem.WorkGroupCode)
                        AddSampleParameter(Comm, LastNo)
                        AddSampleParameter(Comm, SamplAcceptItem.BillSlno)
                        AddSampleParameter(Comm, SamplAcceptItem.BillCnt)
                        AddSampleParameter(Comm, SamplAcceptItem.MainPdCode)
                        AddSampleParameter(Comm, SamplAcceptItem.SubPdCode)
                        Dim intCountResult As Integer = Comm.ExecuteNonQuery
                        strQuery = ""

                        ' Two different LastNo values are in play here. The bare LastNo is the
                        ' local from the database function, while SamplAcceptItem.LastNo is the
                        ' caller-supplied property. This statement stores the property as the work
                        ' group's WGN_LASTNO.
                        strQuery = "  UPDATE WORKGROUPMAST SET WGN_LASTNO = ? WHERE WG_CODE = ?  "

                        Comm.CommandText = strQuery
                        Comm.Parameters.Clear()
                        AddSampleParameter(Comm, SamplAcceptItem.LastNo)
                        AddSampleParameter(Comm, SamplAcceptItem.WorkGroupCode)
                        Dim IntWorklistGen As Integer = Comm.ExecuteNonQuery()

                        strQuery = ""

                        ' Records the worklist generation with status 'P' and the database clock
                        ' as its date. WLC_SLNO takes the database-function number, and both the
                        ' from and to worklist numbers take the item's LastNo property, so each
                        ' row covers a single number; for example, LastNo 42 gives a range of 42
                        ' to 42.
                        strQuery = " INSERT INTO WORKLISTGENERATION (WLC_MHCODE, "
                        strQuery = strQuery & "                                WLC_SLNO, "
                        strQuery = strQuery & "                                WLD_DATE, "
                        strQuery = strQuery & "                                WLC_WGCODE, "
                        strQuery = strQuery & "                                WLC_WORKLISTNOFROM, "
                        strQuery = strQuery & "                                WLC_WORKLISTNOTO, "
                        strQuery = strQuery & "                                WLC_STATUS, "
                        strQuery = strQuery & "                                US_CODE) "
                        strQuery = strQuery & "     VALUES (?, "
                        strQuery = strQuery & "             ?, "
                        strQuery = strQuery & "             SYSDATE, "
                        strQuery = strQuery & "             ?, "
                        strQuery = strQuery & "             ?, "
                        strQuery = strQuery & "             ?, "
                        strQuery = strQuery & "             'P', "
                        strQuery = strQuery & "             ?) "

                        Comm.CommandText = strQuery
                        Comm.Parameters.Clear()
                        AddSampleParameter(Comm, SamplAcceptItem.MultiHospitalCode)
                        AddSampleParameter(Comm, LastNo)
                        AddSampleParameter(Comm, SamplAcceptItem.WorkGroupCode)
                        AddSampleParameter(Comm, SamplAcceptItem.LastNo)
                        AddSampleParameter(Comm, SamplAcceptItem.LastNo)
                        AddSampleParameter(Comm, SamplAcceptItem.UserCode)


                        Dim IntInsWorklistGen As Integer = Comm.ExecuteNonQuery


                    Else

                        strQuery = ""
                        ' Without a worklist number, only the work group, the accepted flag 'Y'
                        ' and its date are set. TSC_WORKLISTNO and TSC_WLCSLNO are left as they
                        ' are, and no work group or worklist generation rows are written.
                        strQuery = " UPDATE TESTRESULT SET "
                        strQuery = strQuery & "       WG_CODE = ?, "
                        strQuery = strQuery & "       TSC_SMPACCEPTED = 'Y', "

                        strQuery = strQuery & "       TSD_SMPACCEPTEDDT = SYSDATE "

                        strQuery = strQuery & " WHERE     BMC_SLNO = ? "
                        strQuery = strQuery & "       AND BMC_CNT = ? "
                        strQuery = strQuery & "       AND PD_CODE = ? "
                        strQuery = strQuery & "       AND TSC_PDCODESUB = ?  "


                        Comm.CommandText = strQuery
                        Comm.Parameters.Clear()
                        AddSampleParameter(Comm, SamplAcceptItem.WorkGroupCode)
                        AddSampleParameter(Comm, SamplAcceptItem.BillSlno)
                        AddSampleParameter(Comm, SamplAcceptItem.BillCnt)
                        AddSampleParameter(Comm, SamplAcceptItem.MainPdCode)
                        AddSampleParameter(Comm, SamplAcceptItem.SubPdCode)
                        Dim intCountReiesult As Integer = Comm.ExecuteNonQuery


                    End If
                End With
            Next

            ' Commit happens once, after every item. Until then, all changes from all items stay
            ' pending in the one transaction.
            trans.Commit()
            dbConnection.Close()
            Return True

        Catch ex As Exception
            ' Rollback undoes every statement from every item processed so far, so a batch is
            ' either written whole or not at all. When the failure happens before
            ' BeginTransaction, for example while opening the connection, trans is still Nothing
            ' and there is nothing to roll back.
            If trans IsNot Nothing Then
                If trans IsNot Nothing Then trans.Rollback()
            End If
            ' The error is written through AppSettings.SaveTextToFile with the class and method
            ' names, the exception message and the raw URL of the current web request. Because
            ' this line reads HttpContext.Current, it relies on running inside a web request.
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' The failure value is Nothing rather than False, so callers must test for True versus
            ' Nothing.
            Return Nothing

        Finally


            ' Finally runs on both the success and failure paths, so the command and connection
            ' are disposed after a commit or a rollback. On success the connection was already
            ' closed, and Dispose accepts a closed connection.
            Comm.Dispose()
            dbConnection.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' For each item, decides between cancelling and rejecting the sample, writes the matching
    ''' status changes and adds audit rows, returning True after the commit or Nothing on any
    ''' exception. It first reads the test result, the sample collection row and the bill line to
    ''' fill PatientID, Sampledate and the two outlet codes, then compares the outlet codes to pick
    ''' the branch. As in AcceptSample, all items share one command and one transaction.
    ''' </summary>
    Public Function RejectSample(ByVal SamplAcceptList As List(Of SampleCollectionDto))

        Dim appSetting As New AppSettings

        Dim dbconnection As New OleDbConnection()
        Dim Comm As New OleDbCommand()
        Dim strQuery As String = ""
        Dim SettingsDAL As New SettingsDAL

        Dim trans As OleDbTransaction

        Try
            dbconnection.ConnectionString = appSetting.GetConnectionString()
            dbconnection.Open()

            Comm.Connection = dbconnection
            trans = dbconnection.BeginTransaction

            Comm.Transaction = trans

            For Each SamplrejctItem As SampleCollectionDto In SamplAcceptList
                With SamplrejctItem

                    ' Loads the test result row for the bill serial, bill count, and main and sub
                    ' product codes; only the first row is read below. BillSlno, MainPdCode and
                    ' SubPdCode are trimmed here, so a Nothing value in any of them throws and the
                    ' whole batch rolls back.
                    strQuery = " select  * from testresult "

                    strQuery = strQuery & " WHERE     BMC_SLNO = ? "
                    strQuery = strQuery & "       AND BMC_CNT = ? "
                    strQuery = strQuery & "       AND PD_CODE = ? "
                    strQuery = strQuery & "       AND TSC_PDCODESUB = ?  "
                    Comm.CommandText = strQuery
                    Comm.Parameters.Clear()
                    AddSampleParameter(Comm, SamplrejctItem.BillSlno.Trim)
                    AddSampleParameter(Comm, SamplrejctItem.BillCnt)
                    AddSampleParameter(Comm, SamplrejctItem.MainPdCode.Trim)
                    AddSampleParameter(Comm, SamplrejctItem.SubPdCode.Trim)
                    Dim DtTestResult As New DataTable
                    ' The reader is loaded into a DataTable and closed by Using before the next
                    ' statement runs. The same command and connection are reused right after, and
                    ' an open reader would block further commands on that connection.
                    Using dr As OleDbDataReader = Comm.ExecuteReader

                        DtTestResult.Load(dr)
                    End Using
                    ' When no test result row exists, Outletcode stays empty and PatientID keeps
                    ' whatever the caller supplied.
                    Dim Outletcode As String = ""
                    If DtTestResult.Rows.Count > 0 Then
                        ' A DBNull LABOUTLET leaves Outletcode as "".
                        If Not IsDBNull(DtTestResult.Rows(0).Item("LABOUTLET")) Then
                            Outletcode = DtTestResult.Rows(0).Item("LABOUTLET")
                        End If
                        If Not IsDBNull(DtTestResult.Rows(0).Item("PT_NO")) Then
                            SamplrejctItem.PatientID = DtTestResult.Rows(0).Item("PT_NO")
                        Else
                            SamplrejctItem.PatientID = ""
                        End If

                    End If
                    ' The item is rewritten before any statement uses it. Remarks becomes the
                    ' rejection reason, and the hospital code and user code are replaced by the
                    ' values in the current web session, so any values the caller put in these
                    ' properties are ignored.
                    SamplrejctItem.Remarks = SamplrejctItem.RejctReason
                    SamplrejctItem.MultiHospitalCode = HttpContext.Current.Session("HoCode")

                    SamplrejctItem.UserCode = HttpContext.Current.Session("UserCode")


                    ' Reads the sample collection row to recover its SMC_DATE as Sampledate. With
                    ' no matching row, Sampledate keeps the caller's value, which the audit
                    ' inserts later format and bind.
                    strQuery = "select * from SAMPLECOLLECTION "
                    strQuery = strQuery & " WHERE     SMC_SLNO = ? "
                    strQuery = strQuery & "       AND SMC_TSCPDCODE = ? "
                    strQuery = strQuery & "       AND PD_CODE = ? "
                    strQuery = strQuery & "       AND BMC_SLNO = ? "
                    Comm.CommandText = strQuery
                    Comm.Parameters.Clear()
                    AddSampleParameter(Comm, SamplrejctItem.SampleNo)
                    AddSampleParameter(Comm, SamplrejctItem.SubPdCode)
                    AddSampleParameter(Comm, SamplrejctItem.MainPdCode)
                    AddSampleParameter(Comm, SamplrejctItem.BillSlno)
                    Dim DtSampleCollection As New DataTable
                    Using dr As OleDbDataReader = Comm.ExecuteReader
                        DtSampleCollection.Load(dr)

                    End Using
                    If DtSampleCollection.Rows.Count > 0 Then
                        SamplrejctItem.Sampledate = DtSampleCollection.Rows(0).Item("SMC_DATE")
                    End If
                    Dim strcode As Object

                    ' Reads the bill line's ORIGINAL_OUCODE for the bill serial, main product code
                    ' and bill count. ExecuteScalar returns the first column of the first row, or
                    ' Nothing when no row matches.
                    strQuery = " SELECT BILLDETL.ORIGINAL_OUCODE "


                    strQuery = strQuery & "  FROM billdetl "

                    strQuery = strQuery & " WHERE     BILLDETL.BMC_SLNO = ? "
                    strQuery = strQuery & "       AND BILLDETL.pd_code = ? "
                    strQuery = strQuery & "       AND BILLDETL.BMC_CNT = ? "
                    Comm.CommandText = strQuery
                    Comm.Parameters.Clear()
                    AddSampleParameter(Comm, SamplrejctItem.BillSlno.Trim)
                    AddSampleParameter(Comm, SamplrejctItem.MainPdCode.Trim)
                    AddSampleParameter(Comm, SamplrejctItem.BillCnt)

                    strcode = Comm.ExecuteScalar

                    ' Chooses the branch: when the test result's LABOUTLET equals the bill line's
                    ' ORIGINAL_OUCODE, the sample is cancelled and unlinked; otherwise it is
                    ' marked rejected. For example, LABOUTLET "A1" with ORIGINAL_OUCODE "A1"
                    ' cancels, while "A1" with "B2" rejects. Because strcode is an Object, this
                    ' String-to-Object comparison is resolved at run time.
                    If Outletcode = strcode Then
                        strQuery = ""

                        ' Cancels the sample row with flag 'C', the reason from Remarks (which now
                        ' holds RejctReason), the session user and the database clock. The two SET
                        ' values come first, followed by the keys in marker order: sample number,
                        ' sub code, main product code and bill serial.
                        strQuery = " UPDATE SAMPLECOLLECTION "
                        strQuery = strQuery & "   SET SMC_CANCEL = 'C', "
                        strQuery = strQuery & "    SMC_CANCELREASON = ?, "
                        strQuery = strQuery & "    SMC_CANCELLEDUSER = ?, "
                        strQuery = strQuery & "    SMD_CANCELDATE = SYSDATE "

                        strQuery = strQuery & " WHERE     SMC_SLNO = ? "
                        strQuery = strQuery & "       AND SMC_TSCPDCODE = ? "
                        strQuery = strQuery & "       AND PD_CODE = ? "
                        strQuery = strQuery & "       AND BMC_SLNO = ? "
                        Comm.CommandText = strQuery
                        Comm.Parameters.Clear()
                        AddSampleParameter(Comm, SamplrejctItem.Remarks)
                        AddSampleParameter(Comm, SamplrejctItem.UserCode)
                        AddSampleParameter(Comm, SamplrejctItem.SampleNo)
                        AddSampleParameter(Comm, SamplrejctItem.SubPdCode)
                        AddSampleParameter(Comm, SamplrejctItem.MainPdCode)
                        AddSampleParameter(Comm, SamplrejctItem.BillSlno)


                        Dim intTestCount As Integer = Comm.ExecuteNonQuery
                        ' The dependent updates and logs run only when exactly one sample row was
                        ' cancelled. When zero or several rows match, nothing else is written for
                        ' this item, but the cancel update itself still stays in the transaction.
                        If intTestCount = 1 Then
                            strQuery = ""

                            ' Clears the test result's sample number and worklist number, using
                            ' the same four keys as the first TESTRESULT lookup.
                            strQuery = " UPDATE TESTRESULT "
                            strQuery = strQuery & "   SET SMC_SLNO = '',TSC_WORKLISTNO=NULL "

                            strQuery = strQuery & " WHERE     BMC_SLNO = ? "
                            strQuery = strQuery & "       AND BMC_CNT = ? "
                            strQuery = strQuery & "       AND PD_CODE = ? "
                            strQuery = strQuery & "       AND TSC_PDCODESUB = ? "
                            Comm.CommandText = strQuery
                            Comm.Parameters.Clear()
                            AddSampleParameter(Comm, SamplrejctItem.BillSlno)
                            AddSampleParameter(Comm, SamplrejctItem.BillCnt)
                            AddSampleParameter(Comm, SamplrejctItem.MainPdCode)
                            AddSampleParameter(Comm, SamplrejctItem.SubPdCode)


                            Dim intUpdateCount As Integer = Comm.ExecuteNonQuery


                            strQuery = ""

                            ' Sets BMC_SCOLL to 'N' on the bill line found by the same three keys
                            ' as the ORIGINAL_OUCODE lookup.
                            strQuery = " UPDATE BILLDETL "
                            strQuery = strQuery & "   SET BMC_SCOLL = 'N' "

                            strQuery = strQuery & " WHERE BMC_SLNO = ? AND PD_CODE = ? AND BMC_CNT = ? "
                            Comm.CommandText = strQuery
                            Comm.Parameters.Clear()
                            AddSampleParameter(Comm, SamplrejctItem.BillSlno)
                            AddSampleParameter(Comm, SamplrejctItem.MainPdCode)
                            AddSampleParameter(Comm, SamplrejctItem.BillCnt)


                            Dim intTestUpdateCount As Integer = Comm.ExecuteNonQuery

                            ' computerName holds Environment.UserName, the account name of the
                            ' process running this code, and is bound as apc_osuser. The machine
                            ' column gets Dns.GetHostName, so both values describe the server
                            ' side, not the browser user.
                            Dim computerName As String = Environment.UserName
                            ' Inserts an APPLOG audit row. Literals fill the module 'LR', the
                            ' type, the action 'C', the after-text and the module source, whose
                            ' two parts the database joins with ||. The ten ? markers take, in
                            ' order: bill number, sample date, before-text, patient ID, user code,
                            ' reason, creating user code, hospital code, host name and OS user.
                            strQuery = " INSERT INTO APPLOG (APC_MODULE, "
                            strQuery = strQuery & "                    APD_DATE, "
                            strQuery = strQuery & "                    APC_DOCNO, "
                            strQuery = strQuery & "                    APD_DOCDATE, "
                            strQuery = strQuery & "                    APC_TYPE, "
                            strQuery = strQuery & "                    APC_BEFORE, "
                            strQuery = strQuery & "                    APC_ACTION, "
                            strQuery = strQuery & "                    APC_AFTER, "
                            strQuery = strQuery & "                    PT_NO, "
                            strQuery = strQuery & "                    US_CODE, "
                            strQuery = strQuery & "                    APC_REASON, "
                            strQuery = strQuery & "                    CREATED_US_CODE, "
                            strQuery = strQuery & "                    APC_MHCODE, "
                            strQuery = strQuery & "                    apc_machine, "
                            strQuery = strQuery & "                    apc_osuser, "
                            strQuery = strQuery & "                    apc_modulefrom) "
                            strQuery = strQuery & "     VALUES ('LR', "
                            strQuery = strQuery & "             SYSDATE, "
                            strQuery = strQuery & "             ?, "

                            strQuery = strQuery & "             TO_DATE(?,'dd/MM/yyyy HH12:MI:SS AM') , "

                            strQuery = strQuery & "             'SAMPLE CANCELLATION', "

                            strQuery = strQuery & "             ?, "


                            strQuery = strQuery & "             'C', "
                            strQuery = strQuery & "             'Sample Cancelled', "

                            strQuery = strQuery & "             ?, "
                            strQuery = strQuery & "             ?, "
                            strQuery = strQuery & "             ?, "
                            strQuery = strQuery & "             ?, "
                            strQuery = strQuery & "             ?, "
                            strQuery = strQuery & "               ?, "
                            strQuery = strQuery & "               ?, "
                            strQuery = strQuery & "               'labresult.web' || 'Ver. 15.')  "
                            Comm.CommandText = strQuery
                            Comm.Parameters.Clear()
                            AddSampleParameter(Comm, SamplrejctItem.BillNo)
                            ' The sample date is written with the invariant culture as dd/MM/yyyy
                            ' hh:mm:ss tt, which matches the TO_DATE mask in the statement. For
                            ' example, a time of 15:05:09 becomes "03:05:09 PM", and HH12 with the
                            ' AM meridian reads it back as 15:05:09. The invariant culture keeps
                            ' the AM/PM designator and the separators independent of the server's
                            ' culture.
                            AddSampleParameter(Comm, SamplrejctItem.Sampledate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                            AddSampleParameter(Comm, "Cancelled Sample No.(" & SamplrejctItem.SampleNo & ") of " & SamplrejctItem.SampleName)
                            AddSampleParameter(Comm, SamplrejctItem.PatientID)
                            AddSampleParameter(Comm, SamplrejctItem.UserCode)
                            AddSampleParameter(Comm, SamplrejctItem.Remarks)
                            AddSampleParameter(Comm, SamplrejctItem.UserCode)
                            AddSampleParameter(Comm, SamplrejctItem.MultiHospitalCode)
                            AddSampleParameter(Comm, System.Net.Dns.GetHostName)
                            AddSampleParameter(Comm, computerName)

                            Dim IntAppLog As Integer = Comm.ExecuteNonQuery
                            strQuery = ""

                            ' Counts existing SAMPLECOLLECTIONLOG rows for this sample, sub code
                            ' and bill serial, so the log insert below happens at most once per
                            ' key combination. Cancelling the same sample again adds no second
                            ' row.
                            strQuery = "SELECT COUNT(*) FROM SAMPLECOLLECTIONLOG WHERE SMC_SLNO=? AND SMC_TSCPDCODE=? AND BMC_SLNO=?"

                            Comm.CommandText = strQuery
                            Comm.Parameters.Clear()
                            AddSampleParameter(Comm, SamplrejctItem.SampleNo)
                            AddSampleParameter(Comm, SamplrejctItem.SubPdCode)
                            AddSampleParameter(Comm, SamplrejctItem.BillSlno)


                            Dim objsmctlog As Object = Comm.ExecuteScalar

                            ' The count is held as Object, so this comparison to 0 is resolved at
                            ' run time.
                            If objsmctlog = 0 Then
                                strQuery = ""

                                ' Inserts the log row: the three keys, the user, the sample date
                                ' parsed with the same mask as the APPLOG insert, the reason as
                                ' SMC_DELREASON, the main product code, the bill count and the
                                ' hospital code, nine values in marker order.
                                strQuery = " INSERT INTO SAMPLECOLLECTIONLOG (SMC_SLNO, "
                                strQuery = strQuery & "                                   SMC_TSCPDCODE, "
                                strQuery = strQuery & "                                   BMC_SLNO, "
                                strQuery = strQuery & "                                   US_CODE, "
                                strQuery = strQuery & "                                  SMC_DATE, "
                                strQuery = strQuery & "                                   SMC_DELREASON, "
                                strQuery = strQuery & "                                   PD_CODE, "
                                strQuery = strQuery & "                                  BMC_CNT, "
                                strQuery = strQuery & "                                   SMC_MHCODE) "
                                strQuery = strQuery & "     VALUES (?, "
                                strQuery = strQuery & "             ?, "
                                strQuery = strQuery & "             ?, "
                                strQuery = strQuery & "             ?, "

                                strQuery = strQuery & "             TO_DATE(?,'dd/MM/yyyy HH12:MI:SS AM'), "


                                strQuery = strQuery & "             ?, "
                                strQuery = strQuery & "             ?, "
                                strQuery = strQuery & "             ?, "
                                strQuery = strQuery & "             ?) "

                                Comm.CommandText = strQuery
                                Comm.Parameters.Clear()
                                AddSampleParameter(Comm, SamplrejctItem.SampleNo)
                                AddSampleParameter(Comm, SamplrejctItem.SubPdCode)
                                AddSampleParameter(Comm, SamplrejctItem.BillSlno)
                                AddSampleParameter(Comm, SamplrejctItem.UserCode)
                                AddSampleParameter(Comm, SamplrejctItem.Sampledate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                                AddSampleParameter(Comm, SamplrejctItem.Remarks)
                                AddSampleParameter(Comm, SamplrejctItem.MainPdCode)
                                AddSampleParameter(Comm, SamplrejctItem.BillCnt)
                                AddSampleParameter(Comm, SamplrejctItem.MultiHospitalCode)
                                Dim int As Integer = Comm.ExecuteNonQuery
                            End If
                        End If

                    Else


                        Comm.Parameters.Clear()
                        strQuery = ""

                        ' Reject path: marks the sample 'R' with acceptance and informed dates
                        ' from the database clock, plus who was informed, the required action, the
                        ' session user and the trimmed reason. The reason parameter is built
                        ' inline rather than through AddSampleParameter and added fourth, matching
                        ' SMC_REJREASON. Because of that, a Nothing RejctReason throws on Trim
                        ' instead of becoming NULL, which rolls back the batch.
                        strQuery = " UPDATE SAMPLECOLLECTION "
                        strQuery = strQuery & "   SET SMC_ACCEPTED = 'R', "
                        strQuery = strQuery & "       SMD_ACCEPTEDDT = SYSDATE, "
                        strQuery = strQuery & "       SMD_INFORMEDDATE = SYSDATE, "
                        strQuery = strQuery & "       SMC_INFORMEDTO=?, "
                        strQuery = strQuery & "       SMC_ACTIONREQUIRED=?, "
                        strQuery = strQuery & "       SMC_ACCEPTEDUSCODE = ?,SMC_REJREASON=? "


                        strQuery = strQuery & " WHERE BMC_SLNO = ? AND SMC_SLNO = ? AND SMC_TSCPDCODE = ?  "

                        Comm.CommandText = strQuery
                        Comm.Parameters.Clear()
                        AddSampleParameter(Comm, SamplrejctItem.informedto)
                        AddSampleParameter(Comm, SamplrejctItem.actionrequired)
                        AddSampleParameter(Comm, SamplrejctItem.UserCode)

                        Dim ParaSMC_REJREASON As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)

                        ParaSMC_REJREASON.Value = SamplrejctItem.RejctReason.Trim
                        Comm.Parameters.Add(ParaSMC_REJREASON)
                        AddSampleParameter(Comm, SamplrejctItem.BillSlno)
                        AddSampleParameter(Comm, SamplrejctItem.SampleNo)
                        AddSampleParameter(Comm, SamplrejctItem.SubPdCode)


                        Dim intCount As Integer = Comm.ExecuteNonQuery


                        strQuery = ""

                        ' Sets the test result's accepted flag to 'R' with the date and the
                        ' trimmed reason, keyed like the other TESTRESULT statements. The reason
                        ' parameter is added first because its marker sits in the SET list, before
                        ' the four keys.
                        strQuery = " UPDATE TESTRESULT SET "

                        strQuery = strQuery & "       TSC_SMPACCEPTED = 'R', "
                        strQuery = strQuery & "       TSD_SMPACCEPTEDDT = SYSDATE,TSC_REJREASON=? "

                        strQuery = strQuery & " WHERE     BMC_SLNO = ? "
                        strQuery = strQuery & "       AND BMC_CNT = ? "
                        strQuery = strQuery & "       AND PD_CODE = ? "
                        strQuery = strQuery & "       AND TSC_PDCODESUB = ?  "

                        Comm.CommandText = strQuery

                        Comm.Parameters.Clear()
                        Dim ParaTSC_REJREASON As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)

                        ParaTSC_REJREASON.Value = SamplrejctItem.RejctReason.Trim
                        Comm.Parameters.Add(ParaTSC_REJREASON)
                        AddSampleParameter(Comm, SamplrejctItem.BillSlno)
                        AddSampleParameter(Comm, SamplrejctItem.BillCnt)
                        AddSampleParameter(Comm, SamplrejctItem.MainPdCode)
                        AddSampleParameter(Comm, SamplrejctItem.SubPdCode)

                        Dim intCountResult As Integer = Comm.ExecuteNonQuery


                        ' Unlike the cancel branch, the audit writes below run regardless of how
                        ' many rows the two updates above matched.
                        Dim computerName As String = Environment.UserName
                        ' Writes the same APPLOG column layout as the cancel branch, with the type
                        ' 'SAMPLE Rejection'; the ten positional values are the same list in the
                        ' same order.
                        strQuery = " INSERT INTO APPLOG (APC_MODULE, "
                        strQuery = strQuery & "                    APD_DATE, "
                        strQuery = strQuery & "                    APC_DOCNO, "
                        strQuery = strQuery & "                    APD_DOCDATE, "
                        strQuery = strQuery & "                    APC_TYPE, "
                        strQuery = strQuery & "                    APC_BEFORE, "
                        strQuery = strQuery & "                    APC_ACTION, "
                        strQuery = strQuery & "                    APC_AFTER, "
                        strQuery = strQuery & "                    PT_NO, "
                        strQuery = strQuery & "                    US_CODE, "
                        strQuery = strQuery & "                    APC_REASON, "
                        strQuery = strQuery & "                    CREATED_US_CODE, "
                        strQuery = strQuery & "                    APC_MHCODE, "
                        strQuery = strQuery & "                    apc_machine, "
                        strQuery = strQuery & "                    apc_osuser, "
                        strQuery = strQuery & "                    apc_modulefrom) "
                        strQuery = strQuery & "     VALUES ('LR', "
                        strQuery = strQuery & "             SYSDATE, "
                        strQuery = strQuery & "             ?, "

                        strQuery = strQuery & "             TO_DATE(?,'dd/MM/yyyy HH12:MI:SS AM') , "

                        strQuery = strQuery & "             'SAMPLE Rejection', "

                        strQuery = strQuery & "             ?, "


                        strQuery = strQuery & "             'C', "
                        strQuery = strQuery & "             'Sample Cancelled', "

                        strQuery = strQuery & "             ?, "
                        strQuery = strQuery & "             ?, "
                        strQuery = strQuery & "             ?, "
                        strQuery = strQuery & "             ?, "
                        strQuery = strQuery & "             ?, "
                        strQuery = strQuery & "               ?, "
                        strQuery = strQuery & "               ?, "
                        strQuery = strQuery & "               'labresult.web' || 'Ver. 15.')  "
                        Comm.CommandText = strQuery
                        Comm.Parameters.Clear()
                        AddSampleParameter(Comm, SamplrejctItem.BillNo)
                        AddSampleParameter(Comm, SamplrejctItem.Sampledate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                        AddSampleParameter(Comm, "Cancelled Sample No.(" & SamplrejctItem.SampleNo & ") of " & SamplrejctItem.SampleName)
                        AddSampleParameter(Comm, SamplrejctItem.PatientID)
                        AddSampleParameter(Comm, SamplrejctItem.UserCode)
                        AddSampleParameter(Comm, SamplrejctItem.Remarks)
                        AddSampleParameter(Comm, SamplrejctItem.UserCode)
                        AddSampleParameter(Comm, SamplrejctItem.MultiHospitalCode)
                        AddSampleParameter(Comm, System.Net.Dns.GetHostName)
                        AddSampleParameter(Comm, computerName)

                        Dim IntTestinsert As Integer = Comm.ExecuteNonQuery
                        strQuery = ""

                        ' As in the cancel branch, the log row is added only when none exists yet
                        ' for this sample, sub code and bill serial.
                        strQuery = "SELECT COUNT(*) FROM SAMPLECOLLECTIONLOG WHERE SMC_SLNO=? AND SMC_TSCPDCODE=? AND BMC_SLNO=?"

                        Comm.CommandText = strQuery
                        Comm.Parameters.Clear()
                        AddSampleParameter(Comm, SamplrejctItem.SampleNo)
                        AddSampleParameter(Comm, SamplrejctItem.SubPdCode)
                        AddSampleParameter(Comm, SamplrejctItem.BillSlno)


                        Dim objsmctlog As Object = Comm.ExecuteScalar
                        If objsmctlog = 0 Then
                            strQuery = ""

                            strQuery = " INSERT INTO SAMPLECOLLECTIONLOG (SMC_SLNO, "
                            strQuery = strQuery & "                                   SMC_TSCPDCODE, "
                            strQuery = strQuery & "                                   BMC_SLNO, "
                            strQuery = strQuery & "                                   US_CODE, "
                            strQuery = strQuery & "                                  SMC_DATE, "
                            strQuery = strQuery & "                                   SMC_DELREASON, "
                            strQuery = strQuery & "                                   PD_CODE, "
                            strQuery = strQuery & "                                  BMC_CNT, "
                            strQuery = strQuery & "                                   SMC_MHCODE) "
                            strQuery = strQuery & "     VALUES (?, "
                            strQuery = strQuery & "             ?, "
                            strQuery = strQuery & "             ?, "
                            strQuery = strQuery & "             ?, "

                            strQuery = strQuery & "             TO_DATE(?,'dd/MM/yyyy HH12:MI:SS AM'), "


                            strQuery = strQuery & "             ?, "
                            strQuery = strQuery & "             ?, "
                            strQuery = strQuery & "             ?, "
                            strQuery = strQuery & "             ?) "

                            Comm.CommandText = strQuery
                            Comm.Parameters.Clear()
                            AddSampleParameter(Comm, SamplrejctItem.SampleNo)
                            AddSampleParameter(Comm, SamplrejctItem.SubPdCode)
                            AddSampleParameter(Comm, SamplrejctItem.BillSlno)
                            AddSampleParameter(Comm, SamplrejctItem.UserCode)
                            AddSampleParameter(Comm, SamplrejctItem.Sampledate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                            AddSampleParameter(Comm, SamplrejctItem.Remarks)
                            AddSampleParameter(Comm, SamplrejctItem.MainPdCode)
                            AddSampleParameter(Comm, SamplrejctItem.BillCnt)
                            AddSampleParameter(Comm, SamplrejctItem.MultiHospitalCode)
                            Dim int As Integer = Comm.ExecuteNonQuery

                        End If

                    End If

                End With
            Next

            ' The single commit covers every item from both branches, including the reads that
            ' shaped each item's choice of branch.
            trans.Commit()
            dbconnection.Close()
            Return True

        Catch ex As Exception
            If trans IsNot Nothing Then
                If trans IsNot Nothing Then trans.Rollback()
            End If
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally

            Comm.Dispose()
            dbconnection.Dispose()

        End Try
    End Function
End Class
