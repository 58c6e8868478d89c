' Loads a stored microbiology result for one bill book number, one or more bill numbers and one
' test code, and returns a MicrobiologyResultMaster or Nothing. It opens an OLE DB connection from
' AppSettings and runs up to three queries on one reused command. The first reads the master row,
' joined to specimen, investigation and technician and optionally to the verifying doctor. Keyed
' by that row's serial number, the second reads the antibiotic detail rows and the third reads the
' micro-agent rows with their descriptions. Organism and growth names are filled through the
' class's GetOrganismNameFromCode and GetGrowthNameFromCode, most null columns become empty
' strings, and any exception is logged and turned into a Nothing result.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.DateTime
Imports System.Web.HttpContext
Imports System.Reflection

Partial Public Class LabResultDAL

    ''' <summary>
    ''' All three arguments must be non-empty, and BillNo may hold several comma-separated bill
    ''' numbers. The result is Nothing both when no master row matches and when anything fails, so
    ''' callers cannot tell those cases apart from the return value alone.
    ''' </summary>
    Public Function GetExistingMicrobiologyResult(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As Core.MicrobiologyResultMaster
        ' _Settings supplies the connection string and the clinical user, and it also writes the
        ' exception log in the Catch block.
        Dim _Settings As New AppSettings

        ' The connection and command are created before the Try so that the Finally block can
        ' dispose them on every exit path, including the early throws for bad input.
        Dim OleConn As New OleDb.OleDbConnection
        Dim OleCmdCheck As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim dtorganism As New DataTable
        Dim sql As String = ""
        Dim SerialNo As String = ""
        Dim STROrganism As String = ""
        Dim Ogroup As String = ""
        Dim STROgroup As String = ""
        Dim AntiList As List(Of MicrobiologyResultDetail)
        Dim checkresult As Boolean = False
        Dim checkMIC As Boolean
        ' MasterList is filled field by field from the first master row. It is returned only if
        ' checkresult gets set, so a partly filled object is not handed back when the master query
        ' finds nothing.
        Dim MasterList As New Core.MicrobiologyResultMaster
        Dim MicroList As List(Of Core.MicroAgentDetails)


        Try

            ' Len treats Nothing as length 0, so a null or empty argument throws here. This
            ' method's own Catch catches the throw, logs it and returns Nothing, so the exception
            ' does not reach the caller.
            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Then
                Throw New Exception("Unable to filter information")
            End If

            OleConn.ConnectionString = _Settings.GetConnectionString
            OleConn.Open()
            ' sClinicalUser is not declared in this method, so this assignment changes state that
            ' lives outside the call.
            sClinicalUser = _Settings.GetClinicalUser

            OleCmdCheck.Connection = OleConn

            ' Builds the master query in Oracle syntax (NVL, DECODE, INITCAP and the (+)
            ' outer-join marker). The '' OR_NAME and GR_NAME columns are constants that the
            ' mapping below never reads, because organism and growth names come from separate
            ' lookups.
            sql = "SELECT M.SM_CODE, "
            sql &= "S.SMC_DESC, "
            sql &= "M.MI_CODE, "
            sql &= "I.MIC_DESC, "
            sql &= "M.MRC_SMEAR, "
            sql &= "M.MRC_FLUIDTYPE, "
            sql &= "M.MRC_LABNO, "
            sql &= "M.MRD_RECEIPT, "
            sql &= "M.OR_CODE1, "
            sql &= "'' OR_NAME1, "
            sql &= "M.OR_CODE2, "
            sql &= "'' OR_NAME2, "
            sql &= "M.OR_CODE3, "
            sql &= "'' OR_NAME3, "
            sql &= "M.OR_CODE4, "
            sql &= "'' OR_NAME4, "
            sql &= "M.GR_CODE1, "
            sql &= "'' GR_NAME1, "
            sql &= "M.GR_CODE1_REMARKS, "
            sql &= "M.GR_CODE2, "
            sql &= "'' GR_NAME2, "
            sql &= "M.GR_CODE2_REMARKS, "
            sql &= "M.GR_CODE3, "
            sql &= "'' GR_NAME3, "
            sql &= "M.GR_CODE3_REMARKS, "
            sql &= "M.GR_CODE4, "
            sql &= "'' GR_NAME4, "
            sql &= "M.GR_CODE4_REMARKS, "
            sql &= "M.MRC_REMARKS, "
            sql &= "M.MRC_DONE, "
            sql &= "T.LTC_DESC, "
            sql &= "M.OU_CODE, "
            sql &= "M.BMC_SLNO, "
            sql &= "M.PD_CODE, "
            sql &= "M.US_CODE, "
            sql &= "M.MRC_CANCEL, "
            sql &= "M.MRC_PRINTED, "
            sql &= "M.MRC_SLNO, "
            sql &= "M.MR_NO, "
            sql &= "M.MRD_DATE, "
            sql &= "M.BMC_CNT, "
            ' NVL turns a null completion flag into 'N', so CompletedResult below holds 'N' rather
            ' than an empty string when the column is unset.
            sql &= "M.MRD_EDDATE ,NVL(M.MRC_RESULTCOMPLETED,'N')MRC_RESULTCOMPLETED, M.MRC_CULTUREREPORT ,M.MRC_CHECKDOCODE, "

            ' DOC_NAME is built only when a checking doctor code exists; otherwise DECODE yields
            ' the empty literal. When a code exists, a missing salutation alias falls back to
            ' 'Dr.', and INITCAP recases both parts. So a null alias and a name stored in capitals
            ' give 'Dr.' followed by the name with initial capitals.
            sql &= "  decode(nvl(M.MRC_CHECKDOCODE,'N'),'N','', (INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.'))||' '|| INITCAP(D.DOC_NAME) ))DOC_NAME "

            ' These are comma joins, so the WHERE clause makes the technician, specimen and
            ' investigation joins inner joins. A master row whose MRC_DONE, SM_CODE or MI_CODE has
            ' no match in its lookup table is therefore not returned at all.
            sql &= "FROM micromast M, labtechnician T, SPECIMEN S, MICROINVGST I ,DOCTOR D, SALUTATION "

            ' OLE DB binds '?' markers by position, not by name, so the parameters are added in
            ' the order the markers appear in the WHERE clause: bill book number first, then each
            ' bill number, then the test code. Adding them before the WHERE text is written works
            ' only while that order is kept.
            OleCmdCheck.Parameters.AddWithValue("?", BillBookNo)
            Dim BillNoMarkers As New List(Of String)
            ' Each non-blank, trimmed piece of BillNo gets its own marker and parameter. For
            ' example, '12, 15,,18' gives three markers, 'in (?,?,?)', bound to 12, 15 and 18; the
            ' empty piece between the two commas is skipped.
            For Each BillCount As String In BillNo.Split(","c)
                If Len(BillCount.Trim) > 0 Then
                    BillNoMarkers.Add("?")
                    OleCmdCheck.Parameters.AddWithValue("?", BillCount.Trim)
                End If
            Next
            ' A BillNo made only of commas and spaces passes the length check above but yields no
            ' markers. An empty IN list would be invalid SQL, so the code throws here instead.
            If BillNoMarkers.Count = 0 Then
                Throw New Exception("Unable to filter information")
            End If
            OleCmdCheck.Parameters.AddWithValue("?", Test)

            sql &= "WHERE M.BMC_SLNO=? and  "
            sql &= "M.BMC_CNT in (" & String.Join(",", BillNoMarkers.ToArray()) & ") and  "
            sql &= "M.PD_CODE=? and  "
            sql &= "T.LT_CODE=M.MRC_DONE and "
            sql &= "S.SM_CODE=M.SM_CODE and "
            sql &= "I.MI_CODE=M.MI_CODE AND "
            ' (+) marks Oracle outer joins. A result with no checking doctor, or a doctor with no
            ' salutation row, still returns the master row, with the joined columns null.
            sql &= " M.MRC_CHECKDOCODE=D.DO_CODE(+) "
            sql &= " AND D.SA_CODE = SALUTATION.SA_CODE(+)"

            OleCmdCheck.CommandText = sql

            dt = New DataTable

            ' Load copies every row into the DataTable. The Using block then closes the reader
            ' before the same command and connection run the next query.
            Using oleDR As OleDb.OleDbDataReader = OleCmdCheck.ExecuteReader
                Call dt.Load(oleDR)
            End Using
            ' The later queries embed the serial number as a literal and contain no markers, so
            ' the positional parameters are cleared before the command is reused.
            OleCmdCheck.Parameters.Clear()


            ' Only Rows(0) is mapped. When several bill numbers or rows match, the other rows are
            ' ignored, and because the query has no ORDER BY, the database decides which row comes
            ' first.
            If dt.Rows.Count > 0 Then
                checkresult = True

                ' The specimen, investigation and technician descriptions are read without a null
                ' check whenever their code is present, relying on the inner joins to supply a
                ' lookup row. A null description in that row would make the string assignment
                ' throw and end in the Catch.
                If IsDBNull(dt.Rows(0)("SM_CODE")) = False Then
                    MasterList.Specimen = dt.Rows(0)("SM_CODE")
                    MasterList.SpecimenName = dt.Rows(0)("SMC_DESC")
                Else
                    MasterList.Specimen = ""
                    MasterList.SpecimenName = ""
                End If

                If IsDBNull(dt.Rows(0)("MI_CODE")) = False Then
                    MasterList.Investigation = dt.Rows(0)("MI_CODE")
                    MasterList.InvestigationName = dt.Rows(0)("MIC_DESC")
                Else
                    MasterList.Investigation = ""
                    MasterList.InvestigationName = ""
                End If

                If IsDBNull(dt.Rows(0)("MRC_RESULTCOMPLETED")) = False Then
                    MasterList.CompletedResult = dt.Rows(0)("MRC_RESULTCOMPLETED")
                Else
                    MasterList.CompletedResult = ""
                End If

                If IsDBNull(dt.Rows(0)("MRC_SMEAR")) = False Then
                    MasterList.Smear = dt.Rows(0)("MRC_SMEAR")
                Else
                    MasterList.Smear = ""
                End If

                If IsDBNull(dt.Rows(0)("MRC_FLUIDTYPE")) = False Then
                    MasterList.FluidType = dt.Rows(0)("MRC_FLUIDTYPE")
                Else
                    MasterList.FluidType = ""
                End If

                If IsDBNull(dt.Rows(0)("MRC_LABNO")) = False Then
                    MasterList.LabNo = dt.Rows(0)("MRC_LABNO")
                Else
                    MasterList.LabNo = ""
                End If

                ' ReceiptDate is the only master field here that gets Nothing instead of an empty
                ' string when its column is null.
                If IsDBNull(dt.Rows(0)("MRD_RECEIPT")) = False Then
                    MasterList.ReceiptDate = dt.Rows(0)("MRD_RECEIPT")
                Else
                    MasterList.ReceiptDate = Nothing
                End If

                ' SerialNo keeps the master serial number for the two follow-up queries. When the
                ' column is null, SerialNo stays empty and both follow-up queries are skipped.
                If IsDBNull(dt.Rows(0)("MRC_SLNO")) = False Then
                    MasterList.SerialNo = dt.Rows(0)("MRC_SLNO")
                    SerialNo = dt.Rows(0)("MRC_SLNO")
                Else
                    MasterList.SerialNo = ""
                End If

                ' A present organism code is resolved through GetOrganismNameFromCode, whose first
                ' row supplies the organism description, the group code and the group description,
                ' each defaulting to empty when null. If that lookup returns a table with no rows,
                ' Rows(0) throws and the whole method returns Nothing through the Catch.
                If IsDBNull(dt.Rows(0)("OR_CODE1")) = False Then
                    MasterList.Organism1 = dt.Rows(0)("OR_CODE1")
                    dtorganism = New DataTable
                    dtorganism = GetOrganismNameFromCode(dt.Rows(0)("OR_CODE1"))
                    ' The three scratch variables are reset before each slot, so a value left from
                    ' the previous organism cannot carry over when this organism's column is null.
                    STROrganism = ""
                    Ogroup = ""
                    STROgroup = ""
                    If IsDBNull(dtorganism.Rows(0)("ORC_DESC")) = False Then
                        STROrganism = dtorganism.Rows(0)("ORC_DESC")
                    End If
                    If IsDBNull(dtorganism.Rows(0)("OG_CODE")) = False Then
                        Ogroup = dtorganism.Rows(0)("OG_CODE")
                    End If
                    If IsDBNull(dtorganism.Rows(0)("OGC_DESC")) = False Then
                        STROgroup = dtorganism.Rows(0)("OGC_DESC")
                    End If
                    MasterList.STROrganism1 = STROrganism
                    MasterList.Ogroup1 = Ogroup
                    MasterList.STROgroup1 = STROgroup
                Else
                    ' With no organism code, the code and all three derived fields for this slot
                    ' are set to empty strings.
                    MasterList.Organism1 = ""
                    MasterList.STROrganism1 = ""
                    MasterList.Ogroup1 = ""
                    MasterList.STROgroup1 = ""
                End If

                If IsDBNull(dt.Rows(0)("OR_CODE2")) = False Then
                    MasterList.Organism2 = dt.Rows(0)("OR_CODE2")
                    dtorganism = New DataTable
                    dtorganism = GetOrganismNameFromCode(dt.Rows(0)("OR_CODE2"))
                    STROrganism = ""
                    Ogroup = ""
                    STROgroup = ""
                    If IsDBNull(dtorganism.Rows(0)("ORC_DESC")) = False Then
                        STROrganism = dtorganism.Rows(0)("ORC_DESC")
                    End If
                    If IsDBNull(dtorganism.Rows(0)("OG_CODE")) = False Then
                        Ogroup = dtorganism.Rows(0)("OG_CODE")
                    End If
                    If IsDBNull(dtorganism.Rows(0)("OGC_DESC")) = False Then
                        STROgroup = dtorganism.Rows(0)("OGC_DESC")
                    End If
                    MasterList.STROrganism2 = STROrganism
                    MasterList.Ogroup2 = Ogroup
                    MasterList.STROgroup2 = STROgroup
                Else
                    MasterList.Organism2 = ""
                    MasterList.STROrganism2 = ""
                    MasterList.Ogroup2 = ""
                    MasterList.STROgroup2 = ""
                End If

                If IsDBNull(dt.Rows(0)("OR_CODE3")) = False Then
                    MasterList.Organism3 = dt.Rows(0)("OR_CODE3")
                    dtorganism = New DataTable
                    dtorganism = GetOrganismNameFromCode(dt.Rows(0)("OR_CODE3"))
                    STROrganism = ""
                    Ogroup = ""
                    STROgroup = ""
                    If IsDBNull(dtorganism.Rows(0)("ORC_DESC")) = False Then
                        STROrganism = dtorganism.Rows(0)("ORC_DESC")
                    End If
                    If IsDBNull(dtorganism.Rows(0)("OG_CODE")) = False Then
                        Ogroup = dtorganism.Rows(0)("OG_CODE")
                    End If
                    If IsDBNull(dtorganism.Rows(0)("OGC_DESC")) = False Then
                        STROgroup = dtorganism.Rows(0)("OGC_DESC")
                    End If
                    MasterList.STROrganism3 = STROrganism
                    MasterList.Ogroup3 = Ogroup
                    MasterList.STROgroup3 = STROgroup
                Else
                    MasterList.Organism3 = ""
                    MasterList.STROrganism3 = ""
                    MasterList.Ogroup3 = ""
                    MasterList.STROgroup3 = ""
                End If

                ' This is the fourth and last organism slot, because the master query selects only
                ' OR_CODE1 to OR_CODE4; the steps match slots one to three.
                If IsDBNull(dt.Rows(0)("OR_CODE4")) = False Then
                    MasterList.Organism4 = dt.Rows(0)("OR_CODE4")
                    dtorganism = New DataTable
                    dtorganism = GetOrganismNameFromCode(dt.Rows(0)("OR_CODE4"))
                    STROrganism = ""
                    Ogroup = ""
                    STROgroup = ""
                    If IsDBNull(dtorganism.Rows(0)("ORC_DESC")) = False Then
                        STROrganism = dtorganism.Rows(0)("ORC_DESC")
                    End If
                    If IsDBNull(dtorganism.Rows(0)("OG_CODE")) = False Then
                        Ogroup = dtorganism.Rows(0)("OG_CODE")
                    End If
                    If IsDBNull(dtorganism.Rows(0)("OGC_DESC")) = False Then
                        STROgroup = dtorganism.Rows(0)("OGC_DESC")
                    End If
                    MasterList.STROrganism4 = STROrganism
                    MasterList.Ogroup4 = Ogroup
                    MasterList.STROgroup4 = STROgroup
                Else
                    MasterList.Organism4 = ""
                    MasterList.STROrganism4 = ""
                    MasterList.Ogroup4 = ""
                    MasterList.STROgroup4 = ""
                End If

                ' Growth codes are resolved by GetGrowthNameFromCode, and its return value is
                ' stored directly as the name. Unlike the organism lookup, no DataTable rows are
                ' indexed here.
                If IsDBNull(dt.Rows(0)("GR_CODE1")) = False Then
                    MasterList.GCML1Code = dt.Rows(0)("GR_CODE1")
                    MasterList.STRGCML1Code = GetGrowthNameFromCode(dt.Rows(0)("GR_CODE1"))
                Else
                    MasterList.GCML1Code = ""
                    MasterList.STRGCML1Code = ""
                End If

                If IsDBNull(dt.Rows(0)("GR_CODE2")) = False Then
                    MasterList.GCML2Code = dt.Rows(0)("GR_CODE2")
                    MasterList.STRGCML2Code = GetGrowthNameFromCode(dt.Rows(0)("GR_CODE2"))
                Else
                    MasterList.GCML2Code = ""
                    MasterList.STRGCML2Code = ""
                End If

                If IsDBNull(dt.Rows(0)("GR_CODE3")) = False Then
                    MasterList.GCML3Code = dt.Rows(0)("GR_CODE3")
                    MasterList.STRGCML3Code = GetGrowthNameFromCode(dt.Rows(0)("GR_CODE3"))
                Else
                    MasterList.GCML3Code = ""
                    MasterList.STRGCML3Code = ""
                End If

                If IsDBNull(dt.Rows(0)("GR_CODE4")) = False Then
                    MasterList.GCML4Code = dt.Rows(0)("GR_CODE4")
                    MasterList.STRGCML4Code = GetGrowthNameFromCode(dt.Rows(0)("GR_CODE4"))
                Else
                    MasterList.GCML4Code = ""
                    MasterList.STRGCML4Code = ""
                End If

                ' Each growth slot's remark is mapped independently of its code, so a remark is
                ' returned even when the matching GR_CODE is null.
                If IsDBNull(dt.Rows(0)("GR_CODE1_REMARKS")) = False Then
                    MasterList.GCML1Remarks = dt.Rows(0)("GR_CODE1_REMARKS")
                Else
                    MasterList.GCML1Remarks = ""
                End If

                If IsDBNull(dt.Rows(0)("GR_CODE2_REMARKS")) = False Then
                    MasterList.GCML2Remarks = dt.Rows(0)("GR_CODE2_REMARKS")
                Else
                    MasterList.GCML2Remarks = ""
                End If

                If IsDBNull(dt.Rows(0)("GR_CODE3_REMARKS")) = False Then
                    MasterList.GCML3Remarks = dt.Rows(0)("GR_CODE3_REMARKS")
                Else
                    MasterList.GCML3Remarks = ""
                End If

                If IsDBNull(dt.Rows(0)("GR_CODE4_REMARKS")) = False Then
                    MasterList.GCML4Remarks = dt.Rows(0)("GR_CODE4_REMARKS")
                Else
                    MasterList.GCML4Remarks = ""
                End If

                If IsDBNull(dt.Rows(0)("MRC_REMARKS")) = False Then
                    MasterList.Remarks = dt.Rows(0)("MRC_REMARKS")
                Else
                    MasterList.Remarks = ""
                End If

                ' MRC_DONE holds the technician code; the join on T.LT_CODE supplies LTC_DESC as
                ' the technician's name.
                If IsDBNull(dt.Rows(0)("MRC_DONE")) = False Then
                    MasterList.LabTechnician = dt.Rows(0)("MRC_DONE")
                    MasterList.TechnicianName = dt.Rows(0)("LTC_DESC")
                Else
                    MasterList.LabTechnician = ""
                    MasterList.TechnicianName = ""
                End If

                If IsDBNull(dt.Rows(0)("MRC_CULTUREREPORT")) = False Then
                    MasterList.CultureReport = dt.Rows(0)("MRC_CULTUREREPORT")
                Else
                    MasterList.CultureReport = ""
                End If

                ' VerifyBy keeps the raw checking doctor code, while VerifyByDocName below holds
                ' the display name that the query built in DOC_NAME.
                If IsDBNull(dt.Rows(0)("MRC_CHECKDOCODE")) = False Then
                    MasterList.VerifyBy = dt.Rows(0)("MRC_CHECKDOCODE")
                Else
                    MasterList.VerifyBy = ""
                End If

                If IsDBNull(dt.Rows(0)("DOC_NAME")) = False Then
                    MasterList.VerifyByDocName = dt.Rows(0)("DOC_NAME")
                Else
                    MasterList.VerifyByDocName = ""
                End If

            End If

            ' The antibiotic details are keyed on the master serial number rather than on the
            ' bill, so this block runs only when the master row produced a serial number.
            If Len(SerialNo) > 0 Then

                sql = "SELECT D.MRC_MIC1, "
                sql &= "D.MRC_MIC2, "
                sql &= "D.MRC_MIC3, "
                sql &= "D.MRC_MIC4, "
                sql &= "D.MRC_SEN1, "
                sql &= "D.MRC_SEN2, "
                sql &= "D.MRC_SEN3, "
                sql &= "D.MRC_SEN4, "
                sql &= "D.MRN_ZONE1, "
                sql &= "D.MRN_ZONE2, "
                sql &= "D.MRN_ZONE3, "
                sql &= "D.MRN_ZONE4, "
                sql &= "D.MRC_SEN5, "
                sql &= "D.MRC_SLNO, "
                sql &= "D.AN_CODE, "
                sql &= "A.ANC_DESC, "
                sql &= "D.MRC_ANTITAKEN, "
                sql &= "D.MRD_EDDATE "
                sql &= "FROM microdetl D, antibiotics A "
                ' The serial number is trimmed and every single quote is doubled, so a quote
                ' inside the value stays part of the Oracle string literal instead of ending it.
                sql &= "WHERE D.AN_CODE=A.AN_CODE and D.MRC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "'"

                OleCmdCheck.CommandText = sql
                ' checkMIC becomes True if any detail row has a non-empty value in any of its four
                ' zone columns.
                checkMIC = False
                dt = New DataTable

                Using oleDR As OleDb.OleDbDataReader = OleCmdCheck.ExecuteReader
                    Call dt.Load(oleDR)
                End Using


                ' With no detail rows, this method never assigns AntibioticList.
                If dt.Rows.Count > 0 Then
                    AntiList = New List(Of MicrobiologyResultDetail)
                    ' Each row becomes one MicrobiologyResultDetail, added in the order the
                    ' database returns the rows. Its MIC, sensitivity and zone columns are copied
                    ' with null mapped to empty.
                    For i = 0 To dt.Rows.Count - 1
                        Dim AntiListItem As New MicrobiologyResultDetail

                        If IsDBNull(dt.Rows(i)("MRC_MIC1")) = False Then
                            AntiListItem.MIC1 = dt.Rows(i)("MRC_MIC1")
                        Else
                            AntiListItem.MIC1 = ""
                        End If
                        If IsDBNull(dt.Rows(i)("MRC_MIC2")) = False Then
                            AntiListItem.MIC2 = dt.Rows(i)("MRC_MIC2")
                        Else
                            AntiListItem.MIC2 = ""
                        End If
                        If IsDBNull(dt.Rows(i)("MRC_MIC3")) = False Then
                            AntiListItem.MIC3 = dt.Rows(i)("MRC_MIC3")
                        Else
                            AntiListItem.MIC3 = ""
                        End If
                        If IsDBNull(dt.Rows(i)("MRC_MIC4")) = False Then
                            AntiListItem.MIC4 = dt.Rows(i)("MRC_MIC4")
                        Else
                            AntiListItem.MIC4 = ""
                        End If
                        If IsDBNull(dt.Rows(i)("MRC_SEN1")) = False Then
                            AntiListItem.Result1 = dt.Rows(i)("MRC_SEN1")
                        Else
                            AntiListItem.Result1 = ""
                        End If
                        If IsDBNull(dt.Rows(i)("MRC_SEN2")) = False Then
                            AntiListItem.Result2 = dt.Rows(i)("MRC_SEN2")
                        Else
                            AntiListItem.Result2 = ""
                        End If
                        If IsDBNull(dt.Rows(i)("MRC_SEN3")) = False Then
                            AntiListItem.Result3 = dt.Rows(i)("MRC_SEN3")
                        Else
                            AntiListItem.Result3 = ""
                        End If
                        If IsDBNull(dt.Rows(i)("MRC_SEN4")) = False Then
                            AntiListItem.Result4 = dt.Rows(i)("MRC_SEN4")
                        Else
                            AntiListItem.Result4 = ""
                        End If
                        If IsDBNull(dt.Rows(i)("MRN_ZONE1")) = False Then
                            AntiListItem.Zone1 = dt.Rows(i)("MRN_ZONE1")
                        Else
                            AntiListItem.Zone1 = ""
                        End If
                        If IsDBNull(dt.Rows(i)("MRN_ZONE2")) = False Then
                            AntiListItem.Zone2 = dt.Rows(i)("MRN_ZONE2")
                        Else
                            AntiListItem.Zone2 = ""
                        End If
                        If IsDBNull(dt.Rows(i)("MRN_ZONE3")) = False Then
                            AntiListItem.Zone3 = dt.Rows(i)("MRN_ZONE3")
                        Else
                            AntiListItem.Zone3 = ""
                        End If
                        If IsDBNull(dt.Rows(i)("MRN_ZONE4")) = False Then
                            AntiListItem.Zone4 = dt.Rows(i)("MRN_ZONE4")
                        Else
                            AntiListItem.Zone4 = ""
                        End If
                        ' AntibioticName is read only when the code is present. The inner join
                        ' with antibiotics already drops detail rows whose AN_CODE has no match.
                        If IsDBNull(dt.Rows(i)("AN_CODE")) = False Then
                            AntiListItem.Antibiotic = dt.Rows(i)("AN_CODE")
                            AntiListItem.AntibioticName = dt.Rows(i)("ANC_DESC")
                        Else
                            AntiListItem.Antibiotic = ""
                            AntiListItem.AntibioticName = ""
                        End If
                        ' Once a row has set checkMIC, later rows skip the test. For example, if
                        ' row 1 has all four zones null (so empty strings) and row 2 has Zone3
                        ' set, checkMIC turns True at row 2 and stays True.
                        If checkMIC = False Then
                            If (Len(AntiListItem.Zone1) > 0 Or Len(AntiListItem.Zone2) > 0 Or Len(AntiListItem.Zone3) > 0 Or Len(AntiListItem.Zone4) > 0) Then
                                checkMIC = True
                            End If

                        End If
                        AntiList.Add(AntiListItem)
                    Next

                    ' unTickMIC is set only to 'Y', and only here. When no zone value exists it is
                    ' left unassigned and keeps whatever value the new MasterList started with.
                    If (checkMIC = True) Then
                        MasterList.unTickMIC = "Y"
                    End If
                    MasterList.AntibioticList = AntiList

                End If

            End If

            ' This block runs independently of the antibiotic block, on the same serial number,
            ' and loads the micro-agent findings.
            If Len(SerialNo) > 0 Then


                sql = "SELECT A.MRC_SLNO,A.OR_CODE , "
                sql &= "A.MRC_BETLCTCODE, "
                ' Each agent code is paired with a scalar subquery that fetches its MAC_DESC from
                ' MICROAGENT, and an unknown or null code gives a null description, mapped to
                ' empty below. Each subquery must find at most one row per MA_CODE; otherwise
                ' Oracle raises an error, which ends in the Catch.
                sql &= "(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_BETLCTCODE) betaLactamase, "

                sql &= "A.MRC_ESBLCODE,"
                sql &= "(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_ESBLCODE) ESBL, "

                sql &= "A.MRC_CONTMNTCODE,"
                sql &= "(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_CONTMNTCODE) Contaminant, "

                sql &= "A.MRC_VRECODE, "
                sql &= "(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_VRECODE) VRE,"

                sql &= "A.MRC_CARBAPCODE, "
                sql &= "(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_CARBAPCODE) carbapenemase, "

                sql &= "A.MRC_AMPCODE, "
                sql &= "(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_AMPCODE) AMPC, "

                sql &= "A.MRC_MRESISTCODE, "
                sql &= "(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_MRESISTCODE) Meth_Resistance,"

                sql &= "A.MRC_METLOBETCODE, "
                sql &= "(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_METLOBETCODE) METLOBETDESC, "

                sql &= "A.MRC_ICRESISTCODE, "
                sql &= "(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_ICRESISTCODE) ICResisitance,"
                sql &= "A.MRD_EDDATE "
                sql &= "FROM MICROAGENTDETL A, MICROMAST M "

                ' The join to MICROMAST means agent rows come back only if a master row with this
                ' serial number exists. The quote doubling works the same way as in the antibiotic
                ' query.
                sql &= "WHERE A.MRC_SLNO=M.MRC_SLNO and A.MRC_SLNO = '" & SerialNo.Trim.Replace("'", "''") & "'"

                OleCmdCheck.CommandText = sql
                dt = New DataTable
                Using oleDR As OleDb.OleDbDataReader = OleCmdCheck.ExecuteReader
                    Call dt.Load(oleDR)
                End Using


                ' Each agent row becomes one MicroAgentDetails that holds the organism code it
                ' applies to, plus both the code and the description for every agent column.
                If dt.Rows.Count > 0 Then
                    MicroList = New List(Of MicroAgentDetails)
                    For i = 0 To dt.Rows.Count - 1
                        Dim MicroListItem As New MicroAgentDetails

                        If IsDBNull(dt.Rows(i)("OR_CODE")) = False Then
                            MicroListItem.Organism = dt.Rows(i)("OR_CODE")
                        Else
                            MicroListItem.Organism = ""
                        End If

                        If IsDBNull(dt.Rows(i)("MRC_BETLCTCODE")) = False Then
                            MicroListItem.BetaLactamase = dt.Rows(i)("MRC_BETLCTCODE")
                        Else
                            MicroListItem.BetaLactamase = ""
                        End If

                        If IsDBNull(dt.Rows(i)("betaLactamase")) = False Then
                            MicroListItem.BetaLactamaseDesc = dt.Rows(i)("betaLactamase")
                        Else
                            MicroListItem.BetaLactamaseDesc = ""
                        End If

                        If IsDBNull(dt.Rows(i)("MRC_ESBLCODE")) = False Then
                            MicroListItem.ESBL = dt.Rows(i)("MRC_ESBLCODE")
                        Else
                            MicroListItem.ESBL = ""
                        End If

                        If IsDBNull(dt.Rows(i)("ESBL")) = False Then
                            MicroListItem.ESBLDesc = dt.Rows(i)("ESBL")
                        Else
                            MicroListItem.ESBLDesc = ""
                        End If

                        If IsDBNull(dt.Rows(i)("MRC_CONTMNTCODE")) = False Then
                            MicroListItem.ProbableContaminant = dt.Rows(i)("MRC_CONTMNTCODE")
                        Else
                            MicroListItem.ProbableContaminant = ""
                        End If

                        If IsDBNull(dt.Rows(i)("Contaminant")) = False Then
                            MicroListItem.ProbableContaminantDesc = dt.Rows(i)("Contaminant")
                        Else
                            MicroListItem.ProbableContaminantDesc = ""
                        End If

                        If IsDBNull(dt.Rows(i)("MRC_VRECODE")) = False Then
                            MicroListItem.VRE = dt.Rows(i)("MRC_VRECODE")
                        Else
                            MicroListItem.VRE = ""
                        End If

                        If IsDBNull(dt.Rows(i)("VRE")) = False Then
                            MicroListItem.VREDesc = dt.Rows(i)("VRE")
                        Else
                            MicroListItem.VREDesc = ""
                        End If

                        If IsDBNull(dt.Rows(i)("MRC_CARBAPCODE")) = False Then
                            MicroListItem.Carbapenemase = dt.Rows(i)("MRC_CARBAPCODE")
                        Else
                            MicroListItem.Carbapenemase = ""
                        End If

                        If IsDBNull(dt.Rows(i)("carbapenemase")) = False Then
                            MicroListItem.CarbapenemaseDesc = dt.Rows(i)("carbapenemase")
                        Else
                            MicroListItem.CarbapenemaseDesc = ""
                        End If

                        If IsDBNull(dt.Rows(i)("MRC_AMPCODE")) = False Then
                            MicroListItem.AMPC = dt.Rows(i)("MRC_AMPCODE")
                        Else
                            MicroListItem.AMPC = ""
                        End If

                        If IsDBNull(dt.Rows(i)("AMPC")) = False Then
                            MicroListItem.AMPCDesc = dt.Rows(i)("AMPC")
                        Else
                            MicroListItem.AMPCDesc = ""
                        End If

                        If IsDBNull(dt.Rows(i)("MRC_MRESISTCODE")) = False Then
                            MicroListItem.MethicillinResistance = dt.Rows(i)("MRC_MRESISTCODE")
                        Else
                            MicroListItem.MethicillinResistance = ""
                        End If

                        If IsDBNull(dt.Rows(i)("Meth_Resistance")) = False Then
                            MicroListItem.MethicillinResistanceDesc = dt.Rows(i)("Meth_Resistance")
                        Else
                            MicroListItem.MethicillinResistanceDesc = ""
                        End If

                        If IsDBNull(dt.Rows(i)("MRC_METLOBETCODE")) = False Then
                            MicroListItem.Metallobetalactamase = dt.Rows(i)("MRC_METLOBETCODE")
                        Else
                            MicroListItem.Metallobetalactamase = ""
                        End If

                        If IsDBNull(dt.Rows(i)("METLOBETDESC")) = False Then
                            MicroListItem.MetallobetalactamaseDesc = dt.Rows(i)("METLOBETDESC")
                        Else
                            MicroListItem.MetallobetalactamaseDesc = ""
                        End If

                        If IsDBNull(dt.Rows(i)("MRC_ICRESISTCODE")) = False Then
                            MicroListItem.InducibleClindamycinResistance = dt.Rows(i)("MRC_ICRESISTCODE")
                        Else
                            MicroListItem.InducibleClindamycinResistance = ""
                        End If

                        If IsDBNull(dt.Rows(i)("ICResisitance")) = False Then
                            MicroListItem.InducibleClindamycinResistanceDesc = dt.Rows(i)("ICResisitance")
                        Else
                            MicroListItem.InducibleClindamycinResistanceDesc = ""
                        End If
                        MicroList.Add(MicroListItem)
                    Next
                    MasterList.MicroAgentList = MicroList
                Else
                    MasterList.MicroAgentList = Nothing
                End If

            End If
            ' The connection is closed here only on the success path; the Finally block disposes
            ' it on every path.
            OleConn.Close()
            ' checkresult is True only when the master query returned a row, so a bill with no
            ' stored result yields Nothing, just as an error does.
            If checkresult Then
                Return MasterList
            Else
                Return Nothing
            End If

        Catch ex As Exception

            ' Logs the class and method name, the message and the request URL. Current is
            ' HttpContext.Current, so this line expects to run inside a web request. The exception
            ' is not rethrown, and the method returns Nothing.
            _Settings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposal runs on every path out of the Try, including the early throws for bad input
            ' and both returns above.
            OleCmdCheck.Dispose()
            OleConn.Dispose()
        End Try


    End Function

End Class
