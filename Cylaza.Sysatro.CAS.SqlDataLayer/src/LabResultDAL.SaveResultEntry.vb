' Saves a batch of lab test result entries in one OleDb transaction and reports the outcome as a
' string. For each entry it reads the stored TESTRESULT row and stops the whole batch if that row
' is already checked. Otherwise it updates the row, writes an APPLOG audit record and, where the
' entry's flags call for it, updates the retest status, the default lab method and the per-test
' interpretation. After the loop, the first entry alone drives the group interpretation save.
' Every statement shares one command object and one transaction, so an exception or the checked
' case rolls back every entry written earlier in the same call.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Net

Partial Public Class LabResultDAL
    ''' <summary>
    ''' Returns "T" when all entries and the group interpretation are committed. Returns "F" when
    ''' any statement throws, after rolling back and logging. Returns "C-" followed by the product
    ''' description when an entry's stored row is already checked 'Y'. Entries are processed in list
    ''' order and may be changed, since TSC_METHOD can be overwritten from the lab method table. An
    ''' empty list commits an empty transaction and returns "T".
    ''' </summary>
    Public Function SaveResultEntry(ByVal ResultEntryDTO As List(Of NormalValueResultEntryDTO)) As Object
        Dim strSql As String = ""
        Dim AppSetting As New AppSettings
        Dim ObjOleDbConnection As OleDbConnection
        Dim ObjOleDbCommand As New OleDbCommand
        ObjOleDbConnection = New OleDbConnection
        Dim writeTransaction As OleDbTransaction
        Dim RetentionValue As New Object
        ' RetentionCount holds the stored retest count and Status the stored cancelled count of
        ' the current entry; together with RepType they decide the retest bookkeeping further
        ' down.
        Dim RetentionCount As Integer = 0
        Dim Status As Integer = 0
        ' Set when the retest count is incremented; it tells the later block to post the new
        ' result into LABRETESTSTATUS.
        Dim IsUpadateStatusTable As Boolean = False
        Dim RepType As String = ""
        Dim PTNo As String = ""
        Dim PTOutside As String = ""
        Dim PTChecked As String = ""
        ObjOleDbConnection.ConnectionString = AppSetting.GetConnectionString()
        ObjOleDbConnection.Open()
        ObjOleDbCommand.Connection = ObjOleDbConnection
        ' Every statement below, reads included, runs on this one transaction. The reread after
        ' the UPDATE therefore sees the uncommitted new values, and a rollback undoes all entries
        ' written so far in the call.
        writeTransaction = ObjOleDbConnection.BeginTransaction()
        ObjOleDbCommand.Transaction = writeTransaction

        Try
            For Each objResultEntryDTO In ResultEntryDTO
                With objResultEntryDTO

                    ' Reads the stored state of the row identified by the four keys (bill serial,
                    ' count, profile code, sub code), joined to PRODESCRIPTION through the sub
                    ' code for the report type and description. NVL makes both counts default to 0
                    ' and the checked and outside flags default to 'N', so those columns come back
                    ' non-null.
                    strSql = "SELECT NVL(TESTRESULT.TSN_CANCELLEDCOUNT,0) TSN_CANCELLEDCOUNT, "
                    strSql = strSql & "NVL(TESTRESULT.TSN_RETESTCOUNT,0) TSN_RETESTCOUNT, TESTRESULT.PT_NO,Nvl(Testresult.Tsc_Testoutside,'N') Tsc_Testoutside,"
                    strSql = strSql & "PRODESCRIPTION.PDC_REPTYPE,nvl(testresult.tsc_checked,'N') tsc_checked,PRODESCRIPTION.PDC_DESC FROM TESTRESULT, PRODESCRIPTION "
                    strSql = strSql & "WHERE TESTRESULT.TSC_PDCODESUB=PRODESCRIPTION.PD_CODE "
                    strSql = strSql & "AND    BMC_SLNO = '" & .BMC_SLNO.Trim().Replace("'", "''") & "' "
                    strSql = strSql & "AND BMC_CNT = '" & .BMC_CNT.Trim().Replace("'", "''") & "' "
                    strSql = strSql & "AND TESTRESULT.PD_CODE = '" & .PD_CODE.Trim().Replace("'", "''") & "' "
                    strSql = strSql & "AND TSC_PDCODESUB = '" & .TSC_PDCODESUB.Trim().Replace("'", "''") & "'  "

                    Dim tblzResult As New DataTable

                    ObjOleDbCommand.CommandText = strSql
                    ' The reader is closed before the next statement because the same command and
                    ' connection are reused for the UPDATE.
                    Using objReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader
                        tblzResult.Load(objReader)
                    End Using


                    ' If no row matches the keys, Rows(0) throws and the Catch path returns "F". A
                    ' checked row stops the whole batch: the rollback undoes earlier entries of
                    ' this call, and the description tells the caller which test blocked it.
                    ' Finally still disposes the command and connection after this return.
                    If tblzResult.Rows(0)("tsc_checked") = "Y" Then
                        writeTransaction.Rollback()
                        ObjOleDbConnection.Close()
                        Return "C-" & tblzResult.Rows(0)("PDC_DESC")

                    Else
                        If tblzResult.Rows.Count > 0 AndAlso Not IsDBNull(tblzResult.Rows(0)("TSN_CANCELLEDCOUNT")) Then
                            Status = tblzResult.Rows(0)("TSN_CANCELLEDCOUNT")

                        End If
                        If tblzResult.Rows.Count > 0 AndAlso Not IsDBNull(tblzResult.Rows(0)("TSN_RETESTCOUNT")) Then
                            RetentionCount = tblzResult.Rows(0)("TSN_RETESTCOUNT")

                        End If
                        ' Cleared for each entry so that a null report type does not keep the
                        ' previous entry's value.
                        RepType = ""
                        If tblzResult.Rows.Count > 0 AndAlso Not IsDBNull(tblzResult.Rows(0)("PDC_REPTYPE")) Then
                            RepType = tblzResult.Rows(0)("PDC_REPTYPE")

                        End If
                        If tblzResult.Rows.Count > 0 AndAlso Not IsDBNull(tblzResult.Rows(0)("PT_NO")) Then
                            PTNo = tblzResult.Rows(0)("PT_NO")

                        End If
                        If tblzResult.Rows.Count > 0 AndAlso Not IsDBNull(tblzResult.Rows(0)("Tsc_Testoutside")) Then
                            PTOutside = tblzResult.Rows(0)("Tsc_Testoutside")

                        End If
                        ' PTChecked and PTOutside feed the rule below that resets an 'O' checked
                        ' state on tests done outside.
                        If tblzResult.Rows.Count > 0 AndAlso Not IsDBNull(tblzResult.Rows(0)("tsc_checked")) Then
                            PTChecked = tblzResult.Rows(0)("tsc_checked")

                        End If
                    End If

                 
                    ' When a method code is given, the method text is looked up and written back
                    ' into the entry itself, so the UPDATE stores the looked-up text rather than
                    ' what the caller sent. If no method row matches, the caller's TSC_METHOD is
                    ' kept.
                    If .TM_CODE.Trim.Length > 0 Then
                        Dim tblLabMethodFill As New DataTable
                        tblLabMethodFill = GetLabMethodFill(" and LABMETHOD.TM_CODE = '" & .TM_CODE.Trim() & "'")
                        If tblLabMethodFill.Rows.Count > 0 Then
                            .TSC_METHOD = tblLabMethodFill.Rows(0)("TSC_METHOD")
                        End If
                    End If

                    ' The SET list is assembled clause by clause. Every clause ends with a comma
                    ' except the final EQ_CODE one, so a new clause must go before that line. Most
                    ' text fields double their single quotes, but remarks, advice, group remark
                    ' and interpretation replace them with '#', so those columns receive '#' where
                    ' an apostrophe was typed.
                    strSql = "  UPDATE TESTRESULT "
                    strSql = strSql & "   SET TSC_UNITS = '" & .TSC_UNITS.Trim().Replace("'", "''") & "', "
                    strSql = strSql & "       LT_CODE = '" & .LT_CODE.Trim().Replace("'", "''") & "', "
                    strSql = strSql & "       TSC_PREPUSCODE = '" & .TSC_PREPUSCODE.Trim().Replace("'", "''") & "', "
                    strSql = strSql & "       TSD_ENTDATE = sysdate, "
                    strSql = strSql & "       TSC_ENTERED = '" & .TSC_ENTERED & "', "
                    strSql = strSql & "       TESTREMARKS = '" & .TESTREMARKS.Replace("'", "#").Trim() & "', "
                    strSql = strSql & "       TSC_METHOD =  '" & .TSC_METHOD.Trim().Replace("'", "''") & "', "
                    strSql = strSql & "       TM_CODE =  '" & .TM_CODE.Trim().Replace("'", "''") & "', "
                    ' PANIC_FROM, PANIC_TO and TSN_RESULT are placed without quotes, so their
                    ' string form must be a numeric literal the database accepts.
                    strSql = strSql & "       PANIC_FROM = " & .PANIC_FROM & ", "
                    strSql = strSql & "       PANIC_TO = " & .PANIC_TO & ", "
                    strSql = strSql & "       TSC_PANIC = '" & .TSC_PANIC.Trim().Replace("'", "''") & "', "
                    strSql = strSql & "       TSC_NORMTYPE = '" & .TSC_NORMTYPE & "', "
                    ' The normal type picks which result columns are written. 'C' stores the
                    ' character result and normal text; any other value stores the numeric result
                    ' with its from/to range. Columns of the other kind keep their stored values.
                    If .TSC_NORMTYPE = "C" Then
                        strSql = strSql & "       TSC_RESULT = '" & .TSC_RESULT.Trim().Replace("'", "''") & "', "
                        strSql = strSql & "       TSC_NORMAL = '" & .TSC_NORMAL.Trim().Replace("'", "''") & "', "
                    Else
                        strSql = strSql & "       TSN_RESULT = " & .TSN_RESULT & ", "
                        strSql = strSql & "       TSN_FROM_NORM = '" & .TSN_FROM_NORM.Trim().Replace("'", "''") & "', "
                        strSql = strSql & "       TSN_TO_NORM = '" & .TSN_TO_NORM.Trim().Replace("'", "''") & "', "
                    End If
                    strSql = strSql & "       TSC_ADVICE = '" & .TSC_ADVICE.Replace("'", "#").Trim() & "', "
                    strSql = strSql & "       TSC_RESULTSYMBOL = '" & .TSC_RESULTSYMBOL.Trim() & "', "
                    strSql = strSql & "       TSC_RESULTHIDE = '" & .TSC_RESULTHIDE & "', "
                    ' An incoming 'Y' with a checker code marks the row checked and stamps the
                    ' checker and date. Otherwise, a stored 'O' state on a test done outside ('Y')
                    ' is reset to 'N' unless the entry is provisional. If neither applies,
                    ' tsc_checked is left as stored. Example: stored O/Y with incoming 'N' writes
                    ' tsc_checked = 'N'.
                    If .tsc_checked = "Y" And .tsc_chekuscode.Trim.Length > 0 Then
                        strSql = strSql & "       tsc_checked = '" & .tsc_checked & "', "
                        strSql = strSql & "       tsc_chekuscode = '" & .tsc_chekuscode.Trim & "', "
                        strSql = strSql & "       tsd_checkdate = sysdate , "
                    ElseIf PTChecked = "O" And PTOutside = "Y" And .tsc_checked <> "P" Then
                        strSql = strSql & "       tsc_checked = 'N', "
                    End If
                    ' Provisional entries ('P') set the state and stamp the provisional user and
                    ' date. Every other entry clears both provisional columns, so saving a
                    ' provisional result again as final removes the provisional stamp.
                    If .tsc_checked = "P" Then
                        strSql = strSql & "       tsc_checked = '" & .tsc_checked & "', "
                        strSql = strSql & "       tsc_provresult_uscode = '" & .tsc_provresult_uscode.Trim & "', "
                        strSql = strSql & "       tsd_provresult_date = sysdate , "
                    Else
                        strSql = strSql & "       tsc_provresult_uscode = '', "
                        strSql = strSql & "       tsd_provresult_date = null, "
                    End If
                    strSql = strSql & "       TSC_TESTGROUPREMARK = '" & .TSC_TESTGROUPREMARK.Trim().Replace("'", "#").Trim() & "',"
                    strSql = strSql & "       TSC_INTERPRETATION = '" & .TSC_INTERPRETATION.Trim().Replace("'", "#").Trim() & "',"
                    strSql = strSql & "       TSC_ABNORMAL='" & .TSC_ABNORMAL & "',"

                    ' Nothing here means the default Date, that is, no panic notification time was
                    ' given. The .NET format and the Oracle mask must stay in step, including the
                    ' double space and the 12-hour clock with its AM/PM marker.
                    If .TSD_PANICINFODATE = Nothing Then
                        strSql = strSql & "       TSD_PANICINFODATE=null,"
                    Else
                        strSql = strSql & "       TSD_PANICINFODATE=to_date('" & New ClassDbFunctions().GetDateString(.TSD_PANICINFODATE, "dd/MM/yyyy  hh:mm:ss tt") & "','dd/MM/yyyy  hh12:mi:ss am'),"
                    End If

                    '*************************************************1StJan2014******************             
                    If Status > 0 AndAlso (RepType = "N" Or RepType = "X" Or RepType = "I") Then
                        RetentionCount = RetentionCount + 1
                        IsUpadateStatusTable = True
                        strSql = strSql & "TSN_RETESTCOUNT = " & RetentionCount & ", "
                    End If

                    '*************************************************1StJan2014***** 
                    strSql = strSql & "       TSC_PANICTOWHOM='" & .TSC_PANICTOWHOM & _
                    "',EQ_CODE = '" & .EQ_CODE.Trim() & "' "
                    ' These are the same four keys as the opening SELECT, so the update targets
                    ' the row whose state was just read.
                    strSql = strSql & "       WHERE     BMC_SLNO = '" & .BMC_SLNO.Trim() & "' "
                    strSql = strSql & "       AND BMC_CNT = '" & .BMC_CNT.Trim() & "' "
                    strSql = strSql & "       AND PD_CODE = '" & .PD_CODE.Trim() & "' "
                    strSql = strSql & "       AND TSC_PDCODESUB = '" & .TSC_PDCODESUB.Trim() & "'  "
                    ObjOleDbCommand.CommandText = strSql
                    Dim nRowsAffected As Integer = ObjOleDbCommand.ExecuteNonQuery()
                    Dim tbl_TestData As New DataTable
                    ' Rereads the updated row joined to Billmast to get the bill date, bill number
                    ' and patient number for the audit record. If there is no Billmast match, the
                    ' table is empty, the Rows(0) access below throws and the batch is rolled
                    ' back.
                    strSql = "select testresult.*,Billmast.bmd_date,Billmast.pt_no,billmast.bm_no from testresult,Billmast "
                    strSql = strSql & "       WHERE testresult.BMC_SLNO= Billmast.BMC_SLNO  and  testresult.BMC_SLNO = '" & .BMC_SLNO.Trim() & "' "
                    strSql = strSql & "       AND testresult.BMC_CNT = '" & .BMC_CNT.Trim() & "' "
                    strSql = strSql & "       AND testresult.PD_CODE = '" & .PD_CODE.Trim() & "' "
                    strSql = strSql & "       AND testresult.TSC_PDCODESUB = '" & .TSC_PDCODESUB.Trim() & "'  "
                    ObjOleDbCommand.CommandText = strSql
                    Using objReader As OleDbDataReader = ObjOleDbCommand.ExecuteReader
                        tbl_TestData.Load(objReader)
                    End Using

                    ' This is the OS account of the running process, logged next to the host name;
                    ' the application user is logged separately from UserCode.
                    Dim UserName As String = System.Environment.UserName

                    ' Writes one APPLOG row per entry with module 'LR', action 'E', the bill
                    ' serial as document number and the bill date as document date. The before
                    ' text is taken from the row reread within this transaction, and the after
                    ' text from the entry's own fields. Each text is built in full and then has
                    ' its single quotes doubled.
                    strSql = "  INSERT INTO APPLOG (APC_MODULE, "
                    strSql = strSql & "                    APD_DATE, "
                    strSql = strSql & "                    APC_DOCNO, "
                    strSql = strSql & "                    APD_DOCDATE, "
                    strSql = strSql & "                    APC_TYPE, "
                    strSql = strSql & "                    APC_BEFORE, "
                    strSql = strSql & "                    APC_ACTION, "
                    strSql = strSql & "                    APC_AFTER, "
                    strSql = strSql & "                    PT_NO, "
                    strSql = strSql & "                    US_CODE, "
                    strSql = strSql & "                    APC_REASON, "
                    strSql = strSql & "                    APC_MHCODE, "
                    strSql = strSql & "                    apc_machine, "
                    strSql = strSql & "                    apc_osuser, "
                    strSql = strSql & "                    apc_modulefrom) "
                    strSql = strSql & "     VALUES ( "
                    strSql = strSql & "               'LR', "
                    strSql = strSql & "               sysdate, "
                    strSql = strSql & "               '" & .BMC_SLNO & "', "

                    ' The invariant culture keeps the text in the 'dd/MM/yyyy' shape the Oracle
                    ' mask expects, whatever the server's regional settings.
                    strSql = strSql & "              to_date('" & CDate(tbl_TestData.Rows(0).Item("bmd_date")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    strSql = strSql & "               'Normal value result', "
                    strSql = strSql & "               '" & Replace("Bill # :" & tbl_TestData.Rows(0).Item("bm_no") & " ProMain :" & tbl_TestData.Rows(0).Item("pd_code") & " ProSub: " & tbl_TestData.Rows(0).Item("tsc_pdcodesub") & " NRRsult:" & IIf(Not IsDBNull(tbl_TestData.Rows(0).Item("tsn_result")), tbl_TestData.Rows(0).Item("tsn_result"), "") & " CResult:" & IIf(Not IsDBNull(tbl_TestData.Rows(0).Item("tsc_result")), tbl_TestData.Rows(0).Item("tsc_result"), "") & "  NNormFromValue:" & IIf(Not IsDBNull(tbl_TestData.Rows(0).Item("TSN_FROM_NORM")), tbl_TestData.Rows(0).Item("TSN_FROM_NORM"), "") & " NNormToValue:" & IIf(Not IsDBNull(tbl_TestData.Rows(0).Item("TSN_TO_NORM")), tbl_TestData.Rows(0).Item("TSN_TO_NORM"), "") & " CNormValue:" & IIf(Not IsDBNull(tbl_TestData.Rows(0).Item("TSC_NORMAL")), tbl_TestData.Rows(0).Item("TSC_NORMAL"), "") & " CNormType:" & IIf(Not IsDBNull(tbl_TestData.Rows(0).Item("TSC_NORMTYPE")), tbl_TestData.Rows(0).Item("TSC_NORMTYPE"), ""), "'", "''") & "' , "
                    strSql = strSql & "               'E', "
                    strSql = strSql & "               '" & Replace("Bill # :" & tbl_TestData.Rows(0).Item("bm_no") & " ProMain :" & tbl_TestData.Rows(0).Item("pd_code") & " ProSub: " & tbl_TestData.Rows(0).Item("tsc_pdcodesub") & " NResult:" & .TSN_RESULT & " CResult:" & .TSC_RESULT & "  NNormFromValue:" & .TSN_FROM_NORM & " NNormToValue:" & .TSN_TO_NORM & " CNormValue:" & .TSC_NORMAL & " CNormType:" & .TSC_NORMTYPE, "'", "''") & "' , "
                    strSql = strSql & "               '" & IIf(Not IsDBNull(tbl_TestData.Rows(0).Item("pt_no")), tbl_TestData.Rows(0).Item("pt_no"), "") & "', "
                    strSql = strSql & "               '" & .UserCode.Trim & "', "
                    strSql = strSql & "               ' Normal value result Editing ', "
                    strSql = strSql & "               '" & .MultiHospitalCode.Trim & "', "
                    strSql = strSql & "               '" & Dns.GetHostName & "', "
                    strSql = strSql & "               '" & UserName & "', "
                    ' The database joins the source tag into one string with the || operator.
                    strSql = strSql & "               'labresult.web' || 'Ver. 15.')  "
                    ObjOleDbCommand.CommandText = strSql
                    ObjOleDbCommand.ExecuteNonQuery()


                    If IsUpadateStatusTable = True Then

                        ' Runs after a retest increment. A status row is updated only if one
                        ' already exists for the four keys; this code never creates one.
                        strSql = "SELECT COUNT(*) FROM LABRETESTSTATUS WHERE  BMC_SLNO = '" & .BMC_SLNO.Trim() & "' " & _
                        "AND BMC_CNT = '" & .BMC_CNT.Trim() & "' " & _
                        "AND PD_CODE = '" & .PD_CODE.Trim() & "' " & _
                        "AND TSC_PDCODESUB = '" & .TSC_PDCODESUB.Trim() & "' "
                        ObjOleDbCommand.CommandText = strSql
                        ' COUNT(*) comes back as a boxed number, and the comparison with 0 is
                        ' resolved at run time.
                        Dim ScalarValue As Object = ObjOleDbCommand.ExecuteScalar
                        If ScalarValue > 0 Then

                            strSql = " UPDATE LABRETESTSTATUS SET RTC_TYPE='POST', "
                            strSql = strSql & "TSC_POSTRESULT='" & Trim(.TSC_RESULT).Replace("'", "''") & "', "
                            strSql = strSql & "TSN_POSTRESULT='" & Trim(.TSN_RESULT) & "', "
                            strSql = strSql & "TSC_POSTUSCODE='" & .UserCode & "', "
                            strSql = strSql & "TSD_POSTDATE=SYSDATE  "
                            strSql = strSql & "       WHERE     BMC_SLNO = '" & .BMC_SLNO.Trim() & "' "
                            strSql = strSql & "       AND BMC_CNT = '" & .BMC_CNT.Trim() & "' "
                            strSql = strSql & "       AND PD_CODE = '" & .PD_CODE.Trim() & "' "
                            strSql = strSql & "       AND TSC_PDCODESUB = '" & .TSC_PDCODESUB.Trim() & "'  "
                            ' RTN_CANCOUNT must equal the cancelled count read at the start, so
                            ' only the status row for the current cancellation is posted. If rows
                            ' exist for the keys but none carries that count, zero rows are
                            ' affected and the exception below rolls back the whole batch.
                            strSql = strSql & "       AND RTN_CANCOUNT = " & Status

                            ObjOleDbCommand.CommandText = strSql
                            Dim nRowsAffected1 As Integer = ObjOleDbCommand.ExecuteNonQuery()
                            If nRowsAffected1 <= 0 Then
                                Throw New System.Exception("Info to LABRETESTSTATUS table does not updated")
                            End If
                        End If
                    End If

                    ' When the entry asks for its method to become the default, every method of
                    ' the sub code is first set to 'N', and then the rows with the chosen method
                    ' code are set to 'Y' with user and date. The two lookups only decide between
                    ' update and insert, because both update branches run the same statement. With
                    ' no active row for that code, a new active default row is inserted.
                    If .Defaultmethod = True And .TM_CODE.Trim.Length > 0 Then
                        Dim tblLabMethod As New DataTable
                        Dim tblLabMethod0 As New DataTable
                        tblLabMethod = GetLabMethod(" and  LABMETHOD.PD_CODE='" & .TSC_PDCODESUB.Trim & "' and TM_CODE='" & .TM_CODE.Trim & "' and TSC_DEFAULT='Y' and TSC_STATUS='Y' ")
                        tblLabMethod0 = GetLabMethod(" and  LABMETHOD.PD_CODE='" & .TSC_PDCODESUB.Trim & "' and TM_CODE='" & .TM_CODE.Trim & "'  and TSC_STATUS='Y' ")

                        strSql = "update  labmethod set TSC_DEFAULT='N' where PD_CODE='" & .TSC_PDCODESUB.Trim & "'"
                        ObjOleDbCommand.CommandText = strSql
                        ObjOleDbCommand.ExecuteNonQuery()

                        If tblLabMethod.Rows.Count > 0 Then
                            strSql = "  update  labmethod set TSC_DEFAULT='Y',TSC_DEFAULTUSCODE='" & .UserCode & "',TSD_DEFAULTDATE=sysdate where PD_CODE='" & .TSC_PDCODESUB.Trim & "' and TM_CODE='" & .TM_CODE.Trim & "' "
                        ElseIf tblLabMethod0.Rows.Count > 0 Then
                            strSql = "  update  labmethod set TSC_DEFAULT='Y',TSC_DEFAULTUSCODE='" & .UserCode & "',TSD_DEFAULTDATE=sysdate where PD_CODE='" & .TSC_PDCODESUB.Trim & "' and TM_CODE='" & .TM_CODE.Trim & "' "
                        Else
                            ' The method text is copied from existing rows with the same method
                            ' code. The subquery must yield a single distinct value; otherwise the
                            ' statement fails and the batch rolls back.
                            strSql = "  insert into  labmethod (TSC_DEFAULT,TSC_DEFAULTUSCODE,TSD_DEFAULTDATE,PD_CODE,TM_CODE,TSC_STATUS,TSC_METHOD) values('Y','" & .UserCode & "',sysdate,'" & .TSC_PDCODESUB.Trim & "','" & .TM_CODE.Trim & "','Y',(select distinct TSC_METHOD from labmethod where TM_CODE='" & .TM_CODE & "') )"
                        End If

                        ObjOleDbCommand.CommandText = strSql
                        ObjOleDbCommand.ExecuteNonQuery()
                    End If

                    'Proposed Interpretation For Single Proscription Saving  

                    If .ProIntrpretation = "Y" Then
                        ' The shared command may still carry parameters, so clearing before and
                        ' after binds the single '?' to this statement only. OleDb binds by
                        ' position, so the parameter name plays no part.
                        ObjOleDbCommand.Parameters.Clear()

                        ' An existing non-group interpretation for the four keys is updated;
                        ' otherwise one is inserted with tsc_group 'N'. The text is passed as a
                        ' parameter rather than spliced into the SQL.
                        If GetSavedInterPretationForEditing(.BMC_SLNO, .BMC_CNT, .PD_CODE, .TSC_PDCODESUB, "N"c, "N").Rows.Count > 0 Then

                            strSql = " UPDATE testresultinterpretation "
                            strSql = strSql & "   SET tsc_interepretation = ? "
                            strSql = strSql & " WHERE     bmc_slno = '" & .BMC_SLNO.Trim() & "' "
                            strSql = strSql & "       AND bmc_cnt = '" & .BMC_CNT.Trim() & "' "
                            strSql = strSql & "       AND pd_code = '" & .PD_CODE.Trim() & "' "
                            strSql = strSql & "       AND TSC_PDCODESUB = '" & .TSC_PDCODESUB.Trim() & "' "
                            strSql = strSql & "       AND NVL (tsc_group, 'N') = 'N' "
                            ObjOleDbCommand.CommandText = strSql
                        Else
                            strSql = " INSERT INTO testresultinterpretation (tsc_interepretation, "
                            strSql = strSql & "                                      bmc_slno, "
                            strSql = strSql & "                                      bmc_cnt, "
                            strSql = strSql & "                                      pd_code, "
                            strSql = strSql & "                                      TSC_PDCODESUB, "
                            strSql = strSql & "                                      tsc_group) "
                            strSql = strSql & "     VALUES (?, "
                            strSql = strSql & "             '" & .BMC_SLNO.Trim() & "', "
                            strSql = strSql & "             '" & .BMC_CNT.Trim() & "', "
                            strSql = strSql & "             '" & .PD_CODE.Trim() & "', "
                            strSql = strSql & "             '" & .TSC_PDCODESUB.Trim() & "', "
                            strSql = strSql & "             'N') "
                            ObjOleDbCommand.CommandText = strSql

                        End If

                        ' The one VarChar parameter fills the '?' in whichever statement was
                        ' chosen above.
                        Dim objSingleProInterpretation As New System.Data.OleDb.OleDbParameter("?", System.Data.OleDb.OleDbType.VarChar)
                        ' adding parameter value
                        objSingleProInterpretation.Value = .SProcedureInterpretation.Trim
                        ObjOleDbCommand.Parameters.Add(objSingleProInterpretation)
                        ObjOleDbCommand.ExecuteNonQuery()
                        ObjOleDbCommand.Parameters.Clear()

                    End If

                End With
            Next
            ' The group interpretation is saved once per call, from the first entry only, so
            ' entries of one group are expected to share bill, profile code and group text.
            If ResultEntryDTO.Count > 0 Then
                With ResultEntryDTO(0)

                    'Proposed Interpretation For Group Proscription Saving  
                    If .ProGroupIntrpretation = "Y" AndAlso .PD_CODE.Trim() <> .TSC_PDCODESUB.Trim() Then
                        ObjOleDbCommand.Parameters.Clear()

                        ' The lookup passes PD_CODE as the sub code and 'Y' as the group flag,
                        ' matching the key of the row written below.
                        If GetSavedInterPretationForEditing(.BMC_SLNO, .BMC_CNT, .PD_CODE, .PD_CODE, "Y"c, "N").Rows.Count > 0 Then

                            strSql = " UPDATE testresultinterpretation "
                            strSql = strSql & "   SET tsc_interepretation = ? "
                            strSql = strSql & " WHERE     bmc_slno = '" & .BMC_SLNO.Trim() & "' "
                            strSql = strSql & "       AND bmc_cnt = '" & .BMC_CNT.Trim() & "' "
                            strSql = strSql & "       AND pd_code = '" & .PD_CODE.Trim() & "' "
                            strSql = strSql & "       AND TSC_PDCODESUB = '" & .PD_CODE.Trim() & "' "
                            strSql = strSql & "       AND NVL (tsc_group, 'N') = 'Y' "
                            ObjOleDbCommand.CommandText = strSql
                        Else
                            strSql = " INSERT INTO testresultinterpretation (tsc_interepretation, "
                            strSql = strSql & "                                      bmc_slno, "
                            strSql = strSql & "                                      bmc_cnt, "
                            strSql = strSql & "                                      pd_code, "
                            strSql = strSql & "                                      TSC_PDCODESUB, "
                            strSql = strSql & "                                      tsc_group) "
                            strSql = strSql & "     VALUES (?, "
                            strSql = strSql & "             '" & .BMC_SLNO.Trim() & "', "
                            strSql = strSql & "             '" & .BMC_CNT.Trim() & "', "
                            strSql = strSql & "             '" & .PD_CODE.Trim() & "', "
                            strSql = strSql & "             '" & .PD_CODE.Trim() & "', "
                            strSql = strSql & "             'Y') "
                            ObjOleDbCommand.CommandText = strSql

                        End If

                        ' Bound by position in the same way as the per-test interpretation.
                        Dim objGroupProInterpretation As New System.Data.OleDb.OleDbParameter("?", System.Data.OleDb.OleDbType.VarChar)
                        ' adding parameter value
                        objGroupProInterpretation.Value = .SProcedureGroupInterpretation.Trim
                        ObjOleDbCommand.Parameters.Add(objGroupProInterpretation)
                        ObjOleDbCommand.ExecuteNonQuery()
                    End If
                End With
            End If

            ' Reaching this point means no entry was checked and no statement failed, so all
            ' entries, logs and interpretations commit together.
            writeTransaction.Commit()
            ObjOleDbConnection.Close()
            Return "T"


        Catch ex As Exception
            ' The rollback undoes every entry of the call. Building the log message reads
            ' HttpContext.Current, so this path expects to run inside a web request.
            writeTransaction.Rollback()
            AppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "F"
        Finally
            ' Runs on every exit, the early "C-" return included, so the command and connection
            ' are released even after the explicit Close calls.
            ObjOleDbCommand.Dispose()
            ObjOleDbConnection.Dispose()
        End Try

    End Function

End Class
