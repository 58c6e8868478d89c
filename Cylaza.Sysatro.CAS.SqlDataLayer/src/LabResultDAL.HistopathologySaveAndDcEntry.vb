' Saves histopathology reports and reads differential-count results for the lab result data layer.
' The save method runs in a single OleDb transaction. It writes the HISTOPATHOLOGY row, then the
' footer interpretation, then an APPLOG entry, and finally the TESTRESULT flags, and it reports
' the outcome through the DTO's ReturnStatus rather than by throwing. Every statement uses
' positional "?" placeholders, so each value must be bound in the same order its placeholder
' appears in the SQL text. AddBoundValue is the shared helper for most of that binding, and the
' read method returns DCRESULT rows as a DataTable.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Partial Public Class LabResultDAL

    ''' <summary>
    ''' OleDb matches parameters by position, not by name, so the "?" name is ignored and only the
    ''' call order counts. A Nothing value is turned into DBNull so the provider sends it as SQL
    ''' NULL.
    ''' </summary>
    Private Shared Sub AddBoundValue(ByVal command As OleDb.OleDbCommand, ByVal value As Object)
        command.Parameters.AddWithValue("?", If(value, DBNull.Value))
    End Sub

    ''' <summary>
    ''' Inserts a new report or updates an existing one, then writes the footer interpretation, the
    ''' audit log and the result flags. All of it runs on one connection and one transaction, so any
    ''' later failure also undoes the report row. ReturnStatus comes back as "T" when committed, "C"
    ''' when the result was already checked and everything was rolled back, and "F" when an
    ''' exception was caught and rolled back.
    ''' </summary>
    Public Function SaveHistopathologyResult1(ByVal HistoDTo As Core.HistopathologyDTO) As Core.HistopathologyDTO
        Dim appsetting As New AppSettings
        Dim myConnection As New OleDb.OleDbConnection
        Dim mycommand As New OleDb.OleDbCommand
        Dim sql As String = ""
        Dim myTransaction As OleDb.OleDbTransaction
        myConnection.ConnectionString = appsetting.GetConnectionString()
        myConnection.Open()
        mycommand.Connection = myConnection
        ' The transaction starts before key generation, so every statement below, including the
        ' key lookup, belongs to the same unit that Commit or Rollback finishes.
        myTransaction = myConnection.BeginTransaction()
        mycommand.Transaction = myTransaction
        Try
            Dim hParam As OleDbParameter
            Dim cancelParam As OleDbParameter
            Dim HprovisionActiveParam As OleDbParameter
            Dim ListActiveParam As OleDbParameter
            Dim ccActiveParam As OleDbParameter
            Dim DoctorSign As OleDbParameter
            Dim hospital As OleDbParameter
            Dim Additional As OleDbParameter
            Dim comment As OleDbParameter
            Dim commentdetls As OleDbParameter
            Dim RowsAffected As Integer = 0
            Dim sitetaken As OleDbParameter
            Dim updateFlag As Boolean
            With HistoDTo
                updateFlag = False

                ' A non-blank HPC_SLNO means the report already exists and the branch builds an
                ' UPDATE; a blank one means a new key must be generated and an INSERT built. A
                ' Nothing HPC_SLNO throws here, inside the Try, and so ends as status "F".
                If .HPC_SLNO.Trim.Length > 0 Then
                    updateFlag = True

                    sql = "                      UPDATE HISTOPATHOLOGY"
                    sql &= "     SET   "
                    sql &= "            LAB_NO =?,"
                    ' Each date is written into the SQL as a dd/MM/yyyy literal and parsed back
                    ' with to_date, so the time of day is lost: an afternoon collection time is
                    ' stored as midnight of that day. InvariantCulture keeps the "/" separators
                    ' whatever the server culture is.
                    sql &= "            HPD_COLLECT=to_date('" & .HPD_COLLECT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    sql &= "            HPD_RECVD=to_date('" & .HPD_RECVD.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    sql &= "            HPD_REPORTON=to_date('" & .HPD_REPORTON.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    sql &= "            HPC_HISTORY=?,"
                    sql &= "            HPC_CLINICAL=?,"
                    sql &= "            HPC_SPECIMEN=?,"
                    sql &= "            HPC_MACROSCOPIC=?,"
                    sql &= "            HPC_MICROSCOPIC=?,"
                    sql &= "            HPC_DIAGNOSIS=?,"
                    sql &= "            DONE_BY=?,"
                    ' HPD_DATE comes from the database server's clock, not from the DTO.
                    sql &= "            HPD_DATE=sysdate,"
                    sql &= "            US_CODE=?,"
                    sql &= "            OU_CODE=?,"
                    sql &= "            HPC_CANCEL=?,"
                    sql &= "            HPC_DOCTOR=?,"
                    sql &= "            HDC_HOSP=?,"
                    sql &= "            HDC_ADDITIONAL=?,"
                    sql &= "            HDC_COMMENT=?,"
                    sql &= "            HDC_COMMENTDETL=?,"
                    sql &= "            HPC_SITETAKEN=?,"
                    sql &= "            HPC_HISCHECK=?,"
                    sql &= "            HPC_CLICHECK=?,"
                    sql &= "            HPC_SPECHECK=?,"
                    sql &= "            HPC_MACCHECK=?,"
                    sql &= "            HPC_MICCHECK=?,"
                    sql &= "            HPC_DIACHECK=?,"
                    sql &= "            HPC_SITCHECK=?,"
                    sql &= "            HPC_COMCHECK=?,"
                    sql &= "            HPC_CLINICALYCORELATED=?"
                    ' The UPDATE has 27 placeholders, ending with the HPC_SLNO key in the WHERE
                    ' clause; the binding sequence below must supply exactly that many, in this
                    ' order.
                    sql &= "   WHERE HPC_SLNO = ?"
                Else
                    updateFlag = False
                    ' The current four-digit year is taken from the web server clock and placed in
                    ' the SQL as a literal, while the hospital code is bound. The database
                    ' function then returns the new report number.
                    Dim strDateSQL As String = " select GEN_HISTOPATHOLOGY_SLNO(" + (DateTime.Now.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture)) + ",?) from dual "
                    mycommand.CommandText = strDateSQL
                    mycommand.Parameters.Clear()
                    AddBoundValue(mycommand, ( .MultiHospitalCode).Trim)
                    ' The scalar result is written back into the DTO, so the caller gets the
                    ' generated key and the INSERT below binds it.
                    .HPC_SLNO = mycommand.ExecuteScalar
                    mycommand.Parameters.Clear()

                    ' If the generator returns a blank key, the throw lands in the Catch, which
                    ' rolls back and returns "F".
                    If .HPC_SLNO.Trim.Length > 0 Then
                        sql = ""
                        ' The INSERT has 31 placeholders. Compared with the UPDATE it also sets
                        ' HPC_SLNO, BMC_SLNO, PD_CODE, BMC_CNT and HPC_MHCODE, which an update
                        ' never changes.
                        sql = "               INSERT INTO       HISTOPATHOLOGY (LAB_NO ,HPD_COLLECT,"
                        sql &= "                           HPD_RECVD,"
                        sql &= "                           HPD_REPORTON,"
                        sql &= "                           HPC_HISTORY,"
                        sql &= "                           HPC_CLINICAL,"
                        sql &= "                           HPC_SPECIMEN,"
                        sql &= "                           HPC_MACROSCOPIC,"
                        sql &= "                           HPC_MICROSCOPIC,"
                        sql &= "                           HPC_DIAGNOSIS,"
                        sql &= "                           DONE_BY,"
                        sql &= "                           HPC_SLNO,"
                        sql &= "                           HPD_DATE,"
                        sql &= "                           US_CODE,"
                        sql &= "                           OU_CODE,"
                        sql &= "                           BMC_SLNO,"
                        sql &= "                           PD_CODE,"
                        sql &= "                           HPC_CANCEL,"
                        sql &= "                           HPC_DOCTOR,"
                        sql &= "                           HDC_HOSP,"
                        sql &= "                           HDC_ADDITIONAL,"
                        sql &= "                           HDC_COMMENT,"
                        sql &= "                           HDC_COMMENTDETL,"
                        sql &= "                           HPC_SITETAKEN,"
                        sql &= "                           BMC_CNT,"
                        sql &= "                      HPC_HISCHECK,"
                        sql &= "                      HPC_CLICHECK,"
                        sql &= "                      HPC_SPECHECK,"
                        sql &= "                      HPC_MACCHECK,"
                        sql &= "                      HPC_MICCHECK,"
                        sql &= "                      HPC_DIACHECK,"
                        sql &= "                      HPC_SITCHECK,"
                        sql &= "                      HPC_COMCHECK,"
                        sql &= "                      HPC_CLINICALYCORELATED,"
                        sql &= "                      HPC_MHCODE)"
                        sql &= " VALUES ("
                        sql &= " ?,"
                        sql &= " to_date('" & .HPD_COLLECT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sql &= " to_date('" & .HPD_RECVD.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sql &= "  to_date('" & .HPD_REPORTON.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " sysdate,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?,"
                        sql &= " ?)"
                    Else
                        Throw New Exception("Error on Generating HPC_SLNO Primary Key")
                    End If
                End If

                ' One binding sequence serves both statements. The updateFlag branches below add
                ' the insert-only values at the exact positions their columns hold in the INSERT
                ' list.
                mycommand.CommandText = sql
                ' The free-text fields are bound as LongVarChar. The parameter variable names do
                ' not match their columns; what counts is that each Add call follows its column's
                ' position.
                Dim hospnoParam As New OleDbParameter("", OleDbType.LongVarChar)
                hospnoParam.Value = .LAB_NO.Trim
                mycommand.Parameters.Add(hospnoParam)
                hParam = New OleDbParameter("", OleDbType.LongVarChar)
                hParam.Value = .HPC_HISTORY
                mycommand.Parameters.Add(hParam)
                ListActiveParam = New OleDbParameter("", OleDbType.LongVarChar)
                ListActiveParam.Value = .HPC_CLINICAL
                mycommand.Parameters.Add(ListActiveParam)
                ' This parameter, despite its name, carries HPC_SPECIMEN; the site value is bound
                ' later through sitetakenParam.
                sitetaken = New OleDbParameter("", OleDbType.LongVarChar)
                sitetaken.Value = .HPC_SPECIMEN.Trim
                mycommand.Parameters.Add(sitetaken)
                HprovisionActiveParam = New OleDbParameter("", OleDbType.LongVarChar)
                HprovisionActiveParam.Value = .HPC_MACROSCOPIC
                mycommand.Parameters.Add(HprovisionActiveParam)
                ccActiveParam = New OleDbParameter("", OleDbType.LongVarChar)
                ccActiveParam.Value = .HPC_MICROSCOPIC
                mycommand.Parameters.Add(ccActiveParam)
                cancelParam = New OleDbParameter("", OleDbType.LongVarChar)
                cancelParam.Value = .HPC_DIAGNOSIS
                mycommand.Parameters.Add(cancelParam)
                ' EntryDone fills the DONE_BY column, which comes right after HPC_DIAGNOSIS in
                ' both statements.
                Dim checkflgParam As New OleDbParameter("", OleDbType.LongVarChar)
                checkflgParam.Value = .EntryDone.Trim
                mycommand.Parameters.Add(checkflgParam)
                ' For an update the next three placeholders are US_CODE, OU_CODE and HPC_CANCEL.
                ' For an insert, HPC_SLNO comes first, then US_CODE, OU_CODE, the bill number into
                ' BMC_SLNO, PdCode into PD_CODE, and then HPC_CANCEL.
                If updateFlag Then
                    AddBoundValue(mycommand, .UserCode.Trim)
                    AddBoundValue(mycommand, .OuCode.Trim)
                    AddBoundValue(mycommand, .HPC_CANCEL)
                Else
                    AddBoundValue(mycommand, .HPC_SLNO.Trim)
                    AddBoundValue(mycommand, .UserCode.Trim)
                    AddBoundValue(mycommand, .OuCode.Trim)
                    AddBoundValue(mycommand, .BillNo.Trim)
                    AddBoundValue(mycommand, .PdCode.Trim)
                    AddBoundValue(mycommand, .HPC_CANCEL)
                End If
                DoctorSign = New OleDbParameter("", OleDbType.LongVarChar)
                DoctorSign.Value = .HPC_DOCTOR.Trim
                mycommand.Parameters.Add(DoctorSign)
                hospital = New OleDbParameter("", OleDbType.LongVarChar)
                hospital.Value = .HDC_HOSP.Trim
                mycommand.Parameters.Add(hospital)
                Additional = New OleDbParameter("", OleDbType.LongVarChar)
                Additional.Value = .HDC_ADDITIONAL.Trim
                mycommand.Parameters.Add(Additional)
                comment = New OleDbParameter("", OleDbType.LongVarChar)
                comment.Value = .HDC_COMMENT.Trim
                mycommand.Parameters.Add(comment)
                commentdetls = New OleDbParameter("", OleDbType.LongVarChar)
                commentdetls.Value = .HDC_COMMENTDETL
                mycommand.Parameters.Add(commentdetls)
                Dim sitetakenParam As New OleDbParameter("", OleDbType.LongVarChar)
                sitetakenParam.Value = .HPC_SITETAKEN.Trim
                mycommand.Parameters.Add(sitetakenParam)
                ' BMC_CNT exists only in the INSERT, where it sits between HPC_SITETAKEN and the
                ' nine check flags.
                If Not updateFlag Then
                    AddBoundValue(mycommand, .BmcCnt.Trim)
                End If
                AddBoundValue(mycommand, .HPC_HISCHECK)
                AddBoundValue(mycommand, .HPC_CLICHECK)
                AddBoundValue(mycommand, .HPC_SPECHECK)
                AddBoundValue(mycommand, .HPC_MACCHECK)
                AddBoundValue(mycommand, .HPC_MICCHECK)
                AddBoundValue(mycommand, .HPC_DIACHECK)
                AddBoundValue(mycommand, .HPC_SITCHECK)
                AddBoundValue(mycommand, .HPC_COMCHECK)
                AddBoundValue(mycommand, .HPC_CLINICALYCORELATED)
                ' The last placeholder is the WHERE key for an update and HPC_MHCODE for an
                ' insert.
                If updateFlag Then
                    AddBoundValue(mycommand, .HPC_SLNO.Trim)
                Else
                    AddBoundValue(mycommand, .MultiHospitalCode.Trim)
                End If
                ' This count gates the audit, checked-state and TESTRESULT steps below. An update
                ' that matched no row gives 0, so those steps are skipped, but the interpretation
                ' is still written and the method still commits and returns "T".
                RowsAffected = mycommand.ExecuteNonQuery
                mycommand.Parameters.Clear()

                ' PdCode is passed as both the code and the sub-code, matching the interpretation
                ' row keyed with TSC_PDCODESUB = PdCode and group 'N'. If that row exists it is
                ' overwritten, even with a blank footer note. If it doesn't exist, a row is
                ' inserted only when the note is non-empty.
                If GetSavedInterPretationForEditing(.BillNo, .BmcCnt, .PdCode, .PdCode, "N"c, "N").Rows.Count > 0 Then
                    sql = " UPDATE testresultinterpretation "
                    sql &= "   SET  TSC_TEMPLATETYPE='F',tsc_interepretation = ? "
                    sql &= " WHERE     bmc_slno = ? "
                    sql &= "       AND bmc_cnt = ? "
                    sql &= "       AND pd_code = ? "
                    sql &= "       AND TSC_PDCODESUB = ? "
                    sql &= "       AND NVL (tsc_group, 'N') = 'N' "
                    mycommand.CommandText = sql
                    mycommand.Parameters.Clear()
                    ' The footer note is bound as VarChar, unlike the report text fields above.
                    ' The four key values follow in WHERE-clause order.
                    Dim param As New OleDbParameter("?", OleDbType.VarChar)
                    param.Value = .FooterNote.Trim()
                    mycommand.Parameters.Add(param)
                    AddBoundValue(mycommand, .BillNo.Trim)
                    AddBoundValue(mycommand, .BmcCnt.Trim)
                    AddBoundValue(mycommand, .PdCode.Trim)
                    AddBoundValue(mycommand, .PdCode.Trim)
                    mycommand.ExecuteNonQuery()
                Else
                    If .FooterNote <> "" Then
                        sql = " INSERT INTO testresultinterpretation (tsc_interepretation, "
                        sql &= "                                      bmc_slno, "
                        sql &= "                                      bmc_cnt, "
                        sql &= "                                      pd_code, "
                        sql &= "                                      TSC_PDCODESUB, "
                        sql &= "                                      tsc_group,TSC_TEMPLATETYPE) "
                        sql &= "     VALUES (?, "
                        sql &= "             ?, "
                        sql &= "             ?, "
                        sql &= "             ?, "
                        sql &= "             ?, "
                        sql &= "             'N','F') "

                        mycommand.CommandText = sql
                        mycommand.Parameters.Clear()
                        Dim param As New OleDbParameter("?", OleDbType.VarChar)
                        param.Value = .FooterNote.Trim
                        mycommand.Parameters.Add(param)
                        AddBoundValue(mycommand, .BillNo.Trim)
                        AddBoundValue(mycommand, .BmcCnt.Trim)
                        AddBoundValue(mycommand, .PdCode.Trim)
                        AddBoundValue(mycommand, .PdCode.Trim)
                        mycommand.ExecuteNonQuery()
                    End If
                End If

                ' The audit entry and the later steps run only when the report statement changed
                ' at least one row.
                If RowsAffected > 0 Then
                    ' Environment.UserName is the operating-system account running the server
                    ' process. The application user goes separately into US_CODE.
                    Dim userName As String = System.Environment.UserName
                    sql = "  INSERT INTO APPLOG (APC_MODULE, "
                    sql &= "                    APD_DATE, "
                    sql &= "                    APC_DOCNO, "
                    sql &= "                    APD_DOCDATE, "
                    sql &= "                    APC_TYPE, "
                    sql &= "                    APC_BEFORE, "
                    sql &= "                    APC_ACTION, "
                    sql &= "                    APC_AFTER, "
                    sql &= "                    PT_NO, "
                    sql &= "                    US_CODE, "
                    sql &= "                    APC_REASON, "
                    sql &= "                    APC_MHCODE, "
                    sql &= "                    apc_machine, "
                    sql &= "                    apc_osuser, "
                    sql &= "                    apc_modulefrom) "
                    sql &= "     VALUES ( "
                    sql &= "               'LR', "
                    sql &= "               sysdate, "
                    sql &= "               ?, "
                    sql &= "              to_date('" & .BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    sql &= "               'HISTOPATHOLOGY REPORT', "
                    sql &= "               ?, "
                    sql &= "               'M', "
                    ' The APC_AFTER text is chosen from updateFlag: "Edited" for an existing
                    ' report and "Insert" for a new one.
                    sql &= "               '" & IIf(updateFlag = True, "Edited", "Insert") & "', "
                    sql &= "               ?, "
                    sql &= "               ?, "
                    sql &= "               '  ', "
                    sql &= "               ?, "
                    sql &= "               ?, "
                    sql &= "               ?, "
                    ' The module-source text is built in SQL by Oracle's || concatenation of two
                    ' literals.
                    sql &= "               'labresult.web' || 'Ver. 15.')  "
                    mycommand.CommandText = sql
                    mycommand.Parameters.Clear()
                    ' These seven values fill the placeholders in column order: doc number,
                    ' before-text, patient number, user code, hospital code, machine name and OS
                    ' user.
                    AddBoundValue(mycommand, .BilSlNo)
                    AddBoundValue(mycommand, "Histopathology Report of Patient # " & .Pt_NO & " Bill # " & .BilSlNo & " Sample No: ")
                    AddBoundValue(mycommand, .Pt_NO)
                    AddBoundValue(mycommand, .UserCode.Trim())
                    AddBoundValue(mycommand, .MultiHospitalCode.Trim)
                    AddBoundValue(mycommand, System.Net.Dns.GetHostName())
                    AddBoundValue(mycommand, userName)
                    ' RowsAffected is reused and now holds the APPLOG insert count, which is what
                    ' gates the TESTRESULT update further down.
                    RowsAffected = mycommand.ExecuteNonQuery
                    mycommand.Parameters.Clear()

                    Dim dt As New DataTable
                    ' Reads the result's checked flag, with NVL turning NULL into 'N', together
                    ' with the test description. It looks up the test by sub-code, bill, count,
                    ' outlet and hospital.
                    sql = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
                    sql &= "  initcap(Prodescription.Pdc_Desc) Pdc_Desc"
                    sql &= "  FROM testresult, "
                    sql &= "    Prodescription "
                    sql &= "  WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"
                    sql &= "    AND   testresult.bmc_slno = ?"
                    sql &= "       AND testresult.TSC_PDCODESUB = ?"
                    sql &= "      AND testresult.bmc_cnt = ?"
                    sql &= "     AND testresult.LABOUTLET = ?"
                    sql &= "     AND testresult.TSC_MHCODE = ?"
                    mycommand.CommandText = sql
                    AddBoundValue(mycommand, .BillNo.Trim)
                    AddBoundValue(mycommand, .PdSubCode.Trim)
                    AddBoundValue(mycommand, .BmcCnt.Trim)
                    AddBoundValue(mycommand, .OuCode.Trim)
                    AddBoundValue(mycommand, .MultiHospitalCode.Trim)
                    Using dr As OleDbDataReader = mycommand.ExecuteReader()
                        dt.Load(dr)
                    End Using
                    ' Only the first row is examined. If the query matched nothing, Rows(0) throws
                    ' and the Catch rolls back every statement and returns "F".
                    mycommand.Parameters.Clear()

                    'Check Whether Result is already in Checked Mode
                    If (dt.Rows(0)("tsc_checked") = "Y") Then
                        ' An already checked result may not be overwritten. The report, the
                        ' interpretation and the log insert are all rolled back, and the caller
                        ' gets status "C" with the test description as the remark. The Finally
                        ' block still runs after this return.
                        .ReturnStatus = "C"
                        .ReturnRemark = dt.Rows(0)("Pdc_Desc")
                        myTransaction.Rollback()
                        myConnection.Dispose()
                        Return HistoDTo
                    End If

                    ' Runs only when the log row was inserted.
                    If RowsAffected > 0 Then
                        sql = ""
                        ' TSC_CHECKED is set from ProvisionalResult and TSC_RESULTHIDE from
                        ' HideResult. TSC_PDCODESUB is matched against PdCode here, and the seven
                        ' values are bound in SET-then-WHERE order.
                        sql &= "UPDATE TESTRESULT SET TSC_CHECKED=?,LT_CODE=?,TSC_RESULTHIDE=?,TSC_ENTERED=?,TSD_ENTDATE=SYSDATE "
                        sql &= " WHERE BMC_SLNO=? AND BMC_CNT=? AND TSC_PDCODESUB=?"
                        mycommand.CommandText = sql
                        mycommand.Parameters.Clear()
                        AddBoundValue(mycommand, .ProvisionalResult)
                        AddBoundValue(mycommand, .LT_CODE.Trim)
                        AddBoundValue(mycommand, .HideResult)
                        AddBoundValue(mycommand, .TSC_ENTERED)
                        AddBoundValue(mycommand, .BillNo)
                        AddBoundValue(mycommand, .BmcCnt)
                        AddBoundValue(mycommand, .PdCode)
                        mycommand.ExecuteNonQuery()
                    End If
                End If
            End With

            'Commiting Values
            myTransaction.Commit()
            ' Commit has already made the report, interpretation, log and flag changes permanent
            ' at this point. Status "T" is returned even when the report statement changed no
            ' rows.
            myConnection.Close()
            HistoDTo.ReturnStatus = "T"
            Return HistoDTo
        Catch dbEx As Exception
            ' The log line records the class and method names, the exception message and the raw
            ' URL of the current web request.
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
            dbEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, dbEx, "", "")
            ' Rollback discards every statement in the transaction. The exception is not rethrown,
            ' so callers must check for ReturnStatus "F".
            myTransaction.Rollback()
            HistoDTo.ReturnStatus = "F"
            Return HistoDTo
        Finally
            ' Runs after every return path, including the early "C" return, which has already
            ' disposed the connection once.
            mycommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the DCRESULT rows for one bill, product code and count as a DataTable. The table is
    ''' empty when nothing matches, and the method returns Nothing when an exception is caught.
    ''' </summary>
    Public Function GetDCResultEntryDetails(ByVal bmcSlno As String, ByVal Pdcode As String, ByVal bmcCnt As String) As DataTable
        Dim appsetting As New AppSettings
        Dim myConnection As New OleDb.OleDbConnection
        Dim mycommand As New OleDb.OleDbCommand
        Dim ResultTable As New DataTable
        Dim sql As String = ""
        Dim userName As String = ""
        Try
            myConnection.ConnectionString = appsetting.GetConnectionString()
            myConnection.Open()
            ' Stores the value from GetClinicalUser in the class-level sClinicalUser before
            ' querying; this query itself does not use it.
            sClinicalUser = appsetting.GetClinicalUser()
            mycommand.Connection = myConnection
            sql = " SELECT DCC_NEUTRO, "
            sql &= "       DCC_LYMPH, "
            sql &= "       DCC_EOSIN, "
            sql &= "       DCC_MONO, "
            sql &= "       DCC_BASO, "
            sql &= "       DCC_BLAST, "
            sql &= "       DCC_PMYELO, "
            sql &= "       DCC_MYELO, "
            sql &= "       DCC_MMYELO, "
            sql &= "       DCC_STAB, "
            sql &= "       DCC_OTHERS, "
            sql &= "       RPC_DONE, "
            sql &= "       DCC_SLNO, "
            sql &= "       OU_CODE, "
            sql &= "       DCD_DATE, "
            sql &= "       BMC_SLNO, "
            sql &= "       US_CODE, "
            sql &= "       PD_CODE, "
            sql &= "       BMC_CNT, "
            ' The constant 'D' column labels every returned row's report type, so callers handling
            ' mixed result tables can tell these rows apart.
            sql &= "       'D' PDC_REPTYPE "
            sql &= "  FROM DCRESULT "
            sql &= " WHERE     (DCRESULT.BMC_SLNO = ?) "
            sql &= "       AND (DCRESULT.PD_CODE = ?) "
            sql &= "       AND (DCRESULT.BMC_CNT = ?) "
            mycommand.CommandText = sql
            ' Bound in WHERE-clause order: bill number, product code, then count.
            AddBoundValue(mycommand, bmcSlno)
            AddBoundValue(mycommand, Pdcode)
            AddBoundValue(mycommand, bmcCnt)
            Using dr As OleDbDataReader = mycommand.ExecuteReader()
                ResultTable.Load(dr)
            End Using
            myConnection.Close()
            Return ResultTable
        Catch dbEx As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
            dbEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, dbEx, "", "")
            ' Callers must tell Nothing (the query failed) apart from an empty table (no matching
            ' rows).
            Return Nothing
        Finally
            mycommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

End Class
