' Builds one of three Oracle-style SELECT statements, runs it over an OLE DB connection and
' returns the procedure rows as a DataTable, each with quantity, hourly and normal rates, amount,
' co-pay, discount and flag columns. The parameters pick the statement: a non-empty PkCode wins,
' then a non-empty ScCode, and otherwise a plain rate lookup runs. In the ScCode path, InsSlno
' also decides where the co-pay comes from and how the hourly rate falls back, and operationfees
' can replace a looked-up base amount. Caller values are trimmed, have single quotes doubled and
' are written straight into the SQL text. Any failure inside the Try is logged and the method
' returns Nothing.
Imports System.Data.SqlClient
Imports System.IO


Partial Public Class TheaterDAL


    ''' <summary>
    ''' Returns the filled table on success and Nothing on any exception, so callers must tell a
    ''' failed call (Nothing) from one that matched no rows (an empty table). SrCode and HoCode are
    ''' used by all three queries. PtNo and Visitkey only matter when PkCode is non-empty, and
    ''' InsSlno and operationfees only when the ScCode branch runs.
    ''' </summary>
    Public Function GetOtherProceduresDetailsOP(ByVal SrCode As String, ByVal HoCode As String, ByVal ScCode As String, ByVal InsSlno As String, ByVal operationfees As String, Optional ByVal PkCode As String = "", Optional ByVal Visitkey As String = "", Optional ByVal PtNo As String = "") As DataTable
        ' Filled only once the chosen query has run; this same instance is what the method
        ' returns.
        Dim m_objOLDT As New DataTable
        Dim m_clsAppSettings As New AppSettings

        ' Connection and command are created before the Try so the Finally block can dispose both
        ' whether or not Open or the query succeeds.
        Dim m_sqlOLCon As New OleDb.OleDbConnection
        Dim m_sqlOLCmd As New OleDb.OleDbCommand
        Dim mstrQuery As String = ""
        ' Co-pay figure written as a literal into the ScCode query when InsSlno is given. It stays
        ' zero unless the first row from GetInsuranceDetails has a non-null COPAYMENTPER.
        Dim InsMin As Integer

        Try
            ' If the settings lookup or Open fails, control goes straight to the Catch and the
            ' method returns Nothing.
            m_sqlOLCon.ConnectionString = m_clsAppSettings.GetConnectionString()
            m_sqlOLCon.Open()

            m_sqlOLCmd.Connection = m_sqlOLCon
            ' Branch order matters: a non-empty PkCode wins even when ScCode is also set, so the
            ' ScCode pricing never runs for such calls. Passing Nothing for PkCode instead of
            ' relying on the default makes Trim throw, and the Catch turns that into a Nothing
            ' result.
            If PkCode.Trim.Length > 0 Then
                mstrQuery = " SELECT PD_CODE, "
                mstrQuery = mstrQuery & "       PROCEDURENAME, "
                mstrQuery = mstrQuery & "       SR_CODE, "
                mstrQuery = mstrQuery & "       QTY, "
                mstrQuery = mstrQuery & "       OPERATIONPER, "
                ' These fixed columns keep the result shaped like the other two branches so
                ' callers can read the same column names. EQUIPMENT and PDC_HOUR are forced to
                ' 'N', and the hourly rate, co-pay, discount and INSURED are set to zero.
                mstrQuery = mstrQuery & "     'N' EQUIPMENT, "
                mstrQuery = mstrQuery & "               'N' PDC_HOUR, "
                mstrQuery = mstrQuery & "       0 HRRATE, "
                mstrQuery = mstrQuery & "       NORMRATE, "
                ' Amount here is plain QTY times NORMRATE, with no discount or hourly path. For
                ' example, QTY 2 and NORMRATE 1000 give 2000.
                mstrQuery = mstrQuery & "       (QTY * NORMRATE) Amount, "
                mstrQuery = mstrQuery & "       0 COPAYPER, "
                mstrQuery = mstrQuery & "       0 Saved, "
                mstrQuery = mstrQuery & "       0 Removed, "
                mstrQuery = mstrQuery & "       0 MinHr, "
                mstrQuery = mstrQuery & "       0 DISCOUNT, "
                ' pk is 1 only in this branch and 0 in the other two, so a row's pk value shows
                ' which query produced it.
                mstrQuery = mstrQuery & "       1 pk, "
                mstrQuery = mstrQuery & "       0 INSURED, "
                mstrQuery = mstrQuery & "       '' ""FROM"", "
                mstrQuery = mstrQuery & "       '' ""TO"", "
                mstrQuery = mstrQuery & "       '' HOURS,RATEEDIT "
                mstrQuery = mstrQuery & "  FROM (SELECT TRNS_PKSUROTHR.PD_CODE, "
                mstrQuery = mstrQuery & "               TRNS_PKSUROTHR.SR_CODE, "
                mstrQuery = mstrQuery & "               TRNS_PKSUROTHR.SRN_AMOUNT, "
                ' The operation percentage is null-coalesced to 0, and that 0 is the value the
                ' NORMRATE decode below tests.
                mstrQuery = mstrQuery & "             NVL(TRNS_PKSUROTHR.SRN_OPERPER,0) OPERATIONPER, "
                mstrQuery = mstrQuery & "               TRNS_PKSUROTHR.SRN_QTY QTY, "
                mstrQuery = mstrQuery & "               PRODESCRIPTION.PDC_DESC PROCEDURENAME, "
                ' NORMRATE is the stored SRN_AMOUNT when the operation percentage is 0. Otherwise
                ' it is that percentage of PK_OPERATIONAMT for the same visit key, PkCode and
                ' SrCode. For example, PK_OPERATIONAMT 5000 and SRN_OPERPER 20 give 5000 * 20 /
                ' 100 = 1000.
                mstrQuery = mstrQuery & "                             DECODE ( "
                mstrQuery = mstrQuery & "                  NVL (TRNS_PKSUROTHR.SRN_OPERPER, 0), "
                mstrQuery = mstrQuery & "                  0, TRNS_PKSUROTHR.SRN_AMOUNT, "
                ' This is a scalar subquery. With a non-zero percentage and no matching
                ' TRNS_PKSURCHARGE row it yields null, so NORMRATE and Amount come back null
                ' rather than 0. If more than one row matches, the database raises an error and
                ' the method returns Nothing.
                mstrQuery = mstrQuery & "                  ( ( (SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                mstrQuery = mstrQuery & "                         FROM TRNS_PKSURCHARGE "
                mstrQuery = mstrQuery & "                        WHERE     PKC_IPOP = 'O' "
                mstrQuery = mstrQuery & "                              AND PK_OPUKSLNOORIPNO = '" & Visitkey.Trim.Replace("'", "''") & "' "
                mstrQuery = mstrQuery & "                              AND PK_CODE = '" & PkCode.Trim.Replace("'", "''") & "' "
                mstrQuery = mstrQuery & "                              AND SR_CODE = '" & SrCode.Trim.Replace("'", "''") & "') "
                mstrQuery = mstrQuery & "                     * NVL (TRNS_PKSUROTHR.SRN_OPERPER, 0)) "
                mstrQuery = mstrQuery & "                   / 100)) "
                mstrQuery = mstrQuery & "                  NORMRATE, "
                ' RATEEDIT falls back to 'N' in two cases: when PRODESCRIPTION_MULTI has no row
                ' for this PD_CODE and HoCode, and when its PDC_RATEDIT is null.
                mstrQuery = mstrQuery & "           NVL( "
                mstrQuery = mstrQuery & "           (SELECT NVL(PDC_RATEDIT,'N') "
                mstrQuery = mstrQuery & "           FROM PRODESCRIPTION_MULTI "
                mstrQuery = mstrQuery & "           WHERE PRODESCRIPTION_MULTI.PD_CODE=PRODESCRIPTION.PD_CODE "
                mstrQuery = mstrQuery & "           AND PRODESCRIPTION_MULTI.MH_CODE  ='" & HoCode.Trim.Replace("'", "''") & "'  "
                mstrQuery = mstrQuery & "           ),'N') RATEEDIT "
                ' PRODESCRIPTION is inner-joined, so a TRNS_PKSUROTHR row whose PD_CODE has no
                ' PRODESCRIPTION row is left out. Rows are limited to PkCode, PtNo, SrCode and
                ' Visitkey with PKC_IPOP 'O'.
                mstrQuery = mstrQuery & "          FROM TRNS_PKSUROTHR, PRODESCRIPTION "
                mstrQuery = mstrQuery & "         WHERE     TRNS_PKSUROTHR.PD_CODE = PRODESCRIPTION.PD_CODE "
                mstrQuery = mstrQuery & "               AND TRNS_PKSUROTHR.PK_CODE = '" & PkCode.Trim.Replace("'", "''") & "' "
                mstrQuery = mstrQuery & "               AND TRNS_PKSUROTHR.PKC_IPOP = 'O' "
                mstrQuery = mstrQuery & "               AND TRNS_PKSUROTHR.PT_NO = '" & PtNo.Trim.Replace("'", "''") & "' "
                mstrQuery = mstrQuery & "               AND TRNS_PKSUROTHR.SR_CODE = '" & SrCode.Trim.Replace("'", "''") & "' "
                mstrQuery = mstrQuery & "               AND TRNS_PKSUROTHR.PK_OPUKSLNOORIPNO = '" & Visitkey.Trim.Replace("'", "''") & "') "


            ElseIf ScCode.Trim.Length > 0 Then

                ' In the ScCode branch, the inner query works out per-row rates and SCHEMEOP
                ' lookups. This outer SELECT then derives the gross amount, the discount and the
                ' net amount from them.
                mstrQuery = " SELECT PD_CODE, "
                mstrQuery = mstrQuery & "       PROCEDURENAME, "
                mstrQuery = mstrQuery & "       SR_CODE, "
                mstrQuery = mstrQuery & "       QTY, "
                ' When SCHEMEOP supplies a non-zero SCN_OPRATE (SchemeRate), OPERATIONPER is
                ' reported as 0. This matches the inner NORMRATE, which then uses that rate
                ' instead of the percentage.
                mstrQuery = mstrQuery & "       decode(nvl(SchemeRate,0),0,OPERATIONPER,0) OPERATIONPER , "
                mstrQuery = mstrQuery & "       PDC_HOUR, "
                mstrQuery = mstrQuery & "       EQUIPMENT, "
                mstrQuery = mstrQuery & "       NVL (HRRATE, 0) HRRATE, "
                mstrQuery = mstrQuery & "       NVL (NORMRATE, 0) NORMRATE, "
                ' With InsSlno given, the co-pay is one number taken from GetInsuranceDetails and
                ' written into the SQL as a literal, so every row gets the same COPAYPER. Without
                ' InsSlno, each row keeps its own SCHEMEOP.SCN_COPAYPER.
                If InsSlno.Trim.Length > 0 Then
                    InsMin = 0
                    Dim dtt As New DataTable
                    dtt = GetInsuranceDetails(InsSlno.Trim, HoCode.Trim, "")
                    If dtt.Rows.Count > 0 Then
                        ' IIf evaluates both of its arguments before CInt converts the chosen one.
                        ' A DBNull COPAYMENTPER yields 0, and a value CInt cannot convert throws
                        ' into the Catch.
                        InsMin = CInt(IIf(IsDBNull(dtt.Rows(0).Item("COPAYMENTPER")), 0, dtt.Rows(0).Item("COPAYMENTPER")))
                    End If
                    ' InsMin is an Integer, so it becomes a bare numeric literal with no quotes,
                    ' such as 15 COPAYPER.
                    mstrQuery = mstrQuery & InsMin & " COPAYPER,"
                Else
                    ' Without InsSlno, the per-row SCHEMEOP co-pay from the inner query is used,
                    ' with 0 when it is null.
                    mstrQuery = mstrQuery & "       NVL (COPAYPER, 0) COPAYPER, "
                End If

                mstrQuery = mstrQuery & "       INSURED, "
                mstrQuery = mstrQuery & "       Saved, "
                mstrQuery = mstrQuery & "       Removed, "
                mstrQuery = mstrQuery & "       MinHr, "
                ' pk 0 marks rows produced by this branch.
                mstrQuery = mstrQuery & "       0 pk, "
                mstrQuery = mstrQuery & "       '' ""FROM"", "
                mstrQuery = mstrQuery & "       '' ""TO"", "
                mstrQuery = mstrQuery & "       '' HOURS, "

                ' Discount is the gross amount times DiscPercent divided by 100, falling back to 0
                ' when any part is null.
                mstrQuery = mstrQuery & "       NVL ( "
                mstrQuery = mstrQuery & "          ( (NVL ( "
                mstrQuery = mstrQuery & "                DECODE ( "
                mstrQuery = mstrQuery & "                   NVL (EQUIPMENT, 'N'), "
                mstrQuery = mstrQuery & "                   'Y', DECODE (NVL (PDC_HOUR, 'N'), "
                mstrQuery = mstrQuery & "                                'Y', (QTY * HRRATE), "
                mstrQuery = mstrQuery & "                                (QTY * NORMRATE)), "
                mstrQuery = mstrQuery & "                   (QTY * NORMRATE)), "
                mstrQuery = mstrQuery & "                0) "
                mstrQuery = mstrQuery & "             * DiscPercent) "
                mstrQuery = mstrQuery & "           / 100), "
                mstrQuery = mstrQuery & "          0) "
                mstrQuery = mstrQuery & "          Discount, "
                ' Amount is the gross amount minus that discount. For example, QTY 2, NORMRATE
                ' 300, EQUIPMENT 'N' and DiscPercent 10 give a gross of 600, Discount 60 and
                ' Amount 540. With EQUIPMENT and PDC_HOUR both 'Y', the gross uses QTY times
                ' HRRATE instead.
                mstrQuery = mstrQuery & "       NVL ( "
                mstrQuery = mstrQuery & "          NVL ( "
                mstrQuery = mstrQuery & "             DECODE ( "
                mstrQuery = mstrQuery & "                NVL (EQUIPMENT, 'N'), "
                mstrQuery = mstrQuery & "                'Y', DECODE (NVL (PDC_HOUR, 'N'), "
                mstrQuery = mstrQuery & "                             'Y', (QTY * HRRATE), "
                mstrQuery = mstrQuery & "                             (QTY * NORMRATE)), "
                mstrQuery = mstrQuery & "                (QTY * NORMRATE)), "
                mstrQuery = mstrQuery & "             0) "
                mstrQuery = mstrQuery & "          - ( (NVL ( "
                mstrQuery = mstrQuery & "                  DECODE ( "
                mstrQuery = mstrQuery & "                     NVL (EQUIPMENT, 'N'), "
                mstrQuery = mstrQuery & "                     'Y', DECODE (NVL (PDC_HOUR, 'N'), "
                mstrQuery = mstrQuery & "                                  'Y', (QTY * HRRATE), "
                mstrQuery = mstrQuery & "                                  (QTY * NORMRATE)), "
                mstrQuery = mstrQuery & "                     (QTY * NORMRATE)), "
                mstrQuery = mstrQuery & "                  0) "
                mstrQuery = mstrQuery & "               * DiscPercent) "
                mstrQuery = mstrQuery & "             / 100), "
                mstrQuery = mstrQuery & "          0) "
                mstrQuery = mstrQuery & "          Amount, "
                ' GrosAmount repeats the same gross expression before any discount; only this
                ' branch returns it.
                mstrQuery = mstrQuery & "       NVL ( "
                mstrQuery = mstrQuery & "          DECODE ( "
                mstrQuery = mstrQuery & "             NVL (EQUIPMENT, 'N'), "
                mstrQuery = mstrQuery & "             'Y', DECODE (NVL (PDC_HOUR, 'N'), "
                mstrQuery = mstrQuery & "                          'Y', (QTY * HRRATE), "
                mstrQuery = mstrQuery & "                          (QTY * NORMRATE)), "
                mstrQuery = mstrQuery & "             (QTY * NORMRATE)), "
                mstrQuery = mstrQuery & "          0) "
                ' TOTTAX, tottaxch and tottaxcr are the literal 0 here. TXPER and SRN_TAXSPLITPER
                ' come from the TAX and PRODESCRIPTION_MULTI joins further down.
                mstrQuery = mstrQuery & "          GrosAmount,RATEEDIT , TX_CODE  TXCODE,TXC_DESC TXDEC,TXN_SALPER TXPER , 0 TOTTAX , 0 tottaxch , 0 tottaxcr , SRN_TAXSPLITPER  "
                mstrQuery = mstrQuery & "  FROM (SELECT SUROTHR.PD_CODE, "
                mstrQuery = mstrQuery & "               PRODESCRIPTION.PDC_DESC PROCEDURENAME, "
                mstrQuery = mstrQuery & "               SUROTHR.SR_CODE, "
                mstrQuery = mstrQuery & "               SUROTHR.SRN_QTY QTY, "
                mstrQuery = mstrQuery & "               NVL (SUROTHR.SRN_OPERPER, 0) OPERATIONPER, "
                mstrQuery = mstrQuery & "               NVL (PRODESCRIPTION.EQUIPMENT, 'N') EQUIPMENT, "
                mstrQuery = mstrQuery & "               NVL (PRODESCRIPTION.PDC_HOUR, 'N') PDC_HOUR, "
                ' HRRATE is non-zero only when EQUIPMENT and PDC_HOUR are both 'Y'. In that case a
                ' non-zero OPPRDESCDETL.PDN_HOURRATE is used, and only when it is 0 does the
                ' fallback built next apply.
                mstrQuery = mstrQuery & "               DECODE ( "
                mstrQuery = mstrQuery & "                  NVL (PRODESCRIPTION.EQUIPMENT, 'N'), "
                mstrQuery = mstrQuery & "                  'Y', DECODE ( "
                mstrQuery = mstrQuery & "                          NVL (PRODESCRIPTION.PDC_HOUR, 'N'), "
                mstrQuery = mstrQuery & "                          'Y', DECODE (NVL (OPPRDESCDETL.PDN_HOURRATE, 0),0, "
                ' With InsSlno, the hourly fallback comes from SCHEMEOP for this ScCode and the
                ' row's SRC_MHCODE. When SC_STATUS is 'N' or null, a zero SCN_OPRATE falls back to
                ' PRODESCRIPTION.PDN_RATE; otherwise SCN_OPRATE is taken even if it is 0. If no
                ' SCHEMEOP row matches, the outer NVL gives PDN_RATE.
                If InsSlno.Trim.Length > 0 Then
                    mstrQuery = mstrQuery & "  NVL( "
                    mstrQuery = mstrQuery & "    (SELECT "
                    mstrQuery = mstrQuery & "      CASE "
                    mstrQuery = mstrQuery & "        WHEN NVL(SC_STATUS,'N') ='N' "
                    mstrQuery = mstrQuery & "        THEN "
                    mstrQuery = mstrQuery & "          CASE "
                    mstrQuery = mstrQuery & "            WHEN NVL(SCN_OPRATE, 0)=0 "
                    mstrQuery = mstrQuery & "            THEN NVL(PRODESCRIPTION.PDN_RATE,0) "
                    mstrQuery = mstrQuery & "            ELSE SCN_OPRATE "
                    mstrQuery = mstrQuery & "          END "
                    mstrQuery = mstrQuery & "        ELSE NVL(SCN_OPRATE,0) "
                    mstrQuery = mstrQuery & "      END "
                    mstrQuery = mstrQuery & "    FROM SCHEMEOP "
                    mstrQuery = mstrQuery & "    WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    mstrQuery = mstrQuery & "    AND SCHEMEOP.SC_CODE = '" & ScCode.Trim.Replace("'", "''") & "' "
                    mstrQuery = mstrQuery & "    AND SCHEMEOP.SCC_MHCODE = SUROTHR.SRC_MHCODE "
                    mstrQuery = mstrQuery & "    ),NVL(PRODESCRIPTION.PDN_RATE,0)) ,"
                Else
                    ' Without InsSlno, the hourly fallback is simply PRODESCRIPTION.PDN_RATE.
                    mstrQuery = mstrQuery & "    NVL (PRODESCRIPTION.PDN_RATE, 0), "
                End If
                mstrQuery = mstrQuery & "      NVL (OPPRDESCDETL.PDN_HOURRATE, 0)), "
                mstrQuery = mstrQuery & "                          0), "
                mstrQuery = mstrQuery & "                  0) "
                mstrQuery = mstrQuery & "                  AS HRRATE, "
                ' NORMRATE first looks up SCHEMEOP.SCN_OPRATE for this PD_CODE, SRC_MHCODE and
                ' ScCode, treating a missing row as 0. Any non-zero value becomes NORMRATE
                ' directly in the ELSE arm further down.
                mstrQuery = mstrQuery & "               CASE (nvl((SELECT NVL (SCHEMEOP.SCN_OPRATE, 0) "
                mstrQuery = mstrQuery & "                       FROM SCHEMEOP "
                mstrQuery = mstrQuery & "                      WHERE     SCHEMEOP.PD_CODE = SUROTHR.PD_CODE "
                mstrQuery = mstrQuery & "                            AND SCHEMEOP.SCC_MHCODE = SUROTHR.SRC_MHCODE "
                mstrQuery = mstrQuery & "                            AND SCHEMEOP.SC_CODE = '" & ScCode.Trim.Replace("'", "''") & "'),0)) "
                mstrQuery = mstrQuery & "                  WHEN 0 "
                mstrQuery = mstrQuery & "                  THEN "
                ' With no scheme rate and a zero operation percentage, NORMRATE is
                ' OPPRDESCDETL.PDN_AMOUNT, or 0 when there is no matching OPPRDESCDETL row. Both
                ' WHEN arms below return that same value, and there is no fallback to PDN_RATE
                ' here.
                mstrQuery = mstrQuery & "                     CASE NVL (SUROTHR.SRN_OPERPER, 0) "
                mstrQuery = mstrQuery & "                        WHEN 0 "
                mstrQuery = mstrQuery & "                        THEN "
                mstrQuery = mstrQuery & "                           CASE NVL (OPPRDESCDETL.PDN_AMOUNT, 0) "
                mstrQuery = mstrQuery & "                              WHEN 0 THEN NVL (OPPRDESCDETL.PDN_AMOUNT, 0) "
                mstrQuery = mstrQuery & "                              ELSE NVL (OPPRDESCDETL.PDN_AMOUNT, 0) "
                mstrQuery = mstrQuery & "                           END "
                mstrQuery = mstrQuery & "                        ELSE "
                ' With no scheme rate and a non-zero percentage, NORMRATE is that percentage of a
                ' base amount divided by 100. For example, SRN_OPERPER 15 on a base of 4000 gives
                ' 600.
                mstrQuery = mstrQuery & "                           ( (NVL (SUROTHR.SRN_OPERPER, 0) "
                mstrQuery = mstrQuery & "                              * "
                ' A non-empty operationfees replaces the OPSUROPERATIONSCHEME lookup as the base
                ' amount. It is spliced in untrimmed as a quoted literal, so the database must be
                ' able to read it as a number. A string of spaces still counts as non-empty, while
                ' Nothing compares equal to "" in Visual Basic and takes the lookup.
                If operationfees <> "" Then
                    mstrQuery = mstrQuery & "  '" & operationfees.Replace("'", "''") & "'   "
                Else
                    ' The base amount comes from OPSUROPERATIONSCHEME for this SR_CODE, SRC_MHCODE
                    ' and ScCode, with 0 when no row matches.
                    mstrQuery = mstrQuery & "                               nvl((SELECT NVL (SRN_AMOUNT, 0) "
                    mstrQuery = mstrQuery & "                                   FROM OPSUROPERATIONSCHEME "
                    mstrQuery = mstrQuery & "                                  WHERE SR_CODE = SUROTHR.SR_CODE "
                    mstrQuery = mstrQuery & "                                        AND OPSUROPERATIONSCHEME.OSC_MHCODE = "
                    mstrQuery = mstrQuery & "                                               SUROTHR.SRC_MHCODE "
                    mstrQuery = mstrQuery & "                                        AND OPSUROPERATIONSCHEME.SC_CODE = "
                    mstrQuery = mstrQuery & "                                               '" & ScCode.Trim.Replace("'", "''") & "'),0) "
                End If
                mstrQuery = mstrQuery & "                            / 100) ) "
                mstrQuery = mstrQuery & "                     END "
                mstrQuery = mstrQuery & "                  ELSE "
                ' In the non-zero scheme rate case, this returns the same SCHEMEOP.SCN_OPRATE
                ' already tested above.
                mstrQuery = mstrQuery & "                    nvl((SELECT NVL (SCHEMEOP.SCN_OPRATE, 0) "
                mstrQuery = mstrQuery & "                        FROM SCHEMEOP "
                mstrQuery = mstrQuery & "                       WHERE     SCHEMEOP.PD_CODE = SUROTHR.PD_CODE "
                mstrQuery = mstrQuery & "                             AND SCHEMEOP.SCC_MHCODE = SUROTHR.SRC_MHCODE "
                mstrQuery = mstrQuery & "                             AND SCHEMEOP.SC_CODE = '" & ScCode.Trim.Replace("'", "''") & "'),0) "
                mstrQuery = mstrQuery & "               END "
                mstrQuery = mstrQuery & "                  AS NORMRATE, "
                mstrQuery = mstrQuery & "               0 Saved, "
                mstrQuery = mstrQuery & "               0 Removed, "
                ' Per-row co-pay from SCHEMEOP, 0 without a match. The outer SELECT reads it only
                ' when InsSlno is empty.
                mstrQuery = mstrQuery & "              nvl( (SELECT NVL (SCHEMEOP.SCN_COPAYPER, 0) "
                mstrQuery = mstrQuery & "                  FROM SCHEMEOP "
                mstrQuery = mstrQuery & "                 WHERE     SCHEMEOP.PD_CODE = SUROTHR.PD_CODE "
                mstrQuery = mstrQuery & "                       AND SCHEMEOP.SCC_MHCODE = SUROTHR.SRC_MHCODE "
                mstrQuery = mstrQuery & "                       AND SCHEMEOP.SC_CODE = '" & ScCode.Trim.Replace("'", "''") & "'),0) "
                mstrQuery = mstrQuery & "                  COPAYPER, "
                mstrQuery = mstrQuery & "               NVL (PRODESCRIPTION.PDC_MINHOUR, 0) MinHr, "
                ' The inner DISCOUNT is SCHEMEOP.SCN_DISCOUNTPER percent of the
                ' OPSUROPERATIONSCHEME amount, with each lookup 0 when missing.
                mstrQuery = mstrQuery & "               ( ( nvl((SELECT NVL (SCHEMEOP.SCN_DISCOUNTPER, 0) "
                mstrQuery = mstrQuery & "                      FROM SCHEMEOP "
                mstrQuery = mstrQuery & "                     WHERE     SCHEMEOP.PD_CODE = SUROTHR.PD_CODE "
                mstrQuery = mstrQuery & "                           AND SCHEMEOP.SCC_MHCODE = SUROTHR.SRC_MHCODE "
                mstrQuery = mstrQuery & "                           AND SCHEMEOP.SC_CODE = '" & ScCode.Trim.Replace("'", "''") & "'),0) "
                mstrQuery = mstrQuery & "                  * nvl((SELECT NVL (SRN_AMOUNT, 0) "
                mstrQuery = mstrQuery & "                       FROM OPSUROPERATIONSCHEME "
                mstrQuery = mstrQuery & "                      WHERE SR_CODE = SUROTHR.SR_CODE "
                mstrQuery = mstrQuery & "                            AND OPSUROPERATIONSCHEME.OSC_MHCODE = "
                mstrQuery = mstrQuery & "                                   SUROTHR.SRC_MHCODE "
                mstrQuery = mstrQuery & "                            AND OPSUROPERATIONSCHEME.SC_CODE = '" & ScCode.Trim.Replace("'", "''") & "'),0)) "
                mstrQuery = mstrQuery & "                / 100) "
                mstrQuery = mstrQuery & "                  DISCOUNT, "
                ' DiscPercent feeds the outer Discount and Amount calculations. A missing SCHEMEOP
                ' row makes it 0, so Amount then equals the gross.
                mstrQuery = mstrQuery & "               nvl((SELECT NVL (SCHEMEOP.SCN_DISCOUNTPER, 0) "
                mstrQuery = mstrQuery & "                  FROM SCHEMEOP "
                mstrQuery = mstrQuery & "                 WHERE     SCHEMEOP.PD_CODE = SUROTHR.PD_CODE "
                mstrQuery = mstrQuery & "                       AND SCHEMEOP.SCC_MHCODE = SUROTHR.SRC_MHCODE "
                mstrQuery = mstrQuery & "                       AND SCHEMEOP.SC_CODE = '" & ScCode.Trim.Replace("'", "''") & "'),0) "
                mstrQuery = mstrQuery & "                  DiscPercent, "
                mstrQuery = mstrQuery & "               0 pk, "
                ' INSURED is 1 when at least one SCHEMEOP row exists for this PD_CODE, SRC_MHCODE
                ' and ScCode, and 0 otherwise. COUNT(*) does not return null, so the NVL never
                ' changes the result.
                mstrQuery = mstrQuery & "      decode(   nvl(     ( SELECT count(*) "
                mstrQuery = mstrQuery & "                  FROM SCHEMEOP "
                mstrQuery = mstrQuery & "                 WHERE     SCHEMEOP.PD_CODE = SUROTHR.PD_CODE "
                mstrQuery = mstrQuery & "                       AND SCHEMEOP.SCC_MHCODE = SUROTHR.SRC_MHCODE "
                mstrQuery = mstrQuery & "                       AND SCHEMEOP.SC_CODE = '" & ScCode.Trim.Replace("'", "''") & "'),0),0,0,1) INSURED, "
                ' SchemeRate repeats the scheme rate lookup so the outer SELECT can zero
                ' OPERATIONPER when a scheme rate applies.
                mstrQuery = mstrQuery & "    nvl((SELECT NVL (SCHEMEOP.SCN_OPRATE, 0)"
                mstrQuery = mstrQuery & "           FROM SCHEMEOP"
                mstrQuery = mstrQuery & "          WHERE     SCHEMEOP.PD_CODE = SUROTHR.PD_CODE"
                mstrQuery = mstrQuery & "                AND SCHEMEOP.SCC_MHCODE = SUROTHR.SRC_MHCODE"
                mstrQuery = mstrQuery & "                AND SCHEMEOP.SC_CODE = '" & ScCode.Trim.Replace("'", "''") & "'),0) SchemeRate, "
                ' RATEEDIT works as in the PkCode branch but is matched on the row's SRC_MHCODE.
                ' The WHERE filter fixes that column to HoCode, so it is the same value.
                mstrQuery = mstrQuery & "           NVL( "
                mstrQuery = mstrQuery & "           (SELECT NVL(PDC_RATEDIT,'N') "
                mstrQuery = mstrQuery & "           FROM PRODESCRIPTION_MULTI "
                mstrQuery = mstrQuery & "           WHERE PRODESCRIPTION_MULTI.PD_CODE=PRODESCRIPTION.PD_CODE "
                mstrQuery = mstrQuery & "           AND PRODESCRIPTION_MULTI.MH_CODE  =SUROTHR.SRC_MHCODE "
                mstrQuery = mstrQuery & "           ),'N') RATEEDIT, "
                ' TAX is outer-joined, so a procedure without a tax code still appears, with null
                ' TX_CODE and TXC_DESC and a TXN_SALPER of 0.
                mstrQuery = mstrQuery & "          TAX.TX_CODE,  "
                mstrQuery = mstrQuery & "        TAX.TXC_DESC,   "
                mstrQuery = mstrQuery & "        nvl( TAX.TXN_SALPER , 0)   TXN_SALPER , NVL(PRODESCRIPTION_MULTI.PDN_TAXSPLITPER , 0) SRN_TAXSPLITPER  "
                ' Each SCHEMEOP and OPSUROPERATIONSCHEME lookup above is a scalar subquery. If one
                ' matches more than one row, the database raises an error and the method returns
                ' Nothing.
                mstrQuery = mstrQuery & "          FROM SUROTHR, OPPRDESCDETL, PRODESCRIPTION , PRODESCRIPTION_MULTI , TAX "
                mstrQuery = mstrQuery & "         WHERE     SUROTHR.PD_CODE = OPPRDESCDETL.PD_CODE(+) "
                mstrQuery = mstrQuery & "               AND SUROTHR.SRC_MHCODE = OPPRDESCDETL.PDC_MHCODE(+) "
                ' The join to PRODESCRIPTION_MULTI on PD_CODE and MH_CODE has no outer marker, so
                ' a SUROTHR row with no PRODESCRIPTION_MULTI row for its SRC_MHCODE is dropped
                ' from the result.
                mstrQuery = mstrQuery & "          AND PRODESCRIPTION_MULTI.PD_CODE=PRODESCRIPTION.PD_CODE "
                mstrQuery = mstrQuery & "               AND PRODESCRIPTION_MULTI.PDC_TAXCODE = TAX.TX_CODE(+)"
                mstrQuery = mstrQuery & "               AND SUROTHR.SRC_MHCODE = PRODESCRIPTION_MULTI.MH_CODE"
                mstrQuery = mstrQuery & "               AND SUROTHR.PD_CODE = PRODESCRIPTION.PD_CODE(+) "
                ' Rows are restricted to the given SrCode and HoCode.
                mstrQuery = mstrQuery & "               AND SUROTHR.SR_CODE = '" & SrCode.Trim.Replace("'", "''") & "' "
                mstrQuery = mstrQuery & "               AND SUROTHR.SRC_MHCODE = '" & HoCode.Trim.Replace("'", "''") & "') "

            Else

                ' Fallback branch, used when both PkCode and ScCode are empty. It reads no
                ' SCHEMEOP or GetInsuranceDetails data, and COPAYPER, DISCOUNT and INSURED are all
                ' 0.
                mstrQuery = " SELECT PD_CODE, "
                mstrQuery = mstrQuery & "       PROCEDURENAME, "
                mstrQuery = mstrQuery & "       SR_CODE, "
                mstrQuery = mstrQuery & "       QTY, "
                mstrQuery = mstrQuery & "       OPERATIONPER, "
                mstrQuery = mstrQuery & "       PDC_HOUR, "
                mstrQuery = mstrQuery & "       EQUIPMENT, "
                mstrQuery = mstrQuery & "       HRRATE, "
                mstrQuery = mstrQuery & "       NORMRATE, "
                ' Amount here is the gross with no discount: QTY times HRRATE when EQUIPMENT and
                ' PDC_HOUR are both 'Y', otherwise QTY times NORMRATE.
                mstrQuery = mstrQuery & "       DECODE ( "
                mstrQuery = mstrQuery & "          NVL (EQUIPMENT, 'N'), "
                mstrQuery = mstrQuery & "          'Y', DECODE (NVL (PDC_HOUR, 'N'), "
                mstrQuery = mstrQuery & "                       'Y', (QTY * HRRATE), "
                mstrQuery = mstrQuery & "                       (QTY * NORMRATE)), "
                mstrQuery = mstrQuery & "          (QTY * NORMRATE))"
                ' There is no GrosAmount column in this branch; the tax columns match those of the
                ' ScCode branch.
                mstrQuery = mstrQuery & "          Amount,0 COPAYPER, Saved,Removed,MinHr, DISCOUNT,pk,0 INSURED, '' ""FROM"" ,'' ""TO"",'' HOURS,RATEEDIT , TX_CODE  TXCODE,TXC_DESC TXDEC,TXN_SALPER TXPER , 0 TOTTAX , 0 tottaxch , 0 tottaxcr , SRN_TAXSPLITPER  "
                mstrQuery = mstrQuery & "  FROM (SELECT SUROTHR.PD_CODE, "
                mstrQuery = mstrQuery & "               PRODESCRIPTION.PDC_DESC PROCEDURENAME, "
                mstrQuery = mstrQuery & "               SUROTHR.SR_CODE, "
                mstrQuery = mstrQuery & "               SUROTHR.SRN_QTY QTY, "
                mstrQuery = mstrQuery & "               NVL (SUROTHR.SRN_OPERPER, 0) OPERATIONPER, "
                mstrQuery = mstrQuery & "               NVL (PRODESCRIPTION.PDC_HOUR, 'N') PDC_HOUR, "
                mstrQuery = mstrQuery & "               NVL (PRODESCRIPTION.EQUIPMENT, 'N') EQUIPMENT, "
                ' HRRATE follows the ScCode rule without InsSlno: a non-zero
                ' OPPRDESCDETL.PDN_HOURRATE, else PRODESCRIPTION.PDN_RATE, and 0 unless both flags
                ' are 'Y'.
                mstrQuery = mstrQuery & "               DECODE ( "
                mstrQuery = mstrQuery & "                  NVL (PRODESCRIPTION.EQUIPMENT, 'N'), "
                mstrQuery = mstrQuery & "                  'Y', DECODE ( "
                mstrQuery = mstrQuery & "                          NVL (PRODESCRIPTION.PDC_HOUR, 'N'), "
                mstrQuery = mstrQuery & "                          'Y', DECODE (NVL (OPPRDESCDETL.PDN_HOURRATE, 0), "
                mstrQuery = mstrQuery & "                                       0, NVL (PRODESCRIPTION.PDN_RATE, 0), "
                mstrQuery = mstrQuery & "                                       NVL (OPPRDESCDETL.PDN_HOURRATE, 0)), "
                mstrQuery = mstrQuery & "                          0), "
                mstrQuery = mstrQuery & "                  0) "
                mstrQuery = mstrQuery & "                  AS HRRATE, "
                ' With a zero operation percentage, NORMRATE is OPPRDESCDETL.PDN_AMOUNT, falling
                ' back to PRODESCRIPTION.PDN_RATE when that is 0 or missing.
                mstrQuery = mstrQuery & "               DECODE ( "
                mstrQuery = mstrQuery & "                  NVL (SUROTHR.SRN_OPERPER, 0), "
                mstrQuery = mstrQuery & "                  0, DECODE (NVL (OPPRDESCDETL.PDN_AMOUNT, 0), "
                mstrQuery = mstrQuery & "                             0, NVL (PRODESCRIPTION.PDN_RATE, 0), "
                mstrQuery = mstrQuery & "                             NVL (OPPRDESCDETL.PDN_AMOUNT, 0)), "
                ' With a non-zero percentage, NORMRATE is that percentage of
                ' OPSUROPERATION.SRN_AMOUNT. For example, 10 percent of 2500 gives 250, and a
                ' missing OPSUROPERATION row gives 0.
                mstrQuery = mstrQuery & "                  ( (NVL (SUROTHR.SRN_OPERPER, 0) "
                mstrQuery = mstrQuery & "                     * NVL (OPSUROPERATION.SRN_AMOUNT, 0)) "
                mstrQuery = mstrQuery & "                   / 100)) "
                mstrQuery = mstrQuery & "                  AS NORMRATE,0 Saved,0 Removed ,nvl(PRODESCRIPTION.PDC_MINHOUR,0) MinHr ,0 DISCOUNT ,0  pk, "
                mstrQuery = mstrQuery & "           NVL( "
                mstrQuery = mstrQuery & "           (SELECT NVL(PDC_RATEDIT,'N') "
                mstrQuery = mstrQuery & "           FROM PRODESCRIPTION_MULTI "
                mstrQuery = mstrQuery & "           WHERE PRODESCRIPTION_MULTI.PD_CODE=PRODESCRIPTION.PD_CODE "
                mstrQuery = mstrQuery & "           AND PRODESCRIPTION_MULTI.MH_CODE  =SUROTHR.SRC_MHCODE "
                mstrQuery = mstrQuery & "           ),'N') RATEEDIT, "
                mstrQuery = mstrQuery & "          TAX.TX_CODE,  "
                mstrQuery = mstrQuery & "        TAX.TXC_DESC,   "
                mstrQuery = mstrQuery & "        nvl( TAX.TXN_SALPER , 0)   TXN_SALPER , NVL(PRODESCRIPTION_MULTI.PDN_TAXSPLITPER , 0) SRN_TAXSPLITPER  "
                mstrQuery = mstrQuery & "          FROM SUROTHR, "
                mstrQuery = mstrQuery & "               OPSUROPERATION, "
                mstrQuery = mstrQuery & "               OPPRDESCDETL, "
                mstrQuery = mstrQuery & "               PRODESCRIPTION ,PRODESCRIPTION_MULTI , TAX"
                ' OPSUROPERATION and OPPRDESCDETL are outer-joined, so their absence does not drop
                ' a row. However, each extra matching row in them repeats the SUROTHR row in the
                ' result.
                mstrQuery = mstrQuery & "         WHERE     SUROTHR.SR_CODE = OPSUROPERATION.SR_CODE(+) "
                mstrQuery = mstrQuery & "               AND SUROTHR.SRC_MHCODE = OPSUROPERATION.OSC_MHCODE(+) "
                mstrQuery = mstrQuery & "          AND PRODESCRIPTION_MULTI.PD_CODE=PRODESCRIPTION.PD_CODE "
                mstrQuery = mstrQuery & "               AND PRODESCRIPTION_MULTI.PDC_TAXCODE = TAX.TX_CODE(+)"
                mstrQuery = mstrQuery & "               AND SUROTHR.SRC_MHCODE = PRODESCRIPTION_MULTI.MH_CODE"
                mstrQuery = mstrQuery & "               AND SUROTHR.PD_CODE = OPPRDESCDETL.PD_CODE(+) "
                mstrQuery = mstrQuery & "               AND SUROTHR.SRC_MHCODE = OPPRDESCDETL.PDC_MHCODE(+) "
                ' PRODESCRIPTION is inner-joined here, so a SUROTHR row without a PRODESCRIPTION
                ' row is left out.
                mstrQuery = mstrQuery & "               AND SUROTHR.PD_CODE = PRODESCRIPTION.PD_CODE "
                mstrQuery = mstrQuery & "               AND SUROTHR.SR_CODE = '" & SrCode.Trim.Replace("'", "''") & "' AND SUROTHR.SRC_MHCODE = '" & HoCode.Trim.Replace("'", "''") & "') "


            End If
            ' The command runs as plain text with every value already embedded; no parameters are
            ' added.
            m_sqlOLCmd.CommandText = mstrQuery
            ' Load reads all rows before the Using block closes the reader, so the table is
            ' complete before the connection is disposed.
            Using l_sqlOLReader As OleDb.OleDbDataReader = m_sqlOLCmd.ExecuteReader
                m_objOLDT.Load(l_sqlOLReader)
            End Using
            ' The Finally block still runs after this Return, disposing the command and the
            ' connection.
            Return m_objOLDT

        Catch ex As Exception

            ' Logs the exception message with the class and method names and the RawUrl of the
            ' current HttpContext request.
            m_clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, signals failure to the caller.
            Return Nothing
        Finally
            ' Runs on both success and failure; disposing the connection also closes it if Open
            ' succeeded.
            m_sqlOLCmd.Dispose()
            m_sqlOLCon.Dispose()
        End Try

    End Function

End Class
