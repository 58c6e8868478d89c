' Runs read-only Oracle queries over OLE DB for store stock screens: purchase batches, store
' parameters, returnable and issued medicines, unaccepted transfers, tax codes and supplier
' counts. Most methods use the instance fields _sqlCon, _OleDbCommand and _appSetting in the same
' order: set the connection string, open the connection, bind '?' parameters by position, load a
' reader into a DataTable, and dispose the connection and command in Finally. Any exception is
' logged through SaveTextToFile with the request URL, and the method returns Nothing, so an empty
' table means no rows and Nothing means failure. Several queries read HoCode from session state,
' so they need a live HTTP request.
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.PharmacyInventory.Store
Imports System.Data.OleDb
Partial Public Class PharmacyStoreDAL
    ''' <summary>
    ''' Returns at most one row, the batch number and expiry of the purdetl row for this item and
    ''' store with the latest PUD_DATE. When several rows share that date, which one is kept is not
    ''' fixed.
    ''' </summary>
    Public Function GetLatestBachDetails(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            'Modified On Nov 3rd Version 1.1.0
            sSQL = "select * from (select   purdetl.itc_batchno, "
            'Modified On Nov 3rd Version 1.1.0 End
            sSQL += "  purdetl.itd_expdate  from purdetl "
            sSQL += "  where  purdetl.it_code =? "
            ' Each value is added right after its placeholder is appended, so the order of
            ' AddWithValue calls matches the order of '?' in the finished text.
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            sSQL += "  AND purdetl.ST_CODE  =?"
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            ' Oracle assigns ROWNUM before ORDER BY in the same query block, so the sort has to
            ' sit in the inner query for ROWNUM=1 to pick the newest purchase.
            sSQL += "  ORDER BY PUD_DATE DESC) WHERE ROWNUM=1"
            _OleDbCommand.CommandText = sSQL
            Using datareader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(datareader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns psn_pendreqbackdays for the store and PSC_MHCODE pair. The table is empty when no
    ''' pstparam row matches and holds one row per match otherwise.
    ''' </summary>
    Public Function Getpendingreqbackday(ByVal stcode As String, ByVal mhcode As String) As DataTable
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            'Modified On Nov 3rd Version 1.1.0
            sSQL = "select   psn_pendreqbackdays  from pstparam "
            'Modified On Nov 3rd Version 1.1.0 End
            sSQL += "  where  pstparam.ST_CODE =? "
            _OleDbCommand.Parameters.AddWithValue("?", If(stcode, ""))
            sSQL += "  AND pstparam.PSC_MHCODE  =?"
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            _OleDbCommand.CommandText = sSQL
            Using datareader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(datareader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Mode picks the query, and the comparison is case-sensitive. "N" lists distinct medicines
    ''' that still have issued, unreturned quantity in SISMEDDETL, capped at 50. "Y" lists active
    ''' medicines of the store with quantity on hand in PHAMEDDETL, along with tax and pack details.
    ''' </summary>
    Public Function MedStockReturnFromStore(ByVal Str_StoreCode As String, ByVal Str_OuCode As String, ByVal Mode As String, Optional ByVal MedCat As String = "", Optional ByVal MedWord As String = "") As DataTable
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            If Mode = "N" Then
                sSQL = "  SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY ITC_DESC) LBLSLNO, "
                sSQL += "IT_CODE MedCode,ITC_DESC MedDesc,    ITC_ALIAS  MedAlias,MCC_DESC,MC_CODE,MCC_STOCKABLE FROM ( "
                sSQL += "SELECT DISTINCT MEDDESC.IT_CODE, MEDDESC.ITC_ALIAS, MEDDESC.ITC_DESC,MCC_DESC,MEDCATEGORY.MC_CODE,MEDCATEGORY.MCC_STOCKABLE "
                sSQL += "FROM MEDDESC, SISMEDDETL,MEDCATEGORY         "
                sSQL += "WHERE     MEDDESC.IT_CODE = SISMEDDETL.IT_CODE "
                sSQL += "AND MEDCATEGORY.MC_CODE=MEDDESC.MC_CODE "
                sSQL += "AND SISMEDDETL.ST_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", If(Str_StoreCode, ""))
                sSQL += "AND SISMEDDETL.OU_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", If(Str_OuCode, ""))
                sSQL += "AND SISMEDDETL.SIC_MHCODE = ? "
                ' Session.Item returns Nothing for a missing key, and ToString on it throws. That
                ' ends in the catch and the method returns Nothing.
                _OleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString())
                ' MedWord is not checked for Nothing, so passing Nothing throws here. Both sides
                ' are upper-cased, so "para" becomes the pattern '%PARA%' and matches any case.
                If MedWord.Trim.Length > 0 Then
                    sSQL += " AND UPPER(MEDDESC.ITC_DESC) like ?"
                    _OleDbCommand.Parameters.AddWithValue("?", "%" & MedWord.ToUpper() & "%")
                End If
                If Not IsNothing(MedCat) AndAlso MedCat.Trim.Length > 0 Then
                    ' The category list is spliced into the text through
                    ' AddQuoteCommaInListParameters instead of being bound. It adds no '?' and
                    ' leaves the parameter order unchanged.
                    sSQL += " AND UPPER(MEDDESC.MC_CODE) IN (" & AddQuoteCommaInListParameters(MedCat) & ") "
                End If
                ' Only lines with quantity left to return are kept. For example, SIN_QTY 10 with
                ' SIN_RETQTY null leaves 10, while 10 issued and 10 returned leaves 0 and drops
                ' the row.
                sSQL += "AND (SISMEDDETL.SIN_QTY - NVL (SISMEDDETL.SIN_RETQTY, 0)) > 0 "
                sSQL += "AND NVL(SIC_CANCEL,'N')='N' "
                sSQL += "AND SIC_MARK = 'Y'   "
                sSQL += " ) "
                sSQL += " ORDER BY ITC_DESC ASC"
                ' LBLSLNO is numbered by description inside the inner query, and the outer wrap
                ' then keeps the first 50 rows of that sorted list.
                sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 50"
            ElseIf Mode = "Y" Then
                'Modified on Oct 31st 2012 - Version 1.1.0 
                sSQL = "SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY ITC_DESC) LBLSLNO, "
                sSQL += "  MEDDESC.IT_CODE MedCode, "
                sSQL += "  MEDDESC.ITC_DESC MedDesc, "
                sSQL += "  MEDDESC.ITC_ALIAS MedAlias, "
                sSQL += "  MEDCATEGORY.MCC_DESC, "
                sSQL += "  MEDCATEGORY.MC_CODE, "
                sSQL += "  MEDDESC.ITN_LPRATE, "
                sSQL += "  MEDDESC.TX_CODE, "
                ' Null or zero strip and pack counts both become 1. For example, null gives 1, 0
                ' gives 1 and 12 stays 12.
                sSQL += " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) ITN_STRIP,"
                sSQL += " DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) ITN_PACK,"
                sSQL += "  MEDDESC.ITC_SALTAX, "
                sSQL += "  MEDDESC.ITN_MRPACK, "
                sSQL += "  MEDDESC.ITN_MRP, "
                sSQL += "  TAX.TXC_DESC, "
                sSQL += "  TAX.TXN_PURPER, "
                sSQL += "  TAX.TXN_SALPER, "
                sSQL += "  MEDCATEGORY.MCC_STOCKABLE, "
                sSQL += "  MEDCATEGORY.MCC_BATCHRQD, "
                sSQL += "  MEDDESC.ITC_BREAKABLE, "
                sSQL += "  MEDDESC.ITN_BREAKQTY, "
                ' QTY joins whole units and loose units. If ITN_LOSSE is 0 or null, QTY is
                ' ITN_QOH. If QOH is whole, the text QOH '.' LOSSE is built, so QOH 5 with LOSSE 3
                ' gives 5.3, and LOSSE 12 gives 5.12. If QOH already has a fraction, 0.LOSSE is
                ' added, so 5.5 with LOSSE 3 gives 5.8.
                sSQL += "  DECODE (NVL (PHAMEDDETL.ITN_LOSSE, 0), 0, PHAMEDDETL.ITN_QOH,DECODE ( NVL (PHAMEDDETL.ITN_QOH, 0) - TRUNC (NVL (PHAMEDDETL.ITN_QOH, 0)),0, NVL (PHAMEDDETL.ITN_QOH, 0) "
                sSQL += "  || '.' "
                sSQL += "  || PHAMEDDETL.ITN_LOSSE,TO_NUMBER ( NVL (PHAMEDDETL.ITN_QOH,0))+ TO_NUMBER (0 "
                sSQL += "  || '.' "
                sSQL += "  || PHAMEDDETL.ITN_LOSSE))) QTY, "
                sSQL += "  MEDDESC.CM_CODE "
                sSQL += "FROM MEDDESC, "
                sSQL += "  TAX, "
                sSQL += "  MEDCATEGORY, "
                sSQL += "  PHAMEDDETL, "
                sSQL += "  MEDSTORE "
                sSQL += "WHERE TAX.TX_CODE       = MEDDESC.TX_CODE "
                sSQL += "AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
                sSQL += "AND PHAMEDDETL.IT_CODE  = MEDDESC.IT_CODE "
                sSQL += "AND MEDDESC.IT_CODE     = MEDSTORE.IT_CODE "
                sSQL += "AND MEDDESC.ITC_STATUS  = 'Y' "
                sSQL += "AND MEDSTORE.ST_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", If(Str_StoreCode, ""))
                sSQL += "AND PHAMEDDETL.OU_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", If(Str_OuCode, ""))
                ' Only items with positive quantity on hand are listed.
                sSQL += "AND NVL(PHAMEDDETL.ITN_QOH,0)>0 "
                sSQL += "AND PHAMEDDETL.PHC_MHCODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString())
                If MedWord.Trim.Length > 0 Then
                    sSQL += " AND UPPER(MEDDESC.ITC_DESC) like ?"
                    _OleDbCommand.Parameters.AddWithValue("?", "%" & MedWord.ToUpper() & "%")
                End If
                If Not IsNothing(MedCat) AndAlso MedCat.Trim.Length > 0 Then
                    sSQL += " AND UPPER(MEDDESC.MC_CODE) IN (" & AddQuoteCommaInListParameters(MedCat) & ") "
                End If
                ' Unlike mode "N", this branch has no ROWNUM cap and returns every matching item.
                sSQL += "ORDER BY MEDDESC.ITC_DESC ASC"
                'Modified on Oct 31st 2012 - Version 1.1.0 End
            Else
                ' This is reached for any Mode other than exactly "N" or "Y", including lower-case
                ' values. The exception is caught below, so the caller gets Nothing.
                Throw New Exception(" Error : Function Argument Stockable has no Value ")
            End If
            _OleDbCommand.CommandText = sSQL
            Using datareader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(datareader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the issue lines of one item for an OU under the session's HoCode, numbered newest
    ''' first by LBLSLNO. Each line carries its outstanding quantity, a unit amount and a recall
    ''' count. Only uncancelled, marked lines with quantity left are kept.
    ''' </summary>
    Public Function getItemIssue(ByVal Oucode As String, ByVal itCode As String, Optional ByVal dType As String = "", Optional ByVal days As Integer = 0) As DataTable
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Try


            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            sSQL = " SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY SID_DATE DESC, SI_NO DESC) LBLSLNO, "
            sSQL += "SIC_SLNO,SI_NO,SID_DATE,ITC_BATCHNO,ITD_EXPDATE,SISMEDDETL.ITN_PACK,SISMEDDETL.TX_CODE,SISMEDDETL.ITD_DOCDT, SISMEDDETL.PDN_BARCODE,SISMEDDETL.ITN_STRIP,SISMEDDETL.ITC_PURTYPE,SISMEDDETL.ITC_MRPTYPE,SISMEDDETL.SU_CODE,SISMEDDETL.ITN_PRATE,SISMEDDETL.ITN_MRP, "
            sSQL += "(NVL (SIN_QTY, 0) - NVL (SIN_RETQTY, 0)) SIN_QTY,ITC_DOCTYPE, ITC_DOCNO,ITC_SLNO, "
            ' AMOUNT depends on ITC_PURTYPE. 'N' gives PRATE, 'B' gives PRATE divided by pack and
            ' then by strip, and any other value gives PRATE divided by strip, with null or 0 pack
            ' or strip counted as 1. For example, PRATE 120, pack 10 and strip 6 give 2 for 'B'
            ' and 20 for the other types.
            sSQL += "DECODE (SISMEDDETL.ITC_PURTYPE, 'N', SISMEDDETL.ITN_PRATE,'B', SISMEDDETL.ITN_PRATE "
            sSQL += "/ (DECODE (SISMEDDETL.ITN_PACK,0, 1,NVL (SISMEDDETL.ITN_PACK, 1))) "
            sSQL += "/ (DECODE (SISMEDDETL.ITN_STRIP,0, 1,NVL (SISMEDDETL.ITN_STRIP, 1))), "
            sSQL += "SISMEDDETL.ITN_PRATE/ (DECODE (SISMEDDETL.ITN_STRIP,0, 1,NVL (SISMEDDETL.ITN_STRIP, 1))))  AS AMOUNT, "
            sSQL += "SISMEDDETL.IT_CODE,MEDDESC.ITC_DESC MedDesc,MEDDESC.ITC_ALIAS MedAlias, "
            ' When the category has no batch-required flag, it reads as 'Y'.
            sSQL += " NVL(medcategory.mcc_batchrqd,'Y') mcc_batchrqd, "
            ' CSSD counts the RECALLEDKITS rows that share the issue line's item, batch, document
            ' number, document type and serial. It is 0 when there are none.
            sSQL += " (SELECT NVL(COUNT(*),0) FROM RECALLEDKITS "
            'Mantis 4758
            sSQL += "  WHERE IT_CODE=SISMEDDETL.IT_CODE "
            'Mantis 4758 End
            sSQL += "  AND ITC_BATCHNO=SISMEDDETL.ITC_BATCHNO "
            sSQL += "  AND ITC_DOCNO=SISMEDDETL.ITC_DOCNO "
            sSQL += "  AND ITC_DOCTYPE=SISMEDDETL.ITC_DOCTYPE "
            sSQL += "  AND ITC_SLNO=SISMEDDETL.ITC_SLNO  ) CSSD "
            sSQL += "  FROM SISMEDDETL,MEDDESC,medcategory "
            sSQL += " WHERE SISMEDDETL.OU_CODE = ? AND SISMEDDETL.IT_CODE = ? "
            ' Oucode and itCode are trimmed before binding, so Nothing in either throws and the
            ' method returns Nothing.
            _OleDbCommand.Parameters.AddWithValue("?", Oucode.Trim())
            _OleDbCommand.Parameters.AddWithValue("?", itCode.Trim().ToString())
            sSQL += "AND  SISMEDDETL.IT_CODE=MEDDESC.IT_CODE "
            sSQL += " AND SISMEDDETL.SIC_MHCODE=?  "
            _OleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session.Item("HoCode").ToString().Trim())

            ' days is an Integer, so IsNothing(days) is never True. The cut-off is added only when
            ' dType is "D", "M" or "Y", and it counts back from the current server time. For
            ' example, "M" with days 3 keeps issues from the start of the day three calendar
            ' months ago, and an empty dType adds no date filter.
            If Not IsNothing(dType) And Not IsNothing(days) Then
                If dType = "D" Then
                    ' The date goes into the text as an invariant dd/MM/yyyy literal rather than a
                    ' bound value, so it adds no '?'. Only the date part is sent, which puts the
                    ' cut-off at the start of that day.
                    sSQL += "AND SID_DATE >=   TO_DATE ('" & DateTime.Now.AddDays(-days).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') "
                ElseIf dType = "M" Then
                    sSQL += "AND SID_DATE >=   TO_DATE ('" & DateTime.Now.AddMonths(-days).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') "
                ElseIf dType = "Y" Then
                    sSQL += "AND SID_DATE >=   TO_DATE ('" & DateTime.Now.AddYears(-days).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss') "
                End If
            End If

            sSQL += "AND (SISMEDDETL.SIN_QTY-NVL(SISMEDDETL.SIN_RETQTY, 0)) > 0 "
            sSQL += "AND NVL(SIC_CANCEL,'N')='N' "
            'Mantis 4828
            sSQL += "AND SIC_MARK = 'Y'  "
            sSQL += "AND MEDDESC.MC_CODE = medcategory.MC_CODE "

            _OleDbCommand.CommandText = sSQL
            Using datareader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(datareader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''''
    ''' Function Name: PendingTransferredStockList
    ''''
    ''' Description: Function is to get Unaccepted transferred goods
    ''''
    ''' Create Date: 13-Jan-2014
    ''''

    Public Function PendingTransferredStockList(Optional ByVal Fdate As DateTime = Nothing, Optional ByVal Tdate As DateTime = Nothing, Optional ByVal filter As String = "") As DataTable
        ' This local _sqlCon hides the instance field, so the method opens and disposes its own
        ' connection and command and leaves the shared fields untouched.
        Dim appSetting As New AppSettings
        Dim _sqlCon As New OleDbConnection
        Dim tmpCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dtMain As New DataTable
        Dim strSql As String = ""

        Try
            _sqlCon.ConnectionString = appSetting.GetConnectionString()
            _sqlCon.Open()
            tmpCmd.Connection = _sqlCon

            'Modified for mantis (0006314) 29 oct 2014

            strSql = "SELECT sic_slno, "
            strSql += "  SID_DATE, "
            strSql += "  TRANSFEREDFROM, "
            strSql += "  SIC_ISSUEDBY, "
            strSql += "  STOCKTRANSFER.SU_CODE, "
            strSql += "  SUC_TRANSFEREDHOCODE, "
            strSql += "  SI_NO, "
            strSql += "  'Y' stmarked,INITCAP(SUPPLIER.SUC_NAME) SUC_NAME "
            strSql += "FROM STOCKTRANSFER,SUPPLIER "
            ' The first branch returns unmarked, uncancelled transfers flagged stmarked 'Y' and is
            ' narrowed by filter. The second branch returns those with stc_DestiStore null,
            ' flagged 'N', with no filter. UNION ALL keeps duplicates, so a transfer that passes
            ' both branches appears twice with different stmarked values.
            strSql += "WHERE STC_MARK          = 'N' "
            strSql += "AND NVL(STC_CANCEL,'N') ='N' "


            ' filter is appended as raw SQL between "='N' " and the supplier join, so it must
            ' start with AND and end with a space. Passing Nothing throws at Trim.
            If filter.Trim.Length > 0 Then
                strSql += filter
            End If
            strSql += "AND STOCKTRANSFER.SU_CODE      =SUPPLIER.SU_CODE "

            ' A DateTime argument can never be Nothing, and the default Fdate is DateTime.MinValue
            ' with Ticks 0, so leaving it out skips the date range. When Fdate is given, the range
            ' runs from 00:00:00 on Fdate to 23:59:59 on Tdate, so the same day for both covers
            ' that whole day.
            If Not IsNothing(Fdate) AndAlso Fdate.Ticks > 0 Then

                strSql += "AND SID_DATE >= TO_DATE ('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSql += "AND SID_DATE <= TO_DATE ('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            End If
            strSql += "UNION ALL "
            strSql += "SELECT sic_slno, "
            strSql += "  SID_DATE, "
            strSql += "  TRANSFEREDFROM, "
            strSql += "  SIC_ISSUEDBY, "
            strSql += "  STOCKTRANSFER.SU_CODE, "
            strSql += "  SUC_TRANSFEREDHOCODE, "
            strSql += "  SI_NO, "
            strSql += "  'N' stmarked,INITCAP(SUPPLIER.SUC_NAME) SUC_NAME  "
            strSql += "FROM STOCKTRANSFER,SUPPLIER "
            strSql += "WHERE STC_MARK          = 'N' "
            strSql += "AND NVL(STC_CANCEL,'N') ='N' "
            strSql += "AND stc_DestiStore     IS NULL "

            strSql += "AND STOCKTRANSFER.SU_CODE      =SUPPLIER.SU_CODE "
            If Not IsNothing(Fdate) AndAlso Fdate.Ticks > 0 Then

                strSql += "AND SID_DATE >= TO_DATE ('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSql += "AND SID_DATE<= TO_DATE ('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            End If
            ' ORDER BY 2 sorts the combined result on its second column, SID_DATE, newest first.
            strSql += "ORDER BY 2 DESC"


            tmpCmd.CommandText = strSql
            Using datareader As OleDbDataReader = tmpCmd.ExecuteReader()
                dt1.Load(datareader)

            End Using
            ' The connection is closed here before returning, and Finally still disposes both
            ' objects on every path.
            _sqlCon.Close()
            Return dt1
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            tmpCmd.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row holding the highest tx_code among taxes with a zero purchase percent. MAX
    ''' over no matching rows still yields one row, with tx_code null.
    ''' </summary>
    Public Function GetPurchasetax() As DataTable
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            'Modified On Nov 3rd Version 1.1.0
            sSQL = "select max(tx_code) tx_code from tax where txn_purper=0  "
            'Modified On Nov 3rd Version 1.1.0 End
            _OleDbCommand.CommandText = sSQL
            Using datareader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(datareader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row with sucount. An empty sucode counts every supplier, and a given code counts
    ''' only its matching rows, which is 0 when the code is unknown.
    ''' </summary>
    Public Function GetSupplierCount(Optional ByVal sucode As String = "") As DataTable


        Dim sSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            'Modified On Nov 3rd Version 1.1.0
            sSQL = "select count(*) sucount  from supplier "
            'Modified On Nov 3rd Version 1.1.0 End
            If sucode.Trim.Length > 0 Then
                ' The condition and its parameter are added together, so a call without sucode
                ' binds no parameter.
                sSQL += " where su_code = ? "
                _OleDbCommand.Parameters.AddWithValue("?", sucode)
            End If
            _OleDbCommand.CommandText = sSQL
            Using datareader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(datareader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

End Class
