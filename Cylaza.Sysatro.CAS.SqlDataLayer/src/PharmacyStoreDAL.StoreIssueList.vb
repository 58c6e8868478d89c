' Builds Oracle-dialect queries as text and runs them over OleDb for two purposes: listing a
' store's issues in a date range, and fetching one issue's lines together with the lines of its
' linked requisition that are not yet in the issue. Both methods share the class fields _sqlCon
' and _OleDbCommand. Each method sets the connection string, opens the connection, loads one
' reader into a DataTable, and disposes both fields in Finally. Filter values are written into the
' SQL literals after their single quotes are doubled. Any exception is logged through
' _appSetting.SaveTextToFile and turned into a Nothing result, so callers must tell Nothing apart
' from an empty table.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Reflection

Partial Public Class PharmacyStoreDAL
#Region "Store Receive/Issue"

    ''' <summary>
    ''' Returns one row per issue, not per line. The query has two blocks joined by UNION ALL:
    ''' TRANSFROM 'STO' for issues with no destination store, and 'STS' for issues with no outlet.
    ''' Each block is itself a UNION of two branches: Typ 'R' for issues with a requisition (sr_no
    ''' set) and Typ 'D' for issues without one. An issue whose OU_CODE and SIC_DESTSTCODE are both
    ''' NULL meets both block filters, so it can appear once under each tag.
    ''' </summary>
    Public Function GetStoreIssueList(ByVal StCode As String, ByVal DateFrm As DateTime, ByVal DateTo As DateTime, Optional ByVal _ItCode As String = "") As DataTable
        Dim strSql As String = ""
        Dim dtDetails As New DataTable
        Dim dbFunc As New ClassDbFunctions
        ' Doubling quotes keeps the literal intact. For example, a value of O'B is written into
        ' the SQL as 'O''B'.
        StCode = Replace(StCode, "'", "''")
        ' An empty _ItCode adds no item filter in any of the four branches below.
        _ItCode = Replace(_ItCode, "'", "''")
        Try
            ' The connection string is set again on every call because the shared connection is
            ' disposed in Finally each time.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The outer SELECT * wraps both blocks so that the final ORDER BY applies to the whole
            ' combined result.
            strSql = " SELECT * "
            strSql &= "    FROM (SELECT SI_NO,ReqNo, "
            strSql &= "                 SID_DATE, "
            strSql &= "                 OU_CODE, "
            strSql &= "                 SIC_ISSUEDBY, "
            strSql &= "                 SIC_RECVDBY, "
            strSql &= "                 NVL(SIC_CANCEL,'N') SIC_CANCEL, "
            strSql &= "                 SIN_AMOUNT, "
            strSql &= "                 SIC_SLNO, "
            strSql &= "                 SIC_MHCODE, "
            ' "OU CODE" contains a space, so it must be double-quoted wherever it is named. In VB,
            ' the "" inside a string literal produces one " in the SQL.
            strSql &= "                 ""OU CODE"", "
            strSql &= "                 ""OUTLET"", "
            strSql &= "                 ""HOSPITAL"", "
            strSql &= "                 USC_NAME, "
            strSql &= "                 Typ, "
            strSql &= "                 'STO' TRANSFROM "
            ' This scalar subquery turns the issue's SR_NO into the requisition's SR_NO from
            ' STRMEDMAST. It gives NULL when no requisition matches and fails if more than one row
            ' matches.
            strSql &= "            FROM (SELECT SISMEDMAST.SI_NO,(SELECT STRMEDMAST.SR_NO FROM STRMEDMAST WHERE SISMEDMAST.SR_NO=STRMEDMAST.SRC_SLNO(+)) ReqNo, "
            strSql &= "                         SISMEDMAST.SID_DATE, "
            strSql &= "                         SISMEDMAST.OU_CODE, "
            strSql &= "                         initcap(SISMEDMAST.SIC_ISSUEDBY)SIC_ISSUEDBY, "
            strSql &= "                         initcap(SISMEDMAST.SIC_RECVDBY)SIC_RECVDBY, "
            strSql &= "                         NVL(SISMEDMAST.SIC_CANCEL,'N')SIC_CANCEL, "
            strSql &= "                         SISMEDMAST.SIN_AMOUNT, "
            strSql &= "                         SISMEDMAST.SIC_SLNO, "
            strSql &= "                         SISMEDMAST.SIC_MHCODE, "
            ' In the STO block "OU CODE" repeats the outlet code. In the STS block the same column
            ' position carries the destination store code instead.
            strSql &= "                         SISMEDMAST.OU_CODE ""OU CODE"", "
            strSql &= "                         (SELECT initcap(OUTLET.OUC_DESC) "
            strSql &= "                            FROM OUTLET "
            strSql &= "                           WHERE OUTLET.OU_CODE = SISMEDMAST.OU_CODE) "
            strSql &= "                            ""OUTLET"", "
            strSql &= "                         (SELECT initcap( MULTIHOSPITAL.MHC_DESC) "
            strSql &= "                            FROM MULTIHOSPITAL "
            ' The hospital name is looked up by the destination hospital code, not by SIC_MHCODE.
            ' If no MULTIHOSPITAL row matches, HOSPITAL is NULL.
            strSql &= "                           WHERE MULTIHOSPITAL.MH_CODE = SISMEDMAST.SIC_DESTMHCODE) "
            strSql &= "                            HOSPITAL, "
            strSql &= "                         initcap(USERS.USC_NAME)USC_NAME, "
            strSql &= "                         'R' Typ "
            strSql &= "                    FROM SISMEDMAST, USERS, SISMEDDETL "
            ' The (+) makes USERS an outer join, so an issue whose US_CODE has no USERS row is
            ' still listed, with a NULL USC_NAME.
            strSql &= "                   WHERE     SISMEDMAST.US_CODE = USERS.US_CODE(+) "
            strSql &= "                         AND SISMEDMAST.ST_CODE               = '" & StCode & "' "
            strSql &= "                         AND SISMEDMAST.sr_no IS NOT NULL "
            ' Joining to SISMEDDETL gives one row per issue line. The UNION below removes the
            ' duplicate rows that this join produces.
            strSql &= " AND SISMEDMAST.SIC_SLNO= SISMEDDETL.SIC_SLNO "
            ' With an item code, only issues that have at least one line for that item are listed.
            ' The row returned is still the issue header.
            If _ItCode <> "" Then
                strSql &= " AND SISMEDDETL.IT_CODE ='" & _ItCode & "' "
            End If
            ' The times in DateFrm and DateTo are ignored. The range runs from 00:00:00 on DateFrm
            ' to 23:59:59 on DateTo, so passing the same day for both covers that whole day.
            ' GetDateString must produce dd/MM/yyyy to match the TO_DATE mask.
            strSql &= "                         AND SISMEDMAST.SID_DATE >= TO_DATE ('" & dbFunc.GetDateString(DateFrm, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "                         AND SISMEDMAST.SID_DATE <= TO_DATE ('" & dbFunc.GetDateString(DateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') AND SISMEDMAST.SIC_DESTSTCODE IS NULL"
            ' UNION, unlike UNION ALL, discards duplicate rows. This is what collapses the
            ' per-line rows of one issue into a single row, because no detail column is selected.
            strSql &= "                  UNION "
            strSql &= "                  (SELECT SISMEDMAST.SI_NO,(SELECT STRMEDMAST.SR_NO FROM STRMEDMAST WHERE SISMEDMAST.SR_NO=STRMEDMAST.SRC_SLNO(+)) ReqNo, "
            strSql &= "                          SISMEDMAST.SID_DATE, "
            strSql &= "                          SISMEDMAST.OU_CODE, "
            strSql &= "                         initcap( SISMEDMAST.SIC_ISSUEDBY)SIC_ISSUEDBY, "
            strSql &= "                         initcap( SISMEDMAST.SIC_RECVDBY)SIC_RECVDBY, "
            strSql &= "                          NVL(SISMEDMAST.SIC_CANCEL,'N')SIC_CANCEL, "
            strSql &= "                          SISMEDMAST.SIN_AMOUNT, "
            strSql &= "                          SISMEDMAST.SIC_SLNO, "
            ' These two blanks fill the SIC_MHCODE and "OU CODE" positions for direct outlet
            ' issues. Oracle treats '' as NULL, so both columns come back NULL on 'D' rows of this
            ' block. UNION matches columns by position, so the count and order must stay aligned
            ' with the R branch.
            strSql &= "                          '', "
            strSql &= "                          '', "
            strSql &= "                         (SELECT initcap(OUTLET.OUC_DESC) "
            strSql &= "                            FROM OUTLET "
            strSql &= "                           WHERE OUTLET.OU_CODE = SISMEDMAST.OU_CODE) "
            strSql &= "                            ""OUTLET"", "
            strSql &= "                         (SELECT initcap(MULTIHOSPITAL.MHC_DESC) "
            strSql &= "                            FROM MULTIHOSPITAL "
            strSql &= "                           WHERE MULTIHOSPITAL.MH_CODE = SISMEDMAST.SIC_DESTMHCODE) "
            strSql &= "                            HOSPITAL, "
            strSql &= "                         initcap( USERS.USC_NAME)USC_NAME, "
            strSql &= "                          'D' Typ "
            strSql &= "                     FROM SISMEDMAST, USERS, SISMEDDETL "
            strSql &= "                    WHERE     SISMEDMAST.US_CODE = USERS.US_CODE(+) "
            strSql &= "                          AND SISMEDMAST.ST_CODE               = '" & StCode & "' "
            strSql &= "                          AND SISMEDMAST.sr_no IS NULL AND SISMEDMAST.SIC_DESTSTCODE IS NULL  "
            strSql &= " AND SISMEDMAST.SIC_SLNO= SISMEDDETL.SIC_SLNO "
            If _ItCode <> "" Then
                strSql &= " AND SISMEDDETL.IT_CODE ='" & _ItCode & "' "
            End If
            strSql &= "                          AND SISMEDMAST.SID_DATE >= TO_DATE ('" & dbFunc.GetDateString(DateFrm, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "                          AND SISMEDMAST.SID_DATE <= TO_DATE ('" & dbFunc.GetDateString(DateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss'))) ALLDATA "
            ' UNION ALL joins the STO and STS blocks without removing duplicates. Each block was
            ' already deduplicated on its own.
            strSql &= "          UNION ALL "
            strSql &= "          SELECT SI_NO,ReqNo, "
            strSql &= "                 SID_DATE, "
            strSql &= "                 OU_CODE, "
            strSql &= "                 SIC_ISSUEDBY, "
            strSql &= "                 SIC_RECVDBY, "
            strSql &= "                 NVL(SIC_CANCEL,'N')SIC_CANCEL, "
            strSql &= "                 SIN_AMOUNT, "
            strSql &= "                 SIC_SLNO, "
            strSql &= "                 SIC_MHCODE, "
            strSql &= "                 ""OU CODE"", "
            strSql &= "                 ""OUTLET"", "
            strSql &= "                 ""HOSPITAL"", "
            strSql &= "                 USC_NAME, "
            strSql &= "                 Typ, "
            strSql &= "                 'STS' TRANSFROM "
            strSql &= "            FROM (SELECT SISMEDMAST.SI_NO,(SELECT STRMEDMAST.SR_NO FROM STRMEDMAST WHERE SISMEDMAST.SR_NO=STRMEDMAST.SRC_SLNO(+)) ReqNo, "
            strSql &= "                         SISMEDMAST.SID_DATE, "
            strSql &= "                         SISMEDMAST.OU_CODE, "
            strSql &= "                        initcap( SISMEDMAST.SIC_ISSUEDBY)SIC_ISSUEDBY, "
            strSql &= "                        initcap( SISMEDMAST.SIC_RECVDBY)SIC_RECVDBY, "
            strSql &= "                         NVL(SISMEDMAST.SIC_CANCEL,'N')SIC_CANCEL, "
            strSql &= "                         SISMEDMAST.SIN_AMOUNT, "
            strSql &= "                         SISMEDMAST.SIC_SLNO, "
            strSql &= "                         SISMEDMAST.SIC_MHCODE, "
            ' For store-to-store issues the destination store code is exposed under the "OU CODE"
            ' name so that both blocks share the same columns.
            strSql &= "                         SISMEDMAST.SIC_DESTSTCODE ""OU CODE"", "
            ' The OUTLET column here holds the destination store's PSC_DESC from PSTPARAM, not an
            ' outlet description.
            strSql &= "                         (SELECT initcap(PSTPARAM.PSC_DESC) "
            strSql &= "                            FROM PSTPARAM "
            strSql &= "                           WHERE PSTPARAM.ST_CODE = SISMEDMAST.SIC_DESTSTCODE) "
            strSql &= "                            ""OUTLET"", "
            ' HOSPITAL in the STS block is the destination hospital code passed through initcap,
            ' not a MULTIHOSPITAL description as in the STO block.
            strSql &= "                        initcap( SISMEDMAST.SIC_DESTMHCODE) HOSPITAL, "
            strSql &= "                        initcap( USERS.USC_NAME)USC_NAME, "
            strSql &= "                         'R' Typ "
            strSql &= "                    FROM SISMEDMAST, USERS, SISMEDDETL "
            strSql &= "                   WHERE     SISMEDMAST.US_CODE = USERS.US_CODE(+) "
            strSql &= "                         AND SISMEDMAST.ST_CODE               = '" & StCode & "' "
            strSql &= "                         AND SISMEDMAST.sr_no IS NOT NULL "
            strSql &= " AND SISMEDMAST.SIC_SLNO= SISMEDDETL.SIC_SLNO "
            If _ItCode <> "" Then
                strSql &= " AND SISMEDDETL.IT_CODE ='" & _ItCode & "' "
            End If
            strSql &= "                         AND SISMEDMAST.SID_DATE >= TO_DATE ('" & dbFunc.GetDateString(DateFrm, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "                         AND SISMEDMAST.SID_DATE <= TO_DATE ('" & dbFunc.GetDateString(DateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            ' OU_CODE IS NULL selects issues sent to another store rather than to an outlet.
            strSql &= "                         AND SISMEDMAST.OU_CODE IS NULL "
            strSql &= "                  UNION "
            strSql &= "                  (SELECT SISMEDMAST.SI_NO,(SELECT STRMEDMAST.SR_NO FROM STRMEDMAST WHERE SISMEDMAST.SR_NO=STRMEDMAST.SRC_SLNO(+)) ReqNo, "
            strSql &= "                          SISMEDMAST.SID_DATE, "
            strSql &= "                          SISMEDMAST.OU_CODE, "
            strSql &= "                         initcap( SISMEDMAST.SIC_ISSUEDBY)SIC_ISSUEDBY, "
            strSql &= "                         initcap( SISMEDMAST.SIC_RECVDBY)SIC_RECVDBY , "
            strSql &= "                          NVL(SISMEDMAST.SIC_CANCEL,'N')SIC_CANCEL, "
            strSql &= "                          SISMEDMAST.SIN_AMOUNT, "
            strSql &= "                          SISMEDMAST.SIC_SLNO, "
            strSql &= "                          SISMEDMAST.SIC_MHCODE, "
            strSql &= "                          SISMEDMAST.SIC_DESTSTCODE ""OU CODE"", "
            strSql &= "                          (SELECT initcap(PSTPARAM.PSC_DESC) "
            strSql &= "                             FROM PSTPARAM "
            strSql &= "                            WHERE PSTPARAM.ST_CODE = SISMEDMAST.SIC_DESTSTCODE) "
            strSql &= "                             ""OUTLET"", "
            strSql &= "                         initcap( SISMEDMAST.SIC_DESTMHCODE) HOSPITAL, "
            strSql &= "                         initcap( USERS.USC_NAME)USC_NAME, "
            strSql &= "                          'D' Typ "
            strSql &= "                     FROM SISMEDMAST, USERS, SISMEDDETL "
            strSql &= "                    WHERE     SISMEDMAST.US_CODE = USERS.US_CODE(+) "
            strSql &= "                           AND SISMEDMAST.ST_CODE               = '" & StCode & "' "
            strSql &= "                          AND SISMEDMAST.sr_no IS NULL "
            strSql &= "                          AND SISMEDMAST.OU_CODE IS NULL "
            strSql &= " AND SISMEDMAST.SIC_SLNO= SISMEDDETL.SIC_SLNO "
            If _ItCode <> "" Then
                strSql &= " AND SISMEDDETL.IT_CODE ='" & _ItCode & "' "
            End If
            strSql &= "                          AND SISMEDMAST.SID_DATE >= TO_DATE ('" & dbFunc.GetDateString(DateFrm, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            strSql &= "                          AND SISMEDMAST.SID_DATE <= TO_DATE ('" & dbFunc.GetDateString(DateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')))) ALLDATA "
            ' Rows are sorted by SI_NO descending, and issues with the same SI_NO are then sorted
            ' newest first.
            strSql &= " ORDER BY SI_NO DESC,SID_DATE DESC "
            _OleDbCommand.CommandText = strSql
            ' The Using block closes the reader once its rows are copied into dtDetails, before
            ' the table is returned.
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtDetails.Load(reader)
            End Using
            Return dtDetails

        Catch ex As Exception
            ' The log message reads HttpContext.Current.Request, so this catch expects to run
            ' within an ASP.NET request. Nothing is returned in place of the table.
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' This runs on success and on error alike, so the next call has to set up the
            ' connection again.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of issue SicSlno followed by the lines of its requisition for items the
    ''' issue does not contain. Those requisition lines have zero or blank issue fields, so a caller
    ''' can show what is still outstanding. Both parts are sorted together by sin_order.
    ''' </summary>
    Public Function GetStoreIssueDetails(ByVal SicSlno As String, Optional ByVal ST_CODE As String = "") As DataTable
        Dim strSql As String = ""
        Dim dtDetails As New DataTable
        ' Both parameters have their quotes doubled. An empty ST_CODE chooses the issuing store's
        ' stock further down.
        SicSlno = Replace(SicSlno, "'", "''")
        ST_CODE = Replace(ST_CODE, "'", "''")
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            strSql = "SELECT * FROM (SELECT MEDCATEGORY.MCC_BATCHRQD, "
            strSql &= "  SISMEDMAST.SI_NO, "
            strSql &= "  SISMEDMAST.SIC_SLNO, "
            strSql &= "  SISMEDMAST.OU_CODE, "
            strSql &= "  SISMEDMAST.SR_NO, "
            strSql &= "  SISMEDMAST.SIC_ISSUEDBY, "
            strSql &= "  SISMEDMAST.SIC_RECVDBY, "
            strSql &= "  SISMEDMAST.SIN_AMOUNT, "
            strSql &= "  SISMEDDETL.IT_CODE, "
            strSql &= "  SISMEDDETL.ITC_BATCHNO, "
            strSql &= "  SISMEDDETL.ITC_DOCNO, "
            strSql &= "  SISMEDDETL.ITC_DOCTYPE, "
            strSql &= "  SISMEDDETL.ITC_MRPTYPE, "
            strSql &= "  SISMEDDETL.ITC_PURTYPE, "
            strSql &= "  SISMEDDETL.ITC_SLNO, "
            strSql &= "  SISMEDDETL.ITD_DOCDT ITD_DOCDT, "
            strSql &= "  SISMEDDETL.ITN_MRP, "
            strSql &= "  SISMEDDETL.ITD_EXPDATE ITD_EXPDATE, "
            strSql &= "  SISMEDDETL.ITN_ORIGINALMRP, "
            strSql &= "  SISMEDDETL.ITN_PACK, "
            strSql &= "  SISMEDDETL.ITN_PRATE, "
            strSql &= "  SISMEDDETL.ITN_STRIP, "
            ' QtyInBox is strips times pack. For example, ITN_STRIP 10 and ITN_PACK 5 give 50.
            strSql &= "  SISMEDDETL.ITN_STRIP * SISMEDDETL.ITN_PACK QtyInBox, "
            strSql &= "  SISMEDDETL.PDN_BARCODE, "
            strSql &= "  SISMEDDETL.SIN_QOH, "
            strSql &= "  SISMEDDETL.SIN_QTY, "
            strSql &= "  SISMEDDETL.SIN_STQOH, "
            strSql &= "  SISMEDDETL.TX_CODE, "
            strSql &= "  SISMEDDETL.SU_CODE, "
            strSql &= "  SISMEDDETL.SIN_BCLQOH, "
            strSql &= "  SISMEDDETL.SIN_BCQOH, "
            strSql &= "  SISMEDDETL.SIN_LQOH, "
            strSql &= "  OUTLET.OUC_DESC, "
            strSql &= "  MEDDESC.ITC_DESC, "
            strSql &= "  MEDDESC.ITC_ALIAS, "
            strSql &= "  SISMEDMAST.SID_DATE SID_DATE, "
            strSql &= "  SISMEDMAST.SIC_MANINNO, "
            strSql &= "  SISMEDMAST.SRD_DATE SRD_DATE, "
            strSql &= "  (SELECT STRMEDMAST.SR_NO "
            strSql &= "  FROM STRMEDMAST "
            strSql &= "  WHERE SISMEDMAST.SR_NO=STRMEDMAST.SRC_SLNO(+) "
            strSql &= "  ) ReqNo, "
            ' Qoh is the item's current quantity on hand in PSTMEDDETL for the chosen store. This
            ' is separate from SIN_QOH, which is stored on the issue line.
            strSql &= "  PSTMEDDETL.ITN_QOH Qoh, "
            strSql &= "  NVL(SISMEDMAST.SIC_CANCEL,'N') SIC_CANCEL, "
            strSql &= "  SISMEDMAST.SIC_DESTSTCODE, "
            strSql &= "  SISMEDMAST.SIC_DESTMHCODE, "
            strSql &= "  (SELECT PSC_DESC "
            strSql &= "  FROM PSTPARAM "
            strSql &= "  WHERE PSTPARAM.ST_CODE=SISMEDMAST.SIC_DESTSTCODE "
            strSql &= "  ) STNAME, "
            ' A missing UOM type reads as 'N', and a missing UOM quantity falls back to the plain
            ' issued quantity SIN_QTY.
            strSql &= "  NVL(SISMEDDETL.SIC_UOMTYPE,'N') SIC_UOMTYPE, "
            strSql &= "  NVL(SISMEDDETL.SIN_UOMQTY,SISMEDDETL.SIN_QTY) SIN_UOMQTY,SISMEDDETL.SIN_ORDER "
            strSql &= "FROM SISMEDMAST, "
            strSql &= "  SISMEDDETL, "
            strSql &= "  OUTLET, "
            strSql &= "  MEDDESC, "
            strSql &= "  PSTMEDDETL, "
            strSql &= "  MEDCATEGORY "
            ' MEDDESC, PSTMEDDETL and MEDCATEGORY are inner joins, so an issue line is dropped
            ' when its item has no description, no category, or no stock row in the chosen store.
            ' OUTLET alone is outer joined.
            strSql &= "WHERE SISMEDMAST.SIC_SLNO = SISMEDDETL.SIC_SLNO "
            strSql &= "AND SISMEDMAST.OU_CODE    = OUTLET.OU_CODE(+) "
            strSql &= "AND MEDDESC.IT_CODE       = SISMEDDETL.IT_CODE "
            strSql &= "AND SISMEDMAST.SIC_SLNO = '" & SicSlno & "'  "
            strSql &= "AND PSTMEDDETL.IT_CODE    = SISMEDDETL.IT_CODE "
            ' Stock comes from the given ST_CODE when one is passed, otherwise from the store that
            ' made the issue.
            If ST_CODE <> "" Then
                strSql &= "AND PSTMEDDETL.ST_CODE = '" & ST_CODE & "' "
            Else
                strSql &= "AND PSTMEDDETL.ST_CODE = SISMEDMAST.ST_CODE "
            End If
            strSql &= "AND MEDCATEGORY.MC_CODE   = MEDDESC.MC_CODE "
            ' The second part lists requisition lines. UNION ALL matches columns by position, and
            ' the column names come from the first SELECT, so every column below must keep the
            ' same order and count.
            strSql &= "UNION ALL "
            strSql &= "SELECT MEDCATEGORY.MCC_BATCHRQD, "
            ' Empty strings and zeros fill the issue-only columns, and Oracle reads '' as NULL.
            strSql &= "  '' SI_NO, "
            strSql &= "  '' SIC_SLNO, "
            strSql &= "  STRMEDMAST.OU_CODE, "
            ' SRC_SLNO occupies the SR_NO position, so in the result it appears under the name
            ' SR_NO.
            strSql &= "  STRMEDMAST.SRC_SLNO, "
            strSql &= "  '' SIC_ISSUEDBY, "
            strSql &= "  '' SIC_RECVDBY, "
            strSql &= "  0 SIN_AMOUNT, "
            strSql &= "  STRMEDDETL.IT_CODE, "
            strSql &= "  '' ITC_BATCHNO, "
            strSql &= "  '' ITC_DOCNO, "
            strSql &= "  '' ITC_DOCTYPE, "
            strSql &= "  MEDDESC.ITC_MRPTYPE, "
            strSql &= "  MEDDESC.ITC_PURTYPE, "
            strSql &= "  '' ITC_SLNO, "
            strSql &= "  null ITD_DOCDT, "
            strSql &= "  0 ITN_MRP, "
            strSql &= "  null ITD_EXPDATE, "
            strSql &= "  0 ITN_ORIGINALMRP, "
            strSql &= "  MEDDESC.ITN_PACK, "
            strSql &= "  0 ITN_PRATE, "
            strSql &= "  MEDDESC.ITN_STRIP, "
            strSql &= "  MEDDESC.ITN_STRIP * MEDDESC.ITN_PACK QtyInBox, "
            strSql &= "  0 PDN_BARCODE, "
            ' The requisition's SRN_QOH fills the SIN_QOH position and is repeated below as Qoh.
            strSql &= "  STRMEDDETL.SRN_QOH, "
            strSql &= "  0 SIN_QTY, "
            strSql &= "  0 SIN_STQOH, "
            strSql &= "  '' TX_CODE, "
            strSql &= "  '' SU_CODE, "
            strSql &= "  0 SIN_BCLQOH, "
            strSql &= "  0 SIN_BCQOH, "
            strSql &= "  0 SIN_LQOH, "
            strSql &= "  OUTLET.OUC_DESC, "
            strSql &= "  MEDDESC.ITC_DESC, "
            strSql &= "  MEDDESC.ITC_ALIAS, "
            strSql &= "  null SID_DATE, "
            strSql &= "  '' SIC_MANINNO, "
            strSql &= "  null SRD_DATE, "
            strSql &= "  STRMEDMAST.SR_NO ReqNo, "
            strSql &= "  STRMEDDETL.SRN_QOH Qoh, "
            strSql &= "  'N' SIC_CANCEL, "
            strSql &= "  '' SIC_DESTSTCODE, "
            strSql &= "  '' SIC_DESTMHCODE, "
            strSql &= "  '' STNAME, "
            strSql &= "  '' SIC_UOMTYPE, "
            ' SRN_ORDER fills the SIN_ORDER position, so requisition lines sort among the issued
            ' lines by their own order number.
            strSql &= "  0 SIN_UOMQTY,(STRMEDDETL.SRN_ORDER) SIN_ORDER "
            strSql &= "FROM MEDDESC , "
            strSql &= "  STRMEDMAST, "
            strSql &= "  STRMEDDETL, "
            strSql &= "  MEDCATEGORY, "
            strSql &= "  OUTLET "
            strSql &= "WHERE STRMEDMAST.SRC_SLNO =STRMEDDETL.SRC_SLNO "
            strSql &= "AND STRMEDMAST.OU_CODE    = OUTLET.OU_CODE(+) "
            strSql &= "AND STRMEDDETL.IT_CODE    =MEDDESC.IT_CODE "
            strSql &= "AND MEDDESC.MC_CODE       =MEDCATEGORY.MC_CODE "
            ' This equality expects at most one SISMEDMAST row for the serial. If the issue's
            ' sr_no is NULL, the comparison matches nothing and this part adds no rows.
            strSql &= "AND strmeddetl.src_slno   = "
            strSql &= "  (SELECT sr_no FROM SISMEDMAST WHERE  SISMEDMAST.SIC_SLNO = '" & SicSlno & "'  "
            strSql &= "  ) "
            ' NOT IN leaves out any item the issue already has a line for, so no item appears in
            ' both parts.
            strSql &= "AND strmeddetl.IT_CODE NOT IN "
            strSql &= "  (SELECT SISMEDDETL.IT_CODE FROM sismeddetl WHERE sismeddetl.SIC_SLNO = '" & SicSlno & "' "
            strSql &= "  )"
            ' The ORDER BY sits outside the wrapped union, so both parts are sorted together by
            ' sin_order.
            strSql &= " ) order by sin_order"

            _OleDbCommand.CommandText = strSql
            Using reader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dtDetails.Load(reader)
            End Using
            Return dtDetails

        Catch ex As Exception
            ' As in the list method, logging reads the current HTTP request, and the caller
            ' receives Nothing in place of the table.
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region


End Class
