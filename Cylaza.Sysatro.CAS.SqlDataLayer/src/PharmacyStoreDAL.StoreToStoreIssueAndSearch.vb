' Runs read-only Oracle queries over OLE DB for pharmacy store screens and returns each result as
' a DataTable. The screens covered are store-to-store issue details, item names, medicine group
' and category lookups, purchase-return print headers, store-issue search grids and store stock
' for requests. Most methods reuse the class-level _sqlCon and _OleDbCommand. Each of those
' methods sets the connection string, opens, runs one query and disposes both in Finally, so two
' calls on one instance must not run at the same time. GetItemName and MedStockFromStore build
' their own connection and command instead. On any exception a method logs through SaveTextToFile
' and returns Nothing rather than an empty table, so callers must test for Nothing.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class PharmacyStoreDAL

#Region "Store To Store Issue"

    ''' <summary>
    ''' Loads every line of one issue (SicSlno), joined to item, category, outlet, store, rack,
    ''' manufacturer and request data. The (+) marks are Oracle outer joins, so those lookups may be
    ''' null. amountType "M" prices AMOUNT at MRP and any other value at purchase rate.
    ''' </summary>
    Public Function GetStoreToStoreIssueDetails(ByVal SicSlno As String, Optional ByVal ST_CODE As String = "", Optional ByVal amountType As String = "M") As DataTable
        Dim sqlStr As String = ""
        Dim Dt As New DataTable()

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon


            ' BALQTY is the store's quantity on hand less the issued quantity; for example
            ' SIN_STQOH 100 and SIN_QTY 30 give 70.
            sqlStr = "SELECT SISMEDMAST.SI_NO,store.STC_DESC, "
            sqlStr &= "  MEDCATEGORY.MCC_ALIAS MEDCAT, "
            sqlStr &= "  SISMEDMAST.SIC_SLNO, "
            sqlStr &= "  SISMEDMAST.OU_CODE, "
            sqlStr &= "  (SISMEDDETL.SIN_STQOH - SISMEDDETL.SIN_QTY ) BALQTY, "
            ' AMOUNT is a line total; with MRP 12.5 and quantity 4, "M" yields 50.
            If (amountType = "M") Then
                sqlStr &= "(SISMEDDETL.ITN_MRP*SISMEDDETL.SIN_QTY)AMOUNT, "
            Else
                sqlStr &= "(SISMEDDETL.ITN_PRATE*SISMEDDETL.SIN_QTY)AMOUNT, "
            End If

            sqlStr &= "  SISMEDMAST.SR_NO, "
            sqlStr &= "  SISMEDMAST.SIC_ISSUEDBY, "
            sqlStr &= "  SISMEDMAST.SIC_RECVDBY, "
            sqlStr &= "  SISMEDMAST.SIN_AMOUNT, "

            sqlStr &= "  SISMEDDETL.IT_CODE, "
            sqlStr &= "  SISMEDDETL.ITC_BATCHNO BATCHNO, "
            sqlStr &= "  SISMEDDETL.ITC_DOCNO, "
            sqlStr &= "  SISMEDDETL.ITC_DOCTYPE, "
            sqlStr &= "  SISMEDDETL.ITC_MRPTYPE, "
            sqlStr &= "  SISMEDDETL.ITC_PURTYPE, "
            sqlStr &= "  SISMEDDETL.ITC_SLNO, "
            sqlStr &= "  SISMEDDETL.ITD_DOCDT, "
            sqlStr &= "  SISMEDDETL.ITN_MRP MRP, "
            sqlStr &= "  SISMEDDETL.ITD_EXPDATE EXPDATE, "
            sqlStr &= "  SISMEDDETL.ITN_ORIGINALMRP, "
            sqlStr &= "  SISMEDDETL.ITN_PACK, "
            sqlStr &= "  SISMEDDETL.ITN_PRATE, "
            sqlStr &= "  SISMEDDETL.ITN_STRIP, "
            sqlStr &= "  SISMEDDETL.ITN_STRIP * SISMEDDETL.ITN_PACK QtyInBox, "
            sqlStr &= "  SISMEDDETL.PDN_BARCODE, "
            sqlStr &= "  SISMEDDETL.SIN_QOH, "
            sqlStr &= "  SISMEDDETL.SIN_QTY ISSUEDQTY, "
            sqlStr &= "  SISMEDDETL.SIN_STQOH, "
            sqlStr &= "  SISMEDDETL.TX_CODE, "
            sqlStr &= "  SISMEDDETL.SU_CODE, "
            sqlStr &= "  SISMEDDETL.SIN_BCLQOH, "
            sqlStr &= "  SISMEDDETL.SIN_BCQOH, "
            sqlStr &= "  SISMEDDETL.SIN_LQOH, "
            sqlStr &= "  OUTLET.OUC_DESC, "
            sqlStr &= "  MEDDESC.ITC_DESC ITEMNAME, "
            sqlStr &= "  SISMEDMAST.SID_DATE, "
            sqlStr &= "  SISMEDMAST.SIC_MANINNO, "
            sqlStr &= "  SISMEDMAST.SRD_DATE, "
            sqlStr &= "  STRMEDMAST.SR_NO INDENTNO, "
            ' A scalar subquery gives the request number linked through SISMEDMAST.SR_NO. It
            ' yields null when no request matches.
            sqlStr &= "  (SELECT STRMEDMAST.SR_NO "
            sqlStr &= "  FROM STRMEDMAST "
            sqlStr &= "  WHERE SISMEDMAST.SR_NO=STRMEDMAST.SRC_SLNO(+) "
            sqlStr &= "  ) ReqNo, "
            sqlStr &= "  PSTMEDDETL.ITN_QOH Qoh, "
            sqlStr &= "  NVL(SISMEDMAST.SIC_CANCEL,'N') SIC_CANCEL, "
            sqlStr &= "  SISMEDMAST.SIC_DESTSTCODE, "
            sqlStr &= "  SISMEDMAST.SIC_DESTMHCODE,MULTIHOSPITAL.MHC_DESC, "
            ' STNAME is resolved from PSTPARAM using the destination store code.
            sqlStr &= "  (SELECT PSC_DESC "
            sqlStr &= "  FROM PSTPARAM "
            sqlStr &= "  WHERE PSTPARAM.ST_CODE=SISMEDMAST.SIC_DESTSTCODE "
            sqlStr &= "  ) STNAME,medcategory.MCC_BATCHRQD BATCHRQD,SISMEDDETL.SIC_UOMTYPE,SISMEDDETL.SIN_UOMQTY,SISMEDDETL.SIN_QTY ISSUEDQTY, "
            sqlStr &= " MEDDESC.ITC_ALIAS,PSRACKMAST.RKC_DESC,MEDMANUF.MFC_DESC "
            sqlStr &= " FROM SISMEDMAST, "
            sqlStr &= "  SISMEDDETL, "
            sqlStr &= "  OUTLET, "
            sqlStr &= "  MEDDESC, "
            sqlStr &= "  STRMEDDETL, "
            sqlStr &= "  STRMEDMAST, "
            sqlStr &= "  PSTMEDDETL, "
            sqlStr &= "  medcategory,store,MULTIHOSPITAL,PSRACKMAST ,MEDMANUF "
            sqlStr &= " WHERE SISMEDMAST.SIC_SLNO  = SISMEDDETL.SIC_SLNO "
            sqlStr &= "  AND SISMEDMAST.OU_CODE     = OUTLET.OU_CODE(+) "
            sqlStr &= "  AND MEDDESC.IT_CODE        = SISMEDDETL.IT_CODE "
            sqlStr &= "  AND meddesc.mc_code        = medcategory.MC_CODE(+) "
            sqlStr &= "  AND STRMEDDETL.SRC_SLNO(+) = sismeddetl.sr_no "
            sqlStr &= "  AND strmeddetl.it_code(+)  = SISMEDDETL.it_code "
            sqlStr &= "  AND STRMEDDETL.SRC_SLNO    = STRMEDMAST.SRC_SLNO(+) "
            sqlStr &= "     AND SISMEDMAST.ST_CODE =store.ST_CODE(+) "
            sqlStr &= "     AND SISMEDMAST.SIC_DESTMHCODE=MULTIHOSPITAL.MH_Code(+) "
            sqlStr &= "       AND SISMEDMAST.SIC_SLNO = ? "
            ' PSTMEDDETL is an inner join filtered by the second parameter, or by the issuing
            ' store when none is given. Issue lines appear only for items that have a stock row
            ' in that store.
            sqlStr &= "   AND PSTMEDDETL.IT_CODE     = SISMEDDETL.IT_CODE "
            sqlStr &= "   AND PSTMEDDETL.RK_CODE     = PSRACKMAST.RK_CODE(+) "
            sqlStr &= "       AND PSTMEDDETL.ST_CODE = NVL(?, SISMEDMAST.ST_CODE) "
            sqlStr &= "   AND MEDDESC.MF_CODE=MEDMANUF.MF_CODE(+)  "
            _OleDbCommand.CommandText = sqlStr
            ' OLE DB binds "?" by position, so the issue number must be added before the store
            ' code to match their order in the text. Null arguments are passed as empty strings.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(SicSlno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(ST_CODE, ""))
            ' The reader is closed by Using before the Finally disposes the shared command and
            ' connection.
            Using drReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(drReader)
            End Using
            Return Dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, signals failure; the error text includes the current
            ' request URL.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the description row(s) for one item code. It uses its own connection, command and
    ''' AppSettings instance, not the shared fields.
    ''' </summary>
    Public Function GetItemName(ByVal Itemcode As String) As DataTable
        Dim Dt As New DataTable()
        Dim SqlConn As New OleDbConnection()
        Dim SqlCmd As New OleDbCommand()
        Dim app = New AppSettings()
        Dim sqlStr As String = ""
        Try
            SqlConn.ConnectionString = app.GetConnectionString()
            SqlConn.Open()
            SqlCmd.Connection = SqlConn
            sqlStr = sqlStr & "select itc_desc from meddesc where it_code=?"
            SqlCmd.CommandText = sqlStr
            ' The code is trimmed so that padded input still matches it_code.
            SqlCmd.Parameters.AddWithValue("?", Trim(Itemcode))
            Using dr As OleDbDataReader = SqlCmd.ExecuteReader()
                Dt.Load(dr)
            End Using
            Return Dt
        Catch ex As Exception
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function


#Region "Categories Page"

    ''' <summary>
    ''' Lists active medicine groups, where a null status counts as inactive, optionally filtered by
    ''' text. It returns at most 50 rows sorted by description.
    ''' </summary>
    Public Function GetMedicineGroups(Optional ByVal SearchVal As String = "") As DataTable
        Dim sqlstr As String = ""
        Dim dt As New DataTable()

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            sqlstr = " select MGC_DESC,MG_CODE,MGC_ALIAS from medgroup WHERE NVL(MGC_STATUS,'N')='Y'  "

            ' A blank or whitespace-only search skips the filter and adds no parameters. Otherwise
            ' the trimmed, upper-cased text is bound twice, once for each placeholder. For
            ' example, " para " becomes "PARA" and matches '%PARA%' in either the description or
            ' the alias.
            If Len(Trim(SearchVal)) > 0 Then
                sqlstr += "AND (upper(MGC_DESC) like '%' || ? || '%' or upper(MGC_ALIAS) like '%' || ? || '%' )"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(SearchVal).ToUpper)
                _OleDbCommand.Parameters.AddWithValue("?", Trim(SearchVal).ToUpper)
            End If

            sqlstr += " order by MGC_DESC "
            ' The ORDER BY sits inside the subquery so that ROWNUM keeps the first 50 rows in
            ' sorted order, not 50 arbitrary rows.
            sqlstr = "SELECT * FROM (" & sqlstr & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = sqlstr

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same search-and-cap shape as GetMedicineGroups, but over categories that are both active and
    ''' stockable. A null flag counts as 'N'.
    ''' </summary>
    Public Function GetMedicineCategory(Optional ByVal SearchVal As String = "") As DataTable
        Dim sqlstr As String = ""
        Dim dt As New DataTable()

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            sqlstr = " select MC_CODE,MCC_DESC,MCC_ALIAS from MEDCATEGORY where NVL(MCC_STATUS,'N')='Y' AND NVL(MCC_STOCKABLE,'N')='Y'  "

            If Len(Trim(SearchVal)) > 0 Then
                sqlstr += "AND (upper(MCC_DESC) like '%' || ? || '%' or upper(MCC_ALIAS) like '%' || ? || '%' )"
                _OleDbCommand.Parameters.AddWithValue("?", Trim(SearchVal).ToUpper)
                _OleDbCommand.Parameters.AddWithValue("?", Trim(SearchVal).ToUpper)
            End If

            sqlstr += " order by MCC_DESC "
            sqlstr = "SELECT * FROM (" & sqlstr & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = sqlstr

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


#End Region

#Region "Purchase Return"
    ''' <summary>
    ''' Builds the header of one purchase return for printing, with supplier, state, user and store
    ''' details. SUPPLIER is an inner join, so a return without a matching supplier row yields an
    ''' empty table.
    ''' </summary>
    Public Function GetPurchaseReturnMasterforPrint(ByVal PurSlNo As String) As DataTable
        Dim sqlstr As String = ""
        Dim dt As New DataTable()

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sqlstr = " SELECT PURETMAST.SU_CODE, "
            sqlstr += "       PURETMAST.PRC_TYPE, "
            sqlstr += "       PURETMAST.PRC_BILLNO, "
            sqlstr += "       prc_narr, "
            sqlstr += "       PURETMAST.PRC_SLNO, "
            sqlstr += "       PURETMAST.PR_NO, "
            sqlstr += "       PURETMAST.PRD_DATE, "
            sqlstr += "       PURETMAST.PRN_AMOUNT, "
            sqlstr += "       PURETMAST.PRN_TAX, "
            ' Amount is net plus tax; for example, 1000 + 120 gives 1120.
            sqlstr += "       (PURETMAST.PRN_AMOUNT+PURETMAST.PRN_TAX) Amount,"
            sqlstr += "       PURETMAST.PRC_CANCEL, "
            sqlstr += "       PURETMAST.US_CODE, "
            sqlstr += "       PURETMAST.PRC_FINYEAR, "
            ' The four licence numbers are joined with ", " and the empty slots are stripped. For
            ' example, 'A','B',null,null gives 'A, B, , ', which becomes 'A, B ' after replace and
            ' 'A, B' after rtrim/trim.
            sqlstr += "       PURETMAST.ST_CODE, (select trim(rtrim(replace(psc_dlno1||', '||psc_dlno2||', '||psc_dlno3||', '||psc_dlno4,', ,',''),', ')) from PSTPARAM where st_code=PURETMAST.ST_CODE) StoreLicense, "
            ' The column named PRN_CGSTAMT shows the IGST amount whenever that amount is non-zero,
            ' and the CGST amount otherwise. For example, IGST 18 shows 18, while IGST null with
            ' CGST 9 shows 9.
            sqlstr += "       PURETMAST.prc_mhCODE, NVL(PRC_IGSTBILL,'N') PRC_IGSTBILL, DECODE(NVL(PRN_IGSTAMT,0),0,NVL(PRN_CGSTAMT,0), PRN_IGSTAMT) PRN_CGSTAMT, NVL(PRN_SGSTAMT,0) PRN_SGSTAMT, "
            ' The bill date is taken from the originating purchase, matched on supplier, bill
            ' number and purchase serial.
            sqlstr += "  (SELECT PUD_BILLDATE FROM PURMAST WHERE PURMAST.SU_CODE=PURETMAST.SU_CODE AND PURMAST.PUC_BILLNO=PURETMAST.PRC_BILLNO AND PURMAST.PUC_SLNO =PURETMAST.PRC_PUCSLNO) BILLEDDATE, "
            sqlstr += "       SUPPLIER.SUC_NAME, SUPPLIER.SUC_GSTIN, trim(rtrim(replace(SUC_DLNO1||', '||SUC_DLNO2||', '||SUC_DLNO3||', '||SUC_DLNO4,', ,',''),', ')) SupplierLicense, "
            sqlstr += "  SUPPLIER.SUC_ALIAS, SUPPLIER.SUC_ADD1, SUPPLIER.SUC_ADD2, SUPPLIER.SUC_ADD3, STATE.ST_DESC STATENAME, STATE.ST_CODE STATECODE ,"
            sqlstr += " USERS.USC_NAME,STORE.STC_DESC "
            sqlstr += "  FROM PURETMAST, SUPPLIER, STATE,USERS,STORE "
            sqlstr += "  WHERE PURETMAST.SU_CODE = SUPPLIER.SU_CODE "
            sqlstr += "  AND SUPPLIER.SUC_STCODE=STATE.ST_CODE(+) "
            sqlstr += "  AND PURETMAST.US_CODE=USERS.US_CODE(+)"
            sqlstr += "  AND PURETMAST.ST_CODE=STORE.ST_CODE(+)"
            sqlstr += "       AND PURETMAST.PRC_SLNO = ? "
            _OleDbCommand.CommandText = sqlstr
            _OleDbCommand.Parameters.Clear()
            ' This is the single positional parameter, the return serial; null becomes an empty
            ' string.
            _OleDbCommand.Parameters.AddWithValue("?", If(PurSlNo, ""))

            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region " Store Issue PrintSearch"
    'Get Store Issue Search Details Grid data
    Public Function GetStoreIssueSearchDetails(ByVal StoreCode As String, ByVal FromDate As String, ByVal ToDate As String) As DataTable
        Dim sqlstr As String = ""
        Dim dt As New DataTable()

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            sqlstr = "SELECT SISMEDDETL.SIC_SLNO, "
            sqlstr += "  SISMEDMAST.SI_NO ISSUENO, "
            ' TYPE is 'D' when the issue has no request number and 'R' when it was made against a
            ' request.
            sqlstr += "  DECODE(SISMEDMAST.SR_NO,NULL,'D','R') TYPE, "
            sqlstr += "  DECODE(SISMEDMAST.SR_NO,NULL,'',SISMEDMAST.SR_NO) REQSLNO , "
            sqlstr += "  (SELECT STRMEDMAST.SR_NO "
            sqlstr += "  FROM STRMEDMAST "
            sqlstr += "  WHERE SISMEDMAST.SR_NO=STRMEDMAST.SRC_SLNO(+) "
            sqlstr += "  ) ReqNo, "
            sqlstr += "  upper(SISMEDDETL.IT_CODE) IT_CODE , "
            sqlstr += "  upper(MEDDESC.ITC_ALIAS) ITC_ALIAS , "
            sqlstr += "  upper(MEDDESC.ITC_DESC) ITEMNAME, "
            sqlstr += "  upper(SISMEDDETL.ITC_BATCHNO) BATCHNO, "
            ' REQQTY is the quantity requested for the same item on the linked request line.
            sqlstr += "  (SELECT STRMEDDETL.SRN_QTY "
            sqlstr += "  FROM STRMEDDETL "
            sqlstr += "  WHERE SISMEDMAST.SR_NO =STRMEDDETL.SRC_SLNO(+) "
            sqlstr += "  AND STRMEDDETL.IT_CODE =MEDDESC.IT_CODE "
            sqlstr += "  ) REQQTY, "
            sqlstr += "  SISMEDDETL.SIN_QTY ISSUEDQTY ,SISMEDMAST.SID_DATE,  MEDDESC.ITC_PURTYPE UNIT,upper(SISMEDMAST.SIC_RECVDBY) RECBY,upper(SISMEDMAST.SIC_ISSUEDBY) ISSBY   "
            sqlstr += "FROM SISMEDMAST, "
            sqlstr += "  SISMEDDETL, "
            sqlstr += "  MEDDESC "
            sqlstr += "WHERE SISMEDMAST.SIC_SLNO        = SISMEDDETL.SIC_SLNO "
            sqlstr += "AND SISMEDDETL.IT_CODE           =MEDDESC.IT_CODE "
            sqlstr += "and SISMEDMAST.st_code=? "
            ' The dates must arrive as dd/MM/yyyy text. Appending 00:00:00 and 23:59:59 makes both
            ' ends inclusive of the whole day.
            sqlstr += "AND SISMEDMAST.SID_DATE >= TO_DATE (? || ' 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sqlstr += "AND SISMEDMAST.SID_DATE <= TO_DATE (? || ' 23:59:59', 'dd/MM/yyyy hh24:mi:ss') ORDER BY SISMEDMAST.SI_NO DESC,MEDDESC.ITC_ALIAS ASC"
            _OleDbCommand.CommandText = sqlstr
            _OleDbCommand.Parameters.Clear()
            ' Parameters are added in text order: store code, from date, to date.
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(FromDate, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(ToDate, ""))

            Using drReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(drReader)
            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region


    ' Pharamcy Store Request

    Function MedStockFromStore(ByVal Str_StoreCode As String _
                              , Optional ByVal MedCat As String = "" _
                              , Optional ByVal MedWord As String = "" _
                              , Optional ByVal Mode As String = "" _
                              , Optional ByVal ReqHoCode As String = "" _
                              , Optional ByVal sFromStCode As String = "") As DataTable
        Dim DtResult As New DataTable()
        Dim SqlConn As New OleDbConnection()
        Dim SqlCmd As New OleDbCommand()
        Dim app = New AppSettings()
        Dim sqlStr As String = ""
        Try
            SqlConn.ConnectionString = app.GetConnectionString()
            SqlConn.Open()
            SqlCmd.Connection = SqlConn
            sqlStr = "SELECT"
            sqlStr += " MEDDESC.ITC_DESC MEDDESC,"
            sqlStr += " MEDDESC.IT_CODE MEDCODE,"
            sqlStr += " MEDDESC.ITC_ALIAS MEDALIAS,"
            sqlStr += " MEDDESC.ITN_LPRATE MEDRATE,"
            sqlStr += " MEDDESC.TX_CODE MEDTAXCODE,"
            sqlStr += " MEDDESC.ITN_STRIP MEDSTRIPS,"
            sqlStr += " MEDDESC.ITN_PACK MEDPACK,"
            sqlStr += " MEDDESC.ITC_SALTAX MEDSALETAX,"
            sqlStr += " MEDDESC.ITN_MRPACK MEDMRPACK,"
            sqlStr += " MEDDESC.ITN_MRP MEDMRP,"
            sqlStr += " TAX.TXC_DESC TAXDESC,"
            sqlStr += " TAX.TXN_PURPER,"
            sqlStr += " TAX.TXN_SALPER,"
            sqlStr += " MEDCATEGORY.MCC_STOCKABLE,"
            sqlStr += " MEDCATEGORY.MCC_BATCHRQD, " 'ADDED FOR BATCHRQD FLAF
            sqlStr += " MEDDESC.ITC_BREAKABLE,"
            sqlStr += " MEDDESC.ITN_BREAKQTY,"
            sqlStr += " MEDDESC.MC_CODE,"
            sqlStr += " MEDCATEGORY.MCC_ALIAS,MEDCATEGORY.MCC_DESC,"
            sqlStr += " MEDSTORE.ST_CODE STORECODE,"
            sqlStr += " ( SELECT ROUND(NVL (SUM (STRMEDDETL.SRN_QTY - STRMEDDETL.SRN_SUPQTY), '0'),2) SRN_QTY "
            sqlStr += "  FROM STRMEDDETL, STRMEDMAST "
            sqlStr += " WHERE     STRMEDMAST.SRC_SLNO = STRMEDDETL.SRC_SLNO "
            sqlStr += "       AND STRMEDDETL.IT_CODE=MEDDESC.IT_CODE "
            sqlStr += "       AND STRMEDMAST.ST_CODE = ? "
            ' Each parameter is added right after its "?" is appended, so positional binding stays
            ' aligned. The full order is: store, ReqHoCode, sFromStCode, ReqHoCode, ReqHoCode,
            ' store, then optionally the word and then the category. That makes 6 to 8 parameters
            ' in all.
            SqlCmd.Parameters.AddWithValue("?", If(Str_StoreCode, ""))
            sqlStr += "       AND STRMEDDETL.SRC_DESTMHCODE = ?"
            SqlCmd.Parameters.AddWithValue("?", ReqHoCode.Trim())
            sqlStr += "       AND NVL(STRMEDMAST.SRC_CLOSE,'N') = 'N' "
            sqlStr += "       AND NVL(STRMEDMAST.SRC_CANCEL,'N') = 'N' ) SOQ,UOM.UNC_ALIAS,(ITN_STRIP*ITN_PACK) BOX,QOH.ITN_QOH QOH, "
            sqlStr += " NVL(MEDDESC.ITC_ASSESTITEM,'N')  ITC_ASSESTITEM, "
            ' ORGQOH is the item's stock in sFromStCode for ReqHoCode. The outer NVL turns "no
            ' row" into 0.
            sqlStr += " nvl((SELECT NVL(PSTMEDDETL.ITN_QOH,0) ITN_QOH "
            sqlStr += " FROM PSTMEDDETL "
            sqlStr += "  WHERE PSTMEDDETL.it_code=MEDDESC.it_code and  ST_code=? and  PSC_MHCODE=? ),0) ORGQOH "
            SqlCmd.Parameters.AddWithValue("?", If(sFromStCode, ""))
            SqlCmd.Parameters.AddWithValue("?", ReqHoCode.Trim)
            sqlStr += " FROM MEDDESC,TAX,MEDCATEGORY,MEDSTORE,UOM,"
            ' The QOH inline view is inner-joined on item and store. Items without a stock row for
            ' ReqHoCode in this store are therefore left out entirely, not shown with zero.
            sqlStr += " (SELECT NVL(PSTMEDDETL.ITN_QOH,0) ITN_QOH ,IT_CODE,ST_CODE FROM PSTMEDDETL   "
            sqlStr += " WHERE PSC_MHCODE=? "
            SqlCmd.Parameters.AddWithValue("?", ReqHoCode.Trim())
            sqlStr += " ) QOH "
            sqlStr += " WHERE TAX.TX_CODE = MEDDESC.TX_CODE"
            sqlStr += " AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
            sqlStr += " AND UOM.UN_CODE=MEDDESC.UN_CODE "
            sqlStr += " AND NVL(MEDDESC.ITC_STATUS,'N') = 'Y' "
            sqlStr += " AND NVL(MEDDESC.ITC_BLOCK,'N') = 'N' "
            sqlStr += " AND MEDDESC.IT_CODE=MEDSTORE.IT_CODE "
            sqlStr += " AND QOH.IT_CODE=MEDSTORE.IT_CODE  "
            sqlStr += " AND QOH.ST_CODE=MEDSTORE.ST_CODE  "
            sqlStr += " AND MEDSTORE.ST_CODE = ?"
            SqlCmd.Parameters.AddWithValue("?", Str_StoreCode.Trim())
            ' The search word is checked after trimming but bound only upper-cased, untrimmed. An
            ' empty Mode searches descriptions, and any other Mode searches aliases.
            If MedWord.Trim.Length > 0 Then
                If Mode = "" Then
                    sqlStr += " AND UPPER(MEDDESC.ITC_DESC) LIKE '%' || ? || '%'"
                Else
                    sqlStr += " AND UPPER(MEDDESC.ITC_ALIAS) LIKE '%' || ? || '%'"
                End If
                SqlCmd.Parameters.AddWithValue("?", MedWord.ToUpper())
            End If
            If MedCat.Trim.Length > 0 Then
                ' MedCat is bound as one value, so the IN list holds a single category code.
                sqlStr += " AND MEDDESC.MC_CODE IN (?) "
                SqlCmd.Parameters.AddWithValue("?", MedCat)
            End If
            sqlStr += " ORDER BY MEDDESC.ITC_DESC ASC"
            ' As in the lookup methods, wrapping the sorted query limits the result to its first
            ' 50 rows in description order.
            sqlStr = "SELECT * FROM (" & sqlStr & ") WHERE ROWNUM <= 50"
            SqlCmd.CommandText = sqlStr
            Using dr As OleDbDataReader = SqlCmd.ExecuteReader()
                DtResult.Load(dr)
            End Using
            Return DtResult
        Catch ex As Exception
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try

    End Function

#End Region

End Class
