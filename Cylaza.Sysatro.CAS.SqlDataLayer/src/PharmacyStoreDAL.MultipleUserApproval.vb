' Reads and maintains lookup and pharmacy data in an Oracle database through OLE DB: hospitals,
' active user groups, per-hospital request-approval assignments, a hospital-level stock-adjustment
' flag, medicines available for stock adjustment, and an item's recent purchase history. Almost
' every method opens its own connection from AppSettings, builds the SQL by concatenating text
' values with single quotes doubled, and disposes the command and connection in Finally. The
' approval save and delete each run one statement inside a transaction that commits on success and
' rolls back on error. On any exception a method writes a log entry with the current request URL
' and returns Nothing, "False" or False instead of throwing, so callers must test the result.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
Imports System.Web

Partial Public Class PharmacyStoreDAL

#Region " Hospitals "

    ''' <summary>
    ''' Returns every hospital's code and description, sorted by description, for use in lists where
    ''' a hospital is chosen.
    ''' </summary>
    Public Function GetHospitals() As DataTable

        Dim oAppSet As New AppSettings
        Dim dTable As DataTable
        Dim oCommand As New OleDb.OleDbCommand
        Dim oSqlCon As New OleDb.OleDbConnection
        Dim sqlTxt As String = ""
        oCommand = New OleDbCommand
        oSqlCon = New OleDbConnection
        dTable = New DataTable

        Try
            oSqlCon.ConnectionString = oAppSet.GetConnectionString
            oSqlCon.Open()
            oCommand.Connection = oSqlCon

            sqlTxt = " select MH_CODE, MHC_DESC  "
            sqlTxt += "  from MULTIHOSPITAL  "
            sqlTxt += "  order by MHC_DESC"

            oCommand.CommandText = sqlTxt
            ' The reader is closed by the Using block as soon as Load has copied all rows into the
            ' table.
            Using sdr As OleDbDataReader = oCommand.ExecuteReader
                dTable.Load(sdr)
            End Using

            Return dTable
        Catch ex As Exception

            ' The log text names the declaring class and the method, followed by the exception
            ' message and the raw URL of the current HTTP request.
            oAppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() _
                & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            ' Nothing signals failure, which is different from an empty table, where the query ran
            ' but found no hospitals.
            Return Nothing
        Finally
            ' Finally also runs after the Return in Try, so the connection is closed and disposed
            ' on both paths.
            oSqlCon.Close()
            oCommand.Dispose()
            oSqlCon.Dispose()
        End Try

    End Function
#End Region

#Region "User Group"
    ''' <summary>
    ''' Returns only user groups marked ACTIVE='Y', sorted by name; GRP_KEY is the value stored in
    ''' UGSRAPRLEVEL.
    ''' </summary>
    Public Function GetUserGroup() As DataTable

        Dim oAppSet As New AppSettings
        Dim dTable As DataTable
        Dim oCommand As New OleDb.OleDbCommand
        Dim oSqlCon As New OleDb.OleDbConnection
        Dim sqlTxt As String = ""
        oCommand = New OleDbCommand
        oSqlCon = New OleDbConnection
        dTable = New DataTable

        Try
            oSqlCon.ConnectionString = oAppSet.GetConnectionString
            oSqlCon.Open()
            oCommand.Connection = oSqlCon

            sqlTxt = " select GRP_KEY,USER_GROUP  "
            sqlTxt += " from USER_GROUP where ACTIVE='Y'  "
            sqlTxt += " order by USER_GROUP"

            oCommand.CommandText = sqlTxt
            Using sdr As OleDbDataReader = oCommand.ExecuteReader
                dTable.Load(sdr)
            End Using

            Return dTable
        Catch ex As Exception

            oAppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() _
                & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oSqlCon.Close()
            oCommand.Dispose()
            oSqlCon.Dispose()
        End Try

    End Function

#End Region

