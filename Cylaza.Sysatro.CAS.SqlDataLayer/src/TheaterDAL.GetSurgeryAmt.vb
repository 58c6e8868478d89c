' Computes a total charge for one pair of SR_CODE and RC_CODE values with a single Oracle query
' sent through OleDb, and returns it as a one-row DataTable whose single column is AMT. The query
' adds four UNION ALL parts: amounts from SURDETL, amounts from SUROPERATION, per-item or
' percentage charges from IPSUROTHR, and role fees from SURGEONFEE. A non-blank scheme code
' selects a form where rates from the scheme tables and SCHEMEIP take precedence over base rates
' when they are non-zero. A blank scheme code selects the base-rate form. The SQL text and its
' positional parameters are built together, and the command runs once both are complete; any
' failure is logged and the caller receives Nothing.
Imports System.Data.SqlClient
Imports System.Web

Imports Cylaza.Sysatro.CAS.CoreFunctions
Imports System.Data
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Data.OracleClient
Partial Public Class TheaterDAL

    ''' <summary>
    ''' Every parameter is optional and defaults to an empty string. sRoomSurCode and sRoomCatCode
    ''' pick the SR_CODE and RC_CODE rows that are summed, ScheCode chooses the branch and filters
    ''' the scheme tables, and mh_code filters the columns compared with it. On success the result
    ''' holds one row with AMT as a number. On any exception the result is Nothing, so callers must
    ''' check for Nothing before reading the row.
    ''' </summary>
    Public Function GetSurgeryAmt(Optional ByVal sRoomSurCode As String = "", Optional ByVal sRoomCatCode As String = "", Optional ByVal ScheCode As String = "", Optional ByVal mh_code As String = "") As DataTable
        ' aset is created before the Try because both paths need it: the Try block uses it for the
        ' connection string and the Catch block uses it to write the log.
        Dim aset As New AppSettings
        ' The connection and command are declared outside the Try so that the Finally block can
        ' dispose them whether the query succeeds or throws.
        Dim _cn As New OleDbConnection
        Dim _cmd As New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSQL As String = ""
        Try
            ' The connection opens before any SQL is built, so a bad connection string fails here
            ' and goes to the Catch without running any SQL.
            _cn.ConnectionString = aset.GetConnectionString()
            _cn.Open()
            _cmd.Connection = _cn
            ' A code made only of spaces trims to length 0 and takes the base-rate branch. For
            ' example, "  " goes to Else and "S1" comes here. If ScheCode is Nothing, Trim throws
            ' and the Catch returns Nothing.
            If ScheCode.Trim.Length > 0 Then
                ' The outer SUM adds the AMOUNT rows from all four parts. It is an aggregate
                ' without GROUP BY, so it returns exactly one row, and NVL turns an all-NULL sum
                ' into 0. UNION ALL keeps equal amounts. For example, parts giving 500 and 500
                ' total 1000, whereas UNION would keep a single 500.
                sSQL = " SELECT nvl(SUM (AMOUNT),0) AMT "
                ' The scheme amount takes precedence unless it is 0 or missing. A scheme row of
                ' 450 over a base of 500 gives 450. A scheme row of 0, or no scheme row, gives
                ' 500.
                sSQL &= "  FROM (SELECT NVL( SUM( NVL ( DECODE (NVL (SURDETLSCHEME.SRN_AMOUNT, 0), "
                sSQL &= "                     0, NVL (SURDETL.SRN_AMOUNT, 0), "
                sSQL &= "                     NVL (SURDETLSCHEME.SRN_AMOUNT, 0)),0)),0) "
                sSQL &= "          AMOUNT "
                sSQL &= "  FROM SURDETL, SURDETLSCHEME "
                ' The (+) markers are Oracle outer joins. A SURDETL row with no matching
                ' SURDETLSCHEME row still appears, and its scheme amount is NULL, which the DECODE
                ' above turns into the base amount.
                sSQL &= " WHERE     SURDETL.SR_CODE = SURDETLSCHEME.SR_CODE(+) "
                sSQL &= "       AND SURDETL.RC_CODE = SURDETLSCHEME.RC_CODE(+) "
                ' This part also matches on PC_CODE. The SUROPERATION part below joins on SR_CODE
                ' and RC_CODE alone.
                sSQL &= "       AND SURDETL.PC_CODE=SURDETLSCHEME.PC_CODE(+) "
                sSQL &= "       AND SURDETL.SR_CODE = ? "
                ' OleDb binds "?" markers by position, not by name. That is why each AddWithValue
                ' sits right next to the marker it fills. If a SQL fragment moves without its
                ' parameter, or the reverse, every later value shifts. This branch binds 22 values
                ' in all.
                _cmd.Parameters.AddWithValue("?", sRoomSurCode.Trim)
                sSQL &= "       AND SURDETL.RC_CODE = ? "
                _cmd.Parameters.AddWithValue("?", sRoomCatCode.Trim)
                ' The scheme filter carries (+) so that it belongs to the outer join. Without (+),
                ' rows lacking a scheme row would be dropped, and the base-rate fallback for this
                ' part would never apply.
                sSQL &= "       AND SURDETLSCHEME.SC_CODE (+)= ? "
                _cmd.Parameters.AddWithValue("?", ScheCode.Trim)
                ' Second part: the same override rule applied to SUROPERATION and
                ' SUROPERATIONSCHEME, with the scheme filter again kept inside the outer join.
                sSQL &= "                  UNION ALL "
                sSQL &= "        SELECT NVL ( "
                sSQL &= "                  SUM ( "
                sSQL &= "                     DECODE (NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0), "
                sSQL &= "                             0, NVL (SUROPERATION.SRN_AMOUNT, 0), "
                sSQL &= "                             NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0))), "
                sSQL &= "                  0) "
                sSQL &= "                  AMOUNT "
                sSQL &= "          FROM SUROPERATION, SUROPERATIONSCHEME "
                sSQL &= "         WHERE     SUROPERATION.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+) "
                sSQL &= "               AND SUROPERATION.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+) "
                sSQL &= "               AND SUROPERATION.SR_CODE = ? "
                _cmd.Parameters.AddWithValue("?", sRoomSurCode.Trim)
                sSQL &= "               AND SUROPERATION.RC_CODE = ? "
                _cmd.Parameters.AddWithValue("?", sRoomCatCode.Trim)
                sSQL &= "               AND SUROPERATIONSCHEME.SC_CODE(+) = ? "
                _cmd.Parameters.AddWithValue("?", ScheCode.Trim)
                ' Third part: one charge per IPSUROTHR row, added up. When SRN_OPERPER is 0 or
                ' NULL, the row is priced per item. Otherwise it is a percentage of the operation
                ' amount. The inner SUM has no NVL, so it yields NULL when no rows match, and the
                ' outer SUM ignores that NULL.
                sSQL &= "        UNION ALL "
                sSQL &= "           SELECT SUM ("
                sSQL &= "                 NVL ("
                sSQL &= "                    DECODE ("
                ' On the per-item path, the first non-zero rate wins, in this order: the scheme
                ' rate SCN_IPRATE, then PDD.PDN_AMOUNT, then PD.PDN_AMOUNT, and the winner is
                ' multiplied by SRN_QTY. For example, with rate 0, PDD 0, PD 50 and quantity 3,
                ' the charge is 150.
                sSQL &= "                       NVL (SO.SRN_OPERPER, 0),"
                sSQL &= "                       0, DECODE ("
                sSQL &= "                             NVL (SIP.SCN_IPRATE, 0),"
                sSQL &= "                             0, DECODE ("
                sSQL &= "                                   NVL (PDD.PDN_AMOUNT, 0),"
                sSQL &= "                                   0, NVL ("
                sSQL &= "                                         (NVL (PD.PDN_AMOUNT, 0)"
                sSQL &= "                                          * NVL (SO.SRN_QTY, 0)),"
                sSQL &= "                                         0),"
                sSQL &= "                                   NVL ("
                sSQL &= "                                      (NVL (PDD.PDN_AMOUNT, 0) * NVL (SO.SRN_QTY, 0)),"
                sSQL &= "                                      0)),"
                sSQL &= "                             NVL ( (NVL (SIP.SCN_IPRATE, 0) * NVL (SO.SRN_QTY, 0)),"
                sSQL &= "                                  0)),"
                ' On the percentage path, the base is the scheme amount from SOS, or SP.SRN_AMOUNT
                ' when that is 0. For example, SOS 0, SP 1000, SRN_OPERPER 10 and quantity 2 give
                ' 1000 × 10 × 0.01 × 2 = 200.
                sSQL &= "                       DECODE ("
                sSQL &= "                          NVL (SOS.SRN_AMOUNT, 0),"
                sSQL &= "                          0, NVL ("
                sSQL &= "                                ( (  NVL (SP.SRN_AMOUNT, 0)"
                sSQL &= "                                   * NVL (SO.SRN_OPERPER, 0)"
                sSQL &= "                                   * 0.01)"
                sSQL &= "                                 * NVL (SO.SRN_QTY, 0)),"
                sSQL &= "                                0),"
                sSQL &= "                          NVL ("
                sSQL &= "                             ( (  NVL (SOS.SRN_AMOUNT, 0)"
                sSQL &= "                                * NVL (SO.SRN_OPERPER, 0)"
                sSQL &= "                                * 0.01)"
                sSQL &= "                              * NVL (SO.SRN_QTY, 0)),"
                sSQL &= "                             0))),"
                sSQL &= "                    0))"
                sSQL &= "                 AMOUNT"
                ' SO is the driving table, and every other table is outer-joined to it. Each SO
                ' row for the pair is therefore counted even when a lookup row is missing, and the
                ' missing value becomes 0 through NVL.
                sSQL &= "         FROM IPSUROTHR SO,"
                sSQL &= "              SUROPERATIONSCHEME SOS,"
                sSQL &= "              SUROPERATION SP,"
                sSQL &= "              SCHEMEIP SIP,"
                sSQL &= "              vw_PRODESCRIPTION PD,"
                sSQL &= "              PRDESCDETL PDD"
                sSQL &= "        WHERE     SO.SR_CODE = SOS.SR_CODE(+)"
                sSQL &= "              AND SO.RC_CODE = SOS.RC_CODE(+)"
                sSQL &= "              AND SO.SR_CODE = SP.SR_CODE(+)"
                sSQL &= "              AND SO.RC_CODE = SP.RC_CODE(+)"
                sSQL &= "              AND SO.RC_CODE = SIP.RC_CODE(+)"
                sSQL &= "              AND SO.PD_CODE = SIP.PD_CODE(+)"
                ' The scheme code and mh_code filters on SIP, PDD and PD all carry (+). They limit
                ' which lookup rows attach to an SO row; they do not remove SO rows themselves.
                sSQL &= "              AND SIP.SC_CODE(+) = ?"
                _cmd.Parameters.AddWithValue("?", ScheCode.Trim)
                sSQL &= "              AND SIP.SCC_MHCODE(+) = ?"
                _cmd.Parameters.AddWithValue("?", mh_code.Trim)
                ' These two conditions have no (+), so they are the ones that restrict SO to the
                ' requested RC_CODE and SR_CODE.
                sSQL &= "              AND SO.RC_CODE = ?"
                _cmd.Parameters.AddWithValue("?", sRoomCatCode.Trim)
                sSQL &= "              AND SO.SR_CODE = ?"
                _cmd.Parameters.AddWithValue("?", sRoomSurCode.Trim)
                sSQL &= "              AND SOS.SC_CODE(+) = ?"
                _cmd.Parameters.AddWithValue("?", ScheCode.Trim)
                sSQL &= "              AND SO.RC_CODE = PDD.RC_CODE(+)"
                sSQL &= "              AND SO.PD_CODE = PDD.PD_CODE(+)"
                sSQL &= "              AND PDD.PDC_MHCODE(+) = ?"
                _cmd.Parameters.AddWithValue("?", mh_code.Trim)
                sSQL &= "              AND SO.PD_CODE = PD.PD_CODE(+)"
                sSQL &= "              AND PD.MH_CODE(+) = ?"
                _cmd.Parameters.AddWithValue("?", mh_code.Trim)
                ' Fourth part: fees from SURGEONFEE for five columns sets (chief, first, second
                ' and third assistant, and guest). Each is an identical UNION ALL block. The
                ' blocks are summed per code group, and then only AMOUNT is selected, so that this
                ' part has the single column every UNION ALL member must share.
                sSQL &= "        UNION ALL "
                sSQL &= "                  Select AMOUNT"
                sSQL &= "    FROM (  SELECT SUM (AMOUNT) AMOUNT,"
                sSQL &= "                   SR_CODE,"
                sSQL &= "                   RC_CODE,"
                sSQL &= "                   SRC_MHCODE,"
                sSQL &= "                   SC_CODE"
                ' If the percentage column is 0 or NULL, the fixed amount column is used as it
                ' stands. Otherwise the percentage applies to the scheme amount, or to the
                ' SUROPERATION amount when the scheme amount is 0. For example, SRN_CHIEFPER 20
                ' with scheme 0 and base 2000 gives 400.
                sSQL &= "              FROM (SELECT DECODE ("
                sSQL &= "                              NVL (SURGEONFEE.SRN_CHIEFPER, 0),"
                ' The fixed amount is not wrapped in NVL. A NULL fixed amount therefore gives a
                ' NULL row, which SUM skips, so that role adds nothing.
                sSQL &= "                              0, SURGEONFEE.SRN_CHIEFAMOUNT,"
                sSQL &= "                              DECODE ("
                sSQL &= "                                 NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0),"
                sSQL &= "                                 0,   SUROPERATION.SRN_AMOUNT"
                sSQL &= "                                    * SURGEONFEE.SRN_CHIEFPER"
                sSQL &= "                                    * 0.01,"
                sSQL &= "                                   SUROPERATIONSCHEME.SRN_AMOUNT"
                sSQL &= "                                 * SURGEONFEE.SRN_CHIEFPER"
                sSQL &= "                                 * 0.01))"
                sSQL &= "                              AMOUNT,"
                sSQL &= "                           SURGEONFEE.SR_CODE,"
                sSQL &= "                           SURGEONFEE.RC_CODE,"
                sSQL &= "                           SURGEONFEE.SRC_MHCODE,"
                sSQL &= "                           SUROPERATIONSCHEME.SC_CODE"
                ' SURGEONFEE is inner-joined to SUROPERATION, so fee rows count only where the
                ' matching operation row exists. The scheme table stays outer-joined and may be
                ' absent.
                sSQL &= "                      FROM SURGEONFEE, SUROPERATION, SUROPERATIONSCHEME"
                sSQL &= "                     WHERE     SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sSQL &= "                           AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sSQL &= "                           AND SURGEONFEE.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+)"
                sSQL &= "                           AND SURGEONFEE.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+)"
                sSQL &= "                           AND SUROPERATIONSCHEME.SC_CODE(+) = ?"
                ' Each of the five blocks has its own scheme marker, filled by the AddWithValue
                ' that follows it. Removing or adding a block means removing or adding that value
                ' as well.
                _cmd.Parameters.AddWithValue("?", ScheCode.Trim)
                sSQL &= "                    UNION ALL"
                sSQL &= "                    SELECT DECODE ("
                sSQL &= "                              NVL (SURGEONFEE.SRN_1STASSTPER, 0),"
                sSQL &= "                              0, SURGEONFEE.SRN_1STASSTAMOUNT,"
                sSQL &= "                              DECODE ("
                sSQL &= "                                 NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0),"
                sSQL &= "                                 0,   SUROPERATION.SRN_AMOUNT"
                sSQL &= "                                    * SURGEONFEE.SRN_1STASSTPER"
                sSQL &= "                                    * 0.01,"
                sSQL &= "                                   SUROPERATIONSCHEME.SRN_AMOUNT"
                sSQL &= "                                 * SURGEONFEE.SRN_1STASSTPER"
                sSQL &= "                                 * 0.01))"
                sSQL &= "                              AMOUNT,"
                sSQL &= "                           SURGEONFEE.SR_CODE,"
                sSQL &= "                           SURGEONFEE.RC_CODE,"
                sSQL &= "                           SURGEONFEE.SRC_MHCODE,"
                sSQL &= "                           SUROPERATIONSCHEME.SC_CODE"
                sSQL &= "                      FROM SURGEONFEE, SUROPERATION, SUROPERATIONSCHEME"
                sSQL &= "                     WHERE     SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sSQL &= "                           AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sSQL &= "                           AND SURGEONFEE.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+)"
                sSQL &= "                           AND SURGEONFEE.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+)"
                sSQL &= "                           AND SUROPERATIONSCHEME.SC_CODE(+) = ?"
                _cmd.Parameters.AddWithValue("?", ScheCode.Trim)
                sSQL &= "                    UNION ALL"
                sSQL &= "                    SELECT DECODE ("
                sSQL &= "                              NVL (SURGEONFEE.SRN_2NDASSTPER, 0),"
                sSQL &= "                              0, SURGEONFEE.SRN_2NDASSTAMOUNT,"
                sSQL &= "                              DECODE ("
                sSQL &= "                                 NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0),"
                sSQL &= "                                 0,   SUROPERATION.SRN_AMOUNT"
                sSQL &= "                                    * SURGEONFEE.SRN_2NDASSTPER"
                sSQL &= "                                    * 0.01,"
                sSQL &= "                                   SUROPERATIONSCHEME.SRN_AMOUNT"
                sSQL &= "                                 * SURGEONFEE.SRN_2NDASSTPER"
                sSQL &= "                                 * 0.01))"
                sSQL &= "                              AMOUNT,"
                sSQL &= "                           SURGEONFEE.SR_CODE,"
                sSQL &= "                           SURGEONFEE.RC_CODE,"
                sSQL &= "                           SURGEONFEE.SRC_MHCODE,"
                sSQL &= "                           SUROPERATIONSCHEME.SC_CODE"
                sSQL &= "                      FROM SURGEONFEE, SUROPERATION, SUROPERATIONSCHEME"
                sSQL &= "                     WHERE     SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sSQL &= "                           AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sSQL &= "                           AND SURGEONFEE.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+)"
                sSQL &= "                           AND SURGEONFEE.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+)"
                sSQL &= "                           AND SUROPERATIONSCHEME.SC_CODE(+) = ?"
                _cmd.Parameters.AddWithValue("?", ScheCode.Trim)
                sSQL &= "                    UNION ALL"
                sSQL &= "                    SELECT DECODE ("
                sSQL &= "                              NVL (SURGEONFEE.SRN_3RDASSTPER, 0),"
                sSQL &= "                              0, SURGEONFEE.SRN_3RDASSTAMOUNT,"
                sSQL &= "                              DECODE ("
                sSQL &= "                                 NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0),"
                sSQL &= "                                 0,   SUROPERATION.SRN_AMOUNT"
                sSQL &= "                                    * SURGEONFEE.SRN_3RDASSTPER"
                sSQL &= "                                    * 0.01,"
                sSQL &= "                                   SUROPERATIONSCHEME.SRN_AMOUNT"
                sSQL &= "                                 * SURGEONFEE.SRN_3RDASSTPER"
                sSQL &= "                                 * 0.01))"
                sSQL &= "                              AMOUNT,"
                sSQL &= "                           SURGEONFEE.SR_CODE,"
                sSQL &= "                           SURGEONFEE.RC_CODE,"
                sSQL &= "                           SURGEONFEE.SRC_MHCODE,"
                sSQL &= "                           SUROPERATIONSCHEME.SC_CODE"
                sSQL &= "                      FROM SURGEONFEE, SUROPERATION, SUROPERATIONSCHEME"
                sSQL &= "                     WHERE     SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sSQL &= "                           AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sSQL &= "                           AND SURGEONFEE.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+)"
                sSQL &= "                           AND SURGEONFEE.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+)"
                sSQL &= "                           AND SUROPERATIONSCHEME.SC_CODE(+) = ?"
                _cmd.Parameters.AddWithValue("?", ScheCode.Trim)
                sSQL &= "                    UNION ALL"
                sSQL &= "                    SELECT DECODE ("
                sSQL &= "                              NVL (SURGEONFEE.SRN_GUESTPER, 0),"
                sSQL &= "                              0, SURGEONFEE.SRN_GUESTAMOUNT,"
                sSQL &= "                              DECODE ("
                sSQL &= "                                 NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0),"
                sSQL &= "                                 0,   SUROPERATION.SRN_AMOUNT"
                sSQL &= "                                    * SURGEONFEE.SRN_GUESTPER"
                sSQL &= "                                    * 0.01,"
                sSQL &= "                                   SUROPERATIONSCHEME.SRN_AMOUNT"
                sSQL &= "                                 * SURGEONFEE.SRN_GUESTPER"
                sSQL &= "                                 * 0.01))"
                sSQL &= "                              AMOUNT,"
                sSQL &= "                           SURGEONFEE.SR_CODE,"
                sSQL &= "                           SURGEONFEE.RC_CODE,"
                sSQL &= "                           SURGEONFEE.SRC_MHCODE,"
                sSQL &= "                           SUROPERATIONSCHEME.SC_CODE"
                sSQL &= "                      FROM SURGEONFEE, SUROPERATION, SUROPERATIONSCHEME"
                sSQL &= "                     WHERE     SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sSQL &= "                           AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sSQL &= "                           AND SURGEONFEE.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+)"
                sSQL &= "                           AND SURGEONFEE.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+)"
                sSQL &= "                           AND SUROPERATIONSCHEME.SC_CODE(+) = ?"
                _cmd.Parameters.AddWithValue("?", ScheCode.Trim)
                sSQL &= "                           ) AMOUNTTAB"
                ' These filters apply to the combined rows of all five blocks, through the columns
                ' each block exposes. That is why every block must select SR_CODE, RC_CODE,
                ' SRC_MHCODE and SC_CODE in the same order.
                sSQL &= "             WHERE     SR_CODE = ?"
                _cmd.Parameters.AddWithValue("?", sRoomSurCode.Trim)
                sSQL &= "                   AND RC_CODE = ?"
                _cmd.Parameters.AddWithValue("?", sRoomCatCode.Trim)
                sSQL &= "                   AND SRC_MHCODE = ?"
                _cmd.Parameters.AddWithValue("?", mh_code.Trim)
                ' SC_CODE is NULL on rows where the outer join found no scheme row. Keeping NULL
                ' lets fees without a scheme override still count.
                sSQL &= "                   AND (SC_CODE = ? OR SC_CODE IS NULL)"
                _cmd.Parameters.AddWithValue("?", ScheCode.Trim)
                ' Grouping can yield no rows when no fee rows match. This part then adds nothing,
                ' and the outer SUM still returns its single row from the other parts.
                sSQL &= "          GROUP BY SR_CODE,"
                sSQL &= "                   RC_CODE,"
                sSQL &= "                   SRC_MHCODE,"
                sSQL &= "                   SC_CODE) AMOUNTSUMTAB) "
            Else
                ' Base-rate form of the same total: the same four parts without the scheme tables.
                ' This branch binds 11 values.
                sSQL = " SELECT nvl(SUM (AMOUNT),0) AMT "
                ' First base part: the plain SURDETL amounts for the pair, with a NULL amount
                ' counted as 0.
                sSQL &= "  FROM (SELECT SUM (NVL (SRN_AMOUNT, 0)) AMOUNT "
                sSQL &= "          FROM SURDETL "
                sSQL &= "         WHERE SR_CODE = ? AND RC_CODE = ? "
                ' If(value, "") turns Nothing into an empty string. Unlike the scheme branch,
                ' these values are passed without Trim, so a code with surrounding spaces is
                ' compared exactly as given.
                _cmd.Parameters.AddWithValue("?", If(sRoomSurCode, ""))
                _cmd.Parameters.AddWithValue("?", If(sRoomCatCode, ""))
                sSQL &= "        UNION ALL "
                sSQL &= "        SELECT SUM (NVL (SRN_AMOUNT, 0)) AMOUNT "
                sSQL &= "          FROM SUROPERATION "
                sSQL &= "         WHERE SR_CODE = ? AND RC_CODE = ? "
                _cmd.Parameters.AddWithValue("?", If(sRoomSurCode, ""))
                _cmd.Parameters.AddWithValue("?", If(sRoomCatCode, ""))
                sSQL &= "        UNION ALL "
                ' Third base part: the per-item and percentage rules from the scheme form, minus
                ' the scheme rate and the scheme amount. The percentage applies to SP.SRN_AMOUNT
                ' directly.
                sSQL &= "                 SELECT "
                sSQL &= "       sum(nvl(DECODE ("
                sSQL &= "           NVL (SO.SRN_OPERPER, 0),"
                sSQL &= "           0, DECODE ("
                sSQL &= "                 NVL (PDD.PDN_AMOUNT, 0),"
                sSQL &= "                 0, NVL ( (NVL (PD.PDN_AMOUNT, 0) * NVL (SO.SRN_QTY, 0)), 0),"
                sSQL &= "                 NVL ( (NVL (PDD.PDN_AMOUNT, 0) * NVL (SO.SRN_QTY, 0)), 0)),"
                sSQL &= "           NVL ("
                sSQL &= "              ( (NVL (SP.SRN_AMOUNT, 0) * NVL (SO.SRN_OPERPER, 0) * 0.01)"
                sSQL &= "               * NVL (SO.SRN_QTY, 0)),"
                sSQL &= "              0)),0))"
                sSQL &= "           AMOUNT"
                sSQL &= "   FROM ipSUROTHR SO,"
                sSQL &= "        SUROPERATION SP,"
                sSQL &= "        vw_PRODESCRIPTION PD,"
                sSQL &= "        PRDESCDETL PDD"
                ' SP and PD are inner-joined here, unlike in the scheme form. An IPSUROTHR row
                ' with no SUROPERATION row, or no vw_PRODESCRIPTION row for mh_code, is dropped
                ' rather than priced at 0.
                sSQL &= "  WHERE     SO.SR_CODE = SP.SR_CODE"
                sSQL &= "        AND SO.RC_CODE = SP.RC_CODE"
                sSQL &= "        AND SO.PD_CODE = PD.PD_CODE"
                sSQL &= "        AND SO.PD_CODE = PDD.PD_CODE(+)"
                sSQL &= "        AND SO.RC_CODE = PDD.RC_CODE(+)"
                sSQL &= "        AND PDD.PDC_MHCODE(+) = ?"
                ' mh_code is trimmed without a Nothing check. A Nothing value throws here, in
                ' either branch, and the method returns Nothing through the Catch.
                _cmd.Parameters.AddWithValue("?", mh_code.Trim)
                ' SP.RC_CODE equals SO.RC_CODE through the join above, so filtering on SP also
                ' restricts SO to the requested category.
                sSQL &= "        AND SP.RC_CODE =? "
                _cmd.Parameters.AddWithValue("?", If(sRoomCatCode, ""))
                sSQL &= "        AND SO.SR_CODE = ? "
                _cmd.Parameters.AddWithValue("?", If(sRoomSurCode, ""))
                sSQL &= "        AND PD.MH_CODE = ?"
                _cmd.Parameters.AddWithValue("?", mh_code.Trim)
                sSQL &= "        UNION ALL "
                ' Fourth base part: the same five fee rows as the scheme form, grouped without
                ' SC_CODE.
                sSQL &= "                   Select AMOUNT"
                sSQL &= "     FROM (  SELECT SUM (AMOUNT) AMOUNT,"
                sSQL &= "                    SR_CODE,"
                sSQL &= "                    RC_CODE,"
                sSQL &= "                    SRC_MHCODE"
                sSQL &= "               FROM (SELECT DECODE ("
                sSQL &= "                               NVL (SURGEONFEE.SRN_CHIEFPER, 0),"
                sSQL &= "                               0, SURGEONFEE.SRN_CHIEFAMOUNT,"
                ' Without a scheme table, the percentage always applies to the SUROPERATION
                ' amount. For example, SRN_GUESTPER 5 on 3000 gives 150, while a 0 percentage
                ' falls back to SRN_GUESTAMOUNT.
                sSQL &= "                                 SUROPERATION.SRN_AMOUNT"
                sSQL &= "                               * SURGEONFEE.SRN_CHIEFPER"
                sSQL &= "                               * 0.01)"
                sSQL &= "                               AMOUNT,"
                sSQL &= "                            SURGEONFEE.SR_CODE,"
                sSQL &= "                            SURGEONFEE.RC_CODE,"
                sSQL &= "                            SURGEONFEE.SRC_MHCODE"
                sSQL &= "                       FROM SURGEONFEE, SUROPERATION"
                sSQL &= "                      WHERE SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sSQL &= "                            AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sSQL &= "                     UNION ALL"
                sSQL &= "                     SELECT DECODE ("
                sSQL &= "                               NVL (SURGEONFEE.SRN_1STASSTPER, 0),"
                sSQL &= "                               0, SURGEONFEE.SRN_1STASSTAMOUNT,"
                sSQL &= "                                 SUROPERATION.SRN_AMOUNT"
                sSQL &= "                               * SURGEONFEE.SRN_1STASSTPER"
                sSQL &= "                               * 0.01)"
                sSQL &= "                               AMOUNT,"
                sSQL &= "                            SURGEONFEE.SR_CODE,"
                sSQL &= "                            SURGEONFEE.RC_CODE,"
                sSQL &= "                            SURGEONFEE.SRC_MHCODE"
                sSQL &= "                       FROM SURGEONFEE, SUROPERATION"
                sSQL &= "                      WHERE SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sSQL &= "                            AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sSQL &= "                     UNION ALL"
                sSQL &= "                     SELECT DECODE ("
                sSQL &= "                               NVL (SURGEONFEE.SRN_2NDASSTPER, 0),"
                sSQL &= "                               0, SURGEONFEE.SRN_2NDASSTAMOUNT,"
                sSQL &= "                                 SUROPERATION.SRN_AMOUNT"
                sSQL &= "                               * SURGEONFEE.SRN_2NDASSTPER"
                sSQL &= "                               * 0.01)"
                sSQL &= "                               AMOUNT,"
                sSQL &= "                            SURGEONFEE.SR_CODE,"
                sSQL &= "                            SURGEONFEE.RC_CODE,"
                sSQL &= "                            SURGEONFEE.SRC_MHCODE"
                sSQL &= "                       FROM SURGEONFEE, SUROPERATION"
                sSQL &= "                      WHERE SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sSQL &= "                            AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sSQL &= "                     UNION ALL"
                sSQL &= "                     SELECT DECODE ("
                sSQL &= "                               NVL (SURGEONFEE.SRN_3RDASSTPER, 0),"
                sSQL &= "                               0, SURGEONFEE.SRN_3RDASSTAMOUNT,"
                sSQL &= "                                 SUROPERATION.SRN_AMOUNT"
                sSQL &= "                               * SURGEONFEE.SRN_3RDASSTPER"
                sSQL &= "                               * 0.01)"
                sSQL &= "                               AMOUNT,"
                sSQL &= "                            SURGEONFEE.SR_CODE,"
                sSQL &= "                            SURGEONFEE.RC_CODE,"
                sSQL &= "                            SURGEONFEE.SRC_MHCODE"
                sSQL &= "                       FROM SURGEONFEE, SUROPERATION"
                sSQL &= "                      WHERE SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sSQL &= "                            AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sSQL &= "                     UNION ALL"
                sSQL &= "                     SELECT DECODE ("
                sSQL &= "                               NVL (SURGEONFEE.SRN_GUESTPER, 0),"
                sSQL &= "                               0, SURGEONFEE.SRN_GUESTAMOUNT,"
                sSQL &= "                                 SUROPERATION.SRN_AMOUNT"
                sSQL &= "                               * SURGEONFEE.SRN_GUESTPER"
                sSQL &= "                               * 0.01)"
                sSQL &= "                               AMOUNT,"
                sSQL &= "                            SURGEONFEE.SR_CODE,"
                sSQL &= "                            SURGEONFEE.RC_CODE,"
                sSQL &= "                            SURGEONFEE.SRC_MHCODE from SURGEONFEE, SUROPERATION"
                sSQL &= "                      WHERE SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sSQL &= "                            AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE) AMOUNTTAB"
                ' These three markers take their values in the order the AddWithValue calls
                ' follow: surgery code, category code, then mh_code.
                sSQL &= "              WHERE SR_CODE = ? AND RC_CODE =? AND SRC_MHCODE = ?"
                _cmd.Parameters.AddWithValue("?", If(sRoomSurCode, ""))
                _cmd.Parameters.AddWithValue("?", If(sRoomCatCode, ""))
                _cmd.Parameters.AddWithValue("?", mh_code.Trim)
                sSQL &= "           GROUP BY SR_CODE, RC_CODE, SRC_MHCODE) AMOUNTSUMTAB) "
            End If

            ' The text is assigned only after every marker has its value added, so the markers and
            ' the Parameters collection line up one to one in the order they were written.
            _cmd.CommandText = sSQL
            ' The Using block disposes the reader before the connection closes, which lets the
            ' connection close cleanly.
            Using dReader As OleDbDataReader = _cmd.ExecuteReader

                ' Load reads every row and builds the AMT column from the reader's schema. With
                ' the outer aggregate, that is one row.
                dt.Load(dReader)

            End Using

            ' The connection is closed on success before returning. The Finally block still
            ' disposes both objects afterwards.
            _cn.Close()

            ' The Finally block runs after this Return has captured dt, so the table is returned
            ' intact while the command and connection are disposed.
            Return dt

        Catch ex As Exception

            ' The log line includes the current request's RawUrl, so it expects to run within an
            ' HTTP request. Outside one, HttpContext.Current is Nothing and this line itself
            ' throws, although the Finally block still disposes the command and connection.
            aset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing rather than an empty table, so any failure, including a
            ' Nothing argument, shows up as a missing result.
            Return Nothing

        Finally
            ' The command and connection are disposed on both the success and the failure path,
            ' including after the connection was already closed on success.
            _cmd.Dispose()
            _cn.Dispose()
        End Try

    End Function

End Class
