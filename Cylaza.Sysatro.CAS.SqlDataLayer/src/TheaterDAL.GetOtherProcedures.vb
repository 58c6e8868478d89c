' Builds and runs one Oracle query through OleDb that lists up to 50 active procedures of category
' type 'O' whose description contains the search text, together with their rate, tax, scheme and
' insurance figures. The session's HoCode scopes the per-site lookups. A non-blank rcCode selects
' the PRDESCDETL/SCHEMEIP tables, and a blank one selects OPPRDESCDETL/SCHEMEOP. scCode decides
' whether the scheme columns are computed or filled with constants, and insured chooses between
' patient-insurance and scheme copay. SQL text and positional parameters are appended side by
' side, and the result is a DataTable, or Nothing after a logged failure.
Imports System.Data
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.CoreComponent
Imports System.Web

Partial Public Class TheaterDAL
    ''' <summary>
    ''' Every branch yields the same column set: procedure fields, RATEEDIT, four tax columns, Rate,
    ''' rate1, copayper, Discper, insstatus and ApprovalReq. Oracle folds unquoted aliases to upper
    ''' case, so the mixed casing of aliases in the SQL text does not change the returned column
    ''' names.
    ''' </summary>
    Public Function GetOtherProcedures(Optional ByVal SearchVal As String = "", Optional ByVal SelProcID As String = "", Optional ByVal rcCode As String = "", Optional ByVal scCode As String = "", Optional ByVal insured As String = "N", Optional ByVal insno As String = "") As System.Data.DataTable
        ' These are created before the Try so the Finally block can dispose the command and
        ' connection on every path. AppSettings supplies both the connection string and the error
        ' log writer.
        Dim dt As New DataTable
        Dim ap As New AppSettings
        ' OleDb binds "?" placeholders by position, not by name, so AddWithValue calls must follow
        ' the order in which placeholders appear in the final text. Any new placeholder needs its
        ' parameter added at the same point in the build.
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim con As New System.Data.OleDb.OleDbConnection

        Try
            con.ConnectionString = ap.GetConnectionString
            con.Open()
            cmd.Connection = con

            ' The value is read once and bound into every site-scoped subquery. When the session
            ' has no HoCode, DBNull is sent, and a comparison with NULL is never true, so each
            ' MH_CODE-filtered lookup falls back to its NVL default: for example RATEEDIT becomes
            ' 'N' and TAXPER 0.
            Dim hoCode As Object = If(HttpContext.Current.Session("HoCode"), DBNull.Value)

            Dim strSQL As String = ""

            ' NVL turns NULL flags into 'N' and a NULL PDC_MINHOUR into 0, so the CASE and DECODE
            ' tests further down only ever see concrete values.
            strSQL = "  SELECT PRODESCRIPTION.PD_CODE, "
            strSQL = strSQL & "         PRODESCRIPTION.PDC_DESC, "
            strSQL = strSQL & "         PRODESCRIPTION.PDC_ALIAS, "
            strSQL = strSQL & "         PRODESCRIPTION.PDN_RATE, "
            strSQL = strSQL & "         PROCATEGORY.PC_CODE, "
            strSQL = strSQL & "         NVL (PDC_HOUR, 'N') PDC_HOUR, "
            strSQL = strSQL & "         NVL (PDC_MINHOUR, 0) PDC_MINHOUR, "
            strSQL = strSQL & "         NVL (EQUIPMENT, 'N') EQUIPMENT,NVL(PRODESCRIPTION.CPT_CODE,'') CPT_CODE, "
            ' The per-site rate-edit flag comes from PRODESCRIPTION_MULTI, and the outer NVL makes
            ' it 'N' when no row exists for this procedure and site. A scalar subquery must find
            ' at most one row; otherwise Oracle raises an error, which is logged, and Nothing is
            ' returned.
            strSQL = strSQL & "         NVL((SELECT NVL(PDC_RATEDIT,'N') FROM PRODESCRIPTION_MULTI WHERE PRODESCRIPTION_MULTI.PD_CODE=PRODESCRIPTION.PD_CODE AND PRODESCRIPTION_MULTI.MH_CODE=?),'N') RATEEDIT, "
            cmd.Parameters.AddWithValue("?", hoCode)

            ' Each of the four tax columns repeats the same PRODESCRIPTION_MULTI-to-TAX lookup for
            ' this site. The (+) makes TAX an Oracle outer join, so a site row whose tax code has
            ' no TAX row still matches. Its TAX fields are then NULL and replaced by the NVL
            ' default.
            strSQL = strSQL & "  NVL( (SELECT TAX.TXC_DESC"
            strSQL = strSQL & "     FROM PRODESCRIPTION_MULTI, TAX"
            strSQL = strSQL & "     WHERE PRODESCRIPTION_MULTI.PD_CODE = PRODESCRIPTION.PD_CODE"
            strSQL = strSQL & "  AND PRODESCRIPTION_MULTI.PDC_TAXCODE = TAX.TX_CODE(+)"
            strSQL = strSQL & " AND PRODESCRIPTION_MULTI.MH_CODE  = ?"
            cmd.Parameters.AddWithValue("?", hoCode)
            strSQL = strSQL & "  ) , '') taxdesc ,"

            strSQL = strSQL & " NVL( (SELECT TAX.TXN_SALPER"
            strSQL = strSQL & "            FROM PRODESCRIPTION_MULTI, TAX "
            strSQL = strSQL & "          WHERE PRODESCRIPTION_MULTI.PD_CODE = PRODESCRIPTION.PD_CODE"
            strSQL = strSQL & " AND PRODESCRIPTION_MULTI.PDC_TAXCODE = TAX.TX_CODE(+)"
            strSQL = strSQL & "  AND PRODESCRIPTION_MULTI.MH_CODE  = ? "
            cmd.Parameters.AddWithValue("?", hoCode)
            strSQL = strSQL & "  ) , 0) TAXPER , "

            ' The split percentage is read from PRODESCRIPTION_MULTI itself. It is therefore
            ' filled whenever a site row exists, even when the tax code finds no TAX row.
            strSQL = strSQL & "         NVL( "
            strSQL = strSQL & "  (SELECT PRODESCRIPTION_MULTI.PDN_TAXSPLITPER "
            strSQL = strSQL & "           FROM PRODESCRIPTION_MULTI, "
            strSQL = strSQL & "           TAX "
            strSQL = strSQL & "         WHERE PRODESCRIPTION_MULTI.PD_CODE = PRODESCRIPTION.PD_CODE "
            strSQL = strSQL & "  AND PRODESCRIPTION_MULTI.PDC_TAXCODE = TAX.TX_CODE(+) "
            strSQL = strSQL & "  AND PRODESCRIPTION_MULTI.MH_CODE     = ? "
            cmd.Parameters.AddWithValue("?", hoCode)
            strSQL = strSQL & "  ) , 0) SRN_TAXSPLITPER , "

            strSQL = strSQL & " NVL( (SELECT TAX.TX_CODE"
            strSQL = strSQL & "           FROM PRODESCRIPTION_MULTI, TAX "
            strSQL = strSQL & "            WHERE PRODESCRIPTION_MULTI.PD_CODE = PRODESCRIPTION.PD_CODE"
            strSQL = strSQL & "   AND PRODESCRIPTION_MULTI.PDC_TAXCODE = TAX.TX_CODE(+)"
            strSQL = strSQL & " AND PRODESCRIPTION_MULTI.MH_CODE  = ? "
            cmd.Parameters.AddWithValue("?", hoCode)
            strSQL = strSQL & " ) , '') TAXCODE ,"

            ' A non-blank rcCode selects lookups keyed by rc_code (PRDESCDETL, SCHEMEIP), and a
            ' blank one takes the Else branch with OPPRDESCDETL and SCHEMEOP. If rcCode is
            ' Nothing, Trim throws, and the Catch returns Nothing.
            If rcCode.Trim.Length > 0 Then
                ' For non-equipment items, Rate is the PRDESCDETL amount for this rc_code, or
                ' PDN_RATE when that amount is 0. With PDN_RATE 500, an amount of 0 gives 500 and
                ' an amount of 650 gives 650. With no PRDESCDETL row, DECODE matches nothing and
                ' returns the second subquery, also NULL, so the outer NVL yields 0, not PDN_RATE.
                ' Equipment items use PDN_RATE unless PDC_HOUR is set, in which case they use the
                ' hourly rate for this rc_code.
                strSQL = strSQL & "     nvl(    DECODE ( "
                strSQL = strSQL & "            NVL (EQUIPMENT, 'N'), "
                strSQL = strSQL & "            'N', DECODE ( "
                strSQL = strSQL & "                    (SELECT NVL (pdn_amount, 0) "
                strSQL = strSQL & "                       FROM PRDESCDETL "
                strSQL = strSQL & "                      WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                strSQL = strSQL & "                            AND rc_code = ?), "
                ' The Rate lookups bind the trimmed rcCode, while the rate1 and scheme lookups
                ' below bind rcCode exactly as passed.
                cmd.Parameters.AddWithValue("?", rcCode.Trim())
                strSQL = strSQL & "                    0, NVL (pdn_rate, 0), "
                strSQL = strSQL & "                    (SELECT NVL (pdn_amount, 0) "
                strSQL = strSQL & "                       FROM PRDESCDETL "
                strSQL = strSQL & "                      WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                strSQL = strSQL & "                            AND rc_code = ?)), "
                cmd.Parameters.AddWithValue("?", rcCode.Trim())
                strSQL = strSQL & "            DECODE ( "
                strSQL = strSQL & "               NVL (PDC_HOUR, 'N'), "
                strSQL = strSQL & "               'N', NVL (pdn_rate, 0), "
                strSQL = strSQL & "               (SELECT NVL (PDN_HOURRATE, 0) "
                strSQL = strSQL & "                  FROM PRDESCDETL "
                strSQL = strSQL & "                 WHERE pd_Code = PRODESCRIPTION.PD_CODE AND rc_code = ?))) ,0)"
                cmd.Parameters.AddWithValue("?", rcCode.Trim())
                strSQL = strSQL & "            Rate, "
                ' VB compares Nothing as equal to "", so a Nothing scCode also takes the Else
                ' branch with constant scheme columns.
                If scCode <> "" Then
                    ' For hourly items, rate1 is the PRDESCDETL hourly rate for this site and
                    ' rc_code. No NVL wraps it, so rate1 is NULL when no such row exists.
                    strSQL = strSQL & "CASE "
                    strSQL = strSQL & "WHEN NVL (PDC_HOUR,'N')='Y' THEN "
                    strSQL = strSQL & "  (SELECT NVL (PDN_HOURRATE, 0) "
                    strSQL = strSQL & "  FROM PRDESCDETL "
                    strSQL = strSQL & "    WHERE PDC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "  AND pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "  AND rc_code   =?"
                    cmd.Parameters.AddWithValue("?", rcCode)
                    strSQL = strSQL & "  ) "
                    ' Non-hourly items take the SCHEMEIP inpatient rate when it is non-zero, then
                    ' the PRDESCDETL hourly rate when that is non-zero, then PDN_RATE. With scheme
                    ' rate 0, hourly rate 0 and PDN_RATE 400, rate1 is 400; with scheme rate 0 and
                    ' hourly rate 120, it is 120. Missing rows count as 0 through the NVL
                    ' wrappers.
                    strSQL = strSQL & "WHEN NVL (PDC_HOUR, 'N')='N' THEN "
                    strSQL = strSQL & "  CASE "
                    strSQL = strSQL & "  WHEN NVL( "
                    strSQL = strSQL & "    (SELECT NVL (SCN_IPRATE, 0) "
                    strSQL = strSQL & "    FROM SCHEMEIP "
                    strSQL = strSQL & "    WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND rc_code   =?"
                    cmd.Parameters.AddWithValue("?", rcCode)
                    strSQL = strSQL & "    AND sc_code   =? "
                    cmd.Parameters.AddWithValue("?", scCode)
                    strSQL = strSQL & "    AND SCC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "    ),0)          =0 THEN "
                    strSQL = strSQL & "    CASE "
                    strSQL = strSQL & "    WHEN NVL( "
                    strSQL = strSQL & "      (SELECT NVL (PDN_HOURRATE, 0) "
                    strSQL = strSQL & "      FROM PRDESCDETL "
                    strSQL = strSQL & "      WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "      AND rc_code   =?"
                    cmd.Parameters.AddWithValue("?", rcCode)
                    strSQL = strSQL & "    AND PDC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "      ),0)          =0 THEN "
                    strSQL = strSQL & "      NVL(PDN_RATE,0) "
                    strSQL = strSQL & "    ELSE "
                    strSQL = strSQL & "      (SELECT NVL (PDN_HOURRATE, 0) "
                    strSQL = strSQL & "      FROM PRDESCDETL "
                    strSQL = strSQL & "      WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "      AND rc_code   =?"
                    cmd.Parameters.AddWithValue("?", rcCode)
                    strSQL = strSQL & "    AND PDC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "      ) "
                    strSQL = strSQL & "    END "
                    strSQL = strSQL & "  ELSE "
                    strSQL = strSQL & "    (SELECT NVL (SCN_IPRATE, 0) "
                    strSQL = strSQL & "    FROM SCHEMEIP "
                    strSQL = strSQL & "    WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND rc_code   =?"
                    cmd.Parameters.AddWithValue("?", rcCode)
                    strSQL = strSQL & "    AND sc_code   =?"
                    cmd.Parameters.AddWithValue("?", scCode)
                    strSQL = strSQL & "    AND SCC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "    ) "
                    strSQL = strSQL & "  END "
                    ' This branch is reached only when PDC_HOUR holds a value other than 'Y' or
                    ' 'N', since NVL has already turned NULL into 'N'.
                    strSQL = strSQL & "ELSE "
                    ' For insured patients, a scheme row with status 'N' uses its IP rate, or
                    ' PDN_RATE when that rate is 0. A status-'Y' row keeps its IP rate even when
                    ' it is 0. With no scheme row at all, the outer NVL falls back to PDN_RATE.
                    ' Uninsured patients get PDN_RATE directly.
                    If insured = "Y" Then
                        strSQL = strSQL & "NVL( "
                        strSQL = strSQL & "(SELECT "
                        strSQL = strSQL & "  CASE "
                        strSQL = strSQL & "    WHEN NVL(SC_STATUS,'N') ='N' "
                        strSQL = strSQL & "    THEN "
                        strSQL = strSQL & "      CASE "
                        strSQL = strSQL & "        WHEN NVL(SCN_IPRATE, 0)=0 "
                        strSQL = strSQL & "        THEN NVL(PRODESCRIPTION.PDN_RATE,0) "
                        strSQL = strSQL & "        ELSE SCN_IPRATE "
                        strSQL = strSQL & "      END "
                        strSQL = strSQL & "    ELSE NVL(SCN_IPRATE,0) "
                        strSQL = strSQL & "  END "
                        strSQL = strSQL & "FROM SCHEMEIP "
                        strSQL = strSQL & "    WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                        strSQL = strSQL & "    AND rc_code   =?"
                        cmd.Parameters.AddWithValue("?", rcCode)
                        strSQL = strSQL & "    AND sc_code   =?"
                        cmd.Parameters.AddWithValue("?", scCode)
                        strSQL = strSQL & "    AND SCC_MHCODE=?"
                        cmd.Parameters.AddWithValue("?", hoCode)
                        strSQL = strSQL & "),NVL(PRODESCRIPTION.PDN_RATE,0)) "
                    Else
                        strSQL = strSQL & "  NVL(PRODESCRIPTION.PDN_RATE,0) "
                    End If
                    strSQL = strSQL & "END "
                    strSQL = strSQL & "AS "
                    strSQL = strSQL & "  rate1,"
                    ' Insured patients take IP_COPAYMENTPER from the PATINSURANCE row keyed by
                    ' insno, and a Nothing insno is bound as an empty string. Others take the
                    ' scheme copay percentage only when the scheme row's status is 'Y', and 0
                    ' otherwise.
                    If insured = "Y" Then

                        strSQL = strSQL & " NVL((SELECT IP_COPAYMENTPER FROM PATINSURANCE WHERE INS_SLNO=?),0) "
                        cmd.Parameters.AddWithValue("?", If(insno, ""))

                    Else

                        strSQL = strSQL & "    NVL("
                        strSQL = strSQL & "     (SELECT NVL(SCN_COPAYPER, 0) "
                        strSQL = strSQL & "                      FROM SCHEMEIP "
                        strSQL = strSQL & "                       WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                        strSQL = strSQL & "     AND rc_code            =?"
                        cmd.Parameters.AddWithValue("?", rcCode)
                        strSQL = strSQL & "     AND sc_code            =?"
                        cmd.Parameters.AddWithValue("?", scCode)
                        strSQL = strSQL & "     AND SCC_MHCODE         =?"
                        cmd.Parameters.AddWithValue("?", hoCode)
                        strSQL = strSQL & "     AND NVL(Sc_Status,'N') ='Y' "
                        strSQL = strSQL & "     ),0) "
                    End If
                    strSQL = strSQL & "AS "
                    strSQL = strSQL & "  COPAYPER,"
                    ' Like the uninsured copay, the discount percentage counts only for a
                    ' status-'Y' scheme row and is 0 when the status differs or no row matches.
                    strSQL = strSQL & " nvl((SELECT NVL(SCN_DISCOUNTPER, 0) "
                    strSQL = strSQL & " FROM SCHEMEIP "
                    strSQL = strSQL & " WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND rc_code   =?"
                    cmd.Parameters.AddWithValue("?", rcCode)
                    strSQL = strSQL & "    AND sc_code   =?"
                    cmd.Parameters.AddWithValue("?", scCode)
                    strSQL = strSQL & "    AND SCC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "     AND nvl(Sc_Status,'N') ='Y' "
                    strSQL = strSQL & " ),0)Discper,"
                    ' insstatus and ApprovalReq report the scheme row's own flags whatever its
                    ' status, defaulting to 'N' when no row matches for this procedure, rc_code,
                    ' scheme and site.
                    strSQL = strSQL & "NVL( "
                    strSQL = strSQL & "(SELECT nvl(Sc_Status,'N') "
                    strSQL = strSQL & " FROM SCHEMEIP "
                    strSQL = strSQL & " WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND rc_code   =?"
                    cmd.Parameters.AddWithValue("?", rcCode)
                    strSQL = strSQL & "    AND sc_code   =?"
                    cmd.Parameters.AddWithValue("?", scCode)
                    strSQL = strSQL & "    AND SCC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "),'N') insstatus, "
                    strSQL = strSQL & "NVL( "
                    strSQL = strSQL & "(SELECT nvl(SC_APPROVALREQ,'N') "
                    strSQL = strSQL & " FROM SCHEMEIP "
                    strSQL = strSQL & " WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND rc_code   =?"
                    cmd.Parameters.AddWithValue("?", rcCode)
                    strSQL = strSQL & "    AND sc_code   =?"
                    cmd.Parameters.AddWithValue("?", scCode)
                    strSQL = strSQL & "    AND SCC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "),'N') ApprovalReq "
                Else
                    ' Without a scheme code, the scheme columns are constants with the same names,
                    ' so callers see one column set either way.
                    strSQL = strSQL & " NVL(PRODESCRIPTION.PDN_RATE,0) rate1,"
                    strSQL = strSQL & " 0 Discper, 0 copayper,'N' insstatus,'N' ApprovalReq "
                End If

            Else

                ' The outpatient Rate uses the same DECODE shape as the inpatient one, but reads
                ' OPPRDESCDETL filtered only by procedure, with no site or rc_code filter and no
                ' parameters. For the scalar subqueries to succeed, that table must hold at most
                ' one row per procedure.
                strSQL = strSQL & "      nvl(   DECODE (NVL (EQUIPMENT, 'N'), "
                strSQL = strSQL & "                 'N', DECODE ( (SELECT NVL (pdn_amount, 0) "
                strSQL = strSQL & "                                  FROM OPPRDESCDETL "
                strSQL = strSQL & "                                 WHERE pd_Code = PRODESCRIPTION.PD_CODE), "
                strSQL = strSQL & "                              0, NVL (pdn_rate, 0), "
                strSQL = strSQL & "                              (SELECT NVL (pdn_amount, 0) "
                strSQL = strSQL & "                                 FROM OPPRDESCDETL "
                strSQL = strSQL & "                                WHERE pd_Code = PRODESCRIPTION.PD_CODE)), "
                strSQL = strSQL & "                 DECODE (NVL (PDC_HOUR, 'N'), "
                strSQL = strSQL & "                         'N', NVL (pdn_rate, 0), "
                strSQL = strSQL & "                         (SELECT NVL (PDN_HOURRATE, 0) "
                strSQL = strSQL & "                            FROM OPPRDESCDETL "
                strSQL = strSQL & "                           WHERE pd_Code = PRODESCRIPTION.PD_CODE))) ,0)"
                strSQL = strSQL & "            Rate, "
                ' The SCHEMEOP lookups match on site and scheme code only. Their placeholder order
                ' is not the same in every subquery, so each parameter is added in the order its
                ' own subquery's text uses.
                If scCode <> "" Then
                    strSQL = strSQL & "CASE "
                    strSQL = strSQL & "WHEN NVL (PDC_HOUR,'N')='Y' THEN "
                    ' For hourly outpatient items, rate1 is the site's OPPRDESCDETL hourly rate
                    ' with no NVL around it, so it is NULL when no row matches.
                    strSQL = strSQL & "  (SELECT NVL (PDN_HOURRATE, 0) "
                    strSQL = strSQL & "  FROM OPPRDESCDETL "
                    strSQL = strSQL & "  WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "  AND PDC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "  ) "
                    ' This follows the inpatient fallback chain using SCN_OPRATE: the scheme rate
                    ' if non-zero, else the site's OPPRDESCDETL hourly rate if non-zero, else
                    ' PDN_RATE.
                    strSQL = strSQL & "WHEN NVL (PDC_HOUR, 'N')='N' THEN "
                    strSQL = strSQL & "  CASE "
                    strSQL = strSQL & "  WHEN NVL( "
                    strSQL = strSQL & "    (SELECT NVL (SCN_OPRATE, 0) "
                    strSQL = strSQL & "    FROM SCHEMEOP "
                    strSQL = strSQL & "    WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND SCC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "    AND sc_code   =? "
                    cmd.Parameters.AddWithValue("?", scCode)
                    strSQL = strSQL & "    ),0)          =0 THEN "
                    strSQL = strSQL & "    CASE "
                    strSQL = strSQL & "    WHEN NVL( "
                    strSQL = strSQL & "      (SELECT NVL (PDN_HOURRATE, 0) "
                    strSQL = strSQL & "      FROM OPPRDESCDETL "
                    strSQL = strSQL & "      WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND PDC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "      ),0)          =0 THEN "
                    strSQL = strSQL & "      NVL(PDN_RATE,0) "
                    strSQL = strSQL & "    ELSE "
                    strSQL = strSQL & "      (SELECT NVL (PDN_HOURRATE, 0) "
                    strSQL = strSQL & "      FROM OPPRDESCDETL "
                    strSQL = strSQL & "      WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND PDC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "      ) "
                    strSQL = strSQL & "    END "
                    strSQL = strSQL & "  ELSE "
                    strSQL = strSQL & "    (SELECT NVL (SCN_OPRATE, 0) "
                    strSQL = strSQL & "    FROM SCHEMEOP "
                    strSQL = strSQL & "    WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND SCC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "    AND sc_code   =?"
                    cmd.Parameters.AddWithValue("?", scCode)
                    strSQL = strSQL & "    ) "
                    strSQL = strSQL & "  END "
                    strSQL = strSQL & "ELSE "
                    ' The insured outpatient rate follows the inpatient rule with SCN_OPRATE. Here
                    ' sc_code precedes SCC_MHCODE in the text, and the parameters are added in
                    ' that order.
                    If insured = "Y" Then
                        strSQL = strSQL & "NVL( "
                        strSQL = strSQL & "(SELECT "
                        strSQL = strSQL & "  CASE "
                        strSQL = strSQL & "    WHEN NVL(SC_STATUS,'N') ='N' "
                        strSQL = strSQL & "    THEN "
                        strSQL = strSQL & "      CASE "
                        strSQL = strSQL & "        WHEN NVL(SCN_OPRATE, 0)=0 "
                        strSQL = strSQL & "        THEN NVL(PRODESCRIPTION.PDN_RATE,0) "
                        strSQL = strSQL & "        ELSE SCN_OPRATE "
                        strSQL = strSQL & "      END "
                        strSQL = strSQL & "    ELSE NVL(SCN_OPRATE,0) "
                        strSQL = strSQL & "  END "
                        strSQL = strSQL & "FROM SCHEMEOP "
                        strSQL = strSQL & "    WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                        strSQL = strSQL & "    AND sc_code   =?"
                        cmd.Parameters.AddWithValue("?", scCode)
                        strSQL = strSQL & "    AND SCC_MHCODE=?"
                        cmd.Parameters.AddWithValue("?", hoCode)
                        strSQL = strSQL & "),NVL(PRODESCRIPTION.PDN_RATE,0)) "
                    Else
                        strSQL = strSQL & "  NVL(PRODESCRIPTION.PDN_RATE,0) "
                    End If
                    strSQL = strSQL & "END "
                    strSQL = strSQL & "AS "
                    strSQL = strSQL & "  rate1,"
                    ' Outpatient copay uses OP_COPAYMENTPER from PATINSURANCE for insured
                    ' patients; otherwise it uses the scheme copay from a status-'Y' SCHEMEOP row,
                    ' defaulting to 0.
                    If insured = "Y" Then
                        strSQL = strSQL & " NVL((SELECT OP_COPAYMENTPER FROM PATINSURANCE WHERE INS_SLNO=?),0) "
                        cmd.Parameters.AddWithValue("?", If(insno, ""))
                    Else
                        strSQL = strSQL & " nvl((SELECT NVL (SCN_COPAYPER, 0) "
                        strSQL = strSQL & " FROM SCHEMEOP "
                        strSQL = strSQL & " WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                        strSQL = strSQL & "    AND SCC_MHCODE=?"
                        cmd.Parameters.AddWithValue("?", hoCode)
                        strSQL = strSQL & "    AND sc_code   =?"
                        cmd.Parameters.AddWithValue("?", scCode)
                        strSQL = strSQL & "     AND nvl(Sc_Status,'N') ='Y' "
                        strSQL = strSQL & " ),0)  "
                    End If

                    strSQL = strSQL & "AS "
                    strSQL = strSQL & "  copayper,"
                    ' The outpatient discount, insstatus and ApprovalReq use the same rules and
                    ' defaults as the inpatient versions above, keyed by site and scheme code.
                    strSQL = strSQL & " nvl((SELECT NVL (SCN_DISCOUNTPER, 0) "
                    strSQL = strSQL & " FROM SCHEMEOP "
                    strSQL = strSQL & " WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND SCC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "    AND sc_code   =?"
                    cmd.Parameters.AddWithValue("?", scCode)
                    strSQL = strSQL & "     AND nvl(Sc_Status,'N') ='Y' "
                    strSQL = strSQL & " ),0) Discper,"
                    strSQL = strSQL & "NVL( "
                    strSQL = strSQL & "(SELECT nvl(Sc_Status,'N') "
                    strSQL = strSQL & " FROM SCHEMEOP "
                    strSQL = strSQL & " WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND SCC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "    AND sc_code   =?"
                    cmd.Parameters.AddWithValue("?", scCode)
                    strSQL = strSQL & "),'N') insstatus, "
                    strSQL = strSQL & "NVL( "
                    strSQL = strSQL & "(SELECT nvl(SC_APPROVALREQ,'N') "
                    strSQL = strSQL & " FROM SCHEMEOP "
                    strSQL = strSQL & " WHERE pd_Code = PRODESCRIPTION.PD_CODE "
                    strSQL = strSQL & "    AND SCC_MHCODE=?"
                    cmd.Parameters.AddWithValue("?", hoCode)
                    strSQL = strSQL & "    AND sc_code   =?"
                    cmd.Parameters.AddWithValue("?", scCode)
                    strSQL = strSQL & "),'N') ApprovalReq "
                Else
                    ' The outpatient path without a scheme code returns the same constant columns
                    ' as the inpatient one, keeping the result shape identical.
                    strSQL = strSQL & " NVL(PRODESCRIPTION.PDN_RATE,0) rate1,"
                    strSQL = strSQL & " 0 Discper,0 copayper,'N' insstatus,'N' ApprovalReq "
                End If

            End If

            ' These are implicit inner joins from procedure to group to category. Procedures
            ' without a matching group or category drop out, as do inactive procedures, inactive
            ' categories and categories of any type other than 'O'.
            strSQL = strSQL & "    FROM PRODESCRIPTION, PROGROUP, PROCATEGORY "
            strSQL = strSQL & "   WHERE     NVL (PRODESCRIPTION.PDC_STATUS, 'N') = 'Y' "
            strSQL = strSQL & "         AND NVL (PROCATEGORY.PCC_STATUS, 'N') = 'Y' "
            strSQL = strSQL & "         AND (PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE) "
            strSQL = strSQL & "         AND (PROCATEGORY.PC_CODE = PROGROUP.PC_CODE) "
            strSQL = strSQL & "         AND PROCATEGORY.PCC_TYPE IN ('O') "
            ' The search text is bound as a parameter and matched anywhere within the description.
            ' A Nothing SearchVal is bound as an empty string.
            strSQL = strSQL & "         AND PRODESCRIPTION.PDC_DESC LIKE '%' || ? || '%' "
            cmd.Parameters.AddWithValue("?", If(SearchVal, ""))
            strSQL = strSQL & "ORDER BY PRODESCRIPTION.PDC_DESC ASC "
            ' Oracle assigns ROWNUM before ORDER BY in the same query block. Wrapping the sorted
            ' query and limiting outside returns the first 50 descriptions in alphabetical order,
            ' not 50 arbitrary rows sorted afterwards.
            strSQL = "SELECT * FROM (" & strSQL & ") WHERE ROWNUM <= 50"

            cmd.CommandText = strSQL
            ' Load reads every row and builds the columns from the reader's schema. The Using
            ' block closes the reader before the table is returned.
            Using reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            ' This logs the class, method, message and request URL. Any failure ends here: a
            ' connection problem, an SQL error such as a scalar subquery returning several rows,
            ' or a Nothing rcCode.
            ap.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell Nothing, meaning failure, apart from an empty DataTable, meaning
            ' no matching procedures.
            Return Nothing
        Finally
            ' This runs after either Return as well, so the command and connection are released on
            ' both success and failure.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
