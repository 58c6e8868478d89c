' Reads quotation lines, supplier lists, order-preparation lines, item lookups and rate-editing
' parameters from an Oracle-dialect database and returns each result as a DataTable. Every method
' follows the same sequence: set a connection string from the app settings, open the connection,
' bind the command to it, build the SQL text, run it through an OleDb reader and load the rows.
' The first five methods work through the class's _sqlCon and _OleDbCommand fields and dispose
' both in Finally. The four rate-editing lookups create their own AppSettings, command and
' connection instead. On any exception a method logs the message with SaveTextToFile and returns
' Nothing rather than an empty table, so callers must test for Nothing.
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.CoreLayer
Imports System.Data.OleDb

Partial Public Class PharmacyStoreDAL

#Region "  Rate Editing - Start  "

    ''' <summary>
    ''' Returns the detail lines of one quotation, selected by QUC_SLNO and joined to MEDDESC for
    ''' the item description, with tax, manufacturer and category details attached to each line.
    ''' </summary>
    Public Function getQutationDetail(ByVal QtNo As String) As DataTable
        Dim str As String = ""
        Dim dt As DataTable = New DataTable

        Try
            Me._sqlCon.ConnectionString = Me._appSetting.GetConnectionString()
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon

            ' IT_CODE is returned twice, the second time as PreItCode, so each row starts with two
            ' columns holding the same item code.
            str = " SELECT QUOTATIONDETL.IT_CODE,QUOTATIONDETL.IT_CODE PreItCode, "
            str += "         MEDDESC.ITC_DESC, "
            str += "         QUOTATIONDETL.QUN_QTY, "
            str += "         QUOTATIONDETL.QUN_FREEQTY, "
            str += "         QUOTATIONDETL.QUN_RATE, "
            str += "         QUOTATIONDETL.TX_CODE, "
            ' Tax alias and description come from correlated subqueries on TX_CODE, so a line
            ' whose tax code has no TAX row still appears with NULL here, while the inner join to
            ' MEDDESC drops any line whose item has no MEDDESC row. If TAX held two rows with one
            ' TX_CODE, Oracle would raise an error for returning more than one row from a scalar
            ' subquery.
            str += "         (SELECT TAX.TXC_ALIAS "
            str += "            FROM tax "
            str += "           WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) "
            str += "            TXC_ALIAS, "
            str += "         (SELECT TAX.TXC_DESC "
            str += "            FROM tax "
            str += "           WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) "
            str += "            TXC_DESC, "
            str += "         QUOTATIONDETL.QUN_DISPER, "
            str += "         QUOTATIONDETL.QUC_SLNO, "
            str += "         QUOTATIONDETL.QUD_DATE, "
            str += "         QUOTATIONDETL.QU_NO, "
            str += "         QUOTATIONDETL.QUC_CANCEL, "
            ' Manufacturer description and category alias follow the same scalar-subquery pattern,
            ' keyed from the joined MEDDESC row rather than from the quotation line.
            str += "         (SELECT MEDMANUF.MFC_DESC "
            str += "            FROM MEDMANUF "
            str += "           WHERE MEDMANUF.MF_CODE = MEDDESC.MF_CODE) "
            str += "            MFC_DESC, "
            str += "         (SELECT MEDCATEGORY.MCC_ALIAS "
            str += "            FROM MEDCATEGORY "
            str += "           WHERE MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            str += "            MCC_ALIAS, "
            str += "         MEDDESC.MC_CODE, "
            str += "         MEDDESC.MF_CODE, "
            str += "         QUOTATIONDETL.QUC_MHCODE, "
            ' MRP, tax amount and the tax-on-MRP flag are mapped from NULL to 0 here, but
            ' QUN_DISAMT is left as stored and may still be NULL.
            str += "         QUOTATIONDETL.QUN_DISAMT,nvl(QUN_MRP,0) QUN_MRP,nvl(QUN_TAXAMT,0) QUN_TAXAMT,nvl(QUC_TAXONMRP,0) QUC_TAXONMRP, "
            ' The NVL sits inside the subquery, so it only turns a NULL percentage on an existing
            ' TAX row into 0. When no TAX row matches, the subquery itself yields NULL and the
            ' column is NULL, not 0.
            str += "        (SELECT NVL (TXN_PURPER, 0)  "
            str += "          FROM tax "
            str += "         WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) TXN_PURPER, "
            str += "          (SELECT NVL (TXN_MRPPER, 0)  "
            str += "          FROM tax "
            str += "         WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) TXN_MRPPER, "
            ' The free-quantity tax flag defaults to 'N' on the same terms: only when the TAX row
            ' exists but the column is NULL.
            str += "          ( SELECT NVL (TXC_FREEQTYTAX, 'N')  "
            str += "          FROM tax "
            str += "         WHERE TAX.TX_CODE = QUOTATIONDETL.TX_CODE) TXC_FREEQTYTAX, "
            ' SAVED = 1 and REMOVED = 0 are constants, so every row loaded here starts out marked
            ' as stored and not removed. DiscAmount repeats QUN_DISAMT with NULL turned into 0.
            str += "         1 SAVED, "
            str += "         0 REMOVED, "
            str += "         nvl(QUN_DISAMT,0) DiscAmount,quotationdetl.QUC_FRETYPE FreeType,quotationdetl.QUC_PURTYPE QtyType "
            str += "    FROM QUOTATIONDETL, MEDDESC "
            ' QtNo is trimmed and each single quote doubled before it is placed in the literal.
            ' For example, " Q'7 " becomes Q''7, which Oracle reads as Q'7.
            str += "   WHERE (QUOTATIONDETL.QUC_SLNO = '" & QtNo.Trim.Replace("'", "''") & "') "
            str += "         AND QUOTATIONDETL.IT_CODE = MEDDESC.IT_CODE "
            str += "ORDER BY QUOTATIONDETL.QUC_SLNO ASC "
            Me._OleDbCommand.CommandText = str
            Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so this handler expects to
            ' run inside a web request.
            Me._appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after both the normal return and the Nothing return, so the shared
            ' command and connection are disposed on every path.
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the code, name and terms of the supplier whose SU_CODE equals sucode. The parameter
    ''' is untyped, so it is converted with CStr and single quotes are doubled before it is quoted.
    ''' </summary>
    Public Function GetSupplierTermslist(ByVal sucode) As DataTable
        Dim str As String = ""
        Dim dt As DataTable = New DataTable

        Try
            Me._sqlCon.ConnectionString = Me._appSetting.GetConnectionString()
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon

            ' ROWNUM <= 50 caps the result at 50 rows, even though the filter is a single supplier
            ' code.
            str = "SELECT SUPPLIER.SU_CODE,SUPPLIER.SUC_NAME,SUPPLIER.SUC_TERMS FROM SUPPLIER WHERE SUPPLIER.SU_CODE='" & Replace(CStr(sucode), "'", "''") & "' and rownum <=50   "

            Me._OleDbCommand.CommandText = str
            Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            Me._appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists active suppliers (SUC_STATUS 'Y') that have at least one ORDERPREP row. The join
    ''' yields one row per order line, and DISTINCT collapses these back to one row per supplier,
    ''' sorted by name.
    ''' </summary>
    Public Function GetSupplierlist() As DataTable
        Dim str As String = ""
        Dim dt As DataTable = New DataTable

        Try
            Me._sqlCon.ConnectionString = Me._appSetting.GetConnectionString()
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon

            str = "SELECT DISTINCT SUPPLIER.SU_CODE,SUPPLIER.SUC_NAME FROM SUPPLIER,ORDERPREP WHERE (SUPPLIER.SUC_STATUS = 'Y')  "
            str += " AND (SUPPLIER.SU_CODE=ORDERPREP.SU_CODE) ORDER BY SUPPLIER.SUC_NAME ASC"

            Me._OleDbCommand.CommandText = str
            Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            Me._appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns order-preparation lines between two dates for a comma-separated set of supplier
    ''' codes, with item, generic-combination, category and supplier names. An omitted date is
    ''' Date's default, 01/01/0001. Omitting frmdate therefore sets no practical lower bound, while
    ''' omitting todate limits rows to dates on or before year 1.
    ''' </summary>
    Public Function GetSupplierwiseDetails(Optional ByVal frmdate As Date = Nothing, _
                                           Optional ByVal todate As Date = Nothing, _
                                           Optional ByVal suppliercode As String = "") As DataTable
        Dim str As String = ""
        Dim dt As DataTable = New DataTable

        Try
            Me._sqlCon.ConnectionString = Me._appSetting.GetConnectionString()
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon
            ' The codes arrive as one string such as "S1,S2". Quotes are doubled first, then each
            ' comma becomes ',' so the IN list below reads ('S1','S2'). Spaces are kept, so "S1,
            ' S2" searches for ' S2'.
            If Not suppliercode = "" Then
                suppliercode = suppliercode.Replace("'", "''").Replace(",", "','")
            End If
            ' OR_DATE is returned as DD/MM/YYYY text, so the DataTable column is a string and not
            ' a date.
            str = " SELECT TO_CHAR(ORDERPREP.OR_DATE,'DD/MM/YYYY') OR_DATE,    "
            str += "         ORDERPREP.IT_CODE,    "
            str += "         ORDERPREP.ORN_QOH,    "
            str += "         ORDERPREP.ORN_PHQOH,    "
            str += "         ORDERPREP.ORN_MEDIUM,    "
            str += "         ORDERPREP.ORN_MINIMUM,    "
            str += "         ORDERPREP.ORN_MAXIMUM,    "
            str += "         ORDERPREP.ORN_REORDER,    "
            str += "         ORDERPREP.ORN_MANUAL,    "
            str += "         ORDERPREP.SU_CODE,    "
            str += "         MEDDESC.ITC_DESC,    "
            str += "         MEDDESC.MC_CODE,    "
            str += "         MEDGENCOMB.CM_CODE,    "
            str += "         MEDGENCOMB.CMC_DESC,    "
            str += "         MEDCATEGORY.MCC_ALIAS,    "
            str += "         MEDDESC.MF_CODE, "
            str += "            SUPPLIER.SUC_NAME   "
            str += "    FROM ORDERPREP,    "
            str += "         MEDDESC,    "
            str += "         MEDGENCOMB,    "
            str += "         MEDCATEGORY, "
            str += "            SUPPLIER   "
            ' All five tables are joined with inner joins. An order line is dropped if its item,
            ' category, generic combination or supplier has no matching row.
            str += "   WHERE ( MEDDESC.IT_CODE = ORDERPREP.IT_CODE ) and   "
            str += "         ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE ) and   "
            str += "         ( MEDDESC.CM_CODE = MEDGENCOMB.CM_CODE ) and   "
            ' Both dates are formatted with the invariant culture so the text always matches the
            ' 'dd/MM/yyyy' mask, whatever the thread culture is. to_date with no time yields
            ' midnight, so if OR_DATE carries a time of day, rows later than midnight on todate
            ' fall outside the range.
            str += "   (ORDERPREP.OR_DATE >= to_date('" & frmdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and "
            str += "   ORDERPREP.OR_DATE <= to_date('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'))  "
            str += "         and  ( ORDERPREP.SU_CODE = SUPPLIER.SU_CODE) and "
            ' An empty suppliercode leaves IN (''). Oracle treats '' as NULL, so that condition
            ' matches no row.
            str += "            ( ORDERPREP.SU_CODE IN ('" & suppliercode & "'))"
            str += "            order by SUPPLIER.SUC_NAME"
            Me._OleDbCommand.CommandText = str
            Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            Me._appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to 50 active, unblocked items linked in pstmeddetl to the store counter held in
    ''' the session, ordered by description. FilterData is appended as raw SQL after the store
    ''' condition, so it must be empty or begin with AND and form valid Oracle conditions.
    ''' </summary>
    Public Function GetMedItems(ByVal FilterData As String) As DataTable
        Dim str As String = ""
        Dim dt As DataTable = New DataTable

        Try
            Me._sqlCon.ConnectionString = Me._appSetting.GetConnectionString()
            Me._sqlCon.Open()
            Me._OleDbCommand.Connection = Me._sqlCon

            str = "SELECT MEDDESC.IT_CODE, "
            str += "  MEDDESC.ITC_DESC, NVL(ITC_MRPLESS_STOCKVAL,'N') ITC_MRPLESS_STOCKVAL, "
            str += "  MEDDESC.ITC_ALIAS, "
            ' Pack and strip sizes default to the literal '1' when NULL.
            str += "  MEDDESC.MC_CODE, nvl(itn_pack,'1') itn_pack, nvl(itn_strip,'1') itn_strip "
            str += "FROM MEDDESC, "
            str += "  pstmeddetl "
            str += "WHERE (pstmeddetl.IT_CODE = MEDDESC.IT_CODE) "
            ' A missing StoreCounter session value converts to "", which Oracle reads as NULL. The
            ' store comparison then matches nothing and the table comes back empty.
            str += "AND pstmeddetl.ST_CODE='" & Replace(Convert.ToString(System.Web.HttpContext.Current.Session("StoreCounter")), "'", "''") & "' "
            str += FilterData + ""
            str += "         AND NVL(MEDDESC.ITC_STATUS,'N') = 'Y' "
            str += "         AND NVL(MEDDESC.ITC_BLOCK,'N') = 'N' "
            str += "ORDER BY MEDDESC.ITC_DESC ASC"
            ' Oracle assigns ROWNUM before ORDER BY within one query. Wrapping the ordered query
            ' makes the limit keep the first 50 items by description, rather than 50 arbitrary
            ' rows that are then sorted.
            str = "SELECT * FROM (" & str & ") WHERE ROWNUM <= 50"

            Me._OleDbCommand.CommandText = str
            Using dr As OleDbDataReader = Me._OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            Me._appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Me._OleDbCommand.Dispose()
            Me._sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Reads the inventory decimal places (default 4 when NULL) and the log-reason flag (default
    ''' 'N'). There is no WHERE clause, so the table has one row per HOSPITAL row.
    ''' </summary>
    Public Function GetParamForRateEditing() As DataTable
        ' This and the next three methods use their own local settings, command and connection, so
        ' they do not touch the class's shared connection fields.
        Dim AppSetting As New AppSettings
        Dim Dt As New DataTable
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sql As String = ""

        Try
            Con.ConnectionString = AppSetting.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Sql = " SELECT NVL (HOSPITAL.HON_INVENTORYDECIMAL, 4) HON_INVENTORYDECIMAL, "
            Sql &= "       NVL (HOSPITAL.HOC_LOGREASON, 'N') HOC_LOGREASON  FROM HOSPITAL  "

            Cmd.CommandText = Sql
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(Dr)
            End Using
            Return Dt
        Catch ex As Exception
            AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the purchase and MRP minimum and maximum rates for one item in one store, with NULLs
    ''' turned into 0, so a 0 cannot be told apart from an unset limit. If the item has no
    ''' PSTMEDDETL row for that store, the table is empty.
    ''' </summary>
    Public Function GetMinMaxRateForRateEditing(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Dim AppSetting As New AppSettings
        Dim Dt As New DataTable
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sql As String = ""

        Try
            Con.ConnectionString = AppSetting.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Sql = " SELECT NVL(ITN_PURMINRATE,0)ITN_PURMINRATE,nvl(ITN_PURMAXRATE,0)ITN_PURMAXRATE,"
            Sql &= " NVL(ITN_MRPMINRATE,0)ITN_MRPMINRATE, NVL(ITN_MRPMAXRATE,0)ITN_MRPMAXRATE "
            Sql &= "  FROM PSTMEDDETL WHERE it_code = '" & Replace(ItemCode, "'", "''") & "' AND st_code = '" & Replace(StoreCode, "'", "''") & "' "

            Cmd.CommandText = Sql
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(Dr)
            End Using
            Return Dt
        Catch ex As Exception
            AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns category, group, margin and alias for one item. The join to MEDSTORE means a row
    ''' comes back only when the item is linked to the given store, and one row is returned for each
    ''' such MEDSTORE row.
    ''' </summary>
    Public Function GetItemCatDetailsForRateEditing(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Dim AppSetting As New AppSettings
        Dim Dt As New DataTable
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sql As String = ""

        Try
            Con.ConnectionString = AppSetting.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Sql = "SELECT MEDDESC.MC_CODE, "
            Sql &= "  MEDCATEGORY.MCC_DESC, "
            Sql &= "  NVL(itn_margin, 0) itn_margin, "
            Sql &= "  MEDDESC.MG_CODE, "
            Sql &= "  MEDGROUP.MGC_DESC, "
            Sql &= "  MEDDESC.itc_alias "
            Sql &= "FROM MEDCATEGORY, "
            Sql &= "  MEDDESC, "
            Sql &= "  MEDGROUP, "
            Sql &= "  MEDSTORE "
            Sql &= "WHERE MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE "
            Sql &= "AND MEDDESC.MG_CODE   = MEDGROUP.MG_CODE "
            Sql &= "AND MEDDESC.IT_CODE   =MEDSTORE.IT_CODE "
            Sql &= "AND MEDDESC.IT_CODE   = '" & Replace(ItemCode, "'", "''") & "' "
            Sql &= "AND MEDSTORE.ST_CODE  = '" & Replace(StoreCode, "'", "''") & "' "

            Cmd.CommandText = Sql
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(Dr)
            End Using
            Return Dt
        Catch ex As Exception
            AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns each stock batch of one item in one store that has a positive quantity, with its
    ''' rates, tax percentages and document details, plus the item margin from MEDDESC.
    ''' </summary>
    Public Function GetItemStockDetailsByItemCodeForRateEditing(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Dim AppSetting As New AppSettings
        Dim Dt As New DataTable
        Dim Cmd As New OleDbCommand
        Dim Con As New OleDbConnection
        Dim Sql As String = ""

        Try
            Con.ConnectionString = AppSetting.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            Sql = " SELECT PSTMEDSTOCK.ITD_EXPDATE, "
            Sql &= "       PSTMEDSTOCK.ITC_PURTYPE, "
            Sql &= "       PSTMEDSTOCK.ITN_PRATE, "
            Sql &= "       PSTMEDSTOCK.ITC_MRPTYPE, "
            Sql &= "       NVL(PSTMEDSTOCK.ITN_MRP,0)ITN_MRP, "
            Sql &= "       NVL(PSTMEDSTOCK.ITN_ORIGINALMRP,0)ITN_ORIGINALMRP, "
            Sql &= "       PSTMEDSTOCK.TX_CODE, "
            Sql &= "       PSTMEDSTOCK.SU_CODE, "
            Sql &= "       PSTMEDSTOCK.ITC_DOCNO, "
            Sql &= "       PSTMEDSTOCK.ITD_DOCDT, "
            Sql &= "       PSTMEDSTOCK.ITC_DOCTYPE, "
            Sql &= "       PSTMEDSTOCK.ITC_SLNO, "
            Sql &= "       PSTMEDSTOCK.ITC_BATCHNO, "
            Sql &= "       PSTMEDSTOCK.ITN_QTY, "
            Sql &= "       PSTMEDSTOCK.ITN_STRIP, "
            Sql &= "       PSTMEDSTOCK.ITN_PACK, "
            Sql &= "       TAX.TXC_DESC, nvl(TAX.TXN_PURPER,0) TXN_PURPER, nvl(TAX.TXN_SALPER,0) TXN_SALPER, nvl(TAX.TXN_MRPPER,0) TXN_MRPPER, "
            Sql &= "       MEDDESC.ITN_MARGIN "
            Sql &= "  FROM PSTMEDSTOCK, TAX,MEDDESC  "
            ' The (+) marks TAX as the optional side of an Oracle outer join. A batch with no
            ' TX_CODE, or an unmatched one, is kept, with TXC_DESC NULL and the three tax
            ' percentages 0 through NVL.
            Sql &= " WHERE     PSTMEDSTOCK.TX_CODE = TAX.TX_CODE(+) "
            Sql &= "      AND (PSTMEDSTOCK.IT_CODE = MEDDESC.IT_CODE) "
            Sql &= "       AND (PSTMEDSTOCK.IT_CODE = '" & Replace(ItemCode, "'", "''") & "') "
            Sql &= "       AND (PSTMEDSTOCK.ST_CODE = '" & Replace(StoreCode, "'", "''") & "') "
            ' Only batches with quantity above zero are returned. Zero, negative and NULL
            ' quantities are all excluded.
            Sql &= "       AND (PSTMEDSTOCK.ITN_QTY > 0) "

            Cmd.CommandText = Sql
            Using Dr As OleDbDataReader = Cmd.ExecuteReader()
                Dt.Load(Dr)
            End Using
            Return Dt
        Catch ex As Exception
            AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try

    End Function
#End Region
End Class
