' Reads and updates the records behind an excess-refund and cashier-shift workflow, as part of
' CollectionDAL, using OleDb against an Oracle-style database. ExcessBills lists inpatient
' discharge bills and pharmacy returns whose amounts leave money owed back to the patient, either
' still pending (type E) or already moved to suspense (type S). UpdateSuspense flags selected rows
' so that they move from the E list to the S list, and later out of the S list as well.
' GetHospitalSettings supplies the central-hospital switch, which adds a hospital filter taken
' from the session. Each method opens and disposes its own connection, and on any exception logs
' the class name, method name, message and request URL through AppSettings.SaveTextToFile, then
' returns Nothing or False.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Text
Imports System.Data.OleDb
Imports System.Web
Partial Public Class CollectionDAL

    ''' <summary>
    ''' Builds one UNION ALL query over inpatient discharge bills (module I) and pharmacy returns
    ''' (module P), runs it and returns the rows as a DataTable. Type "E" selects open excess items
    ''' by bill or return date. Type "S" selects suspended items that are not yet set-suspended, by
    ''' suspense date. PtNo, pFilter and mFilter only narrow the result.
    ''' </summary>
    Public Function ExcessBills(ByVal BillFrom As Date, ByVal BillTo As Date, Optional ByVal Type As String = "E", Optional ByVal PtNo As String = "", Optional ByVal pFilter As String = "", Optional ByVal mFilter As String = "") As DataTable
        Dim errorMsg As String = "", dba As New AppSettings
        Dim connection As New OleDbConnection, command As New OleDbCommand
        Dim Fortable As New DataTable
        Try
            connection.ConnectionString = dba.GetConnectionString : connection.Open()
            Dim str As String = "", UsCode As String = ""
            UsCode = dba.GetClinicalUser : command.Connection = connection
            If Type = "E" Then
                ' DISTINCT collapses repeated bill rows that the ipadvance join produces when a
                ' bill has several advance rows. The decode maps 'I' to "IP" and everything else
                ' to "Pharmacy", and UpdateSuspense tests exactly the "IP" label to pick its
                ' table.
                str = " select DISTINCT decode(module,'I','IP','Pharmacy') module , dmc_slno,  billno,DMD_DATE,to_char(DMD_DATE,'dd/MM/yyyy') billdate, IPNO,PTNO,PTNAME, "
                str += "  netamt,Credit,"
                str += " advance,excess,Usc_name from( "
                str += " select 'I' module, disbillmast.dmc_slno, disbillmast.DM_NO billno,disbillmast.DMD_DATE,ipadmiss.ip_no IPNO,ipadmiss.pt_no PTNO,initcap(ipadmiss.PTC_PTNAME) PTNAME, "
                str += "  nvl(disbillmast.DMN_NETAMT,0) netamt,nvl(disbillmast.DMN_CREDIT,0) Credit,"
                ' Excess is advance minus the part of the net amount not covered by credit. For
                ' example, advance 5000, net 4200 and credit 200 give 5000 - (4200 - 200) = 1000.
                ' Missing amounts count as 0 through nvl.
                str += "  nvl(disbillmast.DMN_ADVANCE,0) advance,(nvl(disbillmast.DMN_ADVANCE,0)-(nvl(disbillmast.DMN_NETAMT,0)-nvl(disbillmast.DMN_CREDIT,0)))excess,initcap(Usc_name)Usc_name from "
                str += "  ipadmiss,disbillmast,ipadvance,users where "
                ' A negative final patient payable is what makes a discharge bill an excess
                ' candidate.
                str += "  disbillmast.ip_no = ipadmiss.IP_NO And disbillmast.DMN_FINALPTPAYABLE <0 "
                ' Only the date part of BillFrom and BillTo is used, padded to 00:00:00 and
                ' 23:59:59, so both days are included in full. The invariant culture keeps "/" as
                ' the separator whatever the thread culture is, so the text matches the dd/MM/yyyy
                ' mask.
                str += "  AND disbillmast.DMD_DATE >= To_Date('" & BillFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                str += "  AND disbillmast.DMD_DATE <= To_Date('" & BillTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
                ' Type E excludes bills already in suspense, bills that already have an ipreceipt
                ' row, and cancelled bills or advances.
                str += "  and ipadvance.DMC_SLNO = disbillmast.DMC_SLNO and nvl(dmc_suspense,'N')='N' and disbillmast.dmc_slno not in  (select dmc_slno from ipreceipt)  "
                str += " AND NVL(DMC_CANCEL,'N')='N' AND NVL(IPADVANCE.ARC_CANCEL,'N')='N' AND ipadvance.ip_no             = disbillmast.ip_no "
                str += "  and users.us_code =disbillmast.us_code     "
                ' OleDb binds "?" markers by position, not by name. Values must therefore be added
                ' in the same order as the markers appear in the final text: IP patient, IP
                ' hospital, pharmacy patient, pharmacy hospital. Reordering these blocks would
                ' silently swap values.
                If PtNo <> "" Then
                    str += "  and  disbillmast.pt_no = ?"
                    command.Parameters.AddWithValue("?", PtNo)
                End If
                ' GetHospitalSettings runs its own query on each call, and this method calls it
                ' twice. If it returns Nothing, reading CentralHospital throws, and the method
                ' logs the error and returns Nothing.
                If GetHospitalSettings.CentralHospital Then str += " AND disbillmast.mh_code=? " : command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                ' pFilter is appended as raw SQL inside the inpatient branch, before the UNION
                ' ALL. It therefore has to begin with a connector such as " AND", and it only
                ' restricts discharge bills.
                If pFilter <> "" Then
                    str += pFilter
                End If
                str += " union all "
                str += "SELECT 'P' module ,mretmast.mrc_slno dmc_slno, "
                str += "  mretmast.mr_NO billno, "
                str += "  mretmast.mrd_Date DMD_DATE, "
                str += "   dtL.ip_no IPNO, "
                str += "  mretmast.pt_no PTNO, "
                str += "  initcap(patient.PTC_PTNAME) PTNAME, "
                str += "  NVL(mretmast.mrn_NETAMT,0) netamt, "
                str += "  NVL(mretmast.bmn_rtcredit,0) Credit, "
                ' Pharmacy returns carry no advance, so their excess is the return net amount
                ' minus the return credit. For example, net 800 and credit 300 give 500.
                str += "  0 advance, "
                str += "  (NVL(mretmast.mrn_NETAMT,0)-NVL(mretmast.bmn_rtcredit,0))excess,initcap(Usc_name)Usc_name "
                str += "FROM patient, "
                str += "  mretmast,users, "
                ' The dtl subquery links each return to an ip_no through its non-cancelled
                ' pharmacy bills. Because it is an inner join, a return with no such detail rows
                ' is left out of the result.
                str += "(SELECT DISTINCT mretdetl.mrc_slno, ip_no FROM mretdetl,pbillmast  WHERE NVL(mrc_cancel,'N')       ='N'   AND pbillmast.bmc_slno           =mretdetl.bmc_slno  "
                str += " AND NVL(pbillmast.bmc_cancel,'N')='N'        )dtl "
                ' The (+) outer join keeps returns whose patient row is missing, with PTNAME left
                ' null.
                str += "WHERE mretmast.pt_no             = patient.pt_no(+) "
                str += " "
                str += "AND mretmast.MRD_DATE           >= To_Date('" & BillFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                str += "AND mretmast.MRD_DATE          <= To_Date('" & BillTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                str += "AND NVL(mrc_suspense,'N')        ='N' "
                str += "  AND dtL.mrc_slno       =mretmast.mrc_slno   "
                ' The return must be flagged 'P' for pending refund cash, and its cancel flag must
                ' also read 'P' for the row to be listed.
                str += "AND NVL(MRC_REFCASHPEND,'N')     ='P' AND NVL(mretmast.MRC_CANCEL,'N')='P' "
                str += "  and users.us_code =mretmast.us_code     "
                If PtNo <> "" Then
                    str += "  and  mretmast.pt_no = ?"
                    command.Parameters.AddWithValue("?", PtNo)
                End If
                If GetHospitalSettings.CentralHospital Then str += " AND mretmast.mh_code=? " : command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                ' mFilter plays the role of pFilter for the pharmacy branch only, and must
                ' likewise start with a connector.
                If mFilter <> "" Then
                    str += mFilter
                End If
                ' The outer ORDER BY sorts the combined rows newest first by the bill or return
                ' date. This holds for type S too, even though type S filters on the suspense
                ' date.
                str += ") order by dmd_date desc "
            ElseIf Type = "S" Then
                str = " select DISTINCT decode(module,'I','IP','Pharmacy') module, dmc_slno,  billno,DMD_DATE,to_char(DMD_DATE,'dd/MM/yyyy') billdate, IPNO,PTNO,PTNAME, "
                str += "  netamt,Credit,"
                str += " advance,excess,Usc_name from( "
                str += " select 'I' module, disbillmast.dmc_slno, disbillmast.DM_NO billno,disbillmast.DMD_DATE,ipadmiss.ip_no IPNO,ipadmiss.pt_no PTNO,initcap(ipadmiss.PTC_PTNAME) PTNAME, "
                str += "  nvl(disbillmast.DMN_NETAMT,0) netamt,nvl(disbillmast.DMN_CREDIT,0) Credit,"
                str += "  nvl(disbillmast.DMN_ADVANCE,0) advance,(nvl(disbillmast.DMN_ADVANCE,0)-(nvl(disbillmast.DMN_NETAMT,0)-nvl(disbillmast.DMN_CREDIT,0)))excess,initcap(Usc_name)Usc_name from "
                str += "  ipadmiss,disbillmast,ipadvance,users where "
                str += "  disbillmast.ip_no = ipadmiss.IP_NO And disbillmast.DMN_FINALPTPAYABLE <0 "
                str += "  AND disbillmast.DMD_SUSPENSEDT >= To_Date('" & BillFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  "
                str += "  AND disbillmast.DMD_SUSPENSEDT <= To_Date('" & BillTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')  "
                ' These are the rows that UpdateSuspense type E produces. Once UpdateSuspense type
                ' S sets dmc_setsuspense to 'Y', the row drops out of this list.
                str += "  and ipadvance.DMC_SLNO = disbillmast.DMC_SLNO and nvl(dmc_suspense,'N')='Y' and  nvl(dmc_setsuspense,'N')='N'     "
                str += "  and users.us_code =disbillmast.DMC_SUSPENSEUSCODE     "
                If PtNo <> "" Then
                    str += "  and  disbillmast.pt_no = ?"
                    command.Parameters.AddWithValue("?", PtNo)
                End If
                If GetHospitalSettings.CentralHospital Then str += " AND disbillmast.mh_code=? " : command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                If pFilter <> "" Then
                    str += pFilter
                End If
                str += " union all "
                str += "SELECT 'P' module ,mretmast.mrc_slno dmc_slno, "
                str += "  mretmast.mr_NO billno, "
                str += "  mretmast.mrd_Date DMD_DATE, "
                str += "   dtL.ip_no IPNO, "
                str += "  mretmast.pt_no PTNO, "
                str += "  initcap(patient.PTC_PTNAME) PTNAME, "
                str += "  NVL(mretmast.mrn_NETAMT,0) netamt, "
                str += "  NVL(mretmast.bmn_rtcredit,0) Credit, "
                str += "  0 advance, "
                str += "  (NVL(mretmast.mrn_NETAMT,0)-NVL(mretmast.bmn_rtcredit,0))excess,initcap(Usc_name)Usc_name "
                str += "FROM patient, "
                str += "  mretmast,users, "
                str += "(SELECT DISTINCT mretdetl.mrc_slno, ip_no FROM mretdetl,pbillmast  WHERE NVL(mrc_cancel,'N')        ='N'   AND pbillmast.bmc_slno           =mretdetl.bmc_slno  "
                str += " AND NVL(pbillmast.bmc_cancel,'N')='N'        )dtl "
                str += "WHERE mretmast.pt_no             = patient.pt_no(+) "
                str += "  AND dtL.mrc_slno       =mretmast.mrc_slno   "
                ' For returns, type S likewise uses the suspense date window instead of MRD_DATE.
                str += "AND mretmast.MRD_SUSPENSEDT           >= To_Date('" & BillFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                str += "AND mretmast.MRD_SUSPENSEDT           <= To_Date('" & BillTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')  "
                str += "AND NVL(mrc_suspense,'N')        ='Y' "
                str += "AND NVL(MRC_REFCASHPEND,'N')     ='P' AND NVL(mretmast.MRC_CANCEL,'N')='P' and  nvl(mrc_setsuspense,'N')='N' "
                ' The user name comes from the user who moved the return to suspense.
                str += "  and users.us_code =mretmast.MRC_SUSPENSEUSCODE     "
                If PtNo <> "" Then
                    str += "  and  mretmast.pt_no = ?"
                    command.Parameters.AddWithValue("?", PtNo)
                End If
                If GetHospitalSettings.CentralHospital Then str += " AND mretmast.mh_code=? " : command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                If mFilter <> "" Then
                    str += mFilter
                End If
                str += ") order by dmd_date desc "
            End If
            ' Any Type other than "E" or "S" leaves the text empty. ExecuteReader then fails, and
            ' the method logs the error and returns Nothing.
            command.CommandText = str
            ' DataTable.Load reads every row and takes its columns from the query aliases, such as
            ' module, billno, billdate and excess.
            Using odr As OleDbDataReader = command.ExecuteReader
                Fortable.Load(odr)
            End Using
            connection.Close()
            Return Fortable
        Catch ex As Exception
            ' The log line is the ten strings concatenated in order. Reading Request.RawUrl
            ' requires a current HTTP request.
            Dim args(9) As String
            With dba
                args(0) = "Method : "
                args(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                args(2) = " : "
                args(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
                args(4) = " , Exception: "
                args(5) = ex.Message
                args(6) = " Exception Path : "
                args(7) = HttpContext.Current.Request.RawUrl
                args(8) = " - "
                args(9) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                .SaveTextToFile(String.Concat(args), ex, "", "")
                ' Callers receive Nothing on any failure, not an empty table, so they must check
                ' for it before use.
                Return Nothing
            End With
        Finally
            command.Dispose() : connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the HOSPITAL table into an IndentHospitalSettingsDto. The loop overwrites the same
    ''' object on every row, so with several rows the last row read decides every field. With no
    ''' rows, the object comes back with none of these fields assigned.
    ''' </summary>
    Public Function GetHospitalSettings() As IndentHospitalSettingsDto
        Dim dba As New AppSettings, connection As New OleDbConnection(), command As New OleDbCommand()
        Dim strSQL As String = "", objHospital As New IndentHospitalSettingsDto, oResult As IndentHospitalSettingsDto
        Try
            connection.ConnectionString = dba.GetConnectionString()
            connection.Open() : command.Connection = connection

            strSQL = " SELECT "
            strSQL += "       HO_CODE, "
            strSQL += "       HOC_NAME as HospName, "
            ' nvl defaults apply when a column is null: financial year start month 4, central
            ' hospital 'N' and two decimals.
            strSQL += "       NVL(HON_FMONTH,4) HON_FMONTH, "
            strSQL += "       NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL, "
            strSQL += "       NVL(HON_DECIMAL,'2') HON_DECIMAL  "
            strSQL += "  FROM HOSPITAL  "

            command.CommandText = strSQL

            Using odr As OleDbDataReader = command.ExecuteReader()
                While odr.Read()
                    If Not odr.IsDBNull(0) Then
                        objHospital.HospitalCode = odr.GetValue(0)
                    End If
                    If Not odr.IsDBNull(1) Then
                        objHospital.HospitalName = odr.GetValue(1)
                    End If
                    If Not odr.IsDBNull(2) Then
                        ' A stored month of 0 is also turned into 4, so both null and 0 mean the
                        ' year starts in month 4.
                        objHospital.FinYearStartingMonth = IIf(odr.GetValue(2) = 0, 4, odr.GetValue(2))
                    End If
                    If Not odr.IsDBNull(3) Then
                        ' Only the exact value "Y" sets CentralHospital to True; any other text
                        ' gives False.
                        objHospital.CentralHospital = IIf(odr.GetString(3) = "Y", True, False)
                    End If
                    If Not odr.IsDBNull(4) Then
                        ' Both branches yield the stored value, so HospitalDecimal is simply the
                        ' column value, 2 by default.
                        objHospital.HospitalDecimal = IIf(odr.GetValue(4) = 2, 2, odr.GetValue(4))
                    End If
                End While
            End Using

            connection.Close()
            oResult = objHospital
            Return oResult
        Catch ex As Exception
            Dim args(9) As String
            With dba
                args(0) = "Method : "
                args(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                args(2) = " : "
                args(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
                args(4) = " , Exception: "
                args(5) = ex.Message
                args(6) = " Exception Path : "
                args(7) = HttpContext.Current.Request.RawUrl
                args(8) = " - "
                args(9) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                .SaveTextToFile(String.Concat(args), ex, "", "")
                ' On failure Nothing is returned instead of a partly filled object.
                oResult = Nothing
            End With
        Finally
            command.Dispose() : connection.Dispose()
        End Try
        Return oResult
    End Function
    ''' <summary>
    ''' Applies one flag update per selected item inside a single transaction. Type E moves items
    ''' into suspense, and type S marks suspended items as set-suspended; each update also stamps
    ''' SYSDATE and the acting user. DMC_SLNO, DMC_Module and DMC_SUSPENSEUSCODE are read with the
    ''' same index, so the other two lists need at least as many entries as DMC_SLNO.
    ''' </summary>
    Public Function UpdateSuspense(ByVal _usColDto As ExcessCollection, Optional ByVal Type As String = "E") As Boolean
        Dim connection As New OleDbConnection(), command As New OleDbCommand()
        Dim Transaction As OleDbTransaction, isSaved As Boolean, Sqlstr1 As String
        Dim dba As New AppSettings
        Try
            connection.ConnectionString = dba.GetConnectionString
            ' Transaction stays Nothing if opening the connection fails, which is why the Catch
            ' checks it before calling Rollback.
            connection.Open() : command.Connection = connection : Transaction = connection.BeginTransaction
            command.Transaction = Transaction
            If Type = "E" Then
                For i As Integer = 0 To _usColDto.DMC_SLNO.Count - 1
                    ' "IP" rows update DISBILLMAST; every other module label updates MRETMAST,
                    ' matching the labels that ExcessBills returns.
                    If _usColDto.DMC_Module(i) = "IP" Then
                        Sqlstr1 = "UPDATE DISBILLMAST   SET DMC_SUSPENSE='Y', DMD_SUSPENSEDT=SYSDATE, "
                        Sqlstr1 += " DMC_SUSPENSEUSCODE=? WHERE DMC_SLNO =? "
                    Else
                        Sqlstr1 = "UPDATE MRETMAST   SET MRC_SUSPENSE='Y', MRD_SUSPENSEDT=SYSDATE, "
                        Sqlstr1 += " MRC_SUSPENSEUSCODE=? WHERE MRC_SLNO =? "
                    End If
                    ' The command is reused across the loop, so the previous item's parameters
                    ' must be cleared. Otherwise extra values would be bound to the positional
                    ' markers.
                    command.Parameters.Clear()
                    ' The user code is added first and the serial number second, matching the
                    ' order of the two "?" markers.
                    command.Parameters.AddWithValue("?", Convert.ToString(_usColDto.DMC_SUSPENSEUSCODE(i)))
                    command.Parameters.AddWithValue("?", Convert.ToString(_usColDto.DMC_SLNO(i)))
                    ' The affected row count is not checked, so a serial number that matches no
                    ' row passes without error.
                    command.CommandText = Sqlstr1 : command.ExecuteNonQuery()
                Next
            ElseIf Type = "S" Then
                For i As Integer = 0 To _usColDto.DMC_SLNO.Count - 1
                    If _usColDto.DMC_Module(i) = "IP" Then
                        Sqlstr1 = "UPDATE DISBILLMAST   SET DMC_SETSUSPENSE='Y', DMD_SETSUSPENSEDT=SYSDATE, "
                        Sqlstr1 += " DMC_SETSUSPENSEUSCODE=? WHERE DMC_SLNO =? "
                    Else
                        Sqlstr1 = "UPDATE MRETMAST   SET MRC_SETSUSPENSE='Y', MRD_SETSUSPENSEDT=SYSDATE, "
                        Sqlstr1 += " MRC_SETSUSPENSEUSCODE=? WHERE MRC_SLNO =? "
                    End If
                    command.Parameters.Clear()
                    command.Parameters.AddWithValue("?", Convert.ToString(_usColDto.DMC_SUSPENSEUSCODE(i)))
                    command.Parameters.AddWithValue("?", Convert.ToString(_usColDto.DMC_SLNO(i)))
                    command.CommandText = Sqlstr1 : command.ExecuteNonQuery()
                Next
            End If
            ' Updates become visible only here, all together. An empty list, or a Type other than
            ' "E" or "S", commits nothing and still returns True.
            Transaction.Commit()
            isSaved = True
        Catch ex As Exception
            ' Any failing update undoes every earlier update in this call.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Dim args(9) As String
            With dba
                args(0) = "Method : "
                args(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                args(2) = " : "
                args(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
                args(4) = " , Exception: "
                args(5) = ex.Message
                args(6) = " Exception Path : "
                args(7) = HttpContext.Current.Request.RawUrl
                args(8) = " - "
                args(9) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                .SaveTextToFile(String.Concat(args), ex, "", "")
                isSaved = False
            End With
        Finally
            command.Dispose() : connection.Dispose()
        End Try
        Return isSaved
    End Function
    ''' <summary>
    ''' For type "O", gets a new shift serial number from FN_USERCASHSHIFT and inserts an open ('O')
    ''' UserCashShift row for the user and the session hospital, all in one transaction. Returns
    ''' True only when the insert affected at least one row and the transaction committed.
    ''' </summary>
    Public Function UserCashCloseShift_Open(ByVal _usColDto As UserCashCloseShift, Optional ByVal Type As String = "O") As Boolean
        Dim connection As New OleDbConnection(), command As New OleDbCommand()
        Dim Transaction As OleDbTransaction, isSaved As Boolean, Sqlstr1 As String
        Dim dba As New AppSettings
        Try
            connection.ConnectionString = dba.GetConnectionString
            connection.Open() : command.Connection = connection : Transaction = connection.BeginTransaction
            command.Transaction = Transaction

            Dim tmpStr As String
            If Type = "O" Then
                ' The function receives only the date part of the shift start plus the session
                ' hospital code, and its scalar result becomes ucc_slno.
                Sqlstr1 = "select FN_USERCASHSHIFT(TO_DATE ('" & _usColDto.CashClose_ucd_stdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),?) from dual "
                tmpStr = ""
                command.Parameters.Clear()
                command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                command.CommandText = Sqlstr1 : tmpStr = command.ExecuteScalar
                ' A missing or empty serial number stops the process before the insert, and the
                ' transaction is rolled back.
                If tmpStr Is Nothing OrElse tmpStr = "" Then Throw New Exception("Mistake in FN_USERCASHSHIFT : " & Sqlstr1)

                Sqlstr1 = "Insert into UserCashShift (ucc_slno,us_code,ucd_stdate,ucc_status,mh_code)"
                ' The insert keeps the full start time in 12-hour form with an AM/PM designator,
                ' matching Oracle's hh12 and am masks. For example, 14:05:09 is sent as "02:05:09
                ' PM". The invariant culture supplies the AM and PM text that the mask expects.
                Sqlstr1 += " values(?,?,TO_DATE ('" & _usColDto.CashClose_ucd_stdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),'O',?) "
                command.Parameters.Clear()
                command.Parameters.AddWithValue("?", tmpStr)
                ' A null user code is sent as an empty string.
                command.Parameters.AddWithValue("?", If(_usColDto.CashClose_us_code, ""))
                command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            End If
            ' For any Type other than "O", Sqlstr1 was never assigned. Execution then fails, and
            ' the method rolls back and returns False.
            command.CommandText = Sqlstr1
            Dim nofrows As Integer = command.ExecuteNonQuery
            ' Zero affected rows is treated as a failure and goes through the rollback path.
            If nofrows <= 0 Then
                Throw New Exception("Error in UserCashCloseShift_Open : " & Sqlstr1)
            End If

            Transaction.Commit()
            isSaved = True
        Catch ex As Exception
            ' Rollback covers the insert only. Whatever FN_USERCASHSHIFT itself changes depends on
            ' the database function.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Dim args(9) As String
            With dba
                args(0) = "Method : "
                args(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                args(2) = " : "
                args(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
                args(4) = " , Exception: "
                args(5) = ex.Message
                args(6) = " Exception Path : "
                args(7) = HttpContext.Current.Request.RawUrl
                args(8) = " - "
                args(9) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                .SaveTextToFile(String.Concat(args), ex, "", "")
                isSaved = False
            End With
        Finally
            command.Dispose() : connection.Dispose()
        End Try
        Return isSaved
    End Function
    ''' <summary>
    ''' Returns the given user's shifts that are still open and started on or before today, plus
    ''' shifts closed today. Start and end dates come back as dd/MM/yyyy text, without the time. On
    ''' failure it returns Nothing.
    ''' </summary>
    Public Function Get_UserCashCloseShift(ByVal Usercode As String) As DataTable
        Dim dba As New AppSettings, connection As New OleDbConnection(), command As New OleDbCommand()
        Dim cFuncs As New ClassDbFunctions, Fortable As New DataTable
        Dim SQLstr As String = ""
        Try
            connection.ConnectionString = dba.GetConnectionString() : connection.Open()
            command.Connection = connection

            SQLstr = "Select ucc_slno ,us_code ,to_char(ucd_stdate,'dd/MM/yyyy') StartDate,to_char(ucd_eddate,'dd/MM/yyyy') EndDate,ucc_status,cmc_slno,mh_code from( "
            SQLstr += "Select ucc_slno,us_code,ucd_stdate,ucd_eddate,ucc_status,cmc_slno,mh_code from UserCashShift "
            ' The open branch has no lower bound, so open shifts from earlier days are still
            ' returned.
            SQLstr += " Where ucd_stdate <=  to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            SQLstr += " And ucc_status='O'"
            SQLstr += " Union All "
            SQLstr += "Select ucc_slno,us_code,ucd_stdate,ucd_eddate,ucc_status,cmc_slno,mh_code from UserCashShift  "
            ' Closed shifts are limited to those that started between midnight today and 23:59:59
            ' today. The two branches cannot return the same row, because they require different
            ' ucc_status values.
            SQLstr += " Where ucd_stdate between trunc(sysdate) and  to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            SQLstr += " And ucc_status='C'"
            ' The user filter wraps both branches, so a single positional parameter serves the
            ' whole union. A null Usercode is sent as an empty string.
            SQLstr += " ) where us_code=? "
            command.Parameters.AddWithValue("?", If(Usercode, ""))

            command.CommandText = SQLstr
            Using odr As OleDbDataReader = command.ExecuteReader
                Fortable.Load(odr)
            End Using
            connection.Close()
            Return Fortable
        Catch ex As Exception
            Dim args(9) As String
            With dba
                args(0) = "Method : "
                args(1) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                args(2) = " : "
                args(3) = System.Reflection.MethodBase.GetCurrentMethod().Name
                args(4) = " , Exception: "
                args(5) = ex.Message
                args(6) = " Exception Path : "
                args(7) = HttpContext.Current.Request.RawUrl
                args(8) = " - "
                args(9) = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                .SaveTextToFile(String.Concat(args), ex, "", "")
                Return Nothing
            End With
        Finally
            command.Dispose() : connection.Dispose()
        End Try
    End Function

End Class
