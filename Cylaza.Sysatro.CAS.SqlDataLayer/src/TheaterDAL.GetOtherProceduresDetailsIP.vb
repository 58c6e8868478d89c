' Builds and runs one of three Oracle SELECTs that list the procedure lines (name, quantity,
' rates, amount, co-pay, discount, tax details) charged under an inpatient service code, and
' returns them as a DataTable. A non-blank package code picks the package query, else a non-blank
' scheme code picks the scheme-pricing query, else the plain tariff query is used. Each query is
' assembled piece by piece, and every "?" marker gets its value added right beside it, because
' OleDb binds parameters by position, not by name. On any exception the error is logged through
' AppSettings and Nothing is returned. The command and connection are disposed in every case.
Imports System.Data.SqlClient
Imports System
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class TheaterDAL

    ''' <summary>
    ''' Returns the rows read for SrCode, or Nothing if opening, building or running the query
    ''' throws. PkCode, IpNo and PtNo matter only to the package branch, ScCode, InsSlno and
    ''' operationfees only to the scheme and plain branches, and RoomCatCode only to the scheme and
    ''' plain branches; an empty operationfees switches the operation-fee source to a table lookup.
    ''' </summary>
    Public Function GetOtherProceduresDetailsIP(ByVal SrCode As String, ByVal RoomCatCode As String, ByVal HoCode As String, ByVal ScCode As String, ByVal InsSlno As String, ByVal operationfees As String, Optional ByVal PkCode As String = "", Optional ByVal IpNo As String = "", Optional ByVal PtNo As String = "") As DataTable
        Dim dt As New DataTable
        Dim myConnectionString As New AppSettings
        ' OleDb command despite the name: its "?" placeholders are positional, so the order of the
        ' AddWithValue calls below must match the order in which "?" appears in the final text.
        Dim myOracleCommand As New System.Data.OleDb.OleDbCommand
        Dim myOleConnection As New System.Data.OleDb.OleDbConnection

        Dim query As String = ""
        Try
            ' The connection string comes from AppSettings; the connection stays open until the
            ' Finally block disposes it.
            myOleConnection.ConnectionString = myConnectionString.GetConnectionString
            myOleConnection.Open()
            myOracleCommand.Connection = myOleConnection
            ' PkCode is checked first, so a package code wins even when ScCode is also supplied;
            ' both blank falls through to the plain tariff query.
            If PkCode.Trim.Length > 0 Then

                ' Package branch: lines priced from the package's own surcharge rows for this
                ' patient, inpatient flag 'I', marked with pk = 1.
                query = " SELECT PD_CODE, "
                query &= "       PROCEDURENAME, "
                query &= "       SR_CODE, "
                query &= "       QTY, "
                query &= "       OPERATIONPER, "
                ' Equipment and hourly flags are fixed to 'N' and HRRATE to 0, so package lines
                ' are always priced as QTY times NORMRATE.
                query &= "     'N' EQUIPMENT, "
                query &= "               'N' PDC_HOUR, "
                query &= "       0 HRRATE, "
                query &= "       NORMRATE, "
                ' For example, QTY 2 with NORMRATE 1500 gives Amount 3000; co-pay, discount and
                ' insured are fixed at 0 for package lines.
                query &= "       (QTY * NORMRATE) Amount, "
                query &= "       0 COPAYPER, "
                query &= "       0 Saved, "
                query &= "       0 Removed, "
                query &= "       0 MinHr, "
                query &= "       0 DISCOUNT, "
                query &= "       1 pk, "
                query &= "       0 INSURED, "
                ' FROM and TO are reserved words in Oracle, so these empty placeholder columns
                ' need double-quoted aliases, written as doubled quotes inside the VB string.
                query &= "       '' ""FROM"", "
                query &= "       '' ""TO"", "
                query &= "       '' HOURS,RATEEDIT "
                query &= "  FROM (SELECT TRNS_PKSUROTHR.PD_CODE, "
                query &= "               TRNS_PKSUROTHR.SR_CODE, "
                query &= "               TRNS_PKSUROTHR.SRN_AMOUNT, "
                query &= "               NVL(TRNS_PKSUROTHR.SRN_OPERPER,0) OPERATIONPER, "
                query &= "               TRNS_PKSUROTHR.SRN_QTY QTY, "
                query &= "               PRODESCRIPTION.PDC_DESC PROCEDURENAME, "
                ' If the line has no operation percentage (null or 0), its own SRN_AMOUNT is the
                ' rate; otherwise the rate is that percentage of the package's operation amount,
                ' e.g. 20 percent of 10000 gives 2000.
                query &= "                             DECODE ( "
                query &= "                  NVL (TRNS_PKSUROTHR.SRN_OPERPER, 0), "
                query &= "                  0, TRNS_PKSUROTHR.SRN_AMOUNT, "
                ' Scalar subquery: it must return at most one row for this IP number, package and
                ' service code, or Oracle raises an error that the Catch below turns into Nothing.
                query &= "                  ( ( (SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                query &= "                         FROM TRNS_PKSURCHARGE "
                query &= "                        WHERE     PKC_IPOP = 'I' "
                query &= "                              AND PK_OPUKSLNOORIPNO = ? "
                ' The first three values fill the three markers in the subquery above, in the
                ' order IP number, package code, service code.
                myOracleCommand.Parameters.AddWithValue("?", IpNo.Trim)
                query &= "                              AND PK_CODE = ? "
                myOracleCommand.Parameters.AddWithValue("?", PkCode.Trim)
                query &= "                              AND SR_CODE = ?) "
                myOracleCommand.Parameters.AddWithValue("?", SrCode.Trim)
                query &= "                     * NVL (TRNS_PKSUROTHR.SRN_OPERPER, 0)) "
                query &= "                   / 100)) "
                query &= "                  NORMRATE, "
                ' RATEEDIT is the hospital-specific rate-edit flag from PRODESCRIPTION_MULTI for
                ' HoCode, defaulting to 'N' when no row or a null flag exists.
                query &= "           NVL( "
                query &= "           (SELECT NVL(PDC_RATEDIT,'N') "
                query &= "           FROM PRODESCRIPTION_MULTI "
                query &= "           WHERE PRODESCRIPTION_MULTI.PD_CODE=PRODESCRIPTION.PD_CODE "
                query &= "           AND PRODESCRIPTION_MULTI.MH_CODE  =? "
                myOracleCommand.Parameters.AddWithValue("?", HoCode.Trim)
                query &= "           ),'N') RATEEDIT "
                ' Inner join: a surcharge row whose procedure code has no PRODESCRIPTION row is
                ' not returned.
                query &= "          FROM TRNS_PKSUROTHR, PRODESCRIPTION "
                query &= "         WHERE     TRNS_PKSUROTHR.PD_CODE = PRODESCRIPTION.PD_CODE "
                query &= "               AND TRNS_PKSUROTHR.PK_CODE = ? "
                myOracleCommand.Parameters.AddWithValue("?", PkCode.Trim)
                query &= "               AND TRNS_PKSUROTHR.PKC_IPOP = 'I' "
                query &= "               AND TRNS_PKSUROTHR.PT_NO = ? "
                ' PtNo defaults to an empty string; that empty value is bound as is to the
                ' patient-number filter.
                myOracleCommand.Parameters.AddWithValue("?", PtNo.Trim)
                query &= "               AND TRNS_PKSUROTHR.SR_CODE = ? "
                myOracleCommand.Parameters.AddWithValue("?", SrCode.Trim)
                query &= "               AND TRNS_PKSUROTHR.PK_OPUKSLNOORIPNO = ?) "
                myOracleCommand.Parameters.AddWithValue("?", IpNo.Trim)
            ElseIf ScCode.Trim.Length > 0 Then

                ' Scheme branch: prices each IPSUROTHR line with the scheme's rates from SCHEMEIP,
                ' then derives gross, discount and net amount in the outer select.
                query = "SELECT PD_CODE, "
                query &= "       PROCEDURENAME, "
                query &= "       SR_CODE, "
                query &= "       QTY, "
                ' The operation percentage is shown only when no scheme rate applies; a non-zero
                ' SchemeRate means the scheme price replaced the percentage pricing, so 0 is shown
                ' instead.
                query &= "       decode(nvl(SchemeRate,0),0,OPERATIONPER,0) OPERATIONPER , "
                query &= "       PDC_HOUR, "
                query &= "       EQUIPMENT, "
                query &= "       NVL (HRRATE, 0) HRRATE, "
                query &= "       NVL (NORMRATE, 0) NORMRATE, "
                query &= "       NVL (COPAYPER, 0) COPAYPER,RATEEDIT, "
                query &= "       INSURED, "
                query &= "       Saved, "
                query &= "       Removed, "
                query &= "       MinHr, "
                query &= "       0 pk, "
                query &= "       '' ""FROM"", "
                query &= "       '' ""TO"", "
                query &= "       '' HOURS, "
                ' Discount is DiscPercent of the gross amount: e.g. QTY 2 at NORMRATE 500 is 1000
                ' gross, and DiscPercent 10 gives Discount 100.
                query &= "       NVL ( "
                query &= "          ( (NVL ( "
                query &= "                DECODE ( "
                query &= "                   NVL (EQUIPMENT, 'N'), "
                query &= "                   'Y', DECODE (NVL (PDC_HOUR, 'N'), "
                query &= "                                'Y', (QTY * HRRATE), "
                query &= "                                (QTY * NORMRATE)), "
                query &= "                   (QTY * NORMRATE)), "
                query &= "                0) "
                query &= "             * DiscPercent) "
                query &= "           / 100), "
                query &= "          0) "
                query &= "          Discount, "
                ' Amount is gross minus that discount, so the same example gives 1000 - 100 = 900;
                ' the gross expression is repeated here because Oracle cannot reuse a select-list
                ' alias in the same list.
                query &= "       NVL ( "
                query &= "          NVL ( "
                query &= "             DECODE ( "
                query &= "                NVL (EQUIPMENT, 'N'), "
                query &= "                'Y', DECODE (NVL (PDC_HOUR, 'N'), "
                query &= "                             'Y', (QTY * HRRATE), "
                query &= "                             (QTY * NORMRATE)), "
                query &= "                (QTY * NORMRATE)), "
                query &= "             0) "
                query &= "          - ( (NVL ( "
                query &= "                  DECODE ( "
                query &= "                     NVL (EQUIPMENT, 'N'), "
                query &= "                     'Y', DECODE (NVL (PDC_HOUR, 'N'), "
                query &= "                                  'Y', (QTY * HRRATE), "
                query &= "                                  (QTY * NORMRATE)), "
                query &= "                     (QTY * NORMRATE)), "
                query &= "                  0) "
                query &= "               * DiscPercent) "
                query &= "             / 100), "
                query &= "          0) "
                query &= "          Amount, "
                ' Hourly rate is used only when both EQUIPMENT and PDC_HOUR are 'Y'; e.g. QTY 3
                ' hours at HRRATE 400 gives 1200, otherwise QTY times NORMRATE.
                query &= "       NVL ( "
                query &= "          DECODE ( "
                query &= "             NVL (EQUIPMENT, 'N'), "
                query &= "             'Y', DECODE (NVL (PDC_HOUR, 'N'), "
                query &= "                          'Y', (QTY * HRRATE), "
                query &= "                          (QTY * NORMRATE)), "
                query &= "             (QTY * NORMRATE)), "
                query &= "          0) "
                ' Tax columns come from the inner join to TAX; the three tax totals are returned
                ' as 0.
                query &= "          GrosAmount ,    TX_CODE  TXCODE,TXC_DESC TXDEC,TXN_SALPER TXPER , 0 TOTTAX , 0 tottaxch , 0 tottaxcr , SRN_TAXSPLITPER  "
                query &= "  FROM (SELECT IPSUROTHR.PD_CODE, "
                query &= "               PRODESCRIPTION.PDC_DESC PROCEDURENAME, "
                query &= "               IPSUROTHR.SR_CODE, "
                query &= "               IPSUROTHR.SRN_QTY QTY, "
                query &= "               NVL (IPSUROTHR.SRN_OPERPER, 0) OPERATIONPER, "
                query &= "               NVL (PRODESCRIPTION.EQUIPMENT, 'N') EQUIPMENT, "
                query &= "               NVL (PRODESCRIPTION.PDC_HOUR, 'N') PDC_HOUR, "
                ' HRRATE is non-zero only for hourly equipment; PRDESCDETL's hour rate wins when
                ' non-zero, else the fallback rate built below is used.
                query &= "               DECODE ( "
                query &= "                  NVL (PRODESCRIPTION.EQUIPMENT, 'N'), "
                query &= "                  'Y', DECODE ( "
                query &= "                          NVL (PRODESCRIPTION.PDC_HOUR, 'N'), "
                query &= "                          'Y', DECODE (NVL (PRDESCDETL.PDN_HOURRATE, 0),0, "
                ' With an insurance serial the fallback is the scheme's IP rate: an active-status
                ' 'N' scheme falls back to PDN_RATE when its rate is 0, any other status keeps its
                ' rate even if 0, and a missing scheme row falls back to PDN_RATE.
                If InsSlno.Trim.Length > 0 Then
                    query &= "  NVL( "
                    query &= "  (SELECT "
                    query &= "    CASE "
                    query &= "      WHEN NVL(SC_STATUS,'N') ='N' "
                    query &= "      THEN "
                    query &= "        CASE "
                    query &= "          WHEN NVL(SCN_IPRATE, 0)=0 "
                    query &= "          THEN NVL(PRODESCRIPTION.PDN_RATE,0) "
                    query &= "          ELSE SCN_IPRATE "
                    query &= "        END "
                    query &= "      ELSE NVL(SCN_IPRATE,0) "
                    query &= "    END "
                    query &= "  FROM SCHEMEIP "
                    query &= "      WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    query &= "      AND rc_code   =IPSUROTHR.RC_CODE"
                    query &= "      AND sc_code   =?"
                    ' This ScCode value is added only in this branch, so it is the first
                    ' positional value of the scheme query when InsSlno is given.
                    myOracleCommand.Parameters.AddWithValue("?", ScCode.Trim)
                    query &= "      AND SCC_MHCODE=IPSUROTHR.SRC_MHCODE"
                    query &= "    ),NVL(PRODESCRIPTION.PDN_RATE,0)), "
                Else
                    ' Without an insurance serial the fallback hour rate is the procedure's base
                    ' PDN_RATE.
                    query &= "     NVL (PRODESCRIPTION.PDN_RATE, 0), "
                End If
                query &= "                                       NVL (PRDESCDETL.PDN_HOURRATE, 0)), "
                query &= "                          0), "
                query &= "                  0) "
                query &= "                  AS HRRATE, "
                ' NORMRATE: a non-zero scheme IP rate for this procedure, hospital, scheme and
                ' room category is used directly; a missing or zero rate falls back to percentage
                ' or detail-amount pricing.
                query &= "               CASE (nvl((SELECT NVL (SCHEMEIP.SCN_IPRATE , 0) "
                query &= "                       FROM SCHEMEIP "
                query &= "                      WHERE     SCHEMEIP.PD_CODE = IPSUROTHR.PD_CODE "
                query &= "                            AND SCHEMEIP.SCC_MHCODE = IPSUROTHR.SRC_MHCODE "
                query &= "                            AND SCHEMEIP.SC_CODE = ? and IPSUROTHR.RC_CODE = SCHEMEIP.RC_CODE),0)) "
                myOracleCommand.Parameters.AddWithValue("?", ScCode.Trim)
                query &= "                  WHEN 0 "
                query &= "                  THEN "
                query &= "                     CASE NVL (IPSUROTHR.SRN_OPERPER, 0) "
                query &= "                        WHEN 0 "
                query &= "                        THEN "
                ' With no operation percentage the detail amount is used; both arms yield
                ' NVL(PDN_AMOUNT, 0), so a missing detail row gives 0, not PDN_RATE.
                query &= "                           CASE NVL (PRDESCDETL.PDN_AMOUNT, 0) "
                query &= "                              WHEN 0 THEN NVL (PRDESCDETL.PDN_AMOUNT, 0) "
                query &= "                              ELSE NVL (PRDESCDETL.PDN_AMOUNT, 0) "
                query &= "                           END "
                query &= "                        ELSE "
                query &= "                           ( (NVL (IPSUROTHR.SRN_OPERPER, 0) "
                query &= "                              *  "
                ' A caller-supplied operation fee is bound as the base of the percentage; e.g. 25
                ' percent of 8000 gives NORMRATE 2000.
                If Not operationfees = "" Then
                    query &= "   ?    "
                    myOracleCommand.Parameters.AddWithValue("?", operationfees)
                Else
                    ' Without a supplied fee the base is the scheme's operation amount for this
                    ' service, hospital, scheme and room category, or 0 when absent, which makes
                    ' NORMRATE 0.
                    query &= "                               nvl((SELECT NVL (SRN_AMOUNT, 0) "
                    query &= "                                   FROM SUROPERATIONSCHEME "
                    query &= "                                  WHERE SR_CODE = IPSUROTHR.SR_CODE "
                    query &= "                                        AND SUROPERATIONSCHEME.SRC_MHCODE = "
                    query &= "                                               IPSUROTHR.SRC_MHCODE "
                    query &= "                                        AND SUROPERATIONSCHEME.SC_CODE = "
                    query &= "                                               ? and IPSUROTHR.RC_CODE = SUROPERATIONSCHEME.RC_CODE  ),0) "
                    myOracleCommand.Parameters.AddWithValue("?", ScCode.Trim)
                End If
                query &= "                            / 100)) "
                query &= "                     END "
                query &= "                  ELSE "
                query &= "                     nvl((SELECT NVL (SCHEMEIP.SCN_IPRATE , 0) "
                query &= "                        FROM SCHEMEIP "
                query &= "                       WHERE     SCHEMEIP.PD_CODE = IPSUROTHR.PD_CODE "
                query &= "                             AND SCHEMEIP.SCC_MHCODE = IPSUROTHR.SRC_MHCODE "
                query &= "                             AND SCHEMEIP.SC_CODE = ? and IPSUROTHR.RC_CODE = SCHEMEIP.RC_CODE),0) "
                myOracleCommand.Parameters.AddWithValue("?", ScCode.Trim)
                query &= "               END "
                query &= "                  AS NORMRATE, "
                query &= "               0 Saved, "
                query &= "               0 Removed, "
                ' Co-pay percent comes from the patient's insurance record when InsSlno is given,
                ' otherwise from the scheme row, defaulting to 0 either way.
                If InsSlno.Trim.Length > 0 Then
                    query &= " NVL((SELECT IP_COPAYMENTPER FROM PATINSURANCE WHERE INS_SLNO=?),0) "
                    myOracleCommand.Parameters.AddWithValue("?", InsSlno)
                Else
                    query &= "               nvl((SELECT NVL (SCHEMEIP.SCN_COPAYPER, 0) "
                    query &= "                  FROM SCHEMEIP "
                    query &= "                 WHERE     SCHEMEIP.PD_CODE = IPSUROTHR.PD_CODE "
                    query &= "                       AND SCHEMEIP.SCC_MHCODE = IPSUROTHR.SRC_MHCODE "
                    query &= "                       AND SCHEMEIP.SC_CODE = ? and IPSUROTHR.RC_CODE = SCHEMEIP.RC_CODE),0) "
                    myOracleCommand.Parameters.AddWithValue("?", ScCode.Trim)
                End If
                query &= "                  COPAYPER, "
                query &= "               NVL (PRODESCRIPTION.PDC_MINHOUR, 0) MinHr, "
                ' Inner DISCOUNT is the scheme discount percent applied to the scheme operation
                ' amount; the outer query does not project this column and returns its own
                ' recomputed Discount instead.
                query &= "               ( ( nvl((SELECT NVL (SCHEMEIP.SCN_DISCOUNTPER, 0) "
                query &= "                      FROM SCHEMEIP "
                query &= "                     WHERE     SCHEMEIP.PD_CODE = IPSUROTHR.PD_CODE "
                query &= "                           AND SCHEMEIP.SCC_MHCODE = IPSUROTHR.SRC_MHCODE "
                query &= "                           AND SCHEMEIP.SC_CODE = ? and IPSUROTHR.RC_CODE = SCHEMEIP.RC_CODE),0) "
                myOracleCommand.Parameters.AddWithValue("?", ScCode.Trim)
                query &= "                  * nvl((SELECT NVL (SRN_AMOUNT, 0) "
                query &= "                       FROM SUROPERATIONSCHEME "
                query &= "                      WHERE SR_CODE = IPSUROTHR.SR_CODE "
                query &= "                            AND SUROPERATIONSCHEME.SRC_MHCODE = "
                query &= "                                   IPSUROTHR.SRC_MHCODE "
                query &= "                            AND SUROPERATIONSCHEME.SC_CODE = ? and IPSUROTHR.RC_CODE = SUROPERATIONSCHEME.RC_CODE ),0)) "
                myOracleCommand.Parameters.AddWithValue("?", ScCode.Trim)
                query &= "                / 100) "
                query &= "                  DISCOUNT, "
                ' DiscPercent is the raw scheme discount percentage that the outer Discount and
                ' Amount expressions use.
                query &= "               nvl((SELECT NVL (SCHEMEIP.SCN_DISCOUNTPER, 0) "
                query &= "                  FROM SCHEMEIP "
                query &= "                 WHERE     SCHEMEIP.PD_CODE = IPSUROTHR.PD_CODE "
                query &= "                       AND SCHEMEIP.SCC_MHCODE = IPSUROTHR.SRC_MHCODE "
                query &= "                       AND SCHEMEIP.SC_CODE = ? and IPSUROTHR.RC_CODE = SCHEMEIP.RC_CODE),0) "
                myOracleCommand.Parameters.AddWithValue("?", ScCode.Trim)
                query &= "                  DiscPercent, "
                query &= "               0 pk, "
                ' INSURED is 1 when at least one SCHEMEIP row covers this procedure, hospital,
                ' scheme and room category, and 0 when none does.
                query &= "      decode(   nvl(     ( SELECT count(*) "
                query &= "                  FROM SCHEMEIP "
                query &= "                 WHERE     SCHEMEIP.PD_CODE = IPSUROTHR.PD_CODE "
                query &= "                       AND SCHEMEIP.SCC_MHCODE = IPSUROTHR.SRC_MHCODE "
                query &= "                       AND SCHEMEIP.SC_CODE = ? and IPSUROTHR.RC_CODE = SCHEMEIP.RC_CODE   ),0),0,0,1) INSURED, "
                myOracleCommand.Parameters.AddWithValue("?", ScCode.Trim)
                ' SchemeRate repeats the scheme IP rate so the outer query can decide whether to
                ' show OPERATIONPER.
                query &= "        nvl((SELECT NVL (SCHEMEIP.SCN_IPRATE , 0) "
                query &= "                       FROM SCHEMEIP "
                query &= "                      WHERE     SCHEMEIP.PD_CODE = IPSUROTHR.PD_CODE "
                query &= "                            AND SCHEMEIP.SCC_MHCODE = IPSUROTHR.SRC_MHCODE "
                query &= "                            AND SCHEMEIP.SC_CODE = ? and IPSUROTHR.RC_CODE = SCHEMEIP.RC_CODE),0) SchemeRate, "
                myOracleCommand.Parameters.AddWithValue("?", ScCode.Trim)
                query &= "           NVL( "
                query &= "           (SELECT NVL(PDC_RATEDIT,'N') "
                query &= "           FROM PRODESCRIPTION_MULTI "
                query &= "           WHERE PRODESCRIPTION_MULTI.PD_CODE=PRODESCRIPTION.PD_CODE "
                query &= "           AND PRODESCRIPTION_MULTI.MH_CODE  =IPSUROTHR.SRC_MHCODE "
                query &= "           ),'N') RATEEDIT , "
                query &= "          TAX.TX_CODE,  "
                query &= "        TAX.TXC_DESC,   "
                query &= "        nvl( TAX.TXN_SALPER , 0)   TXN_SALPER , NVL(PRODESCRIPTION_MULTI.PDN_TAXSPLITPER , 0) SRN_TAXSPLITPER  "
                ' PRDESCDETL and TAX are outer-joined, so a missing detail or tax row leaves
                ' nulls, but PRODESCRIPTION_MULTI is inner-joined, so a procedure with no row for
                ' this hospital is dropped.
                query &= "          FROM IPSUROTHR, PRDESCDETL, PRODESCRIPTION , PRODESCRIPTION_MULTI , TAX "
                query &= "         WHERE     IPSUROTHR.PD_CODE = PRDESCDETL.PD_CODE(+) "
                query &= "               AND IPSUROTHR.SRC_MHCODE = PRDESCDETL.PDC_MHCODE(+) "
                query &= "                              AND IPSUROTHR.RC_CODE = PRDESCDETL.RC_CODE(+)  "
                query &= "               AND IPSUROTHR.PD_CODE = PRODESCRIPTION.PD_CODE(+) "
                query &= "          AND PRODESCRIPTION_MULTI.PD_CODE=PRODESCRIPTION.PD_CODE "
                query &= "               AND PRODESCRIPTION_MULTI.PDC_TAXCODE = TAX.TX_CODE(+)"
                query &= "               AND IPSUROTHR.SRC_MHCODE = PRODESCRIPTION_MULTI.MH_CODE"
                ' The last three values fill the service, hospital and room-category filters, in
                ' that order, after all the subquery markers above.
                query &= "               AND IPSUROTHR.SR_CODE = ? "
                myOracleCommand.Parameters.AddWithValue("?", SrCode.Trim)
                query &= "               AND IPSUROTHR.SRC_MHCODE = ?    and IPSUROTHR.RC_CODE=?) "
                myOracleCommand.Parameters.AddWithValue("?", HoCode.Trim)
                myOracleCommand.Parameters.AddWithValue("?", RoomCatCode.Trim)
            Else
                ' Plain branch: no scheme or package, rates come from PRDESCDETL and
                ' PRODESCRIPTION, and co-pay, discount and insured are fixed at 0.
                query = " SELECT PD_CODE, "
                query &= "       PROCEDURENAME, "
                query &= "       SR_CODE, "
                query &= "       QTY, "
                query &= "       OPERATIONPER, "
                query &= "       PDC_HOUR, "
                query &= "       EQUIPMENT, "
                query &= "      nvl(HRRATE,0) HRRATE, "
                query &= "       nvl(NORMRATE,0) NORMRATE, "
                ' Amount uses the hourly rate only for hourly equipment; otherwise it is QTY times
                ' NORMRATE, with null results turned into 0.
                query &= "      nvl( DECODE ( "
                query &= "          NVL (EQUIPMENT, 'N'), "
                query &= "          'Y', DECODE (NVL (PDC_HOUR, 'N'), "
                query &= "                       'Y', (QTY * HRRATE), "
                query &= "                       (QTY * NORMRATE)), "
                query &= "          (QTY * NORMRATE)) ,0)"
                ' The constant columns mirror those of the scheme branch so both plain and scheme
                ' results carry the same fields.
                query &= "          Amount ,0 COPAYPER, Saved,Removed,MinHr,0 DISCOUNT,0 pk,0 INSURED, '' ""FROM"" ,'' ""TO"" ,'' HOURS,RATEEDIT ,  TX_CODE  TXCODE,TXC_DESC TXDEC,TXN_SALPER TXPER , 0 TOTTAX , 0 tottaxch , 0 tottaxcr , SRN_TAXSPLITPER  "
                query &= "  FROM (SELECT IPSUROTHR.PD_CODE, "
                query &= "               PRODESCRIPTION.PDC_DESC PROCEDURENAME, "
                query &= "               IPSUROTHR.SR_CODE, "
                query &= "               IPSUROTHR.SRN_QTY QTY, "
                query &= "               NVL (IPSUROTHR.SRN_OPERPER, 0) OPERATIONPER, "
                query &= "               NVL (PRODESCRIPTION.PDC_HOUR, 'N') PDC_HOUR, "
                query &= "               NVL (PRODESCRIPTION.EQUIPMENT, 'N') EQUIPMENT, "
                ' Same hourly rule as the scheme branch, but the fallback for a zero detail hour
                ' rate is always the base PDN_RATE.
                query &= "               DECODE ( "
                query &= "                  NVL (PRODESCRIPTION.EQUIPMENT, 'N'), "
                query &= "                  'Y', DECODE ( "
                query &= "                          NVL (PRODESCRIPTION.PDC_HOUR, 'N'), "
                query &= "                          'Y', DECODE (NVL (PRDESCDETL.PDN_HOURRATE, 0), "
                query &= "                                       0, NVL (PRODESCRIPTION.PDN_RATE, 0), "
                query &= "                                       NVL (PRDESCDETL.PDN_HOURRATE, 0)), "
                query &= "                          0), "
                query &= "                  0) "
                query &= "                  AS HRRATE, "
                ' No operation percentage: detail amount if non-zero, else base rate. With a
                ' percentage: percentage of the fee, e.g. 25 of 8000 = 2000, and if that comes to
                ' 0 the same detail-amount or base-rate fallback applies.
                query &= " DECODE ( "
                query &= "                  NVL (IPSUROTHR.SRN_OPERPER, 0), "
                query &= "                  0, DECODE (NVL (PRDESCDETL.PDN_AMOUNT, 0), "
                query &= "                             0, NVL (PRODESCRIPTION.PDN_RATE, 0), "
                query &= "                             NVL (PRDESCDETL.PDN_AMOUNT, 0)), "
                query &= "                  DECODE ( "
                query &= "                     NVL ( "
                query &= "                        ( (NVL (IPSUROTHR.SRN_OPERPER, 0) "
                ' The fee appears twice in this expression, so it is added twice, once per marker,
                ' in text order.
                If Not operationfees = "" Then
                    query &= "                           * ?) "
                    myOracleCommand.Parameters.AddWithValue("?", operationfees)
                    query &= "                         / 100), "
                    query &= "                        0), "
                    query &= "                     0, (DECODE (NVL (PRDESCDETL.PDN_AMOUNT, 0), "
                    query &= "                                 0, NVL (PRODESCRIPTION.PDN_RATE, 0), "
                    query &= "                                 NVL (PRDESCDETL.PDN_AMOUNT, 0))), NVL ( ( (NVL (IPSUROTHR.SRN_OPERPER, 0) * ? ) / 100), 0))) "
                    myOracleCommand.Parameters.AddWithValue("?", operationfees)
                    query &= "                  AS NORMRATE, "
                Else
                    ' Without a supplied fee the base is SUROPERATION's amount from the outer
                    ' join, 0 when no row matches.
                    query &= "                           * NVL (SUROPERATION.SRN_AMOUNT, 0)) "
                    query &= "                         / 100), "
                    query &= "                        0), "
                    query &= "                     0, (DECODE (NVL (PRDESCDETL.PDN_AMOUNT, 0), "
                    query &= "                                 0, NVL (PRODESCRIPTION.PDN_RATE, 0), "
                    query &= "                                 NVL (PRDESCDETL.PDN_AMOUNT, 0))), NVL ( ( (NVL (IPSUROTHR.SRN_OPERPER, 0) * NVL (SUROPERATION.SRN_AMOUNT, 0)) / 100), 0))) "
                    query &= "                  AS NORMRATE, "
                End If
                query &= "                 0 Saved,0 Removed,nvl(PRODESCRIPTION.PDC_MINHOUR,0) MinHr,  "
                query &= "           NVL( "
                query &= "           (SELECT NVL(PDC_RATEDIT,'N') "
                query &= "           FROM PRODESCRIPTION_MULTI "
                query &= "           WHERE PRODESCRIPTION_MULTI.PD_CODE=PRODESCRIPTION.PD_CODE "
                query &= "           AND PRODESCRIPTION_MULTI.MH_CODE  =IPSUROTHR.SRC_MHCODE "
                query &= "           ),'N') RATEEDIT ,  "
                query &= "          TAX.TX_CODE,  "
                query &= "        TAX.TXC_DESC,   "
                query &= "        nvl( TAX.TXN_SALPER , 0)   TXN_SALPER , NVL(PRODESCRIPTION_MULTI.PDN_TAXSPLITPER , 0) SRN_TAXSPLITPER  "
                ' SUROPERATION and PRDESCDETL are outer-joined on service, room category and
                ' hospital, while PRODESCRIPTION and PRODESCRIPTION_MULTI are required.
                query &= "          FROM IPSUROTHR, "
                query &= "               SUROPERATION, "
                query &= "               PRDESCDETL, "
                query &= "               PRODESCRIPTION ,PRODESCRIPTION_MULTI , TAX "
                query &= "         WHERE     IPSUROTHR.SR_CODE = SUROPERATION.SR_CODE(+) "
                query &= "               AND IPSUROTHR.RC_CODE = SUROPERATION.RC_CODE(+) "
                query &= "          AND PRODESCRIPTION_MULTI.PD_CODE=PRODESCRIPTION.PD_CODE "
                query &= "               AND PRODESCRIPTION_MULTI.PDC_TAXCODE = TAX.TX_CODE(+)"
                query &= "               AND IPSUROTHR.SRC_MHCODE = PRODESCRIPTION_MULTI.MH_CODE"
                query &= "               AND IPSUROTHR.SRC_MHCODE = SUROPERATION.SRC_MHCODE(+) "
                query &= "               AND IPSUROTHR.PD_CODE = PRDESCDETL.PD_CODE(+) "
                query &= "               AND IPSUROTHR.RC_CODE = PRDESCDETL.RC_CODE(+) "
                query &= "               AND IPSUROTHR.SRC_MHCODE = PRDESCDETL.PDC_MHCODE(+) "
                query &= "               AND IPSUROTHR.PD_CODE = PRODESCRIPTION.PD_CODE "
                ' The trailing filters bind service, room category and hospital in that order, the
                ' reverse of the hospital and room-category order used in the scheme branch.
                query &= "               AND IPSUROTHR.SR_CODE = ? "
                myOracleCommand.Parameters.AddWithValue("?", SrCode.Trim)
                query &= "               AND IPSUROTHR.RC_CODE = ? "
                myOracleCommand.Parameters.AddWithValue("?", RoomCatCode.Trim)
                query &= "               AND IPSUROTHR.SRC_MHCODE = ?) "
                myOracleCommand.Parameters.AddWithValue("?", HoCode.Trim)
            End If
            ' The text is assigned only now, after every marker and value has been appended in
            ' matching order.
            myOracleCommand.CommandText = query
            ' DataTable.Load builds columns from the reader's schema, so the result's column names
            ' are the SQL aliases above.
            Dim OraDDR As OleDb.OleDbDataReader = myOracleCommand.ExecuteReader
            Using OraDDR
                dt.Load(OraDDR)
            End Using
            Return dt
        Catch ex As Exception
            ' Logs the method name, message and the current web request's raw URL, so this path
            ' relies on an HTTP request context being present.
            myConnectionString.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on failure and must check for it.
            Return Nothing
        Finally
            ' Runs on success and failure alike; the reader was already closed by the Using block
            ' before the table was returned.
            myOracleCommand.Dispose()
            myOleConnection.Dispose()
        End Try
    End Function

End Class
