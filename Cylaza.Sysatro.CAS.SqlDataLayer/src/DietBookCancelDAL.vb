' Reads and updates inpatient diet bookings and special-diet (NPO / no-food) records in an Oracle
' database over OleDb. Query results come back as DataTables and save outcomes as Booleans. Every
' method opens its own connection from AppSettings.GetConnectionString, builds SQL text with
' positional '?' markers, and disposes the command and connection in Finally, so calls share no
' connection state. The loaders scope diet rows to the session's hoCode and an inpatient number,
' while each save method runs all updates for its list in one transaction that commits only when
' every statement succeeds. Failures are logged through AppSettings.SaveTextToFile; the loaders
' then return Nothing, SaveDietBookCancel returns False and SaveNpoInform rethrows.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

''' <summary>
''' Holds no fields, so each call is independent. The methods read the session values hoCode and
''' UserCode through HttpContext.Current and so need a live web request.
''' </summary>
Public Class DietBookCancelDAL
    ''' <summary>
    ''' Returns unbilled booking detail rows for one inpatient as a UNION ALL of two shapes, sorted
    ''' by supply-time rank: rows naming a diet type with food-item columns blanked, and rows naming
    ''' a food item with diet-type columns blanked. fromPage "DC" excludes every cancelled row,
    ''' while any other value also keeps cancelled rows whose DBC_STOP is 'Y'. "NSB" keeps only
    ''' patient rows ('P') and, when ToDate is given, widens the single day of _DbDate to the range
    ''' _DbDate..ToDate.
    ''' </summary>
    Public Function LoadDietBookingList(_IpNo As String, _DbDate As DateTime, Optional fromPage As String = "", Optional ByVal ToDate As String = Nothing) As DataTable
        Dim dbCon As OleDbConnection = New OleDbConnection()
        Dim dbCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim AppSetings As AppSettings = New AppSettings()
        Dim strSQL As String = ""

        Try
            dbCon.ConnectionString = AppSetings.GetConnectionString()
            dbCon.Open()
            dbCmd.Connection = dbCon

            ' Both SELECTs must keep the same column count, order and compatible types for UNION
            ' ALL. Placeholders such as '' DB_FICODE and Null DBN_QTY fill the slots for columns
            ' that only the other half provides.
            strSQL = "  SELECT DIETBOOKINGMAST.DBD_DATE, DIETBOOKINGMAST.DBC_DIETCHANGE,"
            strSQL = strSQL & "         DECODE (DIETBOOKINGDETL.DBC_TYPE, "
            strSQL = strSQL & "                 'P', 'Patient', "
            strSQL = strSQL & "                 'B', 'By Stander ') "
            strSQL = strSQL & "            DBC_TYPE, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DT_CODE, "
            strSQL = strSQL & "         dietbookingdetl.cs_code, "
            strSQL = strSQL & "         '' DB_FICODE, "
            strSQL = strSQL & "         Null DBN_QTY, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DBC_CANCEL, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DBN_ORDER, "
            strSQL = strSQL & "         NVL(DIETBOOKINGDETL.DBC_STOP,'N') DBC_STOP, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DB_SLNO, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DBD_CANCELDATE, "
            strSQL = strSQL & "         '' FIC_DESC, "
            strSQL = strSQL & "         DTC_DESC, "
            strSQL = strSQL & " NVl(dietbookingmast.DBN_TOTALCALORY,'') TotalCalorie, "
            strSQL = strSQL & "         CSC_DESC, CanSupplytime.csc_rank "
            strSQL = strSQL & "    FROM DIETBOOKINGMAST, "
            strSQL = strSQL & "         DIETBOOKINGDETL, "
            strSQL = strSQL & "         DietType, "
            strSQL = strSQL & "         CanSupplytime "
            ' Inner joins to DietType and CanSupplytime drop any detail row whose DT_CODE or
            ' CS_CODE has no match, so rows with a null DT_CODE never appear in this half.
            strSQL = strSQL & "   WHERE DIETBOOKINGMAST.DB_SLNO = DIETBOOKINGDETL.DB_SLNO "
            strSQL = strSQL & "         AND dietbookingdetl.dt_code = DietType.dt_code "
            strSQL = strSQL & "         AND dietbookingdetl.cs_code = CanSupplytime.cs_code "
            strSQL = strSQL & "         AND DIETBOOKINGDETL.DBC_BILLED = 'N' "
            ' NVL turns a null DBC_CANCEL into 'N', so never-cancelled rows pass both variants of
            ' this filter.
            If fromPage <> "DC" Then
                strSQL = strSQL & " AND (NVL (DIETBOOKINGDETL.DBC_CANCEL, 'N') = 'N' OR DIETBOOKINGDETL.DBC_STOP = 'Y') "
            Else
                strSQL = strSQL & " AND (NVL (DIETBOOKINGDETL.DBC_CANCEL, 'N') = 'N') "
            End If
            strSQL = strSQL & "         AND dietbookingmast.DMC_MHCODE = ?"
            ' OleDb binds '?' markers by position, not by name, so each AddWithValue must run in
            ' the same order as its marker is appended. The full order is hoCode, IP_NO and the
            ' optional ToDate, then the same three again for the second SELECT. A null _IpNo is
            ' sent as an empty string.
            dbCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            strSQL = strSQL & "         AND DIETBOOKINGMAST.IP_NO = ?"
            dbCmd.Parameters.AddWithValue("?", If(_IpNo, ""))

            If fromPage = "NSB" Then
                ' In VB string comparison a Nothing ToDate equals "", so both mean no end date,
                ' and the query covers only the calendar day of _DbDate, from 00:00:00 to
                ' 23:59:59.
                If (ToDate = Nothing Or ToDate = "") Then
                    ' _DbDate is formatted with the invariant culture as dd/MM/yyyy so the text
                    ' always matches the to_date mask; its time of day is ignored.
                    strSQL = strSQL & "     AND DIETBOOKINGDETL.DBC_TYPE='P' AND DIETBOOKINGMAST.DBD_DATE between to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL = strSQL & "     AND  to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    ' ToDate is bound as text and joined to ' 23:59:59' inside SQL, so it must
                    ' already be in dd/MM/yyyy form. Text in any other form makes to_date raise an
                    ' error, which is logged and makes the method return Nothing.
                    strSQL = strSQL & " AND DIETBOOKINGDETL.DBC_TYPE='P' AND DIETBOOKINGMAST.DBD_DATE BETWEEN to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND to_date(? || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                    dbCmd.Parameters.AddWithValue("?", ToDate)
                End If

            Else
                strSQL = strSQL & "     AND DIETBOOKINGMAST.DBD_DATE between to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL = strSQL & "     AND  to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' The second half joins FOODITEM instead of DietType. Its filters copy the first
            ' half's and must be changed in step with them, or the two halves will select
            ' different rows.
            strSQL = strSQL & "    Union All "
            strSQL = strSQL & "    SELECT DIETBOOKINGMAST.DBD_DATE, DIETBOOKINGMAST.DBC_DIETCHANGE, "
            strSQL = strSQL & "         DECODE (DIETBOOKINGDETL.DBC_TYPE, "
            strSQL = strSQL & "                 'P', 'Patient', "
            strSQL = strSQL & "                 'B', 'By Stander ') "
            strSQL = strSQL & "            DBC_TYPE, "
            strSQL = strSQL & "         '' DT_CODE, "
            strSQL = strSQL & "         dietbookingdetl.cs_code, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DB_FICODE, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DBN_QTY, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DBC_CANCEL, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DBN_ORDER, "
            strSQL = strSQL & "         NVL(DIETBOOKINGDETL.DBC_STOP,'N') DBC_STOP, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DB_SLNO, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DBD_CANCELDATE, "
            strSQL = strSQL & "         FIC_DESC, "
            strSQL = strSQL & "         '' DTC_DESC, "
            strSQL = strSQL & " NVl(dietbookingmast.DBN_TOTALCALORY,'') TotalCalorie, "
            strSQL = strSQL & "         CSC_DESC, CanSupplytime.csc_rank "
            strSQL = strSQL & "    FROM DIETBOOKINGMAST, "
            strSQL = strSQL & "         DIETBOOKINGDETL, "
            strSQL = strSQL & "         FOODITEM, "
            strSQL = strSQL & "         CanSupplytime "
            strSQL = strSQL & "   WHERE DIETBOOKINGMAST.DB_SLNO = DIETBOOKINGDETL.DB_SLNO "
            ' Rows without a matching food item code, including a null DB_FICODE, fail this inner
            ' join and so appear only through the first half, if at all.
            strSQL = strSQL & "         AND DIETBOOKINGDETL.DB_FICODE = FOODITEM.fi_code "
            strSQL = strSQL & "         AND dietbookingdetl.cs_code = CanSupplytime.cs_code "
            strSQL = strSQL & "         AND DIETBOOKINGDETL.DBC_BILLED = 'N' "
            If fromPage <> "DC" Then
                strSQL = strSQL & " AND (NVL (DIETBOOKINGDETL.DBC_CANCEL, 'N') = 'N' OR DIETBOOKINGDETL.DBC_STOP = 'Y') "
            Else
                strSQL = strSQL & " AND (NVL (DIETBOOKINGDETL.DBC_CANCEL, 'N') = 'N') "
            End If

            strSQL = strSQL & "         AND dietbookingmast.DMC_MHCODE = ?"
            ' These two values bind the second SELECT's hoCode and IP_NO markers. Dropping them
            ' would shift every later value onto the wrong marker.
            dbCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            strSQL = strSQL & "         AND DIETBOOKINGMAST.IP_NO = ?"
            dbCmd.Parameters.AddWithValue("?", If(_IpNo, ""))
            If fromPage = "NSB" Then
                If (ToDate = Nothing Or ToDate = "") Then
                    strSQL = strSQL & "     AND DIETBOOKINGDETL.DBC_TYPE='P' AND DIETBOOKINGMAST.DBD_DATE between to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL = strSQL & "     AND  to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL = strSQL & " AND DIETBOOKINGDETL.DBC_TYPE='P' AND DIETBOOKINGMAST.DBD_DATE BETWEEN to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND to_date(? || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                    dbCmd.Parameters.AddWithValue("?", ToDate)
                End If

            Else
                strSQL = strSQL & "     AND DIETBOOKINGMAST.DBD_DATE between to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL = strSQL & "     AND  to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' An ORDER BY placed after UNION ALL sorts the combined result, which is why both
            ' halves expose csc_rank.
            strSQL = strSQL & "  order by csc_rank "

            dbCmd.CommandText = strSQL
            ' The DataTable is filled before the reader closes. Returning inside Using still
            ' disposes the reader, and Finally then disposes the command and connection.
            Using dr As OleDbDataReader = dbCmd.ExecuteReader()
                dt.Load(dr)
                Return dt
            End Using
        Catch ex As Exception
            ' Logging reads HttpContext.Current.Request. After logging, callers get Nothing
            ' instead of an exception and must check for it before using the table.
            AppSetings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name &
                                        " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the admission details of patient _PtNo from IPADMISS, limited to rows whose
    ''' ipc_status is null. If more than one such admission exists, more than one row comes back.
    ''' </summary>
    Public Function LoadPatDetails(_PtNo As String) As DataTable
        Dim dbCon As OleDbConnection = New OleDbConnection()
        Dim dbCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim AppSetings As AppSettings = New AppSettings()
        Dim strSQL As String = ""
        Try
            dbCon.ConnectionString = AppSetings.GetConnectionString()
            dbCon.Open()
            dbCmd.Connection = dbCon

            strSQL = " SELECT Ipd_Date, "
            ' A salutation alias without a dot gets one appended before the name, and INITCAP then
            ' capitalises each word: alias 'Mr' and name 'ABC' give 'Mr.Abc'. A null alias leaves
            ' just the name, because decode falls through to the null alias and Oracle's || skips
            ' nulls.
            strSQL = strSQL & "      INITCAP(decode(instr(SAC_ALIAS,'.'),0,sac_alias||'.',sac_alias)||Ptc_ptname) "
            strSQL = strSQL & "      ptc_ptname, "
            strSQL = strSQL & "      Ip_No, "
            strSQL = strSQL & "      ipadmiss.Do_Code, "
            strSQL = strSQL & "      RSC_DESC, "
            strSQL = strSQL & "      nurstation.nsc_desc, "
            strSQL = strSQL & "      bed.bdc_no, "
            ' Any sex code other than F or M, including null, becomes an empty string.
            strSQL = strSQL & "      DECODE (NVL (ptc_sex, 'N'),  'F', 'Female',  'M', 'Male',  '') ptc_sex,  "
            ' Each age part is added only when it is non-zero, so year 5, month 0 and day 3 give
            ' '5Y 3D ' with a trailing space. When all three are zero or null, the result is
            ' empty.
            strSQL = strSQL & "      DECODE (NVL (PTN_YEARAGE, 0), 0, '', PTN_YEARAGE || 'Y ') "
            strSQL = strSQL & "      || DECODE (NVL (PTN_MONTHAGE, 0), 0, '', PTN_MONTHAGE || 'M ') "
            strSQL = strSQL & "      || DECODE (NVL (PTN_DAYAGE, 0), 0, '', PTN_DAYAGE || 'D ') "
            strSQL = strSQL & "      AS PtAge, "
            strSQL = strSQL & "      PTD_DOB "
            strSQL = strSQL & "  FROM IPADMISS, "
            strSQL = strSQL & "       admnreason, "
            strSQL = strSQL & "       nurstation, "
            strSQL = strSQL & "       bed, "
            strSQL = strSQL & "       salutation "
            strSQL = strSQL & " WHERE     Pt_No = ? "
            dbCmd.Parameters.AddWithValue("?", If(_PtNo, ""))
            ' The (+) outer joins keep the admission row when the reason, bed, nursing station or
            ' salutation is missing, leaving those columns null.
            strSQL = strSQL & "       AND IPADMISS.rs_code = admnreason.rs_code(+) "
            strSQL = strSQL & "       AND ipadmiss.BD_CODE = bed.bd_code(+) "
            strSQL = strSQL & "       AND bed.ns_code = nurstation.ns_code(+) "
            strSQL = strSQL & "       AND IPADMISS.Sa_Code = salutation.Sa_Code(+) "
            strSQL = strSQL & "       AND ipc_status IS NULL "
            dbCmd.CommandText = strSQL
            Using dr As OleDbDataReader = dbCmd.ExecuteReader()
                dt.Load(dr)
                Return dt
            End Using
        Catch ex As Exception
            AppSetings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name &
                                          " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels the listed detail rows, each matched by DB_SLNO and DBN_ORDER, stamping sysdate and
    ''' the session's UserCode. When a booking has no active coded detail left, it cancels the
    ''' booking master as well. Returns True after commit; any failure rolls back every entry of the
    ''' list and returns False.
    ''' </summary>
    Public Function SaveDietBookCancel(_DietApprovallst As List(Of Core.DietBookCancelDto), _IpNo As String) As Boolean
        Dim tMyTrans As OleDbTransaction
        Dim dbCon As OleDbConnection = New OleDbConnection()
        Dim dbCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim AppSetings As AppSettings = New AppSettings()
        Dim strSQL As String = ""
        Try
            dbCon.ConnectionString = AppSetings.GetConnectionString()
            dbCon.Open()
            dbCmd.Connection = dbCon
            ' All updates share this transaction, so the count query below sees the cancellations
            ' made earlier in the same loop.
            tMyTrans = dbCon.BeginTransaction()
            dbCmd.Transaction = tMyTrans

            For Each dto As Core.DietBookCancelDto In _DietApprovallst
                strSQL = "UPDATE DIETBOOKINGDETL SET DBC_CANCEL = 'C', DBD_CANCELDATE = sysdate, DBC_CANUSCODE = ? WHERE  DB_SLNO = ? AND DBN_ORDER = ? "
                dbCmd.Parameters.Clear()
                dbCmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
                ' Prefixing "" turns DBSLNO into text, with Nothing becoming an empty string.
                dbCmd.Parameters.AddWithValue("?", "" & dto.DBSLNO)
                dbCmd.Parameters.AddWithValue("?", dto.DBNORDER)
                dbCmd.CommandText = strSQL
                dbCmd.ExecuteNonQuery()

                Dim nocode As Integer
                ' Counts the booking's detail rows still marked exactly 'N' that carry a diet type
                ' or food item code. Given two entries for the same booking, the first cancel
                ' leaves a count of 1 and skips the master step; the second leaves 0 and cancels
                ' the master.
                strSQL = "select count(*) from DIETBOOKINGDETL where dbc_cancel = 'N' and db_slno = ? "
                strSQL = strSQL & " and (DT_CODE is not null or DB_FICODE is not null) "
                dbCmd.Parameters.Clear()
                dbCmd.Parameters.AddWithValue("?", "" & dto.DBSLNO)
                dbCmd.CommandText = strSQL
                nocode = Convert.ToInt32(dbCmd.ExecuteScalar())

                ' A count of zero means no coded row of the booking is active, so the whole
                ' booking is cancelled and its auto-repeat is turned off.
                If (nocode < 1) Then
                    strSQL = "UPDATE dietbookingmast SET dbc_cancel = 'C', DBC_AUTOREPEATREQRD  = 'N' WHERE  DB_SLNO = ? "
                    dbCmd.Parameters.Clear()
                    dbCmd.Parameters.AddWithValue("?", "" & dto.DBSLNO)
                    dbCmd.CommandText = strSQL
                    dbCmd.ExecuteNonQuery()
                    ' For a diet-change booking dated later than today's midnight, auto-repeat is
                    ' switched back on for an earlier booking of the same inpatient. The subquery
                    ' takes the highest non-cancelled DB_SLNO with dbc_ReqToday 'N', after
                    ' excluding the overall highest such DB_SLNO whatever its cancel state. With
                    ' slnos 10, 11 and 12, where 12 was just cancelled, booking 11 is chosen.
                    If (dto.Dietchange = "Y" And dto.Dietdate > System.DateTime.Today) Then
                        strSQL = "update dietbookingmast set DBC_AUTOREPEATREQRD  = 'Y' where "
                        strSQL = strSQL & " db_slno = (select max(db_slno) from dietbookingmast where db_slno "
                        strSQL = strSQL & " not in (select max(db_slno) from dietbookingmast where  "
                        strSQL = strSQL & " ip_no = ? and  dbc_ReqToday = 'N') and ip_no = ? and dbc_ReqToday = 'N' and dbc_cancel = 'N') "
                        dbCmd.Parameters.Clear()
                        dbCmd.Parameters.AddWithValue("?", If(_IpNo, ""))
                        dbCmd.Parameters.AddWithValue("?", If(_IpNo, ""))
                        dbCmd.CommandText = strSQL
                        dbCmd.ExecuteNonQuery()
                    End If
                    ' Cancels the booking's remaining detail rows that have neither a diet type
                    ' nor a food item code, so no uncoded row stays active under a cancelled
                    ' master.
                    strSQL = "UPDATE DIETBOOKINGDETL SET dbc_cancel = 'C', DBD_CANCELDATE = sysdate, DBC_CANUSCODE = ? WHERE  DB_SLNO = ? and DT_CODE  is  null and DB_FICODE is  null"
                    dbCmd.Parameters.Clear()
                    dbCmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
                    dbCmd.Parameters.AddWithValue("?", "" & dto.DBSLNO)
                    dbCmd.CommandText = strSQL
                    dbCmd.ExecuteNonQuery()
                End If
            Next
            ' Commit runs only after every entry has succeeded. An empty list commits nothing and
            ' still returns True.
            tMyTrans.Commit()
            dbCon.Close()
            Return True
        Catch ex As Exception
            ' tMyTrans is Nothing when opening the connection or starting the transaction failed,
            ' so Rollback is called only when a transaction exists.
            If tMyTrans IsNot Nothing Then tMyTrans.Rollback()

            AppSetings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name &
                                         " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            dbCmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns unbilled diet-group detail rows for one inpatient, using the same fromPage, hoCode,
    ''' IP_NO and date rules as LoadDietBookingList. It runs a single SELECT joined to Dietgroup,
    ''' with renamed columns and no ordering. Renaming an alias renames the matching DataTable
    ''' column that callers read.
    ''' </summary>
    Public Function LoadDietGroupList(_IpNo As String, _DbDate As DateTime, Optional fromPage As String = "", Optional ByVal ToDate As String = Nothing) As DataTable
        Dim dbCon As OleDbConnection = New OleDbConnection()
        Dim dbCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim AppSetings As AppSettings = New AppSettings()
        Dim strSQL As String = ""

        Try
            dbCon.ConnectionString = AppSetings.GetConnectionString()
            dbCon.Open()
            dbCmd.Connection = dbCon

            strSQL = "  SELECT DIETBOOKINGMAST.DBD_DATE, "
            strSQL = strSQL & "         DECODE (DIETBOOKINGDETL.DBC_TYPE, "
            strSQL = strSQL & "                 'P', 'Patient', "
            strSQL = strSQL & "                 'B', 'By Stander ') "
            strSQL = strSQL & "            PersonType, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DG_CODE DgCode, "
            strSQL = strSQL & "         dietbookingdetl.cs_code, "
            strSQL = strSQL & "         '' DB_FICODE, "
            strSQL = strSQL & "         Null DBN_QTY, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DBC_cancel ItemCancel, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DBN_ORDER DgOrder, "
            strSQL = strSQL & "         NVL(DIETBOOKINGDETL.DBC_STOP,'N') DBC_STOP, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DB_SLNO DbSerialNo, "
            strSQL = strSQL & "         DIETBOOKINGDETL.DBD_CANCELDATE, "
            strSQL = strSQL & "         '' FIC_DESC, "
            strSQL = strSQL & "         DGC_DESC DgDesc, "
            ' ItemSlno is the constant '0', and DB_FICODE, DBN_QTY and FIC_DESC are empty, so
            ' every row carries these columns without values.
            strSQL = strSQL & " NVl(dietbookingmast.DBN_TOTALCALORY,'') TotalCalorie,'0' ItemSlno "
            strSQL = strSQL & "    FROM DIETBOOKINGMAST, "
            strSQL = strSQL & "         DIETBOOKINGDETL, "
            strSQL = strSQL & "         Dietgroup "
            strSQL = strSQL & "   WHERE DIETBOOKINGMAST.DB_SLNO = DIETBOOKINGDETL.DB_SLNO "
            ' This inner join leaves out detail rows without a matching DG_CODE, including rows
            ' whose code is null.
            strSQL = strSQL & "         AND dietbookingdetl.dg_code = Dietgroup.dg_code "
            strSQL = strSQL & "         AND DIETBOOKINGDETL.DBC_BILLED = 'N' "
            If fromPage <> "DC" Then
                strSQL = strSQL & " AND (NVL (DIETBOOKINGDETL.DBC_CANCEL, 'N') = 'N' OR DIETBOOKINGDETL.DBC_STOP = 'Y') "
            Else
                strSQL = strSQL & " AND (NVL (DIETBOOKINGDETL.DBC_CANCEL, 'N') = 'N') "
            End If
            strSQL = strSQL & "         AND dietbookingmast.DMC_MHCODE = ?"
            ' Markers bind by position here too: hoCode, then IP_NO, then ToDate only in the NSB
            ' range case.
            dbCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            strSQL = strSQL & "         AND DIETBOOKINGMAST.IP_NO = ?"
            dbCmd.Parameters.AddWithValue("?", If(_IpNo, ""))
            If fromPage = "NSB" Then
                If (ToDate = Nothing Or ToDate = "") Then
                    strSQL = strSQL & "     AND DIETBOOKINGDETL.DBC_TYPE='P' AND DIETBOOKINGMAST.DBD_DATE between to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    strSQL = strSQL & "     AND  to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Else
                    strSQL = strSQL & " AND DIETBOOKINGDETL.DBC_TYPE='P' AND DIETBOOKINGMAST.DBD_DATE BETWEEN to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') AND to_date(? || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                    dbCmd.Parameters.AddWithValue("?", ToDate)
                End If

            Else
                strSQL = strSQL & "     AND DIETBOOKINGMAST.DBD_DATE between to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL = strSQL & "     AND  to_date('" & _DbDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            dbCmd.CommandText = strSQL
            Using dr As OleDbDataReader = dbCmd.ExecuteReader()
                dt.Load(dr)
                Return dt
            End Using
        Catch ex As Exception
            AppSetings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name &
                                          " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists currently admitted patients whose latest special-diet record is dated within
    ''' Fromdate..Todate and has SDC_RESTART 'N', ordered by nursing station name. When both dates
    ''' are omitted, they take the same default value, so the range is that single day.
    ''' </summary>
    Public Function LoadNpoNofoodList(Optional Fromdate As Date = #12:00:00 AM#, Optional ByVal Todate As Date = #12:00:00 AM#,
                                       Optional NpoNofood As String = "") As DataTable

        Dim dbCon As OleDbConnection = New OleDbConnection()
        Dim dbCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable()
        Dim AppSetings As AppSettings = New AppSettings()
        Dim strSQL As String = ""

        Try
            dbCon.ConnectionString = AppSetings.GetConnectionString()
            dbCon.Open()
            dbCmd.Connection = dbCon
            ' The double-quoted aliases set the DataTable column names exactly, including case,
            ' and NPO_Started is text in a 12-hour AM/PM format rather than a date value. REPLACE
            ' strips any dot from the alias before one is added, so 'Mr.' and 'Mr' both give
            ' 'Mr.'. A null alias yields '.' followed by the name.
            strSQL = "" &
                              "SELECT DISTINCT Patient.pt_no ""Patient_ID"", " &
                              "  initcap(REPLACE(salutation.SAC_ALIAS,'.','') " &
                              "  || '.' " &
                              "  ||patient.PTC_PTNAME) ""Name"", " &
                              "  DECODE (NVL (patient.PTN_YEARAGE, 0), 0, '', patient.PTN_YEARAGE " &
                              "  || 'Y ') " &
                              "  || DECODE (NVL (patient.PTN_MONTHAGE, 0), 0, '', patient.PTN_MONTHAGE " &
                              "  || 'M ') " &
                              "  || DECODE (NVL (patient.PTN_DAYAGE, 0), 0, '', patient.PTN_DAYAGE " &
                              "  || 'D ') ""Age"", " &
                              "  DECODE( Patient.PTC_SEX, 'M', 'Male', 'F', 'Female', '' ) ""Gender"", " &
                              "  NURSTATION.NSC_DESC ""NS"", " &
                              "  BED.BDC_NO ""Bed"", " &
                              "  TO_CHAR(specialdiet.SDD_DATE,'DD/Mon/YYYY HH:MI:SS AM') ""NPO_Started"", " &
                              "  USERS.USC_NAME ""User"", specialdiet.ip_no ipno, specialdiet.SDC_INFORMED " &
                              "FROM ipadmiss, " &
                              "  nurstation, " &
                              "  bed, " &
                              "  patient, " &
                              "  specialdiet, " &
                              "  dietbookingmast, " &
                              "  salutation, " &
                              "  users " &
                              "WHERE specialdiet.ip_no= ipadmiss.ip_no " &
                              "AND dietbookingmast.ip_no(+) = specialdiet.ip_no " &
                              "AND specialdiet.SD_SLNO= " &
                              "  (SELECT MAX (sd.SD_SLNO) FROM SPECIALDIET sd WHERE sd.ip_no = specialdiet.ip_no " &
                              "  ) " &
                              "AND ipadmiss.pt_no         = patient.PT_NO " &
                              "AND ipadmiss.sa_code       = salutation.sa_code(+) " &
                              "AND ipadmiss.bd_code       = bed.bd_code(+) " &
                              "AND bed.NS_CODE            =nurstation.NS_CODE " &
                              "AND ipadmiss.IPD_DISC     IS NULL "
            ' 'Y' keeps records with SDC_NPO 'Y' and 'F' keeps those with 'F'. Any other value,
            ' including the default empty string, applies no SDC_NPO filter.
            If NpoNofood = "Y" Then
                strSQL = strSQL + "AND specialdiet.SDC_NPO    = 'Y' "
            ElseIf NpoNofood = "F" Then
                strSQL = strSQL + "AND specialdiet.SDC_NPO    = 'F' "
            End If
            ' The SD_SLNO = MAX subquery means an inpatient with several special-diet rows is
            ' listed only through the highest one, and only if that row passes every filter. The
            ' outer join to dietbookingmast can repeat a row once per booking; DISTINCT collapses
            ' the copies because no booking column is selected. Because NURSTATION and USERS are
            ' joined without (+), a patient without a bed, a bed without a station, or a record
            ' without a matching user is not listed. The range runs from Fromdate 00:00:00 to
            ' Todate 23:59:59, so a Todate before Fromdate matches nothing.
            strSQL = strSQL +
                     "AND specialdiet.SDC_RESTART='N' " &
                     "AND users.US_CODE          = specialdiet.US_CODE " &
                     "AND NURSTATION.NS_CODE    IN " &
                     "  (SELECT NS_CODE FROM NURSTATION) " &
                     " AND specialdiet.SDD_DATE BETWEEN " &
                     " TO_DATE ('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND " &
                     " TO_DATE ('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') " &
                     "ORDER BY NURSTATION.NSC_DESC"

            dbCmd.CommandText = strSQL

            Using dr As OleDbDataReader = dbCmd.ExecuteReader()
                dt.Load(dr)
                Return dt
            End Using
        Catch ex As Exception
            AppSetings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name &
                                          " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes each entry's Mark into SDC_INFORMED of the special-diet row with the highest SD_SLNO
    ''' for its IP number, all in one transaction. A failure is rolled back, logged and then
    ''' rethrown inside a new Exception instead of being returned as False.
    ''' </summary>
    Public Function SaveNpoInform(npolist As List(Of Core.Npoinform)) As Boolean
        Dim AppSetings As AppSettings = New AppSettings()
        Dim tMyTrans As OleDbTransaction
        Dim dbCmd As OleDbCommand = New OleDbCommand()
        Dim dbCon As OleDbConnection = New OleDbConnection()
        Dim strSQL As String = ""
        Dim Updateflg As Boolean = False

        Try
            dbCon.ConnectionString = AppSetings.GetConnectionString()
            dbCon.Open()
            dbCmd.Connection = dbCon
            tMyTrans = dbCon.BeginTransaction()
            dbCmd.Transaction = tMyTrans

            For Each nolst As Core.Npoinform In npolist
                With nolst
                    strSQL = " UPDATE specialdiet SET SDC_INFORMED = ? "
                    ' Only the highest SD_SLNO for each IP is touched, which is the row
                    ' LoadNpoNofoodList reports. An IP with no special-diet rows makes the
                    ' subquery null, so nothing is updated.
                    strSQL = strSQL + " where  SD_SLNO =  (select max(SD_SLNO) from specialdiet where ip_no = ?) "
                    dbCmd.Parameters.Clear()
                    dbCmd.Parameters.AddWithValue("?", "" & .Mark)
                    dbCmd.Parameters.AddWithValue("?", "" & .ipno)

                    dbCmd.CommandText = strSQL
                    ' The row count from ExecuteNonQuery converts to Boolean, with 0 giving False
                    ' and any other count True. The flag is overwritten on each pass, so only the
                    ' last entry decides the result: entries updating 1, 1 and 0 rows return
                    ' False. An empty list also returns False.
                    Updateflg = dbCmd.ExecuteNonQuery
                End With
            Next

            tMyTrans.Commit()
            dbCon.Close()
            Return Updateflg
        Catch ex As Exception
            If tMyTrans IsNot Nothing Then tMyTrans.Rollback()
            AppSetings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name &
                                         " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The caught exception is kept as InnerException, so callers still see the cause after
            ' the rollback.
            Throw New Exception("Failed ", ex)
        Finally
            dbCmd.Dispose()
            dbCon.Dispose()
        End Try
    End Function
End Class
