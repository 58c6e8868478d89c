' Reads radiology dashboard figures from an Oracle database through OLE DB: scan counts for last
' week, this week and today (overall or per equipment type), the active equipment types of a
' category, day or week labels for a chart axis, and the five most frequent procedures. Every
' method follows one pattern: it opens its own connection from AppSettings, builds SQL text with
' positional ? markers, fills a DataTable from a reader and closes the connection in Finally. No
' state is kept between calls, so the methods can be called in any order. On an exception the
' method logs it through AppSettings.SaveTextToFile and returns Nothing rather than rethrowing, so
' callers must test for Nothing.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Math
Imports Cylaza.Sysatro.CAS.CoreComponent
Imports Cylaza.Sysatro.CAS.CoreComponent.CoreBO
Partial Public Class RadiologyDAL

    ''' <summary>
    ''' Returns one row for the given SRC_MHCODE, built by cross-joining three single-row COUNT
    ''' subqueries (last week, this week, today). Because an aggregate with no GROUP BY always
    ''' yields one row, the join yields exactly one row even when no scans match, with counts of
    ''' zero.
    ''' </summary>
    Public Function GetDataForRightDashboard(ByVal MhCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim ResultDataTable As New DataTable
        Dim cmdToExecute As OleDbCommand
        Dim cnnDB As New OleDbConnection
        cmdToExecute = New OleDbCommand
        Dim CmdText As String = ""
        Try
            ' Each call opens a fresh connection from the configured string and closes it before
            ' returning; no connection is held by the class.
            cnnDB.ConnectionString = objAppSettings.GetConnectionString()
            cnnDB.Open()
            cmdToExecute.Connection = cnnDB
            CmdText = " SELECT TEMPTABLE.*, "
            ' ACTVALUE is the size of the change and SIGNVALUE its direction; a change of exactly
            ' zero gets 'POS', because SIGN(0) is 0 and not below zero.
            CmdText &= "       ABS (CHNGEPER) ACTVALUE, "
            CmdText &= "       (CASE WHEN SIGN (CHNGEPER) < 0 THEN 'NEG' ELSE 'POS' END) SIGNVALUE "
            CmdText &= "  FROM (SELECT WEEKNAME, "
            CmdText &= "               LCNT, "
            CmdText &= "               TCNT, "
            ' Percentage change from last week to this week, rounded to two places. With LCNT 40
            ' and TCNT 50 it is (10/40)*100 = 25; with TCNT 30 it is -25. When LCNT is 0 the
            ' divisor becomes 1 to avoid division by zero, so TCNT 3 gives 300.
            CmdText &= "               ROUND ( ( ( (TCNT - LCNT) / (((CASE WHEN (LCNT) = 0 THEN 1 ELSE LCNT END)))) * 100), 2) CHNGEPER ,TODAYS,TOCNT "
            CmdText &= "          FROM (SELECT A.WEEKNAME WEEKNAME, A.TESTCNT LCNT, B.TESTCNT TCNT,C.TODAYS,C.TOCNT "
            CmdText &= "                  FROM (SELECT 'Orders' WEEKNAME, COUNT (bmc_slno) TESTCNT "
            CmdText &= "                          FROM SCANRESULT "
            ' Last week runs from Sunday to Saturday. NEXT_DAY returns the first named day
            ' strictly after its argument: on a Wednesday, SYSDATE-14 is a Wednesday and its next
            ' Sunday is 10 days ago; SYSDATE-7's next Saturday is 4 days ago, and +1 makes the
            ' bound exclusive at midnight starting the Sunday 3 days ago. On a Sunday the window
            ' is exactly the previous seven days.
            CmdText &= "                         WHERE SCAN_DATE >= "
            ' NEXT_DAY resolves 'SUN' and 'SAT' using the session's date language, so these
            ' literals assume English day names.
            CmdText &= "                                  TRUNC (NEXT_DAY (SYSDATE - 14, 'SUN')) "
            CmdText &= "                               AND SCAN_DATE < "
            CmdText &= "                                      TRUNC (NEXT_DAY (SYSDATE - 7, 'SAT')+1) "
            ' A null SCAN_ENTERED is treated as 'N', so only scans explicitly marked 'Y' are
            ' counted.
            CmdText &= "                               AND NVL (SCAN_ENTERED, 'N') = 'Y' "
            CmdText &= "                               AND SRC_MHCODE = ?) A, "
            ' This subquery counts every row with COUNT(*), while the last-week one counts only
            ' rows whose bmc_slno is not null.
            CmdText &= "                       (SELECT 'Orders' WEEKNAME, COUNT (*) TESTCNT "
            CmdText &= "                          FROM SCANRESULT "
            CmdText &= "                         WHERE SCAN_DATE >= "
            ' This week starts at the Sunday reached from SYSDATE-7 (3 days ago on a Wednesday,
            ' today on a Sunday) and ends before midnight following this coming Saturday, so it
            ' includes days not yet reached.
            CmdText &= "                                  TRUNC (NEXT_DAY (SYSDATE - 7, 'SUN')) "
            CmdText &= "                               AND SCAN_DATE < "
            CmdText &= "                                      TRUNC (NEXT_DAY (SYSDATE, 'SAT'))+1 "
            CmdText &= "                               AND NVL (SCAN_ENTERED, 'N') = 'Y' "
            CmdText &= "                               AND SRC_MHCODE = ?) B,  "
            ' The q'[...]' quoting lets the label contain an apostrophe without doubling it.
            CmdText &= "                                (SELECT q'[Today's]' TODAYS, COUNT (*) TOCNT "
            CmdText &= "                          FROM SCANRESULT "
            CmdText &= "                         WHERE SCAN_DATE >= "
            ' Today is the half-open range from midnight today to midnight tomorrow, so any time
            ' of day matches.
            CmdText &= "                                  TRUNC ((SYSDATE)) "
            CmdText &= "                               AND SCAN_DATE < "
            CmdText &= "                                      TRUNC (SYSDATE) +1 "
            CmdText &= "                               AND NVL (SCAN_ENTERED, 'N') = 'Y' "
            CmdText &= "                               AND SRC_MHCODE = ?) C) "
            CmdText &= "                        ) TEMPTABLE "
            cmdToExecute.CommandText = CmdText
            ' OLE DB binds ? markers by position, not by name, so these three values must stay in
            ' the same order as the markers. A null MhCode is sent as an empty string instead of
            ' DBNull.
            cmdToExecute.Parameters.AddWithValue("MhCode1", If(MhCode, ""))
            cmdToExecute.Parameters.AddWithValue("MhCode2", If(MhCode, ""))
            cmdToExecute.Parameters.AddWithValue("MhCode3", If(MhCode, ""))
            ' Load reads all rows into the table; the Using block closes the reader before the
            ' connection is closed.
            Using dtrResult As OleDbDataReader = cmdToExecute.ExecuteReader()
                ResultDataTable.Load(dtrResult)
            End Using
            ' The connection is closed here on success and closed again in Finally; calling Close
            ' on a closed OleDbConnection does not throw.
            cnnDB.Close()
            dtResult = ResultDataTable

        Catch excep As Exception
            ' The log text includes the type and method names, the exception message and the raw
            ' URL of the current web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & excep.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, excep, "", "")
            dtResult = Nothing
        Finally
            cnnDB.Close()
            cmdToExecute.Dispose()
            cnnDB.Dispose()
            objAppSettings = Nothing
        End Try
        Return dtResult
    End Function
    ''' <summary>
    ''' Lists the equipment types whose CATEGORY equals cModule, as code and name pairs, for example
    ''' to fill a selection list.
    ''' </summary>
    Public Function GetMachineTypes(ByVal cModule As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim ResultDataTable As New DataTable
        Dim cmdToExecute As OleDbCommand
        Dim cnnDB As New OleDbConnection
        cmdToExecute = New OleDbCommand
        Dim CmdText As String = ""
        Try
            cnnDB.ConnectionString = objAppSettings.GetConnectionString()
            cnnDB.Open()
            cmdToExecute.Connection = cnnDB
            ' Null EQ_STATUS counts as inactive, so only types marked 'Y' are returned, sorted by
            ' name; an unknown category returns an empty table, not Nothing.
            CmdText = "SELECT EQ_TYPE_CODE,EQ_TYPE FROM EQUIPMENT_TYPES WHERE CATEGORY=?" & " AND NVL(EQ_STATUS,'N')='Y'" & " ORDER BY EQ_TYPE ASC"
            cmdToExecute.CommandText = CmdText
            cmdToExecute.Parameters.AddWithValue("cModule", If(cModule, ""))
            Using dtrResult As OleDbDataReader = cmdToExecute.ExecuteReader()
                ResultDataTable.Load(dtrResult)
            End Using
            cnnDB.Close()
            dtResult = ResultDataTable

        Catch excep As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & excep.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, excep, "", "")
            dtResult = Nothing
        Finally
            cnnDB.Close()
            cmdToExecute.Dispose()
            cnnDB.Dispose()
            objAppSettings = Nothing
        End Try
        Return dtResult
    End Function
    ''' <summary>
    ''' Same single-row shape as the overall dashboard query, but counts only scans done on
    ''' equipment of one type in category 'R'. It returns LCNT, TCNT, CHNGEPER, TOCNT and ORDNAME,
    ''' plus ACTVALUE and SIGNVALUE, and has no WEEKNAME column.
    ''' </summary>
    Public Function GetDataForMachineType(ByVal EqTypeCode As String, ByVal MhCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim ResultDataTable As New DataTable
        Dim cmdToExecute As OleDbCommand
        Dim cnnDB As New OleDbConnection
        cmdToExecute = New OleDbCommand
        Dim CmdText As String = ""
        Try
            cnnDB.ConnectionString = objAppSettings.GetConnectionString()
            cnnDB.Open()
            cmdToExecute.Connection = cnnDB
            CmdText = " SELECT TEMPTABLE.*, "
            CmdText &= "       ABS (CHNGEPER) ACTVALUE, "
            CmdText &= "       (CASE WHEN SIGN (CHNGEPER) < 0 THEN 'NEG' ELSE 'POS' END) SIGNVALUE "
            CmdText &= "  FROM (SELECT LCNT, "
            CmdText &= "               TCNT, "
            CmdText &= "               ROUND ( "
            CmdText &= "                  ( ( (TCNT - LCNT) "
            CmdText &= "                     / (((CASE WHEN (LCNT) = 0 THEN 1 ELSE LCNT END)))) "
            CmdText &= "                   * 100), "
            CmdText &= "                  2) "
            CmdText &= "                  CHNGEPER,TOCNT,ORDNAME "
            ' The three aggregate subqueries are cross-joined, so the result is one row even when
            ' the type code matches nothing.
            CmdText &= "          FROM (SELECT LASTWEEK.LCNT, THISWEEK.TCNT,TODAY.ORDNAME, TODAY.TOCNT "
            CmdText &= "                  FROM (SELECT COUNT (bmc_slno) LCNT "
            CmdText &= "                          FROM SCANRESULT, EQUIPMENTS, EQUIPMENT_TYPES "
            ' Each scan reaches its type through SRC_EQCODE to EQUIPMENTS and then EQ_TYPE_CODE,
            ' so scans whose equipment code has no EQUIPMENTS row are not counted.
            CmdText &= "                         WHERE SCANRESULT.SRC_EQCODE = EQUIPMENTS.EQ_CODE "
            CmdText &= "                               AND EQUIPMENTS.EQ_TYPE_CODE = "
            CmdText &= "                                      EQUIPMENT_TYPES.EQ_TYPE_CODE "
            CmdText &= "                               AND EQUIPMENT_TYPES.EQ_TYPE_CODE = ? "
            CmdText &= "                               AND EQUIPMENT_TYPES.CATEGORY = 'R' "
            CmdText &= "                               AND SCAN_DATE >= "
            ' The week windows match those of GetDataForRightDashboard, so the two sets of figures
            ' cover the same days.
            CmdText &= "                                      TRUNC (NEXT_DAY (SYSDATE - 14, 'SUN')) "
            CmdText &= "                               AND SCAN_DATE < "
            CmdText &= "                                      TRUNC (NEXT_DAY (SYSDATE - 7, 'SAT'))+1"
            CmdText &= "                               AND NVL (SCAN_ENTERED, 'N') = 'Y' "
            CmdText &= "                               AND SRC_MHCODE = ?) LASTWEEK, "
            CmdText &= "                       (SELECT COUNT (bmc_slno) TCNT "
            CmdText &= "                          FROM SCANRESULT, EQUIPMENTS, EQUIPMENT_TYPES "
            CmdText &= "                         WHERE SCANRESULT.SRC_EQCODE = EQUIPMENTS.EQ_CODE "
            CmdText &= "                               AND EQUIPMENTS.EQ_TYPE_CODE = "
            CmdText &= "                                      EQUIPMENT_TYPES.EQ_TYPE_CODE "
            CmdText &= "                               AND EQUIPMENT_TYPES.EQ_TYPE_CODE = ? "
            CmdText &= "                               AND EQUIPMENT_TYPES.CATEGORY = 'R' "
            CmdText &= "                               AND SCAN_DATE >= "
            CmdText &= "                                      TRUNC (NEXT_DAY (SYSDATE - 7, 'SUN')) "
            CmdText &= "                               AND SCAN_DATE < "
            CmdText &= "                                      TRUNC (NEXT_DAY (SYSDATE, 'SAT'))+1 "
            CmdText &= "                               AND NVL (SCAN_ENTERED, 'N') = 'Y' "
            CmdText &= "                               AND SRC_MHCODE = ?) THISWEEK,"
            CmdText &= "                             (SELECT q'[Today's]' ORDNAME, COUNT (bmc_slno) TOCNT "
            CmdText &= "                          FROM SCANRESULT, EQUIPMENTS, EQUIPMENT_TYPES "
            CmdText &= "                         WHERE SCANRESULT.SRC_EQCODE = EQUIPMENTS.EQ_CODE "
            CmdText &= "                               AND EQUIPMENTS.EQ_TYPE_CODE = "
            CmdText &= "                                      EQUIPMENT_TYPES.EQ_TYPE_CODE "
            CmdText &= "                               AND EQUIPMENT_TYPES.EQ_TYPE_CODE = ? "
            CmdText &= "                               AND EQUIPMENT_TYPES.CATEGORY = 'R' "
            CmdText &= "                               AND SCAN_DATE >= "
            CmdText &= "                                      TRUNC ( (SYSDATE)) "
            CmdText &= "                               AND SCAN_DATE < "
            CmdText &= "                                      TRUNC ( (SYSDATE))+1 "
            CmdText &= "                               AND NVL (SCAN_ENTERED, 'N') = 'Y' "
            CmdText &= "                               AND SRC_MHCODE = ?)TODAY "
            CmdText &= ")) TEMPTABLE "
            cmdToExecute.CommandText = CmdText
            ' The markers alternate type code and MhCode inside each subquery, so the values are
            ' added in that same alternating order three times; reordering them would swap the
            ' filters.
            cmdToExecute.Parameters.AddWithValue("EqTypeCode1", If(EqTypeCode, ""))
            cmdToExecute.Parameters.AddWithValue("MhCode1", If(MhCode, ""))
            cmdToExecute.Parameters.AddWithValue("EqTypeCode2", If(EqTypeCode, ""))
            cmdToExecute.Parameters.AddWithValue("MhCode2", If(MhCode, ""))
            cmdToExecute.Parameters.AddWithValue("EqTypeCode3", If(EqTypeCode, ""))
            cmdToExecute.Parameters.AddWithValue("MhCode3", If(MhCode, ""))
            Using dtrResult As OleDbDataReader = cmdToExecute.ExecuteReader()
                ResultDataTable.Load(dtrResult)
            End Using
            cnnDB.Close()
            dtResult = ResultDataTable

        Catch excep As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & excep.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, excep, "", "")
            dtResult = Nothing
        Finally
            cnnDB.Close()
            cmdToExecute.Dispose()
            cnnDB.Dispose()
            objAppSettings = Nothing
        End Try
        Return dtResult
    End Function

    ''' <summary>
    ''' Builds axis labels with no table data, using only DUAL and SYSDATE. "W" gives the seven
    ''' previous days and "M" the five Sunday-start weeks ending with the current one.
    ''' </summary>
    Public Function GetTimeForData(ByVal Type As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim ResultDataTable As New DataTable
        Dim cmdToExecute As OleDbCommand
        Dim cnnDB As New OleDbConnection
        cmdToExecute = New OleDbCommand
        Dim CmdText As String = ""
        Try
            cnnDB.ConnectionString = objAppSettings.GetConnectionString()
            cnnDB.Open()
            cmdToExecute.Connection = cnnDB
            ' Any Type other than "W" or "M" leaves CmdText empty, so ExecuteReader throws, the
            ' error is logged and Nothing is returned.
            Select Case Type
                Case "W"
                    ' CONNECT BY LEVEL <= 7 produces rows n = 1 to 7, each dated today minus n:
                    ' yesterday for n = 1 and seven days ago for n = 7; today itself is not
                    ' included.
                    CmdText &= "SELECT LEVEL n, "
                    CmdText &= "       TRUNC (SYSDATE) - Level AS WEEKSTARTDATE,  "
                    CmdText &= "         '' Week,  "
                    CmdText &= "         TO_CHAR (TRUNC (SYSDATE) - Level, 'Mon DD') DispDate  "
                    CmdText &= "      FROM DUAL "
                    ' Sorting on n in descending order puts the oldest day first, so labels read
                    ' from left to right in time.
                    CmdText &= "CONNECT BY LEVEL <=7 order by 1 desc "
                Case "M"
                    ' Each row takes the Sunday after SYSDATE minus 35, 28, 21, 14 or 7 days,
                    ' which gives five consecutive Sundays; Week 5's start is the same Sunday that
                    ' begins "this week" in the count queries. DispDate shows that Sunday and the
                    ' following Saturday, as in "Mon DD-Mon DD".
                    CmdText = " SELECT TRUNC(NEXT_DAY (SYSDATE - 35, 'SUN')) WEEKSTARTDATE, "
                    CmdText &= "       'Week 1' Week, "
                    CmdText &= "          TO_CHAR (NEXT_DAY (SYSDATE - 35, 'SUN'), 'Mon DD') "
                    CmdText &= "       || '-' "
                    CmdText &= "       || TO_CHAR (NEXT_DAY (SYSDATE - 35, 'SUN') + 6, 'Mon DD') "
                    CmdText &= "          DispDate "
                    CmdText &= "  FROM DUAL "
                    CmdText &= "UNION ALL "
                    CmdText &= "SELECT TRUNC(NEXT_DAY (SYSDATE - 28, 'SUN')) WEEKSTARTDATE, "
                    CmdText &= "       'Week 2' Week, "
                    CmdText &= "          TO_CHAR (NEXT_DAY (SYSDATE - 28, 'SUN'), 'Mon DD') "
                    CmdText &= "       || '-' "
                    CmdText &= "       || TO_CHAR (NEXT_DAY (SYSDATE - 28, 'SUN') + 6, 'Mon DD') "
                    CmdText &= "          DispDate "
                    CmdText &= "  FROM DUAL "
                    CmdText &= "UNION ALL "
                    CmdText &= "SELECT TRUNC(NEXT_DAY (SYSDATE - 21, 'SUN')) WEEKSTARTDATE, "
                    CmdText &= "       'Week 3' Week, "
                    CmdText &= "          TO_CHAR (NEXT_DAY (SYSDATE - 21, 'SUN'), 'Mon DD') "
                    CmdText &= "       || '-' "
                    CmdText &= "       || TO_CHAR (NEXT_DAY (SYSDATE - 21, 'SUN') + 6, 'Mon DD') "
                    CmdText &= "          DispDate "
                    CmdText &= "  FROM DUAL "
                    CmdText &= "UNION ALL "
                    CmdText &= "SELECT TRUNC(NEXT_DAY (SYSDATE - 14, 'SUN')) WEEKSTARTDATE, "
                    CmdText &= "       'Week 4' Week, "
                    CmdText &= "          TO_CHAR (NEXT_DAY (SYSDATE - 14, 'SUN'), 'Mon DD') "
                    CmdText &= "       || '-' "
                    CmdText &= "       || TO_CHAR (NEXT_DAY (SYSDATE - 14, 'SUN') + 6, 'Mon DD') "
                    CmdText &= "          DispDate "
                    CmdText &= "  FROM DUAL "
                    CmdText &= "UNION ALL "
                    CmdText &= "SELECT TRUNC(NEXT_DAY (SYSDATE - 7, 'SUN')) WEEKSTARTDATE, "
                    CmdText &= "       'Week 5' Week, "
                    CmdText &= "          TO_CHAR (NEXT_DAY (SYSDATE - 7, 'SUN'), 'Mon DD') "
                    CmdText &= "       || '-' "
                    CmdText &= "       || TO_CHAR (NEXT_DAY (SYSDATE - 7, 'SUN') + 6, 'Mon DD') "
                    CmdText &= "          DispDate "
                    CmdText &= "  FROM DUAL "
                    ' Ordering by WEEKSTARTDATE keeps Week 1 to Week 5 in date order whatever
                    ' order UNION ALL returns.
                    CmdText &= "ORDER BY 1 ASC "
            End Select

            cmdToExecute.CommandText = CmdText
            Using dtrResult As OleDbDataReader = cmdToExecute.ExecuteReader()
                ResultDataTable.Load(dtrResult)
            End Using
            cnnDB.Close()
            dtResult = ResultDataTable

        Catch excep As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & excep.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, excep, "", "")
            dtResult = Nothing
        Finally
            cnnDB.Close()
            cmdToExecute.Dispose()
            cnnDB.Dispose()
            objAppSettings = Nothing
        End Try
        Return dtResult
    End Function
    ''' <summary>
    ''' Returns up to five procedures with the most entered scans for the MhCode, each with its
    ''' code, description, count and a 12-character alias. Type "W" looks back 7 days and "M" 30
    ''' days, both up to the end of today.
    ''' </summary>
    Public Function GetTopProcedures(ByVal MhCode As String, ByVal dFDate As DateTime, ByVal Type As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim ResultDataTable As New DataTable
        Dim cmdToExecute As OleDbCommand
        Dim cnnDB As New OleDbConnection
        cmdToExecute = New OleDbCommand
        Dim CmdText As String = ""
        Try
            cnnDB.ConnectionString = objAppSettings.GetConnectionString()
            cnnDB.Open()
            cmdToExecute.Connection = cnnDB
            Select Case Type
                Case "W"
                    CmdText = " SELECT PD_CODE, PRONAME, TESTCNT,EQALIAS "
                    CmdText &= "  FROM (  SELECT PD_CODE, PRONAME, EQALIAS, COUNT (PD_CODE) TESTCNT "
                    CmdText &= "            FROM (SELECT SCANRESULT.PD_CODE , "
                    CmdText &= "                         PRODESCRIPTION.PDC_DESC PRONAME, "
                    CmdText &= "                         BILLMAST.BMD_DATE, "
                    ' Oracle treats a SUBSTR start of 0 as 1, so EQALIAS is the first 12
                    ' characters of the description.
                    CmdText &= "                         SUBSTR (PRODESCRIPTION.PDC_DESC, 0, 12) EQALIAS "
                    CmdText &= "                    FROM SCANRESULT, BILLMAST, PRODESCRIPTION "
                    ' Scans are inner-joined to BILLMAST and PRODESCRIPTION, so a scan without a
                    ' matching bill or procedure description is left out of the counts.
                    CmdText &= "                   WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                    CmdText &= "                         AND SCANRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
                    ' From midnight seven days ago to the end of today, which is eight calendar
                    ' days in all.
                    CmdText &= "                         AND SCAN_DATE >=  TRUNC (SYSDATE - 7) "
                    CmdText &= "                         AND SCAN_DATE <  TRUNC (SYSDATE)+1 "
                    CmdText &= "                         AND NVL (SCAN_ENTERED, 'N') = 'Y' "
                    CmdText &= "                         AND SRC_MHCODE = ?) TEMPTABLE "
                    CmdText &= "        GROUP BY PRONAME, EQALIAS,PD_CODE "
                    CmdText &= "        ORDER BY TESTCNT DESC) "
                    ' ROWNUM is applied to the already sorted inner result, so this keeps the five
                    ' highest counts; procedures tied at the fifth place are cut arbitrarily.
                    CmdText &= " WHERE ROWNUM <= 5 "
                    ' The single ? marker gets its value inside each branch, so an unmatched Type
                    ' adds neither text nor parameter.
                    cmdToExecute.Parameters.AddWithValue("MhCode", If(MhCode, ""))
                Case "M"
                    CmdText = " SELECT PD_CODE, PRONAME, TESTCNT,EQALIAS "
                    CmdText &= "  FROM (  SELECT PD_CODE, PRONAME, EQALIAS, COUNT (PD_CODE) TESTCNT "
                    CmdText &= "            FROM (SELECT SCANRESULT.PD_CODE , "
                    CmdText &= "                         PRODESCRIPTION.PDC_DESC PRONAME, "
                    CmdText &= "                         BILLMAST.BMD_DATE, "
                    CmdText &= "                         SUBSTR (PRODESCRIPTION.PDC_DESC, 0, 12) EQALIAS "
                    CmdText &= "                    FROM SCANRESULT, BILLMAST, PRODESCRIPTION "
                    CmdText &= "                   WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                    CmdText &= "                         AND SCANRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
                    ' From midnight 30 days ago to the end of today, which is 31 calendar days.
                    CmdText &= "                         AND SCAN_DATE >=  TRUNC (SYSDATE - 30) "
                    CmdText &= "                         AND SCAN_DATE <  TRUNC (SYSDATE)+1 "
                    CmdText &= "                         AND NVL (SCAN_ENTERED, 'N') = 'Y' "
                    CmdText &= "                         AND SRC_MHCODE = ?) TEMPTABLE "
                    CmdText &= "        GROUP BY PRONAME, EQALIAS,PD_CODE "
                    CmdText &= "        ORDER BY TESTCNT DESC) "
                    CmdText &= " WHERE ROWNUM <= 5 "
                    cmdToExecute.Parameters.AddWithValue("MhCode", If(MhCode, ""))

            End Select
            ' With a Type other than "W" or "M" the command text is empty, execution throws, and
            ' the method logs the error and returns Nothing.
            cmdToExecute.CommandText = CmdText
            Using dtrResult As OleDbDataReader = cmdToExecute.ExecuteReader()
                ResultDataTable.Load(dtrResult)
            End Using
            cnnDB.Close()
            dtResult = ResultDataTable

        Catch excep As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & excep.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, excep, "", "")
            dtResult = Nothing
        Finally
            cnnDB.Close()
            cmdToExecute.Dispose()
            cnnDB.Dispose()
            objAppSettings = Nothing
        End Try
        Return dtResult
    End Function
End Class
