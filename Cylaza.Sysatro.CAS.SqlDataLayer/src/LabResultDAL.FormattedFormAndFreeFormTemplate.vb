' Saves formatted result entries and free-form report templates to an Oracle database through OLE
' DB, and reads back sample timing and template lists. SaveFormatedFormResultEntry writes a
' scanresult row, keeps the matching testresultinterpretation footer in step, then marks the
' TESTRESULT row as entered, all in one transaction that is rolled back if the test is already
' checked. SaveFreeFormTemplate inserts or updates DEFREPO rows, generating new codes from the
' report description, and GetFreeFormTemplate lists them. Every method opens its own connection
' from AppSettings and disposes it in Finally, and both save methods start over when a named
' constraint error appears. All SQL uses positional "?" placeholders, so parameters must be added
' in exactly the order the placeholders appear.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.HttpContext

Partial Public Class LabResultDAL

#Region " Free Form Result "

    ''' <summary>
    ''' Returns the same DTO with ReturnStatus set to "T" after commit, "C" when the test result is
    ''' already checked (ReturnRemarks then holds the test description), or "F" after any other
    ''' failure, which is logged rather than thrown. A SCAN_NO of 0 means a new scan row; any other
    ''' value updates the row with that number.
    ''' </summary>
    Public Function SaveFormatedFormResultEntry(ByVal FFDTO As FormatedFormResultDTO) As FormatedFormResultDTO
        Dim objAppSettings As AppSettings = New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand
        Dim txn As OleDbTransaction
        Dim sSQL As String = ""
