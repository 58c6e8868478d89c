' Reads pharmacy store data from an Oracle database through OleDb and returns each result as a new
' DataTable: the generics of a combination, the suppliers of an item, the items stocked in a
' store, store requisitions, purchase orders and the lines of a requisition. Every method uses the
' class's shared _sqlCon and _OleDbCommand fields in the same order: it sets the connection string
' from _appSetting, opens the connection, attaches the command, builds the SQL text, loads a
' reader into the table and returns it. On any exception the method logs the method name, message
' and request URL through _appSetting.SaveTextToFile and returns Nothing, so callers must test for
' Nothing. The Finally block disposes the shared command and connection after every call, so calls
' on one instance must not overlap. Most text arguments are placed inside SQL literals with each
' single quote doubled.
Imports System.Data
Imports System.Web
Imports System.Web.Mail
Imports System.IO
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports Microsoft.VisualBasic
Partial Public Class PharmacyStoreDAL

#Region "Get Generic List"

    ''' <summary>
    ''' Returns CM_CODE, GE_CODE and the generic description for each generic linked to combination
    ''' CmCode in MEDCOMBDETL, ordered by description. An unknown code gives an empty table, not
    ''' Nothing.
    ''' </summary>
    Public Function GetGenericList(ByVal CmCode As String) As DataTable
        Dim strQuery As String = ""
        Dim dtList As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = "   SELECT  MEDCOMBDETL.CM_CODE ,           MEDCOMBDETL.GE_CODE  ,medgeneric.gec_desc    "
            strQuery += "        FROM MEDCOMBDETL  ,medgeneric     "
            ' Doubling single quotes keeps a value such as O'X inside the literal, as 'O''X'.
            strQuery += "        WHERE ( MEDCOMBDETL.CM_CODE = '" & Replace(CmCode, "'", "''") & "' )  and "
            strQuery += "                     MEDCOMBDETL.GE_CODE = medgeneric.ge_code "
            strQuery += "        order by medgeneric.gec_desc   "

            _OleDbCommand.CommandText = strQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtList.Load(reader)
            End Using
            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, signals failure here; the error itself is only logged.
            Return Nothing

        Finally
            ' This runs on success and on failure, so the shared command and connection are
            ' disposed before the next method on this instance sets them up again.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function

#End Region

#Region "Get Item Supplyer Information"
    ''' <summary>
    ''' Lists each supplier that appears on a purchase detail row for item ItCode, ordered by name.
    ''' DISTINCT reduces a supplier with many purchases of the item to one row.
    ''' </summary>
    Public Function GetItemSupplyerInformation(ByVal ItCode As String) As DataTable
        Dim strQuery As String = ""
        Dim dtList As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = " SELECT distinct supplier.su_CODE,  "
            strQuery += "             supplier.suc_name "
            strQuery += "    FROM supplier,purdetl,meddesc "
            strQuery += "    where purdetl.it_code=meddesc.it_code and "
            strQuery += "            supplier.su_code = purdetl.su_code and "
            strQuery += "            meddesc.it_code='" & Replace(ItCode, "'", "''") & "' "
            strQuery += "order by supplier.suc_name "


            _OleDbCommand.CommandText = strQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtList.Load(reader)
            End Using
            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function

#End Region

#Region "Get Item Wise Information"
    ''' <summary>
    ''' Lists the items registered to store StCode in MEDSTORE, with their category alias,
    ''' combination and manufacturer descriptions, and can narrow the list by description text.
    ''' </summary>
    Public Function GetItemWiseInformation(ByVal StCode As String, Optional ByVal SrStr As String = "") As DataTable
        Dim strQuery As String = ""
        Dim dtList As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = "   SELECT MEDDESC.IT_CODE, "
            strQuery += "         MEDDESC.ITC_DESC, "
            strQuery += "         MEDCATEGORY.MCC_ALIAS, "
            strQuery += "         MEDDESC.CM_CODE, "
            strQuery += "         MEDMANUF.MFC_DESC, "
            strQuery += "         MEDGENCOMB.CMC_DESC "
            strQuery += "    FROM MEDDESC, "
            strQuery += "         MEDCATEGORY, "
            strQuery += "         MEDSTORE, "
            strQuery += "         MEDMANUF, "
            strQuery += "         MEDGENCOMB "
            strQuery += "   WHERE     MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE "
            strQuery += "         AND MEDSTORE.IT_CODE = MEDDESC.IT_CODE "
            ' The (+) makes the manufacturer an Oracle outer join, so items with no manufacturer
            ' still appear with an empty MFC_DESC. Category and combination are inner joins, so
            ' items lacking either are dropped.
            strQuery += "         AND  MEDDESC.MF_CODE = MEDMANUF.MF_CODE(+)  "
            strQuery += "         AND MEDDESC.CM_CODE = MEDGENCOMB.CM_CODE "
            strQuery += "         AND MEDSTORE.ST_CODE = '" & Replace(StCode, "'", "''") & "' "
            ' An item with a null status counts as active; only an explicit value other than 'Y'
            ' hides it.
            strQuery += "         AND NVL (MEDDESC.ITC_STATUS, 'Y') = 'Y' "

            ' The search text is upper-cased and matched anywhere in ITC_DESC. Oracle LIKE is case
            ' sensitive, so descriptions stored in lower case will not match. An empty SrStr skips
            ' this filter.
            If SrStr.Length > 0 Then
                strQuery += " AND MEDDESC.ITC_DESC LIKE '%" & Replace(SrStr.ToString.ToUpper, "'", "''") & "%' "
            End If
            strQuery += "ORDER BY MEDDESC.ITC_DESC "

            _OleDbCommand.CommandText = strQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtList.Load(reader)
            End Using
            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
#End Region

#Region "Get REquesition Details Information"
    ''' <summary>
    ''' Lists requisitions raised to store StCode (SRC_REQTO = 'S'), newest first, selected either
    ''' by a serial-number suffix or by a date range.
    ''' </summary>
    Public Function GetREquesitionDetailsList(ByVal StCode As String, ByVal DateTo As Date, ByVal DateFR As Date,
                                               Optional ByVal Slno As String = "") As DataTable
        Dim strQuery As String = ""
        Dim dtList As New DataTable
        Dim objGenFun As New ClassDbFunctions
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            strQuery = " Select SR_NO,SRD_DATE"
            strQuery += "      ,CASE"
            ' OUC_DESC names the requester in initial caps. It is the store description when the
            ' request has no outlet and the outlet description otherwise; REQFrom gives the
            ' matching word, 'Store' or 'Outlet'.
            strQuery += "     WHEN STRMEDMAST.OU_CODE IS NULL THEN (Select iNITCAP(STC_DESC) FROM store WHERE st_code = STRMEDMAST.ST_CODE)"
            strQuery += "     ELSE (SELECT iNITCAP(OUC_DESC) FROM outlet WHERE ou_code = STRMEDMAST.OU_CODE )"
            strQuery += "     End  OUC_DESC"
            strQuery += "      ,INITCAP(SRC_REQUEST) SRC_REQUEST"
            ' Null cancel and close flags come back as 'N', so callers can compare with 'Y'
            ' without checking for null.
            strQuery += "      ,NVL(SRC_CANCEL,'N') SRC_CANCEL"
            strQuery += "      ,NVL(SRC_CLOSE,'N') SRC_CLOSE"
            strQuery += "      ,SRD_PRIORITY"
            strQuery += "      ,SRC_SLNO"
            strQuery += "      ,STRMEDMAST.us_Code"
            strQuery += "      ,DECODE(nvl(STRMEDMAST.OU_CODE,'N'),'N','Store','Outlet') REQFrom"
            strQuery += " FROM STRMEDMAST"
            strQuery += " WHERE STRMEDMAST.ST_CODE = '" & Replace(StCode, "'", "''") & "'"
            strQuery += "       AND   SRC_REQTO = 'S'"
            ' A non-empty Slno replaces the date filter entirely, and DateTo and DateFR are then
            ' ignored. SR_NO must end with Slno, so '45' matches '1045' and '245' but not '451'.
            If Len(Slno) > 0 Then
                strQuery += " and SR_NO like'%" & Replace(Slno, "'", "''") & "' "
            Else
                ' The range covers whole days, from DateFR at 00:00:00 through DateTo at 23:59:59.
                ' Both dates are formatted dd/MM/yyyy by ClassDbFunctions.GetDateString to match
                ' the to_date mask. DateTo comes first in the signature but is the upper bound
                ' here.
                strQuery += " and SRD_DATE between to_date('" & objGenFun.GetDateString(DateFR, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & objGenFun.GetDateString(DateTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            strQuery += " ORDER BY  SRD_DATE DESC "

            _OleDbCommand.CommandText = strQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtList.Load(reader)
            End Using
            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
#End Region

#Region "Get Purchase Order List"
    ''' <summary>
    ''' Lists purchase orders of store StCode dated DateFrm through DateTo, with supplier, creating
    ''' user, status flags and the joined indent numbers of each order's uncancelled lines. A
    ''' non-empty itcode keeps only orders that have an uncancelled line for that item. _Filter,
    ''' _Filter1 and _Filter2 are raw SQL fragments appended to a WHERE clause, so each must bring
    ''' its own leading AND and spacing.
    ''' </summary>
    Public Function GetPurchaseOrderList(ByVal StCode As String, ByVal DateFrm As Date, ByVal DateTo As Date,
                                         Optional ByVal _Filter As String = "", Optional ByVal _Filter1 As String = "",
                                        Optional ByVal _Filter2 As String = "", Optional ByVal itcode As String = "") As DataTable
        Dim strQuery As String = ""

        Dim dtList As New DataTable
        Try
            ' The Oracle version string chooses how the IN_NO values of an order's detail lines
            ' are joined into one string.
            Dim Oraclever As String = _appSetting.GetOracleVersion()
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Clearing is needed because the UNION branch may add a positional parameter for
            ' itcode.
            _OleDbCommand.Parameters.Clear()

            ' The outer SELECT DISTINCT * wraps one or two branches. An order returned by both
            ' branches of the UNION ALL therefore appears once, and the combined set is sorted in
            ' one place.
            strQuery = "SELECT distinct * "
            strQuery += "FROM "
            strQuery += "  (SELECT PORDMAST.PO_NO,"
            ' For version "10", wm_concat is cut to 3000 characters. For "19", listagg DISTINCT
            ' drops repeated indent numbers and is cut to 3900. Any other version uses plain
            ' listagg over at most 570 detail rows, cut to 3900.
            If Oraclever = "10" Then
                strQuery += "       (select DBMS_LOB.SUBSTR(wm_concat(P.IN_NO),3000,1)    FROM PORDDETL P WHERE P.POC_SLNO=pordmast.POC_SLNO And Nvl(P.Poc_Cancel,'N') = 'N')IN_NO,"
            ElseIf Oraclever = "19" Then
                strQuery += "      (select DBMS_LOB.SUBSTR(listagg( Distinct P.IN_NO,',') within group(order by IN_NO),3900,1) from PORDDETL P where P.POC_SLNO=pordmast.POC_SLNO And Nvl(P.Poc_Cancel,'N') = 'N')IN_NO,"
            Else
                strQuery += "      (select DBMS_LOB.SUBSTR(listagg(P.IN_NO,',') within group(order by IN_NO),3900,1)  from PORDDETL P where P.POC_SLNO=pordmast.POC_SLNO And Nvl(P.Poc_Cancel,'N') = 'N' And rownum <= 570 )IN_NO,"
            End If
            strQuery += "    TRUNC(PORDMAST.POD_DATE) POD_DATE, "
            strQuery += "    PORDMAST.SU_CODE, "
            strQuery += "    PORDMAST.POC_TYPE,PORDMAST.POC_CLOSTYPE, "
            strQuery += "    PORDMAST.PO_APPR_USR, "
            ' TypeDesc maps the POC_TYPE codes P, S, O and T to readable names; any other code, or
            ' null, gives null.
            strQuery += "    DECODE (NVL (PORDMAST.POC_TYPE, ''), 'P', 'Specific', 'S', 'Stock Order', 'O', 'Stock In Outlet', 'T', 'Stock In Store') TypeDesc, "
            strQuery += "    INITCAP (PORDMAST.POC_REPNAME) POC_REPNAME, "
            strQuery += "    PORDMAST.PON_AMOUNT, "
            strQuery += "    NVL (PORDMAST.POC_CANCEL, 'N') POC_CANCEL, "
            strQuery += "    NVL (PORDMAST.POC_REJECTED, 'N') POC_REJECTED, "
            strQuery += "    NVL (PORDMAST.POC_CLOSE, 'N') POC_CLOSE, "
            strQuery += "    pordmast.poc_slno, "
            strQuery += "    INITCAP (SUPPLIER.SUC_NAME) SUC_NAME, "
            strQuery += "    INITCAP (SUPPLIER.SUC_EMAIL) SUC_EMAIL, "
            strQuery += "    INITCAP (users.usc_name) usc_name, "
            strQuery += "    INITCAP (PORDMAST.POC_DELIVERY) POC_DELIVERY, "
            strQuery += "    TO_CHAR (PORDMAST.POD_VALIDUPTO, 'dd/MM/yyyy') POD_VALIDUPTO, "
            ' Expiry compares the valid-upto day with today: 3 days ahead gives 3, today gives an
            ' empty value and any past day gives 'Expired'. A null valid-upto reaches the 0
            ' branch, because Oracle treats '' as null, so it also gives an empty value.
            strQuery += "    DECODE ( SIGN ( DECODE (NVL (PORDMAST.POD_VALIDUPTO, ''), '', 0, TRUNC (PORDMAST.POD_VALIDUPTO) - TRUNC (SYSDATE))), -1, 'Expired', 0, '', TRUNC (POD_VALIDUPTO) - TRUNC (SYSDATE)) Expiry, "
            strQuery += "         POC_AMFROMSLNO,  nvl(POC_PRIORTYPE,'SM') POC_PRIORTYPE,nvl(POC_INFORMSUPPLIER,'N') POC_INFORMSUPPLIER,nvl(PON_TOTAPPROVALSCOMP,0) TotalPOApproved,Nvl(Poc_Sendmail,'N') Poc_Sendmail, "
            strQuery += " Nvl(Pordmast.Poc_Workorder,'N') Poc_Workorder "
            strQuery += "  FROM PORDMAST, "
            strQuery += "    SUPPLIER, "
            strQuery += "    users "
            ' PORDDETL is joined only when an item code is given. Several matching lines of one
            ' order then collapse into one row through the outer DISTINCT.
            If itcode.Trim.Length > 0 Then
                strQuery += " , PORDDETL "
            End If
            strQuery += "  WHERE (SUPPLIER.SU_CODE                     = PORDMAST.SU_CODE) "
            If itcode.Trim.Length > 0 Then
                strQuery += "  AND PORDMAST.POC_SLNO                        = PORDDETL.POC_SLNO "
            End If
            strQuery += "  AND (users.us_CODE                          = PORDMAST.us_CODE) "
            strQuery += "  AND PORDMAST.ST_CODE                        = '" & Replace(StCode, "'", "''") & "' "
            ' These are whole-day bounds, from DateFrm at 00:00:00 to DateTo at 23:59:59. The
            ' dates are formatted by _genFun.GetDateString to match the TO_DATE mask.
            strQuery += "  AND PORDMAST.POD_DATE              >= TO_DATE ('" & _genFun.GetDateString(DateFrm, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            strQuery += "  AND PORDMAST.POD_DATE              <= TO_DATE ('" & _genFun.GetDateString(DateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            strQuery += "  AND PORDMAST.su_code                       IS NOT NULL "
            If itcode.Trim.Length > 0 Then
                strQuery += " and PORDDETL.it_code='" & Replace(itcode.Trim, "'", "''") & "'  And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            End If

            ' The UNION ALL branch is built only when at least one filter is non-empty. The first
            ' branch gets _Filter and _Filter1, and the second repeats the same selection with
            ' _Filter and _Filter2. So _Filter applies to both branches, while _Filter1 and
            ' _Filter2 each limit one branch.
            If (_Filter.Trim.Length > 0 Or _Filter1.Trim.Length > 0 Or _Filter2.Trim.Length > 0) Then
                If _Filter.Trim.Length > 0 Then
                    strQuery += _Filter
                End If
                If _Filter1.Trim.Length > 0 Then
                    strQuery += _Filter1
                End If
                strQuery += "  UNION ALL "
                strQuery += "  SELECT PORDMAST.PO_NO,   "
                If Oraclever = "10" Then
                    strQuery += "       (select DBMS_LOB.SUBSTR(wm_concat(P.IN_NO),3000,1)    FROM PORDDETL P WHERE P.POC_SLNO=pordmast.POC_SLNO  And Nvl(P.Poc_Cancel,'N') = 'N')IN_NO,"
                ElseIf Oraclever = "19" Then
                    strQuery += "      (select DBMS_LOB.SUBSTR(listagg( Distinct P.IN_NO,',') within group(order by IN_NO),3900,1) from PORDDETL P where P.POC_SLNO=pordmast.POC_SLNO And Nvl(P.Poc_Cancel,'N') = 'N')IN_NO,"
                Else
                    strQuery += "      (select DBMS_LOB.SUBSTR(listagg(P.IN_NO,',') within group(order by IN_NO),3900,1)  from PORDDETL P where P.POC_SLNO=pordmast.POC_SLNO And Nvl(P.Poc_Cancel,'N') = 'N' And rownum <= 570 )IN_NO,"
                End If
                strQuery += "    TRUNC(PORDMAST.POD_DATE) POD_DATE, "
                strQuery += "    PORDMAST.SU_CODE, "
                strQuery += "    PORDMAST.POC_TYPE,PORDMAST.POC_CLOSTYPE, "
                strQuery += "    PORDMAST.PO_APPR_USR, "
                strQuery += "    DECODE (NVL (PORDMAST.POC_TYPE, ''), 'P', 'Specific', 'S', 'Stock Order', 'O', 'Stock In Outlet', 'T', 'Stock In Store') TypeDesc, "
                strQuery += "    INITCAP (PORDMAST.POC_REPNAME) POC_REPNAME, "
                strQuery += "    PORDMAST.PON_AMOUNT, "
                strQuery += "    NVL (PORDMAST.POC_CANCEL, 'N') POC_CANCEL, "
                strQuery += "    NVL (PORDMAST.POC_REJECTED, 'N') POC_REJECTED, "
                strQuery += "    NVL (PORDMAST.POC_CLOSE, 'N') POC_CLOSE, "
                strQuery += "    pordmast.poc_slno, "
                strQuery += "    INITCAP (SUPPLIER.SUC_NAME) SUC_NAME, "
                strQuery += "    INITCAP (SUPPLIER.SUC_EMAIL) SUC_EMAIL, "
                strQuery += "    INITCAP (users.usc_name) usc_name, "
                strQuery += "    INITCAP (POC_DELIVERY) POC_DELIVERY, "
                strQuery += "    TO_CHAR (POD_VALIDUPTO, 'dd/MM/yyyy') POD_VALIDUPTO, "
                strQuery += "    DECODE ( SIGN ( DECODE (NVL (POD_VALIDUPTO, ''), '', 0, TRUNC (POD_VALIDUPTO) - TRUNC (SYSDATE))), -1, 'Expired', 0, '', TRUNC (POD_VALIDUPTO) - TRUNC (SYSDATE)) Expiry, "
                strQuery += "    POC_AMFROMSLNO, NVL (POC_PRIORTYPE, 'SM') POC_PRIORTYPE,nvl(POC_INFORMSUPPLIER ,'N') POC_INFORMSUPPLIER,nvl(PON_TOTAPPROVALSCOMP,0) TotalPOApproved,Nvl(Poc_Sendmail,'N') Poc_Sendmail, "
                strQuery += " Nvl(Pordmast.Poc_Workorder,'N') Poc_Workorder "
                strQuery += "  FROM PORDMAST, "
                strQuery += "    SUPPLIER, "
                strQuery += "    users "
                If itcode.Trim.Length > 0 Then
                    strQuery += " , PORDDETL "
                End If
                strQuery += "  WHERE (SUPPLIER.SU_CODE                     = PORDMAST.SU_CODE) "
                If itcode.Trim.Length > 0 Then
                    strQuery += "  AND PORDMAST.POC_SLNO                        = PORDDETL.POC_SLNO "
                End If
                strQuery += "  AND (users.us_CODE                          = PORDMAST.us_CODE) "
                strQuery += "  AND PORDMAST.ST_CODE                        = '" & Replace(StCode, "'", "''") & "' "
                strQuery += "  AND PORDMAST.POD_DATE              >= TO_DATE ('" & _genFun.GetDateString(DateFrm, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                strQuery += "  AND PORDMAST.POD_DATE              <= TO_DATE ('" & _genFun.GetDateString(DateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                strQuery += "  AND PORDMAST.su_code                       IS NOT NULL "
                If itcode.Trim.Length > 0 Then
                    ' In this branch the item code is bound as the command's single positional
                    ' parameter instead of being written into the text.
                    strQuery += " and PORDDETL.it_code = ?  And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
                    _OleDbCommand.Parameters.AddWithValue("?", itcode.Trim)
                End If
                If _Filter.Trim.Length > 0 Then
                    strQuery += _Filter
                End If
                If _Filter2.Trim.Length > 0 Then
                    strQuery += _Filter2
                End If

            End If
            ' This closes the derived table. The ordering uses the output column names: newest day
            ' first, then PO_NO descending within a day.
            strQuery += "  ) "
            strQuery += "ORDER BY trunc(POD_DATE) DESC, "
            strQuery += "  PO_NO DESC "
            _OleDbCommand.CommandText = strQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtList.Load(reader)
            End Using

            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
#End Region

#Region "Get Request Items"
    ''' <summary>
    ''' Returns the lines of requisition SrcSlno raised to a store that still have quantity to
    ''' supply, with item, category and store-stock details. The lines are filtered by approval type
    ''' and, optionally, by one item.
    ''' </summary>
    Public Function GetRequestItems(ByVal SrcSlno As String, ByVal St_Code As String, ByVal sApprovType As String, Optional ByVal sItemCode As String = "") As DataTable
        Dim strQuery As String = ""

        Dim dtList As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = "select * from ( SELECT STRMEDDETL.IT_CODE, "
            strQuery += "  STRMEDDETL.SRN_QTY, "
            strQuery += "  STRMEDDETL.SRC_SLNO, "
            strQuery += "  STRMEDDETL.SR_NO, "
            strQuery += "  STRMEDDETL.SRD_DATE, "
            strQuery += "  STRMEDDETL.SRC_CANCEL, "
            strQuery += "  STRMEDDETL.SRN_SUPQTY, "
            strQuery += "  STRMEDDETL.SRN_ORDER, "
            strQuery += "  STRMEDDETL.SRN_CANQTY, "
            ' BALQTY is requested minus supplied. Unlike the balance filter below, it does not
            ' subtract the cancelled quantity.
            strQuery += "  (STRMEDDETL.SRN_QTY - STRMEDDETL.SRN_SUPQTY) BALQTY, MEDDESC.ITC_DESC, "
            strQuery += "  NVL(MEDDESC.ITN_STRIP,0) ITN_STRIP, NVL(MEDDESC.ITN_PACK,0) ITN_PACK,MEDDESC.ITC_ALIAS, "
            ' A line without a UOM quantity reports SRN_QTY instead, and a category without a
            ' batch flag counts as batch-required.
            strQuery += "  NVL(STRMEDDETL.SRC_UOMTYPE,'N')SRC_UOMTYPE,NVL(STRMEDDETL.SRN_UOMQTY,STRMEDDETL.SRN_QTY)SRN_UOMQTY,NVL(MEDCATEGORY.MCC_BATCHRQD,'Y')MCC_BATCHRQD, "
            ' ROWSLNO numbers the rows 1, 2, 3 and so on in item-description order.
            strQuery += "  row_number() over (order by Meddesc.ITC_DESC) ROWSLNO, "
            ' BELOWREORDER is 'Y' when the store's minimum level exceeds the unsupplied quantity.
            ' For example, a minimum of 20 with 50 requested and 40 supplied gives 20 > 10, so
            ' 'Y'.
            strQuery += "  case when nvl(ITN_REMINLVL,0) > (STRMEDDETL.SRN_QTY - STRMEDDETL.SRN_SUPQTY) then 'Y'  else 'N' END AS BELOWREORDER"
            strQuery += "  FROM STRMEDDETL, STRMEDMAST,MEDCATEGORY,MEDDESC,pstmeddetl "
            strQuery += "  WHERE     (STRMEDDETL.SRC_SLNO = '" & Replace(SrcSlno, "'", "''") & "') "
            strQuery += "  AND SRC_REQTO = 'S' "
            strQuery += "  AND STRMEDMAST.SRC_SLNO = STRMEDDETL.SRC_SLNO "
            ' 'D' needs department authorisation 'Y', 'G' needs general authorisation 'Y', and 'N'
            ' needs neither. 'B' needs both, because the next DECODE also checks SRD_GENAUTH. Any
            ' other sApprovType makes this DECODE null, so no rows are returned.
            strQuery += "  AND DECODE ('" & Replace(sApprovType, "'", "''") & "', "
            strQuery += "             'D', STRMEDDETL.SRD_DEPAUTH, "
            strQuery += "             'G', STRMEDDETL.SRD_GENAUTH, "
            strQuery += "             'N', 'Y', "
            strQuery += "             'B', STRMEDDETL.SRD_DEPAUTH) = 'Y' "
            strQuery += " AND DECODE ('" & Replace(sApprovType, "'", "''") & "', 'B', STRMEDDETL.SRD_GENAUTH, 'Y') = 'Y' "
            ' Keeps only lines with quantity left after supplies and cancellations, with nulls
            ' counted as 0. For example, 10 requested, 4 supplied and 6 cancelled leaves 0, so the
            ' line is dropped.
            strQuery += " AND (NVL(STRMEDDETL.SRN_QTY,0))-(NVL(STRMEDDETL.SRN_SUPQTY,0)+(NVL(STRMEDDETL.SRN_CANQTY,0))) > 0 "
            strQuery += " AND MEDDESC.IT_CODE=STRMEDDETL.IT_CODE "
            strQuery += " AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE "
            strQuery += " AND pstmeddetl.IT_CODE=STRMEDDETL.IT_CODE "
            ' The store-stock row is matched on the destination hospital code, falling back to
            ' SDC_MHCODE when SRC_DESTMHCODE is null.
            strQuery += " AND pstmeddetl.PSC_MHCODE=nvl(STRMEDDETL.SRC_DESTMHCODE,STRMEDDETL.SDC_MHCODE) "
            strQuery += " AND pstmeddetl.ST_CODE(+)=STRMEDMAST.ST_CODE "

            ' A blank or all-space sItemCode skips the item filter; otherwise the untrimmed value
            ' is compared.
            If sItemCode.Trim() <> "" Then
                strQuery += " AND STRMEDDETL.IT_CODE='" & Replace(sItemCode, "'", "''") & "' "
            End If
            ' The outer query sorts by the ITC_DESC column of the derived table.
            strQuery += ") Order by  ITC_DESC"
            _OleDbCommand.CommandText = strQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtList.Load(reader)
            End Using

            Return dtList


        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
#End Region

#Region "Get REquest Items For Store"
    ''' <summary>
    ''' Returns every line of requisition SrcSlno raised to a store, with no approval, balance or
    ''' cancellation filter. Item details come from one scalar subquery on MEDDESC per column.
    ''' </summary>
    Public Function GetStoreRequestItems(ByVal SrcSlno As String, ByVal St_Code As String, ByVal sApprovType As String) As DataTable
        Dim strQuery As String = ""

        Dim dtList As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = " SELECT STRMEDDETL.IT_CODE, "
            strQuery += "       STRMEDDETL.SRN_QTY SRN_QTY , "
            strQuery += "       STRMEDDETL.SRC_SLNO, "
            strQuery += "       STRMEDDETL.SR_NO, "
            strQuery += "       STRMEDDETL.SRD_DATE, "
            strQuery += "       STRMEDDETL.SRC_CANCEL, "
            strQuery += "       STRMEDDETL.SRN_SUPQTY, "
            strQuery += "       STRMEDDETL.SRN_ORDER, "
            strQuery += "       STRMEDDETL.SRN_CANQTY, "
            strQuery += "       (STRMEDDETL.SRN_QTY - STRMEDDETL.SRN_SUPQTY) BALQTY ,(SELECT ITC_DESC FROM MEDDESC WHERE MEDDESC.IT_CODE = STRMEDDETL.IT_CODE) ITC_DESC, "
            ' Missing strip and pack counts come back as 0, and ITC_ALIAS is also defaulted to 0.
            ' An item code absent from MEDDESC gives null item columns but keeps the line.
            strQuery += "     (SELECT NVL(ITN_STRIP,0) FROM MEDDESC WHERE MEDDESC.IT_CODE = STRMEDDETL.IT_CODE) ITN_STRIP,(SELECT NVL(ITN_PACK,0) FROM MEDDESC WHERE MEDDESC.IT_CODE = STRMEDDETL.IT_CODE) ITN_PACK,(SELECT NVL(ITC_ALIAS,0) FROM MEDDESC WHERE MEDDESC.IT_CODE = STRMEDDETL.IT_CODE) ITC_ALIAS "
            strQuery += "  FROM STRMEDDETL, STRMEDMAST "
            strQuery += " WHERE     (STRMEDDETL.SRC_SLNO = '" & Replace(SrcSlno, "'", "''") & "') "
            strQuery += "       AND SRC_REQTO = 'S' "
            strQuery += "       AND STRMEDMAST.SRC_SLNO = STRMEDDETL.SRC_SLNO "

            _OleDbCommand.CommandText = strQuery
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtList.Load(reader)
            End Using
            Return dtList

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                             System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
#End Region

End Class
