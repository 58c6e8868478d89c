' Reads and writes pharmacy store data. It runs a batch of generated SQL statements in one
' transaction, lists GRN detail rows that still have unmarked quantity (line by line or summed per
' item), looks up stores for the session user, and lists, loads and saves PO terms templates. Each
' query method builds an Oracle SQL string, runs it over an OleDb or OracleClient connection and
' loads the result into a DataTable. On an exception it writes a log entry and returns Nothing or
' False. GetDetailedTempGRNs, GetSelectTempGRNdetails and GetStorer use the class's shared
' _sqlCon, _OleDbCommand and _appSetting and dispose them in Finally, while the other methods
' create their own connection and command.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL

#Region " Variable Declaration "

#End Region

#Region " Generate Mandatory "

    ''' <summary>
    ''' Runs each statement in mandatory.SQL, in list order, on a new connection inside one
    ''' transaction. It returns True after the commit, or False after any failing statement rolls
    ''' back every statement already run. An empty list still commits an empty transaction and
    ''' returns True.
    ''' </summary>
    Public Function GenerateMandatoryFields(mandatory As MandatoryfieldDTO) As Boolean
        Dim oAppSettings As New AppSettings
        Dim oSqlCon As New OleDbConnection
        Dim oSqlCmd As New OleDbCommand
        Dim _SqlTrans As OleDbTransaction
        Dim strsql As String = ""
        Dim Result As Integer

        Try
            oSqlCon.ConnectionString = oAppSettings.GetConnectionString

            oSqlCon.Open()

            oSqlCmd.Connection = oSqlCon
            Result = 0
            ' The transaction starts before the loop so that a failure on a later statement also
            ' undoes the earlier ones.
            _SqlTrans = oSqlCon.BeginTransaction
            oSqlCmd.Transaction = _SqlTrans
            If mandatory.SQL.Count > 0 Then
                For Each doc As GenerateMandatoryDto In mandatory.SQL
                    ' Each DTO supplies its own complete SQL text through GenerateSql, and the
                    ' text is run unchanged.
                    strsql = doc.GenerateSql
                    oSqlCmd.CommandText = strsql
                    Result = oSqlCmd.ExecuteNonQuery
                Next
            End If

            _SqlTrans.Commit()
            oSqlCon.Close()
            Return True
        Catch ex As Exception
            ' _SqlTrans is still Nothing when the connection string or Open fails, so the check
            ' skips the rollback in that case.
            If _SqlTrans IsNot Nothing Then _SqlTrans.Rollback()
            ' The log entry holds the declaring type, the method name, the exception message and
            ' the current request's raw URL, so this path reads HttpContext.Current.
            oAppSettings.SaveTextToFile("Method : " & _
                                                     System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & _
                                                     " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                     " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oSqlCmd.Dispose()
            oSqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Get Detailed temp GRNs"

    ''' <summary>
    ''' Returns one row per GRN detail line of the given grc_slno values that still has actual
    ''' quantity or actual free quantity above the marked amount. Each row is joined to its MEDDESC
    ''' item, TAX and medcategory rows and ordered by grc_slno, then itc_slno. Returns Nothing on
    ''' error.
    ''' </summary>
    Public Function GetDetailedTempGRNs(Optional GrcSlno As String = "") As DataTable
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            ' The shared connection and command fields are set up again on every call and disposed
            ' in Finally.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSQL = "SELECT grndetl.gr_no, "
            strSQL += "  grndetl.grd_date, "
            strSQL += "  grndetl.grc_slno, "
            strSQL += "  grndetl.it_code, "
            strSQL += "  grndetl.itc_batchno, "
            strSQL += "  grndetl.itc_slno, "
            strSQL += "  grndetl.grn_qty, "
            strSQL += "  grndetl.grn_free, "
            strSQL += "  grndetl.grn_rate, "
            strSQL += "  grndetl.itn_mrp , "
            strSQL += "  grndetl.grn_disper, "
            strSQL += "  grndetl.grn_disamt, "
            strSQL += "  grndetl.grn_mrkqty, "
            strSQL += "  grndetl.grn_mrkfree, "
            strSQL += "  grndetl.grc_cancel, "
            strSQL += "  grndetl.tx_code, "
            strSQL += "  meddesc.tx_code mastertax, "
            strSQL += "  meddesc.itn_lprate, "
            strSQL += "  meddesc.itn_mrpack, "
            strSQL += "  MEDDESC.ITN_MRP, "
            ' Pack and strip come from the GRN line, fall back to the item master when the line's
            ' value is null or 0, and fall back to 1 when the master value is null too.
            strSQL += "  DECODE(NVL(grndetl.itn_pack,0), 0, NVL(meddesc.itn_pack,1),grndetl.itn_pack) itn_pack, "
            strSQL += "  DECODE(NVL(grndetl.itn_strip,0),0, NVL(meddesc.itn_strip,1),grndetl.itn_strip) ITN_strip, "
            strSQL += "  meddesc.itc_mrptype, "
            strSQL += "  meddesc.itc_purtype, "
            strSQL += "  meddesc.itc_fretype, "
            strSQL += "  NVL(tax.txn_purper,0) txn_purper, "
            ' txn_mrpper is reported only when the tax's txc_purtaxcalformrp is set and not 'N';
            ' otherwise the column is 0.
            strSQL += "  DECODE(NVL(tax.txc_purtaxcalformrp,'N'),'N',0,NVL(tax.txn_mrpper,0)) txn_mrpper, "
            strSQL += "  tax.tx_code, "
            strSQL += "  medcategory.mcc_batchrqd, "
            strSQL += "  meddesc.itn_originalmrp, "
            strSQL += "  grndetl.itc_purtype, "
            strSQL += "  grndetl.itc_fretype, "
            strSQL += "  NVL(itn_margin,0) itn_margin, "
            strSQL += "  itc_mrpless_stockval, "
            strSQL += "  itc_marginrequired, "
            strSQL += "  NVL(grndetl.grn_actqty,0) grn_actqty, "
            strSQL += "  NVL(grndetl.grn_actfree,0) grn_actfree, "
            strSQL += "  grndetl.itn_originalmrp orgmrp, "
            strSQL += "  NVL(grndetl.grc_taxonmrp,'N') grc_taxonmrp, "
            ' Bal_Qty converts the marked quantity into the unit of grn_qty by itc_purtype. 'N'
            ' (or null) subtracts it directly, 'B' divides it by pack and strip, and 'P' divides
            ' it by strip only, with a null or 0 divisor treated as 1. For example, with 'B', qty
            ' 10, mrkqty 60, pack 2 and strip 3, the balance is 10 - 60/2/3 = 0. Any other type
            ' has no DECODE match, which makes Bal_Qty null.
            strSQL += "  (grndetl.grn_qty  - DECODE(NVL(grndetl.itc_purtype,'N'),'N', grndetl.grn_mrkqty, 'B', grndetl.grn_mrkqty/DECODE(NVL(grndetl.itn_pack,1),0,1,grndetl.itn_pack) / DECODE(NVL(grndetl.itn_strip,0),0,1, grndetl.itn_strip),'P', grndetl.grn_mrkqty/DECODE(NVL(grndetl.itn_strip,0),0,1,grndetl.itn_strip))) Bal_Qty , "
            ' Bal_FREE applies the same conversion to the free quantity, chosen by itc_fretype
            ' instead of itc_purtype.
            strSQL += "  (grndetl.grn_free - DECODE(NVL(grndetl.itc_fretype,'N'),'N', grndetl.grn_mrkfree, 'B', grndetl.grn_mrkfree/DECODE(NVL(grndetl.itn_pack,1),0,1,grndetl.itn_pack) / DECODE(NVL(grndetl.itn_strip,0),0,1, grndetl.itn_strip),'P', grndetl.grn_mrkfree/DECODE(NVL(grndetl.itn_strip,0),0,1,grndetl.itn_strip))) Bal_FREE , "
            strSQL += "  'N' SEL , "
            strSQL += "  TO_CHAR(grndetl.grd_date,'DD/MM/YYYY') NEWDT, "
            strSQL += "  meddesc.itc_desc, "
            strSQL += "  '' SEARCHTEXT "
            strSQL += "FROM grndetl, "
            strSQL += "  MEDDESC, "
            strSQL += "  TAX , "
            strSQL += "  medcategory "
            strSQL += "WHERE MEDDESC.IT_CODE          = grndetl.IT_CODE "
            strSQL += "AND TAX.TX_CODE                = grndetl.TX_CODE "
            strSQL += "AND meddesc.mc_code            = medcategory.mc_code "
            ' The comma-separated GrcSlno is turned into an IN list after its single quotes are
            ' doubled. For example, A1,B2 becomes IN ('A1','B2'). Spaces around commas are kept,
            ' so A1, B2 gives ' B2' as a value.
            strSQL += "AND ( grndetl.grc_slno        IN ('" & Trim(GrcSlno).Replace("'", "''").Replace(",", "','") & "') "
            ' Only lines whose actual quantity or actual free quantity exceeds the marked amount
            ' are returned, with nulls counted as 0.
            strSQL += "AND (NVL(grndetl.grn_actqty,0) > NVL(grndetl.grn_mrkqty,0) "
            strSQL += "OR NVL(grndetl.grn_actfree,0)  > NVL(grndetl.grn_mrkfree,0)) ) "
            strSQL += "ORDER BY grndetl.grc_slno, "
            strSQL += "  grndetl.itc_slno ASC"

            _OleDbCommand.CommandText = strSQL
            ' The reader is closed by Using before the Finally block disposes the command and
            ' connection.
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                                                     System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & _
                                                     " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                     " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Get Select Temp GRNdetails"

    ''' <summary>
    ''' Returns one row per GRN, date, grc_slno and item, with quantity, free quantity and both
    ''' balances summed across that item's detail lines. It applies the same grc_slno list and the
    ''' same "still unmarked" filter as GetDetailedTempGRNs. slitcodecombined joins the trimmed
    ''' grc_slno and it_code into one key string. Returns Nothing on error.
    ''' </summary>
    Public Function GetSelectTempGRNdetails(Optional GrcSlno As String = "", Optional savedstatus As String = "") As DataTable
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSQL = "SELECT gr_no, "
            strSQL += "  grd_date, "
            strSQL += "  TO_CHAR(grd_date,'DD/MM/YYYY') NEWDT, "
            strSQL += "  grc_slno, "
            strSQL += "  it_code, "
            strSQL += "  SUM (grn_qty) grn_qty, "
            strSQL += "  SUM(grn_free) grn_free, "
            strSQL += "  SUM (Bal_qty) Bal_qty, "
            strSQL += "  SUM( Bal_free) Bal_free, itc_desc, (trim(grc_slno)||trim(it_code)) slitcodecombined "
            strSQL += "FROM "
            ' serialnum numbers the inner grouped rows in grc_slno, itc_slno order, so the outer
            ' query can keep that order after regrouping.
            strSQL += "  (SELECT ROW_NUMBER() OVER (ORDER BY grndetl.grc_slno ASC, grndetl.itc_slno ASC) serialnum, "
            strSQL += "    grndetl.gr_no, "
            strSQL += "    grndetl.grd_date, "
            strSQL += "    grndetl.grc_slno, "
            strSQL += "    grndetl.it_code, "
            strSQL += "    grndetl.itc_slno, "
            strSQL += "    SUM (grndetl.grn_qty) grn_qty, "
            strSQL += "    SUM( grndetl.grn_free) grn_free, "
            ' MAX picks the single purchase type, pack and strip of each inner group, because
            ' those columns are not in GROUP BY. The balance then uses the same 'N'/'B'/'P'
            ' conversion as in GetDetailedTempGRNs, applied to the summed quantities.
            strSQL += "    (SUM(grndetl.grn_qty)  - DECODE(NVL(MAX(grndetl.itc_purtype),'N'),'N', SUM(grndetl.grn_mrkqty), 'B', SUM(grndetl.grn_mrkqty)/DECODE(NVL(MAX(grndetl.itn_pack),1),0,1,MAX(grndetl.itn_pack)) / DECODE(NVL(MAX(grndetl.itn_strip),1),0,1, MAX(grndetl.itn_strip)),'P', SUM(grndetl.grn_mrkqty)/DECODE(NVL(MAX(grndetl.itn_strip),1),0,1,MAX(grndetl.itn_strip)))) Bal_Qty , "
            strSQL += "    (SUM(grndetl.grn_free) - DECODE(NVL(MAX(grndetl.itc_fretype),'N'),'N', SUM(grndetl.grn_mrkfree), 'B', SUM(grndetl.grn_mrkfree)/DECODE(NVL(MAX(grndetl.itn_pack),1),0,1,MAX(grndetl.itn_pack)) / DECODE(NVL(MAX(grndetl.itn_strip),1),0,1, MAX(grndetl.itn_strip)),'P', SUM(grndetl.grn_mrkfree)/DECODE(NVL(MAX(grndetl.itn_strip),1),0,1,MAX(grndetl.itn_strip)))) Bal_FREE, meddesc.itc_desc "
            strSQL += "  FROM grndetl, "
            strSQL += "    MEDDESC, "
            strSQL += "    grnmast "
            strSQL += "  WHERE ( MEDDESC.IT_CODE        = grndetl.IT_CODE ) "
            strSQL += "  AND grnmast.grc_slno           =grndetl.GRC_SLNO "
            strSQL += "  AND ( grndetl.GRC_SLNO    in    ('" & Trim(GrcSlno).Replace("'", "''").Replace(",", "','") & "')) "
            strSQL += "  AND (NVL(grndetl.grn_actqty,0) > NVL(grndetl.grn_mrkqty,0) "
            strSQL += "  OR NVL(grndetl.grn_actfree,0)  > NVL(grndetl.grn_mrkfree,0)) "
            strSQL += "  GROUP BY grndetl.gr_no, "
            strSQL += "    grndetl.grd_date, "
            strSQL += "    grndetl.grc_slno, "
            strSQL += "    grndetl.it_code, "
            strSQL += "    grndetl.itc_slno, meddesc.itc_desc "
            strSQL += "  ORDER BY grndetl.grc_slno, "
            strSQL += "    grndetl.itc_slno ASC "
            strSQL += "  ) "
            ' The outer grouping drops itc_slno, so several detail lines of the same item under
            ' one grc_slno collapse into one row with summed totals.
            strSQL += "GROUP BY gr_no, "
            strSQL += "  grd_date, "
            strSQL += "  grc_slno, "
            strSQL += "  it_code, itc_desc "
            ' Ordering by the largest serialnum in each group places an item where its last detail
            ' line fell in the grc_slno and itc_slno order.
            strSQL += "ORDER BY MAX(serialnum)"

            _OleDbCommand.CommandText = strSQL
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                                                     System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & _
                                                     " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                     " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "Get Detailed GRNs"

#End Region


#Region " Get POtremplate Names "

    ''' <summary>
    ''' Lists template names and PO_SLNO from POTERMSTEMPLATEMAST in name order, on its own OleDb
    ''' connection. Returns Nothing on error.
    ''' </summary>
    Public Function GetPOTemplatesNames(Optional ByVal _filter As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oSqlCon As New OleDbConnection
        Dim oSqlCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim stSQL As String = ""
        Dim Mhcode As String = ""
        Try
            oSqlCon.ConnectionString = oAppSettings.GetConnectionString
            oSqlCon.Open()
            oSqlCmd.Connection = oSqlCon


            stSQL = " SELECT POC_TEMPLATENAME, PO_SLNO FROM POTERMSTEMPLATEMAST "
            ' _filter is appended as raw SQL after WHERE, so callers pass only the condition text.
            ' A blank or whitespace-only filter returns all rows.
            If _filter.Trim.Length > 0 Then
                stSQL &= " where  "
                stSQL &= _filter.Trim
            End If
            stSQL &= " ORDER BY POC_TEMPLATENAME ASC "
            oSqlCmd.CommandText = stSQL
            Using dReader As OleDbDataReader = oSqlCmd.ExecuteReader
                dt.Load(dReader)
            End Using
            oSqlCon.Close()
            Return dt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & _
                                                     System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & _
                                                     " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                     " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oSqlCmd.Dispose()
            oSqlCon.Dispose()
        End Try
    End Function

#End Region


#Region " Save POTemplates "


    ''' <summary>
    ''' Inserts a PO terms template, or replaces an existing one, inside a transaction. A TemplateId
    ''' of 0 means a new template that gets a generated key. A nonzero TemplateId deletes the row
    ''' with that PO_SLNO, if present, and inserts the new data under the same key. Returns True on
    ''' commit and False on any error other than a primary key clash.
    ''' </summary>
    Public Function SavePOTemplate(ByVal TemplateDTO As POTemplate) As Boolean

        Dim oAppSettings As New AppSettings
        Dim oSqlCon As OracleClient.OracleConnection
        Dim oSqlCmd As OracleClient.OracleCommand
        Dim strSql As String = ""
        Dim Mhcode As String = ""
        Dim _SqlTrans As OracleClient.OracleTransaction
        Dim _retry As Boolean = False
        ' Remembers whether the caller asked for a new template, because TemplateId is overwritten
        ' below and a retry must generate a fresh key.
        Dim _newTemplate As Boolean = (TemplateDTO.TemplateId = 0)


        oSqlCon = New OracleClient.OracleConnection

        oSqlCmd = New OracleClient.OracleCommand
        oSqlCon.ConnectionString = oAppSettings.GetConnectionStringForFunc
        ' The connection is opened once, outside the loop, and reused by every retry. Only the
        ' transaction is started anew on each pass.
        oSqlCon.Open()
        oSqlCmd.Connection = oSqlCon

        While True

            _retry = False
            _SqlTrans = oSqlCon.BeginTransaction
            oSqlCmd.Transaction = _SqlTrans
            ' Clears the tname and tdata parameters added by a previous failed attempt so the
            ' retry does not add them twice.
            oSqlCmd.Parameters.Clear()
            Try

                With TemplateDTO
                    If .TemplateId = 0 Then
                        ' The nested NVLs make the query return 0 rather than null when the table
                        ' is empty or every PO_SLNO is null.
                        strSql = "SELECT nvl(MAX( NVL(PO_SLNO, 0)),0)  MaxSlNo  FROM POTERMSTEMPLATEMAST"
                        oSqlCmd.CommandText = strSql
                        Dim lastid = oSqlCmd.ExecuteScalar()

                        If Not IsNothing(lastid) AndAlso lastid IsNot DBNull.Value AndAlso Len(Trim(CType(lastid, String))) > 0 Then
                            ' The new key is the current year followed by the last six digits of
                            ' the current maximum plus one, zero-padded to six. For example, a
                            ' maximum ending in 000041 yields the year followed by 000042. A
                            ' maximum of 0 takes the Right/Val path and yields the year followed
                            ' by 000001.
                            .TemplateId = Val(Now().Year.ToString() & (Val(Right(lastid.ToString(), 6)) + 1).ToString().PadLeft(6, "0"))
                        Else
                            ' This branch is taken only when the scalar comes back null, DBNull or
                            ' blank, and it gives the same "year plus 000001" key.
                            .TemplateId = Val(Now().Year.ToString() & ("1").PadLeft(6, "0"))
                        End If

                        If IsNothing(.TemplateId) Then
                            Throw New Exception("Primary Key Generated Error")
                        End If

                        strSql = "          INSERT INTO POTERMSTEMPLATEMAST (PO_SLNO,"
                        strSql &= "                        POC_TEMPLATENAME,"
                        strSql &= "                        POC_TEMPLATE,"
                        strSql &= "                        US_CODE,"
                        strSql &= "                        POD_EDDATE,"
                        strSql &= "                        MH_CODE)"
                        ' The numeric key is placed in the SQL text, while the template name and
                        ' body go in through the :tname and :tdata bind parameters.
                        strSql &= "   VALUES (" & .TemplateId & ","
                        strSql &= "           :tname,"
                        strSql &= "           :tdata,"
                        ' US_CODE and MH_CODE are taken from the UserCode and HoCode session
                        ' values with single quotes doubled, and POD_EDDATE is set to the database
                        ' sysdate.
                        strSql &= "          '" & Replace(CStr(HttpContext.Current.Session("UserCode")), "'", "''") & "',"
                        strSql &= "          sysdate,'" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "')"

                        oSqlCmd.CommandText = strSql
                        oSqlCmd.Parameters.AddWithValue("tname", .TemplateName)
                        oSqlCmd.Parameters.AddWithValue("tdata", .TemplateData)
                    Else
                        ' The delete and the insert run in the same transaction, so a failed
                        ' insert also restores the deleted row on rollback.
                        strSql = "select count(*) from POTERMSTEMPLATEMAST where PO_SLNO = '" & .TemplateId & "'"
                        oSqlCmd.CommandText = strSql
                        Dim ccnt As Integer = oSqlCmd.ExecuteScalar()
                        If ccnt > 0 Then
                            strSql = "DELETE FROM POTERMSTEMPLATEMAST  WHERE PO_SLNO = '" & .TemplateId & "'"
                            oSqlCmd.CommandText = strSql
                            oSqlCmd.ExecuteNonQuery()
                        End If

                        strSql = "          INSERT INTO POTERMSTEMPLATEMAST (PO_SLNO,"
                        strSql &= "                        POC_TEMPLATENAME,"
                        strSql &= "                        POC_TEMPLATE,"
                        strSql &= "                        US_CODE,"
                        strSql &= "                        POD_EDDATE,"
                        strSql &= "                        MH_CODE)"
                        strSql &= "   VALUES (" & .TemplateId & ","
                        strSql &= "           :tname,"
                        strSql &= "           :tdata,"
                        strSql &= "          '" & Replace(CStr(HttpContext.Current.Session("UserCode")), "'", "''") & "',"
                        strSql &= "          sysdate,'" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "')"

                        oSqlCmd.CommandText = strSql
                        oSqlCmd.Parameters.AddWithValue("tname", .TemplateName)
                        oSqlCmd.Parameters.AddWithValue("tdata", .TemplateData)

                    End If

                End With

                ' This statement runs the INSERT built by whichever branch was taken above.
                oSqlCmd.ExecuteNonQuery()
                _SqlTrans.Commit()

                Return True
            Catch ex As Exception
                _SqlTrans.Rollback()
                ' A primary key clash on PK_POTERMSTEMPLATEMAST, detected by the exception
                ' message, rolls back and retries. For a new template, the key is reset to 0 so
                ' the next pass reads the maximum again.
                If ex.Message.Contains("PK_POTERMSTEMPLATEMAST") Then
                    _retry = True
                    If _newTemplate Then TemplateDTO.TemplateId = 0
                    ' Continue While runs the Finally block first. Because _retry is True at that
                    ' point, the connection stays open for the next pass.
                    Continue While
                Else
                    oAppSettings.SaveTextToFile("Method : " & _
                                                            System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & _
                                                            " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                            " , Exception: " & ex.Message & _
                                                " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")

                    Return False
                End If

            Finally

                ' The connection and command are released only when the loop is ending, whether by
                ' a return on success or by a logged failure.
                If Not _retry Then
                    oSqlCon.Close()
                    oSqlCmd.Dispose()
                    oSqlCon.Dispose()
                End If
            End Try

        End While

    End Function


#End Region

    ''' <summary>
    ''' Returns at most 50 active stores (STC_STATUS 'Y', with null treated as 'N') for the given
    ''' HoCode that are assigned to the session's UserCode, sorted by PSC_DESC. StCode narrows the
    ''' result to one store. Returns Nothing on error.
    ''' </summary>
    Public Function GetStorer(HoCode As String, Optional ByVal StCode As String = "", Optional ByVal word As String = "") As DataTable
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSQL = " SELECT  PSTPARAM.ST_CODE , PSTPARAM.PSC_DESC  FROM PSTPARAM, STORE ,ASSIGN_OUTLET "
            strSQL += "WHERE  PSTPARAM.ST_CODE = STORE.ST_CODE AND    "
            strSQL += "PSC_MHCODE= '" & Replace(HoCode, "'", "''") & "'   AND NVL(STORE.STC_STATUS,'N') ='Y' and "
            strSQL += "ASSIGN_OUTLET.US_CODE= '" & Replace(CStr(HttpContext.Current.Session("UserCode")), "'", "''") & "' "
            If StCode.Trim.Trim.Length > 0 Then
                strSQL += " AND  PSTPARAM.ST_CODE= '" & StCode.Trim.Replace("'", "''") & "'   "
            End If
            If word.Trim.Length > 0 Then
                ' word is added unchanged as an extra SQL condition, so callers pass complete
                ' condition text.
                strSQL += " AND " & word & " "
            End If
            strSQL += " AND  PSTPARAM.ST_CODE= ASSIGN_OUTLET.OUC_STCODE  "

            ' ORDER BY 2 sorts by the second selected column, PSC_DESC.
            strSQL += "ORDER BY 2 ASC "
            ' Wrapping the sorted query before applying ROWNUM makes the 50-row limit take the
            ' first 50 rows by PSC_DESC, not 50 arbitrary rows.
            strSQL = "SELECT * FROM (" & strSQL & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = strSQL
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & _
                                                     System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & _
                                                     " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                     " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#Region " Get POTemplates "

    ''' <summary>
    ''' Loads full POTERMSTEMPLATEMAST rows in template-name order over an OracleClient connection
    ''' built from GetConnectionStringForFunc. Returns Nothing on error.
    ''' </summary>
    Public Function GetPOTemplates(Optional ByVal _filter As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oSqlCon As New OracleClient.OracleConnection
        Dim oSqlCmd As New OracleClient.OracleCommand
        Dim dt As New DataTable
        Dim stSQL As String = ""
        Try
            oSqlCon.ConnectionString = oAppSettings.GetConnectionStringForFunc
            oSqlCon.Open()
            oSqlCmd.Connection = oSqlCon


            stSQL = " SELECT * FROM POTERMSTEMPLATEMAST "
            ' Same filter rule as GetPOTemplatesNames: the raw condition is added after WHERE only
            ' when it is not blank.
            If _filter.Trim.Length > 0 Then
                stSQL &= " where  "
                stSQL &= _filter.Trim
            End If
            stSQL &= " ORDER BY POC_TEMPLATENAME ASC "
            oSqlCmd.CommandText = stSQL
            Using dReader As OracleClient.OracleDataReader = oSqlCmd.ExecuteReader
                dt.Load(dReader)
            End Using
            oSqlCon.Close()
            Return dt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & _
                                                     System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & _
                                                     " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                     " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally closes the connection again after the success path has already closed it, so
            ' it is also closed when an exception occurs.
            oSqlCon.Close()
            oSqlCmd.Dispose()
            oSqlCon.Dispose()
            oAppSettings = Nothing
        End Try
    End Function

#End Region

#Region "Get saved po terms"
    ''' <summary>
    ''' Loads rows from POTERMSTEMPLATE, optionally narrowed by a raw WHERE condition, with no ORDER
    ''' BY, so row order is whatever the database returns. Returns Nothing on error.
    ''' </summary>
    Public Function GetSavedPOterms(Optional ByVal _filter As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oSqlCon As New OracleClient.OracleConnection
        Dim oSqlCmd As New OracleClient.OracleCommand
        Dim dt As New DataTable
        Dim stSQL As String = ""
        Try
            oSqlCon.ConnectionString = oAppSettings.GetConnectionStringForFunc
            oSqlCon.Open()
            oSqlCmd.Connection = oSqlCon


            stSQL = " SELECT * FROM POTERMSTEMPLATE "
            If _filter.Trim.Length > 0 Then
                stSQL &= " where  "
                stSQL &= _filter.Trim
            End If
            oSqlCmd.CommandText = stSQL
            Using dReader As OracleClient.OracleDataReader = oSqlCmd.ExecuteReader
                dt.Load(dReader)
            End Using
            oSqlCon.Close()
            Return dt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & _
                                                     System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & _
                                                     " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & _
                                                     " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oSqlCon.Close()
            oSqlCmd.Dispose()
            oSqlCon.Dispose()
            oAppSettings = Nothing
        End Try
    End Function
#End Region

End Class
