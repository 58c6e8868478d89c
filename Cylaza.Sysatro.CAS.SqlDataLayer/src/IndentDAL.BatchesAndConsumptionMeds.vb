' Reads pharmacy data from an Oracle database over OleDb: stock batches of an item, searchable
' item lists with on-hand quantities, item categories, a hospital month value and consumption
' financial years. Each method opens its own connection from AppSettings, builds SQL text with
' positional ? placeholders, loads the reader into a new DataTable and returns it. OleDb binds ?
' by position, so each conditional SQL fragment is appended together with its AddWithValue call,
' keeping parameters in the same order as their placeholders. When a step fails, the Catch logs
' through AppSettings.SaveTextToFile and returns Nothing, and the Finally block disposes the
' command and connection.
Imports Cylaza.Sysatro.CAS.SqlLayer.Core.Interface
Imports Cylaza.Sysatro.CAS.SqlLayer.Core.Model
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.SqlLayer.Core.Classes
Partial Public Class IndentDAL

#Region "GetBatchList"
    ''' <summary>
    ''' With mode left empty, returns one row per stock batch of the item at the outlet, joined to
    ''' the item master, category, tax and outlet detail rows. Any other mode returns only the item
    ''' master, category and tax fields of the item, with no batch rows. CalFrom SR or SA keeps
    ''' expired batches in the list. SearchVal narrows batches by part of the batch number, ignoring
    ''' case.
    ''' </summary>
    Public Function GetBatchList(ByVal ItemCode As String, ByVal OutletCode As String, Optional ByVal mode As String = "", Optional ByVal SearchVal As String = "", Optional ByVal CalFrom As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()
        Dim ds As DataTable = New DataTable()
        Dim strSql As String = ""
        Dim strFilterCriteria As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            cmd.Connection = conn
            If mode = "" Then
                ' ROW_NUMBER over a constant partition numbers all returned batches 1, 2, 3 and so
                ' on in batch-number order, giving the serial column lblSlNo.
                strSql += "SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY Itc_Batchno) lblSlNo, "
                strSql += "       Phamedstock.Itc_Docno, "
                strSql += "       Phamedstock.PHC_STCODE, "
                strSql += "       Phamedstock.Itc_Doctype, "
                strSql += "       Phamedstock.Itc_Slno, "
                strSql += "       Phamedstock.Su_Code, "
                strSql += "       INITCAP(PSTPARAM.PSC_DESC) PSC_DESC, "
                strSql += "       to_char(Itd_Expdate,'dd/MM/yyyy') Itd_Expdate ,"
                strSql += "       NVL(Phamedstock.Itn_Qty,0) Itn_Qty , "
                ' Loose quantity is rounded to 2 decimals but has no NVL, so a null stays null,
                ' unlike the neighbouring columns.
                strSql += "       round( Phamedstock.Itn_Loose,2) Itn_loose, "
                strSql += "       NVL(Phamedstock.Itc_Purtype,'N') Itc_Purtype , "
                strSql += "       NVL(Phamedstock.Itn_Prate,0) Itn_Prate, "
                strSql += "       NVL(Phamedstock.Itn_Mrp, 0) Itn_Mrp , "
                ' DECODE turns both a null and a zero strip or pack count into 1 and leaves other
                ' values alone. For example, null gives 1, 0 gives 1 and 10 gives 10. The item
                ' master's strip and pack get the same mapping further down.
                strSql += "       DECODE(NVL(Phamedstock.Itn_Strip,1),0,1,NVL(Phamedstock.Itn_Strip,1)) Itn_Strip, "
                strSql += "       DECODE(NVL(Phamedstock.Itn_Pack,1),0,1,NVL(Phamedstock.Itn_Pack,1)) Itn_Pack , "
                strSql += "       Phamedstock.Tx_Code, "
                strSql += "       NVL(Phamedstock.Itn_Originalmrp,0) Itn_Originalmrp, "
                strSql += "       NVL(Phamedstock.Itc_Mrptype,'N') Itc_Mrptype, "
                strSql += "       Phamedstock.Itc_Batchno Batch, nvl(phamedstock.itc_purtype,'N') itc_purtype, to_char(phamedstock.itd_docdt,'dd/mm/yyyy') itd_docdt ,  "
                strSql += "       INITCAP(medcategory.mcc_desc) mcc_desc,  initcap(meddesc.itc_desc) itc_desc ,     "
                strSql += "    NVL(MEDDESC.ITC_BREAKABLE,'N') ITC_BREAKABLE,"
                strSql += "  NVL(meddesc.ITN_BREAKQTY,0) ITN_BREAKQTY , "
                strSql += " medcategory.mc_code ,meddesc.it_code  , NVL(meddesc.itn_mrp,0) medMrp,  nvl(meddesc.ITN_LPRATE,0) medprate ,   "
                strSql += " NVL(meddesc.itc_mrptype,'N') medmrptype , NVL(meddesc.ITC_PURTYPE,'N') medpurtype ,DECODE(NVL(meddesc.Itn_Strip,1),0,1,NVL(meddesc.Itn_Strip,1)) meditnstrip ,DECODE(NVL(meddesc.itn_pack,1),0,1,NVL(meddesc.itn_pack,1)) meditnpack ,NVL(meddesc.itn_qty,0) meditnqty  "
                ' TXN_SALPER and Txc_Desc follow the batch's own tax code, while MedtxCode and
                ' MedTax follow the item master's tax code, so the two can differ on one row.
                ' mcc_batchrqd defaults to 'Y' when null.
                strSql += ", TAX.TXN_SALPER ,nvl(medcategory.mcc_batchrqd,'Y') mcc_batchrqd, meddesc.tx_code  MedtxCode,  "
                ' CSSD counts the RECALLEDKITS rows that match this stock row on item, batch,
                ' document number, document type and serial. 0 means no matching recall entry.
                strSql += " (SELECT NVL(COUNT(*),0) FROM RECALLEDKITS "
                strSql += "  WHERE IT_CODE=PHAMEDSTOCK.IT_CODE "
                strSql += "  AND ITC_BATCHNO=PHAMEDSTOCK.ITC_BATCHNO "
                strSql += "  AND ITC_DOCNO=PHAMEDSTOCK.ITC_DOCNO "
                strSql += "  AND ITC_DOCTYPE=PHAMEDSTOCK.ITC_DOCTYPE "
                ' ITN_QOH and ITN_LOSSE come from the PHAMEDDETL row matched on item and outlet,
                ' so the same values repeat on every batch row of the item. Itn_Qty and Itn_loose
                ' belong to the single batch.
                strSql += "  AND ITC_SLNO=PHAMEDSTOCK.ITC_SLNO  ) CSSD,NVL(PHAMEDDETL.ITN_QOH,0) ITN_QOH,NVL(PHAMEDDETL.ITN_LOSSE,0) ITN_LOSSE,Tax.Txc_Desc,  "
                strSql += " (Select Txc_Desc From Tax Where Tx_Code = Meddesc.Tx_Code) MedTax "
                ' These are old-style comma joins. PSTPARAM is outer-joined through the (+)
                ' marker, so a batch whose PHC_STCODE has no PSTPARAM row is still returned with a
                ' null PSC_DESC. meddesc, medcategory, tax and PHAMEDDETL are inner joins, so a
                ' missing row in any of them drops the batch.
                strSql += "  FROM Phamedstock,PSTPARAM, meddesc, medcategory   , tax,PHAMEDDETL "
                ' The first two placeholders bind item code and then outlet code. A Nothing
                ' argument is sent as an empty string rather than DBNull.
                strSql += " WHERE     Phamedstock.It_Code = ? "
                cmd.Parameters.AddWithValue("?", If(ItemCode, ""))
                strSql += "       AND Phamedstock.Ou_Code = ? "
                cmd.Parameters.AddWithValue("?", If(OutletCode, ""))
                strSql += "       AND PHAMEDSTOCK.IT_CODE =PHAMEDDETL.IT_CODE "
                strSql += "       AND PHAMEDSTOCK.OU_CODE =PHAMEDDETL.OU_CODE "
                strSql += "       AND meddesc.it_code = phamedstock.it_code "
                strSql += "       AND medcategory.mc_code = meddesc.mc_code "
                strSql += "       AND Phamedstock.PHC_STCODE = PSTPARAM.ST_CODE(+) "
                ' SYSDATE is cut to midnight through the char round trip, so batches expiring
                ' today are kept and those that expired yesterday or earlier are dropped.
                If CalFrom <> "SR" And CalFrom <> "SA" Then
                    strSql += " AND Itd_Expdate >= to_date(to_char(SYSDATE,'DD/MM/YYYY'),'DD/MM/YYYY') "
                End If
                strSql += " and  phamedstock.tx_code  = tax.tx_code"
                If SearchVal <> "" Then
                    ' This is appended after all fixed placeholders, so it becomes the third ? and
                    ' matches the parameter added next. The word is upper-cased to compare with
                    ' UPPER of the column, so "ab" finds batch "xAb12".
                    strSql = strSql & " AND UPPER(PHAMEDSTOCK.ITC_BATCHNO) LIKE '%' || ? || '%'"
                    cmd.Parameters.AddWithValue("?", SearchVal.ToUpper)
                End If
                ' When the outlet's ZeroStock setting is on, batches with neither full nor loose
                ' quantity above zero are left out, counting null as 0.
                If GetOutletSettings("", "").ZeroStock Then
                    strSql += " AND (NVL(PHAMEDSTOCK.ITN_QTY,0) > 0 OR NVL(PHAMEDSTOCK.ITN_LOOSE,0) > 0 )  "
                End If
            Else
                ' This query returns the item fields whether or not the item has stock rows. Here
                ' mcc_batchrqd comes back as stored, without the 'Y' default the batch query
                ' applies.
                strSql = "SELECT INITCAP (medcategory.mcc_desc) mcc_desc, "
                strSql += "       INITCAP (meddesc.itc_desc) itc_desc, "
                strSql += "       NVL(MEDDESC.ITC_BREAKABLE,'N') ITC_BREAKABLE, "
                strSql += "       NVL(meddesc.ITN_BREAKQTY,0) ITN_BREAKQTY, "
                strSql += "       medcategory.mc_code, "
                strSql += "       meddesc.it_code, "
                strSql += "       NVL(meddesc.itn_mrp,0) medMrp, "
                strSql += "       NVL(meddesc.ITN_LPRATE,0) medprate, "
                strSql += "       NVL(meddesc.itc_mrptype,'N') medmrptype, "
                strSql += "       NVL(meddesc.ITC_PURTYPE,'N') medpurtype, "
                strSql += "       DECODE(NVL(meddesc.Itn_Strip,1),0,1,NVL(meddesc.Itn_Strip,1)) meditnstrip, "
                strSql += "       DECODE(NVL(meddesc.itn_pack,1),0,1,NVL(meddesc.itn_pack,1)) meditnpack, "
                strSql += "       NVL(meddesc.itn_qty,0) meditnqty, "
                strSql += "       TAX.TXN_SALPER, "
                strSql += "       medcategory.mcc_batchrqd, "
                strSql += "       meddesc.tx_code MedtxCode,tax.Txc_Desc MedTax  "
                strSql += "  FROM meddesc, medcategory, tax "
                strSql += " WHERE     meddesc.It_Code = ? "
                ' This query has only one placeholder, so SearchVal, CalFrom and the ZeroStock
                ' setting have no effect in this mode.
                cmd.Parameters.AddWithValue("?", If(ItemCode, ""))
                strSql += "       AND medcategory.mc_code = meddesc.mc_code "
                strSql += "       AND meddesc.tx_code = tax.tx_code "
            End If
            cmd.CommandText = strSql
            ' Load reads the whole reader into the DataTable. The Using block closes the reader
            ' before the connection is closed.
            Using objDataReader As OleDbDataReader = cmd.ExecuteReader
                ds.Load(objDataReader)
            End Using
            conn.Close()
            Return ds
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so this path expects to run inside a
            ' web request. The same holds for every method here.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "Return Medicine"
    ''' <summary>
    ''' Lists active, unblocked items held at an outlet, with their quantities, optionally filtered
    ''' by category and a search word over name or alias. Mode SR or OP gives a plain listing. Any
    ''' other mode nets expired stock out of the quantities. At most 50 rows, sorted by item name,
    ''' are returned either way.
    ''' </summary>
    Public Function StockConsumGetMedList(ByVal sword As String, ByVal OutletCode As String, Optional ByVal mc_code As String = "", Optional ByVal mode As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()
        Dim ds As DataTable = New DataTable()
        Dim StrTmp As String = ""
        Dim strFilterCriteria As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = conn
            ' The default path is a UNION ALL of two row sets. The first holds each item's on-hand
            ' ITN_QOH and ITN_LOSSE from PHAMEDDETL. The second holds the negated totals of its
            ' expired PHAMEDSTOCK batches. The outer query sums both per item, giving on-hand
            ' minus expired.
            If mode <> "SR" And mode <> "OP" Then
                StrTmp = "SELECT IT_CODE,"
                StrTmp = StrTmp & "ITC_ALIAS, MEDCODE, MEDDESC, mc_code, MCC_DESC, "
                ' sign() is 1 only for a positive total, so a zero or negative net shows as 0. For
                ' example, on-hand 30 with expired batches totalling 12 gives 30 + (-12) = 18.
                ' With 40 expired the sum is -10 and 0 is shown. Loose quantity works the same
                ' way.
                StrTmp = StrTmp & "decode(sign(SUM(ITN_QOH)),1,sum(ITN_QOH),0)ITN_QOH,"
                StrTmp = StrTmp & "decode(sign(SUM(ITN_LOSSE)),1,sum(ITN_LOSSE),0)ITN_LOSSE,"
                StrTmp = StrTmp & "ITC_BREAKABLE,ITN_BREAKQTY,MCC_BATCHRQD , ITC_MRPLESS_STOCKVAL, TXN_SALPER from( "
                StrTmp = StrTmp & "  SELECT  "
                StrTmp = StrTmp & "         (MEDDESC.IT_CODE), "
                StrTmp = StrTmp & "         ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY MEDDESC.ITC_DESC) LBLSLNO, "
                StrTmp = StrTmp & "         MEDDESC.ITC_ALIAS, "
                StrTmp = StrTmp & "         MEDDESC.IT_CODE MEDCODE, "
                StrTmp = StrTmp & "         INITCAP(MEDDESC.ITC_DESC)MEDDESC, "
                StrTmp = StrTmp & "         MEDDESC.MC_CODE, "
                StrTmp = StrTmp & "         INITCAP (MEDCATEGORY.MCC_DESC) MCC_DESC, "
                ' The on-hand branch reads PHAMEDDETL quantities with nulls as 0, and reads the
                ' tax percent through a scalar subquery on the item's tax code.
                StrTmp = StrTmp & "NVL(ITN_QOH,0) ITN_QOH,NVL(ITN_LOSSE,0) ITN_LOSSE,NVL(ITC_BREAKABLE,'N') ITC_BREAKABLE,NVL(ITN_BREAKQTY,0) ITN_BREAKQTY,NVL(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD,NVL(MEDDESC.ITC_MRPLESS_STOCKVAL,'N') ITC_MRPLESS_STOCKVAL, (select TAX.TXN_SALPER from tax where tx_code=MEDDESC.TX_CODE) TXN_SALPER "
                StrTmp = StrTmp & "    FROM MEDDESC, PHAMEDDETL, MEDCATEGORY "
                StrTmp = StrTmp & "   WHERE     PHAMEDDETL.IT_CODE = MEDDESC.IT_CODE "
                StrTmp = StrTmp & "         AND MEDDESC.ITC_STATUS = 'Y' "
                StrTmp = StrTmp & "         AND NVL(MEDDESC.ITC_BLOCK,'N') = 'N' "
                StrTmp = StrTmp & "         AND PHAMEDDETL.OU_CODE = ? "
                cmd.Parameters.AddWithValue("?", If(OutletCode, ""))
                ' In a central hospital setup, rows are also limited to the PHC_MHCODE held in the
                ' session's HoCode value. The placeholder and its parameter are added in the same
                ' step to keep the positional order.
                If GetHospitalSettings().CentralHospital Then
                    StrTmp = StrTmp & " AND PHAMEDDETL.PHC_MHCODE= ?"
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                End If
                If mc_code <> "" Then
                    StrTmp = StrTmp & "         AND MEDDESC.MC_CODE = ? "
                    cmd.Parameters.AddWithValue("?", mc_code)
                End If
                If sword <> "" Then
                    ' Mode AL matches the alias only. Any other mode matches the upper-cased word
                    ' in the description or the alias, which binds the same value twice, once per
                    ' placeholder.
                    If mode = "AL" Then
                        StrTmp = StrTmp & " AND UPPER(MEDDESC.ITC_ALIAS) LIKE '%' || ? || '%'"
                        cmd.Parameters.AddWithValue("?", sword.ToUpper)
                    Else
                        StrTmp = StrTmp & " AND ( UPPER(MEDDESC.ITC_DESC) LIKE '%' || ? || '%' OR UPPER(MEDDESC.ITC_ALIAS) LIKE '%' || ? || '%' ) "
                        cmd.Parameters.AddWithValue("?", sword.ToUpper)
                        cmd.Parameters.AddWithValue("?", sword.ToUpper)
                    End If
                End If
                ' Mode CS keeps only items flagged consumable and not flagged as asset items, with
                ' null flags counting as 'N'.
                If mode = "CS" Then
                    StrTmp = StrTmp & "And Nvl(Meddesc.Itc_Consumable,'N') = 'Y' And Nvl(Meddesc.Itc_Assestitem,'N') = 'N' "
                End If

                StrTmp = StrTmp & "         AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
                ' The expired branch repeats the outlet, central hospital, category, search and CS
                ' filters so both halves cover the same items. Its parameters are added again
                ' because every placeholder binds on its own.
                StrTmp = StrTmp & " UNION ALL "
                StrTmp = StrTmp & "SELECT (MEDDESC.IT_CODE)IT_CODE,"
                StrTmp = StrTmp & "         ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY MEDDESC.ITC_DESC) LBLSLNO, "
                StrTmp = StrTmp & "MEDDESC.ITC_ALIAS ITC_ALIAS,"
                StrTmp = StrTmp & "MEDDESC.IT_CODE MEDCODE,"
                StrTmp = StrTmp & "INITCAP(MEDDESC.ITC_DESC)MEDDESC,"
                StrTmp = StrTmp & "MEDDESC.MC_CODE MC_CODE,"
                StrTmp = StrTmp & "INITCAP (MEDCATEGORY.MCC_DESC) MCC_DESC,"
                ' Expired quantities are multiplied by -1, so adding this row to the on-hand row
                ' in the outer sum subtracts them.
                StrTmp = StrTmp & "sum(NVL(PHAMEDSTOCK.ITN_QTY,0))  * -1 ITN_QOH ,"
                StrTmp = StrTmp & "sum(NVL(PHAMEDSTOCK.ITN_LOOSE,0))* -1 ITN_LOSSE ,NVL(ITC_BREAKABLE,'N') ITC_BREAKABLE,NVL(ITN_BREAKQTY,0) ITN_BREAKQTY,NVL(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD ,NVL(MEDDESC.ITC_MRPLESS_STOCKVAL,'N') ITC_MRPLESS_STOCKVAL, (select TAX.TXN_SALPER from tax where tx_code=MEDDESC.TX_CODE) TXN_SALPER "
                StrTmp = StrTmp & "FROM MEDDESC, "
                StrTmp = StrTmp & "MEDCATEGORY, "
                StrTmp = StrTmp & "PHAMEDSTOCK "
                StrTmp = StrTmp & "WHERE PHAMEDSTOCK.IT_CODE = MEDDESC.IT_CODE "
                StrTmp = StrTmp & "AND MEDDESC.ITC_STATUS              = 'Y'"
                StrTmp = StrTmp & "AND NVL(MEDDESC.ITC_BLOCK,'N')      = 'N'"
                StrTmp = StrTmp & "AND PHAMEDSTOCK.OU_CODE             = ? "
                cmd.Parameters.AddWithValue("?", If(OutletCode, ""))
                If GetHospitalSettings().CentralHospital Then
                    StrTmp = StrTmp & " AND PHAMEDSTOCK.PHC_MHCODE= ?"
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                End If
                If mc_code <> "" Then
                    StrTmp = StrTmp & "         AND MEDDESC.MC_CODE = ? "
                    cmd.Parameters.AddWithValue("?", mc_code)
                End If
                ' Only batches whose expiry day is before today count as expired. A batch expiring
                ' today stays in the on-hand figure, in line with the batch list above.
                StrTmp = StrTmp & "AND TRUNC (PHAMEDSTOCK.Itd_Expdate) < TRUNC(SYSDATE)"
                If sword <> "" Then
                    If mode = "AL" Then
                        StrTmp = StrTmp & " AND UPPER(MEDDESC.ITC_ALIAS) LIKE '%' || ? || '%'"
                        cmd.Parameters.AddWithValue("?", sword.ToUpper)
                    Else
                        StrTmp = StrTmp & " AND ( UPPER(MEDDESC.ITC_DESC) LIKE '%' || ? || '%' OR UPPER(MEDDESC.ITC_ALIAS) LIKE '%' || ? || '%' ) "
                        cmd.Parameters.AddWithValue("?", sword.ToUpper)
                        cmd.Parameters.AddWithValue("?", sword.ToUpper)
                    End If
                End If
                If mode = "CS" Then
                    StrTmp = StrTmp & "And Nvl(Meddesc.Itc_Consumable,'N') = 'Y' And Nvl(Meddesc.Itc_Assestitem,'N') = 'N' "
                End If
                StrTmp = StrTmp & "         AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
                ' TX_CODE is in the grouping because the tax subquery in the select list reads
                ' MEDDESC.TX_CODE per group.
                StrTmp = StrTmp & "group by MEDDESC.IT_CODE,  "
                StrTmp = StrTmp & "ITC_ALIAS,"
                StrTmp = StrTmp & "MEDDESC.ITC_DESC,"
                StrTmp = StrTmp & "MEDDESC.MC_CODE,"
                StrTmp = StrTmp & "MCC_DESC,"
                StrTmp = StrTmp & "ITC_BREAKABLE,"
                StrTmp = StrTmp & "ITN_BREAKQTY,MCC_BATCHRQD , MEDDESC.ITC_MRPLESS_STOCKVAL, MEDDESC.TX_CODE "
                StrTmp = StrTmp & ") "
                ' The outer grouping merges the on-hand and expired rows of each item into one row
                ' and drops LBLSLNO. An item with expired stock but no PHAMEDDETL row at the
                ' outlet still appears, with quantities clamped to 0.
                StrTmp = StrTmp & "GROUP BY IT_CODE,"
                StrTmp = StrTmp & "ITC_ALIAS,"
                StrTmp = StrTmp & "MEDCODE,"
                StrTmp = StrTmp & "MEDDESC,"
                StrTmp = StrTmp & "MC_CODE,"
                StrTmp = StrTmp & "MCC_DESC,"
                StrTmp = StrTmp & "ITC_BREAKABLE,"
                StrTmp = StrTmp & "ITN_BREAKQTY,MCC_BATCHRQD , ITC_MRPLESS_STOCKVAL, TXN_SALPER "
                ' With ZeroStock on, items whose net full and loose totals are both zero or below
                ' are dropped. The raw sums are tested, and these are positive exactly when the
                ' clamped values are.
                If GetOutletSettings("", "").ZeroStock Then
                    StrTmp = StrTmp & " HAVING ( SUM(ITN_QOH) > 0 or SUM(ITN_LOSSE)>0 ) "
                End If
                StrTmp = StrTmp & "ORDER BY MEDDESC "
                ' ROWNUM is applied in a wrapping query, so it counts rows that are already sorted
                ' rather than rows in fetch order.
                StrTmp = "SELECT * FROM (" & StrTmp & ") WHERE ROWNUM <= 50"
            Else
                ' The SR and OP path returns one row per PHAMEDDETL row of the outlet, with
                ' quantities as stored, no expired-batch subtraction and no grouping.
                StrTmp = StrTmp & "  SELECT  "
                StrTmp = StrTmp & "         (MEDDESC.IT_CODE), "
                StrTmp = StrTmp & "         ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY MEDDESC.ITC_DESC) LBLSLNO, "
                StrTmp = StrTmp & "         MEDDESC.ITC_ALIAS, "
                StrTmp = StrTmp & "         MEDDESC.IT_CODE MEDCODE, "
                StrTmp = StrTmp & "         INITCAP(MEDDESC.ITC_DESC)MEDDESC, "
                StrTmp = StrTmp & "         MEDDESC.MC_CODE, "
                StrTmp = StrTmp & "         INITCAP (MEDCATEGORY.MCC_DESC) MCC_DESC, "
                ' The columns differ from the default path: LBLSLNO is kept, MCC_BATCHRQD is not
                ' returned, and MC_CODE is selected from both MEDDESC and MEDCATEGORY.
                StrTmp = StrTmp & "         MEDCATEGORY.MC_CODE,NVL(ITN_QOH,0) ITN_QOH,NVL(ITN_LOSSE,0) ITN_LOSSE,NVL(ITC_BREAKABLE,'N') ITC_BREAKABLE,NVL(ITN_BREAKQTY,0) ITN_BREAKQTY , NVL(MEDDESC.ITC_MRPLESS_STOCKVAL,'N') ITC_MRPLESS_STOCKVAL, (select TAX.TXN_SALPER from tax where tx_code=MEDDESC.TX_CODE) TXN_SALPER "
                StrTmp = StrTmp & "    FROM MEDDESC, PHAMEDDETL, MEDCATEGORY "
                StrTmp = StrTmp & "   WHERE     PHAMEDDETL.IT_CODE = MEDDESC.IT_CODE "
                StrTmp = StrTmp & "         AND MEDDESC.ITC_STATUS = 'Y' "
                StrTmp = StrTmp & "         AND NVL(MEDDESC.ITC_BLOCK,'N') = 'N' "
                StrTmp = StrTmp & "         AND PHAMEDDETL.OU_CODE = ? "
                cmd.Parameters.AddWithValue("?", If(OutletCode, ""))
                If GetHospitalSettings().CentralHospital Then
                    StrTmp = StrTmp & " AND PHAMEDDETL.PHC_MHCODE= ?"
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                End If
                If mc_code <> "" Then
                    StrTmp = StrTmp & "         AND MEDDESC.MC_CODE = ? "
                    cmd.Parameters.AddWithValue("?", mc_code)
                End If
                If sword <> "" Then
                    If mode = "AL" Then
                        StrTmp = StrTmp & " AND UPPER(MEDDESC.ITC_ALIAS) LIKE '%' || ? || '%'"
                        cmd.Parameters.AddWithValue("?", sword.ToUpper)
                    Else
                        StrTmp = StrTmp & " AND ( UPPER(MEDDESC.ITC_DESC) LIKE '%' || ? || '%' OR UPPER(MEDDESC.ITC_ALIAS) LIKE '%' || ? || '%' ) "
                        cmd.Parameters.AddWithValue("?", sword.ToUpper)
                        cmd.Parameters.AddWithValue("?", sword.ToUpper)
                    End If
                End If
                ' Inside this path the ZeroStock filter applies to SR only, so OP also lists items
                ' with no stock.
                If mode <> "OP" Then
                    If GetOutletSettings("", "").ZeroStock Then
                        StrTmp = StrTmp & "  AND ( NVL(ITN_QOH,0)>0 OR NVL(ITN_LOSSE,0)>0 ) "
                    End If
                End If
                StrTmp = StrTmp & "         AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
                StrTmp = StrTmp & "ORDER BY MEDDESC "
            End If
            cmd.CommandText = StrTmp
            Using objDataReader As OleDbDataReader = cmd.ExecuteReader
                ds.Load(objDataReader)
            End Using
            ' The first 50 items by name are kept, after ORDER BY.
            While ds.Rows.Count > 50
                ds.Rows.RemoveAt(ds.Rows.Count - 1)
            End While
            conn.Close()
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the code and description of active categories whose Mcc_Desc contains the
    ''' upper-cased search word, sorted by description. The column itself is not upper-cased, so a
    ''' match depends on how the stored description is cased. A Nothing sword raises an error at
    ''' ToUpper, and the Catch turns it into a Nothing result.
    ''' </summary>
    Public Function StockConsumGetMedCat(ByVal sword As String) As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()
        Dim ds As DataTable = New DataTable()
        Dim StrTmp As String = ""
        Dim strFilterCriteria As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = conn

            StrTmp = "Select   Mc_Code, initcap(Mcc_Desc)  Mcc_Desc From Medcategory Where Mcc_Status='Y' And  Mcc_Desc like '%' || ? || '%' Order By Mcc_Desc Asc"
            cmd.Parameters.AddWithValue("?", sword.ToUpper)


            cmd.CommandText = StrTmp
            Using objDataReader As OleDbDataReader = cmd.ExecuteReader
                ds.Load(objDataReader)
            End Using
            conn.Close()
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region
#Region "Get Stmon"
    ''' <summary>
    ''' Reads hon_fmonth from every hospital row as column stmonval, giving 4 where the value is
    ''' null.
    ''' </summary>
    Public Function GetStmon() As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()
        Dim ds As DataTable = New DataTable()
        Dim StrTmp As String = ""
        Dim strFilterCriteria As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = conn
            StrTmp = "select nvl(hon_fmonth,4) stmonval  from hospital"
            cmd.CommandText = StrTmp
            Using objDataReader As OleDbDataReader = cmd.ExecuteReader
                ds.Load(objDataReader)
            End Using
            conn.Close()
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region
#Region "Get FinYr"
    ''' <summary>
    ''' Returns DEC_FINYEAR from each deptconsumptionmast row whose value is greater than or equal
    ''' to the given one. There is no DISTINCT or ORDER BY, so a year repeats once for each row that
    ''' holds it, and the rows come in whatever order the database returns. A Nothing argument is
    ''' bound as an empty string.
    ''' </summary>
    Public Function GetFinYr(ByVal Finyear As String) As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim conn As New OleDbConnection()
        Dim ds As DataTable = New DataTable()
        Dim StrTmp As String = ""
        Dim strFilterCriteria As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString()
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = conn
            StrTmp = "select  DEC_FINYEAR from deptconsumptionmast where DEC_FINYEAR >= ?"
            cmd.Parameters.AddWithValue("?", If(Finyear, ""))
            cmd.CommandText = StrTmp
            Using objDataReader As OleDbDataReader = cmd.ExecuteReader
                ds.Load(objDataReader)
            End Using
            conn.Close()
            Return ds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region
End Class
