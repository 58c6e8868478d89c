Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.OleDb
Imports System.Globalization


Partial Public Class LabResultDAL
    ''' <summary>
    ''' Returns V when the test is already checked, T followed by the serial on success, or F after
    ''' any exception. CancelFurther Y deletes the bill's unentered test rows in the same group.
    ''' CompleteResult Y stamps the master row as completed by the session user. chkWBKey changes
    ''' the TESTRESULT flags when the result is neither provisional nor checked.
    ''' </summary>
    Public Function SaveMicrobiologyResultType7(ByVal _MicrobiologyParameters As MicrobiologyResultMaster, ByVal RequiredAction As String, Optional ByVal CancelFurther As String = "N", Optional ByVal CompleteResult As String = "N", Optional ByVal chkWBKey As String = "N") As String
        Dim oconfig As AppSettings = New AppSettings
        Dim _oledbconnection As OleDbConnection = New OleDbConnection
        Dim _command As OleDbCommand = New OleDbCommand
        Dim _OleDbTransaction As OleDbTransaction
        ' Stays at the default DateTime unless a type-7 receipt string is supplied and parsed
        ' below.
        Dim dt_thisReceiptTime As DateTime = Nothing
        Dim _query As String = ""
        ' Holds both generated numbers in turn; on the insert path it ends up holding the prefixed
        ' serial, which the child rows copy.
        Dim GeneratedSerialNo As String
        GeneratedSerialNo = ""
        _oledbconnection.ConnectionString = oconfig.GetConnectionString
        ' Opening the connection and beginning the transaction happen outside the Try, so a
        ' connection failure propagates to the caller instead of producing F.
        _oledbconnection.Open()
        _command.Connection = _oledbconnection
        _OleDbTransaction = _oledbconnection.BeginTransaction()
        ' One command object runs every statement, so each new statement starts by clearing
        ' parameters. The first query skips that step because the command is still new.
        _command.Transaction = _OleDbTransaction

        Try
            ' An empty action goes to the Else, which throws, so the Catch logs it and the method
            ' returns F.
            If Len(RequiredAction) > 0 Then
                With _MicrobiologyParameters
                    ' This check reads the target test row's checked flag before any write. DTO
                    ' values map to columns as BillBookNo to BMC_SLNO, BillNo to BMC_CNT, TestName
                    ' to TSC_PDCODESUB and TestGroup to PD_CODE. The final TESTRESULT update uses
                    ' the same mapping.
                    _query = "select nvl(TSC_CHECKED,'N') TSC_CHECKED from TESTRESULT  "
                    _query += " WHERE BMC_SLNO = ? "
                    ' If(x, "") sends an empty string wherever a property is Nothing; this pattern
                    ' repeats for most string values below.
                    _command.Parameters.AddWithValue("?", If(.BillBookNo, ""))
                    _query += "AND BMC_CNT = ? "
                    _command.Parameters.AddWithValue("?", If(.BillNo, ""))
                    _query += "AND TSC_PDCODESUB = ? "
                    _command.Parameters.AddWithValue("?", If(.TestName, ""))
                    _query += "AND PD_CODE = ? "
                    _command.Parameters.AddWithValue("?", If(.TestGroup, ""))

                    _command.CommandText = _query
                    ' ExecuteScalar gives the first column of the first row, or Nothing when no
                    ' row matches; with no row the save continues.
                    Dim resultvalidation As Object = _command.ExecuteScalar
                    ' Only exactly Y stops the save; P, N or a null flag, which NVL reports as N,
                    ' let it proceed.
                    If Not IsNothing(resultvalidation) AndAlso resultvalidation.ToString = "Y" Then

                        ' V leaves without commit or rollback, with nothing yet written; the
                        ' Finally block disposes the command and connection.
                        Return "V"
                    End If


                    ' Incoming date strings are read in en-GB order, day before month, so text
                    ' starting 05/06 means 5 June.
                    Dim dtFormat As System.Globalization.DateTimeFormatInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").DateTimeFormat

                    Dim dt_ReportGeneratedTimedd As DateTime = Nothing

                    ' The report time is parsed once here and reused by both insert and update;
                    ' text that does not parse throws, and the method returns F.
                    If (Not .ReportGeneratedTimeAsString Is Nothing) AndAlso (.ReportGeneratedTimeAsString) <> "" Then
                        dt_ReportGeneratedTimedd = Convert.ToDateTime(.ReportGeneratedTimeAsString, dtFormat)
                    End If

                    ' Receipt text is parsed only for type 7; other types take the DateTime
                    ' ReceiptDate instead.
                    If .MicrobiologyParamterType = "7" AndAlso (Not .ReceiptDateTime Is Nothing) AndAlso .ReceiptDateTime <> "" Then
                        dt_thisReceiptTime = Convert.ToDateTime(.ReceiptDateTime, dtFormat)
                    End If


                    If RequiredAction.Trim = "I" Then
                        .EntryDate = Date.Now
                        'Generate New Micro No
                        _command.Parameters.Clear()
                        ' gen_microno supplies the number stored in MR_NO; an empty result aborts
                        ' the save through the exception below.
                        _query = "select gen_microno() from dual"
                        _command.CommandText = _query
                        GeneratedSerialNo = _command.ExecuteScalar

                        If Len(GeneratedSerialNo) > 0 Then
                            .MicroNo = GeneratedSerialNo.Trim
                            GeneratedSerialNo = ""
                        Else
                            Throw New Exception("Unable to continue save action")
                        End If
                        _command.Parameters.Clear()
                        _query = "select substr(gen_microslno(?, ?),-8) from dual"
                        ' EntryDate was set to the current time just above, so the year passed is
                        ' the current year.
                        _command.Parameters.AddWithValue("?", Year(.EntryDate))
                        _command.Parameters.AddWithValue("?", .MultiHospitalCode.ToUpper())
                        _command.CommandText = _query
                        GeneratedSerialNo = _command.ExecuteScalar
                        ' Only the last 8 characters of the function result are kept, with the
                        ' upper-cased hospital code in front. For example, code ab and a result
                        ' ending 00001234 give AB00001234. This value becomes MRC_SLNO and is the
                        ' serial returned to the caller.
                        GeneratedSerialNo = .MultiHospitalCode.ToUpper() + GeneratedSerialNo
                        If Len(GeneratedSerialNo) > 0 Then
                            .SerialNo = GeneratedSerialNo.Trim
                        Else
                            Throw New Exception("Unable to continue save action")
                        End If


                        ' Clears the two parameters left by the serial query before the insert
                        ' builds its own.
                        _command.Parameters.Clear()
                        _query = "INSERT INTO MICROMAST (SM_CODE, "
                        _query = _query & "MI_CODE, "
                        _query = _query & "MRC_SMEAR, "
                        _query = _query & "MRC_FLUIDTYPE, "
                        _query = _query & "MRC_LABNO, "
                        _query = _query & "MRD_RECEIPT, "
                        _query = _query & "OR_CODE1, "
                        _query = _query & "OR_CODE2, "
                        _query = _query & "OR_CODE3, "
                        _query = _query & "OR_CODE4, "
                        _query = _query & "GR_CODE1, "
                        _query = _query & "GR_CODE1_REMARKS, "
                        _query = _query & "GR_CODE2, "
                        _query = _query & "GR_CODE2_REMARKS, "
                        _query = _query & "GR_CODE3, "
                        _query = _query & "GR_CODE3_REMARKS, "
                        _query = _query & "GR_CODE4, "
                        _query = _query & "GR_CODE4_REMARKS, "
                        _query = _query & "MRC_REMARKS, "
                        _query = _query & "MRC_DONE, "
                        _query = _query & "OU_CODE, "
                        _query = _query & "BMC_SLNO, "
                        _query = _query & "PD_CODE, "
                        _query = _query & "US_CODE, "
                        _query = _query & "MRC_CANCEL, "
                        _query = _query & "MRC_PRINTED, "
                        _query = _query & "MRC_SLNO, "
                        _query = _query & "MR_NO, "
                        _query = _query & "MRD_DATE, "
                        _query = _query & "BMC_CNT, "
                        _query = _query & "MRD_EDDATE"
                        ' Both branches add the same three completion columns, so the column list
                        ' never depends on CompleteResult; only the values supplied further down
                        ' differ.
                        If CompleteResult.Trim = "Y" Then
                            _query = _query & "  ,MRC_RESULTCOMPLETED,MRD_RCOMPDATE,MRC_RCOMPUSCODE"
                        Else
                            _query = _query & "  ,MRC_RESULTCOMPLETED,MRD_RCOMPDATE,MRC_RCOMPUSCODE"
                        End If
                        ' Type 7 adds sixteen columns. The VALUES list adds exactly sixteen
                        ' entries in the same order under the same condition, so the two must
                        ' change together.
                        If .MicrobiologyParamterType = "7" Then
                            _query = _query & " ,ST_CODE,  MRN_SAMPLEVOL, MRC_ANATOMICODE, MRC_RESULTSTATUS, MRD_RESULTTIME, MRC_MSCOPYCODE, "
                            _query = _query & " MRC_PUSCELLCODE, MRC_EPITHCODE, MRC_GSTAINCODE, MRC_ZIEHLCODE, MRC_GRADECODE,"
                            _query = _query & " MRC_CULTURE, MRC_ISOLATION,MRC_COMMENTS,MRC_FSTIANCODE,MRC_SSTIANCODE"
                        End If


                        _query = _query & "   ) "

                        _query = _query & "VALUES (?, "
                        _command.Parameters.AddWithValue("?", If(.Specimen, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.Investigation, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.Smear, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.FluidType, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.LabNo, ""))
                        If .MicrobiologyParamterType = "7" Then
                            ' For type 7 the receipt time goes as a 12-hour string. The invariant
                            ' culture makes the designator AM or PM, matching the TO_DATE mask, so
                            ' 14:05:09 is sent as 02:05:09 PM. Other types send ReceiptDate in
                            ' 24-hour form to an HH24 mask.
                            _query = _query & "TO_DATE(?,'dd/MM/yyyy hh:mi:ss PM'), "
                            _command.Parameters.AddWithValue("?", dt_thisReceiptTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                        Else
                            _query = _query & "TO_DATE (?,  'dd/MM/yyyy HH24:mi:ss'), "
                            _command.Parameters.AddWithValue("?", .ReceiptDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))

                        End If

                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.Organism1, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.Organism2, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.Organism3, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.Organism4, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.GCML1Code, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.GCML1Remarks, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.GCML2Code, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.GCML2Remarks, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.GCML3Code, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.GCML3Remarks, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.GCML4Code, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.GCML4Remarks, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.Remarks, ""))
                        _query = _query & "?, "
                        ' MRC_DONE takes LabTechnician, the same value written to
                        ' TESTRESULT.LT_CODE at the end.
                        _command.Parameters.AddWithValue("?", If(.LabTechnician, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.OutLet, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.BillBookNo, ""))
                        _query = _query & "?, "
                        ' PD_CODE in MICROMAST receives TestName, the value that TESTRESULT
                        ' queries here match against TSC_PDCODESUB.
                        _command.Parameters.AddWithValue("?", If(.TestName, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.UserCode, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.WhetherCancelled, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.WhetherPrinted, ""))
                        _query = _query & "?, "
                        ' SerialNo and MicroNo were filled in from the generated numbers above, so
                        ' these markers carry the new identifiers.
                        _command.Parameters.AddWithValue("?", If(.SerialNo, ""))
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.MicroNo, ""))
                        ' MRD_DATE takes the database clock. MRD_EDDATE, last in the fixed column
                        ' list, is written as NULL on insert.
                        _query = _query & " sysdate, "
                        _query = _query & "?, "
                        _command.Parameters.AddWithValue("?", If(.BillNo, ""))
                        _query = _query & "NULL"
                        ' With Y the row is stamped completed, with the database time and the
                        ' UserCode held in the web session, so the call needs that session value.
                        ' Any other text is stored as the flag with a NULL date and user. The
                        ' untrimmed comparison here differs from the trimmed one used for the
                        ' column list.
                        If CompleteResult = "Y" Then
                            _query = _query & ",?, "
                            _command.Parameters.AddWithValue("?", CompleteResult.Trim)

                            _query = _query & " sysdate, "

                            _query = _query & "?"
                            _command.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode").ToString.Trim)

                        Else
                            _query = _query & ",?, "
                            _command.Parameters.AddWithValue("?", CompleteResult.Trim)
                            _query = _query & " NULL, "
                            _query = _query & "NULL"
                        End If

                        If .MicrobiologyParamterType = "7" Then
                            ' SampleVolume is bound as it stands, without the empty-string
                            ' fallback the text fields get.
                            _query = _query & ",?, ?, ?, ?,"
                            _command.Parameters.AddWithValue("?", If(.SpecimenType, ""))
                            _command.Parameters.AddWithValue("?", .SampleVolume)
                            _command.Parameters.AddWithValue("?", If(.AnatomicalSite, ""))
                            _command.Parameters.AddWithValue("?", If(.ReportStatus, ""))


                            ' With no report time the insert writes NULL, so the type-7 value list
                            ' still has sixteen entries.
                            If (Not .ReportGeneratedTimeAsString Is Nothing) AndAlso (.ReportGeneratedTimeAsString) <> "" Then
                                _query = _query & " TO_DATE(?, 'dd/MM/yyyy hh:mi:ss PM'), "
                                _command.Parameters.AddWithValue("?", dt_ReportGeneratedTimedd.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                            Else
                                _query = _query & " NULL , "
                            End If
                            _query = _query & "?, ?, ?, ?, "
                            _command.Parameters.AddWithValue("?", If(.Microscopy, ""))
                            _command.Parameters.AddWithValue("?", If(.PusCells, ""))
                            _command.Parameters.AddWithValue("?", If(.EpithelialCells, ""))
                            _command.Parameters.AddWithValue("?", If(.GramStain, ""))
                            _query = _query & "?, ?, ?,?,?,?,?"
                            _command.Parameters.AddWithValue("?", If(.ZiehlNeelsen, ""))
                            _command.Parameters.AddWithValue("?", If(.Grading, ""))
                            _command.Parameters.AddWithValue("?", If(.Culture, ""))
                            _command.Parameters.AddWithValue("?", If(.Isolation, ""))
                            _command.Parameters.AddWithValue("?", If(.Comments, ""))
                            _command.Parameters.AddWithValue("?", If(.FlouresantStain, ""))
                            _command.Parameters.AddWithValue("?", If(.SpecialStain, ""))

                        End If

                        _query = _query & "  ) "

                        ' A failure in this insert throws to the Catch, which rolls back the
                        ' transaction so no partial master row remains.
                        _command.CommandText = _query
                        _command.ExecuteNonQuery()

                        ' Each antibiotic item becomes one MICRODETL row tied to the master by the
                        ' new serial. Overwriting the item's SerialNo also leaves the serial on
                        ' the caller's objects.
                        If .AntibioticList.Count > 0 Then
                            For Each item As MicrobiologyResultDetail In .AntibioticList
                                With item
                                    .SerialNo = GeneratedSerialNo.Trim
                                    _command.Parameters.Clear()
                                    _query = "INSERT INTO MICRODETL (MRC_MIC1, "
                                    _query = _query & "MRC_MIC2, "
                                    _query = _query & "MRC_MIC3, "
                                    _query = _query & "MRC_MIC4, "
                                    _query = _query & "MRC_SEN1, "
                                    _query = _query & "MRC_SEN2, "
                                    _query = _query & "MRC_SEN3, "
                                    _query = _query & "MRC_SEN4, "
                                    _query = _query & "MRN_ZONE1, "
                                    _query = _query & "MRN_ZONE2, "
                                    _query = _query & "MRN_ZONE3, "
                                    _query = _query & "MRN_ZONE4, "
                                    _query = _query & "MRC_SEN5, "
                                    _query = _query & "MRC_SLNO, "
                                    _query = _query & "AN_CODE, "
                                    _query = _query & "MRC_ANTITAKEN, "
                                    _query = _query & "MRD_EDDATE "
                                    ' Type 7 adds four hide-in-print columns; four matching
                                    ' markers are appended under the same test below.
                                    If _MicrobiologyParameters.MicrobiologyParamterType = "7" Then
                                        _query = _query & ",MRC_HIDEINPRINT, "
                                        _query = _query & "MRC_HIDEINPRINT2, "
                                        _query = _query & "MRC_HIDEINPRINT3, "
                                        _query = _query & "MRC_HIDEINPRINT4 "

                                    End If
                                    _query = _query & " )"

                                    ' Markers follow the column order: four MIC values, four
                                    ' results into MRC_SEN1 to MRC_SEN4, four zones, then serial,
                                    ' antibiotic and taken flag.
                                    _query = _query & " VALUES (?, "
                                    _command.Parameters.AddWithValue("?", If(.MIC1, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.MIC2, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.MIC3, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.MIC4, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Result1, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Result2, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Result3, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Result4, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Zone1, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Zone2, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Zone3, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Zone4, ""))
                                    ' MRC_SEN5 is always NULL here, and MRD_EDDATE is NULL on
                                    ' insert; the update path writes sysdate to it instead.
                                    _query = _query & "NULL, "
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.SerialNo, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Antibiotic, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Antitaken, ""))
                                    _query = _query & "NULL "

                                    If _MicrobiologyParameters.MicrobiologyParamterType = "7" Then
                                        _query = _query & ",? ,"
                                        _command.Parameters.AddWithValue("?", If(.hideinprint, ""))
                                        _query = _query & "? ,"
                                        _command.Parameters.AddWithValue("?", If(.hideinprint2, ""))
                                        _query = _query & "?, "
                                        _command.Parameters.AddWithValue("?", If(.hideinprint3, ""))
                                        _query = _query & "? "
                                        _command.Parameters.AddWithValue("?", If(.hideinprint4, ""))

                                    End If
                                    _query = _query & " )"
                                    _command.CommandText = _query
                                    _command.ExecuteNonQuery()
                                End With
                            Next item
                        End If

                        ' Organism-agent rows exist only for type 7. Null list entries are skipped
                        ' instead of failing the save.
                        If _MicrobiologyParameters.MicrobiologyParamterType = "7" Then

                            If .MicroAgentList.Count > 0 Then
                                For Each item As MicroAgentDetails In .MicroAgentList
                                    If Not item Is Nothing Then
                                        With item
                                            ' Uses the same prefixed serial as the master row, so
                                            ' each agent row joins to it through MRC_SLNO.
                                            .SerialNo = GeneratedSerialNo.Trim
                                            _command.Parameters.Clear()
                                            _query = "INSERT INTO MICROAGENTDETL (MRC_SLNO, "
                                            _query = _query & "OR_CODE, "
                                            _query = _query & "MRC_BETLCTCODE, "
                                            _query = _query & "MRC_ESBLCODE, "
                                            _query = _query & "MRC_CONTMNTCODE, "
                                            _query = _query & "MRC_VRECODE, "
                                            _query = _query & "MRC_CARBAPCODE, "
                                            _query = _query & "MRC_AMPCODE, "
                                            _query = _query & "MRC_MRESISTCODE, "
                                            _query = _query & "MRC_METLOBETCODE, "
                                            _query = _query & "MRC_ICRESISTCODE, "
                                            _query = _query & "MRD_EDDATE) "

                                            _query = _query & "VALUES (?, "
                                            _command.Parameters.AddWithValue("?", If(.SerialNo, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.Organism, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.BetaLactamase, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.ESBL, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.ProbableContaminant, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.VRE, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.Carbapenemase, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.AMPC, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.MethicillinResistance, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.Metallobetalactamase, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.InducibleClindamycinResistance, ""))
                                            ' Agent rows receive the database time in MRD_EDDATE
                                            ' even on insert, unlike the antibiotic rows above.
                                            _query = _query & "sysdate)"

                                            _command.CommandText = _query
                                            _command.ExecuteNonQuery()
                                        End With
                                    End If
                                Next item
                            End If
                        End If

                    ElseIf RequiredAction.Trim = "U" Then
                        Dim tempUpdateSerialNo As String = ""
                        .EditDate = Date.Now
                        ' Update needs a SerialNo from an earlier insert; an empty one throws, and
                        ' the method returns F.
                        If Len(.SerialNo) > 0 Then

                        Else
                            Throw New Exception("Unable to continue update action")
                        End If
                        ' This copy keys the master update and every child delete and insert that
                        ' follows.
                        tempUpdateSerialNo = .SerialNo
                        _command.Parameters.Clear()
                        ' Only result fields are rewritten. Outlet, bill, product code, user,
                        ' cancel and print flags, micro number and MRD_DATE keep their insert
                        ' values.
                        _query = "UPDATE MICROMAST "
                        _query = _query & "SET SM_CODE = ?, "
                        _command.Parameters.AddWithValue("?", If(.Specimen, ""))
                        _query = _query & "MI_CODE = ?, "
                        _command.Parameters.AddWithValue("?", If(.Investigation, ""))
                        _query = _query & "MRC_SMEAR = ?, "
                        _command.Parameters.AddWithValue("?", If(.Smear, ""))
                        _query = _query & "MRC_FLUIDTYPE = ?, "
                        _command.Parameters.AddWithValue("?", If(.FluidType, ""))
                        _query = _query & "MRC_LABNO = ?, "
                        _command.Parameters.AddWithValue("?", If(.LabNo, ""))
                        ' Receipt time uses the same type-7 and non-type-7 formats as the insert
                        ' path.
                        If .MicrobiologyParamterType = "7" Then
                            _query = _query & "MRD_RECEIPT =  TO_DATE(?,'dd/MM/yyyy hh:mi:ss PM'), "
                            _command.Parameters.AddWithValue("?", dt_thisReceiptTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                        Else
                            _query = _query & "MRD_RECEIPT =  TO_DATE (?,  'dd/MM/yyyy HH24:mi:ss'), "
                            _command.Parameters.AddWithValue("?", .ReceiptDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))

                        End If

                        _query = _query & "OR_CODE1 = ?, "
                        _command.Parameters.AddWithValue("?", If(.Organism1, ""))
                        _query = _query & "OR_CODE2 = ?, "
                        _command.Parameters.AddWithValue("?", If(.Organism2, ""))
                        _query = _query & "OR_CODE3 = ?, "
                        _command.Parameters.AddWithValue("?", If(.Organism3, ""))
                        _query = _query & "OR_CODE4 = ?, "
                        _command.Parameters.AddWithValue("?", If(.Organism4, ""))
                        _query = _query & "GR_CODE1 = ?, "
                        _command.Parameters.AddWithValue("?", If(.GCML1Code, ""))
                        _query = _query & "GR_CODE1_REMARKS = ?, "
                        _command.Parameters.AddWithValue("?", If(.GCML1Remarks, ""))
                        _query = _query & "GR_CODE2 = ?, "
                        _command.Parameters.AddWithValue("?", If(.GCML2Code, ""))
                        _query = _query & "GR_CODE2_REMARKS = ?, "
                        _command.Parameters.AddWithValue("?", If(.GCML2Remarks, ""))
                        _query = _query & "GR_CODE3 = ?, "
                        _command.Parameters.AddWithValue("?", If(.GCML3Code, ""))
                        _query = _query & "GR_CODE3_REMARKS = ?, "
                        _command.Parameters.AddWithValue("?", If(.GCML3Remarks, ""))
                        _query = _query & "GR_CODE4 = ?, "
                        _command.Parameters.AddWithValue("?", If(.GCML4Code, ""))
                        _query = _query & "GR_CODE4_REMARKS = ?, "
                        _command.Parameters.AddWithValue("?", If(.GCML4Remarks, ""))
                        _query = _query & "MRC_REMARKS = ?, "
                        _command.Parameters.AddWithValue("?", If(.Remarks, ""))
                        _query = _query & "MRC_DONE = ?, "
                        _command.Parameters.AddWithValue("?", If(.LabTechnician, ""))
                        ' No comma follows MRD_EDDATE, because every clause appended after it
                        ' begins with its own leading comma.
                        _query = _query & " MRD_EDDATE= sysdate  "
                        ' Y stamps completion with the database time and the session user. Any
                        ' other value stores the flag text and clears the completion date and
                        ' user.
                        If CompleteResult.Trim = "Y" Then
                            _query = _query & "    ,MRC_RESULTCOMPLETED = ?,"
                            _command.Parameters.AddWithValue("?", CompleteResult.Trim)
                            _query = _query & "    MRD_RCOMPDATE = sysdate,"
                            _query = _query & "    MRC_RCOMPUSCODE = ?"
                            _command.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode").ToString.Trim)


                        Else
                            _query = _query & "    ,MRC_RESULTCOMPLETED = ?,"
                            _command.Parameters.AddWithValue("?", CompleteResult.Trim)
                            _query = _query & "    MRD_RCOMPDATE = NULL,"
                            _query = _query & "    MRC_RCOMPUSCODE = NULL   "
                        End If
                        If .MicrobiologyParamterType = "7" Then

                            _query = _query & "    , ST_CODE = ?,"
                            _command.Parameters.AddWithValue("?", If(.SpecimenType, ""))
                            _query = _query & "    MRN_SAMPLEVOL = ?,"
                            ' SampleVolume is bound as it stands, as on insert.
                            _command.Parameters.AddWithValue("?", .SampleVolume)
                            _query = _query & "    MRC_ANATOMICODE = ?,"
                            _command.Parameters.AddWithValue("?", If(.AnatomicalSite, ""))
                            _query = _query & "    MRC_RESULTSTATUS = ?,"
                            _command.Parameters.AddWithValue("?", If(.ReportStatus, ""))

                            ' Unlike insert, an empty report time leaves MRD_RESULTTIME unchanged
                            ' instead of setting it to NULL.
                            If (Not .ReportGeneratedTimeAsString Is Nothing) AndAlso (.ReportGeneratedTimeAsString) <> "" Then
                                _query = _query & "    MRD_RESULTTIME = TO_DATE(?,'dd/MM/yyyy hh:mi:ss PM'), "
                                _command.Parameters.AddWithValue("?", dt_ReportGeneratedTimedd.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                            End If
                            _query = _query & "    MRC_MSCOPYCODE = ?,"
                            _command.Parameters.AddWithValue("?", If(.Microscopy, ""))
                            _query = _query & "    MRC_PUSCELLCODE = ?,"
                            _command.Parameters.AddWithValue("?", If(.PusCells, ""))
                            _query = _query & "    MRC_EPITHCODE = ?,"
                            _command.Parameters.AddWithValue("?", If(.EpithelialCells, ""))
                            _query = _query & "    MRC_GSTAINCODE = ?,"
                            _command.Parameters.AddWithValue("?", If(.GramStain, ""))
                            _query = _query & "    MRC_ZIEHLCODE = ?,"
                            _command.Parameters.AddWithValue("?", If(.ZiehlNeelsen, ""))
                            _query = _query & "    MRC_GRADECODE = ?,"
                            _command.Parameters.AddWithValue("?", If(.Grading, ""))
                            _query = _query & "    MRC_CULTURE = ?,"
                            _command.Parameters.AddWithValue("?", If(.Culture, ""))
                            _query = _query & "    MRC_ISOLATION = ?,"
                            _command.Parameters.AddWithValue("?", If(.Isolation, ""))
                            _query = _query & "    MRC_COMMENTS = ?, "
                            _command.Parameters.AddWithValue("?", If(.Comments, ""))
                            _query = _query & "    MRC_FSTIANCODE = ?,"
                            _command.Parameters.AddWithValue("?", If(.FlouresantStain, ""))
                            _query = _query & "    MRC_SSTIANCODE = ?"
                            _command.Parameters.AddWithValue("?", If(.SpecialStain, ""))
                        End If

                        ' The key parameter goes last because its marker is the last one in the
                        ' statement.
                        _query = _query & "  WHERE MRC_SLNO = ?"
                        _command.Parameters.AddWithValue("?", tempUpdateSerialNo)

                        _command.CommandText = _query
                        _command.ExecuteNonQuery()

                        ' Antibiotic rows are replaced, not merged. Every row for the serial is
                        ' deleted and the current list re-inserted, so an empty list leaves no
                        ' rows.
                        _command.Parameters.Clear()
                        _query = "Delete MICRODETL where MRC_SLNO=?"
                        _command.Parameters.AddWithValue("?", tempUpdateSerialNo)
                        _command.CommandText = _query
                        _command.ExecuteNonQuery()
                        If .AntibioticList.Count > 0 Then
                            For Each item As MicrobiologyResultDetail In .AntibioticList
                                With item
                                    ' Each item gets the application's time in EditDate, while the
                                    ' row written below gets the database time in MRD_EDDATE.
                                    .EditDate = Date.Now
                                    _command.Parameters.Clear()
                                    _query = "INSERT INTO MICRODETL (MRC_MIC1, "
                                    _query = _query & "MRC_MIC2, "
                                    _query = _query & "MRC_MIC3, "
                                    _query = _query & "MRC_MIC4, "
                                    _query = _query & "MRC_SEN1, "
                                    _query = _query & "MRC_SEN2, "
                                    _query = _query & "MRC_SEN3, "
                                    _query = _query & "MRC_SEN4, "
                                    _query = _query & "MRN_ZONE1, "
                                    _query = _query & "MRN_ZONE2, "
                                    _query = _query & "MRN_ZONE3, "
                                    _query = _query & "MRN_ZONE4, "
                                    _query = _query & "MRC_SEN5, "
                                    _query = _query & "MRC_SLNO, "
                                    _query = _query & "AN_CODE, "
                                    _query = _query & "MRC_ANTITAKEN, "
                                    _query = _query & "MRD_EDDATE "
                                    If _MicrobiologyParameters.MicrobiologyParamterType = "7" Then
                                        _query = _query & ", MRC_HIDEINPRINT,MRC_HIDEINPRINT2,MRC_HIDEINPRINT3,MRC_HIDEINPRINT4"
                                    End If
                                    _query = _query & ") "

                                    _query = _query & "VALUES (?, "
                                    _command.Parameters.AddWithValue("?", If(.MIC1, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.MIC2, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.MIC3, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.MIC4, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Result1, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Result2, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Result3, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Result4, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Zone1, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Zone2, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Zone3, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Zone4, ""))
                                    _query = _query & "NULL, "
                                    _query = _query & "?, "
                                    ' The key comes from tempUpdateSerialNo, not from the item, so
                                    ' items need not carry a serial on update.
                                    _command.Parameters.AddWithValue("?", tempUpdateSerialNo)
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Antibiotic, ""))
                                    _query = _query & "?, "
                                    _command.Parameters.AddWithValue("?", If(.Antitaken, ""))
                                    _query = _query & " sysdate "

                                    If _MicrobiologyParameters.MicrobiologyParamterType = "7" Then
                                        ' The four hide flags bind in the same order as the four
                                        ' columns added for type 7 above.
                                        _query = _query & ",?,?,?,?"
                                        _command.Parameters.AddWithValue("?", If(.hideinprint, ""))
                                        _command.Parameters.AddWithValue("?", If(.hideinprint2, ""))
                                        _command.Parameters.AddWithValue("?", If(.hideinprint3, ""))
                                        _command.Parameters.AddWithValue("?", If(.hideinprint4, ""))
                                    End If
                                    _query = _query & ") "

                                    _command.CommandText = _query
                                    _command.ExecuteNonQuery()
                                End With
                            Next item

                        End If
                        _command.Parameters.Clear()
                        ' This delete runs for every parameter type, but re-insert happens only
                        ' for type 7. Updating a result of another type therefore leaves no agent
                        ' rows for its serial.
                        _query = "Delete MICROAGENTDETL where MRC_SLNO=?"
                        _command.Parameters.AddWithValue("?", tempUpdateSerialNo)
                        _command.CommandText = _query
                        _command.ExecuteNonQuery()
                        If _MicrobiologyParameters.MicrobiologyParamterType = "7" Then


                            If .MicroAgentList.Count > 0 Then
                                For Each item As MicroAgentDetails In .MicroAgentList
                                    If Not item Is Nothing Then
                                        With item
                                            _command.Parameters.Clear()
                                            _query = "INSERT INTO MICROAGENTDETL (MRC_SLNO, "
                                            _query = _query & "OR_CODE, "
                                            _query = _query & "MRC_BETLCTCODE, "
                                            _query = _query & "MRC_ESBLCODE, "
                                            _query = _query & "MRC_CONTMNTCODE, "
                                            _query = _query & "MRC_VRECODE, "
                                            _query = _query & "MRC_CARBAPCODE, "
                                            _query = _query & "MRC_AMPCODE, "
                                            _query = _query & "MRC_MRESISTCODE, "
                                            _query = _query & "MRC_METLOBETCODE, "
                                            _query = _query & "MRC_ICRESISTCODE, "
                                            _query = _query & "MRD_EDDATE) "
                                            _query = _query & "VALUES (?, "
                                            ' Agent rows are keyed by the update serial, and their
                                            ' edit date is the database time.
                                            _command.Parameters.AddWithValue("?", tempUpdateSerialNo)
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.Organism, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.BetaLactamase, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.ESBL, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.ProbableContaminant, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.VRE, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.Carbapenemase, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.AMPC, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.MethicillinResistance, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.Metallobetalactamase, ""))
                                            _query = _query & "?, "
                                            _command.Parameters.AddWithValue("?", If(.InducibleClindamycinResistance, ""))
                                            _query = _query & " sysdate ) "

                                            _command.CommandText = _query
                                            _command.ExecuteNonQuery()
                                        End With

                                    End If
                                Next item

                            End If
                        End If
                    End If

                    _command.Parameters.Clear()
                    _query = "UPDATE TESTRESULT "
                    _query = _query & "SET TSC_PREPUSCODE = ?, "
                    _command.Parameters.AddWithValue("?", If(.UserCode, ""))
                    _query = _query & "LT_CODE = ?, "
                    _command.Parameters.AddWithValue("?", If(.LabTechnician, ""))

                    ' The first matching branch wins. P records the provisional user and date and
                    ' clears the check stamp; Y marks the test checked by this user and clears the
                    ' provisional stamp. For example, ProvisionalResult N, CompleteResult Y and
                    ' chkWBKey Y meet the third branch first, giving entered Y, checked N and a
                    ' check stamp.
                    If .ProvisionalResult = "P" Then
                        _query = _query & "TSC_ENTERED = 'Y', "
                        _query = _query & "TSC_CHECKED = 'P', "
                        _query = _query & "TSD_ENTDATE = sysdate, "
                        _query = _query & "TSC_PROVRESULT_USCODE = ?, "
                        ' Branch parameters sit between LT_CODE and the WHERE keys, matching where
                        ' their markers fall in the text.
                        _command.Parameters.AddWithValue("?", If(.UserCode, ""))
                        _query = _query & "TSD_PROVRESULT_DATE = sysdate, "
                        _query = _query & "TSC_CHEKUSCODE = '', "
                        _query = _query & "TSD_CHECKDATE = NULL, "
                    ElseIf .ProvisionalResult = "Y" Then
                        _query = _query & "TSC_ENTERED = 'Y', "
                        _query = _query & "TSC_CHECKED = 'Y', "
                        _query = _query & "TSD_ENTDATE = sysdate, "
                        _query = _query & "TSC_PROVRESULT_USCODE = '', "
                        _query = _query & "TSD_PROVRESULT_DATE = NULL, "
                        _query = _query & "TSC_CHEKUSCODE = ?, "
                        _command.Parameters.AddWithValue("?", If(.UserCode, ""))
                        _query = _query & "TSD_CHECKDATE = sysdate, "
                    ElseIf CompleteResult = "Y" And chkWBKey = "Y" Then
                        _query = _query & "TSC_ENTERED = 'Y', "
                        _query = _query & "TSC_CHECKED = 'N', "
                        _query = _query & "TSD_ENTDATE = sysdate, "
                        _query = _query & "TSC_PROVRESULT_USCODE = '', "
                        _query = _query & "TSD_PROVRESULT_DATE = NULL, "
                        _query = _query & "TSC_CHEKUSCODE = ?, "
                        _command.Parameters.AddWithValue("?", If(.UserCode, ""))
                        _query = _query & "TSD_CHECKDATE = sysdate, "
                    ' When ProvisionalResult is N, chkWBKey decides: Y leaves the test not
                    ' entered, N marks it entered, and both clear the stamps. The last branch is
                    ' reached only when ProvisionalResult is not P, Y or N. If no branch matches,
                    ' only the user and technician codes change.
                    ElseIf .ProvisionalResult = "N" And chkWBKey = "Y" Then
                        _query = _query & "TSC_ENTERED = 'N', "
                        _query = _query & "TSC_CHECKED = 'N', "
                        _query = _query & "TSD_ENTDATE = sysdate, "
                        _query = _query & "TSC_PROVRESULT_USCODE = '', "
                        _query = _query & "TSD_PROVRESULT_DATE = NULL, "
                        _query = _query & "TSC_CHEKUSCODE = '', "
                        _query = _query & "TSD_CHECKDATE = NULL, "
                    ElseIf .ProvisionalResult = "N" And chkWBKey = "N" Then
                        _query = _query & "TSC_ENTERED = 'Y', "
                        _query = _query & "TSC_CHECKED = 'N', "
                        _query = _query & "TSD_ENTDATE = sysdate, "
                        _query = _query & "TSC_PROVRESULT_USCODE = '', "
                        _query = _query & "TSD_PROVRESULT_DATE = NULL, "
                        _query = _query & "TSC_CHEKUSCODE = '', "
                        _query = _query & "TSD_CHECKDATE = NULL, "
                    ElseIf CompleteResult = "N" And chkWBKey = "Y" Then
                        _query = _query & "TSC_ENTERED = 'N', "
                        _query = _query & "TSC_CHECKED = 'N', "
                        _query = _query & "TSD_ENTDATE = sysdate, "
                        _query = _query & "TSC_PROVRESULT_USCODE = '', "
                        _query = _query & "TSD_PROVRESULT_DATE = NULL, "
                        _query = _query & "TSC_CHEKUSCODE = '', "
                        _query = _query & "TSD_CHECKDATE = NULL, "
                    End If
                    ' Each branch ends with a comma, and this clause closes the list before WHERE,
                    ' so HideResult is expected to be Y or N.
                    If .HideResult = "Y" Then
                        _query = _query & "TSC_RESULTHIDE = 'Y' "
                    ElseIf .HideResult = "N" Then
                        _query = _query & "TSC_RESULTHIDE = 'N' "
                    End If

                    ' The row is matched with the same four-value mapping used by the check at the
                    ' start.
                    _query = _query & " WHERE BMC_SLNO = ? "
                    _command.Parameters.AddWithValue("?", If(.BillBookNo, ""))
                    _query = _query & " AND BMC_CNT = ? "
                    _command.Parameters.AddWithValue("?", If(.BillNo, ""))
                    _query = _query & " AND TSC_PDCODESUB = ? "
                    _command.Parameters.AddWithValue("?", If(.TestName, ""))
                    _query = _query & " AND PD_CODE = ? "
                    _command.Parameters.AddWithValue("?", If(.TestGroup, ""))

                    _command.CommandText = _query
                    _command.ExecuteNonQuery()

                    ' This delete runs after the update, so a row just marked entered survives it.
                    ' In branches that set TSC_ENTERED to N, the row just updated matches too and
                    ' is deleted. The filter is bill and test group only, so it reaches every
                    ' unentered subtest of that group.
                    If CancelFurther = "Y" Then
                        _command.Parameters.Clear()
                        _query = "DELETE TESTRESULT " & _
                                    " WHERE BMC_SLNO = ?" & _
                                    " AND PD_CODE = ?" & _
                                    " AND NVL(TSC_ENTERED,'N')='N'"
                        _command.Parameters.AddWithValue("?", If(.BillBookNo, ""))
                        _command.Parameters.AddWithValue("?", If(.TestGroup, ""))
                        _command.CommandText = _query
                        _command.ExecuteNonQuery()
                    End If
                End With
                ' One commit covers every statement above. The returned serial is the generated
                ' one on insert and the caller's on update.
                _OleDbTransaction.Commit()
                _oledbconnection.Close()
                Return "T" & _MicrobiologyParameters.SerialNo
            Else
                Throw New Exception("Unable to continue save action")
            End If

        Catch ex As Exception
            ' Only the message is logged before the rollback; control then falls through to return
            ' F.
            oconfig.SaveTextToFile("Labresult DAL - SaveMicrobiologyResult() Error : " & ex.Message, Nothing, "", "")

            _OleDbTransaction.Rollback()
        Finally
            ' Runs on every exit, including the V return.
            _command.Dispose()
            _oledbconnection.Dispose()
        End Try

        ' Reached only after the Catch; every successful return, and the V return, leaves earlier.
        Return "F"
    End Function
End Class
