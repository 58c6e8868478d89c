' Saves one microbiology culture result inside a single OLE DB transaction, either inserting a new
' master record with freshly generated numbers or updating an existing one found by its serial
' number. Before any write it reads the check flag of the matching TESTRESULT row and stops if
' that flag is already 'Y'. Growth descriptions typed without a code are reused from, or added to,
' the growth master and linked to the specimen, and the resulting codes are written back onto the
' parameter object before the master row is built. The master row goes to MICROMAST and the
' antibiotic rows to MICRODETL; then the TESTRESULT row gets its entry, check, panic and hide
' flags, and unentered sibling rows may be deleted. The caller receives a short status string, and
' every statement commits or rolls back together.
Imports System.Globalization
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL


#Region " Save Microbiology Result "
    ''' <summary>
    ''' Returns "V" when the matching TESTRESULT row is already checked, "T" followed by the master
    ''' serial number after a commit, and "F" after any exception has been logged and rolled back.
    ''' RequiredAction "I" inserts and "U" updates. Any other non-empty value skips both master
    ''' branches but still updates TESTRESULT and commits. CompleteResult "Y" stamps the completion
    ''' date and user, CancelFurther "Y" deletes unentered rows of the same bill book and test
    ''' group, and chkWBKey takes part in choosing the TESTRESULT status. The passed object is
    ''' modified as the method runs: its numbers, growth codes and dates are filled in.
    ''' </summary>
    Public Function SaveMicrobiologyResult(ByVal _MicrobiologyParameters As MicrobiologyResultMaster, ByVal RequiredAction As String, Optional ByVal CancelFurther As String = "N", Optional ByVal CompleteResult As String = "N", Optional ByVal chkWBKey As String = "N") As String
        Dim _AppSettings As New AppSettings
        Dim sSqlQuery As String = ""
        Dim _OleCmd As OleDbCommand
        Dim _OleTran As OleDb.OleDbTransaction
        Dim _OleConn As New OleDbConnection
        _OleCmd = New OleDbCommand
        ' RetMsg receives the raw ExecuteScalar results for the generated numbers. After the
        ' serial step it keeps the full serial, and the insert branch later copies that serial
        ' into each antibiotic detail.
        Dim RetMsg As String = ""
        ' The connection is opened and the transaction begun before the Try, so a failure here is
        ' not caught or logged by the Catch below and propagates straight to the caller.
        _OleConn.ConnectionString = _AppSettings.GetConnectionString()
        _OleConn.Open()
        _OleCmd.Connection = _OleConn
        _OleTran = _OleConn.BeginTransaction()
        ' Every statement in the method runs through this one command bound to _OleTran, so the
        ' growth, master, detail and test-result writes commit or roll back as a unit.
        _OleCmd.Transaction = _OleTran
        Try
            ' An empty or Nothing action has length zero and falls through to the Throw at the
            ' end, so it is logged, rolled back and answered with "F".
            If Len(RequiredAction) > 0 Then
                With _MicrobiologyParameters

                    'Avoid double entry of Microobiology
                    sSqlQuery = "select nvl(TSC_CHECKED,'N') TSC_CHECKED from TESTRESULT  "
                    ' Bill book, bill number, test name and test group together select the
                    ' TESTRESULT row. The UPDATE near the end uses the same four-column key.
                    ' Single quotes are doubled so each value stays inside its SQL literal.
                    sSqlQuery = sSqlQuery & " WHERE BMC_SLNO = '" & Replace(.BillBookNo, "'", "''") & "' "
                    sSqlQuery = sSqlQuery & "AND BMC_CNT = '" & Replace(.BillNo, "'", "''") & "' "
                    sSqlQuery = sSqlQuery & "AND TSC_PDCODESUB = '" & Replace(.TestName, "'", "''") & "' "
                    sSqlQuery = sSqlQuery & "AND PD_CODE = '" & Replace(.TestGroup, "'", "''") & "' "
                    _OleCmd.CommandText = sSqlQuery
                    ' ExecuteScalar gives the first column of the first row, or Nothing when no
                    ' row matches. A missing TESTRESULT row therefore does not block the save, and
                    ' nvl turns a null flag into 'N'.
                    Dim _Verif As Object = _OleCmd.ExecuteScalar
                    If Not IsNothing(_Verif) Then
                        If _Verif.ToString = "Y" Then
                            ' This return happens before any write. The Finally block still
                            ' disposes the command and connection, and no commit is issued.
                            Return "V"
                        End If
                    End If
                    'Avoid double entry of Microobiology



                    If RequiredAction.Trim = "I" Then ' INSERT RECORD
                        ' EntryDate is set first because its year is passed to the serial-number
                        ' generator below.
                        .EntryDate = DateTime.Now
                        ' Get Microbiology No
                        sSqlQuery = "select gen_microno() from dual"
                        _OleCmd.CommandText = sSqlQuery
                        ' The scalar result is converted to a String. A Nothing result has length
                        ' zero and triggers the Throw, which rolls back everything done so far.
                        RetMsg = _OleCmd.ExecuteScalar
                        If Len(RetMsg) > 0 Then
                            .MicroNo = RetMsg.Trim()
                            ' RetMsg is cleared so the serial step starts from an empty value.
                            RetMsg = ""
                        Else
                            Throw (New Exception("Unable to continue save action"))
                        End If

                        ' Get Microbiology Serial No
                        sSqlQuery = "select substr(gen_microslno('" & Year(.EntryDate) & "', '" & Replace(.MultiHospitalCode.ToUpper, "'", "''") & "'),-8) from dual"
                        ' The serial query passes the entry year and the upper-cased hospital code
                        ' to gen_microslno, and substr(...,-8) keeps only the last 8 characters of
                        ' the result. The hospital code is then prefixed: for code "ab", the
                        ' serial becomes "AB" followed by those 8 characters.
                        _OleCmd.CommandText = sSqlQuery
                        RetMsg = _OleCmd.ExecuteScalar
                        RetMsg = .MultiHospitalCode.ToUpper & RetMsg
                        ' The prefix is added before this length test, so the test fails only when
                        ' both the hospital code and the returned text are empty.
                        If Len(RetMsg) > 0 Then
                            .SerialNo = RetMsg.Trim()
                        Else
                            Throw (New Exception("Unable to continue save action"))
                        End If

                        ' Growth Save Change Start
                        ' Check Whether Entered Growth is New Then Save Into GrowthMaster File
                        Dim strGrowth1, strGrowth2 As String
                        strGrowth1 = ""
                        strGrowth2 = ""
                        ' Each of the four growth slots below follows the same rule. A slot is
                        ' processed only when its code is blank and its description is not. The
                        ' trimmed upper-case description goes to GetGrowthDescription, and a
                        ' non-empty answer is taken as the code to use. Otherwise a new code is
                        ' obtained and inserted. Neither GetGrowthDescription nor GetMasterMaxNo
                        ' is given _OleCmd or _OleTran.
                        Dim aptDb As New ClassDbFunctions
                        ' Growth M I Start
                        If .GCML1Code.Trim = "" And .GCML1Desc.Trim <> "" Then
                            ' Because the description is trimmed and upper-cased first, " e. coli"
                            ' and "E. COLI" reach the lookup as the same argument.
                            strGrowth2 = GetGrowthDescription(.GCML1Desc.Trim.ToUpper)
                            If strGrowth2 = "" Then
                                ' The new GROWTH row stores the code from GetMasterMaxNo in both
                                ' GR_CODE and GRC_ALIAS, with status 'Y', the session user and the
                                ' database time.
                                strGrowth1 = aptDb.GetMasterMaxNo(.GCML1Desc.Trim.ToUpper, "GROWTH", "GR_CODE", 4, "")
                                sSqlQuery = "Insert Into GROWTH (GR_CODE,GRC_DESC,GRC_ALIAS,GRC_STATUS,US_CODE,GRD_EDDATE) Values ("
                                sSqlQuery = sSqlQuery & "'" & strGrowth1 & "',"
                                ' The user code is read from the current web request's session, so
                                ' this path needs an active HTTP request with a session.
                                sSqlQuery = sSqlQuery + "'" & Replace(.GCML1Desc.Trim.ToUpper, "'", "''") & "','" & strGrowth1 & "','Y','" & Replace(CStr(System.Web.HttpContext.Current.Session("UserCode")), "'", "''") & "',sysdate)"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                                ' Writing the code back onto the parameter object is what lets the
                                ' MICROMAST statement below store it in GR_CODE1.
                                .GCML1Code = strGrowth1
                                ' Save Into Specimen Growth
                                sSqlQuery = "Insert Into SPECIMENGROWTHLINK(SM_CODE, GR_CODE) Values ('" & Replace(.Specimen, "'", "''") & "', '" & strGrowth1 & "')"
                                ' A specimen-growth link row is added only for a newly created
                                ' growth. A reused existing code adds no link.
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                            Else
                                ' An existing growth is reused as is, and no rows are inserted for
                                ' this slot.
                                .GCML1Code = strGrowth2
                            End If
                        End If
                        ' Growth M I End
                        ' Growth M 2 Start
                        strGrowth2 = ""
                        ' Slot 2 follows the same procedure. The temporaries are reset first so a
                        ' code from slot 1 cannot carry over into this slot.
                        strGrowth1 = ""
                        If .GCML2Code.Trim = "" And .GCML2Desc.Trim <> "" Then
                            strGrowth2 = GetGrowthDescription(.GCML2Desc.Trim.ToUpper)
                            If strGrowth2 = "" Then
                                strGrowth1 = aptDb.GetMasterMaxNo(.GCML2Desc.Trim.ToUpper, "GROWTH", "GR_CODE", 4, "")
                                sSqlQuery = "Insert Into GROWTH (GR_CODE,GRC_DESC,GRC_ALIAS,GRC_STATUS,US_CODE,GRD_EDDATE) Values ("
                                sSqlQuery = sSqlQuery & "'" & strGrowth1 & "',"
                                sSqlQuery = sSqlQuery + "'" & Replace(.GCML2Desc.Trim.ToUpper, "'", "''") & "','" & strGrowth1 & "','Y','" & Replace(CStr(System.Web.HttpContext.Current.Session("UserCode")), "'", "''") & "',sysdate)"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                                ' This code feeds GR_CODE2 in the master insert.
                                .GCML2Code = strGrowth1
                                ' Save Into Specimen Growth
                                sSqlQuery = "Insert Into SPECIMENGROWTHLINK(SM_CODE, GR_CODE) Values ('" & Replace(.Specimen, "'", "''") & "', '" & strGrowth1 & "')"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                            Else
                                .GCML2Code = strGrowth2
                            End If
                        End If
                        ' Growth M 2 End
                        ' Growth 3 Start
                        strGrowth2 = ""
                        ' Slot 3 follows the same procedure, with the temporaries reset first.
                        strGrowth1 = ""
                        If .GCML3Code.Trim = "" And .GCML3Desc.Trim <> "" Then
                            strGrowth2 = GetGrowthDescription(.GCML3Desc.Trim.ToUpper)
                            If strGrowth2 = "" Then
                                strGrowth1 = aptDb.GetMasterMaxNo(.GCML3Desc.Trim.ToUpper, "GROWTH", "GR_CODE", 4, "")
                                sSqlQuery = "Insert Into GROWTH (GR_CODE,GRC_DESC,GRC_ALIAS,GRC_STATUS,US_CODE,GRD_EDDATE) Values ("
                                sSqlQuery = sSqlQuery & "'" & strGrowth1 & "',"
                                sSqlQuery = sSqlQuery + "'" & Replace(.GCML3Desc.Trim.ToUpper, "'", "''") & "','" & strGrowth1 & "','Y','" & Replace(CStr(System.Web.HttpContext.Current.Session("UserCode")), "'", "''") & "',sysdate)"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                                ' This code feeds GR_CODE3 in the master insert.
                                .GCML3Code = strGrowth1
                                ' Save Into Specimen Growth
                                sSqlQuery = "Insert Into SPECIMENGROWTHLINK(SM_CODE, GR_CODE) Values ('" & Replace(.Specimen, "'", "''") & "', '" & strGrowth1 & "')"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                            Else
                                .GCML3Code = strGrowth2
                            End If
                        End If
                        ' Growth 3 End
                        ' Growth 4 Start
                        strGrowth2 = ""
                        ' Slot 4 follows the same procedure, with the temporaries reset first.
                        strGrowth1 = ""
                        If .GCML4Code.Trim = "" And .GCML4Desc.Trim <> "" Then
                            strGrowth2 = GetGrowthDescription(.GCML4Desc.Trim.ToUpper)
                            If strGrowth2 = "" Then
                                strGrowth1 = aptDb.GetMasterMaxNo(.GCML4Desc.Trim.ToUpper, "GROWTH", "GR_CODE", 4, "")
                                sSqlQuery = "Insert Into GROWTH (GR_CODE,GRC_DESC,GRC_ALIAS,GRC_STATUS,US_CODE,GRD_EDDATE) Values ("
                                sSqlQuery = sSqlQuery & "'" & strGrowth1 & "',"
                                sSqlQuery = sSqlQuery + "'" & Replace(.GCML4Desc.Trim.ToUpper, "'", "''") & "','" & strGrowth1 & "','Y','" & Replace(CStr(System.Web.HttpContext.Current.Session("UserCode")), "'", "''") & "',sysdate)"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                                ' This code feeds GR_CODE4 in the master insert.
                                .GCML4Code = strGrowth1
                                ' Save Into Specimen Growth
                                sSqlQuery = "Insert Into SPECIMENGROWTHLINK(SM_CODE, GR_CODE) Values ('" & Replace(.Specimen, "'", "''") & "', '" & strGrowth1 & "')"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                            Else
                                .GCML4Code = strGrowth2
                            End If
                        End If
                        ' Growth 4 End
                        ' Growth Save Change End
                        ' Save the Result into Microbiology Master Table
                        sSqlQuery = "INSERT INTO MICROMAST (SM_CODE, "
                        ' The column list and the VALUES list are built in the same order and must
                        ' stay aligned: 31 fixed columns, then three completion columns, then
                        ' hospital code, culture report and verifier, 37 in all. Adding a column
                        ' means adding its value at the matching position below.
                        sSqlQuery = sSqlQuery & "MI_CODE, "
                        sSqlQuery = sSqlQuery & "MRC_SMEAR, "
                        sSqlQuery = sSqlQuery & "MRC_FLUIDTYPE, "
                        sSqlQuery = sSqlQuery & "MRC_LABNO, "
                        sSqlQuery = sSqlQuery & "MRD_RECEIPT, "
                        sSqlQuery = sSqlQuery & "OR_CODE1, "
                        sSqlQuery = sSqlQuery & "OR_CODE2, "
                        sSqlQuery = sSqlQuery & "OR_CODE3, "
                        sSqlQuery = sSqlQuery & "OR_CODE4, "
                        sSqlQuery = sSqlQuery & "GR_CODE1, "
                        sSqlQuery = sSqlQuery & "GR_CODE1_REMARKS, "
                        sSqlQuery = sSqlQuery & "GR_CODE2, "
                        sSqlQuery = sSqlQuery & "GR_CODE2_REMARKS, "
                        sSqlQuery = sSqlQuery & "GR_CODE3, "
                        sSqlQuery = sSqlQuery & "GR_CODE3_REMARKS, "
                        sSqlQuery = sSqlQuery & "GR_CODE4, "
                        sSqlQuery = sSqlQuery & "GR_CODE4_REMARKS, "
                        sSqlQuery = sSqlQuery & "MRC_REMARKS, "
                        ' MRC_DONE receives the lab technician, PD_CODE receives the test name,
                        ' MR_NO receives the micro number and MRC_SLNO receives the serial number,
                        ' as the VALUES order below shows.
                        sSqlQuery = sSqlQuery & "MRC_DONE, "
                        sSqlQuery = sSqlQuery & "OU_CODE, "
                        sSqlQuery = sSqlQuery & "BMC_SLNO, "
                        sSqlQuery = sSqlQuery & "PD_CODE, "
                        sSqlQuery = sSqlQuery & "US_CODE, "
                        sSqlQuery = sSqlQuery & "MRC_CANCEL, "
                        sSqlQuery = sSqlQuery & "MRC_PRINTED, "
                        sSqlQuery = sSqlQuery & "MRC_SLNO, "
                        sSqlQuery = sSqlQuery & "MR_NO, "
                        sSqlQuery = sSqlQuery & "MRD_DATE, "
                        sSqlQuery = sSqlQuery & "BMC_CNT, "
                        sSqlQuery = sSqlQuery & "MRD_EDDATE"
                        ' Both branches add the same three completion columns. Whether they get
                        ' real values or NULLs is decided when the values are appended further
                        ' down.
                        If CompleteResult.Trim = "Y" Then
                            sSqlQuery = sSqlQuery & "  ,MRC_RESULTCOMPLETED,MRD_RCOMPDATE,MRC_RCOMPUSCODE"
                        Else
                            sSqlQuery = sSqlQuery & "  ,MRC_RESULTCOMPLETED,MRD_RCOMPDATE,MRC_RCOMPUSCODE"
                        End If
                        sSqlQuery = sSqlQuery & " ,MRC_MHCODE ,MRC_CULTUREREPORT,MRC_CHECKDOCODE ) "
                        sSqlQuery = sSqlQuery & "VALUES ('" & Replace(.Specimen, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.Investigation, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.Smear, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.FluidType, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.LabNo, "'", "''") & "', "
                        ' ReceiptDate is formatted with the invariant culture as day/month/year
                        ' and 24-hour time, which matches the Oracle mask. The web server's
                        ' culture therefore cannot change the stored date; for example, 2:07:09 PM
                        ' is written as "14:07:09".
                        sSqlQuery = sSqlQuery & "TO_DATE ('" & .ReceiptDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                        sSqlQuery = sSqlQuery & "'" & Replace(.Organism1, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.Organism2, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.Organism3, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.Organism4, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.GCML1Code, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.GCML1Remarks, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.GCML2Code, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.GCML2Remarks, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.GCML3Code, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.GCML3Remarks, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.GCML4Code, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.GCML4Remarks, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.Remarks, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.LabTechnician, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.OutLet, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.BillBookNo, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.TestName, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.UserCode, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.WhetherCancelled, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.WhetherPrinted, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.SerialNo, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "'" & Replace(.MicroNo, "'", "''") & "', "
                        ' MRD_DATE takes the database server clock through sysdate, while
                        ' EntryDate on the object came from the web server clock.
                        sSqlQuery = sSqlQuery & " sysdate, "
                        sSqlQuery = sSqlQuery & "'" & Replace(.BillNo, "'", "''") & "', "
                        ' MRD_EDDATE stays NULL on insert; only the update branch stamps it.
                        sSqlQuery = sSqlQuery & "NULL"
                        ' With "Y", the flag, the server time and the session user are stored.
                        ' With any other value, the flag value itself (for example "N") is stored
                        ' with a null date and a null user.
                        If CompleteResult = "Y" Then
                            sSqlQuery = sSqlQuery & ",'" & Replace(CompleteResult.Trim, "'", "''") & "', "
                            sSqlQuery = sSqlQuery & " sysdate, "
                            sSqlQuery = sSqlQuery & "'" & Replace(System.Web.HttpContext.Current.Session("UserCode").ToString.Trim, "'", "''") & "'"
                        Else
                            sSqlQuery = sSqlQuery & ",'" & Replace(CompleteResult.Trim, "'", "''") & "', "
                            sSqlQuery = sSqlQuery & " NULL, "
                            sSqlQuery = sSqlQuery & "NULL"
                        End If

                        ' The final three values are the upper-cased hospital code, the culture
                        ' report and the verifier code, the last going into MRC_CHECKDOCODE.
                        ' CultureReport uses the instance Replace method, so a Nothing culture
                        ' report throws and the whole save rolls back.
                        sSqlQuery = sSqlQuery & " , '" & Replace(.MultiHospitalCode.ToUpper, "'", "''") & "'," & "'" & .CultureReport.Replace("'", "''") & "','" & Replace(.VerifyBy, "'", "''") & "' ) "
                        _OleCmd.CommandText = sSqlQuery
                        ' The master row is written before its details, and all of it stays
                        ' uncommitted until the commit at the end.
                        _OleCmd.ExecuteNonQuery()

                        ' Save the Result into Microbiology Detail Table
                        If .AntibioticList.Count > 0 Then
                            For Each _AntiObject As MicrobiologyResultDetail In .AntibioticList
                                With _AntiObject
                                    ' RetMsg still holds the full master serial built above, so
                                    ' each detail takes the same MRC_SLNO as its master row.
                                    .SerialNo = RetMsg.Trim()
                                    ' The detail row has 17 columns. MIC1-4 go to MRC_MIC1-4,
                                    ' Result1-4 to MRC_SEN1-4 and Zone1-4 to MRN_ZONE1-4. MRC_SEN5
                                    ' is always NULL, and MRD_EDDATE is NULL on insert.
                                    sSqlQuery = "INSERT INTO MICRODETL (MRC_MIC1, "
                                    sSqlQuery = sSqlQuery & "MRC_MIC2, "
                                    sSqlQuery = sSqlQuery & "MRC_MIC3, "
                                    sSqlQuery = sSqlQuery & "MRC_MIC4, "
                                    sSqlQuery = sSqlQuery & "MRC_SEN1, "
                                    sSqlQuery = sSqlQuery & "MRC_SEN2, "
                                    sSqlQuery = sSqlQuery & "MRC_SEN3, "
                                    sSqlQuery = sSqlQuery & "MRC_SEN4, "
                                    sSqlQuery = sSqlQuery & "MRN_ZONE1, "
                                    sSqlQuery = sSqlQuery & "MRN_ZONE2, "
                                    sSqlQuery = sSqlQuery & "MRN_ZONE3, "
                                    sSqlQuery = sSqlQuery & "MRN_ZONE4, "
                                    sSqlQuery = sSqlQuery & "MRC_SEN5, "
                                    sSqlQuery = sSqlQuery & "MRC_SLNO, "
                                    sSqlQuery = sSqlQuery & "AN_CODE, "
                                    sSqlQuery = sSqlQuery & "MRC_ANTITAKEN, "
                                    sSqlQuery = sSqlQuery & "MRD_EDDATE) "
                                    sSqlQuery = sSqlQuery & "VALUES ('" & Replace(.MIC1, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.MIC2, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.MIC3, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.MIC4, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Result1, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Result2, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Result3, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Result4, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Zone1, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Zone2, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Zone3, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Zone4, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "NULL, "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.SerialNo, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Antibiotic, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Antitaken, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "NULL "
                                    sSqlQuery = sSqlQuery & " )"
                                    _OleCmd.CommandText = sSqlQuery
                                    ' Each antibiotic gives one detail row. Nothing here checks
                                    ' for duplicate antibiotic codes within the list.
                                    _OleCmd.ExecuteNonQuery()
                                End With
                            Next

                        End If
                    ElseIf RequiredAction.Trim = "U" Then 'UPDATE RECORD
                        ' The update branch finds the master row only by the serial number already
                        ' on the object.
                        Dim _ExistcultureSerialNo As String = ""
                        ' The SQL below stamps MRD_EDDATE with sysdate rather than this value.
                        .EditDate = DateTime.Now
                        ' A blank serial stops the update with an exception, which is logged,
                        ' rolled back and answered with "F".
                        If Len(.SerialNo) > 0 Then
                            _ExistcultureSerialNo = .SerialNo
                        Else
                            Throw (New Exception("Unable to continue update action"))
                        End If

                        ' Growth Save Change Start
                        ' Check Whether Entered Growth is New Then Save Into GrowthMaster File
                        Dim strGrowth1, strGrowth2 As String
                        ' Growth M I Start
                        strGrowth1 = ""
                        strGrowth2 = ""
                        ' The growth handling repeats the insert branch's four-slot procedure, so
                        ' new descriptions entered while editing also reach the growth master.
                        Dim aptDb As New ClassDbFunctions
                        If .GCML1Code.Trim = "" And .GCML1Desc.Trim <> "" Then
                            strGrowth2 = GetGrowthDescription(.GCML1Desc.Trim.ToUpper)
                            If strGrowth2 = "" Then
                                strGrowth1 = aptDb.GetMasterMaxNo(.GCML1Desc.Trim.ToUpper, "GROWTH", "GR_CODE", 4, "")
                                sSqlQuery = "Insert Into GROWTH (GR_CODE,GRC_DESC,GRC_ALIAS,GRC_STATUS,US_CODE,GRD_EDDATE) Values ("
                                sSqlQuery = sSqlQuery & "'" & strGrowth1 & "',"
                                sSqlQuery = sSqlQuery + "'" & Replace(.GCML1Desc.Trim.ToUpper, "'", "''") & "','" & strGrowth1 & "','Y','" & Replace(CStr(System.Web.HttpContext.Current.Session("UserCode")), "'", "''") & "',sysdate)"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                                .GCML1Code = strGrowth1
                                ' Save Into Specimen Growth
                                sSqlQuery = "Insert Into SPECIMENGROWTHLINK(SM_CODE, GR_CODE) Values ('" & Replace(.Specimen, "'", "''") & "', '" & strGrowth1 & "')"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                            Else
                                .GCML1Code = strGrowth2
                            End If
                        End If
                        ' Growth M I End
                        ' Growth M 2 Start
                        strGrowth2 = ""
                        ' Slot 2, reset and handled as in the insert branch.
                        strGrowth1 = ""
                        If .GCML2Code.Trim = "" And .GCML2Desc.Trim <> "" Then
                            strGrowth2 = GetGrowthDescription(.GCML2Desc.Trim.ToUpper)
                            If strGrowth2 = "" Then
                                strGrowth1 = aptDb.GetMasterMaxNo(.GCML2Desc.Trim.ToUpper, "GROWTH", "GR_CODE", 4, "")
                                sSqlQuery = "Insert Into GROWTH (GR_CODE,GRC_DESC,GRC_ALIAS,GRC_STATUS,US_CODE,GRD_EDDATE) Values ("
                                sSqlQuery = sSqlQuery & "'" & strGrowth1 & "',"
                                sSqlQuery = sSqlQuery + "'" & Replace(.GCML2Desc.Trim.ToUpper, "'", "''") & "','" & strGrowth1 & "','Y','" & Replace(CStr(System.Web.HttpContext.Current.Session("UserCode")), "'", "''") & "',sysdate)"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                                .GCML2Code = strGrowth1
                                ' Save Into Specimen Growth
                                sSqlQuery = "Insert Into SPECIMENGROWTHLINK(SM_CODE, GR_CODE) Values ('" & Replace(.Specimen, "'", "''") & "', '" & strGrowth1 & "')"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                            Else
                                .GCML2Code = strGrowth2
                            End If
                        End If
                        ' Growth M 2 End
                        ' Growth 3 Start
                        strGrowth2 = ""
                        ' Slot 3, reset and handled as in the insert branch.
                        strGrowth1 = ""
                        If .GCML3Code.Trim = "" And .GCML3Desc.Trim <> "" Then
                            strGrowth2 = GetGrowthDescription(.GCML3Desc.Trim.ToUpper)
                            If strGrowth2 = "" Then
                                strGrowth1 = aptDb.GetMasterMaxNo(.GCML3Desc.Trim.ToUpper, "GROWTH", "GR_CODE", 4, "")
                                sSqlQuery = "Insert Into GROWTH (GR_CODE,GRC_DESC,GRC_ALIAS,GRC_STATUS,US_CODE,GRD_EDDATE) Values ("
                                sSqlQuery = sSqlQuery & "'" & strGrowth1 & "',"
                                sSqlQuery = sSqlQuery + "'" & Replace(.GCML3Desc.Trim.ToUpper, "'", "''") & "','" & strGrowth1 & "','Y','" & Replace(CStr(System.Web.HttpContext.Current.Session("UserCode")), "'", "''") & "',sysdate)"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                                .GCML3Code = strGrowth1
                                ' Save Into Specimen Growth
                                sSqlQuery = "Insert Into SPECIMENGROWTHLINK(SM_CODE, GR_CODE) Values ('" & Replace(.Specimen, "'", "''") & "', '" & strGrowth1 & "')"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                            Else
                                .GCML3Code = strGrowth2
                            End If
                        End If
                        ' Growth 3 End
                        ' Growth 4 Start
                        strGrowth2 = ""
                        ' Slot 4, reset and handled as in the insert branch.
                        strGrowth1 = ""
                        If .GCML4Code.Trim = "" And .GCML4Desc.Trim <> "" Then
                            strGrowth2 = GetGrowthDescription(.GCML4Desc.Trim.ToUpper)
                            If strGrowth2 = "" Then
                                strGrowth1 = aptDb.GetMasterMaxNo(.GCML4Desc.Trim.ToUpper, "GROWTH", "GR_CODE", 4, "")
                                sSqlQuery = "Insert Into GROWTH (GR_CODE,GRC_DESC,GRC_ALIAS,GRC_STATUS,US_CODE,GRD_EDDATE) Values ("
                                sSqlQuery = sSqlQuery & "'" & strGrowth1 & "',"
                                sSqlQuery = sSqlQuery + "'" & Replace(.GCML4Desc.Trim.ToUpper, "'", "''") & "','" & strGrowth1 & "','Y','" & Replace(CStr(System.Web.HttpContext.Current.Session("UserCode")), "'", "''") & "',sysdate)"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                                .GCML4Code = strGrowth1
                                ' Save Into Specimen Growth
                                sSqlQuery = "Insert Into SPECIMENGROWTHLINK(SM_CODE, GR_CODE) Values ('" & Replace(.Specimen, "'", "''") & "', '" & strGrowth1 & "')"
                                _OleCmd.CommandText = sSqlQuery
                                _OleCmd.ExecuteNonQuery()
                            Else
                                .GCML4Code = strGrowth2
                            End If
                        End If
                        ' Growth 4 End
                        ' Growth Save Change End

                        sSqlQuery = "UPDATE MICROMAST "
                        ' The UPDATE rewrites specimen, investigation, smear, fluid type, lab
                        ' number, receipt, organisms, growths, remarks and technician. Columns set
                        ' only at insert keep their original values: outlet, bill book, test name,
                        ' user, cancel and printed flags, micro number, MRD_DATE, bill number and
                        ' hospital code.
                        sSqlQuery = sSqlQuery & "SET SM_CODE = '" & Replace(.Specimen, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "MI_CODE = '" & Replace(.Investigation, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "MRC_SMEAR = '" & Replace(.Smear, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "MRC_FLUIDTYPE = '" & Replace(.FluidType, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "MRC_LABNO = '" & Replace(.LabNo, "'", "''") & "', "
                        ' This uses the same invariant day/month/year 24-hour format and Oracle
                        ' mask as the insert.
                        sSqlQuery = sSqlQuery & "MRD_RECEIPT =  TO_DATE ('" & .ReceiptDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                        sSqlQuery = sSqlQuery & "OR_CODE1 = '" & Replace(.Organism1, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "OR_CODE2 = '" & Replace(.Organism2, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "OR_CODE3 = '" & Replace(.Organism3, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "OR_CODE4 = '" & Replace(.Organism4, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "GR_CODE1 = '" & Replace(.GCML1Code, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "GR_CODE1_REMARKS = '" & Replace(.GCML1Remarks, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "GR_CODE2 = '" & Replace(.GCML2Code, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "GR_CODE2_REMARKS = '" & Replace(.GCML2Remarks, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "GR_CODE3 = '" & Replace(.GCML3Code, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "GR_CODE3_REMARKS = '" & Replace(.GCML3Remarks, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "GR_CODE4 = '" & Replace(.GCML4Code, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "GR_CODE4_REMARKS = '" & Replace(.GCML4Remarks, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "MRC_REMARKS = '" & Replace(.Remarks, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "MRC_DONE = '" & Replace(.LabTechnician, "'", "''") & "', "

                        ' MRD_EDDATE has no trailing comma, so each fragment that follows must
                        ' begin with a comma.
                        sSqlQuery = sSqlQuery & " MRD_EDDATE= sysdate  "
                        ' A trimmed "Y" stamps completion. Any other value writes the flag and
                        ' clears the date and user, so saving with "N" removes an earlier
                        ' completion stamp.
                        If CompleteResult.Trim = "Y" Then
                            sSqlQuery = sSqlQuery & "    ,MRC_RESULTCOMPLETED = '" & Replace(CompleteResult.Trim, "'", "''") & "',"
                            sSqlQuery = sSqlQuery & "    MRD_RCOMPDATE = sysdate,"
                            sSqlQuery = sSqlQuery & "    MRC_RCOMPUSCODE = '" & Replace(System.Web.HttpContext.Current.Session("UserCode").ToString.Trim, "'", "''") & "'"
                        Else
                            sSqlQuery = sSqlQuery & "    ,MRC_RESULTCOMPLETED = '" & Replace(CompleteResult.Trim, "'", "''") & "',"
                            sSqlQuery = sSqlQuery & "    MRD_RCOMPDATE = NULL,"
                            sSqlQuery = sSqlQuery & "    MRC_RCOMPUSCODE = NULL   "
                        End If

                        ' CultureReport is again an instance Replace call, so it must not be
                        ' Nothing.
                        sSqlQuery = sSqlQuery & " ,MRC_CULTUREREPORT = '" & .CultureReport.Replace("'", "''") & "' ,"
                        sSqlQuery = sSqlQuery & " MRC_CHECKDOCODE='" & Replace(.VerifyBy, "'", "''") & "' "


                        ' Only MRC_SLNO is matched. If no row has this serial, the update affects
                        ' zero rows without an error and the remaining steps still run.
                        sSqlQuery = sSqlQuery & "  WHERE MRC_SLNO = '" & Replace(_ExistcultureSerialNo, "'", "''") & "'"
                        _OleCmd.CommandText = sSqlQuery
                        _OleCmd.ExecuteNonQuery()
                        ' Details are replaced wholesale: every row for the serial is deleted and
                        ' the list is reinserted. The list must therefore hold the complete set,
                        ' and an empty list leaves the master with no details.
                        sSqlQuery = "Delete MICRODETL where MRC_SLNO='" & Replace(_ExistcultureSerialNo, "'", "''") & "'"
                        _OleCmd.CommandText = sSqlQuery
                        _OleCmd.ExecuteNonQuery()

                        ' Save the Result into Microbiology Detail Table
                        If .AntibioticList.Count > 0 Then
                            For Each _AntiObject As MicrobiologyResultDetail In .AntibioticList
                                With _AntiObject
                                    ' This EditDate is set on the object, but the row itself gets
                                    ' sysdate in MRD_EDDATE.
                                    .EditDate = DateTime.Now
                                    sSqlQuery = "INSERT INTO MICRODETL (MRC_MIC1, "
                                    sSqlQuery = sSqlQuery & "MRC_MIC2, "
                                    sSqlQuery = sSqlQuery & "MRC_MIC3, "
                                    sSqlQuery = sSqlQuery & "MRC_MIC4, "
                                    sSqlQuery = sSqlQuery & "MRC_SEN1, "
                                    sSqlQuery = sSqlQuery & "MRC_SEN2, "
                                    sSqlQuery = sSqlQuery & "MRC_SEN3, "
                                    sSqlQuery = sSqlQuery & "MRC_SEN4, "
                                    sSqlQuery = sSqlQuery & "MRN_ZONE1, "
                                    sSqlQuery = sSqlQuery & "MRN_ZONE2, "
                                    sSqlQuery = sSqlQuery & "MRN_ZONE3, "
                                    sSqlQuery = sSqlQuery & "MRN_ZONE4, "
                                    sSqlQuery = sSqlQuery & "MRC_SEN5, "
                                    sSqlQuery = sSqlQuery & "MRC_SLNO, "
                                    sSqlQuery = sSqlQuery & "AN_CODE, "
                                    sSqlQuery = sSqlQuery & "MRC_ANTITAKEN, "
                                    sSqlQuery = sSqlQuery & "MRD_EDDATE) "
                                    sSqlQuery = sSqlQuery & "VALUES ('" & Replace(.MIC1, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.MIC2, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.MIC3, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.MIC4, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Result1, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Result2, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Result3, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Result4, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Zone1, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Zone2, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Zone3, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Zone4, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "NULL, "
                                    ' The existing master serial is used here, not the detail
                                    ' object's own SerialNo, so reinserted rows always attach to
                                    ' the master being updated.
                                    sSqlQuery = sSqlQuery & "'" & Replace(_ExistcultureSerialNo, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Antibiotic, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & "'" & Replace(.Antitaken, "'", "''") & "', "
                                    sSqlQuery = sSqlQuery & " sysdate ) "
                                    _OleCmd.CommandText = sSqlQuery
                                    _OleCmd.ExecuteNonQuery()
                                End With
                            Next
                        End If

                    End If

                    ' Insert / Update the Result into Testresult Table
                    sSqlQuery = "UPDATE TESTRESULT "
                    ' This runs after either branch, and also for any other non-empty action. It
                    ' uses the same four-column key as the duplicate check at the top.
                    sSqlQuery = sSqlQuery & "SET TSC_PREPUSCODE = '" & Replace(.UserCode, "'", "''") & "', "
                    sSqlQuery = sSqlQuery & "LT_CODE = '" & Replace(.LabTechnician, "'", "''") & "', "
                    sSqlQuery = sSqlQuery & "TSC_ABNORMAL = '" & Replace(.Tsc_Abnormal, "'", "''") & "' , "

                    'CAP Changes
                    sSqlQuery = sSqlQuery & "TSC_PANIC = '" & Replace(.Tsc_Panic, "'", "''") & "' , "
                    ' For a DateTime, Nothing means DateTime.MinValue, so an unset panic date
                    ' writes NULL. Only the day part is stored, because both the format and the
                    ' mask omit the time.
                    If .Tsc_PanicDate <> Nothing Then
                        sSqlQuery = sSqlQuery & "TSD_PANICINFODATE=TO_DATE ('" & .Tsc_PanicDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy'), "
                    Else
                        sSqlQuery = sSqlQuery & "TSD_PANICINFODATE=NULL,"
                    End If
                    ' Tsc_PanicDetails uses the instance Replace method, so it must not be
                    ' Nothing.
                    sSqlQuery = sSqlQuery & "TSC_PANICTOWHOM= '" & .Tsc_PanicDetails.Replace("'", "''") & "',"
                    'CAP Changes
                    If .ProvisionalResult = "P" Then
                        ' The status branches are tested in order and the first match wins. "P"
                        ' marks the result entered and provisionally checked, records the
                        ' provisional user and date, and clears the checker fields.
                        sSqlQuery = sSqlQuery & "TSC_ENTERED = 'Y', "
                        sSqlQuery = sSqlQuery & "TSC_CHECKED = 'P', "
                        sSqlQuery = sSqlQuery & "TSD_ENTDATE = sysdate, "
                        sSqlQuery = sSqlQuery & "TSC_PROVRESULT_USCODE = '" & Replace(.UserCode, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "TSD_PROVRESULT_DATE = sysdate, "
                        sSqlQuery = sSqlQuery & "TSC_CHEKUSCODE = '', "
                        sSqlQuery = sSqlQuery & "TSD_CHECKDATE = NULL, "
                    ElseIf .ProvisionalResult = "Y" Then
                        ' "Y" marks the result entered and checked in one step, records the user
                        ' as checker and clears the provisional fields.
                        sSqlQuery = sSqlQuery & "TSC_ENTERED = 'Y', "
                        sSqlQuery = sSqlQuery & "TSC_CHECKED = 'Y', "
                        sSqlQuery = sSqlQuery & "TSD_ENTDATE = sysdate, "
                        sSqlQuery = sSqlQuery & "TSC_PROVRESULT_USCODE = '', "
                        sSqlQuery = sSqlQuery & "TSD_PROVRESULT_DATE = NULL, "
                        sSqlQuery = sSqlQuery & "TSC_CHEKUSCODE = '" & Replace(.UserCode, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "TSD_CHECKDATE = sysdate, "
                    ElseIf CompleteResult = "Y" And chkWBKey = "Y" Then
                        ' Example: ProvisionalResult "N", CompleteResult "Y" and chkWBKey "Y"
                        ' match this branch before the "N"/"Y" branch below. The row is marked
                        ' entered 'Y' and unchecked, and the user is recorded as checker.
                        sSqlQuery = sSqlQuery & "TSC_ENTERED = 'Y', "
                        sSqlQuery = sSqlQuery & "TSC_CHECKED = 'N', "
                        sSqlQuery = sSqlQuery & "TSD_ENTDATE = sysdate, "
                        sSqlQuery = sSqlQuery & "TSC_PROVRESULT_USCODE = '', "
                        sSqlQuery = sSqlQuery & "TSD_PROVRESULT_DATE = NULL, "
                        sSqlQuery = sSqlQuery & "TSC_CHEKUSCODE = '" & Replace(.UserCode, "'", "''") & "', "
                        sSqlQuery = sSqlQuery & "TSD_CHECKDATE = sysdate, "
                    ElseIf .ProvisionalResult = "N" And chkWBKey = "Y" Then
                        ' This marks the row not entered, which makes it one of the rows the
                        ' CancelFurther delete below can remove.
                        sSqlQuery = sSqlQuery & "TSC_ENTERED = 'N', "
                        sSqlQuery = sSqlQuery & "TSC_CHECKED = 'N', "
                        sSqlQuery = sSqlQuery & "TSD_ENTDATE = sysdate, "
                        sSqlQuery = sSqlQuery & "TSC_PROVRESULT_USCODE = '', "
                        sSqlQuery = sSqlQuery & "TSD_PROVRESULT_DATE = NULL, "
                        sSqlQuery = sSqlQuery & "TSC_CHEKUSCODE = '', "
                        sSqlQuery = sSqlQuery & "TSD_CHECKDATE = NULL, "
                    ElseIf .ProvisionalResult = "N" And chkWBKey = "N" Then
                        ' This is the default when chkWBKey is "N": the row is entered but
                        ' unchecked, with both provisional and checker fields cleared.
                        sSqlQuery = sSqlQuery & "TSC_ENTERED = 'Y', "
                        sSqlQuery = sSqlQuery & "TSC_CHECKED = 'N', "
                        sSqlQuery = sSqlQuery & "TSD_ENTDATE = sysdate, "
                        sSqlQuery = sSqlQuery & "TSC_PROVRESULT_USCODE = '', "
                        sSqlQuery = sSqlQuery & "TSD_PROVRESULT_DATE = NULL, "
                        sSqlQuery = sSqlQuery & "TSC_CHEKUSCODE = '', "
                        sSqlQuery = sSqlQuery & "TSD_CHECKDATE = NULL, "
                    ElseIf CompleteResult = "N" And chkWBKey = "Y" Then
                        ' This branch is reached only when ProvisionalResult is not "P", "Y" or
                        ' "N". If no branch matches, the entry and check columns are left
                        ' unchanged.
                        sSqlQuery = sSqlQuery & "TSC_ENTERED = 'N', "
                        sSqlQuery = sSqlQuery & "TSC_CHECKED = 'N', "
                        sSqlQuery = sSqlQuery & "TSD_ENTDATE = sysdate, "
                        sSqlQuery = sSqlQuery & "TSC_PROVRESULT_USCODE = '', "
                        sSqlQuery = sSqlQuery & "TSD_PROVRESULT_DATE = NULL, "
                        sSqlQuery = sSqlQuery & "TSC_CHEKUSCODE = '', "
                        sSqlQuery = sSqlQuery & "TSD_CHECKDATE = NULL, "
                    End If
                    ' Every fragment above ends with a comma, so TSC_RESULTHIDE is the last SET
                    ' item. A HideResult value other than "Y" or "N" adds nothing here.
                    If .HideResult = "Y" Then
                        sSqlQuery = sSqlQuery & "TSC_RESULTHIDE = 'Y' "
                    ElseIf .HideResult = "N" Then
                        sSqlQuery = sSqlQuery & "TSC_RESULTHIDE = 'N' "
                    End If
                    ' The WHERE clause uses the same key as the duplicate check, so only the row
                    ' that was checked at the start is updated.
                    sSqlQuery = sSqlQuery & " WHERE BMC_SLNO = '" & Replace(.BillBookNo, "'", "''") & "' "
                    sSqlQuery = sSqlQuery & " AND BMC_CNT = '" & Replace(.BillNo, "'", "''") & "' "
                    sSqlQuery = sSqlQuery & " AND TSC_PDCODESUB = '" & Replace(.TestName, "'", "''") & "' "
                    sSqlQuery = sSqlQuery & " AND PD_CODE = '" & Replace(.TestGroup, "'", "''") & "' "
                    _OleCmd.CommandText = sSqlQuery
                    _OleCmd.ExecuteNonQuery()

                    ' The delete removes TESTRESULT rows of the same bill book and test group
                    ' whose TSC_ENTERED is null or 'N', across all bill numbers and test names. It
                    ' runs after the update, so the current row survives only if it was just
                    ' marked entered 'Y'.
                    If CancelFurther = "Y" Then
                        sSqlQuery = "DELETE TESTRESULT "
                        sSqlQuery = sSqlQuery & " WHERE BMC_SLNO = '" & Replace(.BillBookNo, "'", "''") & "' AND PD_CODE = '" & Replace(.TestGroup, "'", "''") & "' AND NVL(TSC_ENTERED,'N')='N'"
                        _OleCmd.CommandText = sSqlQuery
                        _OleCmd.ExecuteNonQuery()
                    End If
                End With

                ' The commit comes only after every statement has succeeded. Closing here is
                ' followed by disposal in Finally.
                _OleTran.Commit()
                _OleConn.Close()
                ' On insert this is the newly generated serial, and on update it is the serial
                ' that was passed in.
                Return "T" & _MicrobiologyParameters.SerialNo
            Else
                Throw (New Exception("Unable to continue save action"))
            End If
        Catch ex As Exception
            ' The log entry records the class and method names, the exception message and the
            ' request's raw URL, and it is written before the rollback.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl.ToString & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The rollback undoes every statement run through _OleCmd, including any growth rows
            ' and links created earlier.
            _OleTran.Rollback()
            ' "F" carries no detail; the reason is available only in the log.
            Return "F"
        Finally
            ' Finally runs on every exit path, including the early "V" return and the "F" return.
            _OleCmd.Dispose()
            _OleConn.Dispose()
        End Try
    End Function
#End Region

End Class
