' Rebuilds a table of anesthesiologist fee rows for one surgery from the rows passed in
' _dtAntheDoc, recomputing each active anesthesiologist's share from Oracle fee tables through OLE
' DB. Each input row takes one pricing path: Direct = "Y" copies the input values, otherwise a
' non-empty pkCode reads TRNS_PKSURCHARGE, a non-empty Sc_Code reads the scheme tables
' SURANESTHscheme and SUROPERATIONSCHEME, and anything else reads suranesth and SUROPERATION. Rows
' typed NONE or flagged Removed = 1, and rows whose query finds nothing, keep their input values.
' One connection and one command serve every query in the loop, so parameters are cleared and
' re-added in placeholder order each time. Any exception is logged and the method returns Nothing.
Imports System
Imports System.Linq
Imports System.Data.OleDb
Imports System.Data
Imports Cylaza.Sysatro.CAS.CommonLayer
Imports System.Web
Imports System.Reflection

Partial Public Class TheaterDAL

    ''' <summary>
    ''' Every branch reads _dtAntheDoc columns by name (AnesthType, AnesthTypeName, do_code,
    ''' Doc_Name, Removed, DicPercent, DiscAmount, SRN_GROSS, the tax columns and others), so a
    ''' missing column throws and the method returns Nothing. The optional codes are tested in a
    ''' fixed order: Direct, then pkCode, then Sc_Code, so a package code wins when a scheme code is
    ''' also given. InSlno is read only on the scheme path. A non-empty operationFee replaces the
    ''' operation amount from the database and is sent as a text parameter.
    ''' </summary>
    Public Function GetAnesthetiologistIPFeeDetailsEdit(ByVal _dtAntheDoc As DataTable, ByVal SurgCode As String, ByVal IpNo As String, ByVal Mh_code As String, ByVal AnCode As String, ByVal RcCode As String, ByVal operationFee As String, Optional ByVal Sc_Code As String = "", Optional ByVal InSlno As String = "", Optional ByVal pkCode As String = "", Optional ByVal Direct As String = "N") As DataTable
        Dim _appSettings As AppSettings = New AppSettings()
        Dim dbConn As OleDbConnection = New OleDbConnection
        Dim dbCmd As New OleDbCommand
        Dim dt_Antheoperation As DataTable = New DataTable
        Dim strsql As String = ""
        ' Output table. Each branch of the loop adds exactly one row per input row, so the result
        ' has the same row count and order as _dtAntheDoc.
        Dim dt_FinalAntheOp As DataTable = New DataTable

        ' Columns added without a type are String, so gross, discount, net and tax values are
        ' stored as text. Only the two copay columns are Double. Code that does arithmetic on this
        ' table must convert first.
        dt_FinalAntheOp.Columns.Add("AnesthType")
        dt_FinalAntheOp.Columns.Add("AnesthTypeCode")
        dt_FinalAntheOp.Columns.Add("do_code")
        dt_FinalAntheOp.Columns.Add("doc_name")
        dt_FinalAntheOp.Columns.Add("specialityName")
        dt_FinalAntheOp.Columns.Add("SpecialityCode")
        dt_FinalAntheOp.Columns.Add("SRN_OPPER")

        dt_FinalAntheOp.Columns.Add("SRN_GROSS")
        dt_FinalAntheOp.Columns.Add("SRN_DISPER")
        dt_FinalAntheOp.Columns.Add("SRN_DISCOUNT")
        dt_FinalAntheOp.Columns.Add("SRN_INCENTPER")

        dt_FinalAntheOp.Columns.Add("InsCopayPercent", GetType(Double))
        dt_FinalAntheOp.Columns.Add("SchmeCopayPercent", GetType(Double))
        dt_FinalAntheOp.Columns.Add("insured")
        dt_FinalAntheOp.Columns.Add("Saved")
        dt_FinalAntheOp.Columns.Add("Removed")
        dt_FinalAntheOp.Columns.Add("SRN_NETAMOUNT")

        dt_FinalAntheOp.Columns.Add("TAXDESC")
        dt_FinalAntheOp.Columns.Add("TAXCODE")
        dt_FinalAntheOp.Columns.Add("TAXPER")

        dt_FinalAntheOp.Columns.Add("TOTTAX")
        dt_FinalAntheOp.Columns.Add("TOTTAXCH")
        dt_FinalAntheOp.Columns.Add("TOTTAXCR")
        dt_FinalAntheOp.Columns.Add("SRN_TAXSPLITPER")

        Try
            ' One connection is opened here and shared by every query in the loop. The Finally
            ' block closes and disposes it whether the method returns normally or fails.
            dbConn.ConnectionString = _appSettings.GetConnectionString
            dbConn.Open()
            dbCmd.Connection = dbConn
            Dim dr As DataRow

            Dim dtTax As New DataTable
            Dim drtx As DataRow
            dbCmd.Parameters.Clear()
            strsql = " SELECT NVL(TAX.TXC_DESC , '') TAXDESC , NVL( TAX.TX_CODE , '') TAXCODE, NVL(TAX.TXN_SALPER, 0) TAXPER , NVL(SRN_TAXSPLITPER , 0) SRN_TAXSPLITPER FROM TAX , SURMAST_MULTI WHERE "
            strsql += " SURMAST_MULTI.SRC_TAXCODE  =  TAX.TX_CODE(+) "
            strsql += " AND  SURMAST_MULTI.SRC_MHCODE = ? "
            dbCmd.Parameters.AddWithValue("?", Mh_code.Trim())
            strsql += " AND  SURMAST_MULTI.SR_CODE = ? "
            dbCmd.Parameters.AddWithValue("?", SurgCode.Trim())
            dbCmd.CommandText = strsql
            Using reader As OleDbDataReader = dbCmd.ExecuteReader()
                dtTax.Load(reader)
            End Using

            ' A new output row and a new dt_Antheoperation are made on each pass. Without that
            ' reset, the previous row's query result would still be loaded, and the Rows.Count
            ' tests below would price this row with another doctor's fee.
            For Each dr In _dtAntheDoc.Rows
                drtx = dt_FinalAntheOp.NewRow()
                dt_Antheoperation = New DataTable

                ' Direct mode runs no query. It copies the row and renames some fields on the way:
                ' AnesthTypeName becomes AnesthType, AnesthType becomes AnesthTypeCode, DicPercent
                ' becomes SRN_DISPER and DiscAmount becomes SRN_DISCOUNT. Both copays are forced
                ' to 0.
                If Direct = "Y" Then

                    drtx("AnesthType") = dr("AnesthTypeName")
                    drtx("AnesthTypeCode") = dr("AnesthType")
                    drtx("do_code") = dr("do_code")
                    drtx("doc_name") = dr("Doc_Name")

                    drtx("SRN_OPPER") = dr("SRN_OPPER")

                    drtx("SRN_GROSS") = dr("SRN_GROSS")
                    drtx("SRN_NETAMOUNT") = dr("SRN_NETAMOUNT")
                    drtx("SRN_DISPER") = dr("DicPercent")
                    drtx("SRN_DISCOUNT") = dr("DiscAmount")
                    drtx("SRN_INCENTPER") = dr("SRN_INCENTPER")
                    drtx("InsCopayPercent") = 0
                    drtx("SchmeCopayPercent") = 0

                    drtx("insured") = dr("insured")
                    drtx("Saved") = dr("Saved")
                    drtx("Removed") = dr("Removed")
                    drtx("TAXDESC") = dr("TAXDESC")
                    drtx("TAXCODE") = dr("TAXCODE")
                    drtx("TAXPER") = dr("TAXPER")

                    drtx("TOTTAX") = dr("TOTTAX")
                    drtx("TOTTAXCH") = dr("TOTTAXCH")
                    drtx("TOTTAXCR") = dr("TOTTAXCR")

                    drtx("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")

                    dt_FinalAntheOp.Rows.Add(drtx)
                    ' AcceptChanges after each Add leaves every output row in the Unchanged state.
                    ' A caller that uses RowState or GetChanges on the result therefore sees no
                    ' added rows.
                    dt_FinalAntheOp.AcceptChanges()
                ElseIf pkCode.Trim.Length > 0 Then
                    ' Only rows that are neither NONE nor removed are re-priced. The others fall
                    ' to the Else below and are copied unchanged. VB's And evaluates both
                    ' comparisons, so Removed is read even when AnesthType is NONE.
                    If dr("AnesthType") <> "NONE" And dr("Removed") <> 1 Then

                        ' The command is shared across iterations, so old parameters must be
                        ' cleared. OleDb binds each ? by position, not by name. Every AddWithValue
                        ' must be made in the order its ? appears in strsql. Moving an SQL
                        ' fragment without also moving its AddWithValue shifts every later value.
                        dbCmd.Parameters.Clear()
                        ' The outer select picks the fee. When the per-head percent is 0 or NULL,
                        ' DECODE takes the flat AnesthAmount; otherwise it takes
                        ' anesthPercentAmount. SRN_NETAMOUNT starts equal to gross, because this
                        ' path applies the discount afterwards in VB.
                        strsql = " SELECT anesthPercent SRN_OPPER, "
                        strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                        strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) "
                        strsql += "          SRN_NETAMOUNT, "
                        strsql += "       AnesthType, "
                        strsql += "       AnesthTypeCode, "
                        strsql += "       doc_name, "
                        strsql += "       specialityName, "
                        strsql += "       SpecialityCode, "
                        strsql += "       0 InsCopayPercent, "
                        strsql += "       0 AS SchmeCopayPercent, "
                        strsql += "       'N' AS insured, "
                        strsql += "       0 Saved, "
                        strsql += "       0 Removed, "
                        strsql += "       0 SRN_INCENTPER, "
                        strsql += "       0 SRN_DISCOUNT, "
                        strsql += "       0 SRN_DISPER,do_code "
                        strsql += "  FROM ( "
                        strsql += " SELECT (NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAPER, 0)  "
                        ' Select returns the input rows that are not NONE and not removed. Its
                        ' count N is written into the SQL as a literal divisor, so the percent and
                        ' amounts are split evenly among the active anesthesiologists. For
                        ' example, PK_ANESTHESIAPER 30 with N = 2 gives anesthPercent 15.
                        ' CopyToDataTable throws when no row matches, and the Catch turns that
                        ' into a Nothing result.
                        strsql = strsql & "        /" & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ") "
                        strsql += "          AS anesthPercent, "
                        ' A supplied operationFee replaces PK_OPERATIONAMT. For example, fee
                        ' 10000, PK_ANESTHESIAPER 30 and N = 2 give ((10000 * 30) / 100) / 2 =
                        ' 1500. The outer nvl turns a NULL product into 0.
                        If operationFee <> "" Then
                            strsql = strsql & "                     nvl(  ( ( ?  * NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAPER, 0)) "
                            dbCmd.Parameters.AddWithValue("?", operationFee)
                            strsql = strsql & "         / 100)/ " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ",0)"
                            strsql += "           AS anesthPercentAmount,"
                        Else
                            ' With no operationFee, the operation amount comes from the package
                            ' row itself, and the same percent and divisor are applied.
                            strsql += "       ( (( NVL (TRNS_PKSURCHARGE.PK_OPERATIONAMT, 0)"
                            strsql += "          * NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAPER, 0) )/100) "
                            strsql = strsql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ") "
                            strsql += "          AS anesthPercentAmount, "
                        End If
                        strsql += "       ( (( NVL (TRNS_PKSURCHARGE.PK_OPERATIONAMT, 0)"
                        strsql += "          * NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAPER, 0) )/100) "
                        strsql = strsql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ") "
                        strsql += "          AS anesthOpPercentAmount, "
                        ' The flat package amount is split by the same N. For example,
                        ' PK_ANESTHESIAAMT 4000 with N = 2 gives 2000 each. It becomes SRN_GROSS
                        ' only when the percent is zero.
                        strsql += "       (NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAAMT, 0) "
                        strsql = strsql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ") "
                        strsql += "          AS AnesthAmount, "

                        ' The label is chosen in VB from the row's type and inlined as a literal.
                        ' The output row still takes its AnesthType text from the input's
                        ' AnesthTypeName, not from this label.
                        If dr("AnesthType") = "FIRSTANAS" Then
                            strsql += "       'First Anaesthesiologist'   AS AnesthType, "
                        ElseIf dr("AnesthType") = "SECONDANAS" Then
                            strsql += "       'Second Anaesthesiologist'   AS AnesthType, "
                        Else
                            strsql += "       'None'   AS AnesthType, "
                        End If
                        ' AnesthTypeCode and do_code are bound as parameters, so the query echoes
                        ' the input row's values back.
                        strsql += "       ? AnesthTypeCode, "
                        dbCmd.Parameters.AddWithValue("?", dr("AnesthType").ToString())

                        strsql += "       ? AS do_code, "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())
                        ' Three scalar subqueries each filter on DO_CODE, and each needs its own
                        ' parameter. That is why do_code is added four times in a row. An unknown
                        ' doctor yields NULL in these columns, not an error.
                        strsql += "       (SELECT doc_name "

                        strsql += "          FROM doctor "
                        strsql += "         WHERE DOCTOR.DO_CODE =?) "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())

                        strsql += "          doc_name, "
                        strsql += "       (SELECT SPC_DESC "
                        strsql += "          FROM speciality, doctor "
                        strsql += "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                        strsql += "               AND DOCTOR.DO_CODE = ?) "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())
                        strsql += "          specialityName, "
                        strsql += "       (SELECT DOCTOR.SP_CODE "
                        strsql += "          FROM doctor "
                        strsql += "         WHERE DOCTOR.DO_CODE = ?) "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())
                        strsql += "          SpecialityCode, "
                        strsql += "          0.00 DicPercent,0.00 DiscAmount"
                        strsql += "  FROM TRNS_PKSURCHARGE"

                        ' The package row is matched on surgery code, the literal PKC_IPOP 'I',
                        ' IpNo against PK_OPUKSLNOORIPNO, and pkCode. The closing parenthesis ends
                        ' the FROM ( subquery opened earlier. If several rows match, only Rows(0)
                        ' is used below.
                        strsql = strsql & " WHERE   TRNS_PKSURCHARGE.SR_CODE=? "
                        dbCmd.Parameters.AddWithValue("?", SurgCode.Trim())
                        strsql += "       AND PKC_IPOP = 'I' "
                        strsql = strsql & "       AND PK_OPUKSLNOORIPNO = ? "
                        dbCmd.Parameters.AddWithValue("?", IpNo.Trim())
                        strsql = strsql & "       AND PK_CODE = ? )"
                        dbCmd.Parameters.AddWithValue("?", pkCode.Trim)

                        dbCmd.CommandText = strsql
                        Using reader As OleDbDataReader = dbCmd.ExecuteReader()
                            dt_Antheoperation.Load(reader)
                        End Using
                        ' When a package row exists, the fee figures come from the query. The
                        ' discount is re-applied from the input row so that a discount already
                        ' typed in survives a change of fee.
                        If (dt_Antheoperation.Rows.Count > 0) Then
                            drtx("AnesthType") = dr("AnesthTypeName")
                            drtx("AnesthTypeCode") = dr("AnesthType")
                            drtx("do_code") = dr("do_code")
                            drtx("doc_name") = dr("Doc_Name")

                            drtx("SRN_OPPER") = dt_Antheoperation.Rows(0)("SRN_OPPER")

                            drtx("SRN_GROSS") = dt_Antheoperation.Rows(0)("SRN_GROSS")
                            ' A percentage discount is re-applied to the new gross. For example,
                            ' gross 1500 with DicPercent 10 gives discount 150 and net 1350. A
                            ' DBNull DicPercent cannot be compared here and ends in the Catch.
                            If dr("DicPercent") > 0 Then
                                drtx("SRN_DISPER") = dr("DicPercent")
                                drtx("SRN_DISCOUNT") = (dt_Antheoperation.Rows(0)("SRN_GROSS") * dr("DicPercent")) / 100
                                ' drtx("SRN_DISCOUNT") is now stored as text. The subtraction
                                ' relies on VB late binding to convert it back to a number.
                                drtx("SRN_NETAMOUNT") = dt_Antheoperation.Rows(0)("SRN_GROSS") - drtx("SRN_DISCOUNT")
                            Else
                                ' With no percent, the fixed DiscAmount is kept and its percent is
                                ' derived. For example, DiscAmount 300 on gross 1500 gives 20. The
                                ' gross > 0 test avoids a division by zero; in that case the input
                                ' DicPercent is copied.
                                If dt_Antheoperation.Rows(0)("SRN_GROSS") > 0 Then
                                    drtx("SRN_DISPER") = (dr("DiscAmount") / dt_Antheoperation.Rows(0)("SRN_GROSS")) * 100
                                Else
                                    drtx("SRN_DISPER") = dr("DicPercent")
                                End If
                                drtx("SRN_DISCOUNT") = dr("DiscAmount")
                                drtx("SRN_NETAMOUNT") = dt_Antheoperation.Rows(0)("SRN_GROSS") - drtx("SRN_DISCOUNT")
                            End If

                            ' This path keeps the input row's incentive percent. The scheme and
                            ' default paths set it to 0 when their query returns a row.
                            drtx("SRN_INCENTPER") = dr("SRN_INCENTPER")
                            drtx("InsCopayPercent") = 0
                            drtx("SchmeCopayPercent") = 0


                            drtx("insured") = dr("insured")
                            drtx("Saved") = dr("Saved")
                            drtx("Removed") = dr("Removed")
                            drtx("TAXDESC") = dr("TAXDESC")
                            drtx("TAXCODE") = dr("TAXCODE")
                            drtx("TAXPER") = dr("TAXPER")

                            drtx("TOTTAX") = dr("TOTTAX")
                            drtx("TOTTAXCH") = dr("TOTTAXCH")
                            drtx("TOTTAXCR") = dr("TOTTAXCR")

                            drtx("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                        Else
                            drtx("AnesthType") = dr("AnesthTypeName")
                            drtx("AnesthTypeCode") = dr("AnesthType")
                            drtx("do_code") = dr("do_code")
                            drtx("doc_name") = dr("Doc_Name")

                            drtx("SRN_OPPER") = dr("SRN_OPPER")

                            drtx("SRN_GROSS") = dr("SRN_GROSS")
                            drtx("SRN_NETAMOUNT") = dr("SRN_NETAMOUNT")
                            drtx("SRN_DISPER") = dr("DicPercent")
                            drtx("SRN_DISCOUNT") = dr("DiscAmount")
                            drtx("SRN_INCENTPER") = dr("SRN_INCENTPER")
                            drtx("InsCopayPercent") = 0
                            drtx("SchmeCopayPercent") = 0

                            drtx("insured") = dr("insured")
                            drtx("Saved") = dr("Saved")
                            drtx("Removed") = dr("Removed")
                            drtx("TAXDESC") = dr("TAXDESC")
                            drtx("TAXCODE") = dr("TAXCODE")
                            drtx("TAXPER") = dr("TAXPER")

                            drtx("TOTTAX") = dr("TOTTAX")
                            drtx("TOTTAXCH") = dr("TOTTAXCH")
                            drtx("TOTTAXCR") = dr("TOTTAXCR")

                            drtx("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                        End If
                    Else
                        drtx("AnesthType") = dr("AnesthTypeName")
                        drtx("AnesthTypeCode") = dr("AnesthType")
                        drtx("do_code") = dr("do_code")
                        drtx("doc_name") = dr("Doc_Name")

                        drtx("SRN_OPPER") = dr("SRN_OPPER")

                        drtx("SRN_GROSS") = dr("SRN_GROSS")
                        drtx("SRN_NETAMOUNT") = dr("SRN_NETAMOUNT")
                        drtx("SRN_DISPER") = dr("DicPercent")
                        drtx("SRN_DISCOUNT") = dr("DiscAmount")
                        drtx("SRN_INCENTPER") = dr("SRN_INCENTPER")
                        drtx("InsCopayPercent") = 0
                        drtx("SchmeCopayPercent") = 0

                        drtx("insured") = dr("insured")
                        drtx("Saved") = dr("Saved")
                        drtx("Removed") = dr("Removed")
                        drtx("TAXDESC") = dr("TAXDESC")
                        drtx("TAXCODE") = dr("TAXCODE")
                        drtx("TAXPER") = dr("TAXPER")

                        drtx("TOTTAX") = dr("TOTTAX")
                        drtx("TOTTAXCH") = dr("TOTTAXCH")
                        drtx("TOTTAXCR") = dr("TOTTAXCR")

                        drtx("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                    End If
                    ' The row is added once here whichever inner path filled it, which keeps one
                    ' output row per input row.
                    dt_FinalAntheOp.Rows.Add(drtx)
                    dt_FinalAntheOp.AcceptChanges()
                ElseIf Sc_Code.Trim.Length > 0 Then
                    If dr("AnesthType") <> "NONE" And dr("Removed") <> 1 Then

                        dbCmd.Parameters.Clear()
                        ' Unlike the package path, this outer select takes SRN_DISCOUNT and
                        ' SRN_DISPER from the inner DiscAmount and DicPercent, so the scheme's own
                        ' discount is used and not the input row's.
                        strsql = " SELECT anesthPercent SRN_OPPER, "
                        strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                        strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) "
                        strsql += "          SRN_NETAMOUNT, "
                        strsql += "       AnesthType, "
                        strsql += "       AnesthTypeCode, "
                        strsql += "       doc_name, "
                        strsql += "       specialityName, "
                        strsql += "       SpecialityCode, "
                        strsql += "       0 InsCopayPercent, "
                        strsql += "       0 AS SchmeCopayPercent, "
                        strsql += "       'N' AS insured, "
                        strsql += "       0 Saved, "
                        strsql += "       0 Removed, "
                        strsql += "       0 SRN_INCENTPER, "
                        strsql += "      DiscAmount SRN_DISCOUNT, "
                        strsql += "      DicPercent SRN_DISPER,do_code "
                        strsql += "  FROM ( "
                        ' The scheme percent is split by N in the same way as the package percent.
                        strsql += " SELECT (NVL (SURANESTHscheme.SRN_PER, 0) "
                        strsql = strsql & "        /" & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ") "
                        strsql += "          AS anesthPercent, "
                        ' A supplied operationFee replaces the scheme operation amount in
                        ' anesthPercentAmount only. The placeholder goes first so that its
                        ' parameter is bound before the later ones.
                        If operationFee <> "" Then
                            strsql = strsql & "                     nvl(  ( ( ?  * NVL (SURANESTHscheme.SRN_PER, 0)) "
                            dbCmd.Parameters.AddWithValue("?", operationFee)
                            strsql = strsql & "         / 100)/ " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ",0)"
                            strsql += "           AS anesthPercentAmount,"
                        Else
                            ' Scalar subquery: it must match at most one SUROPERATIONSCHEME row,
                            ' or Oracle raises an error. With no match it yields NULL, which the
                            ' outer NVL turns into zero.
                            strsql += "       ( (( NVL((SELECT NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0) "
                            strsql += "              FROM SUROPERATIONSCHEME "
                            strsql = strsql & "             WHERE     SUROPERATIONSCHEME.SR_CODE = ? "
                            dbCmd.Parameters.AddWithValue("?", SurgCode.Trim())
                            strsql = strsql & "                   AND SUROPERATIONSCHEME.RC_CODE = ? "
                            dbCmd.Parameters.AddWithValue("?", RcCode.ToString().Trim())
                            strsql = strsql & "                   AND SUROPERATIONSCHEME.SRC_MHCODE = ? and SUROPERATIONSCHEME.sc_code=?), 0) "
                            dbCmd.Parameters.AddWithValue("?", Mh_code.Trim())
                            dbCmd.Parameters.AddWithValue("?", Sc_Code.Trim())
                            strsql += "          * NVL (SURANESTHscheme.SRN_PER, 0))/100) "
                            strsql = strsql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ") "
                            strsql += "          AS anesthPercentAmount, "
                        End If
                        ' SRN_AMOUNT is unqualified. Within this FROM it resolves to
                        ' SURANESTHscheme, the only table at that level. It is split by N to give
                        ' the flat amount.
                        strsql += "       (NVL (SRN_AMOUNT, 0) "
                        strsql = strsql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ") "
                        strsql += "          AS AnesthAmount, "

                        If dr("AnesthType") = "FIRSTANAS" Then
                            strsql += "       'First Anaesthesiologist'   AS AnesthType, "
                        ElseIf dr("AnesthType") = "SECONDANAS" Then
                            strsql += "       'Second Anaesthesiologist'   AS AnesthType, "
                        Else
                            strsql += "       'None'   AS AnesthType, "
                        End If
                        strsql += "       ? AnesthTypeCode, "
                        dbCmd.Parameters.AddWithValue("?", dr("AnesthType").ToString())

                        strsql += "       ? AS do_code, "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())
                        strsql += "       (SELECT doc_name "

                        strsql += "          FROM doctor "
                        strsql += "         WHERE DOCTOR.DO_CODE =?) "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())

                        strsql += "          doc_name, "
                        strsql += "       (SELECT SPC_DESC "
                        strsql += "          FROM speciality, doctor "
                        strsql += "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                        strsql += "               AND DOCTOR.DO_CODE = ?) "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())
                        strsql += "          specialityName, "
                        strsql += "       (SELECT DOCTOR.SP_CODE "
                        strsql += "          FROM doctor "
                        strsql += "         WHERE DOCTOR.DO_CODE = ?) "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())
                        strsql += "          SpecialityCode, "


                        ' The discount percent is the scheme's SRN_DISCOUNTPER. DiscAmount follows
                        ' the same percent-or-flat choice as the gross. For example, operation
                        ' amount 10000, SRN_PER 30, N = 2 and discount 10 give ((10000 * 30 / 100)
                        ' / 2) * 10 / 100 = 150. With SRN_PER 0, SRN_AMOUNT 4000, N = 2 and
                        ' discount 10, the result is 200.
                        strsql += "       NVL (SRN_DISCOUNTPER, 0) DicPercent, "
                        strsql += "       DECODE ( "
                        strsql += "          NVL (SURANESTHscheme.SRN_PER, 0), "
                        strsql = strsql & "          0, ( ((NVL (SRN_AMOUNT, 0)/ " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & " ) * NVL (SRN_DISCOUNTPER, 0)) / 100), "
                        ' This subquery always reads the operation amount from SUROPERATIONSCHEME
                        ' with its own four filters, so it adds four more parameters in SR_CODE,
                        ' RC_CODE, SRC_MHCODE, SC_CODE order.
                        strsql += "          ( ( ( ( (NVL((SELECT NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0) "
                        strsql += "                     FROM SUROPERATIONSCHEME "
                        strsql = strsql & "                    WHERE SUROPERATIONSCHEME.SR_CODE = ? "
                        dbCmd.Parameters.AddWithValue("?", SurgCode.Trim())
                        strsql = strsql & "                          AND SUROPERATIONSCHEME.RC_CODE = ? "
                        dbCmd.Parameters.AddWithValue("?", RcCode.Trim())
                        strsql = strsql & "                          AND SUROPERATIONSCHEME.SRC_MHCODE = ?"
                        dbCmd.Parameters.AddWithValue("?", Mh_code.Trim())
                        strsql = strsql & "                          AND SUROPERATIONSCHEME.SC_CODE = ?), 0) "
                        dbCmd.Parameters.AddWithValue("?", Sc_Code.Trim())
                        strsql += "                 * NVL (SURANESTHscheme.SRN_PER, 0))/100) "
                        strsql = strsql & "               / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ") "
                        strsql += "             * NVL (SRN_DISCOUNTPER, 0)) "
                        strsql += "           / 100)) "
                        strsql += "          DiscAmount, "
                        ' Inside the inner select, an insurance serial number makes the copay
                        ' percent come from PATINSURANCE. It is divided by the number of active
                        ' rows of the same anesthesiologist type. For example, IP_COPAYMENTPER 20
                        ' with two FIRSTANAS rows gives 10 each.
                        If InSlno.Trim.Length > 0 Then
                            If dr("AnesthType") = "FIRSTANAS" Then
                                strsql += "             nvl(       (SELECT NVL (PATINSURANCE.IP_COPAYMENTPER, 0) "
                                strsql += "                FROM PATINSURANCE "
                                strsql = strsql & "               WHERE PATINSURANCE.INS_SLNO = ?) "
                                dbCmd.Parameters.AddWithValue("?", InSlno.Trim())
                                strsql = strsql & "             / " & _dtAntheDoc.Select("AnesthType='FIRSTANAS'  and Removed<>1").Count() & "  ,0) AS InsCopayPercent,0 AS SchmeCopayPercent"
                            ElseIf dr("AnesthType") = "SECONDANAS" Then
                                strsql += "               nvl(     (SELECT NVL (PATINSURANCE.IP_COPAYMENTPER, 0) "
                                strsql += "                FROM PATINSURANCE "
                                strsql = strsql & "               WHERE PATINSURANCE.INS_SLNO = ?) "
                                dbCmd.Parameters.AddWithValue("?", InSlno.Trim())
                                strsql = strsql & "             / " & _dtAntheDoc.Select("AnesthType='SECONDANAS'  and Removed<>1").Count() & ",0) AS InsCopayPercent,0 AS SchmeCopayPercent"
                            Else
                                strsql += "        0 AS InsCopayPercent, "
                                strsql += "        0 AS SchmeCopayPercent"
                            End If
                        ElseIf Sc_Code.Trim.Length > 0 Then
                            If dr("AnesthType") = "FIRSTANAS" Then
                                strsql += "              nvl(     nvl(SURANESTHscheme.SRN_COPAYPER,0)  "
                                strsql = strsql & "             / " & _dtAntheDoc.Select("AnesthType='FIRSTANAS'  and Removed<>1").Count() & ",0) AS SchmeCopayPercent ,0 AS InsCopayPercent "
                            ElseIf dr("AnesthType") = "SECONDANAS" Then
                                strsql += "               nvl(      nvl(SURANESTHscheme.SRN_COPAYPER,0)  "
                                strsql = strsql & "             /" & _dtAntheDoc.Select("AnesthType='SECONDANAS'  and Removed<>1").Count() & " ,0) AS SchmeCopayPercent ,0 AS InsCopayPercent"
                            Else
                                strsql += "        0 AS InsCopayPercent, "
                                strsql += "        0 AS SchmeCopayPercent"
                            End If
                        Else
                            strsql += "        0 AS InsCopayPercent,"
                            strsql += "        0 AS SchmeCopayPercent"
                        End If
                        ' The scheme row is matched on surgery, SRC_MHCODE, RC_CODE, AN_CODE and
                        ' sc_code. The closing parenthesis ends the FROM ( subquery.
                        strsql += "  FROM SURANESTHscheme"
                        strsql = strsql & " WHERE   SURANESTHscheme.SR_CODE=?"
                        dbCmd.Parameters.AddWithValue("?", SurgCode.Trim())
                        strsql = strsql & "       AND  SURANESTHscheme.SRC_MHCODE=? "
                        dbCmd.Parameters.AddWithValue("?", Mh_code.Trim())
                        strsql = strsql & "       AND SURANESTHscheme.RC_CODE = ? "
                        dbCmd.Parameters.AddWithValue("?", RcCode.ToString().Trim)
                        strsql = strsql & "       AND SURANESTHscheme.AN_CODE = ? "
                        dbCmd.Parameters.AddWithValue("?", AnCode.Trim)
                        strsql = strsql & "   and SURANESTHscheme.sc_code=?)"
                        dbCmd.Parameters.AddWithValue("?", Sc_Code.Trim())

                        dbCmd.CommandText = strsql
                        Using reader As OleDbDataReader = dbCmd.ExecuteReader()
                            dt_Antheoperation.Load(reader)
                        End Using



                        ' When a scheme row exists, gross, discount and percent come from the
                        ' query. Net is computed in VB as gross minus discount, and the incentive
                        ' percent is reset to 0.
                        If (dt_Antheoperation.Rows.Count > 0) Then
                            drtx("AnesthType") = dr("AnesthTypeName")
                            drtx("AnesthTypeCode") = dr("AnesthType")
                            drtx("do_code") = dr("do_code")
                            drtx("doc_name") = dr("Doc_Name")

                            drtx("SRN_OPPER") = dt_Antheoperation.Rows(0)("SRN_OPPER")

                            drtx("SRN_GROSS") = dt_Antheoperation.Rows(0)("SRN_GROSS")

                            drtx("SRN_DISPER") = dt_Antheoperation.Rows(0)("SRN_DISPER")
                            drtx("SRN_DISCOUNT") = dt_Antheoperation.Rows(0)("SRN_DISCOUNT")
                            drtx("SRN_NETAMOUNT") = dt_Antheoperation.Rows(0)("SRN_GROSS") - dt_Antheoperation.Rows(0)("SRN_DISCOUNT")

                            drtx("SRN_INCENTPER") = 0

                            drtx("InsCopayPercent") = dt_Antheoperation.Rows(0)("InsCopayPercent")
                            drtx("SchmeCopayPercent") = dt_Antheoperation.Rows(0)("SchmeCopayPercent")


                            drtx("insured") = dr("insured")
                            drtx("Saved") = dr("Saved")
                            drtx("Removed") = dr("Removed")
                            drtx("TAXDESC") = dr("TAXDESC")
                            drtx("TAXCODE") = dr("TAXCODE")
                            drtx("TAXPER") = dr("TAXPER")

                            drtx("TOTTAX") = dr("TOTTAX")
                            drtx("TOTTAXCH") = dr("TOTTAXCH")
                            drtx("TOTTAXCR") = dr("TOTTAXCR")

                            drtx("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")

                        Else
                            drtx("AnesthType") = dr("AnesthTypeName")
                            drtx("AnesthTypeCode") = dr("AnesthType")
                            drtx("do_code") = dr("do_code")
                            drtx("doc_name") = dr("Doc_Name")

                            drtx("SRN_OPPER") = dr("SRN_OPPER")

                            drtx("SRN_GROSS") = dr("SRN_GROSS")
                            drtx("SRN_NETAMOUNT") = dr("SRN_NETAMOUNT")
                            drtx("SRN_DISPER") = dr("DicPercent")
                            drtx("SRN_DISCOUNT") = dr("DiscAmount")
                            drtx("SRN_INCENTPER") = dr("SRN_INCENTPER")
                            drtx("InsCopayPercent") = 0
                            drtx("SchmeCopayPercent") = 0

                            drtx("insured") = dr("insured")
                            drtx("Saved") = dr("Saved")
                            drtx("Removed") = dr("Removed")
                            drtx("TAXDESC") = dr("TAXDESC")
                            drtx("TAXCODE") = dr("TAXCODE")
                            drtx("TAXPER") = dr("TAXPER")

                            drtx("TOTTAX") = dr("TOTTAX")
                            drtx("TOTTAXCH") = dr("TOTTAXCH")
                            drtx("TOTTAXCR") = dr("TOTTAXCR")

                            drtx("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                        End If

                    Else
                        drtx("AnesthType") = dr("AnesthTypeName")
                        drtx("AnesthTypeCode") = dr("AnesthType")
                        drtx("do_code") = dr("do_code")
                        drtx("doc_name") = dr("Doc_Name")

                        drtx("SRN_OPPER") = dr("SRN_OPPER")

                        drtx("SRN_GROSS") = dr("SRN_GROSS")
                        drtx("SRN_NETAMOUNT") = dr("SRN_NETAMOUNT")
                        drtx("SRN_DISPER") = dr("DicPercent")
                        drtx("SRN_DISCOUNT") = dr("DiscAmount")
                        drtx("SRN_INCENTPER") = dr("SRN_INCENTPER")
                        drtx("InsCopayPercent") = 0
                        drtx("SchmeCopayPercent") = 0

                        drtx("insured") = dr("insured")
                        drtx("Saved") = dr("Saved")
                        drtx("Removed") = dr("Removed")
                        drtx("TAXDESC") = dr("TAXDESC")
                        drtx("TAXCODE") = dr("TAXCODE")
                        drtx("TAXPER") = dr("TAXPER")

                        drtx("TOTTAX") = dr("TOTTAX")
                        drtx("TOTTAXCH") = dr("TOTTAXCH")
                        drtx("TOTTAXCR") = dr("TOTTAXCR")

                        drtx("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                    End If

                    dt_FinalAntheOp.Rows.Add(drtx)
                    dt_FinalAntheOp.AcceptChanges()
                Else
                    If dr("AnesthType") <> "NONE" And dr("Removed") <> 1 Then


                        dbCmd.Parameters.Clear()
                        strsql = " SELECT anesthPercent SRN_OPPER, "
                        strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                        strsql += "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) "
                        strsql += "          SRN_NETAMOUNT, "
                        strsql += "       AnesthType, "
                        strsql += "       AnesthTypeCode, "
                        strsql += "       doc_name, "
                        strsql += "       specialityName, "
                        strsql += "       SpecialityCode, "
                        strsql += "       0 InsCopayPercent, "
                        strsql += "       0 AS SchmeCopayPercent, "
                        strsql += "       'N' AS insured, "
                        strsql += "       0 Saved, "
                        strsql += "       0 Removed, "
                        strsql += "       0 SRN_INCENTPER, "
                        strsql += "      DiscAmount SRN_DISCOUNT, "
                        strsql += "      DicPercent SRN_DISPER,do_code "
                        strsql += "  FROM ( "
                        ' The standard anesthesia percent is split by N, as on the other paths.
                        strsql += " SELECT (NVL (suranesth.SRN_PER, 0) "
                        strsql = strsql & "        /" & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ") "
                        strsql += "          AS anesthPercent, "
                        ' A supplied operationFee replaces the SUROPERATION amount in the
                        ' percentage fee.
                        If operationFee <> "" Then
                            strsql = strsql & "                       nvl(  ( ( ?  * NVL (suranesth.SRN_PER, 0)) "
                            dbCmd.Parameters.AddWithValue("?", operationFee)
                            strsql = strsql & "         / 100)/ " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ",0)"
                            strsql += "           AS anesthPercentAmount,"
                        Else
                            ' Same scalar subquery rule as the scheme branch: at most one
                            ' SUROPERATION row, and zero through the outer NVL when none matches.
                            strsql += "       ( (( NVL((SELECT NVL (SUROPERATION.SRN_AMOUNT, 0) "
                            strsql += "              FROM SUROPERATION "
                            strsql = strsql & "             WHERE     SUROPERATION.SR_CODE = ? "
                            dbCmd.Parameters.AddWithValue("?", SurgCode.Trim())
                            strsql = strsql & "                   AND SUROPERATION.RC_CODE = ? "
                            dbCmd.Parameters.AddWithValue("?", RcCode.ToString().Trim())
                            strsql = strsql & "                   AND SUROPERATION.SRC_MHCODE = ?), 0) "
                            dbCmd.Parameters.AddWithValue("?", Mh_code.Trim())
                            strsql += "          * NVL (suranesth.SRN_PER, 0))/100) "
                            strsql = strsql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ") "
                            strsql += "          AS anesthPercentAmount,"
                        End If
                        ' The flat suranesth amount is split by N and becomes the gross only when
                        ' the percent is zero.
                        strsql += "       (NVL (SRN_AMOUNT, 0) "
                        strsql = strsql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count & ") "
                        strsql += "          AS AnesthAmount, "

                        If dr("AnesthType") = "FIRSTANAS" Then
                            strsql += "       'First Anaesthesiologist'   AS AnesthType, "
                        ElseIf dr("AnesthType") = "SECONDANAS" Then
                            strsql += "       'Second Anaesthesiologist'   AS AnesthType, "
                        Else
                            strsql += "       'None'   AS AnesthType, "
                        End If
                        strsql += "       ? AnesthTypeCode, "
                        dbCmd.Parameters.AddWithValue("?", dr("AnesthType").ToString())

                        strsql += "       ? AS do_code, "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())
                        strsql += "       (SELECT doc_name "

                        strsql += "          FROM doctor "
                        strsql += "         WHERE DOCTOR.DO_CODE =?) "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())

                        strsql += "          doc_name, "
                        strsql += "       (SELECT SPC_DESC "
                        strsql += "          FROM speciality, doctor "
                        strsql += "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                        strsql += "               AND DOCTOR.DO_CODE = ?) "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())
                        strsql += "          specialityName, "
                        strsql += "       (SELECT DOCTOR.SP_CODE "
                        strsql += "          FROM doctor "
                        strsql += "         WHERE DOCTOR.DO_CODE = ?) "
                        dbCmd.Parameters.AddWithValue("?", dr("do_code").ToString())
                        strsql += "          SpecialityCode, "
                        ' DicPercent and DiscAmount are fixed at 0.00 here, so on this path
                        ' SRN_DISCOUNT and SRN_DISPER come back as 0 and net equals gross.
                        strsql += "          0.00 DicPercent,0.00 DiscAmount"
                        ' Unlike the package path, the match uses no inpatient number. Unlike the
                        ' scheme path, it uses no scheme code.
                        strsql += "  FROM suranesth"
                        strsql = strsql & " WHERE   suranesth.SR_CODE=?"
                        dbCmd.Parameters.AddWithValue("?", SurgCode.Trim())
                        strsql = strsql & "       AND  suranesth.SRC_MHCODE=? "
                        dbCmd.Parameters.AddWithValue("?", Mh_code.Trim())
                        strsql = strsql & "       AND suranesth.RC_CODE = ? "
                        dbCmd.Parameters.AddWithValue("?", RcCode.ToString().Trim)
                        strsql = strsql & "       AND SURANESTH.AN_CODE = ? )"
                        dbCmd.Parameters.AddWithValue("?", AnCode.Trim)

                        dbCmd.CommandText = strsql
                        Using reader As OleDbDataReader = dbCmd.ExecuteReader()
                            dt_Antheoperation.Load(reader)
                        End Using

                        ' When a suranesth row exists, the fee fields come from the query. Net is
                        ' gross minus the zero discount, and the incentive percent is reset to 0.
                        If (dt_Antheoperation.Rows.Count > 0) Then
                            drtx("AnesthType") = dr("AnesthTypeName")
                            drtx("AnesthTypeCode") = dr("AnesthType")
                            drtx("do_code") = dr("do_code")
                            drtx("doc_name") = dr("Doc_Name")

                            drtx("SRN_OPPER") = dt_Antheoperation.Rows(0)("SRN_OPPER")

                            drtx("SRN_GROSS") = dt_Antheoperation.Rows(0)("SRN_GROSS")

                            drtx("SRN_DISPER") = dt_Antheoperation.Rows(0)("SRN_DISPER")
                            drtx("SRN_DISCOUNT") = dt_Antheoperation.Rows(0)("SRN_DISCOUNT")
                            drtx("SRN_NETAMOUNT") = dt_Antheoperation.Rows(0)("SRN_GROSS") - dt_Antheoperation.Rows(0)("SRN_DISCOUNT")

                            drtx("SRN_INCENTPER") = 0

                            drtx("InsCopayPercent") = dt_Antheoperation.Rows(0)("InsCopayPercent")
                            drtx("SchmeCopayPercent") = dt_Antheoperation.Rows(0)("SchmeCopayPercent")

                            drtx("insured") = dr("insured")
                            drtx("Saved") = dr("Saved")
                            drtx("Removed") = dr("Removed")
                            drtx("TAXDESC") = dr("TAXDESC")
                            drtx("TAXCODE") = dr("TAXCODE")
                            drtx("TAXPER") = dr("TAXPER")

                            drtx("TOTTAX") = dr("TOTTAX")
                            drtx("TOTTAXCH") = dr("TOTTAXCH")
                            drtx("TOTTAXCR") = dr("TOTTAXCR")

                            drtx("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")

                        Else
                            drtx("AnesthType") = dr("AnesthTypeName")
                            drtx("AnesthTypeCode") = dr("AnesthType")
                            drtx("do_code") = dr("do_code")
                            drtx("doc_name") = dr("Doc_Name")

                            drtx("SRN_OPPER") = dr("SRN_OPPER")

                            drtx("SRN_GROSS") = dr("SRN_GROSS")
                            drtx("SRN_NETAMOUNT") = dr("SRN_NETAMOUNT")
                            drtx("SRN_DISPER") = dr("DicPercent")
                            drtx("SRN_DISCOUNT") = dr("DiscAmount")
                            drtx("SRN_INCENTPER") = dr("SRN_INCENTPER")
                            drtx("InsCopayPercent") = 0
                            drtx("SchmeCopayPercent") = 0

                            drtx("insured") = dr("insured")
                            drtx("Saved") = dr("Saved")
                            drtx("Removed") = dr("Removed")
                            drtx("TAXDESC") = dr("TAXDESC")
                            drtx("TAXCODE") = dr("TAXCODE")
                            drtx("TAXPER") = dr("TAXPER")

                            drtx("TOTTAX") = dr("TOTTAX")
                            drtx("TOTTAXCH") = dr("TOTTAXCH")
                            drtx("TOTTAXCR") = dr("TOTTAXCR")

                            drtx("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                        End If


                    Else
                        drtx("AnesthType") = dr("AnesthTypeName")
                        drtx("AnesthTypeCode") = dr("AnesthType")
                        drtx("do_code") = dr("do_code")
                        drtx("doc_name") = dr("Doc_Name")

                        drtx("SRN_OPPER") = dr("SRN_OPPER")

                        drtx("SRN_GROSS") = dr("SRN_GROSS")
                        drtx("SRN_NETAMOUNT") = dr("SRN_NETAMOUNT")
                        drtx("SRN_DISPER") = dr("DicPercent")
                        drtx("SRN_DISCOUNT") = dr("DiscAmount")
                        drtx("SRN_INCENTPER") = dr("SRN_INCENTPER")
                        drtx("InsCopayPercent") = 0
                        drtx("SchmeCopayPercent") = 0

                        drtx("insured") = dr("insured")
                        drtx("Saved") = dr("Saved")
                        drtx("Removed") = dr("Removed")
                        drtx("TAXDESC") = dr("TAXDESC")
                        drtx("TAXCODE") = dr("TAXCODE")
                        drtx("TAXPER") = dr("TAXPER")

                        drtx("TOTTAX") = dr("TOTTAX")
                        drtx("TOTTAXCH") = dr("TOTTAXCH")
                        drtx("TOTTAXCR") = dr("TOTTAXCR")

                        drtx("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                    End If
                    ' One output row is added per input row on the default path, whether it was
                    ' re-priced or copied.
                    dt_FinalAntheOp.Rows.Add(drtx)
                    dt_FinalAntheOp.AcceptChanges()

                End If

            Next

            ' The connection is closed before returning. The Finally block closes it again, which
            ' an already closed OleDbConnection allows.
            dbConn.Close()

            Return dt_FinalAntheOp

        Catch ex As Exception
            ' Any failure, including a missing column, a DBNull comparison or a database error, is
            ' logged with the method name and the current request's raw URL. The method then
            ' returns Nothing and discards rows already built, so callers must test for Nothing.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and connection are always disposed.
            dbConn.Close()
            dbCmd.Dispose()
            dbConn.Dispose()
            _appSettings = Nothing
        End Try
    End Function

End Class
