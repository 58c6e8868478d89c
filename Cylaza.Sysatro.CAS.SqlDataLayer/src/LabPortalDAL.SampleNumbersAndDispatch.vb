' Reads and writes lab-portal sample collection and dispatch records in an Oracle database over
' OLE DB. Every query method opens its own connection from AppSettings and builds SQL text by
' concatenation, passing values through SqlText. GenerateMutliSampleNumber gives each group of
' incoming rows a serial, then inserts LPSampleCollection rows and stamps LPTESTSTATUS in one
' transaction. GetLabPendingDispatchDetails lists those rows, SaveTestDispatchMarking flags them
' as dispatched, and GetLabDeliverdTestDetails reads delivered results scoped to the session's lab
' code. Write methods return False after a rollback, read methods return Nothing, and every
' failure is logged with HttpContext.Current's request URL.
Imports System.Data.OleDb
Imports System.Data.OracleClient

Imports TSPerfLogs
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports TS.Settings

Partial Public Class LabPortalDAL


    ''' <summary>
    ''' Returns True only after the commit and False after a rollback and log. Rows are grouped by
    ''' main product code and group code, and each group gets one serial that all its rows share as
    ''' SMC_SLNO. For example, rows (M1,G1), (M1,G1) and (M2,G2) produce two serials: the first
    ''' shared by two rows, the second used by one.
    ''' </summary>
    Public Function GenerateMutliSampleNumber(ByVal SamplcollectionArray As List(Of SampleCollectionDto)) As Boolean
        Dim appSetting As New AppSettings()
        Dim dbConnection As New OleDbConnection()
        Dim dbCommand As New OleDbCommand()
        Dim dbTransaction As OleDbTransaction
        Dim retVal As Boolean
        Dim sqlQuery As String = ""
        Dim OCode, CentralHospital As String
        Dim Resultsparam As Integer
        ' Captured once, so every inserted row and status update in this call carries the same
        ' timestamp, taken from the web server's clock.
        Dim CRTime As DateTime = DateTime.Now
        Dim objSettingsDal As New SettingsDAL
        ' The outer Try has no Catch, so a failure in Open or BeginTransaction reaches the caller
        ' as an exception instead of returning False.
        Try
            dbConnection.ConnectionString = appSetting.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' The serial procedure call, the inserts and the status updates share this
            ' transaction, so they commit or roll back together.
            dbTransaction = dbConnection.BeginTransaction()
            dbCommand.Transaction = dbTransaction
            Dim OutletCode As Integer
            Dim CentralOuCode, Slnocounter As Object
            Dim Discode, sampleno, OUcode As String
            Dim sampleno_generation As Object
            Dim Year As Integer
            Try

                ' Only the first distinct DisCode and OUCode are used for the whole list. An empty
                ' list throws here, which ends in a rollback and False.
                Discode = SamplcollectionArray.Select(Function(x) x.DisCode.ToString()).Distinct().ToArray()(0)
                OUcode = SamplcollectionArray.Select(Function(x) x.OUCode.ToString()).Distinct().ToArray()(0)
                sampleno = ""
                Dim DtNow As DateTime = DateTime.Now()
                Year = DtNow.Year
                sqlQuery = " SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "
                dbCommand.CommandText = sqlQuery

                ' ExecuteScalar returns the first column of the first row, so if HOSPITAL holds
                ' several rows, whichever comes back first is used.
                CentralOuCode = dbCommand.ExecuteScalar
                ' This value, read per OU code, is only passed through unchanged to the serial
                ' function and the update procedure.
                sqlQuery = "SELECT SAMPLENO_GENERATION FROM BILLCOUNTER WHERE OU_CODE='" + SqlText(OUcode) + "'"
                dbCommand.CommandText = sqlQuery

                sampleno_generation = dbCommand.ExecuteScalar
                Dim PdCodeMain = SamplcollectionArray.Select(Function(x) x.MainPdCode).Distinct()
                For Each PdCodeMainObj As String In PdCodeMain

                    ' Group codes are taken from the whole list, not from the current main code,
                    ' so most pairings can match no rows; the Count check below skips those.
                    Dim PdGrpCodes = SamplcollectionArray.Select(Function(x) x.PdGrpCode).Distinct()
                    sqlQuery = ""
                    Dim SampleCollectionDtoList As New List(Of SampleCollectionDto)
                    For Each PdGrpCode As String In PdGrpCodes
                        ' Rows with blank group codes never match, so they receive no sample
                        ' number and are not inserted.
                        SampleCollectionDtoList = SamplcollectionArray.Where(Function(x) x.PdGrpCode.Trim <> "" AndAlso x.PdGrpCode.Trim = PdGrpCode AndAlso x.MainPdCode = PdCodeMainObj).Select(Function(p) p).ToList
                        If SampleCollectionDtoList.Count = 0 Then Continue For
                        ' Selecting from DUAL calls the database function as a scalar query. Its
                        ' result becomes the shared serial for this main/group pair.
                        sqlQuery = "SELECT  GEN_SMCSLNO_NEW('" + SqlText(PdGrpCode.Trim) + "','" & SqlText(sampleno_generation) & "'," & Year & ",'" & SqlText(Discode) & "','" & SqlText(OUcode) & "','" & SqlText(CentralOuCode) & "') FROM DUAL"
                        dbCommand.CommandText = sqlQuery

                        Slnocounter = dbCommand.ExecuteScalar
                        sqlQuery = ""
                        ' The serial is handed to the procedure in an anonymous PL/SQL block
                        ' inside the same transaction, before the rows that use it are inserted.
                        ' The returned row count is not examined.
                        sqlQuery = "BEGIN PROC_GEN_SMCSLNO_UPDATE('" + SqlText(PdGrpCode.Trim) + "','" & SqlText(sampleno_generation) & "'," & Year & ",'" & SqlText(Slnocounter) & "','" & SqlText(Discode) & "','" & SqlText(OUcode) & "','" & SqlText(CentralOuCode) & "');END;"
                        dbCommand.CommandText = sqlQuery
                        Resultsparam = dbCommand.ExecuteNonQuery()
                        sqlQuery = ""

                        ''marking Pdgroup based sampleno
                        For Each SampleCollectionDtoobj In SampleCollectionDtoList
                            ' Each row of the group is inserted with the shared serial. Its bill
                            ' serial, bill count, main code and sub code become the keys that the
                            ' LPTESTSTATUS update and SaveTestDispatchMarking later match on.
                            Dim sampDto As SampleCollectionDto = SampleCollectionDtoobj
                            sqlQuery = ""
                            sqlQuery = "INSERT INTO LPSampleCollection "
                                sqlQuery &= " (SMC_SLNO, SMC_TSCPDCODE, SMC_MARKED,SMC_DATE, PR_SLNO, US_CODE, PD_CODE, PRN_ITEMSLNO,SMC_MHCODE,SMC_LABOUTLET) "
                                sqlQuery &= " VALUES ( "
                                ' Formatting with HH and the invariant culture matches the hh24
                                ' mask, so 2:05:09 PM is written as 14:05:09 and read back the
                                ' same way, whatever the server's culture is.
                                sqlQuery &= " '" & SqlText(Slnocounter) & "','" & SqlText(sampDto.SubPdCode) & "','" & SqlText(sampDto.Marked) & "', to_date('" & CRTime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                                sqlQuery &= " '" + SqlText(sampDto.BillSlno) + "','" + SqlText(sampDto.UserCode) + "','" + SqlText(sampDto.MainPdCode) + "','" + SqlText(sampDto.BillCnt) + "','" + SqlText(sampDto.MultiHospitalCode) + "','" + SqlText(sampDto.DestinationOutlet) + "' ) "
                            dbCommand.CommandText = sqlQuery

                            Dim intRecordCount As Integer = dbCommand.ExecuteNonQuery()
                            ' LPTESTSTATUS is stamped only when the insert reports exactly one
                            ' row. Otherwise that row gets no status update, but the loop goes on.
                            If intRecordCount = 1 Then
                                sqlQuery = ""
                                sqlQuery = "UPDATE LPTESTSTATUS SET  "
                                ' The status row gets the same serial and collection time as the
                                ' inserted sample row.
                                sqlQuery &= " SMC_SLNO ='" & SqlText(Slnocounter) & "',LTD_COLLDATE=to_date('" & CRTime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')  "
                                sqlQuery &= " WHERE  "
                                sqlQuery &= " PR_SLNO='" + SqlText(sampDto.BillSlno) + "' AND PRN_ITEMSLNO='" + SqlText(sampDto.BillCnt) + "'  "
                                sqlQuery &= " AND PD_CODE='" + SqlText(sampDto.MainPdCode) + "' AND TSC_PDCODESUB='" + SqlText(sampDto.SubPdCode) + "' "
                                dbCommand.CommandText = sqlQuery

                                ' A status update that matches no row does not raise an error and
                                ' does not stop the transaction.
                                Dim intRecordCount1 As Integer = dbCommand.ExecuteNonQuery()
                            End If
                        Next

                    Next
                    Dim table As New DataTable
                Next


                ' The commit happens only after every main/group pair has been processed, so a
                ' failure anywhere leaves nothing written.
                dbTransaction.Commit()
                dbConnection.Close()
                retVal = True
            Catch ex As Exception
                ' The rollback also undoes the serial procedure's changes, because that call ran
                ' inside this transaction.
                dbTransaction.Rollback()

                appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
                retVal = False
            End Try
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Returns collected samples whose request date falls in the range, filtered by the optional
    ''' search fields, or Nothing on error. IsDispatched "Y" selects dispatched rows, and any other
    ''' value, including the default "N", selects undispatched rows.
    ''' </summary>
    Public Function GetLabPendingDispatchDetails(ByVal FDate As DateTime, ByVal ToDate As DateTime, ByVal SelLbCode As String, ByVal MhCode As String, ByVal RhCode As String, Optional ByVal patientId As String = "", Optional PatientName As String = "", Optional SampleId As String = "", Optional MobileNo As String = "", Optional RefClinicId As String = "", Optional ByVal IsDispatched As String = "N") As DataTable
        Dim appSetting As New AppSettings()
        Dim objConn As New OleDbConnection()
        Dim objCmd As New OleDbCommand()
        Dim sqlQuery As String = ""
        Dim dt As New DataTable
        Dim Clinical_User As String
        Clinical_User = appSetting.GetClinicalUser()
        Try
            objConn.ConnectionString = appSetting.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn
            ' pr_slno is returned under two aliases, bmc_slno and bm_no, so callers can read it by
            ' either column name.
            sqlQuery = " Select  A.pr_slno bmc_slno,A.smc_slno,A.SMC_MARKED,A.SMC_DATE,C.SMC_DESC,A.PD_CODE,A.SMC_TSCPDCODE,PRN_ITEMSLNO,d.pdc_desc sub, "
            sqlQuery &= "     f.pt_no,f.ptc_ptname ptc_name,E.PRD_DATE BMD_DATE,f.ptn_yearage,f.ptn_monthage,f.ptn_dayage,f.ptc_sex,A.pr_slno bm_no,'R' BMC_CACR, "
            sqlQuery &= "     G.SAC_DESC Prefix,'OP' bmc_ipop,h.pgc_alias,b.PDC_BARCODECHAR,I.DOC_NAME,f.ptc_servno,b.SM_CODE,b.PDC_ALIAS MainAlias,A.SMC_MHCODE,b.pdc_desc, "
            sqlQuery &= "     f.PTC_MOBILE,f.PTC_REFCLINICPTNO REFCLINICID     "
            ' The joins are old-style comma joins. SampleType and salutation are outer joined with
            ' (+), so missing matches there keep the row, while a missing progroup or refdoctor
            ' match drops it.
            sqlQuery &= "      from LPSampleCollection A,Prodescription B,SampleType C ,prodescription d,patprocdreqmst e,patient f,salutation g,progroup h,refdoctor i "
            sqlQuery &= "     where A.pd_code=B.pd_code and b.SM_CODE=C.SM_CODE(+) and A.SMC_CANCEL is null "
            sqlQuery &= "     and A.SMC_TSCPDCODE=d.pd_code and a.pr_slno=e.pr_slno "
            sqlQuery &= "     and e.pt_no=f.pt_no and F.SA_CODE=g.sa_code(+) "
            sqlQuery &= "     and B.PG_CODE=h.pg_code and e.PRC_RFDOCODE=I.DO_CODE "
            ' The formatted date is followed by a fixed time and parsed with 'dd/MM/yyyy
            ' hh24:mi:ss', so the query expects a dd/MM/yyyy string. The range covers whole days:
            ' FDate equal to ToDate returns that day from 00:00:00 to 23:59:59.
            sqlQuery &= "       AND (e.prd_date) >= TO_DATE ('" & New ClassDbFunctions().GetDateString(FDate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sqlQuery &= "       AND (e.prd_date) <= TO_DATE ('" & New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            ' An empty or blank code adds no filter. A Nothing argument throws at Trim and the
            ' method returns Nothing.
            If (RhCode.Trim.Length > 0) Then
                sqlQuery &= "      and e.PRC_RHCODE  ='" & SqlText(RhCode.Trim) & "' "
            End If
            If (SelLbCode.Trim.Length > 0) Then
                sqlQuery &= "      and A.SMC_LABOUTLET  ='" & SqlText(SelLbCode.Trim) & "' "
            End If
            ' Matching is a case-insensitive substring search, since both sides are upper-cased.
            ' Apostrophes are doubled inline, but a % or _ in the input still acts as a LIKE
            ' wildcard.
            If patientId.Trim.Length <> 0 Then
                sqlQuery &= " AND  UPPER(f.Pt_No) LIKE '%" & patientId.ToUpper.Replace("'", "''") & "%'  "
            End If
            If PatientName.Trim.Length > 0 Then
                sqlQuery &= "  AND UPPER(f.PTC_PTNAME) LIKE '%" & PatientName.ToUpper.Replace("'", "''") & "%'"
            End If
            If MobileNo.Trim.Length > 0 Then
                sqlQuery &= "  AND UPPER(f.PTC_MOBILE) LIKE '%" & MobileNo.ToUpper.Replace("'", "''") & "%'"
            End If

            If SampleId.Trim.Length > 0 Then
                sqlQuery &= "  AND UPPER(A.smc_slno) LIKE '%" & SampleId.ToUpper.Replace("'", "''") & "%'"
            End If
            If RefClinicId.Trim.Length > 0 Then
                sqlQuery &= "  AND UPPER(f.PTC_REFCLINICPTNO) LIKE '%" & RefClinicId.ToUpper.Replace("'", "''") & "%'"
            End If
            ' NVL here makes only an explicit 'Y' qualify. The else branch requires the column to
            ' be null, so a value other than null or 'Y' shows in neither list.
            If (IsDispatched = "Y") Then
                sqlQuery &= " and NVL(A.SMC_DISPATCHED,'N')  = 'Y'  "

            Else
                sqlQuery &= " and A.SMC_DISPATCHED  is null  "

            End If
            ' Accepted rows are excluded in both modes. SaveTestDispatchMarking clears
            ' SMC_ACCEPTED, so the rows it marks appear under IsDispatched "Y".
            sqlQuery &= "     and A.SMC_ACCEPTED is null "
            ' Sorting by sample serial, then item, keeps the rows of one sample together.
            sqlQuery &= "     order by smc_slno,prn_itemslno "

            objCmd.CommandText = sqlQuery

            ' DataTable.Load takes its columns from the reader's schema, so callers see the
            ' aliases used in the SELECT.
            Using objReader As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objReader)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads delivered test results for bills in the date range where the session's lab is the
    ''' sending lab and another lab is the performing lab. Returns Nothing on error, including when
    ''' the session has no LbCode value.
    ''' </summary>
    Public Function GetLabDeliverdTestDetails(ByVal FDate As DateTime, ByVal ToDate As DateTime, ByVal SelLbCode As String, ByVal MhCode As String) As DataTable
        Dim appSetting As New AppSettings()
        Dim objConn As New OleDbConnection()
        Dim objCmd As New OleDbCommand()
        Dim sqlQuery As String = ""
        Dim dt As New DataTable
        Dim Clinical_User As String
        Clinical_User = appSetting.GetClinicalUser()
        Try
            objConn.ConnectionString = appSetting.GetConnectionString()
            objConn.Open()
            objCmd.Connection = objConn
            ' ROWNUM is applied outside the ordered subquery, so numbering follows the sort: row 1
            ' has the latest BMD_DATE.
            sqlQuery = "   SELECT ROWNUM, X.* FROM (SELECT "
            sqlQuery &= "         BILLMAST.BM_NO, "
            sqlQuery &= "         TESTRESULT.PT_NO, "
            sqlQuery &= "       TRIM (initcap(SALUTATION.SAC_ALIAS ||' . '|| BILLMAST.PTC_NAME)) PTC_NAME, "
            sqlQuery &= "         TESTRESULT.SMC_SLNO, "
            sqlQuery &= "         prodescription.PDC_DESC, "
            sqlQuery &= "         INITCAP (outlet.OUC_DESC) TestOut, "
            sqlQuery &= "         LABOUTLET, "
            sqlQuery &= "         billmast.BMD_DATE, "
            sqlQuery &= "         TESTRESULT.BMC_SLNO, "
            sqlQuery &= "         NVL (testresult.TSC_SMPACCEPTED, 'N') TSC_SMPACCEPTED, "
            ' Uses a 12-hour clock with an AM/PM marker, as display text rather than a date value.
            sqlQuery &= "         TO_CHAR (testresult.TSD_SMPDELIVEREDDT, 'dd/MM/yyyy hh:mi:ss AM') "
            sqlQuery &= "            TSD_SMPDELIVEREDDT, "
            ' This scalar subquery yields null when no user matches. If more than one user
            ' matches, Oracle raises an error and the method returns Nothing.
            sqlQuery &= "         (SELECT USERS.USC_NAME "
            sqlQuery &= "            FROM users "
            sqlQuery &= "           WHERE USERS.US_CODE = testresult.TSC_DELIVEREDUSCODE) "
            sqlQuery &= "       USC_NAME, "
            sqlQuery &= "       TESTRESULT.PD_CODE, "
            sqlQuery &= "       TESTRESULT.TSC_PDCODESUB, "
            sqlQuery &= "       TESTRESULT.BMC_CNT, "
            sqlQuery &= "       SAMPLECOLLECTION.SMC_DATE,testresult.TSC_REJREASON "
            sqlQuery &= "  FROM BILLMAST, "
            sqlQuery &= "       TESTRESULT, "
            sqlQuery &= "       prodescription, "
            sqlQuery &= "       outlet, "
            sqlQuery &= "       samplecollection, "
            sqlQuery &= "       SALUTATION "
            sqlQuery &= " WHERE     BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO "
            sqlQuery &= "       AND BILLMAST.SA_CODE = SALUTATION.SA_CODE "
            sqlQuery &= "    AND SAMPLECOLLECTION.SMC_SLNO = TESTRESULT.SMC_SLNO "
            ' samplecollection is matched on serial, bill, count, sub code and main code, so a
            ' result with no collection row is excluded.
            sqlQuery &= "         and SAMPLECOLLECTION.BMC_SLNO=TESTRESULT.BMC_SLNO "
            sqlQuery &= "         and SAMPLECOLLECTION.BMC_CNT=TESTRESULT.BMC_CNT "
            sqlQuery &= "      and SAMPLECOLLECTION.SMC_TSCPDCODE=TESTRESULT.TSC_PDCODESUB "
            sqlQuery &= "      and SAMPLECOLLECTION.PD_CODE=TESTRESULT.PD_CODE "
            sqlQuery &= "       AND TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE "
            sqlQuery &= "       AND TESTRESULT.LABOUTLET = OUTLET.OU_CODE "
            sqlQuery &= "         AND NVL (TESTRESULT.TSC_SMPDELIVERED, 'N') = 'Y' "
            ' The session's own lab is excluded as the performing lab. Passing SelLbCode equal to
            ' the session lab therefore returns no rows.
            sqlQuery &= "      and TESTRESULT.LABOUTLET  not in('" & SqlText(HttpContext.Current.Session("LbCode")) & "') "
            If (SelLbCode.Trim.Length > 0) Then
                sqlQuery &= "      and TESTRESULT.LABOUTLET  ='" & SqlText(SelLbCode.Trim) & "' "
            End If
            ' trunc drops the time part, so both bounds compare whole days and are inclusive.
            sqlQuery &= "       AND trunc(BILLMAST.BMD_DATE) >= TO_DATE ('" & New ClassDbFunctions().GetDateString(FDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            sqlQuery &= "       AND trunc(BILLMAST.BMD_DATE) <= TO_DATE ('" & New ClassDbFunctions().GetDateString(ToDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy')  "
            ' Only results sent from the session's lab are included, which together with the
            ' exclusion above gives results sent from this lab to other labs.
            sqlQuery &= "       and TESTRESULT.TSC_FRLABOUTLET='" & SqlText(HttpContext.Current.Session("LbCode")) & "'"
            sqlQuery &= "    order by BMD_DATE desc) X"
            objCmd.CommandText = sqlQuery

            Using objReader As OleDbDataReader = objCmd.ExecuteReader()
                dt.Load(objReader)
            End Using
            objConn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets the dispatch flag, user and time on matching LpSampleCollection rows, one UPDATE per
    ''' item, all in one transaction. An empty list commits nothing and returns True. An item that
    ''' matches no row is a silent no-op.
    ''' </summary>
    Public Function SaveTestDispatchMarking(ByVal DtoList As List(Of TestDeliveryMark)) As Boolean
        Dim appSetting As New AppSettings()
        Dim classDb As New ClassDbFunctions()
        Dim dbConnection As New OleDbConnection()
        Dim dbCommand As New OleDbCommand()
        Dim dbTransaction As OleDbTransaction = Nothing
        Dim retVal As Boolean
        Dim sqlQuery As String = ""
        Dim OCode, CentralHospital As String


        Try
            dbConnection.ConnectionString = appSetting.GetConnectionString()
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            dbTransaction = dbConnection.BeginTransaction()
            dbCommand.Transaction = dbTransaction
            Try
                For Each obj As TestDeliveryMark In DtoList
                    Dim objDto As TestDeliveryMark = obj
                    ' sysdate is the database server's time, unlike GenerateMutliSampleNumber,
                    ' which stamps times from the web server's clock. The user code comes from
                    ' session key "LPUserCode".
                    sqlQuery = "update LpSampleCollection set SMN_DISPATCHUSER='" & SqlText(HttpContext.Current.Session("LPUserCode")) & "',SMC_DISPATCHED='Y',SMD_DISPATCHDATE=sysdate,"
                    ' Clearing SMC_ACCEPTED keeps the row visible to GetLabPendingDispatchDetails,
                    ' which excludes accepted rows. BMC_SLNO and bmc_cnt match the PR_SLNO and
                    ' PRN_ITEMSLNO columns written at collection.
                    sqlQuery &= " SMC_ACCEPTED=null where pr_slno='" & SqlText(objDto.BMC_SLNO.Trim) & "' AND  SMC_TSCPDCODE='" & SqlText(objDto.TSC_PDCODESUB.Trim) & "' "
                    sqlQuery &= " and PRN_ITEMSLNO='" & SqlText(objDto.bmc_cnt) & "' and pd_code='" & SqlText(objDto.pd_code) & "'"
                    dbCommand.CommandText = sqlQuery
                    dbCommand.ExecuteNonQuery()

                Next
                ' The commit runs only after every item's update has succeeded; any exception
                ' rolls back all of them.
                dbTransaction.Commit()
                dbConnection.Close()
                retVal = True
            Catch ex As Exception
                dbTransaction.Rollback()

                appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
                retVal = False
            End Try
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Converts any value, including Nothing and the Object results of ExecuteScalar, to text and
    ''' doubles each apostrophe, so O'Brien becomes O''Brien and stays inside a single-quoted SQL
    ''' literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

End Class
