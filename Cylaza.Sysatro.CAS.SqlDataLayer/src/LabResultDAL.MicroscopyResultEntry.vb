' Data access for microscopy lab results, run through OleDb against an Oracle-style database
' (DUAL, NVL, SYSDATE and (+) joins appear in the SQL). Each public method opens its own
' connection from the AppSettings connection string and builds SQL with positional "?" markers. It
' binds values in the same order as the markers, mostly through the shared AddTextParameter
' helper, and AddInListParameters expands comma lists into IN clauses. The read methods return a
' DataTable, or Nothing after logging a failure through SaveTextToFile. SaveMicroscopyResultEntry
' writes the MICROMAST header, the MICRODETL antibiotic rows and the TESTRESULT flags in one
' transaction and reports the outcome through ReturnStatus.
#Region "Imports"

Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.IO
Imports System.Web

#End Region

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns active antibiotics (ANC_STATUS 'Y') whose description or code contains sWord, with
    ''' Nothing treated as an empty word. They are sorted by ANN_ORDER with unordered rows after
    ''' ordered ones, then by description; ties in ANN_ORDER fall back to description order.
    ''' </summary>
    Public Function GetAntibiotics(Optional ByVal sWord As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim objOleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim sSQLQuery As String = ""
        Dim oDataSet As New DataTable

        Try
            ' Each call opens its own connection; nothing is shared with other methods of the
            ' class.
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            sSQLQuery = "  SELECT ANTIBIOTICS.AN_CODE, "
            sSQLQuery &= "         ANTIBIOTICS.ANC_DESC, "
            sSQLQuery &= "         ANTIBIOTICS.ANC_ALIAS, "
            sSQLQuery &= "         ANTIBIOTICS.ANC_MINIM, ANTIBIOTICS.ANN_ORDER, "
            sSQLQuery &= "         ANTIBIOTICS.ANC_STATUS, "
            sSQLQuery &= "         ANTIBIOTICS.US_CODE ,"
            sSQLQuery &= "ANTIBIOTICS.ANC_MINIM, "
            sSQLQuery &= "ANTIBIOTICS.ANC_MINIMUM "
            sSQLQuery &= "    FROM ANTIBIOTICS "
            sSQLQuery &= "WHERE ANTIBIOTICS.ANC_STATUS = 'Y' "
            sSQLQuery &= "AND (UPPER(ANTIBIOTICS.ANC_DESC) LIKE '%' || ? || '%' OR UPPER(ANTIBIOTICS.AN_CODE) LIKE '%' || ? || '%') "
            ' The word is bound twice because the SQL has two "?" markers, one per LIKE. The
            ' columns and the word are both upper-cased, so letters match in any case.
            objOleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(sWord, "").ToUpper()
            objOleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(sWord, "").ToUpper()
            ' ORDER BY is appended after the two values are bound, which is fine because binding
            ' is by position and ORDER BY adds no markers.
            sSQLQuery &= "ORDER BY ANTIBIOTICS.ANN_ORDER  NULLS LAST, ANTIBIOTICS.ANC_DESC "
            objOleDbCommand.CommandText = sSQLQuery

            ' Load drains the reader into the table; the Using block closes the reader before the
            ' connection is closed below.
            Using DR As OleDbDataReader = objOleDbCommand.ExecuteReader
                oDataSet.Load(DR)
            End Using

            objOleDbConnection.Close()

            Return oDataSet
        Catch ex As Exception
            ' Failures are logged with the declaring type and method names from reflection plus
            ' the request's RawUrl, and the method then returns Nothing, so callers must test the
            ' result for Nothing rather than catch an exception.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name _
                & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                , ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and on failure; the connection was already closed on the success
            ' path, and Dispose releases it either way.
            objOleDbCommand.Dispose()
            If Not objOleDbConnection Is Nothing Then
                objOleDbConnection.Dispose()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Writes one microscopy result in a single transaction and returns the same object it was
    ''' given, with ReturnStatus set to "T" (committed), "C" (result already checked, rolled back)
    ''' or "F" (error, rolled back). Mode "Save" inserts a new header; Mode "Edit" updates the
    ''' header keyed by Slno and syncs its antibiotic rows. Any other Mode skips both and still runs
    ''' the checked test and the TESTRESULT update.
    ''' </summary>
    Public Function SaveMicroscopyResultEntry(ByVal MicroscopyReultEntry As MicroscopyResult)
        Dim objAppSettings As New AppSettings
        Dim objCommand As New System.Data.OleDb.OleDbCommand
        Dim objConnection As New System.Data.OleDb.OleDbConnection
        Dim transaction As OleDbTransaction
        Dim sQuery As String = ""
        Dim nRowAff As Integer
        Dim isSaved As Integer
        ' The connection is opened and the transaction begun before Try, so a failure here reaches
        ' the caller unlogged and without a ReturnStatus.
        objConnection.ConnectionString = objAppSettings.GetConnectionString
        objConnection.Open()
        objCommand.Connection = objConnection
        transaction = objConnection.BeginTransaction()
        ' OleDb refuses to run a command on a connection with a pending transaction unless the
        ' command's Transaction is set, so every statement below goes through this one command.
        objCommand.Transaction = transaction
        Try
            With MicroscopyReultEntry
                If .Mode = "Save" Then
                    ' The current year is concatenated as a numeric literal and the hospital code
                    ' is bound. The scalar result becomes Slno, the MRC_SLNO key shared by the
                    ' header and its MICRODETL rows.
                    sQuery = "SELECT GEN_MICROSLNO(" & Date.Now.Year & ",?) FROM DUAL "
                    objCommand.CommandText = sQuery
                    objCommand.Parameters.Clear()
                    AddTextParameter(objCommand, .MultiHospitalCode)
                    .Slno = objCommand.ExecuteScalar()
                    ' Parameters are cleared so the hospital code bound for the previous call is
                    ' not sent to this argument-free call.
                    sQuery = "SELECT GEN_MICRONO FROM DUAL"
                    objCommand.CommandText = sQuery
                    objCommand.Parameters.Clear()
                    Dim temp As Object = objCommand.ExecuteScalar()
                    .MrNo = temp
                    sQuery = " INSERT INTO MICROMAST (SM_CODE, "
                    sQuery &= "                         MRD_RECEIPT, "
                    sQuery &= "                         MRC_DONE, "
                    sQuery &= "                         OU_CODE, "
                    sQuery &= "                         BMC_SLNO, "
                    sQuery &= "                         PD_CODE, "
                    sQuery &= "                         US_CODE, "
                    sQuery &= "                         MRC_CANCEL, "
                    sQuery &= "                         MRC_PRINTED, "
                    sQuery &= "                         MRC_SLNO, "
                    sQuery &= "                         MR_NO, "
                    sQuery &= "                         MRD_DATE, "
                    sQuery &= "                         CLINICAL_DETL, "
                    sQuery &= "                         MRC_REPORT, "
                    sQuery &= "                         MRC_OPINION, "
                    sQuery &= "                         MRC_SITE, "
                    sQuery &= "                         MRC_LABNO, "
                    sQuery &= "                         MRC_PRELIMINARY, "
                    sQuery &= "                         MRC_DIAGNOSIS, "
                    sQuery &= "                         PRELIMINARY_DATE, "
                    sQuery &= "                         MRD_COLLDATE, "
                    sQuery &= "                         BMC_CNT,MRC_MHCODE) "
                    ' The statement names 23 columns. MRC_CANCEL and MRC_PRINTED take literal NULL
                    ' and MRD_DATE takes SYSDATE, which leaves 20 markers bound in order by the
                    ' lines that follow; adding a column means adding a bind at the matching
                    ' position.
                    sQuery &= "     VALUES (?, "
                    sQuery &= "            TO_DATE(?,'dd/MM/yyyy'), "
                    sQuery &= "             ?, "
                    sQuery &= "             ?, "
                    sQuery &= "             ?, "
                    sQuery &= "             ?, "
                    sQuery &= "             ?, "
                    sQuery &= "             NULL, "
                    sQuery &= "             NULL, "
                    sQuery &= "             ?, "
                    sQuery &= "             ?, "
                    sQuery &= "            SYSDATE, "
                    sQuery &= "             ?, "
                    sQuery &= "             ?, "
                    sQuery &= "             ?, "
                    sQuery &= "             ?, "
                    sQuery &= "             ?, "
                    sQuery &= "             ?, "
                    sQuery &= "             ?, "
                    sQuery &= "             TO_DATE(?,'dd/MM/yyyy HH12:MI AM'), "
                    sQuery &= "             TO_DATE(?,'dd/MM/yyyy'), "
                    sQuery &= "             ?,?) "

                    objCommand.CommandText = sQuery
                    objCommand.Parameters.Clear()
                    AddTextParameter(objCommand, .SpecimenCode)
                    ' The .NET format passed to GetDateString must stay paired with the TO_DATE
                    ' mask for the same marker; here "dd/MM/yyyy" pairs with 'dd/MM/yyyy'.
                    AddTextParameter(objCommand, New ClassDbFunctions().GetDateString(.ReceivedDate, "dd/MM/yyyy"))
                    AddTextParameter(objCommand, .EntryDone)
                    AddTextParameter(objCommand, .OuCode)
                    AddTextParameter(objCommand, .BillNo)
                    AddTextParameter(objCommand, .PdCode)
                    AddTextParameter(objCommand, .UserCode)
                    AddTextParameter(objCommand, .Slno)
                    AddTextParameter(objCommand, .MrNo)
                    ' The long text fields are bound as LongVarChar directly, not through
                    ' AddTextParameter; Nothing is sent as DBNull, not as "".
                    Dim piClinicalData As New OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                    ' The long text fields use this Nothing check, while AddTextParameter would
                    ' send Nothing as an empty string.
                    If .ClinicalData Is Nothing Then piClinicalData.Value = DBNull.Value Else piClinicalData.Value = .ClinicalData
                    objCommand.Parameters.Add(piClinicalData)
                    Dim piReportData As New OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                    If .FinalReport Is Nothing Then piReportData.Value = DBNull.Value Else piReportData.Value = .FinalReport
                    objCommand.Parameters.Add(piReportData)
                    Dim piOpinionData As New OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                    If .Opinion Is Nothing Then piOpinionData.Value = DBNull.Value Else piOpinionData.Value = .Opinion
                    objCommand.Parameters.Add(piOpinionData)
                    ' Single quotes are stripped from Site and LabNo. A Nothing value throws here,
                    ' sending the call to the catch block, which rolls back and returns "F".
                    AddTextParameter(objCommand, .Site.Replace("'", ""))
                    AddTextParameter(objCommand, .LabNo.Replace("'", ""))
                    Dim piPreliminaryData As New OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                    If .PreliminaryReport Is Nothing Then piPreliminaryData.Value = DBNull.Value Else piPreliminaryData.Value = .PreliminaryReport
                    objCommand.Parameters.Add(piPreliminaryData)
                    Dim piProvisionalDiagnosisData As New OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                    If .ProvisionalDiagnosis Is Nothing Then piProvisionalDiagnosisData.Value = DBNull.Value Else piProvisionalDiagnosisData.Value = .ProvisionalDiagnosis
                    objCommand.Parameters.Add(piProvisionalDiagnosisData)
                    ' "hh:mm tt" gives a 12-hour time with an AM/PM marker to match the 'HH12:MI
                    ' AM' mask on PRELIMINARY_DATE.
                    AddTextParameter(objCommand, New ClassDbFunctions().GetDateString(.ClinicalReceivedDate, "dd/MM/yyyy hh:mm tt"))
                    AddTextParameter(objCommand, New ClassDbFunctions().GetDateString(.ProvisionalReceivedDate, "dd/MM/yyyy"))
                    AddTextParameter(objCommand, .BmcCnt)
                    AddTextParameter(objCommand, .MultiHospitalCode)

                    isSaved = objCommand.ExecuteNonQuery
                    ' Detail rows are written only when the header insert reports at least one
                    ' affected row.
                    If isSaved > 0 Then
                        ' In Save mode only antibiotics with Saved False are inserted, and the
                        ' Removed flag is not consulted. Each row is stored with MRC_ANTITAKEN
                        ' 'Y', the flag both reader queries and the Edit branch filter on.
                        For Each Antbtcs As Antibiotics In .ListOfAntibiotics
                            With Antbtcs
                                If .Saved = False Then
                                    sQuery = " INSERT INTO MICRODETL (MRC_SLNO, "
                                    sQuery &= "                       AN_CODE, "
                                    sQuery &= "                       DOZE, "
                                    sQuery &= "                       DURATION, "
                                    sQuery &= "                       MRC_ANTITAKEN) "
                                    sQuery &= "     VALUES (?, "
                                    sQuery &= "             ?, "
                                    sQuery &= "             ?, "
                                    sQuery &= "             ?, "
                                    sQuery &= "             'Y') "
                                    objCommand.CommandText = sQuery
                                    objCommand.Parameters.Clear()
                                    ' The outer entry is referenced by name because inside the
                                    ' inner With block, .Slno would resolve to the antibiotic
                                    ' rather than the result.
                                    AddTextParameter(objCommand, MicroscopyReultEntry.Slno)
                                    AddTextParameter(objCommand, .AntibioticCode.Replace("'", ""))
                                    AddTextParameter(objCommand, .Doze.Replace("'", ""))
                                    AddTextParameter(objCommand, .Duration.Replace("'", ""))
                                    objCommand.ExecuteNonQuery()
                                End If
                            End With

                        Next
                    End If
                ' The UPDATE has 17 markers, 16 in SET and 1 in WHERE. The binds below follow the
                ' SET order, which differs from the INSERT order; for example, LabNo is sixth here
                ' but fourteenth in the INSERT.
                ElseIf .Mode = "Edit" Then
                    sQuery = " UPDATE MICROMAST "
                    sQuery &= "   SET BMC_SLNO = ?, "
                    sQuery &= "       PD_CODE = ?, "
                    sQuery &= "       SM_CODE = ?, "
                    sQuery &= "       US_CODE = ?, "
                    sQuery &= "       MRD_DATE = SYSDATE, "
                    sQuery &= "       CLINICAL_DETL = ?, "
                    sQuery &= "       MRC_LABNO = ?, "
                    sQuery &= "       MRC_DIAGNOSIS = ?, "
                    sQuery &= "       MRC_REPORT = ?, "
                    sQuery &= "       MRC_OPINION = ?, "
                    sQuery &= "       MRC_PRELIMINARY = ?, "
                    sQuery &= "       PRELIMINARY_DATE = TO_DATE(?,'dd/MM/yyyy HH12:MI AM'), "
                    sQuery &= "       MRD_COLLDATE = TO_DATE(?,'dd/MM/yyyy'), "
                    sQuery &= "       MRD_RECEIPT = TO_DATE(?,'dd/MM/yyyy'), "
                    sQuery &= "       BMC_CNT = ? ,"
                    sQuery &= "         MRC_SITE=? ,"
                    sQuery &= " MRC_DONE=?"
                    sQuery &= " WHERE MRC_SLNO = ? "
                    objCommand.CommandText = sQuery
                    objCommand.Parameters.Clear()
                    AddTextParameter(objCommand, .BillNo)
                    AddTextParameter(objCommand, .PdCode)
                    AddTextParameter(objCommand, .SpecimenCode)
                    AddTextParameter(objCommand, .UserCode)

                    Dim piClinicalData As New OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                    If .ClinicalData Is Nothing Then piClinicalData.Value = DBNull.Value Else piClinicalData.Value = .ClinicalData
                    objCommand.Parameters.Add(piClinicalData)

                    AddTextParameter(objCommand, .LabNo.Replace("'", ""))

                    Dim piProvisionalDiagnosisData As New OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                    If .ProvisionalDiagnosis Is Nothing Then piProvisionalDiagnosisData.Value = DBNull.Value Else piProvisionalDiagnosisData.Value = .ProvisionalDiagnosis
                    objCommand.Parameters.Add(piProvisionalDiagnosisData)

                    Dim piReportData As New OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                    If .FinalReport Is Nothing Then piReportData.Value = DBNull.Value Else piReportData.Value = .FinalReport
                    objCommand.Parameters.Add(piReportData)

                    Dim piOpinionData As New OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                    If .Opinion Is Nothing Then piOpinionData.Value = DBNull.Value Else piOpinionData.Value = .Opinion
                    objCommand.Parameters.Add(piOpinionData)

                    Dim piPreliminaryData As New OleDb.OleDbParameter("", System.Data.OleDb.OleDbType.LongVarChar)
                    If .PreliminaryReport Is Nothing Then piPreliminaryData.Value = DBNull.Value Else piPreliminaryData.Value = .PreliminaryReport
                    objCommand.Parameters.Add(piPreliminaryData)

                    AddTextParameter(objCommand, New ClassDbFunctions().GetDateString(.ClinicalReceivedDate, "dd/MM/yyyy hh:mm tt"))
                    AddTextParameter(objCommand, New ClassDbFunctions().GetDateString(.ProvisionalReceivedDate, "dd/MM/yyyy"))
                    AddTextParameter(objCommand, New ClassDbFunctions().GetDateString(.ReceivedDate, "dd/MM/yyyy"))
                    AddTextParameter(objCommand, .BmcCnt)
                    ' Site and EntryDone are trimmed here; the Save branch binds them untrimmed.
                    AddTextParameter(objCommand, .Site.Trim().Replace("'", ""))
                    AddTextParameter(objCommand, .EntryDone.Trim)
                    AddTextParameter(objCommand, .Slno)

                    nRowAff = objCommand.ExecuteNonQuery
                    ' The antibiotic rows are synced only when the header update matched a row, so
                    ' an unknown Slno leaves MICRODETL untouched.
                    If nRowAff > 0 Then
                        For Each Antbtcs As Antibiotics In .ListOfAntibiotics
                            With Antbtcs
                                ' Parameters are cleared before choosing a branch, and CommandText
                                ' is assigned after the branch, so each branch only has to build
                                ' its SQL and bind its own values.
                                objCommand.Parameters.Clear()
                                ' There are three cases. Saved False inserts a new row; Saved True
                                ' with Removed False updates the dose and duration of the existing
                                ' row; Saved True with Removed True deletes it. For example, an
                                ' antibiotic loaded with Saved 1 and Removed 0 whose dose was
                                ' edited takes the UPDATE path.
                                If .Saved = False Then
                                    sQuery = " INSERT INTO MICRODETL (MRC_SLNO, "
                                    sQuery &= "                       AN_CODE, "
                                    sQuery &= "                       DOZE, "
                                    sQuery &= "                       DURATION, "
                                    sQuery &= "                       MRC_ANTITAKEN) "
                                    sQuery &= "     VALUES (?, "
                                    sQuery &= "             ?, "
                                    sQuery &= "             ?, "
                                    sQuery &= "             ?, "
                                    sQuery &= "             'Y') "
                                    AddTextParameter(objCommand, MicroscopyReultEntry.Slno)
                                    AddTextParameter(objCommand, .AntibioticCode.Replace("'", ""))
                                    AddTextParameter(objCommand, .Doze.Replace("'", ""))
                                    AddTextParameter(objCommand, .Duration.Replace("'", ""))
                                ElseIf .Removed = False Then
                                    sQuery = " UPDATE MICRODETL "
                                    ' MRC_SLNO is set to the same value it is filtered by, so the
                                    ' five markers bind Slno, dose, duration, Slno and code in
                                    ' that order.
                                    sQuery &= "   SET MRC_SLNO = ?, MRC_ANTITAKEN = 'Y',DOZE=?,DURATION=? "
                                    sQuery &= " WHERE     MRC_SLNO = ? "
                                    sQuery &= "       AND AN_CODE = ? "
                                    sQuery &= "       AND MRC_ANTITAKEN = 'Y' "
                                    AddTextParameter(objCommand, MicroscopyReultEntry.Slno)
                                    AddTextParameter(objCommand, .Doze.Replace("'", ""))
                                    AddTextParameter(objCommand, .Duration.Replace("'", ""))
                                    AddTextParameter(objCommand, MicroscopyReultEntry.Slno)
                                    ' The antibiotic code is bound as given here and in the
                                    ' DELETE, while the INSERT strips single quotes from it first.
                                    AddTextParameter(objCommand, .AntibioticCode)
                                Else
                                    sQuery = " DELETE FROM MICRODETL "
                                    sQuery &= " WHERE     MRC_SLNO = ? "
                                    sQuery &= "       AND AN_CODE = ? "
                                    sQuery &= "       AND MRC_ANTITAKEN = 'Y' "
                                    AddTextParameter(objCommand, MicroscopyReultEntry.Slno)
                                    AddTextParameter(objCommand, .AntibioticCode)

                                End If
                                objCommand.CommandText = sQuery
                                Dim isRm As Integer = objCommand.ExecuteNonQuery
                            End With
                        Next
                    End If

                End If
                'Changes made based on mail received on 09-10-2013: if the result is checked then need to displayed with ("Result is Checked cannot be updated ")
                Dim objDataTable As New DataTable
                ' This check runs after the writes but before the commit, and for every Mode. A
                ' checked result therefore undoes the header and detail writes through the
                ' rollback below.
                sQuery = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
                sQuery &= "  initcap(Prodescription.Pdc_Desc) Pdc_Desc"
                sQuery &= "  FROM testresult, "
                sQuery &= "    Prodescription "
                sQuery &= "  WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"
                objCommand.Parameters.Clear()
                ' Each SQL fragment is appended together with its bind, so markers and values stay
                ' aligned even when the optional sub-code filter is skipped.
                sQuery &= "    AND   testresult.bmc_slno = ?"
                AddTextParameter(objCommand, .BillNo.Trim())
                ' The sub-code filter is added only when PdSubCode is not Nothing; otherwise all
                ' sub-codes of the bill and count are read.
                If Not IsNothing(.PdSubCode) Then
                    sQuery &= "       AND testresult.TSC_PDCODESUB = ?"
                    AddTextParameter(objCommand, .PdSubCode.Trim())
                End If
                sQuery &= "      AND testresult.bmc_cnt = ?"
                AddTextParameter(objCommand, .BmcCnt.Trim())
                sQuery &= "     AND testresult.LABOUTLET = ?"
                AddTextParameter(objCommand, .OuCode.Trim())
                sQuery &= "     AND testresult.TSC_MHCODE = ?"
                AddTextParameter(objCommand, .MultiHospitalCode.Trim())
                objCommand.CommandText = sQuery

                Using DR As OleDbDataReader = objCommand.ExecuteReader
                    objDataTable.Load(DR)
                End Using
                ' Only the first row is examined, and NVL makes a null flag count as 'N'. When no
                ' row matches, Rows(0) throws, and the catch rolls back and returns "F".
                If objDataTable.Rows(0).Item("tsc_checked") = "Y" Then
                    MicroscopyReultEntry.ReturnStatus = "C"
                    MicroscopyReultEntry.ReturnRemark = objDataTable.Rows(0).Item("Pdc_Desc")
                    ' The rollback discards everything written above; ReturnRemark carries the
                    ' test description for the caller, and the Finally block still disposes the
                    ' command and connection.
                    transaction.Rollback()
                    objConnection.Dispose()
                    Return MicroscopyReultEntry
                End If
                sQuery = ""
                ' TSC_ENTERED becomes 'Y' and TSD_ENTDATE becomes SYSDATE. TSC_CHECKED,
                ' TSC_RESULTHIDE and LT_CODE come from ProvisionalResult, HideResult and the
                ' trimmed EntryDone. The row is matched on bill serial, count and PdCode, not
                ' PdSubCode.
                sQuery = "UPDATE TESTRESULT SET TSC_CHECKED=?,TSC_RESULTHIDE=?,TSC_ENTERED='Y',TSD_ENTDATE=SYSDATE ,LT_CODE=?"

                sQuery &= " WHERE BMC_SLNO=? AND BMC_CNT=? AND TSC_PDCODESUB=?"
                objCommand.CommandText = sQuery
                objCommand.Parameters.Clear()
                AddTextParameter(objCommand, .ProvisionalResult)
                AddTextParameter(objCommand, .HideResult)
                AddTextParameter(objCommand, .EntryDone.Trim)
                AddTextParameter(objCommand, .BillNo)
                AddTextParameter(objCommand, .BmcCnt)
                AddTextParameter(objCommand, .PdCode)
                ' The affected-row count is not checked, so an update that matches nothing still
                ' commits with status "T".
                Dim isRowAffected = objCommand.ExecuteNonQuery
            End With
            transaction.Commit()
            objConnection.Close()
            MicroscopyReultEntry.ReturnStatus = "T"
            Return MicroscopyReultEntry
        Catch ex As Exception
            ' Any exception inside Try, including one from the checked test, rolls back every
            ' statement run so far in this call.
            transaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name _
                & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                , ex, "", "")
            MicroscopyReultEntry.ReturnStatus = "F"
            Return MicroscopyReultEntry
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns MICROMAST header rows joined to their bill and test result, with specimen and test
    ''' descriptions and the test group name. FPrint "N" filters on a single sub-code and count; "P"
    ''' takes comma-separated lists for both; any other value filters on the bill serial alone.
    ''' Returns Nothing after logging a failure.
    ''' </summary>
    Public Function GetMicroscopyMaster(ByVal Bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional ByVal FPrint As Char = "N"c) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim objOleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim sSQLQuery As String = ""
        Dim oDataSet As New DataTable

        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            sSQLQuery = " SELECT MICROMAST.SM_CODE, "
            sSQLQuery &= "       MICROMAST.MRD_RECEIPT, "
            sSQLQuery &= "       MICROMAST.MRC_DONE, "
            sSQLQuery &= "       MICROMAST.OU_CODE, "
            sSQLQuery &= "       MICROMAST.BMC_SLNO, "
            sSQLQuery &= "       MICROMAST.pd_code, "
            sSQLQuery &= "       MICROMAST.US_CODE, "
            sSQLQuery &= "       MICROMAST.MRC_CANCEL, "
            sSQLQuery &= "       MICROMAST.MRC_PRINTED, "
            sSQLQuery &= "       MICROMAST.MRC_SLNO, "
            sSQLQuery &= "       MICROMAST.MR_NO, "
            sSQLQuery &= "       MICROMAST.MRD_DATE, "
            sSQLQuery &= "       CLINICAL_DETL, "
            sSQLQuery &= "       MRC_REPORT, "
            sSQLQuery &= "       MRC_OPINION, "
            sSQLQuery &= "       MRC_SITE, "
            sSQLQuery &= "       mrc_labno, "
            sSQLQuery &= "       MRC_PRELIMINARY, "
            sSQLQuery &= "       MRC_DIAGNOSIS, "
            sSQLQuery &= "       PRELIMINARY_DATE, "
            sSQLQuery &= "       mrd_colldate, "
            sSQLQuery &= "       MICROMAST.bmc_cnt, "
            ' PDC_REPTYPE is the constant 'P' on every row, and TESTGROUPNAME is looked up per row
            ' from PROGROUP by the test result's group code.
            sSQLQuery &= "       'P' PDC_REPTYPE,TESTRESULT.TSC_CHECKED,TESTRESULT.TSC_PRINTED,TESTRESULT.TSC_RESULTHIDE,SPECIMEN.SMC_DESC,prodescription.PDC_DESC ,(SELECT PROGROUP.PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE = TESTRESULT.PG_CODE ) TESTGROUPNAME,TESTRESULT.LT_CODE  "
            sSQLQuery &= "  FROM BILLMAST, "
            sSQLQuery &= "       MICROMAST, "
            sSQLQuery &= "       TESTRESULT ,SPECIMEN,prodescription"
            sSQLQuery &= " WHERE     (MICROMAST.BMC_SLNO = BILLMAST.BMC_SLNO) "
            sSQLQuery &= "       AND TESTRESULT.bmc_slno = BILLMAST.BMC_SLNO "
            ' The (+) outer joins keep a header row when its specimen or description is missing,
            ' while BILLMAST and TESTRESULT are inner joins that need matching rows.
            sSQLQuery &= "       AND MICROMAST.SM_CODE = SPECIMEN.SM_CODE(+) "
            sSQLQuery &= "       AND MICROMAST.pd_code = prodescription.pd_code(+) "
            sSQLQuery &= "       AND TESTRESULT.TSC_PDCODESUB = MICROMAST.pd_code "
            sSQLQuery &= "       AND TESTRESULT.bmc_Cnt = MICROMAST.bmc_cnt "
            sSQLQuery &= "       AND (TESTRESULT.bmc_slno = ?) "
            ' The bill serial is always the first marker; the filters added below append their
            ' markers and binds after it in the same order.
            objOleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(Bmcslno, "")
            If FPrint = "N" Then
                sSQLQuery &= "       AND (TESTRESULT.TSC_PDCODESUB = ?) "
                objOleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(pdcode, "")
                sSQLQuery &= "       AND (TESTRESULT.bmc_Cnt = ?) "
                objOleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(bmccnt, "")
            ElseIf FPrint = "P" Then
                ' Each list becomes one marker per item, so pdcode "'A1','B2'" adds "?, ?" and
                ' binds A1 and B2. The sub-code markers come before the count markers, matching
                ' the order of the binds.
                sSQLQuery &= "       AND TESTRESULT.TSC_PDCODESUB  in (" & AddInListParameters(objOleDbCommand, pdcode) & ") "
                sSQLQuery &= "       AND TESTRESULT.bmc_Cnt in (" & AddInListParameters(objOleDbCommand, bmccnt) & ") "
            End If
            objOleDbCommand.CommandText = sSQLQuery

            Using DR As OleDbDataReader = objOleDbCommand.ExecuteReader
                oDataSet.Load(DR)
            End Using

            objOleDbConnection.Close()

            Return oDataSet
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name _
                & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                , ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            If Not objOleDbConnection Is Nothing Then
                objOleDbConnection.Dispose()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Returns the antibiotic rows recorded for a result, with MRC_ANTITAKEN 'Y', joined through
    ''' MICROMAST, BILLMAST and TESTRESULT. It uses the same FPrint filtering as
    ''' GetMicroscopyMaster, and returns Nothing after logging a failure.
    ''' </summary>
    Public Function GetAntibioticsForResult(ByVal Bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional ByVal FPrint As Char = "N"c) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim objOleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim sSQLQuery As String = ""
        Dim oDataSet As New DataTable

        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            sSQLQuery = "  SELECT ANTIBIOTICS.ANC_DESC AntbioticsName, "
            sSQLQuery &= "         ANTIBIOTICS.ANC_ALIAS, "
            sSQLQuery &= "         MICRODETL.MRC_SLNO, "
            sSQLQuery &= "         MICRODETL.AN_CODE AntbioticsCode, "
            ' NVL turns a missing dose or duration into 0 rather than null.
            sSQLQuery &= "        nvl(MICRODETL.DOZE,0) Doze, "
            sSQLQuery &= "         nvl(MICRODETL.DURATION,0) Duration, "
            ' The constant columns Saved 1 and Removed 0 mark every returned row as already stored
            ' and not removed. These are the flags SaveMicroscopyResultEntry branches on, and they
            ' send such rows to its UPDATE path.
            sSQLQuery &= "         MRC_ANTITAKEN,1 Saved,0 Removed "
            sSQLQuery &= "    FROM ANTIBIOTICS, "
            sSQLQuery &= "         MICRODETL, "
            sSQLQuery &= "         MICROMAST, "
            sSQLQuery &= "         BILLMAST, "
            sSQLQuery &= "         TESTRESULT "
            sSQLQuery &= "   WHERE     (MICRODETL.AN_CODE = ANTIBIOTICS.AN_CODE) "
            sSQLQuery &= "         AND (MICROMAST.BMC_SLNO = BILLMAST.BMC_SLNO) "
            sSQLQuery &= "         AND MICROMAST.MRC_SLNO = MICRODETL.MRC_SLNO "
            sSQLQuery &= "         AND TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            sSQLQuery &= "         AND TESTRESULT.TSC_PDCODESUB = MICROMAST.PD_CODE "
            sSQLQuery &= "         AND TESTRESULT.BMC_CNT = MICROMAST.BMC_CNT "
            sSQLQuery &= "         AND (TESTRESULT.BMC_SLNO = ?) "
            objOleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(Bmcslno, "")
            If FPrint = "N" Then
                sSQLQuery &= "         AND (TESTRESULT.TSC_PDCODESUB = ?) "
                objOleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(pdcode, "")
                sSQLQuery &= "         AND (TESTRESULT.BMC_CNT = ?) "
                objOleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(bmccnt, "")
            ElseIf FPrint = "P" Then
                sSQLQuery &= "         AND TESTRESULT.TSC_PDCODESUB in (" & AddInListParameters(objOleDbCommand, pdcode) & ") "
                sSQLQuery &= "         AND TESTRESULT.BMC_CNT in (" & AddInListParameters(objOleDbCommand, bmccnt) & ") "
            End If
            ' This filter is added after the FPrint markers; it has no marker of its own, so the
            ' bind order is unaffected.
            sSQLQuery &= "         AND MRC_ANTITAKEN = 'Y' "
            sSQLQuery &= "ORDER BY ANTIBIOTICS.ANN_ORDER, ANTIBIOTICS.ANC_ALIAS "

            objOleDbCommand.CommandText = sSQLQuery

            Using DR As OleDbDataReader = objOleDbCommand.ExecuteReader
                oDataSet.Load(DR)
            End Using

            objOleDbConnection.Close()

            Return oDataSet
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name _
                & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                , ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            If Not objOleDbConnection Is Nothing Then
                objOleDbConnection.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Appends an unnamed VarChar parameter at the next position. Nothing is sent as an empty
    ''' string, and any other value is passed through Convert.ToString, so numbers and dates are
    ''' bound as text.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal command As OleDbCommand, ByVal value As Object)
        command.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(value Is Nothing, "", Convert.ToString(value))
    End Sub

    ''' <summary>
    ''' Splits a comma list, adds one bound parameter per item and returns the matching "?, ?"
    ''' placeholder text for an IN clause. A Nothing list is treated as an empty string and still
    ''' yields one item.
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal command As OleDbCommand, ByVal list As String) As String
        Dim placeholders As String = ""
        For Each item As String In If(list, "").Split(","c)
            Dim value As String = item.Trim()
            ' Items wrapped in single quotes are unwrapped and doubled quotes are collapsed. For
            ' example, " 'B''2' " trims to 'B''2', loses its outer quotes and binds as B'2, while
            ' an unquoted item is bound as trimmed.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            ' A separator is added before every item but the first, so three items give "?, ?, ?".
            If placeholders.Length > 0 Then placeholders &= ", "
            placeholders &= "?"
            AddTextParameter(command, value)
        Next
        Return placeholders
    End Function
End Class
