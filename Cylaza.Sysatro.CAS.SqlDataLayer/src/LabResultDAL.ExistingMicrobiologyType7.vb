' Loads one saved microbiology result into a MicrobiologyResultMaster, looked up by a bill book
' number, one or more bill numbers and a test code. One OleDb connection and command are reused
' for three queries in a fixed order. The first reads the master row, with lookup descriptions
' pulled in through outer joins and scalar subqueries. The second reads the antibiotic sensitivity
' rows and the third the resistance-marker rows, both keyed by the master's serial number.
' Organism and growth names are resolved per code through GetOrganismNameFromCode and
' GetGrowthNameFromCode, database nulls become "", "0" or "N", and any exception is logged and
' returned as Nothing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core.LabResult
Imports Cylaza.Sysatro.CAS.Core
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns the filled master object when at least one master row matches, and Nothing both when
    ''' none matches and when anything throws. Callers therefore cannot tell "not found" from
    ''' "failed" by the return value alone. BillNo may hold a comma-separated list, optionally
    ''' single-quoted, and each entry becomes its own bound parameter. BillBookNo and Test are
    ''' embedded in the SQL as quoted literals instead.
    ''' </summary>
    Public Function GetExistingMicrobiologyResultType7(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As MicrobiologyResultMaster

        Dim objMicrobiology As MicrobiologyResultMaster
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim myAppSettings As New AppSettings
        Dim strSQL As String = ""
        Dim dtMicrobiologyResult As New DataTable
        ' Holds the master row's MRC_SLNO once it is read. The two detail queries run only when
        ' this is non-empty, so a master row with a null serial returns without antibiotic or
        ' micro-agent lists.
        Dim strSerialNo As String = ""
        ' Set only when the master query returns a row. It decides at the end between returning
        ' objMicrobiology and returning Nothing, even though objMicrobiology is always
        ' constructed.
        Dim blnRecords As Boolean = False
        'To include GroupName for Organism
        Dim dtOrganismDetails As New DataTable
        ' Scratch values for one organism lookup at a time. They are cleared before each of the
        ' four organism slots is filled.
        Dim OName As String = ""
        Dim OrganismGroup As String = ""
        Dim OGroupName As String = ""
        objMicrobiology = New MicrobiologyResultMaster
        Try
            ' Len of Nothing is 0 in VB, so null arguments are rejected here as well as empty
            ' ones. The thrown exception is caught by the method's own Catch, so the caller
            ' receives Nothing plus a log entry rather than an exception.
            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Then Throw New Exception("Unable to filter information")
            objConnection.ConnectionString = myAppSettings.GetConnectionString
            objConnection.Open()
            ' Copies the clinical user from AppSettings into the class-level sClinicalUser before
            ' any query is issued.
            sClinicalUser = myAppSettings.GetClinicalUser
            objCommand.Connection = objConnection


            ' The master SELECT pulls every micromast column the object needs, plus descriptions
            ' from joined or sub-queried lookup tables, so a single round trip covers most fields.
            strSQL = "SELECT M.SM_CODE, "
            strSQL += "S.SMC_DESC, "
            strSQL += "M.MI_CODE, "
            strSQL += "I.MIC_DESC, "
            strSQL += "M.MRC_SMEAR, "
            strSQL += "M.MRC_FLUIDTYPE, "
            strSQL += "M.MRC_LABNO, "
            strSQL += "M.MRD_RECEIPT, "
            ' TO_CHAR renders receipt time as 12-hour text with an AM/PM marker. This
            ' ready-formatted string is stored separately from the raw MRD_RECEIPT value read at
            ' the same time.
            strSQL += "TO_CHAR(M.MRD_RECEIPT,'DD/MM/YYYY HH:MI AM') MRD_RECEIPTTIME, "
            strSQL += "M.OR_CODE1, "
            ' The OR_NAME and GR_NAME columns are empty literals that nothing below reads.
            ' Organism and growth names are fetched afterwards by code through the helper lookups.
            strSQL += "'' OR_NAME1, "
            strSQL += "M.OR_CODE2, "
            strSQL += "'' OR_NAME2, "
            strSQL += "M.OR_CODE3, "
            strSQL += "'' OR_NAME3, "
            strSQL += "M.OR_CODE4, "
            strSQL += "'' OR_NAME4, "
            strSQL += "M.GR_CODE1, "
            strSQL += "'' GR_NAME1, "
            strSQL += "M.GR_CODE1_REMARKS, "
            strSQL += "M.GR_CODE2, "
            strSQL += "'' GR_NAME2, "
            strSQL += "M.GR_CODE2_REMARKS, "
            strSQL += "M.GR_CODE3, "
            strSQL += "'' GR_NAME3, "
            strSQL += "M.GR_CODE3_REMARKS, "
            strSQL += "M.GR_CODE4, "
            strSQL += "'' GR_NAME4, "
            strSQL += "M.GR_CODE4_REMARKS, "
            strSQL += "M.MRC_REMARKS, "
            strSQL += "M.MRC_DONE, "
            strSQL += "T.LTC_DESC, "
            strSQL += "M.OU_CODE, "
            strSQL += "M.BMC_SLNO, "
            strSQL += "M.PD_CODE, "
            strSQL += "M.US_CODE, "
            strSQL += "M.MRC_CANCEL, "
            strSQL += "M.MRC_PRINTED, "
            strSQL += "M.MRC_SLNO, "
            strSQL += "M.MR_NO, "
            strSQL += "M.MRD_DATE, "
            strSQL += "M.BMC_CNT, "
            ' NVL maps a null completion flag to 'N', so the DBNull branch for MRC_RESULTCOMPLETED
            ' further down does not run for this column.
            strSQL += "M.MRD_EDDATE ,NVL(M.MRC_RESULTCOMPLETED,'N') MRC_RESULTCOMPLETED,  "
            strSQL += " M.ST_CODE, "
            ' Each scalar subquery yields null when the code has no match in its lookup table.
            ' Oracle raises an error if a subquery finds more than one row, and the outer Catch
            ' then turns that error into a Nothing result.
            strSQL += " (SELECT P.STC_DESC FROM SpecimenType P WHERE P.ST_CODE = M.ST_CODE) STYPE, "
            strSQL += " M.MRN_SAMPLEVOL, "
            strSQL += " M.MRC_ANATOMICODE, "
            strSQL += " (SELECT A.MAC_DESC FROM MICROAGENT A WHERE A.MA_CODE=M.MRC_ANATOMICODE) ANOTOMICALSITE, "
            strSQL += " M.MRC_RESULTSTATUS, "
            strSQL += " TO_CHAR(M.MRD_RESULTTIME,'DD/MM/YYYY HH:MI AM') MRD_RESULTTIME, "
            strSQL += " M.MRC_MSCOPYCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=M.MRC_MSCOPYCODE) microscopy, "
            strSQL += " M.MRC_PUSCELLCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=M.MRC_PUSCELLCODE) puscell,  "
            strSQL += " M.MRC_EPITHCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=M.MRC_EPITHCODE) Epi_Cell, "
            strSQL += " M.MRC_GSTAINCODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=M.MRC_GSTAINCODE) Gram_Strain,"
            strSQL += " M.MRC_ZIEHLCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=M.MRC_ZIEHLCODE) MRC_Ziehl, "
            strSQL += " M.MRC_GRADECODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=M.MRC_GRADECODE) grading,"
            strSQL += " M.MRC_FSTIANCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=M.MRC_FSTIANCODE) Flu_starin, "
            strSQL += " M.MRC_SSTIANCODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=M.MRC_SSTIANCODE) special_starin, "
            strSQL += " M.MRC_COMMENTS ,"
            ' Culture and isolation names come from the same GROWTH table, filtered by GRC_TYPE
            ' 'C' or 'I' and by active status 'Y'. An inactive or mistyped code therefore gives a
            ' null name while the code itself is still returned.
            strSQL += " M.MRC_Culture,(SELECT GC.GRC_DESC FROM GROWTH GC WHERE M.MRC_Culture=GC.GR_CODE AND  GC.GRC_STATUS = 'Y' AND GC.GRC_TYPE= 'C') CultureName,"
            strSQL += " M.MRC_Isolation, (SELECT GI.GRC_DESC FROM GROWTH GI WHERE M.MRC_Isolation=GI.GR_CODE AND  GI.GRC_STATUS = 'Y' AND GI.GRC_TYPE= 'I') IsolationName "
            Dim strBillNoList As String = ""
            ' Each comma-separated bill number becomes one "?" placeholder with a matching
            ' positional parameter. For example, "'12', 13" gives the items 12 and 13 and the IN
            ' list "?,?". OleDb binds parameters by position, so these must remain the only
            ' placeholders in the statement, or the parameter order has to be adjusted to match.
            For Each strBillNoItem As String In BillNo.Split(","c)
                strBillNoItem = strBillNoItem.Trim()
                ' Strips one pair of surrounding single quotes and collapses doubled quotes, so
                ' "'A''B'" is bound as A'B. The length check keeps a lone "'" from reaching
                ' Substring with a negative length. An empty entry such as the middle of "12,,13"
                ' still gets a placeholder bound to an empty string.
                If strBillNoItem.Length >= 2 AndAlso strBillNoItem.StartsWith("'") AndAlso strBillNoItem.EndsWith("'") Then
                    strBillNoItem = strBillNoItem.Substring(1, strBillNoItem.Length - 2).Replace("''", "'")
                End If
                If strBillNoList.Length > 0 Then strBillNoList += ","
                strBillNoList += "?"
                objCommand.Parameters.AddWithValue("?", strBillNoItem)
            Next
            ' The Oracle (+) markers make SPECIMEN and MICROINVGST optional joins. labtechnician
            ' is an inner join, so a master row whose MRC_DONE has no matching LT_CODE, including
            ' a null one, is not returned.
            strSQL += " FROM micromast M, labtechnician T, SPECIMEN S, MICROINVGST I "
            ' BillBookNo and Test are inlined with each single quote doubled, so a quote in the
            ' input stays inside the SQL string literal.
            strSQL += " WHERE M.BMC_SLNO='" & Replace(BillBookNo, "'", "''") & "' and  "
            strSQL += " M.BMC_CNT in (" & strBillNoList & ") and  "
            strSQL += " M.PD_CODE='" & Replace(Test, "'", "''") & "' and  "
            strSQL += " T.LT_CODE=M.MRC_DONE and "
            strSQL += " S.SM_CODE(+)=M.SM_CODE and "
            strSQL += " I.MI_CODE(+)=M.MI_CODE   "

            objCommand.CommandText = strSQL
            dtMicrobiologyResult = New DataTable
            ' The Using block closes the reader before the command text is replaced and run again
            ' on the same connection, which must not have an open reader at that point.
            Using reader As OleDbDataReader = objCommand.ExecuteReader()
                dtMicrobiologyResult.Load(reader)
            End Using
            ' Clearing the parameters is needed because the same command object runs the later
            ' queries, which contain no placeholders. Leftover bill-number parameters must not be
            ' sent with them.
            objCommand.Parameters.Clear()
            ' Only the first matching row is used. When several bill numbers match, the remaining
            ' master rows are ignored and their serial numbers never drive the detail queries.
            If dtMicrobiologyResult.Rows.Count > 0 Then
                blnRecords = True
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("SM_CODE")) Then
                    ' The code and its description are read as a pair. A non-null SM_CODE whose
                    ' SPECIMEN row is missing leaves SMC_DESC null, CStr then throws, and the
                    ' outer Catch returns Nothing.
                    objMicrobiology.Specimen = CStr(dtMicrobiologyResult.Rows(0).Item("SM_CODE"))
                    objMicrobiology.SpecimenName = CStr(dtMicrobiologyResult.Rows(0).Item("SMC_DESC"))
                Else
                    objMicrobiology.Specimen = ""
                    objMicrobiology.SpecimenName = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("ST_CODE")) Then
                    ' STYPE is converted with CStr, like SMC_DESC. A specimen-type code with no
                    ' SpecimenType row therefore ends the whole load in the Catch path.
                    objMicrobiology.SpecimenType = CStr(dtMicrobiologyResult.Rows(0).Item("ST_CODE"))
                    objMicrobiology.NameSpecimenType = CStr(dtMicrobiologyResult.Rows(0).Item("STYPE"))
                Else
                    objMicrobiology.SpecimenType = ""
                    objMicrobiology.NameSpecimenType = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRN_SAMPLEVOL")) Then
                    ' A null sample volume becomes 0 rather than staying unset.
                    objMicrobiology.SampleVolume = CDbl(dtMicrobiologyResult.Rows(0).Item("MRN_SAMPLEVOL"))
                Else
                    objMicrobiology.SampleVolume = 0
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_ANATOMICODE")) Then
                    objMicrobiology.AnatomicalSite = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_ANATOMICODE"))
                    objMicrobiology.NameAnatomicalSite = CStr(dtMicrobiologyResult.Rows(0).Item("ANOTOMICALSITE"))
                Else
                    objMicrobiology.AnatomicalSite = ""
                    objMicrobiology.NameAnatomicalSite = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_RESULTSTATUS")) Then
                    ' A null report status becomes "0", the same default used for the coded
                    ' microscopy, stain and grading fields. Their descriptions default to ""
                    ' instead.
                    objMicrobiology.ReportStatus = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_RESULTSTATUS"))
                Else
                    objMicrobiology.ReportStatus = "0"
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRD_RESULTTIME")) Then
                    objMicrobiology.ReportGeneratedTimeAsString = CStr(dtMicrobiologyResult.Rows(0).Item("MRD_RESULTTIME"))
                Else
                    objMicrobiology.ReportGeneratedTimeAsString = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_MSCOPYCODE")) Then
                    ' Each microscopy-related field is a code/description pair read from two
                    ' separate columns with separate null checks. A code with no MICROAGENT match
                    ' keeps its code and gets an empty description.
                    objMicrobiology.Microscopy = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_MSCOPYCODE"))
                Else
                    objMicrobiology.Microscopy = "0"
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("microscopy")) Then
                    objMicrobiology.MicroscopyDesc = CStr(dtMicrobiologyResult.Rows(0).Item("microscopy"))
                Else
                    objMicrobiology.MicroscopyDesc = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_PUSCELLCODE")) Then
                    objMicrobiology.PusCells = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_PUSCELLCODE"))
                Else
                    objMicrobiology.PusCells = "0"
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("puscell")) Then
                    objMicrobiology.PusCellsDesc = CStr(dtMicrobiologyResult.Rows(0).Item("puscell"))
                Else
                    objMicrobiology.PusCellsDesc = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_EPITHCODE")) Then
                    objMicrobiology.EpithelialCells = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_EPITHCODE"))
                Else
                    objMicrobiology.EpithelialCells = "0"
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("Epi_Cell")) Then
                    objMicrobiology.EpithelialCellsDesc = CStr(dtMicrobiologyResult.Rows(0).Item("Epi_Cell"))
                Else
                    objMicrobiology.EpithelialCellsDesc = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_GSTAINCODE")) Then
                    objMicrobiology.GramStain = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_GSTAINCODE"))
                Else
                    objMicrobiology.GramStain = "0"
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("Gram_Strain")) Then
                    objMicrobiology.GramStainDesc = CStr(dtMicrobiologyResult.Rows(0).Item("Gram_Strain"))
                Else
                    objMicrobiology.GramStainDesc = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_ZIEHLCODE")) Then
                    objMicrobiology.ZiehlNeelsen = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_ZIEHLCODE"))
                Else
                    objMicrobiology.ZiehlNeelsen = "0"
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_Ziehl")) Then
                    objMicrobiology.ZiehlNeelsenDesc = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_Ziehl"))
                Else
                    objMicrobiology.ZiehlNeelsenDesc = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_GRADECODE")) Then
                    objMicrobiology.Grading = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_GRADECODE"))
                Else
                    objMicrobiology.Grading = "0"
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("grading")) Then
                    objMicrobiology.GradingDesc = CStr(dtMicrobiologyResult.Rows(0).Item("grading"))
                Else
                    objMicrobiology.GradingDesc = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_FSTIANCODE")) Then
                    objMicrobiology.FlouresantStain = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_FSTIANCODE"))
                Else
                    objMicrobiology.FlouresantStain = "0"
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("Flu_starin")) Then
                    objMicrobiology.FlouresantStainDesc = CStr(dtMicrobiologyResult.Rows(0).Item("Flu_starin"))
                Else
                    objMicrobiology.FlouresantStainDesc = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_SSTIANCODE")) Then
                    objMicrobiology.SpecialStain = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_SSTIANCODE"))
                Else
                    objMicrobiology.SpecialStain = "0"
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("special_starin")) Then
                    objMicrobiology.SpecialStainDesc = CStr(dtMicrobiologyResult.Rows(0).Item("special_starin"))
                Else
                    objMicrobiology.SpecialStainDesc = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MI_CODE")) Then
                    objMicrobiology.Investigation = CStr(dtMicrobiologyResult.Rows(0).Item("MI_CODE"))
                    objMicrobiology.InvestigationName = CStr(dtMicrobiologyResult.Rows(0).Item("MIC_DESC"))
                Else
                    objMicrobiology.Investigation = ""
                    objMicrobiology.InvestigationName = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_RESULTCOMPLETED")) Then
                    ' These fields are assigned the raw column value without CStr. They rely on
                    ' VB's implicit conversion to the property type.
                    objMicrobiology.CompletedResult = dtMicrobiologyResult.Rows(0).Item("MRC_RESULTCOMPLETED")
                Else
                    objMicrobiology.CompletedResult = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_SMEAR")) Then
                    objMicrobiology.Smear = dtMicrobiologyResult.Rows(0).Item("MRC_SMEAR")
                Else
                    objMicrobiology.Smear = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_FLUIDTYPE")) Then
                    objMicrobiology.FluidType = dtMicrobiologyResult.Rows(0).Item("MRC_FLUIDTYPE")
                Else
                    objMicrobiology.FluidType = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_LABNO")) Then
                    objMicrobiology.LabNo = dtMicrobiologyResult.Rows(0).Item("MRC_LABNO")
                Else
                    objMicrobiology.LabNo = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRD_RECEIPT")) Then
                    ' The raw receipt date and its formatted text come from the same column, so
                    ' they are null together. ReceiptDate becomes Nothing, the default for its
                    ' type, rather than an empty string.
                    objMicrobiology.ReceiptDate = dtMicrobiologyResult.Rows(0).Item("MRD_RECEIPT")
                    objMicrobiology.ReceiptDateTime = dtMicrobiologyResult.Rows(0).Item("MRD_RECEIPTTIME")
                Else
                    objMicrobiology.ReceiptDate = Nothing
                    objMicrobiology.ReceiptDateTime = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_SLNO")) Then
                    objMicrobiology.SerialNo = dtMicrobiologyResult.Rows(0).Item("MRC_SLNO")
                    ' The serial number is kept both on the object and in strSerialNo, which gates
                    ' and keys the two detail queries below.
                    strSerialNo = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_SLNO"))
                Else
                    objMicrobiology.SerialNo = ""
                End If

                ' Each organism slot stores its code, then resolves name, group code and group
                ' name from the first row of the table returned by GetOrganismNameFromCode. The
                ' lookup must return at least one row; an empty table makes Rows(0) throw, and the
                ' whole method returns Nothing.
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("OR_CODE1")) Then
                    objMicrobiology.Organism1 = dtMicrobiologyResult.Rows(0).Item("OR_CODE1")
                    dtOrganismDetails = New DataTable
                    dtOrganismDetails = GetOrganismNameFromCode(CStr(dtMicrobiologyResult.Rows(0).Item("OR_CODE1")))
                    ' The scratch values are reset before each lookup. Without this, a null
                    ' ORC_DESC, OG_CODE or OGC_DESC would carry over the previous organism's value
                    ' into this slot.
                    OName = "" : OrganismGroup = "" : OGroupName = ""
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("ORC_DESC")) Then OName = CStr(dtOrganismDetails.Rows(0).Item("ORC_DESC"))
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("OG_CODE")) Then OrganismGroup = CStr(dtOrganismDetails.Rows(0).Item("OG_CODE"))
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("OGC_DESC")) Then OGroupName = CStr(dtOrganismDetails.Rows(0).Item("OGC_DESC"))
                    objMicrobiology.STROrganism1 = OName
                    objMicrobiology.Ogroup1 = OrganismGroup
                    objMicrobiology.STROgroup1 = OGroupName
                Else
                    ' An empty organism slot clears the code, name, group and group name together,
                    ' so the four properties stay consistent.
                    objMicrobiology.Organism1 = ""
                    objMicrobiology.STROrganism1 = ""
                    objMicrobiology.Ogroup1 = ""
                    objMicrobiology.STROgroup1 = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("OR_CODE2")) Then
                    objMicrobiology.Organism2 = dtMicrobiologyResult.Rows(0).Item("OR_CODE2")
                    dtOrganismDetails = New DataTable
                    dtOrganismDetails = GetOrganismNameFromCode(CStr(dtMicrobiologyResult.Rows(0).Item("OR_CODE2")))
                    OName = "" : OrganismGroup = "" : OGroupName = ""
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("ORC_DESC")) Then OName = CStr(dtOrganismDetails.Rows(0).Item("ORC_DESC"))
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("OG_CODE")) Then OrganismGroup = CStr(dtOrganismDetails.Rows(0).Item("OG_CODE"))
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("OGC_DESC")) Then OGroupName = CStr(dtOrganismDetails.Rows(0).Item("OGC_DESC"))
                    objMicrobiology.STROrganism2 = OName
                    objMicrobiology.Ogroup2 = OrganismGroup
                    objMicrobiology.STROgroup2 = OGroupName
                Else
                    objMicrobiology.Organism2 = ""
                    objMicrobiology.STROrganism2 = ""
                    objMicrobiology.Ogroup2 = ""
                    objMicrobiology.STROgroup2 = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("OR_CODE3")) Then
                    objMicrobiology.Organism3 = dtMicrobiologyResult.Rows(0).Item("OR_CODE3")
                    dtOrganismDetails = New DataTable
                    dtOrganismDetails = GetOrganismNameFromCode(CStr(dtMicrobiologyResult.Rows(0).Item("OR_CODE3")))
                    OName = "" : OrganismGroup = "" : OGroupName = ""
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("ORC_DESC")) Then OName = CStr(dtOrganismDetails.Rows(0).Item("ORC_DESC"))
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("OG_CODE")) Then OrganismGroup = CStr(dtOrganismDetails.Rows(0).Item("OG_CODE"))
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("OGC_DESC")) Then OGroupName = CStr(dtOrganismDetails.Rows(0).Item("OGC_DESC"))
                    objMicrobiology.STROrganism3 = OName
                    objMicrobiology.Ogroup3 = OrganismGroup
                    objMicrobiology.STROgroup3 = OGroupName
                Else
                    objMicrobiology.Organism3 = ""
                    objMicrobiology.STROrganism3 = ""
                    objMicrobiology.Ogroup3 = ""
                    objMicrobiology.STROgroup3 = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("OR_CODE4")) Then
                    objMicrobiology.Organism4 = dtMicrobiologyResult.Rows(0).Item("OR_CODE4")
                    dtOrganismDetails = New DataTable
                    dtOrganismDetails = GetOrganismNameFromCode(CStr(dtMicrobiologyResult.Rows(0).Item("OR_CODE4")))
                    OName = "" : OrganismGroup = "" : OGroupName = ""
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("ORC_DESC")) Then OName = CStr(dtOrganismDetails.Rows(0).Item("ORC_DESC"))
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("OG_CODE")) Then OrganismGroup = CStr(dtOrganismDetails.Rows(0).Item("OG_CODE"))
                    If Not IsDBNull(dtOrganismDetails.Rows(0).Item("OGC_DESC")) Then OGroupName = CStr(dtOrganismDetails.Rows(0).Item("OGC_DESC"))
                    objMicrobiology.STROrganism4 = OName
                    objMicrobiology.Ogroup4 = OrganismGroup
                    objMicrobiology.STROgroup4 = OGroupName
                Else
                    objMicrobiology.Organism4 = ""
                    objMicrobiology.STROrganism4 = ""
                    objMicrobiology.Ogroup4 = ""
                    objMicrobiology.STROgroup4 = ""
                End If
                ' Growth codes are resolved to a single name string by GetGrowthNameFromCode, one
                ' call per non-null slot. Up to four extra lookups can run after the master query.
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("GR_CODE1")) Then
                    objMicrobiology.GCML1Code = dtMicrobiologyResult.Rows(0).Item("GR_CODE1")
                    objMicrobiology.STRGCML1Code = GetGrowthNameFromCode(CStr(dtMicrobiologyResult.Rows(0).Item("GR_CODE1")))
                Else
                    objMicrobiology.GCML1Code = ""
                    objMicrobiology.STRGCML1Code = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("GR_CODE2")) Then
                    objMicrobiology.GCML2Code = dtMicrobiologyResult.Rows(0).Item("GR_CODE2")
                    objMicrobiology.STRGCML2Code = GetGrowthNameFromCode(CStr(dtMicrobiologyResult.Rows(0).Item("GR_CODE2")))
                Else
                    objMicrobiology.GCML2Code = ""
                    objMicrobiology.STRGCML2Code = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("GR_CODE3")) Then
                    objMicrobiology.GCML3Code = dtMicrobiologyResult.Rows(0).Item("GR_CODE3")
                    objMicrobiology.STRGCML3Code = GetGrowthNameFromCode(CStr(dtMicrobiologyResult.Rows(0).Item("GR_CODE3")))
                Else
                    objMicrobiology.GCML3Code = ""
                    objMicrobiology.STRGCML3Code = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("GR_CODE4")) Then
                    objMicrobiology.GCML4Code = dtMicrobiologyResult.Rows(0).Item("GR_CODE4")
                    objMicrobiology.STRGCML4Code = GetGrowthNameFromCode(CStr(dtMicrobiologyResult.Rows(0).Item("GR_CODE4")))
                Else
                    objMicrobiology.GCML4Code = ""
                    objMicrobiology.STRGCML4Code = ""
                End If
                ' Each remarks column is independent of its growth code, so a remark can be
                ' returned for a slot whose code is empty.
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("GR_CODE1_REMARKS")) Then objMicrobiology.GCML1Remarks = dtMicrobiologyResult.Rows(0).Item("GR_CODE1_REMARKS") Else objMicrobiology.GCML1Remarks = ""
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("GR_CODE2_REMARKS")) Then objMicrobiology.GCML2Remarks = dtMicrobiologyResult.Rows(0).Item("GR_CODE2_REMARKS") Else objMicrobiology.GCML2Remarks = ""
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("GR_CODE3_REMARKS")) Then objMicrobiology.GCML3Remarks = dtMicrobiologyResult.Rows(0).Item("GR_CODE3_REMARKS") Else objMicrobiology.GCML3Remarks = ""
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("GR_CODE4_REMARKS")) Then objMicrobiology.GCML4Remarks = dtMicrobiologyResult.Rows(0).Item("GR_CODE4_REMARKS") Else objMicrobiology.GCML4Remarks = ""
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_REMARKS")) Then
                    objMicrobiology.Remarks = dtMicrobiologyResult.Rows(0).Item("MRC_REMARKS")
                Else
                    objMicrobiology.Remarks = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_COMMENTS")) Then
                    objMicrobiology.Comments = dtMicrobiologyResult.Rows(0).Item("MRC_COMMENTS")
                Else
                    objMicrobiology.Comments = ""
                End If
                ' TechnicianName comes from the inner-joined labtechnician row. It is set together
                ' with the MRC_DONE code, which the join has already required to match.
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_DONE")) Then
                    objMicrobiology.LabTechnician = dtMicrobiologyResult.Rows(0).Item("MRC_DONE")
                    objMicrobiology.TechnicianName = dtMicrobiologyResult.Rows(0).Item("LTC_DESC")
                Else
                    objMicrobiology.LabTechnician = ""
                    objMicrobiology.TechnicianName = ""
                End If
                ' ToString on a DBNull name gives "", so a culture code with no active GROWTH
                ' match still loads, with an empty name, where CStr would have thrown.
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_Culture")) Then
                    objMicrobiology.Culture = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_Culture"))
                    objMicrobiology.CultureName = dtMicrobiologyResult.Rows(0).Item("CultureName").ToString()
                Else
                    objMicrobiology.Culture = ""
                    objMicrobiology.CultureName = ""
                End If
                If Not IsDBNull(dtMicrobiologyResult.Rows(0).Item("MRC_Isolation")) Then
                    objMicrobiology.Isolation = CStr(dtMicrobiologyResult.Rows(0).Item("MRC_Isolation"))
                    objMicrobiology.IsolationName = dtMicrobiologyResult.Rows(0).Item("IsolationName").ToString()
                Else
                    objMicrobiology.Isolation = ""
                    objMicrobiology.IsolationName = ""
                End If

            End If

            ' Antibiotic details load only when a master row supplied a serial number. Otherwise
            ' AntibioticList and unTickMIC keep whatever MicrobiologyResultMaster starts with.
            If Len(strSerialNo) > 0 Then
                Dim blnAntibioticsWithZones As Boolean = False
                strSQL = "SELECT D.MRC_MIC1, "
                strSQL += "D.MRC_MIC2, "
                strSQL += "D.MRC_MIC3, "
                strSQL += "D.MRC_MIC4, "
                strSQL += "D.MRC_SEN1, "
                strSQL += "D.MRC_SEN2, "
                strSQL += "D.MRC_SEN3, "
                strSQL += "D.MRC_SEN4, "
                strSQL += "D.MRN_ZONE1, "
                strSQL += "D.MRN_ZONE2, "
                strSQL += "D.MRN_ZONE3, "
                strSQL += "D.MRN_ZONE4, "
                strSQL += "D.MRC_SEN5, "
                strSQL += "D.MRC_SLNO, "
                strSQL += "D.AN_CODE, "
                strSQL += "A.ANC_DESC, "
                strSQL += "D.MRC_ANTITAKEN, "
                strSQL += "D.MRD_EDDATE ,"
                strSQL += "D.MRC_HIDEINPRINT, "
                strSQL += "D.MRC_HIDEINPRINT2, "
                strSQL += "D.MRC_HIDEINPRINT3, "
                strSQL += "D.MRC_HIDEINPRINT4 "
                ' The inner join to antibiotics drops any microdetl row whose AN_CODE has no
                ' antibiotics entry, so such rows never appear in AntibioticList.
                strSQL += " FROM microdetl D, antibiotics A "
                ' The serial number is trimmed and inlined here. The parameter collection was
                ' cleared earlier, so this statement runs with no bound values.
                strSQL += "WHERE D.AN_CODE=A.AN_CODE and D.MRC_SLNO = '" & strSerialNo.Trim & "'"

                objCommand.CommandText = strSQL
                blnAntibioticsWithZones = False
                dtMicrobiologyResult = New DataTable
                Using reader As OleDbDataReader = objCommand.ExecuteReader()
                    dtMicrobiologyResult.Load(reader)
                End Using
                If dtMicrobiologyResult.Rows.Count > 0 Then
                    Dim objAsciidetails As MicrobiologyResultDetail
                    Dim arrAsciidetails As List(Of MicrobiologyResultDetail)
                    arrAsciidetails = New List(Of MicrobiologyResultDetail)
                    ' Builds one MicrobiologyResultDetail per sensitivity row. It holds four MIC
                    ' values, four results and four zone values, matching the four organism slots
                    ' on the master. Nulls become "".
                    For c = 0 To dtMicrobiologyResult.Rows.Count - 1
                        objAsciidetails = New MicrobiologyResultDetail
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_MIC1")) Then objAsciidetails.MIC1 = dtMicrobiologyResult.Rows(c).Item("MRC_MIC1") Else objAsciidetails.MIC1 = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_MIC2")) Then objAsciidetails.MIC2 = dtMicrobiologyResult.Rows(c).Item("MRC_MIC2") Else objAsciidetails.MIC2 = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_MIC3")) Then objAsciidetails.MIC3 = dtMicrobiologyResult.Rows(c).Item("MRC_MIC3") Else objAsciidetails.MIC3 = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_MIC4")) Then objAsciidetails.MIC4 = dtMicrobiologyResult.Rows(c).Item("MRC_MIC4") Else objAsciidetails.MIC4 = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_SEN1")) Then objAsciidetails.Result1 = dtMicrobiologyResult.Rows(c).Item("MRC_SEN1") Else objAsciidetails.Result1 = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_SEN2")) Then objAsciidetails.Result2 = dtMicrobiologyResult.Rows(c).Item("MRC_SEN2") Else objAsciidetails.Result2 = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_SEN3")) Then objAsciidetails.Result3 = dtMicrobiologyResult.Rows(c).Item("MRC_SEN3") Else objAsciidetails.Result3 = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_SEN4")) Then objAsciidetails.Result4 = dtMicrobiologyResult.Rows(c).Item("MRC_SEN4") Else objAsciidetails.Result4 = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRN_ZONE1")) Then objAsciidetails.Zone1 = dtMicrobiologyResult.Rows(c).Item("MRN_ZONE1") Else objAsciidetails.Zone1 = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRN_ZONE2")) Then objAsciidetails.Zone2 = dtMicrobiologyResult.Rows(c).Item("MRN_ZONE2") Else objAsciidetails.Zone2 = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRN_ZONE3")) Then objAsciidetails.Zone3 = dtMicrobiologyResult.Rows(c).Item("MRN_ZONE3") Else objAsciidetails.Zone3 = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRN_ZONE4")) Then objAsciidetails.Zone4 = dtMicrobiologyResult.Rows(c).Item("MRN_ZONE4") Else objAsciidetails.Zone4 = ""
                        ' In a single-line If, both statements after Then run when AN_CODE is
                        ' present and both after Else run when it is null. The code and the name
                        ' are therefore always set together.
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("AN_CODE")) Then objAsciidetails.Antibiotic = dtMicrobiologyResult.Rows(c).Item("AN_CODE") : objAsciidetails.AntibioticName = dtMicrobiologyResult.Rows(c).Item("ANC_DESC") Else objAsciidetails.Antibiotic = "" : objAsciidetails.AntibioticName = ""
                        ' A null hide-in-print flag defaults to "N" for each of the four slots, so
                        ' callers always get an explicit flag value.
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_HIDEINPRINT")) Then
                            objAsciidetails.hideinprint = dtMicrobiologyResult.Rows(c).Item("MRC_HIDEINPRINT")
                        Else
                            objAsciidetails.hideinprint = "N"
                        End If
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_HIDEINPRINT2")) Then
                            objAsciidetails.hideinprint2 = dtMicrobiologyResult.Rows(c).Item("MRC_HIDEINPRINT2")
                        Else
                            objAsciidetails.hideinprint2 = "N"
                        End If
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_HIDEINPRINT3")) Then
                            objAsciidetails.hideinprint3 = dtMicrobiologyResult.Rows(c).Item("MRC_HIDEINPRINT3")
                        Else
                            objAsciidetails.hideinprint3 = "N"
                        End If
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_HIDEINPRINT4")) Then
                            objAsciidetails.hideinprint4 = dtMicrobiologyResult.Rows(c).Item("MRC_HIDEINPRINT4")
                        Else
                            objAsciidetails.hideinprint4 = "N"
                        End If

                        ' Once any zone on any row is non-empty, the flag stays true and later
                        ' rows are not checked. For example, with three rows where only the second
                        ' has Zone3 filled, the flag turns on at the second row and unTickMIC
                        ' becomes "Y".
                        If blnAntibioticsWithZones = False Then
                            If Len(objAsciidetails.Zone1) > 0 Or Len(objAsciidetails.Zone2) > 0 Or Len(objAsciidetails.Zone3) > 0 Or Len(objAsciidetails.Zone4) > 0 Then
                                blnAntibioticsWithZones = True
                            End If
                        End If
                        arrAsciidetails.Add(objAsciidetails)
                    Next
                    ' unTickMIC is only ever set to "Y" here. When no row has a zone value, it is
                    ' left untouched rather than cleared.
                    If blnAntibioticsWithZones = True Then
                        objMicrobiology.unTickMIC = "Y"
                    End If
                    ' The list is attached only when at least one row came back. An empty result
                    ' leaves AntibioticList as constructed.
                    objMicrobiology.AntibioticList = arrAsciidetails
                End If
            End If

            ' Micro-agent details use the same serial-number gate as the antibiotic query, and the
            ' two queries run on the shared command in this order.
            If Len(strSerialNo) > 0 Then
                strSQL = "SELECT A.MRC_SLNO,A.OR_CODE , "
                ' Each resistance marker, such as beta-lactamase, ESBL or VRE, is a MICROAGENT
                ' code with its description fetched by a scalar subquery. A missing match gives a
                ' null description, which becomes "" below.
                strSQL += "A.MRC_BETLCTCODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_BETLCTCODE) betaLactamase, "
                strSQL += "A.MRC_ESBLCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_ESBLCODE) ESBL, "
                strSQL += "A.MRC_CONTMNTCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_CONTMNTCODE) Contaminant, "
                strSQL += "A.MRC_VRECODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_VRECODE) VRE,"
                strSQL += "A.MRC_CARBAPCODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_CARBAPCODE) carbapenemase, "
                strSQL += "A.MRC_AMPCODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_AMPCODE) AMPC, "
                strSQL += "A.MRC_MRESISTCODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_MRESISTCODE) Meth_Resistance,"
                strSQL += "A.MRC_METLOBETCODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_METLOBETCODE) METLOBETDESC, "
                strSQL += "A.MRC_ICRESISTCODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=A.MRC_ICRESISTCODE) ICResisitance,"
                strSQL += "A.MRD_EDDATE "
                strSQL += "FROM MICROAGENTDETL A, MICROMAST M "
                ' Joining MICROMAST on the same serial limits results to agent rows whose master
                ' exists. That master is guaranteed here, because the serial was read from it.
                strSQL += "WHERE A.MRC_SLNO=M.MRC_SLNO and A.MRC_SLNO = '" & strSerialNo.Trim & "'"

                objCommand.CommandText = strSQL
                Dim blnOrganismMicroAgent As Boolean = False
                dtMicrobiologyResult = New DataTable
                Using reader As OleDbDataReader = objCommand.ExecuteReader()
                    dtMicrobiologyResult.Load(reader)
                End Using
                If dtMicrobiologyResult.Rows.Count > 0 Then
                    Dim objMicroAgentsDetails As MicroAgentDetails
                    Dim arrMicroAgents As List(Of MicroAgentDetails)
                    arrMicroAgents = New List(Of MicroAgentDetails)
                    ' One MicroAgentDetails is built per row and tagged with its OR_CODE. Callers
                    ' can then match resistance markers to the organism slots filled earlier.
                    For c = 0 To dtMicrobiologyResult.Rows.Count - 1
                        objMicroAgentsDetails = New MicroAgentDetails
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("OR_CODE")) Then objMicroAgentsDetails.Organism = dtMicrobiologyResult.Rows(c).Item("OR_CODE") Else objMicroAgentsDetails.Organism = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_BETLCTCODE")) Then objMicroAgentsDetails.BetaLactamase = dtMicrobiologyResult.Rows(c).Item("MRC_BETLCTCODE") Else objMicroAgentsDetails.BetaLactamase = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("betaLactamase")) Then objMicroAgentsDetails.BetaLactamaseDesc = dtMicrobiologyResult.Rows(c).Item("betaLactamase") Else objMicroAgentsDetails.BetaLactamaseDesc = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_ESBLCODE")) Then objMicroAgentsDetails.ESBL = dtMicrobiologyResult.Rows(c).Item("MRC_ESBLCODE") Else objMicroAgentsDetails.ESBL = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("ESBL")) Then objMicroAgentsDetails.ESBLDesc = dtMicrobiologyResult.Rows(c).Item("ESBL") Else objMicroAgentsDetails.ESBLDesc = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_CONTMNTCODE")) Then objMicroAgentsDetails.ProbableContaminant = dtMicrobiologyResult.Rows(c).Item("MRC_CONTMNTCODE") Else objMicroAgentsDetails.ProbableContaminant = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("Contaminant")) Then objMicroAgentsDetails.ProbableContaminantDesc = dtMicrobiologyResult.Rows(c).Item("Contaminant") Else objMicroAgentsDetails.ProbableContaminantDesc = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_VRECODE")) Then objMicroAgentsDetails.VRE = dtMicrobiologyResult.Rows(c).Item("MRC_VRECODE") Else objMicroAgentsDetails.VRE = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("VRE")) Then objMicroAgentsDetails.VREDesc = dtMicrobiologyResult.Rows(c).Item("VRE") Else objMicroAgentsDetails.VREDesc = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_CARBAPCODE")) Then objMicroAgentsDetails.Carbapenemase = dtMicrobiologyResult.Rows(c).Item("MRC_CARBAPCODE") Else objMicroAgentsDetails.Carbapenemase = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("carbapenemase")) Then objMicroAgentsDetails.CarbapenemaseDesc = dtMicrobiologyResult.Rows(c).Item("carbapenemase") Else objMicroAgentsDetails.CarbapenemaseDesc = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_AMPCODE")) Then objMicroAgentsDetails.AMPC = dtMicrobiologyResult.Rows(c).Item("MRC_AMPCODE") Else objMicroAgentsDetails.AMPC = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("AMPC")) Then objMicroAgentsDetails.AMPCDesc = dtMicrobiologyResult.Rows(c).Item("AMPC") Else objMicroAgentsDetails.AMPCDesc = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_MRESISTCODE")) Then objMicroAgentsDetails.MethicillinResistance = dtMicrobiologyResult.Rows(c).Item("MRC_MRESISTCODE") Else objMicroAgentsDetails.MethicillinResistance = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("Meth_Resistance")) Then objMicroAgentsDetails.MethicillinResistanceDesc = dtMicrobiologyResult.Rows(c).Item("Meth_Resistance") Else objMicroAgentsDetails.MethicillinResistanceDesc = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_METLOBETCODE")) Then objMicroAgentsDetails.Metallobetalactamase = dtMicrobiologyResult.Rows(c).Item("MRC_METLOBETCODE") Else objMicroAgentsDetails.Metallobetalactamase = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("METLOBETDESC")) Then objMicroAgentsDetails.MetallobetalactamaseDesc = dtMicrobiologyResult.Rows(c).Item("METLOBETDESC") Else objMicroAgentsDetails.MetallobetalactamaseDesc = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("MRC_ICRESISTCODE")) Then objMicroAgentsDetails.InducibleClindamycinResistance = dtMicrobiologyResult.Rows(c).Item("MRC_ICRESISTCODE") Else objMicroAgentsDetails.InducibleClindamycinResistance = ""
                        If Not IsDBNull(dtMicrobiologyResult.Rows(c).Item("ICResisitance")) Then objMicroAgentsDetails.InducibleClindamycinResistanceDesc = dtMicrobiologyResult.Rows(c).Item("ICResisitance") Else objMicroAgentsDetails.InducibleClindamycinResistanceDesc = ""
                        arrMicroAgents.Add(objMicroAgentsDetails)
                    Next
                    ' As with the antibiotic list, MicroAgentList is assigned only when rows
                    ' exist.
                    objMicrobiology.MicroAgentList = arrMicroAgents

                End If
            End If

            ' The connection is closed before returning on the success path. The Finally block
            ' still disposes both command and connection whether the method returns normally or
            ' through the Catch.
            objConnection.Close()
            If blnRecords = True Then
                Return objMicrobiology
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' The log entry records the method name, obtained through reflection, together with
            ' the exception message and source, then the error is swallowed. The caller only sees
            ' Nothing.
            myAppSettings.SaveTextToFile("LabResultDAL - Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

End Class
