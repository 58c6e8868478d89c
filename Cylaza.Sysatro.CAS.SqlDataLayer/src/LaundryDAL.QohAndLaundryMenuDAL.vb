' Data-access routines for laundry and uniform stock figures, dress-making requests, and per-user
' menu and module lists. Each method opens its own OleDb connection from AppSettings, builds SQL
' with positional "?" placeholders, runs it, and disposes the command and connection in Finally.
' Because OleDb binds parameters by position, the order of AddWithValue calls must match the order
' of "?" in the finished text. Several queries filter by the session's "hoCode" value, so they
' need a live HttpContext with session state. On failure they log through
' AppSettings.SaveTextToFile with the method name and request URL, then return Nothing or False.
Imports System.Data.OleDb
Imports System.Web
Partial Public Class LaundryDAL


    ''' <summary>
    ''' Counts pstparam rows for the given MhCode whose description reads GENERALSTORE and whose
    ''' ST_INTENT flag is 'Y'. On an exception, Nothing becomes 0 for this Integer return type, so
    ''' the caller receives 0.
    ''' </summary>
    Public Function GetGeneralStoreCount(ByVal MhCode As String) As Integer
        Dim appset As New AppSettings
        Dim _Cmd As New OleDbCommand, _Con As New OleDbConnection, _SQLStr As String = "", _Result As Object = New Object
        Try
            _Con.ConnectionString = appset.GetConnectionString()
            _Con.Open()
            _Cmd.Connection = _Con

            _SQLStr = " SELECT COUNT (*) GENERALSTORECOUNT "
            _SQLStr += "FROM pstparam "
            ' Spaces are removed and the text is upper-cased before the comparison, so 'General
            ' Store', 'GENERAL STORE' and 'generalstore' all match.
            _SQLStr += "WHERE     UPPER(REPLACE (PSTPARAM.PSC_DESC, ' ', '')) = 'GENERALSTORE' "
            ' NVL turns a null ST_INTENT into 'N', so rows with no flag set are not counted.
            _SQLStr += "AND NVL (ST_INTENT, 'N') = 'Y' "
            _SQLStr += "AND PSTPARAM.PSC_MHCODE = ? "
            _Cmd.Parameters.AddWithValue("?", If(MhCode, ""))

            _Cmd.CommandText = _SQLStr
            ' ExecuteScalar yields the single COUNT value. CInt converts it before it is boxed
            ' into _Result, and Return unboxes it to Integer.
            _Result = CInt(_Cmd.ExecuteScalar())
            Return _Result
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the net on-hand quantity for an item as received minus returned, summed over
    ''' LL_UNIFORM_CW_DTL. Department and employee filters are optional, and the session hoCode
    ''' always applies. For example, rows (10 received, 2 returned) and (5, 0) give 13, and no
    ''' matching rows give 0 through NVL.
    ''' </summary>
    Public Function GetQoh(ByVal Itemcode As String, Optional ByVal DeptCode As String = "", Optional ByVal Empcode As String = "") As String
        Dim appset As New AppSettings
        Dim _Cmd As New OleDbCommand, _Con As New OleDbConnection, _SQLStr As String = "", _Result As Object = New Object
        Try
            _Con.ConnectionString = appset.GetConnectionString()
            _Con.Open()
            _Cmd.Connection = _Con

            _SQLStr = " SELECT NVL(SUM(UCWN_ITEM_RECEIVED_QTY-UCWN_ITEM_RETURNED_QTY),0) "
            _SQLStr += "FROM LL_UNIFORM_CW_DTL "
            _SQLStr += " WHERE  UCWC_ITEM_CODE =? "
            _Cmd.Parameters.AddWithValue("?", If(Itemcode, ""))
            ' An empty string, the default, skips the filter. A Nothing DeptCode or Empcode throws
            ' inside the Try, so the call is logged and returns Nothing.
            If DeptCode.Length > 0 Then
                _SQLStr += " and  UCWC_DP_CODE= ? "
                _Cmd.Parameters.AddWithValue("?", DeptCode)
            End If
            If Empcode.Length > 0 Then
                _SQLStr += " and  UCWC_US_CODE= ? "
                _Cmd.Parameters.AddWithValue("?", Empcode)
            End If

            ' This condition is appended after the optional ones, so its parameter is added last,
            ' in the same position as its placeholder.
            _SQLStr += "AND MH_CODE = ?  "
            ' Convert.ToString turns a missing session value into an empty string.
            _Cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))

            _Cmd.CommandText = _SQLStr
            _Result = _Cmd.ExecuteScalar()
            Return _Result
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks one dress-making request header as cancelled and records the reason and the cancelling
    ''' user, inside a transaction. It returns True after commit, or False after rollback. The
    ''' connection is opened before the Try, so an open failure reaches the caller unlogged.
    ''' </summary>
    Public Function CancelDressMakingRequestHDR(ByVal docNo As Integer, ByVal cnclBy As String, ByVal cnclReason As String)
        Dim appset As New AppSettings
        Dim _Cmd As New OleDbCommand, _Con As New OleDbConnection, _SQLStr As String = ""
        Dim trans As OleDbTransaction = Nothing
        Dim _Id As Integer = 0
        _Con.ConnectionString = appset.GetConnectionString()
        _Con.Open()
        _Cmd.Connection = _Con
        Try
            trans = _Con.BeginTransaction()
            _Cmd.Transaction = trans
            ' docNo is an Integer placed straight into the text. The two placeholders bind in
            ' order: reason first, then user.
            _SQLStr = "update LL_DRESSMAKINGREQUESTHDR set DMRN_CANCEL='Y', DMRN_CANCELREASON=?, DMRN_CANUSCODE=? where DMRN_SERIAL=" & docNo
            _Cmd.Parameters.Clear()
            _Cmd.CommandText = _SQLStr
            ' The reason is bound as LongVarChar so long text can be passed. The empty parameter
            ' name does not matter because OleDb matches by position.
            Dim parm4 As New OleDbParameter("", OleDbType.LongVarChar)
            parm4.Value = cnclReason
            _Cmd.Parameters.Add(parm4)
            _Cmd.Parameters.AddWithValue("?", If(cnclBy, ""))
            ' The affected-row count is not checked, so a docNo that matches no header still
            ' commits and returns True.
            _Cmd.ExecuteNonQuery()
            trans.Commit()
            Return True
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' trans is still Nothing if BeginTransaction itself threw, so the rollback is skipped
            ' in that case.
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            _Cmd.Dispose()
            _Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one grid row per non-cancelled request and tailor within the session HoCode, newest
    ''' serial first. Each row holds the distinct item count, the total requested quantity, and
    ''' Rate, the sum of tailor rate times quantity, where a missing rate counts as 0.
    ''' </summary>
    Public Function SearchGridDressMakingRequest(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal Tailor As String, ByVal docno As Integer, Optional ByVal RefDate As Date = Nothing, Optional ByVal EntryDate As Date = Nothing) As DataTable
        Dim _AppSetting As New AppSettings
        Dim _DT As New DataTable
        Dim _Cmd As New OleDbCommand, _Con As New OleDbConnection, _SQLStr As String = ""
        Try
            _Con.ConnectionString = _AppSetting.GetConnectionString()
            _Con.Open()
            _Cmd.Connection = _Con
            ' The (+) markers keep detail lines that have no item-master or tailor-rate row. The
            ' tailor join is inner, so lines without a matching tailor are dropped.
            _SQLStr = "select  DTL.DMRN_SERIAL DocNo, TAILOR.TAILORNAME , count( distinct DTL.DMRC_ITEM_CODE) NoOFitems,sum(DTL.DMRN_ITEM_RQSTD_QTY) RequestedQty, sum(nvl(TailorRate.NRATE,0)*DTL.DMRN_ITEM_RQSTD_QTY) Rate, " & _
                    " to_char(DMRD_REFDATE,'dd/mm/yyyy')  ReferenceDate, to_char(DMRD_ENTDATE,'dd/mm/yyyy')   EntryDate " & _
                    " from LL_DressMakingRequestDTL DTL, LL_TAILORRATES TailorRate, LL_ITEMMASTER ITEMS," & _
                    " LL_DressMakingRequestHDR  HDR,  LL_TAILORMASTER Tailor" & _
                    " where DTL.DMRN_SERIAL=HDR.DMRN_SERIAL and" & _
                    " ITEMS.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and" & _
                    " TAILORRATE.ITEMCODE(+)=DTL.DMRC_ITEM_CODE and" & _
                    " TAILORRATE.TAILORCODE(+)=DTL.DMRC_TLR_CODE and" & _
                    " TAILOR.TAILORCODE=DTL.DMRC_TLR_CODE"
            ' If EntryDate is given, only entries on that exact day match, and RefDT/EntryDT are
            ' ignored. Otherwise a range is applied only when both RefDT and EntryDT are set, and
            ' both bounds test the entry date. For example, RefDT and EntryDT two days apart cover
            ' three whole days, from 00:00:00 on the first to 23:59:59 on the last.
            If EntryDate = Nothing Then
                If Not RefDT = Nothing And Not EntryDT = Nothing Then
                    ' Formatting with InvariantCulture as dd/MM/yyyy keeps the text matching the
                    ' to_date mask whatever the server culture is.
                    _SQLStr += " and (HDR.DMRD_ENTDATE >= to_date('" & RefDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                    _SQLStr += " HDR.DMRD_ENTDATE <= to_date('" & EntryDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "
                End If
            Else
                _SQLStr = _SQLStr & " AND "
                ' trunc drops the time part, so every entry made on that calendar day matches.
                _SQLStr = _SQLStr & "trunc(HDR.DMRD_ENTDATE) = To_date('" & EntryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            ' The reference-date filter is independent of the entry-date branch above and is added
            ' with AND when set.
            If Not RefDate = Nothing Then
                _SQLStr = _SQLStr & " AND "
                _SQLStr = _SQLStr & "trunc(HDR.DMRD_REFDATE) = To_date('" & RefDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

            End If
            ' A Nothing Tailor compares equal to "" in VB, so it also skips this filter.
            If Tailor <> "" Then
                _SQLStr = _SQLStr & " AND "
                ' Both sides are upper-cased for a case-insensitive substring match. The '%'
                ' wildcards are joined in SQL, so the parameter carries plain text.
                _SQLStr = _SQLStr & "Upper(TAILOR.TAILORNAME) like '%' || ? || '%'"
                _Cmd.Parameters.AddWithValue("?", Tailor.ToUpper())

            End If

            ' A docno of zero or less means no serial filter.
            If docno > 0 Then
                _SQLStr = _SQLStr & " AND "
                _SQLStr = _SQLStr & "HDR.DMRN_SERIAL = " & docno
            End If

            ' The HoCode parameter follows the optional Tailor parameter, matching placeholder
            ' order. Any new "?" filter must be added in the same sequence.
            _SQLStr = _SQLStr & "  and HDR.MH_CODE =?"
            _Cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            _SQLStr = _SQLStr & "  and HDR.DMRN_CANCEL ='N'"

            ' Grouping also by tailor name means a request whose lines use two tailors returns two
            ' rows with the same DocNo.
            _SQLStr += "  group by DTL.DMRN_SERIAL,DMRD_REFDATE,DMRD_ENTDATE, TAILOR.TAILORNAME order by DTL.DMRN_SERIAL desc"


            _Cmd.CommandText = _SQLStr

            ' Load reads every row before the reader is closed by Using.
            Using _Rdr As OleDbDataReader = _Cmd.ExecuteReader()
                _DT.Load(_Rdr)
            End Using
            Return _DT
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _Con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Sums issued quantity in LL_Uniform_Issue for one department, employee and item under the
    ''' session hoCode, giving 0 when nothing was issued. Parameters bind in the order department,
    ''' employee, item, hoCode, matching the placeholders.
    ''' </summary>
    Public Function GetEmployeeQoh(ByVal Itemcode As String, ByVal DeptCode As String, ByVal Empcode As String) As String
        Dim appset As New AppSettings
        Dim _Cmd As New OleDbCommand, _Con As New OleDbConnection, _SQLStr As String = "", _Result As Object = New Object
        Try
            _Con.ConnectionString = appset.GetConnectionString()
            _Con.Open()
            _Cmd.Connection = _Con

            _SQLStr = "Select Nvl(Sum(Uin_Issued_Qty),0) From LL_Uniform_Issue Where Uic_Dp_Code = ? " & _
                      "And Uic_Em_Code = ? " & _
                      "And Uic_Item_Code = ? " & _
                      "And Mh_Code = ?  "
            _Cmd.Parameters.AddWithValue("?", If(DeptCode, ""))
            _Cmd.Parameters.AddWithValue("?", If(Empcode, ""))
            _Cmd.Parameters.AddWithValue("?", If(Itemcode, ""))
            _Cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            _Cmd.CommandText = _SQLStr
            _Result = _Cmd.ExecuteScalar()
            Return _Result
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _Con.Dispose()
        End Try
    End Function
