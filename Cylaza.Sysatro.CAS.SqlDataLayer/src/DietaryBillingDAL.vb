' Data-access methods for diet and canteen billing against an Oracle database through OLE DB. Each
' database method opens its own connection from AppSettings.GetConnectionString, builds Oracle SQL
' (NVL, (+) outer joins, ROWNUM, dual) as a string, runs it, and returns a DataTable, a scalar
' string or a Boolean. No state is shared between calls, and command and connection are disposed
' in Finally. Text values are embedded as quoted literals after passing through SqlText, except
' the free-form predicates that LoadStaff, LoadBill and LoadStaffbill append as given. The session
' keys hoCode and OutletCode are read from HttpContext. On any exception a method logs through
' AppSettings.SaveTextToFile and returns Nothing (False for the Boolean methods), so callers must
' test the result rather than catch.
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreBase

''' <summary>
''' Holds no fields, so creating a new instance per use costs nothing, and the methods do not depend
''' on each other's call order.
''' </summary>
Public Class DietaryBillingDAL

    ''' <summary>
    ''' Returns active food items (FIC_STATUS = 'Y') with code, description and general rate, sorted
    ''' by description. An optional text narrows the list to descriptions containing it, ignoring
    ''' case.
    ''' </summary>
    Public Function GetItemList(Optional ByVal _fltrval As String = "") As DataTable

        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        o_OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim o_DataTable As New DataTable


        Try

            ' The connection string is fetched on every call. The connection opened here is
            ' released in Finally even when the query throws.
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString
            o_OleDbConnection.Open()

            o_OleDbCommand.Connection = o_OleDbConnection

            Dim sSql As String

            sSql = "  SELECT FOODITEM.FI_CODE, FOODITEM.FIC_DESC FIC_DESC, FOODITEM.FIC_GENRATE "
            sSql += "    FROM FOODITEM "
            sSql += "   WHERE (FOODITEM.FIC_STATUS = 'Y') "

            ' The filter is trimmed, upper-cased and quote-doubled, then wrapped in % to match
            ' anywhere: an input of " rice " becomes AND upper(FIC_DESC) like '%RICE%'. An empty
            ' or Nothing filter adds no condition.
            If Not String.IsNullOrEmpty(_fltrval) Then
                sSql = sSql & " AND upper(FIC_DESC) like '%" & _fltrval.Trim.ToUpper.Replace("'", "''") & "%'"
            End If


            ' ORDER BY has to be appended after any filter text so the optional condition stays
            ' inside the WHERE clause.
            sSql += "ORDER BY FOODITEM.FIC_DESC ASC "

            o_OleDbCommand.CommandText = sSql

            ' DataTable.Load reads the whole result set. The Using block closes the reader before
            ' the connection is closed below.
            Using o_OleDbReader = o_OleDbCommand.ExecuteReader
                o_DataTable.Load(o_OleDbReader)
            End Using

            o_OleDbConnection.Close()

            Return o_DataTable

        Catch ex As Exception
            ' The log entry carries class name, method name, exception message and the current
            ' request's raw URL, so this path depends on running inside a web request.
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, is what tells callers the query failed.
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds the item lines for a diet booking or bill as a UNION ALL of two sources: food items
    ''' that make up each booked diet composition, and extra items booked directly on a booking
    ''' detail row. When _billno is given, rows are selected by CMC_SLNO. When it is empty, rows are
    ''' selected by DBC_TYPE, supply-time code and booking serial.
    ''' </summary>
    Public Function GetItemListMarking(Optional ByVal _fltrval As String = "", Optional ByVal _SplyCode As String = "", Optional ByVal _DBCTYPE As String = "", Optional ByVal _billno As String = "") As DataTable

        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        o_OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim o_DataTable As New DataTable


        Try

            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString
            o_OleDbConnection.Open()

            o_OleDbCommand.Connection = o_OleDbConnection

            Dim sSql As String

            ' The outer query numbers the combined rows 1, 2, 3 by dt_code, and Slno and ItemSlno
            ' use the same ordering, so both hold equal values on each row. Rows sharing a dt_code
            ' have no tie-breaker, so their relative numbering is not fixed.
            sSql = "   select  ROW_NUMBER () OVER (ORDER BY dt.dt_code ASC) AS Slno, ROW_NUMBER () OVER (ORDER BY dt.dt_code ASC) AS ItemSlno,dt.* from  "
            sSql += " (SELECT  "
            sSql += " dietbookingdetl.db_slno ,"
            sSql += "         dietbookingdetl.dt_code, "
            sSql += "         FOODITEM.FI_CODE Itemcode, "
            sSql += "         dietbookingdetl.cs_code, "
            sSql += "         dietcompdetl.fi_code, "
            sSql += "         dietcompdetl.dcn_qty Units, "
            sSql += "         dbc_approval, "
            sSql += "         dietcomp.dc_code, "
            sSql += "         FOODITEM.FIC_DESC item, "
            sSql += "         FOODITEM.FIC_GENRATE Rate, "
            sSql += "         CSC_DESC,DTC_DESC, "
            ' An empty Extra_Item marks rows from a diet composition; the second branch sets it to
            ' 'Y'.
            sSql += "       '' Extra_Item, "
            sSql += "       NVL(DBC_STOP,'N') DBC_STOP "
            sSql += "    FROM dietbookingdetl, "
            sSql += "         dietbookingmast, "
            sSql += "         dietcomp, "
            sSql += "         dietcompdetl, "
            sSql += "         FOODITEM, "
            sSql += "         CanSupplytime, "
            sSql += "         DietType "
            ' Oracle (+) marks the optional side. A row with no match in CanSupplytime, FOODITEM
            ' or DietType is kept with null descriptions, while the booking, master and
            ' composition joins are inner.
            sSql += "   WHERE     dietbookingdetl.dt_code = dietcomp.dt_code "
            sSql += "         AND dietbookingdetl.db_slno = dietbookingmast.db_slno "
            sSql += "         AND dietcomp.dc_code = dietcompdetl.dc_code "
            sSql += "         AND dietbookingdetl.CS_CODE = dietcomp.CS_CODE "
            sSql += "         AND dietcomp.CS_CODE = CanSupplytime.CS_CODE(+) "
            sSql += "         AND dietcompdetl.fi_code = FOODITEM.fi_code(+) "
            sSql += "         AND dietcomp.dt_code = DietType.dt_code(+) "
            ' A detail row is kept when it is not cancelled, or when its stop flag is 'Y' even if
            ' cancelled. NVL treats a null flag as 'N'.
            sSql += "         AND(NVL(dietbookingdetl.dbc_cancel,'N') = 'N'  OR  NVL(dietbookingdetl.DBC_STOP,'N') = 'Y') "
            sSql += "         AND dietcomp.dcc_status = 'Y' "

            ' The same selection block is repeated in the second branch. Both must change
            ' together, or the two halves of the union will describe different bookings.
            If _billno = "" Then
                ' SqlText doubles single quotes so each value stays inside its quoted literal, and
                ' a Nothing value becomes an empty literal.
                sSql = sSql & "         AND dietbookingdetl.DBC_TYPE = '" & SqlText(_DBCTYPE) & "'"
                sSql = sSql & "     AND DIETBOOKINGDETL.CS_CODE = '" & SqlText(_SplyCode) & "'"
                sSql = sSql & "         AND dietbookingdetl.db_slno = '" & SqlText(_fltrval) & "'"
            Else
                sSql = sSql & "         AND dietbookingdetl.CMC_SLNO = '" & SqlText(_billno) & "'"
            End If

            sSql += "         AND dietbookingdetl.DT_Code IS NOT NULL "

            ' UNION ALL keeps duplicate rows and takes its column names from the first SELECT. So
            ' the second branch's dcn_qty comes out as Units, and both branches must list the same
            ' number of columns in the same order.
            sSql += "  UNION ALL "
            sSql += "  SELECT "
            sSql += " dietbookingdetl.db_slno ,"
            sSql += "       dietbookingdetl.dt_code, "
            sSql += "       FOODITEM.FI_CODE Itemcode, "
            sSql += "       dietbookingdetl.cs_code, "
            ' Extra items have no composition, so fi_code and dc_code are empty, and the item code
            ' and description come from FOODITEM through db_ficode.
            sSql += "       '' fi_code, "
            sSql += "       dietbookingdetl.dbn_qty dcn_qty, "
            sSql += "       dbc_approval, "
            sSql += "       '' dc_code, "
            sSql += "       FOODITEM.FIC_DESC Item,"
            sSql += "         FOODITEM.FIC_GENRATE Rate, "
            sSql += "       CSC_DESC, "
            sSql += "       '' DTC_DESC, "
            sSql += "       'Y' Extra_Item, "
            sSql += "       NVL(DBC_STOP,'N') DBC_STOP "
            sSql += "  FROM dietbookingdetl, "
            sSql += "       dietbookingmast, "
            sSql += "       FOODITEM, "
            sSql += "       CanSupplytime "
            ' Unlike the first branch, CanSupplytime and FOODITEM are joined here without (+). An
            ' extra item whose supply time or food code has no match is therefore dropped.
            sSql += " WHERE     dietbookingmast.db_slno = dietbookingdetl.db_slno "
            sSql += "       AND dietbookingdetl.CS_CODE = CanSupplytime.CS_CODE "
            sSql += "       AND dietbookingdetl.db_ficode = FOODITEM.fi_code "

            If _billno = "" Then
                sSql = sSql & "       AND dietbookingdetl.DBC_TYPE = '" & SqlText(_DBCTYPE) & "'"
                sSql = sSql & "     AND DIETBOOKINGDETL.CS_CODE = '" & SqlText(_SplyCode) & "'"
                sSql = sSql & "       AND dietbookingdetl.db_slno = '" & SqlText(_fltrval) & "'"
            Else
                sSql = sSql & "         AND dietbookingdetl.CMC_SLNO = '" & SqlText(_billno) & "'"
            End If

            sSql += "        AND( NVL (dietbookingdetl.dbc_cancel, 'N') = 'N'  OR  NVL (dietbookingdetl.DBC_STOP, 'N') = 'Y') "
            ' This branch takes only detail rows with a direct food item code, while the first
            ' requires DT_Code. A row carrying both codes contributes lines to both halves.
            sSql += "       AND  DB_FICODE  is NOT null) dt  "

            ' The final sort is on the combined set, matching the order used for the row numbers.
            sSql += "   ORDER BY dt_code ASC "

            o_OleDbCommand.CommandText = sSql

            Using o_OleDbReader = o_OleDbCommand.ExecuteReader
                o_DataTable.Load(o_OleDbReader)
            End Using

            o_OleDbConnection.Close()

            Return o_DataTable

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Looks up the rate of one food item in one of three ways chosen by _type. 'S' reads
    ''' FOODITEMDETL for the given SC_CODE, 'I' reaches the FOODITEMDETL rate through the room
    ''' category of admission _Ipno, and any other value reads the general rate of an active item
    ''' from FOODITEM. Every form names the rate column ItemRate, so callers read that column
    ''' whatever the type.
    ''' </summary>
    Public Function GetItemRate(ByVal _ficode As String, ByVal _type As String, Optional ByVal _Sccode As String = "", Optional ByVal _Ipno As String = "") As DataTable

        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        o_OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim o_DataTable As New DataTable


        Try

            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString
            o_OleDbConnection.Open()

            o_OleDbCommand.Connection = o_OleDbConnection

            Dim sSql As String

            If _type = "S" Then
                ' Only _Sccode is used on this path. Oracle treats an empty literal as NULL, so an
                ' omitted _Sccode matches no rows and yields an empty table.
                sSql = " SELECT  FI_RATE ItemRate, FI_CODE FROM FOODITEMDETL  WHERE FI_CODE='" & SqlText(_ficode) & "' and SC_CODE =  '" & SqlText(_Sccode) & "' "
            ElseIf _type = "I" Then
                ' The chain is FOODITEMDETL.SC_CODE to CANROOMCATEGORY.SC_CODE, then
                ' CANROOMCATEGORY.rc_Code to ipadmiss.rc_code, filtered by admission number.
                ' Several matching category rows would return several rates.
                sSql = " SELECT fooditemdetl.FI_RATE ItemRate, fooditemdetl.FI_CODE "
                sSql += "  FROM fooditemdetl, CANROOMCATEGORY, ipadmiss "
                sSql += " WHERE     fooditemdetl.SC_CODE = CANROOMCATEGORY.SC_CODE "
                sSql += "       AND CANROOMCATEGORY.rc_Code = ipadmiss.rc_code "
                sSql += "       AND fooditemdetl.FI_CODE='" & SqlText(_ficode) & "' and ipadmiss.ip_no = '" & SqlText(_Ipno) & "' "
            Else
                ' This path also returns FIC_DESC and finds the item only while FIC_STATUS is 'Y'.
                ' An inactive code gives an empty table, not Nothing.
                sSql = "  SELECT FOODITEM.FIC_GENRATE ItemRate, FOODITEM.FI_CODE, FOODITEM.FIC_DESC FIC_DESC  "
                sSql += "    FROM FOODITEM "
                sSql += "   WHERE FOODITEM.FIC_STATUS = 'Y' "
                sSql = sSql & " AND FI_CODE='" & SqlText(_ficode) & "'"
            End If
          
            o_OleDbCommand.CommandText = sSql

            Using o_OleDbReader = o_OleDbCommand.ExecuteReader
                o_DataTable.Load(o_OleDbReader)
            End Using

            o_OleDbConnection.Close()

            Return o_DataTable

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists customers that are active in both CUSTOMER and CUSTOMER_MULTI for the MH_CODE held in
    ''' the session under hoCode, ordered by name. An optional filter narrows the list to names
    ''' containing the text, ignoring case.
    ''' </summary>
    Public Function LoadCustomer(Optional ByVal _fltrval As String = "") As DataTable

        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        o_OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim o_DataTable As New DataTable

        Try
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString
            o_OleDbConnection.Open()

            o_OleDbCommand.Connection = o_OleDbConnection

            Dim sSql As String

            sSql = " SELECT CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME "
            sSql += "  FROM CUSTOMER_MULTI, CUSTOMER "
            sSql += " WHERE     CUSTOMER_MULTI.CU_CODE = CUSTOMER.CU_CODE "
            sSql += "       AND CUSTOMER.CUC_STATUS = 'Y' "
            sSql += "       AND CUSTOMER_MULTI.CUC_STATUS = 'Y' "

            ' Uses the same contains match as GetItemList: trimmed, upper-cased, quotes doubled,
            ' wrapped in %.
            If Not String.IsNullOrEmpty(_fltrval) Then
                sSql = sSql & " AND upper(CUC_NAME) like '%" & _fltrval.Trim.ToUpper.Replace("'", "''") & "%'"
            End If

            ' The session value is read on every call. If hoCode is absent it becomes an empty
            ' literal, which Oracle treats as NULL, so no customers are returned.
            sSql += "       AND MH_CODE = '" & SqlText(CStr(HttpContext.Current.Session("hoCode"))) & "'"
            sSql += "      ORDER BY CUSTOMER.CUC_NAME ASC"

            o_OleDbCommand.CommandText = sSql
            Using o_OleDbReader = o_OleDbCommand.ExecuteReader
                o_DataTable.Load(o_OleDbReader)
            End Using

            o_OleDbConnection.Close()

            Return o_DataTable

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns active staff with their customer name and category description; a null STC_STATUS
    ''' counts as inactive. The customer and category joins are outer, so staff without a match
    ''' still appear with null descriptions.
    ''' </summary>
    Public Function LoadStaff(Optional ByVal sFilterConditions As String = "") As DataTable


        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        o_OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim o_DataTable As New DataTable
        Try
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString
            o_OleDbConnection.Open()
            o_OleDbCommand.Connection = o_OleDbConnection

            Dim sSql As String

            sSql = " SELECT canstaff.em_code, "
            sSql += "       canstaff.ST_CODE, "
            sSql += "       canstaff.stc_name, "
            sSql += "       canstaff.stc_category, "
            sSql += "       canstaff.sc_code, "
            sSql += "       canstaff.cu_code, "
            sSql += "       canstaff.STC_alias, "
            sSql += "       CUC_NAME,SCC_DESC "
            sSql += "  FROM canstaff, Customer,Canstaffcategory  "
            sSql += " WHERE NVL (canstaff.STC_STATUS, 'N') = 'Y' "
            sSql += "       AND canstaff.cu_code = Customer.cu_code(+) "
            sSql += "       AND canstaff.Sc_code=Canstaffcategory.Sc_code(+) "


            ' sFilterConditions is appended after AND exactly as given, without escaping. The
            ' caller must pass a complete predicate with its own quoting, such as canstaff.ST_CODE
            ' = '12'. An empty value adds nothing.
            If Not String.IsNullOrEmpty(sFilterConditions) Then
                sSql = sSql & " and " & sFilterConditions
            End If


            o_OleDbCommand.CommandText = sSql

            Using o_OleDbReader = o_OleDbCommand.ExecuteReader

                o_DataTable.Load(o_OleDbReader)
            End Using

            o_OleDbConnection.Close()

            Return o_DataTable

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns up to 101 bills, newest CMD_DATE first, with the date formatted dd/mm/yyyy and the
    ''' billing user's code and name. A type of "M" adds a join to dietbookingdetl, so only bills
    ''' linked to diet booking rows are listed. sFilterConditions is appended verbatim after AND, as
    ''' in LoadStaff.
    ''' </summary>
    Public Function LoadBill(Optional ByVal sFilterConditions As String = "", Optional ByVal type As String = "") As DataTable

        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        o_OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim o_DataTable As New DataTable
        Try
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString
            o_OleDbConnection.Open()
            o_OleDbCommand.Connection = o_OleDbConnection

            Dim sSql As String

            sSql = "Select * from ("
            sSql += "   SELECT"
            sSql += " to_char(CMD_DATE,'dd/mm/yyyy') CMDDATE,canbillmast.CMC_SLNO,"
            sSql += "  CM_NO,"
            sSql += "  CMC_CACR,"
            sSql += "   CMC_TYPE,"
            sSql += "  canbillmast.PT_NO,"
            sSql += "  CMC_NAME,"
            sSql += "  CMN_NETAMT,"
            sSql += "  USERS.US_CODE,"
            sSql += "   USERS.USC_NAME,"
            sSql += "   CMC_CANCEL,EM_CODE  "
            sSql += "  FROM "
            sSql += "  canbillmast,"
            sSql += "  users "
            ' With "M", a bill linked to three detail rows appears three times, and those repeats
            ' count toward the 101-row cap.
            If type.Trim = "M" Then
                sSql += "  ,dietbookingdetl "
            End If
            sSql += "  WHERE"
            sSql += "  canbillmast.us_code = users.US_CODE"
            If type.Trim = "M" Then
                sSql += " and  dietbookingdetl.CMC_SLNO=canbillmast.CMC_SLNO"
            End If

            If Not String.IsNullOrEmpty(sFilterConditions) Then
                sSql = sSql & " and " & sFilterConditions
            End If
            ' Sorting happens inside the subquery and ROWNUM is applied outside it, so the cap
            ' keeps the 101 most recent rows. A ROWNUM test in the inner WHERE would cut rows
            ' before they are sorted.
            sSql += "     order by  cmd_date  desc"
            sSql += " ) where ROWNUM <=101 "

            o_OleDbCommand.CommandText = sSql

            Using o_OleDbReader = o_OleDbCommand.ExecuteReader

                o_DataTable.Load(o_OleDbReader)
            End Using

            o_OleDbConnection.Close()

            Return o_DataTable

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns a financial-year label for dDate based on the first month stored in
    ''' HOSPITAL.HON_FMONTH, with 4 used when that is null. When the year starts in month 1, the
    ''' label is the four-digit calendar year. Otherwise it is the two-digit year in which the
    ''' financial year began, followed by the two-digit next year.
    ''' </summary>
    Public Function GetFinancialYear(ByVal dDate As Date) As String
        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim sYear As String = ""
        Dim sResult As String
        Dim iMonth As Integer = 4
        Try

            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString
            o_OleDbConnection.Open()
            o_OleDbCommand.Connection = o_OleDbConnection
            Dim sGetNo As String

            sGetNo = "Select  NVL(HON_FMONTH,4) HON_FMONTH from HOSPITAL"
            o_OleDbCommand.CommandText = sGetNo
            ' ExecuteScalar returns the first row's value, and NVL and the IIf guard both map a
            ' missing month to 4. An empty HOSPITAL table gives Nothing, which converts to 0.
            ' Every month is >= 0, so the label then always starts with dDate's own year.
            iMonth = IIf(IsDBNull(o_OleDbCommand.ExecuteScalar), 4, o_OleDbCommand.ExecuteScalar)

            ' A start in month 1 means financial and calendar years coincide. The Integer year is
            ' returned converted to text, so year 2024 gives "2024".
            If iMonth = 1 Then Return dDate.Year

            ' With a start month of 4, month 4 or later of 2024 gives "24" & "25" = "2425", and
            ' month 3 of 2024 gives "2324". The yy format with the invariant culture keeps both
            ' halves at two digits, so 2009 into 2010 gives "0910".
            If dDate.Month >= iMonth Then
                sYear = dDate.ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & dDate.AddYears(1).ToString("yy", System.Globalization.CultureInfo.InvariantCulture)
            Else
                sYear = dDate.AddYears(-1).ToString("yy", System.Globalization.CultureInfo.InvariantCulture) & dDate.ToString("yy", System.Globalization.CultureInfo.InvariantCulture)
            End If

            sResult = sYear

            Return sResult

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function GEN_CANBILLNO, through a select on dual, for a bill number for
    ''' the outlet stored in the session under OutletCode. The result is returned as text.
    ''' </summary>
    Public Function GetBillno() As String
        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim sResult As String
        Try
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString()
            o_OleDbConnection.Open()
            o_OleDbCommand.Connection = o_OleDbConnection
            Dim sGetNo As String
            sGetNo = "select GEN_CANBILLNO('" & SqlText(CStr(HttpContext.Current.Session("OutletCode"))) & "') from dual"
            o_OleDbCommand.CommandText = sGetNo
            ' The scalar is read once and tested for DBNull. A null result maps to an empty string
            ' and then to the fallback below.
            Dim _scalar As Object = o_OleDbCommand.ExecuteScalar
            sResult = IIf(IsDBNull(_scalar), "", _scalar)

            If String.IsNullOrEmpty(sResult) Then
                ' A missing or empty generated number falls back to "000001"; a failed call
                ' returns Nothing instead.
                sResult = "000001"
            End If
            Return sResult

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns CUC_NAME from the first CUSTOMER row whose name equals _cuName exactly, so the
    ''' result echoes the input when such a customer exists. When none exists the scalar is Nothing,
    ''' and so is the result. Unlike the filters above, this comparison applies no UPPER.
    ''' </summary>
    Public Function GetCustomer(Optional ByVal _cuName As String = "") As String
        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim sResult As String
        Try
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString()
            o_OleDbConnection.Open()
            o_OleDbCommand.Connection = o_OleDbConnection
            Dim sGetNo As String
            sGetNo = "SELECT CUC_NAME FROM CUSTOMER WHERE CUC_NAME ='" & SqlText(_cuName) & "' "
            o_OleDbCommand.CommandText = sGetNo
            sResult = CStr(o_OleDbCommand.ExecuteScalar)

            Return sResult

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the lines of the bill whose CMC_SLNO equals slno: item code and description, quantity
    ''' as Units, rate, discount percent and discount amount. The rows are numbered by item code.
    ''' </summary>
    Public Function LoadBillCancel(Optional ByVal slno As String = "") As DataTable

        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        o_OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim o_DataTable As New DataTable
        Try
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString
            o_OleDbConnection.Open()
            o_OleDbCommand.Connection = o_OleDbConnection

            Dim sSql As String

            sSql = "   SELECT"
            sSql += " ROW_NUMBER() OVER (ORDER BY FOODITEM.FI_CODE) as Slno, "
            sSql += "ROW_NUMBER () OVER (ORDER BY FOODITEM.FI_CODE ASC) AS ItemSlno,"
            sSql += "canbillmast.CMC_SLNO cmcslno, "
            sSql += "FOODITEM.FI_CODE Itemcode,"
            sSql += "FOODITEM.FIC_DESC item,canbilldetl.CDN_QTY Units,"
            sSql += "canbilldetl.CDN_RATE Rate,canbilldetl.CDN_DISPER,canbilldetl.CDN_DISAMT DiscAmt,"
            sSql += " canbilldetl.CDN_DISAMT from"
            sSql += " fooditem,"
            sSql += " canbilldetl, canbillmast"
            sSql += "  where "
            ' Both joins are outer, so a bill with no detail rows still returns one row with null
            ' item columns, and a line whose item is missing from FOODITEM keeps its quantities.
            ' An unknown slno returns an empty table.
            sSql += "  canbillmast.CMC_SLNO=canbilldetl.CMC_SLNO(+)"
            sSql += "  and canbilldetl.FI_CODE=fooditem.FI_CODE(+)"
            sSql = sSql & "  and canbillmast.CMC_SLNO='" & SqlText(slno) & "'"

            o_OleDbCommand.CommandText = sSql

            Using o_OleDbReader = o_OleDbCommand.ExecuteReader
                o_DataTable.Load(o_OleDbReader)
            End Using

            o_OleDbConnection.Close()

            Return o_DataTable

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the same staff list as LoadStaff plus canbillmast.cmc_cacr, reached through an outer
    ''' join on em_code. The caller's predicate is appended after AND in the same verbatim way.
    ''' </summary>
    Public Function LoadStaffbill(Optional ByVal sFilterConditions As String = "") As DataTable


        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        o_OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim o_DataTable As New DataTable
        Try
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString
            o_OleDbConnection.Open()
            o_OleDbCommand.Connection = o_OleDbConnection

            Dim sSql As String

            sSql = " SELECT canstaff.em_code, "
            sSql += "       canstaff.ST_CODE, "
            sSql += "       canstaff.stc_name, "
            sSql += "       canstaff.stc_category, "
            sSql += "       canstaff.sc_code, "
            sSql += "       canstaff.cu_code, "
            sSql += "       canstaff.STC_alias, "
            sSql += "       CUC_NAME,SCC_DESC,canbillmast.cmc_cacr  "
            sSql += "  FROM canstaff, Customer,Canstaffcategory,canbillmast  "
            sSql += " WHERE NVL (canstaff.STC_STATUS, 'N') = 'Y' "
            sSql += "       AND canstaff.cu_code = Customer.cu_code(+) "
            sSql += "       AND canstaff.Sc_code=Canstaffcategory.Sc_code(+) "
            ' The bill join is outer and one-to-many. A staff member therefore appears once per
            ' bill carrying their em_code, or once with a null cmc_cacr if there are none, and
            ' callers wanting one row per staff must filter or deduplicate.
            sSql += "       AND canstaff.em_code=canbillmast.em_code(+) "

            If Not String.IsNullOrEmpty(sFilterConditions) Then
                sSql = sSql & " and " & sFilterConditions
            End If


            o_OleDbCommand.CommandText = sSql

            Using o_OleDbReader = o_OleDbCommand.ExecuteReader

                o_DataTable.Load(o_OleDbReader)
            End Using

            o_OleDbConnection.Close()

            Return o_DataTable

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Marks a bill cancelled and detaches its diet booking rows inside one transaction, so the
    ''' bill flag and the booking rows change together or not at all. Returns True after commit, or
    ''' False after any failure with the transaction rolled back.
    ''' </summary>
    Public Function CancelBill(ByVal _billno As String, ByVal type As String) As Boolean
        Dim o_AppSettings As New AppSettings
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim o_OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim o_OleDbTransaction As System.Data.OleDb.OleDbTransaction = Nothing
        Dim sSqla As String
        Dim exist As Integer = 0
        Dim dt As New DataTable
        Try
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString()
            o_OleDbConnection.Open()
            o_OleDbCommand.Connection = o_OleDbConnection
            ' The command has to be enlisted in the transaction explicitly. OLE DB refuses to
            ' execute a command on a connection with a pending local transaction when the
            ' command's Transaction property is unset.
            o_OleDbTransaction = o_OleDbConnection.BeginTransaction
            o_OleDbCommand.Transaction = o_OleDbTransaction

            ' The count is taken first, inside the transaction, to decide whether booking rows are
            ' linked to this bill.
            sSqla = "select count(*) from dietbookingdetl  where cmc_slno='" & SqlText(_billno) & "'"
            o_OleDbCommand.CommandText = sSqla
            exist = IIf(IsDBNull(o_OleDbCommand.ExecuteScalar), 0, o_OleDbCommand.ExecuteScalar)

            ' Cancellation is recorded by setting cmc_cancel to 'C'; the bill row itself is kept,
            ' and LoadBill still lists it with that flag.
            sSqla = "update canbillmast set cmc_cancel='C' where cmc_slno= '" & SqlText(_billno) & "'"
            o_OleDbCommand.CommandText = sSqla
            o_OleDbCommand.ExecuteNonQuery()

            If exist > 0 Then
                ' Linked booking rows get an empty cmc_slno, which Oracle stores as NULL, and
                ' dbc_billed set to 'N'. GetItemListMarking with this bill number then no longer
                ' finds them, and GetBilled reports 'N' for them.
                sSqla = "update dietbookingdetl set cmc_slno='',dbc_billed='N' where cmc_slno = '" & SqlText(_billno) & "'"
            End If
            o_OleDbCommand.CommandText = sSqla
            o_OleDbCommand.ExecuteNonQuery()

            o_OleDbTransaction.Commit()
            o_OleDbConnection.Close()
            Return True

        Catch ex As Exception
            ' Rollback runs before logging so nothing from the count or the updates stays pending.
            ' The variable is set only once BeginTransaction succeeds, hence the Nothing check.
            If o_OleDbTransaction IsNot Nothing Then o_OleDbTransaction.Rollback()
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns DBC_BILLED for the booking detail row matched by booking serial, diet type code and
    ''' supply-time code; CancelBill resets that flag to 'N'. When no row matches, the scalar is
    ''' Nothing and so is the result, and when several match the first one returned wins.
    ''' </summary>
    Public Function GetBilled(ByVal dmslno As String, ByVal dtcode As String, ByVal SUPTIME As String) As String
        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim sResult As String
        Try
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString()
            o_OleDbConnection.Open()
            o_OleDbCommand.Connection = o_OleDbConnection
            Dim sGetNo As String
            sGetNo = "SELECT DBC_BILLED FROM dietbookingdetl WHERE  "
            sGetNo = sGetNo & " DB_SLNO = '" & SqlText(dmslno) & "' "
            sGetNo = sGetNo & "       AND DT_CODE = '" & SqlText(dtcode) & "'  "
            sGetNo = sGetNo & "       AND CS_CODE = '" & SqlText(SUPTIME) & "'  "
            o_OleDbCommand.CommandText = sGetNo
            sResult = CStr(o_OleDbCommand.ExecuteScalar)

            Return sResult

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts canrecpdetl rows whose rpc_slno equals the given serial and whose prc_cancel is null.
    ''' Returns True only when there are none. Any such row, or any error, returns False, so callers
    ''' cannot tell an error from existing rows.
    ''' </summary>
    Public Function CheckBilled(ByVal cmcslno As String) As Boolean
        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim count As Integer
        Try
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString()
            o_OleDbConnection.Open()
            o_OleDbCommand.Connection = o_OleDbConnection
            Dim sql As String
            sql = "select count(*) from canrecpdetl where rpc_slno='" & SqlText(cmcslno) & "' and prc_cancel is null  "
            o_OleDbCommand.CommandText = sql
            ' count(*) always yields exactly one row, so the scalar is never Nothing here, and it
            ' is converted to Integer on assignment.
            count = o_OleDbCommand.ExecuteScalar

            If count > 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted SQL literal by doubling each quote, so it's
    ''' becomes it''s and the database reads it back as the original text. Nothing becomes an empty
    ''' string. The method adds no surrounding quotes, so every caller writes those itself.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
End Class
