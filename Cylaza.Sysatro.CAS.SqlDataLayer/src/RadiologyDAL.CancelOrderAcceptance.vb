' Reads and updates radiology order data in an Oracle database through OLE DB, building each SQL
' statement as one concatenated string in which embedded values have their single quotes doubled.
' The two query methods open a connection, load a reader into a DataTable and return it. When
' anything throws, they log through AppSettings.SaveTextToFile and return Nothing. The two save
' methods run every statement on one command bound to one transaction, commit after the last item,
' roll back on the first failure, and report the outcome as a Boolean boxed in an Object.
' SaveCancelOrderAcceptance reads the acceptance and film details before clearing them, so those
' values can still be written to its APPLOG row.
Imports System.Collections.Generic
Imports System.Data.OracleClient


Imports System.Text.RegularExpressions
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext

Partial Public Class RadiologyDAL
    ''' <summary>
    ''' Returns billing detail rows whose radiology acceptance flag is 'Y' and whose bill is not
    ''' cancelled, each paired with its scan result when one exists. mode "D" bounds the rows by
    ''' bill date; any other mode, including the default "", ignores FrmDate and ToDate completely.
    ''' _Filter is trimmed and appended verbatim after the fixed conditions and before ORDER BY, so
    ''' it must be a complete condition that starts with its own connector, such as "AND ...".
    ''' </summary>
    Public Function GetResultEntryDetailsforBarcode(ByVal Ou_Code As String, ByVal FrmDate As Date, ByVal ToDate As Date, Optional ByVal _Filter As String = "", Optional ByVal mode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim dbOleCmd As OleDbCommand
        Dim dbOleCon As New OleDbConnection
        dbOleCmd = New OleDbCommand
        Dim dt As New DataTable
        Dim query As String = ""
        Try
            ' Connection string and logging both come from the same AppSettings instance, which is
            ' released in Finally.
            dbOleCon.ConnectionString = objAppSettings.GetConnectionString
            dbOleCon.Open()
            dbOleCmd.Connection = dbOleCon
            query += "SELECT scanresult.scan_no, "
            query += "  NVL (scanresult.scan_entered, 'N') enterd, "
            query += "  billmast.bmc_slno, "
            query += "  billdetl.pd_code, "
            query += "  billdetl.bmc_cnt, "
            query += "  billmast.BM_NO, "
            query += "  billmast.BMD_DATE, billmast.BMC_SLNO,"
            query += "  billdetl.bdd_radaccepteddt, "
            query += "  NVL (BMC_PRIORITY, 'N') TSC_URGENT, "
            query += "  billmast.PT_NO, "
            query += "  billmast.PTC_NAME, "
            ' Constant column, so every row reports a copy count of 1.
            query += "         1 NOCOPY, "
            query += "  NVL( "
            ' The outer NVL covers a missing patient row and the inner NVL covers a null type, so
            ' both cases give 'N'.
            query += "  (SELECT NVL (patient.PTC_PTTYPE, 'N') PTC_PTTYPE "
            query += "  FROM patient "
            query += "  WHERE patient.pt_no= billmast.PT_NO "
            query += "  ),'N') PTC_PTTYPE, "
            query += "  prodescription.pdc_desc, "
            query += "  NVL (BMC_MLC, 'N') BMC_MLC, "
            query += "  INS_SLNO, "
            query += "  billdetl.bdc_radorderno, "
            ' Scalar subquery; it yields null when no doctor matches SRC_RADDOCODE or when there
            ' is no scan result at all.
            query += "  (SELECT DOC_NAME FROM doctor WHERE do_code=scanresult.SRC_RADDOCODE "
            query += "  ) RadDoctor, "
            query += "  NVL (SCANRESULT.SCAN_ENTERED, 'N') SCAN_ENTERED, "
            query += "  UPPER(BILLDETL.BDC_PRODESC) PRODESC, "
            query += "  BILLDETL.BDC_INSTRUCTIONS TECHINSTNS, "
            query += "  billmast.BMC_REMARKS BillingRemark "
            query += "FROM billmast, "
            query += "  billdetl, "
            query += "  prodescription, "
            query += "  scanresult "
            query += "WHERE prodescription.PD_CODE  = billdetl.PD_CODE "
            query += "AND billdetl.BMC_SLNO         = billmast.BMC_SLNO "
            ' The (+) marks make scanresult an outer join, so accepted billing lines without a
            ' scan still appear, with scan columns null and enterd/SCAN_ENTERED shown as 'N'.
            query += "AND scanresult.bmc_slno(+)    = billdetl.bmc_slno "
            query += "AND scanresult.pd_code(+)     = billdetl.pd_code "
            query += "AND scanresult.bmc_cnt(+)     = billdetl.bmc_cnt "
            ' This condition has no (+), so it is applied after the join: lines with no scan
            ' result pass because the column is null, while scan rows with a TSC_PDCODESUB value
            ' are dropped.
            query += "AND scanresult.TSC_PDCODESUB IS NULL "
            ' PKC_STATUS is unqualified, so Oracle resolves it against whichever joined table has
            ' that column; adding a table with the same column name would make the query fail.
            query += "AND PKC_STATUS                = 'Y' "

            If mode = "D" Then
                ' Both dates are formatted with the invariant culture so the text always matches
                ' the 'dd/mm/yyyy' mask. The end date gets 23:59:59 so the last day is fully
                ' included; for example, FrmDate equal to ToDate covers that day from 00:00:00 to
                ' 23:59:59.
                query += "             AND billmast.bmd_date BETWEEN TO_DATE ('" + FrmDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/mm/yyyy')"
                query += "             AND TO_DATE ('" + ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            End If

            ' A blank or whitespace Ou_Code skips the outlet filter and returns all outlets.
            ' Nothing would throw here and end in the Catch, which returns Nothing.
            If Ou_Code.Trim.Length > 0 Then
                query += "             AND (billdetl.ORIGINAL_OUCODE = '" + Replace(Ou_Code.Trim, "'", "''") + "')"
            End If
            query += "AND billmast.bmc_cancel                 IS NULL "
            query += "AND (NVL (billdetl.BDC_RADACCEPTED, 'N') = 'Y') "
            If _Filter.Trim.Length > 0 Then query += _Filter.Trim + " "

            ' Newest billing dates come first, then bill number and procedure, which keeps the
            ' lines of one bill together.
            query += "ORDER BY billdetl.bmd_date DESC, "
            query += "  billmast.bm_no, "
            query += "  billdetl.PD_CODE, "
            query += "  prodescription.pdc_desc"

            dbOleCmd.CommandText = query
            Using dr As OleDbDataReader = dbOleCmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' Closing again in Finally is harmless, because Close on an already closed
            ' OleDbConnection does nothing.
            dbOleCon.Close()
            Return dt
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so this path expects to run
            ' inside a web request.
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing rather than an empty table on failure and must check for it.
            Return Nothing
        Finally
            dbOleCon.Close()
            dbOleCmd.Dispose()
            dbOleCon.Dispose()
            objAppSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns procedure requests for the lab code ouCode that are not yet booked (Rad_Bkslno
    ''' null), not billed (Bmc_Slno null) and not cancelled. Only procedures mapped to equipment and
    ''' belonging to active 'R' categories are included. Rows are numbered newest first. sPcCode
    ''' narrows the rows to one category, and sType "O" or "I" keeps only OP or IP requests; any
    ''' other sType keeps both.
    ''' </summary>
    Function GetPendingRequestDetails(ByVal ouCode As String, Optional ByVal dFrom As Date = #12:00:00 AM#, Optional ByVal dTo As Date = #12:00:00 AM#, Optional ByVal sPcCode As String = "", Optional ByVal sType As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim dbOleCmd As OleDbCommand
        Dim dbOleCon As New OleDbConnection
        dbOleCmd = New OleDbCommand
        Dim dt As New DataTable
        Dim sSelect As String = ""
        Dim orVersion As String
        Try
            dbOleCon.ConnectionString = objAppSettings.GetConnectionString
            dbOleCon.Open()
            dbOleCmd.Connection = dbOleCon
            ' The Oracle version decides how the procedure names of a request are concatenated:
            ' "10" uses wm_concat, and any other value uses LISTAGG.
            orVersion = objAppSettings.GetOracleVersion

            ' Row_Number runs over the distinct rows, so Slno counts requests after duplicates are
            ' removed, with 1 for the latest Dt.
            sSelect = "Select Row_Number() Over(Order By Dt Desc) Slno, Dt, Ip_No, "
            sSelect += "Key_Slno, Requestfrom, Do_Code, Doc_Name, Pt_No, Sa_Code, Ptc_Ptname, Gender, Ptd_Dob, "
            sSelect += "Ptn_Yearage, Ptc_Loadd1, Ptc_Loadd2, Ptc_Mobile, Ptc_Email, Ptc_Patientimagename, Inschk, "
            ' Decode maps only 'H' and 'L', so any other or missing Procedure_Priority arrives
            ' null and is shown as 'Low'. For example, 'M' gives Low.
            sSelect += "Sac_Alias, Pk_Code, Pkc_Desc, Ptc_Type,Visit_slno ,bdc_no,nsc_desc,procDesc,Remarks,Nvl(Priority,'Low') Priority From ( "
            ' Pd_Code and Pdc_Desc are not carried up from the inner select, so detail lines of
            ' one request that agree on the remaining columns collapse into a single row; procDesc
            ' lists all of their procedure names.
            sSelect += "Select Distinct Dt, Ip_No, Key_Slno, Requestfrom, Do_Code, Doc_Name, "
            sSelect += "Pt_No, Sa_Code, Ptc_Ptname, Gender, Ptd_Dob, Ptn_Yearage, Ptc_Loadd1, "
            sSelect += "Ptc_Loadd2, Ptc_Mobile, Ptc_Email, Ptc_Patientimagename, Inschk, "
            sSelect += "Sac_Alias, Pk_Code, Pkc_Desc, Ptc_Type,Visit_slno,bdc_no,nsc_desc,procDesc,Remarks,Priority From ( "
            sSelect += "Select Patprocdreqmst.Prd_Date As Dt, Patprocdreqmst.Ip_No, "
            ' A null Ip_No becomes 'N' and so 'OP'; any admission number gives 'IP'.
            sSelect += "Decode(Nvl(Patprocdreqmst.Ip_No,'N'),'N','OP','IP') Ptc_Type,Patprocdreqmst.Pr_Slno As Key_Slno, Outlet.Ouc_Desc Requestfrom, "
            sSelect += "Patprocdreqmst.Do_Code, Doctor.Doc_Name, Patprocdreqdet.Pd_Code, Patprocdreqdet.Remarks, "
            sSelect += "Prodescription.Pdc_Desc, Decode(Patprocdreqdet.Procedure_Priority,'H','High','L','Low') Priority, Patient.Pt_No, Patient.Sa_Code, Patient.Ptc_Ptname, "
            ' Only 'F' maps to Female, so a null or any other sex code is shown as Male.
            sSelect += "Decode(Patient.Ptc_Sex,'F','Female','Male') Gender, Patient.Ptd_Dob, "
            sSelect += "Patient.Ptn_Yearage, Patient.Ptc_Loadd1, Patient.Ptc_Loadd2, Patient.Ptc_Mobile, "
            sSelect += "Patient.Ptc_Patientimagename, Patient.Ptc_Email, 'NA' Inschk, "
            sSelect += "Salutation.Sac_Alias, Packagemaster.Pk_Code, Packagemaster.Pkc_Desc, "
            sSelect += "Patprocdreqmst.Visit_slno,bdc_no,nsc_desc, "
            If orVersion = "10" Then
                ' Correlated subquery over all detail lines sharing this request's Pr_Slno;
                ' DBMS_LOB.SUBSTR keeps the first 3900 characters of the joined names, from
                ' position 1.
                sSelect += " " + _
                "(select  DBMS_LOB.SUBSTR(wm_concat (pdc_desc),3900,1)" + _
                " from Prodescription,Patprocdreqdet Patproc  " + _
                " where Prodescription.pd_code=Patproc.pd_code and Patproc.pr_slno =Patprocdreqdet.pr_slno  " + _
                " "
                ' The same sPcCode and active 'R' category rules as the outer query are repeated
                ' here, so procDesc lists only procedures that pass those rules.
                If sPcCode <> "" Then sSelect += " and Prodescription.pg_code in (SELECT Pg_Code FROM progroup WHERE pc_code='" + Replace(sPcCode, "'", "''") + "') "
                sSelect += " AND Prodescription.Pg_Code IN "
                sSelect += "  (SELECT Pg_Code"
                sSelect += "            FROM(Progroup)"
                sSelect += "  WHERE Pc_Code IN"
                sSelect += "    (SELECT Pc_Code FROM Procategory WHERE Pcc_Type = 'R' AND Pcc_Status = 'Y'"
                sSelect += "    )"
                sSelect += "  )) procDesc "
            Else
                ' LISTAGG joins the names with commas in alphabetical order, while the wm_concat
                ' branch leaves the order to Oracle.
                sSelect += " " + _
                "(select DBMS_LOB.SUBSTR(listagg(pdc_desc,',') within group(order by pdc_desc),3900,1)" + _
                " from Prodescription,Patprocdreqdet Patproc  " + _
                " where Prodescription.pd_code=Patproc.pd_code and Patproc.pr_slno =Patprocdreqdet.pr_slno " + _
                " "
                If sPcCode <> "" Then sSelect += " and Prodescription.pg_code in (SELECT Pg_Code FROM progroup WHERE pc_code='" + Replace(sPcCode, "'", "''") + "') "
                sSelect += " AND Prodescription.Pg_Code IN "
                sSelect += "  (SELECT Pg_Code"
                sSelect += "            FROM(Progroup)"
                sSelect += "  WHERE Pc_Code IN"
                sSelect += "    (SELECT Pc_Code FROM Procategory WHERE Pcc_Type = 'R' AND Pcc_Status = 'Y'"
                sSelect += "    )"
                sSelect += "  )) procDesc "
            End If


            ' Package, admission, bed and nurse station are outer joined, so OP requests and
            ' requests without a package are kept with those columns null.
            sSelect += "From Patprocdreqmst, Patprocdreqdet, Doctor, Prodescription, Patient, "
            sSelect += "Outlet, Salutation, Packagemaster,ipadmiss,bed,nurstation Where Patprocdreqmst.Do_Code = Doctor.Do_Code And "
            sSelect += "  Patprocdreqdet.Pd_Code = Prodescription.Pd_Code And "
            sSelect += "  Patprocdreqmst.Pt_No = Patient.Pt_No And "
            sSelect += "  Salutation.Sa_Code = Patient.Sa_Code And "
            sSelect += "  Patprocdreqmst.Ou_Code = Outlet.Ou_Code And "
            sSelect += "  Patprocdreqmst.Pr_Slno = Patprocdreqdet.Pr_Slno And "
            sSelect += "  Patprocdreqmst.Pk_Code = Packagemaster.Pk_Code(+) and "
            sSelect += "  Patprocdreqmst.ip_no=ipadmiss.ip_no(+) and "
            sSelect += "  ipadmiss.bd_code=bed.bd_code(+) and bed.ns_code=nurstation.ns_code(+) And "
            ' A null Pac_Mark counts as 'N' and passes.
            sSelect += "  Nvl(Patprocdreqdet.Pac_Mark,'N')='N' And "
            sSelect += "  Prodescription.Pd_Code In ( "
            sSelect += "Select Pd_Code "
            sSelect += "From Equipment_Proceduremapping ) And"
            sSelect += " Prodescription.Pg_Code In (Select Pg_Code From Progroup Where Pc_Code In (Select Pc_Code From Procategory Where Pcc_Type = 'R' " + _
                                                    "And Pcc_Status = 'Y')) And"
            ' ouCode is matched against Lb_Code on the request master, not against Ou_Code, which
            ' supplies only the Requestfrom outlet name.
            sSelect += "  Patprocdreqmst.Lb_Code = '" + Replace(ouCode, "'", "''") + "' "
            If sPcCode <> "" Then sSelect += " and Prodescription.pg_code in (SELECT Pg_Code FROM progroup WHERE pc_code='" + Replace(sPcCode, "'", "''") + "') "

            If sType = "O" Then
                sSelect += " and Patprocdreqmst.IP_NO is null "
            ElseIf sType = "I" Then
                sSelect += " and Patprocdreqmst.IP_NO is not null "
            End If

            sSelect += " And "
            ' A null Prc_Cancel is read as 'Y', so only rows explicitly marked 'C' are excluded.
            sSelect += "  Nvl(Patprocdreqmst.Prc_Cancel,'Y') <> 'C' "
            ' #12:00:00 AM# is the default Date value, so leaving both dates out returns requests
            ' from today onward with no upper bound. If only one date is left at its default, the
            ' other branch uses that default literally; for example, a default dFrom with a given
            ' dTo spans from year 1 to the end of dTo.
            If dFrom = #12:00:00 AM# And dTo = #12:00:00 AM# Then
                sSelect += "And  "
                sSelect += " Patprocdreqmst.Prd_Date >= Trunc(Sysdate) "
            Else
                sSelect += "And   "
                sSelect += "Patprocdreqmst.Prd_Date >= To_Date ('" + dFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "','dd/MM/yyyy') "
                sSelect += "And   "
                sSelect += "Patprocdreqmst.Prd_Date <= To_Date ('" + dTo.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            sSelect += "And   "
            ' Closes the inner and middle selects; the middle select is ordered by Dt before
            ' Row_Number numbers it by Dt descending.
            sSelect += "Patprocdreqdet.Rad_Bkslno Is Null And Patprocdreqmst.Bmc_Slno Is Null ) Order By Dt )"

            dbOleCmd.CommandText = sSelect
            Using dr As OleDbDataReader = dbOleCmd.ExecuteReader
                dt.Load(dr)
            End Using
            dbOleCon.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbOleCmd.Dispose()
            dbOleCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels radiology acceptance for each item in one transaction. For each item it records the
    ''' acceptance date, user and order number; resets the billdetl acceptance columns; deletes the
    ''' item's film rows; and writes an APPLOG entry. One failure rolls back every item. Returns
    ''' True or False boxed in an Object. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function SaveCancelOrderAcceptance(ByVal LstCancelData As List(Of RadiologyResultCancelDTO))
        Dim objAppSettings As New AppSettings
        Dim qString As String = ""
        Dim dbOleCmd As New OleDbCommand
        Dim dbOleCon As New OleDbConnection
        Dim dbOleTra As OleDbTransaction
        Dim result As Object
        Dim dt As New DataTable
        ' Opening the connection and starting the transaction happen outside Try, so a failure
        ' there reaches the caller as an exception instead of False.
        dbOleCon.ConnectionString = objAppSettings.GetConnectionString
        dbOleCon.Open()
        dbOleCmd.Connection = dbOleCon
        ' OLE DB requires every command on a connection with a pending transaction to carry that
        ' transaction, so the single command is bound once and reused for all statements.
        dbOleTra = dbOleCon.BeginTransaction
        dbOleCmd.Transaction = dbOleTra
        Try
            For Each CancelData In LstCancelData

                ' These locals are recreated for each item, so values read for one item never leak
                ' into the next item's log row.
                Dim dtt As New System.Data.DataTable
                Dim orderNo As String = ""
                Dim flCode As String = ""
                Dim AcceptedDt As String = ""
                Dim AcceptedUser As String = ""

                'Read the acceptance details for the log
                qString = "                      Select to_char(bdd_radaccepteddt,'dd/mm/yyyy') bdd_radaccepteddt,bdc_radaccepteduscode,bdc_radorderno "
                qString += "    FROM billdetl"
                qString += "   WHERE BMC_SLNO = '" + Replace(CancelData.BmcSlno.Trim, "'", "''") + "' AND BMC_CNT = '" + Replace(CancelData.BmcCnt.Trim, "'", "''") + "' AND PD_CODE = '" + Replace(CancelData.PdCode.Trim, "'", "''") + "'"
                dbOleCmd.CommandText = qString
                Using dr As OleDbDataReader = dbOleCmd.ExecuteReader
                    dtt.Load(dr)
                End Using
                ' Only the first matching row is used; with no match, the log records empty date,
                ' user and order number.
                If dtt.Rows.Count > 0 Then
                    If Not IsDBNull(dtt.Rows(0)("bdd_radaccepteddt")) Then
                        AcceptedDt = dtt.Rows(0)("bdd_radaccepteddt").ToString
                    End If
                    If Not IsDBNull(dtt.Rows(0)("bdc_radaccepteduscode")) Then
                        AcceptedUser = dtt.Rows(0)("bdc_radaccepteduscode").ToString
                    End If
                    If Not IsDBNull(dtt.Rows(0)("bdc_radorderno")) Then
                        orderNo = dtt.Rows(0)("bdc_radorderno").ToString
                    End If
                End If

                qString = ""
                ' Resetting bdc_radaccepted to 'N' removes the line from
                ' GetResultEntryDetailsforBarcode, which requires 'Y'.
                qString = "UPDATE billdetl "
                qString += "SET bdc_radaccepted = 'N', "
                qString += "bdd_radaccepteddt = null, "
                qString += "bdc_radaccepteduscode = '', "
                qString += "bdc_radorderno = '' "
                qString += "WHERE bmc_slno = '" + Replace(CancelData.BmcSlno, "'", "''") + "' "
                qString += "AND pd_code = '" + Replace(CancelData.PdCode, "'", "''") + "' AND bmc_cnt = '" + Replace(CancelData.BmcCnt, "'", "''") + "'"
                dbOleCmd.CommandText = qString
                Dim AcceptedretVal As Integer = dbOleCmd.ExecuteNonQuery()


                ' A fresh table for each item keeps film rows from earlier items out of the count
                ' test below.
                dt = New DataTable
                'Clear film details
                'Fetch Flcode for update in Applog
                qString = "                      Select FL_CODE,BDC_RADORDERNO "
                qString += "    FROM RADIOLOGYFILMDETL"
                qString += "   WHERE BMC_SLNO = '" + Replace(CancelData.BmcSlno.Trim, "'", "''") + "' AND BMC_CNT = '" + Replace(CancelData.BmcCnt.Trim, "'", "''") + "' AND PD_CODE = '" + Replace(CancelData.PdCode.Trim, "'", "''") + "'"
                dbOleCmd.CommandText = qString
                Using dr As OleDbDataReader = dbOleCmd.ExecuteReader
                    dt.Load(dr)
                End Using
                ' A non-null order number on the film row replaces the one read from billdetl. For
                ' example, billdetl giving order number A and the film row giving B logs B.
                If dt.Rows.Count > 0 Then
                    If Not IsDBNull(dt.Rows(0)("FL_CODE")) Then
                        flCode = dt.Rows(0)("FL_CODE").ToString
                    End If
                    If Not IsDBNull(dt.Rows(0)("BDC_RADORDERNO")) Then
                        orderNo = dt.Rows(0)("BDC_RADORDERNO").ToString
                    End If
                    ' Deletes every film row for the key, although only the first row's FL_CODE
                    ' and order number are logged.
                    qString = "   DELETE FROM RADIOLOGYFILMDETL "
                    qString += "WHERE bmc_slno = '" + Replace(CancelData.BmcSlno, "'", "''") + "' "
                    qString += "AND pd_code = '" + Replace(CancelData.PdCode, "'", "''") + "' AND bmc_cnt = '" + Replace(CancelData.BmcCnt, "'", "''") + "'"
                    dbOleCmd.CommandText = qString
                    Dim retVal As Integer = dbOleCmd.ExecuteNonQuery()
                End If

                'Log the cancellation in AppLog table
                qString = ""
                ' APC_BEFORE holds the acceptance date and user that were just cleared; APC_AFTER
                ' holds the test name, film code, order number and cancelling user.
                qString = " INSERT INTO APPLOG (APC_MODULE, "
                qString += "                    APD_DATE, "
                qString += "                    APC_DOCNO, "
                qString += "                    APD_DOCDATE, "
                qString += "                    APC_TYPE, "
                qString += "                    APC_BEFORE, "
                qString += "                    APC_ACTION, "
                qString += "                    APC_AFTER, "
                qString += "                    PT_NO, "
                qString += "                    US_CODE, "
                qString += "                    APC_REASON, "
                qString += "                    CREATED_US_CODE, "
                qString += "                    APC_MHCODE, "
                qString += "                    APC_MACHINE, "
                qString += "                    APC_OSUSER, "
                qString += "                    APC_MODULEFROM) "
                qString += "     VALUES ('RD', "
                qString += "             SYSDATE, "
                qString += "             '" + Replace(CancelData.Bmno, "'", "''") + "', "
                ' The .NET pattern "dd/MM/yyyy hh:mm:ss tt" uses a 12-hour clock with AM/PM, which
                ' matches the Oracle mask 'HH12:MI:SS AM'.
                qString += "             TO_DATE ('" + New ClassDbFunctions().GetDateString(CancelData.BmDDate, "dd/MM/yyyy hh:mm:ss tt") + "', 'dd/MM/yyyy HH12:MI:SS AM'), "
                qString += "             'CANCEL ORDER ACCEPTANCE', "
                qString += "             'AcceptedDt : " + Replace(AcceptedDt, "'", "''") + " AcceptedUser : " + Replace(AcceptedUser, "'", "''") + "', "
                qString += "             'C', "
                qString += "            '" + Replace(CancelData.TestName, "'", "''") + " Flcode : " + Replace(flCode, "'", "''") + " OrderNo :" + Replace(orderNo, "'", "''") + " CancelledUser :" + Replace(CancelData.UserCode, "'", "''") + "', "
                qString += "             '" + Replace(CancelData.PatNo, "'", "''") + "', "
                qString += "             '" + Replace(CancelData.UserCode, "'", "''") + "', "
                If flCode <> "" Then
                    qString += "             '" + Replace(CancelData.ErrReason, "'", "''") + "', "
                Else
                    qString += "             '" + Replace(CancelData.ErrReason, "'", "''") + "', "
                End If
                qString += "             '" + Replace(CancelData.UserCode, "'", "''") + "', "
                qString += "             '" + Replace(CancelData.MultiHospitalCode, "'", "''") + "', "
                qString += "             '" + Replace(CancelData.MachineName, "'", "''") + "', "
                qString += "             '" + Replace(CancelData.OsUser, "'", "''") + "', "
                qString += "             '" + Replace(CancelData.ModuleName, "'", "''") + "') "

                dbOleCmd.CommandText = qString
                Dim retVal2 As Integer = dbOleCmd.ExecuteNonQuery()
            Next
            ' Commit happens only after every item has gone through all four steps.
            dbOleTra.Commit()
            dbOleCon.Close()
            result = True
        Catch ex As Exception
            ' Rollback undoes the billdetl updates, film deletions and log rows of all earlier
            ' items in the list.
            dbOleTra.Rollback()
            objAppSettings.SaveTextToFile("" + Me.GetType().Name + " - Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            result = False
        Finally
            dbOleCmd.Dispose()
            dbOleCon.Dispose()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Saves doctor and nurse assignments to request detail lines, then checklist remarks, all in
    ''' one transaction that commits only if every update succeeds. Returns True or False boxed in
    ''' an Object. Empty lists commit nothing and return True, while a Nothing list throws inside
    ''' Try and returns False.
    ''' </summary>
    Function UpdateRequestDetails(ByVal BillDetailsMast As List(Of PendingDetailsDto), ByVal BillRemarksMast As List(Of ChecklistRemarks))
        Dim objAppSettings As New AppSettings
        Dim qString As String = ""
        Dim dbOleCmd As New OleDbCommand
        Dim dbOleCon As New OleDbConnection
        Dim dbOleTra As OleDbTransaction
        Dim result As Object
        Dim dt As New DataTable
        Dim clinicalUser As String = ""
        dbOleCon.ConnectionString = objAppSettings.GetConnectionString
        dbOleCon.Open()
        dbOleCmd.Connection = dbOleCon
        ' GetClinicalUser's value is placed directly before the table name, so for a schema it
        ' must end with a dot; for example, "X." gives "X.Radiologyinvgstchecklist", and an empty
        ' value targets the current schema.
        clinicalUser = objAppSettings.GetClinicalUser
        dbOleTra = dbOleCon.BeginTransaction
        dbOleCmd.Transaction = dbOleTra
        Try
            For Each BillDetail In BillDetailsMast
                With BillDetail
                    ' A detail line is identified by the combination of Pr_Slno, Pd_Code and
                    ' Prn_Itemslno; an update that matches no line changes nothing and raises no
                    ' error.
                    qString = "Update Patprocdreqdet Set Prc_Raddocode = '" + Replace(.Do_Code, "'", "''") + "', Prc_Raddoname = '" + Replace(.Doc_Name, "'", "''") + "',Prc_RadNurcode = '" + Replace(.Nur_Code, "'", "''") + "', Prc_RadNurname = '" + Replace(.Nur_Name, "'", "''") + "' Where Pr_Slno = '" + Replace(.Pr_Slno, "'", "''") + "' And Pd_Code = '" + Replace(.Pd_Code, "'", "''") + "' And Prn_Itemslno = '" + Replace(.Item_Slno, "'", "''") + "' "
                    dbOleCmd.CommandText = qString
                    Dim retVal2 As Integer = dbOleCmd.ExecuteNonQuery()
                End With
            Next

            For Each BillRemarks In BillRemarksMast
                With BillRemarks
                    ' Val reads only the leading number of RCN_SLNO and is inserted without
                    ' quotes. For example, "12abc" gives 12, while an empty or non-numeric value
                    ' gives 0.
                    qString = "Update " + clinicalUser + "Radiologyinvgstchecklist Set RCC_PLAINREMARK = '" + Replace(.RCC_PLAINREMARK, "'", "''") + "', RCC_IVCONTRASTREMARK = '" + Replace(.RCC_IVCONTRASTREMARK, "'", "''") + "',RCC_RECTALCONTRASTREMARK = '" + Replace(.RCC_RECTALCONTRASTREMARK, "'", "''") + "', RCC_ORALCONTRASTREMARK = '" + Replace(.RCC_ORALCONTRASTREMARK, "'", "''") + "',RCC_MANNITOLREMARK = '" + Replace(.RCC_MANNITOLREMARK, "'", "''") + "' Where RCN_SLNO = " & Val(.RCN_SLNO) & ""
                    dbOleCmd.CommandText = qString
                    Dim retVal2 As Integer = dbOleCmd.ExecuteNonQuery()
                End With
            Next

            ' Assignments and remarks become visible together here, or, after the rollback below,
            ' neither does.
            dbOleTra.Commit()
            dbOleCon.Close()
            result = True
        Catch ex As Exception
            dbOleTra.Rollback()
            objAppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = False
        Finally
            dbOleCmd.Dispose()
            dbOleCon.Dispose()
        End Try
        Return result
    End Function
End Class
