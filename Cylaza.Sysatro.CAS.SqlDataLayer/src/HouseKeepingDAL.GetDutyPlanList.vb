' Lists housekeeping duty plans from HK_DUTYPLANMAST, narrowed by caller-built filter text. When
' the outlet's HKPARAMETER flag enables user-group rights, it also limits plans to the locations
' and beds the session user holds in HK_USERGROUPRIGHTS. GetDutyPlanList runs scalar lookups on
' one command before its main query and clears parameters between them, because OLE DB binds ?
' markers by position. With _filterDetail set, it first collects matching DP_SLNO values, then
' queries each plan separately and merges the results; without it, one query returns the plans.
' Dates come back as dd/MM/yyyy text and SH_TYPE as Monthly, Weekly or Daily.
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.OracleClient
Partial Public Class HouseKeepingDAL

#Region "Member variables"
#End Region

#Region "Public Function"

#Region "Get DUT"
    ''' <summary>
    ''' Returns rows with DP_SLNO, DPD_FDATE, DPD_TDATE, DPC_REMARKS, DPD_EDDATE, US_CODE,
    ''' DPC_CANCEL and SH_TYPE. Both filters are read as starting with a three-character connector
    ''' such as "and". Some paths strip those three characters and add their own " and "; others
    ''' append the text after a space, so "and &lt;condition&gt;" fits both. Filters must hold no ?
    ''' markers, since parameters are added by position as the text grows.
    ''' </summary>
    Public Function GetDutyPlanList(Optional ByVal _Filter As String = "", Optional ByVal _filterDetail As String = "") As DataTable
        Dim _Appset As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Dim dtTemp As New DataTable
        Dim dtDetail As New DataTable
        Dim addFilter As String
        addFilter = ""
        Try
            _OleConn.ConnectionString = _Appset.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            ' A detail filter selects the two-step path: find the matching plan numbers first,
            ' then fetch each plan's master row.
            If _filterDetail.Trim.Length > 0 Then
                Dim _ConditionIDNO As String = ""
                ' Drops the first three characters of the trimmed detail filter, e.g. "and
                ' HK_DUTYPLANDETL.HL_CODE = 5" becomes " HK_DUTYPLANDETL.HL_CODE = 5", for use
                ' after the fixed "and" of the no-rights query. A trimmed filter shorter than
                ' three characters makes Remove throw, ending in the Catch.
                _ConditionIDNO = _filterDetail.Trim.Remove(0, 3)


                ' Reads the rights flag for the session outlet and "HoCode"; NVL turns a null flag
                ' into 'N'.
                sSql = " SELECT NVL (HKPARAMETER.HKC_ENABLEUSERGROUPWISERIGHTS, 'N') "
                sSql += "          HKC_ENABLEUSERGROUPWISERIGHTS "
                sSql += "  FROM HKPARAMETER "
                sSql += " WHERE HKPARAMETER.HKC_DEFAULTOUTLET = ? AND HKPARAMETER.MH_CODE = ? "
                Dim iStatus
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.Parameters.Clear()
                ' OLE DB ignores these parameter names; only the order counts, outlet first and
                ' then HoCode, matching the two ? markers. Concatenating with "" sends a missing
                ' session value as an empty string rather than DBNull.
                _OleDbCommand.Parameters.AddWithValue("OutletCode", "" & HttpContext.Current.Session("OutletCode"))
                _OleDbCommand.Parameters.AddWithValue("HoCode", "" & HttpContext.Current.Session("HoCode"))
                iStatus = _OleDbCommand.ExecuteScalar
                ' Clearing here makes the user-code parameters added next the only ones, so they
                ' bind from the first ?.
                _OleDbCommand.Parameters.Clear()


                ' iStatus is a late-bound Object. A missing HKPARAMETER row yields Nothing, which
                ' is not equal to "Y", so the no-rights query is used.
                If iStatus = "Y" Then

                    Dim sqlCenter As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "
                    Dim centalHospitalName

                    _OleDbCommand.CommandText = sqlCenter
                    centalHospitalName = Convert.ToString(_OleDbCommand.ExecuteScalar)

                    ' sql to retrieve dta from dutypaln master
                    sSql = " SELECT distinct(DP_SLNO)"
                    sSql += " FROM HK_DUTYPLANDETL "
                    sSql += " WHERE "

                    ' Both outcomes build the same text: plans with a detail row whose HL_CODE is
                    ' among the user's location rights, or whose BD_CODE is among the user's bed
                    ' rights. Each IN subquery adds its own UserCode parameter, two in all, in the
                    ' order of the ? markers.
                    If centalHospitalName <> "Y" Then

                        sSql += " HK_DUTYPLANDETL.HL_CODE in(select HK_USERGROUPRIGHTS.HL_CODE from HK_USERGROUPRIGHTS,HK_DUTYPLANMAST  "
                        ' nvl(...,0)<>0 skips detail rows whose HL_CODE is null or 0. The BD_CODE
                        ' half skips rows with a null bed code through nvl(...,'N')<>'N'.
                        sSql += "                   WHERE HK_USERGROUPRIGHTS.US_CODE = ? and nvl(HK_DUTYPLANDETL.HL_CODE,0)<>0 "
                        _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))
                        sSql += "   and HK_DUTYPLANDETL.DP_SLNO=HK_DUTYPLANMAST.dp_slno"

                        ' Both filters are appended inside the subquery, before its closing
                        ' parenthesis, so they may refer to HK_DUTYPLANMAST and to the outer
                        ' HK_DUTYPLANDETL row. They are repeated in the BD_CODE subquery so both
                        ' halves of the OR apply the same conditions.
                        If _filterDetail.Trim.Length > 0 Then
                            sSql += " "
                            sSql += _filterDetail.Trim
                        End If
                        If _Filter.Trim.Length > 0 Then
                            sSql += " "
                            sSql += _Filter.Trim
                        End If

                        sSql += ")"
                        sSql += "   or  HK_DUTYPLANDETL.BD_CODE in(select HK_USERGROUPRIGHTS.BD_CODE from HK_USERGROUPRIGHTS,HK_DUTYPLANMAST  "
                        sSql += "                   WHERE HK_USERGROUPRIGHTS.US_CODE = ? and nvl(HK_DUTYPLANDETL.BD_CODE,'N')<>'N' "
                        _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))
                        sSql += "   and HK_DUTYPLANDETL.DP_SLNO=HK_DUTYPLANMAST.dp_slno"

                        If _filterDetail.Trim.Length > 0 Then
                            sSql += " "
                            sSql += _filterDetail.Trim
                        End If
                        If _Filter.Trim.Length > 0 Then
                            sSql += " "
                            sSql += _Filter.Trim
                        End If

                        sSql += ")"

                    Else

                        sSql += " HK_DUTYPLANDETL.HL_CODE in(select HK_USERGROUPRIGHTS.HL_CODE from HK_USERGROUPRIGHTS,HK_DUTYPLANMAST  "
                        sSql += "                    where HK_USERGROUPRIGHTS.US_CODE = ?  and nvl(HK_DUTYPLANDETL.HL_CODE,0)<>0 "
                        _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))
                        sSql += "   and HK_DUTYPLANDETL.DP_SLNO=HK_DUTYPLANMAST.dp_slno"

                        If _filterDetail.Trim.Length > 0 Then
                            sSql += " "
                            sSql += _filterDetail.Trim
                        End If
                        If _Filter.Trim.Length > 0 Then
                            sSql += " "
                            sSql += _Filter.Trim
                        End If

                        sSql += ")"
                        sSql += "   or  HK_DUTYPLANDETL.BD_CODE in(select HK_USERGROUPRIGHTS.BD_CODE from HK_USERGROUPRIGHTS,HK_DUTYPLANMAST  "
                        sSql += "                    where HK_USERGROUPRIGHTS.US_CODE = ?  and nvl(HK_DUTYPLANDETL.BD_CODE,'N')<>'N' "
                        _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))
                        sSql += "   and HK_DUTYPLANDETL.DP_SLNO=HK_DUTYPLANMAST.dp_slno"
                        If _filterDetail.Trim.Length > 0 Then
                            sSql += " "
                            sSql += _filterDetail.Trim
                        End If
                        If _Filter.Trim.Length > 0 Then
                            sSql += " "
                            sSql += _Filter.Trim
                        End If

                        sSql += ")"

                    End If
                Else
                    ' Without rights, plans are matched by joining master to detail and applying
                    ' the stripped detail filter followed by _Filter.
                    sSql = " SELECT distinct(HK_DUTYPLANDETL.DP_SLNO)"
                    sSql += " FROM HK_DUTYPLANMAST,HK_DUTYPLANDETL "
                    sSql += " WHERE  HK_DUTYPLANMAST.DP_SLNO=HK_DUTYPLANDETL.DP_SLNO and "
                    sSql += _ConditionIDNO.Trim
                    If _Filter.Trim.Length > 0 Then
                        sSql += " "
                        sSql += _Filter.Trim
                    End If

                End If
                _OleDbCommand.CommandText = sSql
                ' _dt now holds only DP_SLNO values, one row per plan because of DISTINCT.
                Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                    _dt.Load(reader)
                End Using

                dtDetail.Clear()
                ' With no matching plans, this DP_SLNO-only table comes back empty, so an empty
                ' result here has a different column set from the detail rows returned otherwise.
                If _dt.Rows.Count <= 0 Then
                    Return _dt
                Else
                    ' One query runs per plan number, so N matching plans cost N round trips on
                    ' the same open connection.
                    For Each row As DataRow In _dt.Rows
                        ' sql to retrieve dta from dutypaln master
                        sSql = "SELECT DP_SLNO, "
                        ' The inner query formats the dates and decodes SH_TYPE. DECODE has no
                        ' default, so any code other than M, W or D decodes to null.
                        sSql += "  DPD_FDATE, "
                        sSql += "  DPD_TDATE, "
                        sSql += "  DPC_REMARKS, "
                        sSql += "  DPD_EDDATE, "
                        sSql += "  US_CODE, "
                        sSql += "  DPC_CANCEL, "
                        sSql += "  SH_TYPE "
                        sSql += "FROM "
                        sSql += "  (SELECT HK_DUTYPLANMAST.DP_SLNO, "
                        sSql += "    TO_CHAR(HK_DUTYPLANMAST.DPD_FDATE,'dd/MM/yyyy') AS DPD_FDATE, "
                        sSql += "    TO_CHAR(HK_DUTYPLANMAST.DPD_TDATE,'dd/MM/yyyy') AS DPD_TDATE, "
                        sSql += "    HK_DUTYPLANMAST.DPC_REMARKS, "
                        sSql += "    HK_DUTYPLANMAST.DPD_EDDATE, "
                        sSql += "    HK_DUTYPLANMAST.US_CODE, "
                        sSql += "    HK_DUTYPLANMAST.DPC_CANCEL, "
                        sSql += "    DECODE(HK_DUTYPLANMAST.SH_TYPE,'M','Monthly','W','Weekly','D','Daily') AS SH_TYPE "
                        sSql += "  FROM HK_DUTYPLANMAST, "
                        ' hk_dutyplandetl is listed with no join condition, so the plan's master
                        ' row repeats once per detail row, and _Filter, appended inside, can test
                        ' detail columns. The outer GROUP BY folds the copies back into one row
                        ' per distinct set of values.
                        sSql += "    hk_dutyplandetl "
                        sSql += "  WHERE HK_DUTYPLANMAST.DP_SLNO =? "
                        _OleDbCommand.Parameters.Clear()
                        ' Parameters are reset for each plan, so each query binds exactly one ?,
                        ' the trimmed plan number.
                        _OleDbCommand.Parameters.AddWithValue("DP_SLNO", row("DP_SLNO").ToString().Trim())
                        If _Filter.Trim.Length > 0 Then
                            sSql += " "
                            sSql += _Filter.Trim
                        End If
                        sSql += "  ) "
                        sSql += "GROUP BY DP_SLNO, "
                        sSql += "  DPD_FDATE, "
                        sSql += "  DPD_TDATE, "
                        sSql += "  DPC_REMARKS, "
                        sSql += "  DPD_EDDATE, "
                        sSql += "  US_CODE, "
                        sSql += "  DPC_CANCEL, "
                        sSql += "  SH_TYPE "
                        ' These columns are the dd/MM/yyyy text from the inner query, so the sort
                        ' is textual and compares the day digits first.
                        sSql += "ORDER BY DPD_FDATE DESC, "
                        sSql += "  DPD_TDATE DESC"
                        _OleDbCommand.CommandText = sSql
                        dtTemp = New DataTable
                        ' The first plan's table becomes dtDetail, and later plans are merged onto
                        ' it. Merge with no primary key appends rows, so each plan's rows follow
                        ' in the order the plan numbers were read. If the first plan yields no
                        ' rows, dtDetail stays empty and the next plan's table replaces it.
                        If dtDetail.Rows.Count > 0 Then
                            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                                dtTemp.Load(reader)
                            End Using
                            dtDetail.Merge(dtTemp)
                        Else
                            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                                dtTemp.Load(reader)
                            End Using
                            dtDetail = dtTemp
                            dtTemp.Dispose()
                        End If
                    Next

                    Return dtDetail
                End If
            Else
                ' Without a detail filter, the plans are read in one query, restricted by rights
                ' when the HKPARAMETER flag is "Y".
                If _filterDetail.Trim.Length <= 0 Or _Filter.Trim.Length > 0 Then
                    sSql = " SELECT NVL (HKPARAMETER.HKC_ENABLEUSERGROUPWISERIGHTS, 'N') "
                    sSql += "          HKC_ENABLEUSERGROUPWISERIGHTS "
                    sSql += "  FROM HKPARAMETER "
                    sSql += " WHERE HKPARAMETER.HKC_DEFAULTOUTLET = ? AND HKPARAMETER.MH_CODE = ? "
                    Dim iStatus
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("OutletCode", "" & HttpContext.Current.Session("OutletCode"))
                    _OleDbCommand.Parameters.AddWithValue("HoCode", "" & HttpContext.Current.Session("HoCode"))
                    iStatus = _OleDbCommand.ExecuteScalar
                    _OleDbCommand.Parameters.Clear()


                    If iStatus = "Y" Then

                        Dim sqlCenter As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "
                        Dim centalHospitalName

                        _OleDbCommand.CommandText = sqlCenter
                        centalHospitalName = Convert.ToString(_OleDbCommand.ExecuteScalar)

                        ' sql to retrieve dta from dutypaln master
                        sSql = "  SELECT HK_DUTYPLANMAST.DP_SLNO, "
                        sSql += "         TO_CHAR (DPD_FDATE, 'dd/MM/yyyy') AS DPD_FDATE, "
                        sSql += "         TO_CHAR (DPD_TDATE, 'dd/MM/yyyy') AS DPD_TDATE, "
                        sSql += "         DPC_REMARKS, "
                        sSql += "         DPD_EDDATE, "
                        sSql += "         US_CODE, "
                        sSql += "         HK_DUTYPLANMAST.DPC_CANCEL, "
                        sSql += "         DECODE (SH_TYPE,  'M', 'Monthly',  'W', 'Weekly','D','Daily') AS SH_TYPE "
                        ' First half of a UNION: plans with a detail row whose HL_CODE is in the
                        ' user's location rights. The second half does the same for BD_CODE and
                        ' bed rights, and UNION returns a plan found through both only once.
                        sSql += "    FROM HK_DUTYPLANMAST, HK_DUTYPLANDETL "
                        sSql += "   WHERE HK_DUTYPLANMAST.DP_SLNO = HK_DUTYPLANDETL.DP_SLNO "
                        ' The filter loses its first three characters and follows the code's own "
                        ' and ". For example, "and HK_DUTYPLANMAST.DPC_CANCEL = 'N'" becomes
                        ' "HK_DUTYPLANMAST.DPC_CANCEL = 'N'" after the trim. The same text is
                        ' added to both halves of the UNION.
                        If _Filter.Trim.Length > 0 Then
                            sSql += " and "
                            addFilter = _Filter.Trim.Remove(0, 3)
                            sSql += addFilter.Trim
                        End If



                        ' Both outcomes add the same clause. The UserCode parameter here binds to
                        ' the first ?, and the one in the second half binds to the second.
                        If centalHospitalName <> "Y" Then

                            sSql += " and HK_DUTYPLANDETL.HL_CODE in(select HK_USERGROUPRIGHTS.HL_CODE from HK_USERGROUPRIGHTS  "
                            sSql += "                   WHERE HK_USERGROUPRIGHTS.US_CODE = ? and nvl(HK_DUTYPLANDETL.HL_CODE,0)<>0) "
                            _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))

                        Else
                            sSql += " and HK_DUTYPLANDETL.HL_CODE in(select HK_USERGROUPRIGHTS.HL_CODE from HK_USERGROUPRIGHTS  "
                            sSql += "                    where HK_USERGROUPRIGHTS.US_CODE = ?  and nvl(HK_DUTYPLANDETL.HL_CODE,0)<>0) "
                            _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))

                        End If
                        ' Grouping by every selected expression gives one row per plan and set of
                        ' values, even when a plan has many matching detail rows. This branch adds
                        ' no ORDER BY, so row order is left to the database.
                        sSql += " GROUP BY HK_DUTYPLANDETL.DP_SLNO, "
                        sSql += "         HK_DUTYPLANMAST.DP_SLNO, "
                        sSql += "         TO_CHAR (DPD_FDATE, 'dd/MM/yyyy'), "
                        sSql += "         TO_CHAR (DPD_TDATE, 'dd/MM/yyyy'), "
                        sSql += "         DPC_REMARKS, "
                        sSql += "         DPD_EDDATE, "
                        sSql += "         US_CODE, "
                        sSql += "         HK_DUTYPLANMAST.DPC_CANCEL, "
                        sSql += "         DECODE (SH_TYPE,  'M', 'Monthly',  'W', 'Weekly','D','Daily') "
                        sSql += "         union    "
                        sSql += " SELECT HK_DUTYPLANMAST.DP_SLNO, "
                        sSql += "         TO_CHAR (DPD_FDATE, 'dd/MM/yyyy') AS DPD_FDATE, "
                        sSql += "         TO_CHAR (DPD_TDATE, 'dd/MM/yyyy') AS DPD_TDATE, "
                        sSql += "         DPC_REMARKS, "
                        sSql += "         DPD_EDDATE, "
                        sSql += "         US_CODE, "
                        sSql += "         HK_DUTYPLANMAST.DPC_CANCEL, "
                        sSql += "         DECODE (SH_TYPE,  'M', 'Monthly',  'W', 'Weekly','D','Daily') AS SH_TYPE "
                        sSql += "    FROM HK_DUTYPLANMAST, HK_DUTYPLANDETL "
                        sSql += "   WHERE HK_DUTYPLANMAST.DP_SLNO = HK_DUTYPLANDETL.DP_SLNO "
                        If _Filter.Trim.Length > 0 Then
                            sSql += " and "
                            addFilter = _Filter.Trim.Remove(0, 3)
                            sSql += addFilter.Trim
                        End If

                        If centalHospitalName <> "Y" Then
                            sSql += "   and  HK_DUTYPLANDETL.BD_CODE in(select HK_USERGROUPRIGHTS.BD_CODE from HK_USERGROUPRIGHTS  "
                            sSql += "                   WHERE HK_USERGROUPRIGHTS. US_CODE = ? and nvl(HK_DUTYPLANDETL.BD_CODE,'N')<>'N') "
                            _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))
                        Else

                            sSql += "   and  HK_DUTYPLANDETL.BD_CODE in(select HK_USERGROUPRIGHTS.BD_CODE from HK_USERGROUPRIGHTS  "
                            sSql += "                    where HK_USERGROUPRIGHTS.US_CODE = ?  and nvl(HK_DUTYPLANDETL.BD_CODE,'N')<>'N') "
                            _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))

                        End If

                        sSql += " GROUP BY HK_DUTYPLANDETL.DP_SLNO, "
                        sSql += "         HK_DUTYPLANMAST.DP_SLNO, "
                        sSql += "         TO_CHAR (DPD_FDATE, 'dd/MM/yyyy'), "
                        sSql += "         TO_CHAR (DPD_TDATE, 'dd/MM/yyyy'), "
                        sSql += "         DPC_REMARKS, "
                        sSql += "         DPD_EDDATE, "
                        sSql += "         US_CODE, "
                        sSql += "         HK_DUTYPLANMAST.DPC_CANCEL, "
                        sSql += "         DECODE (SH_TYPE,  'M', 'Monthly',  'W', 'Weekly','D','Daily') "
                    Else
                        ' Without rights, every plan that has at least one detail row is listed,
                        ' once per distinct set of values, sorted descending by the formatted date
                        ' text.
                        sSql = "SELECT DP_SLNO, "
                        sSql += "  DPD_FDATE, "
                        sSql += "  DPD_TDATE, "
                        sSql += "  DPC_REMARKS, "
                        sSql += "  DPD_EDDATE, "
                        sSql += "  US_CODE, "
                        sSql += "  DPC_CANCEL, "
                        sSql += "  SH_TYPE "
                        sSql += "FROM "
                        sSql += "  (SELECT HK_DUTYPLANMAST.DP_SLNO, "
                        sSql += "    TO_CHAR(HK_DUTYPLANMAST.DPD_FDATE,'dd/MM/yyyy') AS DPD_FDATE, "
                        sSql += "    TO_CHAR(HK_DUTYPLANMAST.DPD_TDATE,'dd/MM/yyyy') AS DPD_TDATE, "
                        sSql += "    HK_DUTYPLANMAST.DPC_REMARKS, "
                        sSql += "    HK_DUTYPLANMAST.DPD_EDDATE, "
                        sSql += "    HK_DUTYPLANMAST.US_CODE, "
                        sSql += "    HK_DUTYPLANMAST.DPC_CANCEL, "
                        sSql += "    DECODE(HK_DUTYPLANMAST.SH_TYPE,'M','Monthly','W','Weekly','D','Daily') AS SH_TYPE "
                        sSql += "  FROM HK_DUTYPLANMAST, "
                        sSql += "    hk_dutyplandetl "
                        ' As in the rights branch, _Filter loses its first three characters and
                        ' follows the code's own " and ".
                        sSql += "   WHERE HK_DUTYPLANMAST.DP_SLNO = HK_DUTYPLANDETL.DP_SLNO "
                        If _Filter.Trim.Length > 0 Then
                            sSql += " and "
                            addFilter = _Filter.Trim.Remove(0, 3)
                            sSql += addFilter.Trim
                        End If
                        sSql += "  ) "
                        sSql += "GROUP BY DP_SLNO, "
                        sSql += "  DPD_FDATE, "
                        sSql += "  DPD_TDATE, "
                        sSql += "  DPC_REMARKS, "
                        sSql += "  DPD_EDDATE, "
                        sSql += "  US_CODE, "
                        sSql += "  DPC_CANCEL, "
                        sSql += "  SH_TYPE "
                        sSql += "   ORDER BY DPD_FDATE DESC, "
                        sSql += "  DPD_TDATE DESC"
                    End If
                    ' The command now holds two UserCode parameters on the rights branch, or none
                    ' on the no-rights branch after the earlier Clear.
                    _OleDbCommand.CommandText = sSql
                    Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                        _dt.Load(reader)
                    End Using
                    Return _dt
                End If
                If _filterDetail.Trim.Length <= 0 Or _Filter.Trim.Length <= 0 Then
                    sSql = " SELECT NVL (HKPARAMETER.HKC_ENABLEUSERGROUPWISERIGHTS, 'N') "
                    sSql += "          HKC_ENABLEUSERGROUPWISERIGHTS "
                    sSql += "  FROM HKPARAMETER "
                    sSql += " WHERE HKPARAMETER.HKC_DEFAULTOUTLET = ? AND HKPARAMETER.MH_CODE = ? "
                    Dim iStatus
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("OutletCode", "" & HttpContext.Current.Session("OutletCode"))
                    _OleDbCommand.Parameters.AddWithValue("HoCode", "" & HttpContext.Current.Session("HoCode"))
                    iStatus = _OleDbCommand.ExecuteScalar
                    _OleDbCommand.Parameters.Clear()


                    If iStatus = "Y" Then

                        Dim sqlCenter As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "
                        Dim centalHospitalName

                        _OleDbCommand.CommandText = sqlCenter
                        centalHospitalName = Convert.ToString(_OleDbCommand.ExecuteScalar)

                        ' sql to retrieve dta from dutypaln master
                        sSql = "  SELECT HK_DUTYPLANMAST.DP_SLNO, "
                        sSql += "         TO_CHAR (DPD_FDATE, 'dd/MM/yyyy') AS DPD_FDATE, "
                        sSql += "         TO_CHAR (DPD_TDATE, 'dd/MM/yyyy') AS DPD_TDATE, "
                        sSql += "         DPC_REMARKS, "
                        sSql += "         DPD_EDDATE, "
                        sSql += "         US_CODE, "
                        sSql += "         HK_DUTYPLANMAST.DPC_CANCEL, "
                        sSql += "         DECODE (SH_TYPE,  'M', 'Monthly',  'W', 'Weekly','D','Daily') AS SH_TYPE "
                        sSql += "    FROM HK_DUTYPLANMAST, HK_DUTYPLANDETL "
                        sSql += "   WHERE HK_DUTYPLANMAST.DP_SLNO = HK_DUTYPLANDETL.DP_SLNO "
                        If _Filter.Trim.Length > 0 Then
                            sSql += " and "
                            addFilter = _Filter.Trim.Remove(0, 3)
                            sSql += addFilter.Trim
                        End If



                        If centalHospitalName <> "Y" Then

                            sSql += " and HK_DUTYPLANDETL.HL_CODE in(select HK_USERGROUPRIGHTS.HL_CODE from HK_USERGROUPRIGHTS  "
                            sSql += "                   WHERE HK_USERGROUPRIGHTS.US_CODE = ? and nvl(HK_DUTYPLANDETL.HL_CODE,0)<>0) "
                            _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))

                        Else
                            sSql += " and HK_DUTYPLANDETL.HL_CODE in(select HK_USERGROUPRIGHTS.HL_CODE from HK_USERGROUPRIGHTS  "
                            sSql += "                    where HK_USERGROUPRIGHTS.US_CODE = ? and nvl(HK_DUTYPLANDETL.HL_CODE,0)<>0) "
                            _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))

                        End If
                        sSql += " GROUP BY HK_DUTYPLANDETL.DP_SLNO, "
                        sSql += "         HK_DUTYPLANMAST.DP_SLNO, "
                        sSql += "         TO_CHAR (DPD_FDATE, 'dd/MM/yyyy'), "
                        sSql += "         TO_CHAR (DPD_TDATE, 'dd/MM/yyyy'), "
                        sSql += "         DPC_REMARKS, "
                        sSql += "         DPD_EDDATE, "
                        sSql += "         US_CODE, "
                        sSql += "         HK_DUTYPLANMAST.DPC_CANCEL, "
                        sSql += "         DECODE (SH_TYPE,  'M', 'Monthly',  'W', 'Weekly','D','Daily') "
                        sSql += "         union    "
                        sSql += " SELECT HK_DUTYPLANMAST.DP_SLNO, "
                        sSql += "         TO_CHAR (DPD_FDATE, 'dd/MM/yyyy') AS DPD_FDATE, "
                        sSql += "         TO_CHAR (DPD_TDATE, 'dd/MM/yyyy') AS DPD_TDATE, "
                        sSql += "         DPC_REMARKS, "
                        sSql += "         DPD_EDDATE, "
                        sSql += "         US_CODE, "
                        sSql += "         HK_DUTYPLANMAST.DPC_CANCEL, "
                        sSql += "         DECODE (SH_TYPE,  'M', 'Monthly',  'W', 'Weekly','D','Daily') AS SH_TYPE "
                        sSql += "    FROM HK_DUTYPLANMAST, HK_DUTYPLANDETL "
                        sSql += "   WHERE HK_DUTYPLANMAST.DP_SLNO = HK_DUTYPLANDETL.DP_SLNO "
                        If _Filter.Trim.Length > 0 Then
                            sSql += " and "
                            addFilter = _Filter.Trim.Remove(0, 3)
                            sSql += addFilter.Trim
                        End If

                        If centalHospitalName <> "Y" Then
                            sSql += "   and  HK_DUTYPLANDETL.BD_CODE in(select HK_USERGROUPRIGHTS.BD_CODE from HK_USERGROUPRIGHTS  "
                            sSql += "                   WHERE HK_USERGROUPRIGHTS.US_CODE = ? and nvl(HK_DUTYPLANDETL.BD_CODE,'N')<>'N') "
                            _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))
                        Else

                            sSql += "   and  HK_DUTYPLANDETL.BD_CODE in(select HK_USERGROUPRIGHTS.BD_CODE from HK_USERGROUPRIGHTS  "
                            sSql += "                    where HK_USERGROUPRIGHTS.US_CODE = ?  and nvl(HK_DUTYPLANDETL.BD_CODE,'N')<>'N') "
                            _OleDbCommand.Parameters.AddWithValue("UserCode", "" & HttpContext.Current.Session("UserCode"))

                        End If

                        sSql += " GROUP BY HK_DUTYPLANDETL.DP_SLNO, "
                        sSql += "         HK_DUTYPLANMAST.DP_SLNO, "
                        sSql += "         TO_CHAR (DPD_FDATE, 'dd/MM/yyyy'), "
                        sSql += "         TO_CHAR (DPD_TDATE, 'dd/MM/yyyy'), "
                        sSql += "         DPC_REMARKS, "
                        sSql += "         DPD_EDDATE, "
                        sSql += "         US_CODE, "
                        sSql += "         HK_DUTYPLANMAST.DPC_CANCEL, "
                        sSql += "         DECODE (SH_TYPE,  'M', 'Monthly',  'W', 'Weekly','D','Daily') "
                    Else
                        ' sql to retrieve dta from dutypaln master
                        sSql = " SELECT  "
                        sSql += "DP_SLNO, to_char(DPD_FDATE,'dd/MM/yyyy') as DPD_FDATE,to_char(DPD_TDATE,'dd/MM/yyyy') as DPD_TDATE,  "
                        sSql += "   DPC_REMARKS, DPD_EDDATE, US_CODE,  "
                        sSql += "   DPC_CANCEL,     decode(SH_TYPE,'M','Monthly','W','Weekly','D','Daily') as SH_TYPE "
                        sSql += " FROM HK_DUTYPLANMAST "
                        If _Filter.Trim.Length > 0 Then
                            sSql += " where "
                            addFilter = _Filter.Trim.Remove(0, 3)
                            sSql += addFilter.Trim
                        End If

                    End If
                    _OleDbCommand.CommandText = sSql
                    Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                        _dt.Load(reader)
                    End Using
                    Return _dt
                End If
            End If
        Catch ex As Exception
            ' Logs the method name, message and request URL, so a web request must be in progress.
            ' The caller then receives Nothing.
            _Appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try

    End Function
#End Region
#End Region
End Class
