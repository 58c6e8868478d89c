' Lab data access that serves lookup lists (doctors, nursing stations, work groups, calling
' rooms), the work list preparation queries and serial numbers, and transactional saves for
' calling-screen calls, cytology results and machine result edits. Every read goes through
' LabQueryTable, which opens a connection of its own and lets failures reach the caller. The
' public members catch those failures, log them through LogLabError and return Nothing, False or
' "F". Each write method opens one connection and transaction, binds positional ? values through
' OPBillDAL.OpBillSql in the order the placeholders appear, commits at the end and rolls back on
' failure. No state is shared between calls, but session values and error logging read
' HttpContext.Current, so these methods run inside a web request.
Partial Public Class LabResultDAL

    ''' <summary>
    ''' Active doctors of the hospital whose name or alias holds sWord (at most 50).
    ''' </summary>
    Public Function GetDoctorList(Optional ByVal sWord As String = "", Optional ByVal MhCode As String = "") As DataTable
        Try
            ' ROWNUM is applied in the outer query after the inner ORDER BY, so the 50 rows are
            ' the first 50 by name; a ROWNUM filter inside the inner query would cut the rows
            ' before sorting. Appending "" turns a Nothing word into an empty one, so the pattern
            ' becomes "%%" and every active doctor matches. Both the word and the columns are
            ' upper-cased, so "ram" becomes "%RAM%" and also matches "Ram" in either the name or
            ' the alias.
            Return LabQueryTable("SELECT * FROM (SELECT DOCTOR.DO_CODE, DOCTOR.DOC_NAME, DOCTOR.DOC_ALIAS FROM DOCTOR, DOCTOR_MULTI WHERE DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE " &
                                 "AND DOCTOR.DOC_STATUS = 'Y' AND DOCTOR_MULTI.DOC_STATUS = 'Y' AND DOCTOR_MULTI.MH_CODE = ? " &
                                 "AND (UPPER(DOCTOR.DOC_NAME) LIKE ? OR UPPER(DOCTOR.DOC_ALIAS) LIKE ?) ORDER BY DOCTOR.DOC_NAME) WHERE ROWNUM <= 50",
                                 MhCode & "", "%" & UCase(sWord & "") & "%", "%" & UCase(sWord & "") & "%")
        Catch ex As Exception
            ' Callers get Nothing rather than an empty table on failure, so they must test for
            ' Nothing before reading rows.
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Active nursing stations of the hospital whose description or alias holds sWord (at most 50).
    ''' </summary>
    Public Function GetNursingStationList(Optional ByVal sWord As String = "", Optional ByVal MhCode As String = "") As DataTable
        Try
            ' Same search pattern as GetDoctorList: the word is upper-cased inside %…%, the 50-row
            ' cut happens after sorting by description, and OU_CODE comes back with each station.
            Return LabQueryTable("SELECT * FROM (SELECT NS_CODE, NSC_DESC, NSC_ALIAS, OU_CODE FROM NURSTATION WHERE NSC_STATUS = 'Y' AND NSC_MHCODE = ? " &
                                 "AND (UPPER(NSC_DESC) LIKE ? OR UPPER(NSC_ALIAS) LIKE ?) ORDER BY NSC_DESC) WHERE ROWNUM <= 50",
                                 MhCode & "", "%" & UCase(sWord & "") & "%", "%" & UCase(sWord & "") & "%")
        Catch ex As Exception
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The hospital's sample list grace duration in minutes (120 when not set), as text.
    ''' </summary>
    Function GetHospitalDuration(Optional ByVal MhCode As String = "") As String
        Try
            ' NVL covers a hospital row whose grace value is null, and the line below covers a
            ' hospital code that matches no row, so both cases yield "120". A failure yields
            ' Nothing, not "120".
            Dim oTable As DataTable = LabQueryTable("SELECT NVL(MHC_SAMPLELISTGRACEMINTS, 120) FROM MULTIHOSPITAL WHERE MH_CODE = ?", MhCode & "")
            Return If(oTable.Rows.Count > 0, oTable.Rows(0)(0).ToString, "120")
        Catch ex As Exception
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lab request lines of admitted patients that are due and whose sample is not yet collected
    ''' (the lines SaveIPSampleCollection marks, by PR_SLNO and PD_CODE), oldest first.
    ''' </summary>
    Function GetIPSampleCollectionPendingList(Optional ByVal MhCode As String = "") As DataTable
        Try
            ' The (+) outer joins keep a request line even when the admission has no bed, the bed
            ' has no ward or the request has no doctor; those columns are then null. Only LAB
            ' procedures of currently admitted patients are returned, and only lines that are
            ' neither collected nor marked, whose request is not cancelled and whose date is not
            ' in the future. PRN_QTY defaults to 1 and priority to 'L'. Because of the filter,
            ' PAC_SMPCOLLECTED is always 'N' here.
            Return LabQueryTable("SELECT M.PR_SLNO, D.PD_CODE, P.PDC_DESC, NVL(D.PRN_QTY,1) PRN_QTY, M.PT_NO, PATIENT.PTC_PTNAME, M.IP_NO, BED.BDC_NO Bed, INITCAP(NURSTATION.NSC_DESC) Ward, " &
                                 "M.PRD_DATE, M.DO_CODE, DOCTOR.DOC_NAME, NVL(M.PRC_PRIORITY,'L') PRIORITY, NVL(D.PAC_SMPCOLLECTED,'N') PAC_SMPCOLLECTED " &
                                 "FROM PATPROCDREQMST M, PATPROCDREQDET D, PRODESCRIPTION P, PATIENT, IPADMISS I, BED, NURSTATION, DOCTOR " &
                                 "WHERE M.PR_SLNO = D.PR_SLNO AND D.PD_CODE = P.PD_CODE AND P.CLINICALPROCCODE = 'LAB' AND M.PT_NO = PATIENT.PT_NO AND M.IP_NO = I.IP_NO " &
                                 "AND I.BD_CODE = BED.BD_CODE(+) AND BED.NS_CODE = NURSTATION.NS_CODE(+) AND M.DO_CODE = DOCTOR.DO_CODE(+) " &
                                 "AND I.IPC_CURSTATUS = 'ADM' AND NVL(D.PAC_SMPCOLLECTED,'N') = 'N' AND NVL(D.PAC_MARK,'N') = 'N' AND NVL(M.PRC_CANCEL,'N') <> 'C' " &
                                 "AND M.PRD_DATE <= SYSDATE AND M.PRC_MHCODE = ? ORDER BY M.PRD_DATE, M.PR_SLNO",
                                 MhCode & "")
        Catch ex As Exception
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collected samples of the lab outlet that have no work list number yet, with the work group
    ''' each test belongs to (WORKGROUPDETL), for work list preparation (UpdateWorkNumbers takes
    ''' back BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB and WG_CODE). Bills dated FromDate to Todate;
    ''' the other filters apply when given (workgroupStr and ProcedureGroupStr as comma lists).
    ''' </summary>
    Public Function GetInfoForWorkListPreparation(Optional ByVal MHcode As String = "", Optional ByVal OutLetCode As String = "", Optional ByVal FromDate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal IPOPtype As String = "", Optional ByVal PriorityType As String = "", Optional ByVal workgroupStr As String = "", Optional ByVal PatientType As String = "", Optional ByVal ProcedureGroupStr As String = "", Optional ByVal VIPorVVIP As String = "") As DataTable
        ' sSql and oValues grow together below: each appended ? is matched by one value added in
        ' the same order, because OleDb binds parameters by position.
        Dim sSql As String
        Dim oValues As New List(Of Object)
        Try
            ' The priority column is 'E' for an urgent ('H') test and otherwise the patient type,
            ' defaulting to 'NO'. The seq column ranks rows: urgent 0, any other patient type 1,
            ' 'NO' 3. For example, TSC_URGENT null with TTC_PTTYPE 'VIP' gives 'VIP' and 1, and
            ' both null give 'NO' and 3. Rows need a sample serial and no work list number, the
            ' work group must belong to the test's own outlet and hospital, and cancelled bills
            ' are left out. A test listed in several such work groups comes back once per group.
            sSql = "SELECT a.smc_slno, b.bm_no, b.bmd_date, a.pt_no, b.ptc_name, b.ptc_sex, b.ptn_yearage, a.ip_no, c.pdc_desc, a.tsc_pdcodesub, a.bmc_slno, a.bmc_cnt, a.pd_code, a.pg_code, " &
                   "w.wg_code, wg.wgc_desc, wg.wgc_startchar, a.bmd_coll, b.bmc_ipop, b.bmc_ptcode, DECODE(NVL(a.TSC_URGENT,'L'),'H','E',NVL(a.TTC_PTTYPE,'NO')) priority, " &
                   "DECODE(NVL(a.TSC_URGENT,'L'),'H',0,DECODE(NVL(a.TTC_PTTYPE,'NO'),'NO',3,1)) seq, 'N' sflag " &
                   "FROM testresult a, workgroupdetl w, workgroupmast wg, billmast b, prodescription c " &
                   "WHERE a.tsc_worklistno IS NULL AND a.smc_slno IS NOT NULL AND a.bmc_slno = b.bmc_slno AND a.tsc_pdcodesub = c.pd_code " &
                   "AND a.tsc_pdcodesub = w.pd_code AND w.wg_code = wg.wg_code AND wg.ou_code = a.LABOUTLET AND wg.mh_code = a.TSC_MHCODE AND NVL(b.bmc_cancel,'N') = 'N' "
            If MHcode <> "" Then sSql &= "AND b.mh_code = ? " : oValues.Add(MHcode)
            If OutLetCode <> "" Then sSql &= "AND a.LABOUTLET = ? " : oValues.Add(OutLetCode)
            ' An unset Date equals Nothing (Date.MinValue), so no filter is added. FromDate.Date
            ' drops any time part, so the whole first day is included.
            If FromDate <> Nothing Then sSql &= "AND b.bmd_date >= ? " : oValues.Add(FromDate.Date)
            ' Comparing with "<" against the day after Todate takes in the whole of Todate: a
            ' Todate of 15:30 on some day gives "before 00:00 of the next day".
            If Todate <> Nothing Then sSql &= "AND b.bmd_date < ? " : oValues.Add(Todate.Date.AddDays(1))
            ' The text is trimmed and lower-cased before matching, so " IP " still filters
            ' inpatients, while any other value, including "all", adds no filter.
            Select Case IPOPtype.Trim.ToLower
                Case "ip" : sSql &= "AND b.BMC_IPOP = 'I' "
                Case "op" : sSql &= "AND b.BMC_IPOP = 'O' "
            End Select
            ' "all" in any letter case skips the filter. The value is compared against
            ' NVL(...,'L'), so passing "L" also matches tests whose urgency is null.
            If PriorityType <> "" AndAlso PriorityType.ToLower <> "all" Then sSql &= "AND NVL(a.TSC_URGENT,'L') = ? " : oValues.Add(PriorityType)
            ' As with priority, "all" skips the filter, and "NO" also matches rows whose patient
            ' type is null.
            If VIPorVVIP <> "" AndAlso VIPorVVIP.ToLower <> "all" Then sSql &= "AND NVL(a.TTC_PTTYPE,'NO') = ? " : oValues.Add(VIPorVVIP)
            If PatientType <> "" Then sSql &= "AND NVL(b.bmc_ptcode,'0') = ? " : oValues.Add(PatientType)
            ' The loop pairs each column with its comma list so that work groups and procedure
            ' groups are split and bound the same way.
            For Each oList As String() In New String()() {New String() {"w.wg_code", workgroupStr}, New String() {"a.pg_code", ProcedureGroupStr}}
                ' Quotes are stripped and empty entries dropped, so "A1,,B2," yields two codes. A
                ' Nothing list becomes empty through & "" and yields none.
                Dim sCodes() As String = (oList(1) & "").Replace("'", "").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                If sCodes.Length > 0 Then
                    ' One placeholder is written per code, so three codes give "IN (?,?,?) ", and
                    ' the codes are added right after in the same order. With no codes the column
                    ' is not filtered.
                    sSql &= "AND " & oList(0) & " IN (" & String.Join(",", Enumerable.Repeat("?", sCodes.Length)) & ") "
                    oValues.AddRange(sCodes)
                End If
            Next
            ' Rows are grouped by work group, and within each group urgent tests come first, then
            ' other patient types, then ordinary ones (by seq), then older bills.
            Return LabQueryTable(sSql & "ORDER BY w.wg_code, seq, b.bmd_date, a.bmc_slno", oValues.ToArray())
        Catch ex As Exception
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The outlet's work groups with their prefix (WGC_STARTCHAR) and next work number (the last
    ''' number UpdateWorkNumbers stored, plus one).
    ''' </summary>
    Public Function GetNextWorkNumWithPrefixStr(Optional ByVal MHcode As String = "", Optional ByVal OutLetCode As String = "", Optional ByVal WorkGroupCode As String = "") As DataTable
        Try
            ' The next number is the stored last number plus one, so a null WGN_LASTNO gives 1. An
            ' empty WorkGroupCode binds "%" and matches every active group of the outlet. A given
            ' code is matched with LIKE, so it selects only itself unless it contains % or _.
            Return LabQueryTable("SELECT WG_CODE, WGC_DESC, WGC_STARTCHAR PrefixStr, NVL(WGN_LASTNO,0) + 1 NextWorkNum FROM WORKGROUPMAST " &
                                 "WHERE WGC_STATUS = 'Y' AND MH_CODE = ? AND OU_CODE = ? AND WG_CODE LIKE ? ORDER BY WGC_DESC",
                                 MHcode & "", OutLetCode & "", IIf(WorkGroupCode & "" = "", "%", WorkGroupCode))
        Catch ex As Exception
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The next work list serial (WORKLISTGENERATION.WLC_SLNO) of the hospital: identifyStr and
    ''' yearStr followed by a six-digit running number, one above the highest stored so far.
    ''' </summary>
    Public Function GetLastWorkListSerial(Optional ByVal MHcode As String = "", Optional ByVal yearStr As String = "", Optional ByVal identifyStr As String = "") As String
        Try
            ' The serial is the prefix followed by a six-digit running number, and only serials
            ' starting with this prefix are searched.
            Dim sPrefix As String = identifyStr & yearStr
            Dim oTable As DataTable = LabQueryTable("SELECT MAX(WLC_SLNO) FROM WORKLISTGENERATION WHERE WLC_MHCODE = ? AND WLC_SLNO LIKE ?", MHcode & "", sPrefix & "%")
            ' The running number is whatever follows the prefix in the highest serial. With prefix
            ' "XY9" and a stored maximum of "XY9000041", Mid from character 4 gives "000041", Val
            ' gives 41, and the result is "XY9000042". When no serial matches, MAX returns one
            ' null row, ToString gives "", Val gives 0, and the result is "XY9000001". The number
            ' is only computed here and nothing is stored.
            Return sPrefix & (Val(Mid(oTable.Rows(0)(0).ToString, sPrefix.Length + 1)) + 1).ToString("000000")
        Catch ex As Exception
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rooms of the hospital's calling screens that are mapped to a lab outlet.
    ''' </summary>
    Public Function GetRoomsforlabResult(ByVal Mhcode As String) As DataTable
        Try
            ' DISTINCT collapses rooms that appear in several mapping rows. Rooms whose status is
            ' null count as active.
            Return LabQueryTable("SELECT DISTINCT TVPATCALLROOMS.TRN_SLNO, TVPATCALLROOMS.TRC_DISPLAYNAME FROM TVPATCALLROOMS, TVDISPROOMMAPPING " &
                                 "WHERE TVPATCALLROOMS.TRN_SLNO = TVDISPROOMMAPPING.TRN_SLNO AND TVDISPROOMMAPPING.TDC_LABOUTLET IS NOT NULL " &
                                 "AND NVL(TVPATCALLROOMS.TRC_STATUS,'Y') = 'Y' AND TVDISPROOMMAPPING.MH_CODE = ? ORDER BY TVPATCALLROOMS.TRC_DISPLAYNAME",
                                 Mhcode & "")
        Catch ex As Exception
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The bill's entered results, checked or not, for a provisional (temporary) print.
    ''' </summary>
    Public Function GetSelectedResultForTempPrint(ByVal BmcSlno As String) As DataTable
        Try
            ' Only results whose entered flag is 'Y' or 'J' are returned; the checked flag is not
            ' filtered. Printed and hide flags default to 'N', and the hide flag is aliased
            ' tsc_resulthideParam so that it does not collide with the raw column in TESTRESULT.*.
            ' The bill serial is trimmed before it is bound.
            Return LabQueryTable("SELECT TESTRESULT.*, billmast.BM_NO, billmast.PTC_NAME, prodescription.PDC_REPTYPE, NVL(TESTRESULT.tsc_printed,'N') tsc_printed, NVL(TESTRESULT.tsc_resulthide,'N') tsc_resulthideParam " &
                                 "FROM TESTRESULT, billmast, prodescription WHERE TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO AND TESTRESULT.TSC_PDCODESUB = prodescription.pd_code " &
                                 "AND testresult.bmc_slno = ? AND TESTRESULT.TSC_ENTERED IN ('Y','J')",
                                 Trim(BmcSlno & ""))
        Catch ex As Exception
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls the patient to a lab room on the calling screen: the room's current lab call is
    ''' closed and a new active one ('LB') is added with the patient's name, photo, gender/age and
    ''' the bill number. One transaction; False after a logged failure.
    ''' </summary>
    Public Function TV_SavePatient(ByVal ptid As String, ByVal Billslno As String, ByVal RoomId As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oTrans As OleDb.OleDbTransaction = Nothing
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            ' The closing update and the new insert run in one transaction, so a failed insert
            ' also undoes the closing of the previous call.
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            ' Any active lab call already shown for this room is switched off before the new call
            ' is added.
            OPBillDAL.OpBillSql(oCmd, "UPDATE TVPATCALLING SET PCC_STATUS = 'N' WHERE TRN_SLNO = ? AND PCC_TYPE = 'LB' AND PCC_STATUS = 'Y'", RoomId).ExecuteNonQuery()
            ' The next call number is the table-wide maximum plus one, or 1 for an empty table,
            ' read inside the same transaction as the insert.
            Dim nSlno As Long = CLng(OPBillDAL.OpBillSql(oCmd, "SELECT NVL(MAX(PCN_SLNO),0) + 1 FROM TVPATCALLING").ExecuteScalar())
            ' The row is built from the patient record. The salutation alias and a space are
            ' prefixed when the outer-joined salutation has one, and the gender code is spelled
            ' out with the age, so 'F' and 45 become "Female 45 Y". The bill number comes from a
            ' subquery and is null when no bill matches. A patient number that matches no patient
            ' inserts no row, but the transaction still commits.
            OPBillDAL.OpBillSql(oCmd, "INSERT INTO TVPATCALLING (PCN_SLNO, PCC_TYPE, TRN_SLNO, PT_NO, PCC_PATIENTNAME, PCC_PATIENTPHOTO, PCC_PGENDERAGE, PCC_STATUS, PCC_BILLNO, PCD_CALLTIME) " &
                   "SELECT ?, 'LB', ?, PATIENT.PT_NO, NVL2(SALUTATION.SAC_ALIAS, SALUTATION.SAC_ALIAS || ' ', '') || PATIENT.PTC_PTNAME, PATIENT.PTC_PATIENTIMAGENAME, " &
                   "DECODE(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','Other') || ' ' || PATIENT.PTN_YEARAGE || ' Y', 'Y', " &
                   "(SELECT BM_NO FROM BILLMAST WHERE BMC_SLNO = ?), SYSDATE FROM PATIENT, SALUTATION WHERE PATIENT.SA_CODE = SALUTATION.SA_CODE(+) AND PATIENT.PT_NO = ?",
                   nSlno, RoomId, Billslno, ptid).ExecuteNonQuery()
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            ' oTrans is still Nothing if opening the connection or starting the transaction
            ' failed, so there is nothing to roll back then.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        Finally
            ' Disposal runs on both the success and the failure path, so the connection is
            ' released even after a rollback.
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a cytology result (RequiredAction "I" inserts a CYTOLOGY row numbered hospital code,
    ''' year and a six-digit running number; "U" updates the row by CytologySerial), the row
    ''' GetExistingCytologyResult reads back by bill, count and test, and marks its TESTRESULT row
    ''' entered as the other result entries do. ReturnStatus: "T" saved, "C" already checked
    ''' (nothing saved, ReturnRemark holds the test), "F" failed.
    ''' </summary>
    Public Function SaveCytologyResult(ByVal _CytologyParameters As Cylaza.Sysatro.CAS.Core.CytologyDto, ByVal RequiredAction As String) As Cylaza.Sysatro.CAS.Core.CytologyDto
        Dim objAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oTrans As OleDb.OleDbTransaction = Nothing
        ' The hospital code is read before the Try block, so a missing web context fails here and
        ' the error reaches the caller instead of being logged.
        Dim sHoCode As String = System.Web.HttpContext.Current.Session("HoCode") & ""
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            With _CytologyParameters
                Dim oCheck As New DataTable
                ' An empty sub-test code falls back to the main test code, which is the key a
                ' single test carries. The TESTRESULT update below uses the same fallback.
                Using oReader As OleDb.OleDbDataReader = OPBillDAL.OpBillSql(oCmd, "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, INITCAP(Prodescription.Pdc_Desc) Pdc_Desc FROM testresult, Prodescription " &
                                                                  "WHERE Prodescription.pd_code = testresult.Tsc_Pdcodesub AND testresult.bmc_slno = ? AND testresult.bmc_cnt = ? AND testresult.pd_code = ? AND testresult.TSC_PDCODESUB = ?",
                                                                  .BillNo, .BmcCnt, .PdCode, IIf(.PdSubCode & "" = "", .PdCode, .PdSubCode)).ExecuteReader()
                    oCheck.Load(oReader)
                End Using
                ' A result that is already checked is not overwritten: the transaction is rolled
                ' back with nothing written, and the test description is returned for the message.
                ' When no TESTRESULT row is found, the save continues.
                If oCheck.Rows.Count > 0 AndAlso oCheck.Rows(0)("tsc_checked") = "Y" Then
                    oTrans.Rollback()
                    ' Clearing oTrans stops the Catch block from rolling back a transaction that
                    ' is already finished.
                    oTrans = Nothing
                    .ReturnStatus = "C"
                    .ReturnRemark = oCheck.Rows(0)("Pdc_Desc").ToString
                    Return _CytologyParameters
                End If
                ' The entry date defaults to now, and its year also forms part of a new serial.
                If .EntryDate = Nothing Then .EntryDate = DateTime.Now
                ' The column names pair with the values in aVals by position. Both the INSERT and
                ' the UPDATE rely on this, so both lists must be changed together and in the same
                ' order.
                Dim aCols() As String = {"CYC_CLINICAL", "CYC_SPECIMEN", "CYC_SPC_ADEQUACY_SAT", "CYC_SPC_ADEQUACY_UNSAT", "CYC_EPITH_CELL_ABNORMAL", "CYC_ASC", "CYC_ASC_US", "CYC_ASC_H", "CYC_LSIL",
                    "CYC_LSIL_CINI", "CYC_HSIL", "CYC_HSIL_ENCOMPASS", "CYC_HSIL_INVASION", "CYC_CARCINOMA", "CYC_NOS", "CYC_NOS_ENDOCERVICAL", "CYC_NOS_ENDOMETRIAL", "CYC_NOS_GLANDULAR",
                    "CYC_NEOPLAST", "CYC_NEOPLAST_CERVICAL", "CYC_NEOPLAST_GLANDULAR", "CYC_AIS", "CYC_ADENO_CARCI", "CYC_ADENO_CARCI_CERVICAL", "CYC_ADENO_CARCI_METRIAL", "CYC_ADENO_CARCI_OTHER",
                    "CYC_NEOPLASM", "CYC_CAT_DIAGNOSIS", "CYC_RECOMMEND", "CYC_DONE", "CYC_CAT_DIAGNOSIS_ECA", "CYC_CAT_DIAGNOSIS_OTHER", "CYC_SPC_ADEQUACY_CSMEAR", "CYC_SPC_ADEQUACY_LBSMEAR",
                    "CYC_REACTIVE", "CYC_INFLAMATION", "CYC_RADIATION", "CYC_IUCD", "CYC_ATROPHY", "CYC_HYSTERECTOMY", "CYC_ORG_TRICHOMONAS", "CYC_ORG_CANDIDA", "CYC_ORG_ACTINOMYCES",
                    "CYC_ORG_FLORA", "CYC_ORG_HERPES", "CYC_INTRAEPITH", "CYD_DATE"}
                Dim aVals As New List(Of Object)(New Object() {.ClinicalDiagnosis, .SpecimenReceived, .Satisfactory, .Unsatisfactory, .EpithelialCellAbnormally, .ASC, .ASCUS, .ASCH, .LSIL,
                    .LSICINI, .HSIL, .HSILencompass, .HSILinvasion, .SquamousCarcinoma, .NOS, .NOSEndocervial, .NOSEndometrial, .NOSGlandular,
                    .FavOrNeoplastic, .FavOrNeoplasticEndocervial, .FavOrNeoplasticGlandular, .AIS, .Adenocarcinoma, .AdenocarcinomaEndocervical, .AdenocarcinomaEndometrial, .AdenocarcinomaOther,
                    .OtherNeoplasm, .DiagnosisNegative, .InterpretationORrecommendation, .EntryDone, .DiagnosisEpithelial, .DiagnosisOther, .ConventionalSmear, .LiquidBasedSmear,
                    .NonNeoplasticReactive, .NonNeoplasticInflamation, .NonNeoplasticRadiation, .NonNeoplasticLucd, .NonNeoplasticAtrophy, .NonNeoplasticHysterectomy, .OrgTrichomonas, .OrgCandida, .OrgActinomyces,
                    .OrgShiftFlora, .OrgHerpesSimplex, .NegativeIntraepithelial, .EntryDate})
                ' Each Char field is replaced by a one-character String before binding.
                For i As Integer = 0 To aVals.Count - 1
                    If TypeOf aVals(i) Is Char Then aVals(i) = CStr(aVals(i))
                Next
                Select Case Trim(RequiredAction & "")
                    Case "I"
                        ' The prefix is the upper-cased hospital code followed by the entry year.
                        ' The running number after it is derived as in GetLastWorkListSerial: a
                        ' stored maximum ending in "000017" yields the prefix plus "000018", and
                        ' no match yields "000001".
                        Dim sPrefix As String = sHoCode.ToUpper & .EntryDate.Year
                        Dim sLast As String = OPBillDAL.OpBillSql(oCmd, "SELECT MAX(CYC_SLNO) FROM CYTOLOGY WHERE CYC_SLNO LIKE ?", sPrefix & "%").ExecuteScalar() & ""
                        .CytologySerial = sPrefix & (Val(Mid(sLast, sPrefix.Length + 1)) + 1).ToString("000000")
                        ' The key and audit values are appended after the shared values, matching
                        ' the extra columns listed after aCols in the INSERT.
                        aVals.AddRange(New Object() {.CytologySerial, .OuCode, .BillNo, .BmcCnt, .PdCode, System.Web.HttpContext.Current.Session("UserCode") & ""})
                        OPBillDAL.OpBillSql(oCmd, "INSERT INTO CYTOLOGY (" & String.Join(", ", aCols) & ", CYC_SLNO, OU_CODE, BMC_SLNO, BMC_CNT, PD_CODE, US_CODE) VALUES (" &
                               String.Join(", ", Enumerable.Repeat("?", aVals.Count)) & ")", aVals.ToArray()).ExecuteNonQuery()
                    Case "U"
                        aVals.Add(.CytologySerial)
                        ' Joining with " = ?, " and closing with " = ?" gives "CYC_CLINICAL = ?, …
                        ' , CYD_DATE = ?". The serial added last binds the WHERE placeholder.
                        OPBillDAL.OpBillSql(oCmd, "UPDATE CYTOLOGY SET " & String.Join(" = ?, ", aCols) & " = ? WHERE CYC_SLNO = ?", aVals.ToArray()).ExecuteNonQuery()
                    Case Else
                        ' Any action other than "I" or "U" throws, which rolls back and returns
                        ' "F".
                        Throw New Exception("Unable to continue save action")
                End Select
                ' The test is marked entered by the session user. The checked flag takes
                ' ProvisionalResult (default 'N'), the hide flag takes HideResult (default 'N'),
                ' and LT_CODE takes EntryDone.
                OPBillDAL.OpBillSql(oCmd, "UPDATE TESTRESULT SET TSC_PREPUSCODE = ?, TSC_ENTERED = 'Y', TSC_CHECKED = ?, TSD_ENTDATE = SYSDATE, TSC_PROVRESULT_USCODE = ?, TSD_PROVRESULT_DATE = SYSDATE, " &
                       "TSC_RESULTHIDE = ?, LT_CODE = ? WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ?",
                       System.Web.HttpContext.Current.Session("UserCode") & "", IIf(.ProvisionalResult & "" = "", "N", .ProvisionalResult), System.Web.HttpContext.Current.Session("UserCode") & "",
                       IIf(.HideResult & "" = "", "N", .HideResult), .EntryDone, .BillNo, .BmcCnt, .PdCode, IIf(.PdSubCode & "" = "", .PdCode, .PdSubCode)).ExecuteNonQuery()
                oTrans.Commit()
                ' Cleared after the commit so that a failure in Close is logged without a rollback
                ' of committed work.
                oTrans = Nothing
                oConn.Close()
                .ReturnStatus = "T"
            End With
            Return _CytologyParameters
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            _CytologyParameters.ReturnStatus = "F"
            Return _CytologyParameters
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves the machine results chosen for a group test's sub-tests in one transaction, as
    ''' UpdateMechineResultChanges does for one: each unchecked result row is logged to
    ''' testresult_log and its result replaced. Each entry names BmcSlno, PdCode, TestPdCode (or
    ''' mapcode), Result and NormType ("C" for text), and SmcSlno where known. "T" or "F".
    ''' </summary>
    Public Function UpdateMechineGroupResultChanges(ByVal DataArray As List(Of Dictionary(Of String, String))) As String
        Dim objAppSettings As New AppSettings
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oTrans As OleDb.OleDbTransaction = Nothing
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            For Each oEntry As Dictionary(Of String, String) In DataArray
                ' The entry is copied with case-insensitive keys, so "bmcslno" and "BMC_SLNO" both
                ' find their values.
                Dim oItem As New Dictionary(Of String, String)(oEntry, StringComparer.OrdinalIgnoreCase)
                ' GetValue tries the first key, then the alternate key, and yields a trimmed ""
                ' when both are missing.
                Dim GetValue As Func(Of String, String, String) = Function(sKey As String, sAltKey As String) Trim(If(oItem.ContainsKey(sKey), oItem(sKey), If(oItem.ContainsKey(sAltKey), oItem(sAltKey), "")) & "")
                ' Checked results are never changed: both the log insert and the update skip them
                ' without raising an error.
                Dim sWhere As String = " WHERE bmc_slno = ? AND pd_code = ? AND tsc_pdcodesub = ? AND NVL(TSC_CHECKED,'N') = 'N'"
                Dim oKeys As New List(Of Object)(New Object() {GetValue("BmcSlno", "BMC_SLNO"), GetValue("PdCode", "PD_CODE"), GetValue("TestPdCode", "mapcode")})
                ' When a sample serial is given it narrows the match to that sample's row;
                ' otherwise every unchecked row of the bill, test and sub-test is affected.
                If GetValue("SmcSlno", "SMC_SLNO") <> "" Then sWhere &= " AND smc_slno = ?" : oKeys.Add(GetValue("SmcSlno", "SMC_SLNO"))
                ' The log row is written before the update, so it keeps the old result. The user
                ' code comes first in the values because its ? in the SELECT list precedes the
                ' WHERE placeholders.
                OPBillDAL.OpBillSql(oCmd, "INSERT INTO testresult_log (BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB, PT_NO, TSC_RESULT, TSN_RESULT, TSD_EDDATE, TSC_EDUSCODE, TSC_ACTION, TSC_REASON, TSC_MODIFIEDFROM, " &
                       "TSC_NORMAL, TSN_FROM_NORM, TSN_TO_NORM, TSD_ENTDATE) SELECT BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB, PT_NO, TSC_RESULT, TSN_RESULT, SYSDATE, ?, 'E', " &
                       "'EDITED THOUGH MECHINE RESULT SELECTION PROCESS', 'RESULT VERIFICATION MECHINE RESULT  EDITING', TSC_NORMAL, TSN_FROM_NORM, TSN_TO_NORM, TSD_ENTDATE FROM testresult" & sWhere,
                       New Object() {System.Web.HttpContext.Current.Session("UserCode") & ""}.Concat(oKeys).ToArray()).ExecuteNonQuery()
                ' NormType "C" (case-sensitive) writes the text column tsc_result, and any other
                ' value writes the numeric column tsn_result. The result is bound as a string
                ' either way.
                OPBillDAL.OpBillSql(oCmd, "UPDATE testresult SET " & If(GetValue("NormType", "normtype") = "C", "tsc_result", "tsn_result") & " = ?" & sWhere,
                       New Object() {GetValue("Result", "result")}.Concat(oKeys).ToArray()).ExecuteNonQuery()
            Next
            ' All entries commit together, and a failure in any one of them rolls back every
            ' entry. An empty list commits nothing and returns "T".
            oTrans.Commit()
            oConn.Close()
            Return "T"
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            LogLabError(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return "F"
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs a select with its positional values on a connection of its own and returns the rows.
    ''' Failures reach the caller.
    ''' </summary>
    Private Function LabQueryTable(ByVal sSql As String, ByVal ParamArray values() As Object) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oTable As New DataTable
        ' Using disposes the command and connection even when the query throws, and the exception
        ' then reaches the calling method's own Catch.
        Using oConn As New OleDb.OleDbConnection, oCmd As New OleDb.OleDbCommand
            oConn.ConnectionString = objAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            ' The values are passed on in order and bound positionally to the ? marks. The reader
            ' is closed before the connection.
            Using oReader As OleDb.OleDbDataReader = OPBillDAL.OpBillSql(oCmd, sSql, values).ExecuteReader()
                oTable.Load(oReader)
            End Using
        End Using
        Return oTable
    End Function

    ''' <summary>
    ''' Writes one line naming the declaring type, the method, the exception message and the raw
    ''' request URL. It reads HttpContext.Current.Request, so it also needs a current web request.
    ''' </summary>
    Private Sub LogLabError(ByVal ex As Exception, ByVal oMethod As System.Reflection.MethodBase)
        Dim objAppSettings As New AppSettings
        objAppSettings.SaveTextToFile("Method : " & oMethod.DeclaringType.Name & " : " & oMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & oMethod.DeclaringType.Name, ex, "", "")
    End Sub

End Class
