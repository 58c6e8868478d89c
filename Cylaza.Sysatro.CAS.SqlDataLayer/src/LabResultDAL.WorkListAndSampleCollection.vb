' Reads and updates laboratory test data in an Oracle database through OleDb: work-list print
' rows, a filtered result-status list, a sample-type lookup, inpatient sample-collection flags and
' a per-hospital look-back day count. Each method opens its own connection from the AppSettings
' connection string and builds its SQL by string concatenation, doubling single quotes in most
' values it embeds. The read methods load rows into a DataTable. On an exception, each method logs
' the method name, the message and the current HTTP request's raw URL through SaveTextToFile, then
' returns Nothing, False or 0 instead of rethrowing.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns one row per test result in the chosen work-list batches for one lab outlet,
    ''' optionally narrowed to a set of sub-procedure codes. BatchesSelected and Tests are
    ''' comma-separated lists that are turned into SQL IN lists. Returns Nothing after logging if
    ''' the query fails, so callers must tell that apart from an empty table.
    ''' </summary>
    Public Function GetWorkListPrintingMatter(ByVal MHcode As String, ByVal OutletCode As String, ByVal BatchesSelected As String, ByVal Tests As String) As DataTable
        Dim ac As New AppSettings
        Dim dt As New DataTable
        Using oConn As New OleDb.OleDbConnection, ocmd As New OleDb.OleDbCommand
            Dim sSql As String = "" : Dim sWhereSql As String = ""
            Try
                oConn.ConnectionString = ac.GetConnectionString
                oConn.Open()

                sClinicalUser = ac.GetClinicalUser

                ocmd.Connection = oConn

                If Len(BatchesSelected) > 0 Then
                    ' Turns the comma list into quoted IN-list items. For example, "B1,B2" becomes
                    ' "'B1','B2'". Trim runs after the replacements, so spaces after commas stay
                    ' inside the quotes: "B1, B2" gives "'B1',' B2'".
                    BatchesSelected = "'" & BatchesSelected.Replace("'", "''").Replace(",", "','").Trim() & "'"
                End If

                sSql = "Select smc_slno, "
                sSql += "b.bm_no, "
                sSql += "b.bmd_date, "
                sSql += "a.pt_no, "
                ' Prefixes the patient name with the salutation alias and a dot. When no
                ' salutation row matches, the subquery yields NULL, which Oracle treats as empty
                ' in ||, so only the bare name is returned.
                sSql += "(SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION,PATIENT  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE and PATIENT.PT_NO=a.pt_no)||b.ptc_name ptc_name, "
                sSql += "b.ptc_sex, "
                sSql += "b.ptn_yearage, "
                sSql += "a.ip_no, "
                sSql += "c.pdc_desc, "
                sSql += "tsc_pdcodesub, "
                sSql += "a.bmc_slno, "
                sSql += "a.bmc_cnt, "
                sSql += "a.pd_code, "
                sSql += "a.tsc_worklistno, "
                sSql += "a.wg_code, "
                ' These three flag columns are fixed 'N' literals in every row, not values read
                ' from any table.
                sSql += "'N' sflag, "
                sSql += "'N' processed, "
                sSql += "'N' printed, "
                ' Urgency 'H' overrides patient type and yields 'E'. Otherwise the patient type is
                ' used, defaulting to 'NO'. For example, a null urgency with type 'VI' gives
                ' priority 'VI'.
                sSql += "decode (nvl(a.TSC_URGENT,'L'),'H','E',nvl(a.TTC_PTTYPE,'NO')) priority, "
                sSql += "b.mh_code, "
                sSql += "e.MHC_ALIAS, "
                ' Sort key: urgent 'H' gives 0, an ordinary 'NO' patient gives 3, and any other
                ' patient type gives 1. A 'VI' patient therefore gets 1, ahead of ordinary
                ' patients.
                sSql += "decode (nvl(a.TSC_URGENT,'L'),'H',0,decode(nvl(a.TTC_PTTYPE,'NO'),'NO',3,1)) seq, "
                ' Display form of the patient type: 'VI' becomes 'V I P' and 'VV' becomes 'V V I
                ' P'. Every other value, including null, becomes 'NO'.
                sSql += "Decode(nvl(TTC_PTTYPE,'NO'),'VI','V I P','VV','V V I P','NO') TTC_PTTYPE, "
                sSql += "tsc_wlcslno, "
                sSql += "TSC_DRREMARKS, "
                sSql += "a.bmd_coll, "
                sSql += "d.bmn_netamt, "
                sSql += "d.bmc_cacr ,BED.BDC_NO Bed, INITCAP(NURSTATION.NSC_DESC) Ward, "
                sSql += " NVL(B.BMC_ER , 'N') emergency "

                ' Uses comma joins. The ipadmiss, bed and NURSTATION tables are outer-joined with
                ' Oracle's (+) marker, so rows with no admission still appear, with null Bed and
                ' Ward.
                sSql += " From testresult a, "
                sSql += "billmast b, "
                sSql += "prodescription c, "
                sSql += "multihospital e, "
                sSql += "billdetl d ,ipadmiss i,bed,NURSTATION "

                sSql += "Where a.LABOUTLET='" & Replace(OutletCode, "'", "''") & "' And  "
                sSql += "a.tsc_wlcslno in (" & BatchesSelected & ") And  "


                sSql += "a.bmc_slno=b.bmc_slno And  "
                sSql += "d.bmc_slno = b.bmc_slno And "
                sSql += "a.tsc_pdcodesub = c.pd_code And  "

                ' Tests is trimmed before its quotes are doubled and commas expanded, so "T1,T2"
                ' becomes the IN list ('T1','T2').
                If Len(Tests) > 0 Then
                    Tests = Tests.Trim().Replace("'", "''").Replace(",", "','")
                    sSql += "a.tsc_pdcodesub in ('" & Tests & "') And  "
                End If
                sSql += "b.mh_code = e.mh_code and "
                sSql += "b.bmc_slno=d.bmc_slno and  "
                sSql += "a.bmc_cnt=d.bmc_cnt "
                ' These fragments have no trailing space and rely on the closing parenthesis to
                ' separate them from the following "and". An edited fragment that ends in a word
                ' needs an explicit space.
                sSql += "and a.ip_no=i.ip_no(+)"
                sSql += "and i.bd_code=bed.bd_code(+)"
                sSql += "AND NURSTATION.NS_CODE(+)=BED.NS_CODE "
                sSql += " order by tsc_wlcslno "

                ocmd.CommandText = sSql
                ' Load reads every row into the table. The Using block closes the reader before
                ' the connection is closed.
                Using rdr As OleDb.OleDbDataReader = ocmd.ExecuteReader
                    dt.Load(rdr)
                End Using
                oConn.Close()
                Return dt
            Catch ex As Exception
                ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return Nothing
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Lists test results that have a work-list number, each with a derived status string. Every
    ''' filter argument adds a condition only when it is non-empty. ListBase "W" limits rows by
    ''' work-list generation date, "B" limits them by bill date, and any other value applies no date
    ''' range.
    ''' </summary>
    Public Function GetLabResultStatusList(ByVal MHcode As String, ByVal OutletCode As String, ByVal frmDT As Date, ByVal toDT As Date, ByVal workGroup As String, ByVal IPOPtype As String, ByVal ResultType As String, ByVal ListBase As String, ByVal ProcedureGroupStr As String, ByVal PatientType As String, ByVal srchWorklistNo As String, ByVal srchSampleNo As String, ByVal srchpatientName As String, ByVal srchTest As String, ByVal srchBillNo As String, ByVal srchIPNo As String, Optional ByVal srchPtNo As String = "") As DataTable
        Dim ac As New AppSettings
        Dim dt As New DataTable
        Using oConn As New OleDb.OleDbConnection, ocmd As New OleDb.OleDbCommand
            Dim sSql As String = "" : Dim sWhereSql As String = ""
            Try
                oConn.ConnectionString = ac.GetConnectionString
                oConn.Open()

                sClinicalUser = ac.GetClinicalUser

                ocmd.Connection = oConn


                sSql = "Select a.wg_code, "
                sSql += "smc_slno, "
                sSql += "b.bm_no, "
                sSql += "b.bmd_date, "
                sSql += "a.pt_no, "
                sSql += "(SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION,PATIENT  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE and PATIENT.PT_NO=a.pt_no)||b.ptc_name ptc_name, "
                sSql += "b.ptc_sex, "
                sSql += "b.ptn_yearage, "
                sSql += "a.ip_no, "
                sSql += "c.pdc_desc, "
                sSql += "tsc_pdcodesub, "
                sSql += "a.bmc_slno, "
                sSql += "a.bmc_cnt, "
                sSql += "a.pd_code, "
                sSql += "a.tsc_worklistno, "
                sSql += "nvl(a.TSC_ENTERED,'N') TSC_ENTERED, "
                sSql += "a.TSD_ENTDATE, "
                sSql += "a.TSC_PREPUSCODE, "
                sSql += "nvl(a.TSC_CHECKED,'N') TSC_CHECKED, "
                sSql += "a.TSC_CHECKED, "
                sSql += "a.TSC_CHEKUSCODE, "
                sSql += "a.TSC_PRINTED, "
                sSql += "decode (nvl(a.TSC_URGENT,'L'),'H','E',nvl(a.TTC_PTTYPE,'NO')) priority, "
                sSql += "b.mh_code,BED.BDC_NO Bed, INITCAP(NURSTATION.NSC_DESC) Ward,  "
                sSql += "d.MHC_ALIAS, "
                sSql += "a.BMD_COLL, upper(b.BMC_IPOP) BMC_IPOP, "
                ' Result text: when TSC_NORMTYPE is 'N' or null, the numeric tsn_result is cast to
                ' text; otherwise the text tsc_result is used. A space and the result symbol are
                ' then appended, so 5.4 with symbol 'H' gives "5.4 H".
                sSql += "Decode(NVL(a.TSC_NORMTYPE,'N'),'N',Cast(a.tsn_result as varchar2(15)),a.tsc_result) || ' ' || NVL(a.tsc_resultsymbol,'') result, "
                ' Status derived case-insensitively: not entered and not checked gives
                ' Result_Pending, entered but not checked gives Verification_Pending, and both
                ' gives Verified. Any other combination, such as checked without entered, falls
                ' through to NULL.
                sSql += "case when upper(nvl(a.TSC_ENTERED,'N'))='N' and upper(nvl(a.TSC_CHECKED,'N'))='N' then 'Result_Pending' "
                sSql += "else "
                sSql += "case when upper(nvl(a.TSC_ENTERED,'N'))='Y' and upper(nvl(a.TSC_CHECKED,'N'))<>'Y' then 'Verification_Pending' "
                sSql += "else "
                sSql += "case when upper(nvl(a.TSC_ENTERED,'N'))='Y' and upper(nvl(a.TSC_CHECKED,'N'))='Y' then 'Verified' "
                sSql += "end end  end StatusResult "

                sSql += "From testresult a, "
                sSql += "billmast b, "
                sSql += "prodescription c, "
                sSql += "multihospital d ,ipadmiss i,bed,NURSTATION "
                ' The work-list generation table is joined only for ListBase "W", because only
                ' that mode filters on its date.
                If ListBase = "W" Then
                    sSql += ", worklistgeneration e "
                End If
                ' Each condition added below ends with "and". The fixed join conditions appended
                ' last close the WHERE clause, so any filter inserted here must also end with
                ' "and".
                sSql += "Where tsc_worklistno is not null And  "
                sSql += " a.ip_no=i.ip_no(+) and "
                sSql += " i.bd_code=bed.bd_code(+) and "
                sSql += " NURSTATION.NS_CODE(+)=BED.NS_CODE AND "
                If Len(workGroup) > 0 Then
                    sSql += "a.wg_code = '" & workGroup.Replace("'", "''") & "' and  "
                End If
                If Len(OutletCode) > 0 Then
                    sSql += "a.LABOUTLET = '" & OutletCode.Replace("'", "''") & "' and  "
                End If

                If ListBase = "W" Then
                    sSql += "a.TSC_MHCODE = e.WLC_MHCODE And  "
                    sSql += "a.TSC_WLCSLNO=e.WLC_SLNO And "
                    ' Covers whole days, from 00:00:00 on frmDT to 23:59:59 on toDT. The invariant
                    ' culture keeps the dd/MM/yyyy text matching the TO_DATE mask whatever the
                    ' server's regional settings are.
                    sSql += "(e.wld_date >= TO_DATE ('" & frmDT.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00 ',  'dd/MM/yyyy hh24:mi:ss') And  "
                    sSql += "e.wld_date <= TO_DATE ('" & toDT.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59 ',  'dd/MM/yyyy hh24:mi:ss')) And   "

                ElseIf ListBase = "B" Then
                    sSql += "(b.bmd_date >= TO_DATE ('" & frmDT.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00 ',  'dd/MM/yyyy hh24:mi:ss') And  "
                    sSql += "b.bmd_date <= TO_DATE ('" & toDT.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59 ',  'dd/MM/yyyy hh24:mi:ss')) And   "
                End If
                ' Matched case-insensitively after trimming: "ip" maps to 'I' and "op" maps to
                ' 'O'. "all" and any unrecognised value add no condition.
                If Len(IPOPtype) > 0 Then
                    If IPOPtype.Trim().ToLower() <> "all" Then
                        If IPOPtype.Trim().ToLower() = "ip" Then
                            sSql += "b.BMC_IPOP='I' and  "
                        ElseIf IPOPtype.Trim().ToLower() = "op" Then
                            sSql += "b.BMC_IPOP='O' and  "
                        End If
                    End If
                End If
                ' "rp", "vp" and "vd" repeat the same ENTERED/CHECKED tests that produce
                ' Result_Pending, Verification_Pending and Verified in StatusResult.
                If Len(ResultType) > 0 Then
                    If ResultType.Trim().ToLower() <> "all" Then
                        If ResultType.Trim().ToLower() = "rp" Then
                            sSql += "(upper(nvl(a.TSC_ENTERED,'N'))='N' and  upper(nvl(a.TSC_CHECKED,'N'))='N') and "
                        ElseIf ResultType.Trim().ToLower() = "vp" Then
                            sSql += "(upper(nvl(a.TSC_ENTERED,'N'))='Y' and  upper(nvl(a.TSC_CHECKED,'N'))<>'Y') and "
                        ElseIf ResultType.Trim().ToLower() = "vd" Then
                            sSql += "(upper(nvl(a.TSC_ENTERED,'N'))='Y' and  upper(nvl(a.TSC_CHECKED,'N'))='Y') and "
                        End If
                    End If
                End If
                If Len(ProcedureGroupStr) > 0 Then
                    ' Quotes are removed here rather than doubled, and trailing commas are dropped
                    ' before quoting. For example, "G1,G2," becomes "'G1','G2'".
                    ProcedureGroupStr = "'" & ProcedureGroupStr.Replace("'", "").TrimEnd(",").Replace(",", "','") & "'"
                    sSql += "a.pg_code in(" & ProcedureGroupStr & ") and "
                End If
                If Len(PatientType) > 0 Then
                    ' A null patient code is compared as '0', so passing "0" also matches bills
                    ' with no patient code.
                    sSql += "NVL(b.bmc_ptcode,'0') = '" & PatientType.Replace("'", "''") & "' and "
                End If
                ' The search boxes do case-insensitive substring matches, because both the column
                ' and the search text are upper-cased.
                If Len(srchWorklistNo) > 0 Then
                    sSql += "upper(a.tsc_worklistno) like '%" & srchWorklistNo.ToUpper.Replace("'", "''") & "%' and "
                End If
                If Len(srchSampleNo) > 0 Then
                    sSql += "upper(smc_slno) like '%" & srchSampleNo.ToUpper.Replace("'", "''") & "%' and "
                End If
                If Len(srchpatientName) > 0 Then
                    sSql += "upper(b.ptc_name) like '%" & srchpatientName.ToUpper.Replace("'", "''") & "%' and "
                End If
                If Len(srchTest) > 0 Then
                    sSql += "upper(c.pdc_desc) like '%" & srchTest.ToUpper.Replace("'", "''") & "%' and "
                End If
                If Len(srchBillNo) > 0 Then
                    sSql += "upper(b.bm_no) like '%" & srchBillNo.ToUpper.Replace("'", "''") & "%' and "
                End If
                If Len(srchIPNo) > 0 Then
                    sSql += "upper(a.ip_no) like '%" & srchIPNo.ToUpper.Replace("'", "''") & "%' and "
                End If
                If Len(srchPtNo) > 0 Then
                    sSql += "upper(a.pt_no) like '%" & srchPtNo.ToUpper.Replace("'", "''") & "%' and "
                End If
                sSql += "a.bmc_slno=b.bmc_slno And  "
                sSql += "a.tsc_pdcodesub = c.pd_code And  "
                ' Newest bills come first; within a bill date, rows are ordered by work-list
                ' number, then by collection time.
                sSql += "b.mh_code = d.mh_code order by b.bmd_date desc , a.tsc_worklistno ASC,  a.BMD_COLL ASC "

                ocmd.CommandText = sSql
                Using rdr As OleDb.OleDbDataReader = ocmd.ExecuteReader
                    dt.Load(rdr)
                End Using
                oConn.Close()
                Return dt
            Catch ex As Exception
                ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return Nothing
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Returns up to 50 active sample types whose code, alias or description contains sWord. The
    ''' LIKE comparison uses the raw text without upper-casing, so case must match the stored data.
    ''' </summary>
    Public Function GetSampleTypes(Optional sWord As String = "", Optional MhCode As String = "") As DataTable
        Dim ac As New AppSettings
        Dim dt As New DataTable
        Using oConn As New OleDb.OleDbConnection, ocmd As New OleDb.OleDbCommand
            Dim sSql As String = "" : Dim sWhereSql As String = ""
            Try
                oConn.ConnectionString = ac.GetConnectionString
                oConn.Open()

                sClinicalUser = ac.GetClinicalUser()

                ocmd.Connection = oConn

                Dim sSafeWord As String = Replace(sWord, "'", "''")
                sSql = "   SELECT SM_CODE, SMC_DESC, SMC_ALIAS "
                sSql += "    FROM SAMPLETYPE "
                sSql += "   WHERE     SMC_STATUS = 'Y' "
                sSql += "         AND (SM_CODE LIKE '%" & sSafeWord & "%' OR SMC_ALIAS LIKE '%" & sSafeWord & "%' OR SMC_DESC LIKE '%" & sSafeWord & "%') "
                sSql += "ORDER BY SMC_ALIAS ASC "
                ' The ORDER BY sits inside the subquery so that ROWNUM keeps the first 50 rows by
                ' alias. Applying ROWNUM at the same level as ORDER BY would cut the rows before
                ' sorting them.
                sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"

                ocmd.CommandText = sSql
                Using rdr As OleDb.OleDbDataReader = ocmd.ExecuteReader
                    dt.Load(rdr)
                End Using
                oConn.Close()
                Return dt
            Catch ex As Exception
                ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return Nothing
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Marks procedure-request lines as sample-collected, one UPDATE per item, all inside one
    ''' transaction. Returns True after commit, or False after a rollback and a log entry. An empty
    ''' list commits nothing and returns True.
    ''' </summary>
    Public Function SaveIPSampleCollection(IPsampleCollectionList As List(Of LabResultDto))
        Dim ac As New AppSettings
        Dim ocmd As New OleDb.OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim oTrans As OleDb.OleDbTransaction
        Dim sSql As String = ""

        ' Opening the connection and starting the transaction happen before the Try, so a failure
        ' here reaches the caller as an exception rather than False.
        oConn.ConnectionString = ac.GetConnectionString
        oConn.Open()
        ocmd.Connection = oConn

        oTrans = oConn.BeginTransaction
        ' The command must carry the transaction, because OleDb rejects commands on a connection
        ' whose open transaction they are not part of.
        ocmd.Transaction = oTrans

        Try

            For Each preset As LabResultDto In IPsampleCollectionList
                With preset
                    sSql = " UPDATE PATPROCDREQDET "
                    sSql &= "   SET PAC_SMPCOLLECTED = '" & Replace(.SampleCollected, "'", "''") & "', "
                    ' SYSDATE stamps the database server's clock, not the web server's.
                    sSql &= "       PAD_SMPCOLLECTDT = SYSDATE, "
                    sSql &= "       PAC_SMPCOLLECTUSER = '" & Replace(.UserCode, "'", "''") & "' " _
                               & " WHERE PR_SLNO = '" & Replace(.RequestNo, "'", "''") & "' AND PD_CODE = '" & Replace(.ProcedureCode, "'", "''") & "' "


                    ocmd.CommandText = sSql

                    ' An UPDATE that matches no row is not treated as an error; the loop continues
                    ' and the batch still commits.
                    Dim iCnt As Integer = ocmd.ExecuteNonQuery()

                End With
            Next
            oTrans.Commit()
            oConn.Close()


            Return True
        Catch ex As Exception
            ' Rolls back every update in the batch, so a failure on any item leaves none of the
            ' items saved.
            oTrans.Rollback()

            ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' The Finally block disposes the command and connection on both the success and
            ' failure paths, because they are not in Using blocks.
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the hospital's lab query look-back day count; a null column value becomes 7 through
    ''' NVL. When no hospital row matches, ExecuteScalar returns Nothing and CInt turns it into 0,
    ''' the same value returned after an error.
    ''' </summary>
    Public Function GetLabBackdaysParameter(Optional MhCode As String = "") As Integer
        Dim ac As New AppSettings
        Dim dt As New DataTable
        Using oConn As New OleDb.OleDbConnection, ocmd As New OleDb.OleDbCommand
            Dim sSql As String = "" : Dim sWhereSql As String = ""
            Try
                oConn.ConnectionString = ac.GetConnectionString
                oConn.Open()

                sClinicalUser = ac.GetClinicalUser()

                ocmd.Connection = oConn

                sSql = " SELECT NVL (MHC_LABQUERYBACKDAYS, 7) MHC_LABQUERYBACKDAYS "
                sSql += "  FROM MULTIHOSPITAL "
                sSql += " WHERE MH_CODE = '" & Replace(MhCode, "'", "''") & "' "

                ocmd.CommandText = sSql
                Dim iCount As Object = ocmd.ExecuteScalar()
                oConn.Close()
                Return CInt(iCount)

            Catch ex As Exception
                ac.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return 0
            End Try
        End Using
    End Function

End Class
