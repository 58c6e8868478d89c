' Classifies items into A, B and C bands by sales value and suggests stock and reorder levels from
' billed quantities, reading from an Oracle database through OLE DB. It also writes chosen classes
' back with one audit row per item, and reads dashboard settings and a user's group key. Each
' public method opens its own connection from AppSettings and binds values as positional "?"
' parameters in the order they appear in the SQL text. Category filters arrive as one
' comma-separated string, which SplitCodeList turns into one bound value per code. Read methods
' return a filled DataTable, or Nothing after logging the exception together with the current HTTP
' request's raw URL.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Linq
Imports System.Web

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Turns a list such as " 'A''B' , C" into the codes "A'B" and "C". Each part is trimmed, and a
    ''' part wrapped in single quotes loses those quotes and has each doubled quote collapsed to
    ''' one. A null list is treated as empty. Split always returns at least one element, so an empty
    ''' list gives one empty code and the callers never build an empty IN ().
    ''' </summary>
    Private Shared Function SplitCodeList(ByVal CodeList As String) As List(Of String)
        Dim Codes As New List(Of String)
        For Each Part As String In If(CodeList, "").Split(","c)
            Dim Code As String = Part.Trim()
            ' The length check keeps a lone "'" from reaching Substring with a negative length,
            ' which would throw.
            If Code.Length >= 2 AndAlso Code.StartsWith("'") AndAlso Code.EndsWith("'") Then
                Code = Code.Substring(1, Code.Length - 2).Replace("''", "'")
            End If
            Codes.Add(Code)
        Next
        Return Codes
    End Function



    ''' <summary>
    ''' Groups SISMEDDETL sale lines by item for one store and a date range. The innermost query
    ''' sums quantity and quantity × ITN_PRATE as AMOUNT, and takes MIN of each stock level and of
    ''' the store's PSTPARAM thresholds. The middle query assigns the class, and the outer query
    ''' sorts by category and description. Returns Nothing on any error.
    ''' </summary>
    Public Function GetItemsByAbcClassForUpdate(ByVal StoreCode As String, ByVal MedCat As String _
    , ByVal FromDate As Date, ByVal ToDate As Date) As DataTable


        Dim ABCClassTable As New DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ADOCmd As New OleDbCommand
        Dim ADOCon As New OleDbConnection

        Dim SQL As String = ""

        Try
            ADOCon.ConnectionString = ObjAppSettings.GetConnectionString()
            ADOCon.Open()
            ADOCmd.Connection = ADOCon

            SQL = "Select ITC_DESC, ITN_PACK,ITN_STRIP,MCC_DESC,QTY,MINSTOCK,MAXSTOCK,MINROL,MAXROL,MEDROL, "
            SQL += "Amount,Class,IT_CODE "
            SQL += "from ("
            SQL += "Select ITC_DESC, ITN_PACK,ITN_STRIP,MCC_DESC,QTY,MINSTOCK,MAXSTOCK,MINROL,MAXROL,MEDROL,AMOUNT,"
            ' The running sum ordered by AMOUNT descending, divided by the grand total, gives each
            ' item's cumulative share of sales value. Amounts 50, 30 and 20 with PSN_A_VALUE 70
            ' and PSN_B_VALUE 90 give shares 0.5, 0.8 and 1.0, so the items become A, B and C.
            ' Under Oracle's default window, rows with equal AMOUNT share one running sum and so
            ' fall in the same class.
            SQL += "CASE WHEN SUM(AMOUNT) OVER (ORDER BY AMOUNT DESC) / SUM(AMOUNT) OVER () <= (PSN_A_VALUE/100) THEN 'A'"
            SQL += "WHEN SUM(AMOUNT) OVER (ORDER BY AMOUNT DESC) / SUM(AMOUNT) OVER () <= (PSN_B_VALUE/100) THEN 'B'"
            SQL += "ELSE 'C' END AS Class,IT_CODE from ("
            SQL += "SELECT min(MEDDESC.ITC_DESC) ITC_DESC,"
            SQL += "min(MEDDESC.ITN_PACK) ITN_PACK,"
            SQL += "min(MEDDESC.ITN_STRIP) ITN_STRIP,"
            SQL += "min(MEDCATEGORY.MCC_DESC) MCC_DESC,"
            SQL += "SUM (SISMEDDETL.SIN_QTY) QTY,"
            SQL += "MIN (PSTMEDDETL.ITN_MINQTY) MINSTOCK,"
            SQL += "MIN (PSTMEDDETL.ITN_MAXQTY) MAXSTOCK,"
            SQL += "MIN (PSTMEDDETL.ITN_REMINLVL) MINROL,"
            SQL += "MIN (PSTMEDDETL.ITN_REMAXLVL) MAXROL,"
            SQL += "MIN (PSTMEDDETL.ITN_REMEDLVL) MEDROL,"
            SQL += "SISMEDDETL.IT_CODE,"
            SQL += "min (PSTMEDDETL.ITC_CLASS) ITC_CLASS,"
            SQL += "SUM (SISMEDDETL.SIN_QTY * SISMEDDETL.ITN_PRATE) AMOUNT,"
            SQL += "min(PSTPARAM.PSN_A_VALUE) PSN_A_VALUE,"
            SQL += "min(PSTPARAM.PSN_B_VALUE) PSN_B_VALUE "
            ' PSTPARAM is joined on the sale's store code, so every item row carries that store's
            ' A and B percentages. GROUP BY covers only IT_CODE, which is why every other column
            ' is wrapped in MIN or SUM.
            SQL += "FROM MEDCATEGORY, MEDDESC, SISMEDDETL, MEDSTORE,PSTMEDDETL,PSTPARAM "
            SQL += "WHERE(MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE)"
            SQL += "AND (MEDSTORE.IT_CODE = MEDDESC.IT_CODE)"
            SQL += "AND (SISMEDDETL.IT_CODE = MEDDESC.IT_CODE)"
            SQL += "AND (SISMEDDETL.IT_CODE = PSTMEDDETL.IT_CODE)"
            SQL += "AND (SISMEDDETL.ST_CODE = PSTMEDDETL.ST_CODE)"
            SQL += "AND (SISMEDDETL.ST_CODE = PSTPARAM.ST_CODE)"

            ' Both dates are written with the invariant culture as dd/MM/yyyy, spanning 00:00:00
            ' to 23:59:59, so whole days are included at both ends and any time part of the Date
            ' arguments is ignored.
            SQL = SQL & " AND SISMEDDETL.SID_DATE BETWEEN TO_DATE ( '" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            SQL = SQL & " AND TO_DATE ( '" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Dim MedCatCodes As List(Of String) = SplitCodeList(MedCat)
            ' Emits one "?" per category code. This count must equal the number of MedCat
            ' parameters added in the loop below, or the positional binding shifts.
            SQL = SQL & " AND (MEDDESC.MC_CODE IN (" & String.Join(",", Enumerable.Repeat("?", MedCatCodes.Count).ToArray()) & ")) "

            ' Placeholder order is category codes first, then the MEDSTORE store code, then the
            ' SISMEDDETL store code. OLE DB binds by position, not by name, so the AddWithValue
            ' calls must follow this order.
            SQL = SQL & " AND MEDSTORE.ST_CODE = ? AND "
            ' A null ITC_AUTOREORDUPD counts as 'Y', so items are excluded only when explicitly
            ' flagged otherwise. A null SIC_CANCEL counts as not cancelled.
            SQL += " NVL(ITC_AUTOREORDUPD,'Y')='Y' AND"
            SQL += " NVL(SISMEDDETL.SIC_CANCEL,'N')='N' AND"
            SQL = SQL & " SISMEDDETL.ST_CODE = ?"
            SQL += " GROUP BY SISMEDDETL.IT_CODE"
            SQL += " ORDER BY min(MEDCATEGORY.MCC_DESC), min(MEDDESC.ITC_DESC)"
            ' Only this outer ORDER BY decides the order of the returned rows.
            SQL += ")) order by mcc_desc,itc_desc"


            ADOCmd.CommandText = SQL
            For i As Integer = 0 To MedCatCodes.Count - 1
                ADOCmd.Parameters.AddWithValue("MedCat" & i.ToString(CultureInfo.InvariantCulture), MedCatCodes(i))
            Next
            ' The same store code is bound twice because it fills two separate placeholders.
            ADOCmd.Parameters.AddWithValue("StoreCode1", If(StoreCode, ""))
            ADOCmd.Parameters.AddWithValue("StoreCode2", If(StoreCode, ""))
            ' Using closes the reader before Finally disposes the command and connection.
            Using DR As OleDbDataReader = ADOCmd.ExecuteReader()
                ABCClassTable.Load(DR)
            End Using
            Return ABCClassTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ADOCmd.Dispose()
            ADOCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Runs every update and audit insert in one transaction. For each DTO it sets
    ''' PSTMEDDETL.ITC_CLASS for the item in the given store and appends an APPLOG row. It returns
    ''' True after commit; any exception rolls back every row written so far and returns False. An
    ''' empty list commits nothing and returns True. The connection is opened before Try, so a
    ''' failure to open reaches the caller as an exception.
    ''' </summary>
    Public Function SaveAbcClassUpdation(ByVal AbcClassUpdationList As List(Of ReOrderUpdationStoreDTO), ByVal StoreCode As String)
        Dim ObjAppSettings As New AppSettings
        Dim SQL As String = ""
        Dim ADOCmd As New OleDbCommand
        Dim ADOCon As New OleDbConnection
        Dim dt_SISMEDDETLForCreditNote, dtApplog As New DataTable
        Dim RfCode As String = ""
        Dim DocNo As String = ""
        ADOCon.ConnectionString = ObjAppSettings.GetConnectionString()
        ADOCon.Open()
        ADOCmd.Connection = ADOCon
        ' The transaction is attached to the shared command before the loop, so every statement
        ' below runs inside it.
        Dim ADOTraSaveIPDITDETL As OleDbTransaction = ADOCon.BeginTransaction()
        ADOCmd.Transaction = ADOTraSaveIPDITDETL
        Try

            For Each ReOrderUpdation In AbcClassUpdationList
                With ReOrderUpdation

                    SQL = " UPDATE PSTMEDDETL "
                    SQL = SQL & "   SET ITC_CLASS = ? "
                    SQL = SQL & " WHERE IT_CODE = ? AND ST_CODE = ? "

                    ADOCmd.CommandText = SQL
                    ' The single command object is reused for both statements in every iteration.
                    ' Clearing it prevents earlier values from shifting the positional binding.
                    ADOCmd.Parameters.Clear()
                    ADOCmd.Parameters.AddWithValue("ItcClass", If(.ItcClass, ""))
                    ADOCmd.Parameters.AddWithValue("ItemCode", If(.ItemCode, ""))
                    ADOCmd.Parameters.AddWithValue("StoreCode", If(StoreCode, ""))
                    ADOCmd.ExecuteNonQuery()

                    ' The audit row stores the item code as both APC_DOCNO and PT_NO. It also
                    ' records fixed module and text values, the session's user and HO codes, the
                    ' client IP, the process OS user and the version string.
                    SQL = " INSERT INTO APPLOG (APC_MODULE, "
                    SQL += "                    APD_DATE, "
                    SQL += "                    APC_DOCNO, "
                    SQL += "                    APD_DOCDATE, "
                    SQL += "                    APC_TYPE, "
                    SQL += "                    APC_BEFORE, "
                    SQL += "                    APC_ACTION, "
                    SQL += "                    APC_AFTER, "
                    SQL += "                    PT_NO, "
                    SQL += "                    US_CODE, "
                    SQL += "                    APC_REASON, "
                    SQL += "                    CREATED_US_CODE, "
                    SQL += "                    apc_mhcode, "
                    SQL += "                    apc_machine, "
                    SQL += "                    apc_osuser, "
                    SQL += "                    apc_modulefrom) "
                    SQL += "     VALUES ('PS', "
                    SQL += "             SYSDATE, "
                    SQL += "             ?, "
                    ' APD_DOCDATE is today's date parsed with a date-only mask, so it holds
                    ' midnight, while APD_DATE takes SYSDATE with its time.
                    SQL += "             TO_DATE('" & New ClassDbFunctions().GetDateString(Date.Now, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                    SQL += "             'ABC Class Updation', "
                    SQL += "             'ABC Class Updation', "
                    SQL += "             'M', "
                    SQL += "             'ABC Class Updation', "
                    SQL += "             ?, "
                    SQL += "             ?, "
                    SQL += "             'ABC Class Updation', "
                    SQL += "             ?, "
                    SQL += "             ?, "
                    SQL += "             ?, "
                    SQL += "             ?, "
                    SQL += "             'Store Ver. " & ObjAppSettings.GetVersionNumber.ToString() & "'"
                    SQL += "               )"
                    ADOCmd.CommandText = SQL
                    ADOCmd.Parameters.Clear()
                    ' Seven values are bound, in the same order as the seven "?" in the VALUES
                    ' list.
                    ADOCmd.Parameters.AddWithValue("DocNo", If(.ItemCode, ""))
                    ADOCmd.Parameters.AddWithValue("PtNo", If(.ItemCode, ""))
                    ' Convert.ToString turns a missing session entry into an empty string rather
                    ' than a null.
                    ADOCmd.Parameters.AddWithValue("UsCode", Convert.ToString(HttpContext.Current.Session("UserCode")))
                    ADOCmd.Parameters.AddWithValue("CreatedUsCode", Convert.ToString(HttpContext.Current.Session("UserCode")))
                    ADOCmd.Parameters.AddWithValue("MhCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    ADOCmd.Parameters.AddWithValue("Machine", If(ObjAppSettings.GetClientIPAddress(), ""))
                    ADOCmd.Parameters.AddWithValue("OsUser", If(Environment.UserName, ""))
                    ADOCmd.ExecuteNonQuery()

                End With
            Next
            ' Commit runs only once the loop has finished without an exception.
            ADOTraSaveIPDITDETL.Commit()
            ADOCon.Close()
            Return True
        Catch ex As Exception
            ' The rollback undoes the updates and audit rows from all earlier iterations, not just
            ' the failing one.
            ADOTraSaveIPDITDETL.Rollback()
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ADOCmd.Dispose()
            ADOCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Oracle first computes the whole-day gap between the two dd/MM/yyyy strings. The method then
    ''' sums uncancelled PBILLDETL quantities per item over that range. It turns the totals into
    ''' suggested stock and reorder levels by scaling with each day count and adding a lead-time
    ''' term. Returns Nothing on any error.
    ''' </summary>
    Public Function GetItemsByCategoryForReOrderUpdateSales(ByVal StoreCode As String, ByVal MedCat As String _
    , ByVal FromDate As String, ByVal ToDate As String, ByVal MaxDay As Integer, ByVal MinDay As Integer _
    , ByVal MaxReOrderDay As Integer, ByVal MedReOrderDay As Integer, ByVal MinReOrderDay As Integer) As DataTable


        Dim ItemsTable As New DataTable
        Dim ObjAppSettings As New AppSettings
        Dim ADOCmd As New OleDbCommand
        Dim ADOCon As New OleDbConnection
        Dim NoDays As Integer
        Dim SQL As String = ""
      
        Try
            ADOCon.ConnectionString = ObjAppSettings.GetConnectionString()
            ADOCon.Open()
            ADOCmd.Connection = ADOCon

            ' ToDate is bound first because it is the minuend in the subtraction. 01/03 to 31/03
            ' yields 30. Equal dates yield 0, and a ToDate before FromDate yields a negative
            ' number.
            SQL = " SELECT TO_DATE (?, 'dd/MM/yyyy') "
            SQL = SQL & "       - TO_DATE (?, 'dd/MM/yyyy') "
            SQL += "          DATEDIFF "
            SQL += "  FROM DUAL "

            ADOCmd.CommandText = SQL
            ADOCmd.Parameters.AddWithValue("ToDate", If(ToDate, ""))
            ADOCmd.Parameters.AddWithValue("FromDate", If(FromDate, ""))

            ' Both dates parse to midnight, so the difference is a whole number of days and
            ' converts cleanly to Integer.
            NoDays = ADOCmd.ExecuteScalar()

            ' The daily rate divides by the days in the range, ends included: 1 for a same-day range.
            Dim RateDays As Integer = NoDays + 1
            ' This guard stops "/ NoDays" from dividing by zero when both dates are equal.
            ' RateDays was computed before the guard, so it stays 1 for a same-day range.
            If NoDays = 0 Then
                NoDays = 1
            End If

            SQL = " SELECT MEDDESC.ITC_DESC, "
            SQL += "         MEDDESC.ITN_PACK, "
            SQL += "         MEDDESC.ITN_STRIP, "
            SQL += "         MEDCATEGORY.MCC_DESC, "
            SQL += "         SUM (PBILLDETL.BDN_QTY) QTY, "
            ' RateDays is NoDays + 1, so for NoDays = 30 the daily-rate
            ' term divides by 31. The lead-time term is emitted as "/ 30 + 1", which Oracle reads
            ' as (qty / 30) + 1. With qty 62, MinDay 10 and 5 lead days, 62/31*10 = 20 plus
            ' (62/30+1)*5 ≈ 15.33 gives MINSTOCK ≈ 35.33. The next four lines repeat this shape
            ' with other day counts.
            SQL += "         ( ( (SUM (PBILLDETL.BDN_QTY)) / " & RateDays & ") * " & MinDay & " + ( (SUM (PBILLDETL.BDN_QTY)) / " & NoDays & " + 1) *  NVL(MEDDESC.ITN_LEADDAYS,0)) MINSTOCK, "
            SQL += "         ( ( (SUM (PBILLDETL.BDN_QTY)) / " & RateDays & ") * " & MaxDay & " + ( (SUM (PBILLDETL.BDN_QTY)) / " & NoDays & " + 1) *  NVL(MEDDESC.ITN_LEADDAYS,0)) MAXSTOCK, "
            SQL += "         ( ( (SUM (PBILLDETL.BDN_QTY)) / " & RateDays & ") * " & MinReOrderDay & " + ( (SUM (PBILLDETL.BDN_QTY)) / " & NoDays & " + 1) *  NVL(MEDDESC.ITN_LEADDAYS,0)) MINROL, "
            SQL += "         ( ( (SUM (PBILLDETL.BDN_QTY)) / " & RateDays & ") * " & MaxReOrderDay & " + ( (SUM (PBILLDETL.BDN_QTY)) / " & NoDays & " + 1) *  NVL(MEDDESC.ITN_LEADDAYS,0)) MAXROL, "
            SQL += "         ( ( (SUM (PBILLDETL.BDN_QTY)) / " & RateDays & ") * " & MedReOrderDay & " + ( (SUM (PBILLDETL.BDN_QTY)) / " & NoDays & " + 1) *  NVL(MEDDESC.ITN_LEADDAYS,0)) MEDROL, "
            SQL += "         PBILLDETL.IT_CODE, "
            SQL += "         MEDDESC.ITN_LEADDAYS, "
            ' LEADQTY is the lead-time term rounded to whole units. Qty 62, NoDays 30 and 5 lead
            ' days give (62/30 + 1) × 5 ≈ 15.33, which rounds to 15. Unlike the level columns, it
            ' applies no NVL, so an item with null lead days gets a null LEADQTY.
            SQL += "         ROUND (( (SUM (PBILLDETL.BDN_QTY)) / " & NoDays & " + 1) * MEDDESC.ITN_LEADDAYS, 0) LEADQTY "
            SQL += "    FROM MEDCATEGORY, "
            SQL += "         MEDDESC, "
            SQL += "         PBILLDETL, "
            SQL += "         MEDSTORE "
            SQL += "   WHERE     (MEDDESC.IT_CODE = MEDSTORE.IT_CODE) "
            SQL += "         AND (MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE) "
            SQL += "         AND (PBILLDETL.IT_CODE = MEDDESC.IT_CODE) "
            SQL = SQL & "         AND (PBILLDETL.BMD_DATE BETWEEN TO_DATE (?, 'dd/MM/yyyy hh24:mi:ss') "
            ' TRUNC plus 86399/86400 of a day is 23:59:59 on the to-date, so bills from the whole
            ' last day are counted.
            SQL = SQL & "                                     AND TRUNC (TO_DATE (?, 'dd/MM/yyyy hh24:mi:ss')) + 86399 / 86400) "
            Dim MedCatCodes As List(Of String) = SplitCodeList(MedCat)
            SQL = SQL & "         AND (MEDDESC.MC_CODE IN (" & String.Join(",", Enumerable.Repeat("?", MedCatCodes.Count).ToArray()) & ")) "
            SQL += "         AND NVL (MEDDESC.ITC_AUTOREORDUPD, 'Y') = 'Y' "
            ' Only active items qualify: a null ITC_STATUS counts as 'N'. BDC_CANCEL must be
            ' exactly 'N', so bill lines with a null cancel flag are left out.
            SQL += "         AND NVL (MEDDESC.ITC_STATUS, 'N') = 'Y' "
            SQL += "         AND PBILLDETL.BDC_CANCEL = 'N' "
            SQL = SQL & "         AND MEDSTORE.ST_CODE = ? "
            ' Grouping by the descriptive columns and ITN_LEADDAYS as well as IT_CODE lets them
            ' appear unaggregated while still giving one row per item.
            SQL += "GROUP BY MEDDESC.ITC_DESC, "
            SQL += "         MEDCATEGORY.MCC_DESC, "
            SQL += "         MEDDESC.ITN_PACK, "
            SQL += "         MEDDESC.ITN_STRIP, "
            SQL += "         PBILLDETL.IT_CODE, "
            SQL += "         MEDDESC.ITN_LEADDAYS "
            SQL += "ORDER BY MEDCATEGORY.MCC_DESC, MEDDESC.ITC_DESC "
            ADOCmd.CommandText = SQL
            ADOCmd.Parameters.Clear()
            ' The parameters are rebound for the second query in placeholder order: from date, to
            ' date, each category code, then the store code.
            ADOCmd.Parameters.AddWithValue("FromDate", If(FromDate, ""))
            ADOCmd.Parameters.AddWithValue("ToDate", If(ToDate, ""))
            For i As Integer = 0 To MedCatCodes.Count - 1
                ADOCmd.Parameters.AddWithValue("MedCat" & i.ToString(CultureInfo.InvariantCulture), MedCatCodes(i))
            Next
            ADOCmd.Parameters.AddWithValue("StoreCode", If(StoreCode, ""))

            Using DR As OleDbDataReader = ADOCmd.ExecuteReader()


                ItemsTable.Load(DR)

            End Using

            Return ItemsTable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ADOCmd.Dispose()
            ADOCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the active dashboards of one module that have a rights row for the user group. The
    ''' inner join drops dashboards with no such row. Display order, graph type and graph dimension
    ''' come from the group's rights row; when it leaves one null, NVL falls back to the master
    ''' default.
    ''' </summary>
    Public Function GetDashboardSettings(UserGrp As String, CModule As String) As DataTable

        Dim ObjAppSettings As New AppSettings
        Dim ADOCon As New OleDbConnection
        Dim ADOCmd As New OleDbCommand
        Dim Resulttable As New DataTable
        Dim SQL As String = ""
        Dim COND As String = ""

        Try

            ADOCon.ConnectionString = ObjAppSettings.GetConnectionString()
            ADOCon.Open()
            ADOCmd.Connection = ADOCon

            SQL = " SELECT DASHBOARDMASTER.DB_CODE, "
            SQL += "       DASHBOARDMASTER.DBC_DISPLAYNAME, "
            SQL += "       DASHBOARDMASTER.DBC_DASHBOARDNOTE, "
            ' DASHBOARDNAOTES joins the display name and the note with a line feed, CHR(10),
            ' between them.
            SQL += "       (   DASHBOARDMASTER.DBC_DISPLAYNAME "
            SQL += "        || CHR (10) "
            SQL += "        || DASHBOARDMASTER.DBC_DASHBOARDNOTE) "
            SQL += "          DASHBOARDNAOTES, "
            SQL += "       NVL (DASHBOARDRIGHTS.DRN_DISPLAYORDER, "
            SQL += "            DASHBOARDMASTER.DBN_DEFAULTORDER) "
            SQL += "          DISPLAYORDER, "
            SQL += "       NVL (DASHBOARDRIGHTS.DRC_GRAPHTYPE, "
            SQL += "            DASHBOARDMASTER.DBC_DEFAULTGRAPHTYPE) "
            SQL += "          GRAPHTYPE, "
            SQL += "       NVL (DASHBOARDRIGHTS.DRC_GRAPHDIMENSION, "
            SQL += "            DASHBOARDMASTER.DBC_GRAPHDIMENSION) "
            SQL += "          GRAPHDIMENSION, "
            SQL += "          DBC_UNIQUEID "
            SQL += "  FROM DASHBOARDMASTER, DASHBOARDRIGHTS "
            SQL += " WHERE     DASHBOARDMASTER.DB_CODE = DASHBOARDRIGHTS.DB_CODE "
            SQL = SQL & "       AND DASHBOARDRIGHTS.UG_KEY = ? "
            SQL = SQL & "       AND DASHBOARDMASTER.CMODULE = ? "
            SQL += "       AND NVL (DASHBOARDMASTER.DBC_ACTIVE, 'N') = 'Y' "

            ' ORDER BY 5 sorts on the fifth select column, DISPLAYORDER. Adding or reordering
            ' earlier columns would change the sort key.
            SQL += "       ORDER BY  5 "
            ADOCmd.CommandText = SQL
            ADOCmd.Parameters.AddWithValue("UserGrp", If(UserGrp, ""))
            ADOCmd.Parameters.AddWithValue("CModule", If(CModule, ""))

            Using DR As OleDbDataReader = ADOCmd.ExecuteReader()
                Resulttable.Load(DR)
            End Using
            ADOCon.Close()
            Return Resulttable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The SQL text is logged as a second entry. Bound values are not part of that text.
            ObjAppSettings.SaveTextToFile(SQL, Nothing, "", "")
            Return Nothing
        Finally
            ADOCmd.Dispose()
            ADOCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the HOC_CENTRALHOSPITAL flag from HOSPITAL to decide where group keys are stored. When
    ''' it is 'Y', GRP_KEY rows come from USERCLINICS for the user and MhCode; otherwise they come
    ''' from USERS for the user alone. Returns the GRP_KEY rows, or Nothing after logging an error.
    ''' </summary>
    Public Function GetgroupCodeForUser(UserCode As String, MhCode As String) As DataTable

        Dim ObjAppSettings As New AppSettings
        Dim ADOCon As New OleDbConnection
        Dim ADOCmd As New OleDbCommand
        Dim Resulttable As New DataTable
        Dim SQL As String = ""
        Dim COND As String = ""

        Try

            ADOCon.ConnectionString = ObjAppSettings.GetConnectionString()
            ADOCon.Open()
            ADOCmd.Connection = ADOCon

            SQL = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            ADOCmd.CommandText = SQL
            ' If HOSPITAL has no rows, ExecuteScalar gives Nothing and Convert.ToString turns it
            ' into "". Any value other than "Y", including that empty result, leads to the USERS
            ' branch.
            Dim HOC_CENTRALHOSPITAL As Object = Convert.ToString(ADOCmd.ExecuteScalar())
            If HOC_CENTRALHOSPITAL = "Y" Then
                SQL = "SELECT GRP_KEY FROM USERCLINICS WHERE US_CODE=? AND MH_CODE=?"
                ' Parameters are added only after the flag query has run, because that query takes
                ' none. Each branch sets its SQL and the matching parameters together.
                ADOCmd.Parameters.AddWithValue("UserCode", If(UserCode, ""))
                ADOCmd.Parameters.AddWithValue("MhCode", If(MhCode, ""))
            Else
                SQL = "SELECT GRP_KEY FROM USERS WHERE US_CODE=?"
                ADOCmd.Parameters.AddWithValue("UserCode", If(UserCode, ""))

            End If

            ADOCmd.CommandText = SQL

            Using DR As OleDbDataReader = ADOCmd.ExecuteReader()
                Resulttable.Load(DR)
            End Using
            ADOCon.Close()
            Return Resulttable
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ObjAppSettings.SaveTextToFile(SQL, Nothing, "", "")
            Return Nothing
        Finally
            ADOCmd.Dispose()
            ADOCon.Dispose()
        End Try

    End Function



End Class
