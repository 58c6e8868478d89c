' Reads pharmacy reorder data for one outlet from an Oracle database over OLE DB and returns it as
' DataTables. Both reorder queries have the same shape. Billed quantities (PBILLDETL) and
' department consumption (DEPTCONSUMPTIONDETL) inside the reorder date range and chosen medicine
' categories are combined, then outer-joined onto the outlet's item settings in PHAMEDDETL, so
' items with no movement still appear. The outlet code comes from the web session according to the
' module code, and when the hospital setting marks a central hospital each table is also limited
' to the session's HoCode. The third method computes the next approval serial for a source serial.
' Each method opens and disposes its own connection, logs any exception and returns Nothing
' instead of throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data
Imports System.Web
Imports System.Globalization
Partial Public Class IndentDAL

    ''' <summary>
    ''' Returns a single IT_CODE column listing the items set up at the outlet in the chosen
    ''' categories. The result does not carry quantities or descriptions.
    ''' </summary>
    Public Function GetReorderListForUpdate(ByVal _ReorderDto As ReorderSettingsDto, Optional ByVal sModule As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim dataTable As New DataTable
        Dim sSqlCmd As New OleDbCommand
        Dim dbConnection As New OleDbConnection()
        Dim CommandText As String = ""
        Dim strDocId As String
        Dim MedCatDetl As String
        dataTable = New DataTable
        Try
            ' The "NULL" default turns an empty category list into IN (NULL), which matches no
            ' row. The query then yields an empty table instead of failing on an empty IN ().
            MedCatDetl = "NULL"
            If _ReorderDto.ReorderMedCat.Count > 0 Then
                ' Only the first entry is tested for "ALL". When it matches, the IN list becomes a
                ' subquery over every category code and any later entries are ignored.
                If _ReorderDto.ReorderMedCat(0) = "ALL" Then
                    MedCatDetl = "SELECT MC_CODE FROM MEDCATEGORY"
                Else
                    Dim i As Integer
                    For i = 0 To _ReorderDto.ReorderMedCat.Count - 1
                        If i = 0 Then
                            ' Each code is wrapped in quotes with embedded single quotes doubled,
                            ' so the list A, B'X becomes 'A','B''X'.
                            MedCatDetl = "'" & Replace(CStr(_ReorderDto.ReorderMedCat(i)), "'", "''") & "'"
                        Else
                            MedCatDetl = MedCatDetl & ",'" & Replace(CStr(_ReorderDto.ReorderMedCat(i)), "'", "''") & "'"
                        End If
                    Next
                End If
            End If
            dbConnection.ConnectionString = _AppSettings.GetConnectionString()
            dbConnection.Open()
            sSqlCmd.Connection = dbConnection
            ' Selects which session key holds the outlet code. NS and TH both read OutletCode. Any
            ' other module value, including the default "", leaves strDocId unassigned.
            If (sModule = "IT") Then
                strDocId = HttpContext.Current.Session("IndentOutletCode")
            ElseIf (sModule = "PB") Then
                strDocId = HttpContext.Current.Session("PHCode")
            ElseIf (sModule = "NS") Then
                strDocId = HttpContext.Current.Session("OutletCode")
            ElseIf (sModule = "TH") Then
                strDocId = HttpContext.Current.Session("OutletCode")
            End If
            ' Quotes are doubled once here because the outlet code is pasted into three string
            ' literals below.
            strDocId = Replace(strDocId, "'", "''")
            CommandText = "   SELECT PHAMEDDETL.IT_CODE "
            CommandText = CommandText & "    FROM (  SELECT  PBILLDETL.IT_CODE "
            CommandText = CommandText & "              FROM MEDDESC, PBILLDETL "
            CommandText = CommandText & "             WHERE (PBILLDETL.IT_CODE = MEDDESC.IT_CODE) "
            CommandText = CommandText & "                   AND ("
            ' Invariant culture keeps the '/' separators and day-month-year order matching the
            ' TO_DATE mask whatever the server culture. The DTO's time part is dropped: the range
            ' starts at midnight of the from date and ends at 23:59:59 of the to date, so both end
            ' days are included in full.
            CommandText = CommandText & "                       PBILLDETL.BMD_DATE >= " & " TO_DATE('" & _ReorderDto.ReorderFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
            CommandText = CommandText & "                   AND PBILLDETL.BMD_DATE <=  " & " TO_DATE('" & _ReorderDto.ReorderToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss')"
            CommandText = CommandText & "                        ) "
            CommandText = CommandText & "                   AND (    MEDDESC.MC_CODE IN (" & MedCatDetl & ") "
            CommandText = CommandText & "                        AND PBILLDETL.OU_CODE = '" & strDocId & "' "
            ' The central-hospital test is repeated for each of the three table scopes, each with
            ' its own hospital column. A missing HoCode session value makes ToString throw, which
            ' lands in the Catch and returns Nothing.
            If GetHospitalSettings.CentralHospital Then
                CommandText = CommandText & " AND  PBILLDETL.MH_CODE= '" + System.Web.HttpContext.Current.Session("HoCode").ToString().Trim().Replace("'", "''") + "'"
            End If

            CommandText = CommandText & "                        AND NVL(PBILLDETL.BDC_CANCEL,'N') = 'N' "
            ' A null flag counts as 'Y', so only an explicit other value keeps an item out of the
            ' movement subquery.
            CommandText = CommandText & "                        AND NVL (ITC_AUTOREORDUPD, 'Y') = 'Y') "
            CommandText = CommandText & "          GROUP BY PBILLDETL.IT_CODE "
            ' UNION ALL keeps codes that appear in both sources; the subquery's GROUP BY lines do
            ' not merge across the union.
            CommandText = CommandText & "          UNION ALL "
            CommandText = CommandText & "            SELECT deptconsumptiondetl.IT_CODE "
            CommandText = CommandText & "              FROM MEDDESC, deptconsumptiondetl "
            CommandText = CommandText & "             WHERE (deptconsumptiondetl.IT_CODE = MEDDESC.IT_CODE) "
            CommandText = CommandText & "   AND ( "
            CommandText = CommandText & "    deptconsumptiondetl.DED_DATE >= " & " TO_DATE('" & _ReorderDto.ReorderFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
            CommandText = CommandText & "    AND deptconsumptiondetl.DED_DATE <= " & " TO_DATE('" & _ReorderDto.ReorderToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss')"
            CommandText = CommandText & "    ) "
            CommandText = CommandText & "                   AND (MEDDESC.MC_CODE IN (" & MedCatDetl & ") "
            CommandText = CommandText & "                        AND deptconsumptiondetl.OU_CODE =       '" & strDocId & "' "
            If GetHospitalSettings.CentralHospital Then
                CommandText = CommandText & " AND  DEPTCONSUMPTIONDETL.DTC_MHCODE= '" + System.Web.HttpContext.Current.Session("HoCode").ToString().Trim().Replace("'", "''") + "'"
            End If

            CommandText = CommandText & "                        AND NVL (deptconsumptiondetl.DCC_CANCEL, 'N') = 'N' "
            CommandText = CommandText & "                        AND NVL (ITC_AUTOREORDUPD, 'Y') = 'Y') "
            CommandText = CommandText & "          GROUP BY  deptconsumptiondetl.IT_CODE) SUBTABLE, "
            CommandText = CommandText & "         PHAMEDDETL, "
            CommandText = CommandText & "         MEDDESC, "
            CommandText = CommandText & "         MEDCATEGORY "
            CommandText = CommandText & "   WHERE     PHAMEDDETL.OU_CODE =  '" & strDocId & "' "
            ' The Oracle (+) marks SUBTABLE as the optional side. Every outlet item in the chosen
            ' categories passes whether or not it had billing or consumption in the range.
            CommandText = CommandText & "         AND PHAMEDDETL.IT_CODE = SUBTABLE.IT_CODE(+) "
            CommandText = CommandText & "         AND PHAMEDDETL.IT_CODE = MEDDESC.iT_CODE "
            CommandText = CommandText & "         AND MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE "
            CommandText = CommandText & "         AND MEDDESC.MC_CODE IN (" & MedCatDetl & ") "
            If GetHospitalSettings.CentralHospital Then
                CommandText = CommandText & " AND  PHAMEDDETL.PHC_MHCODE= '" + System.Web.HttpContext.Current.Session("HoCode").ToString().Trim().Replace("'", "''") + "'"
            End If
            ' Grouping on the code alone collapses duplicate joins into one row per item.
            CommandText = CommandText & "GROUP BY  PHAMEDDETL.IT_CODE "

            sSqlCmd.CommandText = CommandText
            ' DataTable.Load drains the reader before the Using block closes it, so the table
            ' stays usable after the connection is disposed.
            Using reader = sSqlCmd.ExecuteReader()
                dataTable.Load(reader)
            End Using
            Return dataTable
        Catch ex As Exception
            ' The log line combines class and method names, the exception message and the
            ' request's raw URL. It reads HttpContext.Current, so it assumes a live web request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and the error path. Disposing the connection also closes
            ' it.
            sSqlCmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the reorder report: one row per outlet item in the chosen categories. Each row has
    ''' its description, category description, quantity moved in the date range, and the summed
    ''' minimum/maximum stock and reorder levels from PHAMEDDETL. Rows are sorted by category, then
    ''' item.
    ''' </summary>
    Public Function GetReorderList(ByVal _ReorderDto As ReorderSettingsDto, Optional ByVal sModule As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim dataTable As New DataTable
        Dim sSqlCmd As New OleDbCommand
        Dim dbConnection As New OleDbConnection()
        Dim CommandText As String = ""
        Dim strDocId As String
        Dim MedCatDetl As String
        dataTable = New DataTable
        Try
            MedCatDetl = "NULL"
            If _ReorderDto.ReorderMedCat.Count > 0 Then
                If _ReorderDto.ReorderMedCat(0) = "ALL" Then
                    MedCatDetl = "SELECT MC_CODE FROM MEDCATEGORY"
                Else
                    Dim i As Integer
                    For i = 0 To _ReorderDto.ReorderMedCat.Count - 1
                        If i = 0 Then
                            MedCatDetl = "'" & Replace(CStr(_ReorderDto.ReorderMedCat(i)), "'", "''") & "'"
                        Else
                            MedCatDetl = MedCatDetl & ",'" & Replace(CStr(_ReorderDto.ReorderMedCat(i)), "'", "''") & "'"
                        End If
                    Next
                End If
            End If
            dbConnection.ConnectionString = _AppSettings.GetConnectionString()
            dbConnection.Open()
            sSqlCmd.Connection = dbConnection
            If (sModule = "IT") Then
                strDocId = HttpContext.Current.Session("IndentOutletCode")
            ElseIf (sModule = "PB") Then
                strDocId = HttpContext.Current.Session("PHCode")
            ElseIf (sModule = "NS") Then
                strDocId = HttpContext.Current.Session("OutletCode")
            ElseIf (sModule = "TH") Then
                strDocId = HttpContext.Current.Session("OutletCode")
            End If
            strDocId = Replace(strDocId, "'", "''")
            CommandText = "   SELECT MEDDESC.ITC_DESC, "
            CommandText = CommandText & "         MEDCATEGORY.MCC_DESC, "
            ' NVL turns the missing subquery side into 0, so an item with no billing or
            ' consumption in the range reports SALES 0 instead of null.
            CommandText = CommandText & "         SUM (NVL (SUBTABLE.QTY, 0)) SALES, "
            CommandText = CommandText & "         PHAMEDDETL.IT_CODE, "
            ' Stock and level columns are summed over the outlet's PHAMEDDETL rows for the item,
            ' grouped with its description and category description.
            CommandText = CommandText & "         SUM (PHAMEDDETL.ITN_MINQTY) MINSTOCK, "
            CommandText = CommandText & "         SUM (PHAMEDDETL.ITN_MAXQTY) MAXSTOCK, "
            CommandText = CommandText & "         SUM (PHAMEDDETL.ITN_REMINLVL) MINROL, "
            CommandText = CommandText & "         SUM (PHAMEDDETL.ITN_REMAXLVL) MAXROL, "
            CommandText = CommandText & "         SUM (PHAMEDDETL.ITN_REMEDLVL) MEDROL "
            ' The inner union yields one total per source per item, and the wrapping GROUP BY
            ' IT_CODE adds them. An item billed 10 and consumed 4 in the range gives SUBTABLE.QTY
            ' 14, and SALES 14 when the item has one PHAMEDDETL row.
            CommandText = CommandText & "    FROM (SELECT IT_CODE, SUM (QTY) QTY FROM (  SELECT MEDDESC.ITC_DESC, "
            CommandText = CommandText & "                   DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) ITN_PACK, "
            CommandText = CommandText & "                   DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) ITN_STRIP, "
            CommandText = CommandText & "                   SUM (PBILLDETL.BDN_QTY) QTY, "
            CommandText = CommandText & "                   0 MINSTOCK, "
            CommandText = CommandText & "                   0 MAXSTOCK, "
            CommandText = CommandText & "                   0 MINROL, "
            CommandText = CommandText & "                   0 MAXROL, "
            CommandText = CommandText & "                   0 MEDROL, "
            CommandText = CommandText & "                   PBILLDETL.IT_CODE "
            CommandText = CommandText & "              FROM MEDDESC, PBILLDETL "
            CommandText = CommandText & "             WHERE (PBILLDETL.IT_CODE = MEDDESC.IT_CODE) "
            CommandText = CommandText & "                   AND ("
            CommandText = CommandText & "                       PBILLDETL.BMD_DATE >= " & " TO_DATE('" & _ReorderDto.ReorderFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
            CommandText = CommandText & "                   AND PBILLDETL.BMD_DATE <=  " & " TO_DATE('" & _ReorderDto.ReorderToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss')"
            CommandText = CommandText & "                        ) "
            CommandText = CommandText & "                   AND (    MEDDESC.MC_CODE IN (" & MedCatDetl & ") "
            CommandText = CommandText & "                        AND PBILLDETL.OU_CODE = '" & strDocId & "' "
            ' Same central-hospital restriction as in the update query, applied here to billing
            ' lines.
            If GetHospitalSettings.CentralHospital Then
                CommandText = CommandText & " AND  PBILLDETL.MH_CODE= '" + System.Web.HttpContext.Current.Session("HoCode").ToString().Trim().Replace("'", "''") + "'"
            End If

            CommandText = CommandText & "                        AND NVL(PBILLDETL.BDC_CANCEL,'N') = 'N' "
            CommandText = CommandText & "                        AND NVL (ITC_AUTOREORDUPD, 'Y') = 'Y') "
            CommandText = CommandText & "          GROUP BY MEDDESC.ITC_DESC, "
            CommandText = CommandText & "                   MEDDESC.ITN_PACK, "
            CommandText = CommandText & "                   MEDDESC.ITN_STRIP, "
            CommandText = CommandText & "                   PBILLDETL.IT_CODE "
            CommandText = CommandText & "          UNION ALL "
            CommandText = CommandText & "            SELECT MEDDESC.ITC_DESC, "
            CommandText = CommandText & "                   MEDDESC.ITN_PACK, "
            CommandText = CommandText & "                   MEDDESC.ITN_STRIP, "
            CommandText = CommandText & "                   SUM (deptconsumptiondetl.DCN_QTY) QTY, "
            CommandText = CommandText & "                   0 MINSTOCK, "
            CommandText = CommandText & "                   0 MAXSTOCK, "
            CommandText = CommandText & "                   0 MINROL, "
            CommandText = CommandText & "                   0 MAXROL, "
            CommandText = CommandText & "                   0 MEDROL, "
            CommandText = CommandText & "                   deptconsumptiondetl.IT_CODE "
            CommandText = CommandText & "              FROM MEDDESC, deptconsumptiondetl "
            CommandText = CommandText & "             WHERE (deptconsumptiondetl.IT_CODE = MEDDESC.IT_CODE) "
            CommandText = CommandText & "   AND ( "
            CommandText = CommandText & "    deptconsumptiondetl.DED_DATE >= " & " TO_DATE('" & _ReorderDto.ReorderFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
            CommandText = CommandText & "    AND deptconsumptiondetl.DED_DATE <= " & " TO_DATE('" & _ReorderDto.ReorderToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss')"
            CommandText = CommandText & "    ) "
            CommandText = CommandText & "                   AND (MEDDESC.MC_CODE IN (" & MedCatDetl & ") "
            CommandText = CommandText & "                        AND deptconsumptiondetl.OU_CODE =       '" & strDocId & "' "
            If GetHospitalSettings.CentralHospital Then
                CommandText = CommandText & " AND  DEPTCONSUMPTIONDETL.DTC_MHCODE= '" + System.Web.HttpContext.Current.Session("HoCode").ToString().Trim().Replace("'", "''") + "'"
            End If

            ' Only the consumption branch tests ITC_STATUS. Inactive items are still dropped from
            ' the final rows by the same test in the outer WHERE.
            CommandText = CommandText & "                        AND NVL (deptconsumptiondetl.DCC_CANCEL, 'N') = 'N'     AND NVL (MEDDESC.ITC_STATUS, 'Y') = 'Y'   "
            CommandText = CommandText & "                        AND NVL (ITC_AUTOREORDUPD, 'Y') = 'Y') "
            CommandText = CommandText & "          GROUP BY MEDDESC.ITC_DESC, "
            CommandText = CommandText & "                   MEDDESC.ITN_PACK, "
            CommandText = CommandText & "                   MEDDESC.ITN_STRIP, "
            ' The closing GROUP BY IT_CODE is what merges the billing and consumption totals for
            ' an item into one SUBTABLE row.
            CommandText = CommandText & "                   deptconsumptiondetl.IT_CODE) GROUP BY IT_CODE) SUBTABLE, "
            CommandText = CommandText & "         PHAMEDDETL, "
            CommandText = CommandText & "         MEDDESC, "
            CommandText = CommandText & "         MEDCATEGORY "
            CommandText = CommandText & "   WHERE     PHAMEDDETL.OU_CODE =  '" & strDocId & "' "
            CommandText = CommandText & "         AND PHAMEDDETL.IT_CODE = SUBTABLE.IT_CODE(+) "
            CommandText = CommandText & "         AND PHAMEDDETL.IT_CODE = MEDDESC.iT_CODE "
            ' Null ITC_STATUS counts as active; only an explicit other value removes the item from
            ' the report.
            CommandText = CommandText & "         AND MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE AND NVL (MEDDESC.ITC_STATUS, 'Y') = 'Y' "
            CommandText = CommandText & "         AND MEDDESC.MC_CODE IN (" & MedCatDetl & ") "
            If GetHospitalSettings.CentralHospital Then
                CommandText = CommandText & " AND  PHAMEDDETL.PHC_MHCODE= '" + System.Web.HttpContext.Current.Session("HoCode").ToString().Trim().Replace("'", "''") + "'"
            End If
            CommandText = CommandText & "GROUP BY MEDDESC.ITC_DESC, MEDCATEGORY.MCC_DESC, PHAMEDDETL.IT_CODE "
            ' Sorting uses the selected aliases MCC_DESC and ITC_DESC, so rows come grouped by
            ' category name and then alphabetically by item.
            CommandText = CommandText & "ORDER BY MCC_DESC ASC,ITC_DESC ASC "
            sSqlCmd.CommandText = CommandText
            Using reader = sSqlCmd.ExecuteReader()
                dataTable.Load(reader)
            End Using
            Return dataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sSqlCmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-row, one-column table (slnoval) holding the next AIC_SLNO for the given source
    ''' serial.
    ''' </summary>
    Public Function GeneApprovalKey(ByVal AppScrslno As String, ByVal MhCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dbConnection As New OleDbConnection()
        Dim sSqlCmd As New OleDbCommand()
        Dim irowsaffected As Integer
        Dim dataTable As New DataTable
        Dim SqlQuery As String = ""
        Dim sApSlno As String = ""
        Try
            dbConnection.ConnectionString = _AppSettings.GetConnectionString()
            dbConnection.Open()
            ' Sets the class-level sClinicalUser from the settings as a side effect of this call.
            sClinicalUser = _AppSettings.GetClinicalUser()
            sSqlCmd.Connection = dbConnection
            ' Takes the highest existing serial for the source, adds one and formats it as ten
            ' zero-padded digits. A highest serial of 0000000041 gives 42, returned as 0000000042
            ' behind Oracle's leading sign blank. With no rows, MAX is null, NVL supplies zero and
            ' the result is 0000000001.
            SqlQuery = "select to_char(to_number(nvl(max(AIC_SLNO),'0000000000'))+1, '0000000000')  slnoval  from intentauth where intentauth.src_slno='" & Replace(AppScrslno, "'", "''") & "'"
            ' With a central hospital, serials are counted per hospital code, so each HoCode gets
            ' its own sequence for the same source serial.
            If GetHospitalSettings.CentralHospital Then
                SqlQuery = SqlQuery & " And Iac_Mhcode = '" + System.Web.HttpContext.Current.Session("HoCode").ToString().Trim().Replace("'", "''") + "'"
            End If
            sSqlCmd.CommandText = SqlQuery
            Using reader = sSqlCmd.ExecuteReader()
                dataTable.Load(reader)
            End Using

            ' The connection is closed here on success, and the Finally disposes it again on
            ' either path.
            dbConnection.Close()
            Return dataTable
        Catch ex As Exception
            ' Logs in the same format as the reorder queries and returns Nothing, so callers must
            ' check for Nothing before reading slnoval.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sSqlCmd.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

End Class