End Class


''' <summary>
''' Builds navigation data. GetUserMenuData lists menu entries within one module, and GetUserModules
''' lists the modules themselves. Both run unrestricted queries for the two named users and
''' rights-filtered queries for everyone else.
''' </summary>
Public Class LaundryMenuDAL
    ''' <summary>
    ''' Combines WebMenu items, which carry ReportCode -1, with Mmreports entries, which all point
    ''' at the shared ReportForm.aspx and carry their RPT_CODE. The result is ordered by group
    ''' order, then item order.
    ''' </summary>
    Public Function GetUserMenuData(ByVal UserId As String, ByVal UserName As String, ByVal sModule As String, Optional ByVal ReportType As Char = "E"c) As DataTable
        Dim appset As New AppSettings
        Dim _Con As New OleDbConnection, _Cmd As New OleDbCommand, _dt As New DataTable, _SQLStr As String = ""
        Try
            _Con.ConnectionString = appset.GetConnectionString
            _Con.Open()
            _Cmd.Connection = _Con
            ' Trim and upper-case make the check ignore case and surrounding spaces. A Nothing
            ' UserName throws, so the call is logged and returns Nothing.
            If UserName.ToUpper().Trim() = "DSOFT" Or UserName.ToUpper().Trim() = "SUPERVISOR" Then

                _SQLStr = " Select * From ( "
                _SQLStr += " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,"
                _SQLStr += " A.CMENU_URL MenuURL, b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode "
                _SQLStr += " From WebMenu A,submenu B where A.CMODULE=B.CMODULE and  "
                _SQLStr &= " A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE=? AND B.ENTRY_REPORT=? "
                _Cmd.Parameters.AddWithValue("?", If(sModule, ""))
                _Cmd.Parameters.AddWithValue("?", CStr(ReportType))
                _SQLStr += " Union All "
                _SQLStr += " Select B.CMODULE Module,B.SUBMENU_NAME MenuGroup,A.RPT_NAME MenuName,A.RPT_SUBID MenuId,'../Laundry/Reports/ReportForm.aspx' MenuUrl, "
                _SQLStr += " B.NMAIN_MENU MenuGroupId,B.NMENU_ORDER MenuGroupOrder,A.RPT_ORDER MenuOrder,RPT_CODE ReportCode From Mmreports A,Submenu B "
                ' The correlated subquery keeps reports whose module code belongs to the module
                ' with short name sModule. The menu-group link is made inside that subquery.
                _SQLStr &= " Where A.MODL_CODE=(Select MODL_CODE From Mmdynmodule Where SHT_NAME=? AND A.NMAIN_MENU=B.NMAIN_MENU)  "
                _Cmd.Parameters.AddWithValue("?", If(sModule, ""))
                ' In this branch report groups flagged 'R' are also accepted, so with the default
                ' 'E' these users also see report entries. The rights-filtered branch below does
                ' not add 'R'. Parameter order here is module, type, module, module, type.
                _SQLStr &= " AND B.CMODULE=? AND (B.ENTRY_REPORT=? OR B.ENTRY_REPORT='R' )) "
                _Cmd.Parameters.AddWithValue("?", If(sModule, ""))
                _Cmd.Parameters.AddWithValue("?", CStr(ReportType))
                _SQLStr += "  Order By MenuGroupOrder,MenuOrder  "
            Else

                _SQLStr = " Select Menu.* from ( "
                _SQLStr += " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,A.CMENU_URL MenuURL, "
                _SQLStr += " b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode from  "
                _SQLStr += " WebMenu A,submenu B where A.CMODULE=B.CMODULE and "
                _SQLStr &= " A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE=? AND B.ENTRY_REPORT=? "
                _Cmd.Parameters.AddWithValue("?", If(sModule, ""))
                _Cmd.Parameters.AddWithValue("?", CStr(ReportType))
                _SQLStr += " Union All "
                _SQLStr += " Select B.CMODULE Module,B.SUBMENU_NAME MenuGroup,A.RPT_NAME MenuName,A.RPT_SUBID MenuId,'../Laundry/Reports/ReportForm.aspx' MenuUrl, "
                _SQLStr += " B.NMAIN_MENU MenuGroupId,B.NMENU_ORDER MenuGroupOrder,A.RPT_ORDER MenuOrder,RPT_CODE ReportCode From Mmreports A,Submenu B "
                _SQLStr &= " Where A.MODL_CODE=(Select MODL_CODE From Mmdynmodule Where SHT_NAME=? AND A.NMAIN_MENU=B.NMAIN_MENU)  "
                _Cmd.Parameters.AddWithValue("?", If(sModule, ""))
                _SQLStr &= " AND B.CMODULE=? AND B.ENTRY_REPORT=?"
                _Cmd.Parameters.AddWithValue("?", If(sModule, ""))
                _Cmd.Parameters.AddWithValue("?", CStr(ReportType))

                ' Although the webrights join is outer, the GRP_KEY IN test rejects null-extended
                ' rows. Only items with a rights row for the user's group remain, and a user with
                ' no group is mapped to key 99999.
                _SQLStr += " ) Menu, webrights where Menu.Module=webrights.CMODULE(+) and Menu.MenuId= webrights.NSUBMENU_ID(+) and "
                _SQLStr &= "  webrights.GRP_KEY in (Select nvl(GRP_KEY,99999) from users where us_code=?)"
                ' The sixth placeholder, after the five bound above, takes the user id.
                _Cmd.Parameters.AddWithValue("?", If(UserId, ""))

                _SQLStr += "  order by MenuGroupOrder,MenuOrder "
            End If


            _Cmd.CommandText = _SQLStr

            Using _Rdr As OleDbDataReader = _Cmd.ExecuteReader()
                _dt.Load(_Rdr)
            End Using
            ' The connection is closed here on success, and Finally disposes it in every case.
            _Con.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists each distinct module that has at least one web menu item or report. For other users,
    ''' it keeps only modules where the user's group holds a rights row, either on the module's
    ''' menus or on a report sub-id. The outer DISTINCT removes duplicates that UNION ALL produces
    ''' when a module has both menus and reports.
    ''' </summary>
    Public Function GetUserModules(ByVal UserId As String, ByVal UserName As String) As DataTable
        Dim appset As New AppSettings
        Dim _Con As New OleDbConnection, _Cmd As New OleDbCommand, _dt As New DataTable, _SQLStr As String = ""
        Try
            _Con.ConnectionString = appset.GetConnectionString
            _Con.Open()
            _Cmd.Connection = _Con
            If UserName.ToUpper().Trim() = "DSOFT" Or UserName.ToUpper().Trim() = "SUPERVISOR" Then

                _SQLStr = " Select  distinct MODL_CODE,MODL_NAME,SHT_NAME,SORTORDER From (  "
                _SQLStr += " Select distinct B.MODL_CODE,B.MODL_NAME,B.SHT_NAME,B.SORTORDER "
                _SQLStr += " From WebMenu A,MMDYNMODULE B where A.CMODULE=B.SHT_NAME    "
                _SQLStr += " Union All  "
                _SQLStr += " Select distinct B.MODL_CODE,B.MODL_NAME,B.SHT_NAME,B.SORTORDER From Mmreports A,Mmdynmodule B  "
                _SQLStr += " Where A.MODL_CODE=B. MODL_CODE "
                _SQLStr += " ) order by SORTORDER "
            Else

                _SQLStr = " Select  distinct MODL_CODE,MODL_NAME,SHT_NAME,SORTORDER From (  "
                _SQLStr += " Select distinct B.MODL_CODE,B.MODL_NAME,B.SHT_NAME,B.SORTORDER "
                _SQLStr += " From WebMenu A,MMDYNMODULE B,webrights C where A.CMODULE=B.SHT_NAME and A.CMODULE=C.CMODULE    "
                ' Each half of the union has its own user-id placeholder, so UserId is bound
                ' twice, in the same order as the placeholders.
                _SQLStr &= " and  C.GRP_KEY in (Select nvl(GRP_KEY,99999) from users where us_code=?) "
                _Cmd.Parameters.AddWithValue("?", If(UserId, ""))

                _SQLStr += " Union All  "
                _SQLStr += " Select distinct B.MODL_CODE,B.MODL_NAME,B.SHT_NAME,B.SORTORDER From Mmreports A,Mmdynmodule B,webrights C  "
                _SQLStr += " Where A.MODL_CODE=B. MODL_CODE and A.RPT_SUBID=C.NSUBMENU_ID and B.SHT_NAME=C.CMODULE and  "
                _SQLStr &= "  C.GRP_KEY in (Select nvl(GRP_KEY,99999) from users where us_code=?) "
                _Cmd.Parameters.AddWithValue("?", If(UserId, ""))
                _SQLStr += " ) order by SORTORDER "

            End If


            _Cmd.CommandText = _SQLStr

            Using _Rdr As OleDbDataReader = _Cmd.ExecuteReader()
                _dt.Load(_Rdr)
            End Using
            _Con.Close()
            Return _dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Cmd.Dispose()
            _Con.Dispose()
        End Try
    End Function

End Class
