' Reads supplier quotation lines for a quotation-date range from an Oracle database over OleDb and
' returns them as a DataTable for one of three selection levels, L1, L2 or L3.
' GetSelectionProcessLevels chooses one of six SQL texts, by level and by whether GenericCount
' reaches 1000, and then binds positional parameters in the order their placeholders appear in
' that text. SplitCodeListNoneIfBlank turns the comma-separated genericCode string into the values
' bound to the generic-code IN list. The session value "HoCode" is always bound as the QUC_MHCODE
' filter. Failures are logged through AppSettings and reported to the caller as Nothing rather
' than as an exception.
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Web
Imports System.Reflection

''' <summary>
''' Layer for providing Inventory related methods
''' </summary>
Partial Public Class PharmacyStoreDAL

#Region "Public Methods"


#Region "GetSelectionProcessLevels"
    ''' <summary>
    ''' Returns quotation detail rows joined to item, generic, category, tax, supplier and
    ''' manufacturer data. The rows are ordered by item description, then rate, date and quotation
    ''' number. Each level hides a whole quotation once any of its lines has a non-null user code at
    ''' that level or a higher one. Returns Nothing on any failure, including an unrecognised
    ''' LevelType, so callers must tell Nothing apart from an empty table.
    ''' </summary>
    Public Function GetSelectionProcessLevels(ByVal fromDate As Date, ByVal toDate As Date, ByVal LevelType As String, ByVal GenericCount As Integer, ByVal genericCode As String) As DataTable
        ' Supplies both the connection string and the file logging used in the Catch block.
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cnn As New OleDbConnection
        ' Despite its name, this is a DataTable, and it is the object the method returns on
        ' success.
        Dim ds As New DataTable
        Dim sqlQuery As String = ""
        Dim Filter As String = ""
        ' Parsed for every call, but the codes are bound only in the branches where GenericCount
        ' is below 1000. For example, "'A','B'" gives the list A, B.
        Dim genericCodes As List(Of String) = SplitCodeListNoneIfBlank(genericCode)
        Dim genericMarks As String = ""
        ' Builds one "?" per code, joined by commas. Three codes give "?,?,?", which is placed
        ' inside IN (...) so that each code travels as its own parameter.
        For i As Integer = 0 To genericCodes.Count - 1
            If i > 0 Then genericMarks &= ","
            genericMarks &= "?"
        Next
        ' OleDb binds "?" markers by position, not by name. These flags record whether the code
        ' placeholders come before or after the single QUC_MHCODE placeholder in the chosen SQL,
        ' and so which loop below adds them. The GenericCount >= 1000 branches set neither flag.
        Dim codeParamsBefore As Boolean = False
        Dim codeParamsAfter As Boolean = False
        Try
            ' The connection is opened before the query is built, so a connection failure also
            ' ends in the Catch block with an empty sqlQuery being logged.
            cnn.ConnectionString = objAppSettings.GetConnectionString()
            cnn.Open()
            cmd.Connection = cnn
            ' Any value other than "L1", "L2" or "L3" leaves sqlQuery empty. ExecuteReader then
            ' throws, and the method returns Nothing.
            Select Case LevelType
                Case "L1"
                    ' The threshold is tested on GenericCount, not on the number of codes in
                    ' genericCode. At 1000 or more, no code list is used and every generic whose
                    ' cmc_status is 'Y' is kept.
                    If GenericCount >= 1000 Then
                        sqlQuery = "  SELECT QUOTATIONMASTSUPP.QUD_DATE,         QUOTATIONMASTSUPP.QUC_DESC, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUD_EXPIRY,         QUOTATIONMASTSUPP.QUC_CANCEL, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUC_SLNO,         QUOTATIONDETLSUPP.ITC_SLNO, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QU_NO,         MEDDESC.ITC_DESC, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_RATE,         QUOTATIONDETLSUPP.QUN_QTY, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_FREEQTY,         QUOTATIONDETLSUPP.QUN_DISPER, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_TAXPER,         QUOTATIONDETLSUPP.QUN_DISAMT, "
                        ' QUN_NETUNITRATE is returned under the alias netfigure, so readers must
                        ' use that column name.
                        sqlQuery &= "         TAX.TXC_DESC,         QUOTATIONDETLSUPP.QUN_NETUNITRATE netfigure, "
                        sqlQuery &= "         medgencomb.cmc_desc,         medcategory.mcc_alias, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.it_code,         QUOTATIONDETLSUPP.QUC_ACTIVE, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.US_CODE_LV1,         QUOTATIONDETLSUPP.US_CODE_LV2, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUC_MFCODE,         QUOTATIONMASTSUPP.SU_CODE, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.MF_CODE,         MEDDESC.ITC_STRENGTH,SUPPLIER.SUC_NAME,"
                        ' MEDMANUF appears twice. The plain name is joined to the quotation
                        ' header's QUC_MFCODE, and the MEDMAUFITEMS alias is joined to the item's
                        ' own MF_CODE, which is returned as MANUFITEMS.
                        sqlQuery &= "         MEDMANUF.MFC_DESC,MEDGENCOMB.CM_CODE,MEDCATEGORY.MC_CODE ,MEDMAUFITEMS.MFC_DESC MANUFITEMS"
                        sqlQuery &= "    FROM QUOTATIONMASTSUPP,         QUOTATIONDETLSUPP,         MEDDESC, "
                        sqlQuery &= "         TAX,         medgencomb,         medcategory,SUPPLIER,MEDMANUF, MEDMANUF MEDMAUFITEMS "
                        ' NVL makes a null cancel flag count as 'N', so uncancelled quotations
                        ' with no flag set are still included. TRANSFER and REJUCTED are handled
                        ' the same way further down.
                        sqlQuery &= "   WHERE     (NVL (QUOTATIONMASTSUPP.QUC_CANCEL, 'N')) = 'N' "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO) "
                        ' Dates are formatted with the invariant culture so that the text always
                        ' matches the 'dd/MM/yyyy' mask given to TO_DATE, whatever the server
                        ' culture. A Date with day 5 and month 3 becomes '05/03/' followed by the
                        ' four-digit year.
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE >= TO_DATE ('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        ' TO_DATE with this mask yields midnight, so the upper bound compares
                        ' against the start of toDate, not its end.
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE <= TO_DATE ('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        sqlQuery &= "         AND (medgencomb.cm_CODE = MEDDESC.cm_CODE) "
                        sqlQuery &= "         AND (MEDDESC.MC_CODE = medcategory.MC_CODE) "
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.IT_CODE = MEDDESC.IT_CODE) "
                        ' The Oracle (+) marks an outer join. Detail lines without a matching tax
                        ' row are kept, with TXC_DESC returned as null.
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.TX_CODE = TAX.TX_CODE(+)) "
                        ' Only the large-count branches filter on cmc_status. The code-list
                        ' branches rely on the IN list instead and keep inactive generics that are
                        ' named in it.
                        sqlQuery &= "         AND (medgencomb.cmc_status = 'Y') "
                        ' This is the only placeholder in this branch, so only the "HoCode" value
                        ' is bound.
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_MHCODE = ?) "
                        sqlQuery &= "         AND (NVL (QUOTATIONMASTSUPP.TRANSFER, 'N')) = 'N' "
                        sqlQuery &= "         AND (NVL (QUOTATIONDETLSUPP.REJUCTED, 'N')) = 'N' "
                        ' The correlated subquery looks at every line of the same quotation. For
                        ' L1, a non-null US_CODE_LV1 through US_CODE_LV4 on any one line removes
                        ' all lines of that quotation.
                        sqlQuery &= "         AND NOT EXISTS "
                        sqlQuery &= "                    (SELECT *  FROM QUOTATIONDETLSUPP t   WHERE QUOTATIONMASTSUPP.QUC_SLNO = t.QUC_SLNO "
                        sqlQuery &= "                            AND (   t.US_CODE_LV1 IS NOT NULL  OR t.US_CODE_LV2 IS NOT NULL "
                        sqlQuery &= "                                 OR t.US_CODE_LV3 IS NOT NULL   OR t.US_CODE_LV4 IS NOT NULL)) "
                        ' Supplier and both manufacturer joins are outer joins, so a missing
                        ' supplier or manufacturer produces null columns instead of dropping the
                        ' row.
                        sqlQuery &= "   and QUOTATIONMASTSUPP.SU_CODE=SUPPLIER.SU_CODE(+) "
                        sqlQuery &= "        and QUOTATIONMASTSUPP.QUC_MFCODE=MEDMANUF.MF_CODE(+) "
                        sqlQuery &= "     AND MEDDESC.MF_CODE=MEDMAUFITEMS.MF_CODE(+)"
                        ' Rows are ordered by item name, then ascending rate, so the lowest-rate
                        ' quotation for each item comes first, with date and quotation number
                        ' breaking ties.
                        sqlQuery &= "ORDER BY MEDDESC.ITC_DESC,         QUOTATIONDETLSUPP.QUN_RATE, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUD_DATE,         QUOTATIONMASTSUPP.QU_NO "
                    Else
                        sqlQuery = "  SELECT QUOTATIONMASTSUPP.QUD_DATE,         QUOTATIONMASTSUPP.QUC_DESC, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUD_EXPIRY,         QUOTATIONMASTSUPP.QUC_CANCEL, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUC_SLNO,         QUOTATIONDETLSUPP.ITC_SLNO, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QU_NO,         MEDDESC.ITC_DESC, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_RATE,         QUOTATIONDETLSUPP.QUN_QTY, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_FREEQTY,         QUOTATIONDETLSUPP.QUN_DISPER, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_TAXPER,         QUOTATIONDETLSUPP.QUN_DISAMT, "
                        sqlQuery &= "         TAX.TXC_DESC,         QUOTATIONDETLSUPP.QUN_NETUNITRATE netfigure, "
                        sqlQuery &= "         medgencomb.cmc_desc,         medcategory.mcc_alias, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.it_code,         QUOTATIONDETLSUPP.QUC_ACTIVE, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.US_CODE_LV1,         QUOTATIONDETLSUPP.US_CODE_LV2, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUC_MFCODE,         QUOTATIONMASTSUPP.SU_CODE, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.MF_CODE,         MEDDESC.ITC_STRENGTH,SUPPLIER.SUC_NAME,"
                        sqlQuery &= "         MEDMANUF.MFC_DESC,MEDGENCOMB.CM_CODE,MEDCATEGORY.MC_CODE,MEDMAUFITEMS.MFC_DESC MANUFITEMS "
                        sqlQuery &= "    FROM QUOTATIONMASTSUPP,         QUOTATIONDETLSUPP,         MEDDESC, "
                        sqlQuery &= "         TAX,         medgencomb,         medcategory ,SUPPLIER,MEDMANUF, MEDMANUF MEDMAUFITEMS"
                        sqlQuery &= "   WHERE     (NVL (QUOTATIONMASTSUPP.QUC_CANCEL, 'N')) = 'N' "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE >= TO_DATE ('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE <= TO_DATE ('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        sqlQuery &= "         AND (medgencomb.cm_CODE = MEDDESC.cm_CODE) "
                        sqlQuery &= "         AND (MEDDESC.MC_CODE = medcategory.MC_CODE) "
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.IT_CODE = MEDDESC.IT_CODE) "
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.TX_CODE = TAX.TX_CODE(+)) "
                        ' In this branch the QUC_MHCODE placeholder comes before the IN list,
                        ' which is why codeParamsAfter is set below.
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_MHCODE = ?) "
                        ' The codes take the place of the cmc_status filter used in the
                        ' large-count branch.
                        sqlQuery &= "         AND ( (medgencomb.cm_code) IN (" & genericMarks & ")) "
                        ' This flag records that the session code binds first and the generic
                        ' codes bind after it, matching the placeholder order in the text above.
                        codeParamsAfter = True
                        sqlQuery &= "         AND (NVL (QUOTATIONMASTSUPP.TRANSFER, 'N')) = 'N' "
                        sqlQuery &= "         AND (NVL (QUOTATIONDETLSUPP.REJUCTED, 'N')) = 'N' "
                        sqlQuery &= "         AND NOT EXISTS "
                        sqlQuery &= "                    (SELECT *  FROM QUOTATIONDETLSUPP t  WHERE QUOTATIONMASTSUPP.QUC_SLNO = t.QUC_SLNO "
                        sqlQuery &= "                            AND (   t.US_CODE_LV1 IS NOT NULL  OR t.US_CODE_LV2 IS NOT NULL "
                        sqlQuery &= "                                 OR t.US_CODE_LV3 IS NOT NULL   OR t.US_CODE_LV4 IS NOT NULL)) "
                        sqlQuery &= "   and QUOTATIONMASTSUPP.SU_CODE=SUPPLIER.SU_CODE(+) "
                        sqlQuery &= "        and QUOTATIONMASTSUPP.QUC_MFCODE=MEDMANUF.MF_CODE(+) "
                        sqlQuery &= "     AND MEDDESC.MF_CODE=MEDMAUFITEMS.MF_CODE(+)"
                        sqlQuery &= "ORDER BY MEDDESC.ITC_DESC,         QUOTATIONDETLSUPP.QUN_RATE, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUD_DATE,         QUOTATIONMASTSUPP.QU_NO "
                    End If

                ' L2 returns US_CODE_LV2 and LV3 in place of LV1 and LV2. Its exclusion test
                ' ignores US_CODE_LV1, so quotations already coded at level 1 can still appear.
                Case "L2"
                    If GenericCount >= 1000 Then
                        sqlQuery = "  SELECT QUOTATIONMASTSUPP.QUD_DATE,         QUOTATIONMASTSUPP.QUC_DESC, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUD_EXPIRY,         QUOTATIONMASTSUPP.QUC_CANCEL, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUC_SLNO,         QUOTATIONDETLSUPP.ITC_SLNO, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QU_NO,         MEDDESC.ITC_DESC, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_RATE,         QUOTATIONDETLSUPP.QUN_QTY, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_FREEQTY,         QUOTATIONDETLSUPP.QUN_DISPER, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_TAXPER,         QUOTATIONDETLSUPP.QUN_DISAMT, "
                        sqlQuery &= "         TAX.TXC_DESC,         QUOTATIONDETLSUPP.QUN_NETUNITRATE netfigure, "
                        sqlQuery &= "         medgencomb.cmc_desc,         medcategory.mcc_alias, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.it_code,         QUOTATIONDETLSUPP.QUC_ACTIVE, "
                        ' The two user-code columns returned shift with the level, so the same
                        ' column position holds a different level's code in each branch.
                        sqlQuery &= "         QUOTATIONDETLSUPP.US_CODE_LV2,         QUOTATIONDETLSUPP.US_CODE_LV3, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUC_MFCODE,         QUOTATIONMASTSUPP.SU_CODE, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.MF_CODE,         MEDDESC.ITC_STRENGTH, "
                        sqlQuery &= "         SUPPLIER.SUC_NAME,         MEDMANUF.MFC_DESC, "
                        sqlQuery &= "         MEDGENCOMB.CM_CODE,         MEDCATEGORY.MC_CODE, "
                        sqlQuery &= "         MEDMAUFITEMS.MFC_DESC MANUFITEMS "
                        sqlQuery &= "    FROM QUOTATIONMASTSUPP,         QUOTATIONDETLSUPP, MEDDESC,  "
                        sqlQuery &= "            TAX,         medgencomb,         medcategory, "
                        sqlQuery &= "         SUPPLIER,         MEDMANUF,         MEDMANUF MEDMAUFITEMS "
                        sqlQuery &= "   WHERE     (NVL (QUOTATIONMASTSUPP.QUC_CANCEL, 'N')) = 'N' "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE >= TO_DATE ('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE <= TO_DATE ('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        sqlQuery &= "         AND (medgencomb.cm_CODE = MEDDESC.cm_CODE) "
                        sqlQuery &= "         AND (MEDDESC.MC_CODE = medcategory.MC_CODE) "
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.IT_CODE = MEDDESC.IT_CODE) "
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.TX_CODE = TAX.TX_CODE(+)) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_MHCODE = ?) "
                        sqlQuery &= "         AND (medgencomb.cmc_status = 'Y') "
                        sqlQuery &= "         AND (NVL (QUOTATIONMASTSUPP.TRANSFER, 'N')) = 'N' "
                        sqlQuery &= "         AND (NVL (QUOTATIONDETLSUPP.REJUCTED, 'N')) = 'N' "
                        sqlQuery &= "         AND NOT EXISTS "
                        sqlQuery &= "                    (SELECT * FROM QUOTATIONDETLSUPP t  WHERE QUOTATIONMASTSUPP.QUC_SLNO = t.QUC_SLNO "
                        ' A quotation drops out of L2 once any of its lines has US_CODE_LV2, LV3
                        ' or LV4 set.
                        sqlQuery &= "                            AND (   t.US_CODE_LV2 IS NOT NULL  OR t.US_CODE_LV3 IS NOT NULL OR t.US_CODE_LV4 IS NOT NULL)) "
                        sqlQuery &= "        and QUOTATIONMASTSUPP.SU_CODE=SUPPLIER.SU_CODE(+)  "
                        sqlQuery &= "        and QUOTATIONMASTSUPP.QUC_MFCODE=MEDMANUF.MF_CODE(+)  "
                        sqlQuery &= "     AND MEDDESC.MF_CODE=MEDMAUFITEMS.MF_CODE(+) "
                        sqlQuery &= "ORDER BY MEDDESC.ITC_DESC,  QUOTATIONDETLSUPP.QUN_RATE, QUOTATIONMASTSUPP.QUD_DATE,QUOTATIONMASTSUPP.QU_NO "
                    Else
                        ' The selected columns match the large L2 branch, but QUC_MFCODE, MF_CODE
                        ' and SU_CODE come in a different order. Only lookups by column name see
                        ' the same layout across branches.
                        sqlQuery = " SELECT QUOTATIONMASTSUPP.QUD_DATE,         QUOTATIONMASTSUPP.QUC_DESC, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUD_EXPIRY,         QUOTATIONMASTSUPP.QUC_CANCEL, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUC_SLNO,         QUOTATIONDETLSUPP.ITC_SLNO, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QU_NO,         MEDDESC.ITC_DESC, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_RATE,         QUOTATIONDETLSUPP.QUN_QTY, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_FREEQTY,         QUOTATIONDETLSUPP.QUN_DISPER, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_TAXPER,         QUOTATIONDETLSUPP.QUN_DISAMT, "
                        sqlQuery &= "         TAX.TXC_DESC,         QUOTATIONDETLSUPP.QUN_NETUNITRATE netfigure, "
                        sqlQuery &= "         medgencomb.cmc_desc,         medcategory.mcc_alias, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.it_code,         QUOTATIONDETLSUPP.QUC_ACTIVE, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.US_CODE_LV2,         QUOTATIONDETLSUPP.US_CODE_LV3, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUC_MFCODE,         QUOTATIONDETLSUPP.MF_CODE, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.SU_CODE,         MEDDESC.ITC_STRENGTH, "
                        sqlQuery &= "           SUPPLIER.SUC_NAME,         MEDMANUF.MFC_DESC,  "
                        sqlQuery &= "         MEDGENCOMB.CM_CODE,         MEDCATEGORY.MC_CODE, "
                        sqlQuery &= "            MEDMAUFITEMS.MFC_DESC MANUFITEMS  "
                        sqlQuery &= "    FROM QUOTATIONMASTSUPP,         QUOTATIONDETLSUPP,         MEDDESC, "
                        sqlQuery &= "         TAX,         medgencomb,         medcategory, "
                        sqlQuery &= "          SUPPLIER,         MEDMANUF,         MEDMANUF MEDMAUFITEMS  "
                        sqlQuery &= "   WHERE     (NVL (QUOTATIONMASTSUPP.QUC_CANCEL, 'N')) = 'N' "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE >= TO_DATE('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE <= TO_DATE('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        sqlQuery &= "         AND (medgencomb.cm_CODE = MEDDESC.cm_CODE) "
                        sqlQuery &= "         AND (MEDDESC.MC_CODE = medcategory.MC_CODE) "
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.IT_CODE = MEDDESC.IT_CODE) "
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.TX_CODE = TAX.TX_CODE(+)) "
                        ' Here the IN list comes before the QUC_MHCODE placeholder, the reverse of
                        ' the L1 code-list branch.
                        sqlQuery &= "         AND (medgencomb.cm_code IN (" & genericMarks & ")) "
                        ' The codes must be bound before "HoCode". With codes A and B, the
                        ' parameters go A, B, then the session value.
                        codeParamsBefore = True
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_MHCODE = ?) "
                        sqlQuery &= "         AND (NVL (QUOTATIONMASTSUPP.TRANSFER, 'N')) = 'N' "
                        sqlQuery &= "         AND (NVL (QUOTATIONDETLSUPP.REJUCTED, 'N')) = 'N' "
                        sqlQuery &= "         AND NOT EXISTS (SELECT *  FROM QUOTATIONDETLSUPP t  WHERE QUOTATIONMASTSUPP.QUC_SLNO = t.QUC_SLNO "
                        sqlQuery &= "                            AND (   t.US_CODE_LV2 IS NOT NULL OR t.US_CODE_LV3 IS NOT NULL  OR t.US_CODE_LV4 IS NOT NULL)) "
                        sqlQuery &= "                            and QUOTATIONMASTSUPP.SU_CODE=SUPPLIER.SU_CODE(+)   "
                        sqlQuery &= "        and QUOTATIONMASTSUPP.QUC_MFCODE=MEDMANUF.MF_CODE(+)   "
                        sqlQuery &= "        AND MEDDESC.MF_CODE=MEDMAUFITEMS.MF_CODE(+)  "
                        sqlQuery &= "ORDER BY MEDDESC.ITC_DESC,         QUOTATIONDETLSUPP.QUN_RATE,         QUOTATIONMASTSUPP.QUD_DATE, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QU_NO "
                    End If
                ' L3 checks only US_CODE_LV3 and LV4 and returns those two columns. Lines coded at
                ' levels 1 or 2 stay visible.
                Case "L3"
                    If GenericCount >= 1000 Then
                        sqlQuery = " SELECT QUOTATIONMASTSUPP.QUD_DATE,         QUOTATIONMASTSUPP.QUC_DESC, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUD_EXPIRY,         QUOTATIONMASTSUPP.QUC_CANCEL, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUC_SLNO,         QUOTATIONDETLSUPP.ITC_SLNO, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QU_NO,         MEDDESC.ITC_DESC, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_RATE,         QUOTATIONDETLSUPP.QUN_QTY, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_FREEQTY,         QUOTATIONDETLSUPP.QUN_DISPER, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_TAXPER,         QUOTATIONDETLSUPP.QUN_DISAMT, "
                        sqlQuery &= "         TAX.TXC_DESC,         QUOTATIONDETLSUPP.QUN_NETUNITRATE netfigure, "
                        sqlQuery &= "         medgencomb.cmc_desc,         medcategory.mcc_alias, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.it_code,         QUOTATIONDETLSUPP.QUC_ACTIVE, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.US_CODE_LV3,         QUOTATIONDETLSUPP.US_CODE_LV4, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUC_MFCODE,         QUOTATIONMASTSUPP.SU_CODE, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.MF_CODE,         MEDDESC.ITC_STRENGTH, "
                        sqlQuery &= "         SUPPLIER.SUC_NAME,         MEDMANUF.MFC_DESC,  "
                        sqlQuery &= "         MEDGENCOMB.CM_CODE,         MEDCATEGORY.MC_CODE,  "
                        sqlQuery &= "         MEDMAUFITEMS.MFC_DESC MANUFITEMS  "
                        sqlQuery &= "    FROM QUOTATIONMASTSUPP,         QUOTATIONDETLSUPP,         MEDDESC, "
                        sqlQuery &= "         TAX,         medgencomb,         medcategory, "
                        sqlQuery &= "         SUPPLIER,         MEDMANUF,         MEDMANUF MEDMAUFITEMS  "
                        sqlQuery &= "   WHERE     (NVL (QUOTATIONMASTSUPP.QUC_CANCEL, 'N')) = 'N' "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE >= TO_DATE('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE <= TO_DATE('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        sqlQuery &= "         AND (medgencomb.cm_CODE = MEDDESC.cm_CODE) "
                        sqlQuery &= "         AND (MEDDESC.MC_CODE = medcategory.MC_CODE) "
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.IT_CODE = MEDDESC.IT_CODE) "
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.TX_CODE = TAX.TX_CODE(+)) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_MHCODE = ?) "
                        sqlQuery &= "         AND (medgencomb.cmc_status = 'Y') "
                        sqlQuery &= "         AND (NVL (QUOTATIONMASTSUPP.TRANSFER, 'N')) = 'N' "
                        sqlQuery &= "         AND (NVL (QUOTATIONDETLSUPP.REJUCTED, 'N')) = 'N' "
                        sqlQuery &= "         AND NOT EXISTS (SELECT * FROM QUOTATIONDETLSUPP t  WHERE QUOTATIONMASTSUPP.QUC_SLNO = t.QUC_SLNO "
                        ' A quotation leaves the L3 list once any of its lines has US_CODE_LV3 or
                        ' US_CODE_LV4 set.
                        sqlQuery &= "                            AND (t.US_CODE_LV3 IS NOT NULL  OR t.US_CODE_LV4 IS NOT NULL)) "
                        sqlQuery &= "        and QUOTATIONMASTSUPP.SU_CODE=SUPPLIER.SU_CODE(+)   "
                        sqlQuery &= "        and QUOTATIONMASTSUPP.QUC_MFCODE=MEDMANUF.MF_CODE(+)   "
                        sqlQuery &= "         AND MEDDESC.MF_CODE=MEDMAUFITEMS.MF_CODE(+)  "
                        sqlQuery &= "ORDER BY MEDDESC.ITC_DESC,         QUOTATIONDETLSUPP.QUN_RATE, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUD_DATE,         QUOTATIONMASTSUPP.QU_NO "
                    Else
                        sqlQuery = " SELECT QUOTATIONMASTSUPP.QUD_DATE,         QUOTATIONMASTSUPP.QUC_DESC, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUD_EXPIRY,         QUOTATIONMASTSUPP.QUC_CANCEL, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUC_SLNO,         QUOTATIONDETLSUPP.ITC_SLNO, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QU_NO,         MEDDESC.ITC_DESC, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_RATE,         QUOTATIONDETLSUPP.QUN_QTY, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_FREEQTY,         QUOTATIONDETLSUPP.QUN_DISPER, "
                        ' In this branch QUN_DISAMT comes before QUN_TAXPER, the reverse of the
                        ' other five queries.
                        sqlQuery &= "         QUOTATIONDETLSUPP.QUN_DISAMT,         QUOTATIONDETLSUPP.QUN_TAXPER, "
                        sqlQuery &= "         TAX.TXC_DESC,         QUOTATIONDETLSUPP.QUN_NETUNITRATE netfigure, "
                        sqlQuery &= "         medgencomb.cmc_desc,         medcategory.mcc_alias, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.it_code,         QUOTATIONDETLSUPP.QUC_ACTIVE, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.US_CODE_LV3,         QUOTATIONDETLSUPP.US_CODE_LV4, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUC_MFCODE,         QUOTATIONMASTSUPP.SU_CODE, "
                        sqlQuery &= "         QUOTATIONDETLSUPP.MF_CODE,         MEDDESC.ITC_STRENGTH, "
                        sqlQuery &= "          SUPPLIER.SUC_NAME,         MEDMANUF.MFC_DESC,  "
                        sqlQuery &= "         MEDGENCOMB.CM_CODE,         MEDCATEGORY.MC_CODE,  "
                        sqlQuery &= "         MEDMAUFITEMS.MFC_DESC MANUFITEMS  "
                        sqlQuery &= "    FROM QUOTATIONMASTSUPP,         QUOTATIONDETLSUPP,         MEDDESC, "
                        sqlQuery &= "         TAX,         medgencomb,         medcategory, "
                        sqlQuery &= "          SUPPLIER,         MEDMANUF,         MEDMANUF MEDMAUFITEMS  "
                        sqlQuery &= "   WHERE     (NVL (QUOTATIONMASTSUPP.QUC_CANCEL, 'N')) = 'N' "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_SLNO = QUOTATIONDETLSUPP.QUC_SLNO) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE >= TO_DATE('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUD_DATE <= TO_DATE('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) "
                        sqlQuery &= "         AND (medgencomb.cm_CODE = MEDDESC.cm_CODE) "
                        sqlQuery &= "         AND (MEDDESC.MC_CODE = medcategory.MC_CODE) "
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.IT_CODE = MEDDESC.IT_CODE) "
                        sqlQuery &= "         AND (QUOTATIONDETLSUPP.TX_CODE = TAX.TX_CODE(+)) "
                        ' As in L2, the code placeholders precede the QUC_MHCODE placeholder.
                        sqlQuery &= "         AND (medgencomb.cm_CODE IN (" & genericMarks & ")) "
                        ' This flag makes the generic codes bind before the session value,
                        ' matching the placeholder order above.
                        codeParamsBefore = True
                        sqlQuery &= "         AND (QUOTATIONMASTSUPP.QUC_MHCODE = ?) "
                        sqlQuery &= "         AND (NVL (QUOTATIONMASTSUPP.TRANSFER, 'N')) = 'N' "
                        sqlQuery &= "         AND (NVL (QUOTATIONDETLSUPP.REJUCTED, 'N')) = 'N' "
                        sqlQuery &= "         AND NOT EXISTS (SELECT * FROM QUOTATIONDETLSUPP t  WHERE QUOTATIONMASTSUPP.QUC_SLNO = t.QUC_SLNO "
                        sqlQuery &= "                            AND (t.US_CODE_LV3 IS NOT NULL  OR t.US_CODE_LV4 IS NOT NULL)) "
                        sqlQuery &= "                             and QUOTATIONMASTSUPP.SU_CODE=SUPPLIER.SU_CODE(+)   "
                        sqlQuery &= "        and QUOTATIONMASTSUPP.QUC_MFCODE=MEDMANUF.MF_CODE(+)   "
                        sqlQuery &= "     AND MEDDESC.MF_CODE=MEDMAUFITEMS.MF_CODE(+)  "
                        sqlQuery &= "ORDER BY MEDDESC.ITC_DESC,   QUOTATIONDETLSUPP.QUN_RATE, "
                        sqlQuery &= "         QUOTATIONMASTSUPP.QUD_DATE,     QUOTATIONMASTSUPP.QU_NO "
                    End If
            End Select
            ' Parameters must be added below in exactly the left-to-right order of the "?" markers
            ' in this text. The "?" name passed to AddWithValue plays no part in matching.
            cmd.CommandText = sqlQuery
            ' The code-list branches that put the IN list first add their codes here, ahead of the
            ' session value.
            If codeParamsBefore Then
                For Each code As String In genericCodes
                    cmd.Parameters.AddWithValue("?", code)
                Next
            End If
            ' Every branch has exactly one QUC_MHCODE placeholder, so this value is always added.
            ' A missing session entry binds DBNull, and since "= NULL" is never true the query
            ' then returns no rows. A current HTTP context with a session is required.
            cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), CObj(DBNull.Value)))
            ' The L1 code-list branch adds its codes after the session value because its IN list
            ' follows the QUC_MHCODE test.
            If codeParamsAfter Then
                For Each code As String In genericCodes
                    cmd.Parameters.AddWithValue("?", code)
                Next
            End If
            ' The Using block closes the reader once DataTable.Load has copied every row, before
            ' the connection is closed.
            Using dReader As OleDbDataReader = cmd.ExecuteReader
                ds.Load(dReader)
            End Using
            ' This explicit close runs only on success. The Finally block disposes the connection
            ' on every path.
            cnn.Close()
            Return ds
        Catch ex As Exception
            ' Logs the declaring type and method name, the exception message and the request's raw
            ' URL, and passes the exception object to the logger.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The SQL text is logged on its own line. It may be empty if the failure happened
            ' before a branch assigned it or if LevelType matched no case.
            objAppSettings.SaveTextToFile(sqlQuery, Nothing, "", "")
            ' Failure is signalled by Nothing instead of a rethrow, so no exception reaches the
            ' caller.
            Return Nothing
        Finally
            ' Runs after both the Return in Try and the Return in Catch, so the command and
            ' connection are released in every case.
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list, optionally written as SQL-style quoted literals, into raw
    ''' values for parameter binding. A null, empty or all-whitespace input gives an empty list, not
    ''' a list holding one blank entry.
    ''' </summary>
    Private Shared Function SplitCodeListNoneIfBlank(ByVal codeList As String) As List(Of String)
        Dim codes As New List(Of String)
        ' Trim is checked here, so "   " counts as blank. A non-blank input always yields at least
        ' one entry.
        If codeList Is Nothing OrElse codeList.Trim().Length = 0 Then Return codes
        ' Each comma starts a new entry, and empty pieces are kept. "A,,B" gives "A", "", "B",
        ' which become three placeholders.
        For Each part As String In codeList.Split(","c)
            Dim code As String = part.Trim()
            ' A value is unquoted only when it both starts and ends with a single quote and has at
            ' least two characters. A lone "'" is kept as it is.
            If code.Length >= 2 AndAlso code.StartsWith("'") AndAlso code.EndsWith("'") Then
                ' The outer quotes are removed and each doubled quote is turned back into one.
                ' "'O''K'" becomes "O'K", so the value binds as the literal text and not as SQL
                ' quoting.
                code = code.Substring(1, code.Length - 2).Replace("''", "'")
            End If
            ' Unquoted values are added trimmed but otherwise unchanged, so "A" and "'A'" both
            ' bind as A.
            codes.Add(code)
        Next
        Return codes
    End Function

#End Region


#End Region
End Class
