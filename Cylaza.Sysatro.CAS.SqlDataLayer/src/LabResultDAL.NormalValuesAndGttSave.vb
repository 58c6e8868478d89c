' Reads lab reference data and saves GTT report entries against an Oracle database through OleDb.
' The read methods fetch normal ranges for a test, a patient's recent checked results, the elapsed
' and expected time for a collected sample, and a result's checked and hide flags. Every read
' method opens its own connection from AppSettings, binds positional "?" parameters through
' AddOleDbParameter and loads the reader into a DataTable or reads a scalar. On any exception a
' read method logs through AppSettings.SaveTextToFile and returns Nothing. SaveGTTResultEntry
' instead runs the whole list in one transaction: it inserts, updates or cancels GTTREPORT rows
' and copies their state into the linked TESTRESULT rows. It rolls everything back if a linked
' result is already checked, and Getresulthideprovisional reads back the flags it writes.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

#Region "Getting Ids & Data for Multitable (Combinational) Queries"

    ''' <summary>
    ''' Wraps AddWithValue so callers can pass Nothing, which is bound as an empty string so that
    ''' every placeholder still gets a value. OleDb ignores the "?" name and binds by position, so
    ''' each caller must add parameters in exactly the order their placeholders appear in the SQL
    ''' text.
    ''' </summary>
    Private Shared Sub AddOleDbParameter(ByVal objCommand As OleDbCommand, ByVal objValue As Object)
        If objValue Is Nothing Then
            objValue = String.Empty
        End If
        objCommand.Parameters.AddWithValue("?", objValue)
    End Sub

    ''' <summary>
    ''' Returns one row per age group that has a normal-value entry for the test code, ordered by
    ''' age type and then by limit. PD_CODE is trimmed before binding. A Nothing PD_CODE fails on
    ''' Trim inside the Try, so it is logged and the method returns Nothing.
    ''' </summary>
    Public Function GetNormalValueList(ByVal PD_CODE As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dtNormalValueList As New DataTable()
        Dim strSql As String = ""
        Dim strCaption As String = ""

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            ' Refreshes the class-level sClinicalUser from settings before querying, as every read
            ' method in this file does.
            sClinicalUser = objAppSettings.GetClinicalUser()
            objCommand.Connection = objConnection

            strSql = "                SELECT pdc_desc,"
            strSql = strSql & "             agc_desc,"
            strSql = strSql & "             agc_limit,"
            ' The male range shown depends on the test's norm type. For 'N' the numeric bounds are
            ' joined, so from 3.5 and to 5.0 give "3.5 - 5.0". For 'C' the free-text NRC_MALE is
            ' used, and any other type yields NULL. The female column below follows the same rule.
            strSql = strSql & "             DECODE (prodescription.PDC_NORMTYPE,"
            strSql = strSql & "                     'N', NRN_MALE_FROM || ' - ' || NRN_MALE_TO,"
            strSql = strSql & "                    'C', NRC_MALE)"
            strSql = strSql & "                NMale,"
            strSql = strSql & "             DECODE (prodescription.PDC_NORMTYPE,"
            strSql = strSql & "                     'N', NRN_FEMA_FROM || ' - ' || NRN_FEMA_TO,"
            strSql = strSql & "                    'C', NRC_FEMALE)"
            strSql = strSql & "                NFemale,"
            ' Panic bounds come back as four separate raw columns rather than as one joined string
            ' like the normal ranges.
            strSql = strSql & "             PANIC_MALE_FROM PaMaleFrm,"
            strSql = strSql & "             PANIC_MALE_TO PaMaleTo,"
            strSql = strSql & "             PANIC_FEMALE_FROM PaFemaleFrm,"
            strSql = strSql & "             PANIC_FEMALE_TO PaFemaleTo"
            strSql = strSql & "        FROM normvalue, agegroup, prodescription"
            ' The placeholder's parameter is added right after its text. The join conditions that
            ' follow add none, so this single parameter stays in first position.
            strSql = strSql & "       WHERE     normvalue.pd_code = ?"
            AddOleDbParameter(objCommand, PD_CODE.Trim)
            strSql = strSql & "             AND normvalue.ag_code = agegroup.ag_code"
            strSql = strSql & "             AND normvalue.pd_code = prodescription.pd_code"
            strSql = strSql & "    ORDER BY agc_agetype, agc_limit"

            objCommand.CommandText = strSql
            ' DataTable.Load consumes the reader, and the Using block closes it before the
            ' connection is closed.
            Using objDataReader = objCommand.ExecuteReader
                dtNormalValueList.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dtNormalValueList

        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request.RawUrl, so these methods expect to
            ' run inside a web request. After logging, the caller gets Nothing instead of an
            ' exception. Nothing therefore means failure, while a test with no entries gives an
            ' empty table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally disposes the command and connection on both paths, including the error path
            ' where Close was never reached.
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Scalar lookup of the back-result day count for a bill counter. NVL supplies 7 when the
    ''' column is null on a matching row, so such a counter yields "7". CStr returns the number as
    ''' text.
    ''' </summary>
    Public Function GetResultBackDays(ByVal BC_CODE As String) As String
        Dim objAppSettings As New AppSettings()
        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dtNormalValueList As New DataTable()
        Dim strSql As String = ""
        Dim strCaption As String = ""
        Dim objDataReader As OleDbDataReader

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            objCommand.Connection = objConnection

            strSql = " select NVL(BCN_BACKRESULTDAYS,7) from billcounter where BC_CODE=?  "
            AddOleDbParameter(objCommand, BC_CODE.Trim)

            objCommand.CommandText = strSql
            ' ExecuteScalar reads the first column of the first row only. With no matching counter
            ' there is no row for NVL to act on, and the scalar is Nothing rather than the
            ' default.
            Dim result = objCommand.ExecuteScalar()
            objConnection.Close()
            Return CStr(result)

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns entered and checked results for one sub-test over the last six months, newest first.
    ''' The results are for the given patient, or for every patient when pt_no is blank. The test
    ''' filter is on tsc_pdcodesub, not on the parent test code.
    ''' </summary>
    Public Function GetPreviousNormalValueResults(ByVal pt_no As String, ByVal PD_CODE As String, ByVal BC_CODE As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dtNormalValueList As New DataTable()
        Dim strSql As String = ""
        Dim strCaption As String = ""

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            objCommand.Connection = objConnection
            Dim iResultBackDays As Object
            iResultBackDays = IIf(IsNothing(GetResultBackDays(BC_CODE.Trim)), "60", GetResultBackDays(BC_CODE.Trim))
            '-------------previous 6 months result should be displayed--------
            Dim dateNow As Date = Date.Now
            ' AddMonths keeps the day of month where it can and otherwise clamps to the month's
            ' last day. For example, the 31st becomes the 30th when the month six back has only 30
            ' days.
            Dim date1 As Date = dateNow.AddMonths(-6)
            strSql = "   SELECT testresult.tsd_entdate, "
            strSql = strSql & "         prodescription.pdc_desc, "
            strSql = strSql & "         testresult.tsc_result, "
            strSql = strSql & "         testresult.tsn_result, "
            strSql = strSql & "         testresult.tsc_units, "
            strSql = strSql & "         testresult.tsc_normal, "
            strSql = strSql & "         nvl(testresult.tsn_from_norm,0) tsn_from_norm, "
            strSql = strSql & "         nvl(testresult.tsn_to_norm,0) tsn_to_norm, "
            strSql = strSql & "         testresult.TSC_NORMTYPE, "
            strSql = strSql & "         testresult.TSC_RESULTSYMBOL, "
            strSql = strSql & "         LABOUTLET "
            strSql = strSql & "    FROM testresult, prodescription "
            strSql = strSql & "   WHERE     (testresult.tsc_pdcodesub = prodescription.pd_code) "
            ' Entry states 'Y' and 'J' both count. NVL maps a null state to 'N', so rows that were
            ' never entered drop out, and only rows with tsc_checked 'Y' remain.
            strSql = strSql & "         AND (nvl(testresult.tsc_entered,'N') = 'Y' or nvl(testresult.tsc_entered,'N') = 'J' ) "
            strSql = strSql & "         AND (testresult.tsc_checked = 'Y') "
            ' The patient filter is optional. A blank pt_no, after trimming, omits both the
            ' condition and its parameter, which keeps the later "?" positions aligned. The IS NOT
            ' NULL line still excludes rows with no patient.
            If pt_no.Trim.Length > 0 Then
                strSql = strSql & "         AND (testresult.pt_no = ?) "
                AddOleDbParameter(objCommand, pt_no.Trim)
            End If
            strSql = strSql & "         AND (testresult.pt_no IS NOT NULL) "
            strSql = strSql & "         AND (testresult.tsc_pdcodesub = ?) "
            AddOleDbParameter(objCommand, PD_CODE.Trim)
            ' Both bounds are sent as invariant "dd/MM/yyyy" strings that match the TO_DATE mask,
            ' so the web server's culture cannot change their form. Entry dates are truncated
            ' before comparing, so both end days are included whole: a result entered late today
            ' still meets the upper bound.
            strSql = strSql & "         AND (trunc(testresult.tsd_entdate) >= TO_DATE (?, "
            AddOleDbParameter(objCommand, date1.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            strSql = strSql & "                                                      'dd/MM/yyyy') "
            strSql = strSql & "                                         AND trunc(testresult.tsd_entdate) <= TO_DATE (?, "
            AddOleDbParameter(objCommand, dateNow.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            strSql = strSql & "                                                      'dd/MM/yyyy')) "
            strSql = strSql & "ORDER BY testresult.tsd_entdate DESC "

            objCommand.CommandText = strSql
            Using objDataReader = objCommand.ExecuteReader
                dtNormalValueList.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dtNormalValueList

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the sample serial with its elapsed time since collection and the test's expected
    ''' duration. The hospital condition applies only when MhCode is given.
    ''' </summary>
    Public Function GetSmcSlnoFromSampleCollection(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String, Optional ByVal MhCode As String = "") As DataTable
        ' The summary's elapsed and duration values are computed on the database server from
        ' Systimestamp, not from the web server's clock.
        Dim objAppSettings As New AppSettings()
        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dtTable As New DataTable()
        Dim strSql As String = ""
        Dim strCaption As String = ""

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            objCommand.Connection = objConnection


            strSql = " SELECT SMC_SLNO,"
            ' Elapsetime is text built from days times 24 plus hours, then minutes, with seconds
            ' dropped. A sample collected 1 day 2 hours 15 minutes ago reads "26 Hours, 15
            ' Minutes".
            strSql = strSql & "(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date))||' Hours, '||Extract(Minute From Systimestamp - Smc_Date) ||' Minutes' Elapsetime, "
            ' Actelapsetime is in minutes but cut to the whole unit of the test's duration type.
            ' For the 1 day 2 hours 15 minutes sample, 'D' gives 1440 (whole days only), 'H' gives
            ' 1560 (whole hours) and 'M' gives 1575. Any other type gives 0.
            strSql = strSql & "Decode(Prodescription.Pdn_Durtype,'D',Extract(Day From Systimestamp - Smc_Date) * 24 * 60, "
            strSql = strSql & "'H',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60,'M',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60 + Extract(Minute From Systimestamp - Smc_Date),0) Actelapsetime, "
            ' The expected duration is converted to minutes the same way: 2 with 'D' gives 2880, 4
            ' with 'H' gives 240, 30 with 'M' stays 30, and an unknown type gives 0. This puts
            ' both columns in minutes for direct comparison.
            strSql = strSql & "Decode(Prodescription.Pdn_Durtype,'D',Prodescription.Pdn_Duration * 24 * 60, "
            strSql = strSql & "'H',Prodescription.Pdn_Duration * 60,'M',Prodescription.Pdn_Duration,0) Pdn_Duration "
            strSql = strSql & "  FROM SAMPLECOLLECTION,Prodescription "
            strSql = strSql & " WHERE Samplecollection.Smc_Tscpdcode = Prodescription.Pd_Code "
            ' Unlike the methods above, these keys are bound untrimmed, so surrounding spaces
            ' reach the comparison.
            strSql = strSql & "And    BMC_SLNO = ? "
            AddOleDbParameter(objCommand, BmcSlno)
            strSql = strSql & "       AND SMC_TSCPDCODE = ? "
            AddOleDbParameter(objCommand, PdCode)
            strSql = strSql & "       AND BMC_CNT = ? "
            AddOleDbParameter(objCommand, BmcCnt)
            ' VB's Len returns 0 for Nothing as well as for "", so either value skips both the
            ' hospital condition and its parameter.
            If Len(MhCode) > 0 Then
                strSql = strSql & "       AND SMC_MHCODE = ?"
                AddOleDbParameter(objCommand, MhCode)
            End If
            objCommand.CommandText = strSql
            Using objDataReader = objCommand.ExecuteReader
                dtTable.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dtTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a list of GTT entries in one transaction and reports the outcome in ReturnStatus. The
    ''' status is "T" after commit and "F" after any exception. It is "C" when a linked test result
    ''' is already checked, and ReturnRemark then holds that test's description. Each item is routed
    ''' by its flags: not Saved gets a new GTTREPORT row, Saved and not Removed gets an update, and
    ''' Saved and Removed is cancelled.
    ''' </summary>
    Public Function SaveGTTResultEntry(ByVal GtResultEntryList As List(Of GTTResultEntryDto)) As LabVerificationCheckDTO
        Dim objAppSettings As New AppSettings()
        Dim objCommand As New OleDbCommand()
        Dim objConnection As New OleDbConnection()
        Dim objTransaction As OleDbTransaction
        Dim strInsertString As String = ""
        Dim dtVfyChk As DataTable
        Dim ObjVerifyDTO As New LabVerificationCheckDTO()

        ' The connection is opened and the transaction begun outside the Try, so a failure here
        ' reaches the caller as an exception, not as an "F" status.
        objConnection.ConnectionString = objAppSettings.GetConnectionString()
        objConnection.Open()
        objCommand.Connection = objConnection
        objTransaction = objConnection.BeginTransaction()
        objCommand.Transaction = objTransaction

        Try
            ' Every statement reuses one command object that is enlisted in the transaction.
            ' Parameters.Clear before each statement stops earlier bindings from shifting the
            ' positional "?" slots.
            For Each item As GTTResultEntryDto In GtResultEntryList
                If Not item.Saved Then
                    objCommand.Parameters.Clear()
                    ' A new serial comes from the database function GEN_GTC_SLNO, called with the
                    ' year and the item's hospital code. It is stored in item.GTSlno and becomes
                    ' the first insert value.
                    strInsertString = " SELECT GEN_GTC_SLNO(?,?) FROM DUAL "
                    ' The year is taken from the web server's clock, while GTD_DATE below uses the
                    ' database SYSDATE.
                    AddOleDbParameter(objCommand, Date.Now.Year)
                    AddOleDbParameter(objCommand, item.MultiHospitalCode)
                    objCommand.CommandText = strInsertString
                    Dim objSlno = objCommand.ExecuteScalar
                    item.GTSlno = objSlno

                    strInsertString = ""
                    objCommand.Parameters.Clear()
                    ' The insert lists 20 columns but binds 16 placeholders. GTD_DATE takes
                    ' SYSDATE, and GTC_CHECK, GTC_CANCEL and BDC_PRINTED take empty literals. The
                    ' parameters added below must follow the VALUES order exactly, with none for
                    ' those four columns.
                    strInsertString = " INSERT INTO GTTREPORT (GTC_SLNO, "
                    strInsertString = strInsertString & "                       OU_CODE, "
                    strInsertString = strInsertString & "                       GTD_DATE, "
                    strInsertString = strInsertString & "                       BMC_SLNO, "
                    strInsertString = strInsertString & "                       GTT_TIME, "
                    strInsertString = strInsertString & "                       GTC_FAST, "
                    strInsertString = strInsertString & "                       GTC_UNIT, "
                    strInsertString = strInsertString & "                       GTC_NORMAL, "
                    strInsertString = strInsertString & "                       GTC_URINE, "
                    strInsertString = strInsertString & "                       GTC_URUNIT, "
                    strInsertString = strInsertString & "                       GTC_DONE, "
                    strInsertString = strInsertString & "                       GTC_CHECK, "
                    strInsertString = strInsertString & "                       US_CODE, "
                    strInsertString = strInsertString & "                       GTC_CANCEL, "
                    strInsertString = strInsertString & "                       BDC_PRINTED, "
                    strInsertString = strInsertString & "                       GTC_DESC, "
                    strInsertString = strInsertString & "                       PD_CODE, "
                    strInsertString = strInsertString & "                       GTN_ORDER, "
                    strInsertString = strInsertString & "                       BMC_CNT,GTC_MHCODE) "

                    strInsertString = strInsertString & "     VALUES (?, "
                    AddOleDbParameter(objCommand, item.GTSlno)
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.OutletCode)
                    strInsertString = strInsertString & "             SYSDATE, "
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.BillSlno)
                    strInsertString = strInsertString & "             TO_DATE(?,'dd/MM/yyyy HH12:MI:SS AM'), "
                    ' GTTime is formatted with a 12-hour clock and invariant AM/PM to match the
                    ' HH12...AM mask. For example, 14:05:09 is sent as "02:05:09 PM" and stored as
                    ' 14:05:09.
                    AddOleDbParameter(objCommand, item.GTTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.GTFast)
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.GTUnit)
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.GTNormal)
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.GTUrine)
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.GTUrineunit)
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.GTDone)
                    strInsertString = strInsertString & "             '', "
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.UserCode)
                    strInsertString = strInsertString & "             '', "
                    strInsertString = strInsertString & "             '', "
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.GTDesc)
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.GTPdCode)
                    strInsertString = strInsertString & "             ?, "
                    AddOleDbParameter(objCommand, item.GTOrder)
                    strInsertString = strInsertString & "             ?,?) "
                    ' The final "?,?" text holds two slots, filled in order by BmcCnt and then the
                    ' hospital code.
                    AddOleDbParameter(objCommand, item.BmcCnt)
                    AddOleDbParameter(objCommand, item.MultiHospitalCode)


                    objCommand.CommandText = strInsertString
                    ' The row count decides whether the linked TESTRESULT row is checked and
                    ' updated below. Zero rows skips that step for this item.
                    Dim intRowsAffected = objCommand.ExecuteNonQuery

                    'general part--only  if GTT result is enterted in  old module(xp)

                    If intRowsAffected > 0 Then
                        dtVfyChk = New DataTable
                        objCommand.Parameters.Clear()
                        ' Reads the linked result's checked flag, and NVL turns a null flag into
                        ' 'N' so the "Y" comparison never sees DBNull. The join is on the sub-test
                        ' code while the filter is on PD_CODE, so several rows can return, and
                        ' only the first row's flag decides.
                        strInsertString = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
                        strInsertString = strInsertString & "  initcap(Prodescription.Pdc_Desc) Pdc_Desc"
                        strInsertString = strInsertString & "  FROM testresult, "
                        strInsertString = strInsertString & "    Prodescription "
                        strInsertString = strInsertString & "  WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"
                        strInsertString = strInsertString & "    AND    BMC_SLNO=? AND BMC_CNT=? AND Testresult.PD_CODE=?"
                        AddOleDbParameter(objCommand, item.BillSlno)
                        AddOleDbParameter(objCommand, item.BmcCnt)
                        AddOleDbParameter(objCommand, item.GTPdCode)
                        objCommand.CommandText = strInsertString
                        Using objDataReader = objCommand.ExecuteReader
                            dtVfyChk.Load(objDataReader)
                        End Using
                        ' An already-checked result stops the whole batch. The rollback undoes
                        ' this item and every earlier item in the list, and the caller gets "C"
                        ' with the test description. If no row matches, Rows(0) raises instead,
                        ' and the catch path rolls back and returns "F".
                        If dtVfyChk.Rows(0)("tsc_checked") = "Y" Then
                            ObjVerifyDTO.ReturnStatus = "C"
                            ObjVerifyDTO.ReturnRemark = dtVfyChk.Rows(0)("Pdc_Desc")
                            objTransaction.Rollback()
                            objConnection.Dispose()
                            Return ObjVerifyDTO
                        End If

                        strInsertString = ""
                        objCommand.Parameters.Clear()
                        ' Marks the linked result as entered with the database date, copies the
                        ' item's checked and hide flags, and sets LT_CODE from item.GTDone. The
                        ' three SET parameters are bound before the three WHERE parameters,
                        ' matching their text order.
                        strInsertString = "UPDATE TESTRESULT SET TSC_CHECKED=?,TSC_RESULTHIDE=?,TSC_ENTERED='Y',TSD_ENTDATE=SYSDATE,LT_CODE=? "
                        AddOleDbParameter(objCommand, item.Checked)
                        AddOleDbParameter(objCommand, item.ResultHide)
                        AddOleDbParameter(objCommand, item.GTDone)
                        strInsertString = strInsertString & " WHERE BMC_SLNO=? AND BMC_CNT=? AND PD_CODE=?"
                        AddOleDbParameter(objCommand, item.BillSlno)
                        AddOleDbParameter(objCommand, item.BmcCnt)
                        AddOleDbParameter(objCommand, item.GTPdCode)
                        objCommand.CommandText = strInsertString
                        objCommand.ExecuteNonQuery()
                    End If
                ElseIf Not item.Removed Then
                    strInsertString = ""
                    objCommand.Parameters.Clear()
                    ' Update path for items already saved. The row is found by serial, bill serial
                    ' and test code. BMC_CNT is among the columns rewritten rather than among the
                    ' keys.
                    strInsertString = "UPDATE GTTREPORT SET GTT_TIME=TO_DATE(?,'dd/MM/yyyy HH12:MI:SS AM'),"
                    ' Uses the same 12-hour invariant format and mask as the insert path.
                    AddOleDbParameter(objCommand, item.GTTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                    strInsertString = strInsertString & " GTC_FAST = ?, "
                    AddOleDbParameter(objCommand, item.GTFast)
                    strInsertString = strInsertString & " GTC_UNIT = ?,"
                    AddOleDbParameter(objCommand, item.GTUnit)
                    strInsertString = strInsertString & " GTC_NORMAL = ?,"
                    AddOleDbParameter(objCommand, item.GTNormal)
                    strInsertString = strInsertString & " GTC_URINE = ?,"
                    AddOleDbParameter(objCommand, item.GTUrine)
                    strInsertString = strInsertString & " GTC_URUNIT = ?, "
                    AddOleDbParameter(objCommand, item.GTUrineunit)
                    strInsertString = strInsertString & " GTC_DONE = ?,"
                    AddOleDbParameter(objCommand, item.GTDone)
                    strInsertString = strInsertString & " GTC_DESC = ?, "
                    AddOleDbParameter(objCommand, item.GTDesc)
                    strInsertString = strInsertString & " GTN_ORDER = ?, "
                    AddOleDbParameter(objCommand, item.GTOrder)
                    strInsertString = strInsertString & " BMC_CNT = ? "
                    AddOleDbParameter(objCommand, item.BmcCnt)
                    strInsertString = strInsertString & " WHERE  "
                    strInsertString = strInsertString & " GTC_SLNO = ? AND  "
                    ' The key parameters are added after all SET parameters because their
                    ' placeholders come later in the text.
                    AddOleDbParameter(objCommand, item.GTSlno)
                    strInsertString = strInsertString & " BMC_SLNO = ? AND  "
                    AddOleDbParameter(objCommand, item.BillSlno)
                    strInsertString = strInsertString & " PD_CODE = ?  "
                    AddOleDbParameter(objCommand, item.GTPdCode)

                    objCommand.CommandText = strInsertString
                    Dim intRowsAffected = objCommand.ExecuteNonQuery

                    'general part--only  if GTT result is enterted in  old module(xp)

                    If intRowsAffected > 0 Then
                        ' Applies the same checked-result guard as the insert path, with the same
                        ' rollback of the whole batch.
                        dtVfyChk = New DataTable
                        objCommand.Parameters.Clear()
                        strInsertString = "SELECT NVL(testresult.tsc_checked,'N') tsc_checked, "
                        strInsertString = strInsertString & "  initcap(Prodescription.Pdc_Desc) Pdc_Desc"
                        strInsertString = strInsertString & "  FROM testresult, "
                        strInsertString = strInsertString & "    Prodescription "
                        strInsertString = strInsertString & "  WHERE Prodescription.pd_code=Testresult.Tsc_Pdcodesub"
                        strInsertString = strInsertString & "    AND    BMC_SLNO=? AND BMC_CNT=? AND Testresult.PD_CODE=?"
                        AddOleDbParameter(objCommand, item.BillSlno)
                        AddOleDbParameter(objCommand, item.BmcCnt)
                        AddOleDbParameter(objCommand, item.GTPdCode)
                        objCommand.CommandText = strInsertString
                        Using objDataReader = objCommand.ExecuteReader
                            dtVfyChk.Load(objDataReader)
                        End Using
                        If dtVfyChk.Rows(0)("tsc_checked") = "Y" Then
                            ObjVerifyDTO.ReturnStatus = "C"
                            ObjVerifyDTO.ReturnRemark = dtVfyChk.Rows(0)("Pdc_Desc")
                            objTransaction.Rollback()
                            objConnection.Dispose()
                            Return ObjVerifyDTO
                        End If

                        strInsertString = ""
                        objCommand.Parameters.Clear()
                        ' Unlike the insert path, this update leaves LT_CODE as it was.
                        strInsertString = "UPDATE TESTRESULT SET TSC_CHECKED=?,TSC_RESULTHIDE=?,TSC_ENTERED='Y',TSD_ENTDATE=SYSDATE "
                        AddOleDbParameter(objCommand, item.Checked)
                        AddOleDbParameter(objCommand, item.ResultHide)
                        strInsertString = strInsertString & " WHERE BMC_SLNO=? AND BMC_CNT=? AND PD_CODE=?"
                        AddOleDbParameter(objCommand, item.BillSlno)
                        AddOleDbParameter(objCommand, item.BmcCnt)
                        AddOleDbParameter(objCommand, item.GTPdCode)
                        objCommand.CommandText = strInsertString
                        objCommand.ExecuteNonQuery()
                    End If

                Else
                    strInsertString = ""
                    objCommand.Parameters.Clear()
                    ' Removal is a soft cancel: the row stays in place with GTC_CANCEL set to 'Y'.
                    ' The linked TESTRESULT row is not touched for removed items.
                    strInsertString = "UPDATE GTTREPORT SET GTC_CANCEL='Y' "
                    strInsertString = strInsertString & " WHERE  "
                    strInsertString = strInsertString & " GTC_SLNO = ? AND  "
                    AddOleDbParameter(objCommand, item.GTSlno)
                    strInsertString = strInsertString & " BMC_SLNO = ? AND  "
                    AddOleDbParameter(objCommand, item.BillSlno)
                    strInsertString = strInsertString & " PD_CODE = ?"
                    AddOleDbParameter(objCommand, item.GTPdCode)
                    objCommand.CommandText = strInsertString
                    Dim intRowsAffected = objCommand.ExecuteNonQuery
                End If
            Next


            ' The commit runs only after every item has gone through, so the list is saved all or
            ' nothing.
            objTransaction.Commit()

            objConnection.Close()
            ObjVerifyDTO.ReturnStatus = "T"
            Return ObjVerifyDTO

        Catch ex As Exception
            ' Rolls back every item written so far, then logs the error and reports "F".
            objTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ObjVerifyDTO.ReturnStatus = "F"
            Return ObjVerifyDTO
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the checked and result-hide flags of the TESTRESULT rows for one bill serial, count
    ''' and test code. These are the same keys and columns that SaveGTTResultEntry updates. The
    ''' method returns an empty table when nothing matches and Nothing on error, and its keys are
    ''' bound untrimmed.
    ''' </summary>
    Public Function Getresulthideprovisional(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim objConnection As New OleDbConnection()
        Dim objCommand As New OleDbCommand()
        Dim dtResultHide As New DataTable()
        Dim strSql As String = ""
        Dim strCaption As String = ""

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString()
            objConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            objCommand.Connection = objConnection

            strSql = " SELECT TSC_CHECKED, TSC_RESULTHIDE FROM TESTRESULT WHERE "
            strSql = strSql & "         BMC_SLNO=? AND  "
            AddOleDbParameter(objCommand, bmcslno)
            strSql = strSql & "         BMC_CNT=? AND "
            AddOleDbParameter(objCommand, bmccnt)
            strSql = strSql & "         PD_CODE = ? "
            AddOleDbParameter(objCommand, pdcode)

            objCommand.CommandText = strSql
            Using objDataReader = objCommand.ExecuteReader
                dtResultHide.Load(objDataReader)
            End Using
            objConnection.Close()
            Return dtResultHide

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

#End Region


End Class
