' Looks up the anaesthetists booked on one theatre booking and prices each of them, returning the
' rows as a DataTable. The method opens one OleDb connection from the AppSettings connection
' string. It then picks one of four SQL texts by the Direct, pkCode and sc_code arguments and
' builds that text by string concatenation, adding each positional parameter as its fragment is
' appended. The finished text is set on the command once, run through a data reader and loaded
' into a new DataTable whose columns come from that query's SELECT list, so the column set differs
' by mode. Failures are written to the AppSettings log, and the Finally block closes and disposes
' the connection and command on every path.
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Partial Public Class TheaterDAL

#Region "Patient IP/OP Anesthiologist Fee Details"

    ''' <summary>
    ''' Returns one row per anaesthetist resource (TBC_TYPE 'AN') on a non-cancelled theatre
    ''' booking, for the given TbSlno and hospital code, priced by one of four modes. No matching
    ''' row gives an empty table. Any exception gives Nothing, so callers must check for both cases.
    ''' </summary>
    Public Function GetAnesthetiologistIPFeeDetails(ByVal TbSlno As String, ByVal SurgCode As String, ByVal IpNo As String, ByVal Mh_code As String, ByVal AnCode As String, ByVal Rc_Code As String, _
        Optional ByVal sc_code As String = "", Optional ByVal InSlno As String = "", Optional ByVal pkCode As String = "", Optional ByVal Direct As String = "N") As DataTable
        ' One AppSettings instance does two jobs: it supplies the connection string before Open
        ' and, in the Catch, writes the exception log entry. It is released in the Finally only
        ' after both uses are done.
        Dim ObjAppSettings As New AppSettings
        ' The connection is created here but opened inside the Try. A bad connection string or an
        ' unreachable server is therefore logged and turned into a Nothing result instead of
        ' reaching the caller.
        Dim objcon As New OleDb.OleDbConnection
        ' A new command per call starts with an empty Parameters collection. The only thing that
        ' decides which value meets which "?" is the order of the AddWithValue calls in the branch
        ' that runs.
        Dim objcmd As New OleDb.OleDbCommand

        ' This table is returned unchanged when the query matches no rows, which gives the
        ' empty-table case. DataTable.Load builds the columns from the reader's schema, so callers
        ' see a different column set per mode; for example, package mode has no TAXDESC column.
        Dim dt As New DataTable
        ' Each branch starts its text with a plain assignment and then only appends. The four
        ' queries share no fragments, so one branch can be edited without touching the others.
        Dim Sql As String = ""
        Try
            'Connection Path
            objcon.ConnectionString = ObjAppSettings.GetConnectionString()
            ' Open must come before ExecuteReader. The connection belongs to this call alone and
            ' is closed again in both the Try and the Finally.
            objcon.Open()
            ' The command is tied to the connection before any parameters are added, so it has
            ' both a connection and a full parameter list by the time ExecuteReader runs.
            objcmd.Connection = objcon
            ' The modes are tried in a fixed order. Direct = "Y" beats pkCode, and pkCode beats
            ' sc_code, so a call with both a package and a scheme code is priced by package.
            ' Standard pricing runs only when all three are absent.
            If Direct = "Y" Then
                ' Direct mode. Every amount, discount, copay and tax column is a literal zero or
                ' empty string. The query only lists the anaesthetists with their doctor and
                ' speciality details.
                Sql = "  SELECT "
                ' Unlike the other three modes, this query has no outer SELECT around an inner
                ' one. Its result therefore carries the inner names anesthPercent,
                ' anesthPercentAmount, AnesthAmount, DicPercent and DiscAmount alongside
                ' SRN_GROSS, SRN_NETAMOUNT and the other SRN_ columns.
                Sql = Sql & "  0 anesthPercent,  "
                Sql = Sql & "  0 anesthPercentAmount,  "
                Sql = Sql & " 0 AnesthAmount,  "
                ' The CASE has no ELSE. A resource type other than FIRSTANAS, SECONDANAS or a null
                ' mapped to NONE gives a null AnesthType, while AnesthTypeCode still shows the raw
                ' code. The same mapping is repeated in every mode.
                Sql = Sql & "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE')  "
                Sql = Sql & "          WHEN 'FIRSTANAS' THEN 'First Anaesthesiologist'  "
                Sql = Sql & "          WHEN 'SECONDANAS' THEN 'Second Anaesthesiologist'  "
                Sql = Sql & "          WHEN 'NONE' THEN 'None'  "
                Sql = Sql & "       END  "
                Sql = Sql & "          AS AnesthType,  "
                ' NVL turns a null resource type into the code NONE, the same key that the CASE
                ' above and the anaesthetist counts in the other modes test against.
                Sql = Sql & "       NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') AnesthTypeCode,  "
                ' do_code comes straight from the resource row, and the three doctor lookups below
                ' are correlated on it.
                Sql = Sql & "       theatbookresourcesdetl.do_code,  "
                ' Each doctor lookup is a scalar subquery, so DOCTOR must hold at most one row per
                ' DO_CODE. A resource with no doctor row gets a null doc_name and is not dropped.
                Sql = Sql & "       (SELECT doc_name  "
                Sql = Sql & "          FROM doctor  "
                Sql = Sql & "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE)  "
                Sql = Sql & "          doc_name,  "
                ' The speciality name is reached through the doctor's SP_CODE. It is null when
                ' either the doctor row or the matching speciality row is missing.
                Sql = Sql & "       (SELECT SPC_DESC  "
                Sql = Sql & "          FROM speciality, doctor  "
                Sql = Sql & "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE  "
                Sql = Sql & "               AND DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE)  "
                Sql = Sql & "          specialityName,  "
                ' SpecialityCode is read from DOCTOR directly. It can therefore be filled even
                ' when the speciality table has no row for it and specialityName is null.
                Sql = Sql & "       (SELECT DOCTOR.SP_CODE  "
                Sql = Sql & "          FROM doctor  "
                Sql = Sql & "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE)  "
                Sql = Sql & "          SpecialityCode,  "
                ' These zero discount, copay and insurance columns give the direct result the same
                ' shape as the priced modes, and insured is always 'N' here.
                Sql = Sql & "          0.00 DicPercent,0.00 DiscAmount,0.00 SRN_COPAYPER, "
                Sql = Sql & "        0 AS InsCopayPercent, "
                ' Saved and Removed are returned as 0 in all four modes; nothing in this method
                ' sets them to anything else.
                Sql = Sql & "        0 AS SchmeCopayPercent,'N' as insured,0 Saved,0 Removed,0 SRN_INCENTPER,0 SRN_OPPER , 0 SRN_DISCOUNT,0 SRN_DISPER,0 SRN_NETAMOUNT ,0 SRN_GROSS ,"
                Sql = Sql & "  '' TAXDESC , '' TAXCODE , 0 TAXPER , 0 TOTTAX , 0 TOTTAXCH , 0 TOTTAXCR , 0 SRN_TAXSPLITPER  "
                ' Nothing from suranesth is selected in this mode, yet it is still joined. Because
                ' the join is outer, it never removes an anaesthetist. However, each extra
                ' suranesth row that matches the bound codes returns the anaesthetist row one more
                ' time.
                Sql = Sql & "  FROM suranesth, theatbookresourcesdetl, theatbook  "
                ' The (+) outer joins keep anaesthetist rows even when no suranesth tariff matches
                ' the surgery, rate code and anaesthesia code.
                Sql = Sql & " WHERE     THEATBOOK.SR_CODE = suranesth.SR_CODE(+)  "
                ' Resource rows are tied to the booking by serial number only. The booking-level
                ' filters below then narrow the result to one booking.
                Sql = Sql & "       AND THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO  "
                ' Only resources of type AN are returned; other resource types on the same booking
                ' never appear in any mode.
                Sql = Sql & "       AND THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN'  "
                ' Oracle keeps a join outer only when every condition on the outer table carries
                ' (+). A bound comparison on suranesth without it would turn this into an inner
                ' join and drop anaesthetists who have no tariff.
                Sql = Sql & "       AND THEATBOOK.TBC_MHCODE = suranesth.SRC_MHCODE(+)  "
                Sql = Sql & "       AND suranesth.RC_CODE(+) = ?  "
                ' OLE DB binds "?" placeholders by position, not by name. That is why each
                ' AddWithValue comes right after the SQL fragment holding its "?". Moving a
                ' fragment without its parameter shifts every later value onto the wrong
                ' placeholder.
                objcmd.Parameters.AddWithValue("?", Rc_Code.ToString.Trim)
                ' SurgCode is compared with the tariff table only, while the booking's own SR_CODE
                ' is matched by the join above. A SurgCode that differs from the booking's surgery
                ' leaves the tariff side empty instead of filtering out the booking.
                Sql = Sql & "       AND suranesth.SR_CODE(+) = ?  "
                objcmd.Parameters.AddWithValue("?", SurgCode.Trim)
                Sql = Sql & "       AND SURANESTH.AN_CODE (+)= ?  "
                objcmd.Parameters.AddWithValue("?", AnCode.Trim)
                ' The booking serial number is the main filter: every row in the result belongs to
                ' this one booking.
                Sql = Sql & "       AND theatbook.tb_slno = ?  "
                objcmd.Parameters.AddWithValue("?", TbSlno.Trim)
                ' Cancelled bookings are excluded. A null TB_CANCEL counts as not cancelled.
                Sql = Sql & "       AND NVL (TB_CANCEL, 'N') = 'N'  "
                ' Direct mode binds five values in this order: Rc_Code, SurgCode, AnCode, TbSlno
                ' and Mh_code. IpNo, sc_code, InSlno and pkCode are not bound in this mode.
                Sql = Sql & "       AND THEATBOOK.TBC_MHCODE = ?  "
                objcmd.Parameters.AddWithValue("?", Mh_code.Trim)
                ''''''''''''''''''''''''''''''''''''''''''''''PACKAGE Implementation'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ElseIf (pkCode.Trim.Length > 0) Then

                ' Package mode. Gross is the flat AnesthAmount when the split percent is zero or
                ' null, and the percentage-derived amount otherwise. Net equals gross because
                ' package lines carry no discount. Unlike the other modes, this result has no tax
                ' columns.
                Sql = " SELECT anesthPercent SRN_OPPER, "
                ' SRN_GROSS picks between the two inner amounts. Example: PK_ANESTHESIAPER 30 over
                ' two anaesthetists gives anesthPercent 15, so gross is the percentage amount.
                ' With PK_ANESTHESIAPER 0 and PK_ANESTHESIAAMT 2000, anesthPercent is 0 and gross
                ' is the flat share of 1000.
                Sql = Sql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                ' The net expression repeats the gross DECODE instead of referring to SRN_GROSS,
                ' because an alias in a SELECT list cannot be used elsewhere in the same list.
                Sql = Sql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) "
                Sql = Sql & "          SRN_NETAMOUNT, "
                Sql = Sql & "       AnesthType, "
                Sql = Sql & "       AnesthTypeCode, "
                Sql = Sql & "       doc_name, "
                Sql = Sql & "       specialityName, "
                Sql = Sql & "       SpecialityCode, "
                ' The copay and insurance columns are fixed in this list, so package rows are
                ' never marked insured.
                Sql = Sql & "       0 InsCopayPercent, "
                Sql = Sql & "       0 AS SchmeCopayPercent, "
                Sql = Sql & "       'N' AS insured, "
                Sql = Sql & "       0 Saved, "
                Sql = Sql & "       0 Removed, "
                Sql = Sql & "       0 SRN_INCENTPER, "
                ' SRN_DISCOUNT and SRN_DISPER are literal zeros in the outer list, so the package
                ' result shows no discount whatever the inner query holds.
                Sql = Sql & "       0 SRN_DISCOUNT, "
                ' do_code ends the list. doc_name and the speciality columns above come from the
                ' inner query's scalar lookups.
                Sql = Sql & "       0 SRN_DISPER,do_code "
                ' The inner query computes the per-anaesthetist figures under aliases. The outer
                ' SELECT can then test anesthPercent by name to choose gross and net.
                Sql = Sql & "  FROM ( "
                ' A row whose resource type is null or NONE gets 0 in each price column, so an
                ' unassigned slot adds no charge.
                Sql = Sql & " SELECT CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'NONE' "
                Sql = Sql & "          THEN "
                Sql = Sql & "             0 "
                Sql = Sql & "          ELSE "
                ' The nvl around the DECODE returns 0 if the division yields null, so
                ' anesthPercent stays numeric.
                Sql = Sql & "           nvl(  DECODE ( "
                ' Every charge in this query is split evenly over the booking's anaesthetists
                ' whose resource type is not NONE. The DECODE returns 0 when that count is 0, so
                ' the division is never by zero. A row whose own type is NONE gets 0 through the
                ' CASE.
                Sql = Sql & "                (SELECT COUNT (*) COUNT "
                ' Every copy of this count must keep the same filters: type AN, the booking's
                ' serial number and hospital, and a type other than NONE. If one copy drifted,
                ' that column's shares would no longer add up to the package total like the
                ' others.
                Sql = Sql & "                   FROM theatbookresourcesdetl "
                Sql = Sql & "                  WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                        AND THEATBOOKRESOURCESDETL.tb_slno = "
                Sql = Sql & "                               theatbook.tb_slno "
                Sql = Sql & "                        AND THEATBOOKRESOURCESDETL.MH_CODE = "
                Sql = Sql & "                               theatbook.tbc_mhcode "
                Sql = Sql & "                        AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                Sql = Sql & "                                 'NONE') <> 'NONE'), "
                ' Example: a booking with one FIRSTANAS row and one row with a null type has a
                ' count of 1. The FIRSTANAS row takes the whole share, and the null-type row gets
                ' 0 from the CASE.
                Sql = Sql & "                0, 0, "
                ' Example: PK_ANESTHESIAPER 30 with two assigned anaesthetists gives each row an
                ' anesthPercent of 15.
                Sql = Sql & "                (NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAPER, 0) "
                ' The divisor is the same count, evaluated again for this row. With three assigned
                ' anaesthetists, PK_ANESTHESIAPER 30 becomes 10 each.
                Sql = Sql & "                 / (SELECT COUNT (*) COUNT "
                Sql = Sql & "                      FROM theatbookresourcesdetl "
                Sql = Sql & "                     WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                           AND THEATBOOKRESOURCESDETL.tb_slno = "
                Sql = Sql & "                                  theatbook.tb_slno "
                Sql = Sql & "                           AND THEATBOOKRESOURCESDETL.MH_CODE = "
                Sql = Sql & "                                  theatbook.tbc_mhcode "
                Sql = Sql & "                           AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                Sql = Sql & "                                    'NONE') <> 'NONE'))),0) "
                Sql = Sql & "       END "
                Sql = Sql & "          AS anesthPercent, "
                ' anesthPercentAmount follows the same NONE rule and zero-count guard as
                ' anesthPercent, but applies the split percentage to the package's operation
                ' amount.
                Sql = Sql & "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'NONE' "
                Sql = Sql & "          THEN "
                Sql = Sql & "             0 "
                Sql = Sql & "          ELSE "
                Sql = Sql & "      nvl(       DECODE ( "
                Sql = Sql & "                (SELECT COUNT (*) COUNT "
                Sql = Sql & "                   FROM theatbookresourcesdetl "
                Sql = Sql & "                  WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                        AND THEATBOOKRESOURCESDETL.tb_slno = "
                Sql = Sql & "                               theatbook.tb_slno "
                Sql = Sql & "                        AND THEATBOOKRESOURCESDETL.MH_CODE = "
                Sql = Sql & "                               theatbook.tbc_mhcode "
                Sql = Sql & "                        AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                Sql = Sql & "                                 'NONE') <> 'NONE'), "
                Sql = Sql & "                0, 0, "
                ' Example: PK_OPERATIONAMT 10000 at PK_ANESTHESIAPER 30 gives an anaesthesia share
                ' of 3000, which is 1500 per row when there are two anaesthetists.
                Sql = Sql & "                ( ( (NVL (TRNS_PKSURCHARGE.PK_OPERATIONAMT, 0) "
                Sql = Sql & "                     * NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAPER, 0)) "
                ' Dividing by 100 turns the percentage into a fraction of PK_OPERATIONAMT before
                ' the split by the anaesthetist count.
                Sql = Sql & "                   / 100) "
                Sql = Sql & "                 / (SELECT COUNT (*) COUNT "
                Sql = Sql & "                      FROM theatbookresourcesdetl "
                Sql = Sql & "                     WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                           AND THEATBOOKRESOURCESDETL.tb_slno = "
                Sql = Sql & "                                  theatbook.tb_slno "
                Sql = Sql & "                           AND THEATBOOKRESOURCESDETL.MH_CODE = "
                Sql = Sql & "                                  theatbook.tbc_mhcode "
                Sql = Sql & "                           AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                Sql = Sql & "                                    'NONE') <> 'NONE'))),0) "
                Sql = Sql & "       END "
                Sql = Sql & "          AS anesthPercentAmount, "
                ' AnesthAmount is the third price column; the outer query uses it only when
                ' anesthPercent is 0.
                Sql = Sql & "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'NONE' "
                Sql = Sql & "          THEN "
                Sql = Sql & "             0 "
                Sql = Sql & "          ELSE "
                ' This DECODE has no outer nvl. PK_ANESTHESIAAMT is already wrapped in NVL, so a
                ' positive count gives a numeric share and a zero count gives 0.
                Sql = Sql & "             DECODE ( "
                Sql = Sql & "                (SELECT COUNT (*) COUNT "
                Sql = Sql & "                   FROM theatbookresourcesdetl "
                Sql = Sql & "                  WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                        AND THEATBOOKRESOURCESDETL.tb_slno = "
                Sql = Sql & "                               theatbook.tb_slno "
                Sql = Sql & "                        AND THEATBOOKRESOURCESDETL.MH_CODE = "
                Sql = Sql & "                               theatbook.tbc_mhcode "
                Sql = Sql & "                        AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                Sql = Sql & "                                 'NONE') <> 'NONE'), "
                Sql = Sql & "                0, 0, "
                ' The flat package amount is split the same way. For example, PK_ANESTHESIAAMT
                ' 2000 over two anaesthetists is 1000 each.
                Sql = Sql & "                (NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAAMT, 0) "
                Sql = Sql & "                 / (SELECT COUNT (*) COUNT "
                Sql = Sql & "                      FROM theatbookresourcesdetl "
                Sql = Sql & "                     WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                           AND THEATBOOKRESOURCESDETL.tb_slno = "
                Sql = Sql & "                                  theatbook.tb_slno "
                Sql = Sql & "                           AND THEATBOOKRESOURCESDETL.MH_CODE = "
                Sql = Sql & "                                  theatbook.tbc_mhcode "
                Sql = Sql & "                           AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, "
                Sql = Sql & "                                    'NONE') <> 'NONE'))) "
                Sql = Sql & "       END "
                Sql = Sql & "          AS AnesthAmount, "
                ' The type labels match the other modes; an unrecognised type gives a null label.
                Sql = Sql & "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'FIRSTANAS' THEN 'First Anaesthesiologist' "
                Sql = Sql & "          WHEN 'SECONDANAS' THEN 'Second Anaesthesiologist' "
                Sql = Sql & "          WHEN 'NONE' THEN 'None' "
                Sql = Sql & "       END "
                Sql = Sql & "          AS AnesthType, "
                Sql = Sql & "       NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') AnesthTypeCode, "
                Sql = Sql & "       theatbookresourcesdetl.do_code, "
                ' The doctor, speciality-name and speciality-code lookups match those of the other
                ' modes and carry the same at-most-one-row requirement.
                Sql = Sql & "       (SELECT doc_name "
                Sql = Sql & "          FROM doctor "
                Sql = Sql & "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                Sql = Sql & "          doc_name, "
                Sql = Sql & "       (SELECT SPC_DESC "
                Sql = Sql & "          FROM speciality, doctor "
                Sql = Sql & "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                Sql = Sql & "               AND DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                Sql = Sql & "          specialityName, "
                Sql = Sql & "       (SELECT DOCTOR.SP_CODE "
                Sql = Sql & "          FROM doctor "
                Sql = Sql & "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                Sql = Sql & "          SpecialityCode, "
                ' The inner discount and copay columns are zero in package mode.
                Sql = Sql & "       0.00 DicPercent, "
                Sql = Sql & "       0.00 DiscAmount, "
                Sql = Sql & "       0.00 SRN_COPAYPER, "
                Sql = Sql & "       0 AS InsCopayPercent, "
                Sql = Sql & "       0 AS SchmeCopayPercent, "
                Sql = Sql & "       'N' AS insured, "
                Sql = Sql & "       0 Saved, "
                Sql = Sql & "       0 Removed,0 SRN_INCENTPER  "
                ' TRNS_PKSURCHARGE supplies the package percentage, operation amount and flat
                ' anaesthesia amount used by the three price columns above.
                Sql = Sql & "  FROM TRNS_PKSURCHARGE, theatbookresourcesdetl, theatbook "
                ' Comma joins are used, so every join and filter lives in this WHERE clause. A
                ' condition with a "?" can be moved only together with its AddWithValue call.
                Sql = Sql & " WHERE     THEATBOOK.SR_CODE = TRNS_PKSURCHARGE.SR_CODE(+) "
                Sql = Sql & "       AND THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO "
                Sql = Sql & "       AND THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                ' This filter has no (+), so rows come back only when a TRNS_PKSURCHARGE row
                ' matches the surgery. The (+) on the join above does not keep anaesthetists
                ' without a package surcharge.
                Sql = Sql & "       AND TRNS_PKSURCHARGE.SR_CODE = ? "
                objcmd.Parameters.AddWithValue("?", SurgCode.Trim)
                ' PKC_IPOP, PK_OPUKSLNOORIPNO, PK_CODE and TB_CANCEL have no table prefix. Each
                ' must exist in only one of the three joined tables, or Oracle rejects the query
                ' as ambiguous.
                Sql = Sql & "       AND PKC_IPOP = 'I' "
                ' This value is the inpatient number, matched against package rows marked 'I' on
                ' the line above.
                Sql = Sql & "       AND PK_OPUKSLNOORIPNO = ? "
                objcmd.Parameters.AddWithValue("?", IpNo.Trim)
                ' pkCode is the value that selected this branch. It is bound trimmed, so leading
                ' or trailing spaces in the argument do not prevent a match.
                Sql = Sql & "       AND PK_CODE = ? "
                objcmd.Parameters.AddWithValue("?", pkCode.Trim)
                ' The booking filter comes after the package filters, so TbSlno is the fourth
                ' value bound in this mode.
                Sql = Sql & "       AND theatbook.tb_slno = ? "
                objcmd.Parameters.AddWithValue("?", TbSlno.Trim)
                Sql = Sql & "       AND NVL (TB_CANCEL, 'N') = 'N' "
                ' The closing parenthesis of the inner query is part of this fragment, so the last
                ' "?" still lies inside the inner SELECT. Package mode binds five values:
                ' SurgCode, IpNo, pkCode, TbSlno and Mh_code. Rc_Code, AnCode, sc_code and InSlno
                ' are not used.
                Sql = Sql & "       AND THEATBOOK.TBC_MHCODE = ?) "
                objcmd.Parameters.AddWithValue("?", Mh_code.Trim)
            ElseIf (sc_code.Trim.Length > 0) Then
                ' Scheme mode. Net is gross minus DiscAmount, and the tax description, code, rate
                ' and split come from SURMAST_MULTI and TAX. TOTTAX, TOTTAXCH and TOTTAXCR are
                ' returned as zero, so any tax total is worked out after this query.
                Sql = " SELECT anesthPercent SRN_OPPER, "
                ' Example: a SUROPERATIONSCHEME SRN_AMOUNT of 20000, a tariff SRN_PER of 25 and
                ' two anaesthetists give anesthPercent 12.5 and anesthPercentAmount 2500, so
                ' SRN_GROSS is 2500.
                Sql = Sql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                ' Net subtracts the same DiscAmount on either path. Example with SRN_PER 0: a
                ' tariff SRN_AMOUNT of 3000 over two is 1500 each. SRN_DISCOUNTPER 10 gives a
                ' DiscAmount of 150, so SRN_NETAMOUNT is 1350.
                Sql = Sql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount - DiscAmount, anesthPercentAmount - DiscAmount) "
                Sql = Sql & "          SRN_NETAMOUNT, "
                Sql = Sql & "       AnesthType, "
                Sql = Sql & "       AnesthTypeCode, "
                Sql = Sql & "       doc_name, "
                Sql = Sql & "       specialityName, "
                Sql = Sql & "       SpecialityCode, "
                ' Unlike the package and standard modes, the copay columns and the insured flag
                ' pass through from the inner query, where InSlno decides which copay column is
                ' filled.
                Sql = Sql & "       InsCopayPercent, "
                Sql = Sql & "       SchmeCopayPercent, insured, "
                Sql = Sql & "       0 Saved, "
                Sql = Sql & "       0 Removed, "
                Sql = Sql & "       0 SRN_INCENTPER, "
                ' SRN_DISCOUNT carries the per-anaesthetist discount amount, while SRN_DISPER
                ' carries the tariff's discount percent without any split.
                Sql = Sql & "       DiscAmount SRN_DISCOUNT, "
                Sql = Sql & "       DicPercent SRN_DISPER,do_code , TAXDESC ,   TAXCODE ,  TAXPER , 0 TOTTAX , 0 TOTTAXCH , 0 TOTTAXCR , SRN_TAXSPLITPER "
                Sql = Sql & "  FROM ( "
                Sql = Sql & "  SELECT"
                Sql = Sql & "  CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'NONE' "
                Sql = Sql & "          THEN "
                Sql = Sql & "             0 "
                Sql = Sql & "          ELSE  "
                ' The zero-count guard and the NONE rule work as in package mode, here applied to
                ' the scheme tariff SURANESTHscheme.
                Sql = Sql & " nvl(decode((SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode "
                Sql = Sql & "                  AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, 'NONE') <> "
                Sql = Sql & "                         'NONE'),0,0, "
                ' anesthPercent is the scheme tariff's SRN_PER split over the assigned
                ' anaesthetists. For example, 40 over two gives 20 each.
                Sql = Sql & " (NVL (SURANESTHscheme.SRN_PER, 0) "
                ' This is the same divisor as every other price column in this mode, and all
                ' copies must keep identical filters.
                Sql = Sql & "        / (SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode and nvl(THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE,'NONE')<>'NONE' ))),0) END "
                Sql = Sql & "          AS anesthPercent, "
                Sql = Sql & "  CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'NONE' "
                Sql = Sql & "          THEN "
                Sql = Sql & "             0 "
                Sql = Sql & "          ELSE  "
                Sql = Sql & " nvl(decode((SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode "
                Sql = Sql & "                  AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, 'NONE') <> "
                Sql = Sql & "                         'NONE'),0,0, "
                ' The operation amount is looked up for the same surgery, rate code, hospital and
                ' scheme. This scalar subquery must return at most one row; otherwise Oracle
                ' raises an error and the method returns Nothing. With no matching row it yields
                ' null, and the outer NVL turns that into 0. Example: SRN_AMOUNT 20000 at SRN_PER
                ' 25 is 5000, or 2500 per anaesthetist when there are two.
                Sql = Sql & "     nvl(  ( ( ((SELECT NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0) "
                ' The lookup is correlated to the booking's own SR_CODE and hospital, not to
                ' SurgCode, so the operation amount always follows the booked surgery.
                Sql = Sql & "              FROM SUROPERATIONSCHEME "
                Sql = Sql & "             WHERE     SUROPERATIONSCHEME.SR_CODE = THEATBOOK.SR_CODE "
                ' These parameters sit inside the SELECT list, so they bind before every parameter
                ' of the WHERE clause further down.
                Sql = Sql & "                   AND SUROPERATIONSCHEME.RC_CODE = ? "
                ' This Rc_Code is the first parameter of scheme mode and is followed directly by
                ' sc_code.
                objcmd.Parameters.AddWithValue("?", Rc_Code.Trim)
                Sql = Sql & "                   AND SUROPERATIONSCHEME.SRC_MHCODE = THEATBOOK.TBC_MHCODE "
                Sql = Sql & "                   AND SUROPERATIONSCHEME.SC_CODE = ?) "
                objcmd.Parameters.AddWithValue("?", sc_code.Trim)
                ' The operation amount is multiplied by the tariff percent and divided by 100
                ' before the split. A missing tariff row makes the percent 0 and so the amount 0.
                Sql = Sql & "          * NVL (SURANESTHscheme.SRN_PER, 0))/100) "
                Sql = Sql & "        / (SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                ' The inner nvl covers a null from the division, and the outer one covers the
                ' whole DECODE.
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode and nvl(THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE,'NONE')<>'NONE' )),0)),0) END "
                Sql = Sql & "          AS anesthPercentAmount, "
                Sql = Sql & "  CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'NONE' "
                Sql = Sql & "          THEN "
                Sql = Sql & "             0 "
                Sql = Sql & "          ELSE  "
                ' AnesthAmount has no outer nvl here. SRN_AMOUNT is wrapped in NVL inside, so a
                ' positive count still gives a number.
                Sql = Sql & " decode((SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode "
                Sql = Sql & "                  AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, 'NONE') <> "
                Sql = Sql & "                         'NONE'),0,0, "
                ' The flat scheme amount is split evenly, for example 3000 over two is 1500 each.
                ' It becomes gross only when SRN_PER is zero.
                Sql = Sql & "       (NVL (SRN_AMOUNT, 0) "
                ' SRN_AMOUNT has no table prefix. It resolves against the inner FROM list, because
                ' SUROPERATIONSCHEME is visible only inside its own scalar subqueries, and it must
                ' belong to just one of those tables.
                Sql = Sql & "        / (SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode and nvl(THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE,'NONE')<>'NONE' ))) END "
                Sql = Sql & "          AS AnesthAmount, "
                ' The labels match the other modes, and this CASE also has no ELSE.
                Sql = Sql & "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'FIRSTANAS' THEN 'First Anaesthesiologist' "
                Sql = Sql & "          WHEN 'SECONDANAS' THEN 'Second Anaesthesiologist' "
                Sql = Sql & "          WHEN 'NONE' THEN 'None' "
                Sql = Sql & "       END "
                Sql = Sql & "          AS AnesthType, "
                Sql = Sql & "       NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') AnesthTypeCode, "
                Sql = Sql & "       theatbookresourcesdetl.do_code, "
                Sql = Sql & "       (SELECT doc_name "
                Sql = Sql & "          FROM doctor "
                Sql = Sql & "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                Sql = Sql & "          doc_name, "
                Sql = Sql & "       (SELECT SPC_DESC "
                Sql = Sql & "          FROM speciality, doctor "
                Sql = Sql & "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                Sql = Sql & "               AND DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                Sql = Sql & "          specialityName, "
                Sql = Sql & "       (SELECT DOCTOR.SP_CODE "
                Sql = Sql & "          FROM doctor "
                Sql = Sql & "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                Sql = Sql & "          SpecialityCode, "
                ' DicPercent is the tariff's SRN_DISCOUNTPER as stored. It is not divided by the
                ' anaesthetist count, and it is not zeroed for NONE rows as the amounts are.
                Sql = Sql & "       NVL (SRN_DISCOUNTPER, 0) DicPercent, "
                ' DiscAmount, by contrast, is 0 for a null or NONE type and is otherwise divided
                ' over the assigned anaesthetists.
                Sql = Sql & "  CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'NONE' "
                Sql = Sql & "          THEN "
                Sql = Sql & "             0 "
                Sql = Sql & "          ELSE  "
                Sql = Sql & " nvl( decode((SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode "
                Sql = Sql & "                  AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, 'NONE') <> "
                Sql = Sql & "                         'NONE'),0,0, "
                ' The discount follows the pricing path. When SRN_PER is zero, it is the
                ' per-anaesthetist share of SRN_AMOUNT times SRN_DISCOUNTPER over 100. Otherwise it
                ' is taken from the per-anaesthetist percentage amount. Example: 2500 at
                ' SRN_DISCOUNTPER 10 gives a DiscAmount of 250 and a net of 2250.
                Sql = Sql & "       DECODE ( "
                Sql = Sql & "          NVL (SURANESTHscheme.SRN_PER, 0), "
                ' Flat path: the tariff SRN_AMOUNT times the discount percent, divided by 100 and
                ' then by the count. Example: 3000 at 10 percent over two anaesthetists is 150
                ' each.
                Sql = Sql & "          0, ( ( (NVL (SRN_AMOUNT, 0) * NVL (SRN_DISCOUNTPER, 0)) / 100) "
                Sql = Sql & "               / (SELECT COUNT (*) COUNT "
                Sql = Sql & "                    FROM theatbookresourcesdetl "
                Sql = Sql & "                   WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                         AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                         AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode and nvl(THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE,'NONE')<>'NONE' )), "
                ' Percentage path: if SUROPERATIONSCHEME has no matching row, the subquery yields
                ' null, the whole product is null, and the outer nvl makes DiscAmount 0.
                Sql = Sql & "          ( ( ( (( (SELECT NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0) "
                Sql = Sql & "                     FROM SUROPERATIONSCHEME "
                Sql = Sql & "                    WHERE SUROPERATIONSCHEME.SR_CODE = THEATBOOK.SR_CODE "
                ' This second Rc_Code and sc_code pair repeats the operation lookup for the
                ' discount. It must keep this position in the parameter list, after the pair bound
                ' for anesthPercentAmount.
                Sql = Sql & "                          AND SUROPERATIONSCHEME.RC_CODE = ? "
                objcmd.Parameters.AddWithValue("?", Rc_Code.Trim)
                Sql = Sql & "                          AND SUROPERATIONSCHEME.SRC_MHCODE = "
                Sql = Sql & "                                 THEATBOOK.TBC_MHCODE "
                Sql = Sql & "                          AND SUROPERATIONSCHEME.SC_CODE = ?) "
                objcmd.Parameters.AddWithValue("?", sc_code.Trim)
                ' The tariff percent is applied before the split and the discount percent after
                ' it. The result equals applying both percents to the total and then dividing by
                ' the count.
                Sql = Sql & "                 * NVL (SURANESTHscheme.SRN_PER, 0))/100) "
                Sql = Sql & "               / (SELECT COUNT (*) COUNT "
                Sql = Sql & "                    FROM theatbookresourcesdetl "
                Sql = Sql & "                   WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                         AND THEATBOOKRESOURCESDETL.tb_slno = "
                Sql = Sql & "                                theatbook.tb_slno "
                Sql = Sql & "                         AND THEATBOOKRESOURCESDETL.MH_CODE = "
                Sql = Sql & "                                theatbook.tbc_mhcode and nvl(THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE,'NONE')<>'NONE' )) "
                Sql = Sql & "             * NVL (SRN_DISCOUNTPER, 0)) "
                Sql = Sql & "           / 100)) ),0) END"
                ' After DiscAmount, the inner list goes on with constant columns and then exactly
                ' one of the copay blocks below. Each block ends with a comma so that the tax
                ' columns can follow.
                Sql = Sql & "          DiscAmount,0 Saved,0 Removed,0 SRN_INCENTPER ,"

                ' Patient insurance takes priority over the scheme copay. With InSlno set,
                ' InsCopayPercent is filled and SchmeCopayPercent is 0. Otherwise the scheme's
                ' SRN_COPAYPER goes into SchmeCopayPercent. Both paths set insured to 'Y'. The two
                ' InSlno parameters bind between the discount parameters and the WHERE parameters.
                If InSlno.Trim.Length > 0 Then
                    ' The CASE has no ELSE, so an unrecognised resource type gives a null
                    ' InsCopayPercent, while NONE rows get 0.
                    Sql = Sql & "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                    Sql = Sql & "          WHEN 'FIRSTANAS' "
                    Sql = Sql & "          THEN "
                    ' The copay percent is split only among anaesthetists of the same resource
                    ' type, not among all of them. For example, IP_COPAYMENTPER 20 with two
                    ' FIRSTANAS rows puts 10 on each FIRSTANAS row. The PATINSURANCE lookup must
                    ' return at most one row for the INS_SLNO.
                    Sql = Sql & "             nvl(       (SELECT NVL (PATINSURANCE.IP_COPAYMENTPER, 0) "
                    Sql = Sql & "                FROM PATINSURANCE "
                    ' INS_SLNO is matched against the trimmed InSlno. The same value is bound
                    ' again for the SECONDANAS branch below.
                    Sql = Sql & "               WHERE PATINSURANCE.INS_SLNO = ?) "
                    ' In scheme mode this is the fifth parameter, after both Rc_Code and sc_code
                    ' pairs.
                    objcmd.Parameters.AddWithValue("?", InSlno.Trim)
                    ' If PATINSURANCE has no row for this INS_SLNO, the subquery yields null, the
                    ' quotient is null, and the surrounding nvl returns 0.
                    Sql = Sql & "             / (SELECT COUNT (*) COUNT "
                    Sql = Sql & "                  FROM theatbookresourcesdetl "
                    Sql = Sql & "                 WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    Sql = Sql & "                       AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                    Sql = Sql & "                       AND THEATBOOKRESOURCESDETL.MH_CODE = "
                    Sql = Sql & "                              theatbook.tbc_mhcode "
                    Sql = Sql & "                       AND NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, "
                    Sql = Sql & "                                'NONE') = 'FIRSTANAS') ,0)"
                    ' SECONDANAS rows repeat the lookup but divide by the number of SECONDANAS
                    ' rows instead.
                    Sql = Sql & "          WHEN 'SECONDANAS' "
                    Sql = Sql & "          THEN "
                    Sql = Sql & "               nvl(     (SELECT NVL (PATINSURANCE.IP_COPAYMENTPER, 0) "
                    Sql = Sql & "                FROM PATINSURANCE "
                    Sql = Sql & "               WHERE PATINSURANCE.INS_SLNO = ?) "
                    ' This is the sixth parameter in scheme mode when InSlno is given.
                    objcmd.Parameters.AddWithValue("?", InSlno.Trim)
                    Sql = Sql & "             / (SELECT COUNT (*) COUNT "
                    Sql = Sql & "                  FROM theatbookresourcesdetl "
                    Sql = Sql & "                 WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    Sql = Sql & "                       AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                    Sql = Sql & "                       AND THEATBOOKRESOURCESDETL.MH_CODE = "
                    Sql = Sql & "                              theatbook.tbc_mhcode "
                    Sql = Sql & "                       AND NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, "
                    Sql = Sql & "                                'NONE') = 'SECONDANAS'),0) "
                    Sql = Sql & "          WHEN 'NONE' "
                    Sql = Sql & "          THEN "
                    Sql = Sql & "             0 "
                    Sql = Sql & "       END "
                    Sql = Sql & "        AS InsCopayPercent, "
                    ' insured is 'Y' whenever InSlno was given, even when the PATINSURANCE lookup
                    ' found nothing and the copay is 0.
                    Sql = Sql & "        0 AS SchmeCopayPercent,'Y' as insured , "
                ElseIf sc_code.Trim.Length > 0 Then
                    Sql = Sql & "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                    Sql = Sql & "          WHEN 'FIRSTANAS' "
                    Sql = Sql & "          THEN "
                    ' The scheme copay uses the same per-type split. A null SRN_COPAYPER counts as
                    ' 0.
                    Sql = Sql & "              nvl(     nvl(SURANESTHscheme.SRN_COPAYPER,0)  "
                    ' Example: SRN_COPAYPER 30 with one FIRSTANAS row and one SECONDANAS row gives
                    ' 30 to each, because each type divides by its own count of 1.
                    Sql = Sql & "             / (SELECT COUNT (*) COUNT "
                    Sql = Sql & "                  FROM theatbookresourcesdetl "
                    Sql = Sql & "                 WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    Sql = Sql & "                       AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                    Sql = Sql & "                       AND THEATBOOKRESOURCESDETL.MH_CODE = "
                    Sql = Sql & "                              theatbook.tbc_mhcode "
                    Sql = Sql & "                       AND NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, "
                    Sql = Sql & "                                'NONE') = 'FIRSTANAS'),0) "
                    Sql = Sql & "          WHEN 'SECONDANAS' "
                    Sql = Sql & "          THEN "
                    ' Without a SURANESTHscheme row, the inner nvl gives 0, so SchmeCopayPercent
                    ' is 0 while insured is still 'Y'.
                    Sql = Sql & "               nvl(      nvl(SURANESTHscheme.SRN_COPAYPER,0)  "
                    Sql = Sql & "             / (SELECT COUNT (*) COUNT "
                    Sql = Sql & "                  FROM theatbookresourcesdetl "
                    Sql = Sql & "                 WHERE THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                    Sql = Sql & "                       AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                    Sql = Sql & "                       AND THEATBOOKRESOURCESDETL.MH_CODE = "
                    Sql = Sql & "                              theatbook.tbc_mhcode "
                    Sql = Sql & "                       AND NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, "
                    Sql = Sql & "                                'NONE') = 'SECONDANAS') ,0)"
                    Sql = Sql & "          WHEN 'NONE' "
                    Sql = Sql & "          THEN "
                    Sql = Sql & "             0 "
                    Sql = Sql & "       END "
                    Sql = Sql & "         AS SchmeCopayPercent, "
                    Sql = Sql & "        0 AS InsCopayPercent,'Y' as insured , "
                Else

                    Sql = Sql & "        0 AS InsCopayPercent,"
                    Sql = Sql & "        0 AS SchmeCopayPercent,'N' as insured , "
                End If
                ' TAXDESC and TAXPER come from TAX and are null when the surgery's tax code has no
                ' TAX row. TAXCODE and SRN_TAXSPLITPER come from SURMAST_MULTI.
                Sql = Sql & "  TAX.TXC_DESC TAXDESC , SURMAST_MULTI.SRC_TAXCODE TAXCODE , TAX.TXN_SALPER TAXPER , SURMAST_MULTI.SRN_TAXSPLITPER "
                ' Six tables are joined with comma syntax. The scheme tariff, SURMAST and TAX are
                ' outer-joined, while SURMAST_MULTI becomes required through the hospital filter
                ' below.
                Sql = Sql & "  FROM SURANESTHscheme, theatbookresourcesdetl, theatbook , SURMAST , SURMAST_MULTI , TAX "
                Sql = Sql & " WHERE     THEATBOOK.SR_CODE = SURANESTHscheme.SR_CODE(+) "
                Sql = Sql & "       AND THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO "
                Sql = Sql & "       AND THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "       AND THEATBOOK.TBC_MHCODE = SURANESTHscheme.SRC_MHCODE(+) "
                ' SURMAST is reached from the booking's own SR_CODE, so the tax data follows the
                ' booked surgery, not the SurgCode argument.
                Sql = Sql & "   AND  THEATBOOK.SR_CODE = surmast.sr_code(+) "
                ' SURMAST_MULTI is joined to SURMAST by surgery code. If several SURMAST_MULTI
                ' rows match the surgery and hospital, each anaesthetist row is returned once per
                ' match.
                Sql = Sql & "  and SURMAST.SR_CODE  = SURMAST_MULTI.SR_CODE(+) "
                ' This hospital filter on SURMAST_MULTI has no (+), so rows come back only when
                ' the surgery has a SURMAST_MULTI entry for this hospital. TAX stays outer-joined,
                ' so an unmatched tax code gives null TAXDESC and TAXPER rather than dropping the
                ' row.
                Sql = Sql & "  AND SURMAST_MULTI.SRC_MHCODE = ? "
                ' This Mh_code is the first WHERE parameter, bound after the parameters used in
                ' the SELECT list and the copay block.
                objcmd.Parameters.AddWithValue("?", Mh_code.Trim)
                Sql = Sql & "  AND SURMAST_MULTI.SRC_TAXCODE = TAX.TX_CODE(+) "
                ' The tariff is matched on rate code, surgery code, anaesthesia code and scheme
                ' code, all marked (+) so that the join stays outer.
                Sql = Sql & "       AND SURANESTHscheme.RC_CODE(+) = ? "
                objcmd.Parameters.AddWithValue("?", Rc_Code.Trim)
                Sql = Sql & "       AND SURANESTHscheme.SR_CODE(+) = ? "
                ' As in the other modes, a SurgCode that differs from the booking's SR_CODE leaves
                ' the tariff side empty instead of removing rows.
                objcmd.Parameters.AddWithValue("?", SurgCode.Trim)
                Sql = Sql & "       AND SURANESTHscheme.AN_CODE(+) = ? "
                objcmd.Parameters.AddWithValue("?", AnCode.Trim)
                ' The scheme tariff is outer-joined on the scheme code as well. With no
                ' SURANESTHscheme row for this scheme, the amounts fall to 0 through NVL instead
                ' of the anaesthetist being dropped.
                Sql = Sql & "       AND SURANESTHSCHEME.SC_CODE(+) = ? "
                objcmd.Parameters.AddWithValue("?", sc_code.Trim)
                Sql = Sql & "       AND theatbook.tb_slno = ? "
                objcmd.Parameters.AddWithValue("?", TbSlno.Trim)
                Sql = Sql & "       AND NVL (TB_CANCEL, 'N') = 'N' "
                Sql = Sql & "       AND THEATBOOK.TBC_MHCODE = ? ) "
                ' Scheme mode binds eleven values, or thirteen with InSlno: Rc_Code, sc_code,
                ' Rc_Code, sc_code, then the two InSlno values if given, then Mh_code, Rc_Code,
                ' SurgCode, AnCode, sc_code, TbSlno and Mh_code. IpNo and pkCode are not used.
                objcmd.Parameters.AddWithValue("?", Mh_code.Trim)
            Else
                ' Standard mode uses the suranesth tariff and the SUROPERATION amount for the rate
                ' code, with no scheme and no copay. DicPercent and DiscAmount are literal zeros
                ' in the inner query, so net equals gross. The tax columns are empty placeholders,
                ' so the column names match the scheme mode.
                Sql = " SELECT anesthPercent SRN_OPPER, "
                ' Example: a SUROPERATION SRN_AMOUNT of 15000, a suranesth SRN_PER of 20 and two
                ' anaesthetists give anesthPercent 10 and anesthPercentAmount 1500, so SRN_GROSS
                ' and SRN_NETAMOUNT are both 1500.
                Sql = Sql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                Sql = Sql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount - DiscAmount, anesthPercentAmount - DiscAmount) "
                Sql = Sql & "          SRN_NETAMOUNT, "
                Sql = Sql & "       AnesthType, "
                Sql = Sql & "       AnesthTypeCode, "
                Sql = Sql & "       doc_name, "
                Sql = Sql & "       specialityName, "
                Sql = Sql & "       SpecialityCode, "
                ' The copay columns and insured come from inner constants, so standard rows are
                ' always 'N' and carry no copay.
                Sql = Sql & "       InsCopayPercent, "
                Sql = Sql & "       SchmeCopayPercent, insured, "
                Sql = Sql & "       0 Saved, "
                Sql = Sql & "       0 Removed, "
                Sql = Sql & "       0 SRN_INCENTPER, "
                Sql = Sql & "       DiscAmount SRN_DISCOUNT, "
                Sql = Sql & "       DicPercent SRN_DISPER,do_code,  '' TAXDESC , '' TAXCODE , 0 TAXPER , 0 TOTTAX , 0 TOTTAXCH , 0 TOTTAXCR , 0 SRN_TAXSPLITPER  "
                Sql = Sql & "  FROM ( "
                Sql = Sql & " SELECT"
                ' anesthPercent is suranesth's SRN_PER split over the assigned anaesthetists, with
                ' the same NONE and zero-count rules as the other modes.
                Sql = Sql & "  CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'NONE' "
                Sql = Sql & "          THEN "
                Sql = Sql & "             0 "
                Sql = Sql & "          ELSE  "
                Sql = Sql & " nvl(decode((SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode "
                Sql = Sql & "                  AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, 'NONE') <> "
                Sql = Sql & "                         'NONE'),0,0, "
                Sql = Sql & " (NVL (suranesth.SRN_PER, 0) "
                Sql = Sql & "        / (SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE =  theatbook.tbc_mhcode and nvl(THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE,'NONE')<>'NONE' ))),0) END "
                Sql = Sql & "          AS anesthPercent, "
                Sql = Sql & "  CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'NONE' "
                Sql = Sql & "          THEN "
                Sql = Sql & "             0 "
                Sql = Sql & "          ELSE  "
                Sql = Sql & " nvl(decode((SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode "
                Sql = Sql & "                  AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, 'NONE') <> "
                Sql = Sql & "                         'NONE'),0,0, "
                ' This scalar subquery must return at most one SUROPERATION row for the surgery,
                ' rate code and hospital. Example: SRN_AMOUNT 15000 at SRN_PER 20 gives 3000, or
                ' 1500 each for two anaesthetists.
                Sql = Sql & "       ( ( ((SELECT NVL (SUROPERATION.SRN_AMOUNT, 0) "
                Sql = Sql & "              FROM SUROPERATION "
                Sql = Sql & "             WHERE     SUROPERATION.SR_CODE = THEATBOOK.SR_CODE "
                ' Unlike scheme mode, this operation lookup has no scheme code; it matches only on
                ' surgery, rate code and hospital.
                Sql = Sql & "                   AND SUROPERATION.RC_CODE = ? "
                ' This Rc_Code is bound first in standard mode because its "?" sits in the SELECT
                ' list, ahead of the WHERE clause.
                objcmd.Parameters.AddWithValue("?", Rc_Code.ToString.Trim)
                Sql = Sql & "                   AND SUROPERATION.SRC_MHCODE = THEATBOOK.TBC_MHCODE) "
                ' A missing SUROPERATION row gives null here, and the outer nvl on this column
                ' turns it into 0.
                Sql = Sql & "          * NVL (suranesth.SRN_PER, 0))/100) "
                Sql = Sql & "        / (SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE =  theatbook.tbc_mhcode and nvl(THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE,'NONE')<>'NONE'  ))),0) END"
                Sql = Sql & "          AS anesthPercentAmount, "
                Sql = Sql & "  CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'NONE' "
                Sql = Sql & "          THEN "
                Sql = Sql & "             0 "
                Sql = Sql & "          ELSE  "
                Sql = Sql & " decode((SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE = theatbook.tbc_mhcode "
                Sql = Sql & "                  AND NVL (THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE, 'NONE') <> "
                Sql = Sql & "                         'NONE'),0,0, "
                ' SRN_AMOUNT has no table prefix and resolves against the inner FROM list, because
                ' SUROPERATION's column of that name is visible only inside its subquery. Example:
                ' 4000 over two anaesthetists is 2000 each, and it is used as gross only when
                ' SRN_PER is 0.
                Sql = Sql & "       (NVL (SRN_AMOUNT, 0) "
                Sql = Sql & "        / (SELECT COUNT (*) COUNT "
                Sql = Sql & "             FROM theatbookresourcesdetl "
                Sql = Sql & "            WHERE     THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.tb_slno = theatbook.tb_slno "
                Sql = Sql & "                  AND THEATBOOKRESOURCESDETL.MH_CODE =  theatbook.tbc_mhcode and nvl(THEATBOOKRESOURCESDETL.TBC_RESOURCETYPE,'NONE')<>'NONE' ))) END "
                Sql = Sql & "          AS AnesthAmount, "
                Sql = Sql & "       CASE NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') "
                Sql = Sql & "          WHEN 'FIRSTANAS' THEN 'First Anaesthesiologist' "
                Sql = Sql & "          WHEN 'SECONDANAS' THEN 'Second Anaesthesiologist' "
                Sql = Sql & "          WHEN 'NONE' THEN 'None' "
                Sql = Sql & "       END "
                Sql = Sql & "          AS AnesthType, "
                Sql = Sql & "       NVL (theatbookresourcesdetl.TBC_RESOURCETYPE, 'NONE') AnesthTypeCode, "
                Sql = Sql & "       theatbookresourcesdetl.do_code, "
                Sql = Sql & "       (SELECT doc_name "
                Sql = Sql & "          FROM doctor "
                Sql = Sql & "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                Sql = Sql & "          doc_name, "
                Sql = Sql & "       (SELECT SPC_DESC "
                Sql = Sql & "          FROM speciality, doctor "
                Sql = Sql & "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                Sql = Sql & "               AND DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                Sql = Sql & "          specialityName, "
                Sql = Sql & "       (SELECT DOCTOR.SP_CODE "
                Sql = Sql & "          FROM doctor "
                Sql = Sql & "         WHERE DOCTOR.DO_CODE = THEATBOOKRESOURCESDETL.DO_CODE) "
                Sql = Sql & "          SpecialityCode, "
                Sql = Sql & "          0.00 DicPercent,0.00 DiscAmount,0.00 SRN_COPAYPER,"
                Sql = Sql & "        0 AS InsCopayPercent,"
                Sql = Sql & "        0 AS SchmeCopayPercent,'N' as insured,0 Saved,0 Removed,0 SRN_INCENTPER   "
                ' Only suranesth is outer-joined. The resource and booking tables use plain joins,
                ' so a booking without AN resources returns no rows.
                Sql = Sql & "  FROM suranesth, theatbookresourcesdetl, theatbook "
                Sql = Sql & " WHERE     THEATBOOK.SR_CODE = suranesth.SR_CODE(+) "
                Sql = Sql & "       AND THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO "
                Sql = Sql & "       AND THEATBOOKRESOURCESDETL.TBC_TYPE = 'AN' "
                Sql = Sql & "       AND THEATBOOK.TBC_MHCODE = suranesth.SRC_MHCODE(+) "
                ' This second Rc_Code filters the tariff. Standard mode binds six values: Rc_Code
                ' twice, then SurgCode, AnCode, TbSlno and Mh_code. IpNo, sc_code, InSlno and
                ' pkCode are not bound.
                Sql = Sql & "       AND suranesth.RC_CODE(+) = ? "
                objcmd.Parameters.AddWithValue("?", Rc_Code.ToString.Trim)
                Sql = Sql & "       AND suranesth.SR_CODE(+) = ? "
                objcmd.Parameters.AddWithValue("?", SurgCode.Trim)
                Sql = Sql & "       AND SURANESTH.AN_CODE (+)= ? "
                objcmd.Parameters.AddWithValue("?", AnCode.Trim)
                Sql = Sql & "       AND theatbook.tb_slno = ? "
                objcmd.Parameters.AddWithValue("?", TbSlno.Trim)
                Sql = Sql & "       AND NVL (TB_CANCEL, 'N') = 'N' "
                ' The closing parenthesis ends the inner query, so the outer SELECT has no
                ' parameters of its own.
                Sql = Sql & "       AND THEATBOOK.TBC_MHCODE = ? )"
                objcmd.Parameters.AddWithValue("?", Mh_code.Trim)
            End If

            ' The command text is assigned only after the branch has finished, so the SQL and its
            ' positional parameter list are complete together.
            objcmd.CommandText = Sql
            ' ExecuteReader sends the text with the collected parameters. The Using block disposes
            ' the reader after Load has read every row, even if Load throws.
            Using ObjDataReader As OleDb.OleDbDataReader = objcmd.ExecuteReader()
                dt.Load(ObjDataReader)
            End Using
            objcon.Close()
            ' The Finally block still runs after this Return, so the connection and command are
            ' released before the caller receives the table.
            Return dt
        Catch ex As Exception
            'Record the exception using the AppSetting Class
            ObjAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any failure is logged and turned into Nothing rather than rethrown. That includes a
            ' Nothing argument reaching Trim, an Oracle error, or a scalar subquery returning more
            ' than one row.
            Return Nothing
        Finally
            ' Close runs here again after the Close in the Try. Calling Close on an already closed
            ' OleDbConnection does nothing, so this only takes effect when the Try exits early.
            objcon.Close()
            ' The command is disposed before its connection. Both are created per call, so neither
            ' outlives this method.
            objcmd.Dispose()
            objcon.Dispose()
            ObjAppSettings = Nothing
        End Try
    End Function

#End Region

End Class
