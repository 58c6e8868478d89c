' Recomputes each surgeon's share of an operation fee and returns it as a new table with one
' string-typed row per input surgeon. The function opens one OleDb connection, loads the tax rows
' for the operation, then walks the caller's surgeon rows in order. For each row whose role is
' chief, first, second or third assistant, or guest, it builds and runs one Oracle query. That
' query reads the role's percentage and flat amount from opsurgeonfee and splits them among the
' surgeons of that role who are not removed. The base for the percentage is a package charge, an
' explicit operation fee, a scheme amount or the standard tariff. The private EscapeSqlText helper
' doubles the quotes in every value spliced into that SQL, and any failure is logged and makes the
' function return Nothing.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class TheaterDAL

    ''' <summary>
    ''' Returns one fee row for each row of _dtSurgen, in the same order. The fee basis is
    ''' chosen once per call: the package when PkCode is non-blank, else the scheme when ScCode
    ''' is non-blank, else the standard tariff. SurgCode and MH_CODE select the opsurgeonfee row
    ''' that holds each role's percentage and flat amount. VistKey is used only by the package
    ''' branch. operationfee is used only by the scheme and standard branches. PkCode, ScCode
    ''' and SurgCode are trimmed, so passing Nothing for them throws; MH_CODE is trimmed through
    ''' late binding and must hold a string. Any exception, including a column missing from
    ''' _dtSurgen, is logged, and the call returns Nothing instead of a partial table.
    ''' </summary>
    Public Function GetOPSurgenFeeDetailsEdit(ByVal _dtSurgen As System.Data.DataTable, ByVal SurgCode As String, ByVal MH_CODE As Object, Optional ByVal InsSlno As String = "", Optional ByVal ScCode As String = "", Optional ByVal PkCode As String = "", Optional ByVal VistKey As String = "", Optional ByVal operationfee As String = "") As System.Data.DataTable
        ' AppSettings supplies both the connection string and the log writer used in the Catch
        ' block.
        Dim ap As New AppSettings
        ' Holds the tax rows for this operation and MH_CODE, read from SURMAST_MULTI with TAX
        ' outer-joined. It is filled once, before the surgeon loop starts, and is not rebuilt for
        ' each surgeon.
        Dim dtSurgencheckarray As System.Data.DataTable
        ' Declared outside the loop so it exists for the whole Try. Each pass of the For Each
        ' points it at the next input row.
        Dim drsurgen As System.Data.DataRow
        ' One connection and one command serve every query in the loop. Each reader is closed
        ' by its Using block before CommandText is replaced, because the same command object
        ' is executed again for the next surgeon.
        Dim __conn As New OleDbConnection
        ' Created without a connection. Its Connection is assigned only after Open succeeds, so
        ' every ExecuteReader below runs on the already open connection.
        Dim __cmd As New OleDbCommand
        ' Per-surgeon result of the fee query. This first instance is replaced at the top of the
        ' loop before it is ever loaded, and only the last replacement is disposed in Finally.
        Dim _dtSurgencheck As New System.Data.DataTable
        ' The table handed back to the caller. Its schema is fixed before the loop, and each input
        ' row appends exactly one row to it.
        Dim _dtSurgentable As New System.Data.DataTable
        ' Holds the SQL being assembled. Each role case starts with a plain assignment rather than
        ' an append, so no text from the previous surgeon's query carries over.
        Dim sqs As String = ""
        Try
            ' If the connection string is wrong or Open fails, the exception goes straight to
            ' the Catch block, and the call returns Nothing.
            __conn.ConnectionString = ap.GetConnectionString()
            ' Opened once for the whole call. The tax query and every per-surgeon fee query reuse
            ' this one connection, so there is no open and close for each surgeon.
            __conn.Open()
            ' Binding the command once here means each branch below only has to replace
            ' CommandText before it executes the command.
            __cmd.Connection = __conn
            ' Columns added by name only are String columns. All amounts and percentages in
            ' the returned table are therefore stored as text, and consumers have to parse
            ' them back. The column names must match what callers read by name, so renaming
            ' one breaks them.
            _dtSurgentable.Columns.Add("SurgType")
            ' For a matched fee row this comes from the query literal, and otherwise from the
            ' input row. Both hold the same code, because each query repeats its Case literal.
            _dtSurgentable.Columns.Add("SurgTypeCode")
            ' The surgeon's code. It is filled from the echoed do_code column when a fee row is
            ' found, or straight from the input's SurgeonCode otherwise.
            _dtSurgentable.Columns.Add("do_code")
            ' On a matched fee row this comes from the doctor table and is null for an unknown
            ' code. The fallback, removed and unmatched-role paths copy the caller's doc_name
            ' instead.
            _dtSurgentable.Columns.Add("doc_name")
            ' Filled the same way as doc_name: from the speciality lookup on a match, or from the
            ' input row on every other path.
            _dtSurgentable.Columns.Add("specialityName")
            ' On a match this is the doctor's SP_CODE. It can be filled even when specialityName
            ' is null, because the two come from separate lookups.
            _dtSurgentable.Columns.Add("SpecialityCode")
            _dtSurgentable.Columns.Add("insured")
            ' Copied from the input on every path, including removed rows, so the caller's saved
            ' flag passes through a recalculation unchanged.
            _dtSurgentable.Columns.Add("Saved")
            ' Echoes the input flag. A caller that feeds this table back in gets the same removal
            ' decisions, and therefore the same per-role divisors.
            _dtSurgentable.Columns.Add("Removed")
            ' Always the caller's value. The '' SternalClosure that each query selects is not
            ' copied into the output.
            _dtSurgentable.Columns.Add("SternalClosure")
            ' Kept from the input on every path except removed rows, where it is set to 0. No
            ' amount in this method is derived from it.
            _dtSurgentable.Columns.Add("SRN_INCENTPER")
            ' The per-surgeon share before any discount. It is 0 on fallback, removed and
            ' unmatched-role rows, and it can be DBNull only in the package branch.
            _dtSurgentable.Columns.Add("SRN_GROSS")
            ' The role percentage divided by the number of active surgeons in that role. For
            ' example, 40 over two chiefs is stored as 20.
            _dtSurgentable.Columns.Add("SRN_OPPER")
            ' Holds SRN_GROSS times SRN_DISPER divided by 100 when SRN_DISPER is positive, and 0
            ' otherwise.
            _dtSurgentable.Columns.Add("SRN_DISCOUNT")
            ' The caller's discount percentage. It is carried through on every path except removed
            ' rows, which store 0.
            _dtSurgentable.Columns.Add("SRN_DISPER")
            ' Holds SRN_GROSS minus SRN_DISCOUNT on matched rows, and 0 on every row that has no
            ' computed fee.
            _dtSurgentable.Columns.Add("SRN_NETAMOUNT")
            ' TAXDESC, TAXCODE and TAXPER come from the input on every path, even for removed
            ' surgeons.
            _dtSurgentable.Columns.Add("TAXDESC")
            _dtSurgentable.Columns.Add("TAXCODE")
            _dtSurgentable.Columns.Add("TAXPER")
            ' The three tax totals are copied from the input on matched rows and set to 0 on every
            ' other path.
            _dtSurgentable.Columns.Add("TOTTAX")
            _dtSurgentable.Columns.Add("TOTTAXCH")
            _dtSurgentable.Columns.Add("TOTTAXCR")
            ' Copied from the input on every path. No branch recalculates the tax split
            ' percentage.
            _dtSurgentable.Columns.Add("SRN_TAXSPLITPER")
            ' A fresh table, so Load fills it from the tax query's own schema.
            dtSurgencheckarray = New System.Data.DataTable
            ' Oracle treats an empty string literal as null, so NVL(..., '') still yields null for
            ' TAXDESC and TAXCODE when no TAX row joins. Only the two numeric NVLs turn a missing
            ' value into 0. The (+) marker is Oracle's outer join and keeps SURMAST_MULTI rows
            ' whose tax code has no TAX row.
            sqs = " SELECT NVL(TAX.TXC_DESC , '') TAXDESC ," & _
                            " NVL( TAX.TX_CODE , '') TAXCODE," & _
                            " NVL(TAX.TXN_SALPER, 0) TAXPER ," & _
                            " NVL( SURMAST_MULTI.SRN_TAXSPLITPER , 0 ) SRN_TAXSPLITPER" & _
                            " FROM TAX , SURMAST_MULTI" & _
                            " WHERE  SURMAST_MULTI.SRC_TAXCODE  =  TAX.TX_CODE(+) "
            ' Both filter values are trimmed before they are escaped, so surrounding spaces in the
            ' caller's arguments never reach the SQL literal.
            sqs = sqs & " AND  SURMAST_MULTI.SRC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "' "
            ' SurgCode is the operation key shared by every query in this call. The tables
            ' opsurgeonfee, TRNS_PKSURCHARGE, opsuroperationscheme and opsuroperation are all
            ' filtered by it.
            sqs = sqs & " AND  SURMAST_MULTI.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "' "

            ' The command carries no parameters, so replacing CommandText is all it takes to
            ' switch queries on this command.
            __cmd.CommandText = sqs
            ' If this tax query fails, for example because a table is missing, the loop never
            ' starts and the call returns Nothing.
            Using drSurgenfee = __cmd.ExecuteReader()
                ' DataTable.Load creates the columns from the reader's schema and reads all rows.
                ' The Using block then disposes the reader, which frees the command for the next
                ' query.
                dtSurgencheckarray.Load(drSurgenfee)
            End Using
            ' Each input row yields exactly one output row, whether or not a fee is found. The
            ' same surgeon listed twice under one role gives two rows, and both are counted in
            ' that role's divisor.
            For Each drsurgen In _dtSurgen.Rows
                ' The new row takes its schema from the result table but stays detached until
                ' Rows.Add runs. Every path below assigns the same set of columns before that
                ' happens.
                Dim dr As System.Data.DataRow
                ' NewRow gives a row with every column DBNull, so any column a path does not
                ' assign reaches the caller as DBNull.
                dr = _dtSurgentable.NewRow()
                ' A new table is needed for every surgeon because DataTable.Load appends to
                ' the rows already present. Reusing one table would leave an earlier surgeon's
                ' result at Rows(0), and that result would be copied into this row.
                _dtSurgencheck = New System.Data.DataTable
                ' This comparison is late-bound. A Removed value of 1 in any form that
                ' converts to 1 sends the row to the zero-amount path at the end of the loop.
                If drsurgen("Removed") <> 1 Then
                    ' The package takes priority: when PkCode is non-blank, ScCode and
                    ' operationfee are ignored for every surgeon.
                    If PkCode.Trim.Length > 0 Then

                        ' SurgTypeCode must match these literals exactly, including the
                        ' spelling CHEIFSURG. Any other code falls to Case Else and gets zero
                        ' amounts with no query.
                        Select Case drsurgen("SurgTypeCode")
                            ' Chief surgeon shares come from SRN_CHIEFPER and SRN_CHIEFAMOUNT
                            ' of the opsurgeonfee row.
                            Case ("CHEIFSURG")
                                ' The outer SELECT renames the derived table's Percentage to
                                ' SRN_OPPER and picks the gross basis. The code below reads these
                                ' aliases by name from Rows(0), so renaming an alias breaks the
                                ' copy.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' SRN_GROSS picks the fee basis for this surgeon. When the
                                ' per-surgeon chief percentage is zero, it uses the flat
                                ' Amount share. Otherwise it uses the percentage of the
                                ' package charge. Example: package charge 10000, SRN_CHIEFPER
                                ' 40, two chiefs gives Percentage 20 and PercentageAmount
                                ' 10000 * 40 / 100 / 2 = 2000, so SRN_GROSS is 2000. With
                                ' SRN_CHIEFPER 0 and SRN_CHIEFAMOUNT 3000 over two chiefs,
                                ' SRN_GROSS is 1500 and SRN_OPPER is 0.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                ' In the outer query SurgType is the literal label set inside the
                                ' derived table, not the caller's SurgTypeName.
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                ' The doc_name, specialityName and SpecialityCode columns pass
                                ' through from the scalar subqueries on doctor and speciality
                                ' inside the derived table.
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                ' The constant columns produced here are not read when the
                                ' output row is built. Saved, Removed, SternalClosure,
                                ' SRN_INCENTPER and SRN_DISPER are taken from the input row
                                ' instead.
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                ' do_code comes last, after the constants. The copy code reads
                                ' columns by name, so their order does not matter.
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' The outer query reads from a derived table over
                                ' opsurgeonfee, so it returns one row per matching
                                ' opsurgeonfee row and none when there is no match.
                                sqs = sqs & "  FROM ( "
                                ' The three opening parentheses group ((charge * percentage) /
                                ' 100) / count. The charge subquery fills the innermost one.
                                sqs = sqs & "                         SELECT ( ( ("
                                ' In the package branch the base amount is the package
                                ' operation charge for this visit key, package code and
                                ' operation, taken from TRNS_PKSURCHARGE. operationfee is not
                                ' consulted here. If no row matches, the scalar subquery
                                ' yields null. This branch has no outer NVL, so
                                ' PercentageAmount is then null, and SRN_GROSS is null
                                ' whenever the role percentage is non-zero. If more than one
                                ' row matches, Oracle raises an error, which ends the whole
                                ' call in the Catch block.
                                sqs = sqs & " SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                                ' The charge subquery does not refer to opsurgeonfee, so it yields
                                ' the same charge for every fee row it is combined with.
                                sqs = sqs & "        FROM TRNS_PKSURCHARGE "
                                ' Only package charge rows with PKC_IPOP = 'O' are considered.
                                sqs = sqs & " WHERE     PKC_IPOP = 'O' "
                                ' Oracle treats '' as null, and an equality test against null is
                                ' never true. An empty VistKey therefore matches no charge row,
                                ' and the package base becomes null.
                                sqs = sqs & "       AND PK_OPUKSLNOORIPNO = '" & EscapeSqlText(VistKey.Trim()) & "' "
                                ' This is the same PkCode that selected the package branch. Only
                                ' package charge rows for that code are considered.
                                sqs = sqs & "       AND PK_CODE = '" & EscapeSqlText(PkCode.Trim()) & " ' "
                                ' The charge row must also belong to this operation, so a package
                                ' with several operations gives each operation its own charge.
                                sqs = sqs & "       AND SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & " ' "
                                sqs = sqs & "                  )"
                                ' NVL turns a missing chief percentage into 0. That also makes
                                ' Percentage 0, so the DECODE falls back to the flat Amount.
                                sqs = sqs & "           * NVL (SRN_CHIEFPER, 0))"
                                ' The divisor is the number of input rows with this role whose
                                ' Removed is not 1. It is counted in memory and spliced into
                                ' the SQL as a plain integer literal. Every chief row in the
                                ' call uses the same divisor, so all chiefs get equal shares.
                                ' Removing or restoring one chief changes every chief's amount
                                ' on the next call.
                                sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ").Count & ""
                                ' The percentage-based share. The outer DECODE reads it only when
                                ' Percentage is non-zero; otherwise the flat Amount share is used.
                                sqs = sqs & "           AS PercentageAmount,"
                                ' Percentage is this surgeon's part of the role percentage,
                                ' and it is stored as SRN_OPPER. Oracle NUMBER division keeps
                                ' fractions, so SRN_CHIEFPER 25 shared by two chiefs gives
                                ' 12.5, not 12.
                                sqs = sqs & "        (NVL (SRN_CHIEFPER, 0) / " & _dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ").Count & ") AS Percentage,"
                                ' Amount is the flat fee divided equally among chiefs.
                                ' SRN_GROSS uses it only when Percentage is zero. Example:
                                ' 5000 over two chiefs gives 2500 each.
                                sqs = sqs & "        (NVL (SRN_CHIEFAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ").Count & ") AS Amount,"
                                ' These fixed labels replace the input's SurgTypeName in the
                                ' output row whenever the fee row is found.
                                sqs = sqs & "                             'Chief Surgeon' AS SurgType,"
                                ' Repeating the Case literal keeps the output code identical to
                                ' the input code on matched rows.
                                sqs = sqs & "                             'CHEIFSURG' AS SurgTypeCode,"
                                ' The surgeon code is echoed back through the query so that
                                ' do_code comes from the same result row as the fee.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                ' The name and speciality lookups are scalar subqueries. A
                                ' surgeon code missing from doctor gives null values rather
                                ' than dropping the row. A code that matches more than one
                                ' doctor row makes Oracle raise an error.
                                sqs = sqs & "        (SELECT doc_name"
                                ' Each of these lookups is a separate scalar subquery filtered on
                                ' the same escaped surgeon code, so one surgeon row queries doctor
                                ' three times.
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                ' The speciality description is reached through the doctor's
                                ' SP_CODE. A doctor without a matching speciality gives a null
                                ' specialityName.
                                sqs = sqs & "        (SELECT SPC_DESC"
                                ' An inner join written in the WHERE clause. A doctor whose
                                ' SP_CODE has no speciality row yields no row here, which reads as
                                ' null.
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                ' Read straight from doctor, so SpecialityCode can hold a value
                                ' even when specialityName is null.
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode"
                                ' The role percentages and flat amounts live in opsurgeonfee,
                                ' keyed by operation code and MH_CODE.
                                sqs = sqs & "   FROM opsurgeonfee"
                                ' Both keys are the trimmed arguments, the same values the tax
                                ' query used before the loop.
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                ' The closing parenthesis ends the derived table. Oracle accepts
                                ' the inline view without an alias, because no column is qualified
                                ' through it.
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"

                                ' CommandText is replaced for each surgeon. The earlier reader
                                ' must already be closed, which the Using block guarantees.
                                __cmd.CommandText = sqs
                                ' Runs once per chief row. With three chiefs, three queries are
                                ' sent that differ only in the surgeon code.
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Fills the table created for this surgeon at the top of the
                                    ' loop body, so Rows(0) can only belong to this surgeon.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' The query returns no rows when opsurgeonfee has no row for
                                ' this SurgCode and MH_CODE. The Else branch then keeps the
                                ' surgeon with zero amounts instead of dropping the row, so
                                ' the output row count still matches the input.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Only the first result row is read. If opsurgeonfee holds
                                    ' several rows for the same operation and MH_CODE, the
                                    ' rest are ignored, and which one comes first is not fixed
                                    ' because the query has no ORDER BY.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    ' Matches the Case literal, so a matched chief row keeps the
                                    ' code the caller sent.
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    ' Oracle reads a doubled quote in a literal as one quote, so a
                                    ' surgeon code containing a quote comes back as the caller
                                    ' wrote it.
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    ' Null when doctor has no row for the code. Unlike the
                                    ' fallback, the input's doc_name is not used as a substitute
                                    ' here.
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    ' The doctor's speciality code, which can differ from the one
                                    ' in the input row if the doctor record has changed.
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    ' Saved, Removed and SternalClosure are carried over from
                                    ' the input row so that the caller's state survives
                                    ' recalculation.
                                    dr("Saved") = drsurgen("Saved")
                                    ' Copying Removed keeps the flag that routed this row here, so
                                    ' the caller sees the same state on the next call.
                                    dr("Removed") = drsurgen("Removed")
                                    ' Carried from the input, because the query's own
                                    ' SternalClosure column is not read.
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' SRN_GROSS is stored exactly as the query returns it.
                                    ' When the query yields null, the column holds DBNull.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    ' For example, SRN_CHIEFPER 50 shared by four chiefs stores
                                    ' 12.5.
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    ' SRN_INCENTPER is passed through unchanged; neither gross
                                    ' nor net in this method depends on it.
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    ' Copied before the test below, so a zero or negative
                                    ' percentage is kept in the output even though it gives no
                                    ' discount.
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' The comparison is late-bound on the input value. A text
                                    ' value such as "10" is converted to a number before it is
                                    ' compared.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' The discount is a percentage of this surgeon's gross
                                        ' share, and net is gross minus that discount.
                                        ' Example: gross 2000 with SRN_DISPER 10 gives
                                        ' SRN_DISCOUNT 200 and SRN_NETAMOUNT 1800. A zero or
                                        ' negative SRN_DISPER takes the Else path, so net
                                        ' equals gross.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' The net line just above converts SRN_GROSS with CDbl,
                                        ' which throws on DBNull. A null package gross combined
                                        ' with a positive discount therefore ends the call in
                                        ' Catch and returns Nothing.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        ' A zero or negative SRN_DISPER gives no discount. A
                                        ' negative percentage does not raise the net.
                                        dr("SRN_DISCOUNT") = 0
                                        ' Copied without conversion. When the package gross is
                                        ' null, the net column is DBNull as well.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    ' Tax values are copied from the input as they stand.
                                    ' TOTTAX, TOTTAXCH and TOTTAXCR are not recalculated from
                                    ' the new net amount.
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    ' The tax identity travels with the surgeon unchanged, even
                                    ' though the gross may have changed.
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' This total is whatever the caller computed earlier. The new
                                    ' SRN_NETAMOUNT does not feed it.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    ' Every path copies this value, including the fallback and
                                    ' removed paths.
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Fallback when opsurgeonfee has no row. The surgeon keeps
                                    ' the identity and label from the input row, and the fee,
                                    ' discount and tax totals are set to zero.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    ' SurgTypeName is read only on the fallback, removed and
                                    ' unmatched-role paths. If the column is missing, that shows
                                    ' up only when one of those paths runs.
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    ' The input's SurgeonCode becomes do_code directly, without a
                                    ' trip through the database.
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    ' The fallback keeps the caller's name, whereas a matched row
                                    ' relies on the doctor table.
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' The zero is stored as the text "0", because every result
                                    ' column is a String column.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    ' On the fallback the incentive percentage is kept, unlike on
                                    ' the removed path.
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    ' The caller's discount percentage survives even though there
                                    ' is no gross to discount.
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    ' TAXPER is kept, so the row still names its tax rate while
                                    ' the totals below are zero.
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed while TAXPER and TAXCODE are
                                    ' kept, so the row still shows which tax applies even
                                    ' though it charges nothing.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    ' The split percentage stays as the caller sent it, even on a
                                    ' zero-fee row.
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                End If
                            ' First assistant shares come from SRN_1STASSTPER and
                            ' SRN_1STASSTAMOUNT, split among the first assistants that are not
                            ' removed.
                            Case ("ASTSURG01")
                                ' Same query shape as the chief case. Only the percentage and
                                ' amount columns, the label, the code and the role filter in the
                                ' divisor differ.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_1STASSTPER 0 and SRN_1STASSTAMOUNT 1000 with
                                ' two first assistants give Percentage 0, so SRN_GROSS is the flat
                                ' share of 500.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                ' As in every case, the copy below reads do_code from this
                                ' position of the outer list by name.
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                sqs = sqs & "  FROM ( "
                                sqs = sqs & "                         SELECT ( ( ("
                                ' The package charge is the same for every role. Only the
                                ' percentage column applied to it changes.
                                sqs = sqs & " SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                                sqs = sqs & "        FROM TRNS_PKSURCHARGE "
                                sqs = sqs & " WHERE     PKC_IPOP = 'O' "
                                ' The visit key filter works as in the chief case, so an empty
                                ' VistKey leaves the first-assistant base null as well.
                                sqs = sqs & "       AND PK_OPUKSLNOORIPNO = '" & EscapeSqlText(VistKey.Trim()) & "' "
                                sqs = sqs & "       AND PK_CODE = '" & EscapeSqlText(PkCode.Trim()) & " ' "
                                sqs = sqs & "       AND SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & " ' "
                                sqs = sqs & "                  )"
                                ' Applies the first-assistant percentage. A null value counts as
                                ' 0, which sends SRN_GROSS to the flat amount.
                                sqs = sqs & "           * NVL (SRN_1STASSTPER, 0))"
                                ' The divisor counts only ASTSURG01 rows. Example: package
                                ' charge 8000, SRN_1STASSTPER 15, one first assistant gives
                                ' PercentageAmount 8000 * 15 / 100 / 1 = 1200.
                                sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ").Count & ""
                                ' With a null package charge this alias is null, and SRN_GROSS
                                ' follows it whenever SRN_1STASSTPER is non-zero.
                                sqs = sqs & "           AS PercentageAmount,"
                                ' For example, SRN_1STASSTPER 15 shared by two first assistants
                                ' gives SRN_OPPER 7.5.
                                sqs = sqs & "        (NVL (SRN_1STASSTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ").Count & ") AS Percentage,"
                                ' The flat first-assistant amount is split the same way. 900
                                ' shared by three gives 300 each, and it is used only when the
                                ' percentage is zero.
                                sqs = sqs & "        (NVL (SRN_1STASSTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ").Count & ") AS Amount,"
                                ' This label replaces the caller's SurgTypeName whenever the fee
                                ' row is found.
                                sqs = sqs & "                             'Assistant Surgeon01' AS SurgType,"
                                sqs = sqs & "                             'ASTSURG01' AS SurgTypeCode,"
                                ' Each assistant's own code is spliced in, so the query text
                                ' differs for every surgeon of the same operation.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode"
                                ' One opsurgeonfee row carries the percentages for every role. All
                                ' role cases read the same row and differ only in which columns
                                ' they use.
                                sqs = sqs & "   FROM opsurgeonfee"
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' Replaces the chief's text, if any ran earlier in the loop. The
                                ' earlier reader is already closed by its Using block.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads into the table created for this surgeon only.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' A missing opsurgeonfee row sends the first assistant to the
                                ' zero-fee fallback below.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' On a match, the label comes from the query literal
                                    ' 'Assistant Surgeon01' instead of the input.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    ' Null when the surgeon code is not in doctor, even if the
                                    ' caller supplied a name.
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' For example, package charge 8000, SRN_1STASSTPER 15 and two
                                    ' first assistants store 600 here.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    ' Kept as sent, including zero or negative values that take
                                    ' the no-discount path.
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: first-assistant gross 1200 with SRN_DISPER 5
                                    ' gives discount 60 and net 1140.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' CDbl on a null package gross throws here, and the call
                                        ' then returns Nothing.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Same product as on the net line, so discount plus net
                                        ' equals gross.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Without a positive discount the net is the gross exactly
                                        ' as the query returned it, null included.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total is copied and not rescaled to the new
                                    ' net.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' No fee row exists for this operation, so the first
                                    ' assistant keeps the input values with zero amounts.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross and zero percentage mark the first assistant as
                                    ' unpriced for this operation.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed to match the zero net amount.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                End If
                            ' Second assistant shares come from SRN_2NDASSTPER and
                            ' SRN_2NDASSTAMOUNT.
                            Case ("ASTSURG02")
                                ' The second-assistant query differs from the first-assistant one
                                ' only in the SRN_2NDASST columns, the label and the divisor's
                                ' role filter.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_2NDASSTPER 0 and SRN_2NDASSTAMOUNT 600 with
                                ' three second assistants give SRN_GROSS 200.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                sqs = sqs & "  FROM ( "
                                sqs = sqs & "                         SELECT ( ( ("
                                ' NVL here only covers a null PK_OPERATIONAMT in a matching row.
                                ' It does not help when no row matches.
                                sqs = sqs & " SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                                sqs = sqs & "        FROM TRNS_PKSURCHARGE "
                                sqs = sqs & " WHERE     PKC_IPOP = 'O' "
                                ' Same visit, package and operation keys as for the other roles,
                                ' so all roles share one charge row.
                                sqs = sqs & "       AND PK_OPUKSLNOORIPNO = '" & EscapeSqlText(VistKey.Trim()) & "' "
                                sqs = sqs & "       AND PK_CODE = '" & EscapeSqlText(PkCode.Trim()) & " ' "
                                sqs = sqs & "       AND SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & " ' "
                                sqs = sqs & "                  )"
                                ' Applies the second-assistant percentage to the package charge.
                                sqs = sqs & "           * NVL (SRN_2NDASSTPER, 0))"
                                ' Example: package charge 8000, SRN_2NDASSTPER 10, two second
                                ' assistants gives 8000 * 10 / 100 / 2 = 400 each.
                                sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ").Count & ""
                                ' Null whenever the package charge subquery finds no row.
                                sqs = sqs & "           AS PercentageAmount,"
                                ' For example, SRN_2NDASSTPER 10 shared by four second assistants
                                ' stores 2.5 as SRN_OPPER.
                                sqs = sqs & "        (NVL (SRN_2NDASSTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ").Count & ") AS Percentage,"
                                ' For example, a flat second-assistant amount of 900 shared by two
                                ' gives 450 each, which is used only when the percentage is zero.
                                sqs = sqs & "        (NVL (SRN_2NDASSTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched second assistants.
                                sqs = sqs & "                             'Assistant Surgeon02' AS SurgType,"
                                sqs = sqs & "                             'ASTSURG02' AS SurgTypeCode,"
                                ' The surgeon code is escaped before splicing, so a quote in it
                                ' cannot end the literal.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode"
                                sqs = sqs & "   FROM opsurgeonfee"
                                ' Same fee-row keys as the other roles, so a missing opsurgeonfee
                                ' row zeroes every role of this operation alike.
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' One query per second assistant. No results are cached between
                                ' surgeons of the same role.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' The per-surgeon table is new, so the row count below
                                    ' reflects only this query.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' When the count is zero, the second assistant gets zero amounts
                                ' from the Else below.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Matched label, 'Assistant Surgeon02'.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' For example, package charge 8000, SRN_2NDASSTPER 10 and two
                                    ' second assistants store 400.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: gross 400 with SRN_DISPER 25 gives discount 100
                                    ' and net 300.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' Net is the gross less its percentage discount. A null
                                        ' gross makes CDbl throw and the call returns Nothing.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' The discount uses the same gross value as the net line
                                        ' above.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net equals gross, null included, when there is no
                                        ' positive discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total passes through unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Second-assistant fallback when opsurgeonfee has no row;
                                    ' the amounts are zero.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross for an unpriced second assistant.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are cleared with the amounts.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                End If
                            ' Third assistant shares come from SRN_3RDASSTPER and
                            ' SRN_3RDASSTAMOUNT.
                            Case ("ASTSURG03")
                                ' The third-assistant query uses the SRN_3RDASST columns and
                                ' counts only ASTSURG03 rows.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_3RDASSTPER 0 and SRN_3RDASSTAMOUNT 400 with one
                                ' third assistant give SRN_GROSS 400.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                sqs = sqs & "  FROM ( "
                                sqs = sqs & "                         SELECT ( ( ("
                                ' The package charge again, read once per third-assistant query.
                                sqs = sqs & " SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                                sqs = sqs & "        FROM TRNS_PKSURCHARGE "
                                sqs = sqs & " WHERE     PKC_IPOP = 'O' "
                                ' An empty VistKey matches no charge row here as well, leaving the
                                ' base null.
                                sqs = sqs & "       AND PK_OPUKSLNOORIPNO = '" & EscapeSqlText(VistKey.Trim()) & "' "
                                sqs = sqs & "       AND PK_CODE = '" & EscapeSqlText(PkCode.Trim()) & " ' "
                                sqs = sqs & "       AND SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & " ' "
                                sqs = sqs & "                  )"
                                ' Applies the third-assistant percentage to the package charge.
                                sqs = sqs & "           * NVL (SRN_3RDASSTPER, 0))"
                                ' Example: package charge 6000, SRN_3RDASSTPER 5, one third
                                ' assistant gives 300.
                                sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ").Count & ""
                                ' Null when no package charge row matches.
                                sqs = sqs & "           AS PercentageAmount,"
                                ' For example, SRN_3RDASSTPER 9 shared by two third assistants
                                ' gives 4.5.
                                sqs = sqs & "        (NVL (SRN_3RDASSTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ").Count & ") AS Percentage,"
                                ' Flat third-assistant amount over the active third assistants.
                                ' For example, 400 shared by two gives 200.
                                sqs = sqs & "        (NVL (SRN_3RDASSTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched third assistants.
                                sqs = sqs & "                             'Assistant Surgeon03' AS SurgType,"
                                sqs = sqs & "                             'ASTSURG03' AS SurgTypeCode,"
                                ' The escaped third-assistant code is echoed as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode"
                                sqs = sqs & "   FROM opsurgeonfee"
                                ' The operation and MH_CODE keys select the fee row exactly as in
                                ' the other cases.
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' Replaces any earlier query text on the shared command.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads only this third assistant's result.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' No fee row sends the third assistant to the zero-amount
                                ' fallback.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Matched label, 'Assistant Surgeon03'.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' For example, package charge 6000, SRN_3RDASSTPER 5 and one
                                    ' third assistant store 300.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: gross 300 with SRN_DISPER 10 gives discount 30
                                    ' and net 270.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' A null gross with a positive discount throws on CDbl,
                                        ' and the call returns Nothing.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' The same gross-times-percentage product as on the net
                                        ' line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Without a positive discount the gross is copied as the
                                        ' net.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total is copied unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Third-assistant fallback when no fee row is found.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross marks the third assistant as unpriced.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed with the fee.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                End If
                            ' Guest surgeon shares come from SRN_GUESTPER and SRN_GUESTAMOUNT.
                            Case ("GUSTSURG")
                                ' The guest query reads the SRN_GUEST columns and counts only
                                ' GUSTSURG rows.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_GUESTPER 0 and SRN_GUESTAMOUNT 3000 with three
                                ' guests give SRN_GROSS 1000.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                sqs = sqs & "  FROM ( "
                                sqs = sqs & "                         SELECT ( ( ("
                                ' The same package charge that the other roles use for this visit.
                                sqs = sqs & " SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                                sqs = sqs & "        FROM TRNS_PKSURCHARGE "
                                sqs = sqs & " WHERE     PKC_IPOP = 'O' "
                                ' An empty VistKey leaves the guest base null too.
                                sqs = sqs & "       AND PK_OPUKSLNOORIPNO = '" & EscapeSqlText(VistKey.Trim()) & "' "
                                sqs = sqs & "       AND PK_CODE = '" & EscapeSqlText(PkCode.Trim()) & " ' "
                                sqs = sqs & "       AND SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & " ' "

                                sqs = sqs & "                  )"
                                ' Applies the guest percentage to the package charge.
                                sqs = sqs & "           * NVL (SRN_GUESTPER, 0))"
                                ' Example: package charge 10000, SRN_GUESTPER 20, two guests
                                ' gives 10000 * 20 / 100 / 2 = 1000 each.
                                sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ").Count & ""
                                ' Null when the package charge is missing, in which case SRN_GROSS
                                ' is null for a non-zero guest percentage.
                                sqs = sqs & "           AS PercentageAmount,"
                                ' For example, SRN_GUESTPER 15 shared by two guests gives 7.5.
                                sqs = sqs & "        (NVL (SRN_GUESTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ").Count & ") AS Percentage,"
                                ' Flat guest amount split among guests that are not removed.
                                ' 1800 over two gives 900 each.
                                sqs = sqs & "        (NVL (SRN_GUESTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched guest surgeons.
                                sqs = sqs & "                             'Guest Surgeon' AS SurgType,"
                                sqs = sqs & "                             'GUSTSURG' AS SurgTypeCode,"
                                ' The guest's own escaped code, echoed back as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode"
                                sqs = sqs & "   FROM opsurgeonfee"
                                ' Guests use the same opsurgeonfee row as the other roles.
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' One query per active guest row.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads into this guest's own table.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' A missing fee row gives the guest zero amounts.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Matched label, 'Guest Surgeon'.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' For example, package charge 12000, SRN_GUESTPER 10 and one
                                    ' guest store 1200.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: guest gross 1000 with SRN_DISPER 20 gives
                                    ' discount 200 and net 800.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' CDbl throws on a null gross here, and the call returns
                                        ' Nothing.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Discount uses the same gross and percentage as the net
                                        ' line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net equals gross, null included, when there is no
                                        ' positive discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total passes through unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Guest fallback when no fee row is found.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross for an unpriced guest.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed with the amounts.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                End If
                            ' Roles without a fee column in opsurgeonfee are listed with zero
                            ' amounts and no database query.
                            Case Else
                                ' An unmatched role still runs no query and keeps the input
                                ' identity. This includes a role code in a spelling the Case
                                ' labels do not match.
                                dr("SurgType") = drsurgen("SurgTypeName")
                                dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                dr("do_code") = drsurgen("SurgeonCode")
                                dr("doc_name") = drsurgen("doc_name")
                                dr("specialityName") = drsurgen("specialityName")
                                dr("SpecialityCode") = drsurgen("SpecialityCode")
                                dr("Saved") = drsurgen("Saved")
                                dr("Removed") = drsurgen("Removed")
                                dr("SternalClosure") = drsurgen("SternalClosure")
                                ' Zero gross and zero percentage for an unmatched role, whatever
                                ' the package holds.
                                dr("SRN_GROSS") = 0
                                dr("SRN_OPPER") = 0
                                ' The incentive and discount percentages stay as sent, unlike on
                                ' the removed path.
                                dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                dr("SRN_DISCOUNT") = 0
                                dr("SRN_NETAMOUNT") = 0
                                dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                dr("TAXDESC") = drsurgen("TAXDESC")
                                dr("TAXCODE") = drsurgen("TAXCODE")
                                dr("TAXPER") = drsurgen("TAXPER")
                                ' The tax totals are zeroed, while TAXCODE and TAXPER stay.
                                dr("TOTTAX") = 0
                                dr("TOTTAXCH") = 0
                                dr("TOTTAXCR") = 0
                                dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                        End Select
                        ' The row is added only after the Select Case, so every role path,
                        ' including Case Else, contributes exactly one row.
                        _dtSurgentable.Rows.Add(dr)
                        ' AcceptChanges after each add leaves every returned row in the
                        ' Unchanged state. Callers therefore cannot use RowState or GetChanges
                        ' to tell which rows were produced by this call; GetChanges on the
                        ' result returns Nothing.
                        _dtSurgentable.AcceptChanges()

                    ElseIf ScCode.Trim.Length > 0 Then
                        ' Scheme branch. The same role split applies, but the base is
                        ' operationfee when supplied, or otherwise the scheme amount for
                        ' ScCode.
                        Select Case drsurgen("SurgTypeCode")
                            ' The same five role codes as in the package branch. Here the base is
                            ' the operation fee or the scheme amount, not the package charge.
                            Case ("CHEIFSURG")
                                ' The outer query is the same as in the package branch, so the
                                ' copy code below reads the same aliases.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_CHIEFPER 0 and SRN_CHIEFAMOUNT 4000 with two
                                ' chiefs give SRN_GROSS 2000 under a scheme as well.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' The derived table below starts with PercentageAmount, which is
                                ' built one of two ways depending on operationfee.
                                sqs = sqs & "  FROM ( "
                                ' operationfee is compared untrimmed against an empty string;
                                ' any other value, including spaces, goes into the SQL.
                                If operationfee <> "" Then
                                    ' A non-blank operationfee replaces the scheme amount as
                                    ' the base for the chief percentage. It is embedded as a
                                    ' quoted text literal, and Oracle converts it to a number
                                    ' implicitly. A value that does not parse as a number
                                    ' makes Oracle raise an error, and the method returns
                                    ' Nothing. The value is not trimmed before the blank test,
                                    ' so a string of spaces counts as supplied.
                                    sqs = sqs & "                         SELECT nvl ( ( ( '" & EscapeSqlText(operationfee) & "' "
                                    ' Multiplies the operation fee by the chief percentage, with a
                                    ' null percentage counted as 0.
                                    sqs = sqs & "           * NVL (SRN_CHIEFPER, 0))"
                                    ' The outer NVL wraps the whole quotient. Unlike the package
                                    ' branch, PercentageAmount, and therefore SRN_GROSS, is never
                                    ' null here. A zero divisor still makes Oracle raise a
                                    ' division error.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ").Count & ",0)"
                                    ' Alias read by the outer DECODE whenever Percentage is
                                    ' non-zero.
                                    sqs = sqs & "           AS PercentageAmount,"
                                Else
                                    ' Without operationfee, the base comes from
                                    ' opsuroperationscheme for this operation, MH_CODE and
                                    ' scheme code. When no scheme row exists, the scalar
                                    ' subquery is null, and the outer NVL turns the percentage
                                    ' share into 0 rather than null. More than one matching
                                    ' scheme row makes Oracle raise an error.
                                    sqs = sqs & "                         SELECT nvl ( ( ( (SELECT NVL (opsuroperationscheme.SRN_AMOUNT, 0)"
                                    ' opsuroperationscheme holds a scheme-specific amount for each
                                    ' operation and MH_CODE.
                                    sqs = sqs & "               FROM opsuroperationscheme"
                                    ' The operation key is the same trimmed SurgCode used for the
                                    ' fee row.
                                    sqs = sqs & "              WHERE     opsuroperationscheme.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                    ' Three keys select the scheme amount: operation, MH_CODE and
                                    ' the trimmed scheme code.
                                    sqs = sqs & "                    AND opsuroperationscheme.OSC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "' and opsuroperationscheme.sc_code='" & EscapeSqlText(ScCode.Trim) & "')"
                                    ' For example, scheme amount 20000, SRN_CHIEFPER 25 and two
                                    ' chiefs give 2500.
                                    sqs = sqs & "           * NVL (SRN_CHIEFPER, 0))"
                                    ' The chief count is spliced in as a plain integer, as in the
                                    ' package branch.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ").Count & ",0)"
                                    ' Read by the DECODE when the chief percentage is non-zero.
                                    sqs = sqs & "           AS PercentageAmount,"
                                End If

                                ' Chief percentage share under a scheme. Example: SRN_CHIEFPER
                                ' 30 with three chiefs gives SRN_OPPER 10.
                                sqs = sqs & "        (NVL (SRN_CHIEFPER, 0) / " & _dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ").Count & ") AS Percentage,"
                                ' Flat chief amount share under a scheme. It is used only when
                                ' the chief percentage is zero.
                                sqs = sqs & "        (NVL (SRN_CHIEFAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched chiefs under a scheme.
                                sqs = sqs & "                             'Chief Surgeon' AS SurgType,"
                                sqs = sqs & "                             'CHEIFSURG' AS SurgTypeCode,"
                                ' The escaped chief code is echoed as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                ' The doctor name lookup is identical across all three branches.
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                ' The speciality lookup joins speciality and doctor on SP_CODE.
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                ' SpecialityCode comes from doctor alone.
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                ' The inner select's column list differs from the package
                                ' branch, but the outer select picks the same columns in both.
                                sqs = sqs & "           SpecialityCode,"
                                ' These two constants belong to the inner select. The outer select
                                ' defines its own constants with the same names.
                                sqs = sqs & "        0 AS InsCopayPercent,"
                                sqs = sqs & "        0 AS SchmeCopayPercent"
                                ' The fee percentages still come from opsurgeonfee. Only the base
                                ' of the percentage changes under a scheme.
                                sqs = sqs & "   FROM opsurgeonfee"
                                ' The fee row is keyed by the trimmed operation code.
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                ' Closes the derived table on the MH_CODE filter.
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' Replaces any earlier text on the shared command.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads only this chief's scheme result.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' No opsurgeonfee row for the operation and MH_CODE means zero
                                ' fees for this chief under the scheme as well.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' The label is 'Chief Surgeon' for any matched chief.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    ' Null if the chief's code is not in doctor.
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Never null under a scheme, because of the outer NVL in
                                    ' PercentageAmount.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    ' For example, SRN_CHIEFPER 45 shared by two chiefs stores
                                    ' 22.5.
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    ' Copied even when it is not positive.
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: scheme chief gross 2500 with SRN_DISPER 8 gives
                                    ' discount 200 and net 2300.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' With the scheme gross always present, CDbl here does not
                                        ' meet a null.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Same product as on the net line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net is the scheme gross when there is no positive
                                        ' discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total is copied unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Scheme-branch chief fallback; the input identity is kept
                                    ' and the amounts are zero.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross even if a scheme amount exists, because the
                                    ' percentages come from the missing fee row.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are cleared along with the fee.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                End If
                            ' Scheme branch, first assistant; the base is operationfee or the
                            ' scheme amount.
                            Case ("ASTSURG01")
                                ' Same outer query. The first-assistant columns and count differ.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_1STASSTPER 0 and SRN_1STASSTAMOUNT 1500 with
                                ' three first assistants give 500 each.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' PercentageAmount below depends on whether operationfee was
                                ' supplied.
                                sqs = sqs & "  FROM ( "
                                ' The test is on the untrimmed value, as in the chief case.
                                If operationfee <> "" Then
                                    ' operationfee is converted to a number by Oracle here as
                                    ' well. Example: '12000' with SRN_1STASSTPER 15 and two
                                    ' first assistants gives 900 each.
                                    sqs = sqs & "                         SELECT nvl( ( ( '" & EscapeSqlText(operationfee) & "' "
                                    ' Applies the first-assistant percentage to the operation fee.
                                    sqs = sqs & "           * NVL (SRN_1STASSTPER, 0))"
                                    ' The outer NVL keeps this share from ever being null.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ").Count & ",0)"
                                    ' Alias used by the outer DECODE.
                                    sqs = sqs & "           AS PercentageAmount,"
                                Else
                                    ' Scheme amount lookup for the first assistant. A missing
                                    ' scheme row gives a share of 0 through the outer NVL.
                                    sqs = sqs & "                         SELECT nvl ( ( ( (SELECT NVL (opsuroperationscheme.SRN_AMOUNT, 0)"
                                    ' The scheme table again, looked up once per first-assistant
                                    ' query.
                                    sqs = sqs & "               FROM opsuroperationscheme"
                                    ' The same operation key as the fee row.
                                    sqs = sqs & "              WHERE     opsuroperationscheme.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                    ' Scheme amount keys: operation, MH_CODE and scheme code.
                                    sqs = sqs & "                    AND opsuroperationscheme.OSC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "' and opsuroperationscheme.sc_code='" & EscapeSqlText(ScCode.Trim) & "')"
                                    ' For example, scheme amount 20000, SRN_1STASSTPER 10 and two
                                    ' first assistants give 1000 each.
                                    sqs = sqs & "           * NVL (SRN_1STASSTPER, 0))"
                                    ' The count of active first assistants is spliced in as an
                                    ' integer.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ").Count & ",0)"
                                    ' Alias read by the outer DECODE.
                                    sqs = sqs & "           AS PercentageAmount,"
                                End If
                                ' For example, SRN_1STASSTPER 10 over two first assistants stores
                                ' 5.
                                sqs = sqs & "        (NVL (SRN_1STASSTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ").Count & ") AS Percentage,"
                                ' The flat first-assistant amount divided among the active first
                                ' assistants.
                                sqs = sqs & "        (NVL (SRN_1STASSTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched first assistants.
                                sqs = sqs & "                             'Assistant Surgeon01' AS SurgType,"
                                sqs = sqs & "                             'ASTSURG01' AS SurgTypeCode,"
                                ' The escaped assistant code is echoed as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode,"
                                sqs = sqs & "        0 AS InsCopayPercent,"
                                sqs = sqs & "        0 AS SchmeCopayPercent"
                                ' The percentages come from the same opsurgeonfee row as for
                                ' chiefs.
                                sqs = sqs & "   FROM opsurgeonfee"
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' New query text for this first assistant on the shared command.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads into this surgeon's own table.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' No fee row gives the first assistant zero amounts.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' The label comes from the query literal.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Never null under a scheme.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    ' The first assistant's part of the role percentage.
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: gross 900 with SRN_DISPER 10 gives discount 90
                                    ' and net 810.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' Net is the gross less the percentage discount.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Uses the same gross as the net line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net equals gross without a positive discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total passes through unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Scheme-branch first-assistant fallback when no fee row
                                    ' is found.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross for an unpriced first assistant under a scheme.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                End If
                            ' Scheme branch, second assistant.
                            Case ("ASTSURG02")
                                ' Same outer query, now for the second-assistant columns.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_2NDASSTPER 0 and SRN_2NDASSTAMOUNT 800 with two
                                ' second assistants give 400.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' The base inside PercentageAmount depends on operationfee.
                                sqs = sqs & "  FROM ( "
                                ' An untrimmed non-empty operationfee takes priority over the
                                ' scheme amount.
                                If operationfee <> "" Then
                                    ' Example: operationfee '12000' with SRN_2NDASSTPER 10 and
                                    ' one second assistant gives 1200.
                                    sqs = sqs & "                         SELECT NVL ( ( ( '" & EscapeSqlText(operationfee) & "' "
                                    ' Applies the second-assistant percentage to the operation
                                    ' fee.
                                    sqs = sqs & "           * NVL (SRN_2NDASSTPER, 0))"
                                    ' The outer NVL keeps the result non-null.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ").Count & ",0)"
                                    ' Alias read by the outer DECODE.
                                    sqs = sqs & "           AS PercentageAmount,"
                                Else
                                    ' Scheme amount lookup for the second assistant; it
                                    ' depends on ScCode and MH_CODE.
                                    sqs = sqs & "                         SELECT nvl ( ( ( (SELECT NVL (opsuroperationscheme.SRN_AMOUNT, 0)"
                                    ' The scheme table supplies the base when there is no
                                    ' operation fee.
                                    sqs = sqs & "               FROM opsuroperationscheme"
                                    ' Keyed by the operation code.
                                    sqs = sqs & "              WHERE     opsuroperationscheme.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                    ' The scheme code is part of the key, so another scheme gives
                                    ' another base.
                                    sqs = sqs & "                    AND opsuroperationscheme.OSC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "' and opsuroperationscheme.sc_code='" & EscapeSqlText(ScCode.Trim) & "')"
                                    ' For example, scheme amount 20000, SRN_2NDASSTPER 5 and one
                                    ' second assistant give 1000.
                                    sqs = sqs & "           * NVL (SRN_2NDASSTPER, 0))"
                                    ' The second-assistant count is spliced in as an integer.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ").Count & ",0)"
                                    ' Read by the DECODE when Percentage is non-zero.
                                    sqs = sqs & "           AS PercentageAmount,"
                                End If
                                ' For example, SRN_2NDASSTPER 5 over two second assistants stores
                                ' 2.5.
                                sqs = sqs & "        (NVL (SRN_2NDASSTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ").Count & ") AS Percentage,"
                                ' The flat second-assistant amount divided among the active second
                                ' assistants.
                                sqs = sqs & "        (NVL (SRN_2NDASSTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched second assistants.
                                sqs = sqs & "                             'Assistant Surgeon02' AS SurgType,"
                                sqs = sqs & "                             'ASTSURG02' AS SurgTypeCode,"
                                ' The escaped code echoed as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode,"
                                sqs = sqs & "        0 AS InsCopayPercent,"
                                sqs = sqs & "        0 AS SchmeCopayPercent"
                                ' The same fee row source as the other roles.
                                sqs = sqs & "   FROM opsurgeonfee"
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' New text on the shared command.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads only this second assistant's result.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' No fee row means zero amounts.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Label from the query literal.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Never null in the scheme branch.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    ' The second assistant's percentage share.
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: gross 1200 with SRN_DISPER 50 gives discount
                                    ' 600 and net 600.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' Net is the gross less the discount.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Same product as on the net line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net equals gross without a positive discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total is unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Scheme-branch second-assistant fallback.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross when the fee row is missing.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                End If
                            ' Scheme branch, third assistant.
                            Case ("ASTSURG03")
                                ' Same outer query for third assistants under a scheme.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_3RDASSTPER 0 and SRN_3RDASSTAMOUNT 500 with one
                                ' third assistant give 500.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' PercentageAmount below depends on operationfee.
                                sqs = sqs & "  FROM ( "
                                ' Same untrimmed test as in the other scheme cases.
                                If operationfee <> "" Then
                                    ' Example: operationfee '9000' with SRN_3RDASSTPER 5 and
                                    ' three third assistants gives 150 each.
                                    sqs = sqs & "                         SELECT NVL ( ( ( '" & EscapeSqlText(operationfee) & "' "
                                    ' Applies the third-assistant percentage to the operation fee.
                                    sqs = sqs & "           * NVL (SRN_3RDASSTPER, 0))"
                                    ' The outer NVL removes nulls from the share.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ").Count & ",0)"
                                    ' Alias used by the DECODE.
                                    sqs = sqs & "           AS PercentageAmount,"
                                Else
                                    ' Scheme amount lookup for the third assistant.
                                    sqs = sqs & "                         SELECT NVL ( ( ( (SELECT NVL (opsuroperationscheme.SRN_AMOUNT, 0)"
                                    ' Scheme amount lookup for the operation.
                                    sqs = sqs & "               FROM opsuroperationscheme"
                                    ' Operation key, trimmed.
                                    sqs = sqs & "              WHERE     opsuroperationscheme.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                    ' Scheme code, MH_CODE and operation together select one
                                    ' amount.
                                    sqs = sqs & "                    AND opsuroperationscheme.OSC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "' and opsuroperationscheme.sc_code='" & EscapeSqlText(ScCode.Trim) & "')"
                                    ' For example, scheme amount 12000, SRN_3RDASSTPER 5 and two
                                    ' third assistants give 300 each.
                                    sqs = sqs & "           * NVL (SRN_3RDASSTPER, 0))"
                                    ' Count of active third assistants.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ").Count & ",0)"
                                    ' Read when Percentage is non-zero.
                                    sqs = sqs & "           AS PercentageAmount,"
                                End If

                                ' For example, SRN_3RDASSTPER 6 over four third assistants stores
                                ' 1.5.
                                sqs = sqs & "        (NVL (SRN_3RDASSTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ").Count & ") AS Percentage,"
                                ' The flat third-assistant amount split among the active third
                                ' assistants.
                                sqs = sqs & "        (NVL (SRN_3RDASSTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched third assistants.
                                sqs = sqs & "                             'Assistant Surgeon03' AS SurgType,"
                                sqs = sqs & "                             'ASTSURG03' AS SurgTypeCode,"
                                ' The escaped code echoed as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode,"
                                sqs = sqs & "        0 AS InsCopayPercent,"
                                sqs = sqs & "        0 AS SchmeCopayPercent"
                                ' Percentages from the shared opsurgeonfee row.
                                sqs = sqs & "   FROM opsurgeonfee"
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' New text on the shared command.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads only this third assistant's result.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' No fee row means zero amounts.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Label from the query literal.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Never null under a scheme.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    ' The third assistant's percentage share.
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: gross 150 with SRN_DISPER 10 gives discount 15
                                    ' and net 135.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' Net is the gross less the discount.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Same product as on the net line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net equals gross without a positive discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total is unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Scheme-branch third-assistant fallback.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross when the fee row is missing.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")

                                End If
                            ' Scheme branch, guest surgeon.
                            Case ("GUSTSURG")
                                ' Same outer query for guests under a scheme.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_GUESTPER 0 and SRN_GUESTAMOUNT 2400 with two
                                ' guests give 1200.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' PercentageAmount below depends on operationfee.
                                sqs = sqs & "  FROM ( "
                                ' An untrimmed non-empty operationfee wins over the scheme amount.
                                If operationfee <> "" Then
                                    ' Example: operationfee '10000' with SRN_GUESTPER 20 and
                                    ' one guest gives 2000.
                                    sqs = sqs & "                         SELECT NVL ( ( ( '" & EscapeSqlText(operationfee) & "' "
                                    ' Applies the guest percentage to the operation fee.
                                    sqs = sqs & "           * NVL (SRN_GUESTPER, 0))"
                                    ' The outer NVL keeps the share non-null.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ").Count & ",0)"
                                    ' Alias read by the DECODE.
                                    sqs = sqs & "           AS PercentageAmount,"
                                Else
                                    ' Scheme amount lookup for the guest surgeon.
                                    sqs = sqs & "                         SELECT NVL ( ( ( (SELECT NVL (opsuroperationscheme.SRN_AMOUNT, 0)"
                                    ' The scheme amount is the guest's base when there is no
                                    ' operation fee.
                                    sqs = sqs & "               FROM opsuroperationscheme"
                                    ' Operation key, trimmed.
                                    sqs = sqs & "              WHERE     opsuroperationscheme.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                    ' Scheme amount keyed by operation, MH_CODE and scheme code.
                                    sqs = sqs & "                    AND opsuroperationscheme.OSC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "' and opsuroperationscheme.sc_code='" & EscapeSqlText(ScCode.Trim) & "')"
                                    ' For example, scheme amount 15000, SRN_GUESTPER 10 and three
                                    ' guests give 500 each.
                                    sqs = sqs & "           * NVL (SRN_GUESTPER, 0))"
                                    ' Count of active guests.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ").Count & ",0)"
                                    ' Used when Percentage is non-zero.
                                    sqs = sqs & "           AS PercentageAmount,"
                                End If
                                ' For example, SRN_GUESTPER 10 over three guests stores about
                                ' 3.33.
                                sqs = sqs & "        (NVL (SRN_GUESTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ").Count & ") AS Percentage,"
                                ' The flat guest amount split among the active guests.
                                sqs = sqs & "        (NVL (SRN_GUESTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched guests.
                                sqs = sqs & "                             'Guest Surgeon' AS SurgType,"
                                sqs = sqs & "                             'GUSTSURG' AS SurgTypeCode,"
                                ' The escaped guest code echoed as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode,"
                                sqs = sqs & "        0 AS InsCopayPercent,"
                                sqs = sqs & "        0 AS SchmeCopayPercent"
                                ' Guest percentages come from the same opsurgeonfee row.
                                sqs = sqs & "   FROM opsurgeonfee"
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' New text on the shared command.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads only this guest's result.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' No fee row means zero amounts.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Label from the query literal.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Never null under a scheme.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    ' The guest's percentage share.
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: guest gross 2000 with SRN_DISPER 5 gives
                                    ' discount 100 and net 1900.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' Net is the gross less the discount.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Same product as on the net line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net equals gross without a positive discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total is unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Scheme-branch guest fallback.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross when the fee row is missing.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")

                                End If
                            ' Under a scheme, roles outside the five handled codes also get
                            ' zero amounts.
                            Case Else
                                ' An unmatched role under a scheme keeps the input identity and
                                ' runs no query.
                                dr("SurgType") = drsurgen("SurgTypeName")
                                dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                dr("do_code") = drsurgen("SurgeonCode")
                                dr("doc_name") = drsurgen("doc_name")
                                dr("specialityName") = drsurgen("specialityName")
                                dr("SpecialityCode") = drsurgen("SpecialityCode")
                                dr("Saved") = drsurgen("Saved")
                                dr("Removed") = drsurgen("Removed")
                                dr("SternalClosure") = drsurgen("SternalClosure")
                                ' Zero gross regardless of the scheme amount.
                                dr("SRN_GROSS") = 0
                                dr("SRN_OPPER") = 0
                                dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                dr("SRN_DISCOUNT") = 0
                                dr("SRN_NETAMOUNT") = 0
                                dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                dr("TAXDESC") = drsurgen("TAXDESC")
                                dr("TAXCODE") = drsurgen("TAXCODE")
                                dr("TAXPER") = drsurgen("TAXPER")
                                ' The tax totals are cleared, while TAXPER stays.
                                dr("TOTTAX") = 0
                                dr("TOTTAXCH") = 0
                                dr("TOTTAXCR") = 0
                                dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                        End Select
                        ' Adds the scheme-branch row once, after whichever case ran.
                        _dtSurgentable.Rows.Add(dr)
                        ' As in the package branch, every row is left Unchanged right after it is
                        ' added.
                        _dtSurgentable.AcceptChanges()
                    Else

                        ' Standard tariff branch, used when neither PkCode nor ScCode is
                        ' supplied. operationfee still overrides the tariff amount when given.
                        Select Case drsurgen("SurgTypeCode")
                            ' The same five role codes. Here the base is operationfee or the
                            ' standard tariff, and ScCode is blank.
                            Case ("CHEIFSURG")
                                ' Same outer query as in the other branches, so the copy code
                                ' below reads the same aliases.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_CHIEFPER 0 and SRN_CHIEFAMOUNT 6000 with three
                                ' chiefs give 2000.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' PercentageAmount below depends on operationfee.
                                sqs = sqs & "  FROM ( "
                                ' Untrimmed test, as in the scheme branch.
                                If operationfee <> "" Then
                                    ' Example: operationfee '15000' with SRN_CHIEFPER 40 and
                                    ' one chief gives 6000.
                                    sqs = sqs & "                         SELECT NVL ( ( ( '" & EscapeSqlText(operationfee) & "' "
                                    ' Applies the chief percentage to the operation fee.
                                    sqs = sqs & "           * NVL (SRN_CHIEFPER, 0))"
                                    ' The outer NVL makes the share non-null here too.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ").Count & ",0)"
                                    ' Alias read by the DECODE.
                                    sqs = sqs & "           AS PercentageAmount,"
                                Else
                                    ' The standard tariff base comes from opsuroperation by
                                    ' operation and MH_CODE only; ScCode plays no part in this
                                    ' branch. A missing tariff row gives a null base, which
                                    ' the outer NVL turns into a 0 percentage share.
                                    sqs = sqs & "                         SELECT NVL ( ( ( (SELECT NVL (opsuroperation.SRN_AMOUNT, 0)"
                                    ' opsuroperation holds the standard amount for each operation
                                    ' and MH_CODE.
                                    sqs = sqs & "               FROM opsuroperation"
                                    ' Operation key, trimmed.
                                    sqs = sqs & "              WHERE     opsuroperation.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                    ' The tariff column is named OSC_MHCODE, the same name the
                                    ' scheme table uses.
                                    sqs = sqs & "                    AND opsuroperation.OSC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                    ' For example, tariff 25000, SRN_CHIEFPER 40 and two chiefs
                                    ' give 5000 each.
                                    sqs = sqs & "           * NVL (SRN_CHIEFPER, 0))"
                                    ' Count of active chiefs.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ").Count & ",0)"
                                    ' Used by the DECODE when Percentage is non-zero.
                                    sqs = sqs & "           AS PercentageAmount,"
                                End If
                                ' Chief percentage share under the standard tariff. 40 with
                                ' two chiefs gives SRN_OPPER 20.
                                sqs = sqs & "        (NVL (SRN_CHIEFPER, 0) / " & _dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ").Count & ") AS Percentage,"
                                ' The flat chief amount divided among the active chiefs.
                                sqs = sqs & "        (NVL (SRN_CHIEFAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched chiefs.
                                sqs = sqs & "                             'Chief Surgeon' AS SurgType,"
                                sqs = sqs & "                             'CHEIFSURG' AS SurgTypeCode,"
                                ' The escaped chief code echoed as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode"
                                ' Percentages still come from opsurgeonfee.
                                sqs = sqs & "   FROM opsurgeonfee"
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' New text on the shared command.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads only this chief's result.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' No opsurgeonfee row means zero fees for the chief even when
                                ' a tariff amount exists.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Label from the query literal.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Never null in the standard branch, because of the outer NVL.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    ' The chief's share of the role percentage.
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: gross 6000 with SRN_DISPER 10 gives discount
                                    ' 600 and net 5400.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' Net is the gross less the discount.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Same product as on the net line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net equals gross without a positive discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total is unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Standard-branch chief fallback when no fee row is found.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross when the fee row is missing.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                End If
                            ' Standard branch, first assistant.
                            Case ("ASTSURG01")
                                ' Same outer query for first assistants on the standard tariff.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_1STASSTPER 0 and SRN_1STASSTAMOUNT 1200 with
                                ' two first assistants give 600.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' PercentageAmount below depends on operationfee.
                                sqs = sqs & "  FROM ( "
                                ' A non-empty operationfee overrides the tariff amount.
                                If operationfee <> "" Then
                                    ' For example, operationfee '10000' with SRN_1STASSTPER 12 and
                                    ' one first assistant gives 1200.
                                    sqs = sqs & "                         SELECT NVL ( ( ( '" & EscapeSqlText(operationfee) & "' "
                                    ' Applies the first-assistant percentage to the operation fee.
                                    sqs = sqs & "           * NVL (SRN_1STASSTPER, 0))"
                                    ' The outer NVL keeps the share non-null.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ").Count & ",0)"
                                    sqs = sqs & "           AS PercentageAmount,"
                                Else
                                    ' Tariff amount lookup for the first assistant. A missing
                                    ' tariff row gives 0 through the outer NVL.
                                    sqs = sqs & "                         SELECT NVL ( ( ( (SELECT NVL (opsuroperation.SRN_AMOUNT, 0)"
                                    ' Standard tariff amount for the operation.
                                    sqs = sqs & "               FROM opsuroperation"
                                    ' Operation key, trimmed.
                                    sqs = sqs & "              WHERE     opsuroperation.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                    ' MH_CODE key. ScCode is not used in this branch.
                                    sqs = sqs & "                    AND opsuroperation.OSC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                    ' For example, tariff 25000, SRN_1STASSTPER 12 and one first
                                    ' assistant give 3000.
                                    sqs = sqs & "           * NVL (SRN_1STASSTPER, 0))"
                                    ' Count of active first assistants.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ").Count & ",0)"
                                    sqs = sqs & "           AS PercentageAmount,"
                                End If
                                ' For example, SRN_1STASSTPER 12 over two first assistants stores
                                ' 6.
                                sqs = sqs & "        (NVL (SRN_1STASSTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ").Count & ") AS Percentage,"
                                ' The flat first-assistant amount split among the active first
                                ' assistants.
                                sqs = sqs & "        (NVL (SRN_1STASSTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched first assistants.
                                sqs = sqs & "                             'Assistant Surgeon01' AS SurgType,"
                                sqs = sqs & "                             'ASTSURG01' AS SurgTypeCode,"
                                ' The escaped code echoed as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode"
                                ' Percentages from the shared opsurgeonfee row.
                                sqs = sqs & "   FROM opsurgeonfee"
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' New text on the shared command.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads only this first assistant's result.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' No fee row means zero amounts.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Label from the query literal.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Never null in the standard branch.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    ' The first assistant's percentage share.
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: gross 750 with SRN_DISPER 20 gives discount 150
                                    ' and net 600.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' Net is the gross less the discount.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Same product as on the net line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net equals gross without a positive discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total is unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Standard-branch first-assistant fallback.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross when the fee row is missing.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")

                                End If
                            ' Standard branch, second assistant.
                            Case ("ASTSURG02")
                                ' Same outer query for second assistants on the standard tariff.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_2NDASSTPER 0 and SRN_2NDASSTAMOUNT 700 with one
                                ' second assistant give 700.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' PercentageAmount below depends on operationfee.
                                sqs = sqs & "  FROM ( "
                                ' A non-empty operationfee overrides the tariff.
                                If operationfee <> "" Then
                                    ' For example, operationfee '10000' with SRN_2NDASSTPER 8 and
                                    ' two second assistants gives 400 each.
                                    sqs = sqs & "                         SELECT NVL ( ( ( '" & EscapeSqlText(operationfee) & "' "
                                    ' Applies the second-assistant percentage to the operation
                                    ' fee.
                                    sqs = sqs & "           * NVL (SRN_2NDASSTPER, 0))"
                                    ' The outer NVL keeps the share non-null.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ").Count & ",0)"
                                    sqs = sqs & "           AS PercentageAmount,"
                                Else
                                    ' Tariff amount lookup for the second assistant.
                                    sqs = sqs & "                         SELECT NVL ( ( ( (SELECT NVL (opsuroperation.SRN_AMOUNT, 0)"
                                    ' Standard tariff lookup.
                                    sqs = sqs & "               FROM opsuroperation"
                                    ' Operation key, trimmed.
                                    sqs = sqs & "              WHERE     opsuroperation.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                    ' MH_CODE key only.
                                    sqs = sqs & "                    AND opsuroperation.OSC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                    ' For example, tariff 25000, SRN_2NDASSTPER 8 and two second
                                    ' assistants give 1000 each.
                                    sqs = sqs & "           * NVL (SRN_2NDASSTPER, 0))"
                                    ' Count of active second assistants.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ").Count & ",0)"
                                    sqs = sqs & "           AS PercentageAmount,"
                                End If
                                ' For example, SRN_2NDASSTPER 8 over two second assistants stores
                                ' 4.
                                sqs = sqs & "        (NVL (SRN_2NDASSTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ").Count & ") AS Percentage,"
                                ' The flat second-assistant amount split among the active second
                                ' assistants.
                                sqs = sqs & "        (NVL (SRN_2NDASSTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched second assistants.
                                sqs = sqs & "                             'Assistant Surgeon02' AS SurgType,"
                                sqs = sqs & "                             'ASTSURG02' AS SurgTypeCode,"
                                ' The escaped code echoed as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode"
                                ' Percentages from the shared opsurgeonfee row.
                                sqs = sqs & "   FROM opsurgeonfee"
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' New text on the shared command.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads only this second assistant's result.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' No fee row means zero amounts.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Label from the query literal.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Never null in the standard branch.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    ' The second assistant's percentage share.
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: gross 500 with SRN_DISPER 10 gives discount 50
                                    ' and net 450.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' Net is the gross less the discount.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Same product as on the net line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net equals gross without a positive discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total is unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Standard-branch second-assistant fallback.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross when the fee row is missing.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")

                                End If
                            ' Standard branch, third assistant.
                            Case ("ASTSURG03")
                                ' Same outer query for third assistants on the standard tariff.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_3RDASSTPER 0 and SRN_3RDASSTAMOUNT 300 with
                                ' three third assistants give 100.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' PercentageAmount below depends on operationfee.
                                sqs = sqs & "  FROM ( "
                                ' A non-empty operationfee overrides the tariff.
                                If operationfee <> "" Then
                                    ' For example, operationfee '10000' with SRN_3RDASSTPER 4 and
                                    ' one third assistant gives 400.
                                    sqs = sqs & "                         SELECT NVL ( ( ( '" & EscapeSqlText(operationfee) & "' "
                                    ' Applies the third-assistant percentage to the operation fee.
                                    sqs = sqs & "           * NVL (SRN_3RDASSTPER, 0))"
                                    ' The outer NVL keeps the share non-null.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ").Count & ",0)"
                                    sqs = sqs & "           AS PercentageAmount,"
                                Else
                                    ' Tariff amount lookup for the third assistant.
                                    sqs = sqs & "                         SELECT NVL ( ( ( (SELECT NVL (opsuroperation.SRN_AMOUNT, 0)"
                                    ' Standard tariff lookup.
                                    sqs = sqs & "               FROM opsuroperation"
                                    ' Operation key, trimmed.
                                    sqs = sqs & "              WHERE     opsuroperation.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                    ' MH_CODE key only.
                                    sqs = sqs & "                    AND opsuroperation.OSC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                    ' For example, tariff 25000, SRN_3RDASSTPER 4 and one third
                                    ' assistant give 1000.
                                    sqs = sqs & "           * NVL (SRN_3RDASSTPER, 0))"
                                    ' Count of active third assistants.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ").Count & ",0)"
                                    sqs = sqs & "           AS PercentageAmount,"
                                End If

                                ' For example, SRN_3RDASSTPER 4 over two third assistants stores
                                ' 2.
                                sqs = sqs & "        (NVL (SRN_3RDASSTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ").Count & ") AS Percentage,"
                                ' The flat third-assistant amount split among the active third
                                ' assistants.
                                sqs = sqs & "        (NVL (SRN_3RDASSTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched third assistants.
                                sqs = sqs & "                             'Assistant Surgeon03' AS SurgType,"
                                sqs = sqs & "                             'ASTSURG03' AS SurgTypeCode,"
                                ' The escaped code echoed as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode"
                                ' Percentages from the shared opsurgeonfee row.
                                sqs = sqs & "   FROM opsurgeonfee"
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' New text on the shared command.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads only this third assistant's result.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' No fee row means zero amounts.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Label from the query literal.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Never null in the standard branch.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    ' The third assistant's percentage share.
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: gross 250 with SRN_DISPER 40 gives discount 100
                                    ' and net 150.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' Net is the gross less the discount.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Same product as on the net line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net equals gross without a positive discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total is unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Standard-branch third-assistant fallback.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross when the fee row is missing.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                End If

                            ' Standard branch, guest surgeon.
                            Case ("GUSTSURG")
                                ' Same outer query for guests on the standard tariff.
                                sqs = " SELECT Percentage SRN_OPPER, "
                                ' For example, SRN_GUESTPER 0 and SRN_GUESTAMOUNT 5000 with two
                                ' guests give 2500.
                                sqs = sqs & "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                sqs = sqs & "       SurgType, "
                                sqs = sqs & "       SurgTypeCode, "
                                sqs = sqs & "       doc_name, "
                                sqs = sqs & "       specialityName, "
                                sqs = sqs & "       SpecialityCode, "
                                sqs = sqs & "       0 InsCopayPercent, "
                                sqs = sqs & "       0 AS SchmeCopayPercent, "
                                sqs = sqs & "       'N' AS insured, "
                                sqs = sqs & "       0 Saved, "
                                sqs = sqs & "       0 Removed, "
                                sqs = sqs & "       0 SRN_INCENTPER, "
                                sqs = sqs & "       0 SRN_DISCOUNT, "
                                sqs = sqs & "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' PercentageAmount below depends on operationfee.
                                sqs = sqs & "  FROM ( "
                                ' A non-empty operationfee overrides the tariff.
                                If operationfee <> "" Then
                                    ' For example, operationfee '8000' with SRN_GUESTPER 25 and
                                    ' two guests gives 1000 each.
                                    sqs = sqs & "                         SELECT NVL ( ( ( '" & EscapeSqlText(operationfee) & "' "
                                    ' Applies the guest percentage to the operation fee.
                                    sqs = sqs & "           * NVL (SRN_GUESTPER, 0))"
                                    ' The outer NVL keeps the share non-null.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ").Count & ",0)"
                                    sqs = sqs & "           AS PercentageAmount,"
                                Else
                                    ' Tariff amount lookup for the guest surgeon.
                                    sqs = sqs & "                         SELECT NVL ( ( ( (SELECT NVL (opsuroperation.SRN_AMOUNT, 0)"
                                    ' Standard tariff lookup for the guest.
                                    sqs = sqs & "               FROM opsuroperation"
                                    ' Operation key, trimmed.
                                    sqs = sqs & "              WHERE     opsuroperation.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                    ' MH_CODE key only.
                                    sqs = sqs & "                    AND opsuroperation.OSC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                    ' For example, tariff 25000, SRN_GUESTPER 20 and four guests
                                    ' give 1250 each.
                                    sqs = sqs & "           * NVL (SRN_GUESTPER, 0))"
                                    ' Count of active guests.
                                    sqs = sqs & "         / 100)/ " & _dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ").Count & ",0)"
                                    sqs = sqs & "           AS PercentageAmount,"
                                End If
                                ' For example, SRN_GUESTPER 20 over four guests stores 5.
                                sqs = sqs & "        (NVL (SRN_GUESTPER, 0) / " & _dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ").Count & ") AS Percentage,"
                                ' The flat guest amount split among the active guests.
                                sqs = sqs & "        (NVL (SRN_GUESTAMOUNT, 0) / " & _dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ").Count & ") AS Amount,"
                                ' Fixed label for matched guests.
                                sqs = sqs & "                             'Guest Surgeon' AS SurgType,"
                                sqs = sqs & "                             'GUSTSURG' AS SurgTypeCode,"
                                ' The escaped guest code echoed as do_code.
                                sqs = sqs & "                             '" & EscapeSqlText(drsurgen("SurgeonCode")) & "' do_code,"
                                sqs = sqs & "        (SELECT doc_name"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           doc_name,"
                                sqs = sqs & "        (SELECT SPC_DESC"
                                sqs = sqs & "           FROM speciality, doctor"
                                sqs = sqs & "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           specialityName,"
                                sqs = sqs & "        (SELECT DOCTOR.SP_CODE"
                                sqs = sqs & "           FROM doctor"
                                sqs = sqs & "          WHERE DOCTOR.DO_CODE = '" & EscapeSqlText(drsurgen("SurgeonCode")) & "')"
                                sqs = sqs & "           SpecialityCode"
                                ' Percentages from the shared opsurgeonfee row.
                                sqs = sqs & "   FROM opsurgeonfee"
                                sqs = sqs & "  WHERE     opsurgeonfee.SR_CODE = '" & EscapeSqlText(SurgCode.Trim()) & "'"
                                sqs = sqs & "        AND opsurgeonfee.OPC_MHCODE = '" & EscapeSqlText(MH_CODE.Trim) & "')"
                                ' New text on the shared command.
                                __cmd.CommandText = sqs
                                Using drSurgenfee = __cmd.ExecuteReader()
                                    ' Loads only this guest's result.
                                    _dtSurgencheck.Load(drSurgenfee)
                                End Using

                                ' No fee row means zero amounts.
                                If _dtSurgencheck.Rows.Count > 0 Then

                                    ' Label from the query literal.
                                    dr("SurgType") = _dtSurgencheck.Rows(0)("SurgType")
                                    dr("SurgTypeCode") = _dtSurgencheck.Rows(0)("SurgTypeCode")
                                    dr("do_code") = _dtSurgencheck.Rows(0)("do_code")
                                    dr("doc_name") = _dtSurgencheck.Rows(0)("doc_name")
                                    dr("specialityName") = _dtSurgencheck.Rows(0)("specialityName")
                                    dr("SpecialityCode") = _dtSurgencheck.Rows(0)("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Never null in the standard branch.
                                    dr("SRN_GROSS") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    ' The guest's percentage share.
                                    dr("SRN_OPPER") = _dtSurgencheck.Rows(0)("SRN_OPPER")
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    ' Example: guest gross 1500 with SRN_DISPER 10 gives
                                    ' discount 150 and net 1350.
                                    If drsurgen("SRN_DISPER") > 0 Then
                                        ' Net is the gross less the discount.
                                        dr("SRN_NETAMOUNT") = CDbl(_dtSurgencheck.Rows(0)("SRN_GROSS")) - ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                        ' Same product as on the net line.
                                        dr("SRN_DISCOUNT") = ((CDbl(drsurgen("SRN_DISPER")) * _dtSurgencheck.Rows(0)("SRN_GROSS")) / 100)
                                    Else
                                        dr("SRN_DISCOUNT") = 0
                                        ' Net equals gross without a positive discount.
                                        dr("SRN_NETAMOUNT") = _dtSurgencheck.Rows(0)("SRN_GROSS")
                                    End If

                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The caller's tax total is unchanged.
                                    dr("TOTTAX") = drsurgen("TOTTAX")
                                    dr("TOTTAXCH") = drsurgen("TOTTAXCH")
                                    dr("TOTTAXCR") = drsurgen("TOTTAXCR")
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                                Else


                                    ' Standard-branch guest fallback.
                                    dr("SurgType") = drsurgen("SurgTypeName")
                                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                    dr("do_code") = drsurgen("SurgeonCode")
                                    dr("doc_name") = drsurgen("doc_name")
                                    dr("specialityName") = drsurgen("specialityName")
                                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                                    dr("Saved") = drsurgen("Saved")
                                    dr("Removed") = drsurgen("Removed")
                                    dr("SternalClosure") = drsurgen("SternalClosure")
                                    ' Zero gross when the fee row is missing.
                                    dr("SRN_GROSS") = 0
                                    dr("SRN_OPPER") = 0
                                    dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                    dr("SRN_DISCOUNT") = 0
                                    dr("SRN_NETAMOUNT") = 0
                                    dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                    dr("TAXDESC") = drsurgen("TAXDESC")
                                    dr("TAXCODE") = drsurgen("TAXCODE")
                                    dr("TAXPER") = drsurgen("TAXPER")
                                    ' The tax totals are zeroed.
                                    dr("TOTTAX") = 0
                                    dr("TOTTAXCH") = 0
                                    dr("TOTTAXCR") = 0
                                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")

                                End If
                            ' Under the standard tariff, unhandled role codes get zero
                            ' amounts.
                            Case Else
                                ' An unmatched role on the standard tariff runs no query and keeps
                                ' the input identity.
                                dr("SurgType") = drsurgen("SurgTypeName")
                                dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                                dr("do_code") = drsurgen("SurgeonCode")
                                dr("doc_name") = drsurgen("doc_name")
                                dr("specialityName") = drsurgen("specialityName")
                                dr("SpecialityCode") = drsurgen("SpecialityCode")
                                dr("Saved") = drsurgen("Saved")
                                dr("Removed") = drsurgen("Removed")
                                dr("SternalClosure") = drsurgen("SternalClosure")
                                ' Zero gross regardless of the tariff amount.
                                dr("SRN_GROSS") = 0
                                dr("SRN_OPPER") = 0
                                dr("SRN_INCENTPER") = drsurgen("SRN_INCENTPER")
                                dr("SRN_DISCOUNT") = 0
                                dr("SRN_NETAMOUNT") = 0
                                dr("SRN_DISPER") = drsurgen("SRN_DISPER")
                                dr("TAXDESC") = drsurgen("TAXDESC")
                                dr("TAXCODE") = drsurgen("TAXCODE")
                                dr("TAXPER") = drsurgen("TAXPER")
                                ' The tax totals are zeroed, while TAXPER stays.
                                dr("TOTTAX") = 0
                                dr("TOTTAXCH") = 0
                                dr("TOTTAXCR") = 0
                                dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")
                        End Select
                        ' Adds the standard-branch row once, after whichever case ran.
                        _dtSurgentable.Rows.Add(dr)
                        ' Leaves the new row Unchanged, like the other branches.
                        _dtSurgentable.AcceptChanges()
                    End If

                Else

                    ' Rows marked removed still produce an output row, so the result keeps one
                    ' row per input row. Their amounts are zeroed, and so are their incentive
                    ' and discount percentages; the fallback rows above instead keep the input
                    ' percentages. These rows are also excluded from every per-role divisor,
                    ' so they do not dilute the shares of the surgeons who remain.
                    dr("SurgType") = drsurgen("SurgTypeName")
                    ' The caller's role name is kept, since no query runs for a removed surgeon.
                    dr("SurgTypeCode") = drsurgen("SurgTypeCode")
                    ' The input's SurgeonCode becomes do_code directly.
                    dr("do_code") = drsurgen("SurgeonCode")
                    dr("doc_name") = drsurgen("doc_name")
                    dr("specialityName") = drsurgen("specialityName")
                    dr("SpecialityCode") = drsurgen("SpecialityCode")
                    ' Saved passes through even for removed surgeons.
                    dr("Saved") = drsurgen("Saved")
                    ' Keeps the value that sent the row here, so a repeat call also treats it as
                    ' removed.
                    dr("Removed") = drsurgen("Removed")
                    dr("SternalClosure") = drsurgen("SternalClosure")
                    ' Zero for a removed surgeon whatever the role or branch.
                    dr("SRN_GROSS") = 0
                    dr("SRN_OPPER") = 0
                    ' Unlike the fallback rows, a removed surgeon loses its incentive and
                    ' discount percentages as well.
                    dr("SRN_INCENTPER") = 0
                    ' A zero discount percentage means the row carries no discount if it is later
                    ' restored without reentry.
                    dr("SRN_DISPER") = 0
                    ' Zero net follows from the zero gross.
                    dr("SRN_NETAMOUNT") = 0
                    dr("SRN_DISCOUNT") = 0
                    ' The tax identity is kept so the caller can restore the surgeon with its tax
                    ' settings.
                    dr("TAXDESC") = drsurgen("TAXDESC")
                    dr("TAXCODE") = drsurgen("TAXCODE")
                    dr("TAXPER") = drsurgen("TAXPER")
                    ' All three tax totals are zeroed along with the amounts.
                    dr("TOTTAX") = 0
                    dr("TOTTAXCH") = 0
                    dr("TOTTAXCR") = 0
                    ' The split percentage is kept, as on every other path.
                    dr("SRN_TAXSPLITPER") = drsurgen("SRN_TAXSPLITPER")

                    ' Added in the same position as its input row, so the output order matches the
                    ' input order.
                    _dtSurgentable.Rows.Add(dr)
                    ' Leaves the removed row Unchanged, like every other row.
                    _dtSurgentable.AcceptChanges()
                End If
            Next
            ' The connection is closed before returning; the Finally block runs afterwards as
            ' well.
            __conn.Close()
            ' The returned object is the same table that Finally disposes next. DataTable.Dispose
            ' does not remove its rows, so the caller can still read them.
            Return _dtSurgentable
        Catch ex As Exception
            ' Building the log text reads HttpContext.Current.Request, so error logging
            ' depends on an ASP.NET request being in progress.
            ap.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers must check for Nothing. No partial table is returned, even if some
            ' surgeons were already processed.
            Return Nothing
        Finally
            ' Finally runs after both the normal Return and the Catch. Close on an already
            ' closed connection does nothing.
            __conn.Close()
            ' The command is disposed after the connection has been closed.
            __cmd.Dispose()
            ' Dispose releases the connection after the Close above.
            __conn.Dispose()
            ' Clears only this local reference.
            ap = Nothing
            ' Disposes only the last per-surgeon table. Earlier ones were replaced during the
            ' loop.
            _dtSurgencheck.Dispose()
            ' Disposing a DataTable leaves its rows and columns in place, so the table already
            ' returned stays usable.
            _dtSurgentable.Dispose()
            ' The caller's input table is disposed on both success and failure. Its rows remain
            ' readable afterwards.
            _dtSurgen.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value cannot close the surrounding '...' literal in
    ''' the concatenated SQL. Convert.ToString turns Nothing and DBNull into an empty string, so
    ''' a null surgeon code becomes ''. The value is not trimmed here; callers trim where
    ''' needed.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As Object) As String
        ' For example, a surgeon code AB'1 becomes AB''1, and inside the SQL literal 'AB''1'
        ' Oracle reads it back as AB'1.
        Return Convert.ToString(value).Replace("'", "''")
    End Function

End Class
