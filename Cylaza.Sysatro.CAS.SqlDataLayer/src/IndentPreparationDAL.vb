' Reads and writes store indent data in an Oracle database over OleDb, building each statement as
' concatenated SQL text and returning DataTables, a message string, a serial number or a flag.
' Every public method opens its own connection from AppSettings and disposes the command and
' connection in Finally; an exception is logged through SaveTextToFile and turned into Nothing or
' False. Text values pass through SqlText or SqlTextList, which double single quotes before the
' values go inside quoted literals. Many queries read the store and hospital codes from the web
' session ("StoreCounter", "HoCode"), so they need a live HttpContext. GetIndentPreparationDetails
' returns saved lines with Saved = 1 and Removed = 0, the flag values SaveIndentPreparation uses
' to choose between insert, update and delete.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Web
Imports System.Text.RegularExpressions
Public Class IndentPreparationDAL
    ''' <summary>
    ''' Instance field that FetchlastIndentNO and FetchIncSLNO overwrite with
    ''' AppSettings.GetClinicalUser on every call; because it belongs to the object, an instance
    ''' reused across calls keeps only the value from the latest of those calls.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Turns a value into text for a single-quoted SQL literal. Nothing and DBNull both become an
    ''' empty string; anything else goes through CStr and has each single quote doubled, so the code
    ''' A'1 is written as A''1 and the quote stays part of the value. The parameter is Object
    ''' because session values and scalar results arrive as Object.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Escapes the body of a quoted IN list whose caller writes the outer quotes and parentheses.
    ''' The text is expected in the form A','B: it is split on quote-comma-quote (spaces around the
    ''' comma allowed), each item goes through SqlText, and the parts are joined again with ','.
    ''' Example: "R1' , 'O'K" splits into R1 and O'K and comes back as R1','O''K, which the caller
    ''' wraps as ('R1','O''K'). Nothing yields an empty string, so the caller writes IN (''), and in
    ''' Oracle an empty literal is NULL, which matches no row.
    ''' </summary>
    Private Shared Function SqlTextList(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim parts As String() = Regex.Split(value, "'\s*,\s*'")
        For i As Integer = 0 To parts.Length - 1
            parts(i) = SqlText(parts(i))
        Next
        Return String.Join("','", parts)
    End Function

    ''' <summary>
    ''' Returns a one-row table whose INNO column holds the result of the database function
    ''' GEN_INDENTNO for the given store code; SaveIndentPreparation calls the same function for the
    ''' IN_NO of a new indent. On any error the result is Nothing, so callers must test for it
    ''' before reading Rows.
    ''' </summary>
    Public Function FetchlastIndentNO(ByVal stcode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim con As OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim objdb As New ClassDbFunctions
        Dim tran As OleDbTransaction
        Dim sSQL As String = ""
        Try

            sClinicalUser = objAppSettings.GetClinicalUser

            con.ConnectionString = objAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con


            ' The function runs inside a transaction that is committed only after its result has
            ' been loaded, so if the read throws, nothing the call did is committed before the
            ' connection is disposed in Finally.
            tran = con.BeginTransaction
            cmd.Transaction = tran

            ' DUAL supplies exactly one row, so the table always has one row and one column named
            ' INNO when the call succeeds.
            sSQL = "SELECT  GEN_INDENTNO('" + SqlText(stcode) + "') INNO from dual"

            cmd.CommandText = sSQL
            Dim dt1 As New DataTable

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt1.Load(dr)
            End Using

            tran.Commit()
            con.Close()
            Return dt1

        Catch ex As Exception
            ' The log text is built from the current method name and
            ' HttpContext.Current.Request.RawUrl, so logging itself needs a live request; the
            ' exception is not rethrown, and the caller only sees the Nothing returned next. Every
            ' method below logs the same way.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns a one-row table with column INCSLNO from FB_LAST_INDSLNO for the current year and
    ''' the given hospital code. SaveIndentPreparation calls the same function to assign INC_SLNO to
    ''' a new indent, but there the year comes from the application server's clock rather than from
    ''' the database. Nothing is returned on error.
    ''' </summary>
    Public Function FetchIncSLNO(ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim con As OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim objdb As New ClassDbFunctions
        Dim tran As OleDbTransaction
        Dim sSQL As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser

            con.ConnectionString = objAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con


            tran = con.BeginTransaction
            cmd.Transaction = tran

            ' The year argument is computed inside the database as four-digit text from SYSDATE,
            ' and the hospital code is escaped into a quoted literal.
            sSQL = "select FB_LAST_INDSLNO(to_char(sysdate, 'YYYY'),'" + SqlText(MHCODE) + "') INCSLNO from dual "

            cmd.CommandText = sSQL
            Dim dt1 As New DataTable

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt1.Load(dr)
            End Using

            tran.Commit()
            con.Close()
            Return dt1

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists active outlets (OUC_STATUS = 'Y') ordered by description, with OUC_TYPE defaulted to
    ''' 'O' and a CLINIC column looked up from MULTIHOSPITAL through OUC_TRANSFERCLINIC. A non-empty
    ''' sFilter is added verbatim after AND, so it has to be a complete SQL condition on OUTLET
    ''' columns; an sFilter of Nothing throws at Length and the method returns Nothing.
    ''' </summary>
    Public Function GetOutlets(Optional ByVal sFilter As String = "") As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SqlString = "SELECT OUTLET.OUC_DESC , OUTLET.OU_CODE , OUTLET.OUC_ALIAS , OUTLET.OUC_STATUS , OUTLET.OUC_STOCK ,nvl(OUTLET.OUC_TYPE,'O') OUC_TYPE,nvl(OUTLET.OUC_TRANSFERCLINIC,'') OUC_TRANSFERCLINIC, "
            ' In Oracle an empty string literal is NULL, so nvl(...,'') leaves a missing transfer
            ' clinic or clinic as NULL, and the DataTable holds DBNull there. initcap capitalises
            ' the first letter of each word of the clinic description.
            SqlString = SqlString + " nvl((SELECT initcap(MULTIHOSPITAL.MHC_DESC) FROM  MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE=OUTLET.OUC_TRANSFERCLINIC),'') CLINIC   FROM OUTLET WHERE ( OUTLET.OUC_STATUS = 'Y' ) "

            If sFilter.Length > 0 Then
                SqlString = SqlString + " AND " + sFilter.Trim()
            End If
            SqlString = SqlString + "order by outlet.ouc_Desc "

            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Searches active items stocked by store stcode and returns at most 50 rows with price, tax,
    ''' category, unit, manufacturer and several stock figures. A first query reads two PSTPARAM
    ''' switches for the session store and hospital; they decide whether the search is narrowed by
    ''' supplier and whether non-stockable categories may appear. The second query is then assembled
    ''' from the optional arguments, and each empty optional argument adds no condition.
    ''' </summary>
    Public Function GetMedicine(stcode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "", Optional ByVal medtype As String = "", Optional ByVal pucslno As String = "", Optional ByVal sWord As String = "") As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim sSQL As String = ""
        Dim dt As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Dim dt1 As New DataTable
            ' Both switches default to 'N' through NVL. When the session store has no PSTPARAM row
            ' for the session hospital, dt1 stays empty: the supplier rule below is then skipped
            ' and the stockable-only rule applies.
            sSQL = "select NVL(PSTPARAM.PSC_GRNNONSTOCKABLE,'N') PSC_GRNNONSTOCKABLE, NVL(PSTPARAM.PSC_SUPP_ITEM,'N') PSC_SUPP_ITEM from PSTPARAM "
            sSQL = sSQL + " where ST_CODE ='" & SqlText(System.Web.HttpContext.Current.Session("StoreCounter")) & "' and PSTPARAM.PSC_MHCODE ='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            cmd.CommandText = sSQL

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt1.Load(dr)
            End Using
            ' The whole search is an inline view so it can be ordered first and then limited to 50
            ' rows by the wrapper added at the end.
            sSQL = " Select * from ( SELECT MEDDESC.ITC_DESC, "
            sSQL = sSQL + "         MEDDESC.IT_CODE, "
            sSQL = sSQL + "         MEDDESC.ITC_ALIAS, "
            sSQL = sSQL + "        nvl(MEDDESC.ITN_LPRATE,0) ITN_LPRATE, "
            sSQL = sSQL + "         MEDDESC.TX_CODE, "
            sSQL = sSQL + "         MEDDESC.ITN_STRIP, "
            ' BoxQty is strip size times pack size with NULL counted as 0, so an item missing
            ' either figure shows a BoxQty of 0.
            sSQL = sSQL + "         MEDDESC.ITN_PACK,(NVL(MEDDESC.ITN_STRIP,0) * NVL(MEDDESC.ITN_PACK,0)) BoxQty, "
            sSQL = sSQL + "         MEDDESC.ITC_SALTAX, "
            sSQL = sSQL + "         MEDDESC.ITN_MRPACK, "
            sSQL = sSQL + "        nvl(MEDDESC.ITN_MRP,0) ITN_MRP, "
            sSQL = sSQL + "         TAX.TXC_DESC, "
            sSQL = sSQL + "         TAX.TXC_FREEQTYTAX, "
            sSQL = sSQL + "         TAX.TXN_PURPER, "
            sSQL = sSQL + "         TAX.TXN_SALPER, "
            sSQL = sSQL + "         TAX.TXN_MRPPER, "
            sSQL = sSQL + "         MEDCATEGORY.MCC_STOCKABLE, "
            sSQL = sSQL + "        nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD, "
            sSQL = sSQL + "         MEDDESC.ITC_MRPTYPE, "
            sSQL = sSQL + "         MEDDESC.ITC_PURTYPE, "
            sSQL = sSQL + "         MEDDESC.ITC_FRETYPE, "
            sSQL = sSQL + "         MEDCATEGORY.MCC_ALIAS,NVL(MEDDESC.ITN_CGSTPER,0) ITN_CGSTPER, NVL(MEDDESC.ITN_SGSTPER,0) ITN_SGSTPER, "
            ' ROLQTY comes from PSTMEDDETL, which is outer-joined below, so an item without a
            ' store detail row still appears, with 0.
            sSQL = sSQL + "         nvl(PSTMEDDETL.ITN_REORDERQTY,0) ROLQTY,   "
            ' ITN_QOH sums PSTMEDSTOCK quantity for this item, the session hospital and store
            ' stcode; this subquery has no NVL, so the column is NULL rather than 0 when no stock
            ' rows exist.
            sSQL = sSQL + "(SELECT SUM(PSTMEDSTOCK.ITN_QTY) "
            sSQL = sSQL + "FROM PSTMEDSTOCK "
            sSQL = sSQL + "WHERE PSTMEDSTOCK.it_code=MEDDESC.it_code "
            sSQL = sSQL + "AND PSTMEDSTOCK.psc_mhcode='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            sSQL = sSQL + "         AND PSTMEDSTOCK.st_code(+) = '" & SqlText(stcode.Trim()) & "' "
            ' sFilter is appended inside this subquery, inside the two stock subqueries below and
            ' in the main WHERE, so every column it names must resolve in each of those scopes,
            ' for example a MEDDESC column, which the correlated subqueries can see.
            If sFilter.Length > 0 Then
                sSQL = sSQL + " AND " + sFilter.Trim()
            End If
            sSQL = sSQL + ")ITN_QOH,"
            ' Loc_stock is outlet stock across the session hospital, written as text. For a
            ' breakable item with a positive break quantity B, packs Q and loose L are combined as
            ' Q*B + L and shown as whole packs, a dot, and the leftover loose count: B = 12, Q =
            ' 3, L = 11 give 47, TRUNC(47/12) = 3 and MOD(47,12) = 11, so the text is '3.11'. The
            ' part after the dot therefore counts loose units, not a decimal fraction; other items
            ' show the plain pack total.
            sSQL = sSQL + "NVL((SELECT "
            sSQL = sSQL + "  CASE "
            sSQL = sSQL + "    WHEN MAX(MEDDESC.ITC_BREAKABLE)      ='Y' "
            ' MEDDESC here is the row of the outer query, so the SUM of its break quantity is
            ' positive exactly when the item's break quantity is positive and at least one stock
            ' row matched; with no stock rows every aggregate is NULL and NVL turns the column
            ' into 0.
            sSQL = sSQL + "    AND SUM(NVL(MEDDESC.ITN_BREAKQTY,0)) > 0 "
            sSQL = sSQL + "    THEN TRUNC(((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(MEDDESC.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)))/ MAX(NVL(MEDDESC.ITN_BREAKQTY,0))) "
            sSQL = sSQL + "      || '.' "
            sSQL = sSQL + "      || mod((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(MEDDESC.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)), MAX(NVL(MEDDESC.ITN_BREAKQTY,0))) "
            sSQL = sSQL + "    ELSE TO_CHAR(SUM(PHAMEDSTOCK.ITN_QTY)) "
            sSQL = sSQL + "  END Qty "
            sSQL = sSQL + "FROM PHAMEDSTOCK "
            sSQL = sSQL + "WHERE PHAMEDSTOCK.it_code =MEDDESC.it_code "
            sSQL = sSQL + "AND PHAMEDSTOCK.phc_mhcode='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            If sFilter.Length > 0 Then
                sSQL = sSQL + " AND " + sFilter.Trim()
            End If
            sSQL = sSQL + "),0)Loc_stock, "
            ' store_stk sums PSTMEDSTOCK for the item over every store of the session hospital,
            ' unlike ITN_QOH above, which is limited to stcode.
            sSQL = sSQL + "NVL((SELECT SUM(PSTMEDSTOCK.ITN_QTY) "
            sSQL = sSQL + "FROM PSTMEDSTOCK "
            sSQL = sSQL + "WHERE PSTMEDSTOCK.it_code=MEDDESC.it_code "
            sSQL = sSQL + "AND PSTMEDSTOCK.psc_mhcode='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            If sFilter.Length > 0 Then
                sSQL = sSQL + " AND " + sFilter.Trim()
            End If
            sSQL = sSQL + "),0)store_stk,"

            sSQL = sSQL + "         MEDDESC.MC_CODE, "
            sSQL = sSQL + "         UOM.UNC_ALIAS,  UOM.UNC_DESC,"
            sSQL = sSQL + "                  MEDDESC.UN_CODE, "
            sSQL = sSQL + "       nvl(MEDDESC.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            sSQL = sSQL + "         ITC_LPTAX, "
            sSQL = sSQL + "         MEDDESC.MF_CODE, "
            sSQL = sSQL + " 0 saleqty,"
            sSQL = sSQL + "        initcap( MEDMANUF.MFC_DESC) MFC_DESC ,   initcap( MEDMANUF.MFC_ALIAS) MFC_ALIAS ,MEDDESC.ITC_STRENGTH,nvl(ITN_MARGIN,0) ITN_MARGIN ,"
            ' PSTITN_QOH reads the stored QOH of this store's PSTMEDDETL row and falls back to 0.
            ' It reads the session key "HOCODE" while other lines read "HoCode"; ASP.NET session
            ' keys are compared without regard to case, so both name the same value.
            sSQL = sSQL + "   NVL((SELECT PSTMEDDETL.ITN_QOH FROM PSTMEDDETL WHERE PSTMEDDETL.IT_CODE = MEDDESC.IT_CODE AND PSTMEDDETL.ST_CODE='" & SqlText(stcode.Trim()) & "' AND PSTMEDDETL.PSC_MHCODE='" & SqlText(System.Web.HttpContext.Current.Session("HOCODE")) & "'),0) PSTITN_QOH,nvl(MEDCATEGORY.MCN_CESSPER,0) MCN_CESSPER "
            sSQL = sSQL + "    FROM MEDDESC, "
            sSQL = sSQL + "         PSTMEDDETL, "
            sSQL = sSQL + "         TAX, "
            sSQL = sSQL + "         MEDCATEGORY, "
            sSQL = sSQL + "         UOM, "
            sSQL = sSQL + "         medmanuf "
            ' The WHERE clause joins tax, unit and category with inner joins, so an item missing
            ' any of these reference rows does not appear at all.
            sSQL = sSQL + "   WHERE     (TAX.TX_CODE = MEDDESC.TX_CODE) "
            If Len(Trim(medtype)) > 0 Then
                sSQL = sSQL + "   and meddesc.mt_code='" & SqlText(medtype.Trim) & "'"
            End If
            sSQL = sSQL + "         AND MEDDESC.UN_CODE = UOM.UN_CODE "
            sSQL = sSQL + "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            ' The (+) marks make PSTMEDDETL an outer join on item and store, so an item listed in
            ' MEDSTORE for stcode but without a PSTMEDDETL row is still returned.
            sSQL = sSQL + "         AND (MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE(+)) "
            sSQL = sSQL + "         AND (MEDDESC.ITC_STATUS = 'Y') "
            sSQL = sSQL + "         and MEDDESC.MF_CODE=MEDMANUF.MF_CODE(+) "
            sSQL = sSQL + "         AND pstmeddetl.st_code(+) = '" + SqlText(stcode.Trim()) + "' "
            ' Only items listed in MEDSTORE for stcode are candidates; this is what ties the
            ' search to one store.
            sSQL = sSQL + "         AND MEDDESC.it_code IN (SELECT medstore.it_code "
            sSQL = sSQL + "                                   FROM medstore "
            sSQL = sSQL + "                                  WHERE medstore.st_code = '" & SqlText(stcode.Trim()) & "')  "
            ' Supplier narrowing happens only when a supplier code is given and PSC_SUPP_ITEM is
            ' 'Y' or 'S': 'Y' keeps items whose manufacturer is linked to the supplier in SUPDETL,
            ' 'S' keeps items linked to the supplier directly in ITEMSUPPLIER. With 'N' or any
            ' other value SuCode is ignored.
            If dt1.Rows.Count > 0 AndAlso dt1.Rows(0).Item("PSC_SUPP_ITEM") = "Y" AndAlso Len(Trim(SuCode)) > 0 Then
                sSQL = sSQL + " and MEDDESC.MF_CODE IN (SELECT MF_CODE FROM SUPDETL WHERE SU_CODE = '" & SqlText(Trim(SuCode)) & "') "
            ElseIf dt1.Rows.Count > 0 AndAlso dt1.Rows(0).Item("PSC_SUPP_ITEM") = "S" AndAlso Len(Trim(SuCode)) > 0 Then
                sSQL = sSQL + " and MEDDESC.IT_CODE IN (SELECT IT_CODE FROM ITEMSUPPLIER WHERE SU_CODE = '" & SqlText(Trim(SuCode)) & "') "
            End If
            ' Non-stockable categories are excluded unless a parameter row exists and its
            ' PSC_GRNNONSTOCKABLE is something other than 'N'.
            If dt1.Rows.Count = 0 OrElse dt1.Rows(0).Item("PSC_GRNNONSTOCKABLE") = "N" Then

                sSQL = sSQL + " AND (MEDCATEGORY.MCC_STOCKABLE = 'Y') "


            End If

            ' A non-empty pucslno limits the search to items on that purchase in PURDETL. Unlike
            ' the other arguments it is tested without trimming, so a value of only spaces still
            ' adds the condition; Nothing has length 0 and adds nothing.
            If Len(pucslno) > 0 Then
                sSQL = sSQL + " AND (MEDDESC.IT_CODE  in (select IT_CODE from purdetl where puc_slno='" & SqlText(pucslno) & "')) "
            End If

            If sFilter.Length > 0 Then
                sSQL = sSQL + " AND " + sFilter.Trim()
            End If
            sSQL = sSQL + ") "
            ' With a search word, rows are ranked by where the word first occurs in the
            ' upper-cased description and then by description: for 'PARA', 'PARACETAMOL' (position
            ' 1) sorts ahead of 'CALPARA 500' (position 4). The word is upper-cased but not
            ' trimmed, so surrounding spaces are part of what is searched for.
            If sWord.Trim() <> "" Then
                sSQL = sSQL + "      Order By instr(upper(ITC_DESC),'" & SqlText(sWord.ToUpper()) & "'),Itc_Desc Asc"
            Else
                sSQL = sSQL + "      Order By ITC_DESC Asc"
            End If
            ' Oracle assigns ROWNUM before ORDER BY within one query block, so the ordered query
            ' is wrapped and limited outside; the result is the first 50 rows in the chosen order
            ' rather than 50 arbitrary rows sorted afterwards.
            sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 50"
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active suppliers of type L or P (a NULL type counts as L) that are linked to the
    ''' session store in SUPPLIERSTORE, with currency rate and name looked up from CURRANCYMAST.
    ''' itcode keeps only suppliers linked to that item in ITEMSUPPLIER, sGst selects a GST group
    ''' and sFilter adds a raw condition. The result is sorted by name and capped at 100 rows unless
    ''' sFrom is "PO".
    ''' </summary>
    Public Function GetSupplier(Optional ByVal sFilter As String = "", Optional ByVal itcode As String = "", Optional ByVal sGst As String = "", Optional ByVal sFrom As String = "") As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SqlString = "SELECT * FROM ( SELECT SUPPLIER.SU_CODE, "
            SqlString = SqlString & "         SUPPLIER.SUN_SUPPLY, "
            SqlString = SqlString & "         initcap(SUPPLIER.SUC_NAME) SUC_NAME, "
            SqlString = SqlString & "         SUPPLIER.SUC_alias, "
            SqlString = SqlString & "         SUPPLIER.suc_currency, "
            ' The currency columns are scalar subqueries, so a supplier whose currency code has no
            ' CURRANCYMAST row still appears, with NULL rate and name.
            SqlString = SqlString & "         (SELECT CURRANCYMAST.cr_rate "
            SqlString = SqlString & "            FROM currancymast "
            SqlString = SqlString & "           WHERE CURRANCYMAST.CR_CODE = suc_currency)cr_rate, "
            SqlString = SqlString & "         (SELECT CURRANCYMAST.CR_NAME "
            SqlString = SqlString & "            FROM currancymast "
            SqlString = SqlString & "           WHERE CURRANCYMAST.CR_CODE = suc_currency) "
            SqlString = SqlString & "            CR_NAME ,SUPPLIER.suc_delivery, nvl(SUC_IGST,'N') SUC_IGST, SUC_GSTIN "
            SqlString = SqlString & "    FROM SUPPLIER ,SUPPLIERSTORE"
            ' ITEMSUPPLIER is added to FROM only when itcode is given, and its join conditions are
            ' added further down under the same test; the two blocks must change together, or the
            ' query either joins ITEMSUPPLIER without conditions or names a table that is not in
            ' FROM.
            If Len(Trim(itcode)) > 0 Then
                SqlString = SqlString & ",ITEMSUPPLIER"
            End If
            SqlString = SqlString & "   WHERE     SUPPLIER.SUC_STATUS = 'Y' "
            ' NVL makes a supplier with no type behave as type 'L', so such suppliers are
            ' included.
            SqlString = SqlString & "         AND NVL (SUC_TYPE, 'L') IN ('L', 'P') "
            SqlString = SqlString & "   AND SUPPLIER.SU_CODE=SUPPLIERSTORE.SUP_CODE "
            SqlString = SqlString & "         AND SUPPLIERSTORE.ST_CODE='" & SqlText(System.Web.HttpContext.Current.Session("StoreCounter")) & "' "
            If Len(Trim(itcode)) > 0 Then
                SqlString = SqlString & " and ITEMSUPPLIER.SU_CODE=SUPPLIER.SU_CODE "
                SqlString = SqlString & " and ITEMSUPPLIER.IT_CODE='" & SqlText(itcode) & "'"
            End If
            ' sGst values: "Y" keeps suppliers flagged for IGST, "G" keeps those with a GSTIN, "O"
            ' keeps those with neither; any other value, including the empty default, adds no
            ' condition.
            If sGst = "Y" Then
                SqlString = SqlString & " AND  nvl(SUC_IGST,'N')='Y' "
            ElseIf sGst = "G" Then
                SqlString = SqlString & " AND  SUC_GSTIN is not null "
            ElseIf sGst = "O" Then
                SqlString = SqlString & " AND  SUC_GSTIN is null and nvl(SUC_IGST,'N')='N' "
            End If
            If sFilter.Length > 0 Then
                SqlString = SqlString + " AND " + sFilter.Trim()
            End If
            ' The inner view is sorted by name so that the ROWNUM cap below keeps the first 100
            ' names; the outer ORDER BY then sorts the kept rows again, and with sFrom "PO" it is
            ' the only thing applied to the full list.
            SqlString = SqlString + "ORDER BY SUC_NAME ASC) "
            If sFrom <> "PO" Then
                SqlString = SqlString + " where rownum <=100 "
            End If
            SqlString = SqlString + "ORDER BY SUC_NAME ASC"
            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active discount authorities (DAC_STATUS = 'Y') ordered by description; a non-empty
    ''' sFilter is added verbatim after AND and must be a complete condition on DISCOUNTAUTHORITY
    ''' columns.
    ''' </summary>
    Public Function GetAuthority(Optional ByVal sFilter As String = "") As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SqlString = "  SELECT DISCOUNTAUTHORITY.DA_CODE, DISCOUNTAUTHORITY.DAC_DESC, DISCOUNTAUTHORITY.DAC_ALIAS FROM DISCOUNTAUTHORITY WHERE DISCOUNTAUTHORITY.DAC_STATUS = 'Y' "

            If sFilter.Length > 0 Then
                SqlString = SqlString + " AND " + sFilter.Trim()
            End If
            SqlString = SqlString + "ORDER BY DISCOUNTAUTHORITY.DAC_DESC ASC"
            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True once a connection from GetConnectionString opens, and False after logging when
    ''' opening throws; the connection is disposed in either case.
    ''' </summary>
    Public Function SaveIndentMaster(ByVal Indentmas As IndentPreparationDto) As Boolean

        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim sSQL As String = ""


        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            Return True

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Saves one indent and its lines in a single transaction and returns the indent serial
    ''' (INC_SLNO), or Nothing after rollback and logging when any step throws. A non-empty
    ''' Dto.INC_SLNO means an existing master row, which is updated and audited in APPLOG; an empty
    ''' one means a new indent whose INC_SLNO and IN_NO are fetched from database functions before
    ''' the master insert. Each line is then inserted, updated or deleted according to its Saved and
    ''' Removed flags, and inserted or edited lines stamp their source requisition lines with the
    ''' indent serial.
    ''' </summary>
    Public Function SaveIndentPreparation(ByVal Dto As IndentPreparationDto, Optional ByVal param As String = "", Optional ByVal reqSlno As String = "") As String

        Dim objAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim sResult As String = ""
        Dim objdb As New ClassDbFunctions
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim tran As OleDbTransaction
        Dim sSQL As String = ""
        Dim sitcodes As String = ""
        ' The connection and transaction are opened before Try, so a failure here reaches the
        ' caller as an exception instead of being logged and turned into Nothing, and there is no
        ' transaction to roll back yet.
        con.ConnectionString = objAppSettings.GetConnectionString()
        con.Open()
        cmd.Connection = con
        tran = con.BeginTransaction
        cmd.Transaction = tran

        Try
            With Dto
                ' A serial that is empty after trimming selects the new-indent branch below; a
                ' Nothing serial throws at Trim inside Try and ends in rollback.
                If (.INC_SLNO.Trim().Length > 0) Then
                    ' The command object is reused for every statement, so parameters are cleared
                    ' first. OleDb binds '?' markers by position, and the single parameter added
                    ' below fills the one '?' that carries INC_REMARK.
                    cmd.Parameters.Clear()

                    sSQL = " UPDATE ""INDENTMAST"" "
                    ' The update rewrites outlet, remark, store, medicine type, order-for-days,
                    ' sale date range and re-request flag; IND_DATE, INC_TYPE, IN_NO and US_CODE
                    ' keep the values written when the indent was created.
                    sSQL = sSQL + "   SET ""OU_CODE"" = '" + SqlText(.OU_CODE.Trim()) + "', ""INC_REMARK"" = ?, ""ST_CODE"" = '" + SqlText(.ST_CODE.Trim()) + "', "
                    ' Dates are formatted as dd/MM/yyyy in the invariant culture and parsed back
                    ' by to_date with the same mask, so the stored date depends neither on the web
                    ' server's culture nor on the session's NLS date format. INN_ORDERFORDAY goes
                    ' in as quoted text and Oracle converts it to the column type.
                    sSQL = sSQL & "    ""INC_MTCODE""='" & SqlText(.INC_MTCODE) & "',""INN_ORDERFORDAY""='" & .INN_ORDERFORDAY & "',""IND_SALEFROM""=to_date('" & .IND_SALEFROM.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),  "
                    sSQL = sSQL + "    ""IND_SALETO""=  to_date('" & .IND_SALETO.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),""INC_REREQUEST""='" + SqlText(.INC_REREQUEST) + "'"
                    sSQL = sSQL + " WHERE ""INC_SLNO"" = '" + SqlText(.INC_SLNO.Trim()) + "' "

                    cmd.CommandText = sSQL

                    Dim _with1 As New OleDb.OleDbParameter("", OleDbType.VarChar)
                    _with1.Value = .INC_REMARK.Trim()
                    cmd.Parameters.Add(_with1)

                    Dim result As Integer = cmd.ExecuteNonQuery()

                    ' Zero affected rows means no INDENTMAST row has this serial; throwing sends
                    ' control to Catch, which rolls back and returns Nothing instead of writing
                    ' lines for a missing master.
                    If result <= 0 Then
                        Throw New System.Exception("INDENTMAST not updated")
                    End If
                    'getting outlet and store names


                    sSQL = "select OUTLET.OUC_DESC from outlet where ou_code='" + SqlText(.OU_CODE.Trim()) + "'"
                    cmd.CommandText = sSQL
                    Dim outletn As String = ""

                    ' ExecuteScalar returns Nothing when no row matches, and the conversion to
                    ' String keeps it as Nothing; SqlText later writes that as an empty string
                    ' inside the audit text.
                    outletn = cmd.ExecuteScalar

                    sSQL = "select STORE.STC_DESC from store where st_code='" + SqlText(.ST_CODE.Trim()) + "'"
                    cmd.CommandText = sSQL
                    Dim storen As String = ""

                    storen = cmd.ExecuteScalar

                    ' The creator's US_CODE is read back from the master, so the audit row records
                    ' both the user making this change (session UserCode) and the user who created
                    ' the indent.
                    sSQL = "select INDENTMAST.US_CODE from INDENTMAST where INDENTMAST.INC_SLNO='" + SqlText(.INC_SLNO.Trim()) + "'"
                    cmd.CommandText = sSQL
                    Dim iusercode As String = ""

                    iusercode = cmd.ExecuteScalar

                    'writing to applog
                    sSQL = " INSERT INTO APPLOG (APC_MODULE, "
                    sSQL = sSQL + "                    APD_DATE, "
                    sSQL = sSQL + "                    APC_DOCNO, "
                    sSQL = sSQL + "                    APD_DOCDATE, "
                    sSQL = sSQL + "                    APC_TYPE, "
                    sSQL = sSQL + "                    APC_BEFORE, "
                    sSQL = sSQL + "                    APC_ACTION, "
                    sSQL = sSQL + "                    APC_AFTER, "
                    sSQL = sSQL + "                    PT_NO, "
                    sSQL = sSQL + "                    US_CODE, "
                    sSQL = sSQL + "                    APC_REASON, "
                    sSQL = sSQL + "                    CREATED_US_CODE, "
                    sSQL = sSQL + "                    apc_mhcode, "
                    sSQL = sSQL + "                    apc_machine, "
                    sSQL = sSQL + "                    apc_osuser, "
                    sSQL = sSQL + "                    apc_modulefrom) "
                    sSQL = sSQL + "     VALUES ( "
                    ' The audit row uses module 'PS', type 'INDENT PREPARATION' and action 'M',
                    ' stores the serial both as document number and in PT_NO, and puts the outlet
                    ' and store descriptions into APC_AFTER; APC_BEFORE is an empty literal, which
                    ' Oracle stores as NULL.
                    sSQL = sSQL + "               'PS', "
                    sSQL = sSQL + "               SYSDATE, "
                    sSQL = sSQL + "               '" + SqlText(.INC_SLNO) + "', "
                    sSQL = sSQL + "               TO_DATE ('" + objdb.GetDateString(.IND_DATE, "dd/MM/yyyy") + "','DD/MM/YYYY'), "
                    sSQL = sSQL + "               'INDENT PREPARATION', "
                    sSQL = sSQL + "               '', "
                    sSQL = sSQL + "               'M', "
                    sSQL = sSQL + "               'SPECIFIC  (" + SqlText(outletn) + ")  ( " + SqlText(storen) + " ) ', "
                    sSQL = sSQL + "               '" + SqlText(.INC_SLNO) + "', "
                    sSQL = sSQL + "               '" & SqlText(HttpContext.Current.Session("UserCode")) & "', "
                    sSQL = sSQL + "               null, "
                    sSQL = sSQL + "               '" + SqlText(iusercode) + "', "
                    sSQL = sSQL + "               '" + SqlText(.MultiHospitalCode) + "', "
                    ' The machine column receives the client IP from AppSettings, and the OS-user
                    ' column receives Environment.UserName, the account the web process runs
                    ' under, not the application user.
                    sSQL = sSQL + "               '" & SqlText(objAppSettings.GetClientIPAddress) & "', "
                    sSQL = sSQL + "               '" & SqlText(System.Environment.UserName) & "', "
                    sSQL = sSQL + "               'Store Ver. " & objAppSettings.GetVersionNumber.ToString() & "'"
                    sSQL = sSQL + ")"

                    cmd.CommandText = sSQL
                    cmd.ExecuteNonQuery()
                Else

                    cmd.Parameters.Clear()
                    ' The new serial comes from FB_LAST_INDSLNO with the year taken from the
                    ' application server's clock, passed as an unquoted number, plus the hospital
                    ' code; FetchIncSLNO calls the same function with the database year. This call
                    ' and GEN_INDENTNO below both run inside the save transaction, so anything
                    ' they change is rolled back with everything else if a later step fails.
                    sSQL = " select  FB_LAST_INDSLNO (" & System.DateTime.Now.ToString("yyyy") & ", '" & SqlText(.MultiHospitalCode.Trim()) & "') from dual"
                    cmd.CommandText = sSQL

                    ' The serial and indent number are stored on Dto because the master insert and
                    ' every line statement below read Dto.INC_SLNO; these assignments must
                    ' therefore come before any line is written.
                    .INC_SLNO = cmd.ExecuteScalar
                    sSQL = "  select  GEN_INDENTNO ('" + SqlText(.ST_CODE.Trim()) + "') from dual"
                    cmd.CommandText = sSQL

                    .IN_NO = cmd.ExecuteScalar

                    sSQL = " INSERT INTO ""INDENTMAST"" (""INC_SLNO"", "
                    sSQL = sSQL + "                          ""IN_NO"", "
                    sSQL = sSQL + "                          ""IND_DATE"", "
                    sSQL = sSQL + "                          ""OU_CODE"", "
                    sSQL = sSQL + "                          ""INC_TYPE"", "
                    sSQL = sSQL + "                          ""INC_REMARK"", "
                    sSQL = sSQL + "                          ""INC_CANCEL"", "
                    sSQL = sSQL + "                          ""US_CODE"", "
                    sSQL = sSQL + "                          ""ST_CODE"", "
                    sSQL = sSQL + "                          ""INC_MARK"", "
                    sSQL = sSQL + "                          ""IND_FINYEAR"", "
                    sSQL = sSQL + "                          ""INC_MTCODE"", "
                    sSQL = sSQL + "                          ""INN_ORDERFORDAY"", "
                    sSQL = sSQL + "                          ""IND_SALEFROM"", "
                    sSQL = sSQL + "                          ""IND_SALETO"", "
                    sSQL = sSQL + "                          ""INC_REREQUEST"", "
                    sSQL = sSQL + "                          ""INC_MHCODE"") "
                    ' The master row is inserted before any line, so every INDENTDETL row written
                    ' below refers to a master that already exists in this transaction.
                    sSQL = sSQL + "     VALUES ('" + SqlText(.INC_SLNO.Trim()) + "', "
                    sSQL = sSQL + "             '" + SqlText(.IN_NO.Trim()) + "', "
                    sSQL = sSQL + "           to_date('" & .IND_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    sSQL = sSQL + "             '" + SqlText(.OU_CODE.Trim()) + "', "
                    sSQL = sSQL + "             '" + SqlText(.INC_TYPE) + "', "
                    sSQL = sSQL + "             ?, "
                    ' INC_CANCEL and INC_MARK start as empty literals, which Oracle stores as
                    ' NULL; the readers in this class use NVL(...,'N'), so a new indent reads as
                    ' not cancelled and not marked.
                    sSQL = sSQL + "             '', "
                    sSQL = sSQL + "             '" + SqlText(.US_CODE.Trim()) + "', "
                    sSQL = sSQL + "             '" + SqlText(.ST_CODE.Trim()) + "', "
                    sSQL = sSQL + "             '', "
                    ' The financial year is computed by SettingsDAL from the current date and
                    ' time, not from IND_DATE.
                    sSQL = sSQL + "             '" + New SettingsDAL().GetFinancialYear(DateTime.Now) + "', "
                    sSQL = sSQL + "             '" + SqlText(.INC_MTCODE.Trim()) + "', "
                    sSQL = sSQL & "             '" & .INN_ORDERFORDAY & "', "
                    sSQL = sSQL + "           to_date('" & .IND_SALEFROM.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    sSQL = sSQL + "           to_date('" & .IND_SALETO.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    sSQL = sSQL + "             '" + SqlText(.INC_REREQUEST) + "', "
                    sSQL = sSQL + "             '" + SqlText(.MultiHospitalCode.Trim()) + "') "
                    cmd.CommandText = sSQL

                    ' As in the update branch, the remark is the only value passed as an OleDb
                    ' parameter; it fills the single '?' in the VALUES list.
                    Dim _with2 As New OleDb.OleDbParameter("", OleDbType.VarChar)

                    _with2.Value = .INC_REMARK.Trim()
                    cmd.Parameters.Add(_with2)

                    cmd.ExecuteNonQuery()
                End If

                Dim strArray As String = ""
                ' Each line goes through the same state test. In VB a Nothing string compares
                ' equal to "", so lines whose IT_CODE is Nothing or empty are skipped; Saved False
                ' with Removed False inserts, Saved True with Removed False updates, and Removed
                ' True always runs the delete.
                For Each _INDdtl As IndentpreparationDetailDTO In .LisDetial
                    With _INDdtl
                        If .IT_CODE <> "" Then
                            If .Saved = False And .Removed = False Then 'New

                                strArray = strArray & ("'" & .IT_CODE.Trim & "',")

                                sSQL = " INSERT INTO ""INDENTDETL"" (""INC_SLNO"", "
                                sSQL = sSQL + "                          ""IT_CODE"", "
                                sSQL = sSQL + "                          ""INN_QTY"", "
                                sSQL = sSQL + "                          ""IND_DATE"", "
                                sSQL = sSQL + "                          ""ST_CODE"", "
                                sSQL = sSQL + "                          ""INC_MARK"", "
                                sSQL = sSQL + "                          ""SU_CODE"", "
                                sSQL = sSQL + "                          ""INN_ORDQTY"", "
                                sSQL = sSQL + "                          ""INN_RATE"", "
                                sSQL = sSQL + "                          ""INN_STQOH"", "
                                sSQL = sSQL + "                          ""INN_PHQOH"", "
                                sSQL = sSQL + "                          ""INN_FREE"", "
                                sSQL = sSQL + "                          ""INN_SALEQTY"", "
                                sSQL = sSQL + "                          ""INN_DISPER"", "
                                sSQL = sSQL + "                          ""INN_ORIGINALMRP"", "
                                sSQL = sSQL + "                          ""INC_DOCODE"", "
                                sSQL = sSQL + "                          ""INC_MHCODE"",ITN_SLNO) "
                                ' Every line is written under Dto.INC_SLNO, with date, store, mark
                                ' and hospital taken from the master and the remaining values from
                                ' the line itself; numeric values are written as quoted text and
                                ' converted by Oracle.
                                sSQL = sSQL + "     VALUES ('" + SqlText(Dto.INC_SLNO) + "', "
                                sSQL = sSQL + "             '" + SqlText(.IT_CODE) + "', "
                                sSQL = sSQL & "             '" & .INN_QTY & "', "
                                sSQL = sSQL + "               to_date('" & Dto.IND_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                                sSQL = sSQL + "             '" + SqlText(Dto.ST_CODE) + "', "
                                sSQL = sSQL + "             '" + SqlText(Dto.INC_MARK) + "', "
                                sSQL = sSQL + "             '" + SqlText(.SU_CODE) + "', "
                                sSQL = sSQL & "             '" & .INN_ORDQTY & "', "
                                sSQL = sSQL & "             '" & .INN_RATE & "', "
                                ' INN_STQOH and INN_PHQOH keep the store and outlet stock seen
                                ' when the line was prepared; GetIndentPreparationDetails reads
                                ' them back as store_stk and Loc_stock.
                                sSQL = sSQL & "             '" & .INN_STQOH & "', "
                                sSQL = sSQL & "             '" & .INN_PHQOH & "', "
                                sSQL = sSQL & "             '" & .INN_FREE & "', "
                                sSQL = sSQL & "             '" & .INN_SALEQTY & "', "
                                sSQL = sSQL & "             '" & .DISPER & "', "
                                sSQL = sSQL & "             '" & .INN_ORIGINALMRP & "', "
                                sSQL = sSQL + "             '" + SqlText(.INC_DOCODE) + "', "
                                ' Val turns ITN_SLNO into a number without throwing: "3" gives 3,
                                ' while "" or non-numeric text gives 0.
                                sSQL = sSQL + "             '" & SqlText(Dto.MultiHospitalCode.Trim()) & "'," & Val(.ITN_SLNO) & ") "
                                cmd.CommandText = sSQL

                                Dim result1 As Integer = cmd.ExecuteNonQuery()

                                ' Marks the requisition lines this item came from with the indent
                                ' serial; GetPendingRequesition lists only lines whose Inc_Slno is
                                ' NULL (or 'N'), so marked lines stop appearing there. ReqSlno has
                                ' the A','B form SqlTextList expects, and an empty ReqSlno gives
                                ' IN (''), which matches no row in Oracle.
                                sSQL = " update strmeddetl  set inc_slno='" & SqlText(Dto.INC_SLNO.Trim()) & "' where  SRC_SLNO In ('" + SqlTextList(.ReqSlno) + "')  and It_Code='" + SqlText(.IT_CODE) + "'"
                                cmd.CommandText = sSQL
                                cmd.ExecuteNonQuery()


                            ' A line that was already saved and not removed counts as edited and
                            ' is rewritten in place instead of inserted again.
                            ElseIf .Removed = False Then 'Edited
                                strArray = strArray & ("'" & .IT_CODE.Trim & "',")

                                ' The edit rewrites quantities, supplier, doctor, discount, MRP
                                ' and stock snapshots plus the master-level fields; INN_RATE is
                                ' set only on insert.
                                sSQL = " UPDATE ""INDENTDETL"" "
                                sSQL = sSQL + "   SET ""INC_SLNO"" = '" + SqlText(Dto.INC_SLNO) + "', "
                                sSQL = sSQL + "       ""ST_CODE"" = '" + SqlText(Dto.ST_CODE) + "', "
                                sSQL = sSQL + "       ""SU_CODE"" = '" + SqlText(.SU_CODE) + "', "
                                sSQL = sSQL & "     ""INN_QTY""='" & .INN_QTY & "',"
                                sSQL = sSQL & "       ""INN_ORDQTY"" = '" & .INN_ORDQTY & "', "
                                sSQL = sSQL + "      ""IND_DATE""=to_date('" & Dto.IND_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                                sSQL = sSQL + "       ""INC_MHCODE"" = '" & SqlText(Dto.MultiHospitalCode) & "', "
                                sSQL = sSQL + "       ""INC_DOCODE"" = '" + SqlText(.INC_DOCODE) + "', "
                                sSQL = sSQL & "       ""INN_SALEQTY"" = '" & .INN_SALEQTY & "', "
                                sSQL = sSQL & "       ""INN_FREE"" = '" & .INN_FREE & "', "
                                sSQL = sSQL & "       ""INN_DISPER"" = '" & .DISPER & "', "
                                sSQL = sSQL & "       ""INN_ORIGINALMRP"" = '" & .INN_ORIGINALMRP & "', "
                                sSQL = sSQL & "       ""INN_PHQOH"" = '" & .INN_PHQOH & "', "
                                sSQL = sSQL & "       ""INN_STQOH"" = '" & .INN_STQOH & "' "
                                ' The row is found by serial, item code and ITN_SLNO, with
                                ' ITN_SLNO compared as quoted text here while the insert writes it
                                ' as a number from Val.
                                sSQL = sSQL + " WHERE ""INC_SLNO"" = '" + SqlText(Dto.INC_SLNO) + "' AND ""IT_CODE"" = '" + SqlText(_INDdtl.IT_CODE) + "' and ITN_SLNO='" + SqlText(_INDdtl.ITN_SLNO) + "'  "
                                cmd.CommandText = sSQL

                                Dim result2 As Integer = cmd.ExecuteNonQuery()

                                ' Edited lines repeat the requisition stamping, so requisition
                                ' numbers newly listed on the line are claimed by this indent too.
                                sSQL = " update strmeddetl  set inc_slno='" & SqlText(Dto.INC_SLNO.Trim()) & "' where  SRC_SLNO  In ('" + SqlTextList(.ReqSlno) + "')  and It_Code='" + SqlText(.IT_CODE) + "'"
                                cmd.CommandText = sSQL
                                cmd.ExecuteNonQuery()
                            Else ' Removed
                                sSQL = "   DELETE FROM INDENTDETL"
                                ' The delete uses the same three-column key as the edit, serial,
                                ' item code and ITN_SLNO, and its row count is not checked.
                                sSQL = sSQL + "          WHERE ""INC_SLNO"" = '" + SqlText(Dto.INC_SLNO) + "' AND ""IT_CODE"" = '" + SqlText(_INDdtl.IT_CODE) + "' and ITN_SLNO='" + SqlText(_INDdtl.ITN_SLNO) + "'  "
                                cmd.CommandText = sSQL

                                Dim result3 As Integer = cmd.ExecuteNonQuery()

                            End If
                        End If
                    End With
                Next
            End With

            ' The commit happens only after the master, the audit row and all lines have
            ' succeeded; the trimmed serial is the success value, because every failure returns
            ' Nothing.
            tran.Commit()
            con.Close()

            Return Dto.INC_SLNO.Trim()

        Catch ex As Exception
            ' Rollback undoes the master change, the audit row, every line change and every
            ' requisition stamp together.
            tran.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Lists open requisition lines for store StCode whose destination hospital (Src_Destmhcode, or
    ''' Src_Mhcode when that is NULL) is MhCode: not cancelled, not closed, addressed to the store
    ''' (Src_Reqto 'S'), dated within the last 15 days and not yet claimed by an indent. sFrom "R"
    ''' returns one row per requisition line with its date and numbers, "I" groups lines per item
    ''' and computes an indent Quantity, and any other value returns only the common columns. Every
    ''' row carries outlet stock, store stock, reorder quantity and open purchase-order quantity.
    ''' </summary>
    Public Function GetPendingRequesition(ByVal reqCode As Char, ByVal StCode As String, ByVal MhCode As String, Optional ByVal OuCode As String = "", Optional ByVal Pparam As String = "", Optional ByVal nMaxitem As Integer = 0, Optional ByVal SrcSlno As String = "", Optional ByVal sItCode As String = "", Optional ByVal sType As String = "O", Optional ByVal sFrom As String = "") As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim sSQL As String = ""
        Dim dt As New DataTable

        Try


            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            ' Row_Number partitioned by item numbers the rows of each item 1, 2, 3 in the "R"
            ' form; in the grouped "I" form each item has a single row, so Sl and Itn_Slno are
            ' both 1.
            sSQL += "Select Row_Number() Over (Partition By Itemcode Order By Item ) As Sl,Itemcode,Itn_Strip,Loc_Stock,Store_Stk,Item,Unit,Unc_Alias,Supcode,Supplier,"
            sSQL += "Saved,Removed,Rolqty,Row_Number() Over (Partition By Itemcode Order By Item ) As Itn_Slno,Pstitn_Qoh,Poqty, "
            If sFrom = "R" Then
                ' In the "R" form Reqslno is simply Src_Slno under a second name, placed next to
                ' the requisition date and numbers.
                sSQL += """Date"",Sr_No,Src_Slno,Src_Request,Reqslno"
            ElseIf sFrom = "I" Then
                If sType = "O" Then
                    If Pparam = "Y" Then
                        ' With Pparam "Y" the shortfall is rounded up to a whole strip: a pending
                        ' total of 25, store stock 3 and Itn_Strip 10 give 22, MOD(22,10) = 2, so
                        ' Quantity = 22 + (10 - 2) = 30. Without rounding Quantity is the plain
                        ' difference, 22.
                        sSQL += " Case When Mod((Sum(Srn_Qty) - Itn_Qoh),(Itn_Strip)) > 0 Then (Sum(Srn_Qty) - Itn_Qoh) + ((Itn_Strip)-Mod((Sum(Srn_Qty) - Itn_Qoh),(Itn_Strip))) Else Sum(Srn_Qty) End Quantity "
                    Else
                        sSQL += " (Sum(Srn_Qty) - Itn_Qoh) Quantity "
                    End If
                Else
                    ' For sType other than "O" the open purchase-order quantity Poqty is
                    ' subtracted as well, so quantity already on open orders lowers the suggested
                    ' indent quantity.
                    If Pparam = "Y" Then
                        sSQL += " Case When Mod((Sum(Srn_Qty) -Poqty - Itn_Qoh),(Itn_Strip)) > 0 Then (Sum(Srn_Qty) -Poqty - Itn_Qoh) + ((Itn_Strip)-Mod((Sum(Srn_Qty) -Poqty - Itn_Qoh),(Itn_Strip))) Else Sum(Srn_Qty) End Quantity "
                    Else
                        sSQL += " (Sum(Srn_Qty) - Poqty - Itn_Qoh) Quantity "
                    End If
                End If
            Else
                ' For an sFrom other than "R" or "I" the select list would end with a comma after
                ' Poqty, so the comma is trimmed to keep the SQL valid.
                sSQL = sSQL.TrimEnd().TrimEnd(","c) & " "
            End If
            sSQL += " From ( Select It_Code Itemcode,Itn_Strip,Loc_Stock,Store_Stk,Srn_Qty,Itn_Qoh,"
            sSQL += "  Itc_Desc Item, "
            sSQL += "  Unc_Desc Unit, "
            sSQL += "  Unc_Alias, "
            sSQL += "  Rownum Sl, "
            sSQL += "  '' Supcode, "
            sSQL += "  Srd_Date ""Date"", "
            sSQL += "  '' Supplier, "
            sSQL += "  0 Saved, "
            sSQL += "  0 Removed,Rolqty, "
            sSQL += "  Pstitn_Qoh,Sr_No,Src_Slno,Src_Request,Src_Slno Reqslno,St_Code,"
            ' Poqty is the open purchase-order balance for the item at the requisition's store:
            ' ordered minus supplied plus free minus free supplied, over orders that are not
            ' cancelled, closed or amended and still valid today; it is 0 when no such order
            ' exists.
            sSQL += " Nvl(( Select Sum((Nvl(Pdn_Qty,0) - Nvl(Pdn_Supqty,0))) + "
            sSQL += " Sum(Nvl(Pdn_Free,0) - Nvl(Pdn_Supfrqty,0)) Qty "
            sSQL += " From Porddetl,Pordmast "
            sSQL += " Where Porddetl.It_Code = Detail.It_Code "
            sSQL += " And Pordmast.Poc_Slno = Porddetl.Poc_Slno "
            sSQL += " And Pordmast.St_Code = Detail.St_Code "
            sSQL += " And Nvl(Pordmast.Poc_Cancel,'N') = 'N' "
            sSQL += " And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            sSQL += " And Nvl(Pordmast.Poc_Close,'N') = 'N' "
            sSQL += " And Nvl(Pordmast.Poc_Amend,'N') = 'N' "
            sSQL += " And Trunc(Pordmast.Pod_Validupto) >= Trunc(Sysdate)),0) Poqty "
            sSQL += "From "
            sSQL += "  (Select Strmeddetl.It_Code, "
            ' Srn_Qty is the outstanding part of each requisition line, requested minus supplied
            ' minus cancelled, with NULL supplied or cancelled counted as 0. Itn_Qoh is the
            ' store's QOH from PSTMEDDETL.
            sSQL += "    (Strmeddetl.Srn_Qty - (Nvl(Strmeddetl.Srn_Supqty,0) + Nvl(Strmeddetl.Srn_Canqty,0)))Srn_Qty,(Nvl(Pstmeddetl.Itn_Qoh,0)) Itn_Qoh, "
            ' Loc_Stock here is numeric: for a breakable item the expression reduces to packs plus
            ' loose divided by the break quantity, so 3 packs and 6 loose with break quantity 12
            ' give 3 + 6/12 = 3.5, summed over the hospital's outlet stock rows. The DECODE turns
            ' a NULL or zero break quantity into 1, so the division cannot divide by zero.
            sSQL += "Nvl((Select Sum(Nvl( Case When (M.Itc_Breakable) = 'Y' And (Nvl(M.Itn_Breakqty,0)) > 0 Then "
            sSQL += "Trunc(((Nvl(Phamedstock.Itn_Qty,0) * Decode(Nvl(Itn_Breakqty,1),0,1,Itn_Breakqty)) + Nvl(Phamedstock.Itn_Loose,0))/Decode(Nvl(Itn_Breakqty,1),0,1,Itn_Breakqty)) + "
            sSQL += "((((Nvl(Phamedstock.Itn_Qty,0) * Decode(Nvl(Itn_Breakqty,1),0,1,Itn_Breakqty)) + Nvl(Phamedstock.Itn_Loose,0))/Decode(Nvl(Itn_Breakqty,1),0,1,Itn_Breakqty)) - "
            sSQL += "Trunc(((Nvl(Phamedstock.Itn_Qty,0) * Decode(Nvl(Itn_Breakqty,1),0,1,Itn_Breakqty)) + Nvl(Phamedstock.Itn_Loose,0))/Decode(Nvl(Itn_Breakqty,1),0,1,Itn_Breakqty))) "
            sSQL += "Else ((Phamedstock.Itn_Qty)) End,0)) "
            sSQL += "From Phamedstock, Meddesc M "
            sSQL += "Where Strmeddetl.It_Code=Phamedstock.It_Code "
            sSQL += "And M.It_Code = Phamedstock.It_Code "
            ' With an outlet code, outlet stock is counted only for the requisition's own outlet
            ' (Strmedmast from the enclosing query); without one it covers every outlet of the
            ' hospital.
            If OuCode.Trim().Length > 0 Then
                sSQL += "And Strmedmast.Ou_Code = Phamedstock.Ou_Code "
            End If
            sSQL += "And Phamedstock.Phc_Mhcode='" & SqlText(MhCode.Trim()) & "' "
            sSQL += "),0)Loc_Stock, "
            sSQL += "         Nvl((Pstmeddetl.Itn_Reorderqty),0) Rolqty,   "
            sSQL += "Nvl((Select Nvl(Sum(Pstmedstock.Itn_Qty),0) "
            sSQL += "From Pstmedstock "
            sSQL += "Where Pstmedstock.It_Code =Strmeddetl.It_Code "
            ' Store_Stk is the store's own stock: stock rows are matched to the store of the
            ' PSTMEDDETL row, which is StCode.
            sSQL += "And Pstmeddetl.St_Code = Pstmedstock.St_Code "
            sSQL += "And Pstmedstock.Psc_Mhcode='" & SqlText(MhCode.Trim()) & "' "
            sSQL += "),0)Store_Stk,"
            sSQL += "    (Meddesc.Itc_Desc) Itc_Desc ,(Meddesc.Itn_Strip) Itn_Strip, "
            sSQL += "    (Uom.Unc_Desc) Unc_Desc, "
            sSQL += "    (Uom.Unc_Alias) Unc_Alias ,(Nvl(Pstmeddetl.Itn_Qoh,0)) Pstitn_Qoh,Trunc(Strmedmast.Srd_Date) Srd_Date ,"
            sSQL += "    (Strmedmast.Sr_No) Sr_No,(Strmedmast.Src_Request) Src_Request,(Strmedmast.Src_Slno) Src_Slno,(Strmedmast.St_Code) St_Code "
            sSQL += "  From Strmedmast, "
            sSQL += "    Strmeddetl, "
            sSQL += "    Pstmeddetl, "
            sSQL += "    Meddesc, "
            sSQL += "    Uom "
            ' Items, units, store details and requisition headers are inner-joined, so a
            ' requisition line whose item has no PSTMEDDETL row at StCode is not listed.
            sSQL += "  Where Meddesc.It_Code                                     = Strmeddetl.It_Code "
            sSQL += "  And ( Meddesc.Un_Code                                     = Uom.Un_Code ) "
            sSQL += "  And Strmedmast.Src_Slno                                   = Strmeddetl.Src_Slno "
            sSQL += "  And Nvl (Strmedmast.Src_Cancel, 'N')                      = 'N' "
            sSQL += "  And Strmedmast.Src_Close                                  = 'N' "
            sSQL += "  And Strmedmast.Src_Reqto                                  = 'S' "
            If OuCode.Trim().Length > 0 Then
                sSQL += "  And Strmedmast.Ou_Code                                    = '" & SqlText(OuCode.Trim()) & "' "
            End If
            sSQL += "  And Pstmeddetl.St_Code                                    ='" & SqlText(StCode.Trim()) & "' "
            sSQL += "  And Strmedmast.St_Code                                    ='" & SqlText(StCode.Trim()) & "' "
            sSQL += "  And Pstmeddetl.It_Code                                    = Strmeddetl.It_Code "
            ' Nvl prefers the destination hospital when one is set, so a requisition raised under
            ' another hospital but addressed to MhCode is included.
            sSQL += "  And Nvl(Strmedmast.Src_Destmhcode, Strmedmast.Src_Mhcode) = '" & SqlText(MhCode.Trim()) & "' "
            ' SrcSlno and sItCode are optional IN lists in the A','B form that SqlTextList
            ' expects; an empty string adds no condition.
            If SrcSlno <> "" Then
                sSQL += "  And Strmedmast.Src_Slno In ('" & SqlTextList(SrcSlno) & "') "
            End If
            If sItCode <> "" Then
                sSQL += "  And Strmeddetl.It_Code In ('" & SqlTextList(sItCode) & "') "
            End If
            ' Lines already claimed by an indent carry the Inc_Slno written by
            ' SaveIndentPreparation and are left out; only lines with NULL (or 'N') remain.
            sSQL += "  And Nvl(Strmeddetl.Inc_Slno,'N')                          = 'N' "
            ' Only requisitions from the last 15 days count: Srd_Date must be on or after midnight
            ' 15 days before today.
            sSQL += " And Strmedmast.Srd_Date>=Trunc(Sysdate)-15 "
            sSQL += "  ) Detail Order By Item,""Date"" )  "

            ' In the "I" form only lines whose outstanding quantity is at least the store QOH
            ' (after subtracting Poqty for non-"O" types) are kept before grouping. nMaxitem
            ' limits ROWNUM, which Oracle applies before GROUP BY, so it caps how many requisition
            ' lines are summed, not how many items are returned.
            If sFrom = "I" Then
                If sType = "O" Then
                    sSQL += " Where Srn_Qty >= Itn_Qoh "
                Else
                    sSQL += " Where Srn_Qty - Poqty >= Itn_Qoh "
                End If
                If nMaxitem > 0 Then sSQL = sSQL & " And Rownum <= " & nMaxitem
            End If
            If sFrom = "I" Then
                ' The GROUP BY lists every non-aggregated column of the "I" select list, because
                ' Quantity uses Sum(Srn_Qty) while the other columns are per-item values repeated
                ' on each line.
                sSQL += " Group By Itemcode,Itn_Strip,Loc_Stock,Store_Stk,Item,Unit,Unc_Alias,Supcode,Supplier, "
                sSQL += "Saved,Removed,Rolqty,Pstitn_Qoh,Poqty,Itn_Qoh "
            End If


            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the PSTPARAM settings of a store, defaulting missing values to 0 days for pending
    ''' purchase orders, 0 days for pending indents, 90 days for the purchase and issue window and
    ''' 'N' for the quotation flag. There is no hospital filter, callers in this class read only the
    ''' first row, and an unknown store gives an empty table.
    ''' </summary>
    Public Function GetStoreParameters(ByVal StoreCode As String) As DataTable

        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SqlString = " SELECT NVL (PSN_POPENDDAYS, 0) PSN_POPENDDAYS, "
            SqlString = SqlString & "       NVL (PSN_INDENTPENDDAYS, 0) PSN_INDENTPENDDAYS, "
            SqlString = SqlString & "       NVL (PSN_PURISSDAYS, 90) PSN_PURISSDAYS ,NVL(PSC_QUOTBASEDONOFFERITEM,'N')PSC_QUOTBASEDONOFFERITEM   "
            SqlString = SqlString & "  FROM PSTPARAM "
            SqlString = SqlString + " WHERE ST_CODE = '" & SqlText(StoreCode.Trim()) & "' "


            cmd.CommandText = SqlString

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds a message about how much of the item is still pending on purchase orders and on
    ''' indents at store StCode, using &lt;b&gt; and &lt;br /&gt; markup; it returns an empty string
    ''' when no text was produced and Nothing on error. The store's PSN_POPENDDAYS and
    ''' PSN_INDENTPENDDAYS decide between a window of that many recent days and all-time totals, and
    ''' when the store has no parameter row the indent total is reported only if no purchase-order
    ''' text was produced.
    ''' </summary>
    Public Function CheckItemPendingOrder(ByVal ItemCode As String, ByVal StCode As String) As String
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            Dim tmp As String = ""

            Dim dt2 As DataTable
            ' GetStoreParameters opens its own connection; when it fails it returns Nothing,
            ' reading Rows here then throws, and that lands in this method's Catch.
            dt2 = GetStoreParameters(StCode.Trim())
            If dt2.Rows.Count > 0 Then

                If dt2.Rows(0).Item("PSN_POPENDDAYS") > 0 Then

                    ' Open order quantity is ordered minus supplied, and free quantity is free
                    ' minus free supplied, over order lines dated within the last PSN_POPENDDAYS
                    ' days whose line and order are not cancelled, amended or closed.
                    SqlString = " SELECT SUM ( (NVL (PDN_QTY, 0) - NVL (PDN_SUPQTY, 0))) qty , "
                    SqlString = SqlString & "       SUM (NVL (PDN_FREE, 0) - NVL (PDN_SUPFRQTY, 0)) freeqty "
                    SqlString = SqlString & "  FROM porddetl,pordmast "
                    SqlString = SqlString + " WHERE  pordmast.POC_SLNO=porddetl.POC_SLNO AND   IT_CODE = '" & SqlText(ItemCode.Trim()) & "' "
                    SqlString = SqlString + "       AND porddetl.st_code = '" & SqlText(StCode.Trim()) & "' "
                    SqlString = SqlString & "       AND porddetl.POD_DATE >= (select sysdate-" & Val(dt2.Rows(0).Item("PSN_POPENDDAYS")) & " from dual) "
                    SqlString = SqlString & "       AND NVL (porddetl.POC_CANCEL, 'N') = 'N' "
                    SqlString = SqlString & "      AND NVL (pordmast.POC_AMEND, 'N') = 'N'  "
                    SqlString = SqlString & "      AND NVL (pordmast.POC_CLOSE, 'N') = 'N'  "

                    cmd.CommandText = SqlString

                    Using dr As OleDbDataReader = cmd.ExecuteReader()
                        dt.Load(dr)
                    End Using
                    If dt.Rows.Count > 0 Then
                        ' qty and freeqty are sums over the same rows, so both are NULL when no
                        ' order line matches and both are numbers otherwise; qty 10 with freeqty 2
                        ' is reported as 12. No text is added when the total is not positive.
                        If Not IsDBNull(dt.Rows(0).Item("qty")) Or Not IsDBNull(dt.Rows(0).Item("freeqty")) Then
                            If dt.Rows(0).Item("qty") + dt.Rows(0).Item("freeqty") > 0 Then
                                tmp = "Pending order for (last <b>" & Val(dt2.Rows(0).Item("PSN_POPENDDAYS")) & " days</b> ) <b>" & (IIf(Not IsDBNull(dt.Rows(0).Item("qty")), dt.Rows(0).Item("qty"), 0) + IIf(Not IsDBNull(dt.Rows(0).Item("freeqty")), dt.Rows(0).Item("freeqty"), 0)) & "</b> qty exists"
                            End If
                        End If

                    End If
                Else


                    ' Without a day window every non-cancelled order line for item and store
                    ' counts, and the message is the plain total, for example "12 qty exists from
                    ' total pending orders".
                    SqlString = " SELECT SUM ( (NVL (PDN_QTY, 0) - NVL (PDN_SUPQTY, 0))) qty , "
                    SqlString = SqlString & "       SUM (NVL (PDN_FREE, 0) - NVL (PDN_SUPFRQTY, 0)) freeqty "
                    SqlString = SqlString & "  FROM porddetl "
                    SqlString = SqlString + " WHERE     IT_CODE = '" & SqlText(ItemCode.Trim()) & "' "
                    SqlString = SqlString + "       AND st_code = '" & SqlText(StCode.Trim()) & "' "
                    SqlString = SqlString & "       AND NVL (POC_CANCEL, 'N') = 'N' "

                    cmd.CommandText = SqlString
                    Using dr As OleDbDataReader = cmd.ExecuteReader()
                        dt.Load(dr)
                    End Using
                    If dt.Rows.Count > 0 Then
                        If Not IsDBNull(dt.Rows(0).Item("qty")) Or Not IsDBNull(dt.Rows(0).Item("freeqty")) Then
                            If dt.Rows(0).Item("qty") + dt.Rows(0).Item("freeqty") > 0 Then
                                tmp = "" & ((IIf(Not IsDBNull(dt.Rows(0).Item("qty")), dt.Rows(0).Item("qty"), 0) + IIf(Not IsDBNull(dt.Rows(0).Item("freeqty")), dt.Rows(0).Item("freeqty"), 0)) & " qty exists from total pending orders")
                            End If
                        End If

                    End If

                End If

                ' Pending indent quantity sums INN_QTY of lines that have no purchase-order number
                ' yet, in indents that are not cancelled; with PSN_INDENTPENDDAYS above 0 only
                ' indents dated within that many days count.
                If dt2.Rows(0).Item("PSN_INDENTPENDDAYS") > 0 Then
                    SqlString = " SELECT NVL (SUM (NVL (inN_QTY, 0)), 0) qty "
                    SqlString = SqlString & "  FROM INDENTMAST, INDENTDETL "
                    SqlString = SqlString & " WHERE     (INDENTMAST.INC_SLNO = INDENTDETL.INC_SLNO) "
                    SqlString = SqlString + "       AND INDENTDETL.IT_CODE = '" & SqlText(ItemCode.Trim()) & "' "
                    SqlString = SqlString + "       AND (INDENTDETL.st_code = '" & SqlText(StCode.Trim()) & "') "
                    SqlString = SqlString & "       AND (INDENTDETL.po_NO IS NULL) "
                    SqlString = SqlString & "       AND (INDENTMAST.IND_DATE >= (SELECT SYSDATE - " & dt2.Rows(0).Item("PSN_INDENTPENDDAYS") & " FROM DUAL)) "
                    SqlString = SqlString & "       AND NVL (indentmast.inc_cancel, 'N') = 'N' "

                    cmd.CommandText = SqlString
                    ' Clear removes the rows of the previous query while keeping its columns, so
                    ' Rows(0) below is the single row of this query.
                    dt.Clear()
                    Using dr As OleDbDataReader = cmd.ExecuteReader()
                        dt.Load(dr)
                    End Using
                    ' NVL(SUM(...),0) without GROUP BY always yields exactly one non-NULL row, so
                    ' this text is added even when the pending total is 0; a non-empty tmp first
                    ' gets <br /> so each part starts on its own line.
                    If dt.Rows.Count > 0 Then
                        If Not IsDBNull(dt.Rows(0).Item("qty")) Then
                            If tmp <> "" Then tmp = tmp & "<br />"
                            tmp = tmp & ("Pending indent for (last <b>" & Val(dt2.Rows(0).Item("PSN_INDENTPENDDAYS"))) & " days</b> ) <b>" & (IIf(Not IsDBNull(dt.Rows(0).Item("qty")), dt.Rows(0).Item("qty"), 0)) & "</b> qty exists"
                        End If
                    End If
                Else


                    ' Without an indent day window the total covers every non-cancelled indent
                    ' line of the item and store that has no purchase-order number.
                    SqlString = " SELECT NVL (SUM (NVL (inN_QTY, 0)), 0) qty "
                    SqlString = SqlString & "  FROM INDENTMAST, INDENTDETL "
                    SqlString = SqlString & " WHERE     (INDENTMAST.INC_SLNO = INDENTDETL.INC_SLNO) "
                    SqlString = SqlString + "       AND INDENTDETL.IT_CODE = '" & SqlText(ItemCode.Trim()) & "' "
                    SqlString = SqlString + "       AND (INDENTDETL.st_code = '" & SqlText(StCode.Trim()) & "') "
                    SqlString = SqlString & "       AND (INDENTDETL.po_NO IS NULL) "
                    SqlString = SqlString & "       AND NVL (indentmast.inc_cancel, 'N') = 'N' "

                    cmd.CommandText = SqlString
                    dt.Clear()
                    Using dr As OleDbDataReader = cmd.ExecuteReader()
                        dt.Load(dr)
                    End Using
                    If dt.Rows.Count > 0 Then
                        If Not IsDBNull(dt.Rows(0).Item("qty")) Then
                            If tmp <> "" Then tmp = tmp & "<br />"
                            tmp = tmp & ((IIf(Not IsDBNull(dt.Rows(0).Item("qty")), dt.Rows(0).Item("qty"), 0)) & " qty exists from total pending indent")
                        End If
                    End If


                End If
            Else


                ' When the store has no parameter row, all non-cancelled order lines are totalled
                ' exactly as in the all-time branch above.
                SqlString = " SELECT SUM ( (NVL (PDN_QTY, 0) - NVL (PDN_SUPQTY, 0))) qty , "
                SqlString = SqlString & "       SUM (NVL (PDN_FREE, 0) - NVL (PDN_SUPFRQTY, 0)) freeqty "
                SqlString = SqlString & "  FROM porddetl "
                SqlString = SqlString + " WHERE     IT_CODE = '" & SqlText(ItemCode.Trim()) & "' "
                SqlString = SqlString + "       AND st_code = '" & SqlText(StCode.Trim()) & "' "
                SqlString = SqlString & "       AND NVL (POC_CANCEL, 'N') = 'N' "

                cmd.CommandText = SqlString
                Using dr As OleDbDataReader = cmd.ExecuteReader()
                    dt.Load(dr)
                End Using
                If dt.Rows.Count > 0 Then
                    If Not IsDBNull(dt.Rows(0).Item("qty")) Or Not IsDBNull(dt.Rows(0).Item("freeqty")) Then
                        If dt.Rows(0).Item("qty") + dt.Rows(0).Item("freeqty") > 0 Then
                            tmp = "" & ((IIf(Not IsDBNull(dt.Rows(0).Item("qty")), dt.Rows(0).Item("qty"), 0) + IIf(Not IsDBNull(dt.Rows(0).Item("freeqty")), dt.Rows(0).Item("freeqty"), 0)) & " qty exists from total pending orders")
                        End If
                    End If

                End If
                ' The indent total is looked up only when the purchase-order part produced no
                ' text, so in this branch the message reports either orders or indents, not both.
                If tmp.Trim.Length <= 0 Then 'No item order
                    SqlString = " SELECT NVL (SUM (NVL (inN_QTY, 0)), 0) qty "
                    SqlString = SqlString & "  FROM INDENTMAST, INDENTDETL "
                    SqlString = SqlString & " WHERE     (INDENTMAST.INC_SLNO = INDENTDETL.INC_SLNO) "
                    SqlString = SqlString + "       AND INDENTDETL.IT_CODE = '" & SqlText(ItemCode.Trim()) & "' "
                    SqlString = SqlString + "       AND (INDENTDETL.st_code = '" & SqlText(StCode.Trim()) & "') "
                    SqlString = SqlString & "       AND (INDENTDETL.po_NO IS NULL) "
                    SqlString = SqlString & "       AND NVL (indentmast.inc_cancel, 'N') = 'N' "

                    cmd.CommandText = SqlString
                    dt.Clear()
                    Using dr As OleDbDataReader = cmd.ExecuteReader()
                        dt.Load(dr)
                    End Using
                    If dt.Rows.Count > 0 Then
                        If Not IsDBNull(dt.Rows(0).Item("qty")) Then
                            tmp = "" & (IIf(Not IsDBNull(dt.Rows(0).Item("qty")), dt.Rows(0).Item("qty"), 0)) & " qty exists from total pending indent"
                        End If
                    End If
                End If

            End If
            Return tmp

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Suggests indent lines for items that are short in outlet OuCode, limited to active items
    ''' stocked by store StoreCode (MEDSTORE) that also have a PSTMEDDETL row there. The inner query
    ''' picks items whose outlet QOH is below a positive minimum level and attaches the level chosen
    ''' by ReorderLevel as Rolqty, plus open order quantity, stock figures and empty placeholder
    ''' columns; the outer query keeps items still below Rolqty and computes Quantity as the
    ''' shortfall. The column names match those of GetPendingRequesition and GetStockInStoreitems
    ''' (Item, Itemcode, Quantity, Supcode, Saved, Removed and others).
    ''' </summary>
    Public Function GetStockInOutletitems(ByVal OuCode As String, ByVal StoreCode As String, ByVal ReorderLevel As String, Optional ByVal pparam As String = "", Optional ByVal sType As String = "O") As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim sSQL As String = ""
        Dim dt As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            sSQL += "Select Item,Itemcode,Mf_Code,Itn_Lprate,Itc_Alias,Mg_Code,Mc_Code,Ge_Code,Un_Code,Tx_Code,Itn_Strip,Itn_Pack,Itc_Saltax,Itc_Status, Reqslno,Itn_Reminlvl,Itn_Remedlvl,Itn_Remaxlvl,Itn_Reorderqty,Itn_Qoh,Itn_Qoh1,Pstitn_Qoh,Unit,Unc_Alias,Sl,Supcode,""Date"", Supplier,Saved,Removed,Itn_Slno,Loc_Stock,Store_Stk,Rolqty,Nvl(Poqty,0) Poqty, "
            If sType = "O" Then
                If pparam = "Y" Then
                    ' With pparam "Y" the shortfall is rounded up to a whole strip: Rolqty 50,
                    ' Itn_Qoh 12 and Itn_Strip 10 give 38, MOD(38,10) = 8, so Quantity is 38 + 2 =
                    ' 40. Itn_Qoh here is the outlet's QOH from PHAMEDDETL; the store's QOH
                    ' appears as Itn_Qoh1 and Pstitn_Qoh.
                    sSQL += "Case When Mod((Rolqty-Itn_Qoh ),(Itn_Strip)) > 0 Then (Rolqty-Itn_Qoh) + ((Itn_Strip)-Mod((Rolqty-Itn_Qoh),(Itn_Strip))) Else (Rolqty-Itn_Qoh) End Quantity "
                Else
                    sSQL += "(Rolqty - Itn_Qoh ) Quantity "
                End If
            Else
                If pparam = "Y" Then
                    ' For sType other than "O" open purchase-order quantity (NULL counted as 0) is
                    ' also subtracted before rounding: with Poqty 20 the example above needs 18,
                    ' which rounds up to 20.
                    sSQL += "Case When Mod((Rolqty-Itn_Qoh - Nvl(Poqty,0)),(Itn_Strip)) > 0 Then (Rolqty-Itn_Qoh - Nvl(Poqty,0)) + ((Itn_Strip)-Mod((Rolqty-Itn_Qoh - Nvl(Poqty,0)),(Itn_Strip))) Else (Rolqty-Itn_Qoh - Nvl(Poqty,0)) End Quantity "
                Else
                    sSQL += "(Rolqty - Itn_Qoh - Nvl(Poqty,0)) Quantity "
                End If
            End If
            sSQL += "From ( "
            sSQL += "Select Meddesc.Itc_Desc Item,Meddesc.It_Code Itemcode,Meddesc.Mf_Code,Meddesc.Itn_Lprate,Meddesc.Itc_Alias,Meddesc.Mg_Code,Meddesc.Mc_Code,Meddesc.Ge_Code,Meddesc.Un_Code,Meddesc.Tx_Code,Meddesc.Itn_Strip,Meddesc.Itn_Pack,Meddesc.Itc_Saltax,Meddesc.Itc_Status,'' Reqslno,"
            ' ReorderLevel "E" uses the outlet's Itn_Remedlvl, "X" uses Itn_Remaxlvl, and any
            ' other value uses Itn_Reminlvl; a NULL level becomes 0.
            If ReorderLevel = "E" Then
                sSQL += "Nvl(Phameddetl.Itn_Remedlvl,0) Rolqty,"
            ElseIf ReorderLevel = "X" Then
                sSQL += "Nvl(Phameddetl.Itn_Remaxlvl,0) Rolqty,"
            Else
                sSQL += "Nvl(Phameddetl.Itn_Reminlvl,0) Rolqty,"
            End If
            ' Poqty is matched to the store of the PSTMEDDETL row, i.e. StoreCode, with the same
            ' open-order rules as GetPendingRequesition.
            sSQL += "Nvl(( Select "
            sSQL += "Sum((Nvl(Pdn_Qty,0) - Nvl(Pdn_Supqty,0))) + "
            sSQL += "Sum(Nvl(Pdn_Free,0) - Nvl(Pdn_Supfrqty,0)) Qty "
            sSQL += "From Porddetl,Pordmast "
            sSQL += "Where It_Code = Meddesc.It_Code "
            sSQL += "And Pordmast.Poc_Slno = Porddetl.Poc_Slno "
            sSQL += "And Pordmast.St_Code = Pstmeddetl.St_Code "
            sSQL += "And Nvl(Pordmast.Poc_Cancel,'N') = 'N' "
            sSQL += "And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            sSQL += "And Nvl(Pordmast.Poc_Close,'N') = 'N' "
            sSQL += "And Nvl(Pordmast.Poc_Amend,'N') = 'N' "
            sSQL += "And Trunc(Pordmast.Pod_Validupto) >= Trunc(Sysdate)),0) Poqty,"
            sSQL += "Phameddetl.Itn_Reminlvl,Phameddetl.Itn_Remedlvl,Phameddetl.Itn_Remaxlvl,Phameddetl.Itn_Reorderqty,"
            sSQL += "Phameddetl.Itn_Qoh,Pstmeddetl.Itn_Qoh Itn_Qoh1,Nvl(Pstmeddetl.Itn_Qoh,0) Pstitn_Qoh,( "
            sSQL += "Select Uom.Unc_Desc "
            sSQL += "From Uom "
            sSQL += "Where Uom.Un_Code= Meddesc.Un_Code ) Unit,( "
            sSQL += "Select Uom.Unc_Alias "
            sSQL += "From Uom "
            ' Placeholder columns (Supcode, Date, Supplier, Saved 0, Removed 0, Itn_Slno) give
            ' each row the empty fields of a line that has not been saved; Rownum Sl is assigned
            ' before the final ORDER BY, so Sl follows fetch order rather than Item order.
            sSQL += "Where Uom.Un_Code= Meddesc.Un_Code ) Unc_Alias,Rownum Sl,'' Supcode,'' ""Date"",'' Supplier,0 Saved,0 Removed,'' Itn_Slno,Nvl(( "
            ' Loc_Stock is hospital-wide outlet stock as packs.loose text, built as in
            ' GetMedicine, and is not limited to OuCode; Store_Stk likewise covers every store of
            ' the session hospital.
            sSQL += "Select Nvl( Case When Max(M.Itc_Breakable) ='Y' "
            sSQL += "And "
            sSQL += "Sum(Nvl(M.Itn_Breakqty,0)) > 0 Then Trunc((( "
            sSQL += "Sum(Phamedstock.Itn_Qty) * "
            sSQL += "Max(Nvl(M.Itn_Breakqty,0))) + "
            sSQL += "Sum(Nvl((Phamedstock.Itn_Loose),0)))/ "
            sSQL += "Max(Nvl(M.Itn_Breakqty,0))) || '.' || Mod(( "
            sSQL += "Sum(Phamedstock.Itn_Qty) * "
            sSQL += "Max(Nvl(M.Itn_Breakqty,0))) + "
            sSQL += "Sum(Nvl((Phamedstock.Itn_Loose),0)), "
            sSQL += "Max(Nvl(M.Itn_Breakqty,0))) Else To_Char( "
            sSQL += "Sum(Phamedstock.Itn_Qty)) End,0) "
            sSQL += "From Phamedstock,Meddesc M "
            sSQL += "Where Phameddetl.It_Code =Phamedstock.It_Code "
            sSQL += "And M.It_Code =Phamedstock.It_Code "
            sSQL += "And Phamedstock.Phc_Mhcode ='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'),0)Loc_Stock,Nvl(( "
            sSQL += "Select Nvl( "
            sSQL += "Sum(Pstmedstock.Itn_Qty),0) "
            sSQL += "From Pstmedstock "
            sSQL += "Where Pstmedstock.It_Code =Pstmeddetl.It_Code "
            sSQL += "And Pstmedstock.Psc_Mhcode='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'),0)Store_Stk "
            sSQL += "From Meddesc,Phameddetl,Pstmeddetl "
            sSQL += "Where ( Phameddetl.It_Code = Meddesc.It_Code ) "
            sSQL += "And ( Pstmeddetl.It_Code = Meddesc.It_Code ) "
            ' Candidates must be below the outlet's minimum level even when ReorderLevel selects
            ' the medium or maximum level, so with "X" an item above its minimum but below its
            ' maximum is not listed.
            sSQL += "And ( Phameddetl.Itn_Qoh < Phameddetl.Itn_Reminlvl ) "
            sSQL += "And Nvl(Phameddetl.Itn_Reminlvl,0)>0 "
            sSQL += "And ( Phameddetl.Ou_Code = '" & SqlText(OuCode.Trim()) & "' ) "
            sSQL += "And Meddesc.Itc_Status = 'Y' "
            sSQL += "And Pstmeddetl.St_Code = '" & SqlText(StoreCode.Trim()) & "' "
            sSQL += "And Meddesc.It_Code In ( "
            sSQL += "Select Medstore.It_Code "
            sSQL += "From Medstore "
            sSQL += "Where Medstore.St_Code = '" & SqlText(StoreCode.Trim()) & "') ) "
            ' The outer filter requires the outlet QOH, plus open orders for non-"O" types, to be
            ' below the chosen Rolqty, which makes Quantity positive before rounding.
            If sType = "O" Then
                sSQL += "Where ((Itn_Qoh ) < Nvl (Rolqty,0)) "
            Else
                sSQL += "Where ((Itn_Qoh + Nvl(Poqty,0)) < Nvl (Rolqty,0)) "
            End If
            sSQL += "Order By Item,Sl "

            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Gives the same kind of suggestion as GetStockInOutletitems, but measured against the store's
    ''' own levels and QOH in PSTMEDDETL for StoreCode, with optional ABC class and category
    ''' filters. Unlike the outlet version, the inner query only requires a positive minimum level,
    ''' so the outer comparison with the level chosen by ReorderLevel alone decides which items are
    ''' short.
    ''' </summary>
    Public Function GetStockInStoreitems(ByVal StoreCode As String, ByVal ReorderLevel As String, Optional ByVal pparam As String = "", Optional ByVal AbcClass As String = "", Optional ByVal MedCategory As String = "", Optional ByVal sType As String = "O") As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim sSQL As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            sSQL += "Select Item,Itemcode,Itc_Alias,Mf_Code,Mg_Code,Mc_Code,Ge_Code,Un_Code,Itn_Pack,Itn_Strip, Tx_Code,Itn_Reorderqty,Itn_Qoh,Pstitn_Qoh,Itc_Class,Reqslno,Rolqty,Nvl(Poqty,0) Poqty,Itn_Reminlvl,Itn_Remedlvl,Itn_Remaxlvl,Itn_Lprate,Unit,Unc_Alias,Sl,Supcode,""Date"",Supplier,Saved, Removed,Itn_Slno,Loc_Stock,Store_Stk, "
            If sType = "O" Then
                If pparam = "Y" Then
                    ' Rounding example: Rolqty 30, store QOH 7 and Itn_Strip 5 give 23, MOD(23,5)
                    ' = 3, so Quantity is 23 + 2 = 25.
                    sSQL += "Case When Mod((Rolqty-Itn_Qoh),(Itn_Strip)) > 0 Then (Rolqty-Itn_Qoh ) + ((Itn_Strip)-Mod((Rolqty-Itn_Qoh ),(Itn_Strip))) Else (Rolqty-Itn_Qoh) End Quantity "
                Else
                    sSQL += "(Rolqty - Itn_Qoh) Quantity "
                End If
            Else
                If pparam = "Y" Then
                    sSQL += "Case When Mod((Rolqty-Itn_Qoh - Nvl(Poqty,0)),(Itn_Strip)) > 0 Then (Rolqty-Itn_Qoh - Nvl(Poqty,0)) + ((Itn_Strip)-Mod((Rolqty-Itn_Qoh - Nvl(Poqty,0)),(Itn_Strip))) Else (Rolqty-Itn_Qoh - Nvl(Poqty,0)) End Quantity "
                Else
                    sSQL += "(Rolqty - Itn_Qoh - Nvl(Poqty,0)) Quantity "
                End If
            End If
            sSQL += "From ( "
            sSQL += "Select Meddesc.Itc_Desc Item,Meddesc.It_Code Itemcode,Meddesc.Itc_Alias,Meddesc.Mf_Code, Meddesc.Mg_Code,Meddesc.Mc_Code,Meddesc.Ge_Code,Meddesc.Un_Code,Meddesc.Itn_Pack, Meddesc.Tx_Code,Meddesc.Itn_Strip,Pstmeddetl.Itn_Reorderqty,Pstmeddetl.Itn_Qoh, Nvl(Pstmeddetl.Itn_Qoh,0) Pstitn_Qoh ,Pstmeddetl.Itc_Class,'' Reqslno, "
            ' ReorderLevel picks the store's medium ("E"), maximum ("X") or, for any other value,
            ' minimum level as Rolqty, with NULL read as 0.
            If ReorderLevel = "E" Then
                sSQL += "Nvl(Pstmeddetl.Itn_Remedlvl,0) Rolqty,"
            ElseIf ReorderLevel = "X" Then
                sSQL += "Nvl(Pstmeddetl.Itn_Remaxlvl,0) Rolqty,"
            Else
                sSQL += "Nvl(Pstmeddetl.Itn_Reminlvl,0) Rolqty,"
            End If
            ' Poqty has no NVL inside the inner view, so items without open orders carry NULL
            ' there; the outer select and filters wrap it in Nvl(Poqty,0).
            sSQL += "( Select "
            sSQL += "Sum((Nvl(Pdn_Qty,0) - Nvl(Pdn_Supqty,0))) + "
            sSQL += "Sum(Nvl(Pdn_Free,0) - Nvl(Pdn_Supfrqty,0)) Qty "
            sSQL += "From Porddetl,Pordmast "
            sSQL += "Where It_Code = Meddesc.It_Code "
            sSQL += "And Pordmast.Poc_Slno = Porddetl.Poc_Slno "
            sSQL += "And Pordmast.St_Code = Pstmeddetl.St_Code "
            sSQL += "And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            sSQL += "And Nvl(Pordmast.Poc_Cancel,'N') = 'N' "
            sSQL += "And Nvl(Pordmast.Poc_Close,'N') = 'N' "
            sSQL += "And Nvl(Pordmast.Poc_Amend,'N') = 'N' "
            sSQL += "And Trunc(Pordmast.Pod_Validupto) >= Trunc(Sysdate)) Poqty, Pstmeddetl.Itn_Reminlvl,Pstmeddetl.Itn_Remedlvl,Pstmeddetl.Itn_Remaxlvl,Meddesc.Itn_Lprate, ( "
            sSQL += "Select Uom.Unc_Desc "
            sSQL += "From Uom "
            sSQL += "Where Uom.Un_Code = Meddesc.Un_Code) Unit, ( "
            sSQL += "Select Uom.Unc_Alias "
            sSQL += "From Uom "
            sSQL += "Where Uom.Un_Code = Meddesc.Un_Code) Unc_Alias, Rownum Sl,'' Supcode,'' ""Date"",'' Supplier ,0 Saved,0 Removed,'' Itn_Slno, Nvl(( "
            sSQL += "Select Nvl(Case When Max(M.Itc_Breakable) = 'Y' "
            sSQL += "And "
            sSQL += "Sum(Nvl(M.Itn_Breakqty,0)) > 0 Then Trunc((( "
            sSQL += "Sum(Phamedstock.Itn_Qty) * "
            sSQL += "Max(Nvl(M.Itn_Breakqty,0))) + "
            sSQL += "Sum(Nvl((Phamedstock.Itn_Loose),0)))/ "
            sSQL += "Max(Nvl(M.Itn_Breakqty,0))) || '.' || Mod(( "
            sSQL += "Sum(Phamedstock.Itn_Qty) * "
            sSQL += "Max(Nvl(M.Itn_Breakqty,0))) + "
            sSQL += "Sum(Nvl((Phamedstock.Itn_Loose),0)), "
            sSQL += "Max(Nvl(M.Itn_Breakqty,0))) Else To_Char( "
            sSQL += "Sum(Phamedstock.Itn_Qty)) End,0) "
            sSQL += "From Phamedstock,Meddesc M "
            sSQL += "Where Pstmeddetl.It_Code = Phamedstock.It_Code "
            sSQL += "And M.It_Code =Phamedstock.It_Code "
            ' Loc_Stock is outlet stock of the whole session hospital as packs.loose text, and
            ' Store_Stk sums every store of that hospital, not only StoreCode.
            sSQL += "And Phamedstock.Phc_Mhcode = '" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'),0) Loc_Stock,"
            sSQL += "Nvl((Select Nvl( "
            sSQL += "Sum(Pstmedstock.Itn_Qty),0) "
            sSQL += "From Pstmedstock "
            sSQL += "Where Pstmedstock.It_Code = Pstmeddetl.It_Code "
            sSQL += "And Pstmedstock.Psc_Mhcode = '" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'),0) Store_Stk "
            sSQL += "From Meddesc,Pstmeddetl "
            sSQL += "Where Pstmeddetl.It_Code = Meddesc.It_Code "
            sSQL += "And Nvl(Pstmeddetl.Itn_Reminlvl,0) > 0 "
            sSQL += "And Meddesc.Itc_Status = 'Y' "
            sSQL += "And Pstmeddetl.St_Code = '" & SqlText(StoreCode.Trim()) & "' "
            ' AbcClass is trimmed before the test but MedCategory is not, so a MedCategory of only
            ' spaces still adds an IN condition. MedCategory uses the A','B list form that
            ' SqlTextList expects.
            If AbcClass.Trim.Length > 0 Then
                sSQL += "And Pstmeddetl.Itc_Class = '" & SqlText(AbcClass.Trim()) & "' "
            End If
            If MedCategory.Length > 0 Then
                sSQL += "And Meddesc.Mc_Code In ('" & SqlTextList(MedCategory.Trim()) & "') "
            End If
            sSQL += "And Meddesc.It_Code In ( "
            sSQL += "Select Medstore.It_Code "
            sSQL += "From Medstore "
            sSQL += "Where Medstore.St_Code = '" & SqlText(StoreCode.Trim()) & "')) "
            If sType = "O" Then
                sSQL += "Where ((Itn_Qoh) < Nvl (Rolqty,0)) "
            Else
                sSQL += "Where ((Itn_Qoh + Nvl(Poqty,0)) < Nvl (Rolqty,0)) "
            End If
            sSQL += "Order By Item,Sl Asc "

            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists every outlet and every store holding a positive QOH of the item, one row per location,
    ''' with a literal first column of 'OUTLET' or 'STORE' telling the two kinds apart. Column names
    ''' come from the first SELECT of the UNION ALL, so store descriptions from PSTPARAM arrive
    ''' under OUC_DESC; no hospital filter is applied.
    ''' </summary>
    Public Function GetStockInLocation(ByVal ItmCode As String) As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim sSQL As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            sSQL = " SELECT 'OUTLET',MEDDESC.ITC_DESC, "
            sSQL = sSQL + "         OUTLET.OUC_DESC, "
            sSQL = sSQL + "         PHAMEDDETL.ITN_QOH  "
            sSQL = sSQL + "  FROM OUTLET, "
            sSQL = sSQL + "       PHAMEDDETL, "
            sSQL = sSQL + "       MEDDESC "
            sSQL = sSQL + "  WHERE OUTLET.OU_CODE = PHAMEDDETL.OU_CODE AND "
            sSQL = sSQL + "        MEDDESC.IT_CODE = PHAMEDDETL.IT_CODE AND "
            sSQL = sSQL + "        MEDDESC.IT_CODE = '" & SqlText(ItmCode.Trim()) & "' AND "
            sSQL = sSQL + "        PHAMEDDETL.ITN_QOH > 0 "
            sSQL = sSQL + "  UNION ALL "
            sSQL = sSQL + "  SELECT 'STORE',MEDDESC.ITC_DESC, "
            sSQL = sSQL + "         PSTPARAM.PSC_DESC, "
            sSQL = sSQL + "         PSTMEDDETL.ITN_QOH  "
            sSQL = sSQL + "  FROM PSTPARAM, "
            sSQL = sSQL + "       PSTMEDDETL, "
            sSQL = sSQL + "       MEDDESC "
            sSQL = sSQL + "  WHERE PSTPARAM.ST_CODE = PSTMEDDETL.ST_CODE AND "
            sSQL = sSQL + "        MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE AND "
            sSQL = sSQL + "        MEDDESC.IT_CODE = '" & SqlText(ItmCode.Trim()) & "' AND "
            sSQL = sSQL + "      PSTMEDDETL.ITN_QOH > 0 "

            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to three purchase lines of the item, newest purchase day first, drawn from
    ''' current purchases (PURMAST and PURDETL) and from PURDETL_MIGRATION, leaving out offer items.
    ''' Each row carries rate, MRP, stock value, supplier, document and bill numbers, quantities and
    ''' readable purchase and free types.
    ''' </summary>
    Public Function GetlastThreePurchaseDetails(ByVal ItmCode As String) As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim strrt As String = ""
        Dim dt As New DataTable


        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            SqlString = " select * from (SELECT PUC_SLNO "
            SqlString = SqlString + "  FROM purdetl "
            ' The ordered query is an inline view so that ROWNUM <= 3 applies after the ordering
            ' by purchase date.
            SqlString = SqlString + " WHERE it_code = '" & SqlText(ItmCode.Trim()) & "' and pdc_cancel='N' And Puc_Mhcode = '" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "' order by pud_date desc) where rownum<=3 "
            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            If dt.Rows.Count > 0 Then

                For Each row01 As System.Data.DataRow In dt.Rows
                    If strrt <> "" Then strrt = strrt + ","
                    strrt = strrt & row01.Item("PUC_SLNO")
                Next
            End If
            dt.Clear()
            ' Clear drops the rows and Reset drops the columns as well, so the next Load builds
            ' the schema of the second query from scratch.
            dt.Reset()

            SqlString = "SELECT * FROM ("
            ' ROW_NUMBER over day descending ranks the union rows and rownumber <= 3 keeps the
            ' first three; rows sharing the same day are ranked in no fixed order.
            SqlString = SqlString & "  SELECT ROW_NUMBER() OVER (ORDER BY day desc) rownumber, slno,"
            SqlString = SqlString & "  RATES,MRP,ORGMRP,STKVALUE,"
            SqlString = SqlString & "  PARTY,Day,DOC,BILL,QTY,FREE,PURCHTYPE,freeType,ITC_BATCHNO,SUPLIER"
            SqlString = SqlString & "  FROM ("
            SqlString = SqlString & "  SELECT"
            SqlString = SqlString & "  a.puc_slno slno,"
            SqlString = SqlString & "  b.pdn_rate rates,"
            SqlString = SqlString & "  nvl(b.itn_mrp,0) mrp,"
            SqlString = SqlString & "  nvl(b.itn_originalmrp,0) orgmrp,"
            SqlString = SqlString & "  b.pdn_stval stkvalue,"
            SqlString = SqlString & "  a.su_code party,"
            SqlString = SqlString & "  trunc(a.pud_date) day,"
            SqlString = SqlString & "  a.pu_no doc,"
            SqlString = SqlString & "  a.puc_billno bill,"
            SqlString = SqlString & "  b.pdn_qty qty,"
            SqlString = SqlString & "  nvl(b.pdn_free,0) free,"
            ' purchtype and freetype translate codes only when the line has no free quantity: with
            ' free 0, 'N', 'P' and 'B' become 'No', 'Pack' and 'Box'; with free 2 the outer DECODE
            ' has no default and yields NULL.
            SqlString = SqlString & "  DECODE(nvl(b.pdn_free,0),0,DECODE(nvl(b.itc_purtype,''),'N','No','P','Pack','B','Box') ) purchtype,"
            SqlString = SqlString & "   DECODE(nvl(b.pdn_free,0),0,DECODE(nvl(b.itc_fretype,''),'N','No','P','Pack','B','Box') ) freetype,"
            SqlString = SqlString & "    b.itc_batchno,"
            SqlString = SqlString & "   ("
            SqlString = SqlString & "      SELECT"
            SqlString = SqlString & "         supplier.suc_name"
            SqlString = SqlString & "         FROM"
            SqlString = SqlString & "        supplier"
            SqlString = SqlString & "       WHERE"
            SqlString = SqlString & "    supplier.su_code = a.su_code"
            SqlString = SqlString & "   ) suplier"
            SqlString = SqlString & "          FROM"
            SqlString = SqlString & "  purmast a,"
            SqlString = SqlString & "  purdetl b"
            SqlString = SqlString & "          WHERE"
            SqlString = SqlString & "    a.puc_slno = b.puc_slno"
            SqlString = SqlString & "     AND   b.it_code = '" & SqlText(ItmCode) & "'"
            ' Offer items are excluded from both halves of the union, with a NULL offer flag
            ' counted as 'N'.
            SqlString = SqlString & "     AND   nvl(b.pdc_offeritem,'N') = 'N'"
            SqlString = SqlString & "            UNION ALL "
            SqlString = SqlString & "  SELECT"
            SqlString = SqlString & "    b.puc_slno AS slno,"
            SqlString = SqlString & "    b.pdn_rate AS rates,"
            SqlString = SqlString & "    nvl(b.itn_mrp,0) AS mrp,"
            SqlString = SqlString & "    nvl(b.itn_originalmrp,0) AS orgmrp,"
            SqlString = SqlString & "    b.pdn_stval AS stkvalue,"
            SqlString = SqlString & "    b.su_code AS party,"
            SqlString = SqlString & "    trunc(b.pud_date) AS day,"
            ' Migrated rows have no purchase master, so the document column repeats the purchase
            ' serial and the bill number is an empty literal, i.e. NULL.
            SqlString = SqlString & "    b.PUC_SLNO doc,"
            SqlString = SqlString & "    '' bill,"
            SqlString = SqlString & "    b.pdn_qty AS qty,"
            SqlString = SqlString & "    nvl(b.pdn_free,0) AS free,"
            SqlString = SqlString & "    DECODE(nvl(b.pdn_free,0),0,DECODE(nvl(b.itc_purtype,''),'N','No','P','Pack','B','Box') ) AS purchtype,"
            SqlString = SqlString & "   DECODE(nvl(b.pdn_free,0),0,DECODE(nvl(b.itc_fretype,''),'N','No','P','Pack','B','Box') ) AS freetype,"
            SqlString = SqlString & "   b.itc_batchno,"
            SqlString = SqlString & "   ("
            SqlString = SqlString & "        SELECT"
            SqlString = SqlString & "   supplier.suc_name"
            SqlString = SqlString & "   FROM"
            SqlString = SqlString & "   supplier"
            SqlString = SqlString & "   WHERE"
            SqlString = SqlString & "   supplier.su_code = b.su_code"
            SqlString = SqlString & "   ) AS suplier"
            SqlString = SqlString & "     FROM"
            SqlString = SqlString & "  purdetl_migration b"
            SqlString = SqlString & "      WHERE"
            SqlString = SqlString & "      b.it_code = '" & SqlText(ItmCode) & "'"
            SqlString = SqlString & "   AND   nvl(b.pdc_offeritem,'N') = 'N'"
            SqlString = SqlString & "      ORDER BY"
            SqlString = SqlString & "      Day DESC"
            SqlString = SqlString & "   ) ) WHERE rownumber<=3"

            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row with the totals of issues, purchases, issue returns and purchase returns of
    ''' the item at store StoreCode over the last PSN_PURISSDAYS days, or 90 days when the store has
    ''' no parameter row. Each UNION ALL branch puts its quantity in its own column and zeros in the
    ''' others, and the outer SUM adds them; the first three branches always contribute a row of
    ''' zeros, so each total is 0 rather than NULL when no row of that kind exists.
    ''' </summary>
    Public Function GetlastParamDayspurchasenadIssuedQuty(ByVal ItmCode As String, ByVal StoreCode As String) As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable
        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            Dim dt1 As New DataTable
            dt1 = GetStoreParameters(StoreCode.Trim())
            Dim pparam As Integer = 90
            If dt1.Rows.Count > 0 Then
                ' GetStoreParameters already defaults a NULL window to 90, and the initial 90 is
                ' kept when the store has no parameter row.
                pparam = dt1.Rows(0).Item("PSN_PURISSDAYS")
            End If
            SqlString = " SELECT SUM (purchase) purchase, SUM (issue) issued,SUM(issret) issret,sum(purret) purret "
            ' The first branch names the result columns of the union, so later branches only have
            ' to keep the same column order.
            SqlString = SqlString & "  FROM (SELECT 'sis', SUM (sin_qty) issue, 0 purchase,0 issret,0 purret "
            SqlString = SqlString & "          FROM sismeddetl "
            SqlString = SqlString & "         WHERE  nvl(sic_cancel,'N') = 'N'  " 'leave out cancelled issue items
            SqlString = SqlString & "               AND sic_mark = 'Y' "
            ' pparam is written as a quoted string and Oracle converts it to a number for the date
            ' subtraction, so '90' selects dates after the moment 90 days ago, time of day
            ' included.
            SqlString = SqlString + "               AND sid_date > (SYSDATE - '" & pparam & "') "
            SqlString = SqlString + "               AND st_code = '" & SqlText(StoreCode.Trim()) & "' "
            SqlString = SqlString + "               AND it_code = '" & SqlText(ItmCode.Trim()) & "' "
            SqlString = SqlString & "        UNION ALL "
            SqlString = SqlString & "        SELECT 'purch', 0 issue, SUM (pdn_qty) purchse,0 issret,0 purret "
            SqlString = SqlString & "          FROM purdetl "
            SqlString = SqlString & "         WHERE     nvl(pdc_cancel,'N') = 'N' " 'leave out cancelled purchase items
            SqlString = SqlString + "               AND pud_date > (SYSDATE - '" & pparam & "') "
            SqlString = SqlString + "               AND st_code = '" & SqlText(StoreCode.Trim()) & "' "
            SqlString = SqlString + "               AND it_code = '" & SqlText(ItmCode.Trim()) & "' "

            SqlString = SqlString & "        UNION ALL "
            ' Issue returns count only marked, non-cancelled return lines, matching the
            ' marked-issue rule of the first branch.
            SqlString = SqlString & "        SELECT 'issret', 0 issue, 0 purchase,SUM (sdn_qty) issret,0 purret "
            SqlString = SqlString & "          FROM storeretdetl "
            SqlString = SqlString & "         WHERE     nvl(smc_cancel,'N') = 'N'"
            SqlString = SqlString & "               AND smc_mark = 'Y' "
            SqlString = SqlString + "               AND smd_date > (SYSDATE - '" & pparam & "') "
            SqlString = SqlString + "               AND st_code = '" & SqlText(StoreCode) & "' "
            SqlString = SqlString + "               AND it_code = '" & SqlText(ItmCode.Trim()) & "' "
            SqlString = SqlString & "        UNION ALL "
            ' Purchase returns are not summed inside their branch; the outer SUM adds the
            ' individual lines.
            SqlString = SqlString & "        SELECT 'purret', 0 issue, 0 purchase,0 issret,nvl(PRN_QTY,0) purret "
            SqlString = SqlString & "         FROM PURETDETL "
            SqlString = SqlString & "         WHERE     nvl(PRC_CANCEL,'N') = 'N' "
            SqlString = SqlString + "               AND PRD_DATE > (SYSDATE - '" & pparam & "') "
            SqlString = SqlString + "               AND st_code = '" & SqlText(StoreCode.Trim()) & "' "
            SqlString = SqlString + "               AND it_code = '" & SqlText(ItmCode.Trim()) & "') "

            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the indents of a store with outlet description, creator name and a readable indent
    ''' type, ordered by date and number. The outlet is outer-joined, so an indent without an outlet
    ''' keeps a NULL description, while the inner join to USERS drops indents whose US_CODE has no
    ''' USERS row. _filter is appended verbatim after the store condition, so it must begin with its
    ''' own AND.
    ''' </summary>
    Public Function GetIndentView(ByVal StoreCode As String, ByVal _filter As String) As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SqlString = "   SELECT INDENTMAST.IN_NO, "
            SqlString = SqlString + "         INDENTMAST.IND_DATE, "
            SqlString = SqlString + "        to_char(INDENTMAST.IND_DATE,'dd/MM/yyyy') ""date"", "
            SqlString = SqlString + "         INDENTMAST.OU_CODE, "
            ' The DECODE has no default, so a type code outside the listed six yields NULL.
            SqlString = SqlString + "         DECODE (NVL (INDENTMAST.INC_TYPE, ''), "
            SqlString = SqlString + "                 'P', 'Pending Outlet Req', "
            SqlString = SqlString + "                 'S', 'Specific', "
            SqlString = SqlString + "                 'O', 'Stock In Outlet', "
            SqlString = SqlString + "                 'T', 'Stock In Store','R', 'Pending From Store','H', 'Stock In Hospital') "
            SqlString = SqlString + "            INC_TYPE, "
            SqlString = SqlString + "         INDENTMAST.INC_REMARK, "
            SqlString = SqlString + "        nvl(INDENTMAST.INC_CANCEL,'N') INC_CANCEL, "
            SqlString = SqlString + "         INDENTMAST.INC_SLNO, "
            SqlString = SqlString + "         OUTLET.OUC_DESC, "
            SqlString = SqlString + "         USERS.USC_NAME "
            SqlString = SqlString + "    FROM INDENTMAST, OUTLET, USERS "
            SqlString = SqlString + "   WHERE     (OUTLET.OU_CODE(+) = INDENTMAST.OU_CODE) "
            SqlString = SqlString + "         AND INDENTMAST.US_CODE = USERS.US_CODE "
            SqlString = SqlString + "         AND INDENTMAST.ST_CODE = '" & SqlText(StoreCode.Trim()) & "' "
            If _filter.Trim.Length > 0 Then
                SqlString = SqlString + _filter.Trim
            End If
            SqlString = SqlString + "ORDER BY INDENTMAST.IND_DATE, INDENTMAST.IN_NO ASC "

            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the master row of one indent by serial, with the outlet description looked up by
    ''' subquery and INC_MARK defaulted to 'N'; an unknown serial gives an empty table.
    ''' </summary>
    Public Function GetIndentPreparationMasterDetails(ByVal InCode As String) As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SqlString = "   SELECT INDENTMAST.INC_SLNO, INDENTMAST.INN_ORDERFORDAY,INDENTMAST.IND_SALEFROM,INDENTMAST.IND_SALETO,INDENTMAST.INC_REREQUEST, "
            SqlString = SqlString + "         INDENTMAST.IN_NO, "
            SqlString = SqlString + "         INDENTMAST.IND_DATE, "
            SqlString = SqlString + "         INDENTMAST.OU_CODE, "
            SqlString = SqlString + "         (SELECT OUTLET.OUC_DESC "
            SqlString = SqlString + "            FROM outlet "
            SqlString = SqlString + "           WHERE OUTLET.OU_CODE = INDENTMAST.OU_CODE) "
            SqlString = SqlString + "            OUC_DESC, "
            SqlString = SqlString + "         INDENTMAST.INC_TYPE, "
            SqlString = SqlString + "         INDENTMAST.INC_REMARK, "
            SqlString = SqlString + "         INDENTMAST.INC_CANCEL, "
            SqlString = SqlString + "         INDENTMAST.US_CODE, "
            SqlString = SqlString + "         INDENTMAST.ST_CODE, "
            SqlString = SqlString + "         nvl(INDENTMAST.INC_MARK,'N') INC_MARK, "
            SqlString = SqlString + "         IND_FINYEAR, "
            SqlString = SqlString + "         INDENTMAST.inc_mhcode "
            SqlString = SqlString + "    FROM INDENTMAST "
            SqlString = SqlString + "   WHERE (INDENTMAST.INC_SLNO = '" & SqlText(InCode) & "') "
            SqlString = SqlString + "ORDER BY INDENTMAST.IN_NO ASC "

            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the saved lines of one indent under the column names used by the suggestion queries
    ''' (Itemcode, Item, Quantity, Supplier, supcode, Loc_stock, store_stk and others), with Saved =
    ''' 1 and Removed = 0, the flag values SaveIndentPreparation treats as an existing line to
    ''' update. Loc_stock and store_stk are the stock snapshots stored with each line, Value is
    ''' quantity times rate, and ROLQTY, Poqty, ReqSlno and Pendingpocount are fixed placeholders.
    ''' </summary>
    Public Function GetIndentPreparationDetails(ByVal InCode As String) As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' rownum Sl is numbered before ORDER BY, so Sl does not necessarily follow ITN_SLNO
            ' order.
            SqlString = "  SELECT rownum Sl, INDENTDETL.INC_SLNO,Medgencomb.Cmc_Desc,Medmanuf.Mfc_Desc,doctor.doc_name,0 ROLQTY,0 Poqty, "
            SqlString = SqlString + "    Nvl(Inn_Phqoh,0)Loc_stock,NVL(INN_STQOH,0)store_stk,NVL(INDENTDETL.INN_FREE,0)Free_qty,  "
            SqlString = SqlString + "    NVL(INDENTDETL.INN_SALEQTY,0)saleqty,INDENTDETL.INC_DOCODE DO_CODE,  "
            SqlString = SqlString + "         INDENTDETL.IT_CODE Itemcode, "
            SqlString = SqlString + "         INDENTDETL.INN_QTY Quantity, NVL(INDENTDETL.INN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            SqlString = SqlString + "         (INDENTDETL.INN_QTY*INDENTDETL.inn_rate) Value, INN_DISPER DISPER, "
            SqlString = SqlString + "         INDENTDETL.IND_DATE ""Date"", "
            SqlString = SqlString + "         INDENTDETL.ST_CODE, "
            SqlString = SqlString + "         MEDDESC.UN_CODE, "
            SqlString = SqlString + "         MEDDESC.itc_desc Item,MEDDESC.ITN_STRIP, "
            SqlString = SqlString + "         INDENTDETL.INC_MARK, "
            SqlString = SqlString + "         nvl(SU_CODE,'') supcode,nvl((SELECT SUPPLIER.SUC_NAME  FROM SUPPLIER WHERE SUPPLIER.su_code=INDENTDETL.su_code),'') Supplier, "
            SqlString = SqlString + "       (SELECT UOM.UNC_ALIAS "
            SqlString = SqlString + "          FROM uom "
            SqlString = SqlString + "         WHERE UOM.UN_CODE = MEDDESC.UN_CODE) "
            SqlString = SqlString + "          Unit, "
            SqlString = SqlString + "         INDENTDETL.INN_ORDQTY, "
            SqlString = SqlString + "         INDENTDETL.ITN_SLNO, "
            SqlString = SqlString + "         INDENTDETL.inn_rate Itn_Prate, "
            SqlString = SqlString + "         INDENTDETL.inc_mhcode ,1 Saved,0 Removed,INDENTDETL.QU_NO,"
            SqlString = SqlString + "  NVL((select ITN_QOH FROM PSTMEDDETL WHERE     INDENTDETL.IT_CODE = PSTMEDDETL.IT_CODE And "
            SqlString = SqlString + "       PSTMEDDETL.ST_CODE=  INDENTDETL.ST_CODE),0) PSTITN_QOH,'' ReqSlno,0 Pendingpocount "
            ' MEDDESC is inner-joined, so a line whose item is missing from MEDDESC is dropped;
            ' generic combination, manufacturer and doctor are outer joins and may come back NULL.
            SqlString = SqlString + "    FROM INDENTDETL, MEDDESC ,medgencomb,Medmanuf,doctor"
            SqlString = SqlString + "   WHERE (INDENTDETL.INC_SLNO = '" & SqlText(InCode) & "') "
            SqlString = SqlString + "         AND (MEDDESC.IT_CODE = INDENTDETL.IT_CODE) "
            SqlString = SqlString + "  And Medgencomb.Cm_Code(+)         =Meddesc.Cm_Code"
            SqlString = SqlString + " And Medmanuf.Mf_Code(+)           =Meddesc.Mf_Code "
            SqlString = SqlString + " and doctor.do_code(+)=INDENTDETL.INC_DOCODE    "
            SqlString = SqlString + "   ORDER BY INDENTDETL.ITN_SLNO, MEDDESC.itc_desc "

            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns master and line data of one indent for printing, one row per line sorted by item
    ''' description. Lines are inner-joined to MEDDESC, MEDCATEGORY, UOM and the store's PSTMEDDETL
    ''' row, so a line missing any of these is left out, while the user name is outer-joined.
    ''' STOREQOH is the store's QOH, ITN_QOH adds the summed QOH of the session hospital's outlets,
    ''' and DQOH is the QOH of the indent's own outlet.
    ''' </summary>
    Public Function GetIndentPrintDetails(ByVal IncSlNo As String) As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SqlString = "  SELECT INDENTMAST.IN_NO, "
            SqlString = SqlString + "        INDENTMAST.OU_CODE, "
            SqlString = SqlString + "        INDENTMAST.INC_REMARK, "
            SqlString = SqlString + "        INDENTMAST.ST_CODE, "
            SqlString = SqlString + "        INDENTMAST.INC_TYPE, "
            SqlString = SqlString + "        INDENTDETL.INC_SLNO , "
            SqlString = SqlString + "        INDENTDETL.IT_CODE, "
            SqlString = SqlString + "        INDENTDETL.INN_QTY, "
            SqlString = SqlString + "        INDENTDETL.IND_DATE IND_DATE, "
            SqlString = SqlString + "        INDENTDETL.ST_CODE, "
            SqlString = SqlString + "        MEDDESC.UN_CODE, "
            SqlString = SqlString + "        MEDDESC.itc_desc, "
            SqlString = SqlString + "        INDENTDETL.INC_MARK , "
            SqlString = SqlString + "        SU_CODE , "
            SqlString = SqlString + "        INN_ORDQTY,  "
            SqlString = SqlString + "        ITN_SLNO ,  "
            SqlString = SqlString + "        inn_rate, "
            SqlString = SqlString + "        INDENTDETL.inc_mhcode,nvl(PSTMEDDETL.ITN_QOH,0) STOREQOH, "
            SqlString = SqlString + "        nvl(PSTMEDDETL.ITN_QOH+(select sum(nvl(itn_qoh,0)) from phameddetl where phameddetl.it_code=INDENTDETL.IT_CODE AND phameddetl.PHC_MHCODE='" & SqlText(System.Web.HttpContext.Current.Session("HOCODE")) & "' ),0)ITN_QOH,"
            SqlString = SqlString + "        UOM.UNC_DESC,UOM.UNC_ALIAS ,"
            SqlString = SqlString + "        MEDCATEGORY.MCC_ALIAS,INDENTMAST.US_CODE,USERS.USC_NAME, "
            SqlString = SqlString + "  ( SELECT SUM(NVL(itn_qoh,0)) FROM phameddetl WHERE phameddetl.it_code=INDENTDETL.IT_CODE AND OU_CODE= INDENTMAST.OU_CODE  AND PHC_MHCODE='" & SqlText(System.Web.HttpContext.Current.Session("HOCODE")) & "')DQOH ,MEDDESC.ITN_LPRATE "
            SqlString = SqlString + " FROM INDENTMAST,INDENTDETL,MEDDESC,PSTMEDDETL,MEDCATEGORY,UOM ,USERS "
            SqlString = SqlString + " WHERE (INDENTMAST.INC_SLNO = '" & SqlText(IncSlNo) & "' ) AND "
            SqlString = SqlString + "        (INDENTMAST.INC_SLNO = INDENTDETL.INC_SLNO) AND "
            SqlString = SqlString + "        (INDENTDETL.IT_CODE = MEDDESC.IT_CODE) AND "
            SqlString = SqlString + "        (MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE) AND  "
            SqlString = SqlString + "         (MEDDESC.UN_CODE = UOM.UN_CODE) AND  "
            SqlString = SqlString + "        (INDENTDETL.IT_CODE = PSTMEDDETL.IT_CODE) AND "
            SqlString = SqlString + "        (INDENTDETL.ST_CODE = PSTMEDDETL.ST_CODE) AND "
            SqlString = SqlString + "        INDENTMAST.US_CODE=USERS.US_CODE(+) "
            SqlString = SqlString + "        ORDER BY MEDDESC.itc_desc,INDENTDETL.INC_SLNO,INDENTDETL.IT_CODE ASC  "

            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Suggests indent quantities from sales: it totals non-cancelled bill lines of the session
    ''' hospital between salesfrom and salesto for items with a PSTMEDDETL row at the session store,
    ''' projects demand with orderprepqty and datedif, subtracts store stock and rounds to strip
    ''' sizes. Rows also carry a supplier and doctor taken from history, offer free quantity and
    ''' discount, value at last purchase rate and a count of open purchase orders at storecode. The
    ''' query nests four layers: bill lines, per-item grouping with ActualQty, rounding with offer
    ''' lookups, and the outer layer with free quantity, discount and the open-order count.
    ''' </summary>
    Public Function GetStockInHospital(Optional ByVal medtype As String = "", Optional ByVal storecode As String = "", Optional ByVal orderprepqty As String = "", Optional ByVal salesfrom As DateTime = Nothing, Optional ByVal salesto As DateTime = Nothing, Optional ByVal datedif As Integer = 0, Optional ByVal nMaxItems As Int64 = 0, Optional ByVal sExcludeTodayIndent As String = "") As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            SqlString += " select * from (SELECT Item, "
            SqlString += "  itn_slno, "
            SqlString += "  NVL(itn_strip,0)itn_strip, "
            SqlString += "  Itemcode, "
            SqlString += "  cmc_desc, "
            SqlString += "  Supplier, "
            SqlString += "  supcode, "
            SqlString += "  mfc_desc, "
            SqlString += "  doc_name, "
            SqlString += "  do_code, "
            SqlString += "  NVL(Loc_stock,0)Loc_stock, "
            SqlString += "  NVL(STORE_STK,0)STORE_STK, "
            SqlString += "  NVL(SALEQTY,0)SALEQTY , "
            SqlString += "  QUANTITY, Value, "
            ' Free quantity applies the item's offer to the rounded quantity: Quantity 25 with an
            ' offer of 10 plus 2 free gives TRUNC(25/10) * 2 = 4; without an offer quantity it is
            ' 0. OfferFree keeps the offer's own free count.
            SqlString += "  CASE "
            SqlString += "    WHEN offer_qty > 0 "
            SqlString += "    THEN TRUNC(QUANTITY/offer_qty)*FREE_QTY "
            SqlString += "    ELSE 0 "
            SqlString += "  END FREE_QTY, "
            SqlString += "  FREE_QTY OfferFree, "
            ' DISPER takes the discount of an offer valid for all suppliers when that discount is
            ' positive, and otherwise the discount of the offer for the suggested supplier
            ' (SUPDISPER).
            SqlString += "  offer_qty, CASE WHEN COMMONDISPER > 0 THEN COMMONDISPER ELSE SUPDISPER END DISPER, "
            SqlString += "  Itn_Prate, "
            SqlString += "  ITN_ORIGINALMRP, "
            SqlString += "  Unit, "
            SqlString += "  ""date"", "
            SqlString += "  SAVED, "
            SqlString += "  REMOVED "
            ' Pendingpocount counts open order lines for the item at storecode whose order is
            ' valid through the end of today and still has ordered or free quantity left to
            ' supply; updatepoitemsdet sets the supplied quantities equal to the ordered ones,
            ' which takes a line out of this count.
            SqlString += "  ,Nvl((Select Count(Pordmast.Po_No) From Pordmast,Porddetl "
            SqlString += "  Where Pordmast.Poc_Slno = Porddetl.Poc_Slno "
            SqlString += "  And It_Code = Itemcode "
            SqlString += "  And Pordmast.St_Code = '" & SqlText(UCase(Trim(storecode))) & "'"
            SqlString += "  And Nvl(Pordmast.Poc_Cancel,'N') = 'N' "
            SqlString += "  And Nvl(Pordmast.Poc_Close,'N') = 'N' "
            SqlString += "  And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            SqlString += "  And Pordmast.Pod_Validupto >= To_Date((To_Char(Sysdate,'dd/MM/yyyy')||'23:59:59'),'dd/MM/yyyy hh24:mi:ss') "
            SqlString += "  And ((Nvl(Pon_Actqty,0) - Nvl(Pdn_Supqty,0))   > 0 Or (Nvl(Pon_Actfree,0)  - Nvl(Pdn_Supfrqty,0)) > 0 )),0) Pendingpocount "
            SqlString += "FROM ("
            SqlString += " SELECT Item, "
            SqlString += "  itn_slno, "
            SqlString += "  NVL(itn_strip,0)itn_strip, "
            SqlString += "  Itemcode, "
            SqlString += "  cmc_desc, "
            SqlString += "  Supplier,supcode, "
            SqlString += "  mfc_desc, "
            SqlString += " doc_name,do_code,"
            SqlString += "  NVL(Loc_stock,0)Loc_stock, "
            SqlString += "  NVL(store_stk,0)store_stk, NVL(saleqty,0)saleqty,"
            ' QUANTITY rounds R = ROUND(ActualQty) by strip size S. If R mod S is at least half a
            ' strip it rounds up to the next strip (S 10, R 9 gives 10); otherwise an S that is a
            ' multiple of 10 rounds down to a multiple of 10 (S 10, R 23 gives 20); an S below 10
            ' or whose last digit is under 5 rounds down to a multiple of S (S 6, R 8 gives 6);
            ' any other S keeps R (S 15, R 22 gives 22).
            SqlString += " NVL(case when  mod(ROUND(ACTUALQTY),NVL(itn_strip,0)) >=(NVL(itn_strip,0)/2) and mod(ROUND(ACTUALQTY),ITN_STRIP) > 0 then (ROUND(ACTUALQTY)+(ITN_STRIP-mod(ROUND(ACTUALQTY),ITN_STRIP))) else case when mod(itn_strip,10)=0 then  (ROUND(ACTUALQTY) - mod(ROUND(ACTUALQTY),10)) ELSE case when mod(itn_strip,10)=itn_strip or mod(itn_strip,10)<5 then (ROUND(ACTUALQTY) - MOD(ROUND(ACTUALQTY),itn_strip)) else ROUND(ACTUALQTY) end end  end,0) QUANTITY, "
            SqlString += " NVL(case when  mod(ROUND(ACTUALQTY),NVL(itn_strip,0)) >=(NVL(itn_strip,0)/2) and mod(ROUND(ACTUALQTY),ITN_STRIP) > 0 then (ROUND(ACTUALQTY)+(ITN_STRIP-mod(ROUND(ACTUALQTY),ITN_STRIP))) else case when mod(itn_strip,10)=0 then  (ROUND(ACTUALQTY) - mod(ROUND(ACTUALQTY),10)) ELSE case when mod(itn_strip,10)=itn_strip or mod(itn_strip,10)<5 then (ROUND(ACTUALQTY) - MOD(ROUND(ACTUALQTY),itn_strip)) else ROUND(ACTUALQTY) end end  end ,0)*NVL(Itn_Prate,0) Value, "
            SqlString += " NVL(Free_qty,0)Free_qty, NVL(offer_qty,0)offer_qty, COMMONDISPER, "
            ' SUPDISPER is the discount of the offer for this item and the suggested supplier; as
            ' a scalar subquery it must find at most one such offer, since Oracle raises an error
            ' for more, and the method would then return Nothing.
            SqlString += " NVL((SELECT ITN_DISPER FROM ITEMOFFERDETL WHERE ITEMOFFERDETL.IT_CODE=ITEMCODE AND ITEMOFFERDETL.SU_CODE=SUPCODE AND ITEMCODE IS NOT NULL AND SUPCODE IS NOT NULL ),0) SUPDISPER, "
            SqlString += " NVL(Itn_Prate,0)Itn_Prate, "
            SqlString += " NVL(ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            SqlString += "  Unit, "
            SqlString += "  ""date"", "
            SqlString += "    Saved, "
            SqlString += "     Removed from  "
            SqlString += "   (SELECT itc_desc Item, "
            SqlString += "  itn_slno, "
            SqlString += "  itn_strip, "
            SqlString += "  it_code Itemcode, "
            SqlString += "  cmc_desc, "
            ' Supplier, supplier code, manufacturer and doctor are taken with MAX per item, so
            ' when bill lines carry different values the largest value is kept.
            SqlString += "  MAX(suc_name)Supplier,max(su_code) supcode, "
            SqlString += "  MAX(mfc_desc)mfc_desc, "
            SqlString += "  MAX(doc_name)doc_name,MAX(do_code)do_code,"
            SqlString += "  Loc_stock, "
            SqlString += "  store_stk, (saleqty)saleqty,SUM(Qty) tqty, NVL(MAX(COMMONDISPER),0) COMMONDISPER, "
            ' ActualQty projects demand and subtracts store stock: 60 sold, datedif 30 and
            ' orderprepqty 7 give 60/30*7 - 5 = 9 when store stock is 5. With datedif 0 the total
            ' sold is multiplied directly. orderprepqty goes through Val, so "7.5" gives 7.5 and
            ' an empty string gives 0, which leaves ActualQty as minus the store stock.
            If datedif > 0 Then
                SqlString += "     SUM(Qty)/" & datedif & "*" & Val(orderprepqty.Trim).ToString(CultureInfo.InvariantCulture) & "-Store_Stk ActualQty,"
            Else
                SqlString += "     SUM(Qty)*" & Val(orderprepqty.Trim).ToString(CultureInfo.InvariantCulture) & "-Store_Stk ActualQty,"
            End If
            ' Offer free and offer quantities are the largest values among the item's offers, read
            ' as separate maxima.
            SqlString += "  MAX(Free_qty)Free_qty, Max(offer_qty)offer_qty,"
            SqlString += "  MAX(Itn_Prate)Itn_Prate, "
            SqlString += "  MAX(ITN_ORIGINALMRP) ITN_ORIGINALMRP, "
            SqlString += "  MAX(Unc_Desc)Unit, "
            SqlString += "  ""date"", "
            SqlString += "    Saved, "
            SqlString += "     Removed "
            SqlString += "FROM "
            SqlString += "  (SELECT meddesc.itc_desc, "
            SqlString += "    ''Itn_Slno, "
            SqlString += "    '' ""date"", "
            SqlString += "    meddesc.itn_strip, "
            SqlString += "    pbilldetl.it_code, "
            SqlString += "    medgencomb.cmc_desc, "
            SqlString += "    medmanuf.mf_code, "
            ' The supplier name and code are each looked up as MAX over all past purchases of the
            ' item, with no date or store limit.
            SqlString += "   (select MAX(supplier.suc_name) from supplier,purdetl where supplier.su_code=purdetl.su_code and purdetl.it_code=pbilldetl.it_code)suc_name,"
            SqlString += "   (select MAX(supplier.su_code) from supplier,purdetl where supplier.su_code=purdetl.su_code and purdetl.it_code=pbilldetl.it_code)su_code,"
            SqlString += "    medmanuf.mfc_desc, "
            ' The doctor is looked up through MEDDOCTOR as the largest doctor name and code linked
            ' to the item.
            SqlString += "   (select MAX(doctor.doc_name) from doctor,MEDDOCTOR where MEDDOCTOR.DO_CODE=DOCTOR.DO_CODE AND MEDDOCTOR.it_code(+)=Pbilldetl.IT_CODE)doc_name,"
            SqlString += "   (select MAX(doctor.do_code) from doctor,MEDDOCTOR where MEDDOCTOR.DO_CODE=DOCTOR.DO_CODE AND MEDDOCTOR.it_code(+) =Pbilldetl.IT_CODE)do_code,"
            ' Loc_stock is packs.loose text of outlet stock for outlets listed in PHARMACY within
            ' the session hospital, built the same way as in GetMedicine.
            SqlString += "    NVL( "
            SqlString += "    (SELECT NVL( "
            SqlString += "      CASE "
            SqlString += "        WHEN MAX(M.ITC_BREAKABLE)      ='Y' "
            SqlString += "        AND SUM(NVL(M.ITN_BREAKQTY,0)) > 0 "
            SqlString += "        THEN TRUNC(((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(M.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)))/ MAX(NVL(M.ITN_BREAKQTY,0))) "
            SqlString += "          || '.' "
            SqlString += "          || mod((SUM(PHAMEDSTOCK.ITN_QTY) * MAX(NVL(M.ITN_BREAKQTY,0))) + SUM(NVL((PHAMEDSTOCK.ITN_LOOSE),0)), MAX(NVL(M.ITN_BREAKQTY,0))) "
            SqlString += "        ELSE TO_CHAR(SUM(PHAMEDSTOCK.ITN_QTY)) "
            SqlString += "      END,0) "
            SqlString += "    FROM PHAMEDSTOCK, "
            SqlString += "      MEDDESC M , "
            SqlString += "      pharmacy "
            SqlString += "    WHERE pbilldetl.it_code    =PHAMEDSTOCK.it_code "
            SqlString += "    AND M.it_code              =PHAMEDSTOCK.it_code "
            SqlString += "    AND pharmacy.ou_code       =PHAMEDSTOCK.ou_code "
            SqlString += "    AND PHAMEDSTOCK.phc_mhcode ='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            SqlString += "    ),0)Loc_stock, "
            SqlString += "    NVL( "
            ' store_stk is stock at storecode only, and it is the figure that ActualQty subtracts.
            SqlString += "    (SELECT NVL(SUM(PSTMEDSTOCK.ITN_QTY),0) "
            SqlString += "    FROM PSTMEDSTOCK "
            SqlString += "    WHERE PSTMEDSTOCK.it_code =pbilldetl.it_code "
            SqlString += "    AND PSTMEDSTOCK.psc_mhcode='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            SqlString += "    AND PSTMEDSTOCK.st_code='" & SqlText(storecode.Trim) & "'"
            SqlString += "    ),0)store_stk, "
            ' qty is the sold quantity of this bill line, written as packs.loose text for
            ' breakable items, minus the line's returned quantity.
            SqlString += "    (NVL( "
            SqlString += "    CASE "
            SqlString += "      WHEN (pbilldetl.PBC_ITC_BREAKABLE)      ='Y' "
            SqlString += "      AND (NVL(pbilldetl.PBN_ITN_BREAKQTY,0)) > 0 "
            SqlString += "      THEN TRUNC((((pbilldetl.BDN_QTY) * (NVL(pbilldetl.PBN_ITN_BREAKQTY,0))) + (NVL((pbilldetl.BDN_LOOSE),0)))/ (NVL(pbilldetl.PBN_ITN_BREAKQTY,0))) "
            SqlString += "        || '.' "
            SqlString += "        || mod(((pbilldetl.BDN_QTY) * (NVL(pbilldetl.PBN_ITN_BREAKQTY,0))) + (NVL((pbilldetl.BDN_LOOSE),0)), (NVL(pbilldetl.PBN_ITN_BREAKQTY,0))) "
            SqlString += "      ELSE TO_CHAR((pbilldetl.BDN_QTY)) "
            SqlString += "    END,0)-(NVL(pbilldetl.BDN_RETQTY,0))) qty, "
            ' saleqty is the item's total sold minus returned over the same sales date range,
            ' computed once per item by a correlated subquery.
            SqlString += "NVL( "
            SqlString += "(SELECT  "
            SqlString += "  (NVL( "
            SqlString += "  CASE "
            SqlString += "    WHEN MAX(P.Pbc_Itc_Breakable)      ='Y' "
            SqlString += "    AND SUM(NVL(P.Pbn_Itn_Breakqty,0)) > 0 "
            SqlString += "    THEN TRUNC(((SUM(P.BDN_QTY) * SUM(NVL(P.PBN_ITN_BREAKQTY,0))) + SUM(NVL((P.BDN_LOOSE),0)))/ SUM(NVL(P.PBN_ITN_BREAKQTY,0))) "
            SqlString += "      || '.' "
            SqlString += "      || Mod((SUM(P.Bdn_Qty) * SUM(NVL(P.Pbn_Itn_Breakqty,0))) + SUM(NVL((P.Bdn_Loose),0)), SUM(NVL(P.Pbn_Itn_Breakqty,0))) "
            SqlString += "    ELSE TO_CHAR(SUM(P.Bdn_Qty)) "
            SqlString += "  END,0)-SUM(NVL(P.BDN_RETQTY,0))) "
            SqlString += "FROM pbilldetl P "
            SqlString += "WHERE (P.IT_CODE          = pbilldetl.it_code) "
            SqlString += "AND NVL(P.BDC_CANCEL,'N') ='N' "
            ' Both ends of the date range cover whole days: salesfrom from 00:00:00 and salesto
            ' through 23:59:59, with the dates formatted in the invariant culture.
            SqlString += "  and P.BMD_DATE >=to_date('" & salesfrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            SqlString += "  and P.BMD_DATE <=to_date('" & salesto.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59 ','dd/MM/yyyy hh24:mi:ss')"
            SqlString += "),0)saleqty,"
            SqlString += "(SELECT MAX(NVL(itemofferdetl.itn_free,0)) "
            SqlString += "FROM itemofferdetl "
            SqlString += "WHERE itemofferdetl.it_code=pbilldetl.it_code "
            SqlString += ")Free_qty,"
            SqlString += "(SELECT MAX(NVL(itemofferdetl.itn_qty,0)) "
            SqlString += "FROM itemofferdetl "
            SqlString += "WHERE itemofferdetl.it_code=pbilldetl.it_code "
            SqlString += ")offer_qty,"
            ' COMMONDISPER takes one offer for the item that applies to all suppliers; ROWNUM = 1
            ' keeps the scalar subquery to a single row.
            SqlString += " (SELECT ITN_DISPER  FROM ITEMOFFERDETL WHERE ITEMOFFERDETL.IT_CODE=PBILLDETL.IT_CODE AND ITC_ALLSUPPLIERAPPLICABLE = 'Y' AND ROWNUM=1) COMMONDISPER, "
            SqlString += "    meddesc.itn_lprate itn_prate, "
            SqlString += "    pbilldetl.ITN_ORIGINALMRP ITN_ORIGINALMRP, "
            SqlString += "    UOM.unc_desc unc_desc ,"
            SqlString += "    0 Saved, "
            SqlString += "    0 Removed "
            SqlString += "  FROM pbilldetl, "
            SqlString += "    meddesc, "
            SqlString += "    medgencomb, "
            SqlString += "    medmanuf, "
            SqlString += "    doctor, "
            SqlString += "    pbillmast, "
            SqlString += "    UOM,PSTMEDDETL "
            ' The doctor is inner-joined through the bill master, so a bill line whose bill has no
            ' matching doctor row is not counted.
            SqlString += "  WHERE pbilldetl.it_code           =meddesc.it_code(+) "
            SqlString += "  AND medgencomb.cm_code(+)         =meddesc.cm_code "
            SqlString += "  AND medmanuf.mf_code(+)           =meddesc.mf_code "
            SqlString += "  AND doctor.do_code                =pbillmast.do_code "
            SqlString += "  AND pbillmast.bmc_slno            =pbilldetl.bmc_slno "
            SqlString += "  AND UOM.un_code(+)                =meddesc.un_code "
            If Len(Trim(medtype)) > 0 Then
                SqlString += "   and meddesc.mt_code='" & SqlText(medtype.Trim) & "'"
            End If
            SqlString += "  and pbilldetl.BMD_DATE >=to_date('" & salesfrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            SqlString += "  and pbilldetl.BMD_DATE <=to_date('" & salesto.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59 ','dd/MM/yyyy hh24:mi:ss')"
            SqlString += "  AND pbilldetl.mh_code             ='" & SqlText(System.Web.HttpContext.Current.Session("HoCode")) & "'"
            SqlString += "  AND NVL(Pbilldetl.BDC_CANCEL,'N') ='N' "
            ' Only items with a PSTMEDDETL row at the session store are counted, and items
            ' indented earlier today are excluded below when sExcludeTodayIndent is "Y".
            SqlString += "  and PSTMEDDETL.IT_CODE=pbilldetl.it_code "
            SqlString += "  and PSTMEDDETL.ST_CODE='" & SqlText(System.Web.HttpContext.Current.Session("StoreCounter")) & "' "
            ' With "Y", items already on a non-cancelled indent of the session store dated today
            ' are left out, so they are not suggested a second time on the same day.
            If sExcludeTodayIndent = "Y" Then
                SqlString += "  and pbilldetl.it_code not in (select it_code from indentdetl,indentmast where  indentmast.inc_slno=indentdetl.inc_slno and  "
                SqlString += " nvl(indentmast.INC_CANCEL,'N')='N' and  indentmast.IND_DATE=trunc(sysdate) and indentmast.st_code='" & SqlText(System.Web.HttpContext.Current.Session("StoreCounter")) & "' ) "
            End If
            SqlString += "  ) "
            SqlString += "GROUP BY itc_desc, saleqty,"
            SqlString += "  itn_strip, "
            SqlString += "  itn_slno, "
            SqlString += "  it_code, "
            SqlString += "  cmc_desc, "
            SqlString += "  Loc_stock, "
            SqlString += "  Store_Stk, "
            SqlString += "  ""date"", "
            SqlString += "    Saved, "
            SqlString += "     Removed)"
            SqlString += "   ORDER BY Item ASC"
            SqlString += "   ))"
            ' With nMaxItems above 0 the result is limited to that many rows and rows whose
            ' Quantity is 0 or less are dropped; ROWNUM and the quantity test are applied together
            ' before the final ORDER BY, over inner rows already ordered by Item. With 0 all rows
            ' come back, including non-positive quantities.
            If nMaxItems > 0 Then
                SqlString = SqlString & " where rownum <= " & nMaxItems & " and quantity>0 ORDER BY Item ASC"
            End If
            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active medicine types, with a NULL status counted as inactive, and capitalised
    ''' descriptions ordered by description.
    ''' </summary>
    Public Function GetMedicineType() As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            SqlString = "SELECT MT_CODE,initcap(MTC_DESC)MTC_DESC from medtype where NVL(MTC_STATUS,'N')='Y' order by MTC_DESC "

            cmd.CommandText = SqlString
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns offer figures per item and tax code for hospital mhcode, optionally for one item:
    ''' strip and pack sizes with 0 or NULL replaced by 1, tax rates, and offer quantity, free
    ''' quantity and rates. The offer columns are separate MAX values over all offers of the item
    ''' and tax code, so one row can combine figures from different suppliers' offers.
    ''' </summary>
    Public Function GetOfrDetlsForSale(ByVal mhcode As String, Optional ByVal ItemCode As String = "", Optional ByVal supcode As String = "") As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable
        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            SqlString = "SELECT ITEMOFFERDETL.IT_CODE, "
            SqlString += "  MEDDESC.ITC_DESC, "
            ' DECODE turns a NULL or zero strip or pack size into 1, so these two columns are
            ' never 0.
            SqlString += "  DECODE(NVL(MEDDESC.ITN_STRIP,0),0,1,MEDDESC.ITN_STRIP) ITN_STRIP, "
            SqlString += "  DECODE(NVL(MEDDESC.ITN_PACK,0),0,1,MEDDESC.ITN_PACK) ITN_PACK, "
            SqlString += "  ITEMOFFERDETL.TX_CODE, "
            SqlString += "  TAX.TXC_DESC, "
            SqlString += "  NVL(TAX.TXN_PURPER, 0) TXN_PURPER, "
            SqlString += "  NVL (TAX.TXN_MRPPER, 0) TXN_MRPPER, "
            SqlString += "  Tax.Txc_Freeqtytax, "
            SqlString += "  MAX(Itemofferdetl.Itn_Qty)Itn_Qty, "
            SqlString += "  MAX(NVL(Itemofferdetl.Itn_Free,0))Itn_Free, "
            SqlString += "  MAX(Itemofferdetl.Itn_Prate)Itn_Prate, "
            SqlString += "  MAX(ITEMOFFERDETL.ITN_ACTPRATE)ITN_ACTPRATE"
            SqlString += "   FROM ITEMOFFERDETL, "
            SqlString += "  MEDDESC, "
            SqlString += "  SUPPLIER, "
            SqlString += "  TAX "
            SqlString += "WHERE ITEMOFFERDETL.IT_CODE=MEDDESC.IT_CODE "
            ' Offers are inner-joined to SUPPLIER and TAX, so an offer whose supplier or tax code
            ' has no matching row is not returned.
            SqlString += "AND ITEMOFFERDETL.SU_CODE  =SUPPLIER.SU_CODE "
            SqlString += "AND ITEMOFFERDETL.TX_CODE  =TAX.TX_CODE "
            SqlString += "AND ITEMOFFERDETL.MH_CODE  ='" & SqlText(mhcode) & "' "

            ' Len of Nothing is 0, so Nothing or an empty ItemCode returns offers for all items of
            ' the hospital.
            If Trim(Len(ItemCode)) > 0 Then

                SqlString += "AND ITEMOFFERDETL.IT_CODE  ='" & SqlText(ItemCode) & "' "

            End If


            SqlString += "Group By ITEMOFFERDETL.IT_CODE, Meddesc.Itc_Desc, Meddesc.Itn_Strip, MEDDESC.ITN_PACK, ITEMOFFERDETL.TX_CODE, Tax.Txc_Desc, Tax.Txn_Purper, Tax.Txn_Mrpper, Tax.Txc_Freeqtytax"
            cmd.CommandText = SqlString

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds up to 50 active, stockable items in the same generic combination (Cm_Code) as itCode
    ''' that have unexpired stock in outlet ouCode, ordered by description. The combination code is
    ''' read first, and Convert.ToString turns a missing row or NULL into an empty string. Without
    ''' itCode no combination condition is added, so any item with unexpired stock in the outlet
    ''' qualifies; itCode itself is not excluded from the list.
    ''' </summary>
    Public Function GetAlternateMedicineDetailsForIssue(ByVal ouCode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "", Optional ByVal itCode As String = "") As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim sSQL As String = ""
        Dim dt As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            sSQL = "Select Cm_Code From Meddesc Where It_Code = '" & SqlText(itCode) & "'"
            cmd.CommandText = sSQL
            Dim cmCode As Object = Convert.ToString(cmd.ExecuteScalar())
            sSQL = "Select * From (Select Meddesc.Itc_Desc,"
            sSQL += "Meddesc.It_Code, "
            sSQL += "Meddesc.Itc_Alias, "
            sSQL += "Nvl(Meddesc.Itn_Lprate,0) Itn_Lprate, "
            sSQL += "Meddesc.Tx_Code, "
            sSQL += "Meddesc.Itn_Strip, "
            sSQL += "Meddesc.Itn_Pack,(Nvl(Meddesc.Itn_Strip,0) * Nvl(Meddesc.Itn_Pack,0)) Boxqty, "
            sSQL += "Meddesc.Itc_Saltax, "
            sSQL += "Meddesc.Itn_Mrpack, "
            sSQL += "Nvl(Meddesc.Itn_Mrp,0) Itn_Mrp, "
            sSQL += "Tax.Txc_Desc, "
            sSQL += "Tax.Txn_Purper, "
            sSQL += "Tax.Txn_Salper, "
            sSQL += "Medcategory.Mcc_Stockable, "
            sSQL += "Nvl(Medcategory.Mcc_Batchrqd,'N') Mcc_Batchrqd, "
            sSQL += "Meddesc.Itc_Mrptype, "
            sSQL += "Meddesc.Itc_Purtype, "
            sSQL += "Meddesc.Itc_Fretype, "
            sSQL += "Medcategory.Mcc_Alias, "
            sSQL += "Phameddetl.Itn_Qoh, "
            sSQL += "Meddesc.Mc_Code, "
            sSQL += "Uom.Unc_Alias,Uom.Unc_Desc,"
            sSQL += "Meddesc.Un_Code, "
            sSQL += "Nvl(Meddesc.Itn_Originalmrp,0) Itn_Originalmrp, "
            sSQL += "Itc_Lptax, "
            sSQL += "Meddesc.Mf_Code, "
            sSQL += "Meddesc.Itc_Strength,Nvl(Itn_Margin,0) Itn_Margin,Itc_Manubarcode "
            sSQL += "From Meddesc, "
            sSQL += "Phameddetl, "
            sSQL += "Tax, "
            sSQL += "Medcategory, "
            sSQL += "Uom, "
            sSQL += "Medgencomb "
            sSQL += "Where Tax.Tx_Code = Meddesc.Tx_Code "
            sSQL += "And Meddesc.Un_Code = Uom.Un_Code "
            sSQL += "And Medcategory.Mc_Code = Meddesc.Mc_Code "
            sSQL += "And Meddesc.It_Code = Phameddetl.It_Code "
            sSQL += "And Meddesc.Itc_Status = 'Y' "
            sSQL += "And Medcategory.Mcc_Stockable = 'Y' "
            sSQL += "And Meddesc.Cm_Code = Medgencomb.Cm_Code "
            If Len(Trim(cmCode)) > 0 Then
                sSQL += "And Medgencomb.Cm_Code='" & SqlText(cmCode) & "' "
            ElseIf Len(Trim(itCode)) > 0 Then
                ' An item with no compound code has no alternatives.
                sSQL += "And 1 = 0 "
            End If
            ' Stock counts only rows whose expiry date is after the current moment, summed per
            ' item and outlet; items whose unexpired total is 0 or missing are left out.
            sSQL += "And (Select Sum(Phamedstock.Itn_Qty) "
            sSQL += "From Phamedstock "
            sSQL += "Where Phamedstock.It_Code= Phameddetl.It_Code "
            sSQL += "And Phamedstock.Ou_Code = Phameddetl.Ou_Code "
            sSQL += "And Phamedstock.Itd_Expdate > (Sysdate))>0 "
            sSQL += "And Phameddetl.Ou_Code(+) = '" & SqlText(ouCode.Trim()) & "' "
            If sFilter.Length > 0 Then
                sSQL += "And " + sFilter.Trim()
            End If

            ' Ordering happens inside the inline view so that ROWNUM <= 50 keeps the first 50
            ' descriptions.
            sSQL += "Order By Meddesc.Itc_Desc Asc ) "
            sSQL += "Where Rownum <= 50"
            cmd.CommandText = sSQL

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the indents of a store flagged for re-request (Inc_Rerequest 'Y') whose date falls
    ''' between fdate and tdate inclusive, comparing whole days. fdate must already be text in
    ''' dd/MM/yyyy form because it goes straight into to_date, while tdate is formatted here;
    ''' indents without a matching medicine type or user are dropped by the inner joins.
    ''' </summary>
    Public Function GetIndentViewpreview(ByVal StoreCode As String, ByVal tdate As DateTime, ByVal fdate As String) As DataTable
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try

            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SqlString = "Select Indentmast.In_No, "
            SqlString = SqlString + "Indentmast.Ind_Date, "
            SqlString = SqlString + "To_Char(Indentmast.Ind_Date,'Dd/Mm/Yyyy') ""Date"", "
            SqlString = SqlString + "Indentmast.Inc_Remark,Medtype.Mtc_Desc, "
            SqlString = SqlString + "Nvl(Indentmast.Inc_Cancel,'N') Inc_Cancel, "
            SqlString = SqlString + "Indentmast.Inc_Slno, "
            SqlString = SqlString + "Users.Usc_Name "
            SqlString = SqlString + "From Indentmast,Medtype, Users "
            SqlString = SqlString + "Where  Indentmast.Inc_Rerequest='Y' And Indentmast.Inc_Mtcode=Medtype.Mt_Code   "
            SqlString = SqlString + "And Indentmast.Us_Code = Users.Us_Code "
            SqlString = SqlString + "And Indentmast.St_Code = '" & SqlText(StoreCode.Trim()) & "' "
            ' Trunc removes the time of day from the indent date, so an indent created late on the
            ' tdate day is still included.
            SqlString = SqlString + "And Trunc(Indentmast.Ind_Date) Between To_Date( '" & SqlText(fdate) & "','dd/MM/yyyy') And To_Date('" & tdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')  "
            SqlString = SqlString + "Order By Indentmast.Ind_Date, Indentmast.In_No Asc "
            cmd.CommandText = SqlString

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Closes the unsupplied balance of one purchase-order line: the remaining ordered and free
    ''' quantities are recorded as cancelled with type 'R', and the supplied quantities are set
    ''' equal to the ordered ones, leaving no balance. Oracle evaluates every SET expression from
    ''' the values before the update, so ordered 100 and supplied 60 give Pon_Canqty 40 and
    ''' Pdn_Supqty 100. The affected-row count is not checked, so codes matching no line still
    ''' return True.
    ''' </summary>
    Public Function updatepoitemsdet(ByVal pocslno As String, ByVal itcode As String) As Boolean
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim con As OleDbConnection = New OleDbConnection()
        Dim objAppSettings As New AppSettings
        Dim tran As OleDbTransaction
        Dim SqlString As String = ""
        Dim dt As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            tran = con.BeginTransaction
            cmd.Transaction = tran

            SqlString = "Update Porddetl Set Pon_Canqty = (Nvl(Pon_Actqty,0) - Nvl(Pdn_Supqty,0)), "
            SqlString += "Pon_Canfree = (Nvl(Pon_Actfree,0) - Nvl(Pdn_Supfrqty,0)),Pdc_Cantype = 'R', "
            SqlString += "Pdn_Supqty = Pon_Actqty,Pdn_Supfrqty = Pon_Actfree   "
            SqlString += "Where Poc_Slno = '" & SqlText(pocslno) & "' And It_Code = '" & SqlText(itcode) & "'      "

            cmd.CommandText = SqlString
            cmd.ExecuteNonQuery()

            ' The commit makes the change permanent; False is returned only after an exception has
            ' been logged.
            tran.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
