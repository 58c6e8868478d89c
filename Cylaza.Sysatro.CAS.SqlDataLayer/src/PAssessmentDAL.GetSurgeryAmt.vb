' Looks up the total package amount of one surgery for a room category, optionally under a scheme
' and an mh_code, by building one parameterised SQL query and returning its result as a DataTable.
' The query adds four kinds of amount with UNION ALL: surgery detail lines, the operation amount,
' other surgical items, and surgeon and assistant fees, each preferring the scheme's own amount
' when that amount is non-zero. A non-blank scheme code selects the scheme query; otherwise a
' simpler query uses base amounts only. Placeholders are positional, so each AddWithValue call
' must stay in step with the ? it follows in the SQL text. On any exception the error is written
' to the log and Nothing is returned.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlDbType
Imports System.Reflection
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.VO
Imports Cylaza.Sysatro.CAS.Core.DAO
Imports Cylaza.Sysatro.CAS.Core.DTO

Partial Public Class PAssessmentDAL

#Region "Get Surgery Package amount"

    ''' <summary>
    ''' Get Surgery amount based on the package room surgery code , category and scheme code and mh_code
    ''' </summary>
    ''' <param name="sRoomSurCode">room surgeon code</param>
    ''' <param name="sRoomCatCode">room category code</param>
    ''' <param name="ScheCode">scheme code</param>
    ''' <param name="mh_code">mh code</param>
    ''' <returns>DataTable</returns>
    Public Overloads Function GetSurgeryAmt(Optional ByVal sRoomSurCode As String = "", Optional ByVal sRoomCatCode As String = "", Optional ByVal ScheCode As String = "", Optional ByVal mh_code As String = "") As DataTable
        ' Provides both the connection string used below and SaveTextToFile, which the Catch block
        ' uses to log failures.
        Dim objAppSetting As New AppSettings
        Dim oconn As New OleDbConnection
        Dim dr As OleDbDataReader
        Dim ocmd As New OleDbCommand
        ' Receives the query result. On success it holds a single row whose AMT column is the
        ' total, because the outermost SELECT is an aggregate with no GROUP BY.
        Dim ods As New DataTable
        ' The SQL is assembled by appending fragments, and each parameter is added right after the
        ' fragment holding its ?, which keeps the text and the parameter list in the same order.
        Dim sql As String = ""
        Try
            oconn.ConnectionString = objAppSetting.GetConnectionString
            oconn.Open()
            ' Each branch below only adds text and parameters to this one command; nothing is sent
            ' to the database until ExecuteReader runs after the If block.
            ocmd.Connection = oconn

            ' Only the scheme code decides the branch. A value made of spaces trims to length zero
            ' and takes the Else path, so the room, surgery and mh codes never change the shape of
            ' the query.
            If ScheCode.Trim.Length > 0 Then
                'package sur and operation amount and package operation fee, package assistant fee,
                'pkg prax rate excluding the operation fee, package operation fee excluding surgeon, 

                sql = " SELECT nvl(SUM (AMOUNT),0) AMT "
                ' For each surgery detail line, the scheme amount is used when it is non-zero,
                ' else the base SURDETL amount; NVL makes a missing scheme row count as zero.
                ' Example: base 2000 with scheme 1500 gives 1500; base 2000 with no scheme row
                ' gives 2000.
                sql = sql & "  FROM (SELECT NVL( SUM( NVL ( DECODE (NVL (SURDETLSCHEME.SRN_AMOUNT, 0), "
                sql = sql & "                     0, NVL (SURDETL.SRN_AMOUNT, 0), "
                sql = sql & "                     NVL (SURDETLSCHEME.SRN_AMOUNT, 0)),0)),0) "
                sql = sql & "          AMOUNT "
                sql = sql & "  FROM SURDETL, SURDETLSCHEME "
                ' A scheme row must match the detail line on surgery, room category and PC_CODE,
                ' as well as on the scheme code bound below, before its amount can replace the
                ' base one.
                sql = sql & " WHERE     SURDETL.SR_CODE = SURDETLSCHEME.SR_CODE(+) "
                sql = sql & "       AND SURDETL.RC_CODE = SURDETLSCHEME.RC_CODE(+) "
                sql = sql & "       AND SURDETL.PC_CODE=SURDETLSCHEME.PC_CODE(+) "
                sql = sql & "       AND SURDETL.SR_CODE = ? "
                ' OleDb binds ? placeholders by position, not by the name given here, so inserting
                ' or moving a ? without moving its AddWithValue call shifts every later value.
                ' This branch binds 22 values in total.
                ocmd.Parameters.AddWithValue("SR_CODE", sRoomSurCode.Trim)
                sql = sql & "       AND SURDETL.RC_CODE = ? "
                ocmd.Parameters.AddWithValue("RC_CODE", sRoomCatCode.Trim)
                ' The scheme filter carries the (+) marker, which makes it part of the outer join;
                ' as a plain WHERE condition it would drop every detail line that has no row for
                ' this scheme, instead of letting it fall back to its base amount.
                sql = sql & "       AND SURDETLSCHEME.SC_CODE (+)= ? "
                ocmd.Parameters.AddWithValue("SC_CODE", ScheCode.Trim)
                ' UNION ALL keeps parts that happen to produce the same amount. Plain UNION would
                ' merge them, so a detail total of 500 and an operation total of 500 would add up
                ' to 500 instead of 1000.
                sql = sql & "                  UNION ALL "
                sql = sql & "        SELECT NVL ( "
                sql = sql & "                  SUM ( "
                ' Same rule as the detail lines: the scheme operation amount wins when it is
                ' non-zero, otherwise the base SUROPERATION amount is used. Both branches are
                ' NVL-wrapped, so no row gives NULL here.
                sql = sql & "                     DECODE (NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0), "
                sql = sql & "                             0, NVL (SUROPERATION.SRN_AMOUNT, 0), "
                sql = sql & "                             NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0))), "
                sql = sql & "                  0) "
                sql = sql & "                  AMOUNT "
                sql = sql & "          FROM SUROPERATION, SUROPERATIONSCHEME "
                ' Operation scheme rows are joined on surgery and room category only, with no
                ' PC_CODE key, unlike SURDETLSCHEME above.
                sql = sql & "         WHERE     SUROPERATION.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+) "
                sql = sql & "               AND SUROPERATION.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+) "
                sql = sql & "               AND SUROPERATION.SR_CODE = ? "
                ocmd.Parameters.AddWithValue("SR_CODE", sRoomSurCode.Trim)
                sql = sql & "               AND SUROPERATION.RC_CODE = ? "
                ocmd.Parameters.AddWithValue("RC_CODE", sRoomCatCode.Trim)
                ' Again an outer-join filter, so an operation with no row for this scheme still
                ' counts at its base amount.
                sql = sql & "               AND SUROPERATIONSCHEME.SC_CODE(+) = ? "
                ocmd.Parameters.AddWithValue("SC_CODE", ScheCode.Trim)

                sql = sql & "        UNION ALL "
                'IP Surgical other amount
                sql = sql & "           SELECT SUM ("
                sql = sql & "                 NVL ("
                sql = sql & "                    DECODE ("
                sql = sql & "                       NVL (SO.SRN_OPERPER, 0),"
                sql = sql & "                       0, DECODE ("
                ' Example with no percentage: scheme IP rate 0, PRDESCDETL amount 0, product
                ' amount 150 and quantity 2 give 150 * 2 = 300. A scheme IP rate of 120 would give
                ' 240, whatever the product amounts are.
                sql = sql & "                             NVL (SIP.SCN_IPRATE, 0),"
                sql = sql & "                             0, DECODE ("
                sql = sql & "                                   NVL (PDD.PDN_AMOUNT, 0),"
                sql = sql & "                                   0, NVL ("
                sql = sql & "                                         (NVL (PD.PDN_AMOUNT, 0)"
                sql = sql & "                                          * NVL (SO.SRN_QTY, 0)),"
                sql = sql & "                                         0),"
                sql = sql & "                                   NVL ("
                sql = sql & "                                      (NVL (PDD.PDN_AMOUNT, 0) * NVL (SO.SRN_QTY, 0)),"
                sql = sql & "                                      0)),"
                sql = sql & "                             NVL ( (NVL (SIP.SCN_IPRATE, 0) * NVL (SO.SRN_QTY, 0)),"
                sql = sql & "                                  0)),"
                ' Example with a percentage: SRN_OPERPER 25, scheme operation amount 0, base
                ' operation amount 4000 and quantity 1 give 4000 * 25 * 0.01 * 1 = 1000. The 0.01
                ' turns the stored percentage into a fraction.
                sql = sql & "                       DECODE ("
                sql = sql & "                          NVL (SOS.SRN_AMOUNT, 0),"
                sql = sql & "                          0, NVL ("
                sql = sql & "                                ( (  NVL (SP.SRN_AMOUNT, 0)"
                sql = sql & "                                   * NVL (SO.SRN_OPERPER, 0)"
                sql = sql & "                                   * 0.01)"
                sql = sql & "                                 * NVL (SO.SRN_QTY, 0)),"
                sql = sql & "                                0),"
                sql = sql & "                          NVL ("
                sql = sql & "                             ( (  NVL (SOS.SRN_AMOUNT, 0)"
                sql = sql & "                                * NVL (SO.SRN_OPERPER, 0)"
                sql = sql & "                                * 0.01)"
                sql = sql & "                              * NVL (SO.SRN_QTY, 0)),"
                sql = sql & "                             0))),"
                sql = sql & "                    0))"
                sql = sql & "                 AMOUNT"
                ' IPSUROTHR is the driving table and every other table is joined to it with (+),
                ' so each of its rows for this surgery and room category is counted even when no
                ' rate or product row exists; missing values are read as 0.
                sql = sql & "         FROM IPSUROTHR SO,"
                sql = sql & "              SUROPERATIONSCHEME SOS,"
                sql = sql & "              SUROPERATION SP,"
                sql = sql & "              SCHEMEIP SIP,"
                sql = sql & "              vw_PRODESCRIPTION PD,"
                sql = sql & "              PRDESCDETL PDD"
                sql = sql & "        WHERE     SO.SR_CODE = SOS.SR_CODE(+)"
                sql = sql & "              AND SO.RC_CODE = SOS.RC_CODE(+)"
                sql = sql & "              AND SO.SR_CODE = SP.SR_CODE(+)"
                sql = sql & "              AND SO.RC_CODE = SP.RC_CODE(+)"
                ' The scheme IP rate is matched by room category and product code, then narrowed
                ' to this scheme and mh_code inside the outer join, so rates of other schemes
                ' never apply.
                sql = sql & "              AND SO.RC_CODE = SIP.RC_CODE(+)"
                sql = sql & "              AND SO.PD_CODE = SIP.PD_CODE(+)"
                sql = sql & "              AND SIP.SC_CODE(+) = ?"
                ocmd.Parameters.AddWithValue("SC_CODE", ScheCode.Trim)
                sql = sql & "              AND SIP.SCC_MHCODE(+) = ?"
                ocmd.Parameters.AddWithValue("SCC_MHCODE", mh_code.Trim)
                ' These two conditions are the only plain filters in this part and fix the room
                ' category and surgery; every condition on the other tables carries (+).
                sql = sql & "              AND SO.RC_CODE = ?"
                ocmd.Parameters.AddWithValue("RC_CODE", sRoomCatCode.Trim)
                sql = sql & "              AND SO.SR_CODE = ?"
                ocmd.Parameters.AddWithValue("SR_CODE", sRoomSurCode.Trim)
                sql = sql & "              AND SOS.SC_CODE(+) = ?"
                ocmd.Parameters.AddWithValue("SC_CODE", ScheCode.Trim)
                sql = sql & "              AND SO.RC_CODE = PDD.RC_CODE(+)"
                sql = sql & "              AND SO.PD_CODE = PDD.PD_CODE(+)"
                ' Product detail and product rows are both limited to this mh_code inside the
                ' join, so an item whose product has no row for this mh_code counts as zero unless
                ' a scheme IP rate or a percentage supplies the amount.
                sql = sql & "              AND PDD.PDC_MHCODE(+) = ?"
                ocmd.Parameters.AddWithValue("PDC_MHCODE", mh_code.Trim)
                sql = sql & "              AND SO.PD_CODE = PD.PD_CODE(+)"
                sql = sql & "              AND PD.MH_CODE(+) = ?"
                ocmd.Parameters.AddWithValue("MH_CODE", mh_code.Trim)
                ' Surgeon and assistant fees are built per role, then summed per surgery, room
                ' category, mh_code and scheme key. The keys are bound below, so this part gives
                ' at most a row for the scheme and one for fees without a scheme row.
                sql = sql & "        UNION ALL "
                ' The outer SELECT keeps only the grouped AMOUNT column, so this part lines up
                ' with the single AMOUNT column of the other UNION ALL parts.
                sql = sql & "                  Select AMOUNT"
                sql = sql & "    FROM (  SELECT SUM (AMOUNT) AMOUNT,"
                sql = sql & "                   SR_CODE,"
                sql = sql & "                   RC_CODE,"
                sql = sql & "                   SRC_MHCODE,"
                sql = sql & "                   SC_CODE"
                ' Chief surgeon fee per fee row: a zero or missing SRN_CHIEFPER means the fixed
                ' SRN_CHIEFAMOUNT is used; otherwise the percentage applies to the scheme
                ' operation amount, or to the base one when the scheme's is zero. Example:
                ' percentage 60 with scheme amount 8000 gives 4800; with no scheme row and base
                ' 10000 it gives 6000.
                sql = sql & "              FROM (SELECT DECODE ("
                sql = sql & "                              NVL (SURGEONFEE.SRN_CHIEFPER, 0),"
                ' The fixed amount and the operation amounts are not NVL-wrapped here, so a NULL
                ' one makes this role's row NULL, and SUM then leaves it out of the total.
                sql = sql & "                              0, SURGEONFEE.SRN_CHIEFAMOUNT,"
                sql = sql & "                              DECODE ("
                sql = sql & "                                 NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0),"
                sql = sql & "                                 0,   SUROPERATION.SRN_AMOUNT"
                sql = sql & "                                    * SURGEONFEE.SRN_CHIEFPER"
                sql = sql & "                                    * 0.01,"
                sql = sql & "                                   SUROPERATIONSCHEME.SRN_AMOUNT"
                sql = sql & "                                 * SURGEONFEE.SRN_CHIEFPER"
                sql = sql & "                                 * 0.01))"
                sql = sql & "                              AMOUNT,"
                sql = sql & "                           SURGEONFEE.SR_CODE,"
                sql = sql & "                           SURGEONFEE.RC_CODE,"
                sql = sql & "                           SURGEONFEE.SRC_MHCODE,"
                sql = sql & "                           SUROPERATIONSCHEME.SC_CODE"
                ' Every role part outer-joins this scheme's SUROPERATIONSCHEME row, so a fee with no
                ' scheme row is still counted, on the base operation amount.
                sql = sql & "                      FROM SURGEONFEE, SUROPERATION, SUROPERATIONSCHEME"
                ' SUROPERATION is inner-joined, so fee rows for a surgery and room category with
                ' no operation row contribute nothing, not even their fixed amounts.
                sql = sql & "                     WHERE     SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sql = sql & "                           AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sql = sql & "                           AND SURGEONFEE.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+)"
                sql = sql & "                           AND SURGEONFEE.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+)"
                sql = sql & "                           AND SUROPERATIONSCHEME.SC_CODE(+) = ?"
                ocmd.Parameters.AddWithValue("SC_CODE", ScheCode.Trim)
                sql = sql & "                    UNION ALL"
                ' First assistant, using the same DECODE shape as the chief row with the
                ' SRN_1STASST columns. Each role is a separate SELECT, so every fee row yields one
                ' amount per role, five in all.
                sql = sql & "                    SELECT DECODE ("
                sql = sql & "                              NVL (SURGEONFEE.SRN_1STASSTPER, 0),"
                sql = sql & "                              0, SURGEONFEE.SRN_1STASSTAMOUNT,"
                sql = sql & "                              DECODE ("
                sql = sql & "                                 NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0),"
                sql = sql & "                                 0,   SUROPERATION.SRN_AMOUNT"
                sql = sql & "                                    * SURGEONFEE.SRN_1STASSTPER"
                sql = sql & "                                    * 0.01,"
                sql = sql & "                                   SUROPERATIONSCHEME.SRN_AMOUNT"
                sql = sql & "                                 * SURGEONFEE.SRN_1STASSTPER"
                sql = sql & "                                 * 0.01))"
                sql = sql & "                              AMOUNT,"
                sql = sql & "                           SURGEONFEE.SR_CODE,"
                sql = sql & "                           SURGEONFEE.RC_CODE,"
                sql = sql & "                           SURGEONFEE.SRC_MHCODE,"
                sql = sql & "                           SUROPERATIONSCHEME.SC_CODE"
                sql = sql & "                      FROM SURGEONFEE, SUROPERATION, SUROPERATIONSCHEME"
                sql = sql & "                     WHERE     SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sql = sql & "                           AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sql = sql & "                           AND SURGEONFEE.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+)"
                sql = sql & "                           AND SURGEONFEE.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+)"
                sql = sql & "                           AND SUROPERATIONSCHEME.SC_CODE(+) = ?"
                ocmd.Parameters.AddWithValue("SC_CODE", ScheCode.Trim)
                sql = sql & "                    UNION ALL"
                ' Second assistant, same rule with the SRN_2NDASST columns and its own bound
                ' scheme code.
                sql = sql & "                    SELECT DECODE ("
                sql = sql & "                              NVL (SURGEONFEE.SRN_2NDASSTPER, 0),"
                sql = sql & "                              0, SURGEONFEE.SRN_2NDASSTAMOUNT,"
                sql = sql & "                              DECODE ("
                sql = sql & "                                 NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0),"
                sql = sql & "                                 0,   SUROPERATION.SRN_AMOUNT"
                sql = sql & "                                    * SURGEONFEE.SRN_2NDASSTPER"
                sql = sql & "                                    * 0.01,"
                sql = sql & "                                   SUROPERATIONSCHEME.SRN_AMOUNT"
                sql = sql & "                                 * SURGEONFEE.SRN_2NDASSTPER"
                sql = sql & "                                 * 0.01))"
                sql = sql & "                              AMOUNT,"
                sql = sql & "                           SURGEONFEE.SR_CODE,"
                sql = sql & "                           SURGEONFEE.RC_CODE,"
                sql = sql & "                           SURGEONFEE.SRC_MHCODE,"
                sql = sql & "                           SUROPERATIONSCHEME.SC_CODE"
                sql = sql & "                      FROM SURGEONFEE, SUROPERATION, SUROPERATIONSCHEME"
                sql = sql & "                     WHERE     SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sql = sql & "                           AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sql = sql & "                           AND SURGEONFEE.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+)"
                sql = sql & "                           AND SURGEONFEE.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+)"
                sql = sql & "                           AND SUROPERATIONSCHEME.SC_CODE(+) = ?"
                ocmd.Parameters.AddWithValue("SC_CODE", ScheCode.Trim)
                sql = sql & "                    UNION ALL"
                ' Third assistant, same rule with the SRN_3RDASST columns.
                sql = sql & "                    SELECT DECODE ("
                sql = sql & "                              NVL (SURGEONFEE.SRN_3RDASSTPER, 0),"
                sql = sql & "                              0, SURGEONFEE.SRN_3RDASSTAMOUNT,"
                sql = sql & "                              DECODE ("
                sql = sql & "                                 NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0),"
                sql = sql & "                                 0,   SUROPERATION.SRN_AMOUNT"
                sql = sql & "                                    * SURGEONFEE.SRN_3RDASSTPER"
                sql = sql & "                                    * 0.01,"
                sql = sql & "                                   SUROPERATIONSCHEME.SRN_AMOUNT"
                sql = sql & "                                 * SURGEONFEE.SRN_3RDASSTPER"
                sql = sql & "                                 * 0.01))"
                sql = sql & "                              AMOUNT,"
                sql = sql & "                           SURGEONFEE.SR_CODE,"
                sql = sql & "                           SURGEONFEE.RC_CODE,"
                sql = sql & "                           SURGEONFEE.SRC_MHCODE,"
                sql = sql & "                           SUROPERATIONSCHEME.SC_CODE"
                sql = sql & "                      FROM SURGEONFEE, SUROPERATION, SUROPERATIONSCHEME"
                sql = sql & "                     WHERE     SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sql = sql & "                           AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sql = sql & "                           AND SURGEONFEE.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+)"
                sql = sql & "                           AND SURGEONFEE.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+)"
                sql = sql & "                           AND SUROPERATIONSCHEME.SC_CODE(+) = ?"
                ocmd.Parameters.AddWithValue("SC_CODE", ScheCode.Trim)
                sql = sql & "                    UNION ALL"
                ' Guest surgeon, same rule with the SRN_GUEST columns; this is the last role part
                ' before the shared filters.
                sql = sql & "                    SELECT DECODE ("
                sql = sql & "                              NVL (SURGEONFEE.SRN_GUESTPER, 0),"
                sql = sql & "                              0, SURGEONFEE.SRN_GUESTAMOUNT,"
                sql = sql & "                              DECODE ("
                sql = sql & "                                 NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0),"
                sql = sql & "                                 0,   SUROPERATION.SRN_AMOUNT"
                sql = sql & "                                    * SURGEONFEE.SRN_GUESTPER"
                sql = sql & "                                    * 0.01,"
                sql = sql & "                                   SUROPERATIONSCHEME.SRN_AMOUNT"
                sql = sql & "                                 * SURGEONFEE.SRN_GUESTPER"
                sql = sql & "                                 * 0.01))"
                sql = sql & "                              AMOUNT,"
                sql = sql & "                           SURGEONFEE.SR_CODE,"
                sql = sql & "                           SURGEONFEE.RC_CODE,"
                sql = sql & "                           SURGEONFEE.SRC_MHCODE,"
                sql = sql & "                           SUROPERATIONSCHEME.SC_CODE"
                sql = sql & "                      FROM SURGEONFEE, SUROPERATION, SUROPERATIONSCHEME"
                sql = sql & "                     WHERE     SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sql = sql & "                           AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sql = sql & "                           AND SURGEONFEE.RC_CODE = SUROPERATIONSCHEME.RC_CODE(+)"
                sql = sql & "                           AND SURGEONFEE.SR_CODE = SUROPERATIONSCHEME.SR_CODE(+)"
                sql = sql & "                           AND SUROPERATIONSCHEME.SC_CODE(+) = ?"
                ocmd.Parameters.AddWithValue("SC_CODE", ScheCode.Trim)
                ' Surgery, room category and mh_code filters are applied once here to the combined
                ' role rows rather than inside each role SELECT, so every role is filtered the
                ' same way.
                sql = sql & "                           ) AMOUNTTAB"
                sql = sql & "             WHERE     SR_CODE = ?"
                ' These four values fill the placeholders of the outer filter, after the five
                ' scheme codes bound inside the role parts; their order must match the SQL text.
                ocmd.Parameters.AddWithValue("SR_CODE", sRoomSurCode.Trim)
                sql = sql & "                   AND RC_CODE = ?"
                ocmd.Parameters.AddWithValue("RC_CODE", sRoomCatCode.Trim)
                sql = sql & "                   AND SRC_MHCODE = ?"
                ocmd.Parameters.AddWithValue("SRC_MHCODE", mh_code.Trim)
                ' This filter sits outside the joins, so fee rows whose SC_CODE is null,
                ' meaning no scheme row was found, are kept at their base amount.
                sql = sql & "                   AND (SC_CODE = ? OR SC_CODE IS NULL)"
                ocmd.Parameters.AddWithValue("SC_CODE", ScheCode.Trim)
                ' Grouping adds up the five role amounts per key. Example: chief 4800, first
                ' assistant 1200 and three NULL roles give a group AMOUNT of 6000.
                sql = sql & "          GROUP BY SR_CODE,"
                sql = sql & "                   RC_CODE,"
                sql = sql & "                   SRC_MHCODE,"
                ' Closes the grouped subquery and the FROM of the outermost total, ending the
                ' scheme query.
                sql = sql & "                   SC_CODE) AMOUNTSUMTAB) "
            Else
                'only getting the package surgeon and operation amount and package assist and foc fee
                sql = " SELECT nvl(SUM (AMOUNT),0) AMT "
                ' Detail lines are simply summed; with no matching rows this part yields NULL,
                ' which the outer SUM ignores.
                sql = sql & "  FROM (SELECT SUM (NVL (SRN_AMOUNT, 0)) AMOUNT "
                sql = sql & "          FROM SURDETL "
                ' This branch binds 11 values in total, again strictly by position.
                sql = sql & "         WHERE SR_CODE = ? AND RC_CODE = ? "
                ' This branch trims the codes, as the scheme branch does, so surrounding
                ' spaces do not reach the comparison.
                ocmd.Parameters.AddWithValue("SR_CODE", If(sRoomSurCode, "").Trim)
                ocmd.Parameters.AddWithValue("RC_CODE", If(sRoomCatCode, "").Trim)
                sql = sql & "        UNION ALL "
                ' Operation amount, summed the same way from SUROPERATION alone.
                sql = sql & "        SELECT SUM (NVL (SRN_AMOUNT, 0)) AMOUNT "
                sql = sql & "          FROM SUROPERATION "
                sql = sql & "         WHERE SR_CODE = ? AND RC_CODE = ? "
                ocmd.Parameters.AddWithValue("SR_CODE", If(sRoomSurCode, "").Trim)
                ocmd.Parameters.AddWithValue("RC_CODE", If(sRoomCatCode, "").Trim)
                sql = sql & "        UNION ALL "

                'package surgical other amount
                sql = sql & "                 SELECT "
                ' Per item: with no SRN_OPERPER, quantity times the PRDESCDETL amount, or the
                ' product amount when that is zero; with a percentage, that share of the base
                ' operation amount times quantity. Example: percentage 10, operation amount 5000
                ' and quantity 2 give 5000 * 10 * 0.01 * 2 = 1000.
                sql = sql & "       sum(nvl(DECODE ("
                sql = sql & "           NVL (SO.SRN_OPERPER, 0),"
                sql = sql & "           0, DECODE ("
                sql = sql & "                 NVL (PDD.PDN_AMOUNT, 0),"
                sql = sql & "                 0, NVL ( (NVL (PD.PDN_AMOUNT, 0) * NVL (SO.SRN_QTY, 0)), 0),"
                sql = sql & "                 NVL ( (NVL (PDD.PDN_AMOUNT, 0) * NVL (SO.SRN_QTY, 0)), 0)),"
                sql = sql & "           NVL ("
                sql = sql & "              ( (NVL (SP.SRN_AMOUNT, 0) * NVL (SO.SRN_OPERPER, 0) * 0.01)"
                sql = sql & "               * NVL (SO.SRN_QTY, 0)),"
                sql = sql & "              0)),0))"
                sql = sql & "           AMOUNT"
                sql = sql & "   FROM ipSUROTHR SO,"
                sql = sql & "        SUROPERATION SP,"
                sql = sql & "        vw_PRODESCRIPTION PD,"
                sql = sql & "        PRDESCDETL PDD"
                ' An item counts only if it has an operation row and a product row; a missing
                ' PRDESCDETL row for the room category and mh_code falls back to the product amount.
                sql = sql & "  WHERE     SO.SR_CODE = SP.SR_CODE"
                sql = sql & "        AND SO.RC_CODE = SP.RC_CODE"
                sql = sql & "        AND SO.PD_CODE = PD.PD_CODE"
                sql = sql & "        AND SO.PD_CODE = PDD.PD_CODE(+)"
                sql = sql & "        AND SO.RC_CODE = PDD.RC_CODE(+)"
                sql = sql & "        AND PDD.PDC_MHCODE(+) = ?"
                ocmd.Parameters.AddWithValue("PDC_MHCODE", mh_code.Trim)
                ' SP is inner-joined to the item on room category, so this filter also limits the
                ' IPSUROTHR rows to that category.
                sql = sql & "        AND SP.RC_CODE =? "
                ocmd.Parameters.AddWithValue("RC_CODE", If(sRoomCatCode, "").Trim)
                sql = sql & "        AND SO.SR_CODE = ? "
                ocmd.Parameters.AddWithValue("SR_CODE", If(sRoomSurCode, "").Trim)
                ' A plain filter on the product view, so an item whose product has no row for this
                ' mh_code is dropped rather than counted at zero.
                sql = sql & "        AND PD.MH_CODE = ?"
                ocmd.Parameters.AddWithValue("MH_CODE", mh_code.Trim)

                sql = sql & "        UNION ALL "
                ' Surgeon and assistant fees without scheme amounts: each of the five role SELECTs
                ' takes the fixed role amount when its percentage is zero or missing, otherwise
                ' that percentage of the base operation amount.
                sql = sql & "                   Select AMOUNT"
                sql = sql & "     FROM (  SELECT SUM (AMOUNT) AMOUNT,"
                sql = sql & "                    SR_CODE,"
                sql = sql & "                    RC_CODE,"
                sql = sql & "                    SRC_MHCODE"
                ' Example: SRN_CHIEFPER 0 with SRN_CHIEFAMOUNT 700 gives 700; SRN_CHIEFPER 50 with
                ' an operation amount of 9000 gives 9000 * 50 * 0.01 = 4500.
                sql = sql & "               FROM (SELECT DECODE ("
                sql = sql & "                               NVL (SURGEONFEE.SRN_CHIEFPER, 0),"
                sql = sql & "                               0, SURGEONFEE.SRN_CHIEFAMOUNT,"
                sql = sql & "                                 SUROPERATION.SRN_AMOUNT"
                sql = sql & "                               * SURGEONFEE.SRN_CHIEFPER"
                sql = sql & "                               * 0.01)"
                sql = sql & "                               AMOUNT,"
                sql = sql & "                            SURGEONFEE.SR_CODE,"
                sql = sql & "                            SURGEONFEE.RC_CODE,"
                sql = sql & "                            SURGEONFEE.SRC_MHCODE"
                ' As in the scheme query, a fee row needs a matching SUROPERATION row by surgery
                ' and room category to count at all.
                sql = sql & "                       FROM SURGEONFEE, SUROPERATION"
                sql = sql & "                      WHERE SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sql = sql & "                            AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sql = sql & "                     UNION ALL"
                ' The first, second and third assistants and the guest follow the chief's rule,
                ' each with its own amount and percentage columns.
                sql = sql & "                     SELECT DECODE ("
                sql = sql & "                               NVL (SURGEONFEE.SRN_1STASSTPER, 0),"
                sql = sql & "                               0, SURGEONFEE.SRN_1STASSTAMOUNT,"
                sql = sql & "                                 SUROPERATION.SRN_AMOUNT"
                sql = sql & "                               * SURGEONFEE.SRN_1STASSTPER"
                sql = sql & "                               * 0.01)"
                sql = sql & "                               AMOUNT,"
                sql = sql & "                            SURGEONFEE.SR_CODE,"
                sql = sql & "                            SURGEONFEE.RC_CODE,"
                sql = sql & "                            SURGEONFEE.SRC_MHCODE"
                sql = sql & "                       FROM SURGEONFEE, SUROPERATION"
                sql = sql & "                      WHERE SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sql = sql & "                            AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sql = sql & "                     UNION ALL"
                sql = sql & "                     SELECT DECODE ("
                sql = sql & "                               NVL (SURGEONFEE.SRN_2NDASSTPER, 0),"
                sql = sql & "                               0, SURGEONFEE.SRN_2NDASSTAMOUNT,"
                sql = sql & "                                 SUROPERATION.SRN_AMOUNT"
                sql = sql & "                               * SURGEONFEE.SRN_2NDASSTPER"
                sql = sql & "                               * 0.01)"
                sql = sql & "                               AMOUNT,"
                sql = sql & "                            SURGEONFEE.SR_CODE,"
                sql = sql & "                            SURGEONFEE.RC_CODE,"
                sql = sql & "                            SURGEONFEE.SRC_MHCODE"
                sql = sql & "                       FROM SURGEONFEE, SUROPERATION"
                sql = sql & "                      WHERE SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sql = sql & "                            AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sql = sql & "                     UNION ALL"
                sql = sql & "                     SELECT DECODE ("
                sql = sql & "                               NVL (SURGEONFEE.SRN_3RDASSTPER, 0),"
                sql = sql & "                               0, SURGEONFEE.SRN_3RDASSTAMOUNT,"
                sql = sql & "                                 SUROPERATION.SRN_AMOUNT"
                sql = sql & "                               * SURGEONFEE.SRN_3RDASSTPER"
                sql = sql & "                               * 0.01)"
                sql = sql & "                               AMOUNT,"
                sql = sql & "                            SURGEONFEE.SR_CODE,"
                sql = sql & "                            SURGEONFEE.RC_CODE,"
                sql = sql & "                            SURGEONFEE.SRC_MHCODE"
                sql = sql & "                       FROM SURGEONFEE, SUROPERATION"
                sql = sql & "                      WHERE SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sql = sql & "                            AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE"
                sql = sql & "                     UNION ALL"
                sql = sql & "                     SELECT DECODE ("
                sql = sql & "                               NVL (SURGEONFEE.SRN_GUESTPER, 0),"
                sql = sql & "                               0, SURGEONFEE.SRN_GUESTAMOUNT,"
                sql = sql & "                                 SUROPERATION.SRN_AMOUNT"
                sql = sql & "                               * SURGEONFEE.SRN_GUESTPER"
                sql = sql & "                               * 0.01)"
                sql = sql & "                               AMOUNT,"
                sql = sql & "                            SURGEONFEE.SR_CODE,"
                sql = sql & "                            SURGEONFEE.RC_CODE,"
                sql = sql & "                            SURGEONFEE.SRC_MHCODE from SURGEONFEE, SUROPERATION"
                sql = sql & "                      WHERE SURGEONFEE.SR_CODE = SUROPERATION.SR_CODE"
                sql = sql & "                            AND SURGEONFEE.RC_CODE = SUROPERATION.RC_CODE) AMOUNTTAB"
                ' Filters the combined role rows once; the three values bound below follow the SQL
                ' order of surgery, room category and mh_code.
                sql = sql & "              WHERE SR_CODE = ? AND RC_CODE =? AND SRC_MHCODE = ?"
                ocmd.Parameters.AddWithValue("SR_CODE", If(sRoomSurCode, "").Trim)
                ocmd.Parameters.AddWithValue("RC_CODE", If(sRoomCatCode, "").Trim)
                ocmd.Parameters.AddWithValue("SRC_MHCODE", mh_code.Trim)
                ' All three grouping keys are fixed by the filter above, so this part gives at
                ' most one row, the sum of the five roles.
                sql = sql & "           GROUP BY SR_CODE, RC_CODE, SRC_MHCODE) AMOUNTSUMTAB) "
            End If
            ' The text is assigned only after both branches finish, so the SQL and the parameter
            ' list are complete when the command runs.
            ocmd.CommandText = sql
            dr = ocmd.ExecuteReader
            ' Load reads every row into the DataTable, and the Using block then disposes the
            ' reader before the connection is closed below.
            Using dr
                ods.Load(dr)
            End Using
            ' Closing here releases the connection before returning; the Finally block still
            ' disposes it on both the success and the failure paths.
            oconn.Close()
            Return ods
        Catch ex As Exception

            ' Any failure, including a database or SQL error, is logged with the class and method
            ' names and the current request URL, then Nothing is returned, so callers must check
            ' for Nothing before reading AMT.
            objAppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs after either Return, disposing the command and the connection whether the query
            ' succeeded or not.
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function


#End Region

End Class
