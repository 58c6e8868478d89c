' Builds the anaesthetist fee lines for an operation being edited. Each row of the caller's
' anaesthetist table is copied into a new table. Active rows get their percentage, gross, discount
' and net amount recalculated from an Oracle tariff over OLE DB. The tariff source goes by
' precedence: rows are taken as given when Direct is "Y", else the package surcharge is used when
' PkCode is set, else the scheme tables when Sc_Code is set, else the general surgery tables.
' Every fee is split evenly among the active anaesthetist rows, those whose type is not NONE and
' whose Removed flag is not 1. One connection and one command serve every query in the call; any
' exception is logged and the method returns Nothing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class TheaterDAL

#Region "Operation Theater Charges"

    ''' <summary>
    ''' Returns a new table with one row per row of _dtAntheDoc, in the same order, or Nothing when
    ''' any step throws. _dtAntheDoc must carry every column read below: AnesthTypeName, AnesthType,
    ''' do_code, Doc_Name, the SRN_ amounts, DicPercent, DiscAmount, insured, Saved, Removed and the
    ''' tax columns. A missing column throws and yields Nothing. SurgCode and MH_CODE key the tariff
    ''' lookups, AnCode narrows the scheme and general ones, VisitKey the package one, and a
    ''' non-empty operationfee replaces the stored operation amount as the base for percentage fees.
    ''' </summary>
    Public Function GetAnesthetiologistOPFeeDetailsEdit(ByVal _dtAntheDoc As DataTable, _
                                                      ByVal SurgCode As String, ByVal MH_CODE As Object, ByVal AnCode As String, _
                                                      Optional ByVal Sc_Code As String = "", _
                                                      Optional ByVal InSlno As String = "", _
                                                      Optional ByVal PkCode As String = "", _
                                                      Optional ByVal VisitKey As String = "", Optional ByVal Direct As String = "N", _
                                                      Optional ByVal operationfee As String = "") As DataTable

        ' Reused for every query; each branch rebuilds it from scratch by assigning to it before
        ' appending.
        Dim strSql As String = ""
        ' Supplies the connection string and the error log writer used in the Catch block.
        Dim clsAppSettings As New AppSettings
        Dim conCylaza As New OleDbConnection
        ' One command serves all queries, with its CommandText replaced each time. Every reader is
        ' closed by its Using block before the next ExecuteReader on the same connection.
        Dim cmd As New OleDbCommand
        ' Holds one tariff query result; it is recreated for each input row.
        Dim dtAnthe As New DataTable
        ' The output row being filled for the current input row.
        Dim dr As DataRow
        Dim dtAntheTable As New DataTable
        ' Output schema. Columns added without a type are String columns, so numbers assigned to
        ' them are stored as text; only the two copay columns are Double.
        dtAntheTable.Columns.Add("AnesthType")
        dtAntheTable.Columns.Add("AnesthTypeCode")
        dtAntheTable.Columns.Add("do_code")
        dtAntheTable.Columns.Add("doc_name")
        dtAntheTable.Columns.Add("specialityName")
        dtAntheTable.Columns.Add("SpecialityCode")
        dtAntheTable.Columns.Add("SRN_OPPER")
        dtAntheTable.Columns.Add("SRN_GROSS")
        dtAntheTable.Columns.Add("SRN_DISPER")
        dtAntheTable.Columns.Add("SRN_DISCOUNT")
        dtAntheTable.Columns.Add("SRN_INCENTPER")
        dtAntheTable.Columns.Add("InsCopayPercent", GetType(Double))
        dtAntheTable.Columns.Add("SchmeCopayPercent", GetType(Double))
        ' insured, Saved and Removed are copied from the input row in every branch, so the
        ' caller's edit state survives the recalculation.
        dtAntheTable.Columns.Add("insured")
        dtAntheTable.Columns.Add("Saved")
        dtAntheTable.Columns.Add("Removed")
        dtAntheTable.Columns.Add("SRN_NETAMOUNT")
        ' The tax columns are not recalculated anywhere in this method; every branch copies them
        ' from the input row.
        dtAntheTable.Columns.Add("TAXDESC")
        dtAntheTable.Columns.Add("TAXCODE")
        dtAntheTable.Columns.Add("TAXPER")
        dtAntheTable.Columns.Add("TOTTAX")
        dtAntheTable.Columns.Add("TOTTAXCH")
        dtAntheTable.Columns.Add("TOTTAXCR")
        dtAntheTable.Columns.Add("SRN_TAXSPLITPER")
        Try
            ' The connection is opened once, before the loop, and stays open for all the per-row
            ' queries.
            conCylaza.ConnectionString = clsAppSettings.GetConnectionString
            conCylaza.Open()
            cmd.Connection = conCylaza
            Dim dtAntheGen As New DataTable
            ' Reads the tax description, code, sale percentage and split percentage set for this
            ' surgery and hospital code. The (+) outer join keeps the surgery row even when its
            ' tax code has no TAX match, and NVL supplies the defaults.
            strSql = " " & _
                     "SELECT NVL(TAX.TXC_DESC , '') TAXDESC , " & _
                     "NVL( TAX.TX_CODE , '') TAXCODE, " & _
                     "NVL(TAX.TXN_SALPER, 0) TAXPER , " & _
                     "NVL(SRN_TAXSPLITPER , 0) SRN_TAXSPLITPER " & _
                     "FROM TAX , SURMAST_MULTI " & _
                     "WHERE  SURMAST_MULTI.SRC_TAXCODE  =  TAX.TX_CODE(+) "
            ' MH_CODE is declared Object, so Trim and Replace bind at run time and callers must
            ' pass a String. Doubling single quotes keeps a quote in the value inside the SQL
            ' literal.
            strSql = strSql & " AND  SURMAST_MULTI.SRC_MHCODE = '" & MH_CODE.Trim.Replace("'", "''") & "' "
            strSql = strSql & " AND  SURMAST_MULTI.SR_CODE = '" & SurgCode.Trim.Replace("'", "''") & "' "
            cmd.CommandText = strSql
            ' The Using block closes the reader before the same connection runs the next command.
            Using dr1 As OleDbDataReader = cmd.ExecuteReader
                dtAntheGen.Load(dr1)
            End Using
            ' Each input row yields exactly one output row whichever branch runs, so the output
            ' keeps the input's row count and order.
            For Each rowImp As DataRow In _dtAntheDoc.Rows

                ' dtAnthe is replaced here so that Rows(0) below always belongs to this row's own
                ' query, and an empty result reads as empty rather than as the previous row's
                ' data.
                dr = dtAntheTable.NewRow
                dtAnthe = New DataTable
                ' Branch precedence: Direct = "Y" wins over PkCode, which wins over Sc_Code; only
                ' when all three are unset does the general tariff apply. In direct mode nothing
                ' is queried and the row is copied as entered, with both copays forced to 0.
                If Direct = "Y" Then

                    dr("AnesthType") = rowImp("AnesthTypeName")
                    dr("AnesthTypeCode") = rowImp("AnesthType")
                    dr("do_code") = rowImp("do_code")
                    dr("doc_name") = rowImp("Doc_Name")
                    dr("SRN_OPPER") = rowImp("SRN_OPPER")
                    dr("SRN_GROSS") = rowImp("SRN_GROSS")
                    dr("SRN_NETAMOUNT") = rowImp("SRN_NETAMOUNT")
                    dr("SRN_DISPER") = rowImp("DicPercent")
                    dr("SRN_DISCOUNT") = rowImp("DiscAmount")
                    dr("SRN_INCENTPER") = rowImp("SRN_INCENTPER")
                    dr("InsCopayPercent") = 0
                    dr("SchmeCopayPercent") = 0
                    dr("insured") = rowImp("insured")
                    dr("Saved") = rowImp("Saved")
                    dr("Removed") = rowImp("Removed")

                    dr("TAXDESC") = rowImp("TAXDESC")
                    dr("TAXCODE") = rowImp("TAXCODE")
                    dr("TAXPER") = rowImp("TAXPER")
                    dr("TOTTAX") = rowImp("TOTTAX")
                    dr("TOTTAXCH") = rowImp("TOTTAXCH")
                    dr("TOTTAXCR") = rowImp("TOTTAXCR")

                    dr("SRN_TAXSPLITPER") = rowImp("SRN_TAXSPLITPER")

                    ' AcceptChanges after each add leaves every returned row in the Unchanged
                    ' state rather than Added.
                    dtAntheTable.Rows.Add(dr)
                    dtAntheTable.AcceptChanges()
                    'if pk code exist 
                ElseIf PkCode.Trim.Length > 0 Then

                    ' Only active rows are priced. Type NONE or Removed = 1 skips the query, and
                    ' the Else below copies the row unchanged. And evaluates both sides, so both
                    ' columns must hold values comparable to a string and a number.
                    If (rowImp("AnesthType") <> "NONE" And rowImp("Removed") <> 1) Then

                        ' The outer SELECT picks between two fee forms. When the split percentage
                        ' is zero or null, gross is the fixed-amount share (AnesthAmount);
                        ' otherwise it is the percentage-derived share. SRN_NETAMOUNT here equals
                        ' gross, and the discount is applied in code after the query.
                        strSql = " SELECT anesthPercent SRN_OPPER, "
                        strSql = strSql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                        strSql = strSql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) "
                        strSql = strSql & "          SRN_NETAMOUNT, "
                        strSql = strSql & "       AnesthType, "
                        strSql = strSql & "       AnesthTypeCode, "
                        strSql = strSql & "       doc_name, "
                        strSql = strSql & "       specialityName, "
                        strSql = strSql & "       SpecialityCode, "
                        strSql = strSql & "       0 InsCopayPercent, "
                        strSql = strSql & "       0 AS SchmeCopayPercent, "
                        strSql = strSql & "       'N' AS insured, "
                        strSql = strSql & "       0 Saved, "
                        strSql = strSql & "       0 Removed, "
                        strSql = strSql & "       0 SRN_INCENTPER, "
                        strSql = strSql & "       0 SRN_DISCOUNT, "
                        strSql = strSql & "       0 SRN_DISPER,do_code "
                        strSql = strSql & "  FROM ( "
                        strSql = strSql & " SELECT (NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAPER, 0)  "
                        ' The divisor is the number of active anaesthetist rows. The current row
                        ' is itself active, so the filter matches at least this row: the divisor
                        ' is at least 1 and CopyToDataTable has rows to copy. Example:
                        ' PK_ANESTHESIAPER 20 with two active rows gives anesthPercent 10 each.
                        strSql = strSql & "        /" & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & ") "
                        strSql = strSql & "          AS anesthPercent, "
                        ' A non-empty operationfee is embedded as a quoted literal and converted
                        ' to a number by Oracle in the multiplication, so it must be numeric text.
                        ' Example: operationfee 10000, percentage 20 and two active rows give
                        ' ((10000 * 20) / 100) / 2 = 1000 per anaesthetist.
                        If operationfee <> "" Then
                            strSql = strSql & "                     nvl(  ( ( '" & operationfee.Replace("'", "''") & "'  * NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAPER, 0)) "
                            strSql = strSql & "         / 100)/ " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & ",0)"
                            strSql = strSql & "           AS anesthPercentAmount,"
                        Else
                            ' Without operationfee the base is the operation amount stored on the
                            ' package surcharge. PK_OPERATIONAMT 10000 and PK_ANESTHESIAPER 20
                            ' over two rows gives 1000 each; the outer nvl turns a null result
                            ' into 0.
                            strSql = strSql & "    nvl(   ( (( NVL (TRNS_PKSURCHARGE.PK_OPERATIONAMT, 0)"
                            strSql = strSql & "          * NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAPER, 0) )/100) "
                            strSql = strSql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & "),0) "
                            strSql = strSql & "          AS anesthPercentAmount, "
                        End If

                        ' The fixed-amount form, used only when the percentage is zero:
                        ' PK_ANESTHESIAAMT 3000 over two active rows gives 1500 each.
                        strSql = strSql & "       (NVL (TRNS_PKSURCHARGE.PK_ANESTHESIAAMT, 0) "
                        strSql = strSql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & ") "

                        strSql = strSql & "          AS AnesthAmount, "
                        ' This label is computed in SQL, but the output row takes AnesthType from
                        ' the caller's AnesthTypeName, so the label stays inside dtAnthe.
                        If rowImp("AnesthType") = "FIRSTANAS" Then
                            strSql = strSql & "       'First Anaesthesiologist'   AS AnesthType, "
                        ElseIf rowImp("AnesthType") = "SECONDANAS" Then
                            strSql = strSql & "       'Second Anaesthesiologist'   AS AnesthType, "
                        Else
                            strSql = strSql & "       'None'   AS AnesthType, "
                        End If

                        ' The caller's type code and doctor code are echoed back as literals.
                        strSql = strSql & "       '" & rowImp("AnesthType").ToString.Replace("'", "''") & "' AnesthTypeCode, "
                        strSql = strSql & "       '" & rowImp("do_code").ToString.Replace("'", "''") & "' AS do_code, "
                        ' Scalar subqueries fetch the doctor's name, speciality description and
                        ' speciality code. A doctor code with no DOCTOR row gives nulls there
                        ' rather than dropping the result row.
                        strSql = strSql & "       (SELECT doc_name "
                        strSql = strSql & "          FROM doctor "
                        strSql = strSql & "         WHERE DOCTOR.DO_CODE ='" & rowImp("do_code").ToString.Replace("'", "''") & "') "
                        strSql = strSql & "          doc_name, "
                        strSql = strSql & "       (SELECT SPC_DESC "
                        strSql = strSql & "          FROM speciality, doctor "
                        strSql = strSql & "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                        strSql = strSql & "               AND DOCTOR.DO_CODE = '" & rowImp("do_code").ToString.Replace("'", "''") & "') "
                        strSql = strSql & "          specialityName, "
                        strSql = strSql & "       (SELECT DOCTOR.SP_CODE "
                        strSql = strSql & "          FROM doctor "
                        strSql = strSql & "         WHERE DOCTOR.DO_CODE = '" & rowImp("do_code").ToString.Replace("'", "''") & "') "
                        strSql = strSql & "          SpecialityCode, "
                        strSql = strSql & "          0.00 DicPercent,0.00 DiscAmount"
                        strSql = strSql & "  FROM TRNS_PKSURCHARGE"
                        ' Filters on surgery code, IP/OP flag 'O', the visit key and the package
                        ' code; MH_CODE and AnCode play no part in this lookup.
                        strSql = strSql & " WHERE   TRNS_PKSURCHARGE.SR_CODE='" & SurgCode.Trim.Replace("'", "''") & "' "
                        strSql = strSql & "       AND PKC_IPOP = 'O' "
                        strSql = strSql & "       AND PK_OPUKSLNOORIPNO = '" & VisitKey.Trim.Replace("'", "''") & "' "
                        strSql = strSql & "       AND PK_CODE = '" & PkCode.Trim.Replace("'", "''") & "' )"

                        cmd.CommandText = strSql
                        ' Load appends every returned row, but only Rows(0) is read below.
                        Using dr11 As OleDbDataReader = cmd.ExecuteReader
                            dtAnthe.Load(dr11)
                        End Using
                        ' A surcharge row was found. Percentage and gross come from it; discount
                        ' and net are worked out from the caller's discount input.
                        If dtAnthe.Rows.Count > 0 Then
                            dr("AnesthType") = rowImp("AnesthTypeName")
                            dr("AnesthTypeCode") = rowImp("AnesthType")
                            dr("do_code") = rowImp("do_code")
                            dr("doc_name") = rowImp("Doc_Name")
                            dr("SRN_OPPER") = dtAnthe.Rows(0).Item("SRN_OPPER")
                            dr("SRN_GROSS") = dtAnthe.Rows(0).Item("SRN_GROSS")

                            ' A positive entered percentage drives the discount. Example: gross
                            ' 1000 and DicPercent 5 give SRN_DISCOUNT 50 and SRN_NETAMOUNT 950.
                            ' The subtraction reads SRN_DISCOUNT back from a String column, and
                            ' late binding converts it to a number.
                            If rowImp("DicPercent") > 0 Then

                                dr("SRN_DISPER") = rowImp("DicPercent")
                                dr("SRN_DISCOUNT") = (dtAnthe.Rows(0).Item("SRN_GROSS") * rowImp("DicPercent")) / 100
                                dr("SRN_NETAMOUNT") = dtAnthe.Rows(0).Item("SRN_GROSS") - dr("SRN_DISCOUNT")

                            Else
                                'avoid dividing by zero value while saving the transaction 
                                If dtAnthe.Rows(0).Item("SRN_GROSS") > 0 Then
                                    ' Otherwise the entered amount is kept and the percentage is
                                    ' worked back from it: DiscAmount 30 on gross 1000 gives
                                    ' SRN_DISPER 3.
                                    dr("SRN_DISPER") = (rowImp("DiscAmount") / dtAnthe.Rows(0).Item("SRN_GROSS") * 100)
                                Else
                                    ' With a gross of zero or less, the entered percentage is
                                    ' copied as is.
                                    dr("SRN_DISPER") = rowImp("DicPercent")
                                End If

                                ' Net is gross minus the entered amount with no bound applied, so
                                ' an amount above gross yields a negative net.
                                dr("SRN_DISCOUNT") = rowImp("DiscAmount")
                                dr("SRN_NETAMOUNT") = dtAnthe.Rows(0).Item("SRN_GROSS") - dr("SRN_DISCOUNT")

                            End If


                            ' The incentive percentage is kept from the input in this branch; the
                            ' scheme and general branches reset it to 0 when a tariff is found.
                            dr("SRN_INCENTPER") = rowImp("SRN_INCENTPER")
                            dr("InsCopayPercent") = 0
                            dr("SchmeCopayPercent") = 0
                            dr("insured") = rowImp("insured")
                            dr("Saved") = rowImp("Saved")
                            dr("Removed") = rowImp("Removed")

                            dr("TAXDESC") = rowImp("TAXDESC")
                            dr("TAXCODE") = rowImp("TAXCODE")
                            dr("TAXPER") = rowImp("TAXPER")
                            dr("TOTTAX") = rowImp("TOTTAX")
                            dr("TOTTAXCH") = rowImp("TOTTAXCH")
                            dr("TOTTAXCR") = rowImp("TOTTAXCR")

                            dr("SRN_TAXSPLITPER") = rowImp("SRN_TAXSPLITPER")
                        Else
                            ' No surcharge row for this package and visit, so the row keeps the
                            ' amounts the caller already had.
                            dr("AnesthType") = rowImp("AnesthTypeName")
                            dr("AnesthTypeCode") = rowImp("AnesthType")
                            dr("do_code") = rowImp("do_code")
                            dr("doc_name") = rowImp("Doc_Name")
                            dr("SRN_OPPER") = rowImp("SRN_OPPER")
                            dr("SRN_GROSS") = rowImp("SRN_GROSS")
                            dr("SRN_NETAMOUNT") = rowImp("SRN_NETAMOUNT")
                            dr("SRN_DISPER") = rowImp("DicPercent")
                            dr("SRN_DISCOUNT") = rowImp("DiscAmount")
                            dr("SRN_INCENTPER") = rowImp("SRN_INCENTPER")
                            dr("InsCopayPercent") = 0
                            dr("SchmeCopayPercent") = 0
                            dr("insured") = rowImp("insured")
                            dr("Saved") = rowImp("Saved")
                            dr("Removed") = rowImp("Removed")

                            dr("TAXDESC") = rowImp("TAXDESC")
                            dr("TAXCODE") = rowImp("TAXCODE")
                            dr("TAXPER") = rowImp("TAXPER")
                            dr("TOTTAX") = rowImp("TOTTAX")
                            dr("TOTTAXCH") = rowImp("TOTTAXCH")
                            dr("TOTTAXCR") = rowImp("TOTTAXCR")

                            dr("SRN_TAXSPLITPER") = rowImp("SRN_TAXSPLITPER")
                        End If
                    Else
                        ' Inactive rows (type NONE or Removed = 1) pass through without pricing,
                        ' so removed lines are still returned with their flag.
                        dr("AnesthType") = rowImp("AnesthTypeName")
                        dr("AnesthTypeCode") = rowImp("AnesthType")
                        dr("do_code") = rowImp("do_code")
                        dr("doc_name") = rowImp("Doc_Name")
                        dr("SRN_OPPER") = rowImp("SRN_OPPER")
                        dr("SRN_GROSS") = rowImp("SRN_GROSS")
                        dr("SRN_NETAMOUNT") = rowImp("SRN_NETAMOUNT")
                        dr("SRN_DISPER") = rowImp("DicPercent")
                        dr("SRN_DISCOUNT") = rowImp("DiscAmount")
                        dr("SRN_INCENTPER") = rowImp("SRN_INCENTPER")
                        dr("InsCopayPercent") = 0
                        dr("SchmeCopayPercent") = 0
                        dr("insured") = rowImp("insured")
                        dr("Saved") = rowImp("Saved")
                        dr("Removed") = rowImp("Removed")

                        dr("TAXDESC") = rowImp("TAXDESC")
                        dr("TAXCODE") = rowImp("TAXCODE")
                        dr("TAXPER") = rowImp("TAXPER")
                        dr("TOTTAX") = rowImp("TOTTAX")
                        dr("TOTTAXCH") = rowImp("TOTTAXCH")
                        dr("TOTTAXCR") = rowImp("TOTTAXCR")

                        dr("SRN_TAXSPLITPER") = rowImp("SRN_TAXSPLITPER")
                    End If

                    ' Added and accepted once per input row, after whichever inner branch filled
                    ' dr.
                    dtAntheTable.Rows.Add(dr)
                    dtAntheTable.AcceptChanges()


                ElseIf Sc_Code.Trim.Length > 0 Then

                    ' Scheme branch, reached with no package code and Sc_Code set. Fee, discount
                    ' and copay come from the scheme-specific anaesthesia and operation tables for
                    ' this hospital code, anaesthetist code and scheme.
                    If (rowImp("AnesthType") <> "NONE" And rowImp("Removed") <> 1) Then

                        ' Unlike the package query, SRN_DISCOUNT, SRN_DISPER and both copay
                        ' percentages come out of the inner query. The scheme's configured
                        ' discount and copay therefore replace whatever the caller entered.
                        strSql = " SELECT anesthPercent SRN_OPPER, "
                        strSql = strSql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                        strSql = strSql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) "
                        strSql = strSql & "          SRN_NETAMOUNT, "
                        strSql = strSql & "       AnesthType, "
                        strSql = strSql & "       AnesthTypeCode, "
                        strSql = strSql & "       doc_name, "
                        strSql = strSql & "       specialityName, "
                        strSql = strSql & "       SpecialityCode, "
                        strSql = strSql & "       InsCopayPercent, "
                        strSql = strSql & "       SchmeCopayPercent, "
                        strSql = strSql & "       'N' AS insured, "
                        strSql = strSql & "       0 Saved, "
                        strSql = strSql & "       0 Removed, "
                        strSql = strSql & "       0 SRN_INCENTPER, "
                        strSql = strSql & "      DiscAmount SRN_DISCOUNT, "
                        strSql = strSql & "      DicPercent SRN_DISPER,do_code "
                        strSql = strSql & "  FROM ( "

                        ' The percentage share is SRN_PER divided by the active-row count, which
                        ' is at least 1 because the current row is active.
                        strSql = strSql & " SELECT (NVL (opsuranesthscheme.SRN_PER, 0) "
                        strSql = strSql & "        /" & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & ") "
                        strSql = strSql & "          AS anesthPercent, "

                        If operationfee <> "" Then

                            ' The same operationfee override as in the package branch, applied to
                            ' the scheme percentage.
                            strSql = strSql & "                     nvl(  ( ( '" & operationfee.Replace("'", "''") & "'  * NVL (opsuranesthscheme.SRN_PER, 0)) "
                            strSql = strSql & "         / 100)/ " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & ",0)"
                            strSql = strSql & "           AS anesthPercentAmount,"

                        Else

                            ' The base is the scheme operation amount for this surgery, hospital
                            ' code and scheme. With no such row the scalar subquery yields null
                            ' and the outer nvl makes the fee 0. More than one row makes Oracle
                            ' raise an error, which ends in the Catch and Nothing.
                            strSql = strSql & "       nvl( ( ( ((SELECT NVL (OPSUROPERATIONSCHEME.SRN_AMOUNT, 0) "
                            strSql = strSql & "              FROM OPSUROPERATIONSCHEME "
                            strSql = strSql & "             WHERE     OPSUROPERATIONSCHEME.SR_CODE = '" & SurgCode.Trim.Replace("'", "''") & "' "
                            strSql = strSql & "                   AND OPSUROPERATIONSCHEME.OSC_MHCODE  = '" & MH_CODE.Trim.Replace("'", "''") & "' and OPSUROPERATIONSCHEME.sc_code='" & Sc_Code.Trim.Replace("'", "''") & "') "
                            strSql = strSql & "          * NVL (opsuranesthscheme.SRN_PER, 0)) /100)"
                            strSql = strSql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & "),0) "
                            strSql = strSql & "          AS anesthPercentAmount, "

                        End If
                        ' Unqualified SRN_AMOUNT resolves to opsuranesthscheme, the only table in
                        ' this FROM. It is the fixed amount used when SRN_PER is zero.
                        strSql = strSql & "       (NVL (SRN_AMOUNT, 0) "
                        strSql = strSql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & ") "

                        strSql = strSql & "          AS AnesthAmount, "
                        If rowImp("AnesthType") = "FIRSTANAS" Then
                            strSql = strSql & "       'First Anaesthesiologist'   AS AnesthType, "
                        ElseIf rowImp("AnesthType") = "SECONDANAS" Then
                            strSql = strSql & "       'Second Anaesthesiologist'   AS AnesthType, "
                        Else
                            strSql = strSql & "       'None'   AS AnesthType, "
                        End If

                        strSql = strSql & "       '" & rowImp("AnesthType").ToString.Replace("'", "''") & "' AnesthTypeCode, "
                        strSql = strSql & "       '" & rowImp("do_code").ToString.Replace("'", "''") & "' AS do_code, "
                        strSql = strSql & "       (SELECT doc_name "
                        strSql = strSql & "          FROM doctor "
                        strSql = strSql & "         WHERE DOCTOR.DO_CODE ='" & rowImp("do_code").ToString.Replace("'", "''") & "') "
                        strSql = strSql & "          doc_name, "
                        strSql = strSql & "       (SELECT SPC_DESC "
                        strSql = strSql & "          FROM speciality, doctor "
                        strSql = strSql & "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                        strSql = strSql & "               AND DOCTOR.DO_CODE = '" & rowImp("do_code").ToString.Replace("'", "''") & "') "
                        strSql = strSql & "          specialityName, "
                        strSql = strSql & "       (SELECT DOCTOR.SP_CODE "
                        strSql = strSql & "          FROM doctor "
                        strSql = strSql & "         WHERE DOCTOR.DO_CODE = '" & rowImp("do_code").ToString.Replace("'", "''") & "') "
                        strSql = strSql & "          SpecialityCode, "
                        ' The discount percentage is split across active rows too: SRN_DISCOUNTPER
                        ' 10 with two rows gives 5 each.
                        strSql = strSql & "       NVL (SRN_DISCOUNTPER, 0)/" & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & " DicPercent, "
                        ' The discount amount is divided by the active-row count after the whole
                        ' DECODE. With a zero percentage, SRN_AMOUNT 3000 at 10% over two rows
                        ' gives 150. Otherwise it uses the scheme operation amount even when
                        ' operationfee is given: 10000 * 20 / 100 = 2000, 10% of that is 200, and
                        ' over two rows it is 100.
                        strSql = strSql & "       DECODE ( "
                        strSql = strSql & "          NVL (opsuranesthscheme.SRN_PER, 0), "
                        strSql = strSql & "          0, ( (NVL (SRN_AMOUNT, 0) * NVL (SRN_DISCOUNTPER, 0)) / 100), "
                        strSql = strSql & "          ( ( ( ( ((SELECT NVL (opSUROPERATIONSCHEME.SRN_AMOUNT, 0) "
                        strSql = strSql & "                     FROM opSUROPERATIONSCHEME "
                        strSql = strSql & "                    WHERE opSUROPERATIONSCHEME.SR_CODE = '" & SurgCode.Trim.Replace("'", "''") & "' "
                        strSql = strSql & "                          AND OPSUROPERATIONSCHEME.OSC_MHCODE = '" & MH_CODE.Trim.Replace("'", "''") & "'"
                        strSql = strSql & "                          AND opSUROPERATIONSCHEME.SC_CODE = '" & Sc_Code.Trim.Replace("'", "''") & "') "
                        strSql = strSql & "                 * NVL (OPSURANESTHscheme.SRN_PER, 0))/100) "
                        strSql = strSql & "               ) "
                        strSql = strSql & "             * NVL (SRN_DISCOUNTPER, 0)) "
                        strSql = strSql & "           / 100)) /" & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & " "
                        strSql = strSql & "          DiscAmount, "
                        ' For copay, a patient insurance serial takes precedence and uses that
                        ' policy's copayment percentage; without one the scheme's SRN_COPAYPER is
                        ' used. Only one of the two copay columns gets a non-zero value.
                        If InSlno.Trim.Length > 0 Then

                            If rowImp("AnesthType") = "FIRSTANAS" Then
                                ' The copay is divided by the number of active rows of the same
                                ' type only, not by all active rows. Two active FIRSTANAS rows and
                                ' one SECONDANAS row give the first-type rows half each and the
                                ' second-type row all of it. The count is at least 1 since the
                                ' current row matches.
                                strSql = strSql & "             nvl(       (SELECT NVL (PATINSURANCE.IP_COPAYMENTPER, 0) "
                                strSql = strSql & "                FROM PATINSURANCE "
                                strSql = strSql & "               WHERE PATINSURANCE.INS_SLNO = '" & InSlno.Trim.Replace("'", "''") & "') "
                                strSql = strSql & "             / " & _dtAntheDoc.Select("AnesthType='FIRSTANAS'  and Removed<>1").Count() & "  ,0) AS InsCopayPercent,0 AS SchmeCopayPercent"
                            ElseIf rowImp("AnesthType") = "SECONDANAS" Then
                                strSql = strSql & "               nvl(     (SELECT NVL (PATINSURANCE.IP_COPAYMENTPER, 0) "
                                strSql = strSql & "                FROM PATINSURANCE "
                                strSql = strSql & "               WHERE PATINSURANCE.INS_SLNO = '" & InSlno.Trim.Replace("'", "''") & "') "
                                strSql = strSql & "             / " & _dtAntheDoc.Select("AnesthType='SECONDANAS'  and Removed<>1").Count() & ",0) AS InsCopayPercent,0 AS SchmeCopayPercent"
                            Else
                                ' Types other than FIRSTANAS and SECONDANAS carry no copay.
                                strSql = strSql & "        0 AS InsCopayPercent, "
                                strSql = strSql & "        0 AS SchmeCopayPercent"
                            End If

                        ElseIf Sc_Code.Trim.Length > 0 Then

                            If rowImp("AnesthType") = "FIRSTANAS" Then
                                ' The scheme copay uses the same per-type split as the insurance
                                ' copay above.
                                strSql = strSql & "              nvl(     nvl(opsuranesthscheme.SRN_COPAYPER,0)  "
                                strSql = strSql & "             / " & _dtAntheDoc.Select("AnesthType='FIRSTANAS'  and Removed<>1").Count() & ",0) AS SchmeCopayPercent ,0 AS InsCopayPercent "
                            ElseIf rowImp("AnesthType") = "SECONDANAS" Then
                                strSql = strSql & "               nvl(      nvl(opsuranesthscheme.SRN_COPAYPER,0)  "
                                strSql = strSql & "             /" & _dtAntheDoc.Select("AnesthType='SECONDANAS'  and Removed<>1").Count() & " ,0) AS SchmeCopayPercent ,0 AS InsCopayPercent"
                            Else
                                strSql = strSql & "        0 AS InsCopayPercent, "
                                strSql = strSql & "        0 AS SchmeCopayPercent"
                            End If
                        Else
                            strSql = strSql & "        0 AS InsCopayPercent,"
                            strSql = strSql & "        0 AS SchmeCopayPercent"
                        End If

                        ' Filters the anaesthesia tariff by surgery, hospital code, anaesthetist
                        ' code and scheme; only the first matching row is read.
                        strSql = strSql & "  FROM opsuranesthscheme"
                        strSql = strSql & " WHERE   opsuranesthscheme.SR_CODE='" & SurgCode.Trim.Replace("'", "''") & "'"
                        strSql = strSql & "       AND  opsuranesthscheme.ASC_MHCODE='" & MH_CODE.Trim.Replace("'", "''") & "' "
                        strSql = strSql & "       AND opsuranesthscheme.AN_CODE = '" & AnCode.Trim.Replace("'", "''") & "' "
                        strSql = strSql & "             and opsuranesthscheme.sc_code='" & Sc_Code.Trim.Replace("'", "''") & "')"
                        cmd.CommandText = strSql

                        Using dr12 As OleDbDataReader = cmd.ExecuteReader
                            dtAnthe.Load(dr12)
                        End Using

                        ' A scheme tariff was found, so percentage, gross, discount and copays all
                        ' come from the query.
                        If dtAnthe.Rows.Count > 0 Then
                            dr("AnesthType") = rowImp("AnesthTypeName")
                            dr("AnesthTypeCode") = rowImp("AnesthType")
                            dr("do_code") = rowImp("do_code")
                            dr("doc_name") = rowImp("Doc_Name")
                            dr("SRN_OPPER") = dtAnthe.Rows(0).Item("SRN_OPPER")
                            dr("SRN_GROSS") = dtAnthe.Rows(0).Item("SRN_GROSS")
                            dr("SRN_DISPER") = dtAnthe.Rows(0).Item("SRN_DISPER")
                            dr("SRN_DISCOUNT") = dtAnthe.Rows(0).Item("SRN_DISCOUNT")
                            ' Net is recomputed because SRN_NETAMOUNT from the query is still
                            ' undiscounted. Example: gross 1000 and discount 100 give net 900.
                            dr("SRN_NETAMOUNT") = dtAnthe.Rows(0).Item("SRN_GROSS") - dtAnthe.Rows(0).Item("SRN_DISCOUNT")
                            ' The incentive is reset to 0 whenever a scheme tariff is found.
                            dr("SRN_INCENTPER") = 0
                            ' The copay values from the query go into the two Double columns.
                            dr("InsCopayPercent") = dtAnthe.Rows(0).Item("InsCopayPercent")
                            dr("SchmeCopayPercent") = dtAnthe.Rows(0).Item("SchmeCopayPercent")
                            dr("insured") = rowImp("insured")
                            dr("Saved") = rowImp("Saved")
                            dr("Removed") = rowImp("Removed")

                            dr("TAXDESC") = rowImp("TAXDESC")
                            dr("TAXCODE") = rowImp("TAXCODE")
                            dr("TAXPER") = rowImp("TAXPER")
                            dr("TOTTAX") = rowImp("TOTTAX")
                            dr("TOTTAXCH") = rowImp("TOTTAXCH")
                            dr("TOTTAXCR") = rowImp("TOTTAXCR")

                            dr("SRN_TAXSPLITPER") = rowImp("SRN_TAXSPLITPER")
                        Else
                            ' No scheme tariff: the caller's amounts are kept and both copays
                            ' cleared.
                            dr("AnesthType") = rowImp("AnesthTypeName")
                            dr("AnesthTypeCode") = rowImp("AnesthType")
                            dr("do_code") = rowImp("do_code")
                            dr("doc_name") = rowImp("Doc_Name")
                            dr("SRN_OPPER") = rowImp("SRN_OPPER")
                            dr("SRN_GROSS") = rowImp("SRN_GROSS")
                            dr("SRN_NETAMOUNT") = rowImp("SRN_NETAMOUNT")
                            dr("SRN_DISPER") = rowImp("DicPercent")
                            dr("SRN_DISCOUNT") = rowImp("DiscAmount")
                            dr("SRN_INCENTPER") = rowImp("SRN_INCENTPER")
                            dr("InsCopayPercent") = 0
                            dr("SchmeCopayPercent") = 0
                            dr("insured") = rowImp("insured")
                            dr("Saved") = rowImp("Saved")
                            dr("Removed") = rowImp("Removed")

                            dr("TAXDESC") = rowImp("TAXDESC")
                            dr("TAXCODE") = rowImp("TAXCODE")
                            dr("TAXPER") = rowImp("TAXPER")
                            dr("TOTTAX") = rowImp("TOTTAX")
                            dr("TOTTAXCH") = rowImp("TOTTAXCH")
                            dr("TOTTAXCR") = rowImp("TOTTAXCR")

                            dr("SRN_TAXSPLITPER") = rowImp("SRN_TAXSPLITPER")
                        End If
                    Else
                        ' Inactive row: copied as entered.
                        dr("AnesthType") = rowImp("AnesthTypeName")
                        dr("AnesthTypeCode") = rowImp("AnesthType")
                        dr("do_code") = rowImp("do_code")
                        dr("doc_name") = rowImp("Doc_Name")
                        dr("SRN_OPPER") = rowImp("SRN_OPPER")
                        dr("SRN_GROSS") = rowImp("SRN_GROSS")
                        dr("SRN_NETAMOUNT") = rowImp("SRN_NETAMOUNT")
                        dr("SRN_DISPER") = rowImp("DicPercent")
                        dr("SRN_DISCOUNT") = rowImp("DiscAmount")
                        dr("SRN_INCENTPER") = rowImp("SRN_INCENTPER")
                        dr("InsCopayPercent") = 0
                        dr("SchmeCopayPercent") = 0
                        dr("insured") = rowImp("insured")
                        dr("Saved") = rowImp("Saved")
                        dr("Removed") = rowImp("Removed")

                        dr("TAXDESC") = rowImp("TAXDESC")
                        dr("TAXCODE") = rowImp("TAXCODE")
                        dr("TAXPER") = rowImp("TAXPER")
                        dr("TOTTAX") = rowImp("TOTTAX")
                        dr("TOTTAXCH") = rowImp("TOTTAXCH")
                        dr("TOTTAXCR") = rowImp("TOTTAXCR")

                        dr("SRN_TAXSPLITPER") = rowImp("SRN_TAXSPLITPER")

                    End If

                    ' Added and accepted once per input row, after the inner branch.
                    dtAntheTable.Rows.Add(dr)
                    dtAntheTable.AcceptChanges()

                Else

                    ' General branch, reached when Direct, PkCode and Sc_Code are all unset. The
                    ' tariff comes from opsuranesth and the operation amount from OPSUROPERATION;
                    ' no discount or copay is configured here.
                    If (rowImp("AnesthType") <> "NONE" And rowImp("Removed") <> 1) Then
                        strSql = " SELECT anesthPercent SRN_OPPER, "
                        strSql = strSql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) SRN_GROSS, "
                        strSql = strSql & "       DECODE (NVL (anesthPercent, 0), 0, AnesthAmount, anesthPercentAmount) "
                        strSql = strSql & "          SRN_NETAMOUNT, "
                        strSql = strSql & "       AnesthType, "
                        strSql = strSql & "       AnesthTypeCode, "
                        strSql = strSql & "       doc_name, "
                        strSql = strSql & "       specialityName, "
                        strSql = strSql & "       SpecialityCode, "
                        strSql = strSql & "       0 InsCopayPercent, "
                        strSql = strSql & "       0 AS SchmeCopayPercent, "
                        strSql = strSql & "       'N' AS insured, "
                        strSql = strSql & "       0 Saved, "
                        strSql = strSql & "       0 Removed, "
                        strSql = strSql & "       0 SRN_INCENTPER, "
                        strSql = strSql & "      DiscAmount SRN_DISCOUNT, "
                        strSql = strSql & "      DicPercent SRN_DISPER,do_code "
                        strSql = strSql & "  FROM ( "

                        ' Percentage share from the general SRN_PER, split across active rows as
                        ' in the other branches.
                        strSql = strSql & " SELECT (NVL (opsuranesth.SRN_PER, 0) "
                        strSql = strSql & "        /" & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & ") "
                        strSql = strSql & "          AS anesthPercent, "

                        If operationfee <> "" Then

                            strSql = strSql & "                     nvl(  ( ( '" & operationfee.Replace("'", "''") & "'  * NVL (opsuranesth.SRN_PER, 0)) "
                            strSql = strSql & "         / 100)/ " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & ",0)"
                            strSql = strSql & "           AS anesthPercentAmount,"

                        Else

                            ' The base comes from the general operation tariff for this surgery
                            ' and hospital code. The same null-to-0 and single-row rules apply as
                            ' in the scheme subquery.
                            strSql = strSql & "     nvl(  ( ( ((SELECT NVL (OPSUROPERATION.SRN_AMOUNT, 0) "
                            strSql = strSql & "              FROM OPSUROPERATION "
                            strSql = strSql & "             WHERE     OPSUROPERATION.SR_CODE = '" & SurgCode.Trim.Replace("'", "''") & "' "
                            strSql = strSql & "                   AND OPSUROPERATION.OSC_MHCODE = '" & MH_CODE.Trim.Replace("'", "''") & "') "
                            strSql = strSql & "          * NVL (opsuranesth.SRN_PER, 0))/100) "
                            strSql = strSql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & "),0) "
                            strSql = strSql & "          AS anesthPercentAmount, "

                        End If
                        ' The fixed-amount fallback when SRN_PER is zero; it resolves to
                        ' opsuranesth.SRN_AMOUNT.
                        strSql = strSql & "       (NVL (SRN_AMOUNT, 0) "
                        strSql = strSql & "        / " & _dtAntheDoc.Select("AnesthType <> 'NONE' and Removed<>1").CopyToDataTable.Rows.Count() & ") "
                        strSql = strSql & "          AS AnesthAmount, "
                        If rowImp("AnesthType") = "FIRSTANAS" Then
                            strSql = strSql & "       'First Anaesthesiologist'   AS AnesthType, "
                        ElseIf rowImp("AnesthType") = "SECONDANAS" Then
                            strSql = strSql & "       'Second Anaesthesiologist'   AS AnesthType, "
                        Else
                            strSql = strSql & "       'None'   AS AnesthType, "
                        End If
                        strSql = strSql & "       '" & rowImp("AnesthType").ToString.Replace("'", "''") & "' AnesthTypeCode, "
                        strSql = strSql & "       '" & rowImp("do_code").ToString.Replace("'", "''") & "' AS do_code, "
                        strSql = strSql & "       (SELECT doc_name "
                        strSql = strSql & "          FROM doctor "
                        strSql = strSql & "         WHERE DOCTOR.DO_CODE ='" & rowImp("do_code").ToString.Replace("'", "''") & "') "
                        strSql = strSql & "          doc_name, "
                        strSql = strSql & "       (SELECT SPC_DESC "
                        strSql = strSql & "          FROM speciality, doctor "
                        strSql = strSql & "         WHERE speciality.SP_CODE = DOCTOR.SP_CODE "
                        strSql = strSql & "               AND DOCTOR.DO_CODE = '" & rowImp("do_code").ToString.Replace("'", "''") & "') "
                        strSql = strSql & "          specialityName, "
                        strSql = strSql & "       (SELECT DOCTOR.SP_CODE "
                        strSql = strSql & "          FROM doctor "
                        strSql = strSql & "         WHERE DOCTOR.DO_CODE = '" & rowImp("do_code").ToString.Replace("'", "''") & "') "
                        strSql = strSql & "          SpecialityCode, "
                        ' The discount is fixed at 0 here, so for priced rows SRN_DISCOUNT is 0,
                        ' net equals gross, and any discount the caller entered is dropped.
                        strSql = strSql & "          0.00 DicPercent,0.00 DiscAmount"
                        strSql = strSql & "  FROM opsuranesth"
                        ' Filters by surgery, hospital code and anaesthetist code; no scheme or
                        ' package key is involved.
                        strSql = strSql & " WHERE   opsuranesth.SR_CODE='" & SurgCode.Trim.Replace("'", "''") & "'"
                        strSql = strSql & "       AND  opsuranesth.ASC_MHCODE='" & MH_CODE.Trim.Replace("'", "''") & "' "
                        strSql = strSql & "       AND opsuranesth.AN_CODE = '" & AnCode.Trim.Replace("'", "''") & "' )"
                        cmd.CommandText = strSql
                        Using dr12 As OleDbDataReader = cmd.ExecuteReader
                            dtAnthe.Load(dr12)
                        End Using

                        If dtAnthe.Rows.Count > 0 Then
                            dr("AnesthType") = rowImp("AnesthTypeName")
                            dr("AnesthTypeCode") = rowImp("AnesthType")
                            dr("do_code") = rowImp("do_code")
                            dr("doc_name") = rowImp("Doc_Name")
                            dr("SRN_OPPER") = dtAnthe.Rows(0).Item("SRN_OPPER")
                            dr("SRN_GROSS") = dtAnthe.Rows(0).Item("SRN_GROSS")
                            dr("SRN_DISPER") = dtAnthe.Rows(0).Item("SRN_DISPER")
                            dr("SRN_DISCOUNT") = dtAnthe.Rows(0).Item("SRN_DISCOUNT")
                            ' Gross minus a zero discount, so net equals gross.
                            dr("SRN_NETAMOUNT") = dtAnthe.Rows(0).Item("SRN_GROSS") - dtAnthe.Rows(0).Item("SRN_DISCOUNT")
                            dr("SRN_INCENTPER") = 0
                            ' Both copays come back from the query as 0.
                            dr("InsCopayPercent") = dtAnthe.Rows(0).Item("InsCopayPercent")
                            dr("SchmeCopayPercent") = dtAnthe.Rows(0).Item("SchmeCopayPercent")
                            dr("insured") = rowImp("insured")
                            dr("Saved") = rowImp("Saved")
                            dr("Removed") = rowImp("Removed")

                            dr("TAXDESC") = rowImp("TAXDESC")
                            dr("TAXCODE") = rowImp("TAXCODE")
                            dr("TAXPER") = rowImp("TAXPER")
                            dr("TOTTAX") = rowImp("TOTTAX")
                            dr("TOTTAXCH") = rowImp("TOTTAXCH")
                            dr("TOTTAXCR") = rowImp("TOTTAXCR")

                            dr("SRN_TAXSPLITPER") = rowImp("SRN_TAXSPLITPER")
                        Else
                            ' No general tariff, so the caller's row is kept.
                            dr("AnesthType") = rowImp("AnesthTypeName")
                            dr("AnesthTypeCode") = rowImp("AnesthType")
                            dr("do_code") = rowImp("do_code")
                            dr("doc_name") = rowImp("Doc_Name")
                            dr("SRN_OPPER") = rowImp("SRN_OPPER")
                            dr("SRN_GROSS") = rowImp("SRN_GROSS")
                            dr("SRN_NETAMOUNT") = rowImp("SRN_NETAMOUNT")
                            dr("SRN_DISPER") = rowImp("DicPercent")
                            dr("SRN_DISCOUNT") = rowImp("DiscAmount")
                            dr("SRN_INCENTPER") = rowImp("SRN_INCENTPER")
                            dr("InsCopayPercent") = 0
                            dr("SchmeCopayPercent") = 0
                            dr("insured") = rowImp("insured")
                            dr("Saved") = rowImp("Saved")
                            dr("Removed") = rowImp("Removed")

                            dr("TAXDESC") = rowImp("TAXDESC")
                            dr("TAXCODE") = rowImp("TAXCODE")
                            dr("TAXPER") = rowImp("TAXPER")
                            dr("TOTTAX") = rowImp("TOTTAX")
                            dr("TOTTAXCH") = rowImp("TOTTAXCH")
                            dr("TOTTAXCR") = rowImp("TOTTAXCR")

                            dr("SRN_TAXSPLITPER") = rowImp("SRN_TAXSPLITPER")
                        End If
                    Else
                        ' Inactive row: copied as entered.
                        dr("AnesthType") = rowImp("AnesthTypeName")
                        dr("AnesthTypeCode") = rowImp("AnesthType")
                        dr("do_code") = rowImp("do_code")
                        dr("doc_name") = rowImp("Doc_Name")
                        dr("SRN_OPPER") = rowImp("SRN_OPPER")
                        dr("SRN_GROSS") = rowImp("SRN_GROSS")
                        dr("SRN_NETAMOUNT") = rowImp("SRN_NETAMOUNT")
                        dr("SRN_DISPER") = rowImp("DicPercent")
                        dr("SRN_DISCOUNT") = rowImp("DiscAmount")
                        dr("SRN_INCENTPER") = rowImp("SRN_INCENTPER")
                        dr("InsCopayPercent") = 0
                        dr("SchmeCopayPercent") = 0
                        dr("insured") = rowImp("insured")
                        dr("Saved") = rowImp("Saved")
                        dr("Removed") = rowImp("Removed")

                        dr("TAXDESC") = rowImp("TAXDESC")
                        dr("TAXCODE") = rowImp("TAXCODE")
                        dr("TAXPER") = rowImp("TAXPER")
                        dr("TOTTAX") = rowImp("TOTTAX")
                        dr("TOTTAXCH") = rowImp("TOTTAXCH")
                        dr("TOTTAXCR") = rowImp("TOTTAXCR")

                        dr("SRN_TAXSPLITPER") = rowImp("SRN_TAXSPLITPER")

                    End If
                    ' Added and accepted once per input row, after the inner branch.
                    dtAntheTable.Rows.Add(dr)
                    dtAntheTable.AcceptChanges()

                End If

            Next
            ' Closed before returning; the Finally block calls Close again, which does nothing on
            ' an already closed OleDbConnection.
            conCylaza.Close()
            Return dtAntheTable
        Catch ex As Exception
            ' Logs the class name, method name, message and the current request's raw URL. This
            ' reads HttpContext.Current.Request, so it expects the call to run inside an ASP.NET
            ' request.
            clsAppSettings.SaveTextToFile("Method : " & _
                         System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & _
                         System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & _
                         " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                         System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing on any failure, including a missing column, a failed
            ' late-bound conversion or an Oracle error, and must check for it.
            Return Nothing
        Finally
            ' Runs on success and failure alike, releasing the command and connection shared by
            ' every query in the call.
            conCylaza.Close()
            cmd.Dispose()
            conCylaza.Dispose()
            clsAppSettings = Nothing
        End Try
    End Function

#End Region

End Class