#Region "User Approval level"
    ''' <summary>
    ''' Inserts one approval-level row linking an approval code, module, hospital code and
    ''' user-group key. It returns the strings "True" or "False" rather than a Boolean. Each value
    ''' is trimmed before use, so every DTO property must be non-Nothing.
    ''' </summary>
    Public Function SaveMultipleUserApprvl(ByVal _storeParameterDto As StoreParameterDto) As String

        Dim sqlTrans As OleDbTransaction = Nothing
        Dim oAppSet As New AppSettings()
        Dim oCommand As New OleDb.OleDbCommand
        Dim oSqlCon As New OleDb.OleDbConnection
        Dim sqlTxt As String = ""
        Try
            oSqlCon.ConnectionString = oAppSet.GetConnectionString
            oSqlCon.Open()
            oCommand.Connection = oSqlCon

            ' The transaction is opened only after the connection opens; an earlier failure leaves
            ' sqlTrans as Nothing, which the Catch checks.
            sqlTrans = oSqlCon.BeginTransaction()
            oCommand.Transaction = sqlTrans


            With _storeParameterDto
                sqlTxt = " INSERT INTO UGSRAPRLEVEL (SR_APRLVL, "
                sqlTxt += "                         CMODULE, "
                sqlTxt += "                         MH_CODE , "
                sqlTxt += "                        GRP_KEY "
                sqlTxt += "             ) "
                ' Single quotes are doubled so the value stays inside its literal, e.g. " O'Neil "
                ' is trimmed and becomes 'O''Neil'.
                sqlTxt += "     VALUES ('" & .UGSRAPRLEVEL_SR_APRLVL.Trim().Replace("'", "''") & "', "
                sqlTxt += "              '" & .UGSRAPRLEVEL_CMODULE.Trim().Replace("'", "''") & "', "
                sqlTxt += "              '" & .UGSRAPRLEVEL_MHCODE.Trim().Replace("'", "''") & "', "
                sqlTxt += "              '" & .UGSRAPRLEVEL_GRPKEY.Trim().Replace("'", "''") & "' "
                sqlTxt += "           ) "


                oCommand.CommandText = sqlTxt
                oCommand.ExecuteNonQuery()

            End With
            ' The commit comes before the close; Finally disposes the command and connection
            ' whether the insert succeeded or not.
            sqlTrans.Commit()
            oSqlCon.Close()

            Return "True"
        Catch ex As Exception
            ' A rollback happens only when a transaction was started, so a failure during Open
            ' goes straight to logging.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            oAppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() _
               & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return "False"
        Finally
            oCommand.Dispose()
            oSqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the approval assignments for one hospital code, joined to the user-group name and the
    ''' hospital description and alias. Rows whose group or hospital has no match in the joined
    ''' tables are left out.
    ''' </summary>
    Public Function GetMultipleUserApprvl(Optional ByVal mhcode As String = "") As DataTable

        Dim oAppSet As New AppSettings
        Dim dTable As DataTable
        Dim oCommand As New OleDb.OleDbCommand
        Dim oSqlCon As New OleDb.OleDbConnection
        Dim sqlTxt As String = ""
        oCommand = New OleDbCommand
        oSqlCon = New OleDbConnection
        dTable = New DataTable

        Try
            oSqlCon.ConnectionString = oAppSet.GetConnectionString
            oSqlCon.Open()
            oCommand.Connection = oSqlCon


            ' DECODE turns the stored code into a label: 'SS' gives 'Store to store request', 'OS'
            ' gives 'Outlet to store request', and any other code gives NULL.
            sqlTxt = "SELECT DECODE(UGSRAPRLEVEL.SR_APRLVL,'SS','Store to store request','OS','Outlet to store request')SR_APRLVL, "
            sqlTxt += "  U.USER_GROUP, "
            sqlTxt += "  MULTIHOSPITAL.MHC_DESC, "
            sqlTxt += "  UGSRAPRLEVEL.MH_CODE MHCODE, "
            sqlTxt += "  UGSRAPRLEVEL.CMODULE, "
            ' The raw code is also returned as aprcode, so a caller can pass the exact stored
            ' values back to DeleteMultipleUserApprvl.
            sqlTxt += "  UGSRAPRLEVEL.SR_APRLVL aprcode, "
            sqlTxt += "  UGSRAPRLEVEL.GRP_KEY, "
            sqlTxt += "  MULTIHOSPITAL.MHC_ALIAS "
            sqlTxt += " FROM UGSRAPRLEVEL, "
            sqlTxt += "  USER_GROUP U, "
            sqlTxt += "  MULTIHOSPITAL "
            sqlTxt += " WHERE UGSRAPRLEVEL.MH_CODE            ='" & mhcode.Trim().Replace("'", "''") & "'"
            sqlTxt += " AND UGSRAPRLEVEL.GRP_KEY=U.GRP_KEY "
            sqlTxt += " AND UGSRAPRLEVEL.MH_CODE =MULTIHOSPITAL.MH_CODE"

            oCommand.CommandText = sqlTxt
            Using sdr As OleDbDataReader = oCommand.ExecuteReader
                dTable.Load(sdr)
            End Using

            Return dTable
        Catch ex As Exception

            oAppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() _
               & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oSqlCon.Close()
            oCommand.Dispose()
            oSqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Deletes the approval rows that match all four values (module, group key, hospital code and
    ''' approval code) inside a transaction. ExecuteNonQuery's row count is ignored, so a delete
    ''' that matches no rows still commits and returns True.
    ''' </summary>
    Public Function DeleteMultipleUserApprvl(ByVal storeParameter As StoreParameterDto) As Boolean

        Dim sqlTrans As OleDbTransaction = Nothing
        Dim oAppSet As New AppSettings()
        Dim oCommand As New OleDbCommand
        Dim oSqlCon As New OleDb.OleDbConnection
        Dim sqlTxt As String = ""
        Try
            oSqlCon.ConnectionString = oAppSet.GetConnectionString
            oSqlCon.Open()

            oCommand.Connection = oSqlCon
            sqlTrans = oSqlCon.BeginTransaction()
            oCommand.Transaction = sqlTrans
            With storeParameter
                sqlTxt = "  DELETE FROM UGSRAPRLEVEL where CMODULE='" & .UGSRAPRLEVEL_CMODULE.Trim().Replace("'", "''") & "'" _
                      & " and GRP_KEY='" & .UGSRAPRLEVEL_GRPKEY.Trim().Replace("'", "''") & "' and MH_CODE='" & .UGSRAPRLEVEL_MHCODE.Trim().Replace("'", "''") & "' and SR_APRLVL='" & .UGSRAPRLEVEL_SR_APRLVL.Trim().Replace("'", "''") & "'"

                oCommand.CommandText = sqlTxt
                oCommand.ExecuteNonQuery()

            End With
            sqlTrans.Commit()
            oSqlCon.Close()

            Return True
        Catch ex As Exception
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            oAppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() _
               & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return "False"
        Finally
            oCommand.Dispose()
            oSqlCon.Dispose()
        End Try

    End Function
#End Region

#Region "Get Stock Adj Parameter From Hospital"

    ''' <summary>
    ''' Returns the HOC_StockAdjValue flag from the hospital table, with NULL turned into 'N'.
    ''' ExecuteScalar reads only the first column of the first row, so only one hospital row is
    ''' consulted; an empty table gives Nothing.
    ''' </summary>
    Public Function GetHOCStockAdjvalParam() As String

        Dim sqlTxt As String = ""
        Dim dt As String = ""
        Try
            ' Unlike the other methods, this one uses the class-level connection, command and
            ' settings members, and it disposes those shared members in Finally.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon
            sqlTxt = " select nvl(HOC_StockAdjValue,'N') HOC_StockAdjValue from hospital "
            _OleDbCommand.CommandText = sqlTxt
            dt = _OleDbCommand.ExecuteScalar
            Return dt

        Catch ex As Exception

            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() _
                & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


#End Region

#Region "GetMedicine For Stock Adjustment"

    ''' <summary>
    ''' Finds up to 50 active, stockable medicines stocked in store stcode, sorted by description,
    ''' together with tax, unit, manufacturer and on-hand quantity. Supplier and extra filters are
    ''' applied according to the pharmacy parameters of the store in the current session.
    ''' </summary>
    Public Function GetMedicineFrStkAdj(ByVal stcode As String, Optional sFilter As String = "", Optional SuCode As String = "") As DataTable

        Dim oCommand As New OleDb.OleDbCommand
        Dim oSqlCon As New OleDb.OleDbConnection
        Dim oAppSet As New AppSettings()
        Dim sqlTxt As String = ""
        Dim dtblByWard As DataTable
        dtblByWard = New DataTable
        Try
            oSqlCon.ConnectionString = oAppSet.GetConnectionString
            oSqlCon.Open()
            oCommand.Connection = oSqlCon

            Dim dtblpharm As New DataTable
            sqlTxt = "select NVL(PSTPARAM.PSC_GRNNONSTOCKABLE,'N') PSC_GRNNONSTOCKABLE," _
             & " NVL(PSTPARAM.PSC_SUPP_ITEM,'N') PSC_SUPP_ITEM from PSTPARAM "

            ' The parameter row is chosen by the Session values "StoreCounter" and "HoCode", not
            ' by the stcode argument.
            sqlTxt += " where ST_CODE ='" & HttpContext.Current.Session("StoreCounter") & "' and PSTPARAM.PSC_MHCODE ='" & HttpContext.Current.Session("HoCode") & "'"
            oCommand.CommandText = sqlTxt
            Using sdr As OleDbDataReader = oCommand.ExecuteReader
                dtblpharm.Load(sdr)
            End Using


            sqlTxt = "  SELECT MEDDESC.ITC_DESC, NVL(MEDDESC.ITC_MRPLESS_STOCKVAL,'N') ITC_MRPLESS_STOCKVAL, "
            sqlTxt += "         MEDDESC.IT_CODE, "
            sqlTxt += "         MEDDESC.ITC_ALIAS, "
            sqlTxt += "        nvl(MEDDESC.ITN_LPRATE,0) ITN_LPRATE, "
            sqlTxt += "         MEDDESC.TX_CODE, "
            sqlTxt += "         MEDDESC.ITN_STRIP, "
            ' BoxQty multiplies strips by packs, with NULLs treated as zero: 10 strips and 15
            ' packs give 150, and a missing strip count gives 0.
            sqlTxt += "         MEDDESC.ITN_PACK,(NVL(MEDDESC.ITN_STRIP,0) * NVL(MEDDESC.ITN_PACK,0)) BoxQty, "
            sqlTxt += "         MEDDESC.ITC_SALTAX, "
            sqlTxt += "         MEDDESC.ITN_MRPACK, "
            sqlTxt += "        nvl(MEDDESC.ITN_MRP,0) ITN_MRP, "
            sqlTxt += "         TAX.TXC_DESC, "
            sqlTxt += "         TAX.TXN_PURPER, "
            sqlTxt += "         TAX.TXN_SALPER, "
            sqlTxt += "         MEDCATEGORY.MCC_STOCKABLE, "
            sqlTxt += "        nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD, "
            sqlTxt += "         MEDDESC.ITC_MRPTYPE, "
            sqlTxt += "         MEDDESC.ITC_PURTYPE, "
            sqlTxt += "         MEDDESC.ITC_FRETYPE, "
            sqlTxt += "         MEDCATEGORY.MCC_ALIAS, "
            sqlTxt += "         PSTMEDDETL.ITN_QOH, "
            sqlTxt += "         MEDDESC.MC_CODE, "
            sqlTxt += "         UOM.UNC_ALIAS,  UOM.UNC_DESC,"
            sqlTxt += "                  MEDDESC.UN_CODE, "
            sqlTxt += "       nvl(MEDDESC.ITN_ORIGINALMRP,0) ITN_ORIGINALMRP, "
            sqlTxt += "         ITC_LPTAX, "
            sqlTxt += "         MEDDESC.MF_CODE, "
            sqlTxt += "        initcap( MEDMANUF.MFC_DESC) MFC_DESC ,   initcap( MEDMANUF.MFC_ALIAS) MFC_ALIAS ,MEDDESC.ITC_STRENGTH,nvl(ITN_MARGIN,0) ITN_MARGIN "
            sqlTxt += "    FROM MEDDESC, "
            sqlTxt += "         PSTMEDDETL, "
            sqlTxt += "         TAX, "
            sqlTxt += "         MEDCATEGORY, "
            sqlTxt += "         UOM, "
            sqlTxt += "         medmanuf "
            sqlTxt += "   WHERE     (TAX.TX_CODE = MEDDESC.TX_CODE) "
            sqlTxt += "         AND MEDDESC.UN_CODE = UOM.UN_CODE "
            sqlTxt += "         AND (MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE) "
            ' The (+) outer join keeps medicines that have no PSTMEDDETL row for this store, and
            ' those come back with ITN_QOH as NULL. The store condition is part of the join for
            ' the same reason.
            sqlTxt += "         AND (MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE(+)) "
            sqlTxt += "         AND ( (MEDDESC.ITC_STATUS = 'Y') AND (MEDCATEGORY.MCC_STOCKABLE = 'Y')) "
            sqlTxt += "         and MEDDESC.MF_CODE=MEDMANUF.MF_CODE(+) "
            sqlTxt += "         AND pstmeddetl.st_code(+) = '" & stcode.Trim().Replace("'", "''") & "' "
            ' Only items listed in MEDSTORE for the same store are eligible.
            sqlTxt += "         AND MEDDESC.it_code IN (SELECT medstore.it_code "
            sqlTxt += "                                   FROM medstore "
            sqlTxt += "                                  WHERE medstore.st_code = '" & stcode.Trim().Replace("'", "''") & "') "

            ' PSC_SUPP_ITEM chooses the supplier filter when a supplier code is given: 'Y' limits
            ' items to the manufacturers linked to that supplier in SUPDETL, 'S' limits them to
            ' the items listed for the supplier in ITEMSUPPLIER, and any other value adds no
            ' supplier filter.
            If dtblpharm.Rows.Count > 0 AndAlso dtblpharm.Rows(0)("PSC_SUPP_ITEM") = "Y" AndAlso Len(Trim(SuCode)) > 0 Then
                sqlTxt = sqlTxt & " and MEDDESC.MF_CODE IN (SELECT MF_CODE FROM SUPDETL WHERE SU_CODE = '" & Trim(SuCode).Replace("'", "''") & "') "
            ElseIf dtblpharm.Rows.Count > 0 AndAlso dtblpharm.Rows(0)("PSC_SUPP_ITEM") = "S" AndAlso Len(Trim(SuCode)) > 0 Then
                sqlTxt = sqlTxt & " and MEDDESC.IT_CODE IN (SELECT IT_CODE FROM ITEMSUPPLIER WHERE SU_CODE = '" & Trim(SuCode).Replace("'", "''") & "') "
            End If

            ' When no parameter row exists or PSC_GRNNONSTOCKABLE is 'N', the stockable-category
            ' condition is appended again.
            If dtblpharm.Rows.Count = 0 OrElse dtblpharm.Rows(0)("PSC_GRNNONSTOCKABLE") = "N" Then
                sqlTxt += " AND (MEDCATEGORY.MCC_STOCKABLE = 'Y') "
            End If

            ' sFilter is added unchanged after AND, so it must be a complete SQL condition written
            ' against the table names in the inner query.
            If sFilter.Length > 0 Then
                sqlTxt += " AND " & sFilter.Trim()
            End If
            sqlTxt += " ORDER BY MEDDESC.ITC_DESC ASC"
            ' Wrapping the ordered query before applying ROWNUM makes the limit keep the first 50
            ' rows by description; ROWNUM in the inner WHERE would cut off rows before sorting.
            sqlTxt = "SELECT * FROM (" & sqlTxt & ") WHERE ROWNUM <= 50"


            oCommand.CommandText = sqlTxt
            Using sdr As OleDbDataReader = oCommand.ExecuteReader
                dtblByWard.Load(sdr)
            End Using

            Return dtblByWard

        Catch ex As Exception

            oAppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() _
                & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCommand.Dispose()
            oSqlCon.Dispose()
        End Try
    End Function

#End Region
#Region "Get LastThree Purchase Details"
    ''' <summary>
    ''' Returns an item's purchase history: its seven most recent purchase lines, or, when
    ''' ForBatchCheck is set, totals for its latest qualifying purchase.
    ''' </summary>
    Public Function GetlastThreePurchaseDetailsGRN(ByVal ItmCode As String, Optional ForBatchCheck As Boolean = False) As DataTable

        Dim dTable As DataTable
        Dim oCommand As New OleDb.OleDbCommand
        Dim oSqlCon As New OleDb.OleDbConnection
        Dim oAppSet As New AppSettings
        Dim sqlTxt As String = ""
        Dim sqlTxt1 As String = ""
        dTable = New DataTable

        Try
            oSqlCon.ConnectionString = oAppSet.GetConnectionString
            oSqlCon.Open()
            oCommand.Connection = oSqlCon

            ' Finds the latest purchase serial for the item among non-cancelled, non-offer lines
            ' that have a positive rate and quantity; MAX returns NULL when there are none.
            sqlTxt = " SELECT MAX (PUC_SLNO) "
            sqlTxt += "  FROM purdetl "
            sqlTxt += " WHERE it_code = '" & ItmCode.Trim().Replace("'", "''") & "' and pdc_cancel='N'"
            sqlTxt += "    AND NVL(PDN_RATE,0)>0 and NVL(PDN_QTY,0)>0 "
            sqlTxt += "    AND NVL(PDC_OFFERITEM,'N')='N' "
            oCommand.CommandText = sqlTxt
            Dim SlNo As Object = Nothing
            SlNo = oCommand.ExecuteScalar
            ' When there is no usable serial, the batch check falls through to the history query
            ' below.
            If ForBatchCheck = True Then
                If IsNothing(SlNo) = False AndAlso SlNo IsNot DBNull.Value AndAlso Len(Trim(SlNo)) > 0 Then
                    sqlTxt = "SELECT MAX(PDN_STVAL) stkvalue, "
                    sqlTxt += "  NVL(MAX(ITN_MRP),0) MRP, "
                    sqlTxt += "  NVL(MAX(ITN_ORIGINALMRP),0) ORGMRP, "
                    sqlTxt += "  SUM(NVL(pdn_Free, 0)) free "
                    sqlTxt += "FROM purdetl "
                    ' Replacing commas with "','" turns a comma-separated value into an IN list,
                    ' e.g. P7,P9 becomes ('P7','P9'); the single MAX value becomes a one-item
                    ' list.
                    sqlTxt += "WHERE puc_slno IN ('" & Trim(SlNo).Replace(",", "','") & "') "
                    ' The HAVING clause can drop the single aggregate row, so the returned table
                    ' may be empty even though a serial was found.
                    sqlTxt += " AND it_code = '" & ItmCode.Replace("'", "''") & "' AND NVL(PDC_OFFERITEM,'N')='N' having nvl(MAX(PDN_RATE),0)>0 and NVL(sum(PDN_QTY),0) >0 "
                    oCommand.CommandText = sqlTxt
                    Using sdr As OleDbDataReader = oCommand.ExecuteReader
                        dTable.Load(sdr)
                    End Using
                    Return dTable
                End If
            End If

            ' ROW_NUMBER numbers the combined rows by purchase day, newest first; rows with the
            ' same day have no fixed order among themselves.
            sqlTxt = "SELECT * FROM ("
            sqlTxt += "  SELECT ROW_NUMBER() OVER (ORDER BY day desc) rownumber, slno,"
            sqlTxt += "  RATES,MRP,ORGMRP,STKVALUE,"
            sqlTxt += "  PARTY,Day,DOC,BILL,QTY,FREE,PURCHTYPE,freeType,ITC_BATCHNO,ITD_EXPDATE,SUPLIER"
            sqlTxt += "  FROM ("
            sqlTxt += "  SELECT"
            sqlTxt += "  a.puc_slno slno,"
            sqlTxt += "  b.pdn_rate rates,"
            sqlTxt += "  nvl(b.itn_mrp,0) mrp,"
            sqlTxt += "  nvl(b.itn_originalmrp,0) orgmrp,"
            sqlTxt += "  b.pdn_stval stkvalue,"
            sqlTxt += "  a.su_code party,"
            sqlTxt += "  trunc(a.pud_date) day,"
            sqlTxt += "  a.pu_no doc,"
            sqlTxt += "  a.puc_billno bill,"
            sqlTxt += "  b.pdn_qty qty,"
            sqlTxt += "  nvl(b.pdn_free,0) free,"
            ' The type label appears only when there is no free quantity: with free 0 and
            ' itc_purtype 'P' the result is 'Pack', while with free 2 DECODE has no match and
            ' returns NULL.
            sqlTxt += "  DECODE(nvl(b.pdn_free,0),0,DECODE(nvl(b.itc_purtype,''),'N','No','P','Pack','B','Box') ) purchtype,"
            sqlTxt += "   DECODE(nvl(b.pdn_free,0),0,DECODE(nvl(b.itc_fretype,''),'N','No','P','Pack','B','Box') ) freetype,"
            sqlTxt += "    b.itc_batchno,"
            sqlTxt += "    b.itd_expdate,"
            sqlTxt += "   ("
            sqlTxt += "      SELECT"
            sqlTxt += "         supplier.suc_name"
            sqlTxt += "         FROM"
            sqlTxt += "        supplier"
            sqlTxt += "       WHERE"
            sqlTxt += "    supplier.su_code = a.su_code"
            sqlTxt += "   ) suplier"
            sqlTxt += "          FROM"
            sqlTxt += "  purmast a,"
            sqlTxt += "  purdetl b"
            sqlTxt += "          WHERE"
            sqlTxt += "    a.puc_slno = b.puc_slno"
            sqlTxt += "     AND   b.it_code = '" & ItmCode.Replace("'", "''") & "'"
            sqlTxt += "     AND   nvl(b.pdc_offeritem,'N') = 'N'"
            ' UNION ALL adds rows from purdetl_migration, which have no master row, so doc holds
            ' the serial and bill is empty. Unlike the serial lookup, neither branch filters on
            ' cancellation, rate or quantity.
            sqlTxt += "            UNION ALL "
            sqlTxt += "  SELECT"
            sqlTxt += "    b.puc_slno AS slno,"
            sqlTxt += "    b.pdn_rate AS rates,"
            sqlTxt += "    nvl(b.itn_mrp,0) AS mrp,"
            sqlTxt += "    nvl(b.itn_originalmrp,0) AS orgmrp,"
            sqlTxt += "    b.pdn_stval AS stkvalue,"
            sqlTxt += "    b.su_code AS party,"
            sqlTxt += "    trunc(b.pud_date) AS day,"
            sqlTxt += "    b.PUC_SLNO doc,"
            sqlTxt += "    '' bill,"
            sqlTxt += "    b.pdn_qty AS qty,"
            sqlTxt += "    nvl(b.pdn_free,0) AS free,"
            sqlTxt += "    DECODE(nvl(b.pdn_free,0),0,DECODE(nvl(b.itc_purtype,''),'N','No','P','Pack','B','Box') ) AS purchtype,"
            sqlTxt += "   DECODE(nvl(b.pdn_free,0),0,DECODE(nvl(b.itc_fretype,''),'N','No','P','Pack','B','Box') ) AS freetype,"
            sqlTxt += "   b.itc_batchno,"
            sqlTxt += "   b.itd_expdate,"
            sqlTxt += "   ("
            sqlTxt += "        SELECT"
            sqlTxt += "   supplier.suc_name"
            sqlTxt += "   FROM"
            sqlTxt += "   supplier"
            sqlTxt += "   WHERE"
            sqlTxt += "   supplier.su_code = b.su_code"
            sqlTxt += "   ) AS suplier"
            sqlTxt += "     FROM"
            sqlTxt += "  purdetl_migration b"
            sqlTxt += "      WHERE"
            sqlTxt += "      b.it_code = '" & ItmCode.Replace("'", "''") & "'"
            sqlTxt += "   AND   nvl(b.pdc_offeritem,'N') = 'N'"
            sqlTxt += "      ORDER BY"
            sqlTxt += "      Day DESC"
            ' Keeps at most seven rows, numbered 1 to 7, in newest-first order.
            sqlTxt += "   ) ) WHERE rownumber<=7"
            oCommand.CommandText = sqlTxt
            Using sdr As OleDbDataReader = oCommand.ExecuteReader
                dTable.Load(sdr)
            End Using

            Return dTable

        Catch ex As Exception

            oAppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() _
                & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCommand.Dispose()
            oSqlCon.Dispose()
        End Try

    End Function
#End Region
End Class
