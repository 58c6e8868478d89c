' Lists open supplier quotation lines for a date range and a set of item category codes, and reads
' the next store serial number. The lines are limited to the session's head-office code and skip
' cancelled quotations, transferred quotations and rejected lines. A quotation is also skipped if
' any of its detail lines already has US_CODE_LV4 set. GetLevel4sel builds one of three
' Oracle-style SQL texts (NVL, TO_DATE, (+) outer joins) that differ only in whether genCode also
' filters medgencomb.cm_CODE. It runs the SQL through the class-level _sqlCon and _OleDbCommand
' and disposes both when it finishes. SelectSlNo uses its own local connection and command, and
' both methods log any exception to a file and return Nothing.
#Region "Imports"

Imports FentaVo.Mediware.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Globalization
Imports System.Web


#End Region

Partial Public Class PharmacyStoreDAL

#Region "Purchasing"

#End Region


#Region "Select"

  ''' <summary>
  ''' Returns a DataTable with one row per qualifying quotation detail line, or Nothing after a
  ''' logged exception. gencount chooses the SQL: 0 (or negative) and 1000 or more give the same
  ''' text with no generic filter, while 1 to 999 adds the genCode IN filter. Omitted dates default
  ''' to DateTime.MinValue, which is formatted as 01/01/0001.
  ''' </summary>
  Public Function GetLevel4sel(Optional gencount As Int32 = 0, Optional ByVal genCode As String = "", Optional ByVal catCode As String = "", Optional fromdate As DateTime = Nothing, Optional todate As DateTime = Nothing) As DataTable
      Dim Sql As String = ""
      Dim dtpatient As New DataTable()
      Try
          ' Single quotes are doubled before commas become "','", so the quotes added for the list
          ' are not doubled. For example "A,B" becomes A','B, and once it is wrapped in ('...') it
          ' reads IN ('A','B').
          If genCode <> "" Then
              genCode = genCode.Replace("'", "''").Replace(",", "','")
          End If

          ' catCode gets the same list treatment. Every branch wraps it in an IN clause on
          ' MEDDESC.MC_CODE.
          If catCode <> "" Then
              catCode = catCode.Replace("'", "''").Replace(",", "','")
          End If

          ' The connection string is read again on every call, and the shared connection is opened
          ' here. The Finally block disposes it.
          _sqlCon.ConnectionString = _appSetting.GetConnectionString()
          _sqlCon.Open()

          _OleDbCommand.Connection = _sqlCon
          ' The caller's gencount alone decides whether the genCode list is applied. genCode is
          ' escaped above whether or not it ends up in the SQL.
          If gencount > 0 Then

              ' At 1000 or more, this text is the same as the gencount = 0 branch below. Only the
              ' 1 to 999 branch filters by generic code.
              If gencount >= 1000 Then
                  Sql = " SELECT SUPPLIER.SUC_NAME,medgencomb.cm_CODE ,MEDMANUF.MF_CODE,MEDMANUF.MFC_DESC,QUOTATIONMASTSUPP.QUD_DATE,"
                  Sql += "         QUOTATIONMASTSUPP.QUC_DESC, "
                  Sql += "         QUOTATIONMASTSUPP.QUD_EXPIRY, "
                  Sql += "         QUOTATIONMASTSUPP.QUC_CANCEL, "
                  Sql += "         QUOTATIONDETLSUPP.QUC_SLNO, "
                  Sql += "         QUOTATIONDETLSUPP.ITC_SLNO, "
                  Sql += "         QUOTATIONMASTSUPP.QU_NO, "
                  Sql += "         MEDDESC.ITC_DESC, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_RATE, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_QTY, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_FREEQTY, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_DISPER, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_DISAMT, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_TAXPER, "
                  Sql += "         TAX.TXC_DESC, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_NETUNITRATE netfigure, "
                  Sql += "         medgencomb.cmc_desc, "
                  Sql += "         medcategory.mcc_alias, "
                  Sql += "         QUOTATIONDETLSUPP.it_code, "
                  Sql += "         QUOTATIONDETLSUPP.REJUCTED, "
                  Sql += "         QUOTATIONDETLSUPP.QUC_REMARKS, "
                  Sql += "         QUOTATIONDETLSUPP.US_CODE_LV4, "
                  Sql += "         QUOTATIONMASTSUPP.QUC_MFCODE, "
                  Sql += "         QUOTATIONDETLSUPP.MF_CODE, "
                  Sql += "         QUOTATIONMASTSUPP.SU_CODE, "
                  Sql += "         QUOTATIONDETLSUPP.QUC_ACTIVE, "
                  Sql += "         MEDDESC.ITC_STRENGTH, "
                  Sql += "         quc_itemseltype,MEDMAUFITEMS.MFC_DESC MANUFITEMS "
                  Sql += "    FROM QUOTATIONMASTSUPP, "
                  Sql += "         QUOTATIONDETLSUPP, "
                  Sql += "         MEDDESC, "
                  Sql += "         TAX, "
                  Sql += "         medgencomb, "
                  Sql += "         medcategory,SUPPLIER,MEDMANUF, MEDMANUF MEDMAUFITEMS "
                  ' A NULL in QUC_CANCEL, TRANSFER or REJUCTED counts as 'N', so rows whose flag
                  ' was never set still qualify.
                  Sql += "   WHERE     (NVL (QUOTATIONMASTSUPP.QUC_CANCEL, 'N')) = 'N' "
                  Sql += "         AND (NVL (QUOTATIONMASTSUPP.TRANSFER, 'N')) = 'N' "
                  Sql += "         AND (NVL (QUOTATIONDETLSUPP.REJUCTED, 'N')) = 'N' "
                  Sql += "         AND ( (MEDDESC.MC_CODE) IN "
                  Sql += "                 ('" + catCode + "')) "
                  Sql += "         AND (QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO) "
                  ' Each date is written as dd/MM/yyyy with the invariant culture and read back
                  ' with the same TO_DATE mask. The day/month order therefore does not depend on
                  ' the server culture, and any time of day in fromdate or todate is dropped.
                  Sql += "         AND (QUOTATIONMASTSUPP.QUD_DATE >= TO_DATE ('" & fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                  Sql += "         AND (QUOTATIONMASTSUPP.QUD_DATE <= TO_DATE ('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                  Sql += "         AND (medgencomb.cm_CODE = MEDDESC.cm_CODE) "
                  Sql += "         AND (MEDDESC.MC_CODE = medcategory.MC_CODE) "
                  Sql += "         AND (QUOTATIONDETLSUPP.IT_CODE = MEDDESC.IT_CODE) "
                  ' (+) is Oracle's outer join, so a line whose TX_CODE has no TAX row is kept
                  ' with TXC_DESC null.
                  Sql += "         AND (QUOTATIONDETLSUPP.TX_CODE = TAX.TX_CODE(+)) "
                  ' The head-office code comes from the web session with its quotes doubled. Only
                  ' quotations whose QUC_MHCODE equals it are returned.
                  Sql += "         AND (QUOTATIONMASTSUPP.QUC_MHCODE = '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "') "
                  Sql += "         AND (medgencomb.cmc_status = 'Y') "
                  ' The correlated subquery looks at every detail line of the same QUC_SLNO. One
                  ' line with US_CODE_LV4 filled removes the whole quotation, not just that line.
                  Sql += "         AND NOT EXISTS "
                  Sql += "                    (SELECT * "
                  Sql += "                       FROM QUOTATIONDETLSUPP t "
                  Sql += "                      WHERE QUOTATIONMASTSUPP.QUC_SLNO = t.QUC_SLNO "
                  Sql += "                            AND (t.US_CODE_LV4 IS NOT NULL)) AND QUOTATIONMASTSUPP.SU_CODE=SUPPLIER.SU_CODE(+) "
                  ' MEDMANUF is joined twice. The MEDMAUFITEMS alias follows the item's MF_CODE
                  ' and supplies the MANUFITEMS column, while the plain MEDMANUF follows the
                  ' quotation header's QUC_MFCODE. Both joins are outer.
                  Sql += "          AND MEDDESC.MF_CODE=MEDMAUFITEMS.MF_CODE(+) "
                  Sql += "         and QUOTATIONMASTSUPP.QUC_MFCODE=MEDMANUF.MF_CODE(+) "
                  ' Lines for the same item are grouped together, ordered by rate, then quotation
                  ' date, then quotation number.
                  Sql += "ORDER BY MEDDESC.ITC_DESC, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_RATE, "
                  Sql += "         QUOTATIONMASTSUPP.QUD_DATE, "
                  Sql += "         QUOTATIONMASTSUPP.QU_NO "
              Else
                  Sql = " SELECT SUPPLIER.SUC_NAME,medgencomb.cm_CODE ,MEDMANUF.MF_CODE,MEDMANUF.MFC_DESC,QUOTATIONMASTSUPP.QUD_DATE, "
                  Sql += "         QUOTATIONMASTSUPP.QUC_DESC, "
                  Sql += "         QUOTATIONMASTSUPP.QUD_EXPIRY, "
                  Sql += "         QUOTATIONMASTSUPP.QUC_CANCEL, "
                  Sql += "         QUOTATIONDETLSUPP.QUC_SLNO, "
                  Sql += "         QUOTATIONDETLSUPP.ITC_SLNO, "
                  Sql += "         QUOTATIONMASTSUPP.QU_NO, "
                  Sql += "         MEDDESC.ITC_DESC, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_RATE, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_QTY, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_FREEQTY, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_DISPER, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_DISAMT, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_TAXPER, "
                  Sql += "         TAX.TXC_DESC, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_NETUNITRATE netfigure, "
                  Sql += "         medgencomb.cmc_desc, "
                  Sql += "         medcategory.mcc_alias, "
                  Sql += "         QUOTATIONDETLSUPP.it_code, "
                  Sql += "         QUOTATIONDETLSUPP.REJUCTED, "
                  Sql += "         QUOTATIONDETLSUPP.QUC_REMARKS, "
                  Sql += "         QUOTATIONDETLSUPP.US_CODE_LV4, "
                  Sql += "         QUOTATIONMASTSUPP.QUC_MFCODE, "
                  Sql += "         QUOTATIONDETLSUPP.MF_CODE, "
                  Sql += "         QUOTATIONMASTSUPP.SU_CODE, "
                  Sql += "         QUOTATIONDETLSUPP.QUC_ACTIVE, "
                  Sql += "         MEDDESC.ITC_STRENGTH, "
                  Sql += "         quc_itemseltype,MEDMAUFITEMS.MFC_DESC MANUFITEMS "
                  Sql += "    FROM QUOTATIONMASTSUPP, "
                  Sql += "         QUOTATIONDETLSUPP, "
                  Sql += "         MEDDESC, "
                  Sql += "         TAX, "
                  Sql += "         medgencomb, "
                  Sql += "         medcategory,SUPPLIER,MEDMANUF, MEDMANUF MEDMAUFITEMS "
                  Sql += "   WHERE (NVL (QUOTATIONMASTSUPP.QUC_CANCEL, 'N')) = 'N' "
                  Sql += "         AND (NVL (QUOTATIONMASTSUPP.TRANSFER, 'N')) = 'N' "
                  Sql += "         AND (QUOTATIONMASTSUPP.QUD_DATE >= TO_DATE ('" & fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                  Sql += "         AND (QUOTATIONMASTSUPP.QUD_DATE <= TO_DATE ('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                  Sql += "         AND (NVL (QUOTATIONDETLSUPP.REJUCTED, 'N')) = 'N' "
                  Sql += "         AND ( (MEDDESC.MC_CODE) IN "
                  Sql += "                 ('" + catCode + "')) "
                  ' This is the only branch that restricts the generic code to the escaped genCode
                  ' list.
                  Sql += "         AND ( (medgencomb.cm_CODE) IN ('" & genCode & "')) "
                  Sql += "         AND (QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO) "
                  Sql += "         AND (medgencomb.cm_CODE = MEDDESC.cm_CODE) "
                  Sql += "         AND (MEDDESC.MC_CODE = medcategory.MC_CODE) "
                  Sql += "         AND (QUOTATIONDETLSUPP.IT_CODE = MEDDESC.IT_CODE) "
                  Sql += "         AND (QUOTATIONDETLSUPP.TX_CODE = TAX.TX_CODE(+)) "
                  Sql += "         AND (QUOTATIONMASTSUPP.QUC_MHCODE = '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "') "
                  Sql += "         AND (medgencomb.cmc_status = 'Y') "
                  Sql += "         AND NOT EXISTS "
                  Sql += "                    (SELECT * "
                  Sql += "                       FROM QUOTATIONDETLSUPP t "
                  Sql += "                      WHERE QUOTATIONMASTSUPP.QUC_SLNO = t.QUC_SLNO "
                  Sql += "                            AND (t.US_CODE_LV4 IS NOT NULL)) AND  QUOTATIONMASTSUPP.SU_CODE=SUPPLIER.SU_CODE(+) "
                  Sql += "          AND MEDDESC.MF_CODE=MEDMAUFITEMS.MF_CODE(+) "
                  Sql += "         and QUOTATIONMASTSUPP.QUC_MFCODE=MEDMANUF.MF_CODE(+) "
                  Sql += "ORDER BY MEDDESC.ITC_DESC, "
                  Sql += "         QUOTATIONDETLSUPP.QUN_RATE, "
                  Sql += "         QUOTATIONMASTSUPP.QUD_DATE, "
                  Sql += "         QUOTATIONMASTSUPP.QU_NO "
              End If

          Else
              Sql = " SELECT SUPPLIER.SUC_NAME,medgencomb.cm_CODE ,MEDMANUF.MF_CODE,MEDMANUF.MFC_DESC,QUOTATIONMASTSUPP.QUD_DATE, "
              Sql += "         QUOTATIONMASTSUPP.QUC_DESC, "
              Sql += "         QUOTATIONMASTSUPP.QUD_EXPIRY, "
              Sql += "         QUOTATIONMASTSUPP.QUC_CANCEL, "
              Sql += "         QUOTATIONDETLSUPP.QUC_SLNO, "
              Sql += "         QUOTATIONDETLSUPP.ITC_SLNO, "
              Sql += "         QUOTATIONMASTSUPP.QU_NO, "
              Sql += "         MEDDESC.ITC_DESC, "
              Sql += "         QUOTATIONDETLSUPP.QUN_RATE, "
              Sql += "         QUOTATIONDETLSUPP.QUN_QTY, "
              Sql += "         QUOTATIONDETLSUPP.QUN_FREEQTY, "
              Sql += "         QUOTATIONDETLSUPP.QUN_DISPER, "
              Sql += "         QUOTATIONDETLSUPP.QUN_DISAMT, "
              Sql += "         QUOTATIONDETLSUPP.QUN_TAXPER, "
              Sql += "         TAX.TXC_DESC, "
              Sql += "         QUOTATIONDETLSUPP.QUN_NETUNITRATE netfigure, "
              Sql += "         medgencomb.cmc_desc, "
              Sql += "         medcategory.mcc_alias, "
              Sql += "         QUOTATIONDETLSUPP.it_code, "
              Sql += "         QUOTATIONDETLSUPP.REJUCTED, "
              Sql += "         QUOTATIONDETLSUPP.QUC_REMARKS, "
              Sql += "         QUOTATIONDETLSUPP.US_CODE_LV4, "
              Sql += "         QUOTATIONMASTSUPP.QUC_MFCODE, "
              Sql += "         QUOTATIONDETLSUPP.MF_CODE, "
              Sql += "         QUOTATIONMASTSUPP.SU_CODE, "
              Sql += "         QUOTATIONDETLSUPP.QUC_ACTIVE, "
              Sql += "         MEDDESC.ITC_STRENGTH, "
              Sql += "         quc_itemseltype,MEDMAUFITEMS.MFC_DESC MANUFITEMS "
              Sql += "    FROM QUOTATIONMASTSUPP, "
              Sql += "         QUOTATIONDETLSUPP, "
              Sql += "         MEDDESC, "
              Sql += "         TAX, "
              Sql += "         medgencomb, "
              Sql += "          medcategory,SUPPLIER,MEDMANUF, MEDMANUF MEDMAUFITEMS "
              Sql += "   WHERE     (NVL (QUOTATIONMASTSUPP.QUC_CANCEL, 'N')) = 'N' "
              Sql += "         AND (NVL (QUOTATIONMASTSUPP.TRANSFER, 'N')) = 'N' "
              Sql += "         AND (NVL (QUOTATIONDETLSUPP.REJUCTED, 'N')) = 'N' "
              Sql += "         AND ( (MEDDESC.MC_CODE) IN " + "('" + catCode + "')) "
              Sql += "         AND (QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO) "
              Sql += "         AND (QUOTATIONMASTSUPP.QUD_DATE >= TO_DATE ('" & fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
              Sql += "         AND (QUOTATIONMASTSUPP.QUD_DATE <= TO_DATE ('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
              Sql += "         AND (medgencomb.cm_CODE = MEDDESC.cm_CODE) "
              Sql += "         AND (MEDDESC.MC_CODE = medcategory.MC_CODE) "
              Sql += "         AND (QUOTATIONDETLSUPP.IT_CODE = MEDDESC.IT_CODE) "
              Sql += "         AND (QUOTATIONDETLSUPP.TX_CODE = TAX.TX_CODE(+)) "
              Sql += "         AND (QUOTATIONMASTSUPP.QUC_MHCODE = '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "') "
              Sql += "         AND (medgencomb.cmc_status = 'Y') "
              Sql += "         AND NOT EXISTS "
              Sql += "                    (SELECT * "
              Sql += "                       FROM QUOTATIONDETLSUPP t "
              Sql += "                      WHERE QUOTATIONMASTSUPP.QUC_SLNO = t.QUC_SLNO "
              Sql += "                            AND (t.US_CODE_LV4 IS NOT NULL)) AND  QUOTATIONMASTSUPP.SU_CODE=SUPPLIER.SU_CODE(+) "
              Sql += "          AND MEDDESC.MF_CODE=MEDMAUFITEMS.MF_CODE(+) "
              Sql += "         and QUOTATIONMASTSUPP.QUC_MFCODE=MEDMANUF.MF_CODE(+) "
              Sql += "ORDER BY MEDDESC.ITC_DESC, "
              Sql += "         QUOTATIONDETLSUPP.QUN_RATE, "
              Sql += "         QUOTATIONMASTSUPP.QUD_DATE, "
              Sql += "         QUOTATIONMASTSUPP.QU_NO "
          End If

          ' The text built by whichever branch ran is executed here. DataTable.Load copies every
          ' row before the reader is closed.
          _OleDbCommand.CommandText = Sql
          Using Reader As OleDbDataReader = _OleDbCommand.ExecuteReader
              dtpatient.Load(Reader)
          End Using
          Return dtpatient

      Catch ex As Exception
          ' The log entry holds the declaring type, the method name, the message and the request's
          ' RawUrl. The caller receives Nothing and has to check for it.
          _appSetting.SaveTextToFile(("Method : " + (MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + (MethodBase.GetCurrentMethod().Name + (" , Exception: " + (ex.Message + (" Exception Path : " + (HttpContext.Current.Request.RawUrl + (" - " + MethodBase.GetCurrentMethod().DeclaringType.Name)))))))), ex, "", "")
          Return Nothing
      Finally
          ' The class-level command and connection are disposed even after a successful return, so
          ' every call to this method ends their use.
          Me._OleDbCommand.Dispose()
          Me._sqlCon.Dispose()
      End Try

  End Function
  ''' <summary>
  ''' Returns the store's PSN_LSINO from PSTPARAM plus one, formatted by Oracle TO_CHAR with mask
  ''' '000000'. For example, 41 becomes 000042, with Oracle's sign position in front. The stored
  ''' counter is only read here and is not changed. On an exception the method returns Nothing.
  ''' </summary>
  Public Function SelectSlNo(_ST_CODE As String) As Object

      ' These locals have the same names as the class fields, so this method never touches the
      ' shared connection or command.
      Dim settings As New AppSettings
      Dim _sqlCon As New OleDb.OleDbConnection
      Dim _OleDbCommand As New OleDb.OleDbCommand
      Dim sql As String
      Dim Slno As String
      Dim count As Integer = 0
      sql = ""
      Slno = ""
      Try
          _sqlCon.ConnectionString = settings.GetConnectionString()
          _sqlCon.Open()
          _OleDbCommand.Connection = _sqlCon
          sql = " SELECT TO_CHAR (PSN_LSINO + 1, '000000') PSN_LSINO "
          sql = sql + "  FROM PSTPARAM "
          ' Store codes are compared exactly, with quotes doubled. ExecuteScalar takes the first
          ' column of the first matching row.
          sql = sql + " WHERE ST_CODE = '" & Replace(_ST_CODE, "'", "''") & "' "

          _OleDbCommand.CommandText = sql
          Slno = CStr(_OleDbCommand.ExecuteScalar)
          Return Slno
      Catch ex As Exception
          ' The log text has the same layout as GetLevel4sel's, but it is written through this
          ' method's own AppSettings instance.
          settings.SaveTextToFile(("Method : " + (MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + (MethodBase.GetCurrentMethod().Name + (" , Exception: " + (ex.Message + (" Exception Path : " + (HttpContext.Current.Request.RawUrl + (" - " + MethodBase.GetCurrentMethod().DeclaringType.Name)))))))), ex, "", "")
          Return Nothing
      Finally
          ' Only the local command and connection are disposed, and the shared fields are left as
          ' they were.
          _OleDbCommand.Dispose()
          _sqlCon.Dispose()
      End Try
  End Function
#End Region

End Class
