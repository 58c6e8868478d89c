' Saves and reads stool and blood-group lab results against an Oracle database through OleDb,
' binding every value as a positional "?" parameter via AddSqlTextParameter. Each save method
' opens its own connection, starts one transaction, writes the result table (STOOLR or
' PATIENTGROUP), then reads TESTRESULT to see whether the test is already checked. If it is,
' everything is rolled back and the DTO comes back with ReturnStatus "C". Otherwise TESTRESULT is
' updated and committed with status "T"; any exception rolls back, is logged through
' AppSettings.SaveTextToFile and gives status "F". One command object is reused for every
' statement, so parameters are cleared before each new statement.
Imports System.Data.Oledb
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Globalization
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Builds one unnamed VarChar parameter and appends it to the command; OleDb matches these to
    ''' the "?" markers strictly by position, so the order of calls must follow the order of markers
    ''' in the SQL text. Nothing becomes DBNull, so the column receives NULL; any other value is
    ''' converted with CStr before binding.
    ''' </summary>
    Private Shared Sub AddSqlTextParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        Dim prm As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
        If value Is Nothing Then
            prm.Value = DBNull.Value
        Else
            prm.Value = CStr(value)
        End If
        cmd.Parameters.Add(prm)
    End Sub

#Region " Stool "

    ''' <summary>
    ''' Writes a stool result and flags the matching TESTRESULT row in one transaction. The flow is:
    ''' optional insert or update of STOOLR, then a checked-status lookup, then the TESTRESULT
    ''' update, and finally a commit. The DTO itself is returned with ReturnStatus set to "T", "C"
    ''' or "F", and in Save mode with Slno filled in.
    ''' </summary>
    Public Function SaveStoolResultEntry(ByVal StoolResultEntry As StoolResultEntryDto)

        Dim oAppSettings As New AppSettings
        Dim connSTR As OleDb.OleDbConnection
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        connSTR = New OleDb.OleDbConnection
        Dim sSql As String = ""

        ' The connection is opened and the transaction begun before the Try, so a failure here
        ' reaches the caller as an exception instead of producing status "F".
        connSTR.ConnectionString = oAppSettings.GetConnectionString()
        connSTR.Open()

        cmdToExecute.Connection = connSTR
        Dim trnStudentEdit As OleDb.OleDbTransaction
        ' All statements below share this transaction, so the STOOLR write and the TESTRESULT
        ' update either both persist or are both undone.
        trnStudentEdit = connSTR.BeginTransaction()
        cmdToExecute.Transaction = trnStudentEdit
        Try
            With StoolResultEntry

                ' Any Mode other than "Save" or "Edit" skips the STOOLR write entirely but still
                ' runs the status check and the TESTRESULT update.
                If .Mode = "Save" Then
                    ' The current year is spliced into the SQL as a numeric literal, and only the
                    ' hospital code is bound; the function's scalar result is the new serial
                    ' number.
                    sSql = " SELECT GEN_SRCSLNO(" & DateTime.Now.Year & ",?)" & _
                            " FROM DUAL"
                    cmdToExecute.Parameters.Clear()
                    cmdToExecute.CommandText = sSql
                    AddSqlTextParameter(cmdToExecute, .MultiHospitalCode)
                    Dim Slno As Object
                    Slno = cmdToExecute.ExecuteScalar()
                    ' The generated number is written back into the DTO, so it is bound as
                    ' SRC_SLNO just below and is also returned to the caller.
                    .Slno = CStr(Slno)
                    sSql = " INSERT INTO STOOLR (SRC_PUS, "
                    sSql &= "                    SRC_RBC, "
                    sSql &= "                    SRC_OVA, "
                    sSql &= "                    SRC_CYST, "
                    sSql &= "                    SRC_TRUPO, "
                    sSql &= "                    SRC_OTHERS, "
                    sSql &= "                    SRC_OCCULT, "
                    sSql &= "                    REMARKS, "
                    sSql &= "                    SRD_DONE, "
                    sSql &= "                    SRC_SLNO, "
                    sSql &= "                    OU_CODE, "
                    sSql &= "                    SRD_DATE, "
                    sSql &= "                    BMC_SLNO, "
                    sSql &= "                    US_CODE, "
                    sSql &= "                    PD_CODE, "
                    sSql &= "                    BMC_CNT,SRC_MHCODE) "
                    sSql &= "     VALUES (?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    ' SRD_DATE takes the database clock, so it has no marker: 17 columns but 16
                    ' markers and 16 bindings, and the bindings after OuCode shift up by one
                    ' position relative to the column list.
                    sSql &= "              SYSDATE, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?,?) "
                    ' The reused command still holds the serial-number parameter, so it must be
                    ' cleared or the positional bindings would be off by one.
                    cmdToExecute.Parameters.Clear()
                    cmdToExecute.CommandText = sSql
                    AddSqlTextParameter(cmdToExecute, .PUSReading)
                    AddSqlTextParameter(cmdToExecute, .RBCReading)
                    AddSqlTextParameter(cmdToExecute, .OVAReading)
                    AddSqlTextParameter(cmdToExecute, .CystReading)
                    AddSqlTextParameter(cmdToExecute, .TRUPOReading)
                    AddSqlTextParameter(cmdToExecute, .OthersReading)
                    AddSqlTextParameter(cmdToExecute, .OccultBloodReading)
                    ' Remarks is bound directly instead of through AddSqlTextParameter, so it is
                    ' not passed through CStr; Nothing is still sent as DBNull.
                    Dim prmRemarks As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                    If .Remarks Is Nothing Then prmRemarks.Value = DBNull.Value Else prmRemarks.Value = .Remarks
                    cmdToExecute.Parameters.Add(prmRemarks)
                    AddSqlTextParameter(cmdToExecute, .EntryDone)
                    AddSqlTextParameter(cmdToExecute, .Slno)
                    AddSqlTextParameter(cmdToExecute, .OuCode)
                    AddSqlTextParameter(cmdToExecute, .BillNo)
                    AddSqlTextParameter(cmdToExecute, .UserCode)
                    AddSqlTextParameter(cmdToExecute, .PdCode)
                    AddSqlTextParameter(cmdToExecute, .BmcCnt)
                    AddSqlTextParameter(cmdToExecute, .MultiHospitalCode)
                    Dim count As Integer = cmdToExecute.ExecuteNonQuery()
                    If count > 0 Then
                    End If
                ' Edit rewrites the readings, remarks, bill, test code and count for the row keyed
                ' by the DTO's Slno; SRD_DONE, OU_CODE, US_CODE and SRC_MHCODE are left as stored.
                ' The SQL has 12 markers, matched by the 12 bindings below.
                ElseIf .Mode = "Edit" Then
                    sSql = " UPDATE STOOLR "
                    sSql &= "   SET SRC_PUS = ?, "
                    sSql &= "       SRC_RBC = ?, "
                    sSql &= "       SRC_OVA = ?, "
                    sSql &= "       SRC_CYST = ?, "
                    sSql &= "       SRC_TRUPO = ?, "
                    sSql &= "       SRC_OTHERS = ?, "
                    sSql &= "       SRC_OCCULT = ?, "
                    sSql &= "       REMARKS = ?, "
                    sSql &= "       SRD_DATE = SYSDATE, "
                    sSql &= "       BMC_SLNO = ?, "
                    sSql &= "       PD_CODE = ?, "
                    sSql &= "       BMC_CNT = ? "
                    sSql &= " WHERE SRC_SLNO = ? "

                    cmdToExecute.Parameters.Clear()
                    cmdToExecute.CommandText = sSql
                    AddSqlTextParameter(cmdToExecute, .PUSReading)
                    AddSqlTextParameter(cmdToExecute, .RBCReading)
                    AddSqlTextParameter(cmdToExecute, .OVAReading)
                    AddSqlTextParameter(cmdToExecute, .CystReading)
                    AddSqlTextParameter(cmdToExecute, .TRUPOReading)
                    AddSqlTextParameter(cmdToExecute, .OthersReading)
                    AddSqlTextParameter(cmdToExecute, .OccultBloodReading)
                    Dim prmRemarks As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                    If .Remarks Is Nothing Then prmRemarks.Value = DBNull.Value Else prmRemarks.Value = .Remarks
                    cmdToExecute.Parameters.Add(prmRemarks)
                    AddSqlTextParameter(cmdToExecute, .BillNo)
                    AddSqlTextParameter(cmdToExecute, .PdCode)
                    AddSqlTextParameter(cmdToExecute, .BmcCnt)
                    AddSqlTextParameter(cmdToExecute, .Slno)
                    Dim count As Integer = cmdToExecute.ExecuteNonQuery()
                End If

                Dim DtCheckStatus As New DataTable

                ' The status lookup runs inside the open transaction, so it sees the STOOLR write
                ' above. NVL maps a NULL check flag to 'N', and Prodescription supplies the
                ' display name of the sub-test. OuCode is matched against LABOUTLET.
                sSql = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
                sSql &= "  initcap(Prodescription.Pdc_Desc) Pdc_Desc"
                sSql &= "  FROM testresult, "
                sSql &= "    Prodescription "
                sSql &= "  WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"
                sSql &= "    AND   testresult.bmc_slno = ?"
                sSql &= "       AND testresult.TSC_PDCODESUB = ?"
                sSql &= "      AND testresult.bmc_cnt = ?"
                sSql &= "     AND testresult.LABOUTLET = ?"
                sSql &= "     AND testresult.TSC_MHCODE = ?"
                cmdToExecute.Parameters.Clear()
                cmdToExecute.CommandText = sSql
                ' These Trim calls act directly on the DTO fields, so a Nothing in any of them
                ' throws here; the catch then rolls back and returns "F".
                AddSqlTextParameter(cmdToExecute, .BillNo.Trim)
                AddSqlTextParameter(cmdToExecute, .PdSubCode.Trim())
                AddSqlTextParameter(cmdToExecute, .BmcCnt.Trim())
                AddSqlTextParameter(cmdToExecute, .OuCode.Trim())
                AddSqlTextParameter(cmdToExecute, .MultiHospitalCode.Trim())
                Using dr As OleDbDataReader = cmdToExecute.ExecuteReader()
                    DtCheckStatus.Load(dr)
                End Using

                ' Only the first row is inspected. If no row matches, Rows(0) throws and the
                ' method returns "F" through the catch. If the test is already checked, the STOOLR
                ' write is undone and the sub-test description is handed back in ReturnRemark.
                If DtCheckStatus.Rows(0)("tsc_checked") = "Y" Then
                    StoolResultEntry.ReturnStatus = "C"
                    StoolResultEntry.ReturnRemark = DtCheckStatus.Rows(0)("Pdc_Desc")
                    trnStudentEdit.Rollback()
                    ' The Finally block still runs after this Return and disposes the command and
                    ' the connection again.
                    connSTR.Dispose()
                    Return StoolResultEntry
                End If

                ' TESTRESULT is updated by BMC_SLNO, BMC_CNT, PD_CODE and TSC_PDCODESUB, a
                ' different key set from the lookup above, which uses LABOUTLET and TSC_MHCODE.
                ' UserCode fills both user columns, ProvisionalResult goes to TSC_CHECKED and
                ' EntryDone goes to LT_CODE. The statement has nine markers in this order.
                sSql = " UPDATE TESTRESULT "
                sSql &= "   SET TSC_PREPUSCODE = ?, "
                sSql &= "       TSC_ENTERED = 'Y', "
                sSql &= "       TSC_CHECKED = ?, "
                sSql &= "       TSD_ENTDATE = SYSDATE, "
                sSql &= "       TSC_PROVRESULT_USCODE = ?, "
                sSql &= "       TSD_PROVRESULT_DATE = SYSDATE, "
                sSql &= "       TSC_RESULTHIDE = ?, "
                sSql &= "       LT_CODE = ? "
                sSql &= " WHERE     BMC_SLNO = ? "
                sSql &= "       AND BMC_CNT = ? "
                sSql &= "       AND PD_CODE = ? "
                sSql &= "       AND TSC_PDCODESUB = ? "
                cmdToExecute.Parameters.Clear()
                cmdToExecute.CommandText = sSql
                AddSqlTextParameter(cmdToExecute, .UserCode)
                AddSqlTextParameter(cmdToExecute, .ProvisionalResult)
                AddSqlTextParameter(cmdToExecute, .UserCode)
                AddSqlTextParameter(cmdToExecute, .HideResult)
                AddSqlTextParameter(cmdToExecute, .EntryDone)
                AddSqlTextParameter(cmdToExecute, .BillNo)
                AddSqlTextParameter(cmdToExecute, .BmcCnt)
                AddSqlTextParameter(cmdToExecute, .PdCode)
                AddSqlTextParameter(cmdToExecute, .PdSubCode)
                cmdToExecute.ExecuteNonQuery()
            End With

            ' "T" is set only after a successful commit; the connection is closed here and
            ' disposed again in Finally.
            trnStudentEdit.Commit()
            connSTR.Close()
            StoolResultEntry.ReturnStatus = "T"
            Return StoolResultEntry
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request.RawUrl, so it assumes the call is
            ' running inside an HTTP request.
            trnStudentEdit.Rollback()
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            StoolResultEntry.ReturnStatus = "F"
            Return StoolResultEntry
        Finally
            ' Runs on every exit path, including the early "C" return, so both objects are
            ' released however the method ends.
            cmdToExecute.Dispose()
            connSTR.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the stored stool readings for one bill, test code and count. With no match it returns
    ''' an empty table, and on any error it returns Nothing, so callers must distinguish the two.
    ''' </summary>
    Public Function GetStoolResultEntryDetails(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable

        Dim oAppSettings As New AppSettings
        Dim connSTR As New OleDb.OleDbConnection
        Dim cmdToExecute As New OleDbCommand
        Dim DtStoolReport As New DataTable
        Dim sSql As String = ""
        Dim sStoolResQry As String = ""

        Try
            connSTR.ConnectionString = oAppSettings.GetConnectionString()
            connSTR.Open()
            ' As a side effect, every call stores the clinical-user setting in the instance field
            ' sClinicalUser.
            Me.sClinicalUser = oAppSettings.GetClinicalUser()

            cmdToExecute.Connection = connSTR

            sSql = " SELECT SRC_PUS, "
            sSql &= "       SRC_RBC, "
            sSql &= "       SRC_OVA, "
            sSql &= "       SRC_CYST, "
            sSql &= "       SRC_TRUPO, "
            sSql &= "       SRC_OTHERS, "
            sSql &= "       SRC_OCCULT, "
            sSql &= "       REMARKS, "
            sSql &= "       SRD_DONE, "
            sSql &= "       SRC_SLNO, "
            sSql &= "       OU_CODE, "
            sSql &= "       SRD_DATE, "
            sSql &= "       BMC_SLNO, "
            sSql &= "       US_CODE, "
            sSql &= "       PD_CODE, "
            sSql &= "       BMC_CNT, "
            ' A constant 'S' column is added to each row as PDC_REPTYPE, so consumers of the table
            ' can read the report type from the data.
            sSql &= "       'S' PDC_REPTYPE "
            sSql &= "  FROM STOOLR "
            sSql &= " WHERE     (STOOLR.BMC_SLNO = ?) "
            sSql &= "       AND (STOOLR.PD_CODE = ?) "
            sSql &= "       AND (STOOLR.BMC_CNT = ?) "

            cmdToExecute.CommandText = sSql
            AddSqlTextParameter(cmdToExecute, BmcSlno)
            AddSqlTextParameter(cmdToExecute, PdCode)
            AddSqlTextParameter(cmdToExecute, BmcCnt)

            ' DataTable.Load consumes the whole reader; the Using block closes the reader before
            ' the connection is closed.
            Using dr As OleDbDataReader = cmdToExecute.ExecuteReader()
                DtStoolReport.Load(dr)
            End Using

            connSTR.Close()

            Return DtStoolReport
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            connSTR.Dispose()
        End Try

    End Function

#End Region

#Region "BloodGroup "

    ''' <summary>
    ''' Writes a blood-group result and updates TESTRESULT in one transaction, returning the same
    ''' DTO with ReturnStatus "T", "C" or "F". Whether to insert or update is decided by whether
    ''' PTC_SLNO is blank, not by a Mode field. In the insert case, PTC_SLNO is filled with the new
    ''' key.
    ''' </summary>
    Public Function SaveBloodGroupDetrmResult(ByVal BloodGrpDtermDTO As BloodGroupDeterminationDTO) As BloodGroupDeterminationDTO
        Dim oAppSettings As New AppSettings
        Dim connSTR As New OleDb.OleDbConnection
        Dim cmdToExecute As New OleDbCommand
        Dim sSql As String = ""
        ' As in the stool save, opening the connection and starting the transaction happen outside
        ' the Try.
        connSTR.ConnectionString = oAppSettings.GetConnectionString()
        connSTR.Open()

        cmdToExecute.Connection = connSTR
        Dim trnStudentEdit As OleDb.OleDbTransaction
        trnStudentEdit = connSTR.BeginTransaction()
        cmdToExecute.Transaction = trnStudentEdit


        Try
            With BloodGrpDtermDTO
                ' A blank or whitespace-only PTC_SLNO means a new record. A Nothing value throws
                ' here and ends in "F" through the catch.
                If .PTC_SLNO.Trim.Length <= 0 Then
                    ' The year is formatted with the invariant culture and converted back to an
                    ' integer, so the literal is the four-digit Gregorian year whatever culture
                    ' the thread uses.
                    sSql = " SELECT GEN_BGSLNO(" & CInt(DateTime.Now.ToString("yyyy", CultureInfo.InvariantCulture)) & ",?) from dual "
                    cmdToExecute.Parameters.Clear()
                    cmdToExecute.CommandText = sSql
                    AddSqlTextParameter(cmdToExecute, .MultiHospitalCode)
                    ' If the scalar result is empty or whitespace, the explicit throw sends
                    ' control to the catch, so no row is written under a blank key.
                    .PTC_SLNO = cmdToExecute.ExecuteScalar()
                    If .PTC_SLNO.Trim.Length <= 0 Then
                        Throw New Exception("Error on Generating Primary Key")
                    End If
                    ' BGD_DATE uses sysdate, so the 28 columns take 27 markers, which are bound in
                    ' order just below.
                    sSql = "     INSERT INTO PATIENTGROUP (BG_CODE, "
                    sSql &= "                            BGC_NEGA, "
                    sSql &= "                            BGC_NEGB, "
                    sSql &= "                            BGC_NEGAB, "
                    sSql &= "                            BGC_NEGD, "
                    sSql &= "                            BGC_AC, "
                    sSql &= "                            BGC_BACKGRADEAC, "
                    sSql &= "                            BGC_BC, "
                    sSql &= "                            BGC_BACKGRADEBC, "
                    sSql &= "                            BGC_OC, "
                    sSql &= "                            BGC_BACKGRADEOC, "
                    sSql &= "                            BGC_SC, "
                    sSql &= "                            BGC_BACKGRADESC, "
                    sSql &= "                            BGC_LECTIN, "
                    sSql &= "                            BGC_BACKGRADELECTIN, "
                    sSql &= "                            BGC_ANTIH, "
                    sSql &= "                            BGC_BACKGRADEANTIH, "
                    sSql &= "                            BGC_REMARKS, "
                    sSql &= "                            BGC_DONE, "
                    sSql &= "                            OU_CODE, "
                    sSql &= "                            BGD_DATE, "
                    sSql &= "                            BGC_RHTYPE, "
                    sSql &= "                            PTC_SLNO, "
                    sSql &= "                            BMC_SLNO, "
                    sSql &= "                            US_CODE, "
                    sSql &= "                            PD_CODE, "
                    sSql &= "                            BMC_CNT,MH_CODE) "
                    sSql &= "     VALUES (?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "            ?, "
                    sSql &= "            ?, "
                    sSql &= "             ?, "
                    sSql &= "            ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "                ?, "
                    sSql &= "           ?, "
                    sSql &= "                ?, "
                    sSql &= "           ?, "
                    sSql &= "               ?, "
                    sSql &= "           ?, "
                    sSql &= "               ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             sysdate, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?, "
                    sSql &= "             ?,?) "
                    ' CommandText is not set in either branch; it is assigned once after the If
                    ' block, so each branch only builds sSql and its bindings.
                    cmdToExecute.Parameters.Clear()
                    AddSqlTextParameter(cmdToExecute, .BG_CODE.Trim)
                    AddSqlTextParameter(cmdToExecute, .bgc_negA)
                    AddSqlTextParameter(cmdToExecute, .BGC_NEGB)
                    AddSqlTextParameter(cmdToExecute, .BGC_NEGAB)
                    AddSqlTextParameter(cmdToExecute, .BGC_NEGD)
                    AddSqlTextParameter(cmdToExecute, .BGC_AC)
                    AddSqlTextParameter(cmdToExecute, .BGC_BACKGRADEAC.Trim)
                    AddSqlTextParameter(cmdToExecute, .BGC_BC)
                    AddSqlTextParameter(cmdToExecute, .BGC_BACKGRADEBC.Trim)
                    AddSqlTextParameter(cmdToExecute, .bGC_OC)
                    AddSqlTextParameter(cmdToExecute, .BGC_BACKGRADEOC.Trim)
                    AddSqlTextParameter(cmdToExecute, .BGC_SC)
                    AddSqlTextParameter(cmdToExecute, .BGC_BACKGRADESC.Trim)
                    AddSqlTextParameter(cmdToExecute, .BGC_LECTIN)
                    AddSqlTextParameter(cmdToExecute, .BGC_BACKGRADELECTIN.Trim)
                    AddSqlTextParameter(cmdToExecute, .BGC_ANTIH)
                    AddSqlTextParameter(cmdToExecute, .BGC_BACKGRADEANTIH.Trim)
                    ' Apostrophes are removed from the remarks as well as trimming; for example,
                    ' "pt's sample " is stored as "pts sample".
                    AddSqlTextParameter(cmdToExecute, .Remarks.Trim.Replace("'", ""))
                    AddSqlTextParameter(cmdToExecute, .EntryDone.Trim)
                    AddSqlTextParameter(cmdToExecute, .OuCode.Trim)
                    AddSqlTextParameter(cmdToExecute, .BGC_RHTYPE)
                    AddSqlTextParameter(cmdToExecute, .PTC_SLNO.Trim)
                    AddSqlTextParameter(cmdToExecute, .BillNo)
                    AddSqlTextParameter(cmdToExecute, .UserCode.Trim)
                    AddSqlTextParameter(cmdToExecute, .PdCode.Trim)
                    AddSqlTextParameter(cmdToExecute, .BmcCnt.Trim)
                    AddSqlTextParameter(cmdToExecute, .MultiHospitalCode.Trim())
                Else
                    ' The update branch rewrites the grading results, remarks, done flag, bill,
                    ' test code and count. The back-grade columns, RH type, OU_CODE and US_CODE
                    ' stay as stored. The row is keyed by both PTC_SLNO and MH_CODE, giving 18
                    ' markers.
                    sSql = " UPDATE PATIENTGROUP "
                    sSql &= "   SET BG_CODE = ?, "
                    sSql &= "       BGC_NEGA = ?, "
                    sSql &= "       BGC_NEGB = ?, "
                    sSql &= "       BGC_NEGAB = ?, "
                    sSql &= "       BGC_NEGD = ?, "
                    sSql &= "       BGC_AC = ?, "
                    sSql &= "       BGC_BC = ?, "
                    sSql &= "       BGC_OC = ?, "
                    sSql &= "       BGC_SC = ?, "
                    sSql &= "       BGC_LECTIN = ?, "
                    sSql &= "       BGC_ANTIH = ?, "
                    sSql &= "       BGC_REMARKS = ?, "
                    sSql &= "       BGC_DONE=?,"
                    sSql &= "       BGD_DATE = sysdate, "
                    sSql &= "       BMC_SLNO = ?, "
                    sSql &= "       PD_CODE =?, "
                    sSql &= "       BMC_CNT = ? "
                    sSql &= "  WHERE PTC_SLNO = ? AND MH_CODE = ? "
                    cmdToExecute.Parameters.Clear()
                    AddSqlTextParameter(cmdToExecute, .BG_CODE)
                    AddSqlTextParameter(cmdToExecute, .bgc_negA)
                    AddSqlTextParameter(cmdToExecute, .BGC_NEGB)
                    AddSqlTextParameter(cmdToExecute, .BGC_NEGAB)
                    AddSqlTextParameter(cmdToExecute, .BGC_NEGD)
                    AddSqlTextParameter(cmdToExecute, .BGC_AC)
                    AddSqlTextParameter(cmdToExecute, .BGC_BC)
                    AddSqlTextParameter(cmdToExecute, .bGC_OC)
                    AddSqlTextParameter(cmdToExecute, .BGC_SC)
                    AddSqlTextParameter(cmdToExecute, .BGC_LECTIN)
                    AddSqlTextParameter(cmdToExecute, .BGC_ANTIH)
                    AddSqlTextParameter(cmdToExecute, .Remarks.Trim.Replace("'", ""))
                    AddSqlTextParameter(cmdToExecute, .EntryDone.Trim())
                    AddSqlTextParameter(cmdToExecute, .BillNo.Trim)
                    AddSqlTextParameter(cmdToExecute, .PdCode.Trim)
                    AddSqlTextParameter(cmdToExecute, .BmcCnt.Trim)
                    AddSqlTextParameter(cmdToExecute, .PTC_SLNO.Trim)
                    AddSqlTextParameter(cmdToExecute, .MultiHospitalCode.Trim)
                End If
                ' A single execution point serves both the insert and the update, so the branches
                ' must leave matching sSql text and bindings.
                cmdToExecute.CommandText = sSql
                cmdToExecute.ExecuteNonQuery()
                Dim DtCheckStatus As New DataTable
                ' This is the same checked-status lookup used in the stool save, run inside the
                ' transaction after the PATIENTGROUP write.
                sSql = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
                sSql &= "  initcap(Prodescription.Pdc_Desc) Pdc_Desc"
                sSql &= "  FROM testresult, "
                sSql &= "    Prodescription "
                sSql &= "  WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"
                sSql &= "    AND   testresult.bmc_slno = ?"
                sSql &= "       AND testresult.TSC_PDCODESUB = ?"
                sSql &= "      AND testresult.bmc_cnt = ?"
                sSql &= "     AND testresult.LABOUTLET = ?"
                sSql &= "     AND testresult.TSC_MHCODE = ?"
                cmdToExecute.Parameters.Clear()
                cmdToExecute.CommandText = sSql
                AddSqlTextParameter(cmdToExecute, .BillNo.Trim)
                AddSqlTextParameter(cmdToExecute, .PdSubCode.Trim())
                AddSqlTextParameter(cmdToExecute, .BmcCnt.Trim())
                AddSqlTextParameter(cmdToExecute, .OuCode.Trim())
                AddSqlTextParameter(cmdToExecute, .MultiHospitalCode.Trim())
                Using dr As OleDbDataReader = cmdToExecute.ExecuteReader()
                    DtCheckStatus.Load(dr)
                End Using
                ' As in the stool save, an already-checked test rolls back the PATIENTGROUP write
                ' and returns "C" with the sub-test description. An empty result throws at Rows(0)
                ' and ends in "F".
                If DtCheckStatus.Rows(0)("tsc_checked") = "Y" Then
                    BloodGrpDtermDTO.ReturnStatus = "C"
                    BloodGrpDtermDTO.ReturnRemark = DtCheckStatus.Rows(0)("Pdc_Desc")
                    trnStudentEdit.Rollback()
                    connSTR.Dispose()
                    Return BloodGrpDtermDTO
                End If

                ' This update is keyed on the same five columns as the lookup (bill, sub-test,
                ' count, outlet and hospital), so it targets the rows just checked. HideResult,
                ' ProvisionalResult and EntryDone fill TSC_RESULTHIDE, tsc_checked and LT_CODE,
                ' giving eight markers in all.
                sSql = " UPDATE TESTRESULT  SET "
                sSql &= "       TSC_RESULTHIDE = ?, "
                sSql &= "       tsc_checked = ? ,"
                sSql &= "       LT_CODE = ? ,"
                sSql &= "       TSC_ENTERED = 'Y' ,"
                sSql &= "       TSD_ENTDATE = sysdate "
                sSql &= " WHERE    "
                sSql &= "       testresult.bmc_slno = ?"
                sSql &= "       AND testresult.TSC_PDCODESUB = ?"
                sSql &= "      AND testresult.bmc_cnt = ?"
                sSql &= "     AND testresult.LABOUTLET = ?"
                sSql &= "     AND testresult.TSC_MHCODE = ?"
                cmdToExecute.Parameters.Clear()
                cmdToExecute.CommandText = sSql
                AddSqlTextParameter(cmdToExecute, .HideResult)
                AddSqlTextParameter(cmdToExecute, .ProvisionalResult)
                AddSqlTextParameter(cmdToExecute, .EntryDone.Trim)
                AddSqlTextParameter(cmdToExecute, .BillNo.Trim)
                AddSqlTextParameter(cmdToExecute, .PdSubCode.Trim())
                AddSqlTextParameter(cmdToExecute, .BmcCnt.Trim())
                AddSqlTextParameter(cmdToExecute, .OuCode.Trim())
                AddSqlTextParameter(cmdToExecute, .MultiHospitalCode.Trim())
                cmdToExecute.ExecuteNonQuery()

            End With

            ' The commit makes the PATIENTGROUP and TESTRESULT changes visible together, and only
            ' then is "T" set.
            trnStudentEdit.Commit()
            connSTR.Close()
            BloodGrpDtermDTO.ReturnStatus = "T"
            Return BloodGrpDtermDTO
        Catch ex As Exception
            ' Here the failure is logged before the rollback. The same HttpContext dependency
            ' applies as in the stool save.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            trnStudentEdit.Rollback()
            BloodGrpDtermDTO.ReturnStatus = "F"
            Return BloodGrpDtermDTO
        Finally
            ' Runs on every exit path, including the early "C" return.
            cmdToExecute.Dispose()
            connSTR.Dispose()
        End Try

    End Function
#End Region


End Class