' Retry target: the catch block resets SCAN_NO to 0 and jumps here, so a new transaction is begun
' and a fresh scan number is computed.
Label_1:
        dbConn.ConnectionString = objAppSettings.GetConnectionString
        dbConn.Open()
        dbCmd.Connection = dbConn
        txn = dbConn.BeginTransaction
        dbCmd.Transaction = txn
        dbCmd.Parameters.Clear()
        Try
            With FFDTO
                If .SCAN_NO = 0 Then
                    'INSERT Code
                    sSQL = "Select nvl(max(scan_no),0) +1 sc_no from scanresult"
                    dbCmd.CommandText = sSQL
                    Dim objscan As Object = dbCmd.ExecuteScalar
                    ' The aggregate query returns a row even on an empty table; the Nothing check
                    ' only falls back to 1 if the provider returns no value at all.
                    If IsNothing(objscan) Then
                        .SCAN_NO = 1
                    Else
                        .SCAN_NO = CInt(objscan)
                    End If
                    ' The insert needs a FORMID; a Nothing value raises an exception that ends in
                    ' rollback and status "F".
                    If IsNothing(.FORMID) Then
                        Throw New Exception("Primary Key Generation Error")
                    End If
                    ' Twenty-one columns but only nineteen placeholders: SCAN_DATE takes sysdate
                    ' and SRC_HTMLDATA is fixed to 'Y'.
                    sSQL = " INSERT INTO scanresult (SCAN_NO, "
                    sSQL = sSQL & "               PT_NO, "
                    sSQL = sSQL & "               SCAN_DATE, "
                    sSQL = sSQL & "               REFDO_CODE, "
                    sSQL = sSQL & "               PTC_PTNAME, "
                    sSQL = sSQL & "               SA_CODE, "
                    sSQL = sSQL & "               PTC_SEX, "
                    sSQL = sSQL & "               PTN_YEARAGE, "
                    sSQL = sSQL & "               PTN_MONTHAGE, "
                    sSQL = sSQL & "               PTN_DAYAGE, "
                    sSQL = sSQL & "               FORMID, "
                    sSQL = sSQL & "               bmc_slno, "
                    sSQL = sSQL & "               pd_code, "
                    sSQL = sSQL & "               tsc_pdcodesub, "
                    sSQL = sSQL & "               bmc_cnt, "
                    sSQL = sSQL & "               ou_code, "
                    sSQL = sSQL & "               SRC_RADDOCODE, "
                    sSQL = sSQL & "               SCANDATA, "
                    sSQL = sSQL & "               IMPRESSION, "
                    sSQL = sSQL & "                SRC_MHCODE,SRC_HTMLDATA) "
                    sSQL = sSQL & " VALUES (?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "sysdate, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?,  "
                    sSQL = sSQL & "?,  "
                    sSQL = sSQL & "?,  "
                    sSQL = sSQL & "?,'Y')  "
                    dbCmd.CommandText = sSQL
                    ' Parameters follow the column list; the third fills REFDO_CODE with
                    ' SRC_RADDOCODE, the same value later bound to SRC_RADDOCODE itself. Calling
                    ' .Trim on a Nothing member throws, which lands in the catch block.
                    dbCmd.Parameters.AddWithValue("?", .SCAN_NO)
                    dbCmd.Parameters.AddWithValue("?", .PT_NO.Trim)
                    dbCmd.Parameters.AddWithValue("?", .SRC_RADDOCODE.Trim)
                    ' The patient name is bound with an explicit VarChar type instead of letting
                    ' AddWithValue infer it.
                    Dim odb3 As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                    odb3.Value = .PTC_PTNAME.Trim
                    dbCmd.Parameters.Add(odb3)
                    dbCmd.Parameters.AddWithValue("?", .SA_CODE.Trim)
                    dbCmd.Parameters.AddWithValue("?", CStr(.PTC_SEX))
                    dbCmd.Parameters.AddWithValue("?", .PTN_YEARAGE)
                    dbCmd.Parameters.AddWithValue("?", .PTN_MONTHAGE)
                    dbCmd.Parameters.AddWithValue("?", .PTN_DAYAGE)
                    dbCmd.Parameters.AddWithValue("?", CStr(.FORMID))
                    dbCmd.Parameters.AddWithValue("?", .bmc_slno.Trim)
                    dbCmd.Parameters.AddWithValue("?", .pd_code.Trim)
                    dbCmd.Parameters.AddWithValue("?", .tsc_pdcodesub.Trim)
                    dbCmd.Parameters.AddWithValue("?", .bmc_cnt.Trim)
                    dbCmd.Parameters.AddWithValue("?", .ou_code.Trim)
                    dbCmd.Parameters.AddWithValue("?", .SRC_RADDOCODE.Trim)
                    Dim odb2 As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                    odb2.Value = .SCANDATA
                    dbCmd.Parameters.Add(odb2)
                    ' IMPRESSION is bound as LongVarChar so long text is passed as a long
                    ' character value, while SCANDATA uses VarChar.
                    Dim odb As OleDbParameter = New OleDbParameter("?", OleDbType.LongVarChar)
                    odb.Value = .IMPRESSION
                    dbCmd.Parameters.Add(odb)
                    ' MultiHospitalCode fills SRC_MHCODE, the last placeholder.
                    dbCmd.Parameters.AddWithValue("?", .MultiHospitalCode.Trim)
                Else
                    ' The update rewrites only the radiologist code, scan data, impression and
                    ' form ID, restamps SCAN_DATE and sets SRC_HTMLDATA to 'Y'; patient and
                    ' billing columns keep their stored values.
                    sSQL = " update scanresult set SRC_HTMLDATA='Y' , SRC_RADDOCODE=?"
                    sSQL = sSQL & "  ,SCANDATA=? "
                    sSQL = sSQL & "  ,SCAN_DATE=sysdate "
                    sSQL = sSQL & "  ,IMPRESSION =? "
                    sSQL = sSQL & "  ,FORMID =?"
                    sSQL = sSQL & "  where  SCAN_NO=?"
                    dbCmd.CommandText = sSQL
                    dbCmd.Parameters.AddWithValue("?", .SRC_RADDOCODE.Trim)
                    Dim odb2 As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                    odb2.Value = .SCANDATA
                    dbCmd.Parameters.Add(odb2)
                    Dim odb As OleDbParameter = New OleDbParameter("?", OleDbType.LongVarChar)
                    odb.Value = .IMPRESSION
                    dbCmd.Parameters.Add(odb)
                    ' The key comes last to match the trailing WHERE SCAN_NO=? placeholder.
                    dbCmd.Parameters.AddWithValue("?", CStr(.FORMID))
                    dbCmd.Parameters.AddWithValue("?", .SCAN_NO)
                End If
                dbCmd.ExecuteNonQuery()

                ' The footer note lives in testresultinterpretation. If
                ' GetSavedInterPretationForEditing returns any row for this bill, count, procedure
                ' and sub-procedure, the existing row is overwritten; otherwise one is inserted.
                If GetSavedInterPretationForEditing(.bmc_slno, .bmc_cnt, .pd_code, .tsc_pdcodesub, "N"c, "N").Rows.Count > 0 Then

                    ' Limited to rows whose tsc_group is 'N' or null, the same kind the insert
                    ' branch creates; TSC_TEMPLATETYPE becomes 'F' on either path.
                    sSQL = " UPDATE testresultinterpretation "
                    sSQL = sSQL & "   SET  TSC_TEMPLATETYPE='F',tsc_interepretation = ? "
                    sSQL = sSQL & " WHERE     bmc_slno = ? "
                    sSQL = sSQL & "       AND bmc_cnt = ? "
                    sSQL = sSQL & "       AND pd_code = ? "
                    sSQL = sSQL & "       AND TSC_PDCODESUB = ? "
                    sSQL = sSQL & "       AND NVL (tsc_group, 'N') = 'N' "

                    dbCmd.CommandText = sSQL
                    ' Cleared because the scanresult parameters are still attached to the shared
                    ' command.
                    dbCmd.Parameters.Clear()
                    Dim odb1 As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                    odb1.Value = .FooterNote.Trim
                    dbCmd.Parameters.Add(odb1)
                    dbCmd.Parameters.AddWithValue("?", .bmc_slno.Trim)
                    dbCmd.Parameters.AddWithValue("?", .bmc_cnt.Trim)
                    dbCmd.Parameters.AddWithValue("?", .pd_code.Trim)
                    dbCmd.Parameters.AddWithValue("?", .tsc_pdcodesub.Trim)
                    dbCmd.ExecuteNonQuery()

                Else
                    ' No row is created for an empty footer; a Nothing string also compares equal
                    ' to "" in VB, so it is skipped too.
                    If .FooterNote <> "" Then

                        sSQL = " INSERT INTO testresultinterpretation (tsc_interepretation, "
                        sSQL = sSQL & "                                      bmc_slno, "
                        sSQL = sSQL & "                                      bmc_cnt, "
                        sSQL = sSQL & "                                      pd_code, "
                        sSQL = sSQL & "                                      TSC_PDCODESUB, "
                        sSQL = sSQL & "                                      tsc_group,TSC_TEMPLATETYPE) "
                        sSQL = sSQL & "     VALUES (?, "
                        sSQL = sSQL & "             ?, "
                        sSQL = sSQL & "             ?, "
                        sSQL = sSQL & "             ?, "
                        sSQL = sSQL & "             ?, "
                        sSQL = sSQL & "             'N','F') "

                        dbCmd.CommandText = sSQL
                        dbCmd.Parameters.Clear()
                        Dim odb1 As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                        odb1.Value = .FooterNote.Trim
                        dbCmd.Parameters.Add(odb1)
                        dbCmd.Parameters.AddWithValue("?", .bmc_slno.Trim)
                        dbCmd.Parameters.AddWithValue("?", .bmc_cnt.Trim)
                        dbCmd.Parameters.AddWithValue("?", .pd_code.Trim)
                        dbCmd.Parameters.AddWithValue("?", .tsc_pdcodesub.Trim)
                        dbCmd.ExecuteNonQuery()

                    End If


                End If
            End With

            ' The raw TSC_CHECKED value is kept in objchkd to decide later how the checked flag
            ' may change: Nothing means no TESTRESULT row matched, and DBNull means the column is
            ' empty.
            sSQL = "select  TSC_CHECKED from TESTRESULT   "
            sSQL = sSQL & " WHERE     BMC_SLNO = ? "
            sSQL = sSQL & "       AND BMC_CNT = ? "
            sSQL = sSQL & "       AND PD_CODE = ? "
            sSQL = sSQL & "       AND TSC_PDCODESUB = ? "
            dbCmd.CommandText = sSQL
            dbCmd.Parameters.Clear()
            dbCmd.Parameters.AddWithValue("?", FFDTO.bmc_slno.Trim)
            dbCmd.Parameters.AddWithValue("?", FFDTO.bmc_cnt.Trim)
            dbCmd.Parameters.AddWithValue("?", FFDTO.pd_code.Trim)
            dbCmd.Parameters.AddWithValue("?", FFDTO.tsc_pdcodesub.Trim)
            Dim objchkd As Object = dbCmd.ExecuteScalar
            Dim dt As New DataTable
            ' This second read joins Prodescription on the sub-procedure code to get the
            ' description reported when the test is locked; NVL maps a null flag to 'N'.
            sSQL = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
            sSQL = sSQL & "  Prodescription.Pdc_Desc "
            sSQL = sSQL & "FROM testresult, "
            sSQL = sSQL & "  Prodescription "
            sSQL = sSQL & "WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"
            sSQL = sSQL & " and     BMC_SLNO = ? "
            sSQL = sSQL & "       AND BMC_CNT = ? "
            sSQL = sSQL & "       AND Testresult.PD_CODE = ? "
            sSQL = sSQL & "       AND TSC_PDCODESUB = ? "
            dbCmd.CommandText = sSQL
            dbCmd.Parameters.Clear()
            dbCmd.Parameters.AddWithValue("?", FFDTO.bmc_slno.Trim)
            dbCmd.Parameters.AddWithValue("?", FFDTO.bmc_cnt.Trim)
            dbCmd.Parameters.AddWithValue("?", FFDTO.pd_code.Trim)
            dbCmd.Parameters.AddWithValue("?", FFDTO.tsc_pdcodesub.Trim)
            Using odar2 As OleDbDataReader = dbCmd.ExecuteReader
                dt.Load(odar2)
            End Using
            ' Rows(0) needs at least one matching row; with none, an exception is raised and the
            ' status becomes "F". A checked ('Y') result rolls back the scanresult and
            ' interpretation writes made above, so nothing from this call is kept.
            If dt.Rows(0).Item("tsc_checked") = "Y" Then
                FFDTO.ReturnStatus = "C"
                FFDTO.ReturnRemarks = dt.Rows(0).Item("Pdc_Desc")
                txn.Rollback()
                dbConn.Dispose()
                Return FFDTO
            End If

            sSQL = ""
            dbCmd.Parameters.Clear()

            ' The SET list is built piece by piece, and each placeholder's parameter is added
            ' right after its text, which keeps the positional order aligned whichever branches
            ' run below.
            sSQL = " UPDATE TESTRESULT "
            sSQL = sSQL & "   SET"
            sSQL = sSQL & "       TSC_ENTERED = 'Y', "

            sSQL = sSQL & "       TSC_PREPUSCODE = ?, "
            ' If(..., "") passes an empty string in place of a Nothing user code; the same pattern
            ' is used for the provisional user and TSC_RESULTHIDE.
            dbCmd.Parameters.AddWithValue("?", If(FFDTO.UserCode, ""))

            ' The checked flag is written only when the stored value is 'N' or null, or no row was
            ' found. A DTO value of "P" sets 'P' together with the provisional user, and anything
            ' else sets 'N'. Any other stored value is left untouched; for example, stored 'P'
            ' with DTO 'N' keeps 'P'.
            If Not IsNothing(objchkd) AndAlso (IsDBNull(objchkd) OrElse objchkd = "N") Then
                If FFDTO.TSC_CHECKED = "P" Then
                    sSQL = sSQL & "       TSC_CHECKED = ?, "
                    dbCmd.Parameters.AddWithValue("?", FFDTO.TSC_CHECKED)
                    sSQL = sSQL & "       TSC_PROVRESULT_USCODE = ?, "
                    dbCmd.Parameters.AddWithValue("?", If(FFDTO.TSC_ProvUserCode, ""))
                Else
                    sSQL = sSQL & "       TSC_CHECKED = 'N', "
                End If
            Else
                If IsNothing(objchkd) Then
                    If FFDTO.TSC_CHECKED = "P" Then
                        sSQL = sSQL & "       TSC_CHECKED = ?, "
                        dbCmd.Parameters.AddWithValue("?", FFDTO.TSC_CHECKED)
                        sSQL = sSQL & "       TSC_PROVRESULT_USCODE = ?, "
                        dbCmd.Parameters.AddWithValue("?", If(FFDTO.TSC_ProvUserCode, ""))
                    Else
                        sSQL = sSQL & "       TSC_CHECKED = 'N', "
                    End If
                End If
            End If
            sSQL = sSQL & "       TSD_ENTDATE = SYSDATE, "
            ' LT_CODE and TSC_RESULTHIDE close the SET list, so their parameters come before the
            ' four key parameters of the WHERE clause.
            sSQL = sSQL & "  LT_CODE=? , TSC_RESULTHIDE = ? "
            dbCmd.Parameters.AddWithValue("?", FFDTO.LT_CODE.Trim)
            dbCmd.Parameters.AddWithValue("?", If(FFDTO.TSC_RESULTHIDE, ""))
            sSQL = sSQL & " WHERE     BMC_SLNO = ? "
            sSQL = sSQL & "       AND BMC_CNT = ? "
            sSQL = sSQL & "       AND PD_CODE = ? "
            sSQL = sSQL & "       AND TSC_PDCODESUB = ? "
            dbCmd.Parameters.AddWithValue("?", FFDTO.bmc_slno.Trim)
            dbCmd.Parameters.AddWithValue("?", FFDTO.bmc_cnt.Trim)
            dbCmd.Parameters.AddWithValue("?", FFDTO.pd_code.Trim)
            dbCmd.Parameters.AddWithValue("?", FFDTO.tsc_pdcodesub.Trim)
            dbCmd.CommandText = sSQL
            dbCmd.ExecuteNonQuery()

            ' One commit covers the scanresult, interpretation and TESTRESULT writes together.
            txn.Commit()
            FFDTO.ReturnStatus = "T"
            Return FFDTO

        Catch ex As Exception
            txn.Rollback()
            ' Only an error whose message contains SYS_C0014023 is retried, with SCAN_NO set back
            ' to 0 so the retry takes the insert path with a newly computed number. Every other
            ' error is logged with the method name and request URL.
            If ex.Message.Contains("SYS_C0014023") Then
                FFDTO.SCAN_NO = 0
                GoTo Label_1
            Else
                ' The log text reads Current.Request.RawUrl through the imported HttpContext, so
                ' logging relies on running inside a web request.
                objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                FFDTO.ReturnStatus = "F"
                Return FFDTO
            End If
        Finally
            ' Also runs on the early "C" return path, after that path has already disposed the
            ' connection.
            dbConn.Close()
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the work-list number, sample number, bill date and timing figures for the matching
    ''' test, or Nothing (after logging) when an argument is empty or the query fails. The argument
    ''' order differs from the filter order: BillBookNo, BillNo, mainPro and Test bind to BMC_SLNO,
    ''' BMC_CNT, PD_CODE and TSC_PDCODESUB.
    ''' </summary>
    Public Function GetSampleAndWorkNum(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String, ByVal mainPro As String) As DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Try

            ' Len returns 0 for Nothing, so a missing argument is rejected like an empty one, and
            ' the thrown exception is logged by the catch block.
            If Len(BillBookNo) <= 0 Or Len(BillNo) <= 0 Or Len(Test) <= 0 Or Len(mainPro) <= 0 Then
                Throw New Exception("Unable to filter information")
            End If
            dbConn.ConnectionString = objAppSettings.GetConnectionString
            dbConn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            dbCmd.Connection = dbConn

            sSQL = "SELECT TSC_WORKLISTNO WorkNum, smc_slno SampleNum, BILLDETL.BMD_DATE BilledDT, "
            ' Elapsetime is text for the time since sample collection, in whole hours including
            ' days and then minutes; 1 day 3 hours 20 minutes gives "27 Hours, 20 Minutes".
            ' Cancelled samples are ignored, and the scalar subquery must yield one distinct
            ' value, or Oracle raises an error.
            sSQL = sSQL & "(Select Distinct (Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date))||' Hours, '||Extract(Minute From Systimestamp - Smc_Date) ||' Minutes' From Samplecollection "
            sSQL = sSQL & "Where Smc_Slno = Testresult.Smc_Slno And Nvl(Smc_Cancel,'N') = 'N' "
            sSQL = sSQL & "And Samplecollection.Bmc_Slno = Testresult.Bmc_Slno "
            sSQL = sSQL & "And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Elapsetime,"
            ' Actelapsetime is the same interval in minutes, truncated to the unit in Pdn_Durtype:
            ' 'D' counts whole days, 'H' whole hours, 'M' exact minutes, and any other type gives
            ' 0. With 1 day 3 hours 20 minutes and type 'H', it is 27 * 60 = 1620.
            sSQL = sSQL & "(Select Distinct Decode(Prodescription.Pdn_Durtype,'D',Extract(Day From Systimestamp - Smc_Date) * 24 * 60,"
            sSQL = sSQL & "'H',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60,'M',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60 + Extract(Minute From Systimestamp - Smc_Date),0) "
            sSQL = sSQL & "From Samplecollection "
            sSQL = sSQL & "Where Smc_Slno = Testresult.Smc_Slno "
            sSQL = sSQL & "And Nvl(Smc_Cancel,'N') = 'N' "
            sSQL = sSQL & "And Samplecollection.Bmc_Slno = Testresult.Bmc_Slno "
            sSQL = sSQL & "And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Actelapsetime, "
            ' Pdn_Duration is converted to minutes by the same type, so it can be compared with
            ' Actelapsetime: 'D' with duration 2 gives 2880, 'H' with 4 gives 240, 'M' stays as
            ' is, and other types give 0.
            sSQL = sSQL & "Decode(Prodescription.Pdn_Durtype,'D',Prodescription.Pdn_Duration * 24 * 60, "
            sSQL = sSQL & "'H',Prodescription.Pdn_Duration * 60,'M',Prodescription.Pdn_Duration,0) Pdn_Duration "
            sSQL = sSQL & "FROM testresult, billdetl,Prodescription "
            sSQL = sSQL & "WHERE     billdetl.BMC_SLNO = TESTRESULT.BMC_SLNO "
            sSQL = sSQL & "AND BILLDETL.BMC_CNT = TESTRESULT.BMC_CNT "
            sSQL = sSQL & "AND BILLDETL.PD_CODE = TESTRESULT.PD_CODE "
            sSQL = sSQL & "And Testresult.Tsc_Pdcodesub = Prodescription.Pd_Code "

            sSQL = sSQL & "AND TESTRESULT.BMC_SLNO = ? "
            sSQL = sSQL & "AND TESTRESULT.BMC_CNT = ? "
            sSQL = sSQL & "AND TESTRESULT.PD_CODE = ? "
            sSQL = sSQL & "AND TSC_PDCODESUB = ?  "
            dbCmd.CommandText = sSQL
            dbCmd.Parameters.AddWithValue("?", BillBookNo)
            dbCmd.Parameters.AddWithValue("?", BillNo)
            dbCmd.Parameters.AddWithValue("?", mainPro)
            dbCmd.Parameters.AddWithValue("?", Test)
            Using odar As OleDbDataReader = dbCmd.ExecuteReader
                dt.Load(odar)
            End Using
            dbConn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True after commit; failures are never returned as False but rethrown as exceptions
    ''' with a readable message, so callers must catch them. A blank FormId creates a new template,
    ''' and any other value updates the row with that code.
    ''' </summary>
    Public Function SaveFreeFormTemplate(ByVal FreeFrmDTO As FreeFormTemplateDTO) As Boolean
        Dim objAppSettings As AppSettings = New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand
        Dim txn As OleDbTransaction
        Dim sSQL As String = ""
' Retry target for the PR_DEFREPO case in the catch block, which clears FormId and sSQL so a new
' code is generated.
Label_1:
        dbConn.ConnectionString = objAppSettings.GetConnectionString
        dbConn.Open()
        dbCmd.Connection = dbConn
        txn = dbConn.BeginTransaction
        dbCmd.Transaction = txn
        dbCmd.Parameters.Clear()
        Try
            With FreeFrmDTO
                ' FormId must not be Nothing, because .Trim would throw and the save would end
                ' with the generic failure exception.
                Dim bNewForm As Boolean = .FormId.Trim.Length <= 0
                If bNewForm Then
                    Dim sformid As Char = "A"
                    ' The code prefix is the first character of the trimmed description; an empty
                    ' description makes Substring throw.
                    sformid = .RePortDesc.Trim.Substring(0, 1)
                    ' The query is appended onto sSQL, which must therefore be empty here; the
                    ' catch block resets it before retrying.
                    sSQL = sSQL & "                    SELECT ?"
                    sSQL = sSQL & "       || LPAD ("
                    sSQL = sSQL & "             TO_CHAR ("
                    ' Takes characters 2 to 4 of the highest code with the same prefix, adds one
                    ' and left-pads the result to three digits. With "B007" as the highest B code
                    ' the new code is "B008"; with no B codes, NVL gives '0000' and the result is
                    ' "B001".
                    sSQL = sSQL & "                TO_NUMBER (SUBSTR (NVL (MAX (df_code), '0000'), 2, 3)) + 1),"
                    sSQL = sSQL & "             3,"
                    sSQL = sSQL & "                        '0')"
                    sSQL = sSQL & "  FROM DEFREPO"
                    sSQL = sSQL & " WHERE SUBSTR (df_code, 1, 1) = ?"
                    dbCmd.CommandText = sSQL
                    ' The prefix is bound twice because it fills two positional placeholders: once
                    ' for the selected prefix and once for the WHERE filter.
                    dbCmd.Parameters.AddWithValue("?", CStr(sformid))
                    dbCmd.Parameters.AddWithValue("?", CStr(sformid))
                    .FormId = CStr(dbCmd.ExecuteScalar)
                    If IsNothing(.FormId) Then
                        Throw New Exception("Primary Key Generated Error")
                    End If
                    sSQL = " INSERT INTO ""DEFREPO"" (""DF_CODE"", "
                    sSQL = sSQL & """DFC_DESC"", "
                    sSQL = sSQL & """DFC_ALIAS"", "
                    sSQL = sSQL & """DFC_HEAD"", "
                    sSQL = sSQL & """DFC_DETAILS"", "
                    sSQL = sSQL & """DFC_DETAILS1"", "
                    sSQL = sSQL & """DFC_STATUS"", "
                    sSQL = sSQL & """US_CODE"") "
                    sSQL = sSQL & "VALUES (?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?, "
                    sSQL = sSQL & "?)  "
                    dbCmd.CommandText = sSQL
                    dbCmd.Parameters.Clear()
                    ' For the insert, FormId comes first, and the shared parameters added below
                    ' follow in column order.
                    dbCmd.Parameters.AddWithValue("?", .FormId)
                Else
                    sSQL = " UPDATE ""DEFREPO"" "
                    sSQL = sSQL & "SET ""DFC_DESC"" =?, "
                    sSQL = sSQL & """DFC_ALIAS"" =?, "
                    sSQL = sSQL & """DFC_HEAD"" = ?, "
                    sSQL = sSQL & """DFC_DETAILS"" = ?, "
                    sSQL = sSQL & """DFC_DETAILS1"" = ?, "
                    sSQL = sSQL & """US_CODE"" = ?, DFC_STATUS=?"
                    ' In the update, the key is the last placeholder, after US_CODE and
                    ' DFC_STATUS.
                    sSQL = sSQL & "WHERE     ""DF_CODE"" = ? "

                    dbCmd.CommandText = sSQL

                End If
                ' Both statements use these five text parameters in the same positions, so they
                ' are added once after the branch.
                Dim pdesc As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                pdesc.Value = .RePortDesc
                dbCmd.Parameters.Add(pdesc)

                Dim pshort As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                pshort.Value = .ShrtName
                dbCmd.Parameters.Add(pshort)

                Dim phead As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                phead.Value = .Heading
                dbCmd.Parameters.Add(phead)

                Dim pdtl As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                pdtl.Value = .Details
                dbCmd.Parameters.Add(pdtl)

                ' DFC_DETAILS1 is filled from the same Details value as DFC_DETAILS.
                Dim pdtl1 As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                pdtl1.Value = .Details
                dbCmd.Parameters.Add(pdtl1)

                ' Status and user code swap order between the two statements to match their
                ' placeholder lists; the insert accepts a Nothing UsCode by using "", while the
                ' update trims it and would throw.
                If bNewForm Then
                    dbCmd.Parameters.AddWithValue("?", CStr(.Status))
                    dbCmd.Parameters.AddWithValue("?", If(.UsCode, ""))
                Else
                    dbCmd.Parameters.AddWithValue("?", .UsCode.Trim)
                    dbCmd.Parameters.AddWithValue("?", CStr(.Status))
                    dbCmd.Parameters.AddWithValue("?", .FormId.Trim)
                End If

            End With
            dbCmd.ExecuteNonQuery()
            txn.Commit()
            Return True
        Catch ex As Exception
            txn.Rollback()
            ' Errors are matched on constraint names in the message. PR_DEFREPO triggers a retry
            ' with a freshly generated code, DFR_AGCDESC and DFR_AGCALIAS become duplicate
            ' description and short-name messages, and anything else becomes a generic failure,
            ' each keeping the original as the inner exception.
            If ex.Message.Contains("PR_DEFREPO") Then
                FreeFrmDTO.FormId = ""
                sSQL = ""
                GoTo Label_1
            ElseIf ex.Message.Contains("DFR_AGCDESC") Then
                Throw New Exception("Report description already exists", ex)
            ElseIf ex.Message.Contains("DFR_AGCALIAS") Then
                Throw New Exception("Shortname already exists", ex)
            Else
                Throw New Exception("Failed to Save FreeFormTemplate", ex)
            End If
        Finally
            dbConn.Close()
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns DEFREPO rows ordered by description with DFC_DESC in initcap form, or Nothing after
    ''' logging if the query fails.
    ''' </summary>
    Public Function GetFreeFormTemplate(Optional ByVal _Filter As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Try
            dbConn.ConnectionString = objAppSettings.GetConnectionString
            dbConn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            dbCmd.Connection = dbConn
            sSQL = " select DF_CODE,initcap(DFC_DESC) DFC_DESC ,DFC_ALIAS,DFC_HEAD,DFC_DETAILS,DFC_DETAILS1,DFC_STATUS from DEFREPO "
            ' The filter is appended verbatim between the FROM and ORDER BY clauses, so a
            ' non-empty filter must be a complete clause such as a WHERE condition; an empty or
            ' blank filter returns every row.
            If _Filter.Trim.Length > 0 Then
                sSQL = sSQL & _Filter.Trim
            End If
            sSQL = sSQL & " order by DFC_DESC "
            dbCmd.CommandText = sSQL
            Using odar As OleDbDataReader = dbCmd.ExecuteReader
                dt.Load(odar)
            End Using
            dbConn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

#End Region

End Class
