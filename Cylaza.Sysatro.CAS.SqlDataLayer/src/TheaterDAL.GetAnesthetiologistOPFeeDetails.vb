' Builds one of four Oracle queries for the anaesthetist fee lines of a theatre booking, runs it
' over an OLE DB connection and returns the rows as a DataTable. Direct, PkCode and scCode are
' checked in that order to pick the zero-amount, package, scheme or standard query. Within each
' branch the SQL text and its positional parameters are built side by side in a single pass. The
' three priced queries wrap an inner select that computes each anaesthetist's share in an outer
' select that turns those shares into gross, net and discount columns. The command runs once and
' its reader is loaded into the table, while any exception is logged through AppSettings and
' turned into a Nothing result.
Imports System.Data
Imports System.Data.OleDb
Partial Public Class TheaterDAL


    ''' <summary>
    ''' Returns one row per anaesthetist resource (TBC_TYPE 'AN') on booking tbSlno at MH_CODE.
    ''' Direct must be exactly "Y" (case-sensitive) to take the zero-amount path. Otherwise a
    ''' non-empty PkCode uses package surcharge rates, a non-empty scCode uses scheme rates, and
    ''' anything else uses standard rates. Any failure, including Nothing in a string argument that
    ''' the chosen branch trims, ends in a Nothing result.
    ''' </summary>
    Public Function GetAnesthetiologistOPFeeDetails(ByVal tbSlno As String, ByVal SurgCode As String, ByVal MH_CODE As Object, ByVal AnCode As String, ByVal scCode As String, ByVal insSlno As String, ByVal PkCode As String, ByVal VisitKey As String, Optional ByVal Direct As String = "N") As DataTable
        ' A new AppSettings is created on every call. It provides the connection string used
        ' before Open and the log writer used in Catch.
        Dim appset As New AppSettings
        ' The connection and command are created before Try so that Finally can close and dispose
        ' them on every path, including when Open or query building throws.
        Dim objConnection As OleDbConnection
        Dim objCommand As OleDb.OleDbCommand
        objConnection = New OleDb.OleDbConnection
        objCommand = New OleDb.OleDbCommand
        ' The table has no columns until Load copies the reader's schema into it. It is returned
        ' only from the success path.
        Dim dtTable As New DataTable
        ' Each branch starts the text with a plain assignment and then appends fragments, so
        ' exactly one query is built per call.
        Dim strsql As String = ""

        Try
            ' If reading the connection string or opening the connection fails, control goes
            ' straight to Catch, no query runs, and the caller gets Nothing.
            objConnection.ConnectionString = appset.GetConnectionString
            objConnection.Open()
            ' Parameters are added to this same command while the text is built below, so the
            ' command must not be reused between branches.
            objCommand.Connection = objConnection


            ' OLE DB binds each "?" marker by position, not by the name given to AddWithValue. In
            ' every branch, parameters must be added in the same order their markers appear in the
            ' SQL text.
            If Direct = "Y" Then
                ' This path only identifies who is booked and in which role. Every amount,
                ' discount, copay and tax column is a literal zero.
                strsql = "  SELECT 0 anesthPercent,  "
                ' These are the same names the priced branches compute inside their inner selects.
                ' Here they are returned directly as zeros, with no outer select around them.
                strsql += "      0 anesthPercentAmount,  "
                strsql += "    0 AnesthAmount,  "
                ' A CASE with no ELSE yields null, so a resource type other than these three gets
                ' a null AnesthType. AnesthTypeCode still carries the raw code.
                strsql += "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE')  "
                strsql += "          WHEN 'FIRSTANAS' THEN 'First Anaesthesiologist'  "
                strsql += "          WHEN 'SECONDANAS' THEN 'Second Anaesthesiologist'  "
                strsql += "          WHEN 'NONE' THEN 'None'  "
                strsql += "       END  "
                strsql += "          AS AnesthType,  "
                ' A null TBC_RESOURCETYPE and a stored NONE both come back as the code NONE, so
                ' callers need to test only one value.
                strsql += "       NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') AnesthTypeCode,  "
                ' do_code is the doctor key that the three lookups below correlate on.
                strsql += "       theatbookresourcesdetl.do_code,  "
                ' These scalar subqueries must find at most one row per doctor code, or Oracle
                ' raises an error and the method returns Nothing. When no row is found, the column
                ' is null.
                strsql += "       (SELECT doc_name  "
                strsql += "          FROM doctor  "
                strsql += "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE)  "
                strsql += "          doc_name,  "
                ' specialityName is null when the doctor's SP_CODE has no matching speciality row,
                ' even though SpecialityCode below may still be filled.
                strsql += "       (SELECT SPC_DESC  "
                strsql += "          FROM speciality, doctor  "
                strsql += "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE  "
                strsql += "               AND DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE)  "
                strsql += "          specialityName,  "
                strsql += "       (SELECT DOCTOR.SP_CODE  "
                strsql += "          FROM doctor  "
                strsql += "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE)  "
                strsql += "          SpecialityCode,  "
                strsql += "       0.00 DicPercent,  "
                strsql += "       0.00 DiscAmount , "
                strsql += "        0 AS InsCopayPercent, "
                ' These literals give the zero path every column that the priced branches' outer
                ' select returns, such as SRN_OPPER, SRN_GROSS, SRN_NETAMOUNT, SRN_DISCOUNT,
                ' SRN_DISPER and the tax columns, so callers can read the same names whichever
                ' branch ran. This path also keeps DicPercent and DiscAmount, which the priced
                ' branches use only inside their inner select.
                strsql += "        0 AS SchmeCopayPercent,'N' as insured,0 Saved,0 Removed,0 SRN_INCENTPER,0 SRN_OPPER , 0 SRN_DISCOUNT,0 SRN_DISPER,0 SRN_NETAMOUNT ,0 SRN_GROSS , '' TAXDESC , '' TAXCODE , 0 TAXPER , 0 TOTTAX , 0 TOTTAXCH , 0 TOTTAXCR , 0 SRN_TAXSPLITPER  "
                ' The tables are listed with commas and joined in the WHERE clause in Oracle's
                ' older join style. The (+) markers make opsuranesth the optional side.
                strsql += "  FROM opsuranesth, theatbookresourcesdetl, theatbook  "
                ' The (+) outer joins keep booking rows that have no matching rate row.
                strsql += " WHERE     THEATBOOK.SR_CODE = opsuranesth.SR_CODE(+)  "
                strsql += "       AND THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO  "
                ' Only resources of type 'AN' are returned. Other resource types on the same
                ' booking are ignored.
                strsql += "       AND THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN'  "
                strsql += "       AND THEATBOOK.TBC_MHCODE = opsuranesth.ASC_MHCODE(+)  "
                ' Parameter order for this branch is SR_CODE, AN_CODE, TB_SLNO, TBC_MHCODE,
                ' matching the four markers from top to bottom.
                strsql += "       AND opsuranesth.SR_CODE(+) = ?  "
                objCommand.Parameters.AddWithValue("SR_CODE", SurgCode.Trim)
                strsql += "       AND opsuranesth.AN_CODE(+) = ?  "
                objCommand.Parameters.AddWithValue("AN_CODE", AnCode.Trim)
                strsql += "       AND theatbook.tb_slno = ?  "
                ' tbSlno limits the result to one booking, and the TB_SLNO equality above brings
                ' in that booking's resource rows.
                objCommand.Parameters.AddWithValue("TB_SLNO", tbSlno.Trim)
                ' A null TB_CANCEL counts as not cancelled. A cancelled booking gives an empty
                ' table, not Nothing.
                strsql += "       AND NVL (TB_CANCEL, 'N') = 'N'  "
                strsql += "       AND THEATBOOK.TBC_MHCODE = ?  "
                ' If MH_CODE is Nothing, ToString throws before the query runs, and the result is
                ' Nothing.
                objCommand.Parameters.AddWithValue("TBC_MHCODE", MH_CODE.ToString.Trim)
            Else

                ' PkCode takes precedence over scCode. If PkCode is Nothing, Trim throws before
                ' either branch is chosen.
                If PkCode.Trim.Length <> 0 Then

                    ' When the percentage is zero or null, the fixed amount is used; otherwise the
                    ' percentage amount is used. There is no discount here, so net always equals
                    ' gross.
                    strsql = " SELECT anesthPercent SRN_OPPER, "
                    ' The outer select reads the inner aliases. Example: anesthPercent 12.5 with
                    ' anesthPercentAmount 1500 gives 1500 for both gross and net, and
                    ' anesthPercent 0 with AnesthAmount 1000 gives 1000 for both. A NONE row has
                    ' all three inner values at 0 and so gets 0.
                    strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                    strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) "
                    strsql += "          SRN_NETAMOUNT, "
                    strsql += "       AnesthType, "
                    strsql += "       AnesthTypeCode, "
                    strsql += "       doc_name, "
                    strsql += "       specialityName, "
                    strsql += "       SpecialityCode, "
                    ' Copay, insured and flag columns are fixed here, so package lines never carry
                    ' insurance or scheme copay, whatever insSlno holds.
                    strsql += "       0 InsCopayPercent, "
                    strsql += "       0 AS SchmeCopayPercent, "
                    strsql += "       'N' AS insured, "
                    strsql += "       0 Saved, "
                    strsql += "       0 Removed, "
                    strsql += "       0 SRN_INCENTPER, "
                    strsql += "       0 SRN_DISCOUNT, "
                    ' do_code is passed through from the inner select. The tax columns are
                    ' literals, and no tax is calculated.
                    strsql += "       0 SRN_DISPER,do_code , '' TAXDESC , '' TAXCODE , 0 TAXPER , 0 TOTTAX , 0 TOTTAXCH , 0 TOTTAXCR , 0 SRN_TAXSPLITPER "
                    ' The inner select is wrapped in FROM ( ... ) so that the DECODE expressions
                    ' above can use its aliases anesthPercent, anesthPercentAmount and
                    ' AnesthAmount. Oracle does not let a select list refer to an alias it defines
                    ' itself.
                    strsql += "  FROM ( "
                    ' Resource type NONE gets 0. The other rows split the package share by the
                    ' count of non-NONE 'AN' rows. When that count is 0, DECODE returns 0 so the
                    ' division is never reached.
                    strsql += " SELECT CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                    ' A NONE row is still returned, with zero percentage and amounts, so every
                    ' 'AN' resource on the booking is listed.
                    strsql += "          WHEN 'NONE' "
                    strsql += "          THEN "
                    strsql += "             0 "
                    strsql += "          ELSE "
                    strsql += "             DECODE ( "
                    ' This correlated count depends only on the booking and its MH code, so every
                    ' row of one booking sees the same count. Example: FIRSTANAS, SECONDANAS and
                    ' one NONE row give a count of 2.
                    strsql += "                (SELECT COUNT (*) COUNT "
                    strsql += "                   FROM theatbookresourcesdetl "
                    strsql += "                  WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                        AND THEATBOOKRESOURCESDETL.tb_slno = "
                    strsql += "                               theatbook.tb_slno "
                    strsql += "                        AND THEATBOOKRESOURCESDETL.MH_CODE = "
                    strsql += "                               theatbook.tbc_mhcode "
                    strsql += "                        AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                    strsql += "                                 'NONE') <> 'NONE'), "
                    strsql += "                0, 0, "
                    ' Dividing PK_ANESTHESIAPER by that count makes anesthPercent one
                    ' anaesthetist's share of the package percentage. Example: 25 split between
                    ' two gives 12.5.
                    strsql += "                (NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAPER, 0) "
                    strsql += "                 / (SELECT COUNT (*) COUNT "
                    strsql += "                      FROM theatbookresourcesdetl "
                    strsql += "                     WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                           AND THEATBOOKRESOURCESDETL.tb_slno = "
                    strsql += "                                  theatbook.tb_slno "
                    strsql += "                           AND THEATBOOKRESOURCESDETL.MH_CODE = "
                    strsql += "                                  theatbook.tbc_mhcode "
                    strsql += "                           AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                    strsql += "                                    'NONE') <> 'NONE'))) "
                    strsql += "       END "
                    strsql += "          AS anesthPercent, "
                    ' anesthPercentAmount repeats the NONE and zero-count guards of anesthPercent,
                    ' so the three inner values of a row follow the same rules.
                    strsql += "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                    strsql += "          WHEN 'NONE' "
                    strsql += "          THEN "
                    strsql += "             0 "
                    strsql += "          ELSE "
                    strsql += "             DECODE ( "
                    strsql += "                (SELECT COUNT (*) COUNT "
                    strsql += "                   FROM theatbookresourcesdetl "
                    strsql += "                  WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                        AND THEATBOOKRESOURCESDETL.tb_slno = "
                    strsql += "                               theatbook.tb_slno "
                    strsql += "                        AND THEATBOOKRESOURCESDETL.MH_CODE = "
                    strsql += "                               theatbook.tbc_mhcode "
                    strsql += "                        AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                    strsql += "                                 'NONE') <> 'NONE'), "
                    strsql += "                0, 0, "
                    ' Example: PK_OPERATIONAMT 12000 and PK_ANESTHESIAPER 25 with two non-NONE
                    ' anaesthetists gives 12000 * 25 / 100 / 2 = 1500 each, with anesthPercent
                    ' 12.5.
                    strsql += "                ( ( (NVL (TRNS_PKSURCHARGE.PK_OPERATIONAMT, 0) "
                    ' Both the operation amount and the percentage come from the matched surcharge
                    ' row. OPSUROPERATION is not consulted on this path.
                    strsql += "                     * NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAPER, 0)) "
                    strsql += "                   / 100) "
                    strsql += "                 / (SELECT COUNT (*) COUNT "
                    strsql += "                      FROM theatbookresourcesdetl "
                    strsql += "                     WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                           AND THEATBOOKRESOURCESDETL.tb_slno = "
                    strsql += "                                  theatbook.tb_slno "
                    strsql += "                           AND THEATBOOKRESOURCESDETL.MH_CODE = "
                    strsql += "                                  theatbook.tbc_mhcode "
                    strsql += "                           AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                    strsql += "                                    'NONE') <> 'NONE'))) "
                    strsql += "       END "
                    strsql += "          AS anesthPercentAmount, "
                    strsql += "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                    strsql += "          WHEN 'NONE' "
                    strsql += "          THEN "
                    strsql += "             0 "
                    strsql += "          ELSE "
                    strsql += "             DECODE ( "
                    ' AnesthAmount has the same guards, so a booking whose 'AN' rows are all NONE
                    ' gets 0 in every amount column instead of a division error.
                    strsql += "                (SELECT COUNT (*) COUNT "
                    strsql += "                   FROM theatbookresourcesdetl "
                    strsql += "                  WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                        AND THEATBOOKRESOURCESDETL.tb_slno = "
                    strsql += "                               theatbook.tb_slno "
                    strsql += "                        AND THEATBOOKRESOURCESDETL.MH_CODE = "
                    strsql += "                               theatbook.tbc_mhcode "
                    strsql += "                        AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                    strsql += "                                 'NONE') <> 'NONE'), "
                    strsql += "                0, 0, "
                    ' Example: PK_ANESTHESIAAMT 2000 split between two anaesthetists gives 1000
                    ' each. This is the amount used when PK_ANESTHESIAPER is zero or null.
                    strsql += "                (NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAAMT, 0) "
                    strsql += "                 / (SELECT COUNT (*) COUNT "
                    strsql += "                      FROM theatbookresourcesdetl "
                    strsql += "                     WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                           AND THEATBOOKRESOURCESDETL.tb_slno = "
                    strsql += "                                  theatbook.tb_slno "
                    strsql += "                           AND THEATBOOKRESOURCESDETL.MH_CODE = "
                    strsql += "                                  theatbook.tbc_mhcode "
                    strsql += "                           AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                    strsql += "                                    'NONE') <> 'NONE'))) "
                    strsql += "       END "
                    strsql += "          AS AnesthAmount, "
                    ' This label CASE matches the zero path's labels, so AnesthType and
                    ' AnesthTypeCode read the same in every branch.
                    strsql += "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                    strsql += "          WHEN 'FIRSTANAS' THEN 'First Anaesthesiologist' "
                    strsql += "          WHEN 'SECONDANAS' THEN 'Second Anaesthesiologist' "
                    strsql += "          WHEN 'NONE' THEN 'None' "
                    strsql += "       END "
                    strsql += "          AS AnesthType, "
                    strsql += "       NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') AnesthTypeCode, "
                    strsql += "       theatbookresourcesdetl.do_code, "
                    strsql += "       (SELECT doc_name "
                    strsql += "          FROM doctor "
                    strsql += "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                    strsql += "          doc_name, "
                    strsql += "       (SELECT SPC_DESC "
                    strsql += "          FROM speciality, doctor "
                    strsql += "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                    strsql += "               AND DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                    strsql += "          specialityName, "
                    strsql += "       (SELECT DOCTOR.SP_CODE "
                    strsql += "          FROM doctor "
                    strsql += "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                    strsql += "          SpecialityCode, "
                    ' DicPercent and DiscAmount stay inside the inner select on this path. The
                    ' outer select returns literal zeros for SRN_DISCOUNT and SRN_DISPER instead.
                    strsql += "       0.00 DicPercent, "
                    strsql += "       0.00 DiscAmount, "
                    strsql += "       0.00 SRN_COPAYPER, "
                    strsql += "       0 AS InsCopayPercent, "
                    strsql += "       0 AS SchmeCopayPercent, "
                    strsql += "       'N' AS insured, "
                    strsql += "       0 Saved, "
                    strsql += "       0 Removed,0 SRN_INCENTPER  "
                    ' TRNS_PKSURCHARGE is the only rate table on this path, and opsuranesth is not
                    ' read.
                    strsql += "  FROM TRNS_PKSURCHARGE, theatbookresourcesdetl, theatbook "
                    strsql += " WHERE     THEATBOOK.SR_CODE = TRNS_PKSURCHARGE.SR_CODE(+) "
                    strsql += "       AND THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO "
                    strsql += "       AND THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    ' This condition has no (+), so rows come back only when a surcharge row
                    ' matches the surgery, 'O', the visit key and PkCode. Otherwise the table is
                    ' empty.
                    strsql += "       AND TRNS_PKSURCHARGE.SR_CODE = ? "
                    ' The surcharge SR_CODE must equal both this marker and THEATBOOK.SR_CODE, so
                    ' SurgCode has to be the booking's own surgery code for any row to return.
                    ' Parameter order for this branch is SR_CODE, PK_OPUKSLNOORIPNO, PK_CODE,
                    ' TB_SLNO, TBC_MHCODE. AnCode, scCode and insSlno are not used.
                    objCommand.Parameters.AddWithValue("SR_CODE", SurgCode.Trim)
                    ' Only surcharge rows whose PKC_IPOP is the literal 'O' qualify, and no
                    ' argument changes this.
                    strsql += "       AND PKC_IPOP = 'O' "
                    strsql += "       AND PK_OPUKSLNOORIPNO = ? "
                    ' A Nothing VisitKey is bound as an empty string instead of throwing.
                    objCommand.Parameters.AddWithValue("PK_OPUKSLNOORIPNO", If(VisitKey, ""))
                    strsql += "       AND PK_CODE = ? "
                    objCommand.Parameters.AddWithValue("PK_CODE", PkCode.Trim)
                    strsql += "       AND theatbook.tb_slno = ? "
                    objCommand.Parameters.AddWithValue("TB_SLNO", tbSlno.Trim)
                    strsql += "       AND NVL (TB_CANCEL, 'N') = 'N' "
                    ' The closing parenthesis ends the inner select opened by FROM ( above.
                    strsql += "       AND THEATBOOK.TBC_MHCODE = ? )"
                    ' Here Trim is called on the Object itself, so MH_CODE must hold a String at
                    ' run time. The other branches go through ToString and also accept other
                    ' types.
                    objCommand.Parameters.AddWithValue("TBC_MHCODE", MH_CODE.Trim)

                ElseIf scCode.Trim.Length > 0 Then


                    ' Scheme path: net is the gross share minus DiscAmount.
                    strsql = " SELECT anesthPercent SRN_OPPER, "
                    ' Example: a row with anesthPercent 10, anesthPercentAmount 1000 and
                    ' DiscAmount 100 gets SRN_GROSS 1000 and SRN_NETAMOUNT 900. With anesthPercent
                    ' 0, the same subtraction is taken from AnesthAmount.
                    strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                    strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount - DiscAmount, anesthPercentAmount - DiscAmount) "
                    strsql += "          SRN_NETAMOUNT, "
                    strsql += "       AnesthType, "
                    strsql += "       AnesthTypeCode, "
                    strsql += "       doc_name, "
                    strsql += "       specialityName, "
                    strsql += "       SpecialityCode, "
                    strsql += "       InsCopayPercent, "
                    ' InsCopayPercent, SchmeCopayPercent and insured come from the inner select,
                    ' whose copay block is chosen by insSlno further down.
                    strsql += "       SchmeCopayPercent, insured, "
                    strsql += "       0 Saved, "
                    strsql += "       0 Removed, "
                    strsql += "       0 SRN_INCENTPER, "
                    ' SRN_DISCOUNT and SRN_DISPER expose the inner DiscAmount and DicPercent under
                    ' the names the other branches use.
                    strsql += "       DiscAmount SRN_DISCOUNT, "
                    strsql += "       DicPercent SRN_DISPER,do_code , '' TAXDESC , '' TAXCODE , 0 TAXPER , 0 TOTTAX , 0 TOTTAXCH , 0 TOTTAXCR , 0 SRN_TAXSPLITPER "
                    strsql += "  FROM ( "
                    ' Unlike the package path, this count includes NONE rows, so every
                    ' anaesthetist row shares equally. Example: SRN_PER 20, a scheme operation
                    ' amount of 10000 and two rows gives 10 percent and 1000 each.
                    strsql += " SELECT (NVL (opsuranesthscheme.SRN_PER, 0) "
                    strsql += "        / (SELECT COUNT (*) COUNT "
                    strsql += "             FROM theatbookresourcesdetl "
                    strsql += "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode)) "
                    strsql += "          AS anesthPercent, "
                    ' The operation amount comes from the OPSUROPERATIONscheme row with the same
                    ' SC_CODE as the scheme rate row. If that row is missing, the outer nvl
                    ' turns the whole share into 0.
                    strsql += "       nvl( ( ( (SELECT NVL (OPSUROPERATIONscheme.SRN_AMOUNT, 0) "
                    strsql += "                FROM OPSUROPERATIONscheme "
                    ' The operation amount is matched on the booking's own SR_CODE. The scheme
                    ' rate row is tied both to that code and to SurgCode, so rate data appears
                    ' only when the two are equal.
                    strsql += "               WHERE OPSUROPERATIONscheme.SR_CODE = THEATBOOK.SR_CODE "
                    strsql += "                     AND OPSUROPERATIONscheme.OSC_MHCODE = THEATBOOK.TBC_MHCODE    AND OPSUROPERATIONSCHEME.SC_CODE = opsuranesthscheme.SC_CODE ) "
                    strsql += "            * NVL (opsuranesthscheme.SRN_PER, 0)) "
                    strsql += "          / 100) "
                    strsql += "        / (SELECT COUNT (*) COUNT "
                    strsql += "             FROM theatbookresourcesdetl "
                    strsql += "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode),0) "
                    strsql += "          AS anesthPercentAmount, "
                    ' AnesthAmount is the scheme's fixed SRN_AMOUNT split by the same row count. A
                    ' missing scheme row makes it 0 through NVL. Example: 3000 across two rows
                    ' gives 1500.
                    strsql += "       (NVL (SRN_AMOUNT, 0) "
                    strsql += "        / (SELECT COUNT (*) COUNT "
                    strsql += "             FROM theatbookresourcesdetl "
                    strsql += "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode)) "
                    strsql += "          AS AnesthAmount, "
                    strsql += "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                    strsql += "          WHEN 'FIRSTANAS' THEN 'First Anaesthesiologist' "
                    strsql += "          WHEN 'SECONDANAS' THEN 'Second Anaesthesiologist' "
                    strsql += "          WHEN 'NONE' THEN 'None' "
                    strsql += "       END "
                    strsql += "          AS AnesthType, "
                    strsql += "       NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') AnesthTypeCode, "
                    strsql += "       theatbookresourcesdetl.do_code, "
                    strsql += "       (SELECT doc_name "
                    strsql += "          FROM doctor "
                    strsql += "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                    strsql += "          doc_name, "
                    strsql += "       (SELECT SPC_DESC "
                    strsql += "          FROM speciality, doctor "
                    strsql += "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                    strsql += "               AND DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                    strsql += "          specialityName, "
                    strsql += "       (SELECT DOCTOR.SP_CODE "
                    strsql += "          FROM doctor "
                    strsql += "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                    strsql += "          SpecialityCode, "
                    ' DiscAmount is 0 when the discount percent is zero or null. Otherwise it
                    ' applies that percent to SRN_AMOUNT when SRN_PER is zero, or to the
                    ' percentage amount, split by the same row count as the share. Example: 10
                    ' percent of an SRN_AMOUNT of 3000 with one row gives 300.
                    strsql += "       NVL (SRN_DISCOUNTPER, 0) DicPercent, "
                    strsql += "       DECODE ( "
                    strsql += "          NVL (SRN_DISCOUNTPER, 0), "
                    strsql += "          0, 0, "
                    strsql += "          ( (NVL (SRN_DISCOUNTPER, 0) "
                    ' Example with a percentage base: discount percent 10, SRN_PER 20, operation
                    ' amount 10000 and two rows give a base of 2000, then 10 * 2000 / 100 / 2 =
                    ' 100 discount on each row.
                    strsql += "             * DECODE ( "
                    strsql += "                  NVL (opsuranesthscheme.SRN_PER, 0), "
                    strsql += "                  0, NVL (SRN_AMOUNT, 0), "
                    strsql += "                  ( ( (SELECT NVL (OPSUROPERATIONscheme.SRN_AMOUNT, 0) "
                    strsql += "                         FROM OPSUROPERATIONscheme "
                    strsql += "WHERE OPSUROPERATIONscheme.SR_CODE = THEATBOOK.SR_CODE "
                    strsql += "                              AND OPSUROPERATIONscheme.OSC_MHCODE = "
                    strsql += "                                     THEATBOOK.TBC_MHCODE "
                    strsql += "                              AND OPSUROPERATIONSCHEME.SC_CODE = opsuranesthscheme.SC_CODE) "
                    strsql += "                     * NVL (opsuranesthscheme.SRN_PER, 0)) "
                    strsql += "                   / 100))) "
                    strsql += "           / 100) "
                    strsql += "        / (SELECT COUNT (*) COUNT "
                    strsql += "             FROM theatbookresourcesdetl "
                    strsql += "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode)) "
                    strsql += "          DiscAmount, "

                    ' Insurance takes precedence over scheme copay. An insured patient gets
                    ' InsCopayPercent with SchmeCopayPercent 0, and the scheme case gets the
                    ' reverse. Both set insured to 'Y'.
                    If insSlno.Trim.Length > 0 Then
                        ' This CASE has no ELSE, so a resource type other than FIRSTANAS,
                        ' SECONDANAS or NONE gets a null InsCopayPercent.
                        strsql += "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                        strsql += "          WHEN 'FIRSTANAS' "
                        strsql += "          THEN "
                        ' The insurance copay percent is divided among the 'AN' rows of the same
                        ' resource type. Example: 20 percent with one FIRSTANAS gives 20, and with
                        ' two gives 10 each. The outer nvl gives 0 when no PATINSURANCE row
                        ' matches.
                        strsql += "      nvl(   (SELECT NVL(PATINSURANCE.IP_COPAYMENTPER, 0) "
                        strsql += "                FROM PATINSURANCE "
                        ' The insurance row is chosen by INS_SLNO alone. Because this is a scalar
                        ' subquery, that value must match at most one PATINSURANCE row.
                        strsql += "               WHERE PATINSURANCE.INS_SLNO = ?) "
                        ' These two markers come before SR_CODE in the text, so their parameters
                        ' must be added first. The same value is bound once per marker.
                        objCommand.Parameters.AddWithValue("INS_SLNO1", insSlno.Trim)
                        strsql += "             / (SELECT COUNT (*) COUNT "
                        strsql += "                  FROM theatbookresourcesdetl "
                        strsql += "                 WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                        strsql += "                       AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                        strsql += "                       AND THEATBOOKRESOURCESDETL.MH_CODE = "
                        strsql += "                              theatbook.tbc_mhcode "
                        strsql += "                       AND NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, "
                        strsql += "                                'NONE') = 'FIRSTANAS') ,0)"
                        strsql += "          WHEN 'SECONDANAS' "
                        strsql += "          THEN "
                        strsql += "               nvl(     (SELECT NVL (PATINSURANCE.IP_COPAYMENTPER, 0) "
                        strsql += "                FROM PATINSURANCE "
                        strsql += "               WHERE PATINSURANCE.INS_SLNO = ?) "
                        objCommand.Parameters.AddWithValue("INS_SLNO2", insSlno.Trim)
                        strsql += "             / (SELECT COUNT (*) COUNT "
                        strsql += "                  FROM theatbookresourcesdetl "
                        strsql += "                 WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                        strsql += "                       AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                        strsql += "                       AND THEATBOOKRESOURCESDETL.MH_CODE = "
                        strsql += "                              theatbook.tbc_mhcode "
                        strsql += "                       AND NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, "
                        strsql += "                                'NONE') = 'SECONDANAS'),0) "
                        strsql += "          WHEN 'NONE' "
                        strsql += "          THEN "
                        strsql += "             0 "
                        strsql += "       END "
                        strsql += "        AS InsCopayPercent, "
                        strsql += "        0 AS SchmeCopayPercent,'Y' as insured"
                    ElseIf scCode.Trim.Length > 0 Then
                        ' The scheme copay percent is split among rows of the same resource type
                        ' in the same way as the insurance copay.
                        strsql += "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                        strsql += "          WHEN 'FIRSTANAS' "
                        strsql += "          THEN "
                        ' SRN_COPAYPER comes from the outer-joined scheme row, so it is 0 when no
                        ' scheme rate matches. Example: SRN_COPAYPER 30 with two SECONDANAS rows
                        ' gives 15 on each.
                        strsql += "              nvl(      nvl(OPSURANESTHSCHEME.SRN_COPAYPER,0) "
                        strsql += "             / (SELECT COUNT (*) COUNT "
                        strsql += "                  FROM theatbookresourcesdetl "
                        strsql += "                 WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                        strsql += "                       AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                        strsql += "                       AND THEATBOOKRESOURCESDETL.MH_CODE = "
                        strsql += "                              theatbook.tbc_mhcode "
                        strsql += "                       AND NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, "
                        strsql += "                                'NONE') = 'FIRSTANAS'),0) "
                        strsql += "          WHEN 'SECONDANAS' "
                        strsql += "          THEN "
                        strsql += "               nvl(     nvl(OPSURANESTHSCHEME.SRN_COPAYPER,0) "
                        strsql += "             / (SELECT COUNT (*) COUNT "
                        strsql += "                  FROM theatbookresourcesdetl "
                        strsql += "                 WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                        strsql += "                       AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                        strsql += "                       AND THEATBOOKRESOURCESDETL.MH_CODE = "
                        strsql += "                              theatbook.tbc_mhcode "
                        strsql += "                       AND NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, "
                        strsql += "                                'NONE') = 'SECONDANAS') ,0)"
                        strsql += "          WHEN 'NONE' "
                        strsql += "          THEN "
                        strsql += "             0 "
                        strsql += "       END "
                        strsql += "         AS SchmeCopayPercent, "
                        strsql += "        0 AS InsCopayPercent,'Y' as insured"
                    Else
                        strsql += "        0 AS InsCopayPercent,"
                        strsql += "        0 AS SchmeCopayPercent,'N' as insured"
                    End If
                    ' Each copay block above ends without a trailing comma, because this fragment
                    ' supplies the separating comma.
                    strsql += ",0 Saved,0 Removed,0 SRN_INCENTPER "
                    strsql += "  FROM opsuranesthscheme, theatbookresourcesdetl, theatbook "
                    ' All scheme conditions carry (+), including sc_code, so booking rows survive
                    ' without a scheme rate. Their amounts then fall to 0 through NVL.
                    strsql += " WHERE     THEATBOOK.SR_CODE = opsuranesthscheme.SR_CODE(+) "
                    strsql += "       AND THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO "
                    strsql += "       AND THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "       AND THEATBOOK.TBC_MHCODE = opsuranesthscheme.ASC_MHCODE(+) "
                    ' When insSlno is set, INS_SLNO1 and INS_SLNO2 are already bound ahead of
                    ' these. The full order is then INS_SLNO1, INS_SLNO2, SR_CODE, AN_CODE,
                    ' TB_SLNO, SC_CODE, TBC_MHCODE, seven parameters in all, or five without
                    ' insurance.
                    strsql += "       AND opsuranesthscheme.SR_CODE(+) = ? "
                    objCommand.Parameters.AddWithValue("SR_CODE", SurgCode.Trim)
                    strsql += "       AND opsuranesthscheme.AN_CODE(+) = ? "
                    objCommand.Parameters.AddWithValue("AN_CODE", AnCode.Trim)
                    strsql += "        AND theatbook.tb_slno = ? "
                    objCommand.Parameters.AddWithValue("TB_SLNO", tbSlno.Trim)
                    strsql += "       AND opsuranesthscheme.sc_code(+) = ? "
                    objCommand.Parameters.AddWithValue("SC_CODE", scCode.Trim)
                    strsql += "       AND NVL (TB_CANCEL, 'N') = 'N' "
                    ' This closing parenthesis ends the FROM ( ... ) subquery opened above. The
                    ' outer select reads its column aliases.
                    strsql += "       AND THEATBOOK.TBC_MHCODE = ?)  "
                    ' Like the zero and standard paths, this branch passes MH_CODE through
                    ' ToString before trimming, so a non-string code value is accepted.
                    objCommand.Parameters.AddWithValue("TBC_MHCODE", MH_CODE.ToString.Trim)
                Else


                    ' Standard path: it uses the same share formula as the scheme path, but reads
                    ' opsuranesth and OPSUROPERATION. Discount and copay are zero, so net equals
                    ' gross.
                    strsql = " SELECT anesthPercent SRN_OPPER, "
                    strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                    strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount - DiscAmount, anesthPercentAmount - DiscAmount) "
                    strsql += "          SRN_NETAMOUNT, "
                    strsql += "       AnesthType, "
                    strsql += "       AnesthTypeCode, "
                    strsql += "       doc_name, "
                    strsql += "       specialityName, "
                    strsql += "       SpecialityCode, "
                    ' On this path the copay columns are always 0 and insured is always 'N',
                    ' because the inner select fixes them as literals.
                    strsql += "       InsCopayPercent, "
                    strsql += "       SchmeCopayPercent, insured, "
                    strsql += "       0 Saved, "
                    strsql += "       0 Removed, "
                    strsql += "       0 SRN_INCENTPER, "
                    strsql += "       DiscAmount SRN_DISCOUNT, "
                    strsql += "       DicPercent SRN_DISPER,do_code , '' TAXDESC , '' TAXCODE , 0 TAXPER , 0 TOTTAX , 0 TOTTAXCH , 0 TOTTAXCR , 0 SRN_TAXSPLITPER "
                    strsql += "  FROM ( "
                    ' Example: SRN_PER 30 with three 'AN' rows gives anesthPercent 10 each. An
                    ' OPSUROPERATION amount of 9000 then gives 9000 * 30 / 100 / 3 = 900 each.
                    strsql += " SELECT (NVL (opsuranesth.SRN_PER, 0) "
                    strsql += "        / (SELECT COUNT (*) COUNT "
                    strsql += "             FROM theatbookresourcesdetl "
                    strsql += "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode)) "
                    strsql += "          AS anesthPercent, "
                    ' A missing OPSUROPERATION row yields null, and the outer nvl turns that into
                    ' a 0 percentage amount.
                    strsql += "        nvl(  ( ( (SELECT NVL (OPSUROPERATION.SRN_AMOUNT, 0) "
                    strsql += "              FROM OPSUROPERATION "
                    strsql += "             WHERE     OPSUROPERATION.SR_CODE = THEATBOOK.SR_CODE "
                    ' The operation amount here is keyed by surgery and MH code only, with no
                    ' scheme code, and must match at most one row.
                    strsql += "                                    AND OPSUROPERATION.OSC_MHCODE = THEATBOOK.TBC_MHCODE) "
                    strsql += "          * NVL (opsuranesth.SRN_PER, 0))/100) "
                    strsql += "        / (SELECT COUNT (*) COUNT "
                    strsql += "             FROM theatbookresourcesdetl "
                    strsql += "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode),0) "
                    strsql += "          AS anesthPercentAmount, "
                    ' Example: SRN_AMOUNT 2400 across three rows gives 800 each, and that amount
                    ' is used when SRN_PER is zero or null.
                    strsql += "       (NVL (SRN_AMOUNT, 0) "
                    strsql += "        / (SELECT COUNT (*) COUNT "
                    strsql += "             FROM theatbookresourcesdetl "
                    strsql += "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                    strsql += "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode)) "
                    strsql += "          AS AnesthAmount, "
                    strsql += "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                    strsql += "          WHEN 'FIRSTANAS' THEN 'First Anaesthesiologist' "
                    strsql += "          WHEN 'SECONDANAS' THEN 'Second Anaesthesiologist' "
                    strsql += "          WHEN 'NONE' THEN 'None' "
                    strsql += "       END "
                    strsql += "          AS AnesthType, "
                    strsql += "       NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') AnesthTypeCode, "
                    strsql += "       theatbookresourcesdetl.do_code, "
                    strsql += "       (SELECT doc_name "
                    strsql += "          FROM doctor "
                    strsql += "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                    strsql += "          doc_name, "
                    strsql += "       (SELECT SPC_DESC "
                    strsql += "          FROM speciality, doctor "
                    strsql += "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                    strsql += "               AND DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                    strsql += "          specialityName, "
                    strsql += "       (SELECT DOCTOR.SP_CODE "
                    strsql += "          FROM doctor "
                    strsql += "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                    strsql += "          SpecialityCode, "
                    strsql += "       0.00 DicPercent, "
                    strsql += "       0.00 DiscAmount ,"
                    strsql += "        0 AS InsCopayPercent,"
                    strsql += "        0 AS SchmeCopayPercent,'N' as insured,0 Saved,0 Removed,0 SRN_INCENTPER "
                    strsql += "  FROM opsuranesth, theatbookresourcesdetl, theatbook "
                    strsql += " WHERE     THEATBOOK.SR_CODE = opsuranesth.SR_CODE(+) "
                    strsql += "       AND THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO "
                    strsql += "       AND THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    strsql += "       AND THEATBOOK.TBC_MHCODE = opsuranesth.ASC_MHCODE(+) "
                    ' The opsuranesth row must match this marker and the booking's own SR_CODE, so
                    ' rate data appears only when SurgCode equals that code. Otherwise the outer
                    ' join leaves the rates null and every amount becomes 0. The parameter order
                    ' is SR_CODE, AN_CODE, TB_SLNO, TBC_MHCODE, the same as on the zero path.
                    strsql += "       AND opsuranesth.SR_CODE(+) = ? "
                    objCommand.Parameters.AddWithValue("SR_CODE", SurgCode.Trim)
                    strsql += "       AND opsuranesth.AN_CODE(+) = ? "
                    objCommand.Parameters.AddWithValue("AN_CODE", AnCode.Trim)
                    strsql += "       AND theatbook.tb_slno = ? "
                    objCommand.Parameters.AddWithValue("TB_SLNO", tbSlno.Trim)
                    strsql += "       AND NVL (TB_CANCEL, 'N') = 'N' "
                    strsql += "       AND THEATBOOK.TBC_MHCODE = ?) "
                    objCommand.Parameters.AddWithValue("TBC_MHCODE", MH_CODE.ToString.Trim)

                End If

            End If 'Direct=
            ' Parameters were added while the text grew, so at this point their count and order
            ' match the markers in strsql for whichever branch ran.
            objCommand.CommandText = strsql
            ' Load reads every row before the reader is disposed, so the table stays usable after
            ' the connection closes.
            Using drReader As OleDbDataReader = objCommand.ExecuteReader
                ' Load builds the columns from the reader's schema. Oracle returns unquoted
                ' aliases in upper case, and DataTable lookups by name ignore case when only one
                ' column matches, so the mixed-case names used in this SQL still resolve.
                dtTable.Load(drReader)
            End Using
            ' The table already holds every row in memory, so closing the connection here does not
            ' affect the data returned.
            objConnection.Close()
            Return dtTable
        Catch ex As Exception
            ' Logging reads the current HTTP request URL, so this path assumes an ASP.NET request
            ' is in progress. An exception raised while logging would leave the method instead of
            ' returning Nothing.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell Nothing (failure) apart from an empty table (no matching rows).
            Return Nothing
        Finally
            ' Finally also runs after the Return in Try. Closing an already closed OleDbConnection
            ' raises no error.
            objConnection.Close()
            ' The command and the connection are disposed on both the success path and the failure
            ' path.
            objCommand.Dispose()
            objConnection.Dispose()
            ' This only clears the local reference to the settings object.
            appset = Nothing
        End Try
    End Function

End Class
